Imports Microsoft.VisualBasic
Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports System
Imports System.Data
Imports pRoMiSeUtil
Imports pRoMiSeLanguage
Imports System.Globalization
Imports Newtonsoft.Json

Partial Public Class GenReports

    ''' <summary>
    ''' Builds the HTML for the session-by-staff sales report and returns it. The ByRef dtTable
    ''' receives product rows and the ByRef PaymentResult receives pay-type totals.
    ''' SessionReportStaffByProduct renders those rows, and this method then appends a credit-money
    ''' table. The return value is the rendered product and payment part followed by that table.
    ''' </summary>
    Function SessionStaffReports(ByRef dtTable As DataTable, ByRef PaymentResult As DataTable, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal StaffID As Integer, ByVal SessionID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim sqlStr As String
        Dim rsTmp As DataTable
        Dim i As Integer
        Dim ShowStr As String
        Dim ShowSubStr As String = ""
        Dim GrandTotal As Double
        Dim PayTypeSQLStr As String
        Dim s As String
        Dim TotalPay As Double
        Dim SubTotalPay As Double
        Dim PayType As String
        Dim ConditionStr As String
        Dim strOption As String = "text"
        Dim Temp As Integer
        Dim TmpStr As String
        Dim TmpStr2 As String
        Dim IsPayCreditFromPayDate As Boolean
        Dim rsCreditProperty As DataTable
        Dim SessionIDStr As String
        Dim SessionStr As String
        Dim rsProperty As DataTable
        Dim TmpShopID As String
        Dim CnSpecificShop As String
        Dim ProductNameStr As String
        Dim Culture As CultureInfo
        Dim rsParamFormating As DataTable

        ' Runs with FormatObject before the culture is built, because FormatObject.CultureString
        ' and FormatObject.CurrencyFormat are read from it afterwards.
        rsParamFormating = Fm.FormatParam(FormatObject, LangID, objCnn)

        ' This culture formats every currency amount written into the credit-money table.
        Culture = New System.Globalization.CultureInfo(FormatObject.CultureString)

        ConditionStr = ""

        GrandTotal = 0

        ' Rows(0) is read without a count check, so an empty property table raises an exception
        ' here.
        rsProperty = objDB.List("select * from property", objCnn)
        ' When the flag is 1, the shop ID, zero-padded to four digits, is appended to every
        ' transaction table name. The loop runs 4 minus the digit count times, so ShopID 7 gives
        ' "0007" and the query reads OrderTransaction0007. An ID with four or more digits is used
        ' unpadded.
        If rsProperty.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            TmpShopID = ""
            For Temp = 1 To 4 - Len(ShopID.ToString)
                TmpShopID = TmpShopID & "0"
            Next
            SessionIDStr = TmpShopID & ShopID.ToString
        Else
            SessionIDStr = ""
        End If

        rsCreditProperty = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        ' With no matching row, IsPayCreditFromPayDate keeps its default of False, and payments
        ' then match pay types on PayTypeID only.
        If rsCreditProperty.Rows.Count > 0 Then
            If rsCreditProperty.Rows(0).Item("PropertyValue") = 1 Then
                IsPayCreditFromPayDate = True
            Else
                IsPayCreditFromPayDate = False
            End If
        End If

        ' The dates are pasted into the SQL as they are, so callers must pass ready-made SQL date
        ' literals. The range is half-open: SessionDate is at or after StartDate and before
        ' EndDate. If either date is empty, sessions are not filtered by date at all.
        If StartDate <> "" And EndDate <> "" Then
            ConditionStr = ConditionStr & " AND (ss.SessionDate >= " & StartDate & " AND ss.SessionDate < " & EndDate & ")"
            TmpStr2 = " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        Else
            TmpStr2 = " AND 0=1"
        End If

        ' Only the staff member who opened the session is matched. The closing staff is not
        ' checked.
        If StaffID > 0 Then
            ConditionStr = ConditionStr & " AND ss.OpenStaffID=" & StaffID.ToString
        End If

        SessionStr = ""
        ' Only the product query at the line where dtTable is filled gets SessionStr, with
        ' SessionID bound as @p0. The payment and credit-money queries use ConditionStr alone, so
        ' they cover every session that matches the date, staff and shop filters.
        If SessionID > 0 Then
            SessionStr = " AND ss.SessionID=@p0"
        End If


        TmpStr = " a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        CnSpecificShop = ""
        ' The a.ShopID condition is also appended to the credit-money query, where alias a is
        ' paybycreditmoney.
        If ShopID > 0 Then
            CnSpecificShop = CnSpecificShop & " AND ProductLevelID=" & ShopID.ToString
            ConditionStr = ConditionStr & " AND a.ShopID=" & ShopID.ToString
        End If
        ' The product name column depends on LangID and is always aliased ProductName, so later
        ' readers use the same column name in any language.
        ProductNameStr = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"


        ' Sums SalePrice per transaction, computer and VATType into TotalProductSale. The main
        ' query divides each line's SalePrice by this total to spread transaction-level VAT and
        ' OtherAmountDiscount across lines. For example, a line of 30 in a 100 total with
        ' OtherAmountDiscount 10 gets CompensateOtherDiscount 30*10/100 = 3.
        Dim QuerySale As String
        QuerySale = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice" & _
                                " FROM OrderTransaction" & SessionIDStr & " a, OrderDetail" & SessionIDStr & " b, OrderDiscountDetail" & SessionIDStr & " c, Session" & SessionIDStr & " ss" & _
                                " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID" & _
                                " AND a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID AND a.ReceiptID > 0" & _
                                " AND b.ProductSetType NOT IN (-1,-3,14,16) " & ConditionStr & _
                                " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"
        ' The temporary table lives per connection. Dropping it first lets the report run again on
        ' the same connection. It must be filled before the main query runs, because that query
        ' inner-joins it.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummySaleReport " & QuerySale, objCnn)


        ShowStr = ""
        ' SalePriceBeforeVAT removes the line's prorated share of OtherAmountDiscount in every
        ' case. For VATType 1 with non-zero TransactionVAT, it also removes the prorated share of
        ' TransactionVAT minus TransactionExcludeVAT minus ServiceChargeVAT. For VATType 2 with
        ' zero TransactionVAT, it adds back the prorated TransactionExcludeVAT. Only receipted
        ' rows with TransactionStatusID 2 are counted.
        sqlStr = "SELECT ss.SessionID,CONCAT(so.StaffFirstName, ' ',so.StaffLastName) AS OpenStaff, CONCAT(sc.StaffFirstName, ' ',sc.StaffLastName) AS CloseStaff, ss.OpenSessionDateTime,ss.CloseSessionDateTime,ss.SessionDate,ss.OpenSessionAmount,ss.CloseSessionAmount,cp.RegistrationNumber AS ComputerName, a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode," & _
                ProductNameStr & ", p.ProductDeptID,pd.ProductGroupID,  pd.ProductDeptName,pg.ProductGroupName,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice," & _
                "SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,  IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(a.TransactionVAT-a.TransactionExcludeVAT) AS TransactionIncludeVAT, SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, " & _
                "SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, " & _
                "SUM(IF(b.VATType=2,a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" & _
                " FROM ordertransaction" & SessionIDStr & " a inner join orderdetail" & SessionIDStr & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                " inner join orderdiscountdetail" & SessionIDStr & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                " inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType " & _
                " inner join Session" & SessionIDStr & " ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID " & _
                " left outer join Staffs so ON ss.OpenStaffID=so.StaffID left outer join Staffs sc ON ss.CloseStaffID=sc.StaffID " & _
                " left outer join ComputerName cp ON ss.ComputerID=cp.ComputerID left outer join Products p ON b.ProductID=p.ProductID " & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 " & ConditionStr & SessionStr & "  GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName,  p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName ORDER BY ss.SessionID,p.ProductDeptID,pd.ProductGroupID"

        'sub-total payment detail
        If IsPayCreditFromPayDate = False Then
            PayTypeSQLStr = " AND b.PayTypeID=c.TypeID "
        Else
            PayTypeSQLStr = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
        End If
        s = "Select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, c.IsSale, c.IsVAT, c.IsOtherReceipt From ordertransaction" & SessionIDStr & " a, paydetail" & SessionIDStr & " b, paytype c, session" & SessionIDStr & " ss Where a.transactionid=b.transactionid and a.computerid=b.computerid AND  a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID and a.TransactionStatusID=2 " & PayTypeSQLStr & ConditionStr & " Group by b.PayTypeID,c.PayType,c.IsSale, c.IsVAT, c.IsOtherReceipt Order by b.PayTypeID,c.PayType,IsSale DESC"

        ' The product query is the only one given SessionID as a parameter value.
        dtTable = objDB.List(sqlStr, objCnn, SessionID)
        PaymentResult = objDB.List(s, objCnn)

        'credit money
        sqlStr = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS totalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & SessionIDStr & " a inner join Session" & SessionIDStr & " ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join paytype b ON a.PayTypeID=b.TypeID where 0=0 " & ConditionStr & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        ' Sums the credit-money payments per pay type for the same sessions. The same rows are
        ' passed to the product renderer and also drawn below.
        rsTmp = objDB.List(sqlStr, objCnn)
        ' After the call, SubTotalPay is added to GrandTotal, and ShowStr becomes the first part
        ' of the returned HTML.
        SessionReportStaffByProduct(ShowStr, SubTotalPay, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtTable, PaymentResult, rsTmp, True, StaffID, LangID, objCnn)
        GrandTotal = GrandTotal + SubTotalPay
        ShowSubStr = ShowSubStr & ShowStr

        ' ShowStr is reused here to start the separate credit-money table.
        ShowStr = "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"

        TotalPay = 0
        SubTotalPay = 0
        If rsTmp.Rows.Count > 0 Then
            For i = 0 To rsTmp.Rows.Count - 1
                ' Rows with a NULL TotalPay add nothing and draw no row. A missing paytype match
                ' shows as "Back Office".
                If Not IsDBNull(rsTmp.Rows(i).Item("TotalPay")) Then
                    TotalPay = TotalPay + rsTmp.Rows(i).Item("TotalPay")
                    ShowStr = ShowStr & "<tr>"
                    If Not IsDBNull(rsTmp.Rows(i).Item("PayTypeName")) Then
                        PayType = rsTmp.Rows(i).Item("PayTypeName")
                    Else
                        PayType = "Back Office"
                    End If

                    ' The dates go into a single-quoted JavaScript string inside the URL, so their
                    ' single quotes are escaped as \'. The link opens report_creditmoney.aspx for
                    ' that pay type in a popup window.
                    ShowStr = ShowStr & "<td align=""left"" class=""" & strOption & """><a href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & rsTmp.Rows(i).Item("PayTypeID").ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Credit Money: Paid By " & PayType & "</a></td>"
                    ShowStr = ShowStr & "<td class=""" & strOption & """ align=""right"">" & CDbl(rsTmp.Rows(i).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, Culture) & "</td>"
                    ShowStr = ShowStr & "</tr>"
                End If
            Next
            ' The total row appears only when credit money is positive. It shows SubTotalPay plus
            ' the credit money: a subtotal of 500 with credit of 200 prints Total Amount 700. With
            ' no credit money, no total row is written.
            If TotalPay > 0 Then
                GrandTotal = GrandTotal + TotalPay
                ShowStr = ShowStr & "<tr><td class=""boldText"">Total Amount</td>"
                ShowStr = ShowStr & "<td class=""boldText"" align=""right"">" & CDbl(GrandTotal).ToString(FormatObject.CurrencyFormat, Culture) & "</td></tr>"
            End If
        End If
        ShowStr = ShowStr & "</table>"

        ' The rendered product section comes first, followed by the credit-money table.
        SessionStaffReports = ShowSubStr & ShowStr

    End Function


End Class
