Imports System.Data
Imports MySql.Data.MySqlClient
Imports pRoMiSe.Web.Util
Imports POSMySQL.POSControl
Imports BackOfficeClass.Configuration.CostingAndPromotion
Imports Newtonsoft.Json

Partial Public Class GenReports

#Region "SaleReportSummaryNew"
    ''' <summary>
    ''' Builds one HTML fragment for the summary part of the sale report and returns it. It reads
    ''' the company VAT rate, a preference row and, when ShowStatistics is set, bill and customer
    ''' counts from objCnn. It lays out a payment-type table from PaymentResult, then optional
    ''' prepaid and sale-only rows, then a credit-money block from PayByCreditMoney, then
    ''' side-by-side discount, average and bill tables. The only other output is FinalSaleAmount,
    ''' passed ByRef, which receives grandTotalAfterVAT plus the credit-money total.
    ''' </summary>
    Function SaleReportSummaryNew(ByVal grandTotalSaleAvg As Double, ByVal grandTotalRetailPrice As Double, ByRef FinalSaleAmount As Double _
                               , ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String _
                               , ByVal grandTotalVAT As Double, ByVal grandTotalAfterVAT As Double, ByVal grandTotalVoid As Double, ByVal PaymentResult As DataTable _
                               , ByVal PayByCreditMoney As DataTable, ByVal DiscountArray() As Double, ByVal ShowStatistics As Boolean, ByVal VATDisplay As Boolean _
                               , ByVal LangID As Integer, ByVal LangPath As String, ByVal timeString As String, objCnn As MySqlConnection) As String

        Dim formatTable As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every number written into the HTML is formatted with one of FormatObject's format
        ' strings under this culture, so separators and symbols follow FormatObject.CultureString
        ' rather than the server's culture.
        Dim myCultureInfo As New Globalization.CultureInfo(FormatObject.CultureString)

        Dim TotalRowSpan As String
        Dim IsDiscountExist As Boolean
        Dim i As Integer
        Dim arLanguage As DataTable
        Dim strLangCode As String
        Dim [Class] As String
        Dim totalPayDiscount, totalPayAfterDiscount As Double
        Dim creditTotal As Double = 0
        Dim tmp_grandTotalFood As Double = 0
        Dim finalSummaryText As String = ""
        Dim totalSaleVAT As Double = 0
        ' Labels are looked up by row index in this table, in the column named by strLangCode. The
        ' row numbers used below must therefore exist in the table for every language column.
        arLanguage = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)
        ' Selects the language column, so LangID 2 reads column "lang2" of each label row.
        strLangCode = "lang" + LangID.ToString

        ' The shop's VAT percentage is used only to split VAT out of the credit-money amounts
        ' further down.
        Dim arVAT As DataTable = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" + ShopID.ToString, objCnn)
        Dim dbVAT As Double = 0

        ' With no CompanyProfile row, or a null CompanyVAT, dbVAT stays 0, and the VAT shown for
        ' credit-money rows becomes 0.
        If arVAT.Rows.Count > 0 Then
            If Not IsDBNull(arVAT.Rows(0).Item("CompanyVAT")) Then
                dbVAT = CDbl(arVAT.Rows(0).Item("CompanyVAT"))
            Else
                dbVAT = 0
            End If
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Part 3. Display information
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        IsDiscountExist = False
        ' This first pass must finish before any row is rendered. The percentage cells divide by
        ' creditTotal and totalPayAfterDiscount. IsDiscountExist decides whether the header and
        ' every row get the three discount columns.
        totalPayAfterDiscount = 0
        For i = 0 To PaymentResult.Rows.Count - 1
            creditTotal += PaymentResult.Rows(i).Item("TotalPay")
            ' Keeps the net total after discount across all payment rows, which is the denominator
            ' for the after-discount percentage column.
            totalPayAfterDiscount += PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount")
            ' One row with a positive discount is enough to switch on the discount columns for the
            ' whole table, including rows with no discount.
            If PaymentResult.Rows(i).Item("TotalPayDiscount") > 0 Then
                IsDiscountExist = True
            End If
        Next
        ' TotalRowSpan is the colspan of the title cell. It is 3 for name, amount and percent, or
        ' 6 when the discount columns are added. When VATDisplay is on it is 4, whether or not
        ' discount columns are added.
        If VATDisplay = False Then
            If IsDiscountExist = True Then
                TotalRowSpan = "6"
            Else
                TotalRowSpan = "3"
            End If
        Else
            TotalRowSpan = "4"
        End If
        finalSummaryText += "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        finalSummaryText += "<tr bgColor=""" & AdminBGColor & """>"
        ' Title row spanning the table, followed by a header row whose cells follow the same VAT
        ' and discount switches as the data rows.
        finalSummaryText += "<td colspan=""" & TotalRowSpan.ToString & """ align=""center"" class=""tdHeader"">" + arLanguage.Rows(41)(strLangCode) + "</td>"
        finalSummaryText += "</tr>"
        finalSummaryText += "<tr bgColor=""" & AdminBGColor & """>"
        finalSummaryText += "<td align=""center"" class=""tdHeader"">" + arLanguage.Rows(42)(strLangCode) + "</td>"
        If VATDisplay = True Then
            finalSummaryText += "<td align=""center"" class=""tdHeader"">" + arLanguage.Rows(73)(strLangCode) + "</td>"
        End If
        finalSummaryText += "<td align=""center"" class=""tdHeader"">" + arLanguage.Rows(52)(strLangCode) + "</td>"
        finalSummaryText += "<td align=""center"" class=""tdHeader"">%</td>"
        If IsDiscountExist = True Then
            finalSummaryText += "<td align=""center"" class=""tdHeader"">" + arLanguage.Rows(74)(strLangCode) + "</td>"
            finalSummaryText += "<td align=""center"" class=""tdHeader"">" + arLanguage.Rows(75)(strLangCode) + "</td>"
            finalSummaryText += "<td align=""center"" class=""tdHeader"">%</td>"
        End If
        finalSummaryText += "</tr>"
        ' Reset here because this second pass sums discounts again, for the footer row.
        totalPayDiscount = 0
        For i = 0 To PaymentResult.Rows.Count - 1
            ' Only rows flagged IsSale = 1 count toward tmp_grandTotalFood. That sum is compared
            ' with creditTotal after the loop to decide whether a sale-only row is shown. Both
            ' branches set the same CSS class.
            If PaymentResult.Rows(i).Item("IsSale") = 1 Then
                tmp_grandTotalFood += PaymentResult.Rows(i).Item("TotalPay")
                [Class] = "smallText"
            Else
                [Class] = "smallText"
            End If
            ' Summed for every row regardless of IsSale, so the footer discount total matches the
            ' per-row discount cells.
            totalPayDiscount += PaymentResult.Rows(i).Item("TotalPayDiscount")
            finalSummaryText += "<tr>"
            ' And binds tighter than Or in Visual Basic. A PayTypeID of 7 therefore always gets
            ' the coupon/voucher link. IDs of 10 and above get it only when IsOtherReceipt is 0
            ' and IsSale is 1.
            If PaymentResult.Rows(i).Item("PayTypeID") = 7 Or PaymentResult.Rows(i).Item("PayTypeID") >= 10 And PaymentResult.Rows(i).Item("IsOtherReceipt") = 0 And PaymentResult.Rows(i).Item("IsSale") = 1 Then
                ' The dates sit inside a single-quoted JavaScript string in the href, so each
                ' single quote in them is escaped as \' before being embedded. The popup opens
                ' coupon_voucher.aspx for this PayTypeID and shop.
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """><a class=""" & [Class] & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(i).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + PaymentResult.Rows(i).Item("PayTypeName") + "</a></td>"
            ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 2 Then
                ' Rows with PayTypeID 2 link to the credit card sale report for all card types
                ' (CCTypeID=-1) over the same shop and dates.
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """><a class=""" & [Class] & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + PaymentResult.Rows(i).Item("PayTypeName") + "</a></td>"
            ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 5 Then
                ' PayTypeIDs 5, 3 and 9 open the same credit money report with ViewOption=1. They
                ' differ only in the PayTypeID passed in the query string.
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """><a class=""" & [Class] & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + PaymentResult.Rows(i).Item("PayTypeName") + "</a></td>"
            ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 3 Then
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """><a class=""" & [Class] & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + PaymentResult.Rows(i).Item("PayTypeName") + "</a></td>"
            ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 9 Then
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """><a class=""" & [Class] & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + PaymentResult.Rows(i).Item("PayTypeName") + "</a></td>"
            Else
                ' Any other pay type is shown as plain text with no popup link.
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """>" + PaymentResult.Rows(i).Item("PayTypeName") + "</td>"
            End If

            If VATDisplay = True Then

                ' Rows flagged IsVAT = 1 show a dash and add nothing to totalSaleVAT. For other
                ' rows the VAT is printed and accumulated, and that total is later subtracted from
                ' grandTotalVAT.
                If PaymentResult.Rows(i).Item("IsVAT") = 1 Then
                    finalSummaryText += "<td align=""right"" class=""" + [Class] + """>-</td>"
                Else
                    totalSaleVAT = totalSaleVAT + PaymentResult.Rows(i).Item("TotalVAT")
                    finalSummaryText += "<td align=""right"" class=""" + [Class] + """>" + CDbl(PaymentResult.Rows(i).Item("TotalVAT")).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                End If
            End If

            finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(PaymentResult.Rows(i).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
            ' Share of this payment in the total of all payments. For example, rows of 300 and 700
            ' give creditTotal 1000, so the rows read 30% and 70% under PercentFormat.
            finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((PaymentResult.Rows(i).Item("TotalPay") / creditTotal)).ToString(FormatObject.PercentFormat, myCultureInfo) + "</td>"
            If IsDiscountExist = True Then
                If PaymentResult.Rows(i).Item("TotalPayDiscount") > 0 Then
                    finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(PaymentResult.Rows(i).Item("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                Else
                    finalSummaryText += "<td align=""right"" class=""" + [Class] + """>-</td>"
                End If
                ' Net amount for the row: TotalPay 500 with a 50 discount shows 450.
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount"))).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                ' Net share is taken over totalPayAfterDiscount. If the net total is 900, the row
                ' above shows 450 / 900 = 50%.
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(((PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount")) / totalPayAfterDiscount)).ToString(FormatObject.PercentFormat, myCultureInfo) + "</td>"
            End If
            finalSummaryText += "</tr>"
        Next
        [Class] = "smallText"
        ' The footer row uses the caller's grandTotalVAT rather than totalSaleVAT. Its percentage
        ' cells are the constant 1 formatted as a percent.
        finalSummaryText += "<tr bgColor=""" & GrayBGColor & """>"
        finalSummaryText += "<td align=""right"" class=""" + [Class] + """>" + arLanguage.Rows(43)(strLangCode) + "</td>"

        If VATDisplay = True Then
            finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(grandTotalVAT).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
        End If
        finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(creditTotal).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
        finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((1)).ToString(FormatObject.PercentFormat, myCultureInfo) + "</td>"
        If IsDiscountExist = True Then
            finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((totalPayDiscount)).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
            ' Footer net amount is recomputed as creditTotal minus the summed discounts, which
            ' equals totalPayAfterDiscount from the first pass.
            finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((creditTotal - totalPayDiscount)).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
            finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((1)).ToString(FormatObject.PercentFormat, myCultureInfo) + "</td>"
        End If
        finalSummaryText += "</tr>"
        '' ' Add more line for Prepaid report
        Dim dbConfigPref As New BackOfficeClass.Configuration.CPreferences

        ' Preference row whose SummaryPrepaidInSaleReport flag controls the extra prepaid and
        ' sale-only rows. Rows(0) is read directly, so PropertyInfo must return at least one row.
        Dim pref As DataTable = dbConfigPref.PropertyInfo(1, objCnn)


        ' The difference is taken in whole hundredths so that tiny floating-point remainders do
        ' not produce a prepaid row. For example, 1050.004 and 1050.001 both round to 105000,
        ' giving 0. A gap of 12.50 gives 1250.
        Dim prepaidAmt As Double = (Math.Round(creditTotal * 100) - Math.Round(grandTotalAfterVAT * 100))
        ' Both extra rows below appear only when this preference equals 1.
        If pref.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then
            If prepaidAmt <> 0 Then

                ' The prepaid row has a label, an optional VAT dash, the amount and a percent
                ' dash. It shows the unrounded difference between payments received and
                ' grandTotalAfterVAT.
                finalSummaryText += "<tr>"
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """>" + arLanguage.Rows(44)(strLangCode) + "</td>"
                If VATDisplay = True Then
                    finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" & "-" & "</td>"
                End If
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((creditTotal - grandTotalAfterVAT)).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" & "-" & "</td>"
                finalSummaryText += "</tr>"
            End If
            ' Shown only when some payments are not flagged IsSale. It gives the sale-only payment
            ' total, with VAT equal to the reported VAT minus the VAT of the non-IsVAT rows summed
            ' above.
            If creditTotal <> tmp_grandTotalFood Then
                finalSummaryText += "<tr bgColor=""#ebebeb"">"
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """>" + arLanguage.Rows(76)(strLangCode) + "</td>"

                If VATDisplay = True Then
                    finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(grandTotalVAT - totalSaleVAT).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                End If
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(tmp_grandTotalFood).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" & "-" & "</td>"
                finalSummaryText += "</tr>"

            End If
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Get the total sale amount
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        [Class] = "smallText"
        Dim totalSale As Double = 0

        Dim totalSaleAmount As Double = 0
        ' The credit-money block is skipped entirely when PayByCreditMoney is empty. totalSale
        ' then stays 0, which also keeps it out of FinalSaleAmount.
        If PayByCreditMoney.Rows.Count > 0 Then

            ' The total has to be known before rendering, because each row's percentage at the
            ' cell below divides by it. Rows with a null TotalPay are left out of both loops.
            For i = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(i).Item("TotalPay")) Then
                    totalSale += PayByCreditMoney.Rows(i).Item("TotalPay")
                End If
            Next

            For i = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(i).Item("TotalPay")) Then
                    ' The VAT total for the credit-money block comes from the TotalVAT column. The
                    ' per-row VAT cells are computed instead from the shop's VAT rate.
                    totalSaleAmount += PayByCreditMoney.Rows(i).Item("TotalVAT")
                    finalSummaryText += "<tr>"
                    Dim arPayTypeName As String
                    If Not IsDBNull(PayByCreditMoney.Rows(i).Item("PayTypeName")) Then
                        arPayTypeName = PayByCreditMoney.Rows(i).Item("PayTypeName")
                    Else
                        ' A credit-money row with no pay type name is labelled "Back Office".
                        arPayTypeName = "Back Office"
                    End If
                    ' Each row links to the credit money report with ViewOption=0 for its own
                    ' PayTypeID, using the same escaped date parameters as the payment rows.
                    finalSummaryText += "<td align=""right"" class=""" + [Class] + """><a class=""" & [Class] & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & PayByCreditMoney.Rows(i).Item("PayTypeID").ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & arLanguage.Rows(83)(strLangCode) & " " & arPayTypeName & "</a></td>"
                    If VATDisplay = True Then
                        ' Extracts the VAT included in a VAT-inclusive amount. With dbVAT 7 and
                        ' TotalPay 107, the cell shows 107 × 7 / 107 = 7.
                        finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(PayByCreditMoney.Rows(i).Item("TotalPay") * (dbVAT / (dbVAT + 100))).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                    End If
                    finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(PayByCreditMoney.Rows(i).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"

                    ' Share within the credit-money block only. Amounts of 200 and 300 give
                    ' totalSale 500, so the rows show 40% and 60%.
                    finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl((PayByCreditMoney.Rows(i).Item("TotalPay") / totalSale)).ToString(FormatObject.PercentFormat, myCultureInfo) + "</td>"

                    finalSummaryText += "</tr>"
                End If
            Next

            '' Totals Credit Money
            If totalSale > 0 Then

                ' The totals row links to the same report for every pay type (PayTypeID=-1). Its
                ' percentage is the fixed text "100.00%" rather than a PercentFormat value.
                finalSummaryText += "<tr bgColor=""#eeeeee"">"
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """><a class=""" & [Class] & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & arLanguage.Rows(84)(strLangCode) & "</a></td>"
                If VATDisplay = True Then
                    finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(totalSaleAmount).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                End If
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(totalSale).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" & "100.00%" & "</td>"

                finalSummaryText += "</tr>"
                finalSummaryText += "<tr bgColor=""#ebebeb"">"
                ' Grand row combining both blocks. The amount is payment total plus credit-money
                ' total. The VAT is grandTotalVAT plus the credit-money VAT minus the VAT already
                ' counted in the payment rows.
                finalSummaryText += "<td align=""right"" class=""" + [Class] + """>" & arLanguage.Rows(85)(strLangCode) & "</td>"

                If VATDisplay = True Then
                    finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(grandTotalVAT + totalSaleAmount - totalSaleVAT).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                End If
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" + CDbl(creditTotal + totalSale).ToString(FormatObject.CurrencyFormat, myCultureInfo) + "</td>"
                finalSummaryText += "<td class=""" + [Class] + """ align=""right"">" & "-" & "</td>"
                finalSummaryText += "</tr>"

            End If


        End If
        finalSummaryText += "</table>"
        ' Credit money is added only when its total is positive, so a zero or negative total
        ' leaves the returned amount equal to grandTotalAfterVAT.
        FinalSaleAmount = grandTotalAfterVAT + If(totalSale > 0, totalSale, 0)
        tmp_grandTotalFood = grandTotalAfterVAT
        If ShowStatistics = True Then
            ' Outer layout table with one row. The discount, average and bill tables below are
            ' each placed in their own cell, so they sit side by side. This row and table are
            ' closed together just before the statistics block ends.
            finalSummaryText += "<br><table><tr>"
            ' DiscountArray(0) acts as the overall discount total. When it is zero the whole
            ' discount table is omitted. Otherwise elements 1 to 6 are read, so the array needs at
            ' least seven entries.
            If DiscountArray(0) <> 0 Then
                finalSummaryText += "<td valign=""top"">"
                finalSummaryText += "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                finalSummaryText += "<tr>"
                ' The header shows the grandTotalRetailPrice that every percentage in this table
                ' is measured against.
                finalSummaryText += "<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" + arLanguage.Rows(45)(strLangCode) + " (% " + arLanguage.Rows(72)(strLangCode) + " " & CDbl(grandTotalRetailPrice).ToString(FormatObject.CurrencyFormat, myCultureInfo) & ")</td>"
                finalSummaryText += "</tr>"
                finalSummaryText += "<tr>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" + arLanguage.Rows(46)(strLangCode) + "</td>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" + arLanguage.Rows(47)(strLangCode) + "</td>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>%</td>"
                finalSummaryText += "</tr>"

                ' Each discount kind gets a row only when non-zero. Its percentage is taken over
                ' grandTotalRetailPrice, so a 50 discount on a retail total of 1000 shows 5%.
                If DiscountArray(1) <> 0 Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(77)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(1)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((DiscountArray(1) / grandTotalRetailPrice)).ToString(FormatObject.PercentFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If

                If DiscountArray(2) <> 0 Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(78)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(2)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((DiscountArray(2) / grandTotalRetailPrice)).ToString(FormatObject.PercentFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If

                If DiscountArray(3) <> 0 Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(79)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(3)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((DiscountArray(3) / grandTotalRetailPrice)).ToString(FormatObject.PercentFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If

                If DiscountArray(4) <> 0 Then
                    finalSummaryText += "<tr>"
                    ' Discount kinds 4 and 5 link to coupon_voucher.aspx, with ViewOption set to
                    ' the array index, for this shop and period.
                    finalSummaryText += "<td align=""left"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=4&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + arLanguage.Rows(80)(strLangCode) + "</a></td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(4)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((DiscountArray(4) / grandTotalRetailPrice)).ToString(FormatObject.PercentFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If

                If DiscountArray(5) <> 0 Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=5&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + arLanguage.Rows(81)(strLangCode) + "</a></td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(5)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((DiscountArray(5) / grandTotalRetailPrice)).ToString(FormatObject.PercentFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If

                If DiscountArray(6) <> 0 Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(86)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(6)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((DiscountArray(6) / grandTotalRetailPrice)).ToString(FormatObject.PercentFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If

                ' The closing total row repeats DiscountArray(0). It links to the
                ' promotion-by-product report, passing through the caller's ViewOption.
                If DiscountArray(0) <> 0 Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_promotion_byproduct.aspx?ViewOption=" & ViewOption.ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + arLanguage.Rows(82)(strLangCode) + "</a></td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & CDbl(DiscountArray(0)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & CDbl((DiscountArray(0) / grandTotalRetailPrice)).ToString(FormatObject.PercentFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If


                finalSummaryText += "</table>"
                finalSummaryText += "</td>"
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Get the total number of customer count
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim strFilter As String = ""
            ' strFilter narrows every statistics query to the shop (when ShopID > 0) and to the
            ' sale period. The dates are inserted verbatim with no quoting, so callers must pass
            ' them as complete SQL expressions. timeString is likewise appended as raw SQL.
            If ShopID > 0 Then
                strFilter &= " AND a.ShopID IN (" & ShopID.ToString & ")"
            End If
            If StartDate <> "" And EndDate <> "" Then
                strFilter &= " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
            End If
            ' Completed receipts (TransactionStatusID 2) of document types 4 and 8, counted with
            ' their total customers. These two figures are the starting divisors for the averages.
            Dim arBillList As DataTable = objDB.List("select count(*) AS TotalBill, SUM(NoCustomer) AS TotalCustomer from OrderTransaction a where TransactionStatusID=2 AND DocType IN (4,8) AND ReceiptID>0" & strFilter & timeString, objCnn)
            ' The left join keeps only completed receipts that have no OrderDetail rows. Their
            ' bill and customer counts are subtracted from the totals above.
            Dim arMinusBillList As DataTable = objDB.List("select count(*) AS MinusBill, SUM(NoCustomer) AS MinusCustomer from OrderTransaction a left outer join orderdetail b on a.transactionid=b.transactionid and a.computerid=b.computerid where b.transactionid is null AND TransactionStatusID=2 AND  DocType IN (4,8) AND ReceiptID>0" & strFilter & timeString, objCnn)
            ' Receipts whose status is anything but 2 are counted as voided bills for the bill
            ' summary table.
            Dim arVoidBillList As DataTable = objDB.List("select count(*) AS VoidBill from OrderTransaction a where TransactionStatusID<>2 AND ReceiptID>0 AND DocType IN (4,8)" & strFilter & timeString, objCnn)
            ' Sums item amounts over completed receipts, leaving out detail lines whose
            ' OrderStatusID is 3. The result is used as items per bill.
            Dim arCustomerQtyTotalNew As DataTable = objDB.List("select SUM(b.Amount) AS TotalQty from OrderTransaction a, OrderDetail b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND  TransactionStatusID=2 AND DocType IN (4,8) AND ReceiptID>0 AND b.OrderStatusID<>3" & strFilter & timeString, objCnn)
            ' Both divisors start at 1 and are only replaced when the bill query returns non-null
            ' totals.
            Dim divisorBill As Double = 1
            Dim divisorCustomer As Double = 1


            ' SUM(NoCustomer) is null when no receipt matches, so the whole average table is
            ' skipped in that case. The divisors are net of bills with no detail lines. For
            ' example, 120 bills with 5 empty ones give 115.
            If Not IsDBNull(arBillList.Rows(0).Item("TotalBill")) And Not IsDBNull(arBillList.Rows(0).Item("TotalCustomer")) Then
                divisorBill = arBillList.Rows(0).Item("TotalBill")
                divisorCustomer = arBillList.Rows(0).Item("TotalCustomer")
                If Not IsDBNull(arMinusBillList.Rows(0).Item("MinusBill")) Then
                    divisorBill -= arMinusBillList.Rows(0).Item("MinusBill")
                End If
                If Not IsDBNull(arMinusBillList.Rows(0).Item("MinusCustomer")) Then
                    divisorCustomer -= arMinusBillList.Rows(0).Item("MinusCustomer")
                End If
                finalSummaryText += "<td valign=""top"">"
                finalSummaryText += "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                finalSummaryText += "<tr>"
                finalSummaryText += "<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" + arLanguage.Rows(48)(strLangCode) + "</td>"
                finalSummaryText += "</tr>"
                finalSummaryText += "<tr>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>#</td>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" + arLanguage.Rows(50)(strLangCode) + "</td>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" + arLanguage.Rows(51)(strLangCode) + "</td>"
                finalSummaryText += "</tr>"
                If Not IsDBNull(arBillList.Rows(0).Item("TotalCustomer")) Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(54)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(divisorCustomer).ToString(FormatObject.QtyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((grandTotalSaleAvg)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    ' Average sale per customer is grandTotalSaleAvg over the net customer count.
                    ' For example, 11500 over 230 customers gives 50.
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((grandTotalSaleAvg / divisorCustomer)).ToString(FormatObject.NumericFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If
                If Not IsDBNull(arBillList.Rows(0).Item("TotalBill")) Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(55)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(divisorBill).ToString(FormatObject.QtyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((grandTotalSaleAvg)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    ' Average per bill uses the same sale total over the net bill count.
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((grandTotalSaleAvg / divisorBill)).ToString(FormatObject.NumericFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If


                ' Items per bill is the summed item quantity divided by the net bill count. With
                ' 345 items over 115 bills the row shows 3.
                If Not IsDBNull(arCustomerQtyTotalNew.Rows(0).Item("totalQty")) Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(56)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(divisorBill).ToString(FormatObject.QtyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((arCustomerQtyTotalNew.Rows(0).Item("totalQty"))).ToString(FormatObject.QtyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((arCustomerQtyTotalNew.Rows(0).Item("totalQty") / divisorBill)).ToString(FormatObject.NumericFormat, myCultureInfo) & "</td>"
                    finalSummaryText += "</tr>"
                End If


                '''''''''''''''''''''''''''''''''''''''''''''

                finalSummaryText += "</table>"
                finalSummaryText += "</td>"
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Total Void Bill
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If arBillList.Rows(0).Item("TotalBill") > 0 Or arVoidBillList.Rows(0).Item("VoidBill") > 0 Then

                ' Entered when the completed-bill count or the void count is positive. The table
                ' lists completed bills, voided bills and their combined total.
                finalSummaryText += "<td valign=""top"">"
                finalSummaryText += "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                finalSummaryText += "<tr>"
                finalSummaryText += "<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" + arLanguage.Rows(49)(strLangCode) + "</td>"
                finalSummaryText += "</tr>"
                finalSummaryText += "<tr>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>#</td>"
                finalSummaryText += "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" + arLanguage.Rows(52)(strLangCode) + "</td>"
                finalSummaryText += "</tr>"
                If Not IsDBNull(arBillList.Rows(0).Item("TotalBill")) Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(57)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(divisorBill).ToString(FormatObject.QtyFormat, myCultureInfo) & " </td>"
                    ' The completed-bill amount is the caller's grandTotalAfterVAT, shown beside
                    ' the net bill count.
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl((grandTotalAfterVAT)).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "</tr>"
                End If
                If Not IsDBNull(arVoidBillList.Rows(0).Item("VoidBill")) Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(58)(strLangCode) + "</td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(arVoidBillList.Rows(0).Item("VoidBill")).ToString(FormatObject.QtyFormat, myCultureInfo) & " </td>"
                    ' When the caller passes no void amount but void bills exist, the amount is
                    ' summed here from ReceiptSalePrice of non-completed receipts, filtered only
                    ' by strFilter. grandTotalVoid is ByVal, so this changes only the local value.
                    If grandTotalVoid = 0 And arVoidBillList.Rows(0).Item("VoidBill") > 0 Then
                        Dim TransactionVoid As DataTable = objDB.List("select SUM(ReceiptSalePrice) As TransactionPrice from ordertransaction a where  a.receiptid>0 and a.transactionstatusid<>2" & strFilter, objCnn)
                        For i = 0 To TransactionVoid.Rows.Count - 1
                            grandTotalVoid += TransactionVoid.Rows(i).Item("TransactionPrice")
                        Next

                    End If

                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(grandTotalVoid).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"

                    finalSummaryText += "</tr>"
                End If
                If Not IsDBNull(arBillList.Rows(0).Item("TotalBill")) And Not IsDBNull(arVoidBillList.Rows(0).Item("VoidBill")) Then
                    finalSummaryText += "<tr>"
                    finalSummaryText += "<td align=""left"" class=""smallText"">" + arLanguage.Rows(59)(strLangCode) + "</td>"
                    ' Total bills add void receipts to the net completed count. The amount
                    ' likewise adds the void value to grandTotalAfterVAT.
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(divisorBill + arVoidBillList.Rows(0).Item("VoidBill")).ToString(FormatObject.QtyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT + grandTotalVoid).ToString(FormatObject.CurrencyFormat, myCultureInfo) & " </td>"
                    finalSummaryText += "</tr>"
                End If

                finalSummaryText += "</table></td>"
            End If
            finalSummaryText += "</tr></table>"

        End If
        ' The fragment opens with a line break and a table and is meant to be placed into a larger
        ' report page by the caller.
        Return finalSummaryText
    End Function

#End Region

End Class
