' Builds the HTML that ends a sales summary report. It writes one row per shop and payment type,
' then totals and credit-money rows. When statistics are on, it adds a discount table and a bill
' and customer statistics table side by side. Payments from PaymentResult are summed into an
' overall total and a sale-only subtotal, which feed the difference row, the prepaid row and the
' discount percentages. Credit-money payments from PayByCreditMoney come after those totals, and a
' positive sum of them raises the amount returned through FinalSaleAmount. Detail links open popup
' report windows, with their dates passed through EncodeLinkParam.
Imports System.Globalization
Imports MySql.Data.MySqlClient

Partial Public Class GenReports

    ''' <summary>
    ''' Returns the HTML and sets FinalSaleAmount to the sale-only subtotal, plus the credit-money
    ''' total when that is positive. ColSpanValue sets the label width, so every emitted row spans
    ''' ColSpanValue + 2 columns with or without the VAT column. When ShowStatistics is True,
    ''' DiscountArray must have indexes 0 through 6, and TableDummy must name a table with a
    ''' NoCustomer column.
    ''' </summary>
    Public Function SaleReportSummaryAll(ByRef FinalSaleAmount As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal grandTotalVAT As Double, ByVal grandTotalAfterVAT As Double, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DiscountArray() As Double, ByVal ColSpanValue As Integer, ByVal ShowStatistics As Boolean, ByVal TableDummy As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim tblFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Ci is built from FormatObject.CultureString, and every amount below is formatted under
        ' this culture with FormatObject's currency or percent pattern.
        Dim Ci As New CultureInfo(FormatObject.CultureString)

        Dim TableStr As String = ""
        ' CopyColSpanValue holds ColSpanValue as a string, because it is later incremented and
        ' then written straight into colspan attributes.
        Dim CopyColSpanValue As String
        Dim i As Integer
        Dim NumCol As Integer
        Dim bgColor As String
        Dim TotalPayment As Double = 0
        Dim Subtotal As Double = 0
        CopyColSpanValue = ColSpanValue.ToString
        Dim sPayType As String
        Dim Total_subAfterVat As Double = 0
        ' With statistics, a VAT cell sits between the payment type and the amount, so the
        ' shop-name cell gives up one column. Example: ColSpanValue 4 gives NumCol 3, and a detail
        ' row has 3+1+1+1 = 6 columns; without statistics NumCol is 4, and 4+1+1 = 6.
        If ShowStatistics = True Then
            NumCol = CInt(CopyColSpanValue) - 1
        Else
            NumCol = CInt(CopyColSpanValue)
        End If
        ' Reads the VAT rate of the company profile whose ID equals ShopID. It stays 0 when there
        ' is no profile row or the rate is null, and it is used only to derive the per-row
        ' credit-money VAT.
        Dim tblShop As DataTable = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" & ShopID.ToString, objCnn)
        Dim VATPercent As Double = 0

        If tblShop.Rows.Count > 0 Then
            If Not IsDBNull(tblShop.Rows(0)("CompanyVAT")) = True Then
                VATPercent = CDbl(tblShop.Rows(0)("CompanyVAT"))
            Else
                VATPercent = 0
            End If
        End If


        ' TotalPayment takes every row, while Subtotal takes only rows with IsSale = 1. Other rows
        ' are drawn in red text, and they are what makes the prepaid row below appear.
        For i = 0 To PaymentResult.Rows.Count - 1
            TotalPayment += PaymentResult.Rows(i)("TotalPay")
            If PaymentResult.Rows(i)("IsSale") = 1 Then
                Subtotal += PaymentResult.Rows(i)("TotalPay")
                bgColor = "smallText"
            Else
                bgColor = "smallRedText"
            End If
            TableStr &= "<tr>"
            TableStr &= "<td colspan=""" & NumCol.ToString & """ align=""right"" class=""" & bgColor & """>" & PaymentResult.Rows(i)("ShopName") & "</td>"

            ' Payment types 7, 2, 5, 3 and 9 get a popup link to a detail report for the row's
            ' shop and the date range. Types 5, 3 and 9 share the credit-money report and are told
            ' apart by the PayTypeID they pass. Any other type prints its name as plain text.
            If PaymentResult.Rows(i)("PayTypeID") = 7 Then  ''--- COUPON/VOUCHER
                TableStr &= "<td align=""right"" class=""" & bgColor & """><a href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&ShopID=" & PaymentResult.Rows(i)("ShopID").ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i)("PayTypeName") & "</a></td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 2 Then  ''--- CREDIT CARD
                TableStr &= "<td align=""right"" class=""" & bgColor & """><a href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&ShopID=" & PaymentResult.Rows(i)("ShopID").ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i)("PayTypeName") & "</a></td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 5 Then  ''--- ADVANCED MONEY
                TableStr &= "<td align=""right"" class=""" & bgColor & """><a href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & PaymentResult.Rows(i)("ShopID").ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i)("PayTypeName") & "</a></td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 3 Then  ''--- CREDIT MONEY TRASFER
                TableStr &= "<td align=""right"" class=""" & bgColor & """><a href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & PaymentResult.Rows(i)("ShopID").ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i)("PayTypeName") & "</a></td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 9 Then  ''--- CREDIT MONEY EGIFT CARD
                TableStr &= "<td align=""right"" class=""" & bgColor & """><a href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & PaymentResult.Rows(i)("ShopID").ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i)("PayTypeName") & "</a></td>"

            Else
                TableStr &= "<td align=""right"" class=""" & bgColor & """>" & PaymentResult.Rows(i)("PayTypeName") & "</td>"
            End If

            ' Rows whose IsVAT is not 1 show their TotalVAT and add it to Total_subAfterVat, and
            ' rows with IsVAT = 1 show a dash. The sum only grows when statistics are shown, which
            ' is also the only time it is read.
            If ShowStatistics = True Then
                If Not PaymentResult.Rows(i)("IsVAT") = 1 Then
                    Total_subAfterVat += PaymentResult.Rows(i)("TotalVAT")
                    TableStr &= "<td align=""right"" class=""" & bgColor & """>" & CDbl(PaymentResult.Rows(i)("TotalVAT")).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                Else
                    TableStr &= "<td align=""right"" class=""" & bgColor & """>" & "-" & "</td>"
                End If
            End If
            TableStr &= "<td class=""" & bgColor & """ align=""right"">" & CDbl(PaymentResult.Rows(i)("TotalPay")).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
            TableStr &= "</tr>"
        Next
        ' Summary rows have no payment-type cell, so the label widens by one. CopyColSpanValue is
        ' a string, and += 1 converts it to a number and back, so "4" becomes "5" and the label
        ' plus the amount spans 6 columns. NumCol becomes 4, and with the VAT and amount cells
        ' that is also 6.
        bgColor = "smallText"
        NumCol += 1
        CopyColSpanValue += 1
        TableStr &= "<tr>"
        TableStr &= "<td colspan=""" & CopyColSpanValue & """ align=""right"" class=""" & bgColor & """>Total Payment</td>"
        TableStr &= "<td class=""" & bgColor & """ align=""right"">" & TotalPayment.ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
        TableStr &= "</tr>"
        FinalSaleAmount = Subtotal
        ' This row appears whenever the summed payments differ from the grandTotalAfterVAT passed
        ' in. The cell holds payments minus that total, for example 1050 − 1000 = 50.
        If TotalPayment <> grandTotalAfterVAT Then
            TableStr &= "<tr>"
            TableStr &= "<td colspan=""" & CopyColSpanValue & """ align=""right"" class=""" & bgColor & """>Amount Diff</td>"
            TableStr &= "<td class=""" & bgColor & """ align=""right"">" & (TotalPayment - grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
            TableStr &= "</tr>"
        End If
        ' This row appears only when non-sale rows changed the total. Its VAT cell is
        ' grandTotalVAT minus the VAT collected from rows whose IsVAT is not 1.
        If TotalPayment <> Subtotal Then
            TableStr &= "<tr bgColor=""#ebebeb"">"
            TableStr &= "<td colspan=""" & NumCol.ToString & """ align=""right"" class=""" & bgColor & """>Total Payment (Not count prepaid payment)</td>"

            If ShowStatistics = True Then
                TableStr &= "<td class=""" & bgColor & """ align=""right"">" & (grandTotalVAT - Total_subAfterVat).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
            End If

            TableStr &= "<td class=""" & bgColor & """ align=""right"">" & Subtotal.ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
            TableStr &= "</tr>"
        End If

        ''--------------------------- START GET TOTAL OF CREDIT MONEY -------------------------------------
        Dim TotalPayByCreditMoney As Double = 0
        Dim TotalVat_credit As Double = 0
        ' Rows with a null TotalPay are skipped entirely. Every other row adds its TotalVAT and
        ' TotalPay to the running sums and gets its own linked row.
        If PayByCreditMoney.Rows.Count > 0 Then
            For i = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(i)("TotalPay")) Then
                    TotalVat_credit += PayByCreditMoney.Rows(i)("TotalVAT")
                    TotalPayByCreditMoney += PayByCreditMoney.Rows(i)("TotalPay")
                    TableStr &= "<tr>"
                    ' A null payment type name is labelled "Back Office".
                    If Not IsDBNull(PayByCreditMoney.Rows(i)("PayTypeName")) Then
                        sPayType = PayByCreditMoney.Rows(i)("PayTypeName")
                    Else
                        sPayType = "Back Office"
                    End If
                    ' The link passes the row's PayTypeID with ViewOption 0 and no ShopID, unlike
                    ' the per-shop links above.
                    TableStr &= "<td colspan=""" & NumCol.ToString & """ align=""right"" class=""" & bgColor & """><a class=""" & bgColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & PayByCreditMoney.Rows(i)("PayTypeID").ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Credit Money: Paid By " & sPayType & "</a></td>"
                    If ShowStatistics = True Then
                        ' The per-row VAT is taken out of the gross amount at the shop's rate, not
                        ' read from TotalVAT: at 7%, 107 × 7 / 107 = 7. The summary row below
                        ' shows the summed TotalVAT column instead, so the two figures can differ.
                        TableStr &= "<td class=""" & bgColor & """ align=""right"">" & CDbl(PayByCreditMoney.Rows(i)("TotalPay") * (VATPercent / (VATPercent + 100))).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                    End If
                    TableStr &= "<td class=""" & bgColor & """ align=""right"">" & CDbl(PayByCreditMoney.Rows(i)("TotalPay")).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If
            Next
            ' The summary row, the combined-total row and the FinalSaleAmount increase happen only
            ' for a positive credit-money sum. When the sum is zero or negative, the individual
            ' rows remain but FinalSaleAmount stays equal to Subtotal.
            If TotalPayByCreditMoney > 0 Then
                TableStr &= "<tr bgColor=""#eeeeee"">"
                ' PayTypeID=-1 asks the credit-money report for all payment types together.
                TableStr &= "<td colspan=""" & NumCol.ToString & """ align=""right"" class=""" & bgColor & """><a class=""" & bgColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Summary Credit Money" & "</a></td>"
                If ShowStatistics = True Then
                    TableStr &= "<td class=""" & bgColor & """ align=""right"">" & TotalVat_credit.ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                End If
                TableStr &= "<td class=""" & bgColor & """ align=""right"">" & TotalPayByCreditMoney.ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                TableStr &= "</tr>"

                TableStr &= "<tr bgColor=""#ebebeb"">"
                TableStr &= "<td colspan=""" & NumCol.ToString & """ align=""right"" class=""" & bgColor & """>Total Payment (include credit money)</td>"
                If ShowStatistics = True Then
                    ' The VAT cell is grandTotalVAT plus the credit-money VAT, minus the VAT of
                    ' rows whose IsVAT is not 1.
                    TableStr &= "<td class=""" & bgColor & """ align=""right"">" & (grandTotalVAT + TotalVat_credit - Total_subAfterVat).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                End If
                TableStr &= "<td class=""" & bgColor & """ align=""right"">" & (Subtotal + TotalPayByCreditMoney).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                TableStr &= "</tr>"
                FinalSaleAmount += TotalPayByCreditMoney
            End If
        End If
        ''--------------------------- END GET TOTAL OF CREDIT MONEY -------------------------------------

        If ShowStatistics = True Then
            ' No opening table tag is written here, so these rows join a table started before
            ' them. That table is closed here only when statistics are shown; otherwise the
            ' fragment ends with it still open.
            TableStr &= "</table>"
        End If
        'Discount table
        If ShowStatistics = True Then
            ' A one-row wrapper table holds the discount and statistics tables as side-by-side
            ' cells. Either cell may be left out, but the wrapper itself is always written.
            TableStr &= "<br><table><tr>"
            ' DiscountArray(0) is the total discount, and the table appears only when it is
            ' positive. Each category row, indexes 1 to 6, appears only when its own amount is
            ' positive.
            If DiscountArray(0) > 0 Then
                TableStr &= "<td valign=""top"">"

                '''''' start discount table '''''''
                TableStr &= "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                TableStr &= "<tr>"
                ' The header shows the sale-only Subtotal that every percentage below is divided
                ' by.
                TableStr &= "<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Discount Summary (% based on " & Subtotal.ToString(FormatObject.CurrencyFormat, Ci) & ")</td>"
                TableStr &= "</tr>"
                TableStr &= "<tr>"
                TableStr &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Name</td>"
                TableStr &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Discount</td>"
                TableStr &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>%</td>"
                TableStr &= "</tr>"
                If DiscountArray(1) > 0 Then    ' Price Discount
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""left"" class=""smallText"">Price Discount</td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & DiscountArray(1).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    ' Each percentage is the discount over Subtotal, so 50 over 1000 passes 0.05
                    ' to PercentFormat. A Subtotal of 0 gives a Double infinity or NaN rather than
                    ' an exception.
                    TableStr &= "<td align=""right"" class=""smallText"">" & (DiscountArray(1) / Subtotal).ToString(FormatObject.PercentFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                If DiscountArray(2) > 0 Then    ' Member Discount
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""left"" class=""smallText"">Member Discount</td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & DiscountArray(2).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & (DiscountArray(2) / Subtotal).ToString(FormatObject.PercentFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                If DiscountArray(3) > 0 Then    ' Staff Discount
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""left"" class=""smallText"">Staff Discount</td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & DiscountArray(3).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & (DiscountArray(3) / Subtotal).ToString(FormatObject.PercentFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                If DiscountArray(4) > 0 Then    ' Coupon Discount
                    TableStr &= "<tr>"
                    ' Coupon and voucher rows link to the coupon report with ViewOption 4 or 5 for
                    ' the ShopID argument, not a row's shop.
                    TableStr &= "<td align=""left"" class=""smallText""><a href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=4&ShopID=" & (ShopID).ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Coupon Discount</a></td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & DiscountArray(4).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & (DiscountArray(4) / Subtotal).ToString(FormatObject.PercentFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                If DiscountArray(5) > 0 Then    ' Voucher Discount
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""left"" class=""smallText""><a href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=5&ShopID=" & (ShopID).ToString & "&StartDate=" & EncodeLinkParam(StartDate) & "&EndDate=" & EncodeLinkParam(EndDate) & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Voucher Discount</a></td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & DiscountArray(5).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & (DiscountArray(5) / Subtotal).ToString(FormatObject.PercentFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                If DiscountArray(6) > 0 Then    ' Other Discount
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""left"" class=""smallText"">Other Discount</td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & DiscountArray(6).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & (DiscountArray(6) / Subtotal).ToString(FormatObject.PercentFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                If DiscountArray(0) > 0 Then
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total Discount</td>"
                    TableStr &= "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & DiscountArray(0).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & (DiscountArray(0) / Subtotal).ToString(FormatObject.PercentFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                TableStr &= "</table>"
                '''''' end discount table '''''''

            TableStr &= "</td>"
            End If

            ' Counts the bills and sums NoCustomer over the table named by TableDummy, whose name
            ' is concatenated into the query text. With no rows the SUM is null, and the whole
            ' statistics cell is skipped. The combined null check below uses And, so both operands
            ' are always evaluated.
            Dim tblCalcStatistics As DataTable = objDB.List("select count(*) AS TotalBill, SUM(NoCustomer) AS TotalCustomer from " & TableDummy, objCnn)

            ' Calculate statistics
            If Not IsDBNull(tblCalcStatistics.Rows(0)("TotalBill")) And Not IsDBNull(tblCalcStatistics.Rows(0)("TotalCustomer")) Then

                TableStr &= "<td valign=""top"">"

                '''''' start statistics table '''''''
                TableStr &= "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                TableStr &= "<tr>"
                TableStr &= "<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Statistics</td>"
                TableStr &= "</tr>"
                TableStr &= "<tr>"
                TableStr &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                TableStr &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total</td>"
                TableStr &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total Sale</td>"
                TableStr &= "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Avg.</td>"
                TableStr &= "</tr>"

                If Not IsDBNull(tblCalcStatistics.Rows(0)("TotalBill")) Then
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""left"" class=""smallText"">Avg Per Bill</td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & CDbl(tblCalcStatistics.Rows(0)("TotalBill")).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    ' The average per bill is grandTotalAfterVAT over the bill count, for example
                    ' 1500 / 30 = 50. A non-null customer sum implies at least one row, so the
                    ' count here is never zero. The count itself is printed with the currency
                    ' pattern.
                    TableStr &= "<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT / tblCalcStatistics.Rows(0)("TotalBill")).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                If Not IsDBNull(tblCalcStatistics.Rows(0)("TotalCustomer")) AndAlso CDbl(tblCalcStatistics.Rows(0)("TotalCustomer")) <> 0 Then
                    TableStr &= "<tr>"
                    TableStr &= "<td align=""left"" class=""smallText"">Avg Per Customer</td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & CDbl(tblCalcStatistics.Rows(0)("TotalCustomer")).ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    TableStr &= "<td align=""right"" class=""smallText"">" & grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, Ci) & " </td>"
                    ' A customer sum of 0 skips this row, so the division never has a zero
                    ' divisor.
                    TableStr &= "<td align=""right"" class=""smallText"">" & CDbl(grandTotalAfterVAT / tblCalcStatistics.Rows(0)("TotalCustomer")).ToString(FormatObject.CurrencyFormat, Ci) & "</td>"
                    TableStr &= "</tr>"
                End If

                TableStr &= "</table>"
                '''''' end statistics table '''''''

                TableStr &= "</td>"
            End If

            ' Closes the wrapper row and table, which are written even when both inner cells were
            ' skipped.
            TableStr &= "</tr></table>"
        End If


        ' Returns the whole fragment as a single string; nothing is written anywhere else, apart
        ' from FinalSaleAmount.
        Return TableStr

    End Function

    ' Query value for a window.open link inside a JavaScript: href (the browser percent-decodes the href once).
    Private Shared Function EncodeLinkParam(ByVal Value As String) As String
        ' A Nothing value becomes an empty parameter rather than failing inside EscapeDataString.
        If Value Is Nothing Then
            Return ""
        End If
        ' EscapeDataString percent-encodes the value, then every % is encoded again as %25. For
        ' example, "a b" becomes "a%20b" and then "a%2520b". The browser's single decode of the
        ' href leaves "a%20b" in the window.open URL, which the opened page decodes to "a b".
        Return Uri.EscapeDataString(Value).Replace("%", "%25")
    End Function


End Class
