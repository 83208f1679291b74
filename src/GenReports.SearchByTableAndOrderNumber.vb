Imports MySql.Data.MySqlClient

Imports POSMySQL
Imports BackOfficeClass

Partial Public Class GenReports

    ''' <summary>
    ''' Turns rows from a table search into display rows: formatted dates and currency, a receipt
    ''' number wrapped in an HTML link to BillDetails.aspx, and a comma list of order numbers.
    ''' dtTable must supply TransactionID, ComputerID, ShopID, TableName, the three date and time
    ''' fields, OpenBy, PaidBy, SalePrice, DocType, DocumentTypeHeader and the three receipt parts.
    ''' Order numbers are fetched with one query per input row.
    ''' </summary>
    Public Function CreateSearchTableReportDataTable(ByVal dtTable As DataTable, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim drNew As DataRow
        Dim dt1 As DataTable
        Dim dtMaxRunDoc As DataTable
        Dim MaxRunDoc As Integer
        Dim i, k As Integer
        Dim strReceiptHeader As String
        Dim strOrderNoList As String
        Dim strOrderDocTypeHeader As String
        Dim strDocTypeHeader As String
        ' FormatParam receives FormatObject before its CultureString and format strings are read
        ' below.
        Dim DtTemp As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim CultureInfo As New Globalization.CultureInfo(FormatObject.CultureString)
        Dim dtCopybill As New DataTable

        dtCopybill.Columns.Clear()
        dtCopybill.Columns.Add("TransactionID", System.Type.GetType("System.Int32"))
        dtCopybill.Columns.Add("ComputerID", System.Type.GetType("System.Int32"))
        dtCopybill.Columns.Add("TableName", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("OrderNoList", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("ReceiptNumber", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("TotalSale", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("SaleDate", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("OpenTime", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("OpenBy", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("PaidTime", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("PaidBy", System.Type.GetType("System.String"))


        Dim dtInterface As DataTable = getProp.PropertyInfo(1, objCnn)

        ' The order-book header from GetDocType with 8 and LangID is the fallback for rows whose
        ' DocType is neither 37 nor 35 when FrontSystemType is not 1. It stays Nothing if no
        ' header is found.
        Dim OrderBooks As DataTable = getInfo.GetDocType(1, 0, 8, LangID, objCnn)

        If OrderBooks.Rows.Count > 0 Then
            If Not IsDBNull(OrderBooks.Rows(0).Item("DocumentTypeHeader")) Then
                strOrderDocTypeHeader = OrderBooks.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        ' The DocType 35 header is always requested with language 1, whatever LangID is.
        Dim dtRunHeader As DataTable = getInfo.GetDocType(1, 0, 35, 1, objCnn)
        Dim RunHeader As String = ""
        If dtRunHeader.Rows.Count > 0 AndAlso Not IsDBNull(dtRunHeader.Rows(0).Item("DocumentTypeHeader")) Then
            RunHeader = dtRunHeader.Rows(0).Item("DocumentTypeHeader")
        End If

        ' Property 29 is kept only when it is above 5. Otherwise MaxRunDoc stays 0, so every
        ' "MaxRunDoc > 5" test below is false.
        dtMaxRunDoc = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
        If dtMaxRunDoc.Rows.Count > 0 Then
            If dtMaxRunDoc.Rows(0).Item("PropertyValue") > 5 Then
                MaxRunDoc = dtMaxRunDoc.Rows(0).Item("PropertyValue")
            End If
        End If
        For i = 0 To dtTable.Rows.Count - 1
            drNew = dtCopybill.NewRow
            drNew("TransactionID") = dtTable.Rows(i)("TransactionID")
            drNew("ComputerID") = dtTable.Rows(i)("ComputerID")
            drNew("TableName") = dtTable.Rows(i)("TableName")
            drNew("SaleDate") = DateTimeUtil.FormatDateTime(dtTable.Rows(i)("SaleDate"), "DateOnly")
            drNew("PaidTime") = DateTimeUtil.FormatDateTime(dtTable.Rows(i)("PaidTime"), "DateAndTime")
            drNew("OpenTime") = DateTimeUtil.FormatDateTime(dtTable.Rows(i)("OpenTime"), "DateAndTime")
            drNew("OpenBy") = dtTable.Rows(i)("OpenBy")
            drNew("PaidBy") = dtTable.Rows(i)("PaidBy")
            ' SalePrice is converted to Double and then formatted with FormatObject's currency
            ' format and culture.
            drNew("TotalSale") = CDbl(dtTable.Rows(i)("SalePrice")).ToString(FormatObject.CurrencyFormat, CultureInfo)
            strDocTypeHeader = ""
            ' The header is chosen in this order. DocType 37 uses the row's own header. Otherwise,
            ' a MaxRunDoc above 5 gives "Running," plus the number (7 gives "Running,7") for
            ' either front system type. Failing that, FrontSystemType 1 uses the row's header, and
            ' other types use RunHeader for DocType 35 and the order-book header for anything
            ' else.
            If dtTable.Rows(i)("DocType") = 37 Then
                If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                    strDocTypeHeader = dtTable.Rows(i)("DocumentTypeHeader")
                End If
            Else

                If dtInterface.Rows(0).Item("FrontSystemType") = 1 Then '"V.1" 
                    If MaxRunDoc > 5 Then 'n = 3 Running,003
                        strDocTypeHeader = "Running," & MaxRunDoc.ToString
                    Else 'Run doc = 1-5 Running Type 1
                        If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                            strDocTypeHeader = dtTable.Rows(i)("DocumentTypeHeader")
                        End If
                    End If
                Else
                    If MaxRunDoc > 5 Then 'does not comply pattern of Front Version 1
                        strDocTypeHeader = "Running," & MaxRunDoc.ToString
                    Else
                        If dtTable.Rows(i)("DocType") = 35 Then
                            strDocTypeHeader = RunHeader
                        Else
                            strDocTypeHeader = strOrderDocTypeHeader
                        End If
                    End If
                End If
            End If

            ' If any receipt part is NULL, "-" is shown instead of a formatted number.
            If IsDBNull(dtTable.Rows(i)("ReceiptID")) Or IsDBNull(dtTable.Rows(i)("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i)("ReceiptYear")) Then
                strReceiptHeader = "-"
            Else
                strReceiptHeader = FormatDocNumber.GetReceiptHeader(strDocTypeHeader, dtTable.Rows(i)("ReceiptYear"), dtTable.Rows(i)("ReceiptMonth"), dtTable.Rows(i)("ReceiptID"))
            End If
            ' The link passes this row's ComputerID, ShopID and TransactionID to BillDetails.aspx
            ' in a popup window.
            drNew("ReceiptNumber") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i)("ComputerID").ToString & "&ShopID=" & dtTable.Rows(i)("ShopID").ToString & "&TransactionID=" & dtTable.Rows(i)("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & strReceiptHeader & "</a>"
            'LinkBill

            dt1 = objDB.List("select distinct(CONCAT(IF(OrderBookNo is NULL,'-',OrderBookNo),'/',OrderNumber)) AS OrderNo from orderbookrecord where transactionid=" & dtTable.Rows(i)("TransactionID").ToString & " and computerid=" & dtTable.Rows(i)("ComputerID").ToString & " order by OrderBookNo,OrderNumber", objCnn)

            ' Each order number arrives as "book/number", with "-" when there is no book. "/0" is
            ' removed first, then every "-". For example, "B/3" stays "B/3", "-/12" becomes "/12",
            ' and "-/0" becomes empty and is skipped. The remaining values are joined with ", ".
            strOrderNoList = ""
            For k = 0 To dt1.Rows.Count - 1
                If Trim(Replace(Replace(dt1.Rows(k).Item("OrderNo"), "/0", ""), "-", "")) <> "" Then
                    If Trim(strOrderNoList) = "" Then
                        strOrderNoList = (Replace(Replace(dt1.Rows(k).Item("OrderNo"), "/0", ""), "-", ""))
                    Else
                        strOrderNoList &= ", " & (Replace(Replace(dt1.Rows(k).Item("OrderNo"), "/0", ""), "-", ""))
                    End If
                End If
            Next
            drNew("OrderNoList") = strOrderNoList
            dtCopybill.Rows.Add(drNew)
        Next
        Return dtCopybill

    End Function

    ''' <summary>
    ''' Returns one row per ordered item on receipted transactions. Despite its name, strShopID
    ''' collects all the optional filters: shop, date range, order number and order book.
    ''' </summary>
    Public Function SearchOrderNumberReport(ByVal SessionParam As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal OrderBookNo As String, ByVal OrderNumber As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlSearchOrderNumberReport As String
        Dim strShopID As String = ""
        ' Only these transaction and order statuses are listed. The repeated 1 in the order status
        ' list has no effect on the IN test.
        Dim TransactionStatus As String = "2, 11"
        Dim OrderStatusAvailable As String = "2, 1, 1"

        If ShopID > 0 Then
            strShopID = " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            strShopID &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        If Trim(OrderNumber) <> "" Then
            ' CLng turns the order number into a number before it goes into the SQL, so " 0042 "
            ' becomes 42. Text that is not numeric throws before any SQL runs.
            strShopID &= " AND ob.OrderNumber=" & CLng(Trim(OrderNumber)).ToString
        End If

        If Trim(OrderBookNo) <> "" Then
            ' Backslashes are doubled and then quotes are doubled to form a MySQL string literal;
            ' for example, O'B becomes 'O''B'.
            strShopID &= " AND ob.OrderBookNo='" & Replace(Replace(OrderBookNo, "\", "\\"), "'", "''") & "'"
        End If

        ' DocumentType is matched by closing computer for DocType 8 and by shop for every other
        ' type. Items with ProductSetType -1 or -3 are left out. OrderBookRecord is left-joined,
        ' so items without a record have NULL book and number.
        sqlSearchOrderNumberReport = "Select a.TableID,a.TransactionID,a.ComputerID,b.OrderDetailID,a.ShopID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth, " & _
                                " a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,a.SaleDate, tb.TableName, " & _
                                " s1.StaffCode as OrderStaffCode, CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS OrderStaff, " & _
                                " c.TotalRetailPrice, c.TotalPrice, c.SalePrice, b.ProductSetType, b.SubmitOrderDateTime, b.OrderStaffID,ob.*, " & _
                                " b.ProductID, b.Amount, b.Price as PricePerUnit, b.RetailPrice as RetailPricePerUnit, " & _
                                " p.ProductCode, IF(b.ProductID=0,b.OtherFoodName,p.ProductName) AS ProductName, " & _
                                " CONCAT('#:', IF(ob.OrderBookNo is NULL,'-',ob.OrderBookNo),'/',ob.OrderNumber) AS OrderNo, b.OrderStatusID, " & _
                                " ob.orderBookNo, ob.OrderNumber " & _
                                "From OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                                " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                                " left outer join TableNo tb ON a.TableID=tb.TableID " & _
                                " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND dt.LangID=" & LangID & _
                                " AND  ((a.DocType = 8 AND a.CloseComputerID=dt.ComputerID) OR (a.DocType <> 8 AND a.ShopID=dt.ShopID)) " & _
                                " left outer join Staffs s1 ON b.OrderStaffID=s1.StaffID " & _
                                " left outer join Products p ON b.ProductID=p.ProductID " & _
                                " left outer join OrderBookRecord ob ON b.OrderDetailID=ob.OrderDetailID AND b.TransactionID=ob.TransactionID AND b.ComputerID=ob.ComputerID" & _
                                " Where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID IN (" & TransactionStatus & ") AND b.OrderStatusID IN (" & OrderStatusAvailable & ") " & strShopID & " Order By a.SaleDate,a.DocType, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID, b.OrderDetailID "
        Return objDB.List(sqlSearchOrderNumberReport, objCnn)

    End Function

    ''' <summary>
    ''' Converts SearchOrderNumberReport rows into formatted display rows with price, discount,
    ''' per-unit price and a linked receipt number. It writes back into the caller's dtTable: NULL
    ''' OrderStaffCode, TableName, ProductCode and OrderBookNo become empty strings.
    ''' </summary>
    Public Function CreateSearchOrderNumberReportDataTable(ByVal dtTable As DataTable, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim drNew As DataRow
        Dim strOrderDocTypeHeader As String
        Dim strDocTypeHeader As String
        Dim i As Integer
        Dim strReceiptHeader, strOrderNumber As String
        Dim DtTemp As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim CultureInfo As New Globalization.CultureInfo(FormatObject.CultureString)
        Dim PerUnitPrice As Decimal
        Dim TotalPrice As Decimal
        Dim DiscountPrice As Decimal
        Dim RetailPrice As Decimal
        Dim MaxRunDoc As Integer
        Dim dtMaxRunDoc As DataTable
        Dim dtCopybill As New DataTable

        dtCopybill.Columns.Clear()
        dtCopybill.Columns.Add("TransactionID", System.Type.GetType("System.Int32"))
        dtCopybill.Columns.Add("ComputerID", System.Type.GetType("System.Int32"))
        dtCopybill.Columns.Add("OrderDetailID", System.Type.GetType("System.Int32"))
        dtCopybill.Columns.Add("TableName", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("OrderNumber", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("ReceiptNumber", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("SaleDate", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("PrintTime", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("OrderStaffCode", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("OrderStaffName", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("ProductCode", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("ProductName", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("ProductQty", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("PricePerUnit", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("TotalRetailPrice", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("DiscountPrice", System.Type.GetType("System.String"))
        dtCopybill.Columns.Add("SalePrice", System.Type.GetType("System.String"))

        Dim dtInterface As DataTable = getProp.PropertyInfo(1, objCnn)

        Dim OrderBooks As DataTable = getInfo.GetDocType(1, 0, 8, LangID, objCnn)
        strOrderDocTypeHeader = ""
        If OrderBooks.Rows.Count > 0 Then
            If Not IsDBNull(OrderBooks.Rows(0).Item("DocumentTypeHeader")) Then
                strOrderDocTypeHeader = OrderBooks.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        Dim dtRunHeader As DataTable = getInfo.GetDocType(1, 0, 35, 1, objCnn)
        Dim RunHeader As String = ""
        If dtRunHeader.Rows.Count > 0 AndAlso Not IsDBNull(dtRunHeader.Rows(0).Item("DocumentTypeHeader")) Then
            RunHeader = dtRunHeader.Rows(0).Item("DocumentTypeHeader")
        End If

        ' As in the table search, only a property 29 value above 5 is kept; otherwise MaxRunDoc
        ' stays 0.
        dtMaxRunDoc = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
        If dtMaxRunDoc.Rows.Count > 0 Then
            If dtMaxRunDoc.Rows(0).Item("PropertyValue") > 5 Then
                MaxRunDoc = dtMaxRunDoc.Rows(0).Item("PropertyValue")
            End If
        End If

        For i = 0 To dtTable.Rows.Count - 1
            If IsDBNull(dtTable.Rows(i)("OrderStaffCode")) Then
                dtTable.Rows(i)("OrderStaffCode") = ""
            End If
            If IsDBNull(dtTable.Rows(i)("TableName")) Then
                dtTable.Rows(i)("TableName") = ""
            End If
            If IsDBNull(dtTable.Rows(i)("ProductCode")) Then
                dtTable.Rows(i)("ProductCode") = ""
            End If

            ' strOrderNumber first holds the product name with its markers and is reused later for
            ' the order number.
            strOrderNumber = dtTable.Rows(i)("ProductName")
            RetailPrice = dtTable.Rows(i)("SalePrice")

            ' A negative ProductSetType appends "**" and takes TotalPrice as the total.
            ' OrderStatusID 5 appends "*", and every other row takes TotalRetailPrice. The
            ' discount is the total minus SalePrice: TotalRetailPrice 120 with SalePrice 100 gives
            ' 20.
            If dtTable.Rows(i)("ProductSetType") < 0 Then
                strOrderNumber &= "**"
                TotalPrice = dtTable.Rows(i)("TotalPrice")
                DiscountPrice = TotalPrice - RetailPrice
            ElseIf dtTable.Rows(i)("OrderStatusID") = 5 Then
                strOrderNumber &= "*"
                TotalPrice = dtTable.Rows(i)("TotalRetailPrice")
            Else
                TotalPrice = dtTable.Rows(i)("TotalRetailPrice")
            End If
            DiscountPrice = TotalPrice - RetailPrice


            ' The per-unit price is the total divided by Amount; for example, 120 over 3 gives 40.
            ' A zero Amount raises an exception.
            PerUnitPrice = TotalPrice / dtTable.Rows(i)("Amount")
            'Then add datarow
            drNew = dtCopybill.NewRow
            drNew("TransactionID") = dtTable.Rows(i)("TransactionID")
            drNew("ComputerID") = dtTable.Rows(i)("ComputerID")
            drNew("OrderDetailID") = dtTable.Rows(i)("OrderDetailID")
            drNew("TableName") = dtTable.Rows(i)("TableName")
            drNew("SaleDate") = DateTimeUtil.FormatDateTime(dtTable.Rows(i)("SaleDate"), "DateOnly")
            drNew("PrintTime") = DateTimeUtil.FormatDateTime(dtTable.Rows(i)("SubmitOrderDateTime"), "DateAndTime")
            drNew("OrderStaffCode") = dtTable.Rows(i)("OrderStaffCode")
            drNew("OrderStaffName") = dtTable.Rows(i)("OrderStaff")
            drNew("ProductCode") = dtTable.Rows(i)("ProductCode")
            drNew("ProductName") = strOrderNumber
            drNew("ProductQty") = CDbl(dtTable.Rows(i)("Amount")).ToString(FormatObject.QtyFormat, CultureInfo)
            drNew("PricePerUnit") = PerUnitPrice.ToString(FormatObject.CurrencyFormat, CultureInfo)
            drNew("TotalRetailPrice") = TotalPrice.ToString(FormatObject.CurrencyFormat, CultureInfo)
            drNew("DiscountPrice") = DiscountPrice.ToString(FormatObject.CurrencyFormat, CultureInfo)
            drNew("SalePrice") = CDbl(dtTable.Rows(i)("SalePrice")).ToString(FormatObject.CurrencyFormat, CultureInfo)

            strDocTypeHeader = ""
            If dtTable.Rows(i)("DocType") = 37 Then
                If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                    strDocTypeHeader = dtTable.Rows(i)("DocumentTypeHeader")
                End If
            Else

                ' The header rules are the same as in CreateSearchTableReportDataTable: DocType
                ' 37, then MaxRunDoc, then front system type and DocType 35.
                If dtInterface.Rows(0).Item("FrontSystemType") = 1 Then '"V.1"
                    If MaxRunDoc > 5 Then 'n = 3 Running,003
                        strDocTypeHeader = "Running," & MaxRunDoc.ToString
                    Else 'Run doc = 1-5 Running Type 1
                        If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                            strDocTypeHeader = dtTable.Rows(i)("DocumentTypeHeader")
                        End If
                    End If
                Else 'does not comply pattern of Front Version 1
                    If MaxRunDoc > 5 Then
                        strDocTypeHeader = "Running," & MaxRunDoc.ToString
                    Else
                        If dtTable.Rows(i)("DocType") = 35 Then
                            strDocTypeHeader = RunHeader
                        Else
                            strDocTypeHeader = strOrderDocTypeHeader
                        End If
                    End If
                End If

            End If
            If IsDBNull(dtTable.Rows(i)("ReceiptID")) Or IsDBNull(dtTable.Rows(i)("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i)("ReceiptYear")) Then
                strReceiptHeader = "-"
            Else
                strReceiptHeader = FormatDocNumber.GetReceiptHeader(strDocTypeHeader, dtTable.Rows(i)("ReceiptYear"), dtTable.Rows(i)("ReceiptMonth"), dtTable.Rows(i)("ReceiptID"))
            End If
            drNew("ReceiptNumber") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i)("ComputerID").ToString & "&ShopID=" & dtTable.Rows(i)("ShopID").ToString & "&TransactionID=" & dtTable.Rows(i)("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & strReceiptHeader & "</a>"
            ' The OrderNumber column shows "#book/number", for example "#A/12", or "#/12" when
            ' there is no book.
            If IsDBNull(dtTable.Rows(i)("OrderBookNo")) Then dtTable.Rows(i)("OrderBookNo") = ""
            strOrderNumber = "#" & dtTable.Rows(i)("OrderBookNo") & "/" & dtTable.Rows(i)("OrderNumber")

            drNew("OrderNumber") = strOrderNumber
            dtCopybill.Rows.Add(drNew)
        Next
        Return dtCopybill

    End Function

    ''' <summary>
    ''' Convenience overload: it passes a throwaway array, which the full overload replaces, so only
    ''' the Boolean result reaches the caller.
    ''' </summary>
    Public Function ShowDetailForChangeCombineInHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal shopID As String) As Boolean
        Dim bolShowType As Boolean() = New Boolean() {}
        Return Me.ShowDetailForChangeCombineInHistoryOfOrderReport(objCnn, shopID, bolShowType)
    End Function

    ''' <summary>
    ''' Reads property 127 of program type 1 for the given shops. It returns True if any row's
    ''' PropertyValue is 1. bolShowType(0) becomes True if the first "|" field of any row's
    ''' PropertyTextValue is numeric and equal to 1: "1|0" sets it, "0|1" does not, and an empty
    ''' text does not.
    ''' </summary>
    Public Function ShowDetailForChangeCombineInHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal shopID As String, ByRef bolShowType() As Boolean) As Boolean
        Dim sqlText As String
        Dim dtShopProp As DataTable
        Dim result As Boolean
        Dim i As Integer
        sqlText = "Select ppv.* " & _
                    "From ProgramProperty pp, ProgramPropertyValue ppv " & _
                    "Where pp.ProgramTypeID = 1 " & _
                    "AND pp.PropertyID = 127 " & _
                    "AND  pp.ProgramTypeID = ppv.ProgramTypeID AND pp.PropertyID = ppv.PropertyID "

        ' Each comma piece is trimmed and passed through CLng, so "3, 12" becomes "3,12". An empty
        ' or non-numeric piece, such as one left by a trailing comma, throws. An empty shopID
        ' applies no KeyID filter.
        If shopID <> "" Then
            Dim shopIDList As New List(Of String)
            For Each strID As String In Split(shopID, ",")
                shopIDList.Add(CLng(Trim(strID)).ToString)
            Next
            sqlText &= " AND ppv.KeyID IN (" & String.Join(",", shopIDList) & ")"
        End If
        dtShopProp = DBUtil.List(sqlText, objCnn)

        result = False

        ' ReDim discards whatever array the caller passed and leaves a single False element before
        ' the rows are checked.
        ReDim bolShowType(0)
        bolShowType(0) = False

        For i = 0 To dtShopProp.Rows.Count - 1
            If dtShopProp.Rows(i)("PropertyValue") = 1 Then
                result = True
            End If
            ' A NULL text is replaced with an empty string so the String assignment and Split
            ' below do not fail.
            If IsDBNull(dtShopProp.Rows(i)("PropertyTextValue")) Then
                dtShopProp.Rows(i)("PropertyTextValue") = ""
            End If
            Dim PropertyTextValue As String = dtShopProp.Rows(i)("PropertyTextValue")
            Dim SplitPropertyTextValue As String() = Split(PropertyTextValue, "|")
            If SplitPropertyTextValue.Length > 0 Then
                'Show DetailForChgAndCmb Type
                If IsNumeric(SplitPropertyTextValue(0)) AndAlso CInt(SplitPropertyTextValue(0)) = 1 Then
                    bolShowType(0) = True
                End If
            End If
        Next
        Return result
    End Function


    ''' <summary>
    ''' Delegates to CreateAllHistoryOfOrderReport, passing False and two new tables. Those tables
    ''' are not returned, so only allDT reaches the caller.
    ''' </summary>
    Public Function CreateHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal startSaleDate As String, ByVal endSaleDate As String, ByVal fSystemType As Integer, ByVal posComID As Integer, ByVal viewMoveTable As Boolean, ByVal viewMoveOrder As Boolean, ByVal viewDeleteOrder As Boolean, ByVal LangID As Integer) As DataTable

        ' Create two DataTable
        Dim DTSubBillReport As New DataTable
        Dim DTSubIMReport As New DataTable

        Dim allDT As DataTable

        allDT = CreateAllHistoryOfOrderReport(objCnn, shopID, startSaleDate, endSaleDate, fSystemType, posComID, _
                             viewMoveTable, viewMoveOrder, viewDeleteOrder, LangID, False, DTSubBillReport, DTSubIMReport)
        Return allDT

    End Function


End Class
