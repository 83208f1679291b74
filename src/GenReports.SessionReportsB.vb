Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports CostingClass
Imports pRoMiSeLanguage
Imports POSBackOfficeReport
Partial Public Class GenReports

#Region "Sale Report"
    ''' <summary>
    ''' Gathers one shop's session sales into dtTable (per product) and PaymentResult (per pay
    ''' type), then renders them and returns the HTML. StartDate, EndDate and the IDs are spliced
    ''' into the SQL text as they are, so the dates must arrive as SQL-ready expressions. The range
    ''' runs from StartDate up to but not including EndDate. DummySaleReport is a temporary table on
    ''' objCnn, so every query that joins it must run on that same connection.
    ''' </summary>
    Public Function SessionReportsB(ByRef dtTable As DataTable, ByRef PaymentResult As DataTable, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal StaffID As Integer, ByVal SessionID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dtCriteria As String = ""
        Dim dtHaving As String

        Dim converter As CultureInfo
        Dim dtFormat As DataTable
        Dim i, CompensateOtherDiscountAmount, CompensateOtherDiscountSale As Double
        Dim j As Integer
        Dim buf As String
        Dim dtResult As DataTable
        Dim FieldGroup, SessionOrderField, SessionPayField As String
        Dim dtPayResult, dtPay As DataTable
        Dim SumPaySQL, OrderSQL, PaySQL, ProductNameSt, ShopCriteriaSQL, CriteriaSQL As String
        Dim lang As String = "text"
        SessionReportsB = ""


        Dim m As Integer
        Dim zeroSt As String = ""
        Dim objTable As DataTable
        Dim FullShopCode As String
        Dim DummyProductSaleSQL As String
        Dim FieldDateSession, DailyPayCriteriaSQL As String
        Dim PickJoinSQL As String
        Dim cPickData As DataTable
        Dim RoundValue As Double

        RoundValue = 0
        objTable = objDB.List("select * from property", objCnn)
        ' Left-pads ShopID with zeros to four digits: ShopID 12 runs the loop 1 To 2, giving
        ' zeroSt "00" and the code "0012". An ID of four or more digits runs the loop zero times
        ' and is used as it is.
        For m = 1 To 4 - Len(ShopID.ToString)
            zeroSt = zeroSt & "0"
        Next

        ' When ImportDataToCopyTable is 1 in the first property row, each table name below gets
        ' the padded code as a suffix, for example Session0012. Otherwise the plain table names
        ' are used.
        If objTable.Rows(0)("ImportDataToCopyTable") = 1 Then
            FullShopCode = zeroSt & ShopID.ToString
        Else
            FullShopCode = ""
        End If

        ' A date filter needs both dates. With either one empty, no session-date filter is added
        ' and PaySQL becomes a condition that no row meets.
        If StartDate <> "" And EndDate <> "" Then
            CriteriaSQL = CriteriaSQL & " AND (ss.SessionDate >= " & StartDate & " AND ss.SessionDate < " & EndDate & ")"
            PaySQL = " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        Else
            PaySQL = " AND 0=1"
        End If

        ProductNameSt = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"

        If StaffID > 0 Then
            CriteriaSQL = CriteriaSQL & " AND ss.OpenStaffID=" & StaffID.ToString
        End If

        If SessionID > 0 Then
            CriteriaSQL = CriteriaSQL & " AND ss.SessionID=" & SessionID.ToString
        End If

        ' OrderSQL keeps only the ss-prefixed filters, because the session query below aliases
        ' just ss. The a.DocType filter goes only into the queries that join OrderTransaction as
        ' a.
        OrderSQL = CriteriaSQL
        CriteriaSQL = CriteriaSQL & " AND a.DocType=8"

        FieldGroup = " a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        ShopCriteriaSQL = ""

        ' ProductLevelID is read from the Session table, so this shop filter reaches only the
        ' sessionTable query. The order queries filter the shop through a.ShopID instead.
        If ShopID > 0 Then
            ShopCriteriaSQL = ShopCriteriaSQL & " AND ProductLevelID=" & ShopID.ToString
        End If


        Dim sessionTable As DataTable

        sessionTable = objDB.List("select * from Session" & FullShopCode & " ss where 0=0 " & OrderSQL & ShopCriteriaSQL & " order by ss.computerid,ss.sessionid", objCnn)

        PickJoinSQL = ""

        SessionOrderField = ",a.ReceiptID As ReceiptID,a.ReceiptMonth As ReceiptMonth,a.ReceiptYear As ReceiptYear"
        SessionPayField = ",a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        FieldDateSession = ",a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        ' When this shop property is 2, 3 or 4, an inner join to PickTransactionDetail is added.
        ' Only transactions with matching pick rows then enter DummySaleReport and, through the
        ' joins on it, the product and payment results.
        cPickData = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=1 AND PropertyID=30 AND KeyID=" & ShopID.ToString, objCnn)

        If cPickData.Rows.Count > 0 Then
            If cPickData.Rows(0)("PropertyValue") = 2 OrElse cPickData.Rows(0)("PropertyValue") = 3 OrElse cPickData.Rows(0)("PropertyValue") = 4 Then
                PickJoinSQL = " inner join PickTransactionDetail pt ON a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID "
                SessionOrderField = ",pt.ReceiptID As ReceiptID,pt.ReceiptMonth As ReceiptMonth,pt.ReceiptYear As ReceiptYear"
                SessionPayField = ",pt.ReceiptYear,pt.ReceiptMonth,pt.ReceiptID"
                FieldDateSession = ",pt.ReceiptYear,pt.ReceiptMonth,pt.ReceiptID"
            End If
        End If

        ' Holds, per transaction, computer and VAT type, the sum of line SalePrice. The main query
        ' divides by it to share transaction-level amounts across lines. Example: lines of 60 and
        ' 40 give 100, so an OtherAmountDiscount of 10 is split as 6 and 4.
        DummyProductSaleSQL = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice from OrderTransaction" & FullShopCode & " a inner join OrderDetail" & FullShopCode & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join OrderDiscountDetail" & FullShopCode & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID inner join Session" & FullShopCode & " ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID " & PickJoinSQL & " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.ShopID=" & ShopID.ToString & CriteriaSQL & " GROUP BY a.TransactionID,a.ComputerID,b.VATType"
        ' A temporary table lasts as long as the connection. Without this drop, a second report on
        ' the same objCnn would fail at create.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        ' The insert maps columns by position, so the selected TotalExcludePrice lands in
        ' TotalProductSale.
        objDB.sqlExecute("insert into DummySaleReport " & DummyProductSaleSQL, objCnn)

        CompensateOtherDiscountAmount = 0
        buf = ""
        dtFormat = Fm.FormatParam(FormatObject, LangID, objCnn)
        converter = New CultureInfo(FormatObject.CultureString)

        ' For VATType 1 with non-zero TransactionVAT, the line's share of TransactionVAT minus
        ' TransactionExcludeVAT minus ServiceChargeVAT is removed from SalePrice and reported as
        ' ProductVAT. For VATType 2, the share of TransactionExcludeVAT becomes ProductExcludeVAT,
        ' for example 50/200 of 14 = 3.5. TotalRetailPrice uses SalePrice for set type -4 and 0
        ' for other negative set types.
        dtCriteria = "SELECT ss.SessionID,CONCAT(eds.StaffFirstName, ' ',eds.StaffLastName) AS EndDayStaff,CONCAT(so.StaffFirstName, ' ',so.StaffLastName) AS OpenStaff, CONCAT(sc.StaffFirstName, ' ',sc.StaffLastName) AS CloseStaff,ss.OpenSessionDateTime,ss.CloseSessionDateTime,ss.SessionDate,ss.OpenSessionAmount,ss.CloseSessionAmount,cp.RegistrationNumber AS ComputerName,a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode," & ProductNameSt & ", p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(a.TransactionVAT-a.TransactionExcludeVAT) AS TransactionIncludeVAT,  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" _
             & " FROM ordertransaction" & FullShopCode & " a inner join orderdetail" & FullShopCode & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" & FullShopCode & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType" _
             & " inner join Session" & FullShopCode & " ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID" _
             & " left outer join Staffs so ON ss.OpenStaffID=so.StaffID" _
             & " left outer join Staffs sc ON ss.CloseStaffID=sc.StaffID" _
             & " left outer join ComputerName cp ON ss.ComputerID=cp.ComputerID" _
             & " left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" _
             & " left outer join SessionEndDayDetail ed ON a.SaleDate=ed.SessionDate AND a.ShopID=ed.ProductLevelID" _
             & " left outer join Staffs eds ON ed.EndDayStaffID=eds.StaffID" _
             & " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 AND a.ShopID=" & ShopID.ToString & CriteriaSQL & dtHaving & "  GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName ORDER BY ss.SessionID,p.ProductDeptID,pd.ProductGroupID"

        dtResult = objDB.List(dtCriteria, objCnn)
        ' The join to DummySaleReport limits payments to transactions that entered the temporary
        ' table, so the pick join and the ReceiptID and set-type filters apply here as well.
        dtPayResult = objDB.List("select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, IsSale, IsVAT from ordertransaction" & FullShopCode & " a, paydetail" & FullShopCode & " b, paytype c, session" & FullShopCode & " ss, DummySaleReport d where a.transactionid=b.transactionid and a.computerid=b.computerid and a.transactionid=d.transactionid and a.computerid=d.computerid and b.PayTypeID=c.TypeID AND a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID and a.TransactionStatusID=2 " & CriteriaSQL & dtHaving & " group by b.PayTypeID,c.PayType,IsSale, IsVAT order by b.PayTypeID,c.PayType,IsSale DESC", objCnn)

        dtTable = dtResult
        PaymentResult = dtPayResult

        ' With no product rows, buf stays empty, so the function returns an empty string.
        If dtResult.Rows.Count > 0 Then

            ' j keeps its default of 0, so the pay query and the render call both use the first
            ' sessionTable row. That table must therefore hold a row whenever product rows exist.
            DailyPayCriteriaSQL = " AND a.SessionID=" & sessionTable.Rows(j)("SessionID").ToString & " AND a.CloseComputerID=" & sessionTable.Rows(j)("ComputerID").ToString

            PaySQL = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS totalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & FullShopCode & " a left outer join paytype b ON a.PayTypeID=b.TypeID where 0=0 " & DailyPayCriteriaSQL & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

            dtPay = objDB.List(PaySQL, objCnn)

            SumPaySQL = SumPaySQL & "<p>" & PaySQL

            SessionEndDayReportByProduct(buf, CompensateOtherDiscountSale, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtResult, dtPayResult, dtPay, True, sessionTable.Rows(j)("SessionID"), sessionTable.Rows(j)("ComputerID"), LangID, objCnn)

            ' The other-discount amount that the render call hands back is added to the running
            ' total.
            CompensateOtherDiscountAmount = CompensateOtherDiscountAmount + CompensateOtherDiscountSale

            i = i + sessionTable.Rows(j)("CloseSessionAmount")

            buf = buf & "</table>"

        End If


        SessionReportsB = SessionReportsB & buf

    End Function

#End Region

End Class
