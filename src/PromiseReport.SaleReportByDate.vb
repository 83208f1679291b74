' Turns per-period or per-receipt sales rows into formatted report lines: one "Detail" row in
' dtTableOut for each row of dtTable, then a closing "Summary2" row, plus a "Data" table in
' GraphData with one Value1 point per source row. Each pass sums the row's discount columns,
' derives its sale total from price, excluded VAT and service charge, matches its payments in
' PayTypeData by pay type and SaleDate, and adds to running totals that the summary row and
' SaleReportSummary read afterwards. Layout switches are fixed from shop and preference rows
' before the loop and hold for every row. dtTableOut must already hold every column written here,
' and GraphData must not already contain a "Data" table. EncodeDateParam escapes the start and end
' dates before they go into the summary row's drill-down links.
Imports System.Math
Imports System.Globalization

Partial Public Class PromiseReport

    ''' <summary>
    ''' Results come back through the ByRef arguments: dtTableOut gains the detail and summary rows,
    ''' GraphData gains its "Data" table, and SummaryResult is replaced by the result of
    ''' SaleReportSummary. ViewOption is passed straight through to that call. DisplayReceipt
    ''' selects per-receipt mode, which hides the Bill column, can show a Table column and leaves
    ''' voided receipts out of every total.
    ''' </summary>
    Public Function SaleReportByDateDataTable(ByRef dtTableOut As DataTable, ByRef SummaryResult As DataSet, ByRef GraphData As DataSet, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal DisplayReceipt As Boolean, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim CurFormat As DataTable
        Dim TblFmt As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every number in the output is formatted with this culture, together with
        ' FormatObject.CurrencyFormat or QtyFormat, so separators follow the configured culture
        ' rather than the server's.
        Dim culture As New CultureInfo(FormatObject.CultureString)
        Dim HasData As Boolean
        Dim DocHeader As String
        Dim DefaultCurrentVat As String
        Dim ShopIsDepartmentStore As Boolean
        Dim objCategory As New BackOfficeClass.Configuration.CCategory
        Dim objPreferences As New BackOfficeClass.Configuration.CPreferences
        Dim rowcount As Integer
        Dim CurrentData As String
        Dim TmpTotalServiceCharge As Double
        Dim TotalPayNotInRevenue As Double
        Dim NotInRevenuePackage As Double
        Dim TotalUsedPackage As Double
        Dim TotalNotInRevenueMember As Double
        Dim TmpDiscount As Double
        Dim TotalPrepaidPayment As Double
        Dim SumNotInRevenue() As Double
        Dim i, j As Integer
        Dim FrontAllowNotInRevenueType As Boolean
        Dim dtNotInRevenueType As DataTable
        Dim row As DataRow
        ' Row 0 of this preference table is read unguarded throughout the method, so it must have
        ' at least one row.
        Dim PosPref As DataTable = objPreferences.PropertyInfo(1, objCnn)
        Dim strOut As New System.Text.StringBuilder
        Dim strSumPayDiscount As String
        Dim DocTypeDT As DataTable
        Dim ReceiptNo, PreReceiptHeader As String
        Dim RePrintReceiptHeader As String
        Dim strJS As String
        Dim TaxInvCrDocHeader As String
        Dim StrClass As String
        Dim LoopSumPayDiscount As String
        Dim ShopInfo As DataTable
        Dim TotalSale As Double = 0
        Dim sumRetailPrice As Double = 0
        Dim sumDiscount As Double = 0
        Dim sumServiceCharge As Double = 0
        Dim sumServiceChargeVat As Double = 0
        Dim sumSaleExcludeVat As Double = 0
        Dim sumVat As Double = 0
        Dim sumTotalSale As Double = 0
        Dim ItemCount As Integer = 0
        Dim RowSpan As Integer = 0
        Dim sumTotalPrepaid As Double = 0
        Dim TotalPay As Double = 0
        Dim TotalPrepaid As Double = 0
        Dim TotalPayDiscount As Double = 0
        Dim TmpPayTotal As Double = 0
        Dim sumTotalPayment As Double = 0
        Dim sumVatable As Double = 0
        Dim sumSaleIncludeVat As Double = 0
        Dim DisplayPrepaidColumn As Boolean = False
        Dim DisplayTotalRevenue1Column As Boolean = False
        ' Eight discount buckets that go to SaleReportSummary. Index 1 collects price promotion
        ' and currency discount, 2 member, 3 staff, 4 coupon, 5 voucher and 6 the three "other"
        ' discounts. Index 0 is filled with the overall discount total just before the call.
        Dim TmpPrepaid() As Double = New Double(7) {}
        ' These two arrays have one slot per PayTypeList row, in the same order, so index j here
        ' always refers to PayTypeList.Rows(j). PrepaidPayType(j) holds the report-wide paid total
        ' for that pay type, and TmpPayDiscount(j) holds its discount total.
        Dim PrepaidPayType(PayTypeList.Rows.Count - 1) As Double
        Dim TmpPayDiscount(PayTypeList.Rows.Count - 1) As Double

        ' Sets the column switches before any rows are built. A single pay type with IsSale 0
        ' turns on the Prepaid and TotalRevenue2 columns, but only while the
        ' SummaryPrepaidInSaleReport preference is 1. A single type with a positive
        ' PrepaidDiscountPercent turns on TotalRevenue1.
        For j = 0 To PayTypeList.Rows.Count - 1
            PrepaidPayType(j) = 0
            TmpPayDiscount(j) = 0

            If PayTypeList.Rows(j).Item("IsSale") = 0 AndAlso PosPref.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then
                DisplayPrepaidColumn = True
            End If
            If PayTypeList.Rows(j).Item("PrepaidDiscountPercent") > 0 Then
                DisplayTotalRevenue1Column = True
            End If
        Next

        ' Add data into graph data
        Dim GraphSaleData As DataTable = GraphData.Tables.Add("Data")
        GraphSaleData.Columns.Add("Description")
        GraphSaleData.Columns.Add("Value1", GetType(Double))

        strSumPayDiscount = ""
        TaxInvCrDocHeader = ""
        ' Both dates are escaped once here and reused in every summary link, so the raw strings
        ' never reach the generated JavaScript.
        Dim StartDateParam As String = EncodeDateParam(StartDate)
        Dim EndDateParam As String = EncodeDateParam(EndDate)
        ' ShopID is an Integer, so only digits enter this query. Without a row for the shop (every
        ' shop, ShopID 0) the first open shop's row is taken, as SaleReportByProductDataTable does.
        CurFormat = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        ' Row 0 of CurFormat is read next without a check, so at least one open shop must exist
        ' when ShopID has no row of its own.
        If CurFormat.Rows.Count = 0 Then CurFormat = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
        DefaultCurrentVat = "V"
        ' For one shop, "E" switches every row and the summary to the alternative VAT layout: ProductVAT,
        ' TotalSaleIncludeVAT, and Vatable shown net of VAT.
        If CurFormat.Rows(0).Item("DisplayReceiptVATableType") = 2 And ShopID > 0 Then
            DefaultCurrentVat = "E"
        End If
        ShopIsDepartmentStore = False
        ' The department-store flag is used only in receipt mode. It adds the Table column to
        ' detail rows and widens the summary header to ColSpan 2.
        If CurFormat.Rows(0).Item("ShopType") = 1 And ShopID > 0 Then
            ShopIsDepartmentStore = True 'Department store 
        End If
        'Get report option
        If DisplayReceipt = True Then
            DocTypeDT = objCategory.GetDocType(1, 0, 8, 1, objCnn)
            If DocTypeDT.Rows.Count > 0 Then
                If Not IsDBNull(DocTypeDT.Rows(0).Item("DocumentTypeHeader")) Then
                    DocHeader = DocTypeDT.Rows(0).Item("DocumentTypeHeader")
                End If
            End If

            ShopInfo = objCategory.GetDocType(1, 0, 35, 1, objCnn)
            If ShopInfo.Rows.Count > 0 Then
                If Not IsDBNull(ShopInfo.Rows(0).Item("DocumentTypeHeader")) Then
                    TaxInvCrDocHeader = ShopInfo.Rows(0).Item("DocumentTypeHeader")
                End If
            End If
        End If
        FrontAllowNotInRevenueType = False
        ' A missing column or a null EnableNotInRevenue value raises an exception here. The flag
        ' then falls back to False, which hides the not-in-revenue and package columns. When
        ' enabled, the flag also forces TotalRevenue1 on, because that column subtracts those
        ' amounts.
        Try
            FrontAllowNotInRevenueType = PosPref.Rows(0).Item("EnableNotInRevenue")
            If FrontAllowNotInRevenueType Then DisplayTotalRevenue1Column = True
        Catch ex As Exception
            FrontAllowNotInRevenueType = False
        End Try

        ' SumNotInRevenue holds one running total per not-in-revenue type, in the row order of
        ' dtNotInRevenueType. When there are no types, the ReDim to -1 leaves an empty array and
        ' the loops over it do not run.
        dtNotInRevenueType = NotInRevenueType(objCnn)
        ReDim SumNotInRevenue(dtNotInRevenueType.Rows.Count - 1)
        TmpDiscount = 0
        For i = 0 To dtNotInRevenueType.Rows.Count - 1
            SumNotInRevenue(i) = 0
        Next
        TotalUsedPackage = 0
        NotInRevenuePackage = 0
        For rowcount = 0 To dtTable.Rows.Count - 1
            ' TotalSale is reset for each row and ends up holding only that row's discount total,
            ' not a sale amount. It is added to the row's discount cell and subtracted from the
            ' sale total below.
            TotalSale = 0
            If DisplayReceipt = True Then
                ' In receipt mode, only rows with TransactionStatusID 2 contribute discounts.
                ' Other statuses keep TotalSale at zero and are marked as voided further down.
                If dtTable.Rows().Item(rowcount).Item("TransactionStatusID") = 2 Then
                    ' Discount
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("MemberDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("MemberDiscount")
                        TmpPrepaid(2) += dtTable.Rows(rowcount).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("StaffDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("StaffDiscount")
                        TmpPrepaid(3) += dtTable.Rows(rowcount).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("CouponDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("CouponDiscount")
                        TmpPrepaid(4) += dtTable.Rows(rowcount).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("OtherPercentDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("OtherPercentDiscount")
                        TmpPrepaid(6) += dtTable.Rows(rowcount).Item("OtherPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("EachProductOtherDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("EachProductOtherDiscount")
                        TmpPrepaid(6) += dtTable.Rows(rowcount).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("VoucherDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("VoucherDiscount")
                        TmpPrepaid(5) += dtTable.Rows(rowcount).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("OtherAmountDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("OtherAmountDiscount")
                        TmpPrepaid(6) += dtTable.Rows(rowcount).Item("OtherAmountDiscount")
                    End If
                    '----------Add Price Promotion---------------
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("PricePromotionDiscount")) Then
                        TotalSale = TotalSale + dtTable.Rows(rowcount).Item("PricePromotionDiscount")
                        TmpPrepaid(1) += dtTable.Rows(rowcount).Item("PricePromotionDiscount")
                    End If
                    '--------------------------------------------
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(rowcount).Item("Price")) Then
                        ' CurrencyDiscount
                        TotalSale = TotalSale + (dtTable.Rows(rowcount).Item("RetailPrice") - dtTable.Rows(rowcount).Item("Price"))
                        TmpPrepaid(1) += (dtTable.Rows(rowcount).Item("RetailPrice") - dtTable.Rows(rowcount).Item("Price"))
                    End If
                End If
            Else
                ' Outside receipt mode every row is a grouped total, so all discount columns are
                ' summed without a status check. The bucket assignments match the receipt branch
                ' above.
                If Not IsDBNull(dtTable.Rows(rowcount).Item("MemberDiscount")) Then
                    ' Discount
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("MemberDiscount")
                    TmpPrepaid(2) += dtTable.Rows(rowcount).Item("MemberDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(rowcount).Item("StaffDiscount")) Then
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("StaffDiscount")
                    TmpPrepaid(3) += dtTable.Rows(rowcount).Item("StaffDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(rowcount).Item("CouponDiscount")) Then
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("CouponDiscount")
                    TmpPrepaid(4) += dtTable.Rows(rowcount).Item("CouponDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(rowcount).Item("OtherPercentDiscount")) Then
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("OtherPercentDiscount")
                    TmpPrepaid(6) += dtTable.Rows(rowcount).Item("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(rowcount).Item("EachProductOtherDiscount")) Then
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("EachProductOtherDiscount")
                    TmpPrepaid(6) += dtTable.Rows(rowcount).Item("EachProductOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(rowcount).Item("VoucherDiscount")) Then
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("VoucherDiscount")
                    TmpPrepaid(5) += dtTable.Rows(rowcount).Item("VoucherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(rowcount).Item("OtherAmountDiscount")) Then
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("OtherAmountDiscount")
                    TmpPrepaid(6) += dtTable.Rows(rowcount).Item("OtherAmountDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(rowcount).Item("PricePromotionDiscount")) Then
                    TotalSale = TotalSale + dtTable.Rows(rowcount).Item("PricePromotionDiscount")
                    TmpPrepaid(1) += dtTable.Rows(rowcount).Item("PricePromotionDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(rowcount).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(rowcount).Item("Price")) Then
                    ' CurrencyDiscount
                    TotalSale = TotalSale + (dtTable.Rows(rowcount).Item("RetailPrice") - dtTable.Rows(rowcount).Item("Price"))
                    TmpPrepaid(1) += (dtTable.Rows(rowcount).Item("RetailPrice") - dtTable.Rows(rowcount).Item("Price"))
                End If
            End If

            ' The row's sale total is price plus excluded VAT plus service charge and its VAT,
            ' minus discounts. For example, RetailPrice 100, TransactionExcludeVAT 7,
            ' ServiceCharge 10, ServiceChargeVAT 0.70 and discounts 5 give 112.70. This value
            ' feeds the graph, the TotalSale cell and the Diff check.
            TmpTotalServiceCharge = dtTable.Rows(rowcount).Item("RetailPrice") + dtTable.Rows(rowcount).Item("TransactionExcludeVAT") + _
                dtTable.Rows(rowcount).Item("ServiceCharge") + dtTable.Rows(rowcount).Item("ServiceChargeVAT") - TotalSale

            Dim row1 As DataRow
            row1 = GraphSaleData.NewRow()
            ' SaleDate decides the row label. A date shows the day of the month in the graph and
            ' the formatted date in the report. A number is treated as an hour, so 13 becomes "13
            ' - 14". A string containing both "T=" and "C=" marks a receipt. Anything else is
            ' shown as it is.
            If IsDate(dtTable.Rows(rowcount).Item("SaleDate")) Then
                row1("Description") = Day(dtTable.Rows(rowcount).Item("SaleDate"))
                CurrentData = DateTimeUtil.FormatDateTime(dtTable.Rows(rowcount).Item("SaleDate"), "DateOnly")
            ElseIf IsNumeric(dtTable.Rows(rowcount).Item("SaleDate")) Then
                Dim nextHour As Integer = (dtTable.Rows(rowcount).Item("SaleDate") + 1)
                row1("Description") = dtTable.Rows(rowcount).Item("SaleDate").ToString & " - " & nextHour.ToString
                CurrentData = dtTable.Rows(rowcount).Item("SaleDate").ToString & " - " & nextHour.ToString
            Else
                If dtTable.Rows(rowcount).Item("SaleDate").IndexOf("T=") >= 0 And dtTable.Rows(rowcount).Item("SaleDate").IndexOf("C=") >= 0 Then
                    ReceiptNo = ""
                    ' Picks the receipt number prefix. DocType 37 rows use their own
                    ' DocumentTypeHeader, and so does every row when FrontSystemType is 1.
                    ' Otherwise DocType 35 uses the tax-invoice header and all other rows use
                    ' DocHeader.
                    If dtTable.Rows(rowcount).Item("DocType") = 37 Then
                        If Not IsDBNull(dtTable.Rows(rowcount).Item("DocumentTypeHeader")) Then
                            ReceiptNo = dtTable.Rows(rowcount).Item("DocumentTypeHeader")
                        End If
                    Else
                        If PosPref.Rows(0).Item("FrontSystemType") = 1 Then
                            If Not IsDBNull(dtTable.Rows(rowcount).Item("DocumentTypeHeader")) Then
                                ReceiptNo = dtTable.Rows(rowcount).Item("DocumentTypeHeader")
                            End If
                        ElseIf dtTable.Rows(rowcount).Item("DocType") = 35 Then
                            ReceiptNo = TaxInvCrDocHeader
                        Else
                            ReceiptNo = DocHeader
                        End If
                    End If
                    ' A receipt number is built only when its ID, month and year are all present.
                    ' Without them the label is "-" and no detail link is made.
                    If IsDBNull(dtTable.Rows(rowcount).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(rowcount).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(rowcount).Item("ReceiptYear")) Then
                        PreReceiptHeader = "-"
                    Else
                        PreReceiptHeader = FormatDocNumber.GetReceiptHeader(ReceiptNo, dtTable.Rows(rowcount).Item("ReceiptYear"), dtTable.Rows(rowcount).Item("ReceiptMonth"), dtTable.Rows(rowcount).Item("ReceiptID"))
                    End If

                    ' When the row carries a DocTypeHeader, a second document number built from
                    ' the FReceipt columns is appended on a new line. strSumPayDiscount is reused
                    ' for that text.
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("DocTypeHeader")) Then
                        strSumPayDiscount = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(rowcount).Item("DocTypeHeader"), dtTable.Rows(rowcount).Item("FReceiptYear"), dtTable.Rows(rowcount).Item("FReceiptMonth"), dtTable.Rows(rowcount).Item("FReceiptID"))
                    Else
                        strSumPayDiscount = ""
                    End If
                    If PreReceiptHeader <> "-" Then
                        ' The receipt number becomes a link that opens BillDetails.aspx in a
                        ' pop-up, with the row's ComputerID and TransactionID plus the report's
                        ' ShopID.
                        CurrentData = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(rowcount).Item("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(rowcount).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PreReceiptHeader & "</a>" & RePrintReceiptHeader & strSumPayDiscount
                    Else
                        CurrentData = PreReceiptHeader & RePrintReceiptHeader
                    End If

                    row1("Description") = CurrentData
                Else
                    row1("Description") = dtTable.Rows(rowcount).Item("SaleDate")
                    CurrentData = dtTable.Rows(rowcount).Item("SaleDate")
                End If
            End If

            ' The graph point is added for every source row, including voided receipts, even
            ' though voided receipts are left out of the totals below.
            row1("Value1") = TmpTotalServiceCharge
            GraphSaleData.Rows.Add(row1)

            ' The running totals are updated only for rows that count. In receipt mode that means
            ' status 2; otherwise every row counts. sumServiceCharge includes service-charge VAT,
            ' so the "E" summary later subtracts sumServiceChargeVat to show it net.
            If DisplayReceipt = True Then
                If dtTable.Rows().Item(rowcount).Item("TransactionStatusID") = 2 Then
                    StrClass = "smallText"
                    sumRetailPrice = sumRetailPrice + dtTable.Rows(rowcount).Item("RetailPrice")
                    sumDiscount = sumDiscount + TotalSale
                    sumServiceCharge = sumServiceCharge + (dtTable.Rows(rowcount).Item("ServiceCharge") + dtTable.Rows(rowcount).Item("ServiceChargeVAT"))
                    sumServiceChargeVat = sumServiceChargeVat + dtTable.Rows(rowcount).Item("ServiceChargeVAT")
                    sumSaleExcludeVat = sumSaleExcludeVat + (TmpTotalServiceCharge - dtTable.Rows(rowcount).Item("TransactionVAT"))
                    sumVat = sumVat + dtTable.Rows(rowcount).Item("TransactionVAT")
                    sumTotalSale = sumTotalSale + TmpTotalServiceCharge
                    sumVatable = sumVatable + dtTable.Rows(rowcount).Item("TransactionVATable")
                    sumSaleIncludeVat = sumSaleIncludeVat + (dtTable.Rows(rowcount).Item("ServiceChargeVAT") + dtTable.Rows(rowcount).Item("TransactionExcludeVAT"))
                Else
                    StrClass = "smallRedText"
                    ' A voided receipt keeps its detail row, with " (Voided)" appended to its
                    ' label, but adds nothing to the report totals.
                    CurrentData = CurrentData & " (Voided)"
                End If
            Else
                StrClass = "smallText"
                sumRetailPrice = sumRetailPrice + dtTable.Rows(rowcount).Item("RetailPrice")
                sumDiscount = sumDiscount + TotalSale
                sumServiceCharge = sumServiceCharge + (dtTable.Rows(rowcount).Item("ServiceCharge") + dtTable.Rows(rowcount).Item("ServiceChargeVAT"))
                sumServiceChargeVat = sumServiceChargeVat + dtTable.Rows(rowcount).Item("ServiceChargeVAT")
                sumSaleExcludeVat = sumSaleExcludeVat + (TmpTotalServiceCharge - dtTable.Rows(rowcount).Item("TransactionVAT"))
                sumVat = sumVat + dtTable.Rows(rowcount).Item("TransactionVAT")
                sumTotalSale = sumTotalSale + TmpTotalServiceCharge
                sumVatable = sumVatable + dtTable.Rows(rowcount).Item("TransactionVATable")
                sumSaleIncludeVat = sumSaleIncludeVat + (dtTable.Rows(rowcount).Item("ServiceChargeVAT") + dtTable.Rows(rowcount).Item("TransactionExcludeVAT"))
            End If
            ' Header holds the label built above. For a linked receipt this is HTML, so it is
            ' meant to be rendered unescaped.
            row = dtTableOut.NewRow
            row("Property") = "Detail"
            row("ColSpan") = 0
            row("Header") = CurrentData
            If DisplayReceipt = True And ShopIsDepartmentStore = True Then
                row("Table") = dtTable.Rows(rowcount).Item("TableName")
            End If
            If DisplayReceipt = False Then
                ' Bill counts exist only for grouped rows. ItemCount is added up here for the
                ' summary's Bill cell.
                ItemCount = ItemCount + dtTable.Rows(rowcount).Item("TotalBill")
                row("Bill") = CType(dtTable.Rows(rowcount).Item("TotalBill"), Double).ToString(FormatObject.QtyFormat, culture)
            End If
            row("TotalPrice") = CType(dtTable.Rows(rowcount).Item("RetailPrice"), Double).ToString(FormatObject.CurrencyFormat, culture)
            row("Discount") = TotalSale.ToString(FormatObject.CurrencyFormat, culture)
            ' SubTotal is price minus discounts, for example 100 - 5 = 95. It is filled only when
            ' a single shop is reported.
            If ShopID > 0 Then row("SubTotal") = CType(dtTable.Rows(rowcount).Item("RetailPrice") - TotalSale, Double).ToString(FormatObject.CurrencyFormat, culture)
            ' "V" shows service charge including its VAT. "E" shows service charge net of VAT and
            ' adds ProductVAT and TotalSaleIncludeVAT. With the 112.70 example, ProductVAT is
            ' 112.70 - 7 - 0.70 = 105 and TotalSaleIncludeVAT is 7 + 0.70 = 7.70. Vatable is shown
            ' net of TransactionVAT.
            If DefaultCurrentVat = "V" Then
                row("ServiceCharge") = CType(dtTable.Rows(rowcount).Item("ServiceCharge") + dtTable.Rows(rowcount).Item("ServiceChargeVAT"), Double).ToString(FormatObject.CurrencyFormat, culture)
                row("TotalSale") = TmpTotalServiceCharge.ToString(FormatObject.CurrencyFormat, culture)
                row("Vatable") = CType(dtTable.Rows(rowcount).Item("TransactionVATable"), Double).ToString(FormatObject.CurrencyFormat, culture)
                row("TotalVAT") = CType(dtTable.Rows(rowcount).Item("TransactionVAT"), Double).ToString(FormatObject.CurrencyFormat, culture)
            Else
                row("ServiceCharge") = CType(dtTable.Rows(rowcount).Item("ServiceCharge"), Double).ToString(FormatObject.CurrencyFormat, culture)
                row("ProductVAT") = CType(TmpTotalServiceCharge - dtTable.Rows(rowcount).Item("TransactionExcludeVAT") - dtTable.Rows(rowcount).Item("ServiceChargeVAT"), Double).ToString(FormatObject.CurrencyFormat, culture)
                row("TotalSaleIncludeVAT") = CType(dtTable.Rows(rowcount).Item("TransactionExcludeVAT") + dtTable.Rows(rowcount).Item("ServiceChargeVAT"), Double).ToString(FormatObject.CurrencyFormat, culture)
                row("TotalSale") = TmpTotalServiceCharge.ToString(FormatObject.CurrencyFormat, culture)
                row("Vatable") = CType(dtTable.Rows(rowcount).Item("TransactionVATable") - dtTable.Rows(rowcount).Item("TransactionVAT"), Double).ToString(FormatObject.CurrencyFormat, culture)
                row("TotalVAT") = CType(dtTable.Rows(rowcount).Item("TransactionVAT"), Double).ToString(FormatObject.CurrencyFormat, culture)
            End If
            ' These three totals are reset for each row. They add up every matching payment,
            ' voided receipts included, and drive the row's TotalPayment, Diff, TotalRevenue1 and
            ' Prepaid cells.
            TotalPay = 0
            TotalPrepaid = 0
            TotalPayDiscount = 0
            ' Each pay type is matched against every PayTypeData row by PayTypeID and by SaleDate
            ' compared as text. Both tables must therefore render SaleDate as identical strings.
            ' When several rows match, the cell keeps the last one written, while the totals
            ' include each of them.
            For j = 0 To PayTypeList.Rows.Count - 1
                HasData = False
                For i = 0 To PayTypeData.Rows.Count - 1
                    If PayTypeData.Rows(i).Item("PayTypeID") = PayTypeList.Rows(j).Item("PayTypeID") And dtTable.Rows(rowcount).Item("SaleDate").ToString = PayTypeData.Rows(i).Item("SaleDate").ToString Then
                        If DisplayReceipt = True Then
                            If dtTable.Rows().Item(rowcount).Item("TransactionStatusID") = 2 Then
                                StrClass = "smallText"
                                ' The report-wide totals per pay type, and TmpPayTotal, skip
                                ' voided receipts, so the summary row agrees with the summed
                                ' detail totals.
                                PrepaidPayType(j) += PayTypeData.Rows(i).Item("TotalPay")
                                TmpPayDiscount(j) += PayTypeData.Rows(i).Item("TotalPayDiscount")
                                TmpPayTotal = TmpPayTotal + PayTypeData.Rows(i).Item("TotalPay")
                            Else
                                StrClass = "smallRedText"
                            End If
                        Else
                            StrClass = "smallText"
                            PrepaidPayType(j) += PayTypeData.Rows(i).Item("TotalPay")
                            TmpPayDiscount(j) += PayTypeData.Rows(i).Item("TotalPayDiscount")
                            TmpPayTotal = TmpPayTotal + PayTypeData.Rows(i).Item("TotalPay")
                        End If
                        ' Only payments whose type has an IsSale value other than 1 count as
                        ' prepaid for this row.
                        If PayTypeData.Rows(i).Item("IsSale") = 1 Then
                        Else
                            TotalPrepaid = TotalPrepaid + PayTypeData.Rows(i).Item("TotalPay")
                        End If
                        ' A discounted payment shows as "paid/discount", for example
                        ' "100.00/5.00". Otherwise only the paid amount is shown.
                        If PayTypeData.Rows(i).Item("TotalPayDiscount") > 0 Then
                            row("PayType_" & PayTypeData.Rows(i).Item("PayTypeID").ToString) = CType(PayTypeData.Rows(i).Item("TotalPay"), Double).ToString(FormatObject.CurrencyFormat, culture) & "/" & CType(PayTypeData.Rows(i).Item("TotalPayDiscount"), Double).ToString(FormatObject.CurrencyFormat, culture)
                        Else
                            row("PayType_" & PayTypeData.Rows(i).Item("PayTypeID").ToString) = CType(PayTypeData.Rows(i).Item("TotalPay"), Double).ToString(FormatObject.CurrencyFormat, culture)
                        End If
                        TotalPayDiscount = TotalPayDiscount + PayTypeData.Rows(i).Item("TotalPayDiscount")
                        TotalPay = TotalPay + PayTypeData.Rows(i).Item("TotalPay")

                        HasData = True
                    End If
                Next
                If HasData = False Then
                    ' A pay type with no matching payment shows "-", so every PayType_ column gets
                    ' a value on every row.
                    row("PayType_" & PayTypeList.Rows(j).Item("PayTypeID").ToString) = "-"
                End If
            Next
            row("TotalPayment") = TotalPay.ToString(FormatObject.CurrencyFormat, culture)
            ' Both sides are rounded to two decimals before comparing, so sub-cent noise shows no
            ' difference. For example, a sale of 112.70 paid with 120 shows 7.30, while a payment
            ' of exactly 112.70 shows "-".
            If Round(TmpTotalServiceCharge, 2) - Round(TotalPay, 2) <> 0 Then
                If DisplayReceipt = True Then
                    If dtTable.Rows().Item(rowcount).Item("TransactionStatusID") = 2 Then
                        row("Diff") = (TotalPay - TmpTotalServiceCharge).ToString(FormatObject.CurrencyFormat, culture)
                    Else
                        row("Diff") = "-"
                    End If
                Else
                    row("Diff") = (TotalPay - TmpTotalServiceCharge).ToString(FormatObject.CurrencyFormat, culture)
                End If
            Else
                row("Diff") = "-"
            End If

            ' These two values are reset only here, so with the feature off they stay at zero and
            ' drop out of the TotalRevenue1 formula. Each not-in-revenue amount is read from a
            ' dtTable column named "TotalNotInRevenue" plus the type ID, and is shown in
            ' parentheses as a deduction.
            If FrontAllowNotInRevenueType Then
                TotalPayNotInRevenue = 0
                NotInRevenuePackage = 0
                For i = 0 To dtNotInRevenueType.Rows.Count - 1
                    If Not IsDBNull(dtTable.Rows(rowcount).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString)) Then
                        row("NotInRevenue_" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString) = "(" & CType(dtTable.Rows(rowcount).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString), Double).ToString(FormatObject.CurrencyFormat, culture) & ")"
                        TotalPayNotInRevenue = TotalPayNotInRevenue + dtTable.Rows(rowcount).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString)
                        SumNotInRevenue(i) += dtTable.Rows(rowcount).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString)
                    Else
                        row("NotInRevenue_" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString) = "-"
                    End If
                Next
                If Not IsDBNull(dtTable.Rows(rowcount).Item("TotalUsedPackage")) Then
                    row("Package") = CType(dtTable.Rows(rowcount).Item("TotalUsedPackage"), Double).ToString(FormatObject.CurrencyFormat, culture)
                    ' Only the current row's package amount is added back into TotalRevenue1.
                    ' TotalUsedPackage keeps the report-wide package total for the summary row.
                    NotInRevenuePackage = dtTable.Rows(rowcount).Item("TotalUsedPackage")
                    TotalUsedPackage = TotalUsedPackage + dtTable.Rows(rowcount).Item("TotalUsedPackage")
                Else
                    row("Package") = "-"
                End If
            End If
            If DisplayTotalRevenue1Column Then
                ' Revenue is payments minus payment discounts minus not-in-revenue amounts, with
                ' used packages added back. For example, 200 - 10 - 30 + 20 = 180.
                row("TotalRevenue1") = (TotalPay - TotalPayDiscount - TotalPayNotInRevenue + NotInRevenuePackage).ToString(FormatObject.CurrencyFormat, culture)
            End If
            If DisplayPrepaidColumn Then
                If TotalPrepaid > 0 Then
                    row("Prepaid") = TotalPrepaid.ToString(FormatObject.CurrencyFormat, culture)
                Else
                    row("Prepaid") = "-"
                End If
                ' TotalRevenue2 excludes prepaid payments. For example, 200 paid with 50 of it
                ' prepaid gives 150.
                row("TotalRevenue2") = (TotalPay - TotalPrepaid).ToString(FormatObject.CurrencyFormat, culture)
            End If
            dtTableOut.Rows.Add(row)

        Next '---------dtTable.Rows

        TotalPrepaidPayment = 0

        ' The summary row uses the totals gathered in the loop. ColSpan 2 covers the extra Table
        ' column present in receipt mode for a department store.
        row = dtTableOut.NewRow
        row("Property") = "Summary2"
        If DisplayReceipt = True And ShopIsDepartmentStore = True Then
            row("ColSpan") = 2
        Else
            row("ColSpan") = 0
        End If
        row("Header") = "Summary"
        If DisplayReceipt = False Then
            row("Bill") = CType(ItemCount, Double).ToString(FormatObject.QtyFormat, culture)
        End If
        row("TotalPrice") = sumRetailPrice.ToString(FormatObject.CurrencyFormat, culture)
        row("Discount") = sumDiscount.ToString(FormatObject.CurrencyFormat, culture)
        If ShopID > 0 Then row("SubTotal") = (sumRetailPrice - sumDiscount).ToString(FormatObject.CurrencyFormat, culture)
        If DefaultCurrentVat = "V" Then
            row("ServiceCharge") = sumServiceCharge.ToString(FormatObject.CurrencyFormat, culture)
            row("TotalSale") = sumTotalSale.ToString(FormatObject.CurrencyFormat, culture)
            row("Vatable") = sumVatable.ToString(FormatObject.CurrencyFormat, culture)
            row("TotalVAT") = sumVat.ToString(FormatObject.CurrencyFormat, culture)

        Else
            ' In the "E" layout, the summary rebuilds the same derived cells as the detail rows
            ' from the running sums. It subtracts service-charge VAT, and it subtracts VAT from
            ' Vatable.
            row("ServiceCharge") = (sumServiceCharge - sumServiceChargeVat).ToString(FormatObject.CurrencyFormat, culture)
            row("ProductVAT") = (sumRetailPrice - sumDiscount + sumServiceCharge - sumServiceChargeVat).ToString(FormatObject.CurrencyFormat, culture)
            row("TotalSaleIncludeVAT") = sumSaleIncludeVat.ToString(FormatObject.CurrencyFormat, culture)
            row("TotalSale") = sumTotalSale.ToString(FormatObject.CurrencyFormat, culture)
            row("Vatable") = (sumVatable - sumVat).ToString(FormatObject.CurrencyFormat, culture)
            row("TotalVAT") = sumVat.ToString(FormatObject.CurrencyFormat, culture)
        End If

        ' Pay types are walked in PayTypeList order. Types with an IsSale value other than 1 add
        ' to the prepaid total. sumTotalPayment collects payment discounts, not payments.
        For j = 0 To PayTypeList.Rows.Count - 1

            If PayTypeList.Rows(j).Item("IsSale") = 1 Then
                StrClass = "smallText"
            Else
                StrClass = "smallText"
                TotalPrepaidPayment = TotalPrepaidPayment + PrepaidPayType(j)
            End If
            sumTotalPayment = sumTotalPayment + TmpPayDiscount(j)
            If TmpPayDiscount(j) > 0 Then
                LoopSumPayDiscount = "/" & CType(TmpPayDiscount(j), Double).ToString(FormatObject.CurrencyFormat, culture)
            Else
                LoopSumPayDiscount = ""
            End If

            ' Some pay types get drill-down links that carry the shop and the escaped date range.
            ' Type 7, and sale types from 10 up that are not other receipts, open
            ' coupon_voucher.aspx. Type 2 opens the credit card report. Types 3, 5 and 9 open
            ' report_creditmoney.aspx with their own PayTypeID. All other types show plain
            ' amounts.
            If PayTypeList.Rows(j).Item("PayTypeID") = 7 Or (PayTypeList.Rows(j).Item("PayTypeID") >= 10 And PayTypeList.Rows(j).Item("IsSale") = 1 And PayTypeList.Rows(j).Item("IsOtherReceipt") = 0) Then
                row("PayType_" & PayTypeList.Rows(j).Item("PayTypeID").ToString) = "<a class=""" & StrClass & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(j).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & StartDateParam & "&EndDate=" & EndDateParam & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(PrepaidPayType(j), Double).ToString(FormatObject.CurrencyFormat, culture) & LoopSumPayDiscount & "</a>"
            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 2 Then
                row("PayType_" & PayTypeList.Rows(j).Item("PayTypeID").ToString) = "<a class=""" & StrClass & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&ShopID=" & ShopID.ToString & "&StartDate=" & StartDateParam & "&EndDate=" & EndDateParam & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(PrepaidPayType(j), Double).ToString(FormatObject.CurrencyFormat, culture) & LoopSumPayDiscount & "</a>"
            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 5 Then
                row("PayType_" & PayTypeList.Rows(j).Item("PayTypeID").ToString) = "<a class=""" & StrClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & StartDateParam & "&EndDate=" & EndDateParam & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(PrepaidPayType(j), Double).ToString(FormatObject.CurrencyFormat, culture) & LoopSumPayDiscount & "</a>"
            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 3 Then
                row("PayType_" & PayTypeList.Rows(j).Item("PayTypeID").ToString) = "<a class=""" & StrClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & StartDateParam & "&EndDate=" & EndDateParam & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(PrepaidPayType(j), Double).ToString(FormatObject.CurrencyFormat, culture) & LoopSumPayDiscount & "</a>"
            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 9 Then
                row("PayType_" & PayTypeList.Rows(j).Item("PayTypeID").ToString) = "<a class=""" & StrClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & StartDateParam & "&EndDate=" & EndDateParam & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(PrepaidPayType(j), Double).ToString(FormatObject.CurrencyFormat, culture) & LoopSumPayDiscount & "</a>"
            Else
                row("PayType_" & PayTypeList.Rows(j).Item("PayTypeID").ToString) = CType(PrepaidPayType(j), Double).ToString(FormatObject.CurrencyFormat, culture) & LoopSumPayDiscount
            End If
        Next
        row("TotalPayment") = TmpPayTotal.ToString(FormatObject.CurrencyFormat, culture)
        ' This compares against TmpPayTotal, which skips voided receipts just as sumTotalSale
        ' does, so both sides of the summary Diff cover the same rows.
        If Round(sumTotalSale, 2) - Round(TmpPayTotal, 2) <> 0 Then
            row("Diff") = (TmpPayTotal - sumTotalSale).ToString(FormatObject.CurrencyFormat, culture)
        Else
            row("Diff") = "-"
        End If
        If FrontAllowNotInRevenueType Then
            For i = 0 To dtNotInRevenueType.Rows.Count - 1
                ' Only positive totals are shown and subtracted, and the rest show "-". The first
                ' type in dtNotInRevenueType is linked to report_packagesummary.aspx, while the
                ' others are plain text.
                If SumNotInRevenue(i) > 0 Then
                    If i = 0 Then
                        row("NotInRevenue_" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString) = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & StartDateParam & "&EndDate=" & EndDateParam & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">(" & CType(SumNotInRevenue(i), Double).ToString(FormatObject.CurrencyFormat, culture) & ")</a>"
                    Else
                        row("NotInRevenue_" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString) = "(" & CType(SumNotInRevenue(i), Double).ToString(FormatObject.CurrencyFormat, culture) & ")"
                    End If
                    TmpDiscount = TmpDiscount + SumNotInRevenue(i)
                Else
                    row("NotInRevenue_" & dtNotInRevenueType.Rows(i).Item("NotInRevenueID").ToString) = "-"
                End If
            Next
            ' The used-package total links to report_service_package.aspx for the same shop and
            ' dates only when it is positive.
            If TotalUsedPackage > 0 Then
                row("Package") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & StartDateParam & "&EndDate=" & EndDateParam & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & TotalUsedPackage.ToString(FormatObject.CurrencyFormat, culture) & "</a>"
            Else
                row("Package") = "-"
            End If

        End If
        If DisplayTotalRevenue1Column Then
            ' The summary mirrors the detail formula using report-wide totals. For example, 2000
            ' paid - 50 discounts - 300 not in revenue + 120 packages = 1770.
            row("TotalRevenue1") = (TmpPayTotal - sumTotalPayment - TmpDiscount + TotalUsedPackage).ToString(FormatObject.CurrencyFormat, culture)
        End If
        If DisplayPrepaidColumn Then
            If TotalPrepaidPayment > 0 Then
                row("Prepaid") = TotalPrepaidPayment.ToString(FormatObject.CurrencyFormat, culture)
            Else
                row("Prepaid") = "-"
            End If
            row("TotalRevenue2") = (TmpPayTotal - TotalPrepaidPayment).ToString(FormatObject.CurrencyFormat, culture)
        End If

        dtTableOut.Rows.Add(row)
        ' Bucket 0 receives the overall discount total only after the loop, so SaleReportSummary
        ' sees it alongside the per-kind buckets.
        TmpPrepaid(0) = sumDiscount
        SummaryResult = SaleReportSummary(sumRetailPrice, TotalNotInRevenueMember, ShopID, ViewOption, StartDate, EndDate, sumVat, sumTotalSale, sumTotalPrepaid, PaymentResult, PayByCreditMoney, TmpPrepaid, True, False, LangID, objCnn)

        Return strJS
    End Function

    ''' <summary>
    ''' Escapes a value for use as a query-string parameter inside a single-quoted JavaScript string
    ''' within an HTML attribute. A Nothing value becomes an empty string.
    ''' </summary>
    Private Shared Function EncodeDateParam(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        ' The apostrophe, brackets, "!" and "*" are percent-encoded on top of
        ' Uri.EscapeDataString, so none of them can appear raw in the generated window.open call.
        ' For example, "1/2" becomes "1%2F2" and "a'b" becomes "a%27b".
        Return Uri.EscapeDataString(Value).Replace("'", "%27").Replace("(", "%28").Replace(")", "%29").Replace("!", "%21").Replace("*", "%2A")
    End Function

End Class
