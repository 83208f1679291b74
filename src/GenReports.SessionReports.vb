Imports System.Data.OleDb
Imports System.Math
Imports MySql.Data.MySqlClient

Partial Public Class GenReports

#Region "SessionReport"
    ''' <summary>
    ''' Builds an HTML session report: one block per matching session, produced by
    ''' SessionReportByProduct, followed by a summary table of cash totals and credit-money
    ''' payments. ShopID, StaffID and SessionID filter only when greater than zero. StartDate and
    ''' EndDate filter only when both are non-empty. After the call, dtTable and PaymentResult hold
    ''' the product and payment rows of the last session processed. If no session matches, they keep
    ''' whatever the caller passed in.
    ''' </summary>
    Function SessionReports(ByRef dtTable As DataTable, ByRef PaymentResult As DataTable, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal StaffID As Integer, ByVal SessionID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim i As Integer
        Dim dt As DataTable
        Dim strSQL As String = ""
        Dim strQuery As String
        Dim strclass_name As String = "text"
        Dim totalcash As Double = 0
        Dim curTotalCashAmountBySession As Double
        Dim dtProp As DataTable
        Dim dtSession As DataTable
        Dim preShopID As String
        Dim shopindex As Integer

        Dim totalSalesByPayType As Double
        Dim strConnCopy As String
        Dim strProductNameSQL As String
        Dim strRoundColumns As String
        Dim strPayTypeJoinCondition As String
        Dim bCheckSmartcardTypeProperty As Boolean

        ' The first row of the property table decides which tables are read, so that table must
        ' hold at least one row.
        dtProp = objDB.List("select * from property", objCnn)
        ' Each call gets its own scratch table name from the shop ID and the current time to the
        ' second, so reports run for other shops at the same time do not share a table.
        Dim strDummyTableID As String = ShopID & "_" & Format(Now, "ddMMyyyyHHmmss")
        preShopID = ""
        ' When ImportDataToCopyTable is 1, every shop-specific table name gets a four-digit shop
        ' suffix. For example, ShopID 25 has length 2, so the loop adds "00" and Session becomes
        ' Session0025. A shop ID of four or more digits is used as it is, because the loop range
        ' is then empty.
        If dtProp.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For shopindex = 1 To 4 - Len(ShopID.ToString)
                preShopID = preShopID & "0"
            Next
            strConnCopy = preShopID & ShopID.ToString
        Else
            strConnCopy = ""
        End If
        Dim strGroupBy As String
        Dim strClosedComputerSessionCondition As String

        ' Both dates are put into the SQL verbatim, so each must already be a valid SQL
        ' expression. The range is half-open: it includes StartDate and excludes EndDate.
        If StartDate <> "" And EndDate <> "" Then
            ' strSQL holds only conditions on the ss alias, so every query that appends it must
            ' join Session as ss.
            strSQL &= " AND (ss.SessionDate >= " & StartDate & " AND ss.SessionDate < " & EndDate & ")"
        End If
        strProductNameSQL = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"

        If StaffID > 0 Then
            strSQL &= " AND ss.OpenStaffID=" & StaffID.ToString
        End If
        If SessionID > 0 Then
            strSQL &= " AND ss.SessionID=" & SessionID.ToString
        End If
        strRoundColumns = " a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        strGroupBy = ""
        ' This ProductLevelID condition is applied only to the session list and to the final
        ' credit-money query, not to the sales queries. Those are already limited to each listed
        ' session.
        If ShopID > 0 Then
            strGroupBy &= " AND ProductLevelID=" & ShopID.ToString
        End If
        ' "where 0=0" lets every optional filter start with AND, whether or not an earlier filter
        ' was added. Sessions are returned ordered by computer and then by session, which sets the
        ' order of the output blocks.
        strQuery = "select * from Session" & strConnCopy & " ss where 0=0 " & strSQL & strGroupBy & " order by computerid,sessionid"
        dtSession = objDB.List(strQuery, objCnn)
        ' Totals SalePrice per transaction and VAT type, over receipted lines whose ProductSetType
        ' is not excluded. This total later serves as the denominator that spreads
        ' transaction-level VAT and discounts across the individual lines.
        strQuery = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & strConnCopy & " a, OrderDetail" & strConnCopy & " b, OrderDiscountDetail" & strConnCopy & " c,  Session" & strConnCopy & " ss WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND  b.ComputerID=c.ComputerID AND a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID AND a.ReceiptID > 0 AND  b.ProductSetType NOT IN (-1,-3,14,16) " & strSQL & " GROUP BY a.TransactionID, a.ComputerID, b.VATType, NoCustomer "
        ' The table is dropped first so that a leftover table with the same name cannot make the
        ' create fail. It is dropped again just before the function returns.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport" & strDummyTableID, objCnn)
        objDB.sqlExecute("create table DummySaleReport" & strDummyTableID & " (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummySaleReport" & strDummyTableID & " " & strQuery, objCnn)

        Dim total_cash_in_drawer As Double = 0
        Dim strRowsOutPut As String = ""
        Dim strBodyOutput As String = ""
        Dim strOutputSessions As String = ""
        Dim dtSaleByPayType As New DataTable
        Dim strSQL_body2 As String
        Dim objFmDt As DataTable

        objFmDt = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' This culture, together with the formats on FormatObject, is used for every amount
        ' written into the summary table.
        Dim culture As New Globalization.CultureInfo(FormatObject.CultureString)
        ' When this program property row exists and its value is 1, payments are matched to pay
        ' types through SmartcardType before PayTypeID.
        dt = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        bCheckSmartcardTypeProperty = False
        If dt.Rows.Count > 0 AndAlso dt.Rows(0).Item("PropertyValue") = 1 Then
            bCheckSmartcardTypeProperty = True
        End If

        If bCheckSmartcardTypeProperty = False Then
            strPayTypeJoinCondition = " AND b.PayTypeID=c.TypeID "
        Else
            ' With the property on, a non-zero SmartcardType replaces PayTypeID when looking up
            ' paytype.TypeID. A zero SmartcardType falls back to PayTypeID.
            strPayTypeJoinCondition = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
        End If

        ' For each session, this loop loads product sales, payments and credit money, has
        ' SessionReportByProduct render them, and adds the session's figures to the running
        ' totals.
        For i = 0 To dtSession.Rows.Count - 1
            ' Sessions are keyed by SessionID together with ComputerID, so both are required to
            ' pick out one session.
            strClosedComputerSessionCondition = " AND ss.SessionID=" & dtSession.Rows(i).Item("SessionID").ToString & " AND ss.ComputerID=" & dtSession.Rows(i).Item("ComputerID").ToString

            strQuery = "SELECT ss.SessionID,CONCAT(so.StaffFirstName, ' ',so.StaffLastName) AS OpenStaff, " & _
                "CONCAT(sc.StaffFirstName, ' ',sc.StaffLastName) AS CloseStaff, ss.OpenSessionDateTime," & _
                "css.CloseSessionDateTime,css.SessionDate, ss.OpenSessionAmount, ss.CloseSessionAmount, " & _
                "cp.RegistrationNumber AS ComputerName,  a.TransactionStatusID, b.ProductID, b.OtherFoodName, " & _
                "b.OrderStatusID, b.ProductSetType, b.VATType, p.ProductCode, " & _
                strProductNameSQL & ", p.ProductDeptID," & _
                "pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName, " & _
                "SUM(b.Amount) AS Amount, SUM(c.TotalPrice) AS TotalPrice," & _
                "SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice, " & _
                "SUM(f.TotalProductSale) AS TotalProductSale, " & _
                "SUM(a.TransactionVAT-a.TransactionExcludeVAT) AS TransactionIncludeVAT, " & _
                "SUM(IF(b.VATType=1 , " & _
                "IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice" & _
                        "*a.OtherAmountDiscount/f.TotalProductSale)), " & _
                    "IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*" & _
                        "a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS " & _
                "SalePriceBeforeVAT, SUM(IF(b.VATType=1, " & _
                "IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), " & _
                    "IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, " & _
                "SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, " & _
                "SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, " & _
                "SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                "SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT " & _
                "FROM ordertransaction" & strConnCopy & " a inner join orderdetail" & strConnCopy & " b " & _
                    "ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                "inner join orderdiscountdetail" & strConnCopy & " c " & _
                    "ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                " inner join DummySaleReport" & strDummyTableID & " f " & _
                    "ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType " & _
                "inner join Session" & strConnCopy & " ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID " & _
                "left outer join Staffs so ON ss.OpenStaffID=so.StaffID left outer join Staffs sc ON ss.CloseStaffID=sc.StaffID " & _
                "left outer join ComputerName cp ON ss.ComputerID=cp.ComputerID left outer join Products p ON b.ProductID=p.ProductID " & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND " & _
                "a.TransactionStatusID=2 " & strSQL & strClosedComputerSessionCondition & " GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, " & _
                " p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName  ORDER BY ss.SessionID,p.ProductDeptID,pd.ProductGroupID"
            ' Product sales for one session, restricted to receipted transactions with status 2
            ' and grouped by product, department and group. The share of each line is
            ' c.SalePrice/f.TotalProductSale. For example, a VATType 1 line with SalePrice 60 in a
            ' total of 100, TransactionVAT 14, no ExcludeVAT or ServiceChargeVAT, and
            ' OtherAmountDiscount 10 gives ProductVAT 8.4 and SalePriceBeforeVAT 60 - 8.4 - 6 =
            ' 45.6.
            strQuery = "SELECT a.TransactionStatusID, b.ProductID, b.OtherFoodName, b.OrderStatusID, b.ProductSetType, b.VATType, p.ProductCode, " & _
            strProductNameSQL & ", p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName, " & _
            "SUM(b.Amount) AS Amount, SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice, " & _
            "SUM(f.TotalProductSale) AS TotalProductSale, " & _
            "SUM(a.TransactionVAT-a.TransactionExcludeVAT) AS TransactionIncludeVAT, " & _
            "SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, " & _
            "SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, " & _
            "SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, " & _
            "SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, " & _
            "SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
            "SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT " & _
            "FROM " & _
            "ordertransaction" & strConnCopy & " a inner join orderdetail" & strConnCopy & " b " & _
            "ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
            " inner join orderdiscountdetail" & strConnCopy & " c " & _
            "ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
            " inner join DummySaleReport" & strDummyTableID & " f " & _
            "ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType " & _
            " left outer join Products p ON b.ProductID=p.ProductID " & _
            " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
            "WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 AND " & _
            " a.SessionID = " & dtSession.Rows(i).Item("SessionID") & " AND a.CloseComputerID = " & dtSession.Rows(i).Item("ComputerID") & " " & _
            " GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, " & _
            " p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName " & _
            " ORDER BY p.ProductDeptID,pd.ProductGroupID"

            ' Totals payments by pay type for the session, with the same date and staff filters as
            ' the sales query. Within a pay type, rows with IsSale set come first.
            strSQL_body2 = "select c.TypeID as PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, c.IsSale, " & _
            "c.IsVAT, c.IsOtherReceipt, c.ConvertPayTypeTo from ordertransaction" & strConnCopy & " a, paydetail" & strConnCopy & " b, paytype c, " & _
            "session" & strConnCopy & " ss where a.transactionid=b.transactionid and a.computerid=b.computerid and " & _
            "a.SessionID=ss.SessionID AND  a.CloseComputerID=ss.ComputerID and a.TransactionStatusID=2 " & strPayTypeJoinCondition & _
            strSQL & strClosedComputerSessionCondition & " group by c.TypeID,c.PayType,c.IsSale, c.IsVAT, c.IsOtherReceipt, " & _
            "c.ConvertPayTypeTo  order by PayTypeID,PayTypeName,IsSale DESC "

            dtTable = objDB.List(strQuery, objCnn)
            PaymentResult = objDB.List(strSQL_body2, objCnn)

            ' Credit-money rows carry SessionID and CloseComputerID directly, so they are filtered
            ' without joining Session, and the date filter does not apply here.
            Dim strSessionPayCondition As String = " AND a.SessionID=" & dtSession.Rows(i).Item("SessionID").ToString & " AND a.CloseComputerID=" & dtSession.Rows(i).Item("ComputerID").ToString

            strQuery = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS totalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & strConnCopy & " a left outer join paytype b ON a.PayTypeID=b.TypeID where 0=0 " & strSessionPayCondition & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

            dtSaleByPayType = objDB.List(strQuery, objCnn)
            strBodyOutput &= "<p>" & strQuery

            ' The session's HTML and its cash total are read back from strRowsOutPut and
            ' curTotalCashAmountBySession after this call. The True argument and the session and
            ' computer IDs are passed through for this one session.
            SessionReportByProduct(strRowsOutPut, curTotalCashAmountBySession, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtTable, PaymentResult, dtSaleByPayType, True, CInt(dtSession.Rows(i).Item("SessionID")), CInt(dtSession.Rows(i).Item("ComputerID")), LangID, objCnn)
            totalcash += curTotalCashAmountBySession
            ' total_cash_in_drawer sums the amounts recorded when each session was closed, giving
            ' the counted cash to compare against the computed cash.
            total_cash_in_drawer += dtSession.Rows(i).Item("CloseSessionAmount")
            strOutputSessions &= strRowsOutPut
        Next
        ' Credit money across all matching sessions, with the same filters as the session list.
        ' This replaces the per-session table from the loop with grand totals for each pay type.
        dtSaleByPayType = objDB.List("select sum(payamount) AS TotalPay, sum(PaymentVAT) AS totalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & strConnCopy & " a inner join Session" & strConnCopy & " ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join paytype b ON a.PayTypeID=b.TypeID where 0=0 " & strSQL & strGroupBy & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType", objCnn)

        strRowsOutPut = "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        strRowsOutPut &= "<tr><td class=""text"">Total Cash for All Sessions</td>"
        strRowsOutPut &= "<td class=""text"" align=""right"">" & totalcash.ToString(FormatObject.CurrencyFormat, culture) & "</td></tr>"
        strRowsOutPut &= "<tr><td class=""text"">Total Cash Count for All Sessions</td>"
        strRowsOutPut &= "<td class=""text"" align=""right"">" & total_cash_in_drawer.ToString(FormatObject.CurrencyFormat, culture) & "</td></tr>"
        strRowsOutPut &= "<tr><td class=""text"">Total Cash Diff for All Sessions</td>"
        ' The difference is counted minus computed. For example, 1,000 counted against 950
        ' computed prints 50, and a shortfall prints negative in the accounting format.
        strRowsOutPut &= "<td class=""text"" align=""right"">" & (total_cash_in_drawer - totalcash).ToString(FormatObject.AccountingFormat, culture) & "</td></tr>"
        totalSalesByPayType = 0
        Dim dblTotalVAT As Double = 0
        Dim payTypeDesc As String
        ' Credit-money rows appear only when at least one session matched and at least one
        ' credit-money row was found.
        If dtSession.Rows.Count > 0 AndAlso dtSaleByPayType.Rows.Count > 0 Then
            For i = 0 To dtSaleByPayType.Rows.Count - 1
                ' A row with a null TotalPay is skipped entirely and adds nothing to
                ' totalSalesByPayType.
                If IsDBNull(dtSaleByPayType.Rows(i).Item("TotalPay")) = False Then
                    totalSalesByPayType += dtSaleByPayType.Rows(i).Item("TotalPay")
                    strRowsOutPut &= "<tr>"
                    If IsDBNull(dtSaleByPayType.Rows(i).Item("PayTypeName")) = False Then
                        payTypeDesc = dtSaleByPayType.Rows(i).Item("PayTypeName")
                    Else
                        ' A null name comes from the left join when the PayTypeID has no matching
                        ' paytype row, and that case is labelled Back Office.
                        payTypeDesc = "Back Office"
                    End If
                    ' Each label opens a popup of credit-money detail for that pay type and date
                    ' range. Single quotes in the dates are escaped so they cannot end the
                    ' JavaScript string early.
                    strRowsOutPut &= "<td align=""left"" class=""" & strclass_name & """><a href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0" & _
                                    "&PayTypeID=" & dtSaleByPayType.Rows(i).Item("PayTypeID").ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                    "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Credit Money: Paid By " & payTypeDesc & "</a></td>"
                    strRowsOutPut &= "<td class=""" & strclass_name & """ align=""right"">" & CDbl(dtSaleByPayType.Rows(i).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
                    strRowsOutPut &= "</tr>"
                End If
            Next
            ' The Total Amount row appears only when credit money is positive. It is added to
            ' totalcash after the difference row has already been written, so the cash difference
            ' above does not include credit money.
            If totalSalesByPayType > 0 Then
                totalcash += totalSalesByPayType
                strRowsOutPut &= "<tr><td class=""boldText"">Total Amount</td>"
                strRowsOutPut &= "<td class=""boldText"" align=""right"">" & totalcash.ToString(FormatObject.CurrencyFormat, culture) & "</td></tr>"
            End If
        End If
        strRowsOutPut &= "</table>"
        ' The summary table is placed after all the per-session blocks in the returned HTML.
        strOutputSessions = strOutputSessions & strRowsOutPut
        'End Output

        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport" & strDummyTableID, objCnn)
        Return strOutputSessions

    End Function
#End Region
End Class
