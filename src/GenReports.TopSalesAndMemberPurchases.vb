Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports BackOfficeClass

Partial Public Class GenReports

    ''' <summary>
    ''' Builds a ranked product sales list for one shop. It turns the filters into SQL fragments,
    ''' lets GroupingByReport aggregate into the DummyOutput table, and returns the top NumDisplay
    ''' rows through returnData. grandTotal and grandTotalQty cover every aggregated row, not just
    ''' the rows returned.
    ''' </summary>
    Public Function TopSaleReports(ByRef returnData As DataTable, ByRef grandTotalQty As Double, ByRef grandTotal As Double, ByRef GraphData As DataSet, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTime As String, ByVal EndTime As String, ByVal ShopID As Integer, ByVal GroupCode As String, ByVal DeptCode As String, ByVal NumDisplay As Integer, ByVal DisplayGraph As Boolean, ByVal LangID As Integer, ByVal MemberIDList As String, ByVal ProductNameLang As Integer, ByVal objCnn As MySqlConnection) As String
        Dim shopCondition As String = ""
        Dim tcShopCode As String
        Dim dt As DataTable
        Dim condStr As String = ""
        Dim strGroupCode As String = ""
        Dim groupFlag As Integer
        Dim strDeptCode As String
        Dim i As Integer
        Dim OrderByClause As String

        Dim SelectProd As String
        Dim ProdName As String
        Dim ProdCodeSel As String
        Dim orderByString As String = ""
        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        ' The ImportDataToCopyTable column of the first preference row decides whether tcShopCode
        ' gets a zero-padded shop code.
        Dim ImportDataToCopyTable As DataTable = objPref.PropertyInfo(1, objCnn)
        Dim Zero As String
        If ImportDataToCopyTable.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Zero = ""
            ' The shop ID is left-padded with zeros to four characters, so ShopID 7 gives "0007".
            ' A five-digit ID makes the loop run from 1 to -1, so no zeros are added.
            For i = 1 To (4 - Len(ShopID.ToString()))
                Zero = Zero & "0"
            Next
            tcShopCode = Zero & ShopID.ToString()
        Else
            tcShopCode = ""
        End If

        ' A ShopID of zero or less adds no shop filter, so all shops are included.
        If ShopID > 0 Then
            shopCondition = shopCondition & " AND a.ShopID IN (" & ShopID.ToString() & ")"
        End If

        If Trim(MemberIDList) <> "" Then
            ' Spaces are stripped before FIND_IN_SET, so a member list of "4, 9" is matched as
            ' "4,9". The @p0 placeholder stays unbound here, and MemberIDList is passed on to
            ' GroupingByReport together with the condition.
            shopCondition = shopCondition & " AND FIND_IN_SET(a.MemberDiscountID, REPLACE(@p0, ' ', '')) > 0"
        End If

        strDeptCode = ""
        groupFlag = 0
        ' The value "0" means no group filter. Any other code must exist in ProductGroup, because
        ' Rows(0) is read without a row-count check.
        If GroupCode <> "0" Then
            dt = objDB.List("select * from ProductGroup where ProductGroupCode IN ('" & Replace(GroupCode, "'", "''") & "')", objCnn)

            strGroupCode = dt.Rows(0).Item("ProductGroupCode")


            ' When groupFlag is 1, the IN list also accepts the same code with a "TW:" prefix.
            ' groupFlag is set to 0 just above.
            If groupFlag = 1 Then
                condStr = condStr & " AND ProductGroupCode IN (" & "'" & Replace(strGroupCode, "'", "''") & "','TW:" & Replace(strGroupCode, "'", "''") & "')"
            Else
                condStr = condStr & " AND ProductGroupCode IN (" & "'" & Replace(strGroupCode, "'", "''") & "')"
            End If
        End If

        If DeptCode <> "0" Then

            dt = objDB.List("select * from ProductDept where ProductDeptCode IN ('" & Replace(DeptCode, "'", "''") & "')", objCnn)
            strDeptCode = dt.Rows(0).Item("ProductDeptCode")

            If groupFlag = 1 Then
                condStr = condStr & " AND ProductDeptCode IN (" & "'" & Replace(strDeptCode, "'", "''") & "','TW:" & Replace(strDeptCode, "'", "''") & "')"
            Else
                condStr = condStr & " AND ProductDeptCode IN (" & "'" & Replace(strDeptCode, "'", "''") & "')"
            End If
        End If

        ' StartDate and EndDate are inserted without quotes, so callers must pass complete SQL
        ' date literals. The range is half-open: a sale on EndDate itself is excluded.
        If StartDate <> "" And EndDate <> "" Then shopCondition = shopCondition & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        ' Both times are compared as seconds since midnight, and both bounds are inclusive. For
        ' example, '08:00' becomes 28800 and '17:30' becomes 63000.
        If StartTime <> "" And EndTime <> "" Then shopCondition = shopCondition & " AND (TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & Replace(StartTime, "'", "''") & "') AND TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & Replace(EndTime, "'", "''") & "') )"

        ' Any GroupByParam other than 2, 3 or 4 falls back to highest sales first, with quantity
        ' breaking ties.
        OrderByClause = " TotalSale desc, TotalQty desc "
        If GroupByParam = 2 Then
            OrderByClause = " TotalQty desc, TotalSale desc "
        ElseIf GroupByParam = 3 Then
            OrderByClause = " TotalSale asc, TotalQty asc "
        ElseIf GroupByParam = 4 Then
            OrderByClause = " TotalQty asc, TotalSale asc "
        End If

        ' ProductNameForReport returns the product-name column for LangID, and it is prefixed with
        ' the Products alias p.
        ProdName = "p." + ProductNameForReport(LangID, objCnn)
        ' Order lines with no matching product name show their free-text OtherFoodName instead.
        SelectProd = "IF(" & ProdName & " is NULL, b.OtherFoodName, " + ProdName + ") AS ProductName, p.ProductCode,b.ProductID As ProductID"
        ProdCodeSel = "b.ProductID,b.OtherFoodName, p.ProductCode," + ProdName
        orderByString = ""
        If ProductNameLang = 2 Then
        End If
        ' DummyOutput and DummyProducts are read and dropped after this call, so it must leave
        ' DummyOutput in place with PID, PCode, PName, TotalQty and TotalSale columns.
        GroupingByReport(GroupByParam, shopCondition, condStr, SelectProd, ProdCodeSel, orderByString, objCnn, MemberIDList)


        ' Mode 5 also trims DummyOutput to products that belong to the chosen shop's product
        ' levels.
        If GroupByParam = 5 And ShopID <> 0 Then
            RemoveProductNotInShopFromDummyOutput(CStr(ShopID), objCnn)
        End If

        Dim totalSalePrice As Double = 0
        grandTotal = 0
        grandTotalQty = 0

        ' The totals are summed over every row in DummyOutput before any LIMIT is applied. With 50
        ' products and NumDisplay 10, the totals still cover all 50.
        returnData = objDB.List("select PID As ProductID, PCode As ProductCode, PName As ProductName, TotalQty, TotalSale from DummyOutput ", objCnn)
        Dim strSQL As String = " select PID As ProductID, PCode As ProductCode, PName As ProductName, TotalQty, TotalSale from DummyOutput"

        For i = 0 To returnData.Rows.Count - 1

            grandTotal += returnData.Rows(i).Item("TotalSale")
            grandTotalQty += returnData.Rows(i).Item("TotalQty")

        Next

        ' NumDisplay becomes the row count in LIMIT 0,n. A value of 0 returns an empty table, but
        ' the grand totals stay filled.
        returnData = objDB.List("select PID As ProductID, PCode As ProductCode, PName As ProductName, TotalQty, TotalSale from DummyOutput order by " & OrderByClause & " LIMIT 0," & NumDisplay.ToString(), objCnn)

        ' The temporary tables are dropped only after returnData has been read, so the next report
        ' call on this connection starts without them.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOutput", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)

    End Function

    ''' <summary>
    ''' Deletes DummyOutput rows whose product does not belong to the given shops or their related
    ''' shop levels. The given shop list is comma-separated.
    ''' </summary>
    Public Sub RemoveProductNotInShopFromDummyOutput(ByVal groupOfShopID As String, ByVal objCnn As MySqlConnection)
        Dim sqlCommand As String = ""
        Dim output As String = ""
        Dim dtDummyOutput As DataTable
        Dim index As Integer


        sqlCommand = "Select Distinct ProductLevelID "
        sqlCommand = sqlCommand & "From ProductLevel "
        ' Finds every active product level whose MasterShop is the MasterShopLink of one of the
        ' given shops. Shops with a link of 0 add nothing.
        sqlCommand = sqlCommand & "Where MasterShop IN (Select Distinct MasterShopLink From ProductLevel Where FIND_IN_SET(ProductLevelID, REPLACE(@p0, ' ', '')) > 0 AND MasterShopLink <> 0) AND "
        sqlCommand = sqlCommand & " Deleted = 0 "

        dtDummyOutput = objDB.List(sqlCommand, objCnn, groupOfShopID)

        If dtDummyOutput.Rows.Count > 0 Then
            For index = 0 To dtDummyOutput.Rows.Count - 1
                output = output & (dtDummyOutput.Rows(index).Item("ProductLevelID") & ", ")
            Next
        End If

        ' The given shops are always appended, so the list is never empty. For example, found
        ' levels 1 and 5 with input "3" give "1, 5, 3", which becomes "1,5,3" once spaces are
        ' removed.
        output = output & groupOfShopID

        ' A product is kept only when the chain Products → ProductDept → ProductGroup leads to a
        ' ProductLevelID in the built list.
        sqlCommand = "Delete From DummyOutput Where PID NOT IN "
        sqlCommand = sqlCommand & "(Select ProductID "
        sqlCommand = sqlCommand & "From Products p, "
        sqlCommand = sqlCommand & "ProductDept pd, "
        sqlCommand = sqlCommand & "ProductGroup pg "
        sqlCommand = sqlCommand & "Where p.ProductDeptID = pd.ProductDeptID AND "
        sqlCommand = sqlCommand & "      pd.ProductGroupID = pg.ProductGroupID AND "
        sqlCommand = sqlCommand & "FIND_IN_SET(pg.ProductLevelID, REPLACE(@p0, ' ', '')) > 0) "

        objDB.sqlExecute(sqlCommand, objCnn, output)

    End Sub

    Public Function TopSaleReports(ByRef returnData As DataTable, ByRef grandTotalQty As Double, ByRef grandTotal As Double, ByRef GraphData As DataSet, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTime As String, ByVal EndTime As String, ByVal groupOfShopID As String, ByVal SaleModeID As Integer, ByVal GroupCode As String, ByVal DeptCode As String, ByVal NumDisplay As Integer, ByVal DisplayGraph As Boolean, ByVal LangID As Integer, ByVal MemberIDList As String, ByVal ProductNameLang As Integer, ByVal objCnn As MySqlConnection) As String
        Dim shopCondition As String = ""
        Dim dt As DataTable
        Dim condStr As String = ""
        Dim strGroupCode As String = ""
        Dim groupFlag As Integer
        Dim strDeptCode As String
        Dim i As Integer
        Dim OrderByClause As String
        Dim SelectProd As String
        Dim ProdName As String
        Dim ProdCodeSel As String
        Dim orderByString As String = ""

        ' An empty shop list adds no shop filter. Spaces in the list are stripped before
        ' FIND_IN_SET matches against it.
        If groupOfShopID <> "" Then
            shopCondition = shopCondition & " AND FIND_IN_SET(a.ShopID, REPLACE(@p0, ' ', '')) > 0"
        End If

        ' A SaleModeID of zero or less leaves all sale modes in.
        If SaleModeID > 0 Then
            shopCondition = shopCondition & " AND b.SaleMode IN (" & SaleModeID.ToString() & ")"
        End If

        ' This is @p1 because @p0 is already used by the shop list. The numbering assumes the shop
        ' argument comes before MemberIDList in the call below.
        If Trim(MemberIDList) <> "" Then
            shopCondition = shopCondition & " AND FIND_IN_SET(a.MemberDiscountID, REPLACE(@p1, ' ', '')) > 0"
        End If

        strGroupCode = ""
        groupFlag = 0
        If GroupCode <> "0" Then
            dt = objDB.List("select * from ProductGroup where ProductGroupCode IN ('" & Replace(GroupCode, "'", "''") & "')", objCnn)

            strGroupCode = dt.Rows(0).Item("ProductGroupCode")


            If groupFlag = 1 Then
                condStr = condStr & " AND ProductGroupCode IN (" & "'" & Replace(strGroupCode, "'", "''") & "','TW:" & Replace(strGroupCode, "'", "''") & "')"
            Else
                condStr = condStr & " AND ProductGroupCode IN (" & "'" & Replace(strGroupCode, "'", "''") & "')"
            End If
        End If

        strDeptCode = ""
        If DeptCode <> "0" Then

            dt = objDB.List("select * from ProductDept where ProductDeptCode IN ('" & Replace(DeptCode, "'", "''") & "')", objCnn)
            strDeptCode = dt.Rows(0).Item("ProductDeptCode")

            If groupFlag = 1 Then
                condStr = condStr & " AND ProductDeptCode IN (" & "'" & Replace(strDeptCode, "'", "''") & "','TW:" & Replace(strDeptCode, "'", "''") & "')"
            Else
                condStr = condStr & " AND ProductDeptCode IN (" & "'" & Replace(strDeptCode, "'", "''") & "')"
            End If
        End If

        If StartDate <> "" And EndDate <> "" Then shopCondition = shopCondition & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        If StartTime <> "" And EndTime <> "" Then shopCondition = shopCondition & " AND (TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & Replace(StartTime, "'", "''") & "') AND TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & Replace(EndTime, "'", "''") & "') )"

        OrderByClause = " TotalSale desc, TotalQty desc "
        If GroupByParam = 2 Then
            OrderByClause = " TotalQty desc, TotalSale desc "
        ElseIf GroupByParam = 3 Then
            OrderByClause = " TotalSale asc, TotalQty asc "
        ElseIf GroupByParam = 4 Then
            OrderByClause = " TotalQty asc, TotalSale asc "
        End If

        ProdName = "p." + ProductNameForReport(LangID, objCnn)
        SelectProd = "IF(" & ProdName & " is NULL, b.OtherFoodName, " & ProdName & ") AS ProductName, p.ProductCode,b.ProductID As ProductID"
        ProdCodeSel = "b.ProductID,b.OtherFoodName, p.ProductCode," + ProdName

        orderByString = ""
        If ProductNameLang = 2 Then
        End If
        GroupingByReport(GroupByParam, shopCondition, condStr, SelectProd, ProdCodeSel, orderByString, objCnn, groupOfShopID, MemberIDList)


        ' The product filter for mode 5 needs a shop list. Without one, every aggregated product
        ' is kept.
        If GroupByParam = 5 And groupOfShopID <> "" Then

            RemoveProductNotInShopFromDummyOutput(groupOfShopID, objCnn)

        End If

        grandTotal = 0
        grandTotalQty = 0

        returnData = objDB.List("select PID As ProductID, PCode As ProductCode, PName As ProductName, TotalQty, TotalSale from DummyOutput ", objCnn)

        For i = 0 To returnData.Rows.Count - 1

            grandTotal += returnData.Rows(i).Item("TotalSale")
            grandTotalQty += returnData.Rows(i).Item("TotalQty")

        Next

        returnData = objDB.List("select PID As ProductID, PCode As ProductCode, PName As ProductName, TotalQty, TotalSale from DummyOutput order by " & OrderByClause & " LIMIT 0," & NumDisplay.ToString(), objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOutput", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)

    End Function

    ''' <summary>
    ''' Reports a member's purchases from paid transactions: status 2 and a receipt number above 0.
    ''' ViewOption 0 returns per-product totals and sets NetSale. Any other value returns one row
    ''' per receipt, with its document headers, and leaves NetSale unchanged.
    ''' </summary>
    Public Function MemberPurchaseReports(ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopList As String, ByVal MemberID As Integer, ByVal LangID As Integer, ByRef NetSale As Double, ByVal objCnn As MySqlConnection) As DataTable
        Dim shopCondition As String = ""
        Dim dt As DataTable
        Dim SQL As String
        Dim GroupByProd As String = ""
        Dim dtNetSale As DataTable

        ' shopCondition refers only to alias a, so the same string works in the joined product
        ' query and in the single-table NetSale query.
        If ShopList <> "" Then
            shopCondition = shopCondition & " AND FIND_IN_SET(a.ShopID, REPLACE(@p0, ' ', '')) > 0"
        End If

        ' The dates must arrive as complete SQL literals. The end date is exclusive.
        If StartDate <> "" And EndDate <> "" Then shopCondition = shopCondition & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        ' A MemberID of 0 or less gives purchases by all members.
        If MemberID > 0 Then shopCondition = shopCondition & " AND a.MemberDiscountID IN (" & MemberID.ToString() & ")"

        GroupByProd = " a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        If ViewOption = 0 Then
            ' Set-type rows -1, -3, 14 and 16 are excluded. The inner join to orderdiscountdetail
            ' drops order lines that have no discount-detail row, so TotalSale sums only lines
            ' that have one. Rows are sorted by quantity, highest first.
            SQL = "SELECT a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, " _
                & "p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName, " _
                & " SUM(b.Amount) AS Amount,SUM(c.SalePrice) AS TotalSale FROM ordertransaction a " _
                & "inner join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " _
                & " inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " _
                & " left outer join Products p ON b.ProductID=p.ProductID " _
                & " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " _
                & " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " _
                & " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 " & shopCondition _
                & "  GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, " _
                & " p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName ORDER BY Amount DESC"

            dt = objDB.List(SQL, objCnn, ShopList)

            ' NetSale comes from receipt-level totals, not from the product rows. The two values
            ' can differ when some lines are excluded above.
            SQL = "select SUM(ReceiptSalePrice) As NetSale from ordertransaction a Where 0=0 AND a.ReceiptID > 0 AND a.TransactionStatusID = 2 " & shopCondition
            dtNetSale = objDB.List(SQL, objCnn, ShopList)
            ' SUM returns NULL when no receipt matches, and that case leaves NetSale at 0.
            NetSale = 0 : If Not IsDBNull(dtNetSale.Rows(0)("NetSale")) = True Then NetSale = dtNetSale.Rows(0)("NetSale")

            Return dt

        Else
            ' The table is dropped first so a second call on the same session does not fail when
            ' it creates the table again. MySQL temporary tables are per connection.
            SQL = "DROP TABLE IF EXISTS DummyDocType"
            objDB.sqlExecute(SQL, objCnn)
            SQL = "create temporary table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))"
            objDB.sqlExecute(SQL, objCnn)
            ' Only document type 11, in the requested language, is copied. It supplies the header
            ' for the full tax invoice join below.
            SQL = "insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType Where DocumentTypeID=11 AND langid=" & LangID.ToString()
            objDB.sqlExecute(SQL, objCnn)

            ' Receipts whose DocType has no DocumentType row in LangID are left out, because
            ' dt.LangID is tested in WHERE. A missing full tax invoice only leaves the ft and dt1
            ' columns null.
            SQL = "select a.ShopID, pl.ProductLevelCode as ShopCode ,pl.ProductLevelName AS ShopName, " _
                & " a.SaleDate,a.PaidTime,a.TransactionID,a.ComputerID,a.TransactionStatusID, " _
                & " a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,SUM(ReceiptSalePrice) AS TotalSale," _
                & "dt.DocumentTypeHeader, " _
                & " ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear, dt1.DocumentTypeHeader AS DocTypeHeader" _
                & " from ordertransaction a" _
                & " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " _
                & " left outer join OrderTransactionFullTaxInvoice ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID " _
                & " left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID " _
                & " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID" _
                & " Where  a.ReceiptID > 0 AND a.TransactionStatusID=2 AND dt.LangID=" & LangID.ToString() & shopCondition _
                & " group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,a.SaleDate,a.PaidTime,a.TransactionID,a.ComputerID,a.TransactionStatusID, " _
                & " a.ReceiptID,a.ReceiptMonth,a.ReceiptYear" _
                & " Order By a.SaleDate,a.ShopID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            dt = objDB.List(SQL, objCnn, ShopList)

            ' The list has been read by this point, so dropping the helper table does not affect
            ' the returned rows.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)

            Return dt

        End If

    End Function

    ''' <summary>
    ''' Lists credit-money payments. ViewOption 0 gives each repayment with its document and staff
    ''' names. Any other value lists the payment lines of paid receipts, with placeholder zero
    ''' columns.
    ''' </summary>
    Public Function CreditMoneyReport(ByVal ViewOption As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopID As Integer, ByVal PayTypeID As Integer, ByVal LangID As Integer, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim shopCondition As String = ""
        Dim SQL As String

        ' ViewOption 0 filters by the repayment date, c.PayDate. Other views filter by the sale
        ' date. Both ranges exclude the end date.
        If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
            If ViewOption = 0 Then
                shopCondition = shopCondition & " AND c.PayDate >= " & DateFrom & " AND c.PayDate < " & DateTo
            Else
                shopCondition = shopCondition & " AND SaleDate >= " & DateFrom & " AND SaleDate < " & DateTo
            End If
        End If

        If ShopID > 0 Then shopCondition = shopCondition & " AND a.ShopID=" & ShopID.ToString()

        ' A negative PayTypeID turns the payment-type filter off. Zero or above filters on the
        ' repayment table or on PayDetail, depending on the view.
        If PayTypeID >= 0 Then
            If ViewOption = 0 Then
                shopCondition = shopCondition & " AND c.PayTypeID=" & PayTypeID.ToString()
            Else
                shopCondition = shopCondition & " AND b.PayTypeID=" & PayTypeID.ToString()
            End If
        End If

        ' OrderParam is placed after ORDER BY as given, so it must be a valid column list for the
        ' query of the chosen view.
        If Trim(OrderParam) = "" Then OrderParam = "PaidByName"

        If ViewOption = 0 Then
            ' DummyCreditMoney holds each transaction's total repayments across all dates.
            ' TotalPay is therefore the lifetime total, while ThisPeriodPaid sums only the rows
            ' that pass shopCondition.
            SQL = "select a.TransactionID, a.ComputerID, sum(payamount) AS TotalPay from paybycreditmoney a group by a.TransactionID, a.ComputerID"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyCreditMoney", objCnn)
            objDB.sqlExecute("create temporary table DummyCreditMoney (TransactionID int, ComputerID int, TotalPay decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummyCreditMoney " & SQL, objCnn)

            SQL = "SELECT c.ReceiptYear AS CMReceiptYear,c.ReceiptMonth AS CMReceiptMonth,c.ReceiptID AS CMReceiptID,c.CreditMoneyStatusID"

            SQL = SQL & ",CONCAT(sf1.StaffFirstName, ' ',sf1.StaffLastName) AS PaidStaffName,CONCAT(sf2.StaffFirstName,' ',sf2.StaffLastName) AS VoidStaffName"

            ' The WHERE clause keeps only PayDetail rows of pay type 5. It also requires both
            ' document-type joins to match LangID, which drops repayments that lack either header.
            SQL = SQL & ",a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate, e.TotalPay, b.Amount AS TotalCreditMoney, b.PayDetailID,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,c.PayDate AS InsertDate, SUM(c.PayAmount) AS ThisPeriodPaid" _
                & ",dt.DocumentTypeHeader AS CMDocumentTypeHeader,dt1.DocumentTypeHeader " _
                & "FROM PayByCreditMoney c " _
                & "left outer join OrderTransaction a ON c.TransactionID=a.TransactionID AND c.ComputerID=a.ComputerID " _
                & "left outer join DummyCreditMoney e ON c.TransactionID=e.TransactionID AND c.ComputerID=e.ComputerID " _
                & "left outer join PayDetail b ON c.TransactionID=b.TransactionID AND c.ComputerID=b.ComputerID " _
                & "left outer join Members d ON a.MemberDiscountID=d.MemberID " _
                & "LEFT OUTER JOIN Staffs sf1 ON c.PaidStaffID=sf1.StaffID " _
                & "LEFT OUTER JOIN Staffs sf2 ON c.VoidStaffID=sf2.StaffID " _
                & "left outer join DocumentType dt ON c.DocType=dt.DocumentTypeID AND (c.CMComputerID=dt.ComputerID OR c.ShopID=dt.ShopID) " _
                & "left outer join DocumentType dt1 ON a.DocType=dt1.DocumentTypeID AND (a.CloseComputerID=dt1.ComputerID OR a.ShopID=dt1.ShopID) " _
                & "WHERE b.PayTypeID=5 AND a.Deleted=0 AND dt.LangID=" & LangID.ToString() & " AND dt1.LangID=" & LangID.ToString() & shopCondition _
                & " GROUP BY  a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate, e.TotalPay, b.Amount, b.PayDetailID,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,c.PayDate,c.ReceiptYear,c.ReceiptMonth,c.ReceiptID,c.CreditMoneyStatusID,sf1.StaffFirstName,sf1.StaffLastName,sf2.StaffFirstName,sf2.StaffLastName,dt.DocumentTypeHeader,dt1.DocumentTypeHeader" _
                & " Order By " & OrderParam
            Return objDB.List(SQL, objCnn)
        Else
            ' TotalPay, TotalCreditMoney and InsertDate are returned as constant 0 so this result
            ' has the same columns as the ViewOption 0 layout.
            SQL = "SELECT a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate,b.PayDetailID,b.PaidByName,b.Amount AS ThisPeriodPaid,b.Paid,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,0 As TotalPay, 0 As TotalCreditMoney, 0 As InsertDate,dt.DocumentTypeHeader FROM OrderTransaction a LEFT OUTER JOIN PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " _
                & " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID)" _
                & " LEFT OUTER JOIN Members d ON a.MemberDiscountID=d.MemberID WHERE a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.Deleted=0 AND dt.LangID=" & LangID.ToString() & shopCondition _
                & " Order By a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            Return objDB.List(SQL, objCnn)
        End If

    End Function


End Class
