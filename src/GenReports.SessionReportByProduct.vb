' Builds an HTML sales report for one register session and appends it to outputString. The report
' has a session header, a product table grouped by product group and department with a summary row
' per group, and a total-summary table that uses service charge and exempt VAT read from the
' database. When ShowSummary is set, it also adds the SaleReportSummary output and a cash
' reconciliation. Group breaks are found only by comparing each dtTable row with the previous one,
' so rows of one group and department must be adjacent or the group gets a second header.
' Per-group accumulators reset at each break, while session-wide totals keep running and feed the
' later tables.
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Configuration
Imports pRoMiSe.DBUtil
Imports POSMySQL.POSControl
Imports POSBackOfficeReport
Imports POSDBSQLFront
Imports POSDBSQLFront.POSUtilSQL

Partial Public Class GenReports

    ''' <summary>
    ''' Writes everything into outputString, which is cleared first, and sets grandTotal through
    ''' ByRef. grandTotal stays 0 unless ShowSummary is True. In that case it ends as cash sales
    ''' plus opening money plus net cash movements, and the opening money and cash movements are
    ''' added only when the session row was found. dtTable supplies the product rows, and
    ''' PaymentResult supplies the payment totals that are scanned for cash.
    ''' </summary>
    Public Function SessionReportByProduct(ByRef outputString As String, ByRef grandTotal As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, _
                                    ByVal dtTable As System.Data.DataTable, ByVal PaymentResult As System.Data.DataTable, ByVal PayByCreditMoney As DataTable, _
                                    ByVal ShowSummary As Boolean, ByVal SessionIDValue As Integer, ByVal SessionComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim dt1, dt_Cash_In_Out As DataTable
        Dim lblText As String
        Dim categoryTotal() As Double
        Dim oldProductDeptID, oldProductGroupID As Integer
        Dim i_deptID As Integer
        Dim i_groupID As Integer
        Dim index4 As Integer

        ' FormatParam is called with FormatObject and LangID before the culture is built from
        ' FormatObject.CultureString. Every quantity, amount and time below is formatted with
        ' FormatObject's format strings and this culture.
        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim _cultureInfo As New Globalization.CultureInfo(FormatObject.CultureString)

        outputString = ""
        Dim SubShopCondStr As String = ""
        Dim totalSumProductPrice As Double = 0
        Dim StaffSubAmountStr, totalSumCouponDiscount, totalSumStaffSubAmount As Double
        StaffSubAmountStr = 0
        totalSumCouponDiscount = 0
        totalSumStaffSubAmount = 0

        Dim AmountOverrideCoupon, AmountOverrideCashCoupon As Double
        Dim totalSumStaffDiscountAmount As Double = 0
        Dim totalSumDiscountAmount, OpenSessionAmount, SumStaffDiscountAmount, SumFoodCoupon, SumCashFoodCoupon As Double
        totalSumDiscountAmount = 0
        OpenSessionAmount = 0
        AmountOverrideCoupon = 0
        SumStaffDiscountAmount = 0
        SumFoodCoupon = 0
        SumCashFoodCoupon = 0
        Dim grandTotalPrice As Double = 0
        Dim totalSumFoodCoupon, RefundAmount As Double
        totalSumFoodCoupon = 0
        RefundAmount = 0
        AmountOverrideCashCoupon = 0

        Dim sumProductPrice, SumCashCouponDiscount, SumCouponDiscount As Double
        Dim totalSumServiceChargeAmount, SumServiceChargeVAT, TotalSaleAmount, lastTotalAmount As Double
        Dim SumServiceCharge, ExemptVatAmount, totalSumQty, TotalQty As Double
        sumProductPrice = 0
        SumCashCouponDiscount = 0
        SumCouponDiscount = 0
        totalSumServiceChargeAmount = 0
        SumServiceChargeVAT = 0
        TotalSaleAmount = 0
        lastTotalAmount = 0
        SumServiceCharge = 0
        ExemptVatAmount = 0
        totalSumQty = 0
        TotalQty = 0

        Dim index As Integer
        ' Gives eight zeroed slots, 0 to 7, for discount totals by kind. Slot 1 holds price
        ' promotion, 2 member, 3 staff, 4 coupon, 5 voucher and 6 the other and compensate
        ' discounts. Slot 0 is filled with the overall discount just before the array is passed to
        ' SaleReportSummary.
        ReDim categoryTotal(7)
        grandTotal = 0
        Dim TotalExcludeVatAmount As Double = 0
        Dim AlternateBGColor1 As String
        AlternateBGColor1 = "white"

        Dim prefObj As New CPreferences
        Dim dtTemp As DataTable

        dtTemp = prefObj.PropertyInfo(1, objCnn)
        ' Despite its name, this holds the CSS class name given to every product body cell and
        ' summary cell.
        Dim strSQLsm As String = "smallText"

        index4 = 1
        ' Finds the session by both SessionID and ComputerID. The INNER JOIN on ComputerName means
        ' a session with no matching computer row returns nothing, which drops both the header and
        ' the whole cash section further down. The staff joins are LEFT OUTER, so a missing opener
        ' or closer still returns the row, with a null name.
        Dim strSQL As String = "Select s.*, c.RegistrationNumber as ComputerName, CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) as OpenStaff,  CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName) as CloseStaff " &
                               "From Session s INNER JOIN ComputerName c ON s.ComputerID = c.ComputerID  LEFT OUTER JOIN Staffs s1 ON s.OpenStaffID = s1.StaffID  LEFT OUTER JOIN Staffs s2 ON s.CloseStaffID = s2.StaffID " &
                               "Where s.SessionID = " & SessionIDValue & " AND s.ComputerID = " & SessionComputerID

        Dim dtSession As DataTable = objDB.List(strSQL, objCnn)

        outputString += "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        If dtSession.Rows.Count > 0 Then
            outputString += "<tr>"
            outputString += "<td colspan=""7"" class=""text""><table><tr>"
            outputString += "<td class=""boldText"">Terminal:</td>"
            outputString += "<td class=""text"">" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtSession.Rows(0)("ComputerName"))) & "</td>"
            outputString += "<td class=""boldText"">Duration:</td>"
            ' A session that is still open has a null close time, so only the open time is shown,
            ' followed by N/A. Both times use TimeFormat, so the date part depends only on that
            ' format string.
            If Not IsDBNull(dtSession.Rows(0)("CloseSessionDateTime")) Then
                outputString += "<td class=""text"">" & CDate(dtSession.Rows(0)("OpenSessionDateTime")).ToString(FormatObject.TimeFormat, _cultureInfo) & " - " & CDate(dtSession.Rows(0)("CloseSessionDateTime")).ToString(FormatObject.TimeFormat, _cultureInfo) & "</td>"
            Else
                outputString += "<td class=""text"">" & CDate(dtSession.Rows(0)("OpenSessionDateTime")).ToString(FormatObject.TimeFormat, _cultureInfo) & " - N/A</td>"
            End If
            outputString += "<td class=""boldText"">Opened By:</td>"
            ' In MySQL, CONCAT returns NULL when either name part is NULL, so a missing first or
            ' last name also shows as N/A.
            If Not IsDBNull(dtSession.Rows(0)("OpenStaff")) Then
                outputString += "<td class=""text"">" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtSession.Rows(0)("OpenStaff"))) & "</td>"
            Else
                outputString += "<td class=""text"">N/A</td>"
            End If
            outputString += "<td class=""boldText"">Closed By:</td>"
            If Not IsDBNull(dtSession.Rows(0)("CloseStaff")) Then
                outputString += "<td class=""text"">" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtSession.Rows(0)("CloseStaff"))) & "</td>"
            Else
                outputString += "<td class=""text"">N/A</td>"
            End If
            outputString += "</tr></table></td></tr>"
        End If


        outputString += "<tr>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center""></td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Code</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Product Name</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Qty</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Discount</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">SubTotal Sale</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center""></td>"
        outputString += "</tr>"

        ' Walks the product rows once. Each row first checks whether its group and department pair
        ' differs from the previous row's pair, and if so closes the previous group and opens a
        ' new one. It then writes a seven-cell row and remembers its pair for the next comparison.
        ' Null IDs are treated as 0 on both sides of the comparison.
        For index = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(index)("ProductGroupID")) Then
                i_groupID = dtTable.Rows(index)("ProductGroupID")
            Else
                i_groupID = 0
            End If

            If Not IsDBNull(dtTable.Rows(index)("ProductDeptID")) Then
                i_deptID = dtTable.Rows(index)("ProductDeptID")
            Else
                i_deptID = 0
            End If

            ' An unchanged pair continues the current group. Any change in either ID starts a new
            ' one. For example, pairs (1,2), (1,2), (1,3) give one group of two rows, then a
            ' summary row, then a new header before the third row.
            If oldProductGroupID = i_groupID And oldProductDeptID = i_deptID Then

            Else
                ' No summary row is written before the first group, because nothing has been
                ' accumulated yet.
                If index = 0 Then

                Else
                    outputString += ("<tr bgColor=""" & GrayBGColor & """>")
                    outputString += ("<td colspan=""3"" align=""right"" class=""" & strSQLsm & """>Summary</td>")
                    outputString += ("<td align=""right"" class=""" & strSQLsm & """>" & totalSumQty.ToString(FormatObject.QtyFormat, _cultureInfo) & "</td>")
                    outputString += ("<td align=""right"" class=""" & strSQLsm & """>" & totalSumCouponDiscount.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
                    outputString += ("<td align=""right"" class=""" & strSQLsm & """>" & totalSumProductPrice.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
                    outputString += ("<td></td></tr>")
                End If
                ' The group header shows the HTML-encoded group name and department name joined by
                ' " :: ".
                outputString += "<tr><td colspan=""11"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtTable.Rows(index)("ProductGroupName"))) & " :: " & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtTable.Rows(index)("ProductDeptName"))) & "</td></tr>"

                ' Only the per-group figures restart here. The numbering returns to 1, and the
                ' group quantity, discount and subtotal return to zero. TotalQty,
                ' SumCouponDiscount and sumProductPrice are not reset, so they keep summing across
                ' groups for the Total Summary table.
                index4 = 1
                StaffSubAmountStr = 0
                totalSumCouponDiscount = 0
                totalSumStaffSubAmount = 0
                totalSumStaffDiscountAmount = 0
                totalSumDiscountAmount = 0
                totalSumProductPrice = 0
                totalSumQty = 0
            End If

            outputString += "<tr bgColor=""" & AlternateBGColor1 & """>"
            ' Rows are numbered from 1 within each group, for example "1)", "2)".
            outputString += "<td align=""right"" class=""" & strSQLsm & """>" & index4.ToString() & ")</td>"
            If Not IsDBNull(dtTable.Rows(index)("ProductCode")) Then
                outputString += "<td align=""left"" class=""" & strSQLsm & """>" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtTable.Rows(index)("ProductCode"))) & "</td>"
            Else
                outputString += "<td align=""left"" class=""" & strSQLsm & """>-</td>"
            End If

            Dim notSelling As String
            ' A negative ProductSettype appends "**" to the product name. The OtherFoodName
            ' fallback below never carries this mark.
            If dtTable.Rows(index)("ProductSettype") < 0 Then
                notSelling = "**"
            Else
                notSelling = ""
            End If

            If Not IsDBNull(dtTable.Rows(index)("ProductName")) Then
                outputString += "<td align=""left"" class=""" & strSQLsm & """>" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtTable.Rows(index)("ProductName"))) & notSelling & "</td>"
            Else
                If Not IsDBNull(dtTable.Rows(index)("OtherFoodName")) Then
                    outputString += "<td align=""left"" class=""" & strSQLsm & """>" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtTable.Rows(index)("OtherFoodName"))) & "</td>"
                Else
                    outputString += "<td align=""left"" class=""" & strSQLsm & """>-</td>"
                End If
            End If

            Dim TotalDiscAmount As Double = 0
            ' Quantity comes from the Amount column. It is added to the group and session quantity
            ' for every row whatever its TransactionStatusID, while discounts and subtotals are
            ' only summed for status 2.
            If Not IsDBNull(dtTable.Rows(index)("Amount")) Then
                outputString += "<td align=""right"" class=""" & strSQLsm & """>" & CDbl(dtTable.Rows(index)("Amount")).ToString(FormatObject.QtyFormat, _cultureInfo) & "</td>"
                totalSumQty += dtTable.Rows(index)("Amount")
                TotalQty += dtTable.Rows(index)("Amount")
            Else
                outputString += "<td align=""right"" class=""" & strSQLsm & """>-</td>"
            End If
            ' Discounts are gathered only for rows with TransactionStatusID 2. Other rows keep
            ' TotalDiscAmount at 0, so their discount cell shows zero and their subtotal is not
            ' reduced. Each non-null discount column is added both to this row's total and to its
            ' categoryTotal slot.
            If dtTable.Rows(index)("TransactionStatusID") = 2 Then
                TotalDiscAmount = 0
                'Member Discount Percent + Amount
                If Not IsDBNull(dtTable.Rows(index)("MemberDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("MemberDiscount")
                    categoryTotal(2) += dtTable.Rows(index)("MemberDiscount")
                End If

                'Staff Discount Percent + Amount
                If Not IsDBNull(dtTable.Rows(index)("StaffDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("StaffDiscount")
                    categoryTotal(3) += dtTable.Rows(index)("StaffDiscount")
                End If

                'Coupon Discount Percent + Amount
                If Not IsDBNull(dtTable.Rows(index)("CouponDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("CouponDiscount")
                    categoryTotal(4) += dtTable.Rows(index)("CouponDiscount")
                End If

                'Other Discount Percent + Amount
                If Not IsDBNull(dtTable.Rows(index)("OtherPercentDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("OtherPercentDiscount")
                    categoryTotal(6) += dtTable.Rows(index)("OtherPercentDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(index)("EachProductOtherDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("EachProductOtherDiscount")
                    categoryTotal(6) += dtTable.Rows(index)("EachProductOtherDiscount")
                End If

                'Voucher Discount Percent + Amount
                If Not IsDBNull(dtTable.Rows(index)("VoucherDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("VoucherDiscount")
                    categoryTotal(5) += dtTable.Rows(index)("VoucherDiscount")
                End If

                'Compensate Other Discount Percent + Amount
                If Not IsDBNull(dtTable.Rows(index)("CompensateOtherDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("CompensateOtherDiscount")
                    categoryTotal(6) += dtTable.Rows(index)("CompensateOtherDiscount")
                End If

                ' A price promotion also counts the gap between retail price and charged price as
                ' discount, when both prices are present and the set type is 0 or more, or exactly
                ' -4. For example, promotion 5, TotalRetailPrice 120 and TotalPrice 100 add 5 + 20
                ' = 25. VB's And evaluates all three conditions even when a price is null.
                If Not IsDBNull(dtTable.Rows(index)("PricePromotionDiscount")) Then
                    TotalDiscAmount += dtTable.Rows(index)("PricePromotionDiscount")
                    categoryTotal(1) += dtTable.Rows(index)("PricePromotionDiscount")
                    If Not IsDBNull(dtTable.Rows(index)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(index)("TotalPrice")) And (dtTable.Rows(index)("ProductSetType") >= 0 Or dtTable.Rows(index)("ProductSetType") = -4) Then
                        TotalDiscAmount += (dtTable.Rows(index)("TotalRetailPrice") - dtTable.Rows(index)("TotalPrice"))
                        categoryTotal(1) += (dtTable.Rows(index)("TotalRetailPrice") - dtTable.Rows(index)("TotalPrice"))
                    End If
                End If

                ' The row discount is added to the group figure shown in the next summary row and
                ' to the session figure used in the Total Summary table.
                totalSumCouponDiscount += TotalDiscAmount
                SumCouponDiscount += TotalDiscAmount

            End If

            outputString += "<td align=""right"" class=""" & strSQLsm & """>" & TotalDiscAmount.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>"
            ' The subtotal is retail price plus excluded VAT minus the row discount, for example
            ' 100 + 7 - 10 = 97. It is shown for any status, but added to the group and session
            ' sums only for status 2. Rows with a null price, a null excluded VAT, or a negative
            ' set type other than -4 show 0 and add nothing.
            If Not IsDBNull(dtTable.Rows(index)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(index)("ProductExcludeVAT")) And (dtTable.Rows(index)("ProductSetType") >= 0 Or dtTable.Rows(index)("ProductSetType") = -4) Then
                TotalExcludeVatAmount = (dtTable.Rows(index)("TotalRetailPrice") + dtTable.Rows(index)("ProductExcludeVAT")) - TotalDiscAmount
                outputString += "<td align=""right"" class=""" & strSQLsm & """>" & TotalExcludeVatAmount.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>"
                If dtTable.Rows(index)("TransactionStatusID") = 2 Then
                    totalSumProductPrice += (dtTable.Rows(index)("TotalRetailPrice") + dtTable.Rows(index)("ProductExcludeVAT")) - TotalDiscAmount
                    sumProductPrice += (dtTable.Rows(index)("TotalRetailPrice") + dtTable.Rows(index)("ProductExcludeVAT")) - TotalDiscAmount

                End If
            Else
                outputString += "<td align=""right"" class=""" & strSQLsm & """>" & (0).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>"
            End If

            Dim VATMark As String
            ' Maps VATType 0 to N and 1 to V. Any other value, including values above 1, shows E.
            If (dtTable.Rows(index)("VATType") = 0) Then
                VATMark = "N"
            ElseIf (dtTable.Rows(index)("VATType") = 1) Then
                VATMark = "V"
            Else
                VATMark = "E"
            End If
            outputString += "<td align=""center"" class=""" & strSQLsm & """>" & VATMark & "</td>"
            outputString += "</tr>"
            index4 += 1
            ' Stores this row's pair, with nulls as 0, so the next iteration can detect a group
            ' break.
            If Not IsDBNull(dtTable.Rows(index)("ProductGroupID")) Then
                oldProductGroupID = dtTable.Rows(index)("ProductGroupID")
            Else
                oldProductGroupID = 0
            End If
            If Not IsDBNull(dtTable.Rows(index)("ProductDeptID")) Then
                oldProductDeptID = dtTable.Rows(index)("ProductDeptID")
            Else
                oldProductDeptID = 0
            End If

        Next

        ' index4 starts at 1 and only grows, so this writes the summary row for the last group.
        ' With an empty dtTable it writes a single row of zeros.
        If index4 > 0 Then
            outputString += ("<tr bgColor=""" & GrayBGColor & """>")
            outputString += ("<td colspan=""3"" align=""right"" class=""" & strSQLsm & """>Summary</td>")
            outputString += ("<td align=""right"" class=""" & strSQLsm & """>" & totalSumQty.ToString(FormatObject.QtyFormat, _cultureInfo) & "</td>")
            outputString += ("<td align=""right"" class=""" & strSQLsm & """>" & totalSumCouponDiscount.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
            outputString += ("<td align=""right"" class=""" & strSQLsm & """>" & totalSumProductPrice.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")

            outputString += ("<td></td></tr>")
        End If

        outputString += "</table>"

        ' Sets the cellpadding of the totals table and the colspan of the cash label cells. It
        ' becomes 5 when an Exempt VAT column is added, so the cash values stay under the last
        ' column.
        Dim settingFieldsCount As Integer = 4
        Dim ExemptVAT_Qry As String = ""
        ' Sums TransactionExemptVAT only when IsFieldNameExist reports that column. Otherwise the
        ' query returns a constant 0 in its place, so the code below can always read that column.
        If IsFieldNameExist(objDB, objCnn, "OrderTransaction", "TransactionExemptVAT") Then
            ExemptVAT_Qry = ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
        Else
            ExemptVAT_Qry = ", 0 as TransactionExemptVAT "
        End If

        ' Has no GROUP BY, so it returns one row even when nothing matches, with the sums then
        ' NULL. It counts only status-2 transactions that have a receipt, closed on this session's
        ' computer. When TransactionVAT is 0, the VAT is folded into the ServiceCharge column and
        ' the VAT column gets 0. For example, a VAT bill with 10 and 0.7 plus a non-VAT bill with
        ' 5 and 0.35 give 15.35 and 0.7.
        Dim dtTotalDetails As DataTable = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT " & ExemptVAT_Qry & "from  ordertransaction a, Session ss WHERE TransactionStatusID=2 AND ReceiptID > 0 AND a.SessionID=ss.SessionID AND  a.CloseComputerID=ss.ComputerID AND ss.SessionID = " & SessionIDValue.ToString() & " AND ss.ComputerID=" & SessionComputerID.ToString, objCnn)

        If Not IsDBNull(dtTotalDetails.Rows(0)("ServiceCharge")) Then
            ' Adds the remaining VAT back in, so SumServiceCharge includes all service-charge VAT.
            ' In the example above it becomes 15.35 + 0.7 = 16.05.
            SumServiceCharge = dtTotalDetails.Rows(0)("ServiceCharge") + dtTotalDetails.Rows(0)("ServiceChargeVAT")
            SumServiceChargeVAT += dtTotalDetails.Rows(0)("ServiceChargeVAT")
            totalSumServiceChargeAmount += dtTotalDetails.Rows(0)("ServiceCharge")
        Else
            SumServiceCharge = 0
        End If
        If Not IsDBNull(dtTotalDetails.Rows(0)("TransactionExemptVAT")) Then
            ExemptVatAmount = CDbl(dtTotalDetails.Rows(0)("TransactionExemptVAT"))
            totalSumServiceChargeAmount -= ExemptVatAmount
        Else
            ExemptVatAmount = 0
        End If
        If ExemptVatAmount <> 0 Then
            settingFieldsCount += 1
        End If

        outputString += "<table border=""1"" cellpadding=""" & settingFieldsCount & """ cellspacing=""0"" style=""border-collapse:collapse;"">"
        outputString += "<tr><td colspan=""8"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Total Summary</td></tr>"
        outputString += "<tr bgColor=""white"">"
        outputString += ("<td align=""center"" class=""smalltext"">Total Qty</td>")
        outputString += ("<td align=""center"" class=""smalltext"">Total Price</td>")
        outputString += ("<td align=""center"" class=""smalltext"">Total Discount</td>")
        outputString += ("<td align=""center"" class=""smalltext"">Service Charge</td>")
        If ExemptVatAmount <> 0 Then
            outputString += ("<td align=""center"" class=""smalltext"">Exempt VAT</td>")
        End If
        outputString += ("<td align=""center"" class=""smalltext"">Total Sale</td>")
        outputString += ("</tr>")
        outputString += "<tr bgColor=""white"">"
        ' The sale total is the product subtotals plus service charge minus exempt VAT. For
        ' example, 1000 + 16.05 - 20 = 996.05. This value is passed to SaleReportSummary, and the
        ' same sum is printed in the Total Sale cell below.
        TotalSaleAmount = sumProductPrice + SumServiceCharge - ExemptVatAmount

        outputString += ("<td align=""right"" class=""smalltext"">" & TotalQty.ToString(FormatObject.QtyFormat, _cultureInfo) & "</td>")
        ' Total Price adds the discounts back onto the discounted subtotals. For example, 1000 in
        ' subtotals with 80 discount shows 1080, and Total Discount shows 80.
        outputString += ("<td align=""right"" class=""smalltext"">" & (sumProductPrice + SumCashCouponDiscount + SumCouponDiscount).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
        outputString += ("<td align=""right"" class=""smalltext"">" & (SumCashCouponDiscount + SumCouponDiscount).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
        outputString += ("<td align=""right"" class=""smalltext"">" & SumServiceCharge.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
        ' Exempt VAT is printed as a negative amount so the row reads as a deduction. The cell
        ' appears only when the amount is non-zero, matching the header cell above.
        If ExemptVatAmount <> 0 Then
            outputString += ("<td align=""right"" class=""smalltext"">" & (-ExemptVatAmount).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
        End If
        outputString += ("<td align=""right"" class=""smalltext"">" & (sumProductPrice + SumServiceCharge - ExemptVatAmount).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")

        outputString += "</tr>"

        Dim ceck_InOutFlag As Boolean = False
        ' ceck_InOutFlag becomes True only when a property row exists for this shop and its value
        ' equals 1. It decides whether the Cash In and Cash Out rows are queried and shown.
        Dim dtPropertyDetail As DataTable = prefObj.PropertyValue(1, 23, ShopID, objCnn)
        If dtPropertyDetail.Rows.Count > 0 Then
            If dtPropertyDetail.Rows(0)("PropertyValue") = 1 Then
                ceck_InOutFlag = True
            End If
        End If

        Dim CashSalesAmount, SumCashInAmout As Double
        CashSalesAmount = 0
        SumCashInAmout = 0

        Dim SumManualVoidPaymentQR As Decimal
        ' Checks once whether EDC_PaymentInfo has the IsManualVoid column. The manual-void QR
        ' deduction below is attempted only when it does.
        Dim IsManualVoid_Flag As Boolean = IsFieldNameExist(objDB, objCnn, "EDC_PaymentInfo", "IsManualVoid")

        If ShowSummary = True Then
            ' Slot 0 gets the session's total discount, and slot 1 also gets the cash-coupon
            ' discount, before the array and settingFieldsCount go to SaleReportSummary. Its HTML
            ' is appended only after the cash scan, so the cash rows follow it inside the same
            ' table.
            categoryTotal(0) = (SumCashCouponDiscount + SumCouponDiscount)
            categoryTotal(1) += SumCashCouponDiscount
            lblText = SaleReportSummary(SumCashInAmout, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, SumServiceChargeVAT, TotalSaleAmount, PaymentResult, PayByCreditMoney, categoryTotal, settingFieldsCount, False, LangID, objCnn)
            ' Cash sales add TotalPay from every payment row that is cash directly or converted to
            ' cash. The ConvertPayTypeTo check runs only when PaymentResult has that column, so
            ' tables without it still work.
            For index = 0 To PaymentResult.Rows.Count - 1
                If PaymentResult.Rows(index)("PayTypeID") = 1 Then
                    'PayTypeID=1 mean Cash All
                    CashSalesAmount += PaymentResult.Rows(index)("TotalPay")
                ElseIf PaymentResult.Columns.Contains("ConvertPayTypeTo") AndAlso PaymentResult.Rows(index)("ConvertPayTypeTo") = 1 Then
                    'ConvertPayTypeTo=1 mean Cash All
                    CashSalesAmount += PaymentResult.Rows(index)("TotalPay")
                End If
            Next
            outputString += lblText

            ' grandTotal starts as cash sales. When the session row exists, the opening money and
            ' the net cash movements are added at the end of the block.
            grandTotal = CashSalesAmount
            Dim sumCashInOutAmount As Double = 0
            Dim strSQLCash As String = ""
            Dim CashCondition As String
            ' The reconciliation needs the session's opening and closing amounts, so the whole
            ' cash section is skipped when no session row was found.
            If dtSession.Rows.Count > 0 Then
                outputString += "<tr>"
                outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"">Cash Only</td>"
                outputString += ("<td align=""right"" class=""smalltext"">" & CashSalesAmount.ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
                outputString += "</tr>"

                outputString += "<tr>"
                outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"">Initial Money</td>"
                outputString += ("<td align=""right"" class=""smalltext"">" & CDbl(dtSession.Rows(0)("OpenSessionAmount")).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>")
                outputString += "</tr>"
                If ceck_InOutFlag = True Then
                    ' When CashOutDetail rows have a CashOutAmount column, each line counts as
                    ' price times amount. CashMovement, 1 or -1, gives the sign, so cash-out
                    ' totals come out negative.
                    If IsFieldNameExist(objDB, objCnn, "CashOutOrderDetail", "CashOutAmount") Then
                        CashCondition = "Sum(a.CashMovement * b.CashOutPrice * b.CashOutAmount) "
                    Else
                        CashCondition = "Sum(a.CashMovement * b.CashOutPrice) "
                    End If

                    ' Two queries share one shape: the first sums movements of 1 and the second
                    ' sums movements of -1. Each joins header and detail on TransactionID and
                    ' ComputerID and leaves out the ConsignmentVisaMaster type. Grouping by
                    ' session, computer and movement means each query returns at most one row.
                    strSQLCash = "select a.SessionID,a.ComputerID,a.CashMovement," & CashCondition &
                    " AS TotalAmount from CashOutOrderTransaction a, CashOutOrderDetail b where a.CashMovement=1 AND a.TransactionStatusID=2 and a.SessionID=" & SessionIDValue.ToString() & " AND " &
                    " a.ComputerID=" & SessionComputerID.ToString() & " AND a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID AND " &
                    " b.CashOutType <> " & CashOutType.ConsignmentVisaMaster & "  group by a.SessionID,a.ComputerID,a.CashMovement"
                    dt_Cash_In_Out = objDB.List(strSQLCash, objCnn)

                    strSQLCash = "select a.SessionID,a.ComputerID,a.CashMovement," & CashCondition &
                    " AS TotalAmount from CashOutOrderTransaction a, CashOutOrderDetail b where a.CashMovement=-1 AND a.TransactionStatusID=2 and a.SessionID=" & SessionIDValue.ToString() & " AND " &
                    " a.ComputerID=" & SessionComputerID.ToString() & " AND a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID AND " &
                    " b.CashOutType <> " & CashOutType.ConsignmentVisaMaster & "  group by a.SessionID,a.ComputerID,a.CashMovement"
                    dt1 = objDB.List(strSQLCash, objCnn)

                    ' A missing cash-in or cash-out row simply adds nothing. Each amount shown
                    ' links to a details popup for the same movement, session and computer.
                    If dt_Cash_In_Out.Rows.Count > 0 Then
                        sumCashInOutAmount += dt_Cash_In_Out.Rows(0)("TotalAmount")
                        outputString += "<tr>"
                        outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"">Cash In</td>"
                        outputString += "<td align=""right"" class=""smalltext""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'CashInOut_Details.aspx?CashMovement=1&SessionID=" & SessionIDValue.ToString() & "&ComputerID=" & SessionComputerID.ToString() & "', '', 'width=900,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(dt_Cash_In_Out.Rows(0)("TotalAmount")).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</a></td>"
                        outputString += "</tr>"
                    End If
                    If dt1.Rows.Count > 0 Then
                        sumCashInOutAmount += dt1.Rows(0)("TotalAmount")
                        outputString += "<tr>"
                        outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"">Cash Out</td>"
                        outputString += "<td align=""right"" class=""smalltext""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'CashInOut_Details.aspx?CashMovement=-1&SessionID=" & SessionIDValue.ToString() & "&ComputerID=" & SessionComputerID.ToString() & "', '', 'width=900,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(dt1.Rows(0)("TotalAmount")).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</a></td>"
                        outputString += "</tr>"
                    End If
                End If

                ' A non-zero manual-void QR amount is subtracted from the net cash movement and
                ' shown negated. Unlike the cash-in and cash-out rows, it does not depend on
                ' ceck_InOutFlag.
                If IsManualVoid_Flag = True Then
                    SumManualVoidPaymentQR = Session_GetManualVoidQRPayment(objCnn, SessionIDValue.ToString(), SessionComputerID.ToString())
                    If SumManualVoidPaymentQR <> 0 Then
                        sumCashInOutAmount -= SumManualVoidPaymentQR

                        outputString += "<tr>"
                        outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"">Manual Void From QR</td>"
                        outputString += "<td align=""right"" class=""smalltext"">" & (-SumManualVoidPaymentQR).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>"
                        outputString += "</tr>"
                    End If
                End If

                ' Expected cash is cash sales plus opening money plus net movements. For example,
                ' 500 + 200 + 50 in - 30 out - 10 void gives 710.
                outputString += "<tr>"
                outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"" bgColor=""" & GrayBGColor & """>Total Cash For this Session</td>"
                outputString += "<td align=""right"" class=""smalltext"">" & CDbl(CashSalesAmount + dtSession.Rows(0)("OpenSessionAmount") + (sumCashInOutAmount)).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>"
                outputString += "</tr>"
                outputString += "<tr>"
                outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"" bgColor=""" & GrayBGColor & """>Cash Count</td>"
                outputString += "<td align=""right"" class=""smalltext"">" & CDbl(dtSession.Rows(0)("CloseSessionAmount")).ToString(FormatObject.CurrencyFormat, _cultureInfo) & "</td>"
                outputString += "</tr>"
                outputString += "<tr>"
                ' The difference is the counted close amount minus expected cash. A count of 705
                ' against 710 gives -5, formatted with AccountingFormat.
                outputString += "<td colspan=""" & settingFieldsCount & """ class=""smalltext"" align=""right"" bgColor=""" & GrayBGColor & """>Cash Diff</td>"
                outputString += "<td align=""right"" class=""smalltext"">" & CDbl(dtSession.Rows(0)("CloseSessionAmount") - (CashSalesAmount + dtSession.Rows(0)("OpenSessionAmount") + sumCashInOutAmount)).ToString(FormatObject.AccountingFormat, _cultureInfo) & "</td>"
                outputString += "</tr>"
                ' grandTotal now holds the same expected-cash figure that is shown above, without
                ' the cash count.
                grandTotal += dtSession.Rows(0)("OpenSessionAmount") + (sumCashInOutAmount)
            End If


        End If

        ' This closes the totals table that the cash rows were added to.
        outputString += "</table><br>"
    End Function

End Class
