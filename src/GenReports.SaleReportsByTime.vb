Imports Newtonsoft.Json
Imports BackOfficeClass
Imports POSMySQL.POSControl
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports pRoMiSeUtil
Imports MySql.Data.MySqlClient
Imports Item

Partial Public Class GenReports

#Region "Sale Report"

    ''' <summary>
    ''' Builds shop, date, transaction and time-of-day filters, then loads credit-money pay totals
    ''' and the sale pay types. Only when ReportByProduct is True does it build a per-product
    ''' breakdown, pass it to SaleReportByProductByTime, and return the filled outputString. Every
    ''' other path reaches End Function and returns Nothing.
    ''' </summary>
    Function SaleReportsByTime(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet,
                                ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String,
                                ByVal LangID As Integer, ByVal ViewOption As Integer, _
                                ByVal ReportByBill As Boolean, _
                                ByVal ReportByProduct As Boolean, _
                                ByVal ReportByTime As Boolean, _
                                ByVal GroupByParam As Integer, _
                                ByVal StartDate As String, ByVal EndDate As String, _
                                ByVal StartTimeHour As String, ByVal StartTimeMinute As String, _
                                ByVal EndTimeHour As String, ByVal EndTimeMinute As String, _
                                ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, _
                                ByVal DisplaySummary As Boolean, _
                                ByVal ExpandReceipt As Boolean, _
                                ByVal DisplayGraph As Boolean, _
                                ByVal objCnn As MySqlConnection) As String
        ' sqlChk filters ordertransaction under alias a, and saleMoneySQL filters
        ' paybycreditmoney. saleMoneySQL starts as Nothing, which & treats as an empty string and
        ' Trim turns into "".
        Dim sqlChk As String = ""
        Dim sqlCmd As String
        Dim sqlTransStatus As String
        Dim pv As DataTable
        Dim pref As BackOfficeClass.Configuration.CPreferences
        Dim j As Integer
        Dim ControlPrice As Boolean
        Dim saleMoneySQL As String
        Dim dtSale As DataTable

        Dim POSDB As String
        Dim SaleReportString As String
        Dim ShopIDSQL As String

        ShopIDSQL = ""
        SaleReportString = ""
        pref = New BackOfficeClass.Configuration.CPreferences
        pv = pref.PropertyInfo(1, objCnn)

        Dim tmpStr As String = ""

        ' When ImportDataToCopyTable is 1, table names get the shop id padded to four digits, so
        ' ShopID 12 reads OrderTransaction0012. Any other value uses the tables without a suffix.
        If pv.Rows(0)("ImportDataToCopyTable") = 1 Then
            For j = 1 To 4 - Len(ShopID.ToString)
                tmpStr = tmpStr & "0"
            Next
            POSDB = tmpStr & ShopID.ToString
        Else
            POSDB = ""
        End If

        ControlPrice = False
        ' If EnableNotInRevenue cannot be converted to Boolean, for example because it is DBNull,
        ' the exception is caught and ControlPrice stays False.
        Try
            ControlPrice = pv.Rows(0)("EnableNotInRevenue")
        Catch ex As Exception
            ControlPrice = False
        End Try

        ' ProductNameForReport picks the product-name column that matches LangID.
        Dim sqlSelectProductField As String = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"

        ' For ShopID 0, the ProductLevel ids are joined after a leading "0". For example, ids 1
        ' and 3 give "0,1,3".
        If ShopID = 0 Then
            Dim category As New BackOfficeClass.Configuration.CCategory
            Dim tmpTable As DataTable = category.GetProductLevel(-999, objCnn)
            For j = 0 To tmpTable.Rows.Count - 1
                ShopIDSQL = ShopIDSQL & "," & tmpTable.Rows(j)("ProductLevelID").ToString
            Next
            If ShopIDSQL <> "" Then
                ShopIDSQL = "0" & ShopIDSQL
            End If
        Else
            ShopIDSQL = ShopID.ToString
        End If

        ' Both ids must be positive to restrict the report to one transaction.
        If TransactionID > 0 And ComputerID > 0 Then
            sqlChk = sqlChk & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        If ShopID > 0 Then
            sqlChk = sqlChk & " AND a.ShopID IN (" & ShopIDSQL & ")"
            saleMoneySQL = saleMoneySQL & " AND ShopID IN (" & ShopIDSQL & ")"
            sqlTransStatus = sqlTransStatus & " AND a.ShopID IN (" & ShopIDSQL & ")"
        End If

        ' The dates are inserted verbatim as SQL expressions. The start is inclusive and the end
        ' exclusive, as in the other report.
        If StartDate <> "" And EndDate <> "" Then
            sqlChk = sqlChk & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            saleMoneySQL = saleMoneySQL & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            sqlTransStatus = sqlTransStatus & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        Dim sTime As String = ""
        Dim eTime As String = ""
        ' The time window compares the time-of-day of OpenTime in seconds, with both ends
        ' inclusive, and applies on every day of the date range. Hour "9" and minute "30" give
        ' "9:30:0", which is 34200 seconds. A start later than the end matches nothing. These
        ' filters go only into sqlChk, so credit-money totals ignore them.
        If IsNumeric(StartTimeHour) = True And IsNumeric(StartTimeMinute) = True Then
            sTime = StartTimeHour & ":" & StartTimeMinute & ":0"
            sqlChk = sqlChk & " AND ( TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & sTime & "') )"
        End If

        If IsNumeric(EndTimeHour) = True And IsNumeric(EndTimeMinute) = True Then
            eTime = EndTimeHour & ":" & EndTimeMinute & ":0"
            sqlChk = sqlChk & " AND ( TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & eTime & "') )"
        End If

        ' With no shop and no date filter, " AND 0=1" makes the credit-money query return nothing
        ' instead of every payment.
        If Trim(saleMoneySQL) = "" Then
            saleMoneySQL = " AND 0=1"
            sqlTransStatus = " AND 0=1"
        End If

        Dim selFields As String = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        ' Credit-money payments with status 2 are totalled per pay type across all filtered shops.
        ' The left join keeps payments whose type is unknown.
        sqlCmd = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & POSDB & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & saleMoneySQL &
                " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        Dim dt As DataTable = objDB.List(sqlCmd, objCnn)

        Dim sqlBankName As String = "select * from BankName where 0=1"
        PayTypeList = GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)

        ' Sale Details
        Dim GenString As String = ""
        Dim CoverString As String = ""

        ' And binds tighter than Or, so this is true when ReportByProduct is set, or when it is
        ' not set but ViewOption is 0 and ExpandReceipt is True. In that second case only the
        ' temporary table is built.
        If ReportByProduct = True Or ReportByProduct = False And ViewOption = 0 And ExpandReceipt = True Then

            ' Each bill's SalePrice is summed per VAT type. The result becomes the denominator
            ' that spreads bill-level VAT and discounts over the lines. It excludes the same set
            ' types (-1, -3, 14, 16) as the product query so that the shares add up per bill.
            sqlCmd = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & POSDB & " a, OrderDetail" & POSDB & " b, OrderDiscountDetail" & POSDB & " c " &
                        "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & sqlChk &
                        " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

            ' The temporary table belongs to the session on objCnn, so it is dropped first so that
            ' repeated calls on the same connection can recreate it.
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReport", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummySaleReport " & sqlCmd, objCnn)

            If ReportByProduct = True Then
                ' Each line's share of a bill amount is c.SalePrice / f.TotalProductSale. Example:
                ' a line of 60 in a 200 bill with OtherAmountDiscount 20 gets a discount share of
                ' 6. With VATType 1, TransactionVAT 14 and no exclude or service VAT, it gets a
                ' VAT share of 4.2, so SalePriceBeforeVAT is 49.8. VATType 2 adds the excluded-VAT
                ' share only when TransactionVAT is 0. A zero denominator gives NULL in MySQL,
                ' which SUM skips. TotalRetailPrice uses retail price for set types >= 0,
                ' SalePrice for -4, and 0 otherwise.
                sqlCmd = "SELECT a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode," & sqlSelectProductField & ", p.ProductDeptID" & _
                            ",pd.ProductGroupID" & ", pd.ProductDeptName" & ",pg.ProductGroupName" &
                            ",SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(a.TransactionVAT-a.TransactionExcludeVAT) AS TransactionIncludeVAT" &
                            ",  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), " & _
                            "IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT" &
                        ", SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT" &
                        ", SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount" &
                        ", SUM(c.MemberDiscount) AS MemberDiscount" &
                        ", SUM(c.StaffDiscount) AS StaffDiscount" &
                        ", SUM(c.CouponDiscount) AS CouponDiscount" &
                        ", SUM(c.VoucherDiscount) AS VoucherDiscount" &
                        ", SUM(c.OtherPercentDiscount) AS OtherPercentDiscount" &
                        ", SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount" &
                        ", SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" &
                        ", SUM(IF(b.VATType=2,a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" &
                        " FROM ordertransaction" & POSDB & " a inner join orderdetail" & POSDB & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" &
                        " inner join orderdiscountdetail" & POSDB & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" &
                        " inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType" &
                        " left outer join Products p ON b.ProductID=p.ProductID" &
                        " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" &
                        " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" &
                        " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 " & sqlChk &
                        " " &
                        " GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName" &
                        " ORDER BY pd.ProductGroupID,p.ProductDeptID,p.ProductName"

                ' Pay totals come from paydetail joined to the filtered transactions, so the time
                ' window applies to them too. Ordering by IsSale DESC puts sale types first within
                ' each pay type.
                Dim sqlPayType As String = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" & POSDB & " a, paydetail" & POSDB & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & sqlChk & _
                        " group by b.PayTypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

                dtSale = objDB.List(sqlCmd, objCnn)

                ' Both values are reset because SaleReportByProductByTime fills them by reference.
                outputString = ""
                grandTotal = 0
                SaleReportByProductByTime(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtSale, objDB.List(sqlPayType, objCnn), dt, LangID, objCnn)
                ' This returns the string that was also written to the ByRef outputString.
                Return outputString
            End If
        End If

    End Function

#End Region


End Class
