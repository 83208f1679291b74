Partial Public Class GenReports

    ''' <summary>
    ''' Runs three report queries over the same shop and date filters and returns the main one:
    ''' sales summed per sale mode and product group. The two payment tables come back through
    ''' PaymentResult and PayByCreditMoney. outputString is set to empty and grandTotal to 0.
    ''' VATTotal and GraphData are left unchanged.
    ''' </summary>
    Public Function SaleReportBySaleMode(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As System.Data.DataSet, ByRef PaymentResult As System.Data.DataTable, ByRef PayByCreditMoney As System.Data.DataTable, ByVal StartDate As String, ByVal EndDate As String, _
                                           ByVal shopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal staffRoleID As Integer, _
                                           ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As System.Data.DataTable
        Dim preDeleteTempDB As String = ""
        Dim execString As String
        Dim rstRecord1 As DataTable
        Dim dbName As String
        Dim shopIDList As String
        '=================================================================================================
        ' Purpose: Create sale report for all products group by sale mode
        ' =================================================================================================

        Dim WhereCondition As String = ""

        Dim CoFields As String

        Dim TmpWhere As String
        Dim SubQuery As String
        Dim nowT As String
        Dim i As Integer
        Dim rowIndex As Integer

        Dim objShop As New BackOfficeClass.Configuration.CPreferences
        Dim tShop As DataTable


        ' Only Rows(0) is read, so the preferences table must return at least one row.
        tShop = objShop.PropertyInfo(1, objCnn)
        Dim CategoryAccess As BackOfficeClass.Configuration.CCategory
        Dim ProductLevelAccess As System.Data.DataTable
        ' With ImportDataToCopyTable 1, dbName is shopID left-padded with zeros to four digits, so
        ' 7 becomes "0007". When shopID already has four or more digits, the loop does not run and
        ' 12345 stays "12345".
        If tShop.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim tmpStr As String = ""
            For i = 1 To 4 - Len(shopID.ToString)
                tmpStr = tmpStr & "0"
            Next
            dbName = tmpStr & shopID.ToString
        Else
            dbName = ""
        End If
        Dim blnUseCopyTable As Boolean
        If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(objDB, objCnn, 9, 1, 5, 0) = 1 Then
            blnUseCopyTable = True
        Else
            blnUseCopyTable = False
        End If
        ' From this point blnUseCopyTable is False whatever the property returned. The
        ' pre-generation step and the Export_Sale_OrderDetail join and fields are therefore
        ' skipped.
        blnUseCopyTable = False
        If blnUseCopyTable = True Then
            Dim strRptDesc As String
            strRptDesc = "19"
            PreGenDataSQL.PreGenSQL.PrepareSummaryDataForCreateSaleReport(objDB, objCnn, staffRoleID, strRptDesc, shopIDList, StartDate, EndDate)
        End If

        '=================================================================================================

        If TransactionID > 0 And ComputerID > 0 Then
            ' A specific transaction is selected only when both IDs are positive. That filter then
            ' replaces the DocType 4/8 filter.
            WhereCondition &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else

            WhereCondition &= " AND a.DocType IN (4,8)"

        End If


        ' A shopID of 0 means every product level that GetProductLevelAccess returns for this
        ' staff role.
        If shopID = 0 Then

            CategoryAccess = New BackOfficeClass.Configuration.CCategory
            ProductLevelAccess = CategoryAccess.GetProductLevelAccess(-999, staffRoleID, objCnn)
            shopIDList = ""

            For rowIndex = 0 To ProductLevelAccess.Rows.Count - 1
                shopIDList = shopIDList & ProductLevelAccess.Rows(rowIndex)("ProductLevelID") & ", "
            Next

            If shopIDList <> "" Then
                ' This drops the trailing ", ", so "3, 5, " becomes "3, 5".
                shopIDList = Mid(shopIDList, 1, Len(shopIDList) - 2)
            Else
                ' An empty access list becomes "-1", so the IN list below is never empty and the
                ' statement stays valid.
                shopIDList = "-1"
            End If

        Else
            shopIDList = shopID
        End If
        ' The same shop list goes into three filter fragments. WhereCondition and SubQuery use the
        ' a. alias. TmpWhere has no alias because the credit-money query filters on its own ShopID
        ' and PayDate.
        WhereCondition &= " AND a.ShopID IN (" & shopIDList & ")"
        TmpWhere &= " AND ShopID IN (" & shopIDList & ")"
        SubQuery &= " AND a.ShopID IN (" & shopIDList & ")"

        ' The date filter is added only when both dates are given. StartDate and EndDate are
        ' pasted into the SQL as they are, so they must already be valid SQL expressions. The
        ' range includes the start and excludes the end.
        If StartDate <> "" And EndDate <> "" Then
            WhereCondition &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

            TmpWhere &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            SubQuery &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        If Trim(TmpWhere) = "" Then
            TmpWhere = " AND 0=1"
            SubQuery = " AND 0=1"
        End If


        CoFields = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        ' The timestamp parts are joined without zero padding, giving a digits-only suffix. Each
        ' call therefore works on its own pair of ordering tables.
        nowT = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString

        ' Any leftover table with this name is dropped before it is created again.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & nowT, objCnn)
        objDB.sqlExecute("create table DummyGroupOrdering_" & nowT & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        ' AUTO_INCREMENT numbers the rows in insert order, and the insert is sorted. GroupOrdering
        ' is therefore each code's rank: codes A, B, C get 1, 2, 3.
        objDB.sqlExecute("insert into DummyGroupOrdering_" & nowT & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & nowT, objCnn)
        objDB.sqlExecute("create table DummyDeptOrdering_" & nowT & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        ' DeptOrdering is built the same way, ranking ProductDeptCode values.
        objDB.sqlExecute("insert into DummyDeptOrdering_" & nowT & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

        Dim strExtraJoinTable As String
        Dim strExtraFields As String

        If blnUseCopyTable = True Then
            strExtraJoinTable = " INNER JOIN Export_Sale_OrderDetail sod ON b.TransactionID = sod.TransactionID AND b.ComputerID = sod.ComputerID AND b.OrderDetailID = sod.OrderDetailID "

            strExtraFields = ", Sum(sod.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, Sum(sod.TotalRetailPriceVAT) as TotalRetailPriceVAT, " & _
            " Sum(sod.SalePriceBeforeVAT) as SalePriceBeforeVAT, Sum(sod.SalePriceVAT) as SalePriceVAT, " & _
            " Sum(sod.DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, Sum(sod.DiscountPriceVAT) as DiscountPriceVAT "

        Else
            strExtraJoinTable = ""
            strExtraFields = ""
        End If


        ' Sale mode is returned under the ProductGroupCode/Name columns and product group under
        ' the Dept columns. Code that reads this table by group and dept columns therefore shows
        ' sale mode at the top level and product group beneath it.
        execString = "SELECT CAST(b.SaleMode As CHAR(10)) AS ProductGroupCode,CONCAT('Sale Mode:',sm.SaleModeName) AS ProductGroupName, " & _
                        " pg.ProductGroupName AS ProductDeptName,pg.ProductGroupCode As ProductDeptCode," & _
                        "g1.GroupOrdering,d1.DeptOrdering,b.SaleMode,sm.SaleModeName, " & _
                        " SUM(b.Amount) AS Amount," & _
                        "SUM(c.TotalPrice) AS TotalPrice, SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice, " & _
                        " SUM(c.SalePrice) As SalePrice," & _
                        " SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, " & _
                        " SUM(VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                        " SUM(PricePromotionDiscount) AS PricePromotionDiscount " & strExtraFields & _
                        "FROM ordertransaction a " & _
                        "left outer join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & strExtraJoinTable & _
                        " left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " & _
                        " left outer join Products p ON b.ProductID=p.ProductID" & _
                        " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
                        " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
                        " left outer join DummyGroupOrdering_" & nowT & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " & _
                        " left outer join DummyDeptOrdering_" & nowT & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode " & _
                        " left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID" & _
                        " WHERE a.TransactionStatusID=2 AND b.OrderStatusID IN (1,2,5) AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & WhereCondition & _
                        " group by pg.ProductGroupCode,pg.ProductGroupName,g1.GroupOrdering,b.SaleMode,sm.SaleModeName order by b.SaleMode,g1.GroupOrdering"

        ' Only credit-money payments with status 2 are summed, one row per pay type.
        PayByCreditMoney = objDB.List("select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & TmpWhere & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType", objCnn)
        ' The prepaid discount is rounded per payment row before summing: 100.05 at 5 percent
        ' gives 5.0025, which counts as 5.00.
        PaymentResult = objDB.List("select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & WhereCondition & " group by b.PayTypeID,c.PayType,IsSale, IsVAT order by b.PayTypeID,c.PayType,IsSale DESC", objCnn)
        ' The main query must run before the drops below, because it joins both ordering tables.
        rstRecord1 = objDB.List(execString, objCnn)

        ' The per-call tables are removed once all three queries have been read.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & nowT, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & nowT, objCnn)
        outputString = ""
        grandTotal = 0

        Return rstRecord1
    End Function

    Public Function GenOutputSaleByDept(ByRef GraphData As System.Data.DataSet _
                         , ByVal ShowGrop As Boolean _
                         , ByRef outputString As String, ByRef grandTotal As Double _
                         , ByRef VATTotal As Double, ByVal ShowSummary As Boolean _
                         , ByVal GrayBGColor As String, ByVal AdminBGColor As String _
                         , ByVal dtTable As System.Data.DataTable _
                         , ByVal PaymentResult As System.Data.DataTable _
                         , ByVal PayByCreditMoney As System.Data.DataTable _
                         , ByVal ShopID As Integer _
                         , ByVal StartDate As String, ByVal EndDate As String _
                         , ByVal LangID As Integer, ByVal LangPath As String _
                         , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        ' This calls the overload that takes one more Boolean after ShowGrop, passing False. Every
        ' other argument is forwarded in the same order.
        Return GenOutputSaleByDept(GraphData, ShowGrop, False, outputString, grandTotal, _
                                   VATTotal, ShowSummary, GrayBGColor, AdminBGColor, _
                                   dtTable, PaymentResult, PayByCreditMoney, ShopID, _
                                   StartDate, EndDate, LangID, LangPath, objCnn)
    End Function
End Class
