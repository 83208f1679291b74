' Renders the detailed sale report as HTML table rows, one receipt at a time, with a grand-total
' table and an optional payment summary. Input rows are walked in order, and a change of TID/CID
' marks a new receipt: first the footer of the previous receipt is written, then the header of the
' new one, then one line per item. Per-receipt accumulators are reset at each header. Report-wide
' TotalAll* sums build up across the whole loop. Each payment for a receipt with
' TransactionStatusID 2 is inserted into a DummyPayment table, which the summary step groups,
' reports on and then drops.
Imports MySql.Data.MySqlClient
Imports POSBackOfficeReport.BackOfficeReport
Imports POSMySQL.POSControl
Imports pRoMiSeLanguage.pRoMiSeLanguage
Partial Public Class GenReports

    ''' <summary>
    ''' Returns an HTML fragment that starts with table rows and ends with closing table tags, so
    ''' the caller must already have opened the outer table. dtTable must list all rows of one
    ''' receipt next to each other, keyed by TID, CID and OID, and must carry every column this
    ''' method reads. PayByCreditMoney, ViewOption, StartDate and EndDate are only passed on to
    ''' SaleReportSummaryNew. objCnn must stay open for the whole call, because DummyPayment is
    ''' written and read through it.
    ''' </summary>
    Public Function SaleReportDetails(ByVal LangID As Integer, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PayByCreditMoney As System.Data.DataTable, ByVal DisplaySummary As Boolean, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String

        Dim DocType As String
        Dim TotalCount As Integer
        Dim tmpSysControlTID, tmpSysControlCID, tmpSysControlOID As Integer
        Dim dblTotalCash, dblTotalCredit As Double
        Dim DummySQLString, strClass As String
        Dim tmpSysControlSaleDate As Date
        Dim BGColor, tmpFullTaxInvoiceHeader, tmpCCGroupName As String
        Dim tmpPayDetailID, tmpComputerID, tmpTransactionID As String
        Dim strCouponVoucherNo, strCheckBalanceText As String

        Dim dtAS As DataTable
        ' FormatParam is called with FormatObject before its CultureString and
        ' CurrencyFormat/QtyFormat are read below. Its returned table is replaced by the language
        ' table a few lines later.
        dtAS = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim tmpCurrencyFormat As System.Globalization.CultureInfo
        ' Every money and quantity cell is formatted with this culture plus FormatObject's format
        ' strings, so the separators follow the configured culture rather than the server's
        ' culture.
        tmpCurrencyFormat = New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim tmpChangeCurrency As Double
        Dim tmpFullTaxInvoiceNumber As String
        Dim dtFullTaxInvoice As DataTable
        Dim clsDocType As BackOfficeClass.Configuration.CCategory
        Dim clsPref As BackOfficeClass.Configuration.CPreferences
        Dim tmpDocHeader As String
        Dim CurrentRow As Integer
        Dim strLanguageFld As String
        Dim tmpTypeReceivedVoucherID As Integer
        Dim tmpReceivedName As String
        Dim sbResult As New System.Text.StringBuilder()
        Dim tmpDiscount As Double
        Dim tmpMemberStaffDiscountPromotion As String
        Dim tmpReceiptNumber As String
        Dim dtProductLevel As DataTable
        Dim strShowNoPhase As String = ""
        Dim strSQL, tmpReceivedVoided As String

        ' The variables from here to dblTotalBeforeDiscountWithVAT, together with TickGuestCount
        ' and TotalTotalFood, belong to the current receipt only. They are zeroed in each receipt
        ' header and printed in that receipt's footer.
        Dim TotalTotalFood As Double = 0
        Dim dblDiscount As Double = 0
        Dim dblTotalDiscountLineItem As Double = 0
        Dim dblTotalBeforeDiscount As Double = 0
        Dim dblTotalVAT As Double = 0
        Dim dblTotalBeforeDiscountWithVAT As Double = 0
        Dim tmpExemptVAT As Double = 0
        Dim TotalDummyCashPay As Double = 0
        ' The Total* sums add up receipt totals as each footer is written. The TotalAll* sums
        ' below are the report-wide figures shown in the grand-total table and passed to the
        ' summary.
        Dim TotalSubTotal As Double = 0
        Dim TotalDiscount As Double = 0
        Dim TotalItemDiscount As Double = 0
        Dim TotalBeforeDiscount As Double = 0
        Dim TotalVAT As Double = 0
        Dim TotalBeforeDiscountWithVAT As Double = 0
        Dim TotalDummyCreditPay As Double = 0
        Dim TotalServiceCharge As Double = 0
        ' Quantity of counted items on the current receipt. It is printed in the footer's first
        ' numeric column.
        Dim TickGuestCount As Double = 0
        ' These TotalAll* sums are built only from receipts with TransactionStatusID 2, and most
        ' of them also skip lines whose OrderStatusID is 3 or 4.
        Dim TotalAllSecondVATable As Double = 0
        Dim TotalAllDiscount As Double = 0
        Dim TotalAllLineDiscount As Double = 0
        Dim TotalAllBeforeVAT As Double = 0
        Dim TotalAllVAT As Double = 0
        Dim TotalAllNetSale As Double = 0
        Dim TotalExemptVAT As Double = 0
        Dim TotalAllVoucherAmount As Double = 0
        Dim TotalAllServiceCharge As Double = 0
        Dim TotalAllSecondServiceCharge As Double = 0
        Dim TotalAllVATable As Double = 0
        ' Discount buckets for the summary, by the code below: 1 holds price-promotion discounts
        ' plus the price-difference discounts added at the end, 2 member, 3 staff, 4 coupon, 5
        ' voucher, 6 the percent/each-product/compensate discounts, and 0 the overall total set
        ' just before the summary call.
        Dim TotalDiscountType(7) As Double
        Dim TotalRetailTotalFood As Double = 0

        Dim tmpItemDiscount As Double
        Dim tmpVATType As String
        Dim dtTotalVoucher As System.Data.DataTable
        Dim i As Integer
        Dim strSummary As String

        ' BGColor is set once here and used for every row's bgColor attribute.
        BGColor = GrayBGColor

        clsDocType = New BackOfficeClass.Configuration.CCategory
        clsPref = New BackOfficeClass.Configuration.CPreferences
        ' Replaces dtAS with the language label table. Every dtAS.Rows(n).Item(strLanguageFld)
        ' below takes label row n in the column for the current language, so this table must have
        ' at least as many rows as the highest index used.
        dtAS = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)
        ' The column name is built from the language id, e.g. LangID 2 gives "lang2".
        strLanguageFld = "lang" & LangID.ToString
        Dim dtSysControl, dtDocType, dtPrefix1 As DataTable
        ' Only row 0's FrontSystemType is read later, to choose how the receipt prefix is built.
        ' The table therefore needs at least one row.
        dtSysControl = clsPref.PropertyInfo(1, objCnn)

        ' The header found here becomes the default receipt prefix (DocType). It stays unassigned
        ' if no row or a null header comes back.
        dtDocType = clsDocType.GetDocType(1, 0, 8, LangID, objCnn)
        If dtDocType.Rows.Count > 0 Then
            If Not IsDBNull(dtDocType.Rows(0).Item("DocumentTypeHeader")) Then
                DocType = dtDocType.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        Dim DocTypeBackOffice As String
        Dim dtDocTypeBackOffice As DataTable
        ' This prefix is used only for rows whose DocType is 35. It is always looked up with
        ' language 1 and falls back to an empty string.
        dtDocTypeBackOffice = clsDocType.GetDocType(1, 0, 35, 1, objCnn)
        DocTypeBackOffice = ""
        If dtDocTypeBackOffice.Rows.Count > 0 AndAlso Not IsDBNull(dtDocTypeBackOffice.Rows(0).Item("DocumentTypeHeader")) Then
            DocTypeBackOffice = dtDocTypeBackOffice.Rows(0).Item("DocumentTypeHeader")
        End If
        Dim StartRunning As Integer
        ' StartRunning stays 0 unless the stored property value is greater than 5. Only in that
        ' case does it switch receipt numbering to the "Running,N" header form below.
        StartRunning = 0
        Dim dtProgramPropertyValue As DataTable
        dtProgramPropertyValue = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
        If dtProgramPropertyValue.Rows.Count > 0 Then
            If dtProgramPropertyValue.Rows(0).Item("PropertyValue") > 5 Then
                StartRunning = dtProgramPropertyValue.Rows(0).Item("PropertyValue")
            End If
        End If

        ' A non-positive ShopID falls back to 1 before the ProductLevel lookup.
        If Not IsNumeric(ShopID) Or ShopID <= 0 Then
            ShopID = 1
        End If

        ' Rows(0) is read without a count check, so the ProductLevel table must hold a row for
        ' this id.
        dtProductLevel = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        Dim TickVatType As String
        TickVatType = "V"
        ' TickVatType picks how amounts are shown. "V" shows amounts including VAT. "E" shows them
        ' before VAT, subtracting VAT where a total includes it. For example, a service charge of
        ' 100 with VAT 7 prints 107 under "V" and 100 under "E".
        If dtProductLevel.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
            TickVatType = "E"
        End If

        Dim strPayDetailID, strComputerID, strTransactionID As String
        ' These comma-wrapped id lists record which payments of the current receipt have already
        ' been output. They are reset in every receipt header.
        strPayDetailID = ","
        strComputerID = ","
        strTransactionID = ","

        'Get Full Tax Include VAT Header.
        dtDocType = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=11 AND LangID=" & LangID.ToString, objCnn)

        ' A non-empty header here turns on the per-receipt full-tax-invoice lookup further down.
        ' If it is empty, no invoice number is appended to any receipt.
        If dtDocType.Rows.Count > 0 Then
            If Not IsDBNull(dtDocType.Rows(0).Item("DocumentTypeHeader")) Then
                tmpFullTaxInvoiceHeader = dtDocType.Rows(0).Item("DocumentTypeHeader")
            Else
                tmpFullTaxInvoiceHeader = ""
            End If
        Else
            tmpFullTaxInvoiceHeader = ""
        End If
        ' The loop has three stages per row: an optional footer-plus-header when the receipt
        ' changes, an item line when the line key changes, and payment handling for every row. The
        ' previous row's key is kept in the tmpSysControl* variables.
        For CurrentRow = 0 To dtTable.Rows.Count - 1
            ' Consecutive rows sharing TID, CID and OID produce a single item line. The payment
            ' stage after this block still runs for each of those rows, so repeated item rows can
            ' each contribute a different payment.
            If Not (tmpSysControlTID = dtTable.Rows(CurrentRow).Item("TID") And tmpSysControlCID = dtTable.Rows(CurrentRow).Item("CID") And tmpSysControlOID = dtTable.Rows(CurrentRow).Item("OID")) Then
                ' A change of TID or CID starts a new receipt. OID alone changing only adds
                ' another item line to the same receipt.
                If Not (tmpSysControlTID = dtTable.Rows(CurrentRow).Item("TID") And tmpSysControlCID = dtTable.Rows(CurrentRow).Item("CID")) Then

                    ' There is no previous receipt to close on the very first row. For later rows,
                    ' CurrentRow - 1 is the last row of the receipt being closed, and the footer
                    ' reads receipt-level columns from it.
                    If CurrentRow <> 0 Then
                        ' A receipt whose status is not 2 is printed in the red style throughout
                        ' its footer.
                        If dtTable.Rows(CurrentRow - 1).Item("TransactionStatusID") = 2 Then
                            strClass = "smallText"
                        Else
                            strClass = "smallRedText"
                        End If

                        sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                        ' Footer subtotal line: quantity, gross item total, combined discount
                        ' (line discounts plus price-difference discounts), then the net amount.
                        ' The net amount includes VAT under "V" and excludes it under "E".
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "4" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(97).Item(strLanguageFld) + "</td>")
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TickGuestCount.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")

                        ' Both branches print the same gross and discount figures. Only the net
                        ' column switches between the with-VAT and before-VAT accumulator.
                        If TickVatType = "V" Then
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TotalTotalFood.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (dblTotalDiscountLineItem + dblDiscount).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscountWithVAT.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        Else
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TotalTotalFood.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (dblTotalDiscountLineItem + dblDiscount).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscount.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        End If
                        sbResult = sbResult.Append("<td></td>" & "</tr>")
                        ' The service-charge line appears only when the closing receipt has a
                        ' positive ServiceCharge.
                        If dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") > 0 Then
                            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(93).Item(strLanguageFld) + "</td>")
                            If TickVatType = "V" Then
                                ' Under "V" the service charge is shown with its VAT, e.g. 100 + 7
                                ' = 107.
                                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            Else
                                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("ServiceCharge")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            End If
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + TickVatType + "</td>" & "</tr>")

                            ' strClass was set from TransactionStatusID above, so only status-2
                            ' receipts add their service charge to the accumulators.
                            If strClass = "smallText" Then
                                ' With no transaction VAT, the service charge and its VAT go into
                                ' the with-VAT total and net sale only. The before-VAT and VAT
                                ' totals are left unchanged, and TotalAllSecondServiceCharge still
                                ' records the VAT part.
                                If dtTable.Rows(CurrentRow - 1).Item("TransactionVAT") = 0 Then
                                    dblTotalBeforeDiscountWithVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    TotalAllNetSale += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    TotalAllServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    TotalAllSecondServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                Else
                                    ' With transaction VAT present, the charge is split. The base
                                    ' goes to the before-VAT totals, its VAT to the VAT totals,
                                    ' and the sum to the with-VAT and net-sale totals.
                                    dblTotalBeforeDiscount += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge")
                                    dblTotalVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    dblTotalBeforeDiscountWithVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    TotalAllBeforeVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge")
                                    TotalAllVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    TotalAllNetSale += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    TotalAllServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                    TotalAllSecondServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                                End If
                            End If
                        End If
                        ' TransactionExemptVAT is optional in the input. When the column is
                        ' missing, the exempt amount is treated as 0 and no exempt line is
                        ' printed.
                        If dtTable.Columns.Contains("TransactionExemptVAT") Then
                            tmpExemptVAT = dtTable.Rows(CurrentRow - 1).Item("TransactionExemptVAT")
                        Else
                            tmpExemptVAT = 0
                        End If
                        If tmpExemptVAT <> 0 Then
                            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & GetLanguageText(dtAS, 143, strLanguageFld, "Exempt VAT") & "</td>")
                            ' The exempt amount is shown negated, e.g. 5 prints as -5.00 under the
                            ' configured format.
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (-tmpExemptVAT).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & "></td>" & "</tr>")
                            sbResult = sbResult.Append("<td></td>" & "</tr>")
                            ' Only status-2 receipts take the exempt amount off the before-VAT,
                            ' VAT, with-VAT and net-sale totals. Each affected total drops by the
                            ' full amount, e.g. 5 lowers both before-VAT and VAT by 5.
                            If dtTable.Rows(CurrentRow - 1).Item("TransactionStatusID") = 2 Then
                                dblTotalBeforeDiscount -= tmpExemptVAT
                                dblTotalVAT -= tmpExemptVAT
                                dblTotalBeforeDiscountWithVAT -= tmpExemptVAT
                                TotalAllBeforeVAT -= tmpExemptVAT
                                TotalAllVAT -= tmpExemptVAT
                                TotalAllNetSale -= tmpExemptVAT
                                TotalExemptVAT += tmpExemptVAT
                            End If
                        End If

                        ' The receipt's net line reuses the accumulators after the service-charge
                        ' and exempt adjustments above. It can therefore differ from the subtotal
                        ' line printed first.
                        sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(92).Item(strLanguageFld) + "</td>")
                        If TickVatType = "V" Then
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscountWithVAT.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        Else
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscount.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        End If
                        sbResult = sbResult.Append("<td></td>" & "</tr>")

                        ' TransactionVatable is summed report-wide from status-2 receipts only,
                        ' one value per receipt, taken from its last row.
                        If dtTable.Rows(CurrentRow - 1).Item("TransactionStatusID") = 2 Then
                            TotalAllVATable += dtTable.Rows(CurrentRow - 1).Item("TransactionVatable")
                        End If

                        sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "6" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "></td>")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "3" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "><hr size=" & Chr(34) & "0" & Chr(34) & "></td>")
                        sbResult = sbResult.Append("</tr>")
                        sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(29).Item(strLanguageFld) + "</td>")
                        If TickVatType = "V" Then
                            ' Under "E" the vatable amount is shown without VAT, e.g. vatable 107
                            ' and VAT 7 prints 100.
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("TransactionVatable")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        Else
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("TransactionVatable") - dtTable.Rows(CurrentRow - 1).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        End If
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + TickVatType + "</td>" & "</tr>")

                        sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(73).Item(strLanguageFld) + "</td>")
                        ' The receipt's VAT comes straight from the TransactionVAT column, not
                        ' from the summed line VAT in dblTotalVAT.
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        sbResult = sbResult.Append("<td></td>" & "</tr>")

                        sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "6" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "></td>")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "3" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "><hr size=" & Chr(34) & "0" & Chr(34) & "></td>")
                        sbResult = sbResult.Append("</tr>")

                        ' This writes out the payment rows collected for the closing receipt,
                        ' which the payment stage built up in DummySQLString.
                        sbResult = sbResult.Append(DummySQLString)

                        ' This builds the promotion note. The member promotion comes first, then
                        ' the staff promotion, separated by a line break only when the text so far
                        ' is not blank.
                        tmpMemberStaffDiscountPromotion = ""
                        If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("MemberPromotion")) Then
                            tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTable.Rows(CurrentRow - 1).Item("MemberPromotion") + " (" + dtTable.Rows(CurrentRow - 1).Item("MemberName") + ")")
                        End If
                        If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("StaffPromotion")) Then
                            If Trim(tmpMemberStaffDiscountPromotion) <> "" Then tmpMemberStaffDiscountPromotion += "<br>"
                            tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTable.Rows(CurrentRow - 1).Item("StaffPromotion") + " (" + dtTable.Rows(CurrentRow - 1).Item("StaffDiscountName") + ")")
                        End If

                        ' The outer joins keep voucher payments whose voucher detail or price
                        ' group is missing. Those rows then have null header or name fields.
                        ' tmpSysControlTID/CID still hold the closing receipt's key, because they
                        ' are updated only at the end of each iteration.
                        dtTotalVoucher = objDB.List("select a.*,b.VoucherHeader,b.TypeID,c.PromotionPriceName from PayByVoucher a left outer join voucherdetail b ON a.VoucherTypeID=b.VoucherTypeID left outer join PromotionPriceGroup c ON a.PriceGroupID=c.PriceGroupID where a.TransactionID=" & tmpSysControlTID.ToString & " AND a.ComputerID=" & tmpSysControlCID.ToString, objCnn)
                        If dtTotalVoucher.Rows.Count > 0 Then
                            If Trim(tmpMemberStaffDiscountPromotion) <> "" Then tmpMemberStaffDiscountPromotion += "<br>"
                            For i = 0 To dtTotalVoucher.Rows.Count - 1
                                If Not IsDBNull(dtTotalVoucher.Rows(i).Item("VoucherID")) Then
                                    ' Adding 1000000 and keeping the right six digits zero-pads
                                    ' the id. For example, VoucherID 42 gives 1000042 and then
                                    ' "000042", so the number reads "Header/000042". Ids of
                                    ' 1000000 or more are cut to their last six digits.
                                    tmpTypeReceivedVoucherID = dtTotalVoucher.Rows(i).Item("VoucherID") + 1000000
                                    strCouponVoucherNo = dtTotalVoucher.Rows(i).Item("VoucherHeader") + "/" + Right(tmpTypeReceivedVoucherID.ToString, 6)
                                    ' A comma separates each voucher after the first. The index
                                    ' check uses i, so this comma is added even if the first
                                    ' voucher row was skipped for a null VoucherID.
                                    If i > 0 Then tmpMemberStaffDiscountPromotion += ","
                                    ' A TypeID of 4 selects label row 107 for the voucher text.
                                    ' Any other TypeID selects row 108.
                                    If dtTotalVoucher.Rows(i).Item("TypeID") = 4 Then
                                        tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTotalVoucher.Rows(i).Item("PromotionPriceName") + " (" + dtAS.Rows(107).Item(strLanguageFld) + " " + strCouponVoucherNo + ")")
                                    Else
                                        tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTotalVoucher.Rows(i).Item("PromotionPriceName") + " (" + dtAS.Rows(108).Item(strLanguageFld) + " " + strCouponVoucherNo + ")")
                                    End If
                                End If
                                ' The ReferenceNo remark is appended for every voucher row that
                                ' has one, even when its VoucherID is null.
                                If Not IsDBNull(dtTotalVoucher.Rows(i).Item("ReferenceNo")) Then
                                    tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (" Remark: " + dtTotalVoucher.Rows(i).Item("ReferenceNo"))
                                End If
                            Next
                        End If
                        ' The promotion row is written only when some member, staff or voucher
                        ' text was collected.
                        If Trim(tmpMemberStaffDiscountPromotion) <> "" Then
                            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) + BGColor & Chr(34) & "><td></td>")
                            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "10" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & "> " + dtAS.Rows(106).Item(strLanguageFld) + " " + tmpMemberStaffDiscountPromotion + "</td></tr>")
                        End If
                        ' The received-by/voided-by row is always written, even when both names
                        ' are null and the cell is empty.
                        tmpReceivedVoided = ""
                        If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("ReceivedBy")) Then
                            tmpReceivedVoided = tmpReceivedVoided + (dtAS.Rows(109).Item(strLanguageFld) + " " + Trim(dtTable.Rows(CurrentRow - 1).Item("ReceivedBy")))
                        End If
                        If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("VoidedBy")) Then
                            tmpReceivedVoided = tmpReceivedVoided + (" : " + dtAS.Rows(110).Item(strLanguageFld) + " " + Trim(dtTable.Rows(CurrentRow - 1).Item("VoidedBy")))
                        End If
                        sbResult = sbResult.Append("<tr bgColor=" & Chr(34) + BGColor & Chr(34) & "><td></td>")
                        sbResult = sbResult.Append("<td colspan=" & Chr(34) & "10" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + tmpReceivedVoided + "</td></tr>")

                        ' The closing receipt's figures are added to the Total* sums. The
                        ' report-wide TotalAll* sums were already updated line by line.
                        TotalSubTotal += TotalTotalFood
                        TotalDiscount += dblDiscount
                        TotalItemDiscount += dblTotalDiscountLineItem
                        TotalServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge")
                        TotalBeforeDiscountWithVAT += dblTotalBeforeDiscountWithVAT
                        TotalBeforeDiscount += dblTotalBeforeDiscount
                        TotalVAT += dblTotalVAT
                    End If
                    If BGColor = "white" Then
                        BGColor = "white"
                    Else
                        BGColor = "white"
                    End If
                    ' This style is set for the new receipt's header row. Item lines then set
                    ' their own style.
                    If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                        strClass = "smallText"
                    Else
                        strClass = "smallRedText"
                    End If
                    ' Choosing the receipt prefix: rows with DocType 37 use their own
                    ' DocumentTypeHeader. Otherwise a StartRunning above 5 forces the "Running,N"
                    ' form. Failing that, the prefix comes from the row header when
                    ' FrontSystemType is 1, or from the DocType 35 / default back-office headers.
                    tmpDocHeader = ""
                    If dtTable.Rows(CurrentRow).Item("DocType") = 37 Then
                        If Not IsDBNull(dtTable.Rows(CurrentRow).Item("DocumentTypeHeader")) Then
                            tmpDocHeader = dtTable.Rows(CurrentRow).Item("DocumentTypeHeader")
                        End If
                    ElseIf dtSysControl.Rows(0).Item("FrontSystemType") = 1 Then
                        ' For example, a property value of 8 gives the header "Running,8", which
                        ' is passed to GetReceiptHeader like any other prefix.
                        If StartRunning > 5 Then
                            tmpDocHeader = "Running," & StartRunning.ToString
                        Else
                            If Not IsDBNull(dtTable.Rows(CurrentRow).Item("DocumentTypeHeader")) Then
                                tmpDocHeader = dtTable.Rows(CurrentRow).Item("DocumentTypeHeader")
                            End If
                        End If
                    Else
                        If StartRunning > 5 Then
                            tmpDocHeader = "Running," & StartRunning.ToString
                        Else
                            ' When FrontSystemType is not 1, DocType 35 rows use the language-1
                            ' back-office prefix and all other rows use the default prefix found
                            ' at start-up.
                            If dtTable.Rows(CurrentRow).Item("DocType") = 35 Then
                                tmpDocHeader = DocTypeBackOffice
                            Else
                                tmpDocHeader = DocType
                            End If
                        End If
                    End If
                    ' The receipt number is shown as "-" unless ReceiptID, ReceiptMonth and
                    ' ReceiptYear are all present. VB's Or evaluates all three checks.
                    If IsDBNull(dtTable.Rows(CurrentRow).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(CurrentRow).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(CurrentRow).Item("ReceiptYear")) Then
                        tmpReceiptNumber = "-"
                    Else
                        ' GetReceiptHeader combines the prefix with year, month and id to form the
                        ' printed receipt number.
                        tmpReceiptNumber = FormatDocNumber.GetReceiptHeader(tmpDocHeader, dtTable.Rows(CurrentRow).Item("ReceiptYear"), dtTable.Rows(CurrentRow).Item("ReceiptMonth"), dtTable.Rows(CurrentRow).Item("ReceiptID"))
                    End If
                    If tmpFullTaxInvoiceHeader <> "" Then
                        ' This finds a full-tax invoice with FullTaxStatus 2 linked to this
                        ' receipt's TransactionID and ComputerID. It takes the invoice's own
                        ' document header for the invoice's language and closing computer.
                        dtFullTaxInvoice = objDB.List("select * from orderfulltaxinvoicelink b left outer join ordertransactionfulltaxinvoice a ON b.FullTaxInvoiceID=a.FullTaxInvoiceID AND b.FullTaxInvoiceComputerID=a.FullTaxInvoiceComputerID left outer join DocumentType dt ON a.CloseComputerID=dt.ComputerID AND a.DocType=dt.DocumentTypeID AND dt.LangID=" & LangID.ToString & " where a.FullTaxStatus=2 AND b.TransactionID=" & dtTable.Rows(CurrentRow).Item("TransactionID").ToString & " AND b.ComputerID=" & dtTable.Rows(CurrentRow).Item("ComputerID").ToString, objCnn)
                        If dtFullTaxInvoice.Rows.Count > 0 Then
                            If Not IsDBNull(dtFullTaxInvoice.Rows(0).Item("DocumentTypeHeader")) Then
                                ' The lookup overwrites tmpFullTaxInvoiceHeader, so the value
                                ' tested at the top of this block for later receipts is the last
                                ' invoice header found.
                                tmpFullTaxInvoiceHeader = dtFullTaxInvoice.Rows(0).Item("DocumentTypeHeader")
                            Else
                                tmpFullTaxInvoiceHeader = ""
                            End If
                            ' The invoice number is shown in parentheses after the receipt number.
                            ' Only the first matching invoice row is used.
                            tmpFullTaxInvoiceNumber = " (" + FormatDocNumber.GetReceiptHeader(tmpFullTaxInvoiceHeader, dtFullTaxInvoice.Rows(0).Item("ReceiptYear"), dtFullTaxInvoice.Rows(0).Item("ReceiptMonth"), dtFullTaxInvoice.Rows(0).Item("ReceiptID")) + ") "
                        Else
                            tmpFullTaxInvoiceNumber = ""
                        End If
                    Else
                        tmpFullTaxInvoiceNumber = ""
                    End If
                    ' A horizontal rule separates receipts. It is left out before the first
                    ' receipt.
                    If CurrentRow <> 0 Then
                        sbResult = sbResult.Append("<tr><td colspan=" & Chr(34) & "11" & Chr(34) & " height=" & Chr(34) & "15" & Chr(34) & "><hr size=" & Chr(34) & "0" & Chr(34) & "></td></tr>")
                    End If
                    ' The member name takes priority over the transaction name. Each comes with
                    ' its own label row.
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("MemberName")) Then
                        tmpReceivedName = " " + dtAS.Rows(111).Item(strLanguageFld) + " " + dtTable.Rows(CurrentRow).Item("MemberName")
                    ElseIf Not IsDBNull(dtTable.Rows(CurrentRow).Item("TransactionName")) Then
                        tmpReceivedName = " " + dtAS.Rows(112).Item(strLanguageFld) + " " + dtTable.Rows(CurrentRow).Item("TransactionName")
                    Else
                        tmpReceivedName = ""
                    End If
                    ' Receipt header row: receipt number, any full-tax invoice number and paid
                    ' time on the left, customer name on the right.
                    sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & "><td></td><td colspan=" & Chr(34) & "4" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & tmpReceiptNumber & tmpFullTaxInvoiceNumber & " : " & DateTimeUtil.FormatDateTime(dtTable.Rows(CurrentRow).Item("PaidTime"), "DateAndTime", LangID, objCnn) & "</td><td colspan=" & Chr(34) & "5" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & tmpReceivedName & "</td><td></td>" & "</tr>")
                    ' The item counter restarts at 1 for each receipt and goes up after every
                    ' printed item line.
                    TotalCount = 1
                    ' These per-receipt resets must come after the previous footer has been
                    ' printed. Otherwise the previous receipt's totals would be lost or mixed into
                    ' this one.
                    dblDiscount = 0
                    dblTotalDiscountLineItem = 0
                    dblTotalBeforeDiscount = 0
                    dblTotalVAT = 0
                    dblTotalBeforeDiscountWithVAT = 0
                    TickGuestCount = 0
                    TotalTotalFood = 0

                    ' The payment lists and pending payment rows are cleared so that the new
                    ' receipt's payments are recorded from scratch.
                    strPayDetailID = ","
                    strComputerID = ","
                    strTransactionID = ","
                    DummySQLString = ""
                End If

                ' Item style: inside a status-2 receipt, a line with OrderStatusID 3 is red. Every
                ' line of a receipt with any other status is red.
                If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                    If (dtTable.Rows(CurrentRow).Item("OrderStatusID") = 3) Then
                        strClass = "smallRedText"
                    Else
                        strClass = "smallText"
                    End If
                Else
                    strClass = "smallRedText"
                End If
                sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                ' The number printed here is the position of the item in its receipt, e.g. "3)".
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TotalCount.ToString + ")" & "</td>")

                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("ProductCode")) Then
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtTable.Rows(CurrentRow).Item("ProductCode") & "</td>")
                Else
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & "-" & "</td>")
                End If

                ' Rows with a negative ProductSettype get a "**" suffix on the product name.
                If dtTable.Rows(CurrentRow).Item("ProductSettype") < 0 Then
                    strCheckBalanceText = "**"
                Else
                    strCheckBalanceText = ""
                End If

                ' OrderStatusID 3 appends label row 96 after any "**" marker.
                If dtTable.Rows(CurrentRow).Item("OrderStatusID") = 3 Then
                    strCheckBalanceText = strCheckBalanceText + (" " + dtAS.Rows(96).Item(strLanguageFld))
                End If
                ' The name falls back from ProductName to OtherFoodName and then to "-". The
                ' status suffix is added only in the ProductName case.
                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("ProductName")) Then
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtTable.Rows(CurrentRow).Item("ProductName") + strCheckBalanceText & "</td>")
                ElseIf Not IsDBNull(dtTable.Rows(CurrentRow).Item("OtherFoodName")) Then
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtTable.Rows(CurrentRow).Item("OtherFoodName") & "</td>")
                Else
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & "-" & "</td>")
                End If

                ' Price, quantity and line total are printed only when both RetailPrice and Amount
                ' are present. Otherwise the three cells show zero and nothing is added to the
                ' item totals.
                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(CurrentRow).Item("Amount")) Then

                    ' For status-2 receipts, lines with OrderStatusID 3 or 4 are left out of the
                    ' quantity count. For other receipts they are counted.
                    If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                        Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                            Case 3, 4
                            Case Else
                                ' Rows with a negative ProductSettype other than -4 are not
                                ' counted in the quantity. A ProductSettype of -4 or any
                                ' non-negative value is counted.
                                If Not (dtTable.Rows(CurrentRow).Item("ProductSettype") < 0 And dtTable.Rows(CurrentRow).Item("ProductSettype") <> -4) Then
                                    TickGuestCount += dtTable.Rows(CurrentRow).Item("Amount")
                                End If
                        End Select
                    Else
                        If Not (dtTable.Rows(CurrentRow).Item("ProductSettype") < 0 And dtTable.Rows(CurrentRow).Item("ProductSettype") <> -4) Then
                            TickGuestCount += dtTable.Rows(CurrentRow).Item("Amount")
                        End If
                    End If
                    ' Those same set rows print zero price and total and leave the quantity cell
                    ' empty, so they add nothing to the gross total.
                    If dtTable.Rows(CurrentRow).Item("ProductSettype") < 0 And dtTable.Rows(CurrentRow).Item("ProductSettype") <> -4 Then
                        TotalRetailTotalFood = 0
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (0).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & "></td>")
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (0).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                    Else
                        ' With VATType 2 the displayed unit price includes ProductVAT, e.g.
                        ' RetailPrice 100 and ProductVAT 7 give 107. With other VAT types the unit
                        ' price is RetailPrice alone.
                        If dtTable.Rows(CurrentRow).Item("VATType") = 2 Then
                            If Not IsDBNull(dtTable.Rows(CurrentRow).Item("ProductVAT")) Then
                                TotalRetailTotalFood = dtTable.Rows(CurrentRow).Item("RetailPrice") + dtTable.Rows(CurrentRow).Item("ProductVAT")
                            Else
                                TotalRetailTotalFood = dtTable.Rows(CurrentRow).Item("RetailPrice")
                            End If
                        Else
                            TotalRetailTotalFood = dtTable.Rows(CurrentRow).Item("RetailPrice")
                        End If
                        ' Under "V" the line total is the unit price times quantity, e.g. 107 × 2
                        ' = 214.
                        If TickVatType = "V" Then
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TotalRetailTotalFood.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow).Item("Amount")).ToString(FormatObject.QtyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(TotalRetailTotalFood * dtTable.Rows(CurrentRow).Item("Amount")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            ' Lines with OrderStatusID 3 or 4 add to the receipt's gross total
                            ' only when the receipt's status is not 2. Other lines always add, and
                            ' add to TotalAllSecondVATable too when the receipt has status 2.
                            Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                                Case 3, 4
                                    If (dtTable.Rows(CurrentRow).Item("TransactionStatusID") <> 2) Then
                                        TotalTotalFood += (TotalRetailTotalFood * dtTable.Rows(CurrentRow).Item("Amount"))
                                    End If
                                Case Else
                                    TotalTotalFood += (TotalRetailTotalFood * dtTable.Rows(CurrentRow).Item("Amount"))
                                    If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                                        TotalAllSecondVATable += TotalRetailTotalFood * dtTable.Rows(CurrentRow).Item("Amount")
                                    End If
                            End Select
                        Else
                            ' Under "E" the cells show the raw RetailPrice and RetailPrice ×
                            ' Amount, without ProductVAT.
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow).Item("RetailPrice")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow).Item("Amount")).ToString(FormatObject.QtyFormat, tmpCurrencyFormat) & "</td>")
                            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow).Item("RetailPrice") * dtTable.Rows(CurrentRow).Item("Amount")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                            ' This follows the same OrderStatusID rules as the "V" branch. The
                            ' Case Else sum uses RetailPrice, while the Case 3, 4 sum uses
                            ' TotalRetailTotalFood, which for VATType 2 includes ProductVAT.
                            Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                                Case 3, 4
                                    If (dtTable.Rows(CurrentRow).Item("TransactionStatusID") <> 2) Then
                                        TotalTotalFood += (TotalRetailTotalFood * dtTable.Rows(CurrentRow).Item("Amount"))
                                    End If
                                Case Else
                                    TotalTotalFood += (dtTable.Rows(CurrentRow).Item("RetailPrice") * dtTable.Rows(CurrentRow).Item("Amount"))
                                    If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                                        TotalAllSecondVATable += dtTable.Rows(CurrentRow).Item("RetailPrice") * dtTable.Rows(CurrentRow).Item("Amount")
                                    End If
                            End Select

                        End If
                    End If

                Else
                    ' Rows missing RetailPrice or Amount still fill the price, quantity and total
                    ' cells with zeros, so the columns stay aligned.
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (0.0).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (0.0).ToString(FormatObject.QtyFormat, tmpCurrencyFormat) & "</td>")
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (0.0).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                End If

                ' The price-difference discount is Amount × (RetailPrice − Price), e.g. 2 × (100 −
                ' 90) = 20. Set rows (negative ProductSettype other than -4) get none.
                tmpDiscount = 0
                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(CurrentRow).Item("Price")) Then
                    If dtTable.Rows(CurrentRow).Item("ProductSettype") < 0 And dtTable.Rows(CurrentRow).Item("ProductSettype") <> -4 Then
                    Else
                        tmpDiscount = dtTable.Rows(CurrentRow).Item("Amount") * (dtTable.Rows(CurrentRow).Item("RetailPrice") - dtTable.Rows(CurrentRow).Item("Price"))
                        ' Lines with OrderStatusID 3 or 4 add their price discount to the receipt
                        ' only when the receipt's status is not 2. Only non-3/4 lines of status-2
                        ' receipts reach TotalAllDiscount.
                        Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                            Case 3, 4
                                If (dtTable.Rows(CurrentRow).Item("TransactionStatusID") <> 2) Then
                                    dblDiscount += tmpDiscount
                                End If
                            Case Else
                                dblDiscount += tmpDiscount
                                If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                                    TotalAllDiscount += tmpDiscount
                                End If
                        End Select
                    End If
                End If

                tmpItemDiscount = 0
                ' For status-2 receipts, each non-null line discount is added to the line's
                ' discount and to its bucket in TotalDiscountType. The buckets are filled even for
                ' lines with OrderStatusID 3 or 4, which are kept out of the receipt and report
                ' line-discount totals.
                If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("MemberDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("MemberDiscount")
                        TotalDiscountType(2) += dtTable.Rows(CurrentRow).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("StaffDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("StaffDiscount")
                        TotalDiscountType(3) += dtTable.Rows(CurrentRow).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("CouponDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("CouponDiscount")
                        TotalDiscountType(4) += dtTable.Rows(CurrentRow).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("OPercentDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("OPercentDiscount")
                        ' OPercentDiscount, EachProductOtherDiscount and CompensateOtherDiscount
                        ' all go into bucket 6.
                        TotalDiscountType(6) += dtTable.Rows(CurrentRow).Item("OPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("EachProductOtherDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("EachProductOtherDiscount")
                        TotalDiscountType(6) += dtTable.Rows(CurrentRow).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("VoucherDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("VoucherDiscount")
                        TotalDiscountType(5) += dtTable.Rows(CurrentRow).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("CompensateOtherDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("CompensateOtherDiscount")
                        TotalDiscountType(6) += dtTable.Rows(CurrentRow).Item("CompensateOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("PricePromotionDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("PricePromotionDiscount")
                        TotalDiscountType(1) += dtTable.Rows(CurrentRow).Item("PricePromotionDiscount")
                    End If
                    ' Lines with OrderStatusID 3 or 4 still show their discount in the line cell,
                    ' but it is not added to the receipt or report totals.
                    Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                        Case 3, 4
                        Case Else
                            dblTotalDiscountLineItem += tmpItemDiscount
                            TotalAllLineDiscount += tmpItemDiscount
                    End Select
                Else
                    ' For receipts with other statuses, the same discount columns are summed into
                    ' the receipt total only. No bucket or report-wide sum is touched.
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("MemberDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("StaffDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("CouponDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("OPercentDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("OPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("EachProductOtherDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("VoucherDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("CompensateOtherDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("CompensateOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("PricePromotionDiscount")) Then
                        tmpItemDiscount += dtTable.Rows(CurrentRow).Item("PricePromotionDiscount")
                    End If
                    dblTotalDiscountLineItem += tmpItemDiscount
                End If
                ' The discount cell shows line discounts plus the price-difference discount, e.g.
                ' 5 + 20 = 25.
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (tmpItemDiscount + tmpDiscount).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")

                ' SalePriceBeforeVAT goes into the receipt's before-VAT total. For status-2
                ' receipts it also goes into TotalAllBeforeVAT, except for lines with
                ' OrderStatusID 3 or 4.
                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT")) Then
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("ProductVAT")) Then
                        tmpChangeCurrency = dtTable.Rows(CurrentRow).Item("ProductVAT") - Math.Round(dtTable.Rows(CurrentRow).Item("ProductVAT"), 2)
                    Else
                        tmpChangeCurrency = 0
                    End If
                    If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                        Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                            Case 3, 4
                            Case Else
                                dblTotalBeforeDiscount += dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT")
                                TotalAllBeforeVAT += dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT")
                        End Select
                    Else
                        dblTotalBeforeDiscount += dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT")
                    End If

                End If
                ' ProductVAT follows the same rules into dblTotalVAT and TotalAllVAT.
                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("ProductVAT")) Then
                    If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                        Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                            Case 3, 4
                            Case Else
                                dblTotalVAT += dtTable.Rows(CurrentRow).Item("ProductVAT")
                                TotalAllVAT += dtTable.Rows(CurrentRow).Item("ProductVAT")
                        End Select
                    Else
                        dblTotalVAT += dtTable.Rows(CurrentRow).Item("ProductVAT")
                    End If
                End If
                ' Both columns are needed for the net cell. Under "V" it shows base + VAT, e.g.
                ' 93.46 + 6.54 = 100.00, and under "E" it shows the base alone.
                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(CurrentRow).Item("ProductVAT")) Then
                    If TickVatType = "V" Then
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT") + dtTable.Rows(CurrentRow).Item("ProductVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                    Else
                        sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                    End If
                    ' The with-VAT receipt total and the report net sale follow the same status
                    ' and OrderStatusID rules as the before-VAT sums.
                    If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                        Select Case dtTable.Rows(CurrentRow).Item("OrderStatusID")
                            Case 3, 4
                            Case Else
                                dblTotalBeforeDiscountWithVAT += dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT") + dtTable.Rows(CurrentRow).Item("ProductVAT")
                                TotalAllNetSale += dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT") + dtTable.Rows(CurrentRow).Item("ProductVAT")
                        End Select
                    Else
                        dblTotalBeforeDiscountWithVAT += dtTable.Rows(CurrentRow).Item("SalePriceBeforeVAT") + dtTable.Rows(CurrentRow).Item("ProductVAT")
                    End If
                Else
                    ' When either column is null, the net cell shows zero in quantity format and
                    ' nothing is added to any total.
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (0).ToString(FormatObject.QtyFormat, tmpCurrencyFormat) & "</td>")
                End If

                ' Per-line VAT flag: 0 prints "N", 1 prints "V", and any other value prints "E".
                If dtTable.Rows(CurrentRow).Item("VATType") = 0 Then
                    tmpVATType = "N"
                ElseIf dtTable.Rows(CurrentRow).Item("VATType") = 1 Then
                    tmpVATType = "V"
                Else
                    tmpVATType = "E"
                End If
                sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + tmpVATType + "</td>")
                sbResult = sbResult.Append("</tr>")

                TotalCount = TotalCount + 1
            End If

            ' Payment stage, run for every input row. The ids are wrapped in commas so that a
            ' search for ",7," cannot match inside ",17,".
            tmpPayDetailID = "," & dtTable.Rows(CurrentRow).Item("PayDetailID").ToString + ","
            tmpComputerID = "," & dtTable.Rows(CurrentRow).Item("ComputerID").ToString + ","
            tmpTransactionID = "," & dtTable.Rows(CurrentRow).Item("TransactionID").ToString + ","
            ' The payment is output only if at least one of its PayDetailID, ComputerID or
            ' TransactionID is not yet in its list. Each of the three is checked against its own
            ' list separately. For example, lists ",5,", ",1,", ",88," skip a row with ids 5, 1,
            ' 88.
            If Not (strPayDetailID.IndexOf(tmpPayDetailID) <> -1 And strComputerID.IndexOf(tmpComputerID) <> -1 And strTransactionID.IndexOf(tmpTransactionID) <> -1) Then
                tmpCCGroupName = ""
                If Not IsDBNull(dtTable.Rows(CurrentRow).Item("CCGroupName")) Then
                    tmpCCGroupName = " (" + Trim(dtTable.Rows(CurrentRow).Item("CCGroupName")) + ")"
                End If
                ' Card payments (PayTypeID 2) add card number, expiry and bank/type after the card
                ' group name. The VB And evaluates every condition, so ExpireMonth and ExpireYear
                ' are compared even when CreditCardNo is null.
                If dtTable.Rows(CurrentRow).Item("PayTypeID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("CreditCardNo")) And dtTable.Rows(CurrentRow).Item("ExpireMonth") <> 0 And dtTable.Rows(CurrentRow).Item("ExpireYear") <> 0 And Not IsDBNull(dtTable.Rows(CurrentRow).Item("CCBankName")) And Not IsDBNull(dtTable.Rows(CurrentRow).Item("CCTypeName")) Then
                        tmpCCGroupName = tmpCCGroupName + ("<br>(" + Trim(dtTable.Rows(CurrentRow).Item("CreditCardNo")) + " " + dtTable.Rows(CurrentRow).Item("ExpireMonth").ToString + "/" + dtTable.Rows(CurrentRow).Item("ExpireYear").ToString + " Bank:" + dtTable.Rows(CurrentRow).Item("CCBankName") + " Type:" + dtTable.Rows(CurrentRow).Item("CCTypeName") + ")")
                    End If
                Else
                    ' For other pay types, a non-blank PaidByName replaces the group text rather
                    ' than adding to it.
                    If Not IsDBNull(dtTable.Rows(CurrentRow).Item("PaidByName")) Then
                        If Trim(dtTable.Rows(CurrentRow).Item("PaidByName")) <> "" Then
                            tmpCCGroupName = "<BR>(" + Trim(dtTable.Rows(CurrentRow).Item("PaidByName")) + ")"
                        End If
                    End If
                End If
                ' In a status-2 receipt the payment row uses the normal style, whatever style the
                ' item line left in strClass. Otherwise the current strClass carries over.
                If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                    strClass = "smallText"
                End If

                ' Recording the ids here prevents the same payment from being output again when
                ' later rows of the receipt repeat it.
                strPayDetailID += dtTable.Rows(CurrentRow).Item("PayDetailID").ToString + ","
                strComputerID += dtTable.Rows(CurrentRow).Item("ComputerID").ToString + ","
                strTransactionID += dtTable.Rows(CurrentRow).Item("TransactionID").ToString + ","
                ' Payment rows are held in DummySQLString and written only when the receipt's
                ' footer is printed, after its totals.
                DummySQLString = DummySQLString + "<tr bgColor=" & Chr(34) + BGColor & Chr(34) & ">"
                DummySQLString = DummySQLString + ("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + dtAS.Rows(113).Item(strLanguageFld) + " " + dtTable.Rows(CurrentRow).Item("PayType") + tmpCCGroupName + "</td>")
                DummySQLString = DummySQLString + "<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + CDbl(dtTable.Rows(CurrentRow).Item("AmountPaid")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>"
                DummySQLString = DummySQLString + "<td></td>" + "</tr>"
                ' Only status-2 receipts feed DummyPayment, which the summary groups later.
                ' Payments of other receipts appear in the detail only.
                If dtTable.Rows(CurrentRow).Item("TransactionStatusID") = 2 Then
                    ' Only the pay type name is quoted and escaped. The other values are put in as
                    ' their ToString text, so they must be non-null numerics that MySQL accepts as
                    ' literals.
                    strSQL = "insert into DummyPayment (PayTypeID,PayTypeName,PayAmount,PaymentVAT,IsSale, IsVAT, PrepaidDiscountPercent,IsOtherReceipt) values (" _
                    + dtTable.Rows(CurrentRow).Item("PayTypeID").ToString + ",'" + MySqlHelper.EscapeString(Trim(dtTable.Rows(CurrentRow).Item("PayType"))) _
                    + "'," + dtTable.Rows(CurrentRow).Item("AmountPaid").ToString + "," + dtTable.Rows(CurrentRow).Item("AmountPaidVAT").ToString + "," + dtTable.Rows(CurrentRow).Item("IsSale").ToString + "," + dtTable.Rows(CurrentRow).Item("IsVAT").ToString _
                    + "," + dtTable.Rows(CurrentRow).Item("PrepaidDiscountPercent").ToString _
                    + "," + dtTable.Rows(CurrentRow).Item("IsOtherReceipt").ToString + ")"
                    objDB.sqlExecute(strSQL, objCnn)
                End If
            End If

            ' The key is stored after all stages, so the next row compares against this row and
            ' the footer voucher query sees the finished receipt's TID/CID.
            tmpSysControlTID = dtTable.Rows(CurrentRow).Item("TID")
            tmpSysControlCID = dtTable.Rows(CurrentRow).Item("CID")
            tmpSysControlOID = dtTable.Rows(CurrentRow).Item("OID")

            tmpSysControlSaleDate = dtTable.Rows(CurrentRow).Item("SaleDate")
        Next

        ' TotalCount stays 0 only when dtTable has no rows. Otherwise the last receipt, which has
        ' no following header to trigger its footer, is closed here.
        If TotalCount > 0 Then
            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
            ' After the For loop, CurrentRow equals Rows.Count, so CurrentRow - 1 is the last
            ' input row, which belongs to the final receipt.
            If dtTable.Rows(CurrentRow - 1).Item("TransactionStatusID") = 2 Then
                strClass = "smallText"
            Else
                strClass = "smallRedText"
            End If
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "4" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(97).Item(strLanguageFld) + "</td>")
            ' In this final footer the quantity is formatted with QtyFormat. The in-loop footer
            ' uses CurrencyFormat.
            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TickGuestCount.ToString(FormatObject.QtyFormat, tmpCurrencyFormat) & "</td>")

            If TickVatType = "V" Then
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TotalTotalFood.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (dblTotalDiscountLineItem + dblDiscount).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscountWithVAT.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
            Else
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & TotalTotalFood.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (dblTotalDiscountLineItem + dblDiscount).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscount.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
            End If
            sbResult = sbResult.Append("<td></td>" & "</tr>")
            ' The service charge is handled as in the in-loop footer, except that the status is
            ' tested directly on the row rather than through strClass.
            If dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") > 0 Then
                sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(93).Item(strLanguageFld) + "</td>")
                If TickVatType = "V" Then
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                Else
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("ServiceCharge")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                End If
                sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + TickVatType + "</td></tr>")

                sbResult = sbResult.Append("<td></td>" & "</tr>")

                ' A status-2 receipt with zero TransactionVAT adds its full service charge to net
                ' sale. Otherwise the charge is split into base and VAT, as before.
                If dtTable.Rows(CurrentRow - 1).Item("TransactionStatusID") = 2 Then
                    If dtTable.Rows(CurrentRow - 1).Item("TransactionVAT") = 0 Then
                        dblTotalBeforeDiscountWithVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        TotalAllNetSale += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        TotalAllServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        TotalAllSecondServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                    Else
                        dblTotalBeforeDiscount += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge")
                        dblTotalVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        dblTotalBeforeDiscountWithVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        TotalAllBeforeVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge")
                        TotalAllVAT += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        TotalAllNetSale += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        TotalAllServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceCharge") + dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                        TotalAllSecondServiceCharge += dtTable.Rows(CurrentRow - 1).Item("ServiceChargeVAT")
                    End If
                End If
            End If
            ' This handles the exempt VAT of the last receipt with the same subtraction rules as
            ' the in-loop footer.
            If dtTable.Columns.Contains("TransactionExemptVAT") Then
                tmpExemptVAT = dtTable.Rows(CurrentRow - 1).Item("TransactionExemptVAT")
            Else
                tmpExemptVAT = 0
            End If
            If tmpExemptVAT <> 0 Then
                sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
                sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & GetLanguageText(dtAS, 143, strLanguageFld, "Exempt VAT") & "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & (-tmpExemptVAT).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & "></td>" & "</tr>")
                sbResult = sbResult.Append("<td></td>" & "</tr>")
                If dtTable.Rows(CurrentRow - 1).Item("TransactionStatusID") = 2 Then
                    dblTotalBeforeDiscount -= tmpExemptVAT
                    dblTotalVAT -= tmpExemptVAT
                    dblTotalBeforeDiscountWithVAT -= tmpExemptVAT
                    TotalAllBeforeVAT -= tmpExemptVAT
                    TotalAllVAT -= tmpExemptVAT
                    TotalAllNetSale -= tmpExemptVAT
                    TotalExemptVAT += tmpExemptVAT
                End If
            End If
            ' The final receipt's net line uses the accumulators after the service-charge and
            ' exempt adjustments.
            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(92).Item(strLanguageFld) + "</td>")

            If TickVatType = "V" Then
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscountWithVAT.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
            Else
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dblTotalBeforeDiscount.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
            End If

            sbResult = sbResult.Append("<td></td>" & "</tr>")
            ' The last receipt's vatable amount joins the report-wide total only if its status is
            ' 2.
            If dtTable.Rows(CurrentRow - 1).Item("TransactionStatusID") = 2 Then
                TotalAllVATable += dtTable.Rows(CurrentRow - 1).Item("TransactionVatable")
            End If

            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "6" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "></td>")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "3" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "><hr size=" & Chr(34) & "0" & Chr(34) & "></td>")
            sbResult = sbResult.Append("</tr>")

            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(29).Item(strLanguageFld) + "</td>")
            If TickVatType = "V" Then
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("TransactionVatable")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
            Else
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("TransactionVatable") - dtTable.Rows(CurrentRow - 1).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
            End If
            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + TickVatType + "</td>" & "</tr>")

            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "7" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & dtAS.Rows(73).Item(strLanguageFld) + "</td>")
            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" & CDbl(dtTable.Rows(CurrentRow - 1).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
            sbResult = sbResult.Append("<td></td>" & "</tr>")

            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & BGColor & Chr(34) & ">")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "6" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "></td>")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "3" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & "text" & Chr(34) & "><hr size=" & Chr(34) & "0" & Chr(34) & "></td>")
            sbResult = sbResult.Append("</tr>")

            ' This writes out the last receipt's pending payment rows.
            sbResult = sbResult.Append(DummySQLString)
            tmpMemberStaffDiscountPromotion = ""
            If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("MemberPromotion")) Then
                tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTable.Rows(CurrentRow - 1).Item("MemberPromotion") + " (" + dtTable.Rows(CurrentRow - 1).Item("MemberName") + ")")
            End If
            If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("StaffPromotion")) Then
                If Trim(tmpMemberStaffDiscountPromotion) <> "" Then tmpMemberStaffDiscountPromotion += "<br>"
                tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTable.Rows(CurrentRow - 1).Item("StaffPromotion") + " (" + dtTable.Rows(CurrentRow - 1).Item("StaffDiscountName") + ")")
            End If

            ' Unlike the in-loop query, this one uses inner joins, so voucher rows without a
            ' matching voucherdetail and PromotionPriceGroup row are dropped here.
            dtTotalVoucher = objDB.List("select a.*,b.VoucherHeader,b.TypeID,c.PromotionPriceName from PayByVoucher a, voucherdetail b, PromotionPriceGroup c where a.VoucherTypeID=b.VoucherTypeID AND a.PriceGroupID=c.PriceGroupID AND a.TransactionID=" & tmpSysControlTID.ToString & " AND a.ComputerID=" & tmpSysControlCID.ToString, objCnn)
            If dtTotalVoucher.Rows.Count > 0 Then
                If Trim(tmpMemberStaffDiscountPromotion) <> "" Then tmpMemberStaffDiscountPromotion += "<br>"
                For i = 0 To dtTotalVoucher.Rows.Count - 1
                    ' This block checks CouponVoucherNo and prints it as stored, instead of
                    ' building the number from VoucherID as the in-loop footer does.
                    If Not IsDBNull(dtTotalVoucher.Rows(i).Item("CouponVoucherNo")) Then
                        tmpTypeReceivedVoucherID = dtTotalVoucher.Rows(i).Item("VoucherID") + 1000000
                        strCouponVoucherNo = dtTotalVoucher.Rows(i).Item("CouponVoucherNo")
                        If i > 0 Then tmpMemberStaffDiscountPromotion += ","
                        If dtTotalVoucher.Rows(i).Item("TypeID") = 4 Then
                            tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTotalVoucher.Rows(i).Item("PromotionPriceName") + " (" + dtAS.Rows(107).Item(strLanguageFld) + " " + strCouponVoucherNo + ")")
                        Else
                            tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (dtTotalVoucher.Rows(i).Item("PromotionPriceName") + " (" + dtAS.Rows(108).Item(strLanguageFld) + " " + strCouponVoucherNo + ")")
                        End If
                    End If
                    If Not IsDBNull(dtTotalVoucher.Rows(i).Item("ReferenceNo")) Then
                        tmpMemberStaffDiscountPromotion = tmpMemberStaffDiscountPromotion + (" Remark: " + dtTotalVoucher.Rows(i).Item("ReferenceNo"))
                    End If
                Next
            End If
            ' The last receipt's promotion and received/voided rows follow, then a closing rule.
            If Trim(tmpMemberStaffDiscountPromotion) <> "" Then
                sbResult = sbResult.Append("<tr bgColor=" & Chr(34) + BGColor & Chr(34) & "><td></td>")
                sbResult = sbResult.Append("<td colspan=" & Chr(34) & "10" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & "> " + dtAS.Rows(106).Item(strLanguageFld) + " " + tmpMemberStaffDiscountPromotion + "</td></tr>")
            End If
            tmpReceivedVoided = ""
            If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("ReceivedBy")) Then
                tmpReceivedVoided = tmpReceivedVoided + (dtAS.Rows(109).Item(strLanguageFld) + " " + Trim(dtTable.Rows(CurrentRow - 1).Item("ReceivedBy")))
            End If
            If Not IsDBNull(dtTable.Rows(CurrentRow - 1).Item("VoidedBy")) Then
                tmpReceivedVoided = tmpReceivedVoided + (" : " + dtAS.Rows(110).Item(strLanguageFld) + " " + Trim(dtTable.Rows(CurrentRow - 1).Item("VoidedBy")))
            End If
            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) + BGColor & Chr(34) & "><td></td>")
            sbResult = sbResult.Append("<td colspan=" & Chr(34) & "10" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strClass & Chr(34) & ">" + tmpReceivedVoided + "</td></tr>")

            sbResult = sbResult.Append("<tr><td colspan=" & Chr(34) & "11" & Chr(34) & " height=" & Chr(34) & "15" & Chr(34) & "><hr size=" & Chr(34) & "0" & Chr(34) & "></td></tr>")
        End If

        ' This closes the detail table, which the caller opened.
        sbResult = sbResult.Append("</table>")

        ' The grand-total table appears only when some status-2 line or service charge added a
        ' positive before-VAT amount.
        If TotalAllBeforeVAT > 0 Then
            sbResult = sbResult.Append("<table border=" & Chr(34) & "1" & Chr(34) & " cellpadding=" & Chr(34) & "4" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " style=" & Chr(34) & "border-collapse:collapse;" & Chr(34) & ">")
            sbResult = sbResult.Append("<tr><td colspan=" & Chr(34) & "8" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & "tdHeader" & Chr(34) & " bgColor=" & Chr(34) & AdminBGColor & Chr(34) & ">" + dtAS.Rows(114).Item(strLanguageFld) + "</td></tr>")

            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & "white" & Chr(34) & ">")

            ' Header cells come from label rows 115, 116, 93, 117, 29 and 30. An exempt-VAT column
            ' is inserted only when any exempt amount was recorded, so the header and value rows
            ' keep the same cell count.
            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + dtAS.Rows(115).Item(strLanguageFld) + "</td>")
            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + dtAS.Rows(116).Item(strLanguageFld) + "</td>")
            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + dtAS.Rows(93).Item(strLanguageFld) + " (" + TickVatType + ")" + "</td>")
            If TotalExemptVAT <> 0 Then
                sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + GetLanguageText(dtAS, 143, strLanguageFld, "Exempt VAT") + "</td>")
            End If
            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + dtAS.Rows(117).Item(strLanguageFld) + "</td>")
            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + dtAS.Rows(29).Item(strLanguageFld) + " (" + TickVatType + ")" + "</td>")
            sbResult = sbResult.Append("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + dtAS.Rows(30).Item(strLanguageFld) + "</td>")

            sbResult = sbResult.Append("</tr>")

            sbResult = sbResult.Append("<tr bgColor=" & Chr(34) & "white" & Chr(34) & ">")
            ' Both branches print TotalAllSecondVATable unchanged. That sum already follows the
            ' VAT mode, because the item loop added VAT-inclusive or raw prices according to
            ' TickVatType.
            If TickVatType = "V" Then
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + TotalAllSecondVATable.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
            Else
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + TotalAllSecondVATable.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
            End If

            ' The total discount is price-difference discounts plus line discounts from status-2
            ' receipts.
            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + (TotalAllDiscount + TotalAllLineDiscount).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
            If TickVatType = "V" Then
                ' Under "V" the service charge, net sale and vatable totals are shown as
                ' accumulated, with VAT included.
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + TotalAllServiceCharge.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
                If TotalExemptVAT <> 0 Then
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & (-TotalExemptVAT).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                End If
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + TotalAllNetSale.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + TotalAllVATable.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
            Else
                ' Under "E" the VAT is taken off each figure. For example, a service charge of 107
                ' with 7 VAT shows 100, and a net sale of 1070 with 70 VAT shows 1000.
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + (TotalAllServiceCharge - TotalAllSecondServiceCharge).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
                If TotalExemptVAT <> 0 Then
                    sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & (-TotalExemptVAT).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) & "</td>")
                End If
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + (TotalAllNetSale - TotalAllVAT).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
                sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + (TotalAllVATable - TotalAllVAT).ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
            End If
            ' The VAT cell shows TotalAllVAT, which already has exempt amounts subtracted.
            sbResult = sbResult.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" + TotalAllVAT.ToString(FormatObject.CurrencyFormat, tmpCurrencyFormat) + "</td>")
            sbResult = sbResult.Append("</tr>")

        End If
        ' This closes the grand-total table.
        sbResult = sbResult.Append("</table>")

        ' When DisplaySummary is true, DummyPayment must already exist on this connection with the
        ' columns inserted above. It is dropped after use, and otherwise stays in place.
        If DisplaySummary Then
            ' Payments are grouped by type, name and the three flags. The prepaid discount for
            ' each row is rounded to 2 decimals before summing, e.g. 250 at 10% gives 25.00.
            dtPrefix1 = objDB.List("SELECT PayTypeID,PayTypeName,SUM(PayAmount) AS TotalPay,SUM(Round(PayAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(PaymentVAT) AS TotalVAT, IsSale,IsVAT,IsOtherReceipt FROM DummyPayment GROUP BY PayTypeID,PayTypeName,IsSale,IsVAT,IsOtherReceipt ORDER BY PayTypeID,PayTypeName,IsSale DESC", objCnn)
            ' Price-difference discounts are added to the price-promotion bucket before the
            ' buckets are passed on.
            TotalDiscountType(1) += TotalAllDiscount
            ' Bucket 0 carries the overall discount: all price-difference discounts plus all line
            ' discounts.
            TotalDiscountType(0) = TotalAllDiscount + TotalAllLineDiscount
            ' The summary receives the report-wide net sale, vatable and VAT totals, the grouped
            ' payment table and the discount buckets. Its HTML is appended after the grand-total
            ' table.
            strSummary = SaleReportSummaryNew(TotalAllNetSale, TotalAllSecondVATable, dblTotalCash, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, TotalAllVAT, TotalAllNetSale, dblTotalCredit, dtPrefix1, PayByCreditMoney, TotalDiscountType, True, False, LangID, LangPath, "", objCnn)
            sbResult = sbResult.Append(strSummary)
            ' DummyPayment is dropped after the summary has read it.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment", objCnn)
        End If
        ' The result holds the detail rows, the grand-total table and, when requested, the summary
        ' HTML.
        Return sbResult.ToString
    End Function

End Class
