Imports System.Globalization

Partial Public Class ReportV6

    ''' <summary>
    ''' Builds the HTML body of the sale report. It emits one table row per row of dtTable, then a
    ''' grey grand-total row and a closing table tag. When dtTable has rows, it also appends the
    ''' summary markup returned by SaleReportSummaryNew. As side effects it adds a "Data" table to
    ''' GraphData, holding one description/amount pair per input row, and lengthens
    ''' additionalColumnName by one slot. The flags computed before the loop decide both the row
    ''' cells and the total cells, so the two must stay in step. These flags cover shop mode, VAT
    ''' layout, income, payment, cash and prepaid columns.
    ''' </summary>
    Public Function SaleReportByDate(ByRef GraphData As DataSet, ByRef additionalColumnName As String(), ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As String, ByVal ViewOption As Integer, ByVal receiptSaleNonSaleType As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal PromotionData As DataTable, ByVal ChkIncome As Boolean, ByVal IncomeData As DataTable, ByVal IncomeType As DataTable, ByVal filterSaleModeID As String, ByVal dsAdditionalData As DataSet, ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim dtTable1 As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' When single-shop receipts are listed, only rows with status 2 or 11 add their amounts to
        ' the grand totals. Any other status is shown in red and left out of the totals.
        Const TRANS_COMPLETE = 2
        Dim FrontEndReceiptHeader As String
        Dim companyReceiptHeader As String
        Dim TransactionStatusString As String
        Dim showTotalPrice As Double

        ' Every amount and quantity cell is formatted with this culture. Decimal and grouping
        ' separators therefore follow the configured culture string rather than the server's.
        Dim c = New CultureInfo(FormatObject.CultureString)

        Dim TotalPay, TotalCalAmount, ReceiptTotal, TotalIncome, TotalIncomeAll As Double

        Dim a, i, ii, b As Integer
        Dim payTypeID As Integer
        Dim rowID As String

        Dim objCategory As New BackOfficeClass.Configuration.CCategory
        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim dt As DataTable
        ' Row 0 of this preference table supplies SummaryPrepaidInSaleReport, EnableNotInRevenue
        ' and FrontSystemType below, so at least one row is expected.
        dt = objPref.PropertyInfo(1, objCnn)
        Dim sqlStr As String
        Dim arrLang As DataTable
        Dim detail As New System.Text.StringBuilder

        Dim DocTypeBill As DataTable
        Dim strTransaction As String
        Dim GraphDT As DataTable
        Dim dr As DataRow

        Dim tmpDataRow As DataRow()
        Dim receiptStr As String
        Dim GrandTotalPriceFood, GrandDiscount, GrandNetAmount, GrandReceiptTotal As Double
        Dim GrandTotalServiceCharge, GrandTotalVAT, GrandTotalIncome, GrandTaxEx, GrandTaxInc, GrandTotalVatable As Double
        Dim GrandNoTransaction, GrandNoCustomers As Integer
        ' TotalCash and TotalCashOut are Decimal, unlike the Double amounts, and feed the Decimal
        ' cash grand totals.
        Dim TotalCash, TotalCashOut As Decimal
        Dim strBGColorDisplay As String
        Dim formatTime As String
        Dim formatDate As String
        ' service package
        Dim GrandTotalUsePackage As Double

        Dim GrandTotalPay, grandTotalDiscountPrepaid As Double
        Dim GrandTotalGrossAmount, GrandTotalTransactionVATable As Double

        Dim grandCashInSale, grandPayNonSale As Double
        Dim PrepaidSummary, HavePrepaidDiscount As Boolean
        Dim splitText, saleModeFilter As String

        Dim SumPriceFood() As Double
        Dim multiplePay(), multiplePayDiscount(), TotalIncomeType() As Double

        Dim TotalDiscount As Double = 0
        GrandTotalPriceFood = 0 : GrandDiscount = 0 : GrandTotalServiceCharge = 0 : GrandTotalVAT = 0 : GrandTaxEx = 0
        GrandNetAmount = 0 : GrandTaxInc = 0 : GrandTotalGrossAmount = 0 : GrandNoTransaction = 0 : GrandNoCustomers = 0
        grandCashInSale = 0

        Dim PayNonSale, TotalPayDiscountPrepaid As Double
        TotalPay = 0 : PayNonSale = 0 : TotalPayDiscountPrepaid = 0 : GrandTotalPay = 0 : grandTotalDiscountPrepaid = 0

        GrandTotalTransactionVATable = 0 : GrandTotalVatable = 0 : GrandTotalIncome = 0

        PrepaidSummary = False : HavePrepaidDiscount = False

        ' SumPriceFood has eight slots (0 to 7). Only slot 0 is filled, with GrandDiscount, before
        ' the array is passed to SaleReportSummaryNew.
        ReDim SumPriceFood(7)

        ' These arrays hold one running total and one discount total per PayTypeList entry. They
        ' are indexed by the same row position in the per-row payment loop and in the grand-total
        ' loop. With no pay types, ReDim to -1 gives empty arrays.
        ReDim multiplePay(PayTypeList.Rows.Count - 1)
        ReDim multiplePayDiscount(PayTypeList.Rows.Count - 1)
        For i = 0 To PayTypeList.Rows.Count - 1
            multiplePay(i) = 0
            multiplePayDiscount(i) = 0
            ' PrepaidSummary turns on when at least one pay type is non-sale (IsSale 0) and the
            ' preference flag is 1. It adds the non-sale and sale-only payment columns to every
            ' row and to the total row.
            If PayTypeList.Rows(i)("IsSale") = 0 AndAlso dt.Rows(0)("SummaryPrepaidInSaleReport") = 1 Then PrepaidSummary = True
            ' Any pay type with a positive prepaid discount percent turns on the
            ' net-after-discount column.
            If PayTypeList.Rows(i)("PrepaidDiscountPercent") > 0 Then HavePrepaidDiscount = True
        Next

        ' TotalIncomeType is indexed by IncomeType row position and summed per income type across
        ' all data rows.
        ReDim TotalIncomeType(IncomeType.Rows.Count - 1)
        For i = 0 To IncomeType.Rows.Count - 1
            TotalIncomeType(i) = 0
        Next

        ' The language table is read by row index (96 for the status suffix, 97 for the total
        ' label) and by column rowID. For LangID 2, rowID is "lang2".
        arrLang = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)
        rowID = "lang" & LangID.ToString
        ' DataSet.Tables.Add throws if GraphData already holds a table named "Data", so each call
        ' needs a DataSet without one.
        GraphDT = GraphData.Tables.Add("Data")
        GraphDT.Columns.Add("Description")
        GraphDT.Columns.Add("Value1", GetType(Double))
        Dim RefReceiptStr As String
        RefReceiptStr = ""
        companyReceiptHeader = ""
        Dim NotshowCustomer As Boolean = False
        Dim chkShopAll As Boolean = False
        ' chkShopAll is true for ShopID "0" or for a comma list with more than one entry: "0" and
        ' "3,5" give True, "3" gives False. When true, it switches off status filtering, the queue
        ' column and the single-receipt layout.
        If ShopID = "0" Then
            chkShopAll = True
        Else
            Dim arrShop() As String
            arrShop = Split(ShopID, ",")
            If arrShop.Length > 1 Then
                chkShopAll = True
            End If
        End If

        Dim sqlShop, ExempVATCredit As String

        Dim drShop() As DataRow

        ' For a shop list, each comma part is trimmed and parsed as an integer, and parts that
        ' fail are dropped. For example, " 3, x,5" yields IN (3,5). "0" selects every shop row
        ' with IsShop 1 and Deleted 0.
        If ShopID = "0" Then
            sqlShop = "Select * from ProductLevel where IsShop=1 AND Deleted=0"
        Else
            Dim shopIDList As New List(Of String)
            For Each shopPart As String In Split(ShopID, ",")
                Dim shopValue As Integer
                If Integer.TryParse(Trim(shopPart), shopValue) Then
                    shopIDList.Add(shopValue.ToString)
                End If
            Next
            sqlShop = "select * from ProductLevel Where ProductLevelID IN (" & String.Join(",", shopIDList) & ") "
        End If
        ' dtShop is used only to derive the two layout flags below.
        Dim dtShop As DataTable = objDB.List(sqlShop, objCnn)

        ' "E" selects the layout that shows service charge and income without their VAT and whose
        ' receipt total leaves out excluded VAT. "V" shows those amounts with VAT. One matching
        ' shop is enough to switch the whole report.
        drShop = dtShop.Select("DisplayReceiptVATableType = 2")
        If drShop.Length > 0 Then   ' 2 คือ Displayแยก แบบร้านของประเทศอังกฤษ
            ExempVATCredit = "E"
        Else
            ExempVATCredit = "V"  'เฉย ๆ 
        End If

        ' When NotshowCustomer is True, the customer count, queue/table and per-customer average
        ' columns appear. It is set when any selected shop has ShopType 1.
        drShop = dtShop.Select("ShopType =1 ")
        If drShop.Length > 0 Then
            NotshowCustomer = True
        Else
            NotshowCustomer = False
        End If
        Dim moneytype1 As String = ""
        Dim runningType As Integer = 0
        ' When ReportType equals FORCOMPANY_FENMENIX, the service charge column moves from before
        ' the income columns to after them. A total-income column is placed ahead of it.
        Dim ReportType As Integer = ReportMySQL.ReportTypeForCompany(DBUtil, objCnn)
        ' The cash-out and refund columns, and their totals, appear only when dsAdditionalData
        ' contains these named tables.
        Dim haveCashInOutData As Boolean = dsAdditionalData.Tables.Contains("CashInOutData")
        Dim haveCashInOutRefundCashData As Boolean = dsAdditionalData.Tables.Contains("CashInOutRefundCashData")

        ' The ByRef array grows by one, and the caller sees the new length. The last slot stays ""
        ' unless some row has exempt VAT, in which case it carries the localised "Exempt VAT"
        ' heading. The array must not be Nothing, since its Length is read.
        ReDim Preserve additionalColumnName(additionalColumnName.Length)
        additionalColumnName(additionalColumnName.Length - 1) = ""
        Dim haveExemptVAT As Boolean
        ' haveExemptVAT adds an exempt-VAT cell to every row and to the total row, matching the
        ' extra heading.
        If dtTable.Select("TransactionExemptVAT <> 0").Length <> 0 Then
            haveExemptVAT = True
            additionalColumnName(additionalColumnName.Length - 1) = POSBackOfficeReport.BackOfficeReport.GetLanguageText(arrLang, 143, rowID, "Exempt VAT")
        Else
            haveExemptVAT = False
        End If
        Dim haveTimeSummary As Boolean
        ' Time columns need both the program property set to 1 and a BeginTime column. Once they
        ' are on, the loop also reads EndTime, PaidTime, PaidStaffFirstName and PaidStaffLastName,
        ' so those columns must exist too.
        If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(DBUtil, objCnn, 9, 1, 6, 0) = 1 Then
            If dtTable.Columns.Contains("BeginTime") Then
                haveTimeSummary = True
            Else
                haveTimeSummary = False
            End If
        Else
            haveTimeSummary = False
        End If

        ' Receipt headers and the running type are loaded only when receipts are listed. Otherwise
        ' the two headers are never filled, and runningType stays 0.
        If DisplayReceipt Then
            DocTypeBill = objCategory.GetDocType(1, 0, 8, 1, objCnn)
            If DocTypeBill.Rows.Count > 0 Then
                If Not IsDBNull(DocTypeBill.Rows(0)("DocumentTypeHeader")) Then
                    FrontEndReceiptHeader = DocTypeBill.Rows(0)("DocumentTypeHeader")
                End If
            End If
            Dim DocTypeBillCom As DataTable
            DocTypeBillCom = objCategory.GetDocType(1, 0, 35, 1, objCnn)
            If DocTypeBillCom.Rows.Count > 0 AndAlso Not IsDBNull(DocTypeBillCom.Rows(0)("DocumentTypeHeader")) Then
                companyReceiptHeader = DocTypeBillCom.Rows(0)("DocumentTypeHeader")
            End If
            Dim dt1 As DataTable
            dt1 = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
            If dt1.Rows.Count > 0 Then
                ' runningType is kept only when the stored value is above 5. The receipt prefix
                ' then becomes "Running," followed by the value, for example "Running,7", instead
                ' of a document header.
                If dt1.Rows(0)("PropertyValue") > 5 Then
                    runningType = dt1.Rows(0)("PropertyValue")
                End If
            End If
        End If
        Dim ChkNotInRevenue As Boolean = False
        ' A missing EnableNotInRevenue column, or a value that does not convert to Boolean, falls
        ' to the Catch and leaves the feature off. Turning the feature on also forces
        ' HavePrepaidDiscount, so the net column that subtracts not-in-revenue amounts is shown.
        Try
            ChkNotInRevenue = dt.Rows(0)("EnableNotInRevenue")
            If ChkNotInRevenue Then
                HavePrepaidDiscount = True
            End If
        Catch ex As Exception
            ChkNotInRevenue = False
        End Try
        Dim tableNotInRevenue As DataTable = getReport.NotInRevenueType(objCnn)
        Dim TotalNotInRevenue() As Double

        ' This array holds one accumulator per not-in-revenue type, indexed by row position in
        ' tableNotInRevenue. The per-row loop reads a dtTable column whose name is built from each
        ' type's ID.
        ReDim TotalNotInRevenue(tableNotInRevenue.Rows.Count - 1)
        Dim TotalNotInRevenueAll As Double = 0
        For b = 0 To tableNotInRevenue.Rows.Count - 1
            TotalNotInRevenue(b) = 0
        Next
        GrandTotalUsePackage = 0
        Dim TotalUsedPackage As Double = 0

        ' if have service package 11-May-2011

        Dim haveIncome As Boolean = False
        Dim TotalCashIn As Double = 0
        Dim GrandTotalCashInOut As Decimal = 0
        Dim GrandTotalInOut As Decimal = 0
        Dim GrandTotalRefundCash As Decimal = 0
        Dim havemenualAddIncome, haveMulti As Boolean
        Dim NotInRev As Double
        ' Each row of dtTable becomes one HTML row and one graph point. Depending on the columns
        ' and values present, a row is a day, an hour, a receipt or a raw SaleDate value.
        For a = 0 To dtTable.Rows.Count - 1
            TotalDiscount = dtTable.Rows(a)("TotalDiscount")

            ' This is the row's gross amount. Example: RetailPrice 100, TransactionExcludeVAT 7,
            ' ServiceCharge 10, ServiceChargeVAT 0.7, TotalDiscount 5 and TransactionExemptVAT 0
            ' give 100 + 7 + 10 + 0.7 - 5 - 0 = 112.7.
            TotalCalAmount = (dtTable.Rows(a)("RetailPrice") + dtTable.Rows(a)("TransactionExcludeVAT") + dtTable.Rows(a)("ServiceCharge") + dtTable.Rows(a)("ServiceChargeVAT")) - TotalDiscount - dtTable.Rows(a)("TransactionExemptVAT")

            ' With ChkIncome, other income and its VAT join the gross amount. TotalIncome (retail
            ' minus discount plus other income and its VAT) then feeds the total-income column.
            ' Without ChkIncome, TotalIncome is 0.
            If ChkIncome = True Then
                TotalCalAmount = TotalCalAmount + (dtTable.Rows(a)("OtherIncome") + dtTable.Rows(a)("OtherIncomeVAT"))
                TotalIncome = (dtTable.Rows(a)("RetailPrice") - TotalDiscount + dtTable.Rows(a)("OtherIncome") + dtTable.Rows(a)("OtherIncomeVAT"))
            Else
                TotalIncome = 0
            End If

            ' The graph row is filled and added before any status check, so rows of every status
            ' reach GraphData.
            dr = GraphDT.NewRow
            ' A date SaleDate gives the day of the month as the graph label and a localised date
            ' as the row label. A numeric SaleDate is treated as an hour, so 13 becomes "13 - 14"
            ' for the graph and "13:00 - 14:00" for the row.
            If IsDate(dtTable.Rows(a)("SaleDate")) Then
                dr("Description") = Day(dtTable.Rows(a)("SaleDate"))
                formatTime = DateTimeUtil.FormatDateTime(dtTable.Rows(a)("SaleDate"), "DateOnly", LangID, objCnn)
            ElseIf IsNumeric(dtTable.Rows(a)("SaleDate")) Then
                Dim tmpi As Integer
                tmpi = dtTable.Rows(a)("SaleDate") + 1
                dr("Description") = dtTable.Rows(a)("SaleDate").ToString & " - " & tmpi.ToString
                formatTime = dtTable.Rows(a)("SaleDate").ToString & ":00 - " & tmpi.ToString & ":00"
            Else
                ' With a TransactionID column, each row is a receipt. The prefix chosen below is
                ' passed to FormatDocNumber.GetReceiptHeader together with the receipt year, month
                ' and ID.
                If dtTable.Columns.Contains("TransactionID") Then
                    Dim ReceiptTemp As String = ""
                    ' DocType 37 always uses the row's own header. Otherwise a running type above
                    ' 5 wins. Failing that, FrontSystemType 1 uses the row header, and other
                    ' systems pick the header loaded for DocType 35 or the default receipt header.
                    If dtTable.Rows(a)("DocType") = 37 Then
                        If Not IsDBNull(dtTable.Rows(a)("DocumentTypeHeader")) Then
                            ReceiptTemp = dtTable.Rows(a)("DocumentTypeHeader")
                        End If
                    Else
                        If dt.Rows(0)("FrontSystemType") = 1 Then
                            If runningType > 5 Then
                                ReceiptTemp = "Running," & runningType.ToString
                            Else
                                If Not IsDBNull(dtTable.Rows(a)("DocumentTypeHeader")) Then
                                    ReceiptTemp = dtTable.Rows(a)("DocumentTypeHeader")
                                End If
                            End If
                        Else
                            If runningType > 5 Then
                                ReceiptTemp = "Running," & runningType.ToString
                            Else
                                If dtTable.Rows(a)("DocType") = 35 Then
                                    ReceiptTemp = companyReceiptHeader
                                Else
                                    ReceiptTemp = FrontEndReceiptHeader
                                End If
                            End If

                        End If
                    End If
                    ' If any of ReceiptID, ReceiptMonth or ReceiptYear is null, the receipt shows
                    ' as "-" and gets no link.
                    If IsDBNull(dtTable.Rows(a)("ReceiptID")) Or IsDBNull(dtTable.Rows(a)("ReceiptMonth")) Or IsDBNull(dtTable.Rows(a)("ReceiptYear")) Then
                        receiptStr = "-"
                    Else
                        receiptStr = FormatDocNumber.GetReceiptHeader(ReceiptTemp, dtTable.Rows(a)("ReceiptYear"), dtTable.Rows(a)("ReceiptMonth"), CType(dtTable.Rows(a)("ReceiptID"), String))
                    End If
                    ' When the row has a DocTypeHeader, a second document number built from the
                    ' FReceipt fields is appended on its own line. It appears only in the linked
                    ' form below.
                    If Not IsDBNull(dtTable.Rows(a)("DocTypeHeader")) Then
                        RefReceiptStr = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(a)("DocTypeHeader"), dtTable.Rows(a)("FReceiptYear"), dtTable.Rows(a)("FReceiptMonth"), CType(dtTable.Rows(a)("FReceiptID"), String))
                    Else
                        RefReceiptStr = ""
                    End If
                    ' Only a real receipt number becomes a link. The "-" placeholder is shown as
                    ' plain text.
                    If receiptStr <> "-" Then

                        ' The receipt number opens BillDetails.aspx in a popup, keyed by the row's
                        ' ComputerID, ShopID and TransactionID.
                        formatTime = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(a)("ComputerID").ToString _
                        & "&ShopID=" & dtTable.Rows(a)("ShopID") & "&TransactionID=" & dtTable.Rows(a)("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & receiptStr & "</a>" & TransactionStatusString & RefReceiptStr
                    Else
                        formatTime = receiptStr & TransactionStatusString
                    End If
                    dr("Description") = formatTime    'LinkReceipt
                Else
                    ' Without TransactionID, and with a SaleDate that is neither a date nor
                    ' numeric, the value is shown as it is on both graph and row.
                    dr("Description") = dtTable.Rows(a)("SaleDate")
                    formatTime = dtTable.Rows(a)("SaleDate")
                End If
            End If

            dr("Value1") = TotalCalAmount
            GraphDT.Rows.Add(dr)

            ' Status filtering applies only when receipts of a single shop are listed. In every
            ' other mode, each row is counted.
            If DisplayReceipt = True And chkShopAll = False Then
                Select Case dtTable.Rows(a)("TransactionStatusID")
                    Case TRANS_COMPLETE, 11
                        strBGColorDisplay = "smallText"

                        ' Each amount goes through Format with the currency format and is
                        ' converted back before being added. The grand totals are therefore sums
                        ' of values at display precision and match the visible row cells.
                        GrandTotalPriceFood = GrandTotalPriceFood + Format(dtTable.Rows(a)("RetailPrice"), FormatObject.CurrencyFormat)  'Total  Sale

                        GrandDiscount = GrandDiscount + Format(TotalDiscount, FormatObject.CurrencyFormat)
                        GrandTotalServiceCharge = GrandTotalServiceCharge + Format(dtTable.Rows(a)("ServiceCharge") + dtTable.Rows(a)("ServiceChargeVAT"), FormatObject.CurrencyFormat)  'Total  Sale
                        GrandTotalVAT = GrandTotalVAT + Format(dtTable.Rows(a)("ServiceChargeVAT"), FormatObject.CurrencyFormat)

                        GrandNetAmount = GrandNetAmount + Format(TotalCalAmount - dtTable.Rows(a)("TransactionVAT"), FormatObject.CurrencyFormat)
                        GrandTaxInc = GrandTaxInc + Format(dtTable.Rows(a)("TransactionVAT"), FormatObject.CurrencyFormat)
                        GrandTaxEx = GrandTaxEx + Format(dtTable.Rows(a)("TransactionExemptVAT"), FormatObject.CurrencyFormat)

                        GrandTotalGrossAmount = GrandTotalGrossAmount + Format(TotalCalAmount, FormatObject.CurrencyFormat)
                        GrandTotalTransactionVATable = GrandTotalTransactionVATable + Format(dtTable.Rows(a)("TransactionVATable"), FormatObject.CurrencyFormat)
                        GrandTotalVatable = GrandTotalVatable + Format(dtTable.Rows(a)("TransactionVAT"), FormatObject.CurrencyFormat)

                        ' Customer and bill counts are added as they are, without the currency
                        ' rounding used for amounts.
                        GrandNoCustomers = GrandNoCustomers + dtTable.Rows(a)("TotalCustomer")
                        GrandNoTransaction = GrandNoTransaction + dtTable.Rows(a)("TotalBill")

                        GrandTotalIncome = GrandTotalIncome + Format(TotalIncome, FormatObject.CurrencyFormat)
                    Case Else
                        strBGColorDisplay = "smallRedText"
                        ' Rows outside the counted statuses keep their label but gain the text
                        ' from language row 96. They also get the red style, which the following
                        ' cells of the row reuse.
                        formatTime = formatTime + (" " + arrLang.Rows(96)(rowID))
                End Select
            Else
                strBGColorDisplay = "smallText"
                ' Outside single-shop receipt mode, every row is added to the same totals as
                ' counted statuses above.
                GrandTotalPriceFood = GrandTotalPriceFood + Format(dtTable.Rows(a)("RetailPrice"), FormatObject.CurrencyFormat)  'Total  Sale

                GrandDiscount = GrandDiscount + Format(TotalDiscount, FormatObject.CurrencyFormat)
                GrandTotalServiceCharge = GrandTotalServiceCharge + Format(dtTable.Rows(a)("ServiceCharge") + dtTable.Rows(a)("ServiceChargeVAT"), FormatObject.CurrencyFormat)  'Total  Sale
                GrandTotalVAT = GrandTotalVAT + Format(dtTable.Rows(a)("ServiceChargeVAT"), FormatObject.CurrencyFormat)

                GrandNetAmount = GrandNetAmount + Format(TotalCalAmount - dtTable.Rows(a)("TransactionVAT"), FormatObject.CurrencyFormat)
                GrandTaxInc = GrandTaxInc + Format(dtTable.Rows(a)("TransactionVAT"), FormatObject.CurrencyFormat)
                GrandTaxEx = GrandTaxEx + Format(dtTable.Rows(a)("TransactionExemptVAT"), FormatObject.CurrencyFormat)

                GrandTotalGrossAmount = GrandTotalGrossAmount + Format(TotalCalAmount, FormatObject.CurrencyFormat)
                GrandTotalTransactionVATable = GrandTotalTransactionVATable + Format(dtTable.Rows(a)("TransactionVATable"), FormatObject.CurrencyFormat)
                GrandTotalVatable = GrandTotalVatable + Format(dtTable.Rows(a)("TransactionVAT"), FormatObject.CurrencyFormat)

                GrandNoCustomers = GrandNoCustomers + dtTable.Rows(a)("TotalCustomer")
                GrandNoTransaction = GrandNoTransaction + dtTable.Rows(a)("TotalBill")

                GrandTotalIncome = GrandTotalIncome + TotalIncome
            End If
            detail = detail.Append("<tr bgColor=""white"">")
            detail = detail.Append("<td align=""left"" class=""" & strBGColorDisplay & """>" & formatTime & "</td>")
            ' The queue/table cell exists only in single-shop receipt mode with customer columns
            ' on. A non-blank TableName overrides QueueName, and spaces are removed from QueueName
            ' only.
            If DisplayReceipt = True And NotshowCustomer = True And chkShopAll = False Then
                Dim moneytype As String = ""
                If Not IsDBNull(dtTable.Rows(a)("QueueName")) Then
                    If Trim(dtTable.Rows(a)("QueueName")) <> "" Then
                        moneytype = Replace(dtTable.Rows(a)("QueueName"), " ", "")
                    End If
                End If
                If Not IsDBNull(dtTable.Rows(a)("TableName")) Then
                    If Trim(dtTable.Rows(a)("TableName")) <> "" Then
                        moneytype = dtTable.Rows(a)("TableName")
                    End If
                End If
                detail = detail.Append("<td align=""center"" class=""" & strBGColorDisplay & """>" & moneytype & "</td>")
            End If
            ' The bill count column appears when dates or hours are listed, or when several shops
            ' are combined. A single-shop receipt list leaves it out, and the total row does the
            ' same.
            If DisplayReceipt = False Or (DisplayReceipt = True And chkShopAll = True) Then
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TotalBill"), Double).ToString(FormatObject.QtyFormat, c) & "</td>")
            End If
            If NotshowCustomer = True Then
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TotalCustomer"), Double).ToString(FormatObject.QtyFormat, c) & "</td>")

            End If

            If haveTimeSummary = True Then
                'BeginTime EndTime PaidTime
                Dim BeginTime, EndTime, PaidTime As Date
                ' A null time becomes Nothing, which for Date is the minimum DateTime value. The
                ' later "= Nothing" checks then show "-" or an empty duration for it.
                If IsDBNull(dtTable.Rows(a)("BeginTime")) Then
                    BeginTime = Nothing
                Else
                    BeginTime = dtTable.Rows(a)("BeginTime")
                End If
                If IsDBNull(dtTable.Rows(a)("EndTime")) Then
                    EndTime = Nothing
                Else
                    EndTime = dtTable.Rows(a)("EndTime")
                End If
                If IsDBNull(dtTable.Rows(a)("PaidTime")) Then
                    PaidTime = Nothing
                Else
                    PaidTime = dtTable.Rows(a)("PaidTime")
                End If
                If BeginTime = Nothing Then
                    formatDate = "-"
                Else
                    ' Present times are shown with FormatObject.TimeFormat; begin, end and paid
                    ' times each get their own cell.
                    formatDate = Format(BeginTime, FormatObject.TimeFormat)
                End If
                detail = detail.Append("<td align=""center"" class=""" & strBGColorDisplay & """>" & formatDate & "</td>")
                If EndTime = Nothing Then
                    formatDate = "-"
                Else
                    formatDate = Format(EndTime, FormatObject.TimeFormat)
                End If
                detail = detail.Append("<td align=""center"" class=""" & strBGColorDisplay & """>" & formatDate & "</td>")

                If PaidTime = Nothing Then
                    formatDate = "-"
                Else
                    formatDate = Format(PaidTime, FormatObject.TimeFormat)
                End If
                detail = detail.Append("<td align=""center"" class=""" & strBGColorDisplay & """>" & formatDate & "</td>")

                If EndTime = Nothing Or BeginTime = Nothing Then
                    formatDate = ""
                Else
                    ' The duration cells show the begin-to-end and paid-to-end time differences. A
                    ' cell stays empty when either of its two times is missing.
                    formatDate = pRoMiSeUtil.pRoMiSeUtil.CompareBetween2TimeToTimeFormat(BeginTime, EndTime)
                End If
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & formatDate & "</td>")

                If EndTime = Nothing Or PaidTime = Nothing Then
                    formatDate = ""
                Else
                    formatDate = pRoMiSeUtil.pRoMiSeUtil.CompareBetween2TimeToTimeFormat(PaidTime, EndTime)
                End If
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & formatDate & "</td>")

                ' Null staff names are written back as "" into the caller's dtTable before the two
                ' names are joined with a space.
                If IsDBNull(dtTable.Rows(a)("PaidStaffFirstName")) Then
                    dtTable.Rows(a)("PaidStaffFirstName") = ""
                End If
                If IsDBNull(dtTable.Rows(a)("PaidStaffLastName")) Then
                    dtTable.Rows(a)("PaidStaffLastName") = ""
                End If
                formatDate = dtTable.Rows(a)("PaidStaffFirstName") & " " & dtTable.Rows(a)("PaidStaffLastName")
                detail = detail.Append("<td align=""left"" class=""" & strBGColorDisplay & """>" & formatDate & "</td>")

            End If

            ' Retail price, discount and their difference are shown in every layout, before the
            ' VAT-dependent columns.
            detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("RetailPrice"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")   '2
            detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & TotalDiscount.ToString(FormatObject.CurrencyFormat, c) & "</td>") '3

            detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("RetailPrice") - TotalDiscount, Double).ToString(FormatObject.CurrencyFormat, c) & "</td>") '4 N

            ' In the "V" layout, the receipt total used for the average columns is the full gross
            ' amount, and service charge is shown with its VAT.
            If ExempVATCredit = "V" Then
                ReceiptTotal = TotalCalAmount

                If ReportType <> FORCOMPANY_FENMENIX Then  '5                
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("ServiceCharge") + dtTable.Rows(a)("ServiceChargeVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If

                If haveExemptVAT = True Then ' 5-ThailandReport
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TransactionExemptVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If

                ' Each income type gets its own group of cells. IncomeData rows are matched to the
                ' current row by TransactionID and ComputerID, else by ShopID, else by the
                ' SaleDate string, and then by income type. Each match appends its own cell, and a
                ' type with no match appends "-". The cell count therefore assumes at most one
                ' match per type and row.
                For i = 0 To IncomeType.Rows.Count - 1 'Income
                    havemenualAddIncome = False
                    For ii = 0 To IncomeData.Rows.Count - 1
                        haveIncome = False
                        If dtTable.Columns.Contains("TransactionID") Then
                            If dtTable.Rows(a)("TransactionID") = IncomeData.Rows(ii)("TransactionID") And dtTable.Rows(a)("ComputerID") = IncomeData.Rows(ii)("ComputerID") Then
                                haveIncome = True
                            End If
                        ElseIf dtTable.Columns.Contains("ShopID") Then
                            If dtTable.Rows(a)("ShopID") = IncomeData.Rows(ii)("ShopID") Then
                                haveIncome = True
                            End If
                        Else
                            If dtTable.Rows(a)("SaleDate").ToString = IncomeData.Rows(ii)("SaleDate").ToString Then
                                haveIncome = True
                            End If
                        End If

                        If IncomeData.Rows(ii)("IncomeTypeID") = IncomeType.Rows(i)("IncomeTypeID") And haveIncome Then

                            ' Income of non-counted statuses is still displayed but not added to
                            ' TotalIncomeType. The colour chosen here carries over to the
                            ' remaining cells of the row.
                            If DisplayReceipt = True And chkShopAll = False Then

                                Select Case dtTable.Rows(a)("TransactionStatusID")
                                    Case TRANS_COMPLETE, 11
                                        strBGColorDisplay = "smallText"
                                        TotalIncomeType(i) = TotalIncomeType(i) + (IncomeData.Rows(ii)("Income") + IncomeData.Rows(ii)("IncomeVAT"))
                                    Case Else
                                        strBGColorDisplay = "smallRedText"
                                End Select
                            Else
                                strBGColorDisplay = "smallText"
                                TotalIncomeType(i) = TotalIncomeType(i) + (IncomeData.Rows(ii)("Income") + IncomeData.Rows(ii)("IncomeVAT"))
                            End If
                            ' In this layout, the income cell and the income type total both use
                            ' Income plus IncomeVAT.
                            detail = detail.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & strBGColorDisplay & """>" & CType(IncomeData.Rows(ii)("Income") + IncomeData.Rows(ii)("IncomeVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")

                            havemenualAddIncome = True
                        End If
                    Next

                    If havemenualAddIncome = False Then
                        detail = detail.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""smallText"">-</td>")
                    End If
                Next

                ' In this report type, the total income cell (only when income types exist) and
                ' then the service charge cell follow the income columns. This mirrors the service
                ' charge cell left out before them.
                If ReportType = FORCOMPANY_FENMENIX Then
                    If IncomeType.Rows.Count <> 0 Then
                        detail = detail.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & strBGColorDisplay & """>" & TotalIncome.ToString(FormatObject.CurrencyFormat, c) & "</td>")
                    End If
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("ServiceCharge") + dtTable.Rows(a)("ServiceChargeVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")

                End If

                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & ReceiptTotal.ToString(FormatObject.CurrencyFormat, c) & "</td>") '6
                ' TransactionVATable minus TransactionVAT gives the pre-tax part of the vatable
                ' amount. For example, 107 and 7 give 100.
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TransactionVATable") - dtTable.Rows(a)("TransactionVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")

                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TransactionVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")  '7

            Else

                ' The "E" receipt total removes excluded VAT and service charge VAT and adds back
                ' exempt VAT. Using the earlier example, 112.7 - 7 - 0.7 + 0 = 105.
                ReceiptTotal = CType((TotalCalAmount - dtTable.Rows(a)("TransactionExcludeVAT") - dtTable.Rows(a)("ServiceChargeVAT") + dtTable.Rows(a)("TransactionExemptVAT")), Double)

                If ReportType <> FORCOMPANY_FENMENIX Then
                    ' In this layout, service charge and income cells are shown without their VAT,
                    ' and income type totals add only Income.
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("ServiceCharge"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If

                If haveExemptVAT = True Then ' 5-ThailandReport
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TransactionExemptVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If

                For i = 0 To IncomeType.Rows.Count - 1 'Income
                    havemenualAddIncome = False
                    For ii = 0 To IncomeData.Rows.Count - 1
                        haveIncome = False
                        If dtTable.Columns.Contains("TransactionID") Then
                            If dtTable.Rows(a)("TransactionID") = IncomeData.Rows(ii)("TransactionID") And dtTable.Rows(a)("ComputerID") = IncomeData.Rows(ii)("ComputerID") Then
                                haveIncome = True
                            End If
                        ElseIf dtTable.Columns.Contains("ShopID") Then
                            If dtTable.Rows(a)("ShopID") = IncomeData.Rows(ii)("ShopID") Then
                                haveIncome = True
                            End If
                        Else
                            If dtTable.Rows(a)("SaleDate").ToString = IncomeData.Rows(ii)("SaleDate").ToString Then
                                haveIncome = True
                            End If
                        End If

                        If IncomeData.Rows(ii)("IncomeTypeID") = IncomeType.Rows(i)("IncomeTypeID") And haveIncome Then

                            If DisplayReceipt = True And chkShopAll = False Then
                                Select Case dtTable.Rows(a)("TransactionStatusID")
                                    Case TRANS_COMPLETE, 11
                                        strBGColorDisplay = "smallText"
                                        TotalIncomeType(i) = TotalIncomeType(i) + (IncomeData.Rows(ii)("Income"))
                                    Case Else
                                        strBGColorDisplay = "smallRedText"
                                End Select
                            Else
                                strBGColorDisplay = "smallText"
                                TotalIncomeType(i) = TotalIncomeType(i) + (IncomeData.Rows(ii)("Income"))
                            End If
                            detail = detail.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & strBGColorDisplay & """>" & CType(IncomeData.Rows(ii)("Income"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")

                            havemenualAddIncome = True
                        End If
                    Next
                    If havemenualAddIncome = False Then
                        detail = detail.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""smallText"">-</td>")
                    End If
                Next

                If ReportType = FORCOMPANY_FENMENIX Then
                    If IncomeType.Rows.Count <> 0 Then
                        detail = detail.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & strBGColorDisplay & """>" & TotalIncome.ToString(FormatObject.CurrencyFormat, c) & "</td>")
                    End If
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("ServiceCharge"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If

                ' A zero gross amount prints 0 in the net column instead of a value reduced by
                ' VAT. Otherwise net is gross minus TransactionVAT, followed by VAT and then
                ' gross.
                If TotalCalAmount = 0 Then
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(0, Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                Else
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(TotalCalAmount - dtTable.Rows(a)("TransactionVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If

                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TransactionVAT"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")  '7

                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & TotalCalAmount.ToString(FormatObject.CurrencyFormat, c) & "</td>")      '6

            End If

            ' Per-row payment totals are reset here. multiplePay, multiplePayDiscount and
            ' GrandTotalPay carry across rows.
            TotalPay = 0
            PayNonSale = 0
            TotalPayDiscountPrepaid = 0
            TotalCash = 0

            ' Payment cells follow the same matching rules as income cells. There is one group per
            ' pay type, in PayTypeList order, with "-" when nothing matches.
            For i = 0 To PayTypeList.Rows.Count - 1
                haveMulti = False  'นับ จำนวนครั้ง
                For ii = 0 To PayTypeData.Rows.Count - 1
                    haveIncome = False
                    If dtTable.Columns.Contains("TransactionID") Then
                        If dtTable.Rows(a)("TransactionID") = PayTypeData.Rows(ii)("TransactionID") And dtTable.Rows(a)("ComputerID") = PayTypeData.Rows(ii)("ComputerID") Then
                            haveIncome = True
                        End If
                    ElseIf dtTable.Columns.Contains("ShopID") Then
                        If dtTable.Rows(a)("ShopID") = PayTypeData.Rows(ii)("ShopID") Then
                            haveIncome = True
                        End If
                    Else
                        If dtTable.Rows(a)("SaleDate").ToString = PayTypeData.Rows(ii)("SaleDate").ToString Then
                            haveIncome = True
                        End If
                    End If
                    If PayTypeData.Rows(ii)("PayTypeID") = PayTypeList.Rows(i)("PayTypeID") And haveIncome Then

                        If DisplayReceipt = True And chkShopAll = False Then
                            Select Case dtTable.Rows(a)("TransactionStatusID")
                                Case TRANS_COMPLETE, 11
                                    strBGColorDisplay = "smallText"
                                    ' Only counted statuses add to the per-pay-type and grand
                                    ' payment totals. TotalPay below includes every matching
                                    ' payment, so the row's own pay and difference cells cover all
                                    ' statuses.
                                    multiplePay(i) = multiplePay(i) + Format(PayTypeData.Rows(ii)("TotalPay"), FormatObject.CurrencyFormat)
                                    multiplePayDiscount(i) = multiplePayDiscount(i) + Format(PayTypeData.Rows(ii)("TotalPayDiscount"), FormatObject.CurrencyFormat)
                                    GrandTotalPay = GrandTotalPay + Format(PayTypeData.Rows(ii)("TotalPay"), FormatObject.CurrencyFormat)
                                Case Else
                                    strBGColorDisplay = "smallRedText"
                            End Select
                        Else
                            strBGColorDisplay = "smallText"
                            multiplePay(i) = multiplePay(i) + Format(PayTypeData.Rows(ii)("TotalPay"), FormatObject.CurrencyFormat)
                            multiplePayDiscount(i) = multiplePayDiscount(i) + Format(PayTypeData.Rows(ii)("TotalPayDiscount"), FormatObject.CurrencyFormat)
                            GrandTotalPay = GrandTotalPay + Format(PayTypeData.Rows(ii)("TotalPay"), FormatObject.CurrencyFormat)
                        End If

                        ' Payments of non-sale pay types feed PayNonSale for the row's prepaid
                        ' summary cells.
                        If PayTypeData.Rows(ii)("IsSale") = 1 Then
                        Else
                            PayNonSale = PayNonSale + Format(PayTypeData.Rows(ii)("TotalPay"), FormatObject.CurrencyFormat)
                        End If

                        ' When a prepaid discount exists, the cell shows payment and discount as
                        ' "pay/discount", for example "100.00/10.00".
                        If PayTypeData.Rows(ii)("TotalPayDiscount") > 0 Then
                            detail = detail.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strBGColorDisplay & """>" & CType(PayTypeData.Rows(ii)("TotalPay"), Double).ToString(FormatObject.CurrencyFormat, c) & "/" & CType(PayTypeData.Rows(ii)("TotalPayDiscount"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                        Else
                            detail = detail.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strBGColorDisplay & """>" & CType(PayTypeData.Rows(ii)("TotalPay"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                        End If

                        TotalPayDiscountPrepaid = TotalPayDiscountPrepaid + Format(PayTypeData.Rows(ii)("TotalPayDiscount"), FormatObject.CurrencyFormat)
                        TotalPay = TotalPay + Format(PayTypeData.Rows(ii)("TotalPay"), FormatObject.CurrencyFormat)

                        haveMulti = True
                        ' TotalCash takes the amount of the matching pay type 1 row. It is the
                        ' starting point for the cash-plus-cash-out cell below.
                        If PayTypeData.Rows(ii)("PayTypeID") = 1 Then
                            TotalCash = PayTypeData.Rows(ii)("TotalPay")
                        End If
                    End If
                Next
                ' A pay type with no matching payment still gets one "-" cell, keeping the column
                ' count fixed.
                If haveMulti = False Then

                    detail = detail.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")

                End If

            Next
            ' This cell shows the sum of every matching payment of the row.
            detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & TotalPay.ToString(FormatObject.CurrencyFormat, c) & "</td>") '39

            ' Both values are rounded to two decimals before comparing, so tiny floating
            ' differences show "-". Example: gross 112.70 and payments 120.00 show 7.30. Rows with
            ' non-counted statuses show "-" in single-shop receipt mode.
            If Math.Round(TotalCalAmount, 2) - Math.Round(TotalPay, 2) <> 0 Then  '40
                If DisplayReceipt = True And chkShopAll = False Then
                    Select Case dtTable.Rows(a)("TransactionStatusID")
                        Case TRANS_COMPLETE, 11
                            detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & (TotalPay - TotalCalAmount).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                        Case Else
                            detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>-</td>")
                    End Select
                Else
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & (TotalPay - TotalCalAmount).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If
            Else
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>-</td>")
            End If

            ' Only the first matching row of CashInOutData is used. Receipt rows are matched by
            ' TransactionID and ComputerID, other rows by the SaleDate text, which must equal that
            ' table's SaleDate text. A null TotalCashOutPrice is replaced by 0 inside that table.
            If haveCashInOutData = True Then
                'CashInOutData
                haveIncome = False
                If dtTable.Columns.Contains("TransactionID") Then
                    strTransaction = "TransactionID = " & dtTable.Rows(a)("TransactionID") & " AND ComputerID = " & dtTable.Rows(a)("ComputerID")
                Else
                    strTransaction = "SaleDate = '" & dtTable.Rows(a)("SaleDate").ToString & "' "
                End If
                tmpDataRow = dsAdditionalData.Tables("CashInOutData").Select(strTransaction)
                If tmpDataRow.Length > 0 Then
                    If IsDBNull(tmpDataRow(0)("TotalCashOutPrice")) Then tmpDataRow(0)("TotalCashOutPrice") = 0
                    TotalCashOut = tmpDataRow(0)("TotalCashOutPrice")
                    ' The cash-out amount links to the cash in/out detail page for the row's shop
                    ' over the whole report period, not only this row.
                    formatTime = "<a class=""" & strBGColorDisplay & """ href=""JavaScript: newWindow = window.open('cashInCashhOut_DisplayDetail.aspx?ViewOption=0&ShopID=" & tmpDataRow(0)("ShopID") & "&StartDate=" & _
                    LinkQueryValue(StartDate) & "&EndDate=" & _
                    LinkQueryValue(EndDate) & "', '', 'width=800,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & TotalCashOut.ToString(FormatObject.CurrencyFormat, c) & "</a>"
                Else
                    formatTime = "-"
                    TotalCashOut = 0
                End If
                detail = detail.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">" & formatTime & "</td>")

                ' The next cell shows the row's cash payment plus its cash out. Both amounts add
                ' to their grand totals.
                TotalCash = TotalCash + TotalCashOut
                detail = detail.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">" & TotalCash.ToString(FormatObject.CurrencyFormat, c) & "</td>")

                GrandTotalCashInOut = GrandTotalCashInOut + TotalCashOut
                GrandTotalInOut = GrandTotalInOut + TotalCash
            End If ' CashOUT 
            If haveCashInOutRefundCashData = True Then
                'CashInOutRefundCashData
                haveIncome = False
                If dtTable.Columns.Contains("TransactionID") Then
                    strTransaction = "TransactionID = " & dtTable.Rows(a)("TransactionID") & " AND ComputerID = " & dtTable.Rows(a)("ComputerID")
                Else
                    strTransaction = "SaleDate = '" & dtTable.Rows(a)("SaleDate").ToString & "' "
                End If
                ' Refund cash uses the same lookup, with ViewCashInOutType 6 passed to the detail
                ' page. The refund amount is added to GrandTotalRefundCash.
                tmpDataRow = dsAdditionalData.Tables("CashInOutRefundCashData").Select(strTransaction)
                If tmpDataRow.Length > 0 Then
                    If IsDBNull(tmpDataRow(0)("RefundCash")) Then tmpDataRow(0)("RefundCash") = 0
                    TotalCashOut = tmpDataRow(0)("RefundCash")
                    formatTime = "<a class=""" & strBGColorDisplay & """ href=""JavaScript: newWindow = window.open('cashInCashhOut_DisplayDetail.aspx?ViewOption=0&ViewCashInOutType=" & 6 & "&ShopID=" & tmpDataRow(0)("ShopID") & "&StartDate=" & _
                    LinkQueryValue(StartDate) & "&EndDate=" & _
                    LinkQueryValue(EndDate) & "', '', 'width=800,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & TotalCashOut.ToString(FormatObject.CurrencyFormat, c) & "</a>"
                Else
                    formatTime = "-"
                    TotalCashOut = 0
                End If
                detail = detail.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">" & formatTime & "</td>")

                TotalCash = TotalCash + TotalCashOut
                GrandTotalRefundCash = GrandTotalRefundCash + TotalCashOut
            End If ' CashOUT 
            ' The per-bill average, and the per-customer average when customer columns are on,
            ' divide ReceiptTotal. The layout choice above therefore decides whether these
            ' averages include VAT. A zero count shows "-" instead of dividing.
            If dtTable.Rows(a)("TotalBill") = 0 Then
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & "-" & "</td>")   ' 8   
            Else
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(ReceiptTotal / dtTable.Rows(a)("TotalBill"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
            End If
            If NotshowCustomer = True Then
                If dtTable.Rows(a)("TotalCustomer") = 0 Then
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & "-" & "</td>")
                Else
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(ReceiptTotal / dtTable.Rows(a)("TotalCustomer"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")

                End If
            End If

            ' Each not-in-revenue type reads a column named "TotalNotInRevenue" followed by its
            ' ID, so ID 3 reads "TotalNotInRevenue3". The value is shown in parentheses. NotInRev
            ' sums these values for the row's net column.
            If ChkNotInRevenue = True Then
                NotInRev = 0
                TotalUsedPackage = 0
                For b = 0 To tableNotInRevenue.Rows.Count - 1
                    If IsDBNull(dtTable.Rows(a)("TotalNotInRevenue" & tableNotInRevenue.Rows(b)("NotInRevenueID").ToString)) = False Then

                        detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>(" & CType(dtTable.Rows(a)("TotalNotInRevenue" & tableNotInRevenue.Rows(b)("NotInRevenueID").ToString), Double).ToString(FormatObject.CurrencyFormat, c) & ")</td>")
                        NotInRev = NotInRev + CType(dtTable.Rows(a)("TotalNotInRevenue" & tableNotInRevenue.Rows(b)("NotInRevenueID").ToString), Double)  ' first
                        TotalNotInRevenue(b) = TotalNotInRevenue(b) + CType(dtTable.Rows(a)("TotalNotInRevenue" & tableNotInRevenue.Rows(b)("NotInRevenueID").ToString), Double)
                    Else

                        detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>-</td>")

                    End If
                Next
                ' The used package value is shown, kept for this row's net column and added to
                ' GrandTotalUsePackage.
                If IsDBNull(dtTable.Rows(a)("TotalUsedPackage")) = False Then
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(dtTable.Rows(a)("TotalUsedPackage"), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                    TotalUsedPackage = CType(dtTable.Rows(a)("TotalUsedPackage"), Double)
                    GrandTotalUsePackage = GrandTotalUsePackage + CType(dtTable.Rows(a)("TotalUsedPackage"), Double)
                Else
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>-</td>")
                End If
            End If

            ' Net received is TotalPay minus prepaid discounts minus not-in-revenue plus used
            ' package. Example: 120 paid, 10 discount, 5 not in revenue and 3 package gives 108.
            ' NotInRev and TotalUsedPackage stay 0 while ChkNotInRevenue is off.
            If HavePrepaidDiscount = True Then
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & (TotalPay - TotalPayDiscountPrepaid - NotInRev + TotalUsedPackage).ToString(FormatObject.CurrencyFormat, c) & "</td>")  '50
            End If

            ' These cells show the row's non-sale payments and the remaining sale payments. For
            ' example, 120 paid with 20 non-sale shows 20 and 100.
            If PrepaidSummary = True Then
                If PayNonSale > 0 Then
                    detail = detail.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strBGColorDisplay & """>" & PayNonSale.ToString(FormatObject.CurrencyFormat, c) & "</td>") ' 50                         
                Else
                    detail = detail.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strBGColorDisplay & """>-</td>")
                End If
                detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & (TotalPay - PayNonSale).ToString(FormatObject.CurrencyFormat, c) & "</td>")
            End If

            detail = detail.Append("</tr>")

        Next

        ' The total row below mirrors the row layout cell for cell, using the same flags.
        grandPayNonSale = 0

        detail = detail.Append("<tr bgColor=""#ebebeb"">")

        ' The label spans two columns when the queue/table column exists, keeping the later totals
        ' aligned.
        If DisplayReceipt = True And NotshowCustomer = True And chkShopAll = False Then
            detail = detail.Append("<td align=""right"" colspan=""2"" class=""smallText"">" + arrLang.Rows(97)(rowID) + "</td>")
        Else
            detail = detail.Append("<td align=""right"" class=""smallText"">" + arrLang.Rows(97)(rowID) + "</td>")
        End If
        If DisplayReceipt = False Or (DisplayReceipt = True And chkShopAll = True) Then
            detail = detail.Append("<td align=""right"" class=""smallText"">" & CType(GrandNoTransaction, Double).ToString(FormatObject.QtyFormat, c) & "</td>")    '1    
        End If
        If NotshowCustomer = True Then
            detail = detail.Append("<td align=""right"" class=""smallText"">" & CType(GrandNoCustomers, Double).ToString(FormatObject.QtyFormat, c) & "</td>")    '1    
        End If

        ' Six empty cells cover the six time-summary columns.
        If haveTimeSummary = True Then
            formatDate = ""
            detail = detail.Append("<td align=""right"" class=""smallText"">" & formatDate & "</td>")
            formatDate = ""
            detail = detail.Append("<td align=""right"" class=""smallText"">" & formatDate & "</td>")
            formatDate = ""
            detail = detail.Append("<td align=""right"" class=""smallText"">" & formatDate & "</td>")
            formatDate = ""
            detail = detail.Append("<td align=""right"" class=""smallText"">" & formatDate & "</td>")
            formatDate = ""
            detail = detail.Append("<td align=""right"" class=""smallText"">" & formatDate & "</td>")
            formatDate = ""
            detail = detail.Append("<td align=""right"" class=""smallText"">" & formatDate & "</td>")

        End If

        ' This is the sum over income types, used in the grand receipt total.
        TotalIncomeAll = 0
        For i = 0 To IncomeType.Rows.Count - 1
            TotalIncomeAll = TotalIncomeAll + TotalIncomeType(i)
        Next
        detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalPriceFood.ToString(FormatObject.CurrencyFormat, c) & "</td>") '2            
        detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandDiscount.ToString(FormatObject.CurrencyFormat, c) & "</td>")  '3
        detail = detail.Append("<td align=""right"" class=""smallText"">" & (GrandTotalPriceFood - GrandDiscount).ToString(FormatObject.CurrencyFormat, c) & "</td>")   '4         

        If ExempVATCredit = "V" Then

            ' In the "V" layout, the grand receipt total is gross plus all counted income type
            ' totals. It feeds the per-bill and per-customer average cells.
            GrandReceiptTotal = GrandTotalGrossAmount + TotalIncomeAll

            If ReportType <> FORCOMPANY_FENMENIX Then
                detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalServiceCharge.ToString(FormatObject.CurrencyFormat, c) & "</td>")      '6
            End If

            If haveExemptVAT = True Then
                detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTaxEx.ToString(FormatObject.CurrencyFormat, c) & "</td>")

            End If

            For i = 0 To IncomeType.Rows.Count - 1
                detail = detail.Append("<td align=""right"" class=""smallText"">" & CType(TotalIncomeType(i), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>") '5'0
            Next i
            If ReportType = FORCOMPANY_FENMENIX Then
                If IncomeType.Rows.Count <> 0 Then
                    detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalIncome.ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If
                detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalServiceCharge.ToString(FormatObject.CurrencyFormat, c) & "</td>")  '6
            End If
            detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalGrossAmount.ToString(FormatObject.CurrencyFormat, c) & "</td>")  '10
            ' These cells show the pre-tax vatable total and the total VAT, as in the row cells.
            detail = detail.Append("<td align=""right"" class=""smallText"">" & (GrandTotalTransactionVATable - GrandTaxInc).ToString(FormatObject.CurrencyFormat, c) & "</td>") '1 7
            detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTaxInc.ToString(FormatObject.CurrencyFormat, c) & "</td>") '1 7
        Else
            ' In the "E" layout, the grand receipt total is sales after discount, plus service
            ' charge without its VAT, plus income. For example, 1000 - 50 + 100 - 7 + 20 = 1063.
            GrandReceiptTotal = GrandTotalPriceFood - GrandDiscount + GrandTotalServiceCharge - GrandTotalVAT + TotalIncomeAll
            If ReportType <> FORCOMPANY_FENMENIX Then
                detail = detail.Append("<td align=""right"" class=""smallText"">" & (GrandTotalServiceCharge - GrandTotalVAT).ToString(FormatObject.CurrencyFormat, c) & "</td>")      '6
            End If
            If haveExemptVAT = True Then
                detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTaxEx.ToString(FormatObject.CurrencyFormat, c) & "</td>")

            End If
            If IncomeType.Rows.Count <> 0 Then
                For i = 0 To IncomeType.Rows.Count - 1
                    detail = detail.Append("<td align=""right"" class=""smallText"">" & CType(TotalIncomeType(i), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>") '5'0
                Next i
            End If
            If ReportType = FORCOMPANY_FENMENIX Then
                If IncomeType.Rows.Count <> 0 Then
                    detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalIncome.ToString(FormatObject.CurrencyFormat, c) & "</td>")
                End If
                detail = detail.Append("<td align=""right"" class=""smallText"">" & (GrandTotalServiceCharge - GrandTotalVAT).ToString(FormatObject.CurrencyFormat, c) & "</td>")  '6
            End If
            ' Net, VAT and gross appear in the same order as the row cells of this layout.
            detail = detail.Append("<td align=""right"" class=""smallText"">" & (GrandTotalGrossAmount - GrandTotalVatable).ToString(FormatObject.CurrencyFormat, c) & "</td>")  '10
            detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalVatable.ToString(FormatObject.CurrencyFormat, c) & "</td>") '1 7
            detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalGrossAmount.ToString(FormatObject.CurrencyFormat, c) & "</td>")  '9
        End If
        ' The row loop variable a is reused here to walk PayTypeList, whose order matches the
        ' per-row payment cells.
        For a = 0 To PayTypeList.Rows.Count - 1

            If PayTypeList.Rows(a)("IsSale") = 1 Then
                strBGColorDisplay = "smallText"
            Else
                strBGColorDisplay = "smallText"
                ' Non-sale pay types feed grandPayNonSale for the prepaid summary cells. Every
                ' type's discount adds to grandTotalDiscountPrepaid.
                grandPayNonSale = grandPayNonSale + multiplePay(a)

            End If
            grandTotalDiscountPrepaid = grandTotalDiscountPrepaid + multiplePayDiscount(a)
            If multiplePayDiscount(a) > 0 Then
                splitText = "/" & CType(multiplePayDiscount(a), Double).ToString(FormatObject.CurrencyFormat, c)
            Else
                splitText = ""
            End If
            ' A pay type with ConvertToPayTypeID 2 is shown as pay type 2 and links to the credit
            ' card report. Its own ID is passed as OriginalPayTypeID.
            If PayTypeList.Columns.Contains("ConvertToPayTypeID") Then
                If PayTypeList.Rows(a)("ConvertToPayTypeID") = 2 Then
                    payTypeID = PayTypeList.Rows(a)("ConvertToPayTypeID")
                Else
                    payTypeID = PayTypeList.Rows(a)("PayTypeID")
                End If
            Else
                payTypeID = PayTypeList.Rows(a)("PayTypeID")
            End If

            ' The sale-mode filter is appended to the links for pay types 2, 1, 6, 7, 9 and for
            ' sale types 10 and above. The link for types 3 and 5 leaves it out.
            If filterSaleModeID = "" Then
                saleModeFilter = ""
            Else
                saleModeFilter = "&SaleModeID=" & LinkQueryValue(filterSaleModeID)
            End If

            ' payTypeID chooses the drill-down page. Sale types with an ID of 10 and above link to
            ' the voucher page. Any other type shows its total without a link.
            Select Case payTypeID
                Case 2
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """><a class=""" & strBGColorDisplay & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&" & "OriginalPayTypeID=" & PayTypeList.Rows(a)("PayTypeID") & "&CCTypeID=-1&" & _
                                    "ShopID=" & LinkQueryValue(ShopID) & "&StartDate=" & _
                               LinkQueryValue(StartDate) & "&EndDate=" & _
                               LinkQueryValue(EndDate) & saleModeFilter & _
                              "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(multiplePay(a), Double).ToString(FormatObject.CurrencyFormat, c) & splitText & "</a></td>")
                Case 3, 5 'Jan 9 ,2008		
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """><a class=""" & strBGColorDisplay & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=" & payTypeID & "&ShopID=" & LinkQueryValue(ShopID) & "&StartDate=" & _
                               LinkQueryValue(StartDate) & "&EndDate=" & _
                               LinkQueryValue(EndDate) & _
                               "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(multiplePay(a), Double).ToString(FormatObject.CurrencyFormat, c) & splitText & "</a></td>")
                Case 1, 6, 7, 9
                    detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """><a class=""" & strBGColorDisplay & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(a)("PayTypeID").ToString & "&ShopID=" & LinkQueryValue(ShopID) & "&StartDate=" & _
                               LinkQueryValue(StartDate) & "&EndDate=" & _
                               LinkQueryValue(EndDate) & saleModeFilter & _
                    "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(multiplePay(a), Double).ToString(FormatObject.CurrencyFormat, c) & splitText & "</a></td>")
                Case Else

                    If PayTypeList.Rows(a)("PayTypeID") >= 10 And PayTypeList.Rows(a)("IsSale") = 1 Then

                        detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """><a class=""" & strBGColorDisplay & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(a)("PayTypeID").ToString & "&ShopID=" & LinkQueryValue(ShopID) & "&StartDate=" & _
                                   LinkQueryValue(StartDate) & "&EndDate=" & _
                                   LinkQueryValue(EndDate) & saleModeFilter & _
                                    "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CType(multiplePay(a), Double).ToString(FormatObject.CurrencyFormat, c) & splitText & "</a></td>")

                    Else

                        detail = detail.Append("<td align=""right"" class=""" & strBGColorDisplay & """>" & CType(multiplePay(a), Double).ToString(FormatObject.CurrencyFormat, c) & splitText & "</td>")

                    End If
            End Select

        Next
        detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalPay.ToString(FormatObject.CurrencyFormat, c) & "</td>") '13
        ' This uses the same two-decimal comparison as each row, applied to grand gross and grand
        ' payments.
        If Math.Round(GrandTotalGrossAmount, 2) - Math.Round(GrandTotalPay, 2) <> 0 Then
            detail = detail.Append("<td align=""right"" class=""smallText"">" & (GrandTotalPay - GrandTotalGrossAmount).ToString(FormatObject.CurrencyFormat, c) & "</td>") '20
        Else
            detail = detail.Append("<td align=""right"" class=""smallText"">-</td>") '20
        End If
        ' These are the grand cash-out and cash-plus-cash-out totals, matching the per-row cells.
        If haveCashInOutData = True Then
            detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalCashInOut.ToString(FormatObject.CurrencyFormat, c) & "</td>")
            detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalInOut.ToString(FormatObject.CurrencyFormat, c) & "</td>")
        End If
        If haveCashInOutRefundCashData = True Then
            detail = detail.Append("<td align=""right"" class=""smallText"">" & GrandTotalRefundCash.ToString(FormatObject.CurrencyFormat, c) & "</td>")
        End If
        ' The averages divide GrandReceiptTotal by the counted bills and customers. A zero count
        ' shows "-".
        If GrandNoTransaction = 0 Then
            detail = detail.Append("<td align=""right"" class=""smallText"">-</td>")
        Else
            detail = detail.Append("<td align=""right"" class=""smallText"">" & CType(GrandReceiptTotal / GrandNoTransaction, Double).ToString(FormatObject.CurrencyFormat, c) & "</td>")  '21
        End If
        If NotshowCustomer = True Then
            If GrandNoCustomers = 0 Then
                detail = detail.Append("<td align=""right"" class=""smallText"">-</td>")  '21
            Else
                detail = detail.Append("<td align=""right"" class=""smallText"">" & CType(GrandReceiptTotal / GrandNoCustomers, Double).ToString(FormatObject.CurrencyFormat, c) & "</td>") '21
            End If
        End If
        ' Only totals above zero are shown, and the first type (index 0) links to the package
        ' summary page. Each shown total adds to TotalNotInRevenueAll for the net cell.
        If ChkNotInRevenue = True Then
            For b = 0 To tableNotInRevenue.Rows.Count - 1
                If TotalNotInRevenue(b) > 0 Then
                    If b = 0 Then
                        detail = detail.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & LinkQueryValue(ShopID) & "&StartDate=" & _
                                  LinkQueryValue(StartDate) & "&EndDate=" & _
                                  LinkQueryValue(EndDate) & _
                                  "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">(" & CType(TotalNotInRevenue(b), Double).ToString(FormatObject.CurrencyFormat, c) & ")</a></td>") '22
                    Else
                        detail = detail.Append("<td align=""right"" class=""smallText"">(" & CType(TotalNotInRevenue(b), Double).ToString(FormatObject.CurrencyFormat, c) & ")</td>") '22
                    End If
                    TotalNotInRevenueAll = TotalNotInRevenueAll + TotalNotInRevenue(b)
                Else

                    detail = detail.Append("<td align=""right"" class=""smallText"">-</td>") '22

                End If
            Next

            ' A positive used-package total links to the service package report for the same shop
            ' list and period.
            If GrandTotalUsePackage > 0 Then
                detail = detail.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & LinkQueryValue(ShopID) & "&StartDate=" & _
                                  LinkQueryValue(StartDate) & "&EndDate=" & _
                                  LinkQueryValue(EndDate) & _
                                  "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & GrandTotalUsePackage.ToString(FormatObject.CurrencyFormat, c) & "</a></td>") '22
            Else
                detail = detail.Append("<td align=""right"" class=""smallText"">-</td>") '22
            End If

        End If

        ' Grand net is payments minus prepaid discounts minus the shown not-in-revenue totals plus
        ' used package, the same formula as each row.
        If HavePrepaidDiscount = True Then
            detail = detail.Append("<td align=""right"" class=""smallText"">" & CType((GrandTotalPay - grandTotalDiscountPrepaid - TotalNotInRevenueAll + GrandTotalUsePackage), Double).ToString(FormatObject.CurrencyFormat, c) & "</td>") '24
        End If

        ' These cells show the grand non-sale payments and the remaining sale payments.
        If PrepaidSummary = True Then
            If grandPayNonSale > 0 Then
                detail = detail.Append("<td align=""right"" class=""smallText"">" & grandPayNonSale.ToString(FormatObject.CurrencyFormat, c) & "</td>")    ' H  25
            Else
                detail = detail.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")    ' H  25
            End If
            detail = detail.Append("<td align=""right"" class=""smallText"">" & (GrandTotalPay - grandPayNonSale).ToString(FormatObject.CurrencyFormat, c) & "</td>")    ' H  25
        End If

        detail = detail.Append("</tr>")

        detail = detail.Append("</table>")

        ' The discount goes to the summary in slot 0. The summary is built only when there is at
        ' least one data row, using the grand totals computed above.
        SumPriceFood(0) = GrandDiscount
        If dtTable.Rows.Count > 0 Then
            sqlStr = SaleReportSummaryNew(receiptSaleNonSaleType, filterSaleModeID, PromotionData, GrandReceiptTotal, GrandTotalPriceFood, showTotalPrice, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, GrandTaxInc, GrandTotalGrossAmount, grandCashInSale, PaymentResult, PayByCreditMoney, dsAdditionalData, SumPriceFood, True, False, LangID, LangPath, objCnn)
            detail = detail.Append(sqlStr)
        End If
        ' The assembled HTML is returned. The caller also receives the filled GraphData and the
        ' lengthened additionalColumnName through ByRef.
        SaleReportByDate = detail.ToString

    End Function

    ''' <summary>
    ''' Prepares a value for a query string inside a javascript: href. Example: "a b'" becomes
    ''' "a%20b%27" after escaping, then "a%2520b%2527" after every "%" becomes "%25". One decoding
    ''' of the javascript: URL then leaves "a%20b%27" for window.open. Replacing "%" last also
    ''' covers the "%27" just added. Nothing gives "".
    ''' </summary>
    Private Shared Function LinkQueryValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        ' percent-encoded for the query string, then once more for the JavaScript: URL
        Return System.Uri.EscapeDataString(value).Replace("'", "%27").Replace("%", "%25")
    End Function

End Class
