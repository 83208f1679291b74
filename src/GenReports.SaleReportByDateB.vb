' Builds the HTML rows of a sale report and also fills a chart table. Each entry in dtTable
' becomes one table row. For that row, the code sums its discount columns, derives a final amount,
' writes the sales, service-charge and VAT cells in one of two layouts chosen by a shop setting,
' and then matches PayTypeData rows to emit one payment cell per pay type, in PayTypeList order.
' Running totals gathered across the rows feed a closing total row. Optional column groups
' (not-in-revenue, prepaid net, non-sale payments) are written under the same flags in every row
' and in the total row, so the column counts line up. The returned string holds only rows plus a
' closing "</table>"; it has no opening table tag.
Imports System.Text
Imports POSBackOfficeFunctions.pRoMiSeUtil
Imports POSBackOfficeFunctions.pRoMiSeLanguage
Imports ReportModule.BKBfunctions
Imports POSBackOfficeFunctions
Imports BackOfficeClass.Configuration
Imports POSDBSQLFront.PreGenDataSQL

Partial Public Class GenReports
#Region "Sale Report By Date"
    ''' <summary>
    ''' Returns the report rows as HTML and adds a table named "Data" to GraphData.
    ''' DataSet.Tables.Add throws if GraphData already holds a table with that name, so each call
    ''' needs a DataSet without one. dtTable supplies the report rows. PayTypeList fixes the order
    ''' and number of payment columns. PayTypeData supplies the payment amounts matched to each row.
    ''' </summary>
    Public Function SaleReportByDate_B(ByRef GraphData As DataSet, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim strReceiptLan As String
        Dim objFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every number in the report is formatted with this culture, using FormatObject.QtyFormat
        ' for counts and FormatObject.CurrencyFormat for money.
        Dim FormatInfo As New System.Globalization.CultureInfo(FormatObject.CultureString)

        Dim CCategory As New BackOfficeClass.Configuration.CCategory
        Dim CPreferences As New BackOfficeClass.Configuration.CPreferences
        ' Only the first row of this table is read. It supplies SummaryPrepaidInSaleReport,
        ' EnableNotInRevenue and FrontSystemType, which switch column groups and receipt header
        ' rules below.
        Dim dtPropertyInfo As DataTable = CPreferences.PropertyInfo(1, objCnn)
        Dim StrSimpleReport As New StringBuilder()

        Dim CFormatType As String
        Dim chkCash As Boolean
        Dim strFullReceiptID As String
        ' Discount breakdown by slot: 1 holds price promotion plus retail-minus-price, 2 member, 3
        ' staff, 4 coupon, 5 voucher, and 6 the other percent, other amount and per-product
        ' discounts. Slot 0 is set to the grand discount total at the end.
        Dim ArrayAllOtherDiscount(7) As Double
        Dim dBillDate As String

        Dim TotalCreditMoney As Double = 0
        Dim TotalAmtIncVAT As Double = 0
        Dim TotalCash_VATable As Double = 0
        Dim TotalBill As Integer = 0
        Dim TotalMSaleNovat As Double = 0
        ' Accumulates the TotalCustomer count of each counted row. The total row uses it as the
        ' customer count and as the divisor for the per-customer average.
        Dim TotalPaidCash As Integer = 0
        Dim TotalDiscount As Double = 0
        Dim TotalCash_Voucher As Double = 0
        ' Set to zero after the row loop. It then sums the column totals of pay types whose IsSale
        ' is not 1.
        Dim TotalCash_Change As Double
        Dim TotalAmount As Double = 0
        ' The base amount that the total row divides by bills and customers. It is chosen by the
        ' VAT layout.
        Dim Totalrow As Double
        Dim Totalservicecharge As Double = 0
        Dim TotalservicechargeVat As Double = 0
        Dim TotalVat As Double = 0
        Dim TotalMSaleVATable As Double = 0
        Dim TotalCash As Double = 0

        ' Adds two columns to every row and to the total row: payments of non-sale pay types, and
        ' paid minus those payments.
        Dim HaveMemberDiscount As Boolean = False
        ' Adds the prepaid net column, which shows paid minus payment discounts minus
        ' not-in-revenue amounts plus used package value.
        Dim CanCallPrePaid As Boolean = False

        Dim strDocNameHeader As String
        Dim TRow As Integer
        Dim j As Integer
        Dim k As Integer
        Dim iRev As Integer
        Dim dtLang As DataTable
        Dim LangText As String
        Dim EnableNotInRevenue As Boolean
        Dim NotInRevenue As DataTable
        Dim StrDIV As String
        Dim dtReceiptDocType As DataTable
        Dim dtExtraDocType As DataTable
        Dim strExtraLan As String
        Dim sReceiptID As String
        Dim dtShopInfo As DataTable
        Dim IsRestaurant As Boolean
        Dim dtGraph As DataTable
        Dim strFontColor As String

        Dim TotalCreditMoneyPerRow As Double = 0
        Dim TotalMSalePerRow As Double = 0
        Dim TotalChangeBillDiscount As Double = 0
        ' Sum of one row's not-in-revenue amounts. It is reset per row only when
        ' EnableNotInRevenue is on, so it stays 0 when that setting is off.
        Dim TotalNotInRevToTable As Double
        Dim RowDiscount As Double = 0
        Dim FinalAmount As Double
        ' Per-row base for the average-per-bill and average-per-customer cells. In the "V" layout
        ' it is FinalAmount; in the "E" layout it is FinalAmount without excluded VAT and
        ' service-charge VAT.
        Dim TotalMinusDis As Double
        Dim iReceiptNo As Integer
        Dim strReceiptSuffix As String
        Dim row As DataRow

        ' Both arrays are indexed like PayTypeList rows, so index j is always the j-th payment
        ' column. They hold each pay type's paid total and discount total over all counted rows.
        Dim ArrayPayTypeTransID(PayTypeList.Rows.Count - 1) As Double
        Dim ArrayPayTypeTotalPayDiscount(PayTypeList.Rows.Count - 1) As Double          'Keep pay type totals

        ' Besides zeroing the arrays, this loop sets the two column flags. HaveMemberDiscount is
        ' set when any pay type has IsSale = 0 while SummaryPrepaidInSaleReport = 1.
        ' CanCallPrePaid is set when any pay type has a positive PrepaidDiscountPercent. With no
        ' pay types, neither flag is set here.
        For j = 0 To PayTypeList.Rows.Count - 1
            ArrayPayTypeTransID(j) = 0
            ArrayPayTypeTotalPayDiscount(j) = 0
            If PayTypeList.Rows(j)("IsSale") = 0 AndAlso dtPropertyInfo.Rows(0)("SummaryPrepaidInSaleReport") = 1 Then
                HaveMemberDiscount = True
            End If
            If PayTypeList.Rows(j)("PrepaidDiscountPercent") > 0 Then
                CanCallPrePaid = True
            End If
        Next

        ' LangText selects the language column of the label table; for example, LangID 2 reads
        ' column "lang2". Rows 96 and 97 of this table are used below as row and total labels.
        dtLang = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)
        LangText = "lang" & LangID.ToString

        ' Chart data: each report row adds one Description/Value1 pair, with Value1 typed as
        ' Double.
        dtGraph = GraphData.Tables.Add("Data")
        dtGraph.Columns.Add("Description")
        dtGraph.Columns.Add("Value1", GetType(Double))

        strFullReceiptID = ""
        strExtraLan = ""

        ' The shop row must exist, because Rows(0) is read directly. DisplayReceiptVATableType = 2
        ' selects the "E" column layout; any other value keeps "V".
        dtShopInfo = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        CFormatType = "V"
        If dtShopInfo.Rows(0)("DisplayReceiptVATableType") = 2 Then
            CFormatType = "E"
        End If
        IsRestaurant = False
        ' ShopType 1 adds a customer-count column and an average-per-customer column. When
        ' receipts are shown, it also adds a table-name column.
        If dtShopInfo.Rows(0)("ShopType") = 1 Then
            IsRestaurant = True
        End If

        ' The header texts are loaded only for receipt view, where they prefix receipt numbers.
        ' strExtraLan starts empty, so a missing header leaves it empty.
        If DisplayReceipt = True Then
            dtReceiptDocType = CCategory.GetDocType(1, 0, 8, 1, objCnn)
            If dtReceiptDocType.Rows.Count > 0 AndAlso Not IsDBNull(dtReceiptDocType.Rows(0)("DocumentTypeHeader")) Then
                strReceiptLan = dtReceiptDocType.Rows(0)("DocumentTypeHeader")
            End If
            dtExtraDocType = CCategory.GetDocType(1, 0, 35, 1, objCnn)
            If dtExtraDocType.Rows.Count > 0 AndAlso Not IsDBNull(dtExtraDocType.Rows(0)("DocumentTypeHeader")) Then
                strExtraLan = dtExtraDocType.Rows(0)("DocumentTypeHeader")
            End If
        End If

        EnableNotInRevenue = False
        ' If the setting cannot be read or converted, the Catch leaves the feature off instead of
        ' failing the report. Turning it on also forces the prepaid net column, which subtracts
        ' these amounts.
        Try
            EnableNotInRevenue = dtPropertyInfo.Rows(0)("EnableNotInRevenue")
            If EnableNotInRevenue = True Then
                CanCallPrePaid = True
            End If
        Catch ex As Exception
            EnableNotInRevenue = False
        End Try

        ' NotInRev runs parallel to the NotInRevenue rows and holds each type's total over the
        ' counted rows. When the feature is on, dtTable must carry a column named
        ' "TotalNotInRevenue" followed by each type's NotInRevenueID.
        NotInRevenue = NotInRevenueType(objCnn)
        Dim NotInRev(NotInRevenue.Rows.Count - 1) As Double
        Dim TotalOtherDiscount As Double = 0
        For iRev = 0 To NotInRevenue.Rows.Count - 1
            NotInRev(iRev) = 0
        Next

        Dim TotalPackageRevNotAllTime As Double = 0
        Dim TotalNotInRev As Double = 0
        Dim CheckDataInPayTypeData As Boolean = False

        ' One pass per dtTable row writes that row's cells and updates every running total. The
        ' total row is written only after the loop.
        For TRow = 0 To dtTable.Rows.Count - 1
            RowDiscount = 0
            ' In receipt view, only rows with TransactionStatusID = 2 contribute discounts and
            ' totals. Other rows keep RowDiscount at 0, are drawn in red and stay out of all
            ' totals. Outside receipt view, every row is counted.
            If DisplayReceipt = True Then
                If dtTable.Rows(TRow)("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(TRow)("MemberDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("MemberDiscount")
                        ArrayAllOtherDiscount(2) += dtTable.Rows(TRow)("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(TRow)("StaffDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("StaffDiscount")
                        ArrayAllOtherDiscount(3) += dtTable.Rows(TRow)("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(TRow)("CouponDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("CouponDiscount")
                        ArrayAllOtherDiscount(4) += dtTable.Rows(TRow)("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(TRow)("OtherPercentDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("OtherPercentDiscount")
                        ArrayAllOtherDiscount(6) += dtTable.Rows(TRow)("OtherPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(TRow)("EachProductOtherDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("EachProductOtherDiscount")
                        ArrayAllOtherDiscount(6) += dtTable.Rows(TRow)("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(TRow)("VoucherDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("VoucherDiscount")
                        ArrayAllOtherDiscount(5) += dtTable.Rows(TRow)("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(TRow)("OtherAmountDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("OtherAmountDiscount")
                        ArrayAllOtherDiscount(6) += dtTable.Rows(TRow)("OtherAmountDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(TRow)("PricePromotionDiscount")) Then
                        RowDiscount = RowDiscount + dtTable.Rows(TRow)("PricePromotionDiscount")
                        ArrayAllOtherDiscount(1) += dtTable.Rows(TRow)("PricePromotionDiscount")
                    End If
                    ' The gap between RetailPrice and Price counts as a promotion discount. For
                    ' example, RetailPrice 120 and Price 100 adds 20 to both RowDiscount and slot
                    ' 1.
                    If Not IsDBNull(dtTable.Rows(TRow)("RetailPrice")) And Not IsDBNull(dtTable.Rows(TRow)("Price")) Then
                        RowDiscount = RowDiscount + (dtTable.Rows(TRow)("RetailPrice") - dtTable.Rows(TRow)("Price"))
                        ArrayAllOtherDiscount(1) += (dtTable.Rows(TRow)("RetailPrice") - dtTable.Rows(TRow)("Price"))
                    End If
                End If
            Else
                ' Same discount summation as the receipt branch, applied to every row without the
                ' status check.
                If Not IsDBNull(dtTable.Rows(TRow)("MemberDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("MemberDiscount")
                    ArrayAllOtherDiscount(2) += dtTable.Rows(TRow)("MemberDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("StaffDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("StaffDiscount")
                    ArrayAllOtherDiscount(3) += dtTable.Rows(TRow)("StaffDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("CouponDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("CouponDiscount")
                    ArrayAllOtherDiscount(4) += dtTable.Rows(TRow)("CouponDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("OtherPercentDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("OtherPercentDiscount")
                    ArrayAllOtherDiscount(6) += dtTable.Rows(TRow)("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("EachProductOtherDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("EachProductOtherDiscount")
                    ArrayAllOtherDiscount(6) += dtTable.Rows(TRow)("EachProductOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("VoucherDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("VoucherDiscount")
                    ArrayAllOtherDiscount(5) += dtTable.Rows(TRow)("VoucherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("OtherAmountDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("OtherAmountDiscount")
                    ArrayAllOtherDiscount(6) += dtTable.Rows(TRow)("OtherAmountDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("PricePromotionDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(TRow)("PricePromotionDiscount")
                    ArrayAllOtherDiscount(1) += dtTable.Rows(TRow)("PricePromotionDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(TRow)("RetailPrice")) And Not IsDBNull(dtTable.Rows(TRow)("Price")) Then
                    RowDiscount = RowDiscount + (dtTable.Rows(TRow)("RetailPrice") - dtTable.Rows(TRow)("Price"))
                    ArrayAllOtherDiscount(1) += (dtTable.Rows(TRow)("RetailPrice") - dtTable.Rows(TRow)("Price"))
                End If
            End If
            ' For example, RetailPrice 1000, TransactionExcludeVAT 70, ServiceCharge 100,
            ' ServiceChargeVAT 7 and RowDiscount 50 give 1127. These four columns are read without
            ' a DBNull check, so they must be non-null.
            FinalAmount = dtTable.Rows(TRow)("RetailPrice") + dtTable.Rows(TRow)("TransactionExcludeVAT") + dtTable.Rows(TRow)("ServiceCharge") + dtTable.Rows(TRow)("ServiceChargeVAT") - RowDiscount

            row = dtGraph.NewRow
            ' The row label depends on SaleDate. A date shows the day of the month in the chart
            ' and a formatted date in the report. A number n shows "n - n+1". Otherwise, a receipt
            ' label is built when a TransactionID column exists, and the raw SaleDate text is used
            ' when it does not.
            If IsDate(dtTable.Rows(TRow)("SaleDate")) = True Then
                row("Description") = Day(dtTable.Rows(TRow)("SaleDate"))
                dBillDate = DateTimeUtil.FormatDateTime(dtTable.Rows(TRow)("SaleDate"), "DateOnly", LangID, objCnn)
            Else
                If IsNumeric(dtTable.Rows(TRow)("SaleDate")) Then
                    ' For example, a SaleDate of 14 gives the label "14 - 15" in both the chart
                    ' and the report.
                    iReceiptNo = dtTable.Rows(TRow)("SaleDate") + 1
                    row("Description") = dtTable.Rows(TRow)("SaleDate").ToString & " - " & iReceiptNo.ToString
                    dBillDate = dtTable.Rows(TRow)("SaleDate").ToString & " - " & iReceiptNo.ToString
                Else
                    If dtTable.Columns.Contains("TransactionID") Then
                        ' The header prefix is resolved in this order. DocType 37 rows use their
                        ' own DocumentTypeHeader. Other rows do the same when FrontSystemType is
                        ' 1. Otherwise, DocType 35 rows take strExtraLan and all remaining rows
                        ' take strReceiptLan.
                        strDocNameHeader = ""

                        'Check Is it CN,DN document
                        If dtTable.Rows(TRow)("DocType") = 37 Then  'CN,DN document
                            If Not IsDBNull(dtTable.Rows(TRow)("DocumentTypeHeader")) Then
                                strDocNameHeader = dtTable.Rows(TRow)("DocumentTypeHeader")
                            End If
                        Else
                            If dtPropertyInfo.Rows(0)("FrontSystemType") = 1 Then
                                'Always Display From TransactionInfo
                                If Not IsDBNull(dtTable.Rows(TRow)("DocumentTypeHeader")) Then
                                    strDocNameHeader = dtTable.Rows(TRow)("DocumentTypeHeader")
                                End If
                            Else
                                'Debit,Credit Receipt
                                If dtTable.Rows(TRow)("DocType") = 35 Then
                                    strDocNameHeader = strExtraLan
                                Else
                                    strDocNameHeader = strReceiptLan
                                End If
                            End If
                        End If

                        ' If any of the three receipt parts is DBNull, the row shows "-" and gets
                        ' no link. Otherwise, the header, year, month and ID are combined into one
                        ' receipt number.
                        If IsDBNull(dtTable.Rows(TRow)("ReceiptID")) = True Or IsDBNull(dtTable.Rows(TRow)("ReceiptMonth")) = True Or IsDBNull(dtTable.Rows(TRow)("ReceiptYear")) = True Then
                            sReceiptID = "-"
                        Else
                            sReceiptID = FormatDocNumber.GetReceiptHeader(strDocNameHeader, dtTable.Rows(TRow)("ReceiptYear"), dtTable.Rows(TRow)("ReceiptMonth"), dtTable.Rows(TRow)("ReceiptID"))
                        End If

                        ' A second document number, built from the F-prefixed columns, is shown on
                        ' a new line under the receipt number whenever DocTypeHeader is present.
                        If Not IsDBNull(dtTable.Rows(TRow)("DocTypeHeader")) Then
                            strFullReceiptID = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(TRow)("DocTypeHeader"), dtTable.Rows(TRow)("FReceiptYear"), dtTable.Rows(TRow)("FReceiptMonth"), dtTable.Rows(TRow)("FReceiptID"))
                        Else
                            strFullReceiptID = ""
                        End If
                        ' A resolvable receipt becomes a link that opens BillDetails.aspx in a
                        ' popup, keyed by ComputerID, ShopID and TransactionID.
                        If sReceiptID <> "-" Then
                            dBillDate = "<a class=" & Chr(34) & "smallText" & Chr(34) & " href=" & Chr(34) & "JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(TRow)("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(TRow)("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()" & Chr(34) & ">" & sReceiptID & "</a>" & strReceiptSuffix & strFullReceiptID
                        Else
                            dBillDate = sReceiptID & strReceiptSuffix
                        End If
                        row("Description") = dBillDate
                    Else
                        row("Description") = dtTable.Rows(TRow)("SaleDate")
                        dBillDate = dtTable.Rows(TRow)("SaleDate")
                    End If
                End If
            End If
            ' The chart receives FinalAmount for every row, including rows that are excluded from
            ' the totals in receipt view.
            row("Value1") = FinalAmount
            dtGraph.Rows.Add(row)

            ' Totals are updated only for counted rows. Excluded receipt rows switch to the red
            ' style and get label row 96 appended to their text.
            If DisplayReceipt = True Then
                If dtTable.Rows(TRow)("TransactionStatusID") = 2 Then
                    strFontColor = "smallText"
                    TotalAmount = TotalAmount + dtTable.Rows(TRow)("RetailPrice")
                    TotalDiscount = TotalDiscount + RowDiscount
                    ' Totalservicecharge includes service-charge VAT. TotalservicechargeVat is
                    ' kept separately so the "E" total row can remove it again.
                    Totalservicecharge = Totalservicecharge + (dtTable.Rows(TRow)("ServiceCharge") + dtTable.Rows(TRow)("ServiceChargeVAT"))
                    TotalservicechargeVat = TotalservicechargeVat + dtTable.Rows(TRow)("ServiceChargeVAT")
                    TotalCash_VATable = TotalCash_VATable + (FinalAmount - dtTable.Rows(TRow)("TransactionVAT"))
                    TotalVat = TotalVat + dtTable.Rows(TRow)("TransactionVAT")
                    TotalAmtIncVAT = TotalAmtIncVAT + FinalAmount
                    TotalMSaleVATable = TotalMSaleVATable + dtTable.Rows(TRow)("TransactionVATable")
                    ' Matches the third "E" row cell, excluded VAT plus service-charge VAT, which
                    ' the "E" total row shows as a sum.
                    TotalMSaleNovat = TotalMSaleNovat + (dtTable.Rows(TRow)("ServiceChargeVAT") + dtTable.Rows(TRow)("TransactionExcludeVAT"))
                    TotalPaidCash = TotalPaidCash + dtTable.Rows(TRow)("TotalCustomer")
                    TotalBill = TotalBill + dtTable.Rows(TRow)("TotalBill")
                Else
                    strFontColor = "smallRedText"
                    dBillDate += " " + dtLang.Rows(96)(LangText)
                End If
            Else
                strFontColor = "smallText"
                TotalAmount = TotalAmount + dtTable.Rows(TRow)("RetailPrice")
                TotalDiscount = TotalDiscount + RowDiscount
                Totalservicecharge = Totalservicecharge + (dtTable.Rows(TRow)("ServiceCharge") + dtTable.Rows(TRow)("ServiceChargeVAT"))
                TotalservicechargeVat = TotalservicechargeVat + dtTable.Rows(TRow)("ServiceChargeVAT")
                TotalCash_VATable = TotalCash_VATable + (FinalAmount - dtTable.Rows(TRow)("TransactionVAT"))
                TotalVat = TotalVat + dtTable.Rows(TRow)("TransactionVAT")
                TotalAmtIncVAT = TotalAmtIncVAT + FinalAmount
                TotalMSaleVATable = TotalMSaleVATable + dtTable.Rows(TRow)("TransactionVATable")
                TotalMSaleNovat = TotalMSaleNovat + (dtTable.Rows(TRow)("ServiceChargeVAT") + dtTable.Rows(TRow)("TransactionExcludeVAT"))
                TotalPaidCash = TotalPaidCash + dtTable.Rows(TRow)("TotalCustomer")
                TotalBill = TotalBill + dtTable.Rows(TRow)("TotalBill")
            End If

            ' The total row after the loop writes the same columns under the same conditions. Any
            ' column added or removed here must be mirrored there, or the two rows no longer line
            ' up.
            StrSimpleReport.Append("<tr bgColor=" & Chr(34) & "white" & Chr(34) & ">")
            StrSimpleReport.Append("<td align=" & Chr(34) & "left" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & dBillDate & "</td>")
            ' The table-name column exists only in restaurant receipt view. The total row covers
            ' it with a two-column label cell.
            If DisplayReceipt = True And IsRestaurant = True Then
                StrSimpleReport.Append(("<td align=""center"" class=""" & strFontColor & """>") + dtTable.Rows(TRow)("TableName") + "</td>")
            End If

            ' The bill count is shown per row only outside receipt view, where a row can cover
            ' many bills.
            If DisplayReceipt <> True Then
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TotalBill")).ToString(FormatObject.QtyFormat, FormatInfo) & "</td>")
            End If
            If IsRestaurant = True Then
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TotalCustomer")).ToString(FormatObject.QtyFormat, FormatInfo) & "</td>")
            End If
            StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("RetailPrice")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & RowDiscount.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("RetailPrice") - RowDiscount).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            ' In the "V" layout the cells are service charge with its VAT, final amount, VATable
            ' and VAT. In the "E" layout they are service charge alone, the amount before excluded
            ' VAT and service-charge VAT, those two VAT parts combined, final amount, VATable
            ' minus VAT, and VAT. With the 1127 example, "E" shows 1050 and 77.
            If CFormatType = "V" Then
                TotalMinusDis = FinalAmount
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("ServiceCharge") + dtTable.Rows(TRow)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & FinalAmount.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TransactionVATable")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            Else
                TotalMinusDis = FinalAmount - dtTable.Rows(TRow)("TransactionExcludeVAT") - dtTable.Rows(TRow)("ServiceChargeVAT")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("ServiceCharge")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(FinalAmount - dtTable.Rows(TRow)("TransactionExcludeVAT") - dtTable.Rows(TRow)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TransactionExcludeVAT") + dtTable.Rows(TRow)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & FinalAmount.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TransactionVATable") - dtTable.Rows(TRow)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            End If
            ' Per-row payment sums are reset here, because the pay loop below adds into them for
            ' each match.
            TotalCreditMoneyPerRow = 0
            TotalChangeBillDiscount = 0
            TotalMSalePerRow = 0

            ' For each payment column, every PayTypeData row is scanned. The match key depends on
            ' dtTable: TransactionID plus ComputerID, else ShopID, else SaleDate text. Each match
            ' appends its own cell, so one row per pay type per key keeps the columns aligned.
            For j = 0 To PayTypeList.Rows.Count - 1
                chkCash = False
                For k = 0 To PayTypeData.Rows.Count - 1
                    CheckDataInPayTypeData = False
                    If dtTable.Columns.Contains("TransactionID") Then
                        If dtTable.Rows(TRow)("TransactionID") = PayTypeData.Rows(k)("TransactionID") And dtTable.Rows(TRow)("ComputerID") = PayTypeData.Rows(k)("ComputerID") Then
                            CheckDataInPayTypeData = True
                        End If
                    ElseIf dtTable.Columns.Contains("ShopID") Then
                        If dtTable.Rows(TRow)("ShopID") = PayTypeData.Rows(k)("ShopID") Then
                            CheckDataInPayTypeData = True
                        End If
                    Else
                        If dtTable.Rows(TRow)("SaleDate").ToString = PayTypeData.Rows(k)("SaleDate").ToString Then
                            CheckDataInPayTypeData = True
                        End If
                    End If
                    ' Column totals and TotalCreditMoney grow only for counted rows. The per-row
                    ' sums further down grow for every match, so excluded receipt rows still show
                    ' what was paid.
                    If PayTypeData.Rows(k)("PayTypeID") = PayTypeList.Rows(j)("PayTypeID") And CheckDataInPayTypeData = True Then    'if found Value
                        If DisplayReceipt = True Then
                            If dtTable.Rows(TRow)("TransactionStatusID") = 2 Then
                                strFontColor = "smallText"
                                ArrayPayTypeTransID(j) += PayTypeData.Rows(k)("TotalPay")
                                ArrayPayTypeTotalPayDiscount(j) += PayTypeData.Rows(k)("TotalPayDiscount")
                                TotalCreditMoney = TotalCreditMoney + PayTypeData.Rows(k)("TotalPay")
                            Else
                                strFontColor = "smallRedText"
                            End If
                        Else
                            strFontColor = "smallText"
                            ArrayPayTypeTransID(j) += PayTypeData.Rows(k)("TotalPay")
                            ArrayPayTypeTotalPayDiscount(j) += PayTypeData.Rows(k)("TotalPayDiscount")
                            TotalCreditMoney = TotalCreditMoney + PayTypeData.Rows(k)("TotalPay")
                        End If

                        ' Payments of non-sale pay types are collected for the row's non-sale
                        ' payment column.
                        If PayTypeData.Rows(k)("IsSale") = 1 Then
                        Else
                            TotalChangeBillDiscount = TotalChangeBillDiscount + PayTypeData.Rows(k)("TotalPay")
                        End If
                        ' A payment with a discount shows both amounts, for example
                        ' "500.00/50.00". Otherwise only the paid amount is shown.
                        If PayTypeData.Rows(k)("TotalPayDiscount") > 0 Then
                            StrSimpleReport.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strFontColor & """>" & CDbl(PayTypeData.Rows(k)("TotalPay")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "/" & CDbl(PayTypeData.Rows(k)("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                        Else
                            StrSimpleReport.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strFontColor & """>" & CDbl(PayTypeData.Rows(k)("TotalPay")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                        End If
                        TotalMSalePerRow = TotalMSalePerRow + PayTypeData.Rows(k)("TotalPayDiscount")
                        TotalCreditMoneyPerRow = TotalCreditMoneyPerRow + PayTypeData.Rows(k)("TotalPay")
                        chkCash = True
                    End If
                Next
                ' No matching payment for this pay type leaves a "-" placeholder, which keeps
                ' later columns aligned.
                If chkCash = False Then
                    StrSimpleReport.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")
                End If
            Next
            'End Get pay type
            StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & TotalCreditMoneyPerRow.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")

            ' Both amounts are rounded to 2 decimals before comparing, so floating-point noise is
            ' not reported as a difference. The cell shows paid minus FinalAmount; for example,
            ' paid 1130 and final 1127 show 3.00. Excluded receipt rows always show "-".
            If (Math.Round(FinalAmount, 2) - Math.Round(TotalCreditMoneyPerRow, 2)) <> 0 Then
                If DisplayReceipt = True Then
                    If dtTable.Rows(TRow)("TransactionStatusID") = 2 Then
                        StrSimpleReport.Append("<td align=""right"" class=""" & strFontColor & """>" & CDbl(TotalCreditMoneyPerRow - FinalAmount).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                    Else
                        StrSimpleReport.Append("<td align=""right"" class=""" & strFontColor & """>-</td>")
                    End If
                Else
                    StrSimpleReport.Append("<td align=""right"" class=""" & strFontColor & """>" & CDbl(TotalCreditMoneyPerRow - FinalAmount).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                End If
            Else
                StrSimpleReport.Append("<td align=""right"" class=""" & strFontColor & """>-</td>")
            End If

            ' Average per bill is TotalMinusDis divided by the row's TotalBill. This is Double
            ' division, so a zero divisor gives Infinity or NaN instead of an exception. The
            ' per-customer average below behaves the same way.
            StrSimpleReport.Append("<td align=""right"" class=""" & strFontColor & """>" & CDbl(TotalMinusDis / dtTable.Rows(TRow)("TotalBill")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            If IsRestaurant = True Then
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(TotalMinusDis / dtTable.Rows(TRow)("TotalCustomer")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            End If

            ' Each not-in-revenue type gets one cell, shown in parentheses; for example, 200
            ' becomes "(200.00)". RowInTotals applies the same counting rule as the main totals,
            ' so excluded receipt rows appear but are not added.
            If EnableNotInRevenue = True Then
                TotalNotInRevToTable = 0
                TotalNotInRev = 0
                Dim RowInTotals As Boolean = DisplayReceipt <> True OrElse dtTable.Rows(TRow)("TransactionStatusID") = 2
                For iRev = 0 To NotInRevenue.Rows.Count - 1
                    If Not IsDBNull(dtTable.Rows(TRow)("TotalNotInRevenue" & NotInRevenue.Rows(iRev)("NotInRevenueID").ToString)) Then
                        StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">(" & CDbl(dtTable.Rows(TRow)("TotalNotInRevenue" & NotInRevenue.Rows(iRev)("NotInRevenueID").ToString)).ToString(FormatObject.CurrencyFormat, FormatInfo) & ")</td>")
                        TotalNotInRevToTable = TotalNotInRevToTable + dtTable.Rows(TRow)("TotalNotInRevenue" & NotInRevenue.Rows(iRev)("NotInRevenueID").ToString)
                        If RowInTotals Then NotInRev(iRev) = NotInRev(iRev) + dtTable.Rows(TRow)("TotalNotInRevenue" & NotInRevenue.Rows(iRev)("NotInRevenueID").ToString)
                    Else
                        StrSimpleReport.Append("<td align=""right"" class=""" & strFontColor & """>-</td>")
                    End If
                Next

                ' TotalNotInRev takes this row's used package value, which the prepaid net cell
                ' adds back. Only counted rows add it to the package total.
                If Not IsDBNull(dtTable.Rows(TRow)("TotalUsedPackage")) Then
                    StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & CDbl(dtTable.Rows(TRow)("TotalUsedPackage")).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                    TotalNotInRev = dtTable.Rows(TRow)("TotalUsedPackage")
                    If RowInTotals Then TotalPackageRevNotAllTime = TotalPackageRevNotAllTime + dtTable.Rows(TRow)("TotalUsedPackage")
                Else
                    StrSimpleReport.Append("<td align=""right"" class=""" & strFontColor & """>-</td>")
                End If
            End If

            ' For example, paid 1130, payment discounts 50, not-in-revenue 200 and used package 30
            ' give 1130 - 50 - 200 + 30 = 910.
            If CanCallPrePaid = True Then
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & (TotalCreditMoneyPerRow - TotalMSalePerRow - TotalNotInRevToTable + TotalNotInRev).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            End If

            ' The first cell is the row's non-sale payments on a yellow background; the second is
            ' the row's paid total minus them.
            If HaveMemberDiscount = True Then
                If TotalChangeBillDiscount > 0 Then
                    StrSimpleReport.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strFontColor & """>" & TotalChangeBillDiscount.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
                Else
                    StrSimpleReport.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strFontColor & """>-</td>")
                End If
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & (TotalCreditMoneyPerRow - TotalChangeBillDiscount).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            End If

            StrSimpleReport.Append("</tr>")
        Next

        ' The total row follows. Its label sits in the first cell, and every other cell mirrors a
        ' per-row column.
        TotalCash_Change = 0

        StrSimpleReport.Append("<tr bgColor=""#ebebeb"">")
        ' The colspan of 2 covers the table-name column that only restaurant receipt rows have.
        If DisplayReceipt = True And IsRestaurant = True Then
            StrSimpleReport.Append("<td align=""right"" colspan=""2"" class=""smallText"">" + dtLang.Rows(97)(LangText) + "</td>")
        Else
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" + dtLang.Rows(97)(LangText) + "</td>")
        End If
        If DisplayReceipt <> True Then
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalBill).ToString(FormatObject.QtyFormat, FormatInfo) & "</td>")
        End If
        If IsRestaurant = True Then
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalPaidCash).ToString(FormatObject.QtyFormat, FormatInfo) & "</td>")
        End If
        StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalAmount.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalDiscount.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & (TotalAmount - TotalDiscount).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        ' Totalrow is the average base and follows the layout. In "V" it is TotalAmtIncVAT. In "E"
        ' it is amount minus discount plus service charge without its VAT, which equals the sum of
        ' the counted rows' "E" TotalMinusDis.
        If CFormatType = "V" Then
            Totalrow = TotalAmtIncVAT
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & Totalservicecharge.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalAmtIncVAT.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalMSaleVATable.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalVat.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        Else
            Totalrow = TotalAmount - TotalDiscount + Totalservicecharge - TotalservicechargeVat
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & (Totalservicecharge - TotalservicechargeVat).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & (TotalAmount - TotalDiscount + Totalservicecharge - TotalservicechargeVat).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalMSaleNovat.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalAmtIncVAT.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & (TotalMSaleVATable - TotalVat).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalVat.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        End If

        ' Each pay type writes its column total, with "/discount" appended when that total's
        ' discount is positive, whichever PayTypeID branch is taken. Non-sale types also feed
        ' TotalCash_Change, and every type's discount feeds TotalCash_Voucher.
        For j = 0 To PayTypeList.Rows.Count - 1
            If PayTypeList.Rows(j)("IsSale") = 1 Then
                strFontColor = "smallText"
            Else
                strFontColor = "smallText"
                TotalCash_Change += ArrayPayTypeTransID(j)
            End If
            TotalCash_Voucher += ArrayPayTypeTotalPayDiscount(j)

            If ArrayPayTypeTotalPayDiscount(j) > 0 Then
                StrDIV = "/" & ArrayPayTypeTotalPayDiscount(j).ToString(FormatObject.CurrencyFormat, FormatInfo)
            Else
                StrDIV = ""
            End If
            If PayTypeList.Rows(j)("PayTypeID") = 7 Or (PayTypeList.Rows(j)("PayTypeID") >= 10 And PayTypeList.Rows(j)("IsSale") = 1 And PayTypeList.Rows(j)("IsOtherReceipt") = 0) Then
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & ArrayPayTypeTransID(j).ToString(FormatObject.CurrencyFormat, FormatInfo) & StrDIV & "</td>")
            Else
                If PayTypeList.Rows(j)("PayTypeID") = 2 Then
                    StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & ArrayPayTypeTransID(j).ToString(FormatObject.CurrencyFormat, FormatInfo) & StrDIV & "</td>")
                ElseIf PayTypeList.Rows(j)("PayTypeID") = 5 Then
                    StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & ArrayPayTypeTransID(j).ToString(FormatObject.CurrencyFormat, FormatInfo) & StrDIV & "</td>")
                ElseIf PayTypeList.Rows(j)("PayTypeID") = 3 Then
                    StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & ArrayPayTypeTransID(j).ToString(FormatObject.CurrencyFormat, FormatInfo) & StrDIV & "</td>")
                ElseIf PayTypeList.Rows(j)("PayTypeID") = 9 Then
                    StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & ArrayPayTypeTransID(j).ToString(FormatObject.CurrencyFormat, FormatInfo) & StrDIV & "</td>")
                Else
                    StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & strFontColor & Chr(34) & ">" & ArrayPayTypeTransID(j).ToString(FormatObject.CurrencyFormat, FormatInfo) & StrDIV & "</td>")
                End If
            End If
        Next
        StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalCreditMoney.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")

        ' Uses the same 2-decimal comparison as the rows. It shows paid total minus TotalAmtIncVAT
        ' only when the two differ.
        If (Math.Round(TotalAmtIncVAT, 2) - Math.Round(TotalCreditMoney, 2)) <> 0 Then
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & (TotalCreditMoney - TotalAmtIncVAT).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        Else
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">-</td>")
        End If

        ' Bills and customers are Integer totals. Dividing the Double Totalrow by zero yields
        ' Infinity or NaN.
        StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & CDbl(Totalrow / TotalBill).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        If IsRestaurant = True Then
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & CDbl(Totalrow / TotalPaidCash).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        End If

        ' Only types with a positive total show an amount and add it to TotalOtherDiscount; others
        ' show "-". The first type's amount links to report_packagesummary.aspx. Single quotes in
        ' the dates are escaped with a backslash so they do not end the JavaScript string.
        If EnableNotInRevenue = True Then
            For iRev = 0 To NotInRevenue.Rows.Count - 1
                If NotInRev(iRev) > 0 Then
                    If iRev = 0 Then
                        StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & "><a class=" & Chr(34) & "smallText" & Chr(34) & " href=" & Chr(34) & "JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()" & Chr(34) & ">(" & NotInRev(iRev).ToString(FormatObject.CurrencyFormat, FormatInfo) & ")</a></td>")
                    Else
                        StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">(" & NotInRev(iRev).ToString(FormatObject.CurrencyFormat, FormatInfo) & ")</td>")
                    End If
                    TotalOtherDiscount += NotInRev(iRev)
                Else
                    StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">-</td>")
                End If
            Next
            ' The package total links to report_service_package.aspx with the same shop and date
            ' parameters when it is positive.
            If TotalPackageRevNotAllTime > 0 Then
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & "><a class=" & Chr(34) & "smallText" & Chr(34) & " href=" & Chr(34) & "JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()" & Chr(34) & ">" & TotalPackageRevNotAllTime.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</a></td>")
            Else
                StrSimpleReport.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">-</td>")
            End If
        End If

        ' This mirrors the per-row prepaid formula over the totals. TotalOtherDiscount holds only
        ' the positive not-in-revenue totals, and both not-in-revenue terms are 0 when the feature
        ' is off.
        If CanCallPrePaid = True Then
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & (TotalCreditMoney - TotalCash_Voucher - TotalOtherDiscount + TotalPackageRevNotAllTime).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        End If

        ' Non-sale payment total over counted rows, followed by the paid total minus it, matching
        ' the per-row pair.
        If HaveMemberDiscount = True Then
            If TotalCash_Change > 0 Then
                StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & TotalCash_Change.ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
            Else
                StrSimpleReport.Append("<td align=""right"" class=""smallText"">-</td>")
            End If
            StrSimpleReport.Append("<td align=""right"" class=""smallText"">" & (TotalCreditMoney - TotalCash_Change).ToString(FormatObject.CurrencyFormat, FormatInfo) & "</td>")
        End If
        StrSimpleReport.Append("</tr>")
        StrSimpleReport.Append("</table>")

        ' Slot 0 receives the overall discount, alongside the per-kind breakdown gathered in the
        ' loop.
        ArrayAllOtherDiscount(0) = TotalDiscount

        Return StrSimpleReport.ToString
    End Function
#End Region

End Class
