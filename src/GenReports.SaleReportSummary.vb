' Builds the HTML rows for the payment and credit-money section of a sales summary report. When
' statistics are on, it also appends a discount table and a per-bill and per-customer statistics
' table. The single method walks the PaymentResult rows to total all payments and sale-only
' payments, then adds rows from PayByCreditMoney and compares these totals with the grand totals
' the caller passes in. It returns the markup as one string and reports the final sale amount back
' through the ByRef FinalSaleAmount. It reads the company VAT rate and the dummysalereport table
' through objDB on the given connection, and formats every number with FormatObject's currency or
' percent format under FormatObject's culture.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Globalization
Imports POSBackOfficeReport.ReportProgram
Imports pRoMiSeUtils.Utils
Imports Newtonsoft.Json
Imports POSDBSQL


Partial Public Class GenReports


#Region "Sales Reports"


    ''' <summary>
    ''' The result starts with a "&lt;tr&gt;" and needs an enclosing table for its columns.
    ''' FinalSaleAmount is overwritten, not added to. PaymentResult rows are read for TotalPay,
    ''' IsSale, PayTypeID, PayTypeName, IsVAT, TotalVAT and IsOtherReceipt; ConvertToPayTypeID is
    ''' optional. PayByCreditMoney rows are read for TotalPay, TotalVAT, PayTypeID and PayTypeName.
    ''' DiscountArray is indexed 0 to 6 when ShowStatistics is True, and index 0 is shown as the
    ''' total discount.
    ''' </summary>
    Public Function SaleReportSummary(ByRef FinalSaleAmount As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal grandTotalVAT As Double, ByVal grandTotalAfterVAT As Double, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DiscountArray() As Double, ByVal ColSpanValue As Integer, ByVal ShowStatistics As Boolean, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim FormatDt As DataTable
        FormatDt = Fm.FormatParam(FormatObject, LangID, objCnn)

        ' The culture comes from FormatObject.CultureString and is paired with
        ' FormatObject.CurrencyFormat or PercentFormat in every ToString below, so decimal and
        ' group separators follow that culture.
        Dim culture As New CultureInfo(FormatObject.CultureString)

        Dim PaymentCount As Integer
        Dim HTML As String, detailRow As String
        Dim PayTypeID As Integer, CSS As String
        Dim TotalPay As Double 'For calculate Total Payment
        Dim TotalSale As Double '' total Sale after special discount
        Dim detailColSpan As String
        Dim iDetailColSpan As Integer
        Dim iDifAmount As Double
        Dim strPayTypeName As String

        TotalPay = 0
        TotalSale = 0
        detailColSpan = ColSpanValue.ToString
        detailRow = ""

        Dim iTotalVAT As Double = 0

        ' With statistics, each detail row has an extra VAT cell, so the label cell spans one
        ' column less. For example, ColSpanValue 3 gives a label span of 2, plus VAT, plus amount,
        ' which is four columns. That matches the 3-wide label plus amount used by the Total
        ' Payment and Amount Diff rows.
        If ShowStatistics = True Then
            iDetailColSpan = CInt(detailColSpan) - 1
        Else
            iDetailColSpan = CInt(detailColSpan)
        End If

        ' ShopID is used as the CompanyID here. The rate is only used for the VAT share shown on
        ' credit-money rows.
        Dim vatDt As DataTable = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" & ShopID.ToString, objCnn)

        Dim dVAT As Double = 0
        ' If the profile row is missing or its rate is null, dVAT stays 0, so the credit-money VAT
        ' cells show 0, since 0 / (0 + 100) is 0.
        If vatDt.Rows.Count > 0 Then
            If IsDBNull(vatDt.Rows(0).Item("CompanyVAT")) = False Then
                dVAT = vatDt.Rows(0).Item("CompanyVAT")
            Else
                dVAT = 0
            End If
        End If

        ' Every payment row adds to TotalPay. Only rows with IsSale = 1 also add to TotalSale and
        ' are drawn in smallText; other rows are drawn in smallRedText. For example, sale rows of
        ' 900 and a non-sale row of 100 give TotalPay 1000 and TotalSale 900.
        For PaymentCount = 0 To PaymentResult.Rows.Count - 1
            TotalPay = TotalPay + PaymentResult.Rows(PaymentCount).Item("TotalPay")

            If PaymentResult.Rows(PaymentCount).Item("IsSale") = 1 Then
                TotalSale = TotalSale + PaymentResult.Rows(PaymentCount).Item("TotalPay")
                CSS = "smallText"
            Else
                CSS = "smallRedText"
            End If
            detailRow = detailRow & "<tr>"
            ' When the optional ConvertToPayTypeID column exists and holds 2, the row is treated
            ' as credit card even if its own PayTypeID differs. Any other converted value is
            ' ignored and the row's PayTypeID is used.
            If PaymentResult.Columns.Contains("ConvertToPayTypeID") Then
                If PaymentResult.Rows(PaymentCount).Item("ConvertToPayTypeID") = 2 Then
                    PayTypeID = PaymentResult.Rows(PaymentCount).Item("ConvertToPayTypeID")
                Else
                    PayTypeID = PaymentResult.Rows(PaymentCount).Item("PayTypeID")
                End If
            Else
                PayTypeID = PaymentResult.Rows(PaymentCount).Item("PayTypeID")
            End If


            Select Case PayTypeID
                ' The credit card link sends the row's own PayTypeID as OriginalPayTypeID, so a
                ' converted row still identifies its source type. StartDate and EndDate have
                ' single quotes backslash-escaped because they sit inside a single-quoted
                ' JavaScript string.
                Case 2 ''Credit Card --> PayTypeID = 2
                    detailRow = detailRow & "<td colspan = """ & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """><a class=""" & CSS & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&" _
                    & "OriginalPayTypeID=" & PaymentResult.Rows(PaymentCount).Item("PayTypeID") _
                    & "&CCTypeID=-1&ShopID=" & ShopID.ToString() & "&StartDate=" & Replace(StartDate, "'", "\'") _
                    & "&EndDate=" & Replace(EndDate, "'", "\'") _
                    & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(PaymentCount).Item("PayTypeName") & "</a></td>"

                ' Types 3, 5 and 9 open the credit money report with ViewOption=1 and the resolved
                ' PayTypeID.
                Case 3, 5, 9
                    detailRow = detailRow & "<td colspan = """ & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """><a class=""" & CSS & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=" & PayTypeID & "&ShopID=" & ShopID.ToString() _
                    & "&StartDate=" & Replace(StartDate, "'", "\'") _
                    & "&EndDate=" & Replace(EndDate, "'", "\'") _
                    & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(PaymentCount).Item("PayTypeName") & "</a></td>"
                ' Types 1 and 7 open the coupon/voucher report filtered by the row's PayTypeID.
                Case 1, 7
                    detailRow = detailRow & "<td colspan = """ & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """><a class=""" & CSS & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(PaymentCount).Item("PayTypeID").ToString() _
                    & "&ShopID=" & ShopID.ToString() & "&StartDate=" & Replace(StartDate, "'", "\'") _
                    & "&EndDate=" & Replace(EndDate, "'", "\'") _
                    & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(PaymentCount).Item("PayTypeName") & "</a></td>"
                Case Else
                    ' Other types get a link only when PayTypeID is 10 or more, IsOtherReceipt is
                    ' not negative and the row counts as a sale; every other row shows its name as
                    ' plain text. And evaluates all three comparisons rather than stopping at the
                    ' first false one.
                    If (PaymentResult.Rows(PaymentCount).Item("PayTypeID") >= 10 And PaymentResult.Rows(PaymentCount).Item("IsOtherReceipt") >= 0) And PaymentResult.Rows(PaymentCount).Item("IsSale") = 1 Then
                        'backoffice receipt that is counted as sale
                        detailRow = detailRow & "<td colspan = """ & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """><a class=""" & CSS & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(PaymentCount).Item("PayTypeID").ToString() _
                      & "&ShopID=" & ShopID.ToString() & "&StartDate=" & Replace(StartDate, "'", "\'") _
                      & "&EndDate=" & Replace(EndDate, "'", "\'") _
                      & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(PaymentCount).Item("PayTypeName") & "</a></td>"
                    Else
                        detailRow = detailRow & "<td colspan = """ & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """>" & PaymentResult.Rows(PaymentCount).Item("PayTypeName") & "</td>"
                    End If
            End Select

            ' VAT cells are emitted only with statistics, and iTotalVAT grows only inside this
            ' block, so it stays 0 when statistics are off. Rows flagged IsVAT = 1 show "-" and
            ' are left out of iTotalVAT.
            If ShowStatistics = True Then
                If PaymentResult.Rows(PaymentCount).Item("IsVAT") = 1 Then
                    detailRow = detailRow & "<td align=""right"" class=""" & CSS & """>-</td>"
                Else
                    ' iTotalVAT thus holds the VAT of rows not flagged IsVAT, and it is later
                    ' subtracted from grandTotalVAT in the summary rows.
                    iTotalVAT = iTotalVAT + PaymentResult.Rows(PaymentCount).Item("TotalVAT")
                    detailRow = detailRow & "<td align=""right"" class=""" & CSS & """>" & CDbl(PaymentResult.Rows(PaymentCount).Item("TotalVAT")).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
                End If
            End If
            detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(PaymentResult.Rows(PaymentCount).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
            detailRow = detailRow & "</tr>"
        Next

        ' The last payment row may have left smallRedText, and every row from here on is drawn as
        ' normal text.
        CSS = "smallText" 'Force for data from credit money table

        detailRow = detailRow & "<tr>"
        ' This row uses the full ColSpanValue span and has no VAT cell, which keeps it as wide as
        ' detail rows that have one.
        detailRow = detailRow & "<td colspan=""" & detailColSpan & """ align=""right"" class=""" & CSS & """>Total Payment</td>"
        detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(TotalPay).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
        detailRow = detailRow & "</tr>"

        ' Sale-only payments become the reported amount. Credit money is added further down only
        ' when its total is positive.
        FinalSaleAmount = TotalSale

        ' Both totals are compared in whole hundredths, so tiny floating-point residue produces no
        ' row. For example, 100.004 and 100.00 both become 10000 and no row appears, while 100.02
        ' against 100.00 gives 2 and a row showing 0.02. Math.Round rounds halves to even, so 12.5
        ' hundredths becomes 12.
        iDifAmount = (Round(TotalPay * 100) - Round(grandTotalAfterVAT * 100))
        If iDifAmount <> 0 Then
            detailRow = detailRow & "<tr>"
            detailRow = detailRow & "<td colspan=""" & detailColSpan & """ align=""right"" class=""" & CSS & """>Amount Diff</td>"
            detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(TotalPay - grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
            detailRow = detailRow & "</tr>"
        End If

        ' This row appears only when some payment row had an IsSale value other than 1, making the
        ' exact Double totals differ. Its VAT cell is the caller's grandTotalVAT minus the VAT of
        ' non-IsVAT rows, and its amount is TotalSale alone.
        If TotalPay <> TotalSale Then
            detailRow = detailRow & "<tr bgColor=""#ebebeb"">"
            detailRow = detailRow & "<td colspan=""" & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """>Total Payment (Not count prepaid payment)</td>"
            If ShowStatistics = True Then
                detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(grandTotalVAT - iTotalVAT).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
            End If
            detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(TotalSale).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
            detailRow = detailRow & "</tr>"
        End If

        'Credit Money
        Dim TotalCredit As Double
        Dim GrandTotalVATCredit As Double
        TotalCredit = 0
        GrandTotalVATCredit = 0

        ' Credit money rows come after the payment totals and always use smallText. Rows whose
        ' TotalPay is null are skipped entirely and add neither a row nor VAT.
        If PayByCreditMoney.Rows.Count > 0 Then
            For PaymentCount = 0 To PayByCreditMoney.Rows.Count - 1
                If IsDBNull(PayByCreditMoney.Rows(PaymentCount).Item("TotalPay")) = False Then
                    ' The credit VAT total sums the stored TotalVAT column, while the per-row VAT
                    ' cell below is recomputed from the company rate, so the two figures come from
                    ' different sources.
                    GrandTotalVATCredit = GrandTotalVATCredit + PayByCreditMoney.Rows(PaymentCount).Item("TotalVAT")

                    TotalCredit = TotalCredit + PayByCreditMoney.Rows(PaymentCount).Item("TotalPay")
                    detailRow = detailRow & "<tr>"


                    ' A null PayTypeName is labeled "Back Office" in the link text.
                    If IsDBNull(PayByCreditMoney.Rows(PaymentCount).Item("PayTypeName")) = False Then
                        strPayTypeName = CType(PayByCreditMoney.Rows(PaymentCount).Item("PayTypeName"), String)
                    Else
                        strPayTypeName = "Back Office"
                    End If
                    ' These links pass PayTypeID and the dates but no ShopID, unlike the payment
                    ' links above.
                    detailRow = detailRow & "<td colspan=""" & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """><a class=""" & CSS & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & PayByCreditMoney.Rows(PaymentCount).Item("PayTypeID").ToString() _
                                      & "&StartDate=" & Replace(StartDate, "'", "\'") _
                                      & "&EndDate=" & Replace(EndDate, "'", "\'") _
                                      & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & "Credit Money: Paid By " & strPayTypeName & "</a></td>"

                    If ShowStatistics = True Then
                        ' This takes the VAT part out of a VAT-inclusive amount. With dVAT 7 and
                        ' TotalPay 107, the cell shows 107 * 7 / 107 = 7.
                        detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(PayByCreditMoney.Rows(PaymentCount).Item("TotalPay") * (dVAT / (dVAT + 100))).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
                    End If

                    detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(PayByCreditMoney.Rows(PaymentCount).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, culture) & "</td>"

                    detailRow = detailRow & "</tr>"
                End If
            Next

            ' The credit summary, the combined total and the FinalSaleAmount update happen only
            ' for a positive credit total. A zero or negative total leaves just the individual
            ' credit rows.
            If TotalCredit > 0 Then
                detailRow = detailRow & "<tr bgColor=""#eeeeee"">"
                ' PayTypeID=-1 requests all pay types from the credit money report.
                detailRow = detailRow & "<td colspan=""" & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """><a class=""" & CSS & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1&StartDate=" & Replace(StartDate, "'", "\'") _
                              & "&EndDate=" & Replace(EndDate, "'", "\'") _
                              & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & "Summary Credit Money" & "</a></td>"
                If ShowStatistics = True Then
                    detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(GrandTotalVATCredit).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
                End If
                detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(TotalCredit).ToString(FormatObject.CurrencyFormat, culture) & "</td>"

                detailRow = detailRow & "</tr>"
                detailRow = detailRow & "<tr bgColor=""#ebebeb"">"

                detailRow = detailRow & "<td colspan=""" & iDetailColSpan.ToString & """ align=""right"" class=""" & CSS & """>Total Payment (include credit money)</td>"
                If ShowStatistics = True Then
                    ' Combined VAT is the caller's VAT plus the stored credit VAT minus the
                    ' non-IsVAT payment VAT. The combined amount is TotalSale plus TotalCredit,
                    ' not TotalPay, so non-sale payments stay excluded.
                    detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(grandTotalVAT + GrandTotalVATCredit - iTotalVAT).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
                End If

                detailRow = detailRow & "<td class=""" & CSS & """ align=""right"">" & CDbl(TotalSale + TotalCredit).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
                detailRow = detailRow & "</tr>"

                ' For example, TotalSale 900 and TotalCredit 200 return a FinalSaleAmount of 1100.
                FinalSaleAmount = FinalSaleAmount + TotalCredit '' update final sale amount without prepaid discount
            End If

        End If

        ' The closing table tag is appended only with statistics. Without them, the result ends in
        ' table rows and the enclosing table is left open.
        If ShowStatistics = True Then
            detailRow = detailRow & "</table>"

        End If

        '---- Discount -----

        If ShowStatistics = True Then
            ' This opens a one-row layout table whose cells hold the discount table and the
            ' statistics table side by side. The layout table is closed at the end of this block.
            detailRow = detailRow & "<br><table><tr>"

            ' The discount table appears only when the total discount at index 0 is non-zero. Each
            ' breakdown row below is added only for its own non-zero entry.
            If DiscountArray(0) <> 0 Then

                detailRow = detailRow & "<td valign=""top"">"
                detailRow = detailRow & "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                detailRow = detailRow & "<tr>"
                detailRow = detailRow & "<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Discount Summary (% based on " & CDbl(TotalSale).ToString(FormatObject.CurrencyFormat, culture) & ")</td>"
                detailRow = detailRow & "</tr>"
                detailRow = detailRow & "<tr>"
                detailRow = detailRow & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Name</td>"
                detailRow = detailRow & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Discount</td>"
                detailRow = detailRow & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>%</td>"
                detailRow = detailRow & "</tr>"

                '---- Discount Price -----
                If DiscountArray(1) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText"">Price Discount</td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(1)).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    ' Percent cells divide the discount by TotalSale and format the ratio with
                    ' PercentFormat. For example, a 50 discount on a TotalSale of 1000 passes
                    ' 0.05.
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(1) / TotalSale).ToString(FormatObject.PercentFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"
                End If
                '---- Discount member -----
                If DiscountArray(2) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText"">Member Discount</td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(2)).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(2) / TotalSale).ToString(FormatObject.PercentFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"
                End If
                '---- Discount staff -----
                If DiscountArray(3) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText"">Staff Discount</td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(3)).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(3) / TotalSale).ToString(FormatObject.PercentFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"
                End If
                ' Indexes 4 and 5 link to the coupon/voucher report with ViewOption 4 and 5
                ' respectively, scoped to ShopID and the date range.
                If DiscountArray(4) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText""><a href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=4&ShopID=" & ShopID.ToString() & "&StartDate=" & Replace(StartDate, "'", "\'") _
                    & "&EndDate=" & Replace(EndDate, "'", "\'") _
                    & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Coupon Discount</a></td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(4)).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(4) / TotalSale).ToString(FormatObject.PercentFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"
                End If
                If DiscountArray(5) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText""><a href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=5&ShopID=" & ShopID.ToString() & "&StartDate=" & Replace(StartDate, "'", "\'") _
                               & "&EndDate=" & Replace(EndDate, "'", "\'") _
                               & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Voucher Discount</a></td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(5)).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(5) / TotalSale).ToString(FormatObject.PercentFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"
                End If

                '---- Discount other -----
                If DiscountArray(6) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText"">Other Discount</td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(6)).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(DiscountArray(6) / TotalSale).ToString(FormatObject.PercentFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"
                End If

                ' The total row shows index 0 as given against TotalSale; it is not summed from
                ' indexes 1 to 6.
                If DiscountArray(0) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total Discount</td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & CDbl(DiscountArray(0)).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & CDbl(DiscountArray(0) / TotalSale).ToString(FormatObject.PercentFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"

                End If

                detailRow = detailRow & "</table>"
                detailRow = detailRow & "</td>"

            End If

            '---- Calculate Avg Per Bill -----
            Dim dt As DataTable = objDB.List("select count(*) AS TotalBill, SUM(NoCustomer) AS TotalCustomer from dummysalereport", objCnn)
            ' The statistics query reads dummysalereport with no filter, so it reflects whatever
            ' rows that table holds on this connection. With no rows, SUM gives null and the whole
            ' statistics table is skipped.
            If IsDBNull(dt.Rows(0).Item("TotalBill")) = False And IsDBNull(dt.Rows(0).Item("TotalCustomer")) = False Then
                detailRow = detailRow & "<td valign=""top"">"
                detailRow = detailRow & "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                detailRow = detailRow & "<tr>"
                detailRow = detailRow & "<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Statistics</td>"
                detailRow = detailRow & "</tr>"
                detailRow = detailRow & "<tr>"
                detailRow = detailRow & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                detailRow = detailRow & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total</td>"
                detailRow = detailRow & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total Sale</td>"
                detailRow = detailRow & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Avg.</td>"
                detailRow = detailRow & "</tr>"

                If IsDBNull(dt.Rows(0).Item("TotalBill")) = False Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText"">Avg Per Bill</td>"
                    ' The bill count is printed with CurrencyFormat like the amounts. For example,
                    ' a grandTotalAfterVAT of 5000 over 20 bills shows an average of 250.
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(dt.Rows(0).Item("TotalBill")).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, culture) & " </td>"

                    ' Both averages divide the after-VAT grand total, not TotalSale. A customer
                    ' sum of 0 skips the customer row, so neither divisor is 0.
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT / dt.Rows(0).Item("TotalBill")).ToString(FormatObject.CurrencyFormat, culture) & "</td>"
                    detailRow = detailRow & "</tr>"

                End If

                ' AndAlso keeps CDbl from running on a null customer sum.
                If IsDBNull(dt.Rows(0).Item("TotalCustomer")) = False AndAlso CDbl(dt.Rows(0).Item("TotalCustomer")) <> 0 Then
                    detailRow = detailRow & "<tr>"
                    detailRow = detailRow & "<td align=""left"" class=""smallText"">Avg Per Customer</td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(dt.Rows(0).Item("TotalCustomer")).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, culture) & " </td>"
                    detailRow = detailRow & "<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT / dt.Rows(0).Item("TotalCustomer")).ToString(FormatObject.CurrencyFormat, culture) & "</td>"

                    detailRow = detailRow & "</tr>"
                End If

                detailRow = detailRow & "</table>"
                detailRow = detailRow & "</td>"
            End If

            ' This closes the row and the layout table opened for the discount and statistics
            ' cells.
            detailRow = detailRow & "</tr></table>"

        End If

        ' The returned markup is the accumulated string. GrayBGColor and AdminBGColor appear only
        ' in the discount and statistics tables.
        HTML = detailRow

        Return HTML

    End Function

#End Region

End Class
