' Builds the body rows of a sales-by-product-group report as one HTML string of <tr> elements.
' There is one row per shop when ShopID is 0, one per transaction when a single shop is viewed
' with ViewOption 1, and one per sale date otherwise. dtTable holds several rows per transaction,
' one per product group; each transaction is read once, when its TransactionKey first appears.
' ColumnData fixes the group columns, and PayTypeList and CCTypeList fix the payment columns,
' while PayTypeData, CCTypeData and VoidData are matched to rows by TransactionKey. Grand totals
' feed the closing footer row, and per-session totals are reset at each session header and passed
' to GenSubSaleReportByGroup.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Text
Imports System.Configuration
Imports pRoMiSeUtil.Util
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports ProgramProperty.ProgramProperty

Imports POSMySQL.GlobalFunctions
Imports POSMySQL.ShopProfile

Imports POSDB.SQLFrontClass
Imports POSBackoffice
Imports MySql.Data.MySqlClient
Imports PreGenData

Partial Public Class GenReports

    ''' <summary>
    ''' Returns only &lt;tr&gt; markup, so the caller supplies the table and header. It expects all
    ''' dtTable rows of one transaction to be adjacent, and in ViewOption 1 all rows of one
    ''' SessionKey to be adjacent, because both keys are compared only with the previous row. The
    ''' number of cells in each row follows ColumnData, PayTypeList and CCTypeList, so the caller's
    ''' header must be built from the same tables in the same order.
    ''' </summary>
    Public Function GenSaleReportByGroup(ByVal ColSpan As Integer, _
                                       ByVal GrayBGColor As String, _
                                       ByVal AdminBGColor As String, _
                                       ByVal ShopID As Integer, _
                                       ByVal ViewOption As Integer, _
                                       ByVal StartDate As String, _
                                       ByVal EndDate As String, _
                                       ByVal ColumnData As DataTable, _
                                       ByVal dtTable As DataTable, _
                                       ByVal PayTypeList As DataTable, _
                                       ByVal PayTypeData As DataTable, _
                                       ByVal CCTypeList As DataTable, _
                                       ByVal CCTypeData As DataTable, _
                                       ByVal VoidData As DataTable, _
                                       ByVal ReportDate As String, _
                                       ByVal LangID As Integer, _
                                       ByVal LangPath As String, _
                                       ByVal objCnn As MySqlConnection) As String

        ' ds is not read here; it is only passed on to GenSubSaleReportByGroup. objFormatNumber is
        ' built from FormatObject.CultureString and is the culture used for every currency,
        ' quantity and time string below.
        Dim ds As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim objFormatNumber As New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim rowPay() As DataRow
        Dim isTitleNotDisplay As Boolean
        Dim isTitleCreditNotDisplay As Boolean
        Dim isColumnFound, isPayFound As Boolean
        Dim CCData() As DataRow
        Dim VoidRow() As DataRow
        Dim PriceWithVat As Double
        ' Grand totals for the footer row. They are accumulated only from transactions whose
        ' TransactionStatusID is 2.
        Dim SubTotal, SubDisAmt, DisAmt, ServiceChargeAmt, ServiceChargeVATAmt, TotalTotalAmount, TotalAmountPerDay As Double
        ' Names ending in Default are per-session totals. They are cleared at each session header
        ' and sent to GenSubSaleReportByGroup, so they stay at zero outside ViewOption 1 with a
        ' single shop.
        Dim SubTotalDefault, ServiceChargeDefault, TotalBillDefault, TotalCusDefault, TotalVATDefault As Double
        Dim PriceNoVat As Double = 0
        Dim TotalBillAll As Integer
        Dim TotalCusAll As Integer
        Dim TotalVatable, TotalVatableDefault, TotalVATAll As Double
        Dim TotalPayAll, TotalDiscountPay, CurrentTotalAmount As Double
        Dim RetailPrice As Double
        Dim BarcodeString, ItemString, PrepaidDiscountPercent As String
        ' PayTypeAmount and TotalSaleItemPay are indexed like PayTypeList rows, and CCTypeAmount
        ' like CCTypeList rows. The same index must be used when filling them in the row loop and
        ' when printing them in the footer.
        Dim PayTypeAmount(), CCTypeAmount(), TotalSaleItemPay() As Double
        Dim DocTypeList As New StringBuilder
        Dim DocType As String
        Dim DiscountValue As String
        Dim y As Integer
        Dim ThisSubPayment() As Double
        ' TotalRowPay, TotalRowCCPay and RowNotDisplay are per-row payment sums and are cleared
        ' before each transaction's payment cells.
        Dim TotalRowPay, TotalRowCCPay, RowNotDisplay, SubService, TotalNotDisplay, SubTotalNotDisplay As Double
        Dim TotalVoidAmt As Double
        Dim SubVatAmt As Double
        Dim TotalVoidNo As Double
        Dim BGColor As String
        Dim TotalSaleNet, TotalSaleNetDefault As Double
        SubTotal = 0
        SubDisAmt = 0
        ServiceChargeAmt = 0
        TotalSaleNet = 0
        TotalVatable = 0
        TotalVATAll = 0
        TotalTotalAmount = 0
        TotalBillAll = 0
        TotalCusAll = 0
        TotalVoidNo = 0
        TotalRowPay = 0
        RowNotDisplay = 0
        TotalRowCCPay = 0
        TotalPayAll = 0
        TotalDiscountPay = 0
        ServiceChargeVATAmt = 0
        TotalVoidAmt = 0
        TotalAmountPerDay = 0
        isTitleCreditNotDisplay = False
        isTitleNotDisplay = False
        ReDim ThisSubPayment(7)
        ' With an empty list, ReDim to -1 gives a zero-length array, so the loops over these
        ' arrays simply do not run.
        ReDim PayTypeAmount(PayTypeList.Rows.Count - 1)
        ReDim CCTypeAmount(CCTypeList.Rows.Count - 1)
        ReDim TotalSaleItemPay(PayTypeList.Rows.Count - 1)
        Dim k As Integer
        Dim cultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Clears the per-pay-type accumulators. It also switches on the extra pay-minus-discount
        ' column when any pay type has a PrepaidDiscountPercent above zero.
        For k = 0 To PayTypeList.Rows.Count - 1
            PayTypeAmount(k) = 0
            TotalSaleItemPay(k) = 0
            If PayTypeList.Rows(k).Item("IsSale") = 0 Then
            End If
            ' A single pay type with a percent of, say, 5 is enough to add that column to every
            ' data row and to the footer, even for transactions that never used that pay type.
            If PayTypeList.Rows(k).Item("PrepaidDiscountPercent") > 0 Then
                isTitleNotDisplay = True
            End If
        Next
        For k = 0 To CCTypeList.Rows.Count - 1
            CCTypeAmount(k) = 0
        Next

        ' TotalColumnAmount(j) is the footer total for ColumnData row j, while ColumnAmount(j) is
        ' the same sum restricted to the current session.
        Dim TotalColumnAmount() As Double
        ReDim TotalColumnAmount(ColumnData.Rows.Count - 1)
        For k = 0 To ColumnData.Rows.Count - 1
            TotalColumnAmount(k) = 0
        Next
        Dim ColumnAmount() As Double
        ReDim ColumnAmount(ColumnData.Rows.Count - 1)
        ' Session-level payment sums. They sit beside PayTypeAmount and CCTypeAmount but are reset
        ' at every session header.
        Dim SaleByItemAmount() As Double
        ReDim SaleByItemAmount(PayTypeList.Rows.Count - 1)
        Dim SaleByCCTypeAmount() As Double
        ReDim SaleByCCTypeAmount(CCTypeList.Rows.Count - 1)
        Dim DiscountByItemAmount() As Double
        ReDim DiscountByItemAmount(PayTypeList.Rows.Count - 1)
        Dim FReceipt As String
        Dim NewFReceipt As String = ""
        Dim cCategory As New BackOfficeClass.Configuration.CCategory
        Dim cPreferences As New BackOfficeClass.Configuration.CPreferences
        Dim ProductDataDoc As DataTable
        ' Labels are taken by row position (29 to 33) from this table, and the column is picked by
        ' language: LangID 2 reads column "lang2".
        Dim LangTable As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(7, 2, -1, LangPath)
        Dim strLangID As String = "lang" & LangID.ToString
        Dim chkShopProfile As DataTable
        Dim ShowVatField As String

        ' ShopID is an Integer, so the concatenated SQL always ends in a plain number.
        Dim sqlChkShopProfile As String = "select * from ProductLevel where ProductLevelID=" & ShopID.ToString

        chkShopProfile = objDB.List(sqlChkShopProfile, objCnn)

        ' ShowVatField selects between two layouts of the service-charge and VAT columns, "V" and
        ' "E". It is decided once here and applies to every row and the footer.
        ShowVatField = "V"

        If ShopID = 0 Then

            ' In the all-shops view, "E" is used when any non-deleted ProductLevel row has
            ' DisplayReceiptVATableType 2. A count query always returns one row, so Rows(0) exists
            ' even when nothing matches.
            Dim sql As String = "select count(*) As TotalRecord from ProductLevel where DisplayReceiptVATableType=2 AND Deleted=0"
            Dim dt As DataTable = objDB.List(sql, objCnn)

            If dt.Rows(0).Item("TotalRecord") > 0 Then
                ShowVatField = "E"
            End If

        Else
            ' For a single shop, ProductLevel must contain a row for ShopID, otherwise Rows(0)
            ' fails.
            If chkShopProfile.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                ShowVatField = "E"
            End If
        End If

        Dim dtDocumentType As DataTable

        ' dtDocumentType's first row supplies FrontSystemType, which is checked for every
        ' transaction in the per-transaction view. cCategory supplies the fallback receipt header
        ' FReceipt.
        dtDocumentType = cPreferences.PropertyInfo(1, objCnn)
        ProductDataDoc = cCategory.GetDocType(1, 0, 8, 1, objCnn)

        ' FReceipt stays Nothing when no document type row exists or its header is null. It is
        ' then passed as the header when building receipt numbers.
        If ProductDataDoc.Rows.Count > 0 Then
            If Not IsDBNull(ProductDataDoc.Rows(0).Item("DocumentTypeHeader")) Then
                FReceipt = ProductDataDoc.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        Dim ProgramPropertyValue As DataTable
        ' Reads a single program property, used below as a running-number length.
        ProgramPropertyValue = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
        Dim RunningNumber As Integer

        ' AndAlso keeps Rows(0) from being read on an empty result. RunningNumber stays 0 unless
        ' the value exceeds 5, so a stored 8 becomes 8 while a stored 4 leaves 0.
        If ProgramPropertyValue.Rows.Count > 0 AndAlso ProgramPropertyValue.Rows(0).Item("PropertyValue") > 5 Then
            RunningNumber = CInt(ProgramPropertyValue.Rows(0).Item("PropertyValue"))
        End If


        ' TrnKey starts empty, so the first dtTable row always starts a transaction unless its key
        ' is itself empty.
        Dim TrnKey As String = ""
        ' PriceNoVatDefault holds the net amount last computed for a row. It is compared with that
        ' row's payments to fill the difference cell.
        Dim PriceNoVatDefault As Double = 0
        Dim TotalBillPerDay As Double = 0
        Dim GuestKey As String
        Dim StartD, EndD, CloseStaffDisplay As String
        Dim FnDate As String
        ' One pass over dtTable. Header and data rows are written only when the session or
        ' transaction key changes, and a session subtotal is written after the last row of each
        ' session.
        For i = 0 To dtTable.Rows.Count - 1


            ' GuestKey is only set at the bottom of the loop from the previous row, so this
            ' compares the current SessionKey with the one just processed. A change opens a new
            ' session block.
            If ViewOption = 1 And ShopID > 0 AndAlso dtTable.Rows(i).Item("SessionKey") <> GuestKey Then

                ' The header text is built from labels 29 to 31 plus the closing staff,
                ' registration number and session times, each HTML-encoded.
                CloseStaffDisplay = ""

                If Not IsDBNull(dtTable.Rows(i).Item("CloseStaff")) Then
                    CloseStaffDisplay += " (" + LangTable.Rows(29).Item(strLangID) + " " + EncodeHtmlText(dtTable.Rows(i).Item("CloseStaff")) + ")"
                Else
                    CloseStaffDisplay += " (" + LangTable.Rows(29).Item(strLangID) + " -)"
                End If

                If Not IsDBNull(dtTable.Rows(i).Item("RegistrationNumber")) Then
                    CloseStaffDisplay += " " + LangTable.Rows(30).Item(strLangID) + " " + EncodeHtmlText(dtTable.Rows(i).Item("RegistrationNumber"))
                End If

                ' With both times present it shows "open - close". With only an open time it shows
                ' "open - " and leaves the end blank. Otherwise it writes label 30 followed by a
                ' dash.
                If Not IsDBNull(dtTable.Rows(i).Item("CloseSessionDateTime")) Then
                    CloseStaffDisplay += " " + LangTable.Rows(31).Item(strLangID) + " " + CDate(dtTable.Rows(i).Item("OpenSessionDateTime")).ToString(FormatObject.TimeFormat, objFormatNumber) + " - " + CDate(dtTable.Rows(i).Item("CloseSessionDateTime")).ToString(FormatObject.TimeFormat, objFormatNumber)
                ElseIf IsDate(dtTable.Rows(i).Item("OpenSessionDateTime")) Then
                    CloseStaffDisplay += " " + LangTable.Rows(31).Item(strLangID) + " " + CDate(dtTable.Rows(i).Item("OpenSessionDateTime")).ToString(FormatObject.TimeFormat, objFormatNumber) + " - " + " "
                Else
                    CloseStaffDisplay += " " + LangTable.Rows(30).Item(strLangID) + " -"
                End If

                DocTypeList = DocTypeList.Append("<tr bgColor=""white"">")

                ' The header is one cell spanning ColSpan columns, holding the opening staff
                ' followed by CloseStaffDisplay.
                DocTypeList = DocTypeList.Append("<td colspan=""" + ColSpan.ToString + """ align=""left"" class=""smallText"">" + EncodeHtmlText(dtTable.Rows(i).Item("OpenStaff")) + CloseStaffDisplay + "</td>")
                ' These per-session sums must be cleared before the session's first transaction is
                ' added. Otherwise the subtotal row would carry amounts from the previous session.
                For j = 0 To ColumnData.Rows.Count - 1
                    ColumnAmount(j) = 0
                Next

                For y = 0 To PayTypeList.Rows.Count - 1
                    SaleByItemAmount(y) = 0
                    DiscountByItemAmount(y) = 0
                Next
                For y = 0 To CCTypeList.Rows.Count - 1
                    SaleByCCTypeAmount(y) = 0
                Next
                DisAmt = 0
                SubTotalDefault = 0
                ServiceChargeDefault = 0
                TotalSaleNetDefault = 0
                TotalVatableDefault = 0
                TotalVATDefault = 0
                TotalCusDefault = 0
                SubTotalNotDisplay = 0
                SubService = 0
                SubVatAmt = 0
                TotalBillDefault = 0

            End If

            ' Only the first row of each transaction produces a table row. Later rows with the
            ' same key are reached through rowPay and the Select calls instead.
            If dtTable.Rows(i).Item("TransactionKey") <> TrnKey Then

                ' In the all-shops view the first cell is the shop code. The drill-down links keep
                ' the full requested range.
                If ShopID = 0 Then
                    DocType = EncodeHtmlText(dtTable.Rows(i).Item("ShopCode"))
                    StartD = StartDate
                    EndD = EndDate
                ElseIf ViewOption = 1 Then

                    ' Picks the receipt header. DocType 37 uses the row's own DocumentTypeHeader.
                    ' With FrontSystemType 1 and RunningNumber 8 the header is "Running,8"; with
                    ' FrontSystemType 1 and no running number it falls back to the row's header.
                    ' Any other system type uses FReceipt.
                    Dim CDoc As String = ""
                    If dtTable.Rows(i).Item("DocType") = 37 Then
                        If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                            CDoc = dtTable.Rows(i).Item("DocumentTypeHeader")
                        End If
                    Else
                        If dtDocumentType.Rows(0).Item("FrontSystemType") = 1 Then
                            If RunningNumber > 5 Then
                                CDoc = "Running," & RunningNumber.ToString
                            ElseIf Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                                CDoc = dtTable.Rows(i).Item("DocumentTypeHeader")
                            End If
                        Else
                            CDoc = FReceipt
                        End If
                    End If

                    ' If any of ReceiptID, ReceiptMonth or ReceiptYear is null, the cell shows "-"
                    ' and gets no link.
                    If IsDBNull(dtTable.Rows(i).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptYear")) Then
                        FnDate = "-"
                    Else
                        FnDate = FormatDocNumber.GetReceiptHeader(CDoc, dtTable.Rows(i).Item("ReceiptYear"), dtTable.Rows(i).Item("ReceiptMonth"), dtTable.Rows(i).Item("ReceiptID"))
                    End If


                    ' When DocTypeHeader is present, a second receipt number, built from the
                    ' FReceipt columns, is added on a new line under the first.
                    If Not IsDBNull(dtTable.Rows(i).Item("DocTypeHeader")) Then
                        NewFReceipt = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(i).Item("DocTypeHeader"), dtTable.Rows(i).Item("FReceiptYear"), dtTable.Rows(i).Item("FReceiptMonth"), dtTable.Rows(i).Item("FReceiptID"))
                    Else
                        NewFReceipt = ""
                    End If

                    ' The link opens BillDetails for this transaction. The query string is built
                    ' only from the numeric ComputerID, ShopID and TransactionID values.
                    If FnDate <> "-" Then
                        DocType = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" + dtTable.Rows(i).Item("ComputerID").ToString + "&ShopID=" + dtTable.Rows(i).Item("ShopID").ToString + "&TransactionID=" + dtTable.Rows(i).Item("TransactionID").ToString + "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & FnDate & "</a>" & PrepaidDiscountPercent & NewFReceipt
                    Else
                        DocType = FnDate & PrepaidDiscountPercent
                    End If

                Else
                    ' In the per-day view, StartD is the sale day and EndD is the following day.
                    ' The year is taken with the invariant culture, which always uses the
                    ' Gregorian calendar, so a server culture with another calendar cannot shift
                    ' it. A sale on day 31 of a 31-day month gives EndD on day 1 of the next
                    ' month, because DateAdd rolls the month and year over.
                    StartD = DateTimeUtil.FormatDate(Day(CDate(dtTable.Rows(i).Item("SaleDate"))), Month(CDate(dtTable.Rows(i).Item("SaleDate"))), CDate(dtTable.Rows(i).Item("SaleDate")).ToString("yyyy", cultureInfo))
                    Dim dEnd As Date = New Date(CInt(CDate(dtTable.Rows(i).Item("SaleDate")).ToString("yyyy", cultureInfo)), Month(CDate(dtTable.Rows(i).Item("SaleDate"))), Day(CDate(dtTable.Rows(i).Item("SaleDate"))), 0, 0, 0)
                    dEnd = DateAdd("d", 1, dEnd)
                    EndD = DateTimeUtil.FormatDate(Day(dEnd), Month(dEnd), dEnd.ToString("yyyy", cultureInfo))
                    ' The date cell reopens this same report in ViewOption 1 for that shop and
                    ' day. The date arguments pass through EncodeScriptArg because they sit inside
                    ' a single-quoted javascript string within an HTML attribute.
                    DocType = "<a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'report_sale_bygroup.aspx?ViewOption=1&from=drilldown&ShopID=" & dtTable.Rows(i).Item("ShopID").ToString & "&ReportDate=" & EncodeScriptArg(DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(i).Item("SaleDate")), "DateOnly", LangID, objCnn)) & "&StartDate=" & EncodeScriptArg(StartD) & "&EndDate=" & EncodeScriptArg(EndD) & "', '', 'width=1000,height=800,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & EncodeHtmlText(DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(i).Item("SaleDate")), "DateOnly", LangID, objCnn)) & "</a>"

                End If


                ' Only status 2 transactions add to the grand and per-session totals. Each value
                ' is added twice, once to the footer total and once to the session total of the
                ' same meaning.
                If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then
                    BGColor = "smallText"
                    TotalSaleNet = TotalSaleNet + dtTable.Rows(i).Item("ServiceChargeVAT")
                    TotalVatable = TotalVatable + (PriceWithVat - dtTable.Rows(i).Item("TransactionVAT"))
                    TotalVATAll = TotalVATAll + dtTable.Rows(i).Item("TransactionVAT")
                    TotalCusAll = TotalCusAll + dtTable.Rows(i).Item("TotalCustomer")
                    TotalSaleNetDefault = TotalSaleNetDefault + dtTable.Rows(i).Item("ServiceChargeVAT")
                    TotalVatableDefault = TotalVatableDefault + dtTable.Rows(i).Item("TransactionVAT")
                    TotalCusDefault = TotalCusDefault + dtTable.Rows(i).Item("TotalCustomer")
                    TotalBillDefault = TotalBillDefault + dtTable.Rows(i).Item("TotalBill")
                    TotalBillAll = TotalBillAll + dtTable.Rows(i).Item("TotalBill")

                    ' In "V" mode the service charge includes ServiceChargeVAT and the whole
                    ' TransactionVATable is summed. In "E" mode the service charge excludes it and
                    ' TransactionVAT is subtracted per row. The footer then subtracts TotalVATAll
                    ' only in "V" mode, so both modes end up showing the sum of TransactionVATable
                    ' minus TransactionVAT.
                    If ShowVatField = "V" Then
                        ServiceChargeVATAmt = ServiceChargeVATAmt + dtTable.Rows(i).Item("TransactionVATable")
                        TotalVATDefault = TotalVATDefault + dtTable.Rows(i).Item("TransactionVATable")
                        ServiceChargeDefault = ServiceChargeDefault + (dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT"))
                        ServiceChargeAmt = ServiceChargeAmt + (dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT"))
                    Else
                        ServiceChargeVATAmt = ServiceChargeVATAmt + (dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT"))
                        TotalVATDefault = TotalVATDefault + (dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT"))
                        ServiceChargeDefault = ServiceChargeDefault + dtTable.Rows(i).Item("ServiceCharge")
                        ServiceChargeAmt = ServiceChargeAmt + dtTable.Rows(i).Item("ServiceCharge")
                    End If
                Else
                    ' Any other status is shown in red and labelled with text from row 32. Its
                    ' amounts are printed in the row but left out of every total.
                    BGColor = "smallRedText"
                    DocType += " " + LangTable.Rows(32).Item(strLangID)
                End If


                DocTypeList = DocTypeList.Append("<tr bgColor=""white"">")

                DocTypeList = DocTypeList.Append("<td align=""left"" class=""" & BGColor & """>" & DocType & "</td>")

                ' The shop-name cell exists only in the all-shops view. This is why the footer
                ' label spans two columns when ShopID is 0.
                If ShopID = 0 Then
                    DocTypeList = DocTypeList.Append("<td align=""left"" class=""" + BGColor + """><a class=""" + BGColor + """ href=""JavaScript: newWindow = window.open( 'report_sale_bygroup.aspx?ViewOption=" + ViewOption.ToString + "&from=drilldown&ShopID=" + dtTable.Rows(i).Item("ShopID").ToString + "&ReportDate=" + EncodeScriptArg(ReportDate) + "&StartDate=" + EncodeScriptArg(StartD) + "&EndDate=" + EncodeScriptArg(EndD) + "', '', 'width=1000,height=800,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + EncodeHtmlText(dtTable.Rows(i).Item("ShopName")) + "</a></td>")
                End If

                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TotalBill")).ToString(FormatObject.QtyFormat, objFormatNumber) & "</td>")
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TotalCustomer")).ToString(FormatObject.QtyFormat, objFormatNumber) & "</td>")
                ' Reset per transaction. PriceWithVat collects the RetailPrice and PriceNoVat
                ' collects the TotalDiscount of this transaction's group rows.
                PriceWithVat = 0
                PriceNoVat = 0
                ' rowPay holds every dtTable row of this transaction. The key is placed between
                ' single quotes in the DataTable filter expression.
                BarcodeString = "TransactionKey = '" + dtTable.Rows(i).Item("TransactionKey") + "'"
                rowPay = dtTable.Select(BarcodeString)

                ' Writes one cell per ColumnData product group. Each matching row appends its own
                ' cell, so the layout expects at most one row per group per transaction.
                For j = 0 To ColumnData.Rows.Count - 1

                    isColumnFound = False

                    For x As Integer = 0 To rowPay.GetUpperBound(0)

                        If ColumnData.Rows(j).Item("ProductGroupCode") = rowPay(x).Item("ProductGroupCode") Then
                            If ShowVatField = "V" Then
                                RetailPrice = rowPay(x).Item("RetailPrice")
                            Else
                                RetailPrice = rowPay(x).Item("RetailPrice")
                            End If
                            PriceWithVat += RetailPrice
                            PriceNoVat = PriceNoVat + rowPay(x).Item("TotalDiscount")

                            ' Group column totals grow only for status 2, but the cell itself is
                            ' printed for every status.
                            If rowPay(x).Item("TransactionStatusID") = 2 Then
                                BGColor = "smallText"
                                TotalColumnAmount(j) += RetailPrice
                                ColumnAmount(j) += RetailPrice
                            Else
                                BGColor = "smallRedText"
                            End If
                            ' PriceWithVat is a running sum, not the current group's price. A
                            ' zero-priced group shows "-" only while every earlier group was also
                            ' zero; after a group worth 50 it prints 0.00 instead.
                            If PriceWithVat <> 0 Then
                                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & RetailPrice.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                            Else
                                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>-</td>")
                            End If
                            isColumnFound = True
                        End If
                    Next
                    ' A group this transaction did not sell shows "-".
                    If isColumnFound = False Then
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">-</td>")
                    End If
                Next


                ' In "V" mode, net = PriceWithVat + ServiceCharge + ServiceChargeVAT - PriceNoVat.
                ' For example, 100 + 9 + 0.63 - 10 = 99.63; with 3 customers the per-customer cell
                ' is 33.21. SubTotal adds 90 and SubDisAmt adds 10.
                If ShowVatField = "V" Then
                    If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then
                        SubTotal = SubTotal + (PriceWithVat - PriceNoVat)
                        SubDisAmt = SubDisAmt + PriceNoVat
                        TotalTotalAmount = TotalTotalAmount + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat)
                        SubTotalNotDisplay = SubTotalNotDisplay + (PriceWithVat - PriceNoVat)
                        SubService = SubService + PriceNoVat
                        SubVatAmt = SubVatAmt + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat)
                        TotalAmountPerDay = TotalAmountPerDay + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat)
                    End If
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & PriceWithVat.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & PriceNoVat.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & (PriceWithVat - PriceNoVat).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    ' The per-customer average is guarded against zero customers and prints "-" in
                    ' that case.
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & If(dtTable.Rows(i).Item("TotalCustomer") <> 0, CDbl((PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat) / dtTable.Rows(i).Item("TotalCustomer")).ToString(FormatObject.CurrencyFormat, objFormatNumber), "-") & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl((PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat) / dtTable.Rows(i).Item("TotalBill")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    ' The row's net amount is kept so the payment difference cell can compare
                    ' against it.
                    PriceNoVatDefault = PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat
                Else
                    ' In "E" mode the service charge and total depend on ShopVATType. In the
                    ' all-shops view each shop's own ShopVATType decides; for a single shop the
                    ' service charge excludes ServiceChargeVAT and TransactionVAT is added only
                    ' into TotalAmountPerDay.
                    If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then
                        SubTotal = SubTotal + (PriceWithVat - PriceNoVat)
                        SubDisAmt = SubDisAmt + PriceNoVat
                        SubTotalNotDisplay = SubTotalNotDisplay + (PriceWithVat - PriceNoVat)
                        SubService = SubService + PriceNoVat
                        If ShopID = 0 Then
                            If dtTable.Rows(i).Item("ShopVATType") = 2 Then
                                TotalTotalAmount = TotalTotalAmount + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat)
                                SubVatAmt = SubVatAmt + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat)
                                TotalAmountPerDay = TotalAmountPerDay + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat + dtTable.Rows(i).Item("TransactionVAT"))
                            Else
                                TotalTotalAmount = TotalTotalAmount + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat)
                                SubVatAmt = SubVatAmt + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat)
                                TotalAmountPerDay = TotalAmountPerDay + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat)
                            End If
                        Else
                            TotalTotalAmount = TotalTotalAmount + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat)
                            SubVatAmt = SubVatAmt + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat)
                            TotalAmountPerDay = TotalAmountPerDay + (PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat + dtTable.Rows(i).Item("TransactionVAT"))
                        End If

                    End If
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & PriceWithVat.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & PriceNoVat.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & (PriceWithVat - PriceNoVat).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    ' With ShopVATType 2 the total cell is PriceWithVat + ServiceCharge -
                    ' PriceNoVat, and the next cell adds TransactionVAT to it. For example, 100 +
                    ' 9 - 10 = 99, plus 6.93 VAT gives 105.93, which becomes PriceNoVatDefault for
                    ' the difference check.
                    If dtTable.Rows(i).Item("ShopVATType") = 2 Then
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("ServiceCharge")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat + dtTable.Rows(i).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & If(dtTable.Rows(i).Item("TotalCustomer") <> 0, CDbl((PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat) / dtTable.Rows(i).Item("TotalCustomer")).ToString(FormatObject.NumericFormat, objFormatNumber), "-") & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl((PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat) / dtTable.Rows(i).Item("TotalBill")).ToString(FormatObject.NumericFormat, objFormatNumber) & "</td>")
                        PriceNoVatDefault = PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") - PriceNoVat + dtTable.Rows(i).Item("TransactionVAT")
                    Else
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(dtTable.Rows(i).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & If(dtTable.Rows(i).Item("TotalCustomer") <> 0, CDbl((PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat) / dtTable.Rows(i).Item("TotalCustomer")).ToString(FormatObject.NumericFormat, objFormatNumber), "-") & "</td>")
                        DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl((PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat) / dtTable.Rows(i).Item("TotalBill")).ToString(FormatObject.NumericFormat, objFormatNumber) & "</td>")
                        PriceNoVatDefault = PriceWithVat + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - PriceNoVat
                    End If
                End If

                ' Payment sums for this row only; they feed the total-paid, difference and
                ' optional columns after the loop.
                TotalRowPay = 0
                RowNotDisplay = 0
                TotalRowCCPay = 0
                ' Writes one cell per PayTypeList entry by scanning all of PayTypeData for rows
                ' with the same PayTypeID and TransactionKey. Each match appends a cell, so at
                ' most one payment row per type per transaction keeps columns aligned.
                For j = 0 To PayTypeList.Rows.Count - 1
                    isPayFound = False
                    For t = 0 To PayTypeData.Rows.Count - 1
                        If PayTypeData.Rows(t).Item("PayTypeID") = PayTypeList.Rows(j).Item("PayTypeID") And dtTable.Rows(i).Item("TransactionKey") = PayTypeData.Rows(t).Item("TransactionKey") Then

                            ' Status 2 payments add to the footer totals, the session totals and
                            ' SubTotalDefault. Other statuses only change the cell colour.
                            If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then
                                BGColor = "smallText"
                                PayTypeAmount(j) += PayTypeData.Rows(t).Item("TotalPay")
                                TotalSaleItemPay(j) += PayTypeData.Rows(t).Item("TotalPayDiscount")
                                TotalPayAll = TotalPayAll + PayTypeData.Rows(t).Item("TotalPay")
                                SaleByItemAmount(j) += PayTypeData.Rows(t).Item("TotalPay")
                                DiscountByItemAmount(j) += PayTypeData.Rows(t).Item("TotalPayDiscount")
                                SubTotalDefault = SubTotalDefault + PayTypeData.Rows(t).Item("TotalPay")
                            Else
                                BGColor = "smallRedText"
                            End If
                            ' Payments from types whose IsSale is not 1 are also summed into
                            ' RowNotDisplay.
                            If PayTypeData.Rows(t).Item("IsSale") = 1 Then
                            Else
                                RowNotDisplay = RowNotDisplay + PayTypeData.Rows(t).Item("TotalPay")
                            End If

                            ' A positive TotalPayDiscount is shown as "pay/discount". Payment type
                            ' 2 outside ViewOption 1 links to the CreditCard sale report for the
                            ' row's range. Everything else is plain text.
                            If PayTypeData.Rows(t).Item("TotalPayDiscount") > 0 Then
                                DocTypeList = DocTypeList.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & BGColor & """>" & CDbl((PayTypeData.Rows(t).Item("TotalPay"))).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "/" & CDbl((PayTypeData.Rows(t).Item("TotalPayDiscount"))).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 2 And ViewOption <> 1 Then
                                DocTypeList = DocTypeList.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" & dtTable.Rows(i).Item("ShopID").ToString & "&StartDate=" & EncodeScriptArg(StartD) & "&EndDate=" & EncodeScriptArg(EndD) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl((PayTypeData.Rows(t).Item("TotalPay"))).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</a></td>")
                            Else
                                DocTypeList = DocTypeList.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & BGColor & """>" & CDbl((PayTypeData.Rows(t).Item("TotalPay"))).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                            End If
                            ' Row totals include every matched payment regardless of status,
                            ' unlike the footer arrays above.
                            TotalRowCCPay += PayTypeData.Rows(t).Item("TotalPayDiscount")
                            TotalRowPay += PayTypeData.Rows(t).Item("TotalPay")
                            isPayFound = True
                        End If
                    Next

                    If isPayFound = False Then
                        DocTypeList = DocTypeList.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")
                    End If

                    ' Payment type 2 is followed by one cell per CCTypeList entry. Only the first
                    ' CCTypeData row matching the transaction and card type is shown or counted.
                    If PayTypeList.Rows(j).Item("PayTypeID") = 2 Then
                        For k = 0 To CCTypeList.Rows.Count - 1
                            ItemString = "TransactionKey = '" + dtTable.Rows(i).Item("TransactionKey") + "' AND CCTypeID=" + CCTypeList.Rows(k).Item("CCTypeID").ToString
                            CCData = CCTypeData.Select(ItemString)
                            If CCData.GetUpperBound(0) >= 0 Then
                                If ViewOption <> 1 Then
                                    DocTypeList = DocTypeList.Append("<td bgColor=""#ffff99"" align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=" & CCTypeList.Rows(k).Item("CCTypeID").ToString & "&ShopID=" & dtTable.Rows(i).Item("ShopID").ToString & "&StartDate=" & EncodeScriptArg(StartD) & "&EndDate=" & EncodeScriptArg(EndD) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl((CCData(0).Item("TotalPay"))).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</a></td>")
                                Else
                                    DocTypeList = DocTypeList.Append("<td bgColor=""#ffff99"" align=""right"" class=""" & BGColor & """>" & CDbl((CCData(0).Item("TotalPay"))).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                                End If

                                ' Card-type totals for the footer and the session grow only for
                                ' status 2.
                                If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then
                                    CCTypeAmount(k) += CCData(0).Item("TotalPay")
                                    SaleByCCTypeAmount(k) += CCData(0).Item("TotalPay")
                                End If
                            Else
                                DocTypeList = DocTypeList.Append("<td bgColor=""#ffff99"" align=""right"" class=""" & BGColor & """></td>")
                            End If
                        Next
                    End If

                Next
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl((TotalRowPay)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                ' Both sides are rounded to 2 decimals before comparing, so floating-point residue
                ' does not show as a difference. With net 99.63 and payments 100.00 the cell shows
                ' 0.37; equal amounts show "-".
                If Round(PriceNoVatDefault, 2) - Round(TotalRowPay, 2) <> 0 Then
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl((TotalRowPay - PriceNoVatDefault)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                Else
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>-</td>")
                End If

                ' The column enabled at the start shows payments minus their discounts for this
                ' row.
                If isTitleNotDisplay Then
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl((TotalRowPay - TotalRowCCPay)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                End If
                ' When enabled, it adds the non-sale payment sum and the payments left after
                ' removing it.
                If isTitleCreditNotDisplay Then
                    If RowNotDisplay > 0 Then
                        DocTypeList = DocTypeList.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & BGColor & """>" & CDbl(RowNotDisplay).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                    Else
                        DocTypeList = DocTypeList.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & BGColor & """>-</td>")
                    End If
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl((TotalRowPay - RowNotDisplay)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
                End If

                ' The void count and amount columns appear only outside ViewOption 1, using the
                ' first VoidData row for the transaction. A row without voids gets two blank cells
                ' so the columns stay aligned.
                If ViewOption <> 1 Then
                    BarcodeString = "TransactionKey = '" + dtTable.Rows(i).Item("TransactionKey") + "'"


                    VoidRow = VoidData.Select(BarcodeString)
                    If VoidRow.GetUpperBound(0) >= 0 Then
                        DocTypeList = DocTypeList.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" & BGColor & """>" & CDbl((VoidRow(0).Item("NoVoid"))).ToString(FormatObject.QtyFormat, objFormatNumber) & "</td>")
                        DocTypeList = DocTypeList.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'report_void.aspx?ShopID=" & dtTable.Rows(i).Item("ShopID").ToString & "&StartDate=" & EncodeScriptArg(StartD) & "&EndDate=" & EncodeScriptArg(EndD) & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(VoidRow(0).Item("VoidAmount")).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</a></td>")
                        TotalVoidNo = TotalVoidNo + VoidRow(0).Item("NoVoid")
                        TotalVoidAmt = TotalVoidAmt + VoidRow(0).Item("VoidAmount")
                    Else
                        DocTypeList = DocTypeList.Append("<td bgColor=""#ffdab9"" align=""center"" class=""" & BGColor & """>&nbsp;</td>")
                        DocTypeList = DocTypeList.Append("<td bgColor=""#ffdab9"" align=""center"" class=""" & BGColor & """>&nbsp;</td>")
                    End If

                End If

                DocTypeList = DocTypeList.Append("</tr>")
            End If
            ' Updated on every row, so later rows of the same transaction fail the check at the
            ' top and are skipped.
            TrnKey = dtTable.Rows(i).Item("TransactionKey")

            ' The session subtotal is written after this transaction's row when the next row
            ' starts a different session. The last session has no next row, so it is handled after
            ' the loop.
            If ViewOption = 1 And ShopID > 0 Then
                GuestKey = dtTable.Rows(i).Item("SessionKey")
                If i < (dtTable.Rows.Count - 1) AndAlso dtTable.Rows(i + 1).Item("SessionKey") <> GuestKey Then
                    'Code For Display Total
                    DocTypeList = DocTypeList.Append(GenSubSaleReportByGroup(isTitleNotDisplay, ShowVatField, ColumnData, PayTypeList, ColumnAmount, SaleByItemAmount, DiscountByItemAmount, CCTypeList, SaleByCCTypeAmount, TotalBillDefault, TotalCusDefault, ServiceChargeDefault, TotalSaleNetDefault, SubTotalNotDisplay, SubService, SubVatAmt, TotalVATDefault, TotalVatableDefault, SubTotalDefault, ds, LangTable, strLangID, objCnn))
                End If
            End If
        Next

        ' Closes the final session. This runs even when dtTable is empty, passing totals that are
        ' still zero.
        If ViewOption = 1 And ShopID > 0 Then
            'Code For Display Total
            DocTypeList = DocTypeList.Append(GenSubSaleReportByGroup(isTitleNotDisplay, ShowVatField, ColumnData, PayTypeList, ColumnAmount, SaleByItemAmount, DiscountByItemAmount, CCTypeList, SaleByCCTypeAmount, TotalBillDefault, TotalCusDefault, ServiceChargeDefault, TotalSaleNetDefault, SubTotalNotDisplay, SubService, SubVatAmt, TotalVATDefault, TotalVatableDefault, SubTotalDefault, ds, LangTable, strLangID, objCnn))
        End If

        TotalNotDisplay = 0
        'gen totalamount
        DocTypeList = DocTypeList.Append("<tr><td height=""10px"" colspan=""" & ColSpan.ToString & """></td></tr>")
        DocTypeList = DocTypeList.Append("<tr bgColor=""#ebebeb"">")

        ' In the all-shops view the label spans the shop-code and shop-name columns.
        If ShopID = 0 Then
            DocTypeList = DocTypeList.Append("<td colspan=""2"" align=""right"" class=""smallText"">" + LangTable.Rows(33).Item(strLangID) + "</td>")
        Else
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" + LangTable.Rows(33).Item(strLangID) + "</td>")
        End If

        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalBillAll).ToString(FormatObject.QtyFormat, objFormatNumber) & "</td>")
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalCusAll).ToString(FormatObject.QtyFormat, objFormatNumber) & "</td>")
        For i = 0 To ColumnData.Rows.Count - 1
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & TotalColumnAmount(i).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        Next
        ' SubTotal + SubDisAmt gives back the sum of PriceWithVat over counted transactions. With
        ' the earlier example, 90 + 10 = 100.
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & (SubTotal + SubDisAmt).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & SubDisAmt.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & SubTotal.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")

        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & ServiceChargeAmt.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & TotalTotalAmount.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")

        ' See the per-row note above: both branches print the summed TransactionVATable minus
        ' TransactionVAT.
        If ShowVatField = "E" Then
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & ServiceChargeVATAmt.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        Else
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & (ServiceChargeVATAmt - TotalVATAll).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        End If
        ' CurrentTotalAmount is the footer total that the payments are reconciled against. In "V"
        ' mode it grows by the same amounts as TotalTotalAmount.
        CurrentTotalAmount = TotalAmountPerDay
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & TotalVATAll.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        ' Only "E" mode adds a total cell that includes VAT.
        If ShowVatField = "E" Then
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & TotalAmountPerDay.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        End If

        ' The footer averages divide TotalTotalAmount by the counted customers and bills, printing
        ' "-" when a count is zero.
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & If(TotalCusAll <> 0, (TotalTotalAmount / TotalCusAll).ToString(FormatObject.NumericFormat, objFormatNumber), "-") & "</td>")
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & If(TotalBillAll <> 0, (TotalTotalAmount / TotalBillAll).ToString(FormatObject.NumericFormat, objFormatNumber), "-") & "</td>")


        ' Footer payment cells follow PayTypeList order, matching the data rows. Amounts from pay
        ' types whose IsSale is not 1 are gathered into TotalNotDisplay.
        For i = 0 To PayTypeList.Rows.Count - 1

            If PayTypeList.Rows(i).Item("IsSale") = 1 Then
                BGColor = "smallText"
            Else
                BGColor = "smallText"
                TotalNotDisplay = TotalNotDisplay + PayTypeAmount(i)
            End If
            TotalDiscountPay += TotalSaleItemPay(i)

            ' A pay type with discounts shows "amount/discount", matching the per-row cells.
            If TotalSaleItemPay(i) > 0 Then
                DiscountValue = "/" & CDbl(TotalSaleItemPay(i)).ToString(FormatObject.CurrencyFormat, objFormatNumber)
            Else
                DiscountValue = ""
            End If
            ' The link target depends on PayTypeID: 7, or 10 and above for sale types that are not
            ' other receipts, open coupon_voucher. Type 2 opens the CreditCard report; 5, 3 and 9
            ' open report_creditmoney with that PayTypeID. Any other type is plain text.
            If PayTypeList.Rows(i).Item("PayTypeID") = 7 Or (PayTypeList.Rows(i).Item("PayTypeID") >= 10 And PayTypeList.Rows(i).Item("IsSale") = 1 And PayTypeList.Rows(i).Item("IsOtherReceipt") = 0) Then
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(i).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeScriptArg(StartDate) & "&EndDate=" & EncodeScriptArg(EndDate) & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeAmount(i)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & DiscountValue & "</a></td>")

            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 2 Then
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeScriptArg(StartDate) & "&EndDate=" & EncodeScriptArg(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeAmount(i)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & DiscountValue & "</a></td>")

            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 5 Then
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeScriptArg(StartDate) & "&EndDate=" & EncodeScriptArg(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeAmount(i)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & DiscountValue & "</a></td>")

            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 3 Then
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeScriptArg(StartDate) & "&EndDate=" & EncodeScriptArg(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeAmount(i)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & DiscountValue & "</a></td>")

            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 9 Then
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeScriptArg(StartDate) & "&EndDate=" & EncodeScriptArg(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeAmount(i)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & DiscountValue & "</a></td>")

            Else
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """>" & CDbl(PayTypeAmount(i)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & DiscountValue & "</td>")
            End If


            ' Card-type footer cells follow the type 2 cell, just as in the data rows, each
            ' linking to the CreditCard report filtered by CCTypeID.
            If PayTypeList.Rows(i).Item("PayTypeID") = 2 Then
                For k = 0 To CCTypeList.Rows.Count - 1
                    DocTypeList = DocTypeList.Append("<td align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=" & CCTypeList.Rows(k).Item("CCTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeScriptArg(StartDate) & "&EndDate=" & EncodeScriptArg(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(CCTypeAmount(k)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</a></td>")
                Next
            End If
        Next
        DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & TotalPayAll.ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        ' Same 2-decimal reconciliation as the rows, using footer totals. The printed value is
        ' payments minus the computed total.
        If (Round(CurrentTotalAmount, 2)) - (Round(TotalPayAll, 2)) <> 0 Then
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & CDbl((TotalPayAll - CurrentTotalAmount)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        Else
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">-</td>")
        End If

        If isTitleNotDisplay Then
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & CDbl((TotalPayAll - TotalDiscountPay)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        End If

        If isTitleCreditNotDisplay Then
            If TotalNotDisplay > 0 Then
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalNotDisplay).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
            Else
                DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">-</td>")
            End If
            DocTypeList = DocTypeList.Append("<td align=""right"" class=""smallText"">" & CDbl((TotalPayAll - TotalNotDisplay)).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</td>")
        End If

        ' The void footer cells match the per-row void columns and appear only outside ViewOption
        ' 1.
        If ViewOption <> 1 Then
            DocTypeList = DocTypeList.Append("<td bgColor=""#ffdab9"" align=""right"" class=""smallText"">" & CDbl(TotalVoidNo).ToString(FormatObject.QtyFormat, objFormatNumber) & "</td>")
            DocTypeList = DocTypeList.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" & BGColor & """><a class=""" & BGColor & """ href=""JavaScript: newWindow = window.open( 'report_void.aspx?ShopID=" & ShopID.ToString & "&StartDate=" & EncodeScriptArg(StartDate) & "&EndDate=" & EncodeScriptArg(EndDate) & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(TotalVoidAmt).ToString(FormatObject.CurrencyFormat, objFormatNumber) & "</a></td>")
        End If

        DocTypeList = DocTypeList.Append("</tr>")

        Return DocTypeList.ToString
    End Function

    ''' <summary>
    ''' Converts any cell value to text and HTML-encodes it. Convert.ToString turns Nothing into an
    ''' empty string.
    ''' </summary>
    Private Shared Function EncodeHtmlText(ByVal value As Object) As String
        Return System.Net.WebUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Escapes backslashes first and then single quotes for a single-quoted javascript string, then
    ''' HTML-encodes the result for the attribute it sits in. Reversing the replacements would
    ''' double the backslashes added for quotes. For example, a'b becomes a\'b and then
    ''' a\&amp;#39;b, which the browser decodes back to a\'b before running the script.
    ''' </summary>
    Private Shared Function EncodeScriptArg(ByVal value As String) As String
        Dim s As String = If(value, "").Replace("\", "\\").Replace("'", "\'")
        Return System.Net.WebUtility.HtmlEncode(s)
    End Function

End Class
