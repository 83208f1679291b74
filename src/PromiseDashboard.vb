Imports System
Imports System.Collections.Generic
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports pRoMiSeUtil
Imports System.Data

''' <summary>
''' Each public method builds one dashboard report from MySQL through objDB.List and returns it by
''' adding named DataTables to the caller's ResultData. All but MonthlyFinancialReport share one
''' contract: they return True on success, or False with the exception message in ResponseText.
''' SaleDate, StartDate and EndDate are joined into the SQL without quotes, so callers must pass a
''' complete SQL date literal. TargetReport strips quotes, braces and the letter d from it, which
''' fits the brace form { d 'yyyy-mm-dd' }.
''' </summary>
Public Class PromiseDashBoard
    ''' <summary>
    ''' Every query (List, returning a DataTable) and statement (sqlExecute) in this class goes
    ''' through objDB on the connection the caller passes in, and the class itself neither opens nor
    ''' closes that connection.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim DateTimeUtil As New GlobalFunctions.MyDateTime
    Dim FormatDocNumber As New GlobalFunctions.FormatText
    Dim getInfo As New BackOfficeClass.Configuration.CCategory
    ''' <summary>
    ''' Util and FormatObject are used only by MonthlyFinancialReport. FormatObject is passed to
    ''' Util.FormatParam first. After that, its CultureString and its quantity, numeric and currency
    ''' format strings drive all text formatting there.
    ''' </summary>
    Private Util As POSMySQL.POSControl.UtilityFunction = New POSMySQL.POSControl.UtilityFunction
    Private FormatObject As POSMySQL.POSControl.FormatClass = New POSMySQL.POSControl.FormatClass
    ''' <summary>
    ''' Adds two tables. DataOutput holds the OrderProcessDetailFront items with ProcessStatus 0
    ''' that have waited longer than their product's CriticalTime. AvgTimeOutput holds the average
    ''' finish time per product group from orderprocessdetail. ReportOption 0 rolls DataOutput up
    ''' per table name, and any other value lists each item.
    ''' </summary>
    Public Function WaitingTimeReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim OrderTab As DataTable
            Dim SeqStr As String
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            OrderTab = New DataTable
            ' filter uses alias b (OrderProcessDetailFront) for the live query, and filter2 uses
            ' alias a (orderprocessdetail) for the average query. Both use ProductLevelID as the
            ' shop column. A ShopID of 0 or less applies no shop filter, and a blank SaleDate
            ' applies no date filter.
            If ShopID > 0 Then
                filter = filter & " AND b.ProductLevelID=" & ShopID.ToString
                filter2 = filter2 & " AND a.ProductLevelID=" & ShopID.ToString
            End If
            If Trim(SaleDate) <> "" Then
                filter = filter & " AND b.OrderDate=" & SaleDate
                filter2 = filter2 & " AND a.OrderDate=" & SaleDate
            End If
            If ReportOption = 0 Then
                ' Waiting time is counted in whole minutes: HOUR(TIMEDIFF)*60 + MINUTE(TIMEDIFF)
                ' drops the seconds, so a TIMEDIFF of 1:25:40 counts as 85. An item qualifies only
                ' when that figure is strictly greater than CriticalTime, so with CriticalTime 15
                ' an item at 15 minutes is left out and one at 16 is listed. Per table, TotalWait
                ' sums ProductAmount and MaxWaitingTime keeps the longest wait, which also sets
                ' the row order.
                SeqStr = "select t.TableName,SUM(b.ProductAmount) As TotalWait,MAX(HOUR(TIMEDIFF(NOW(),SubmitOrderDateTime))*60 + MINUTE(TIMEDIFF(NOW(),SubmitOrderDateTime))) As MaxWaitingTime from OrderProcessDetailFront b, Products p, TableNo t where b.ProductID=p.ProductID AND b.TableID=t.TableID AND b.ProcessStatus=0 AND p.CriticalTime<HOUR(TIMEDIFF(NOW(),SubmitOrderDateTime))*60 + MINUTE(TIMEDIFF(NOW(),SubmitOrderDateTime)) " & filter & " group by t.TableName order by MaxWaitingTime desc "
            Else
                ' Uses the same qualifying rule as the grouped form, but returns one row per item
                ' with its own WaitingTime, ordered by table name and then longest wait first.
                SeqStr = "select t.TableID,t.TableName,b.ProductID,p.ProductCode,p.ProductName,SubmitOrderDateTime,p.CriticalTime,HOUR(TIMEDIFF(NOW(),SubmitOrderDateTime))*60 + MINUTE(TIMEDIFF(NOW(),SubmitOrderDateTime)) As WaitingTime from  OrderProcessDetailFront b, Products p, TableNo t where b.ProductID=p.ProductID AND b.TableID=t.TableID  AND b.ProcessStatus=0 AND p.CriticalTime<HOUR(TIMEDIFF(NOW(),SubmitOrderDateTime))*60 + MINUTE(TIMEDIFF(NOW(),SubmitOrderDateTime)) " & filter & " Order By TableName,WaitingTime desc"
            End If
            OrderTab = objDB.List(SeqStr, objCnn)
            OrderTab.TableName = "DataOutput"
            ' DataOutput is added before the second query runs, so if that query fails, ResultData
            ' keeps DataOutput while the method returns False. Adding a table whose name already
            ' exists in ResultData throws, so each DataSet can receive this report only once.
            ResultData.Tables.Add(OrderTab)
            ' AvgTime is total finish-minus-submit minutes divided by total ProductAmount, so two
            ' rows of 10 and 20 minutes with amounts 1 and 1 give 15. StandardTime is the plain
            ' mean of CriticalTime over the joined rows and is not weighted by amount. Only rows
            ' with ProcessStatus 1 and a FinishDateTime count.
            SeqStr = "select ProductGroupCode,ProductGroupName,ProductGroupOrdering,SUM(HOUR(TIMEDIFF(FinishDateTime,SubmitOrderDateTime))*60 +MINUTE(TIMEDIFF(FinishDateTime,SubmitOrderDateTime)))/SUM(a.ProductAmount) As AvgTime,SUM(p.CriticalTime)/COUNT(a.ProductID) As StandardTime from orderprocessdetail a, products p, productdept pd, productgroup pg where a.productid=p.productid and p.ProductDeptID=pd.ProductDeptID and pd.ProductGroupID=pg.ProductGroupID and a.ProcessStatus=1 and a.FinishDateTime is not NULL " & filter2 & " group by ProductGroupCode,ProductGroupName order by ProductGroupOrdering"
            OrderTab = objDB.List(SeqStr, objCnn)
            OrderTab.TableName = "AvgTimeOutput"
            ResultData.Tables.Add(OrderTab)
            WaitingTimeReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            WaitingTimeReport = False
        End Try
    End Function
    ''' <summary>
    ''' Returns one row, CapacityData, that compares the tables and seats in use on SaleDate with
    ''' all tables and seats. Only non-deleted tables in non-deleted zones flagged ActualZone=1 are
    ''' counted.
    ''' </summary>
    Public Function CapacityReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim KPITab, DataTab, CapacityTab As DataTable
            Dim CapacityRow As DataRow
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            ' Use is measured from OrderTransactionFront. Each transaction row for the shop and
            ' date counts as one used table and adds its NoCustomer to the used seats, so two
            ' transactions on the same table count twice. The totals query on the next line has no
            ' shop filter.
            KPITab = objDB.List("select count(*) As UseTable,SUM(a.NoCustomer) As UseSeat from OrderTransactionFront a, TableNo b, TableZone c where a.TableID=b.TableID AND b.ZoneID=c.ZoneID AND b.Deleted=0 AND c.Deleted=0 AND c.ActualZone=1 AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate=" & SaleDate, objCnn)
            DataTab = objDB.List("select count(*) As TotalTable,SUM(Capacity) As TotalSeat from TableNo a, TableZone b where a.ZoneID=b.ZoneID AND a.Deleted=0 AND b.Deleted=0 AND b.ActualZone=1", objCnn)
            CapacityTab = New DataTable
            CapacityTab.Columns.Add("TotalTable", System.Type.GetType("System.Int32"))
            CapacityTab.Columns.Add("TotalSeat", System.Type.GetType("System.Int32"))
            CapacityTab.Columns.Add("UseTable", System.Type.GetType("System.Int32"))
            CapacityTab.Columns.Add("UseSeat", System.Type.GetType("System.Int32"))
            CapacityRow = CapacityTab.NewRow
            ' Both aggregate queries have no GROUP BY, so each always returns exactly one row and
            ' Rows(0) exists even when there is no data. In that case only the SUM columns come
            ' back NULL, and each is replaced with 0 here and below. count(*) gives 0 rather than
            ' NULL, but the same check is applied to all four columns.
            If Not IsDBNull(DataTab.Rows(0).Item("TotalTable")) Then
                CapacityRow("TotalTable") = DataTab.Rows(0).Item("TotalTable")
            Else
                CapacityRow("TotalTable") = 0
            End If
            If Not IsDBNull(DataTab.Rows(0).Item("TotalSeat")) Then
                CapacityRow("TotalSeat") = DataTab.Rows(0).Item("TotalSeat")
            Else
                CapacityRow("TotalSeat") = 0
            End If
            If Not IsDBNull(KPITab.Rows(0).Item("UseTable")) Then
                CapacityRow("UseTable") = KPITab.Rows(0).Item("UseTable")
            Else
                CapacityRow("UseTable") = 0
            End If
            If Not IsDBNull(KPITab.Rows(0).Item("UseSeat")) Then
                CapacityRow("UseSeat") = KPITab.Rows(0).Item("UseSeat")
            Else
                CapacityRow("UseSeat") = 0
            End If
            CapacityTab.Rows.Add(CapacityRow)
            CapacityTab.TableName = "CapacityData"
            ResultData.Tables.Add(CapacityTab)
            CapacityReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            CapacityReport = False
        End Try
    End Function
    ''' <summary>
    ''' Adds two tables. QueueData holds the number of queue entries per status for the shop and
    ''' date, joined to the status name. QueueStat holds the longest and mean wait in whole minutes
    ''' from InsertDateTime to CheckInDateTime, counting only entries with QueueStatusID 2.
    ''' </summary>
    Public Function QueueReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim KPITab, DataTab As DataTable
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            KPITab = objDB.List("select a.QueueStatusID,b.QueueStatus ,count(*) As TotalQueue from QueueCustomerFront a, QueueCustomerStatus b where a.QueueStatusID=b.QueueStatusID AND a.ShopID=" & ShopID.ToString & " AND a.QueueDate = " & SaleDate & " group by a.QueueStatusID,b.QueueStatus  order by a.QueueStatusID", objCnn)
            ' With no matching entries, this single-row aggregate returns NULL in both columns,
            ' and they are passed through unchanged. AvgQueueTime divides the summed whole minutes
            ' by the entry count, so waits of 5, 10 and 12 minutes give 9.
            DataTab = objDB.List("select MAX(HOUR(TIMEDIFF(CheckInDateTime,InsertDateTime))*60 + MINUTE(TIMEDIFF(CheckInDateTime,InsertDateTime))) As MaxWaitQueue, SUM(HOUR(TIMEDIFF(CheckInDateTime,InsertDateTime))*60 + MINUTE(TIMEDIFF(CheckInDateTime,InsertDateTime)))/COUNT(*) As AvgQueueTime from QueueCustomerFront where QueueStatusID=2 AND ShopID=" & ShopID.ToString & " AND QueueDate = " & SaleDate, objCnn)
            KPITab.TableName = "QueueData"
            ResultData.Tables.Add(KPITab)
            DataTab.TableName = "QueueStat"
            ResultData.Tables.Add(DataTab)
            QueueReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            QueueReport = False
        End Try
    End Function
    ''' <summary>
    ''' Adds two tables. SaleData holds quantity and sales per product group from two sources.
    ''' SaleStatData is a single row with the totals and the averages per bill and per customer.
    ''' Each source is queried separately and the results are added together.
    ''' </summary>
    Public Function SaleReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim KPITab, DataTab, DataTab2, SumTab As DataTable
            Dim GrandTotal As Double
            Dim i As Integer
            Dim SumRow As DataRow
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            ' The outer query starts from every non-deleted, non-comment ProductGroup of the shop,
            ' so groups with no sales still appear. bb sums SalePrice from
            ' OrderTransaction/OrderDetail/OrderDiscountDetail, and cc sums CalculatePrice from
            ' the Front tables' orderdetailpricecalculatetemp. Each is left-joined by
            ' ProductGroupCode, and a NULL side counts as 0 in GrandTotalQty and GrandTotalSale.
            ' For example, bb at 1200 with no cc row gives GrandTotalSale 1200.
            KPITab = objDB.List("select aa.*,bb.TotalQty,bb.TotalSale,cc.TotalQty As TotalQty2,cc.TotalSale As TotalSale2," & _
                                "IF(bb.TotalQty is NULL,0,bb.TotalQty)+IF(cc.TotalQty is NULL,0,cc.TotalQty) As GrandTotalQty," & _
                                "IF(bb.TotalSale is NULL,0,bb.TotalSale)+IF(cc.TotalSale is NULL,0,cc.TotalSale) AS GrandTotalSale " & _
                                "from (select ProductGroupOrdering,ProductGroupCode,ProductGroupName from ProductGroup where IsComment=0 AND Deleted=0 AND ProductLevelID=" & ShopID.ToString & ") aa left outer join " & _
                                "(select pg.ProductGroupCode,SUM(b.Amount) As TotalQty,SUM(c.SalePrice) As TotalSale from OrderTransaction a, OrderDetail b, OrderDiscountDetail c, Products p, ProductDept pd, ProductGroup pg where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID " & _
                                "AND a.TransactionStatusID=2 AND a.DocType IN (4,8) AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate=" & SaleDate & " group by pg.ProductGroupCode) bb ON aa.ProductGroupCode=bb.ProductGroupCode left outer join " & _
                                "(select pg.ProductGroupCode,SUM(b.Amount) As TotalQty,SUM(c.CalculatePrice) As TotalSale from OrderTransactionFront a, OrderDetailFront b, orderdetailpricecalculatetemp c, Products p, ProductLevel pl, ProductDept pd, ProductGroup pg where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderID AND b.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID " & _
                                "AND a.TransactionStatusID IN (1,2) AND b.ProductSetType NOT IN (-1,-3,14,16) AND b.OrderStatusID IN (1,2,5) AND a.ShopID=pl.ProductLevelID AND a.ShopID=" & ShopID.ToString & " AND SaleDate=" & SaleDate & " group by pg.ProductGroupCode ) cc ON aa.ProductGroupCode=cc.ProductGroupCode order by aa.ProductGroupOrdering,aa.ProductGroupCode", objCnn)
            GrandTotal = 0
            ' GrandTotal is summed from the already-combined GrandTotalSale column, so it equals
            ' the total of both sources across all groups. The SQL IF() already makes that column
            ' non-NULL, and the DBNull check is a second guard.
            For i = 0 To KPITab.Rows.Count - 1
                If Not IsDBNull(KPITab.Rows(i).Item("grandTotalSale")) Then
                    GrandTotal = GrandTotal + KPITab.Rows(i).Item("grandTotalSale")
                End If
            Next i
            KPITab.TableName = "SaleData"
            ResultData.Tables.Add(KPITab)
            ' Bill and customer counts come from the header tables, not from the group query. The
            ' first uses the same status and type filters as bb. The second counts any Front
            ' transaction with TransactionStatusID 1 or 2.
            SQLScript = "select count(*) As TotalBill,SUM(NoCustomer) As TotalCustomer from ordertransaction a where a.TransactionStatusID=2 AND a.DocType IN (4,8) AND a.ReceiptID > 0 AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate=" & SaleDate
            DataTab = objDB.List(SQLScript, objCnn)
            SQLScript = "select count(*) As TotalBill,SUM(NoCustomer) As TotalCustomer from OrderTransactionFront a where a.TransactionStatusID IN (1,2) AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate=" & SaleDate
            DataTab2 = objDB.List(SQLScript, objCnn)
            Dim TotalBill As Integer = 0
            Dim TotalCustomer As Integer = 0
            ' Each aggregate returns one row, and the two loops add the sources together, so 30
            ' posted bills plus 5 front bills give TotalBill 35. A NULL customer sum is skipped
            ' and counts as 0.
            For i = 0 To DataTab.Rows.Count - 1
                If Not IsDBNull(DataTab.Rows(i).Item("TotalBill")) Then
                    TotalBill = TotalBill + DataTab.Rows(i).Item("TotalBill")
                End If
                If Not IsDBNull(DataTab.Rows(i).Item("TotalCustomer")) Then
                    TotalCustomer = TotalCustomer + DataTab.Rows(i).Item("TotalCustomer")
                End If
            Next i
            For i = 0 To DataTab2.Rows.Count - 1
                If Not IsDBNull(DataTab2.Rows(i).Item("TotalBill")) Then
                    TotalBill = TotalBill + DataTab2.Rows(i).Item("TotalBill")
                End If
                If Not IsDBNull(DataTab2.Rows(i).Item("TotalCustomer")) Then
                    TotalCustomer = TotalCustomer + DataTab2.Rows(i).Item("TotalCustomer")
                End If
            Next
            SumTab = New DataTable
            SumTab.Columns.Add("TotalSale", System.Type.GetType("System.Double"))
            SumTab.Columns.Add("TotalBill", System.Type.GetType("System.Int32"))
            SumTab.Columns.Add("TotalCustomer", System.Type.GetType("System.Int32"))
            SumTab.Columns.Add("AvgBill", System.Type.GetType("System.Double"))
            SumTab.Columns.Add("AvgCustomer", System.Type.GetType("System.Double"))
            SumRow = SumTab.NewRow
            SumRow("TotalBill") = TotalBill
            SumRow("TotalCustomer") = TotalCustomer
            SumRow("TotalSale") = GrandTotal
            ' The division is Double by Integer, so 35 bills and sales of 7000 give an AvgBill of
            ' 200. When TotalBill or TotalCustomer is 0, the result is NaN or infinity rather than
            ' an exception, and that value is stored in the row.
            SumRow("AvgBill") = GrandTotal / TotalBill
            SumRow("AvgCustomer") = GrandTotal / TotalCustomer
            SumTab.Rows.Add(SumRow)
            SumTab.TableName = "SaleStatData"
            ResultData.Tables.Add(SumTab)
            SaleReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            SaleReport = False
        End Try
    End Function
    ''' <summary>
    ''' Produces TargetData for the shop. It holds the month's target from producttargetshop,
    ''' pro-rated to the day of SaleDate, next to the month-to-date sale and the difference between
    ''' them. Both the earlier-days sale and the target lookup depend on the month start derived
    ''' from SaleDate.
    ''' </summary>
    Public Function TargetReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim KPITab, DataTab As DataTable
            Dim i As Integer
            Dim ReplaceSaleDate, FirstSaleDate As String
            Dim CurLines() As String
            Dim TodaySale As Double
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            Dim Provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

            ' Today's sale is a UNION ALL of the posted OrderTransaction total and the Front
            ' tables' total for SaleDate. Each half is grouped by ShopID, so it returns at most
            ' one row, and the loop below adds whichever rows exist.
            KPITab = objDB.List( _
                "select a.ShopID,SUM(c.SalePrice) As TotalSale from OrderTransaction a, OrderDetail b, OrderDiscountDetail c where a.TransactionID=b.TransactionID " & _
                "AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                "AND a.TransactionStatusID=2 AND a.DocType IN (4,8) AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate = " & SaleDate & _
                " group by a.ShopID " & _
                "UNION ALL " & _
                "select a.ShopID,SUM(c.CalculatePrice) As TotalSale from OrderTransactionFront a, OrderDetailFront b, orderdetailpricecalculatetemp c " & _
                "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderID AND b.ProductSetType NOT IN (-1,-3,14,16) " & _
                "AND b.OrderStatusID IN (1,2,5) AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate = " & SaleDate & " group by a.ShopID", objCnn)
            TodaySale = 0

            For i = 0 To KPITab.Rows.Count - 1
                If Not IsDBNull(KPITab.Rows(i).Item("TotalSale")) Then
                    TodaySale = TodaySale + KPITab.Rows(i).Item("TotalSale")
                End If
            Next
            ' SaleDate is reduced to a bare yyyy-mm-dd by removing single quotes, braces and every
            ' letter d, then split on hyphens. Only a three-part result is treated as a date.
            ' Otherwise FirstSaleDate keeps the fixed fallback literal, the earlier-days query is
            ' skipped, and the target lookup uses that fallback month.
            ReplaceSaleDate = Trim(Replace(Replace(Replace(Replace(SaleDate, "'", ""), "{", ""), "}", ""), "d", ""))
            CurLines = ReplaceSaleDate.Split("-"c)
            FirstSaleDate = "{ d '2000-01-01' }"
            If CurLines.Length = 3 Then
                ' FirstSaleDate is the first day of SaleDate's month, in the same literal form.
                ' The added query covers posted sales from that day up to but not including
                ' SaleDate. TodaySale therefore becomes month-to-date: earlier days from
                ' OrderTransaction only, plus SaleDate from both sources.
                FirstSaleDate = "{ d '" & CurLines(0) & "-" & CurLines(1) & "-" & "01' }"
                SQLScript = "select a.ShopID,SUM(c.SalePrice) As TotalSale from OrderTransaction a, OrderDetail b, OrderDiscountDetail c where a.TransactionID=b.TransactionID " & _
                     "AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                     "AND a.TransactionStatusID=2 AND a.DocType IN (4,8) AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate >= " & FirstSaleDate & " AND a.SaleDate < " & SaleDate & " group by a.ShopID"
                KPITab = objDB.List(SQLScript, objCnn)

                For i = 0 To KPITab.Rows.Count - 1
                    If Not IsDBNull(KPITab.Rows(i).Item("TotalSale")) Then
                        TodaySale = TodaySale + KPITab.Rows(i).Item("TotalSale")
                    End If
                Next
            End If
            ' AvgDay is Target divided by the number of days in the month, and TodayTarget
            ' multiplies it by SaleDate's day number. With Target 31000 in a 31-day month on day
            ' 10, AvgDay is 1000 and TodayTarget is 10000, and a TodaySale of 12500 gives a
            ' Variance of 2500. TodaySale is embedded in the SQL as text. If the month has no
            ' target row, TargetData is empty.
            SQLScript = "select Target,Target/DAY(LAST_DAY('" & ReplaceSaleDate & "')) As AvgDay," & _
                        "(Target/DAY(LAST_DAY('" & ReplaceSaleDate & "'))) * DAY('" & ReplaceSaleDate & "') AS TodayTarget," & _
                        TodaySale.ToString & " AS TodaySale,(" & TodaySale.ToString & " -  (Target/DAY(LAST_DAY('" & ReplaceSaleDate & "'))) * DAY('" & ReplaceSaleDate & "') ) As Variance from producttargetshop where ProductLevelID=" & ShopID.ToString & " AND TargetDate=" & FirstSaleDate

            KPITab = objDB.List(SQLScript, objCnn)
            KPITab.TableName = "TargetData"
            ResultData.Tables.Add(KPITab)
            TargetReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            TargetReport = False
        End Try
    End Function
    ''' <summary>
    ''' Builds DiffData with two fixed rows. "Diff Bill" compares each transaction's
    ''' RecordOrderTransaction record with FrontFunctionID 3 against its record with FrontFunctionID
    ''' 4. "Void Bill" totals the receipts in OrderTransaction whose TransactionStatusID is not 2.
    ''' </summary>
    Public Function DiffReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String, KPITab, KPITab2, DataTab As DataTable
            Dim CurRow As DataRow
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            Dim SaleDetailTab As DataTable
            Dim CurFilter As String = ""


            ' aa and bb are joined per TransactionID and ComputerID. The WHERE compares bb
            ' columns, so a transaction with no FrontFunctionID 4 record yields NULL comparisons
            ' and drops out. Only pairs whose pay total or product total differ are counted.
            ' Differences are bb minus aa, so 500 recorded under 3 and 450 under 4 give a
            ' TotalPayDiff of -50.
            KPITab = objDB.List("select count(distinct aa.TransactionID,aa.ComputerID) As TotalBillDiff,SUM(IF(aa.FrontFunctionID<>bb.FrontFunctionID,bb.TotalProductAmount - aa.TotalProductAmount,0)) As TotalQtyDiff," & _
                                "SUM(IF(aa.FrontFunctionID<>bb.FrontFunctionID,bb.TotalPayAmount - aa.TotalPayAmount,0)) As TotalPayDiff from (select * from RecordOrderTransaction where FrontFunctionID=3 AND ShopID=" & ShopID.ToString & " AND SaleDate=" & SaleDate & ") aa left outer join (select * from RecordOrderTransaction where FrontFunctionID=4 AND ShopID=" & ShopID.ToString & " AND SaleDate=" & SaleDate & ") bb ON aa.TransactionID=bb.TransactionID AND aa.ComputerID=bb.ComputerID where bb.TotalPayAmount<>aa.TotalPayAmount OR bb.TotalProductAmount<>aa.TotalProductAmount", objCnn)
            ' Void lines are counted through OrderDetail joined to OrderDiscountDetail. VoidBill
            ' counts distinct transactions, while QtyVoid and TotalVoidAmount sum the line values.
            KPITab2 = objDB.List("select count(distinct a.TransactionID,a.ComputerID) AS VoidBill,SUM(b.Amount) As QtyVoid," & _
                                "SUM(c.SalePrice) As TotalVoidAmount " & _
                                "from OrderTransaction a, OrderDetail b, OrderDiscountDetail c " & _
                                "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                                "AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.SaleDate=" & SaleDate & " AND TransactionStatusID<>2 AND ReceiptID>0 AND DocType IN (4,8) AND ShopID=" & ShopID.ToString, objCnn)
            DataTab = New DataTable
            DataTab.Columns.Add("Description", System.Type.GetType("System.String"))
            DataTab.Columns.Add("TotalBill", System.Type.GetType("System.Int32"))
            DataTab.Columns.Add("Qty", System.Type.GetType("System.Int32"))
            DataTab.Columns.Add("Amount", System.Type.GetType("System.Double"))
            CurRow = DataTab.NewRow
            CurRow("Description") = "Diff Bill"
            ' Both queries are ungrouped aggregates, so Rows(0) always exists. When nothing
            ' matches, the sums are NULL and go into the typed columns as DBNull without
            ' conversion.
            CurRow("TotalBill") = KPITab.Rows(0).Item("TotalBillDiff")
            CurRow("Qty") = KPITab.Rows(0).Item("TotalQtyDiff")
            CurRow("Amount") = KPITab.Rows(0).Item("TotalPayDiff")
            DataTab.Rows.Add(CurRow)
            CurRow = DataTab.NewRow
            CurRow("Description") = "Void Bill"
            CurRow("TotalBill") = KPITab2.Rows(0).Item("VoidBill")
            CurRow("Qty") = KPITab2.Rows(0).Item("QtyVoid")
            CurRow("Amount") = KPITab2.Rows(0).Item("TotalVoidAmount")
            DataTab.Rows.Add(CurRow)
            DataTab.TableName = "DiffData"
            ResultData.Tables.Add(DataTab)
            DiffReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            DiffReport = False
        End Try
    End Function
    ''' <summary>
    ''' Pivots sales by product group and hour into HourlyData, with one row per group and one
    ''' column per hour named Col&lt;hour&gt;. It also adds Hourly, a one-row table holding the
    ''' first and last hour, so the caller knows which columns exist.
    ''' </summary>
    Public Function HourlyReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim KPITab, DeptTab, OpenHourTab As DataTable
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            Dim DeptRow As DataRow
            Dim findRow() As DataRow
            Dim SelectField As String
            Dim DataTab, HourMinMaxTab As DataTable
            Dim i, j, MinHour, MaxHour, LastHour As Integer
            Dim AmountVal As Double
            Dim NewRow() As DataRow
            ' Sales come from DummyTran over the inclusive StartDate to EndDate range, grouped by
            ' the hour of OpenTime and by product group. This gives at most one row per group and
            ' hour for the pivot below to look up.
            SQLScript = "select pg.ProductGroupOrdering," & _
                        "pg.ProductGroupCode,pg.ProductGroupName," & _
                        "HOUR(OpenTime) As Hourly, " & _
                        "SUM(SalePrice) AS SalePrice from DummyTran a, Products p, ProductDept pd, ProductGroup pg where a.ProductID=p.ProductID " & _
                        "AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID " & _
                        "AND TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & _
                        "AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate between " & StartDate & " AND " & EndDate & _
                        " GROUP BY HOUR(OpenTime),pg.ProductGroupOrdering,pg.ProductGroupCode,pg.ProductGroupName order by pg.ProductGroupOrdering,HOUR(OpenTime)"

            KPITab = objDB.List(SQLScript, objCnn)
            ' OpenHourTab must return a row for the shop. If ProductLevel has none, Rows(0) throws
            ' and the method returns False with that message. A NULL OpenHour leaves MinHour at
            ' its default of 8.
            OpenHourTab = objDB.List("select HOUR(OpenHour) As OpenHour from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
            DeptTab = objDB.List("select ProductGroupCode,ProductGroupID,ProductGroupName from ProductGroup where Deleted=0 AND IsComment=0 AND ProductLevelID=" & ShopID.ToString, objCnn)
            MinHour = 8
            If Not IsDBNull(OpenHourTab.Rows(0).Item("OpenHour")) Then
                MinHour = OpenHourTab.Rows(0).Item("OpenHour")
            End If
            ' LastHour is the latest hour with any sale. When there are no sales it stays 0, so
            ' the column loop adds no hour columns unless MinHour is also 0. For example, MinHour
            ' 10 and a latest sale at hour 14 give Col10 through Col14. Sales in hours before
            ' MinHour are never shown.
            If KPITab.Rows.Count > 0 Then LastHour = KPITab.Compute("Max(Hourly)", Nothing)
            DataTab = New DataTable
            DataTab.Columns.Add("Description", System.Type.GetType("System.String"))
            For i = MinHour To LastHour
                DataTab.Columns.Add("Col" & i.ToString, System.Type.GetType("System.Double"))
            Next
            If KPITab.Rows.Count > 0 Then
                ' Rows follow DeptTab, the shop's non-deleted, non-comment groups, not the groups
                ' found in the sales result. A group without sales gets a row of zeros, and a sale
                ' in a group missing from DeptTab is left out. No rows are added when there were
                ' no sales at all.
                For i = 0 To DeptTab.Rows.Count - 1
                    DeptRow = DataTab.NewRow
                    DeptRow("Description") = DeptTab.Rows(i).Item("ProductGroupName")
                    For j = MinHour To LastHour
                        ' The DataTable.Select expression matches on hour and group code. Because
                        ' of the grouping in the sales query, at most one row matches, so
                        ' findRow(0) holds that hour's total and an empty array means 0.
                        SelectField = "Hourly = " & j.ToString & " AND ProductGroupCode='" & DeptTab.Rows(i).Item("ProductGroupCode").ToString & "'"
                        findRow = KPITab.Select(SelectField)
                        If findRow.GetUpperBound(0) >= 0 Then
                            AmountVal = findRow(0).Item("SalePrice")
                        Else
                            AmountVal = 0
                        End If
                        DeptRow("Col" & j.ToString) = AmountVal
                    Next
                    DataTab.Rows.Add(DeptRow)
                Next
            End If
            DataTab.TableName = "HourlyData"
            ResultData.Tables.Add(DataTab)
            ' MaxHour reports LastHour, so for an empty result this table still holds MinHour and
            ' 0.
            HourMinMaxTab = New DataTable
            HourMinMaxTab.Columns.Add("MinHour", System.Type.GetType("System.Int32"))
            HourMinMaxTab.Columns.Add("MaxHour", System.Type.GetType("System.Int32"))
            DeptRow = HourMinMaxTab.NewRow
            DeptRow("MinHour") = MinHour
            DeptRow("MaxHour") = LastHour
            HourMinMaxTab.Rows.Add(DeptRow)
            HourMinMaxTab.TableName = "Hourly"
            ResultData.Tables.Add(HourMinMaxTab)
            HourlyReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            HourlyReport = False
        End Try
    End Function

    ''' <summary>
    ''' Lists into TableInfo every order line of the Front transactions that match the optional
    ''' shop, date and reference filters. Each line carries its price, process state and the minutes
    ''' waited so far.
    ''' </summary>
    Public Function TableInfoReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportOption As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal ReferenceCode As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim OrderTab As DataTable
            Dim SeqStr As String
            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            OrderTab = New DataTable
            If ShopID > 0 Then
                filter = filter & " AND a.ShopID=" & ShopID.ToString
            End If
            If Trim(SaleDate) <> "" Then
                filter = filter & " AND a.SaleDate=" & SaleDate
            End If
            ' ReferenceCode is escaped with MySqlHelper.EscapeString before it is quoted into the
            ' filter, and a blank value applies no reference filter. The WHERE starts with 0=0 so
            ' every optional filter can begin with AND. With no filters at all, every Front
            ' transaction is listed.
            If Trim(ReferenceCode) <> "" Then
                filter = filter & " AND a.ReferenceNo='" & MySqlHelper.EscapeString(ReferenceCode) & "'"
            End If
            ' All joins are left outer joins from OrderTransactionFront, so a transaction without
            ' detail, price or process rows still appears with NULLs. WaitingTime is always
            ' measured against NOW() in whole minutes, even for lines that already have a
            ' FinishDateTime.
            SeqStr = "select a.TransactionID,a.ComputerID,b.OrderDetailID,a.ReferenceNo,t.TableID,t.TableName,b.OrderStatusID,d.ProcessStatus,b.ProductID,p.ProductCode,p.ProductName,b.Amount As OrderQty,c.CalculatePrice As SalePrice,b.SubmitOrderDateTime,d.FinishDateTime," & _
                        "Now() As NowTime,p.CriticalTime,(HOUR(TIMEDIFF(NOW(),b.SubmitOrderDateTime))*60 + MINUTE(TIMEDIFF(NOW(),b.SubmitOrderDateTime)) ) As WaitingTime from OrderTransactionFront a left outer join OrderDetailFront b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                             "left outer join orderdetailpricecalculatetemp c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderID " & _
                             "left outer join OrderProcessDetailFront d ON a.ShopID=d.ProductLevelID AND b.ProcessID=d.ProcessID " & _
                             "left outer join Products p ON b.ProductID=p.ProductID left outer join TableNo t ON a.TableID=t.TableID where  0=0 " & filter & " Order By d.ProcessStatus,b.OrderDetailID"
            OrderTab = objDB.List(SeqStr, objCnn)
            ' An empty result is treated as a failure. ResponseText becomes "No Data Found" and
            ' nothing is added to ResultData.
            If OrderTab.Rows.Count = 0 Then
                ResponseText = "No Data Found"
                TableInfoReport = False
                Exit Function
            End If
            OrderTab.TableName = "TableInfo"
            ResultData.Tables.Add(OrderTab)
            TableInfoReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            TableInfoReport = False
        End Try
    End Function
    ''' <summary>
    ''' Lists Front order lines with their process state into WaitTimeInfo. Each line carries the
    ''' staff name, the time waited and the time taken to finish, in a sort order the caller can
    ''' choose.
    ''' </summary>
    Public Function WaitingTimeFrontReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal ReportType As Integer, ByVal TableID As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal OrderingParam As String, ByVal objCnn As MySqlConnection) As Boolean
        Try
            Dim SQLScript As String
            Dim OrderTab As DataTable
            Dim SeqStr, OrderBy As String

            Dim CurrentTime As String = DateTimeUtil.CurrentDateTime()
            Dim filter As String = ""
            Dim filter2 As String = ""
            OrderTab = New DataTable
            If ShopID > 0 Then
                filter = filter & " AND a.ShopID=" & ShopID.ToString
            End If
            If Trim(SaleDate) <> "" Then
                filter = filter & " AND a.SaleDate=" & SaleDate
            End If
            If TableID > 0 Then
                filter = filter & " AND a.TableID=" & TableID.ToString
            End If
            ' OrderingParam is used only when the whole string is a comma-separated list of names
            ' made of word characters and dots, each optionally followed by ASC or DESC in any
            ' case. "TableName DESC, WaitingTime" passes. An empty value, or one containing
            ' parentheses, quotes or semicolons, falls back to TableName, WaitingTime DESC.
            OrderBy = "TableName,WaitingTime DESC"
            If System.Text.RegularExpressions.Regex.IsMatch(Trim(OrderingParam), "^[\w.]+(\s+(ASC|DESC))?(\s*,\s*[\w.]+(\s+(ASC|DESC))?)*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                OrderBy = OrderingParam
            End If
            ' ReportType 1 keeps lines with ProcessStatus 0, and 2 also requires more waited
            ' minutes than CriticalTime. Any other value adds nothing, leaving only the base
            ' condition that ProcessStatus is not NULL.
            If ReportType = 1 Then '- All Order
                filter = filter & " AND b.ProcessStatus=0"
            ElseIf ReportType = 2 Then 'Critical 
                filter = filter & " AND b.ProcessStatus=0 AND p.CriticalTime<HOUR(TIMEDIFF(NOW(),c.SubmitOrderDateTime))*60 + MINUTE(TIMEDIFF(NOW(),c.SubmitOrderDateTime))"
            End If
            ' The inner joins mean a line appears only if its process row, product, table and
            ' submitting staff all exist. WaitingTime is NULL for ProcessStatus 1 and otherwise
            ' holds the minutes since submit. FinishTime is finish minus submit in whole minutes,
            ' and stays NULL while FinishDateTime is NULL.
            SeqStr = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) As StaffName," & _
                        "a.TransactionID,a.ComputerID,b.OrderDetailID,t.TableID,t.TableName,b.ProcessStatus," & _
                        "c.ProductID,p.ProductCode,b.ProductName,c.SubmitOrderDateTime,b.FinishDateTime,p.CriticalTime,IF(b.ProcessStatus=1,NULL,HOUR(TIMEDIFF(NOW(),c.SubmitOrderDateTime))*60+MINUTE(TIMEDIFF(NOW(),c.SubmitOrderDateTime)) ) As WaitingTime," & _
                        "HOUR(TIMEDIFF(b.FinishDateTime,c.SubmitOrderDateTime))*60+MINUTE(TIMEDIFF(b.FinishDateTime,c.SubmitOrderDateTime)) As FinishTime from  " & _
                        "OrderTransactionFront a inner join OrderDetailFront c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & _
                        "inner join OrderProcessDetailFront b ON a.ShopID=b.ProductLevelID AND c.ProcessID=b.ProcessID " & _
                        "inner join Products p ON c.ProductID=p.ProductID inner join TableNo t ON a.TableID=t.TableID " & _
                        "inner join Staffs s ON b.SubmitOrderStaffID=s.StaffID where  b.ProcessStatus is not NULL " & filter & " Order By " & OrderBy

            OrderTab = objDB.List(SeqStr, objCnn)
            OrderTab.TableName = "WaitTimeInfo"
            ResultData.Tables.Add(OrderTab)
            WaitingTimeFrontReport = True
        Catch ex As Exception
            ResponseText = ex.Message
            WaitingTimeFrontReport = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the monthly sales report. It adds the raw tables MonthlySaleData, VoidData,
    ''' PaymentData and SaleByProductGroup, plus SummarySaleData, a text table laid out row by row
    ''' for display. Unlike the other methods it catches nothing, so any failure reaches the caller,
    ''' and it returns "Success" rather than a Boolean.
    ''' </summary>
    Public Function MonthlyFinancialReport(ByRef ResponseText As String, ByRef ResultData As DataSet, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim DataTab, DataTab2, KPITab, VoidTab, DeptTab, ProductTab As DataTable
        Dim FormatTab As DataTable = Util.FormatParam(FormatObject, LangID, objCnn)
        Dim Provider As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim SQLScript, filter, DummyTable As String
        Dim i, j, NoDayInMonth, ShopI As Integer
        Dim JsonData As String
        Dim DummyTab2 As DataTable
        Dim filter2 As String
        Dim SumSaleRow As DataRow
        Dim ProductFile As String
        Dim dblSub1, dblSub2, dblVariance, dblGrandQty, SumAmount, Dept_GrandTotal, Dept_GroupQty As Double
        Dim VoidBillText As String
        Dim dblVoidBill, VoidAmount As Double
        Dim dblPax As Double
        Dim KPITab2, CompanyTab As DataTable
        Dim CurrentDay As Integer
        Dim DataPeriod As DataTable
        Dim DeptRow, SumRow, PaymentRow, DeptSumRow, ShopRow As DataRow
        Dim VatRate As String
        Dim VatPercent As Double
        Dim CompanyID As Integer
        Dim GrandQty, NoCus, GrandPayment, grandTotal, GrandDiscount, GrandVoid, GrandRounding, TotalWaste, varGrandTotalQty, GrandTotalQty As Double
        Dim TotalNoCustomer, VoidAmt, Percentage As Double
        Dim ServicesAmt, TotalNoBillSC, VoidTotalBill, TotalPaymentBill As Double
        Dim ShopTab, PaymentTab, DeptLevel, ProductLevel, PromotionTab, SaleByTimeBuzzerTab As DataTable
        Dim productqty, AmountSale, GroupQty, GroupTotalQty, SaleByTimeBuzzerTotal, TakeAwayAmount, VatableTotalSale, VatableWaitingAmount, LastTransactionAmount, CurrentTransactionAmount, TransactionDiff, VariableVal, varSum, varTransaction As Double
        Dim PercentageVal, ServiceRate As String, obj As System.DateTime, thisYear, thisMonth, thisDay, thisHour, thisMinute, thisSecond, thisMilliSecond, PeriodName, SQLScriptCost As String, NoBuzzerTab, BuzzerTab, OpenHourTab As DataTable, BuzzerHourRow As DataRow
        Dim TotalData As Double

        ' PeriodName joins the current year, month, day, hour, minute, second and millisecond into
        ' the suffix of the working table's name.
        PeriodName = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString
        ' MySQL's LAST_DAY gives the number of days in SelMonth of SelYear, for example 29 for
        ' February of a leap year. The working table then receives one row per day from 1 to
        ' NoDayInMonth, inserted one statement at a time.
        DataPeriod = objDB.List("SELECT DAY(LAST_DAY('" & SelYear.ToString & "-" & SelMonth.ToString & "-01')) As NoDay", objCnn)
        NoDayInMonth = DataPeriod.Rows(0).Item("NoDay")
        DummyTable = "DummyNoDay_" & PeriodName
        objDB.sqlExecute("create table " & DummyTable & " (DayData tinyint,MonthData tinyint, YearData smallint)", objCnn)
        For i = 1 To NoDayInMonth
            objDB.sqlExecute("insert into " & DummyTable & " (DayData,MonthData,YearData) values (" & i.ToString & "," & SelMonth.ToString & "," & SelYear.ToString & ")", objCnn)
        Next
        ' Both StartDate and EndDate are required. If either is blank, the filter becomes 0=1, so
        ' every sales query returns nothing, while the day list still yields one row per day with
        ' NULL sales. A ShopID of 0 or less removes the shop condition.
        If Trim(StartDate) <> "" And Trim(EndDate) <> "" Then
            filter = filter & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate <= " & EndDate
        Else
            filter = filter & " AND 0=1"
        End If
        If ShopID > 0 Then
            filter = filter & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Days are joined and grouped by day of month only. The date range decides which sales
        ' count, while SelMonth and SelYear only decide how many day rows exist, so a range
        ' spanning two months adds same-numbered days together. Without a shop filter, a day can
        ' produce one row per shop.
        SQLScript = "select * from " & DummyTable & " aa left outer join (select a.ShopID,DAYOFMONTH(a.SaleDate) As DayVal,count(*) As TotalBill," & _
                    "SUM(NoCustomer) As TotalCustomer," & _
                    "SUM(ReceiptTotalAmount) As TotalQty," & _
                    "SUM(ReceiptPayPrice) As TotalPay," & _
                    "SUM(ReceiptSalePrice) As TotalSale, " & _
                    "SUM(TransactionVAT) As TotalVAT, " & _
                    "SUM(ReceiptDiscount) As TotalDiscount," & _
                    "SUM(ReceiptPayPrice-ReceiptSalePrice) As TotalDiff," & _
                    "SUM(IF(ReceiptDiscount > 0,1,0)) As TotalBillDisc," & _
                    "SUM(IF(ReceiptPayPrice - ReceiptSalePrice <> 0,1,0)) As TotalBillRounding," & _
                    "SUM(IF(ServiceCharge>0,1,0)) As TotalBillSC," & _
                    "SUM(a.ServiceCharge) AS ServiceCharge," & _
                    "SUM(ServiceChargeVAT) As ServiceChargeVAT " & _
                    "from OrderTransaction a where a.ReceiptID>0 " & _
                    "AND a.TransactionStatusID=2 AND a.DocType IN (4,8) " & filter & " group by ShopID,DAYOFMONTH(a.SaleDate) ) bb ON aa.DayData=bb.DayVal order by aa.DayData"
        DataTab2 = objDB.List(SQLScript, objCnn)
        DataTab2.TableName = "MonthlySaleData"
        ResultData.Tables.Add(DataTab2)
        ' VoidData is grouped by ShopID and counts the receipts whose TransactionStatusID is not
        ' 2. Unlike the sales query, it has no DocType condition.
        SQLScript = "select ShopID,count(*) As TotalBillVoid,SUM(ReceiptTotalAmount) As TotalQtyVoid,SUM(ReceiptPayPrice) As TotalVoid from ordertransaction a where TransactionStatusID<>2 AND ReceiptID>0 " & filter & " group by ShopID"
        VoidTab = objDB.List(SQLScript, objCnn)
        VoidTab.TableName = "VoidData"
        ResultData.Tables.Add(VoidTab)
        ' Each payment's name and code come from the PayType matched by SmartCardType when one
        ' exists, and otherwise from the one matched by PayTypeID. TotalBill counts distinct
        ' transactions per pay type, so a bill split across two pay types counts once under each.
        SQLScript = "select ShopID,b.PayTypeID,IF(d.PayTypeCode is NULL,c.PayTypeCode,d.PayTypeCode) As PayTypeCode," & _
                    "IF(d.PayType is NULL, c.PayType, d.PayType) As PayTypeName,count(distinct a.TransactionID,a.ComputerID) As TotalBill," & _
                     "SUM(b.Amount) As TotalPay from  ordertransaction a left outer join paydetail b " & _
                     "ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                     "left outer join PayType c ON b.PayTypeID=c.TypeID left outer join PayType d ON b.SmartCardType=d.TypeID " & _
                     "where a.ReceiptID>0 AND a.TransactionStatusID=2 AND a.DocType IN (4,8) " & filter & " group by ShopID,b.PayTypeID,c.PayTypeCode,c.PayType,d.PayType,d.PayTypeCode order by c.PayTypeOrdering,d.PayTypeOrdering"
        PaymentTab = objDB.List(SQLScript, objCnn)
        PaymentTab.TableName = "PaymentData"
        ResultData.Tables.Add(PaymentTab)
        ' Group totals use the same line filters as the posted half of SaleReport. Because the
        ' joins are left outer, lines whose product, department or group is missing fall into a
        ' group with a NULL name.
        SQLScript = "select ProductGroupOrdering,ProductGroupCode,ProductGroupName,SUM(b.Amount) As TotalQty,SUM(c.SalePrice) As TotalSale from OrderTransaction a left outer join OrderDetail b ON a.TransactionID=b.TransactionID " & _
                   "AND a.ComputerID=b.ComputerID left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID left outer join Products p ON b.ProductID=p.ProductID " & _
                   "left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
                   "where a.TransactionStatusID=2 AND a.ReceiptID>0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.DocType IN (4,8) " & filter & " group by ProductGroupOrdering,ProductGroupCode,ProductGroupName order by ProductGroupOrdering"
        DeptTab = objDB.List(SQLScript, objCnn)
        DeptTab.TableName = "SaleByProductGroup"
        ResultData.Tables.Add(DeptTab)
        ' VAT defaults to 7 when no companyprofile row is found. The company looked up uses the
        ' shop's own ID, or 1 when ShopID is 0. VatRate only labels the VAT row, and the amount
        ' shown there is the summed TransactionVAT, not a rate applied here.
        VatRate = "7.00%"
        VatPercent = 7
        CompanyID = 1
        If ShopID > 0 Then
            CompanyID = ShopID
        End If
        CompanyTab = objDB.List("select * from companyprofile where CompanyID=" & CompanyID.ToString, objCnn)
        If CompanyTab.Rows.Count > 0 Then
            VatRate = CompanyTab.Rows(0).Item("CompanyVAT").ToString & "%"
            VatPercent = CompanyTab.Rows(0).Item("CompanyVAT")
        End If
        varGrandTotalQty = 0
        VatableTotalSale = 0
        SumAmount = 0
        TransactionDiff = 0
        GrandTotalQty = 0
        grandTotal = 0
        NoCus = 0
        GrandDiscount = 0
        GrandRounding = 0
        GrandQty = 0
        TotalNoCustomer = 0
        ServicesAmt = 0
        TotalNoBillSC = 0
        obj = System.DateTime.Now
        CurrentDay = obj.Day
        ' SummarySaleData stores every value as preformatted text. Property marks each row as H
        ' for a header, D for a detail line or S for a subtotal. Rows are added in display order,
        ' so sections can be reordered only by moving these blocks.
        DataTab = New DataTable
        DataTab.Columns.Add("Property", System.Type.GetType("System.String"))
        DataTab.Columns.Add("Description", System.Type.GetType("System.String"))
        DataTab.Columns.Add("Qty", System.Type.GetType("System.String"))
        DataTab.Columns.Add("TotalAmount", System.Type.GetType("System.String"))
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "H"
        DeptRow("Description") = "Day"
        DeptRow("Qty") = "#Bill/Avg"
        DeptRow("TotalAmount") = "Total Sale"
        DataTab.Rows.Add(DeptRow)
        ' Each day row shows "bills/average" and the day's pay total, so 40 bills and a TotalPay
        ' of 12000 show 40 and 300 in the configured formats. Days without sales leave both cells
        ' blank. The same loop also accumulates the monthly totals used by the rows below.
        For j = 0 To DataTab2.Rows.Count - 1
            DeptRow = DataTab.NewRow
            DeptRow("Property") = "D"
            DeptRow("Description") = DataTab2.Rows(j).Item("DayData").ToString
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalQty")) Then
                DeptRow("Qty") = CDbl(DataTab2.Rows(j).Item("TotalBill")).ToString(FormatObject.QtyFormat, Provider) & "/" & CDbl(DataTab2.Rows(j).Item("TotalPay") / DataTab2.Rows(j).Item("TotalBill")).ToString(FormatObject.NumericFormat, Provider)
            Else
                DeptRow("Qty") = ""
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalPay")) Then
                DeptRow("TotalAmount") = CDbl(DataTab2.Rows(j).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, Provider)
            Else
                DeptRow("TotalAmount") = ""
            End If
            DataTab.Rows.Add(DeptRow)

            ' VatableTotalSale sums ReceiptSalePrice and grandTotal sums ReceiptPayPrice, and
            ' their difference later becomes the rounding line. SumAmount holds the VAT total,
            ' GrandTotalQty the bill count and GrandQty the item quantity.
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalSale")) Then
                VatableTotalSale = VatableTotalSale + DataTab2.Rows(j).Item("TotalSale")
            End If

            If Not IsDBNull(DataTab2.Rows(j).Item("TotalPay")) Then
                grandTotal = grandTotal + DataTab2.Rows(j).Item("TotalPay")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalCustomer")) Then
                NoCus = NoCus + DataTab2.Rows(j).Item("TotalCustomer")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalBill")) Then
                GrandTotalQty = GrandTotalQty + DataTab2.Rows(j).Item("TotalBill")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalDiff")) Then
                TransactionDiff = TransactionDiff + DataTab2.Rows(j).Item("TotalDiff")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalDiscount")) Then
                GrandDiscount = GrandDiscount + DataTab2.Rows(j).Item("TotalDiscount")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalVAT")) Then
                SumAmount = SumAmount + DataTab2.Rows(j).Item("TotalVAT")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalQty")) Then
                GrandQty = GrandQty + DataTab2.Rows(j).Item("TotalQty")
            End If
            ' TotalNoCustomer here accumulates the number of bills with a discount, which becomes
            ' the quantity on the Total Discount row. GrandRounding counts the bills whose paid
            ' and sale amounts differ.
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalBillDisc")) Then
                TotalNoCustomer = TotalNoCustomer + DataTab2.Rows(j).Item("TotalBillDisc")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalBillRounding")) Then
                GrandRounding = GrandRounding + DataTab2.Rows(j).Item("TotalBillRounding")
            End If

            If Not IsDBNull(DataTab2.Rows(j).Item("ServiceCharge")) Then
                ServicesAmt = ServicesAmt + DataTab2.Rows(j).Item("ServiceCharge")
            End If
            If Not IsDBNull(DataTab2.Rows(j).Item("TotalBillSC")) Then
                TotalNoBillSC = TotalNoBillSC + DataTab2.Rows(j).Item("TotalBillSC")
            End If

        Next
        ' The Total PLU amount backs VAT and service charge out of the sale total and adds the
        ' discount back. Sales of 10700, VAT of 700, a discount of 500 and no service charge give
        ' 10500.
        varGrandTotalQty = VatableTotalSale - SumAmount + GrandDiscount - ServicesAmt

        DeptRow = DataTab.NewRow
        DeptRow("Property") = "S"
        DeptRow("Description") = "Total"
        ' The average per bill is left blank when there were no bills, so no division by zero
        ' takes place.
        DeptRow("Qty") = GrandTotalQty.ToString(FormatObject.QtyFormat, Provider) & "/" & If(GrandTotalQty <> 0, (grandTotal / GrandTotalQty).ToString(FormatObject.NumericFormat, Provider), "")
        DeptRow("TotalAmount") = grandTotal.ToString(FormatObject.CurrencyFormat, Provider)
        DataTab.Rows.Add(DeptRow)

        DeptRow = DataTab.NewRow
        DeptRow("Property") = "H"
        DeptRow("Description") = "Description"
        DeptRow("Qty") = "Qty"
        DeptRow("TotalAmount") = "Total"
        DataTab.Rows.Add(DeptRow)
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "D"
        DeptRow("Description") = "Total PLU"
        DeptRow("Qty") = GrandQty.ToString(FormatObject.QtyFormat, Provider)
        DeptRow("TotalAmount") = varGrandTotalQty.ToString(FormatObject.CurrencyFormat, Provider)

        DataTab.Rows.Add(DeptRow)

        DeptRow = DataTab.NewRow
        DeptRow("Property") = "D"
        DeptRow("Description") = "VAT " & VatRate
        DeptRow("Qty") = ""
        DeptRow("TotalAmount") = SumAmount.ToString(FormatObject.CurrencyFormat, Provider)

        DataTab.Rows.Add(DeptRow)
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "D"
        DeptRow("Description") = "Total Discount"
        DeptRow("Qty") = TotalNoCustomer.ToString(FormatObject.QtyFormat, Provider)
        DeptRow("TotalAmount") = (-GrandDiscount).ToString(FormatObject.CurrencyFormat, Provider)

        DataTab.Rows.Add(DeptRow)

        ' The service charge row appears only when some charge was recorded.
        If ServicesAmt > 0 Then
            DeptRow = DataTab.NewRow
            DeptRow("Property") = "D"
            DeptRow("Description") = "Service Charge"
            DeptRow("Qty") = TotalNoBillSC.ToString(FormatObject.QtyFormat, Provider)
            DeptRow("TotalAmount") = ServicesAmt.ToString(FormatObject.CurrencyFormat, Provider)
            DataTab.Rows.Add(DeptRow)
        End If

        ' Rounding is the paid total minus the sale total, shown only when it is not zero. Paid
        ' 10702 against a sale of 10700 shows 2, with GrandRounding as the bill count.
        If (grandTotal - VatableTotalSale) <> 0 Then
            DeptRow = DataTab.NewRow
            DeptRow("Property") = "D"
            DeptRow("Description") = "Total Rounding"
            DeptRow("Qty") = GrandRounding.ToString(FormatObject.QtyFormat, Provider)
            DeptRow("TotalAmount") = (grandTotal - VatableTotalSale).ToString(FormatObject.CurrencyFormat, Provider)

            DataTab.Rows.Add(DeptRow)
        End If

        DeptRow = DataTab.NewRow
        DeptRow("Property") = "D"
        DeptRow("Description") = "Total Sale"
        DeptRow("Qty") = GrandTotalQty.ToString(FormatObject.QtyFormat, Provider)
        DeptRow("TotalAmount") = grandTotal.ToString(FormatObject.CurrencyFormat, Provider)

        DataTab.Rows.Add(DeptRow)
        VoidTotalBill = 0
        VoidAmt = 0
        ' VoidTab is grouped by ShopID, but only its first row is read. For a single shop, that
        ' row holds the whole void total.
        If VoidTab.Rows.Count > 0 Then
            If Not IsDBNull(VoidTab.Rows(0).Item("TotalBillVoid")) Then
                VoidTotalBill = VoidTotalBill + VoidTab.Rows(0).Item("TotalBillVoid")
            End If
            If Not IsDBNull(VoidTab.Rows(0).Item("TotalVoid")) Then
                VoidAmt = VoidAmt + VoidTab.Rows(0).Item("TotalVoid")
            End If
        End If
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "D"
        DeptRow("Description") = "Voided Bill(s)"
        DeptRow("Qty") = (VoidTotalBill).ToString(FormatObject.QtyFormat, Provider)
        DeptRow("TotalAmount") = (VoidAmt).ToString(FormatObject.CurrencyFormat, Provider)

        DataTab.Rows.Add(DeptRow)
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "H"
        DeptRow("Description") = "Pay Type"
        DeptRow("Qty") = "Qty"
        DeptRow("TotalAmount") = "Total"
        DataTab.Rows.Add(DeptRow)
        TotalPaymentBill = 0
        GrandPayment = 0
        ' Payment rows are listed in the query's order. TotalPaymentBill adds up the per-type bill
        ' counts, so a bill paid two ways adds 2 to the Total Payment quantity.
        For j = 0 To PaymentTab.Rows.Count - 1
            DeptRow = DataTab.NewRow
            DeptRow("Property") = "D"
            DeptRow("Description") = PaymentTab.Rows(j).Item("PayTypeName")
            If Not IsDBNull(PaymentTab.Rows(j).Item("TotalBill")) Then
                DeptRow("Qty") = CDbl(PaymentTab.Rows(j).Item("TotalBill")).ToString(FormatObject.QtyFormat, Provider)
                TotalPaymentBill = TotalPaymentBill + PaymentTab.Rows(j).Item("TotalBill")
            Else
                DeptRow("Qty") = ""
            End If
            If Not IsDBNull(PaymentTab.Rows(j).Item("TotalPay")) Then
                DeptRow("TotalAmount") = CDbl(PaymentTab.Rows(j).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, Provider)
                GrandPayment = GrandPayment + PaymentTab.Rows(j).Item("TotalPay")

            Else
                DeptRow("TotalAmount") = ""
            End If
            DataTab.Rows.Add(DeptRow)

        Next
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "S"
        DeptRow("Description") = "Total Payment"
        DeptRow("Qty") = TotalPaymentBill.ToString(FormatObject.QtyFormat, Provider)
        DeptRow("TotalAmount") = GrandPayment.ToString(FormatObject.CurrencyFormat, Provider)

        DataTab.Rows.Add(DeptRow)
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "H"
        DeptRow("Description") = "Group Name"
        DeptRow("Qty") = "Qty"
        DeptRow("TotalAmount") = "Total Sale"
        DataTab.Rows.Add(DeptRow)
        Dept_GrandTotal = 0
        Dept_GroupQty = 0
        ' A group with a NULL TotalSale gets blank cells and adds nothing to the Summary row.
        ' Otherwise both its quantity and its sale feed the Summary row.
        For j = 0 To DeptTab.Rows.Count - 1
            DeptRow = DataTab.NewRow
            DeptRow("Property") = "D"
            DeptRow("Description") = DeptTab.Rows(j).Item("ProductGroupName")
            If Not IsDBNull(DeptTab.Rows(j).Item("TotalSale")) Then
                DeptRow("Qty") = CDbl(DeptTab.Rows(j).Item("TotalQty")).ToString(FormatObject.QtyFormat, Provider)
                DeptRow("TotalAmount") = CDbl(DeptTab.Rows(j).Item("TotalSale")).ToString(FormatObject.CurrencyFormat, Provider)
                Dept_GrandTotal = Dept_GrandTotal + DeptTab.Rows(j).Item("TotalSale")
                Dept_GroupQty = Dept_GroupQty + DeptTab.Rows(j).Item("TotalQty")
            Else
                DeptRow("Qty") = ""
                DeptRow("TotalAmount") = ""
            End If
            DataTab.Rows.Add(DeptRow)

        Next
        DeptRow = DataTab.NewRow
        DeptRow("Property") = "S"
        DeptRow("Description") = "Summary"
        DeptRow("Qty") = Dept_GroupQty.ToString(FormatObject.QtyFormat, Provider)
        DeptRow("TotalAmount") = Dept_GrandTotal.ToString(FormatObject.CurrencyFormat, Provider)
        DataTab.Rows.Add(DeptRow)

        DataTab.TableName = "SummarySaleData"
        ResultData.Tables.Add(DataTab)
        JsonData = Newtonsoft.Json.JsonConvert.SerializeObject(ResultData)
        ' The working day table is read only by the MonthlySaleData query and is dropped here at
        ' the end of the run.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyTable, objCnn)
        Return "Success"
    End Function

End Class
