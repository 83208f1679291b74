Imports System.Configuration
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Report
Imports BackOfficeClass.Member
Imports BackOfficeClass.Configuration
Imports BackOfficeClass.Product
Imports BackOfficeClass.Audit
Imports POSControl
Imports CouponManage
Imports VoucherManage
Imports CommonClass
Imports System.Drawing
Imports Microsoft.VisualBasic
Imports pRoMiSeLanguage.Language

Imports Newtonsoft.Json
Imports Excel
Imports BackOfficeClass
Imports CostingClass
Imports ProductPriceClass

Imports MySql.Data.MySqlClient.MySqlConnection
Imports CybeTixPOSDBSQLFront
Imports PreGenDataSQL

Imports Microsoft.Office.Interop

Partial Public Class GenReports

#Region "Clock In/ Clock Out Report"

    ''' <summary>
    ''' Builds a display report of staff working sessions and adds two tables to ResultData:
    ''' "ColumnData" holds one header row and "DataOutput" holds one row per session. ResultData
    ''' must already be a DataSet with no tables of those names, because Tables.Add is called on it
    ''' and a DataSet rejects duplicate table names. StartDate and EndDate are pasted into the SQL
    ''' as written, so each must arrive as a complete SQL date expression, quoted if it is a
    ''' literal.
    ''' </summary>
    Public Function ClockInOutReport(ByRef ResultData As DataSet, ByVal StartDate As String, ByVal EndDate As String, _
                                ByVal ShopID As Integer, ByVal AccountID As Integer, ByVal OrderByString As String, _
                                ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim objFormatData As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)

        ' ci formats every date and time below, so month names follow FormatObject.CultureString
        ' rather than the thread's culture.
        Dim ci As New CultureInfo(FormatObject.CultureString)
        Dim WhereClass As String = ""
        Dim OrderByClass As String


        Dim Result As String
        Dim sSql As String


        Dim dtQuery As DataTable
        Dim PropertyDataTable As DataTable

        Dim strKey As String = ""
        Dim i As Integer

        Dim MaxShiftUseStartEndDate As Integer = 0

        PropertyDataTable = New DataTable
        ' The numeric PropertyValue of this program property picks the report mode. 2 filters by
        ' StartTime and shows separate in and out dates. 1 shows StaffIDNumber instead of
        ' StaffCode. A missing row or a non-numeric value leaves 0, which gives the SessionDate
        ' layout with StaffCode.
        PropertyDataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=11 AND KeyID=1", objCnn)
        If PropertyDataTable.Rows.Count > 0 Then
            If IsNumeric(PropertyDataTable.Rows(0).Item("PropertyValue")) Then
                MaxShiftUseStartEndDate = CInt(PropertyDataTable.Rows(0).Item("PropertyValue"))
            End If
        End If


        ' A ShopID of 0 or below adds no shop condition, so sessions from every product level are
        ' listed.
        If ShopID > 0 Then
            WhereClass += " AND a.ProductLevelID IN (" & ShopID.ToString & ")"
        End If

        ' Both bounds are needed; if either is empty, no date filter is applied. The range
        ' includes the start and excludes the end, so covering one whole day needs the end to be
        ' the next day's start.
        If StartDate <> "" And EndDate <> "" Then
            If MaxShiftUseStartEndDate = 2 Then
                WhereClass += " AND (a.StartTime >= " & StartDate & " AND a.StartTime < " & EndDate & ")"
            Else
                WhereClass += " AND (a.SessionDate >= " & StartDate & " AND a.SessionDate < " & EndDate & ")"
            End If
        End If


        Dim strInnerTable As String = ""
        ' The inner join drops staff who have no StaffExtData row. It is added only when AccountID
        ' is positive, so unfiltered reports still include those staff.
        If AccountID > 0 Then
            strInnerTable = " inner join StaffExtData ext ON s.StaffID=ext.StaffID "
            WhereClass += " AND ext.AccountID=" & AccountID.ToString
        End If


        OrderByClass = " pl.ProductLevelCode,pl.ProductLevelID,a.StartTime"


        ' A nonblank OrderByString replaces the default ordering completely and goes into the SQL
        ' unchanged, so it must be a valid ORDER BY list using the aliases a, pl and s.
        If Trim(OrderByString) <> "" Then
            OrderByClass = OrderByString
        End If

        ' "where 0=0" lets every optional condition built above start with AND.
        sSql = "select a.*,pl.ProductLevelName,pl.ProductLevelCode,CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS StaffFullName,s.StaffCode,s.StaffIDNumber " & _
                " from StaffWorkingSession a inner join ProductLevel pl ON a.ProductLevelID=pl.ProductLevelID inner join Staffs s ON a.StaffID=s.StaffID " & _
                strInnerTable & _
                " where 0=0 " & WhereClass & " Order By " & OrderByClass


        dtQuery = objDB.List(sSql, objCnn)

        Dim myValueTable As New DataTable
        Dim myColumnTable As New DataTable

        myValueTable.Columns.Clear()
        myColumnTable.Columns.Clear()

        ' Both tables get the same columns so the header row and the data rows line up by name.
        ' Property is left unset on the header row and set to 0 on data rows.
        myValueTable.Columns.Add("Property", System.Type.GetType("System.Int32"))
        myColumnTable.Columns.Add("Property", System.Type.GetType("System.Int32"))

        If MaxShiftUseStartEndDate = 2 Then
            For i = 1 To 8
                myValueTable.Columns.Add("Col" & i.ToString, Type.GetType("System.String"))
                myColumnTable.Columns.Add("Col" & i.ToString, Type.GetType("System.String"))
            Next
        Else
            For i = 1 To 7
                myValueTable.Columns.Add("Col" & i.ToString, Type.GetType("System.String"))
                myColumnTable.Columns.Add("Col" & i.ToString, Type.GetType("System.String"))
            Next
        End If


        Dim drNew As DataRow
        drNew = myValueTable.NewRow
        ' LangID 2 gets the Thai header texts and any other LangID gets the English ones. The mode
        ' decides between eight columns, with separate in and out dates, and seven columns, with
        ' one date.
        If MaxShiftUseStartEndDate = 2 Then
            If LangID = 2 Then
                drNew("Col1") = "รหัสสาขา"
                drNew("Col2") = "ชื่อสาขา"
                drNew("Col3") = "รหัสพนักงาน"
                drNew("Col4") = "ชื่อพนักงาน"
                drNew("Col5") = "วันที่เข้างาน"
                drNew("Col6") = "เวลาเข้างาน"
                drNew("Col7") = "วันที่ออกงาน"
                drNew("Col8") = "เวลาออกงาน"
            Else
                drNew("Col1") = "Shop Code"
                drNew("Col2") = "Shop Name"
                drNew("Col3") = "Staff Code"
                drNew("Col4") = "Staff Name"
                drNew("Col5") = "Date In"
                drNew("Col6") = "Time In"
                drNew("Col7") = "Date Out"
                drNew("Col8") = "Time Out"
            End If
        Else
            If LangID = 2 Then
                drNew("Col1") = "รหัสสาขา"
                drNew("Col2") = "ชื่อสาขา"
                drNew("Col3") = "รหัสพนักงาน"
                drNew("Col4") = "ชื่อพนักงาน"
                drNew("Col5") = "วันที่"
                drNew("Col6") = "เวลาเข้างาน"
                drNew("Col7") = "เวลาออกงาน"
            Else
                drNew("Col1") = "Shop Code"
                drNew("Col2") = "Shop Name"
                drNew("Col3") = "Staff Code"
                drNew("Col4") = "Staff Name"
                drNew("Col5") = "Date"
                drNew("Col6") = "Time In"
                drNew("Col7") = "Time Out"
            End If
        End If


        ' The header row goes into myValueTable, which is later named "ColumnData". The session
        ' rows go into myColumnTable, which is later named "DataOutput".
        myValueTable.Rows.Add(drNew)

        Dim iRow As Integer = 0
        Dim strLastKey As String = ""
        Dim strSearchItemGroup As String = "-1"

        For i = 0 To dtQuery.Rows.Count - 1

            drNew = myColumnTable.NewRow
            drNew(0) = 0

            drNew("Col1") = dtQuery.Rows(i).Item("ProductLevelCode")
            drNew("Col2") = dtQuery.Rows(i).Item("ProductLevelName")

            ' Only mode 1 shows StaffIDNumber, and it shows an empty string when that column is
            ' NULL. Every other mode shows StaffCode.
            If MaxShiftUseStartEndDate = 1 Then
                If Not IsDBNull(dtQuery.Rows(i).Item("StaffIDNumber")) Then
                    drNew("Col3") = dtQuery.Rows(i).Item("StaffIDNumber")
                Else
                    drNew("Col3") = ""
                End If
            Else
                drNew("Col3") = dtQuery.Rows(i).Item("StaffCode")
            End If


            drNew("Col4") = dtQuery.Rows(i).Item("StaffFullName")

            If MaxShiftUseStartEndDate = 2 Then
                ' In mode 2, StartTime supplies both the in date and the in time, and EndTime
                ' supplies both out values. A session that starts at 22:15 and ends at 06:30 the
                ' next morning therefore shows different dates in Col5 and Col7.
                drNew("Col5") = CDate(dtQuery.Rows(i).Item("StartTime")).ToString("dd MMMM yyyy", ci)
                drNew("Col6") = CDate(dtQuery.Rows(i).Item("StartTime")).ToString("HH:mm:ss", ci)
                ' A session whose EndTime is NULL shows "-" in its out columns instead of calling
                ' CDate on DBNull.
                If Not IsDBNull(dtQuery.Rows(i).Item("EndTime")) Then
                    drNew("Col7") = CDate(dtQuery.Rows(i).Item("EndTime")).ToString("dd MMMM yyyy", ci)
                    drNew("Col8") = CDate(dtQuery.Rows(i).Item("EndTime")).ToString("HH:mm:ss", ci)
                Else
                    drNew("Col7") = "-"
                    drNew("Col8") = "-"
                End If
            Else
                ' Other modes take the single date from SessionDate and only clock times from
                ' StartTime and EndTime, so an overnight session shows its out time under the
                ' session's date. "HH" gives 24-hour times, so 2:05:09 PM prints as 14:05:09.
                drNew("Col5") = CDate(dtQuery.Rows(i).Item("SessionDate")).ToString("dd MMMM yyyy", ci)
                drNew("Col6") = CDate(dtQuery.Rows(i).Item("StartTime")).ToString("HH:mm:ss", ci)
                If Not IsDBNull(dtQuery.Rows(i).Item("EndTime")) Then
                    drNew("Col7") = CDate(dtQuery.Rows(i).Item("EndTime")).ToString("HH:mm:ss", ci)
                Else
                    drNew("Col7") = "-"
                End If
            End If

            myColumnTable.Rows.Add(drNew)

        Next



        ' Callers find the header and data tables by these names.
        myValueTable.TableName = "ColumnData"
        ResultData.Tables.Add(myValueTable)

        myColumnTable.TableName = "DataOutput"
        ResultData.Tables.Add(myColumnTable)


        Return Result
    End Function

    ''' <summary>
    ''' Applies the same filters as ClockInOutReport but hands back the raw rows, replacing whatever
    ''' table ResultData held. StartTime and EndTime are renamed ClockInTime and ClockOutTime, and
    ''' every row gets a constant AlreadyProcess column of 0. No language-specific formatting is
    ''' done here.
    ''' </summary>
    Public Function ClockInOutExport(ByRef ResultData As DataTable, ByVal StartDate As String, ByVal EndDate As String, _
                                ByVal ShopID As Integer, ByVal AccountID As Integer, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As String


        Dim WhereClass As String = ""
        Dim OrderByClass As String


        Dim Result As String
        Dim sSql As String


        Dim PropertyDataTable As DataTable

        Dim strKey As String = ""

        Dim MaxShiftUseStartEndDate As Integer = 0

        PropertyDataTable = New DataTable
        ' This reads the same property as ClockInOutReport, so the export uses the same date
        ' column and therefore selects the same sessions as the report.
        PropertyDataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=11 AND KeyID=1", objCnn)
        If PropertyDataTable.Rows.Count > 0 Then
            If IsNumeric(PropertyDataTable.Rows(0).Item("PropertyValue")) Then
                MaxShiftUseStartEndDate = CInt(PropertyDataTable.Rows(0).Item("PropertyValue"))
            End If
        End If


        If ShopID > 0 Then
            WhereClass += " AND a.ProductLevelID IN (" & ShopID.ToString & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            If MaxShiftUseStartEndDate = 2 Then
                WhereClass += " AND (a.StartTime >= " & StartDate & " AND a.StartTime < " & EndDate & ")"
            Else
                WhereClass += " AND (a.SessionDate >= " & StartDate & " AND a.SessionDate < " & EndDate & ")"
            End If
        End If


        Dim strInnerTable As String = ""
        If AccountID > 0 Then
            strInnerTable = " inner join StaffExtData ext ON s.StaffID=ext.StaffID "
            WhereClass += " AND ext.AccountID=" & AccountID.ToString
        End If


        ' The default order groups rows by shop code, then shop ID, then clock-in time; a nonblank
        ' OrderByString replaces it as in the report.
        OrderByClass = " pl.ProductLevelCode,pl.ProductLevelID,a.StartTime"


        If Trim(OrderByString) <> "" Then
            OrderByClass = OrderByString
        End If

        sSql = "select a.ProductLevelID,pl.ProductLevelCode,a.StaffID,s.StaffCode,s.StaffIDNumber,s.StaffFirstName,s.StaffLastName, " & _
                " a.SessionDate,StartTime As ClockInTime,EndTime AS ClockOutTime, 0 as AlreadyProcess" & _
                " from StaffWorkingSession a inner join ProductLevel pl ON a.ProductLevelID=pl.ProductLevelID inner join Staffs s ON a.StaffID=s.StaffID " & _
                strInnerTable & _
                " where  0=0  " & WhereClass & " Order By " & OrderByClass


        ResultData = objDB.List(sSql, objCnn)

        Return Result
    End Function


#End Region

    ''' <summary>
    ''' Sums sold lines per product under the product "new groups" of type NewGroupTypeID and
    ''' returns that table. Pay-type totals for the same filter go to PaymentResult, and
    ''' credit-money payment totals go to PayByCreditMoney. The method builds three MySQL temporary
    ''' tables on objCnn and joins them in the main query, so every statement must run on that one
    ''' connection, since temporary tables are visible only to the session that created them.
    ''' </summary>
    Public Function SaleReportByNewGroup(ByVal NewGroupTypeID As Integer, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, _
                                        ByVal StartDate As String, ByVal EndDate As String, _
                                        ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable


        Dim WhereClassNoLanguage As String = ""

        Dim WhereClassPrePay As String
        Dim WhereClassSaleDetail As String
        Dim InnerTableTable As String = ""
        Dim ByFieldStr As String

        Dim objBo As New BackOfficeClass.Configuration.CPreferences
        Dim PreferenceTable As DataTable
        Dim ShopCodeStr As String
        Dim PS As String
        Dim i As Integer


        ' When the first preference row has ImportDataToCopyTable = 1, every table name below gets
        ' the shop ID, zero-padded to four digits, as a suffix. ShopID 7 gives "0007", so
        ' OrderTransaction becomes OrderTransaction0007. An ID of four or more digits is used
        ' unpadded, because the loop then runs zero times.
        PreferenceTable = objBo.PropertyInfo(1, objCnn)
        If PreferenceTable.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim TempStr As String = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                TempStr = TempStr & "0"
            Next
            ShopCodeStr = TempStr & ShopID.ToString
        Else
            ShopCodeStr = ""
        End If


        ' The transaction filter applies only when both IDs are positive, because a transaction is
        ' identified by the TransactionID and ComputerID pair.
        If TransactionID > 0 And ComputerID > 0 Then
            WhereClassNoLanguage &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        ' There are three filter strings because the queries differ. WhereClassPrePay uses bare
        ' ShopID and PayDate for the credit-money query. WhereClassSaleDetail feeds only
        ' DummySaleBeforeVAT and never receives the transaction filter.
        If ShopID > 0 Then
            WhereClassNoLanguage &= " AND a.ShopID IN (" & ShopID.ToString & ")"
            WhereClassPrePay &= " AND ShopID IN (" & ShopID.ToString & ")"
            WhereClassSaleDetail &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            WhereClassNoLanguage &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

            WhereClassPrePay &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            WhereClassSaleDetail &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

        End If


        ' With neither a shop nor a date filter, the credit-money query and DummySaleBeforeVAT get
        ' an always-false condition and stay empty. The main report then returns no lines either,
        ' because it inner joins DummySaleBeforeVAT.
        If Trim(WhereClassPrePay) = "" Then
            WhereClassPrePay = " AND 0=1"
            WhereClassSaleDetail = " AND 0=1"
        End If

        ByFieldStr = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        Dim PaySql As String
        PaySql = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" _
                & ShopCodeStr _
                & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & WhereClassPrePay _
                & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        ' Only credit-money rows with CreditMoneyStatusID 2 are totalled, with one row per pay
        ' type.
        PayByCreditMoney = objDB.List(PaySql, objCnn)

        Dim DummyTableSql As String
        ' DummySaleReport stores, for each transaction and VAT type, the sum of line SalePrice.
        ' ReportSql joins it as f on VATType as well, so f.TotalProductSale is the denominator
        ' used to share transaction-level amounts among lines of the same VAT type.
        DummyTableSql = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice " & _
                        "FROM OrderTransaction" _
                        & ShopCodeStr _
                        & " a, OrderDetail" _
                        & ShopCodeStr _
                        & " b, OrderDiscountDetail" _
                        & ShopCodeStr _
                        & " c" & _
                        " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                        " AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID" & _
                        " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) " & WhereClassNoLanguage & _
                        " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

        ' Dropping first clears a table left on this connection by an earlier call, because CREATE
        ' TEMPORARY TABLE fails when the name already exists.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)

        objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)

        objDB.sqlExecute("insert into DummySaleReport " & DummyTableSql, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleBeforeVAT", objCnn)

        ' Each line's value before VAT is its TotalRetailPrice when OrderStatusID is 1 and 0 when
        ' it is 5. Status 5 lines therefore stay in the join but take no part in sharing the
        ' service charge.
        DummyTableSql = "select a.transactionid,a.computerid,b.OrderDetailID,b.HasServiceCharge,IF(b.OrderStatusID = 1,c.TotalRetailPrice,0) AS SalePriceBeforeVAT  FROM ordertransaction" _
                        & ShopCodeStr _
                        & " a, orderdetail" _
                        & ShopCodeStr _
                        & " b , orderdiscountdetail" _
                        & ShopCodeStr _
                        & " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                        " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 " & WhereClassSaleDetail

        objDB.sqlExecute("create temporary table DummySaleBeforeVAT (TransactionID int, ComputerID int, OrderDetailID int, HasServiceCharge int, SaleBeforeVAT decimal(18,6))", objCnn)
        ' The primary key keeps one row per order line, so the later join to aa cannot multiply a
        ' line's sums.
        objDB.sqlExecute("ALTER TABLE DummySaleBeforeVAT ADD PRIMARY KEY (TransactionID,ComputerID,OrderDetailID)", objCnn)
        objDB.sqlExecute("insert into DummySaleBeforeVAT " & DummyTableSql, objCnn)

        ' Only lines with HasServiceCharge = 1 are summed, which gives the base over which a
        ' transaction's ServiceCharge and ServiceChargeVAT are split.
        DummyTableSql = "select transactionid,computerid,sum(SaleBeforeVAT) as TotalSaleBeforeVAT from DummySaleBeforeVAT WHERE HasServiceCharge=1 GROUP BY TransactionID,ComputerID"

        objDB.sqlExecute("create temporary table DummyServiceCharge (TransactionID int, ComputerID int, TotalSaleBeforeVAT decimal(18,6))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyServiceCharge ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("insert into DummyServiceCharge " & DummyTableSql, objCnn)


        ' The service charge is shared in proportion to each line's value before VAT. A line with
        ' aa.SaleBeforeVAT 200 in a transaction whose bb.TotalSaleBeforeVAT is 800 and whose
        ' ServiceCharge is 40 gets 200*40/800 = 10, and lines with HasServiceCharge 0 get 0.
        ' Unmapped products get group ID 0 and placeholder text, and the "is NULL" test on
        ' ProductNewGroupType keeps them while excluding groups of other types.
        Dim ReportSql As String
        ' For a VATType 1 line with nonzero TransactionVAT, ProductVAT is the line's share of
        ' TransactionVAT − TransactionExcludeVAT − ServiceChargeVAT, and that share is subtracted
        ' from SalePriceBeforeVAT. A line with SalePrice 500 out of TotalProductSale 1000 and a
        ' difference of 70 gets ProductVAT 35 and SalePriceBeforeVAT 465 when no
        ' OtherAmountDiscount applies. VATType 2 lines carry their share of TransactionExcludeVAT
        ' as ProductVAT, or add that share to SalePriceBeforeVAT when TransactionVAT is 0.
        ' OtherAmountDiscount is split the same way: 50 on that 500 line gives
        ' CompensateOtherDiscount 25.
        ReportSql = "SELECT IF(pg.ProductNewGroupID is NULL,0,pg.ProductNewGroupID) AS ProductGroupID,p.ProductCode AS ProductDeptCode, p.ProductName AS ProductDeptName,IF(pg.ProductNewGroupCode is NULL,'No Mappping',pg.ProductNewGroupCode) AS ProductGroupCode,IF(pg.ProductNewGroupName is NULL,'No Mapping',pg.ProductNewGroupName) AS ProductGroupName," & _
                     "SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT," & _
                     "SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(c.SalePrice) AS SalePrice, SUM(a.TransactionVAT-a.TransactionExcludeVAT) AS TransactionIncludeVAT,  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), " & _
                     "IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT " & _
                     "FROM ordertransaction" _
                     & ShopCodeStr _
                     & " a inner join orderdetail" _
                     & ShopCodeStr _
                     & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" _
                     & ShopCodeStr _
                     & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType inner join DummySaleBeforeVAT aa ON a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID   " & _
                     "left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID " & _
                     "WHERE a.ReceiptID > 0 " & _
                     "AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 AND (pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " OR pg.ProductNewGroupType is NULL) " & WhereClassNoLanguage & _
                     "  GROUP BY pg.ProductNewGroupID,p.ProductCode,pg.ProductNewGroupCode, p.ProductName,pg.ProductNewGroupName ORDER BY pg.ProductNewGroupOrdering,p.ProductCode"


        Dim PaymentSql As String

        ' Payments are grouped by pay type together with IsSale and IsVAT. TotalPayDiscount rounds
        ' each payment's discount to 2 decimals before summing, so 105 at 3 percent adds 3.15.
        PaymentSql = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt" & _
                     " from ordertransaction" _
                     & ShopCodeStr _
                     & " a, paydetail" _
                     & ShopCodeStr _
                     & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & WhereClassNoLanguage & _
                     " group by b.PayTypeID,c.PayType,IsSale, IsVAT order by b.PayTypeID,c.PayType,IsSale DESC"


        PaymentResult = objDB.List(PaymentSql, objCnn)

        Dim Data As DataTable
        ' The report query reads all three temporary tables, so it must run before the drops
        ' below.
        Data = objDB.List(ReportSql, objCnn)


        ' The temporary tables are dropped once Data has been read. If a query fails before this
        ' point, the tables remain until the next call's initial drops or until the session ends.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)


        ' Only outputString and grandTotal are reset here; the computed figures are in the
        ' returned table.
        outputString = ""
        grandTotal = 0

        Return Data
    End Function

    ''' <summary>
    ''' Returns total reward points per point-type group and shop, ordered by shop and then by
    ''' group, and fills ShopData with the shop rows the report covers. A ShopID of "0" means every
    ''' product level returned by CCategory.GetProductLevel(-999). Any other value is taken as a
    ''' single ID, and that ProductLevel row is loaded.
    ''' </summary>
    Public Function RedeemRewardSummaryReport(ByRef ShopData As DataTable, ByVal ShopID As String, ByVal LangID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim WhereClause As String = ""
        Dim sSql As String
        Dim Data As DataTable

        Dim i As Integer

        Dim strProductLevel As String = ""

        If ShopID = "0" Then
            Dim PCate As New CCategory

            ShopData = PCate.GetProductLevel(-999, objCnn)

            ' Each ID is appended after a comma. Prepending "0" turns ",3,5" into "0,3,5", a valid
            ' IN list, without trimming the first comma. If GetProductLevel returns no rows, the
            ' string stays empty and no shop filter is applied.
            For i = 0 To ShopData.Rows.Count - 1
                strProductLevel &= "," & ShopData.Rows(i).Item("ProductLevelID").ToString
            Next

            If strProductLevel <> "" Then
                strProductLevel = "0" & strProductLevel
            End If

        Else
            strProductLevel = ShopID.ToString

            ShopData = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)

        End If


        If strProductLevel <> "" Then
            WhereClause &= " AND ShopID IN (" & strProductLevel & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            WhereClause &= " AND (PointDate >= " & StartDate & " and PointDate < " & EndDate & ")"
        End If

        ' The left joins keep history rows whose point type or group is missing; their points are
        ' summed under a NULL PointTypeGroup.
        sSql = "select b.PointTypeGroup,PointTypeGroupName,a.ShopID,SUM(TotalPoint) As TotalPoint from rewardpointhistory a left outer join rewardpointtype b ON a.PointType=b.PointTypeID left outer join rewardpointgroup c ON b.PointTypeGroup=c.PointTypeGroupID where 0=0 " & WhereClause & " group by b.PointTypeGroup,PointTypeGroupName,a.ShopID order by a.ShopID,PointTypeGroup"

        Data = objDB.List(sSql, objCnn)

        Return Data

    End Function

    ''' <summary>
    ''' Returns every reward-point history row with its point type, group, member, staff and shop
    ''' details, ordered by HistoryDateTime. A ShopID of "0" means all shops. Any other value goes
    ''' straight into an IN list, so a comma-separated value such as "3,5" also works.
    ''' </summary>
    Public Function RedeemRewardDetailReport(ByVal PointTypeGroup As Integer, ByVal ShopID As String, ByVal LangID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim WhereClause As String = ""
        Dim sSql As String
        Dim Data As DataTable

        If ShopID <> "0" Then
            WhereClause &= " AND ShopID IN (" & ShopID & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            WhereClause &= " AND (PointDate >= " & StartDate & " and PointDate < " & EndDate & ")"
        End If

        ' Because b.PointTypeGroup is tested in the WHERE clause, choosing a group drops history
        ' rows that have no point type. A PointTypeGroup of 0 or below adds no test, so those rows
        ' are kept.
        If PointTypeGroup > 0 Then
            WhereClause &= " AND b.PointTypeGroup=" & PointTypeGroup.ToString
        End If

        sSql = "select a.*,b.*,c.*,m.MemberCode,MemberFirstName,MemberLastName,s.StaffCode,s.StaffFirstName,s.StaffLastName,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName from rewardpointhistory a left outer join rewardpointtype b ON a.PointType=b.PointTypeID left outer join rewardpointgroup c ON b.PointTypeGroup=c.PointTypeGroupID left outer join Members m ON a.MemberID=m.MemberID left outer join Staffs s ON a.StaffID=s.StaffID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where 0=0 " & WhereClause & " order by HistoryDateTime"

        Data = objDB.List(sSql, objCnn)

        Return Data

    End Function

End Class
