Imports System.Text

Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports pRoMiSeUtil
Imports BackOfficeClass

Partial Public Class ReportV6

    ''' <summary>
    ''' Builds an HTML fragment that summarises a sale report. It starts with a payment-type table
    ''' showing amounts, shares, and optional VAT and discount columns. Optional prepaid,
    ''' credit-sale and cash-refund sections follow, and promotion and transaction statistics tables
    ''' come last when ShowStatistics is set. Most amounts come from the caller's DataTables and
    ''' DataSet, while the VAT rate, a preference flag and the bill, customer and void counts are
    ''' read through objDB.List on objCnn. PaymentResult is walked once for totals and the discount
    ''' decision, then again to render rows, because each row's percentage needs the totals first.
    ''' The returned string is the HTML, and FinalSaleAmount receives the sale total plus any
    ''' credit-sale total.
    ''' </summary>
    Public Function SaleReportSummaryNew(ByVal receiptSaleNonSaleType As Integer, _
                                      ByVal filterSaleModeID As String, _
                                      ByVal PromotionData As DataTable, ByVal grandTotalSaleAvg As Double, _
                                      ByVal grandTotalRetailPrice As Double, ByRef FinalSaleAmount As Double, _
                                      ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                      ByVal ShopID As String, ByVal ViewOption As Integer, _
                                      ByVal StartDate As String, ByVal EndDate As String, _
                                      ByVal grandTotalVAT As Double, _
                                      ByVal grandTotalAfterVAT As Double, _
                                      ByVal grandTotalVoid As Double, ByVal PaymentResult As DataTable, _
                                      ByVal PayByCreditMoney As DataTable, ByVal dsAdditionalData As DataSet, _
                                      ByVal DiscountArray() As Double, ByVal ShowStatistics As Boolean, ByVal VATDisplay As Boolean, _
                                      ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim RstFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every number in the fragment is formatted with this culture together with one of
        ' FormatObject's patterns (currency, percent, qty, numeric), so separators follow
        ' FormatObject.CultureString rather than the server culture.
        Dim mCIDec As New Globalization.CultureInfo(FormatObject.CultureString)

        Dim IsDiscount As Boolean
        Dim totalDiscount As Double, OtherBahtResult As Double
        Dim RstLabel As DataTable
        Dim LangField As String
        Dim iLoop As Integer
        Dim PayTypeID As Integer
        Dim HTML As StringBuilder
        Dim AddInfo As String, StrSQL As String
        Dim PayTypeName As String, PayNameLang As String
        Dim PercentPayment As Double, totalDiscountOther As Double
        Dim PercentDiscount As Double
        Dim otherBahtResultSale As Double = 0    '// if total bath != total sale bath แสดงว่ามี คูปอง กด บาทในบิลขาย เป็น baht
        OtherBahtResult = 0
        Dim TotalBillCreditSale As Double
        Dim TotalPaymentCreditSaleVAT As Double
        Dim TotalVAT As Double = 0
        Dim VAT_Rate As Double
        Dim rstVAT As DataTable
        ' Report labels are read from this table by fixed row index, taking the column named by
        ' LangField; for example, LangID 2 reads column "lang2", so every RstLabel.Rows(n) below
        ' assumes the table has at least that many rows.
        RstLabel = LangInfo(6, 2, -1, LangPath)
        LangField = "lang" & LangID.ToString
        Dim FontClass As String
        VAT_Rate = 0

        ' ShopID "0" reads company 1's VAT rate. Any other value is used as a comma-separated ID
        ' list inside IN, and only the first returned row's CompanyVAT is used.
        If ShopID = "0" Then
            StrSQL = "SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID = 1 "
        Else
            StrSQL = "SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID IN (" & ShopID & ") "
        End If

        rstVAT = objDB.List(StrSQL, objCnn)
        ' With no rows or a null CompanyVAT, VAT_Rate stays 0, which makes the per-row credit-sale
        ' VAT below come out as 0.
        If rstVAT.Rows.Count > 0 Then
            If Not IsDBNull(rstVAT.Rows(0)("CompanyVAT")) Then
                VAT_Rate = rstVAT.Rows(0)("CompanyVAT")
            Else
                VAT_Rate = 0
            End If
        End If

        IsDiscount = False
        totalDiscount = 0

        ' This first pass has to finish before any row is written. OtherBahtResult becomes the
        ' denominator for each row's share, and totalDiscount (the sum of TotalPay minus
        ' TotalPayDiscount) is the denominator for the net share. IsDiscount decides whether the
        ' discount columns and header cells exist at all. Each amount goes through Format with the
        ' currency pattern before being added, so the sums are built from values rounded as they
        ' will be displayed.
        For iLoop = 0 To PaymentResult.Rows.Count - 1
            OtherBahtResult = OtherBahtResult + Format(PaymentResult.Rows(iLoop)("TotalPay"), FormatObject.CurrencyFormat)
            totalDiscount = totalDiscount + Format(PaymentResult.Rows(iLoop)("TotalPay") - PaymentResult.Rows(iLoop)("TotalPayDiscount"), FormatObject.CurrencyFormat)
            If PaymentResult.Rows(iLoop)("TotalPayDiscount") > 0 Then IsDiscount = True
        Next iLoop
        Dim preferences As BackOfficeClass.Configuration.CPreferences
        Dim propertyTable As DataTable
        Dim AlterRecBaht As Double
        Dim ColVisible As String

        ' ColVisible is the column count that the title row spans. The base columns are name,
        ' amount and percent, which gives 3. VAT adds one column, giving 4, and discount adds
        ' three more, so VAT plus discount gives 7.
        If VATDisplay = False Then
            If IsDiscount Then
                ColVisible = "6"
            Else
                ColVisible = "3"
            End If
        Else
            If IsDiscount Then
                ColVisible = "7"
            Else
                ColVisible = "4"
            End If
        End If

        HTML = New StringBuilder

        ' Outer layout table: its first cell holds the payment table, and a second cell is added
        ' later only when the cash summary is shown.
        HTML.Append("<br><table><tr>")

        HTML.Append("<td valign=""top"">")

        HTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")


        ' header voucher, other payment
        HTML.Append("<tr bgColor=""" & AdminBGColor & """>")
        ' The title row spans all data columns so it lines up with whichever VAT and discount
        ' columns are enabled.
        HTML.Append("<td colspan=""" + ColVisible.ToString + """ align=""center"" class=""tdHeader"">" + RstLabel.Rows(41).Item(LangField) + "</td>")
        HTML.Append("</tr>")

        ' header detail
        HTML.Append("<tr bgColor=""" & AdminBGColor & """>")
        HTML.Append("<td align=""center"" class=""tdHeader"">" + RstLabel.Rows(42).Item(LangField) + "</td>")
        If VATDisplay Then
            HTML.Append("<td align=""center"" class=""tdHeader"">" + RstLabel.Rows(73).Item(LangField) + "</td>")
        End If
        HTML.Append("<td align=""center"" class=""tdHeader"">" + RstLabel.Rows(52).Item(LangField) + "</td>")
        HTML.Append("<td align=""center"" class=""tdHeader"">%</td>")

        ' These three header cells match the three extra cells each data row and the footer append
        ' when IsDiscount is true; the counts must stay in step or the columns shift.
        If IsDiscount Then
            HTML.Append("<td align=""center"" class=""tdHeader"">" + RstLabel.Rows(74).Item(LangField) + "</td>")
            HTML.Append("<td align=""center"" class=""tdHeader"">" + RstLabel.Rows(75).Item(LangField) + "</td>")
            HTML.Append("<td align=""center"" class=""tdHeader"">%</td>")
        End If

        ' AddInfo starts as a query-string fragment for the drill-down links. It is reassigned to
        ' an SQL fragment in the statistics section, so the promotion links must be built before
        ' that reassignment.
        If filterSaleModeID = "" Then
            AddInfo = ""
        Else
            AddInfo = "&SaleModeID=" & filterSaleModeID
        End If

        HTML.Append("</tr>")

        totalDiscountOther = 0

        ' Second pass over PaymentResult: renders one row per payment. It also accumulates
        ' otherBahtResultSale (rows with IsSale = 1), totalDiscountOther (the sum of
        ' TotalPayDiscount) and, further down, TotalVAT.
        For iLoop = 0 To PaymentResult.Rows.Count - 1

            ' 1. VALUE
            If PaymentResult.Rows(iLoop)("IsSale") = 1 Then
                otherBahtResultSale = otherBahtResultSale + Format(PaymentResult.Rows(iLoop)("TotalPay"), FormatObject.CurrencyFormat)
                FontClass = "smallText"
            Else
                FontClass = "smallText"
            End If

            totalDiscountOther = totalDiscountOther + Format(PaymentResult.Rows(iLoop)("TotalPayDiscount"), FormatObject.CurrencyFormat)

            ' 2. COL
            If PaymentResult.Columns.Contains("ConvertToPayTypeID") Then
                If PaymentResult.Rows(iLoop)("ConvertToPayTypeID") = 2 Then
                    PayTypeID = PaymentResult.Rows(iLoop)("ConvertToPayTypeID")
                Else
                    PayTypeID = PaymentResult.Rows(iLoop)("PayTypeID")
                End If
            Else
                PayTypeID = PaymentResult.Rows(iLoop)("PayTypeID")
            End If

            HTML.Append("<tr>")
            Select Case PayTypeID
                Case 2
                    ' The credit-card link passes the row's original PayTypeID rather than the
                    ' converted 2, so the target page can tell which source type was converted.
                    ' The single quotes in StartDate and EndDate are escaped with backslashes
                    ' because the URL sits inside a single-quoted JavaScript string.
                    PayTypeName = "<td align=""right"" class=""" & FontClass & """><a class=""" & FontClass & """ href=""JavaScript: newWindow = window.open( '" & "CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&" & "OriginalPayTypeID=" & PaymentResult.Rows(iLoop)("PayTypeID") & "&CCTypeID=-1" & "&ShopID=" + ShopID.ToString _
                                    & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & AddInfo & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(iLoop)("PayTypeName") & "</a></td>"
                ' For types 3 and 5 the link carries PayTypeID as chosen above and does not append
                ' AddInfo, so the sale-mode filter is not forwarded to this page.
                Case 3, 5  'Credit Money
                    PayTypeName = "<td align=""right"" class=""" & FontClass & """><a class=""" & FontClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&" & "PayTypeID=" & CStr(PayTypeID) _
                        & "&ShopID=" + ShopID.ToString _
                                        & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(iLoop)("PayTypeName") & "</a></td>"
                Case 1, 6, 7, 9
                    PayTypeName = "<td align=""right"" class=""" & FontClass & """><a class=""" & FontClass & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(iLoop)("PayTypeID").ToString _
                                        & "&ShopID=" + ShopID.ToString _
                                        & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & AddInfo & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(iLoop)("PayTypeName") & "</a></td>"

                ' Other types get a coupon_voucher link only when PayTypeID is at least 10,
                ' IsOtherReceipt is non-negative and IsSale is 1. VB's And evaluates all three
                ' comparisons, so each column must exist in the row. Any other row shows its name
                ' as plain text.
                Case Else    ' Alter Rec
                    If ((PaymentResult.Rows(iLoop)("PayTypeID") >= 10) And PaymentResult.Rows(iLoop)("IsOtherReceipt") >= 0) And PaymentResult.Rows(iLoop)("IsSale") = 1 Then    'ALTR Rec
                        PayTypeName = "<td align=""right"" class=""" & FontClass & """><a class=""" & FontClass & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(iLoop)("PayTypeID").ToString _
                                            & "&ShopID=" + ShopID.ToString _
                                            & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & AddInfo & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(iLoop)("PayTypeName") & "</a></td>"
                    Else
                        PayTypeName = "<td align=""right"" class=""" & FontClass & """>" & PaymentResult.Rows(iLoop)("PayTypeName") & "</td>"
                    End If

            End Select
            HTML.Append(PayTypeName)

            ' cal vat

            If VATDisplay Then
                ' A row with IsVAT = 1 shows "-" and is left out of TotalVAT. Every other row's
                ' TotalVAT is shown and added, and that sum is later subtracted from grandTotalVAT
                ' in the sale-only and combined rows.
                If PaymentResult.Rows(iLoop)("IsVAT") = 1 Then
                    HTML.Append("<td align=""right"" class=""" & FontClass & """>" & "-" & "</td>")
                Else
                    TotalVAT = TotalVAT + PaymentResult.Rows(iLoop)("TotalVAT")
                    HTML.Append("<td align=""right"" class=""" & FontClass & """>" & CDbl(PaymentResult.Rows(iLoop)("TotalVAT")).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                End If
            End If


            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PaymentResult.Rows(iLoop)("TotalPay")).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")

            ' Share of the overall payment total, for example 250 of 1000 gives 0.25, which
            ' PercentFormat renders as a percentage.
            PercentPayment = (PaymentResult.Rows(iLoop)("TotalPay") / OtherBahtResult)
            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PercentPayment).ToString(FormatObject.PercentFormat, mCIDec) & "</td>")

            ' The net amount is TotalPay minus TotalPayDiscount. Its share is taken against
            ' totalDiscount, which the first pass built as the sum of those same net amounts, so
            ' the net shares also add up to 100 percent.
            If IsDiscount Then

                If PaymentResult.Rows(iLoop)("TotalPayDiscount") > 0 Then

                    HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PaymentResult.Rows(iLoop)("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                Else
                    HTML.Append("<td align=""right"" class=""" & FontClass & """>" & "-" & "</td>")
                End If

                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PaymentResult.Rows(iLoop)("TotalPay") - PaymentResult.Rows(iLoop)("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                PercentDiscount = (PaymentResult.Rows(iLoop)("TotalPay") - PaymentResult.Rows(iLoop)("TotalPayDiscount")) / totalDiscount
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PercentDiscount).ToString(FormatObject.PercentFormat, mCIDec) & "</td>")
            End If

            HTML.Append("</tr>")

        Next iLoop

        ' FOOTER
        FontClass = "smallText"

        HTML.Append("<tr bgColor=""" & GrayBGColor & """>")

        ' Footer of the payment table: its VAT cell is the caller's grandTotalVAT, not the
        ' TotalVAT summed from the rows. Its percentage cells are a fixed 1 (100 percent).
        HTML.Append("<td align=""right"" class=""" + FontClass + """>" + RstLabel.Rows(43).Item(LangField) + "</td>")

        If VATDisplay Then
            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(grandTotalVAT).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
        End If

        HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(OtherBahtResult).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
        HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(1).ToString(FormatObject.PercentFormat, mCIDec) & "</td>")

        If IsDiscount Then
            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(totalDiscountOther).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
            ' The net footer is OtherBahtResult minus totalDiscountOther, which equals the sum of
            ' the per-row net cells.
            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(OtherBahtResult - totalDiscountOther).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(1).ToString(FormatObject.PercentFormat, mCIDec) & "</td>")
        End If
        HTML.Append("</tr>")

        preferences = New BackOfficeClass.Configuration.CPreferences
        propertyTable = preferences.PropertyInfo(1, objCnn)
        ' The two totals are compared in whole hundredths so tiny floating-point differences do
        ' not produce a row. For example, 1000.004 and 1000.00 both round to 100000, giving 0,
        ' while 1050 against 1000 gives 5000 and the row appears.
        AlterRecBaht = Math.Round(OtherBahtResult * 100) - Math.Round(grandTotalAfterVAT * 100)

        ' Both extra rows appear only when the first row of preference property 1 has
        ' SummaryPrepaidInSaleReport equal to 1. The first row shows how far the payment total
        ' exceeds, or falls short of, grandTotalAfterVAT.
        If propertyTable.Rows.Item(0).Item("SummaryPrepaidInSaleReport") = 1 Then
            If Not AlterRecBaht = 0 Then
                HTML.Append("<tr>")
                HTML.Append("<td align=""right"" class=""" + FontClass + """>" + RstLabel.Rows(44).Item(LangField) + "</td>")
                If VATDisplay Then
                    HTML.Append("<td class=""" & FontClass & """ align=""right"">" & "-" & "</td>")
                End If
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(OtherBahtResult - grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & "-" & "</td>")
                HTML.Append("</tr>")
            End If
            ' Shown when some payment rows are not flagged IsSale = 1, so the payment total
            ' differs from the sale-only total. The VAT cell removes the row VAT summed earlier
            ' from grandTotalVAT.
            If Not OtherBahtResult = otherBahtResultSale Then
                HTML.Append("<tr bgColor=""#ebebeb"">")
                HTML.Append("<td align=""right"" class=""" + FontClass + """>" + RstLabel.Rows(76).Item(LangField) + "</td>")
                If VATDisplay Then
                    HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(grandTotalVAT - TotalVAT).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                End If
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(otherBahtResultSale).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & "-" & "</td>")
                HTML.Append("</tr>")
            End If
        End If

        ' Credit Sale Money 
        FontClass = "smallText"
        ' Credit-sale block: one row per PayByCreditMoney entry, then a total row and a combined
        ' total row. Rows with a null TotalPay are skipped in both loops, so they affect neither
        ' the percentages nor the totals.
        TotalBillCreditSale = 0
        TotalPaymentCreditSaleVAT = 0
        If PayByCreditMoney.Rows.Count > 0 Then
            ' The total is gathered in its own loop first because each row's percentage below
            ' divides by it.
            For iLoop = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(iLoop)("TotalPay")) Then
                    TotalBillCreditSale = TotalBillCreditSale + PayByCreditMoney.Rows(iLoop)("TotalPay")
                End If
            Next iLoop

            For iLoop = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(iLoop)("TotalPay")) Then
                    ' The VAT total sums the row's TotalVAT column, while the VAT cell shown for
                    ' the row is recomputed from TotalPay and VAT_Rate, so the two can differ.
                    TotalPaymentCreditSaleVAT = TotalPaymentCreditSaleVAT + PayByCreditMoney.Rows(iLoop)("TotalVAT")
                    HTML.Append("<tr>")
                    If Not IsDBNull(PayByCreditMoney.Rows(iLoop)("PayTypeName")) Then
                        PayNameLang = PayByCreditMoney.Rows(iLoop)("PayTypeName")
                    Else
                        ' A credit-money row with no PayTypeName is labelled with this fixed text
                        ' after the RstLabel prefix.
                        PayNameLang = "Back Office"
                    End If
                    HTML.Append("<td align=""right"" class=""" + FontClass + """><a class=""" + FontClass + """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" + PayByCreditMoney.Rows(iLoop)("PayTypeID").ToString _
                                        + "&StartDate=" + Replace(StartDate, "'", "\'") + "&EndDate=" + Replace(EndDate, "'", "\'") + "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + RstLabel.Rows(83).Item(LangField) + " " + PayNameLang + "</a></td>")

                    If VATDisplay Then
                        ' Extracts VAT from a VAT-inclusive amount: with VAT_Rate 7, a TotalPay of
                        ' 107 gives 107 × 7 / 107 = 7.
                        HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PayByCreditMoney.Rows(iLoop)("TotalPay") * (VAT_Rate / (VAT_Rate + 100))).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                    End If

                    HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PayByCreditMoney.Rows(iLoop)("TotalPay")).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                    PercentPayment = (PayByCreditMoney.Rows(iLoop)("TotalPay") / TotalBillCreditSale)
                    HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(PercentPayment).ToString(FormatObject.PercentFormat, mCIDec) & "</td>")
                    HTML.Append("</tr>")
                End If
            Next iLoop
            ' The credit-sale total row and the combined row appear only when some credit sale was
            ' summed. With a zero total the individual rows, if any, are still shown above.
            If TotalBillCreditSale > 0 Then
                HTML.Append("<tr bgColor=""#eeeeee"">")
                ' PayTypeID=-1 asks the credit-money page for all types; the links in this block
                ' carry no ShopID or sale-mode filter.
                HTML.Append("<td align=""right"" class=""" + FontClass + """><a class=""" + FontClass + """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1" _
                                        + "&StartDate=" + Replace(StartDate, "'", "\'") + "&EndDate=" + Replace(EndDate, "'", "\'") + "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + RstLabel.Rows(84).Item(LangField) + "</a></td>")

                If VATDisplay Then
                    HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(TotalPaymentCreditSaleVAT).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                End If

                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(TotalBillCreditSale).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & "100.00%" & "</td>")
                HTML.Append("</tr>")

                ' total sale optinal receipt sale+credit all

                HTML.Append("<tr bgColor=""#ebebeb"">")
                HTML.Append("<td align=""right"" class=""" + FontClass + """>" + RstLabel.Rows(85).Item(LangField) + "</td>")

                If VATDisplay Then
                    ' Combined VAT is grandTotalVAT plus credit-sale VAT, less the payment-row VAT
                    ' already counted in TotalVAT.
                    HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(grandTotalVAT + TotalPaymentCreditSaleVAT - TotalVAT).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                End If

                ' Combined amount is the payment total plus the credit-sale total.
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & CDbl(OtherBahtResult + TotalBillCreditSale).ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
                HTML.Append("<td class=""" & FontClass & """ align=""right"">" & "-" & "</td>")
                HTML.Append("</tr>")

            End If
        End If

        HTML.Append("</table>")
        HTML.Append("</td>")


        ' เก็บสถิติสรุพของรับ - ชำระ
        Dim bShowSumCash As Boolean

        ' The cash summary is shown only when the caller's DataSet contains a table named
        ' CashInOutRefundCashData; an empty DataSet skips it.
        If dsAdditionalData.Tables.Count = 0 Then
            bShowSumCash = False
        Else
            bShowSumCash = dsAdditionalData.Tables.Contains("CashInOutRefundCashData") '-- ตัวเช็คว่ามีการ ทำ Void QR แต่ยังจ่ายเงินสดคืน
        End If

        If bShowSumCash Then
            Dim TotalCash As Decimal
            Dim TotalCashRefund As Decimal

            ' An empty spacer cell separates the payment table from the cash summary inside the
            ' outer layout row.
            HTML.Append("<td></td>")
            HTML.Append("<td valign=""top"">")
            HTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")

            ' Top Line
            HTML.Append("<tr>")
            ' GetLanguageText takes a label by row index with a default text as the last argument,
            ' used by this section's four labels.
            HTML.Append("<td align=""center"" class=""tdHeader"" colspan=""2"" bgColor=""" & AdminBGColor & """>" & POSBackOfficeReport.BackOfficeReport.GetLanguageText(RstLabel, 158, LangField, "สรุปยอดเงินสด") & "</td>")
            HTML.Append("</tr>")

            TotalCash = 0
            For i As Integer = 0 To PaymentResult.Rows.Count - 1
                ' Cash is taken from rows whose own PayTypeID is 1, regardless of any
                ' ConvertToPayTypeID, and each amount is rounded through the currency format
                ' before it is added.
                If PaymentResult.Rows(i)("PayTypeID") = 1 Then    ' Cash
                    TotalCash = TotalCash + Format(PaymentResult.Rows(i)("TotalPay"), FormatObject.CurrencyFormat)
                End If
            Next i

            ' Cash
            HTML.Append("<tr>")
            HTML.Append("<td class=""" & FontClass & """ align=""left"">" & POSBackOfficeReport.BackOfficeReport.GetLanguageText(RstLabel, 159, LangField, "Cash") & "</td>")
            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & TotalCash.ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
            HTML.Append("</tr>")

            ' Changed
            TotalCashRefund = 0
            ' Sums every RefundCash value in the refund table; rows are added as stored, with no
            ' null check.
            For i As Integer = 0 To dsAdditionalData.Tables("CashInOutRefundCashData").Rows.Count - 1
                TotalCashRefund = TotalCashRefund + dsAdditionalData.Tables("CashInOutRefundCashData").Rows(i)("RefundCash")
            Next i

            HTML.Append("<tr>")
            HTML.Append("<td class=""" & FontClass & """ align=""left"">" & POSBackOfficeReport.BackOfficeReport.GetLanguageText(RstLabel, 160, LangField, "คืนเงินสดจากการ Void QR") & "</td>")
            HTML.Append("<td class=""" & FontClass & """ align=""right"">" & TotalCashRefund.ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
            HTML.Append("</tr>")


            ' Last line
            HTML.Append("<tr>")
            HTML.Append("<td class=""" & FontClass & """ align=""left"" bgColor=""" & GrayBGColor & """>" & POSBackOfficeReport.BackOfficeReport.GetLanguageText(RstLabel, 161, LangField, "ยอดเงินสดตงเหลือ") & "</td>")
            ' The closing balance is the cash total plus the summed refunds, so the sign stored in
            ' RefundCash decides whether refunds raise or lower it.
            TotalCash = TotalCash + TotalCashRefund
            HTML.Append("<td class=""" & FontClass & """ align=""right"" bgColor=""" & GrayBGColor & """>" & TotalCash.ToString(FormatObject.CurrencyFormat, mCIDec) & "</td>")
            HTML.Append("</tr>")

            HTML.Append("</table>")
            HTML.Append("</td>")
        End If


        HTML.Append("</tr></table>")

        ' The caller receives grandTotalAfterVAT plus the credit-sale total, or grandTotalAfterVAT
        ' alone when no credit sale was summed.
        FinalSaleAmount = grandTotalAfterVAT + If(TotalBillCreditSale > 0, TotalBillCreditSale, 0)
        otherBahtResultSale = grandTotalAfterVAT

        If ShowStatistics Then

            Dim mTotalDiscount As Double
            Dim ReceiptType As Integer

            mTotalDiscount = 0

            HTML.Append("<br><table><tr>")

            ' Sale Statistics
            HTML.Append("<td valign=""top"">")
            HTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")

            HTML.Append("<tr>")
            ' The title shows grandTotalRetailPrice, which is the base for every promotion
            ' percentage in this table.
            HTML.Append("<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + RstLabel.Rows(45).Item(LangField) + " (% " + RstLabel.Rows(72).Item(LangField) + " " + CDbl(grandTotalRetailPrice).ToString(FormatObject.CurrencyFormat, mCIDec) + ")</td>")
            HTML.Append("</tr>")

            HTML.Append("<tr>")
            HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" + GrayBGColor + """>" + RstLabel.Rows(46).Item(LangField) + "</td>")
            HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" + GrayBGColor + """>" + RstLabel.Rows(47).Item(LangField) + "</td>")
            HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "%" & "</td>")
            HTML.Append("</tr>")

            ' The link parameter viewreporttype is 2 when ViewOption is 0 and 1 for any other
            ' ViewOption.
            ReceiptType = 1
            If ViewOption = 0 Then
                ReceiptType = 2
            End If

            Dim promotionIndex As Integer
            Dim linkEndDate As String

            ' The link end date is derived only when there are promotion rows. It reads the text
            ' between the first two single quotes of EndDate, splits it on "-" into three parts
            ' used as year, month and day, and steps back one day. Because the queries below use
            ' SaleDate < EndDate, this turns the exclusive end into the last day actually
            ' included.
            If PromotionData.Rows.Count > 0 Then
                linkEndDate = ""
                Dim indexEndDate As Integer
                Dim fString As String
                Dim myDate As Date
                Dim mEndDate() As String
                indexEndDate = InStr(EndDate, "'")
                If indexEndDate > 0 Then
                    fString = Mid(EndDate, indexEndDate + 1)
                    indexEndDate = InStr(fString, "'")
                    If indexEndDate > 0 Then
                        fString = Mid(fString, 1, indexEndDate - 1)
                        mEndDate = Split(fString, "-")
                        If mEndDate.Length = 3 Then
                            ' If the three parts do not form a valid date, the exception is
                            ' swallowed and linkEndDate stays empty, so the next check falls back
                            ' to EndDate unchanged.
                            Try
                                myDate = New Date(mEndDate(0), mEndDate(1), mEndDate(2))
                                myDate = myDate.AddDays(-1)
                                linkEndDate = DateTimeUtil.FormatDate(CStr(myDate.Day), CStr(myDate.Month), CStr(myDate.Year))
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
                If linkEndDate = "" Then linkEndDate = EndDate
            Else
                linkEndDate = EndDate
            End If

            ' One row per promotion: each name links to that promotion's detail page, and its
            ' discount share is computed against grandTotalRetailPrice. The same discount is also
            ' added to mTotalDiscount for the total row.
            For promotionIndex = 0 To PromotionData.Rows.Count - 1

                ' line
                HTML.Append("<tr>")
                ' promotion name.
                HTML.Append("<td align=""left"" class=""smallText"">" & "<a class=""smallText"" href=""JavaScript: newWindow = window.open( " & _
                "'report_promotions.aspx?op=1&viewreporttype=" & ReceiptType.ToString & "&PromotionID=" & PromotionData.Rows(promotionIndex)("PromotionID").ToString _
                & "&ShopID=" + ShopID.ToString _
                & "&fromdate=" & Replace(StartDate, "'", "\'") & "&todate=" & Replace(linkEndDate, "'", "\'") & AddInfo & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' );" + _
                " newWindow.focus()"">" + PromotionData.Rows(promotionIndex)("PromotionName") + "</a></td>")
                ' Value
                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(PromotionData.Rows(promotionIndex)("TotalDiscount")).ToString(FormatObject.CurrencyFormat, mCIDec) & " </td>")
                ' Percent
                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(PromotionData.Rows(promotionIndex)("TotalDiscount") / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, mCIDec) & "</td>")
                ' End Line
                HTML.Append("</tr>")

                mTotalDiscount = mTotalDiscount + PromotionData.Rows(promotionIndex)("TotalDiscount")
            Next promotionIndex

            ' The total row, linking with PromotionID -1, is written only when the promotion
            ' discounts do not sum to zero.
            If mTotalDiscount <> 0 Then
                HTML.Append("<tr>")
                HTML.Append("<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "<a class=""smallText"" href=""JavaScript: newWindow = window.open( " & _
                "'report_promotions.aspx?op=1&viewreporttype=" & ReceiptType.ToString & "&PromotionID=" & "-1" & "&ShopID=" + ShopID.ToString _
                & "&fromdate=" & Replace(StartDate, "'", "\'") & "&todate=" & Replace(linkEndDate, "'", "\'") & AddInfo & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' );" + _
                " newWindow.focus()"">" + RstLabel.Rows(82).Item(LangField) + "</a></td>")
                HTML.Append("<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & CDbl(mTotalDiscount).ToString(FormatObject.CurrencyFormat, mCIDec) & " </td>")
                HTML.Append("<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & CDbl(mTotalDiscount / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, mCIDec) & "</td>")
                HTML.Append("</tr>")
            End If

            HTML.Append("</table>") ' Promotion Table
            HTML.Append("</td>")


            ' Transaction Statistics

            Dim RcpBy As String
            Dim Cols1 As Double
            Dim Cols2 As Double
            RcpBy = ""
            ' RcpBy adds the date range only when both dates are non-empty. The dates are inserted
            ' as they stand, so they must already be SQL literals. ShopID "0" means no shop
            ' filter.
            If StartDate <> "" And EndDate <> "" Then
                RcpBy = RcpBy & " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") "
            End If
            If ShopID <> "0" Then
                RcpBy = RcpBy & " AND ShopID IN (" & ShopID & ") "
            End If

            ' Cols1 and Cols2 default to 1 and are replaced by the queried bill and customer
            ' counts when those are present.
            Cols1 = 1
            Cols2 = 1

            Dim ReceiptStatus1 As String
            Dim ReceiptStatus2 As String
            ' receiptSaleNonSaleType picks the transaction status sets. ReceiptStatus1 filters the
            ' bill, customer and quantity queries, and ReceiptStatus2 filters the void query. Type
            ' 3 takes the union of the type 2 IDs and the default IDs.
            Select Case receiptSaleNonSaleType
                Case 2
                    ReceiptStatus1 = " AND TransactionStatusID = 11"
                    ReceiptStatus2 = " AND TransactionStatusID IN (12,13) "
                Case 3
                    ReceiptStatus1 = " AND TransactionStatusID IN (2,11) "
                    ReceiptStatus2 = " AND TransactionStatusID IN (5,8,12,13) "
                Case Else
                    ReceiptStatus1 = " AND TransactionStatusID = 2 "
                    ReceiptStatus2 = " AND TransactionStatusID IN (5,8) "
            End Select

            Dim TableName As String
            ' With a sale-mode filter the statistics read a different summary table, and AddInfo
            ' becomes an SQL condition on SaleMode.
            If filterSaleModeID = "" Then
                TableName = "Summary_TranReport"
                AddInfo = " "
            Else
                TableName = "Summary_TranSaleModeReport"
                AddInfo = " AND SaleMode IN (" & filterSaleModeID & ") "
            End If

            ' Aggregate query, so it returns one row; SUM over no matching rows yields NULL, which
            ' the IsDBNull checks below treat as no data.
            StrSQL = "select SUM(TotalBill) AS TotalBill, SUM(TotalCustomer) AS TotalCustomer from " & _
              TableName & " where 0=0 " & RcpBy & AddInfo & ReceiptStatus1

            Dim rstStatic1 As DataTable = objDB.List(StrSQL, objCnn)

            StrSQL = "select count(*) AS MinusBill, SUM(NoCustomer) AS MinusCustomer from OrderTransaction a left outer join orderdetail b on a.transactionid=b.transactionid and a.computerid=b.computerid  " & _
             "where b.transactionid is null AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ReceiptID>0 AND  ShopID IN (" & ShopID & ") " & ReceiptStatus1 & AddInfo

            ' Void statistics use the ReceiptStatus2 set; TotalVoid adds price, service charge,
            ' other income, their VAT and excluded VAT.
            StrSQL = "select SUM(TotalBill) AS VoidBill, SUM(SalePrice+ServiceCharge+ServiceChargeVAT+OtherIncome+OtherIncomeVAT+TransactionExcludeVAT) As TotalVoid from " & _
            TableName & " where 0=0 " & RcpBy & AddInfo & ReceiptStatus2

            Dim RstStatic4 As DataTable = objDB.List(StrSQL, objCnn)


            StrSQL = "select SUM(a.ReceiptTotalAmount) AS TotalQty from " & _
             TableName & " a where 0=0 " & RcpBy & AddInfo & ReceiptStatus1

            Dim rstStatic5 As DataTable = objDB.List(StrSQL, objCnn)



            ' The customer and bill table is rendered only when both sums are present, and Cols1
            ' and Cols2 then take the queried counts.
            If Not IsDBNull(rstStatic1.Rows(0)("TotalBill")) And Not IsDBNull(rstStatic1.Rows(0)("TotalCustomer")) Then

                Cols1 = rstStatic1.Rows(0)("TotalBill")
                Cols2 = rstStatic1.Rows(0)("TotalCustomer")

                HTML.Append("<td valign=""top"">")
                HTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")

                HTML.Append("<tr>")
                HTML.Append("<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + RstLabel.Rows(48).Item(LangField) + "</td>")
                HTML.Append("</tr>")

                HTML.Append("<tr>")
                HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "" & "</td>")
                HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "#" & "</td>")
                HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" + GrayBGColor + """>" + RstLabel.Rows(50).Item(LangField) + "</td>")
                HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" + GrayBGColor + """>" + RstLabel.Rows(51).Item(LangField) + "</td>")
                HTML.Append("</tr>")

                If Not IsDBNull(rstStatic1.Rows(0)("TotalCustomer")) Then

                    HTML.Append("<tr>")
                    HTML.Append("<td align=""left"" class=""smallText"">" + RstLabel.Rows(54).Item(LangField) + "</td>")
                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(Cols2).ToString(FormatObject.QtyFormat, mCIDec) & " </td>")
                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(grandTotalSaleAvg).ToString(FormatObject.CurrencyFormat, mCIDec) & " </td>")
                    ' Average per customer is grandTotalSaleAvg divided by the customer count, for
                    ' example 12000 over 40 customers gives 300.
                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(grandTotalSaleAvg / Cols2).ToString(FormatObject.NumericFormat, mCIDec) & "</td>")
                    HTML.Append("</tr>")
                End If
                If Not IsDBNull(rstStatic1.Rows(0)("TotalBill")) Then
                    HTML.Append("<tr>")
                    HTML.Append("<td align=""left"" class=""smallText"">" + RstLabel.Rows(55).Item(LangField) + "</td>")
                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(Cols1).ToString(FormatObject.QtyFormat, mCIDec) & " </td>")
                    Dim AvgSell As Double

                    AvgSell = (grandTotalSaleAvg)

                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(AvgSell).ToString(FormatObject.CurrencyFormat, mCIDec) & " </td>")
                    ' Average per bill divides the same sale amount by the bill count, for example
                    ' 12000 over 30 bills gives 400.
                    AvgSell = AvgSell / Cols1
                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(AvgSell).ToString(FormatObject.NumericFormat, mCIDec) & "</td>")
                    HTML.Append("</tr>")
                End If
                ' The lookup uses "totalQty" while the query alias is TotalQty; DataTable column
                ' names match case-insensitively, so both refer to the same column.
                If Not IsDBNull(rstStatic5.Rows(0)("totalQty")) Then
                    HTML.Append("<tr>")
                    HTML.Append("<td align=""left"" class=""smallText"">" + RstLabel.Rows(56).Item(LangField) + "</td>")
                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(Cols1).ToString(FormatObject.QtyFormat, mCIDec) & " </td>")

                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(rstStatic5.Rows(0)("totalQty")).ToString(FormatObject.QtyFormat, mCIDec) & " </td>")

                    Dim AvgSell As Double

                    ' Quantity per bill is the summed ReceiptTotalAmount divided by the bill
                    ' count, for example 90 over 30 bills gives 3.
                    AvgSell = (rstStatic5.Rows(0)("totalQty")) / Cols1

                    HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(AvgSell).ToString(FormatObject.NumericFormat, mCIDec) & "</td>")
                    HTML.Append("</tr>")
                End If
                HTML.Append("</table>") ' Customer Table
                HTML.Append("</td>")
            End If

            ' The transaction table is always written when statistics are shown, even if the
            ' customer table above was skipped.
            HTML.Append("<td valign=""top"">")
            HTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
            HTML.Append("<tr>")
            HTML.Append("<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + RstLabel.Rows(49).Item(LangField) + "</td>")
            HTML.Append("</tr>")

            HTML.Append("<tr>")
            HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "" & "</td>")
            HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "#" & "</td>")
            HTML.Append("<td align=""center"" class=""smallText"" bgColor=""" + GrayBGColor + """>" + RstLabel.Rows(52).Item(LangField) + "</td>")
            HTML.Append("</tr>")

            If Not IsDBNull(rstStatic1.Rows(0)("TotalBill")) Then
                HTML.Append("<tr>")
                HTML.Append("<td align=""left"" class=""smallText"">" + RstLabel.Rows(57).Item(LangField) + "</td>")
                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(Cols1).ToString(FormatObject.QtyFormat, mCIDec) & " </td>")
                ' The completed-bill amount shown is the caller's grandTotalAfterVAT, paired with
                ' the queried bill count.
                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, mCIDec) & " </td>")
                HTML.Append("</tr>")
            End If

            If Not IsDBNull(RstStatic4.Rows(0)("VoidBill")) Then
                HTML.Append("<tr>")
                HTML.Append("<td align=""left"" class=""smallText"">" + RstLabel.Rows(58).Item(LangField) + "</td>")
                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(RstStatic4.Rows(0)("VoidBill")).ToString(FormatObject.QtyFormat, mCIDec) & " </td>")
                ' grandTotalVoid is replaced by the queried void amount. It is a ByVal parameter,
                ' so the caller's value is unchanged, but the total row below uses this queried
                ' value.
                grandTotalVoid = RstStatic4.Rows(0)("TotalVoid")
                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(grandTotalVoid).ToString(FormatObject.CurrencyFormat, mCIDec) & " </td>")
                HTML.Append("</tr>")
            End If

            ' The grand total row appears only when both the bill and void counts are present; it
            ' adds the counts and adds grandTotalAfterVAT to the queried void amount.
            If Not IsDBNull(rstStatic1.Rows(0)("TotalBill")) And Not IsDBNull(RstStatic4.Rows(0)("VoidBill")) Then

                HTML.Append("<tr>")

                HTML.Append("<td align=""left"" class=""smallText"">" + RstLabel.Rows(59).Item(LangField) + "</td>")

                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(Cols1 + RstStatic4.Rows(0)("VoidBill")).ToString(FormatObject.QtyFormat, mCIDec) & " </td>")

                HTML.Append("<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT + grandTotalVoid).ToString(FormatObject.CurrencyFormat, mCIDec) & " </td>")

                HTML.Append("</tr>")

            End If

            HTML.Append("</table></td>")

            HTML.Append("</tr></table>")

        End If

        ' The fragment is returned as one string; FinalSaleAmount has already been set through the
        ' ByRef parameter.
        Return HTML.ToString
    End Function


End Class
