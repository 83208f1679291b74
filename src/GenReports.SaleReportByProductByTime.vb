Imports System.Text
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Configuration

Partial Public Class GenReports

    ''' <summary>
    ''' Builds the HTML rows of a sales report listing each product line, grouped by product group
    ''' and then by department, from the rows in dtTable. A first pass over the rows sums quantity,
    ''' price and net totals of the rows whose TransactionStatusID is 2; these are the denominators
    ''' of every percentage column. A second pass writes one row per product and keeps three levels
    ''' of running totals: per department (SubTotal_), per group (Total_) and over the whole report
    ''' (GroupTotal_, SumVAT and the SumGrandTotal values). A group or department break is found
    ''' only by comparing each row's IDs with the previous row's, so the rows must arrive sorted by
    ''' group and then department. The output closes a table it does not open, then adds either a
    ''' Grand Total row or a separate summary table with service charge read from ordertransaction,
    ''' and hands back HTML, grand total and VAT through the ByRef parameters.
    ''' </summary>
    Public Function SaleReportByProductByTime(ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                              ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, _
                                              ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, _
                                              ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal LangID As Integer, _
                                              ByVal objCnn As MySqlConnection) As String

        ' Fm.FormatParam is called with FormatObject before the next line reads
        ' FormatObject.CultureString, so this call must stay first.
        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every quantity, currency and percent cell below is formatted with this culture and the
        ' matching FormatObject format string.
        Dim CultureString As New System.Globalization.CultureInfo(FormatObject.CultureString)


        Dim k As Integer
        Dim StringBuilder As New StringBuilder
        Dim sCls2 As String = ""

        ' Per-department accumulators: they only take rows with TransactionStatusID 2, are rolled
        ' into the group totals when the department closes, and are reset when the next department
        ' header is written.
        Dim SubTotal_SumSaleAmountExVat As Double = 0
        Dim SubTotal_SumSaleAmountVat As Double = 0
        Dim SubTotal_SumDiscount As Double = 0
        Dim SubTotal_SumSalesAmount As Double = 0
        Dim SubTotal_SumSaleAmountIncVat As Double = 0
        Dim SubTotal_SumSalesAmountTotal As Double = 0
        Dim SumSubgrandTotal As Double = 0
        Dim SubTotal_SalesQty As Double = 0

        'calculate for all product group
        Dim Total_SumSaleAmountExVat As Double = 0
        ' Per-group accumulators: they grow only by whole department subtotals when a department
        ' closes, and are reset when the group changes.
        Dim Total_SumSaleAmountVat As Double = 0
        Dim Total_SumDiscount As Double = 0
        Dim Total_SumSalesAmount As Double = 0
        Dim Total_SumSaleAmountIncVat As Double = 0
        Dim Total_SumSalesAmountTotal As Double = 0
        Dim Line_SumDiscount As Double = 0
        Dim Total_SalesQty As Double = 0

        Dim SumSaleTotal_SalesQty As Double = 0
        Dim SumSaleTotal_SumSalesAmountTotal As Double = 0
        Dim SumSaleTotal_SumSaleAmountExVat As Double = 0
        Dim SumSaleTotal_SumSaleAmountVat As Double = 0
        Dim SumSaleTotal_SumSaleAmountIncVat As Double = 0
        Dim SumSaleTotal_SumSalesAmount As Double = 0
        Dim SumGrandTotal_AllProdGroup As Double = 0
        Dim SumVAT_AllProdGroup As Double = 0

        ' Report-wide totals that are never reset; they feed the Total Summary table, the Grand
        ' Total row and the ByRef outputs.
        Dim GroupTotal_SumSaleAmountExVat As Double = 0
        Dim SumVAT As Double = 0
        Dim GroupTotal_SumDiscount As Double = 0
        ' AFTDis adds up SalePriceBeforeVAT, VATExceptService adds up ProductVAT, and
        ' SumGrandTotalExceptSevice adds up the net line amounts; each counts only rows with
        ' TransactionStatusID 2, and the service charge is added later only when ShowSummary is
        ' set.
        Dim SumGrandTotalExceptSeviceAFTDis As Double = 0
        Dim SumVATExceptService As Double = 0
        Dim SumGrandTotalExceptSevice As Double = 0
        Dim SumGrandTotal_AllShop_AllProdGroup As Double = 0
        Dim ServiceCharge As Double = 0
        Dim GroupTotal_SalesQty As Double = 0

        ' Eight slots (0 to 7) that collect discounts by kind: 1 PricePromotionDiscount, 2
        ' MemberDiscount, 3 StaffDiscount, 4 CouponDiscount, 5 VoucherDiscount, and 6 the
        ' other-percent, each-product-other and compensate discounts; slot 0 is set in the summary
        ' block.
        Dim ColorType(7) As Double
        Dim SumSaleGrandTotal As Double = 0
        Dim SumSaleAmountExVat As Double = 0

        ' Every data row and department total row uses this background; it does not change inside
        ' the loop.
        Dim sColor As String = "white"

        Dim CNumPrefer As New CPreferences
        Dim dtPro As DataTable

        dtPro = CNumPrefer.PropertyInfo(1, objCnn)

        Dim sCls As String = "smallText"

        ' Starts at 1 and is reset to 1 at every department header, so row numbers restart per
        ' department; it never drops below 1.
        Dim l As Integer = 1 ' row No.
        Dim GroupID As Integer
        ' Hold the previous row's group and department IDs, with a null ID read as 0; both start
        ' at the Integer default of 0.
        Dim oldGroupID As Integer
        Dim DeptID As Integer
        Dim oldDeptID As Integer

        Dim DiscountTranOnItem As Double
        Dim VATRate As Double
        Dim SalesQty As Double
        Dim SumSaleAmountVat As Double
        Dim SumSaleAmountIncVat As Double
        Dim sVATType As String

        ' Filled by the first pass only. All three serve as divisors for the percentage columns,
        ' so they must be complete before any row is written.
        Dim dblGrandTotal As Double = 0
        Dim dblGrandPrice As Double = 0
        Dim numReceipt As Double = 0

        ' First pass. Example: one row with status 2, SalePriceBeforeVAT 100, ProductVAT 7,
        ' TotalRetailPrice 120, ProductExcludeVAT 0 and Amount 3 gives dblGrandTotal 107,
        ' dblGrandPrice 120 and numReceipt 3. Rows with any other status are still printed later
        ' but are left out of these totals.
        For k = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(k)("TransactionStatusID") = 2 Then
                ' Both columns must be non-null for the pair to count. A row with only one of them
                ' set adds nothing here.
                If Not IsDBNull(dtTable.Rows(k)("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(k)("ProductVAT")) Then
                    dblGrandTotal += dtTable.Rows(k)("SalePriceBeforeVAT") + dtTable.Rows(k)("ProductVAT")
                End If
                If Not IsDBNull(dtTable.Rows(k)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(k)("ProductExcludeVAT")) Then
                    dblGrandPrice += dtTable.Rows(k)("TotalRetailPrice") + dtTable.Rows(k)("ProductExcludeVAT")
                End If
                ' This sums Amount, so numReceipt is a total quantity and not a count of receipts;
                ' it divides the quantity columns.
                numReceipt += dtTable.Rows(k)("Amount")
            End If
        Next
        Dim sign As String
        ' Second pass: writes the rows and keeps the running totals.
        For k = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(k)("ProductGroupID")) Then
                GroupID = dtTable.Rows(k)("ProductGroupID")
            Else
                GroupID = 0
            End If
            If Not IsDBNull(dtTable.Rows(k)("ProductDeptID")) Then
                DeptID = dtTable.Rows(k)("ProductDeptID")
            Else
                DeptID = 0
            End If
            ' The empty Then branch means the row stays in the current department. Any change in
            ' group or department goes to the Else branch, which closes the open totals and writes
            ' a new header.
            If oldGroupID = GroupID And oldDeptID = DeptID Then

            Else
                ' At the first row there is no earlier department to close.
                If k <> 0 Then

                    StringBuilder = StringBuilder.Append("<tr bgColor=""" & sColor & """>")
                    ' The label uses row k-1 because the total belongs to the department that just
                    ' ended, not to the current row.
                    StringBuilder = StringBuilder.Append("<td colspan=""4"" align=""right"" class=""" + sCls _
                       + """>Total for " + dtTable.Rows(k - 1)("ProductDeptName") + "</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SubTotal_SalesQty.ToString(FormatObject.QtyFormat, CultureString) & "</td>")
                    ' Share of the period's quantity; for example, a subtotal of 3 against
                    ' numReceipt 12 gives 0.25, shown through PercentFormat.
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SalesQty / numReceipt).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SubTotal_SumSaleAmountExVat.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SumSaleAmountExVat / dblGrandPrice).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                    ' The discount column shows the VAT difference (TotalRetailPrice minus
                    ' TotalPrice) plus the item discounts, matching the per-row discount cell.
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SumSaleAmountVat + SubTotal_SumDiscount).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SubTotal_SumSalesAmountTotal.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SumSalesAmountTotal / dblGrandTotal).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                    StringBuilder = StringBuilder.Append("<td></td></tr>")

                    ' The closing department is folded into the group totals here. This must
                    ' happen before the group summary below is written and before the SubTotal_
                    ' reset further down, or the department would be lost from its group.
                    Total_SumSaleAmountVat += SubTotal_SumSaleAmountVat
                    Total_SumDiscount += SubTotal_SumDiscount
                    Total_SumSalesAmount += SubTotal_SumSalesAmount
                    Total_SumSaleAmountIncVat += SubTotal_SumSaleAmountIncVat
                    Total_SumSalesAmountTotal += SubTotal_SumSalesAmountTotal
                    Total_SumSaleAmountExVat += SubTotal_SumSaleAmountExVat
                    Total_SalesQty += SubTotal_SalesQty

                End If


                ' A group change also closes the group. Its summary already includes the
                ' department just closed, because the roll-up above ran first.
                If oldGroupID <> GroupID Then
                    If k <> 0 Then
                        StringBuilder = StringBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                        StringBuilder = StringBuilder.Append("<td colspan=""4"" align=""right"" class=""" + sCls + """>Summary for " + dtTable.Rows(k - 1)("ProductGroupName") + " group</td>")

                        StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & Total_SalesQty.ToString(FormatObject.QtyFormat, CultureString) & "</td>")
                        StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (Total_SalesQty / numReceipt).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                        StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & Total_SumSaleAmountExVat.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                        StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (Total_SumSaleAmountExVat / dblGrandPrice).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                        StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (Total_SumSaleAmountVat + Total_SumDiscount).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                        StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & Total_SumSalesAmountTotal.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                        StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (Total_SumSalesAmountTotal / dblGrandTotal).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                        StringBuilder = StringBuilder.Append("<td></td></tr>")

                    End If
                    ' This reset also runs for the first row, where the values are already 0.
                    Total_SumSaleAmountVat = 0
                    Total_SumDiscount = 0
                    Total_SumSalesAmount = 0
                    Total_SumSaleAmountIncVat = 0
                    Total_SumSalesAmountTotal = 0
                    Total_SumSaleAmountExVat = 0
                    Total_SalesQty = 0
                End If

                ' The header spans 12 columns, which matches the 12 cells each product row writes:
                ' number, code, name, unit price, qty, qty %, price, price %, discount, net, net %
                ' and VAT type.
                StringBuilder = StringBuilder.Append("<tr><td colspan=""12"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(k)("ProductGroupName") + " :: " + dtTable.Rows(k)("ProductDeptName") + "</td></tr>")
                ' Numbering and department subtotals start over under the new header.
                l = 1
                SubTotal_SumSaleAmountVat = 0
                SubTotal_SumDiscount = 0
                SubTotal_SumSalesAmount = 0
                SubTotal_SumSaleAmountIncVat = 0
                SubTotal_SumSalesAmountTotal = 0
                SubTotal_SumSaleAmountExVat = 0
                SubTotal_SalesQty = 0

            End If

            ' Product row. It is written for every row whatever its status, but only rows with
            ' TransactionStatusID 2 feed the totals.
            StringBuilder = StringBuilder.Append("<tr bgColor=""" & sColor & """>")


            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & l.ToString & ")</td>")

            If Not IsDBNull(dtTable.Rows(k)("ProductCode")) Then
                StringBuilder = StringBuilder.Append("<td align=""left"" class=""" & sCls & """>" & dtTable.Rows(k)("ProductCode") & "</td>")
            Else
                StringBuilder = StringBuilder.Append("<td align=""left"" class=""" & sCls & """>-</td>")
            End If

            ' if type is Deposit then show ** at product name.
            If dtTable.Rows(k)("ProductSettype") < 0 Then
                ' The suffix is only appended when ProductName is present; rows that fall back to
                ' OtherFoodName never show it.
                sign = "**"
            Else
                sign = ""
            End If

            If Not IsDBNull(dtTable.Rows(k)("ProductName")) Then
                StringBuilder = StringBuilder.Append("<td align=""left"" class=""" & sCls & """>" & dtTable.Rows(k)("ProductName") + sign & "</td>")
            ElseIf Not IsDBNull(dtTable.Rows(k)("OtherFoodName")) Then
                StringBuilder = StringBuilder.Append("<td align=""left"" class=""" & sCls & """>" & dtTable.Rows(k)("OtherFoodName") & "</td>")
            Else
                StringBuilder = StringBuilder.Append("<td align=""left"" class=""" & sCls & """>-</td>")
            End If

            ' A null Amount counts as quantity 0 for this row.
            If Not IsDBNull(dtTable.Rows(k)("Amount")) Then
                SalesQty = dtTable.Rows(k)("Amount")
                If dtTable.Rows(k)("TransactionStatusID") = 2 Then
                    SubTotal_SalesQty += SalesQty
                    GroupTotal_SalesQty += SalesQty
                End If

            Else
                SalesQty = 0
            End If


            If Not IsDBNull(dtTable.Rows(k)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(k)("ProductExcludeVAT")) Then
                ' A negative ProductSettype other than -4 shows a price of 0. For example, Settype
                ' -1 with TotalRetailPrice 50 shows 0.00, while Settype -4 or 0 shows 50.
                If dtTable.Rows(k)("ProductSettype") < 0 And dtTable.Rows(k)("ProductSettype") <> -4 Then
                    SumSaleAmountExVat = 0
                Else
                    SumSaleAmountExVat = dtTable.Rows(k)("TotalRetailPrice") + dtTable.Rows(k)("ProductExcludeVAT")
                End If

                ' Unit price is the line price divided by quantity: a price of 120 for quantity 3
                ' shows 40. A quantity of zero shows 0 so nothing is divided by zero.
                If SalesQty <> 0 Then
                    SumSaleAmountIncVat = SumSaleAmountExVat / SalesQty
                Else
                    SumSaleAmountIncVat = 0
                End If

                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SumSaleAmountIncVat.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")

                ' A quantity of zero or below shows dashes in both the quantity and quantity-share
                ' cells.
                If SalesQty > 0 Then
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SalesQty.ToString(FormatObject.QtyFormat, CultureString) & "</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SalesQty / numReceipt).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                Else
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>-</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>-</td>")
                End If
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SumSaleAmountExVat.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SumSaleAmountExVat / dblGrandPrice).ToString(FormatObject.PercentFormat, CultureString) & "</td>")


                ' The same Settype rule as above decides what is summed, so a department subtotal
                ' equals the printed price cells of its status-2 rows.
                If dtTable.Rows(k)("TransactionStatusID") = 2 And (dtTable.Rows(k)("ProductSettype") >= 0 Or dtTable.Rows(k)("ProductSettype") = -4) Then
                    SubTotal_SumSaleAmountExVat += dtTable.Rows(k)("TotalRetailPrice") + dtTable.Rows(k)("ProductExcludeVAT")
                    GroupTotal_SumSaleAmountExVat += dtTable.Rows(k)("TotalRetailPrice") + dtTable.Rows(k)("ProductExcludeVAT")
                End If
            Else
                ' A null price still writes four cells here, so the row keeps its 12 columns.
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (0).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                If SalesQty > 0 Then
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SalesQty.ToString(FormatObject.QtyFormat, CultureString) & "</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SalesQty / numReceipt).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                Else
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>-</td>")
                    StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>-</td>")
                End If
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (0).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (0).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                SumSaleAmountIncVat = 0
            End If


            ' The VAT difference is TotalRetailPrice minus TotalPrice; for example, 120 minus
            ' 112.15 gives 7.85. It is taken only under the same Settype rule as the price.
            If Not IsDBNull(dtTable.Rows(k)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(k)("TotalPrice")) _
                And (dtTable.Rows(k)("ProductSettype") >= 0 Or dtTable.Rows(k)("ProductSettype") = -4) Then
                SumSaleAmountVat = dtTable.Rows(k)("TotalRetailPrice") - dtTable.Rows(k)("TotalPrice")
                If dtTable.Rows(k)("TransactionStatusID") = 2 Then
                    SubTotal_SumSaleAmountVat += (dtTable.Rows(k)("TotalRetailPrice") - dtTable.Rows(k)("TotalPrice"))
                    SumVAT += (dtTable.Rows(k)("TotalRetailPrice") - dtTable.Rows(k)("TotalPrice"))

                End If
            Else
                SumSaleAmountVat = 0
            End If


            ' Calculate total discount
            DiscountTranOnItem = 0
            ' Item discounts are only read for rows with status 2. Other rows show a discount of 0
            ' and a net equal to price minus VAT difference.
            If dtTable.Rows(k)("TransactionStatusID") = 2 Then
                If Not IsDBNull(dtTable.Rows(k)("MemberDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("MemberDiscount")
                    ' Each discount is added both to this row's total and to the ColorType slot
                    ' for its kind.
                    ColorType(2) += dtTable.Rows(k)("MemberDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(k)("StaffDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("StaffDiscount")
                    ColorType(3) += dtTable.Rows(k)("StaffDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(k)("CouponDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("CouponDiscount")
                    ColorType(4) += dtTable.Rows(k)("CouponDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(k)("OtherPercentDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("OtherPercentDiscount")
                    ColorType(6) += dtTable.Rows(k)("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(k)("EachProductOtherDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("EachProductOtherDiscount")
                    ColorType(6) += dtTable.Rows(k)("EachProductOtherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(k)("VoucherDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("VoucherDiscount")
                    ColorType(5) += dtTable.Rows(k)("VoucherDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(k)("CompensateOtherDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("CompensateOtherDiscount")

                    ColorType(6) += dtTable.Rows(k)("CompensateOtherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(k)("PricePromotionDiscount")) Then
                    DiscountTranOnItem += dtTable.Rows(k)("PricePromotionDiscount")
                    ColorType(1) += dtTable.Rows(k)("PricePromotionDiscount")
                End If

                ' The row's combined discount goes into both the department and the report-wide
                ' discount totals.
                SubTotal_SumDiscount += DiscountTranOnItem
                GroupTotal_SumDiscount += DiscountTranOnItem
            End If

            ' The discount cell combines the item discounts with the VAT difference; for example,
            ' 5 plus 7.85 shows 12.85.
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (DiscountTranOnItem + SumSaleAmountVat).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")

            If Not IsDBNull(dtTable.Rows(k)("SalePriceBeforeVAT")) Then
                If Not IsDBNull(dtTable.Rows(k)("ProductVAT")) Then
                    ' Math.Round to 2 places uses banker's rounding by default; for example,
                    ' ProductVAT 7.456 rounds to 7.46, so VATRate is -0.004.
                    VATRate = dtTable.Rows(k)("ProductVAT") - Math.Round(dtTable.Rows(k)("ProductVAT"), 2)
                Else
                    VATRate = 0
                End If
                If dtTable.Rows(k)("TransactionStatusID") = 2 Then
                    ' SalePriceBeforeVAT only feeds the subtotal and the first column of the Grand
                    ' Total row.
                    SubTotal_SumSalesAmount += dtTable.Rows(k)("SalePriceBeforeVAT")
                    SumGrandTotalExceptSeviceAFTDis += dtTable.Rows(k)("SalePriceBeforeVAT")
                End If
            End If


            If Not IsDBNull(dtTable.Rows(k)("ProductVAT")) Then
                If dtTable.Rows(k)("TransactionStatusID") = 2 Then
                    SubTotal_SumSaleAmountIncVat += dtTable.Rows(k)("ProductVAT")
                    SumVATExceptService += dtTable.Rows(k)("ProductVAT")
                End If
            End If

            ' Net is price minus discount minus VAT difference; for example, 120 − 5 − 7.85 =
            ' 107.15. The next cell is that net as a share of dblGrandTotal.
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SumSaleAmountExVat - DiscountTranOnItem - SumSaleAmountVat).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & ((SumSaleAmountExVat - DiscountTranOnItem - SumSaleAmountVat) / dblGrandTotal).ToString(FormatObject.PercentFormat, CultureString) & "</td>")

            ' Net is accumulated only for the same Settype rule. Status-2 rows go to the
            ' department and grand totals, and other rows go to SumSaleGrandTotal instead.
            If dtTable.Rows(k)("ProductSettype") >= 0 Or dtTable.Rows(k)("ProductSettype") = -4 Then
                If dtTable.Rows(k)("TransactionStatusID") = 2 Then
                    SubTotal_SumSalesAmountTotal += (SumSaleAmountExVat - DiscountTranOnItem - SumSaleAmountVat)
                    SumGrandTotalExceptSevice = SumGrandTotalExceptSevice + (SumSaleAmountExVat - DiscountTranOnItem - SumSaleAmountVat)
                Else
                    SumSaleGrandTotal = SumSaleGrandTotal + (SumSaleAmountExVat - DiscountTranOnItem - SumSaleAmountVat)
                End If
            End If

            ' VATType 0 shows N, 1 shows V, and any other value shows E.
            If dtTable.Rows(k)("VATType") = 0 Then
                sVATType = "N"
            ElseIf dtTable.Rows(k)("VATType") = 1 Then
                sVATType = "V"
            Else
                sVATType = "E"
            End If
            StringBuilder = StringBuilder.Append("<td align=""center"" class=""" & sCls & """>" & sVATType & "</td>")

            StringBuilder = StringBuilder.Append("</tr>")
            l = l + 1

            ' The current IDs are stored with the same null-to-0 mapping used at the top of the
            ' loop, so the comparison for the next row stays consistent.
            If Not IsDBNull(dtTable.Rows(k)("ProductGroupID")) Then
                oldGroupID = dtTable.Rows(k)("ProductGroupID")
            Else
                oldGroupID = 0
            End If
            If Not IsDBNull(dtTable.Rows(k)("ProductDeptID")) Then
                oldDeptID = dtTable.Rows(k)("ProductDeptID")
            Else
                oldDeptID = 0
            End If

        Next
        'show last row 
        If l > 0 Then
            ' After the loop, VB leaves k equal to Rows.Count, so row k-1 is the last row. Since l
            ' never drops below 1, this closing department row is written even for an empty table.
            StringBuilder = StringBuilder.Append("<tr bgColor=""" & sColor & """>")
            ' With no rows, k is 0 and the label cell is left blank, since Rows(-1) would not
            ' exist.
            If k > 0 Then
                StringBuilder = StringBuilder.Append("<td colspan=""4"" align=""right"" class=""" + sCls _
                   + """>Total for " + dtTable.Rows(k - 1)("ProductDeptName") + "</td>")
            Else
                StringBuilder = StringBuilder.Append("<td colspan=""4"" align=""right"" class=""" & sCls & """></td>")
            End If
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SubTotal_SalesQty.ToString(FormatObject.QtyFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SalesQty / numReceipt).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SubTotal_SumSaleAmountExVat.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SumSaleAmountExVat / dblGrandPrice).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SumSaleAmountVat + SubTotal_SumDiscount).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SubTotal_SumSalesAmountTotal.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SumSalesAmountTotal / dblGrandTotal).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td></td></tr>")


            ' The last department was never rolled into the Total_ values, because that only
            ' happens at a break, so its open subtotal is added here. Example: Total_SalesQty 10
            ' plus SubTotal_SalesQty 4 shows 14. With no rows this block is skipped.
            If dtTable.Rows.Count > 0 Then
                StringBuilder = StringBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                StringBuilder = StringBuilder.Append("<td colspan=""4"" align=""right"" class=""" + sCls _
                   + """>Summary for " + dtTable.Rows(k - 1)("ProductGroupName") + " group</td>")

                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (SubTotal_SalesQty + Total_SalesQty).ToString(FormatObject.QtyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & ((SubTotal_SalesQty + Total_SalesQty) / numReceipt).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (Total_SumSaleAmountExVat + SubTotal_SumSaleAmountExVat).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & ((Total_SumSaleAmountExVat + SubTotal_SumSaleAmountExVat) / dblGrandPrice).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (Total_SumSaleAmountVat + SubTotal_SumSaleAmountVat + Total_SumDiscount + SubTotal_SumDiscount).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & (Total_SumSalesAmountTotal + SubTotal_SumSalesAmountTotal).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & ((Total_SumSalesAmountTotal + SubTotal_SumSalesAmountTotal) / dblGrandTotal).ToString(FormatObject.PercentFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td></td></tr>")

            End If

            ' The Grand Total row appears only when no summary table follows, and its values leave
            ' out service charge.
            If Not ShowSummary Then
                StringBuilder = StringBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                StringBuilder = StringBuilder.Append("<td colspan=""7"" align=""right"" class=""" & sCls & """>Grand Total</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SumGrandTotalExceptSeviceAFTDis.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SumVATExceptService.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""" & sCls & """>" & SumGrandTotalExceptSevice.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
                StringBuilder = StringBuilder.Append("<td></td></tr>")
            End If

        End If
        ' VATTotal is taken before the service charge VAT is added in the summary block, so it
        ' only ever holds product VAT.
        VATTotal = SumVATExceptService
        ' This closes the report table, which this method never opens.
        StringBuilder = StringBuilder.Append("</table>")

        If ShowSummary Then
            Dim TransShop As String = ""
            Dim dtService As DataTable

            If ShopID > 0 Then
                ' A ShopID of 0 or below adds no shop condition, so service charge is summed over
                ' all shops.
                TransShop = " AND a.ShopID = " & ShopID.ToString
            End If
            Dim TransDate As String = ""
            If StartDate <> "" And EndDate <> "" Then
                ' StartDate and EndDate are concatenated into the SQL as they are, so they must
                ' already be valid SQL expressions such as quoted date literals. The range
                ' includes StartDate and excludes EndDate, and the filter is dropped unless both
                ' are given.
                TransDate = " AND SaleDate >= " & StartDate & " AND SaleDate < " & EndDate
            End If
            Dim VATServiceCharge As Double = 0
            If ShopID = 0 Then
                ' The shop filter is already built, so switching 0 to 1 here only affects the
                ' ProductLevel lookup below.
                ShopID = 1
            End If
            Dim rsShop As DataTable
            rsShop = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
            Dim vatServiceChargeType As String = "V"
            If rsShop.Rows.Count > 0 Then
                If rsShop.Rows(0)("DisplayReceiptVATableType") = 2 Then 'Exclude VAT
                    vatServiceChargeType = "E"
                End If
            Else
                ' If no ProductLevel row matches the ID, the first non-deleted row with IsShop=1
                ' decides the display type instead.
                rsShop = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
                If rsShop.Rows.Count > 0 Then
                    If rsShop.Rows(0)("DisplayReceiptVATableType") = 2 Then 'Exclude VAT
                        vatServiceChargeType = "E"
                    End If
                End If
            End If

            ' Where TransactionVAT is 0, the service charge VAT is folded into ServiceCharge and
            ' counted as 0 in ServiceChargeVAT. Otherwise the two are kept apart.
            dtService = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT " & _
                                     "from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0" & TransDate & TransShop, objCnn)
            ' SUM over no matching rows gives NULL, so an empty period leaves the service charge
            ' at 0.
            If Not IsDBNull(dtService.Rows(0)("ServiceCharge")) Then
                ' ServiceCharge includes VAT; for example, 50 plus 3.5 gives 53.5, and the
                ' exclude-VAT display below shows 50.
                ServiceCharge = dtService.Rows(0)("ServiceCharge") + dtService.Rows(0)("ServiceChargeVAT")
                VATServiceCharge = dtService.Rows(0)("ServiceChargeVAT")
                ' These totals are raised after VATTotal was set but before grandTotal is set, so
                ' grandTotal includes service charge only when ShowSummary is set.
                SumVATExceptService += dtService.Rows(0)("ServiceChargeVAT")
                SumGrandTotalExceptSevice += dtService.Rows(0)("ServiceCharge") + dtService.Rows(0)("ServiceChargeVAT")
                SumGrandTotalExceptSeviceAFTDis += dtService.Rows(0)("ServiceCharge")
            Else
                ServiceCharge = 0
            End If

            ' Separate summary table with one header row and one value row of five cells.
            StringBuilder = StringBuilder.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
            StringBuilder = StringBuilder.Append("<tr><td colspan=""9"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Total Summary</td></tr>")
            StringBuilder = StringBuilder.Append("<tr bgColor=""white"">")
            StringBuilder = StringBuilder.Append("<td align=""center"" class=""smallText"">Total Qty</td>")
            StringBuilder = StringBuilder.Append("<td align=""center"" class=""smallText"">Total Price</td>")
            StringBuilder = StringBuilder.Append("<td align=""center"" class=""smallText"">Total Discount</td>")
            StringBuilder = StringBuilder.Append("<td align=""center"" class=""smallText"">Service Charge</td>")
            StringBuilder = StringBuilder.Append("<td align=""center"" class=""smallText"">Total Sale</td>")
            StringBuilder = StringBuilder.Append("</tr>")
            StringBuilder = StringBuilder.Append("<tr bgColor=""white"">")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""smallText"">" & GroupTotal_SalesQty.ToString(FormatObject.QtyFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""smallText"">" & GroupTotal_SumSaleAmountExVat.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            ' Total discount is the report-wide VAT difference plus all item discounts, the same
            ' pairing used in the per-row discount cell.
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""smallText"">" & (SumVAT + GroupTotal_SumDiscount).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            ' The ProductLevel setting chosen above decides whether the service charge is shown
            ' with or without its VAT.
            If vatServiceChargeType = "V" Then ' Include vat
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""smallText"">" & ServiceCharge.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            Else ' Exclude vat
                StringBuilder = StringBuilder.Append("<td align=""right"" class=""smallText"">" & (ServiceCharge - VATServiceCharge).ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            End If

            ' Total Sale is the net of all status-2 lines plus service charge with its VAT, which
            ' is also the value returned as grandTotal.
            StringBuilder = StringBuilder.Append("<td align=""right"" class=""smallText"">" & SumGrandTotalExceptSevice.ToString(FormatObject.CurrencyFormat, CultureString) & "</td>")
            StringBuilder = StringBuilder.Append("</tr>")
            StringBuilder = StringBuilder.Append("</table>")

            ' Slot 0 gets the same total discount shown in the table, and slot 1 (price promotion)
            ' also receives the VAT difference.
            ColorType(0) = (SumVAT + GroupTotal_SumDiscount)
            ColorType(1) += SumVAT
        End If

        ' grandTotal is the net of all status-2 lines, plus service charge only when ShowSummary
        ' ran.
        grandTotal = SumGrandTotalExceptSevice
        ' The HTML reaches the caller through ResultString.
        ResultString = StringBuilder.ToString
    End Function

End Class
