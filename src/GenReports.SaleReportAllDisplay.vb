' Builds the body rows and closing summary row of an HTML sales table, one row per record in
' dtTable, and returns them as a string that ends with "</table>" but never opens one, so the
' caller supplies the opening table and header markup. Each row's discounts, service charge, VAT,
' payments by pay type, not-in-revenue amounts and used packages are computed and accumulated into
' running totals, which the summary row prints along with drill-down links. A set of flags decided
' before the loop (VatColType, DisplayReceipt, isShopOrFranchise, IsEnableNoInReven,
' PrepaidDiscount, FoundPayTypeInSale) governs which optional columns appear, and the same flags
' shape both body rows and summary row so their cells line up. In parallel, a "Data" table is
' added to GraphData with one label and SalePrice per record, and when DisplaySummary is set the
' output of SaleReportSummary is appended after the table.
Imports System.Text
Imports System.Math
Imports MySql.Data.MySqlClient
Imports System.Globalization
Imports Newtonsoft.Json

Imports BackOfficeClass
Imports CostingClass
Imports MG = POSBackOfficeReport.MakeGrid
Imports POSMySQL
Imports pRoMiSeUtil
Imports pRoMiSeLanguage
Imports pRoMiSePPPD = pRoMiSeProgramProperty.Data

Partial Public Class GenReports

#Region "SaleReportAll"
    ''' <summary>
    ''' GraphData is passed ByRef and receives a new table named "Data", so calling this twice with
    ''' the same DataSet throws on the duplicate table name. PayTypeData rows are matched to dtTable
    ''' rows by TransactionID and ComputerID, by ShopID, or by SaleDate text, depending on which
    ''' columns dtTable has. ViewOption, PaymentResult and PayByCreditMoney are only handed on to
    ''' SaleReportSummary.
    ''' </summary>
    Public Function SaleReportAllDisplay(ByRef GraphData As DataSet, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, _
    ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, _
    ByVal PayByCreditMoney As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal DisplaySummary As Boolean, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every number in the output is formatted with this culture together with
        ' FormatObject.CurrencyFormat or FormatObject.QtyFormat.
        Dim myCIformat As New CultureInfo(FormatObject.CultureString)

        Dim clsC As New BackOfficeClass.Configuration.CCategory
        Dim clsP As New BackOfficeClass.Configuration.CPreferences
        ' Row 0 of this table supplies SummaryPrepaidInSaleReport, EnableNotInRevenue and
        ' FrontSystemType, so an empty result makes the Rows(0) reads below throw.
        Dim dtProperty As DataTable = clsP.PropertyInfo(1, objCnn)
        Dim ReportHtml As New StringBuilder

        ' Total of every discount column for the current row; it is reset at the top of each loop
        ' pass and printed in the row's discount cell.
        Dim Member_Discount As Double = 0
        Dim SumOfSubTotal As Double = 0.0
        Dim SumOfDiscount As Double = 0.0
        Dim SumOfServiceCharge As Double = 0.0
        Dim SumOfServiceChargeVAT As Double = 0.0
        ' Sums of the non-voided rows; SumOfServiceCharge includes service-charge VAT, and
        ' SumOfServiceChargeVAT is kept apart so the "E" layout can subtract it again in the
        ' summary.
        Dim NetSales As Double = 0.0
        Dim SumOfVAT As Double = 0.0
        Dim SummaryOfSubTotal As Double = 0.0
        Dim CountTotalBill As Integer = 0
        Dim CountTotalPerson As Integer = 0
        Dim SummaryOfGrandTotal As Double = 0.0
        ' Per-row payment figures, reset before each row's pay-type loop: total paid, the prepaid
        ' part of it (IsSale not 1), and payment discounts.
        Dim SumOfRevenuPerRow As Double = 0.0
        Dim SumOfRevenuPerRowPP As Double = 0.0
        Dim SumPaymentRevenueDiscount As Double = 0.0
        ' Grand total of TotalPay over counted rows (all rows, or only status 2 rows in receipt
        ' mode), printed in the summary and used for the summary difference and net columns.
        Dim SumPaymentRevenue As Double = 0.0
        ' Sum of the per-pay-type payment discounts, filled in the summary loop and subtracted in
        ' the summary net column.
        Dim SumOfPayByPrepaidSum As Double = 0.0
        Dim SumOfVATable As Double = 0.0
        ' Set when at least one pay type has IsSale = 0 and SummaryPrepaidInSaleReport is 1; it
        ' adds a prepaid column and a remainder column to every row and to the summary.
        Dim FoundPayTypeInSale As Boolean = False
        ' Set when any pay type has a positive PrepaidDiscountPercent or when not-in-revenue is
        ' enabled; it adds the net-after-discount column.
        Dim PrepaidDiscount As Boolean = False
        Dim DiscountOnly() As Double
        ' Discount buckets passed to SaleReportSummary: slot 0 receives the overall discount at
        ' the end, 1 price promotion plus RetailPrice minus Price, 2 member, 3 staff, 4 coupon, 5
        ' voucher, and 6 collects other percent, each-product other and other amount discounts.
        ReDim DiscountOnly(7)
        ' Holds each row's billed total (net sale plus service charge, and in the "V" layout also
        ' service-charge VAT), which is compared with that row's payments to produce the
        ' difference column.
        Dim PricePromotionDiscount As Double = 0
        ' Running sum of the billed totals of counted rows, compared with SumPaymentRevenue in the
        ' summary difference column.
        Dim PaySubTotalAllRow As Double = 0

        Dim SumOfPayByPrepaid() As Double
        Dim SumOfPayByPrepaidDiscount() As Double
        ' Both arrays are indexed in step with PayTypeList rows and hold the summed TotalPay and
        ' TotalPayDiscount per pay type; an empty PayTypeList gives zero-length arrays.
        ReDim SumOfPayByPrepaid(PayTypeList.Rows.Count - 1)
        ReDim SumOfPayByPrepaidDiscount(PayTypeList.Rows.Count - 1)

        Dim NetPayById As Double
        Dim Description As String
        Dim TransactionNumber As String
        Dim Color As String
        Dim DiscountPayType As String
        Dim DocHeader As String
        Dim VoidHeader As String
        Dim intY As Integer
        Dim SumOfMyNotInRevenue As Double
        Dim SumNoIn As Double
        Dim UsedPackage As Double
        Dim SumOfUsedPackage As Double
        Dim SumOfPayByPrepaid_ As Double
        Dim Total_ As Double
        Dim Dr As DataRow
        Dim i, j, iTrans As Integer

        ' One pass over the pay types decides the optional prepaid columns before any row is
        ' written, so every row gets the same column set.
        For iTrans = 0 To PayTypeList.Rows.Count - 1

            SumOfPayByPrepaid(iTrans) = 0
            SumOfPayByPrepaidDiscount(iTrans) = 0

            ' For example, a list with cash (IsSale 1) and a prepaid card (IsSale 0) turns
            ' FoundPayTypeInSale on only when the shop property SummaryPrepaidInSaleReport is also
            ' 1.
            If PayTypeList.Rows(iTrans)("IsSale") = 0 Then ' Prepaid
                If (dtProperty.Rows(0)("SummaryPrepaidInSaleReport") = 1) Then 'Display Prepaid in sale report

                    FoundPayTypeInSale = True

                End If
            End If

            If PayTypeList.Rows(iTrans)("PrepaidDiscountPercent") > 0 Then
                PrepaidDiscount = True
            End If

        Next

        Dim dtTotal As DataTable

        ' The graph table gets one row per dtTable record, including voided ones, with the label
        ' in Description and SalePrice in Value1.
        dtTotal = GraphData.Tables.Add("Data")

        dtTotal.Columns.Add("Description")

        dtTotal.Columns.Add("Value1", GetType(Double))

        Dim DiscountHeader As String = ""
        Dim NumVoidDoc As String = ""
        Dim ShopShowReceipt As Integer
        Dim dtShopShowReceipName As DataTable

        ' A ShopID of 0 takes its display settings from the ProductLevel row with ID 1; any other
        ' ShopID uses its own row.
        ShopShowReceipt = ShopID

        If ShopID = 0 Then
            ShopShowReceipt = 1
        End If

        ' The ID is an Integer converted to text, and the result must contain at least one row
        ' because Rows(0) is read right after.
        dtShopShowReceipName = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopShowReceipt.ToString, objCnn)

        ' "V" shows service charge with its VAT and VATable as stored; "E"
        ' (DisplayReceiptVATableType 2) shows service charge without its VAT and VATable minus
        ' VAT, in both body rows and summary.
        Dim VatColType As String = "V"

        If dtShopShowReceipName.Rows(0)("DisplayReceiptVATableType") = 2 Then
            VatColType = "E"
        End If

        Dim isShopOrFranchise As Boolean = False

        ' ShopType 1 adds a TableName column, but only in receipt mode; the summary label then
        ' spans two columns to match.
        If dtShopShowReceipName.Rows(0)("ShopType") = 1 Then
            isShopOrFranchise = True
        End If

        ' Document headers are fetched only in receipt mode; when no row or a null header is
        ' found, DocHeader stays unset and NumVoidDoc stays empty, and receipt numbers are built
        ' with that.
        If DisplayReceipt = True Then

            Dim dtBillDocument As DataTable
            dtBillDocument = clsC.GetDocType(1, 0, 8, 1, objCnn)

            If dtBillDocument.Rows.Count > 0 Then

                ' DocHeader is later used as the number prefix for ordinary receipts when
                ' FrontSystemType is not 1.
                If IsDBNull(dtBillDocument.Rows(0)("DocumentTypeHeader")) = False Then
                    DocHeader = CStr(dtBillDocument.Rows(0)("DocumentTypeHeader"))
                End If
            End If

            Dim dtBillDocumentV As DataTable
            dtBillDocumentV = clsC.GetDocType(1, 0, 35, 1, objCnn)

            If dtBillDocumentV.Rows.Count > 0 Then

                If IsDBNull(dtBillDocumentV.Rows(0)("DocumentTypeHeader")) = False Then
                    ' NumVoidDoc is the prefix used for rows whose DocType is 35 when
                    ' FrontSystemType is not 1.
                    NumVoidDoc = CStr(dtBillDocumentV.Rows(0)("DocumentTypeHeader"))
                End If

            End If

        End If

        Dim IsEnableNoInReven As Boolean = False

        ' Any failure reading EnableNotInRevenue, such as a missing column or a null that cannot
        ' convert, leaves the feature off instead of stopping the report.
        Try

            IsEnableNoInReven = dtProperty.Rows(0)("EnableNotInRevenue")
            ' Enabling not-in-revenue also forces the net column on, because that column is where
            ' not-in-revenue and used-package amounts are netted out.
            If IsEnableNoInReven Then
                PrepaidDiscount = True
            End If

        Catch ex As Exception
            IsEnableNoInReven = False
        End Try

        Dim dtNotInRevenueType As DataTable

        ' One accumulator per not-in-revenue type, aligned by index with these rows; when the
        ' feature is on, dtTable must carry a "TotalNotInRevenue" column for every NotInRevenueID.
        dtNotInRevenueType = NotInRevenueType(objCnn)

        Dim Mymultiplenotinrevenue() As Double
        ReDim Mymultiplenotinrevenue(dtNotInRevenueType.Rows.Count - 1)

        SumOfMyNotInRevenue = 0
        For j = 0 To dtNotInRevenueType.Rows.Count - 1

            Mymultiplenotinrevenue(j) = 0

        Next

        SumOfUsedPackage = 0
        UsedPackage = 0
        Dim SaleDateText As String = ""
        Dim FoundTransaction As Boolean = False

        ' Main pass: each dtTable record yields one graph row and one HTML row, and counted
        ' records feed the totals.
        For i = 0 To dtTable.Rows.Count - 1

            Member_Discount = 0

            ' In receipt mode only status 2 rows collect discounts, so voided receipts show a zero
            ' discount and add nothing to DiscountOnly; in summary mode every row is counted.
            If DisplayReceipt = True Then
                If dtTable.Rows(i)("TransactionStatusID") = 2 Then

                    If IsDBNull(dtTable.Rows(i)("MemberDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("MemberDiscount")
                        DiscountOnly(2) += dtTable.Rows(i)("MemberDiscount")
                    End If

                    If IsDBNull(dtTable.Rows(i)("StaffDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("StaffDiscount")
                        DiscountOnly(3) += dtTable.Rows(i)("StaffDiscount")
                    End If

                    If IsDBNull(dtTable.Rows(i)("CouponDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("CouponDiscount")
                        DiscountOnly(4) += dtTable.Rows(i)("CouponDiscount")
                    End If

                    If IsDBNull(dtTable.Rows(i)("OtherPercentDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("OtherPercentDiscount")
                        DiscountOnly(6) += dtTable.Rows(i)("OtherPercentDiscount")

                    End If


                    If IsDBNull(dtTable.Rows(i)("EachProductOtherDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("EachProductOtherDiscount")
                        DiscountOnly(6) += dtTable.Rows(i)("EachProductOtherDiscount")

                    End If

                    If IsDBNull(dtTable.Rows(i)("VoucherDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("VoucherDiscount")
                        DiscountOnly(5) += dtTable.Rows(i)("VoucherDiscount")

                    End If

                    If IsDBNull(dtTable.Rows(i)("OtherAmountDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("OtherAmountDiscount")
                        DiscountOnly(6) += dtTable.Rows(i)("OtherAmountDiscount")

                    End If


                    If IsDBNull(dtTable.Rows(i)("PricePromotionDiscount")) = False Then
                        Member_Discount += dtTable.Rows(i)("PricePromotionDiscount")
                        DiscountOnly(1) += dtTable.Rows(i)("PricePromotionDiscount")

                    End If

                    ' A gap between RetailPrice and Price is treated as promotion discount, e.g.
                    ' RetailPrice 120 and Price 100 add 20 to both Member_Discount and
                    ' DiscountOnly(1); both values must be non-null.
                    If IsDBNull(dtTable.Rows(i)("RetailPrice")) = False And IsDBNull(dtTable.Rows(i)("Price")) = False Then
                        Member_Discount += dtTable.Rows(i)("RetailPrice") - dtTable.Rows(i)("Price")
                        DiscountOnly(1) += dtTable.Rows(i)("RetailPrice") - dtTable.Rows(i)("Price")

                    End If

                End If

            Else
                ' Same discount accumulation as the receipt branch, applied to every row
                ' regardless of status.
                If IsDBNull(dtTable.Rows(i)("MemberDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("MemberDiscount")
                    DiscountOnly(2) += dtTable.Rows(i)("MemberDiscount")
                End If

                If IsDBNull(dtTable.Rows(i)("StaffDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("StaffDiscount")
                    DiscountOnly(3) += dtTable.Rows(i)("StaffDiscount")
                End If

                If IsDBNull(dtTable.Rows(i)("CouponDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("CouponDiscount")
                    DiscountOnly(4) += dtTable.Rows(i)("CouponDiscount")
                End If

                If IsDBNull(dtTable.Rows(i)("OtherPercentDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("OtherPercentDiscount")
                    DiscountOnly(6) += dtTable.Rows(i)("OtherPercentDiscount")

                End If

                If IsDBNull(dtTable.Rows(i)("EachProductOtherDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("EachProductOtherDiscount")
                    DiscountOnly(6) += dtTable.Rows(i)("EachProductOtherDiscount")

                End If

                If IsDBNull(dtTable.Rows(i)("VoucherDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("VoucherDiscount")
                    DiscountOnly(5) += dtTable.Rows(i)("VoucherDiscount")

                End If

                If IsDBNull(dtTable.Rows(i)("OtherAmountDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("OtherAmountDiscount")
                    DiscountOnly(6) += dtTable.Rows(i)("OtherAmountDiscount")

                End If


                If IsDBNull(dtTable.Rows(i)("PricePromotionDiscount")) = False Then
                    Member_Discount += dtTable.Rows(i)("PricePromotionDiscount")
                    DiscountOnly(1) += dtTable.Rows(i)("PricePromotionDiscount")

                End If

                If IsDBNull(dtTable.Rows(i)("RetailPrice")) = False And IsDBNull(dtTable.Rows(i)("Price")) = False Then
                    Member_Discount += dtTable.Rows(i)("RetailPrice") - dtTable.Rows(i)("Price")
                    DiscountOnly(1) += dtTable.Rows(i)("RetailPrice") - dtTable.Rows(i)("Price")

                End If

            End If

            ' SalePrice is the row's net sale after discounts; it feeds the graph, the net column
            ' and the totals, and must not be null.
            NetPayById = dtTable.Rows(i)("SalePrice")

            SaleDateText = dtTable.Rows(i)("SaleDate").ToString

            Dr = dtTotal.NewRow
            ' The label depends on what SaleDate holds: a date gives the day number for the graph
            ' and a formatted date for HTML, a number gives a range, transaction rows give a
            ' receipt number, and anything else is shown as is.
            If IsDate(dtTable.Rows(i)("SaleDate")) Then
                Dr.Item("Description") = Day(CDate(dtTable.Rows(i)("SaleDate")))
                Description = DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(i)("SaleDate")), "DateOnly")
            ElseIf IsNumeric(dtTable.Rows(i)("SaleDate")) Then
                ' A numeric SaleDate n is shown as "n - n+1", e.g. 9 becomes "9 - 10".
                intY = CInt(dtTable.Rows(i)("SaleDate") + 1)
                Dr.Item("Description") = dtTable.Rows(i)("SaleDate").ToString & " - " & intY.ToString
                Description = dtTable.Rows(i)("SaleDate").ToString & " - " & intY.ToString

            ElseIf dtTable.Columns.Contains("TransactionID") Then

                Dim DocTypeHeader As String = ""
                ' Rows with DocType 37 always take their own DocumentTypeHeader, while other rows
                ' take it only when FrontSystemType is 1, falling back to the headers fetched
                ' earlier.
                If dtTable.Rows(i)("DocType") = 37 Then 'cash in
                    If IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) = False Then
                        DocTypeHeader = dtTable.Rows(i)("DocumentTypeHeader")
                    End If
                Else
                    If dtProperty.Rows(0)("FrontSystemType") = 1 Then
                        If IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) = False Then
                            DocTypeHeader = dtTable.Rows(i)("DocumentTypeHeader")
                        End If
                    Else
                        If dtTable.Rows(i)("DocType") = 35 Then
                            DocTypeHeader = NumVoidDoc
                        Else
                            DocTypeHeader = DocHeader
                        End If
                    End If
                End If

                ' If any of ReceiptID, ReceiptMonth or ReceiptYear is null the number is "-", and
                ' that row gets no detail link.
                If IsDBNull(dtTable.Rows(i)("ReceiptID")) = True Or IsDBNull(dtTable.Rows(i)("ReceiptMonth")) = True Or IsDBNull(dtTable.Rows(i)("ReceiptYear")) = True Then
                    TransactionNumber = "-"
                Else
                    ' The printed number is composed by GetReceiptHeader from the prefix, year,
                    ' month and receipt ID.
                    TransactionNumber = FormatDocNumber.GetReceiptHeader(DocTypeHeader, CInt(dtTable.Rows(i)("ReceiptYear")), CInt(dtTable.Rows(i)("ReceiptMonth")), CStr(dtTable.Rows(i)("ReceiptID")))

                End If


                ' The DocTypeHeader column, separate from DocumentTypeHeader, carries a second
                ' document with FReceiptYear, FReceiptMonth and FReceiptID, which is printed on a
                ' new line under the receipt number.
                If IsDBNull(dtTable.Rows(i)("DocTypeHeader")) = False Then
                    DiscountHeader = "<br>" & FormatDocNumber.GetReceiptHeader(CStr(dtTable.Rows(i)("DocTypeHeader")), CInt(dtTable.Rows(i)("FReceiptYear")), CInt(dtTable.Rows(i)("FReceiptMonth")), CStr(dtTable.Rows(i)("FReceiptID")))
                Else
                    DiscountHeader = ""
                End If

                If TransactionNumber <> "-" Then
                    ' The link opens a BillDetails popup keyed by ComputerID, ShopID and
                    ' TransactionID; the receipt number is its text.
                    Description = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i)("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(i)("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & TransactionNumber & "</a>" & VoidHeader & DiscountHeader
                Else
                    Description = TransactionNumber & VoidHeader
                End If

                Dr.Item("Description") = Description
            Else
                Dr.Item("Description") = dtTable.Rows(i)("SaleDate")
                Description = dtTable.Rows(i)("SaleDate")
            End If

            ' The graph row is added before the voided suffix is appended below, so graph labels
            ' never carry " (Voided)".
            Dr.Item("Value1") = NetPayById
            dtTotal.Rows.Add(Dr)

            ' In receipt mode only status 2 rows add to the column totals; any other status prints
            ' in red with " (Voided)" but still produces a full row.
            If DisplayReceipt = True Then
                If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                    Color = "smallText"
                    'Sum Total Display
                    SumOfSubTotal += dtTable.Rows(i)("RetailPrice")
                    SumOfDiscount += Member_Discount
                    ' Service charge is summed with its VAT; for a row with ServiceCharge 10 and
                    ' ServiceChargeVAT 0.7 this adds 10.7 here and 0.7 to SumOfServiceChargeVAT.
                    SumOfServiceCharge += dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")
                    SumOfServiceChargeVAT += dtTable.Rows(i)("ServiceChargeVAT")
                    NetSales += NetPayById - dtTable.Rows(i)("TransactionVAT")
                    SumOfVAT += dtTable.Rows(i)("TransactionVAT")
                    SummaryOfSubTotal += NetPayById
                    SumOfVATable += dtTable.Rows(i)("TransactionVATable")
                Else
                    Color = "smallRedText"
                    Description = Description & " (Voided)"
                End If
            Else

                ' Outside receipt mode there is no status check, so every row adds to the totals.
                Color = "smallText"
                'Sum Total Display
                SumOfSubTotal += dtTable.Rows(i)("RetailPrice")
                SumOfDiscount += Member_Discount
                SumOfServiceCharge += dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")
                SumOfServiceChargeVAT += dtTable.Rows(i)("ServiceChargeVAT")
                NetSales += NetPayById - dtTable.Rows(i)("TransactionVAT")
                SumOfVAT += dtTable.Rows(i)("TransactionVAT")
                SummaryOfSubTotal += NetPayById
                SumOfVATable += dtTable.Rows(i)("TransactionVATable")
            End If

            ReportHtml.Append("<tr bgColor=""white"">")
            ReportHtml.Append("<td align=""left"" class=""" & Color & """>" & Description & "</td>")
            ' This cell exists only under the same condition as the two-column summary label,
            ' keeping the columns aligned.
            If DisplayReceipt And isShopOrFranchise Then
                ReportHtml.Append("<td align=""left"" class=""" + Color + """>" + dtTable.Rows(i)("TableName") + "</td>")
            End If

            ' Grouped rows (not receipt mode) add a bill-count column, which is also summed for
            ' the summary.
            If DisplayReceipt = False Then

                CountTotalBill += dtTable.Rows(i)("TotalBill")

                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("TotalBill")).ToString(FormatObject.QtyFormat, myCIformat) & "</td>")

            End If

            ' Gross (RetailPrice), total discount and net sale cells, in that order.
            ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("RetailPrice")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(Member_Discount).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(NetPayById).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

            ' With SalePrice 100, ServiceCharge 10 and ServiceChargeVAT 0.7, "V" prints 10.70 and
            ' 110.70; the "E" branch below prints 10.00 and 110.00.
            If VatColType = "V" Then
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(NetPayById + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

                ' Only counted rows add to PaySubTotalAllRow, but PricePromotionDiscount is set
                ' for every row because the row's own difference cell needs it.
                If DisplayReceipt = True Then
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        PaySubTotalAllRow += NetPayById + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")
                    End If
                Else
                    PaySubTotalAllRow += NetPayById + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")
                End If

                PricePromotionDiscount = NetPayById + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")
            Else

                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("ServiceCharge")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(NetPayById + dtTable.Rows(i)("ServiceCharge")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

                If DisplayReceipt = True Then
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        PaySubTotalAllRow += NetPayById + dtTable.Rows(i)("ServiceCharge")
                    End If
                Else
                    PaySubTotalAllRow += NetPayById + dtTable.Rows(i)("ServiceCharge")
                End If

                PricePromotionDiscount = NetPayById + dtTable.Rows(i)("ServiceCharge")
            End If

            ' VATable cell: "V" prints it as stored; "E" subtracts VAT, e.g. 107 VATable and 7 VAT
            ' print 100.
            If VatColType = "V" Then
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("TransactionVATable")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            Else
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            End If

            ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

            'By PayTypeID
            SumOfRevenuPerRow = 0
            SumOfRevenuPerRowPP = 0
            SumPaymentRevenueDiscount = 0


            ' For each pay type in PayTypeList order, all PayTypeData rows are scanned; each
            ' matching payment row writes its own cell, and a pay type with no match writes "-".
            For j = 0 To PayTypeList.Rows.Count - 1

                Dim FoundPayType As Boolean = False

                For i1 As Integer = 0 To PayTypeData.Rows.Count - 1

                    ' The join key depends on how dtTable is grouped: TransactionID plus
                    ' ComputerID for receipts, else ShopID, else the SaleDate text.
                    FoundTransaction = False
                    If dtTable.Columns.Contains("TransactionID") Then

                        If dtTable.Rows(i)("TransactionID") = PayTypeData.Rows(i1)("TransactionID") And dtTable.Rows(i)("ComputerID") = PayTypeData.Rows(i1)("ComputerID") Then
                            FoundTransaction = True
                        End If

                    ElseIf dtTable.Columns.Contains("ShopID") Then
                        If dtTable.Rows(i)("ShopID") = PayTypeData.Rows(i1)("ShopID") Then
                            FoundTransaction = True
                        End If
                    Else
                        If dtTable.Rows(i)("SaleDate").ToString() = PayTypeData.Rows(i1)("SaleDate").ToString() Then
                            FoundTransaction = True

                        End If
                    End If

                    If PayTypeData.Rows(i1)("PayTypeID") = PayTypeList.Rows(j)("PayTypeID") And FoundTransaction Then


                        ' Payments of voided receipts turn the cell red and stay out of the
                        ' per-pay-type and grand totals, yet they still add to this row's per-row
                        ' sums below.
                        If DisplayReceipt Then
                            If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                                Color = "smallText"
                                SumOfPayByPrepaid(j) += PayTypeData.Rows(i1)("TotalPay")
                                SumOfPayByPrepaidDiscount(j) += PayTypeData.Rows(i1)("TotalPayDiscount")
                                SumPaymentRevenue += PayTypeData.Rows(i1)("TotalPay")
                            Else
                                Color = "smallRedText"
                            End If

                        Else
                            Color = "smallText"
                            SumOfPayByPrepaid(j) += PayTypeData.Rows(i1)("TotalPay")
                            SumOfPayByPrepaidDiscount(j) += PayTypeData.Rows(i1)("TotalPayDiscount")
                            SumPaymentRevenue += PayTypeData.Rows(i1)("TotalPay")

                        End If

                        ' Only payments whose IsSale is not 1 count toward the row's prepaid sum.
                        If PayTypeData.Rows(i1)("IsSale") = 1 Then

                        Else 'prepaid

                            SumOfRevenuPerRowPP += PayTypeData.Rows(i1)("TotalPay")

                        End If

                        'Handle Payment discount, Display Revenue after discount
                        If PayTypeData.Rows(i1)("TotalPayDiscount") > 0 Then

                            ReportHtml.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & Color & """>" & CDbl(PayTypeData.Rows(i1)("TotalPay")).ToString(FormatObject.CurrencyFormat, myCIformat) & "/" & CDbl(PayTypeData.Rows(i1)("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")


                        Else
                            ReportHtml.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & Color & """>" & CDbl(PayTypeData.Rows(i1)("TotalPay")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
                        End If

                        SumPaymentRevenueDiscount += PayTypeData.Rows(i1)("TotalPayDiscount")
                        SumOfRevenuPerRow += PayTypeData.Rows(i1)("TotalPay")

                        FoundPayType = True

                    End If

                Next

                'Handle Payment
                If FoundPayType = False Then

                    ReportHtml.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & "smallText" & """>" & "-" & "</td>")
                End If

            Next

            ' Total paid for the row across all matched pay types.
            ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(SumOfRevenuPerRow).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

            'Prepaid used
            If PricePromotionDiscount <> SumOfRevenuPerRow Then

                ' Voided receipts show "-" here even when amounts differ.
                If DisplayReceipt Then
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(SumOfRevenuPerRow - PricePromotionDiscount).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

                    Else
                        ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")
                    End If
                Else
                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(SumOfRevenuPerRow - PricePromotionDiscount).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

                End If

            Else
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")
            End If

            ' SumNoIn and UsedPackage are reset only in this branch; when not-in-revenue is off
            ' they keep their initial zero, so the net cell is unaffected.
            If IsEnableNoInReven Then
                'For Not in Revenue
                SumNoIn = 0.0
                UsedPackage = 0

                For a As Integer = 0 To dtNotInRevenueType.Rows.Count - 1

                    ' Each not-in-revenue type gets one cell, printed in parentheses; its amount
                    ' also goes to the row sum and to that type's report total, whatever the row's
                    ' status.
                    If IsDBNull(dtTable.Rows(i)("TotalNotInRevenue" & dtNotInRevenueType.Rows(a)("NotInRevenueID").ToString())) = False Then

                        ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "(" & CDbl((dtTable.Rows(i)("TotalNotInRevenue" & dtNotInRevenueType.Rows(a)("NotInRevenueID").ToString()))).ToString(FormatObject.CurrencyFormat, myCIformat) & ")</td>")
                        SumNoIn = SumNoIn + dtTable.Rows(i)("TotalNotInRevenue" & dtNotInRevenueType.Rows(a)("NotInRevenueID").ToString())

                        Mymultiplenotinrevenue(a) += dtTable.Rows(i)("TotalNotInRevenue" & dtNotInRevenueType.Rows(a)("NotInRevenueID").ToString())


                    Else
                        ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")
                    End If

                Next

                ' The used-package amount is kept for this row's net cell and added to the report
                ' total; a null prints "-" and leaves UsedPackage at 0.
                If IsDBNull(dtTable.Rows(i)("TotalUsedPackage")) = False Then
                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(dtTable.Rows(i)("TotalUsedPackage")).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

                    UsedPackage = dtTable.Rows(i)("TotalUsedPackage")
                    SumOfUsedPackage += dtTable.Rows(i)("TotalUsedPackage")


                Else
                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")
                End If

            End If
            If PrepaidDiscount Then
                ' Net = payments − payment discounts − not-in-revenue + used package, e.g. 500 −
                ' 50 − 30 + 20 = 440.
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(SumOfRevenuPerRow - SumPaymentRevenueDiscount - SumNoIn + UsedPackage).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            End If

            ' Prepaid part of the row's payments (or "-" when not positive), then the remainder,
            ' e.g. 500 paid with 200 prepaid prints 200.00 and 300.00.
            If FoundPayTypeInSale = True Then
                If SumOfRevenuPerRowPP > 0 Then
                    ReportHtml.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & Color & """>" & CDbl(SumOfRevenuPerRowPP).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
                Else
                    ReportHtml.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & Color & """>" & "-" & "</td>")
                End If

                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(SumOfRevenuPerRow - SumOfRevenuPerRowPP).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            End If
            ReportHtml.Append("</tr>")

        Next

        '---------------Summary Part -------------------------
        SumOfPayByPrepaid_ = 0

        ReportHtml.Append("<tr bgColor=""#ebebeb"">")

        If DisplayReceipt And isShopOrFranchise Then
            ReportHtml.Append("<td align=""right"" colspan=""2"" class=""smallText"">Summary</td>")
        Else
            ReportHtml.Append("<td align=""right"" class=""smallText"">Summary</td>")
        End If

        ' Bill-count total, present only in grouped mode, matching the body column.
        If DisplayReceipt = False Then
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(CountTotalBill).ToString(FormatObject.QtyFormat, myCIformat) & "</td>")
        End If

        ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfSubTotal).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfDiscount).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SummaryOfSubTotal).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

        ' "V" prints service charge including its VAT; "E" subtracts SumOfServiceChargeVAT from
        ' both the service charge and the after-service total.
        If VatColType = "V" Then
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfServiceCharge).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SummaryOfSubTotal + SumOfServiceCharge).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        Else
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfServiceCharge - SumOfServiceChargeVAT).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SummaryOfSubTotal + SumOfServiceCharge - SumOfServiceChargeVAT).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        End If

        ' As in the body rows, the "E" layout shows VATable minus VAT.
        If VatColType = "V" Then
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfVATable).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        Else
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfVATable - SumOfVAT).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        End If

        ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfVAT).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

        ' One summary cell per pay type, from the totals of counted rows; prepaid pay types also
        ' add to SumOfPayByPrepaid_, and every pay type's discount adds to SumOfPayByPrepaidSum.
        For i = 0 To PayTypeList.Rows.Count - 1

            If PayTypeList.Rows(i)("IsSale") = 1 Then

                Color = "smallText"
            Else
                Color = "smallText"
                SumOfPayByPrepaid_ += SumOfPayByPrepaid(i)
            End If

            SumOfPayByPrepaidSum += SumOfPayByPrepaidDiscount(i)

            ' A pay type with a positive discount total is printed as "total/discount".
            If SumOfPayByPrepaidDiscount(i) > 0 Then
                DiscountPayType = "/" & CDbl(SumOfPayByPrepaidDiscount(i)).ToString(FormatObject.CurrencyFormat, myCIformat)
            Else
                DiscountPayType = ""
            End If

            ' With ShopID 0 the per-pay-type totals are plain numbers; for a single shop, some pay
            ' types link to a detail popup.
            If ShopID = 0 Then 'all shops
                ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(SumOfPayByPrepaid(i)).ToString(FormatObject.CurrencyFormat, myCIformat) & DiscountPayType & "</td>")
            Else
                ' Pay type 7, and sale pay types with ID 10 or more that are not other-receipt
                ' types, link to the coupon/voucher page.
                If PayTypeList.Rows(i)("PayTypeID") = 7 Or (PayTypeList.Rows(i)("PayTypeID") >= 10 And PayTypeList.Rows(i)("IsSale") = 1 And PayTypeList.Rows(i)("IsOtherReceipt") = 0) Then
                    ' Single quotes in the date strings are escaped with a backslash because the
                    ' URL sits inside a JavaScript single-quoted string.
                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "<a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(i)("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(SumOfPayByPrepaid(i)).ToString(FormatObject.CurrencyFormat, myCIformat) & DiscountPayType & "</a>" & "</td>")

                ElseIf PayTypeList.Rows(i)("PayTypeID") = 2 Then 'credit card
                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "<a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(SumOfPayByPrepaid(i)).ToString(FormatObject.CurrencyFormat, myCIformat) & DiscountPayType & "</a>" & "</td>")
                ElseIf PayTypeList.Rows(i)("PayTypeID") = 5 Then 'credit memo
                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "<a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(SumOfPayByPrepaid(i)).ToString(FormatObject.CurrencyFormat, myCIformat) & DiscountPayType & "</a>" & "</td>")
                ElseIf PayTypeList.Rows(i)("PayTypeID") = 3 Then 'discount pay by special amount

                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "<a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(SumOfPayByPrepaid(i)).ToString(FormatObject.CurrencyFormat, myCIformat) & DiscountPayType & "</a>" & "</td>")

                ElseIf PayTypeList.Rows(i)("PayTypeID") = 9 Then 'gift

                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & "<a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(SumOfPayByPrepaid(i)).ToString(FormatObject.CurrencyFormat, myCIformat) & DiscountPayType & "</a>" & "</td>")
                Else
                    ReportHtml.Append("<td align=""right"" class=""" & Color & """>" & CDbl(SumOfPayByPrepaid(i)).ToString(FormatObject.CurrencyFormat, myCIformat) & DiscountPayType & "</td>")
                End If
            End If

        Next

        'Display Revenue after Discount

        ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaymentRevenue).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")

        ' Overall difference between all counted payments and all counted billed totals, or "-"
        ' when they are exactly equal.
        If PaySubTotalAllRow <> SumPaymentRevenue Then
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaymentRevenue - PaySubTotalAllRow).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        Else
            ReportHtml.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
        End If


        ' Summary cells for each not-in-revenue type; only positive totals are printed and added
        ' to SumOfMyNotInRevenue, while zero or negative totals print "-".
        If IsEnableNoInReven Then
            For j = 0 To dtNotInRevenueType.Rows.Count - 1

                If Mymultiplenotinrevenue(j) > 0 Then

                    ' Only the first not-in-revenue type, by row order in dtNotInRevenueType,
                    ' links to the package summary page.
                    If j = 0 Then
                        ReportHtml.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">(" & CDbl(Mymultiplenotinrevenue(j)).ToString(FormatObject.CurrencyFormat, myCIformat) & ")</a></td>")
                    Else
                        ReportHtml.Append("<td align=""right"" class=""smallText"">" & "(" & CDbl(Mymultiplenotinrevenue(j)).ToString(FormatObject.CurrencyFormat, myCIformat) & ")</td>")
                    End If

                    SumOfMyNotInRevenue += Mymultiplenotinrevenue(j)

                Else
                    ReportHtml.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
                End If

            Next

            ' The used-package total links to the service-package page when positive; otherwise
            ' "-".
            If SumOfUsedPackage > 0 Then
                ReportHtml.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(SumOfUsedPackage).ToString(FormatObject.CurrencyFormat, myCIformat) & "</a></td>")
            Else
                ReportHtml.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
            End If
        End If

        ' Summary net uses the same formula as the body rows: payments − payment discounts −
        ' not-in-revenue + used package.
        If PrepaidDiscount Then

            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaymentRevenue - SumOfPayByPrepaidSum - SumOfMyNotInRevenue + SumOfUsedPackage).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        End If

        If FoundPayTypeInSale = True Then
            ' Prepaid total across prepaid pay types, then the non-prepaid remainder of all
            ' counted payments.
            If SumOfPayByPrepaid_ > 0 Then
                ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOfPayByPrepaid_).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
            Else
                ReportHtml.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
            End If


            ReportHtml.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaymentRevenue - SumOfPayByPrepaid_).ToString(FormatObject.CurrencyFormat, myCIformat) & "</td>")
        End If

        ReportHtml.Append("</tr>")
        ReportHtml.Append("</table>")

        ' Slot 0 receives the overall discount only now, after all rows are summed, just before
        ' DiscountOnly is handed to SaleReportSummary.
        DiscountOnly(0) = SumOfDiscount

        If DisplaySummary = True Then

            ' The summary block is built separately from the collected totals and the DiscountOnly
            ' buckets, and is appended after the closed table.
            Dim result As String = SaleReportSummary(Total_, GrayBGColor, _
                                    AdminBGColor, _
                                    ShopID, _
                                    ViewOption, _
                                    StartDate, _
                                    EndDate, _
                                    SumOfVAT, _
                                    SummaryOfSubTotal, _
                                    SummaryOfGrandTotal, _
                                    PaymentResult, _
                                    PayByCreditMoney, _
                                    DiscountOnly, _
                                    True, _
                                    False, _
                                    "", _
                                    "", _
                                    LangID, objCnn)

            ReportHtml.Append(result)

        End If

        ' Returns row and summary markup plus the closing table tag and any summary block;
        ' GraphData now also holds the "Data" table.
        Return ReportHtml.ToString


    End Function

#End Region

End Class
