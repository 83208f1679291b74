Imports System.Data
Imports System.Data.SqlClient
Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports System.Globalization
Imports BackOfficeClass.Configuration

Partial Public Class GenReports
    ''' <summary>
    ''' Builds an HTML fragment for a sales report. It has a payment summary table from
    ''' PaymentResult, optional credit money rows from PayByCreditMoney and, when ShowStatistics is
    ''' set, discount, statistics and bill tables placed side by side. A first pass over each
    ''' DataTable collects totals, so the row percentages in the second pass can divide by them. The
    ''' company VAT rate from CompanyProfile feeds the credit money VAT cells, and a preferences row
    ''' decides whether the difference and prepaid rows appear. Bill counts and item quantities come
    ''' from OrderTransaction and DummyTran through one filter string built from the shop, date and
    ''' time arguments. FinalSaleAmount is passed back ByRef as grandTotalAfterVAT plus any positive
    ''' credit money total.
    ''' </summary>
    Public Function SaleReportSummary(ByRef FinalSaleAmount As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, _
    ByVal grandTotalVAT As Double, ByVal grandTotalAfterVAT As Double, ByVal grandTotalVoid As Double, _
    ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DiscountArray() As Double, ByVal ShowStatistics As Boolean, _
    ByVal VATDisplay As Boolean, ByVal StartTime As String, ByVal EndTime As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim DiffPrice As Double

        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every amount and percentage below is formatted with cultureNew and one of the format
        ' strings held by FormatObject (CurrencyFormat, PercentFormat or QtyFormat).
        Dim cultureNew As New CultureInfo(FormatObject.CultureString)

        Dim objProperty As CPreferences
        Dim ShowDisc As Boolean

        Dim rowIndex, Status As Integer
        Dim rowcount, html, CustomerName, classname As String
        Dim TotalPayDiscount, TotalNoPayDiscount, TotalPayDiscount2, TotalAllPay, TotalPayVAT As Double
        Dim TotalCreditMoneyVAT As Double = 0
        Dim TotalPay2 As Double = 0

        Dim StatResult As DataTable
        Dim ShowStat As DataTable

        Dim strVoid As String = ""
        Dim StatResult2 As DataTable
        Dim VoidCustomer As Double
        Dim VoidSale As Double
        Dim VoidBill As Double

        Dim dtCompany As DataTable

        Dim VAT As Double = 0


        ' Reads the VAT rate of the company whose CompanyID equals ShopID. If no row matches, or
        ' the rate is NULL, VAT stays 0. VAT is used only for the per-row VAT cells of the credit
        ' money rows.
        dtCompany = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" & ShopID.ToString, objCnn)

        If dtCompany.Rows.Count > 0 Then

            If Not IsDBNull(dtCompany.Rows(0)("CompanyVAT")) Then

                VAT = dtCompany.Rows(0)("CompanyVAT")

            Else

                VAT = 0 'IF IS NULL ASSIGN 0%

            End If


        End If
        ' First pass: TotalPay2 sums TotalPay, and TotalAllPay sums TotalPay minus
        ' TotalPayDiscount. Any row with a positive discount turns on the three discount columns.
        ' Both sums must be complete before the second pass, because every row divides by them.
        ' Example: rows (TotalPay 100, discount 10) and (300, 0) give TotalPay2 400, TotalAllPay
        ' 390 and ShowDisc True.
        ShowDisc = False
        TotalAllPay = 0
        For rowIndex = 0 To PaymentResult.Rows.Count - 1
            TotalPay2 += PaymentResult.Rows(rowIndex).Item("TotalPay")
            TotalAllPay += PaymentResult.Rows(rowIndex).Item("TotalPay") - PaymentResult.Rows(rowIndex).Item("TotalPayDiscount")
            If PaymentResult.Rows(rowIndex).Item("TotalPayDiscount") > 0 Then
                ShowDisc = True
            End If
        Next

        ' The colspan of the title cell is the number of columns each row gets. There are 3 base
        ' cells (type, amount, %), plus 1 when VATDisplay is set, plus 3 (Disc, Actual, %) when
        ' ShowDisc is set. This gives 3, 4, 6 or 7, and it must change together with the cells
        ' added per row.
        If Not VATDisplay Then
            If ShowDisc = True Then
                rowcount = "6"
            Else
                rowcount = "3"
            End If
        Else
            If ShowDisc = True Then
                rowcount = "7"
            Else
                rowcount = "4"
            End If
        End If

        ' html is never assigned before this line. Concatenating onto a Nothing String yields just
        ' the appended text, so the fragment starts with this line break and table.
        html &= "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        html &= "<tr bgColor=""" & AdminBGColor & """>"
        html &= "<td colspan=""" & rowcount.ToString & """ align=""center"" class=""tdHeader"">Payment Summary</td>"
        html &= "</tr>"
        html &= "<tr bgColor=""" & AdminBGColor & """>"
        html &= "<td align=""center"" class=""tdHeader"">Payment Type</td>"
        If VATDisplay Then
            html &= "<td align=""center"" class=""tdHeader"">VAT</td>"
        End If
        html &= "<td align=""center"" class=""tdHeader"">Amount</td>"
        html &= "<td align=""center"" class=""tdHeader"">%</td>"
        If ShowDisc = True Then
            html &= "<td align=""center"" class=""tdHeader"">Disc</td>"
            html &= "<td align=""center"" class=""tdHeader"">Actual</td>"
            html &= "<td align=""center"" class=""tdHeader"">%</td>"
        End If
        html &= "</tr>"
        ' Second pass, one row per payment type. TotalNoPayDiscount starts at the Double default
        ' of 0 and sums TotalPay only for rows with IsSale = 1. TotalPayDiscount sums the discount
        ' of every row.
        TotalPayDiscount = 0
        For rowIndex = 0 To PaymentResult.Rows.Count - 1
            ' Both branches set the same CSS class, so IsSale only decides whether the row counts
            ' toward TotalNoPayDiscount.
            If PaymentResult.Rows(rowIndex).Item("IsSale") = 1 Then
                TotalNoPayDiscount += PaymentResult.Rows(rowIndex).Item("TotalPay")
                classname = "smallText"
            Else
                classname = "smallText"
            End If
            TotalPayDiscount += PaymentResult.Rows(rowIndex).Item("TotalPayDiscount")
            html &= "<tr>"
            ' With ShopID 0 the type name is plain text. Any other ShopID picks a popup link by
            ' payment type.
            If ShopID = 0 Then
                html += "<td align=""right"" class=""" + classname + """>" + PaymentResult.Rows(rowIndex).Item("PayTypeName") + "</td>"
            Else
                ' Status is the type that chooses the link. It is ConvertToPayTypeID when that
                ' column exists and equals 2, otherwise PayTypeID. A row with PayTypeID 12
                ' converted to 2 therefore gets the credit card link, while OriginalPayTypeID in
                ' that link still carries 12.
                If PaymentResult.Columns.Contains("ConvertToPayTypeID") Then

                    If PaymentResult.Rows(rowIndex).Item("ConvertToPayTypeID") = 2 Then
                        Status = CInt(PaymentResult.Rows(rowIndex).Item("ConvertToPayTypeID"))
                    Else
                        Status = CInt(PaymentResult.Rows(rowIndex).Item("PayTypeID"))
                    End If
                Else
                    Status = CInt(PaymentResult.Rows(rowIndex).Item("PayTypeID"))
                End If

                ' Each link opens a popup through window.open. Single quotes in the dates are
                ' escaped with a backslash because the URL sits inside a single-quoted JavaScript
                ' string within a double-quoted href.
                Select Case Status
                    Case 2
                        html &= "<td align=""right"" class=""" & classname & """><a class=""" & classname & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&" & _
                        "OriginalPayTypeID=" & PaymentResult.Rows(rowIndex).Item("PayTypeID") & "&CCTypeID=-1&ShopID=" & _
                        ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & _
                        "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(rowIndex).Item("PayTypeName") & "</a></td>"

                    ' Types 3, 5 and 9 open the credit money report with ViewOption=1 and pass
                    ' Status as PayTypeID.
                    Case 3, 5, 9
                        html &= "<td align=""right"" class=""" & classname & """><a class=""" & classname & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=" & Status & "&ShopID=" & _
                        ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & _
                        "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(rowIndex).Item("PayTypeName") & "</a></td>"

                    ' Types 1 and 7 open the coupon/voucher page for the row's own PayTypeID with
                    ' ViewOption=0.
                    Case 1, 7
                        html &= "<td align=""right"" class=""" & classname & """><a class=""" & classname & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & _
                        PaymentResult.Rows(rowIndex).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & _
                        Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', '" & _
                        "width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(rowIndex).Item("PayTypeName") & "</a></td>"
                    Case Else
                        ' Other types get the coupon/voucher link only when PayTypeID is 10 or
                        ' more, IsOtherReceipt is not negative and IsSale is 1. VB's And evaluates
                        ' all three operands, so each column must hold a comparable value. Every
                        ' other row shows the name without a link.
                        If (PaymentResult.Rows(rowIndex).Item("PayTypeID") >= 10 And PaymentResult.Rows(rowIndex).Item("IsOtherReceipt") >= 0 And PaymentResult.Rows(rowIndex).Item("IsSale") = 1) Then
                            html &= "<td align=""right"" class=""" & classname & """><a class=""" & classname & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(rowIndex).Item("PayTypeID").ToString & _
                            "&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & _
                            Replace(EndDate, "'", "\'") & "', '', '" & _
                            "width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(rowIndex).Item("PayTypeName") & "</a></td>"
                        Else
                            html &= "<td align=""right"" class=""" & classname & """>" & PaymentResult.Rows(rowIndex).Item("PayTypeName") & "</td>"
                        End If
                End Select
            End If
            ' Rows flagged IsVAT = 1 show a dash and stay out of TotalPayVAT. Other rows show
            ' their TotalVAT and add it to TotalPayVAT, which the prepaid and credit money totals
            ' later subtract from grandTotalVAT.
            If VATDisplay Then
                If PaymentResult.Rows(rowIndex).Item("IsVAT") = 1 Then
                    html &= "<td align=""right"" class=""" & classname & """>-</td>"
                Else
                    TotalPayVAT = TotalPayVAT + PaymentResult.Rows(rowIndex).Item("TotalVAT")
                    html &= "<td align=""right"" class=""" & classname & """>" & CDbl(PaymentResult.Rows(rowIndex).Item("TotalVAT")).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                End If
            End If
            html &= "<td class=""" & classname & """ align=""right"">" & _
            CDbl(PaymentResult.Rows(rowIndex).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
            ' The row's share of TotalPay2, for example 100 / 400 = 0.25, rendered by
            ' PercentFormat. If TotalPay2 is 0, Double division gives NaN or infinity rather than
            ' an exception.
            html &= "<td class=""" & classname & """ align=""right"">" & _
            CDbl(PaymentResult.Rows(rowIndex).Item("TotalPay") / TotalPay2).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"

            ' Disc shows a dash for zero or negative discounts. Actual is TotalPay minus the
            ' discount, and its % divides by TotalAllPay. With the earlier numbers, 90 / 390 is
            ' about 23.08%.
            If ShowDisc = True Then
                If PaymentResult.Rows(rowIndex).Item("TotalPayDiscount") > 0 Then
                    html &= "<td class=""" & classname & """ align=""right"">" & _
                    CDbl(PaymentResult.Rows(rowIndex).Item("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                Else
                    html &= "<td align=""right"" class=""" & classname & """>-</td>"
                End If
                html &= "<td class=""" & classname & """ align=""right"">" & _
                CDbl(PaymentResult.Rows(rowIndex).Item("TotalPay") - PaymentResult.Rows(rowIndex).Item("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                html &= "<td class=""" & classname & """ align=""right"">" & _
                CDbl((PaymentResult.Rows(rowIndex).Item("TotalPay") - PaymentResult.Rows(rowIndex).Item("TotalPayDiscount")) / TotalAllPay).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
            End If
            html &= "</tr>"
        Next
        ' Total row. Its VAT cell uses the passed grandTotalVAT, not the summed TotalPayVAT. The
        ' amount is TotalPay2, and both % cells are the fixed text 100.00%.
        classname = "smallText"
        html &= "<tr bgColor=""" & GrayBGColor & """>"
        html &= "<td align=""right"" class=""" & classname & """>Total Payment</td>"
        If VATDisplay Then
            html &= "<td class=""" & classname & """ align=""right"">" & _
            grandTotalVAT.ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
        End If
        html &= "<td class=""" & classname & """ align=""right"">" & _
        TotalPay2.ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
        html &= "<td class=""" & classname & """ align=""right"">100.00%</td>"
        If ShowDisc = True Then
            html &= "<td class=""" & classname & """ align=""right"">" & _
            TotalPayDiscount.ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
            html &= "<td class=""" & classname & """ align=""right"">" & _
            (TotalPay2 - TotalPayDiscount).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
            html &= "<td class=""" & classname & """ align=""right"">100.00%</td>"
        End If
        html &= "</tr>"

        ' Row 0 of the preference table returned by PropertyInfo(1, ...) must exist. Its
        ' SummaryPrepaidInSaleReport value of 1 is what enables the Amount Diff and prepaid rows.
        objProperty = New CPreferences
        ShowStat = objProperty.PropertyInfo(1, objCnn)

        ' Both totals are rounded to whole cents before comparing, so floating-point noise
        ' produces no row. For example, 400.004 and 400.001 both become 40000, giving 0.
        ' Math.Round rounds halves to even by default. TotalPay2 400.00 against grandTotalAfterVAT
        ' 395.50 gives 450, and the row then shows the unrounded difference 4.50.
        DiffPrice = Math.Round(TotalPay2 * 100) - Math.Round(grandTotalAfterVAT * 100)

        If ShowStat.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then

            If DiffPrice <> 0 Then
                html &= "<tr>"
                html &= "<td align=""right"" class=""" & classname & """>Amount Diff</td>"
                If VATDisplay Then
                    html &= "<td class=""" & classname & """ align=""right"">-</td>"
                End If

                html &= "<td class=""" & classname & """ align=""right"">" & (TotalPay2 - grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                html &= "<td class=""" & classname & """ align=""right"">-</td>"

                html &= "</tr>"
            End If

            ' Shown when some payment came from rows without IsSale = 1. Its amount is the IsSale
            ' total and its VAT is grandTotalVAT minus TotalPayVAT.
            If TotalPay2 <> TotalNoPayDiscount Then
                html &= "<tr bgColor=""#ebebeb"">"
                html &= "<td align=""right"" class=""" & classname & """>Total Payment (Not count prepaid payment)</td>"
                If VATDisplay Then
                    html &= "<td class=""" & classname & """ align=""right"">" & _
                    (grandTotalVAT - TotalPayVAT).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                End If
                html &= "<td class=""" & classname & """ align=""right"">" & _
                TotalNoPayDiscount.ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                html &= "<td class=""" & classname & """ align=""right"">-</td>"
                html &= "</tr>"
            End If
        End If
        classname = "smallText"
        ' Credit money section. The first loop totals every non-null TotalPay into
        ' TotalPayDiscount2, so the second loop can show each row's share of it.
        TotalPayDiscount2 = 0 'Credit MOney
        TotalCreditMoneyVAT = 0 'Credit MOney
        If PayByCreditMoney.Rows.Count > 0 Then
            For rowIndex = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(rowIndex).Item("TotalPay")) Then
                    TotalPayDiscount2 += PayByCreditMoney.Rows(rowIndex).Item("TotalPay")
                End If
            Next


            ' The second loop skips the same null rows as the first, so the shares add up to 100%.
            ' TotalVAT is summed for the summary row. The per-row VAT cell is instead derived from
            ' the company rate as TotalPay × VAT / (VAT + 100), which pulls out the VAT contained
            ' in a gross amount: at 7%, a payment of 107 shows 7.00.
            For rowIndex = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(rowIndex).Item("TotalPay")) Then
                    TotalCreditMoneyVAT += PayByCreditMoney.Rows(rowIndex).Item("TotalVAT")
                    html &= "<tr>"

                    ' A NULL PayTypeName is labelled "Back Office" in the link text.
                    If Not IsDBNull(PayByCreditMoney.Rows(rowIndex).Item("PayTypeName")) Then
                        CustomerName = PayByCreditMoney.Rows(rowIndex).Item("PayTypeName")
                    Else
                        CustomerName = "Back Office"
                    End If

                    html &= "<td align=""right"" class=""" & classname & """><a class=""" & classname & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & PayByCreditMoney.Rows(rowIndex).Item("PayTypeID").ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', '" & _
                        "width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Credit Money: Paid By " & CustomerName & "</a></td>"
                    If VATDisplay Then
                        html &= "<td class=""" & classname & """ align=""right"">" & _
                        CDbl(PayByCreditMoney.Rows(rowIndex).Item("TotalPay") * (VAT / (VAT + 100))).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                    End If
                    html &= "<td class=""" & classname & """ align=""right"">" & _
                    CDbl(PayByCreditMoney.Rows(rowIndex).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                    html &= "<td class=""" & classname & """ align=""right"">" & CDbl(PayByCreditMoney.Rows(rowIndex).Item("TotalPay") / TotalPayDiscount2).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
            Next
            ' The summary and combined rows appear only for a positive credit money total.
            ' Combined VAT is grandTotalVAT + TotalCreditMoneyVAT − TotalPayVAT, and the combined
            ' amount is TotalPay2 + TotalPayDiscount2.
            If TotalPayDiscount2 > 0 Then
                html &= "<tr bgColor=""#eeeeee"">"
                html &= "<td align=""right"" class=""" & classname & """><a class=""" & classname & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', '" & _
                    "width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Summary Credit Money</a></td>"
                If VATDisplay Then
                    html &= "<td class=""" & classname & """ align=""right"">" & _
                    TotalCreditMoneyVAT.ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                End If
                html &= "<td class=""" & classname & """ align=""right"">" & _
                TotalPayDiscount2.ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                html &= "<td class=""" & classname & """ align=""right"">100.00%</td>"
                html &= "</tr>"

                html &= "<tr bgColor=""#ebebeb"">"
                html &= "<td align=""right"" class=""" & classname & """>Total Payment (include credit money)</td>"
                If VATDisplay Then
                    html &= "<td class=""" & classname & """ align=""right"">" & _
                    (grandTotalVAT + TotalCreditMoneyVAT - TotalPayVAT).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                End If
                html &= "<td class=""" & classname & """ align=""right"">" & _
                (TotalPay2 + TotalPayDiscount2).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                html &= "<td class=""" & classname & """ align=""right"">-</td>"
                html &= "</tr>"
            End If
        End If


        html &= "</table>"

        ' Passed back to the caller through ByRef. For example, grandTotalAfterVAT 1000 with
        ' credit money 200 gives 1200, while a zero or negative credit total adds nothing.
        FinalSaleAmount = grandTotalAfterVAT + If(TotalPayDiscount2 > 0, TotalPayDiscount2, 0)

        ' TotalNoPayDiscount is reused from here on as the base of every discount percentage. Each
        ' discount is therefore divided by grandTotalAfterVAT, which the title of the discount
        ' table also shows.
        TotalNoPayDiscount = grandTotalAfterVAT

        ' An outer one-row table whose cells hold the discount, statistics and bill tables side by
        ' side. Each inner table adds its own td only when it has something to show.
        If ShowStatistics = True Then
            html &= "<br><table><tr>" 'last tr tag
            ' Element 0 is the total discount and gates the whole table. Elements 1 to 6 each get
            ' a row only when nonzero, so the array needs at least seven elements. Coupon and
            ' voucher rows link to the coupon page with ViewOption 4 and 5.
            If DiscountArray(0) <> 0 Then
                html &= "<td valign=""top"">"

                'Discount Table
                html &= "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                html &= "<tr>"
                html &= "<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Discount Summary (% based on " & _
                TotalNoPayDiscount.ToString(FormatObject.CurrencyFormat, cultureNew) & ")</td>"
                html &= "</tr>"
                html &= "<tr>"
                html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Name</td>"
                html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Discount</td>"
                html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>%</td>"
                html &= "</tr>"
                If DiscountArray(1) <> 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText"">Price Discount</td>"
                    html &= "<td align=""right"" class=""smallText"">" & DiscountArray(1).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & _
                    (DiscountArray(1) / TotalNoPayDiscount).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
                If DiscountArray(2) <> 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText"">Member Discount</td>"
                    html &= "<td align=""right"" class=""smallText"">" & DiscountArray(2).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & _
                    (DiscountArray(2) / TotalNoPayDiscount).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
                If DiscountArray(3) <> 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText"">Staff Discount</td>"
                    html &= "<td align=""right"" class=""smallText"">" & DiscountArray(3).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & _
                    (DiscountArray(3) / TotalNoPayDiscount).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
                If DiscountArray(4) <> 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=4&ShopID=" & _
                    ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & _
                    "', '', '" & _
                    "width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Coupon Discount</a></td>"
                    html &= "<td align=""right"" class=""smallText"">" & DiscountArray(4).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & (DiscountArray(4) / TotalNoPayDiscount).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
                If DiscountArray(5) <> 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=5&ShopID=" & _
                    ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & _
                    Replace(EndDate, "'", "\'") & "', '', '" & _
                    "width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Voucher Discount</a></td>"
                    html &= "<td align=""right"" class=""smallText"">" & DiscountArray(5).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & (DiscountArray(5) / TotalNoPayDiscount).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
                If DiscountArray(6) <> 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText"">Other Discount</td>"
                    html &= "<td align=""right"" class=""smallText"">" & DiscountArray(6).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & _
                    (DiscountArray(6) / TotalNoPayDiscount).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
                ' This holds whenever the table was opened, so the Total Discount row always ends
                ' the table. Its link forwards the caller's ViewOption to the promotion-by-product
                ' report.
                If DiscountArray(0) <> 0 Then
                    html &= "<tr>"
                    html &= "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_promotion_byproduct.aspx?ViewOption=" & ViewOption.ToString & "&ShopID=" & ShopID.ToString & _
                    "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', '" & _
                    "width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Total Discount</a></td>"
                    html &= "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & DiscountArray(0).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & _
                    (DiscountArray(0) / TotalNoPayDiscount).ToString(FormatObject.PercentFormat, cultureNew) & "</td>"
                    html &= "</tr>"
                End If
                html &= "</table>"

                html &= "</td>" 'Discount Table End
            End If
            'Statistic Summary
            strVoid = ""
            ' strVoid is the filter shared by the three queries below. Every piece starts with "
            ' AND " so it attaches after an existing WHERE clause, and a ShopID of 0 or less adds
            ' no shop filter. The dates are inserted without quotes, so they must already be SQL
            ' literals.
            If ShopID > 0 Then
                strVoid &= " AND ShopID=" & ShopID.ToString
            End If
            If StartDate <> "" And EndDate <> "" Then
                strVoid &= " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
            End If
            ' Time bounds compare seconds since midnight of OpenTime and include both ends. The
            ' times are escaped and quoted. Example: ShopID 3 with times 10:00 and 14:00 appends
            ' ShopID=3 plus the clauses >= TIME_TO_SEC('10:00') and <= TIME_TO_SEC('14:00').
            If StartTime <> "" Then
                strVoid &= " AND ( TIME_TO_SEC(OpenTime) >= TIME_TO_SEC('" & MySqlHelper.EscapeString(StartTime) & "') )"
            End If
            If EndTime <> "" Then
                strVoid &= " AND ( TIME_TO_SEC(OpenTime) <= TIME_TO_SEC('" & MySqlHelper.EscapeString(EndTime) & "') )"
            End If

            ' Counts receipted bills of DocType 4 or 8 per TransactionStatusID, with their summed
            ' NoCustomer, under the same filter.
            StatResult = objDB.List("select count(*) AS TotalBill, SUM(NoCustomer) AS TotalCustomer, TransactionStatusID from OrderTransaction where DocType IN (4,8) AND ReceiptID>0 " & _
            strVoid & " GROUP BY TransactionStatusID", objCnn)

            StatResult2 = New DataTable

            ShowStat = New DataTable

            ' Sums item Amount of DummyTran for status 2, excluding OrderStatusID 3. SUM returns
            ' NULL when nothing matches, which is checked before the average is shown. The New
            ' DataTable assigned just before is replaced by this result.
            StatResult2 = objDB.List("select SUM(Amount) AS TotalQty from DummyTran where TransactionStatusID=2 AND DocType IN (4,8) AND ReceiptID>0 AND OrderStatusID<>3 " & _
            strVoid, objCnn)

            VoidCustomer = 0
            VoidSale = 0
            VoidBill = 0
            ' Only row 0 is checked for NULLs before every row is read. Status 2 rows add their
            ' bill count to VoidCustomer and their customer sum to VoidSale. All other statuses
            ' add their bill count to VoidBill. Example: (status 2, 50 bills, 120 customers) and
            ' (status 3, 4 bills) give 50, 120 and 4.
            If StatResult.Rows.Count > 0 Then
                If Not IsDBNull(StatResult.Rows(0)("TotalBill")) And Not IsDBNull(StatResult.Rows(0)("TotalCustomer")) Then

                    For rowIndex = 0 To StatResult.Rows.Count - 1

                        If StatResult.Rows(rowIndex).Item("TransactionStatusID") = 2 Then
                            VoidCustomer = VoidCustomer + StatResult.Rows(rowIndex).Item("TotalBill")
                            VoidSale = VoidSale + StatResult.Rows(rowIndex).Item("TotalCustomer")
                        Else
                            VoidBill = VoidBill + StatResult.Rows(rowIndex).Item("TotalBill")
                        End If
                    Next


                    html &= "<td valign=""top"">"
                    html &= "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                    html &= "<tr>"
                    html &= "<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Statistics</td>"
                    html &= "</tr>"
                    html &= "<tr>"
                    html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                    html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>#</td>"
                    html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total</td>"
                    html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Avg.</td>"
                    html &= "</tr>"
                    ' Per-customer average is grandTotalAfterVAT / VoidSale, shown only when
                    ' VoidSale is nonzero. With the numbers above, 1200 / 120 = 10.
                    If VoidSale <> 0 Then
                        html &= "<tr>"
                        html &= "<td align=""left"" class=""smallText"">Avg Per Customer</td>"
                        html &= "<td align=""right"" class=""smallText"">" & VoidSale.ToString(FormatObject.QtyFormat, cultureNew) & " </td>"
                        html &= "<td align=""right"" class=""smallText"">" & grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"

                        html &= "<td align=""right"" class=""smallText"">" & _
                        (grandTotalAfterVAT / VoidSale).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                        html &= "</tr>"
                    End If
                    ' The per-bill row has no guard and divides by VoidCustomer, which stays 0
                    ' when no status 2 rows were returned. The result is then NaN or infinity.
                    html &= "<tr>"

                    html &= "<td align=""left"" class=""smallText"">Avg Per Bill</td>"
                    html &= "<td align=""right"" class=""smallText"">" & VoidCustomer.ToString(FormatObject.QtyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & _
                    (grandTotalAfterVAT / VoidCustomer).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                    html &= "</tr>"

                    ' Column lookup falls back to case-insensitive matching, so "totalQty" finds
                    ' the TotalQty column. Items per bill divides the quantity by VoidCustomer,
                    ' and both amount cells use CurrencyFormat.
                    If Not IsDBNull(StatResult2.Rows(0)("totalQty")) Then
                        html &= "<tr>"

                        html &= "<td align=""left"" class=""smallText"">Avg Items Per Bill</td>"
                        html &= "<td align=""right"" class=""smallText"">" & VoidCustomer.ToString(FormatObject.QtyFormat, cultureNew) & " </td>"
                        html &= "<td align=""right"" class=""smallText"">" & CDbl(StatResult2.Rows(0)("totalQty")).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                        html &= "<td align=""right"" class=""smallText"">" & _
                        CDbl(StatResult2.Rows(0)("totalQty") / VoidCustomer).ToString(FormatObject.CurrencyFormat, cultureNew) & "</td>"
                        html &= "</tr>"
                    End If
                    html &= "</table>"


                    html &= "</td>" 'Usage Table End
                End If
            End If

            ' Bill table, shown when any bills were counted. Used Bills pairs VoidCustomer with
            ' grandTotalAfterVAT, and Voided Bills pairs VoidBill with grandTotalVoid.
            If VoidCustomer > 0 Or VoidBill > 0 Then
                html &= "<td valign=""top"">"
                'BILL Table
                html &= "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                html &= "<tr>"
                html &= "<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Bill Statistics</td>"
                html &= "</tr>"
                html &= "<tr>"
                html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>#</td>"
                html &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Amount</td>"
                html &= "</tr>"
                If VoidCustomer > 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText"">Used Bills</td>"
                    html &= "<td align=""right"" class=""smallText"">" & VoidCustomer.ToString(FormatObject.QtyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "</tr>"
                End If
                If VoidBill > 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText"">Voided Bills</td>"
                    html &= "<td align=""right"" class=""smallText"">" & VoidBill.ToString(FormatObject.QtyFormat, cultureNew) & " </td>"
                    ' A passed grandTotalVoid of 0 is replaced by SUM(SalePrice) over receipted
                    ' DummyTran rows whose status is not 2, under the same filter. A NULL sum
                    ' leaves it at 0. Because the parameter is ByVal, the caller's value is
                    ' unchanged.
                    If grandTotalVoid = 0 And VoidBill > 0 Then
                        Dim dtVoid As DataTable
                        dtVoid = objDB.List("select SUM(SalePrice) AS TransactionPrice from DummyTran a where a.receiptid>0 and a.transactionstatusid<>2 " & strVoid, objCnn)

                        If Not IsDBNull(dtVoid.Rows(0)("TransactionPrice")) Then
                            grandTotalVoid = dtVoid.Rows(0)("TransactionPrice")
                        End If
                    End If
                    html &= "<td align=""right"" class=""smallText"">" & grandTotalVoid.ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "</tr>"
                End If
                ' Total row only when both counts are positive. It adds the counts and the two
                ' amounts, for example 50 + 4 bills.
                If VoidCustomer > 0 And VoidBill > 0 Then
                    html &= "<tr>"
                    html &= "<td align=""left"" class=""smallText"">Total Bills</td>"
                    html &= "<td align=""right"" class=""smallText"">" & (VoidCustomer + VoidBill).ToString(FormatObject.QtyFormat, cultureNew) & " </td>"
                    html &= "<td align=""right"" class=""smallText"">" & (grandTotalAfterVAT + grandTotalVoid).ToString(FormatObject.CurrencyFormat, cultureNew) & " </td>"
                    html &= "</tr>"
                End If
                html &= "</table>"

                html &= "</td>" 'VoidTable End
            End If
            ' Closes the outer row and table opened before the discount table.
            html &= "</tr></table>"
        End If

        Return html

    End Function

End Class
