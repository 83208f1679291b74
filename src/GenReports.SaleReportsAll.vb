Imports System.Configuration
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl.CTransactionFormular
Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.Utility
Imports POSMySQL.GlobalFunctions
Imports pRoMiSeLanguage
Imports pRoMiSeUtil
Imports pRoMiSeProgramProperty
Imports System.Data.OleDb

Partial Public Class GenReports

    ''' <summary>
    ''' Builds the filter fragments, fills a per-call table DummyPayType_&lt;stamp&gt; from
    ''' DummyTranPayment, runs one summary query and one payment query chosen by the report mode,
    ''' and hands every result set to SaleReportAllDisplay. Its return value is whatever that
    ''' display call produces. PayTypeList is replaced with the pay types found in the per-call
    ''' table. The caller must pass an open objCnn, because every query and every table create or
    ''' drop runs on it.
    ''' </summary>
    Public Function SaleReportsAll(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, _
    ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
    ByVal LangID As Integer, ByVal ViewOption As Integer, _
    ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal objCnn As MySqlConnection) As String
        ' WhereString filters DummyTran and DummyTranPayment. Every fragment starts with " AND "
        ' so it can be appended after a fixed WHERE condition such as TransactionStatusID=2.
        Dim WhereString As String = ""

        Dim mySelectQuery, mySelectQueryPayType, mySelectQueryCMPayType As String
        Dim objPro As BackOfficeClass.Configuration.CPreferences
        Dim x, y As Integer
        Dim tmpSQL As String
        Dim prpList As DataTable
        Dim TempOutput As String = ""
        objPro = New BackOfficeClass.Configuration.CPreferences
        ' Only row 0 of the property table is read, at the ImportDataToCopyTable check below, so
        ' the table must return at least one row or Rows(0) throws.
        prpList = objPro.PropertyInfo(1, objCnn)
        Dim sWhereString As String = ""

        ' The shop id is wrapped in a one-element array and read at index y, which is set to 0
        ' before use.
        Dim storeValue() As String = {ShopID.ToString}

        ' tmpStr1 filters paybycreditmoney, which is dated by PayDate. tmpStr2 carries the same
        ' filters written against an aliased a.SaleDate.
        Dim tmpStr1 As String = ""
        Dim tmpStr2 As String = ""

        ' Both ids must be positive to narrow the report to a single transaction. If either is 0
        ' or negative, the report covers all matching transactions.
        If TransactionID > 0 And ComputerID > 0 Then
            WhereString = WhereString & " AND ( TransactionID = " & TransactionID.ToString & " AND ComputerID = " & ComputerID.ToString & ")"
        End If


        ' A ShopID of 0 or below adds no shop filter here, so every shop is included.
        If ShopID > 0 Then
            WhereString = WhereString & " AND ShopID IN (" & ShopID.ToString & ")"
            tmpStr1 = tmpStr1 & " AND ShopID IN (" & ShopID.ToString & ")"
            tmpStr2 = tmpStr2 & " AND ShopID IN (" & ShopID.ToString & ")"
        End If


        ' The dates are pasted into SQL as given, so each must already be a valid SQL expression,
        ' such as a quoted date literal. The range includes the start and excludes the end.
        If Not (StartDate = "") And Not (EndDate = "") Then
            WhereString = WhereString & " AND (SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & ")"
            tmpStr1 = tmpStr1 & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            tmpStr2 = tmpStr2 & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            sWhereString = " AND (SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & ")"
        End If

        ' tmpStr1 is empty only when there is no shop filter and no date range. In that case " AND
        ' 0=1" makes the credit-money query return no rows instead of every payment ever made.
        If Trim(tmpStr1) = "" Then
            tmpStr1 = " AND 0=1"
            tmpStr2 = " AND 0=1"
        End If

        ' Only document types 4 and 8 pass this filter, and it is added only to the DummyTran and
        ' DummyTranPayment filters, not to the credit-money filter.
        WhereString = WhereString & " AND DocType IN (4,8)"

        ' The date and time parts are joined without padding to make a suffix that differs between
        ' calls. For example, 1 h 5 min 9 s 7 ms contributes "1597".
        Dim todayString As String = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString

        Dim LoggingStr As String = ""

        y = 0
        ' When ImportDataToCopyTable is 0, tables are used without a suffix. Otherwise the suffix
        ' is the shop id padded to four digits, and the shop filter is appended again. For
        ' example, ShopID 7 gives paybycreditmoney0007 and ShopID 0 gives paybycreditmoney0000
        ' with ShopID IN (0).
        If prpList.Rows(0).Item("ImportDataToCopyTable") = 0 Then
            tmpSQL = ""
        Else

            Dim strZero As String = ""
            ' The loop runs 4 minus the number of digits times. For an id of four or more digits,
            ' the end is below 1 and no zeros are added.
            For x = 1 To 4 - Len(storeValue(y).ToString)
                strZero = strZero & "0"
            Next
            tmpSQL = strZero & storeValue(y).ToString
            WhereString = WhereString & " AND ShopID IN (" & storeValue(y).ToString & ")"
            tmpStr1 = tmpStr1 & " AND ShopID IN (" & storeValue(y).ToString & ")"
        End If


        ' LoggingStr collects a timestamp after each query stage, separated by <br>.
        LoggingStr = DateTimeUtil.CurrentDateTime()

        ' Only credit-money payments with status 2 are summed. The left join keeps payments whose
        ' type has no paytype row, and their PayTypeName comes back NULL. Rows are grouped per pay
        ' type and per shop.
        mySelectQueryCMPayType = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & tmpSQL & " a left outer join paytype b ON a.PayTypeID=b.TypeID" & " where a.CreditMoneyStatusID=2 " & tmpStr1 & " group by a.PayTypeID,b.PayType,ShopID order by a.PayTypeID,b.PayType,ShopID"

        Dim SaleCreditMoneyPayType As DataTable
        SaleCreditMoneyPayType = objDB.List(mySelectQueryCMPayType, objCnn)

        Dim DummyID As String = todayString
        ' The table is dropped before it is created so that a leftover table with the same name
        ' cannot make the CREATE fail.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & DummyID, objCnn)
        ' The column order matches the SELECT in createTempTable1, because the INSERT ... SELECT
        ' below fills the columns by position.
        objDB.sqlExecute("create table DummyPayType_" & DummyID & " (PayTypeID int NOT NULL , PayTypeName varchar(100), TotalPay decimal(18,4), TotalPayDiscount decimal(18,4), TotalVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint)", objCnn)

        Dim createTempTable1 As String = ""

        ' The discount is rounded per payment row before summing. For example, a PaidAmount of 250
        ' at PrepaidDiscountPercent 3 adds 7.5.
        createTempTable1 = "select PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from DummyTranPayment" & " a where a.TransactionStatusID=2 " & WhereString & " group by PayTypeID,PayTypeName,IsSale,IsVAT, IsOtherReceipt order by PayTypeID,PayTypeName,IsSale DESC "

        objDB.sqlExecute("insert into DummyPayType_" & DummyID & " " & createTempTable1, objCnn)

        ' The inner join to PayType drops any type id without a PayType row. count(*) counts the
        ' IsSale/IsVAT/IsOtherReceipt groups stored for each type.
        PayTypeList = objDB.List("select count(*),PayTypeID,c.PayType As PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt from DummyPayType_" & DummyID & " a, PayType c where a.PayTypeID=c.TypeID group by PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID", objCnn)

        LoggingStr = LoggingStr & "<br>" & DateTimeUtil.CurrentDateTime()

        ' The mode is chosen in this order: ReportByBill gives per-shop totals, GroupByParam 1
        ' gives weekday totals, and any other value gives hour-of-day totals. ReportByProduct and
        ' ReportByTime are not consulted.
        If ReportByBill Then

            ' The innermost subquery groups by transaction, so bill-level amounts such as VAT and
            ' service charge are counted once per bill and not once per detail row. aa sums those
            ' per shop, bb sums line amounts per shop, and ProductLevel supplies the shop name and
            ' code. The shop name is also returned as SaleDate so the display can label rows the
            ' same way in every mode. RetailPrice counts only rows with ProductSetType >= 0.
            mySelectQuery = "select p.ProductLevelName As SaleDate,aa.ShopID,p.ProductLevelName As ShopName,p.ProductLevelCode As ShopCode,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount from " &
                "(select a.ShopID,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT " &
                "from ( select count(*),ShopID,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & WhereString & " group by ShopID,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a " &
                "group by a.ShopID ) aa, " &
                " (select ShopID,SUM(Amount) AS Amount,SUM(c.TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, c.TotalRetailPrice, 0)) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from DummyTran c where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & WhereString & " GROUP BY ShopID) bb, " &
                "ProductLevel p where aa.ShopID=bb.ShopID AND aa.ShopID=p.ProductLevelID"

            ' Payments are summed per shop and per pay type, matching the per-shop rows above.
            mySelectQueryPayType = "select a.ShopID,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment" & " a where a.TransactionStatusID=2 " & WhereString & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,a.ShopID "

        ElseIf GroupByParam = 1 Then

            ' WEEKDAY gives 0 for Monday through 6 for Sunday. It is the join key between aa and
            ' bb and the sort key, while DAYNAME supplies the label. The inner subquery also
            ' groups by SaleDate, so each bill's totals are taken once per date.
            mySelectQuery = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount from " &
                    "(select DAYNAME(SaleDate) As DespString,WEEKDAY(SaleDate) As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT " &
                    "from ( select count(*),SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & WhereString & " group by SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a " &
                    "group by WEEKDAY(SaleDate) ) aa, " &
                    " (select DAYNAME(SaleDate) As DespString,WEEKDAY(SaleDate) As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran  a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & WhereString & " GROUP BY WEEKDAY(SaleDate)) bb where aa.DespValue=bb.DespValue " &
                    " Order By aa.DespValue"

            ' Payments are grouped by weekday with the same DAYNAME label and WEEKDAY order, so
            ' they line up with the weekday summary rows.
            mySelectQueryPayType = "select DAYNAME(a.SaleDate) AS SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment" & " a where a.TransactionStatusID=2 " & WhereString & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate),a.PayTypeID"

        Else

            ' HOUR(OpenTime), from 0 to 23, serves as the label, the join key and the sort order,
            ' so a bill falls into the hour in which it was opened.
            mySelectQuery = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount from " &
                    "(select HOUR(OpenTime) As DespString,HOUR(OpenTime) As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT " &
                    "from ( select count(*),OpenTime,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & WhereString & " group by OpenTime,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a " &
                    "group by HOUR(OpenTime) ) aa, " &
                    " (select HOUR(OpenTime) As DespString,HOUR(OpenTime) As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & WhereString & " GROUP BY HOUR(OpenTime)) bb where aa.DespValue=bb.DespValue " &
                    " Order By aa.DespValue"

            ' Payments are grouped by the same opening hour so they align with the hourly summary
            ' rows.
            mySelectQueryPayType = "select HOUR(a.OpenTime) AS SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment" & " a where a.TransactionStatusID=2 " & WhereString & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,HOUR(a.OpenTime) order by HOUR(a.OpenTime),a.PayTypeID"

        End If


        ' The variable is reused to read the per-call table back in the same order it was filled.
        createTempTable1 = "select * from DummyPayType_" & DummyID & " order by PayTypeID,PayTypeName,IsSale DESC"

        Dim DummySale As DataTable
        DummySale = objDB.List(mySelectQuery, objCnn)

        LoggingStr = LoggingStr & "<br>" & DateTimeUtil.CurrentDateTime()

        Dim DummySalePayType As DataTable


        DummySalePayType = objDB.List(mySelectQueryPayType, objCnn)

        LoggingStr = LoggingStr & "<br>" & DateTimeUtil.CurrentDateTime()

        ' The read of the per-call table is an argument to this call, so it runs while the table
        ' still exists. The drop must stay after this line.
        TempOutput = SaleReportAllDisplay(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption,
                                             StartDate, EndDate, DummySale, objDB.List(createTempTable1, objCnn), SaleCreditMoneyPayType, _
                                             PayTypeList, DummySalePayType, DisplayGraph, False, DisplaySummary, LangID, objCnn)

        ' The per-call table is removed once the display has its rows, so tables with these
        ' suffixes do not pile up in the database.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & DummyID, objCnn)

        LoggingStr = LoggingStr & "<br>" & DateTimeUtil.CurrentDateTime() & "<p>" & createTempTable1 & "<p>"

        ' The function returns the display output.
        SaleReportsAll = TempOutput


    End Function


End Class
