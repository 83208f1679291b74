Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports POSMySQL
Imports pRoMiSeUtil
Imports pRoMiSeProgramProperty
Imports Newtonsoft.Json.JsonConvert
Imports BackOfficeClass
Imports PreGenDataSQL

Partial Public Class ReportV6

    ''' <summary>
    ''' Builds the HTML table rows of a sales report in which each bill's sales are split into
    ''' product group columns, optionally also by sale mode, and returns them as one string with no
    ''' enclosing table tag. It walks dtTable once, writing one row per TransactionKey while adding
    ''' to grand totals. In ViewOption 1 for a single shop it also adds to session subtotals and
    ''' writes a subtotal block through GenSubSaleReportByGroup each time SessionKey changes. It
    ''' then writes one grand-total row. Column order in that row must match the per-bill rows, so
    ''' every branch that adds a cell to a bill row has a matching branch in the total row.
    ''' </summary>
    Function GenSaleReportByGroup(ByVal ColSpan As Integer, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As String, _
                    ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ColumnData As DataTable, ByVal dtTable As DataTable, _
                    ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal CCTypeList As DataTable, ByVal CCTypeData As DataTable, _
                    ByVal VoidData As DataTable, ByVal IncomeType As DataTable, ByVal IncomeData As DataTable, _
                    ByVal ReportDate As String, ByVal LangID As Integer, ByVal LangPath As String, ByVal SMData As DataTable, _
                    ByVal ReportOption As Integer, _
                    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim DocTypeHeader As String
        Dim IsAllShop As Boolean
        Dim objDS As DataTable
        Dim CultInfo As System.Globalization.CultureInfo
        Dim FromDate As String
        Dim ToDate As String
        Dim ProductSM As Integer
        Dim ShopCode As String
        Dim DealerVATType As String
        Dim tmpSessionKey As String
        Dim tmpKey As String
        Dim SalePrice As Double
        Dim strOperation As String
        Dim SaleType As String
        ' Keyword data is built from the shared FormatObject for the chosen language. It is used
        ' only by GenSubSaleReportByGroup when that method writes session subtotals.
        Dim KeywordData As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Culture used with the FormatObject patterns for every amount, quantity and time shown to
        ' the user. The invariant culture below is kept for values that must not depend on
        ' language, such as year digits and the month label.
        CultInfo = New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim CreditCardRows As DataRow()
        Dim Firstline As Boolean
        Dim IsFound As Boolean
        Dim foundrows() As DataRow
        Dim IncomeRows As DataRow()
        Dim VoidRows As DataRow()
        Dim FReciptText As String
        Dim ObjConfigCat As BackOfficeClass.Configuration.CCategory
        Dim objPref As BackOfficeClass.Configuration.CPreferences
        ' Grand totals for the whole report. Each of them is added to only for transactions whose
        ' TransactionStatusID is 2, and each is written once into the final total row.
        Dim SumPaytotal As Double = 0
        Dim SumTransWithVAT As Double = 0
        Dim SumTrans As Double = 0
        Dim SumDiscount As Double = 0
        Dim SumTotalBill As Integer = 0
        Dim SumTotalCustomer As Integer = 0
        ' Receives SumTransWithVAT after the loop and is compared with SumPaytotal to show the
        ' report-wide difference between sales and payments.
        Dim SumTransCheck As Double
        Dim SumTotalDiscountNoService As Double = 0
        Dim SumPPDiscountTotal As Double = 0
        Dim SumOtherSales As Double
        Dim SumBefVATNoService As Double = 0
        Dim SumService As Double = 0
        Dim SumServiceVat As Double = 0
        Dim SumVAT As Double = 0
        Dim SumVATable As Double = 0
        Dim SumNoVoid As Double = 0
        Dim SumVoidAmount As Double = 0
        Dim HasService As Boolean = False
        ' Set when any pay type has a prepaid discount percent above zero. When set, both bill
        ' rows and the total row get an extra column for paid amount minus prepaid discount.
        Dim HasDiscount As Boolean = False
        Dim ReceiptHeader As String
        Dim i, j, k, l As Integer
        ' Income total for the current bill across all income types. It is reset for each
        ' transaction, and it includes income VAT only when DealerVATType is "V".
        Dim SumSubIncVAT As Double
        Dim InvariantCult As System.Globalization.CultureInfo
        Dim LangData As DataTable
        Dim LangCol As String
        Dim SumSubInc As Double
        ' Net amount of the current bill as worked out from its sales, service, discount and
        ' income. It is compared with PaytotalPerBill to fill the difference column.
        Dim BillNetTotal As Double
        Dim CCIndex As Integer
        Dim strSQL As StringBuilder = New StringBuilder
        Dim PPDiscount As String
        Dim dtMainPos As DataTable
        Dim dtReceiptFormat As DataTable
        Dim ReceiptNumber As String
        Dim shopIDListText As String
        Dim dtLvl As DataTable
        Dim SessionText As String
        ' Session subtotals, reset at each new SessionKey and passed to GenSubSaleReportByGroup.
        ' They are filled only in ViewOption 1 for a single shop.
        Dim SumSubCashAmount As Double
        Dim SumSubBefVATNoService As Double
        Dim SumSubTotalBill As Double
        Dim SumSubTotalCustomer As Double
        Dim SumSubTotalDiscount As Double
        Dim SumSubService As Double
        Dim SumSubServiceVat As Double
        Dim SumSubVAT As Double
        Dim SumSubVATable As Double
        Dim SumSubTrans As Double
        Dim SumSubBefVAT As Double
        ' Per-bill payment figures, reset before the payment columns of each transaction.
        Dim PaytotalPerBill As Double = 0
        Dim PPDiscountPerBill As Double = 0
        Dim OtherSales As Double = 0
        Dim TransactionClass As String
        Dim SumTotalDiscount As Double = 0
        Dim SumBefVAT As Double = 0
        Dim dtComList As DataTable
        Dim TempDate As Date

        ' The arrays are sized from the row counts of their lists, so index k matches row k of
        ' PayTypeList or CCTypeList. An empty list gives a zero-length array.
        Dim sum_paytotal(PayTypeList.Rows.Count - 1) As Double
        Dim SumCC(CCTypeList.Rows.Count - 1) As Double
        Dim SumPPDiscount(PayTypeList.Rows.Count - 1) As Double

        InvariantCult = System.Globalization.CultureInfo.InvariantCulture

        ' Zeroes the payment accumulators and sets HasDiscount as soon as one pay type has a
        ' positive PrepaidDiscountPercent.
        For k = 0 To PayTypeList.Rows.Count - 1
            sum_paytotal(k) = 0
            SumPPDiscount(k) = 0
            If PayTypeList.Rows(k)("IsSale") = 0 Then
            End If
            If PayTypeList.Rows(k)("PrepaidDiscountPercent") > 0 Then
                HasDiscount = True
            End If
        Next

        For k = 0 To CCTypeList.Rows.Count - 1
            SumCC(k) = 0
        Next

        ' First index is the row in SMData (sale mode) and second is the row in ColumnData
        ' (product group). ReportOption 1 adds only into row 0, and its total row reads only row
        ' 0.
        Dim SumGroupPaytotal(SMData.Rows.Count - 1, ColumnData.Rows.Count - 1) As Double

        For i = 0 To SMData.Rows.Count - 1
            For k = 0 To ColumnData.Rows.Count - 1
                SumGroupPaytotal(i, k) = 0
            Next
        Next

        ' Same shape as SumGroupPaytotal but covers one session only. It is cleared at every
        ' session change.
        Dim SumSubPaytotal(SMData.Rows.Count - 1, ColumnData.Rows.Count - 1) As Double
        ' Per-session payment, card, prepaid discount and income totals, indexed like their list
        ' tables.
        Dim SumPaytotalPerTran(PayTypeList.Rows.Count - 1) As Double
        Dim SumPaytotalPerCC(CCTypeList.Rows.Count - 1) As Double
        Dim SumPPDiscountPerTran(PayTypeList.Rows.Count - 1) As Double
        Dim SumIncome(IncomeType.Rows.Count - 1) As Double
        Dim SumIncomePerTran(IncomeType.Rows.Count - 1) As Double

        FReciptText = ""
        ObjConfigCat = New BackOfficeClass.Configuration.CCategory
        objPref = New BackOfficeClass.Configuration.CPreferences

        ' Label table. Rows 29 to 33 of the LangCol column supply the words used in session
        ' headers, the non-counted bill marker and the total row caption.
        LangData = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(7, 2, -1, LangPath)
        ' Column name made from the language id, for example LangID 2 gives "lang2".
        LangCol = "lang" & LangID.ToString

        '*************** Check dealer VAT Type
        Dim ShopIDList As New List(Of String)
        Dim ShopIDValue As Long
        ' Each comma-separated part of ShopID is trimmed and parsed as a Long. Parts that do not
        ' parse are dropped, so only whole numbers reach the IN list below.
        For Each ShopIDPart As String In ShopID.ToString.Split(","c)
            If Long.TryParse(ShopIDPart.Trim, ShopIDValue) Then
                ShopIDList.Add(ShopIDValue.ToString)
            End If
        Next
        ' Reads the ProductLevel rows of the requested shops. In single-shop mode the first row
        ' decides DealerVATType.
        dtLvl = objDB.List("select * from ProductLevel where ProductLevelID IN (" & String.Join(",", ShopIDList) & ")", objCnn)

        ' "V" is the default VAT layout. The code switches to "E" below, and that changes how
        ' service, income and VATable amounts are summed and shown.
        DealerVATType = "V"

        ' Commas are added at both ends so ",0," matches a zero id in any position: "3,0,7"
        ' becomes ",3,0,7," and matches, while "10" becomes ",10," and does not.
        shopIDListText = "," & ShopID & ","
        IsAllShop = False
        If shopIDListText.IndexOf(",0,") <> -1 Then
            IsAllShop = True
        End If

        ' When all shops are selected, one undeleted ProductLevel with DisplayReceiptVATableType 2
        ' is enough to switch the whole report to the "E" layout.
        If IsAllShop Then
            dtComList = objDB.List("select count(*) As TotalRecord from ProductLevel where DisplayReceiptVATableType=2 AND Deleted=0", objCnn)
            If dtComList.Rows(0)("TotalRecord") > 0 Then
                DealerVATType = "E"
            End If
        Else

            ' In single-shop mode only the first returned level row is checked.
            If dtLvl.Rows(0)("DisplayReceiptVATableType") = 2 Then
                DealerVATType = "E"
            End If
        End If
        '*****************************************

        dtMainPos = objPref.PropertyInfo(1, objCnn)

        ' Header text taken from the document type row. It is used for shop receipts when
        ' FrontSystemType is not 1.
        dtReceiptFormat = ObjConfigCat.GetDocType(1, 0, 8, 1, objCnn)

        If dtReceiptFormat.Rows.Count > 0 Then
            If Not IsDBNull(dtReceiptFormat.Rows(0)("DocumentTypeHeader")) Then
                DocTypeHeader = dtReceiptFormat.Rows(0)("DocumentTypeHeader")
            End If
        End If


        ' ProductSM keeps the property value only when it is above 5. Otherwise it stays 0, and
        ' the receipt code below then uses the row's own DocumentTypeHeader instead of a
        ' running-number header.
        objDS = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
        If objDS.Rows.Count > 0 Then
            If objDS.Rows(0)("PropertyValue") > 5 Then
                ProductSM = objDS.Rows(0)("PropertyValue")
            End If
        End If


        ' tmpKey holds the TransactionKey of the previous row. dtTable has one row per product
        ' group (and sale mode) of a bill, so its rows must be grouped by transaction. A
        ' transaction whose rows are split apart would be written once for each run of its rows.
        tmpKey = ""
        BillNetTotal = 0
        SumSubBefVAT = 0

        ' One pass over all detail rows. Output is written only on the first row of each
        ' transaction, and that row pulls in the transaction's other rows with Select.
        For i = 0 To dtTable.Rows.Count - 1

            ' In per-bill view for a single shop, a change of SessionKey starts a new session. The
            ' code writes a header row naming the opening staff and the closing details, then
            ' clears every session subtotal.
            If ViewOption = 1 And IsAllShop = False AndAlso dtTable.Rows(i)("SessionKey") <> tmpSessionKey Then

                SessionText = ""
                If Not IsDBNull(dtTable.Rows(i)("CloseStaff")) Then
                    ' Closing staff name, or a dash if the session has no closing staff recorded.
                    SessionText += " (" + LangData.Rows(29)(LangCol) + " " + dtTable.Rows(i)("CloseStaff") + ")"
                Else
                    SessionText += " (" + LangData.Rows(29)(LangCol) + " -)"
                End If

                If Not IsDBNull(dtTable.Rows(i)("RegistrationNumber")) Then
                    SessionText += " " + LangData.Rows(30)(LangCol) + " " + dtTable.Rows(i)("RegistrationNumber")
                End If

                ' With a close time the header shows open and close times. With only an open time
                ' it shows an open-ended range. Otherwise it shows a dash.
                If Not IsDBNull(dtTable.Rows(i)("CloseSessionDateTime")) Then
                    SessionText += " " + LangData.Rows(31)(LangCol) + " " + CDate(dtTable.Rows(i)("OpenSessionDateTime")).ToString(FormatObject.TimeFormat, CultInfo) + " - " + CDate(dtTable.Rows(i)("CloseSessionDateTime")).ToString(FormatObject.TimeFormat, CultInfo)
                ElseIf IsDate(dtTable.Rows(i)("OpenSessionDateTime")) Then
                    SessionText += " " + LangData.Rows(31)(LangCol) + " " + CDate(dtTable.Rows(i)("OpenSessionDateTime")).ToString(FormatObject.TimeFormat, CultInfo) + " - " + " "
                Else
                    SessionText += " " + LangData.Rows(31)(LangCol) + " -"
                End If
                strSQL.Append("<tr bgColor=""white"">")
                strSQL.Append("<td colspan=""" + ColSpan.ToString + """ align=""left"" class=""smallText"">" + dtTable.Rows(i)("OpenStaff") + SessionText + "</td>")

                ' Clears the session group totals so the next GenSubSaleReportByGroup call covers
                ' only this session's bills.
                For j = 0 To SMData.Rows.Count - 1
                    For k = 0 To ColumnData.Rows.Count - 1
                        SumSubPaytotal(j, k) = 0
                    Next
                Next


                For k = 0 To PayTypeList.Rows.Count - 1
                    SumPaytotalPerTran(k) = 0
                    SumPPDiscountPerTran(k) = 0
                Next

                For k = 0 To CCTypeList.Rows.Count - 1
                    SumPaytotalPerCC(k) = 0
                Next

                For k = 0 To IncomeType.Rows.Count - 1
                    SumIncomePerTran(k) = 0
                Next

                SumSubCashAmount = 0
                SumSubService = 0
                SumSubServiceVat = 0
                SumSubVAT = 0
                SumSubVATable = 0
                SumSubTotalCustomer = 0
                SumSubBefVATNoService = 0
                SumSubTotalDiscount = 0
                SumSubTrans = 0
                SumSubTotalBill = 0

            End If

            ' First row of a new transaction. Everything down to the closing tr writes one bill
            ' row and adds to the totals.
            If dtTable.Rows(i)("TransactionKey") <> tmpKey Then

                ' In all-shop mode the first column is the shop code and every link covers the
                ' whole report range.
                If IsAllShop Then
                    ShopCode = dtTable.Rows(i)("ShopCode")
                    FromDate = StartDate
                    ToDate = EndDate
                Else

                    'Get Receipt and Shop Detail
                    If ViewOption = 1 Then

                        ReceiptHeader = ""

                        ' The receipt prefix depends on the document type. For shop receipts it
                        ' also depends on the front system type and on the ProductSM setting.
                        If dtTable.Rows(i)("DocType") = 37 Then
                            'Dealer Receipt
                            If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                                ReceiptHeader = dtTable.Rows(i)("DocumentTypeHeader")
                            End If
                        Else
                            'Shop Receipt
                            If dtMainPos.Rows(0)("FrontSystemType") = 1 Then
                                If ProductSM > 5 Then
                                    ReceiptHeader = "Running," & ProductSM.ToString
                                Else
                                    If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                                        ReceiptHeader = dtTable.Rows(i)("DocumentTypeHeader")
                                    End If
                                End If
                            Else
                                ReceiptHeader = DocTypeHeader
                            End If
                        End If

                        ' If any of the three receipt number parts is null, the number is shown as
                        ' "-" and no detail link is made.
                        If (IsDBNull(dtTable.Rows(i)("ReceiptID")) Or IsDBNull(dtTable.Rows(i)("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i)("ReceiptYear"))) Then
                            ReceiptNumber = "-"
                        Else

                            ReceiptNumber = FormatDocNumber.GetReceiptHeader(ReceiptHeader, dtTable.Rows(i)("ReceiptYear"), dtTable.Rows(i)("ReceiptMonth"), dtTable.Rows(i)("ReceiptID"))


                        End If


                        ' A second document number, built from the F-prefixed fields, is added
                        ' under the receipt number after a line break when that row has a
                        ' DocTypeHeader.
                        If Not IsDBNull(dtTable.Rows(i)("DocTypeHeader")) Then
                            FReciptText = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(i)("DocTypeHeader"), dtTable.Rows(i)("FReceiptYear"), dtTable.Rows(i)("FReceiptMonth"), dtTable.Rows(i)("FReceiptID"))
                        Else
                            FReciptText = ""
                        End If

                        ' Only a real receipt number becomes a link that opens the bill detail
                        ' popup for this computer, shop and transaction.
                        If ReceiptNumber <> "-" Then
                            ShopCode = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i)("ComputerID").ToString & _
                                       "&ShopID=" & dtTable.Rows(i)("ShopID").ToString & _
                                       "&TransactionID=" & dtTable.Rows(i)("TransactionID").ToString & _
                                       "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & ReceiptNumber & "</a>" & FReciptText
                        Else
                            ShopCode = ReceiptNumber
                        End If

                    ElseIf ViewOption = 3 Then
                        ' Monthly view: the range runs from day 1 of the sale month to day 1 of
                        ' the next month. AddMonths rolls the year over, so month 12 ends at month
                        ' 1 of the following year.
                        TempDate = New Date(CInt(dtTable.Rows(i)("SaleYear")), CInt(dtTable.Rows(i)("SaleMonth")), 1)
                        FromDate = DateTimeUtil.FormatDate(1, Month(TempDate), Year(TempDate))
                        ToDate = DateTimeUtil.FormatDate(1, Month(TempDate.AddMonths(1)), Year(TempDate.AddMonths(1)))
                        ShopCode = TempDate.ToString("MM/yyyy", InvariantCult)
                    Else
                        ' Daily view: the range runs from the sale date to the next day. DateAdd
                        ' handles month and year ends.
                        FromDate = DateTimeUtil.FormatDate(Day(dtTable.Rows(i)("SaleDate")), Month(dtTable.Rows(i)("SaleDate")), CDate(dtTable.Rows(i)("SaleDate")).ToString("yyyy", InvariantCult))
                        TempDate = New Date(CInt(CDate(dtTable.Rows(i)("SaleDate")).ToString("yyyy", InvariantCult)), Month(dtTable.Rows(i)("SaleDate")), Day(dtTable.Rows(i)("SaleDate")), 0, 0, 0)
                        TempDate = DateAdd("d", 1, TempDate)
                        ToDate = DateTimeUtil.FormatDate(Day(TempDate), Month(TempDate), TempDate.ToString("yyyy", InvariantCult))
                        ' The date cell links back to this report in per-bill view (ViewOption 1)
                        ' for that one day, so the user can drill down from a day to its bills.
                        ShopCode = "<a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'report_sale_bygroup.aspx?ViewOption=1&from=drilldown" & _
                                   "&ShopID=" & ScriptUrlValue(ShopID) & _
                                   "&ReportOption=" & ReportOption.ToString & _
                                   "&ReportDate=" & ScriptUrlValue(DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(i)("SaleDate")), "DateOnly", LangID, objCnn)) & _
                                   "&StartDate=" & ScriptUrlValue(FromDate) & _
                                   "&EndDate=" & ScriptUrlValue(ToDate) & _
                                   "', '', 'width=1000,height=800,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                   DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(i)("SaleDate")), "DateOnly", LangID, objCnn) & "</a>"
                    End If

                End If


                ' Only TransactionStatusID 2 feeds the bill count, customer, VAT, VATable and
                ' service totals. Any other status is shown in red with a label after the code and
                ' is left out of those totals.
                If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                    TransactionClass = "smallText"

                    SumServiceVat = SumServiceVat + dtTable.Rows(i)("ServiceChargeVAT")
                    SumDiscount = SumDiscount + (SumBefVAT - dtTable.Rows(i)("TransactionVAT"))
                    SumVAT = SumVAT + dtTable.Rows(i)("TransactionVAT")
                    SumTotalCustomer = SumTotalCustomer + dtTable.Rows(i)("TotalCustomer")

                    SumSubServiceVat = SumSubServiceVat + dtTable.Rows(i)("ServiceChargeVAT")
                    SumSubVAT = SumSubVAT + dtTable.Rows(i)("TransactionVAT")
                    SumSubTotalCustomer = SumSubTotalCustomer + dtTable.Rows(i)("TotalCustomer")
                    SumSubTotalBill = SumSubTotalBill + dtTable.Rows(i)("TotalBill")
                    SumTotalBill = SumTotalBill + dtTable.Rows(i)("TotalBill")
                    ' In the "V" layout, service totals include service charge VAT. In the "E"
                    ' layout, VAT is taken off the VATable amount and service is summed without
                    ' its VAT.
                    If DealerVATType = "V" Then
                        SumVATable = SumVATable + dtTable.Rows(i)("TransactionVATable")

                        SumSubVATable = SumSubVATable + dtTable.Rows(i)("TransactionVATable")
                        SumSubService = SumSubService + (dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT"))
                        SumService = SumService + (dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT"))
                    Else
                        SumVATable = SumVATable + (dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT"))

                        SumSubVATable = SumSubVATable + (dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT"))
                        SumSubService = SumSubService + dtTable.Rows(i)("ServiceCharge")
                        SumService = SumService + dtTable.Rows(i)("ServiceCharge")
                    End If
                Else
                    TransactionClass = "smallRedText"
                    ShopCode += " " + LangData.Rows(32)(LangCol)
                End If

                ' Opens the bill row. Its first cell is the receipt, date, month or shop code
                ' chosen above.
                strSQL.Append("<tr bgColor=""white"">")
                strSQL.Append("<td align=""left"" class=""" & TransactionClass & """>" & ShopCode & "</td>")


                ' The shop name column exists only in all-shop mode. It links to this report for
                ' that single shop with the same view option and range.
                If IsAllShop Then
                    strSQL.Append(("<td align=""left"" class=""" & TransactionClass & """><a class=""" & TransactionClass & _
                                   """ href=""JavaScript: newWindow = window.open( 'report_sale_bygroup.aspx?ViewOption=" & ViewOption.ToString & _
                                   "&from=drilldown&ShopID=" & dtTable.Rows(i)("ShopID").ToString & _
                                   "&ReportOption=" & ReportOption.ToString & _
                                   "&ReportDate=" & ScriptUrlValue(ReportDate) & _
                                   "&StartDate=" & ScriptUrlValue(FromDate) & _
                                   "&EndDate=" & ScriptUrlValue(ToDate) & _
                                   "', '', 'width=1000,height=800,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">") + _
                                   dtTable.Rows(i)("ShopName") + "</a></td>")
                End If

                ' Bill and customer counts come straight from the transaction's first row.
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("TotalBill")).ToString(FormatObject.QtyFormat, CultInfo) & "</td>")
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("TotalCustomer")).ToString(FormatObject.QtyFormat, CultInfo) & "</td>")

                ' Per-bill sales and discount sums, rebuilt from all rows of this transaction.
                SumBefVAT = 0
                SumTotalDiscount = 0
                ' Collects every detail row sharing this TransactionKey, one per product group and
                ' sale mode.
                SaleType = "TransactionKey = '" + dtTable.Rows(i)("TransactionKey") + "'"
                foundrows = dtTable.Select(SaleType)

                ' ReportOption 1 writes one cell per product group with sale modes merged. j stays
                ' 0, so group totals go into row 0 of both total arrays.
                If ReportOption = 1 Then
                    j = 0
                    For k = 0 To ColumnData.Rows.Count - 1
                        Firstline = False
                        ' Each matching row adds its own cell. A group must appear at most once
                        ' per bill for the cells to stay under their column headers.
                        For l = 0 To foundrows.GetUpperBound(0)
                            If ColumnData.Rows(k)("ProductGroupCode") = foundrows(l)("ProductGroupCode") Then
                                If DealerVATType = "V" Then
                                    SalePrice = foundrows(l)("RetailPrice")
                                Else
                                    SalePrice = foundrows(l)("RetailPrice")
                                End If

                                SumBefVAT += SalePrice
                                SumTotalDiscount = SumTotalDiscount + foundrows(l)("TotalDiscount")

                                ' Only status 2 rows add to the report and session group totals,
                                ' but every row adds to this bill's own sums.
                                If foundrows(l)("TransactionStatusID") = 2 Then
                                    TransactionClass = "smallText"
                                    SumGroupPaytotal(j, k) = SumGroupPaytotal(j, k) + SalePrice
                                    SumSubPaytotal(j, k) = SumSubPaytotal(j, k) + SalePrice
                                Else
                                    TransactionClass = "smallRedText"
                                End If

                                ' The dash test uses the running SumBefVAT of the bill, not this
                                ' cell's price. A zero-priced group still prints a number if an
                                ' earlier group in the same bill had a nonzero price.
                                If SumBefVAT <> 0 Then
                                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & SalePrice.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                                Else
                                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>-</td>")
                                End If

                                Firstline = True
                            End If
                        Next
                        ' A group with no row in this bill gets a dash so the columns stay
                        ' aligned.
                        If Firstline = False Then
                            strSQL.Append("<td align=""right"" class=""smallText"">-</td>")
                        End If
                    Next
                Else
                    ' ReportOptions 2 and 3 loop over sale modes as well. Each sale mode's product
                    ' group block is followed by a sale-mode subtotal cell when there is more than
                    ' one sale mode.
                    For j = 0 To SMData.Rows.Count - 1
                        SumSubBefVAT = 0
                        For k = 0 To ColumnData.Rows.Count - 1
                            Firstline = False
                            For l = 0 To foundrows.GetUpperBound(0)
                                ' A row counts only when both its product group code and its
                                ' SaleMode match the current column and sale-mode row.
                                If ColumnData.Rows(k)("ProductGroupCode") = foundrows(l)("ProductGroupCode") And SMData.Rows(j)("SaleModeID") = foundrows(l)("SaleMode") Then

                                    If DealerVATType = "V" Then
                                        SalePrice = foundrows(l)("RetailPrice")
                                    Else
                                        SalePrice = foundrows(l)("RetailPrice")
                                    End If

                                    SumBefVAT += SalePrice
                                    SumTotalDiscount = SumTotalDiscount + foundrows(l)("TotalDiscount")
                                    SumSubBefVAT += SalePrice

                                    If foundrows(l)("TransactionStatusID") = 2 Then
                                        TransactionClass = "smallText"
                                        SumGroupPaytotal(j, k) = SumGroupPaytotal(j, k) + SalePrice
                                        SumSubPaytotal(j, k) = SumSubPaytotal(j, k) + SalePrice
                                    Else
                                        TransactionClass = "smallRedText"
                                    End If

                                    ' Option 2 shows group cells for every sale mode. Option 3
                                    ' shows them only for SaleModeID 1 and still adds the other
                                    ' sale modes into the sums and subtotal cells.
                                    If ReportOption = 2 Or (ReportOption = 3 And SMData.Rows(j)("SaleModeID") = 1) Then
                                        If SumBefVAT <> 0 Then
                                            strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & SalePrice.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                                        Else
                                            strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>-</td>")
                                        End If

                                    End If
                                    Firstline = True
                                End If
                            Next
                            ' The filler dash follows the same option rule as the value cells, so
                            ' hidden sale modes add no cells at all.
                            If Firstline = False And (ReportOption = 2 Or (ReportOption = 3 And SMData.Rows(j)("SaleModeID") = 1)) Then
                                strSQL.Append("<td align=""right"" class=""smallText"">-</td>")
                            End If
                        Next

                        ' SumSubBefVAT was reset at the start of this sale mode, so this cell is
                        ' the bill's total for one sale mode only.
                        If SMData.Rows.Count > 1 Then
                            strSQL.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & TransactionClass & """>" & SumSubBefVAT.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                        End If

                    Next
                End If

                ' "V" layout: service cells and net totals include service charge VAT, and income
                ' includes income VAT. The bill net is sales + service + service VAT − discount +
                ' income. For example 100 + 10 + 0.7 − 5 + 2 = 107.7.
                If DealerVATType = "V" Then

                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & SumBefVAT.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & SumTotalDiscount.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & (SumBefVAT - SumTotalDiscount).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")


                    SumSubIncVAT = 0
                    ' One cell per income type. Only the first matching IncomeData row for this
                    ' bill and type is used, and a missing row shows 0.
                    For k = 0 To IncomeType.Rows.Count - 1
                        SumSubInc = 0
                        strOperation = "TransactionKey = '" + dtTable.Rows(i)("TransactionKey") + "'" + " AND IncomeTypeID=" + IncomeType.Rows(k)("IncomeTypeID").ToString
                        IncomeRows = IncomeData.Select(strOperation)

                        If IncomeRows.GetUpperBound(0) >= 0 Then
                            SumSubIncVAT = SumSubIncVAT + (IncomeRows(0)("Income") + IncomeRows(0)("IncomeVAT"))
                            SumSubInc = IncomeRows(0)("Income") + IncomeRows(0)("IncomeVAT")
                        End If
                        strSQL.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & TransactionClass & """>" & SumSubInc.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                        ' The income is added to both the report total and the session total,
                        ' whatever the bill's status.
                        SumIncome(k) = SumIncome(k) + SumSubInc
                        SumIncomePerTran(k) = SumIncomePerTran(k) + SumSubInc
                    Next

                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    ' The VATable cell shows TransactionVATable minus TransactionVAT, which is the
                    ' amount before VAT.
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    ' Average per customer shows "-" when the bill has no customers.
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & If(dtTable.Rows(i)("TotalCustomer") <> 0, CDbl((SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT) / dtTable.Rows(i)("TotalCustomer")).ToString(FormatObject.CurrencyFormat, CultInfo), "-") & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl((SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT) / dtTable.Rows(i)("TotalBill")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")


                    ' Only status 2 bills add to the net, discount and transaction totals. Grand
                    ' and session totals get the same figures here.
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        SumBefVATNoService += SumBefVAT - SumTotalDiscount
                        SumTotalDiscountNoService += SumTotalDiscount
                        SumTrans = SumTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT)
                        SumSubBefVATNoService += SumBefVAT - SumTotalDiscount
                        SumSubTotalDiscount += SumTotalDiscount
                        SumSubTrans = SumSubTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT)
                        SumTransWithVAT = SumTransWithVAT + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT)
                    End If
                    ' Kept for the sales-versus-payment difference cell written after the payment
                    ' columns.
                    BillNetTotal = SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT
                Else
                    ' "E" layout: service is shown without its VAT and income without income VAT.
                    ' One more cell shows the net with TransactionVAT added.
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & SumBefVAT.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & SumTotalDiscount.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & (SumBefVAT - SumTotalDiscount).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("ServiceCharge")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")

                    SumSubIncVAT = 0
                    For k = 0 To IncomeType.Rows.Count - 1
                        SumSubInc = 0
                        strOperation = "TransactionKey = '" + dtTable.Rows(i)("TransactionKey") + "'" + " AND IncomeTypeID=" + IncomeType.Rows(k)("IncomeTypeID").ToString
                        IncomeRows = IncomeData.Select(strOperation)

                        If IncomeRows.GetUpperBound(0) >= 0 Then
                            SumSubIncVAT = SumSubIncVAT + IncomeRows(0)("Income")
                            SumSubInc = IncomeRows(0)("Income")
                        End If
                        strSQL.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & TransactionClass & """>" & SumSubInc.ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                        SumIncome(k) = SumIncome(k) + SumSubInc
                        SumIncomePerTran(k) = SumIncomePerTran(k) + SumSubInc
                    Next

                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + SumSubIncVAT).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(dtTable.Rows(i)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    ' Net plus TransactionVAT. This is the with-VAT total that the payment columns
                    ' are checked against in this layout.
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + dtTable.Rows(i)("TransactionVAT") + SumSubIncVAT).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    ' The averages here use NumericFormat rather than CurrencyFormat, and they
                    ' exclude VAT.
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & If(dtTable.Rows(i)("TotalCustomer") <> 0, CDbl((SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + SumSubIncVAT) / dtTable.Rows(i)("TotalCustomer")).ToString(FormatObject.NumericFormat, CultInfo), "-") & "</td>")
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl((SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + SumSubIncVAT) / dtTable.Rows(i)("TotalBill")).ToString(FormatObject.NumericFormat, CultInfo) & "</td>")

                    ' Includes TransactionVAT, so the difference cell compares payments with the
                    ' with-VAT amount.
                    BillNetTotal = SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + dtTable.Rows(i)("TransactionVAT") + SumSubIncVAT

                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        SumBefVATNoService += SumBefVAT - SumTotalDiscount
                        SumTotalDiscountNoService += SumTotalDiscount
                        SumSubBefVATNoService += SumBefVAT - SumTotalDiscount
                        SumSubTotalDiscount += SumTotalDiscount

                        ' In all-shop mode each bill uses its own shop's ShopVATType. Type 2 is
                        ' summed without service VAT and with TransactionVAT added to the with-VAT
                        ' total. Other shops are summed like the "V" layout.
                        If IsAllShop Then
                            If dtTable.Rows(i)("ShopVATType") = 2 Then
                                SumTrans = SumTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + SumSubIncVAT)
                                SumSubTrans = SumSubTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + SumSubIncVAT)
                                SumTransWithVAT = SumTransWithVAT + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + dtTable.Rows(i)("TransactionVAT") + SumSubIncVAT)
                            Else
                                SumTrans = SumTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT)
                                SumSubTrans = SumSubTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT)
                                SumTransWithVAT = SumTransWithVAT + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT") - SumTotalDiscount + SumSubIncVAT)
                            End If
                        Else
                            ' Single shop in the "E" layout: the net excludes VAT, and the
                            ' with-VAT total adds TransactionVAT.
                            SumTrans = SumTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + SumSubIncVAT)
                            SumSubTrans = SumSubTrans + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + SumSubIncVAT)
                            SumTransWithVAT = SumTransWithVAT + (SumBefVAT + dtTable.Rows(i)("ServiceCharge") - SumTotalDiscount + dtTable.Rows(i)("TransactionVAT") + SumSubIncVAT)
                        End If

                    End If

                End If

                ' Payment figures for this bill only, rebuilt from PayTypeData.
                PaytotalPerBill = 0
                OtherSales = 0
                PPDiscountPerBill = 0

                ' Writes one cell per pay type in PayTypeList order. Each pay type scans every
                ' PayTypeData row, so cost grows with the number of pay types times the number of
                ' payment rows.
                For k = 0 To PayTypeList.Rows.Count - 1
                    IsFound = False

                    For l = 0 To PayTypeData.Rows.Count - 1

                        ' A payment row belongs to this cell when both its pay type and its
                        ' TransactionKey match.
                        If PayTypeData.Rows(l)("PayTypeID") = PayTypeList.Rows(k)("PayTypeID") And dtTable.Rows(i)("TransactionKey") = PayTypeData.Rows(l)("TransactionKey") Then

                            ' Payments of non-counted bills are shown in red but are not added to
                            ' any payment total.
                            If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                                TransactionClass = "smallText"
                                sum_paytotal(k) = sum_paytotal(k) + PayTypeData.Rows(l)("TotalPay")
                                SumPPDiscount(k) = SumPPDiscount(k) + PayTypeData.Rows(l)("TotalPayDiscount")
                                SumPaytotal = SumPaytotal + PayTypeData.Rows(l)("TotalPay")
                                SumPaytotalPerTran(k) = SumPaytotalPerTran(k) + PayTypeData.Rows(l)("TotalPay")
                                SumPPDiscountPerTran(k) = SumPPDiscountPerTran(k) + PayTypeData.Rows(l)("TotalPayDiscount")
                                SumSubCashAmount = SumSubCashAmount + PayTypeData.Rows(l)("TotalPay")
                            Else
                                TransactionClass = "smallRedText"
                            End If

                            ' Pay types whose payment row has IsSale other than 1 are added to
                            ' OtherSales.
                            If PayTypeData.Rows(l)("IsSale") = 1 Then
                            Else
                                OtherSales = OtherSales + PayTypeData.Rows(l)("TotalPay")
                            End If

                            ' A payment with a prepaid discount is shown as "paid/discount", for
                            ' example "100.00/10.00".
                            If PayTypeData.Rows(l)("TotalPayDiscount") > 0 Then
                                strSQL.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & TransactionClass & """>" & CDbl(PayTypeData.Rows(l)("TotalPay")).ToString(FormatObject.CurrencyFormat, CultInfo) & "/" & CDbl(PayTypeData.Rows(l)("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")

                            ElseIf PayTypeList.Rows(k)("PayTypeID") = 2 And ViewOption <> 1 Then
                                ' Outside per-bill view, the pay type 2 cell links to the card
                                ' sale report for all card types over this row's date range.
                                strSQL.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" & _
                                                        ScriptUrlValue(ShopID) & _
                                                        "&StartDate=" & ScriptUrlValue(FromDate) & _
                                                        "&EndDate=" & ScriptUrlValue(ToDate) & _
                                                        "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                        CDbl(PayTypeData.Rows(l)("TotalPay")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</a></td>")
                            Else
                                strSQL.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & TransactionClass & """>" & CDbl(PayTypeData.Rows(l)("TotalPay")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                            End If

                            ' The per-bill discount and paid totals include every matching row
                            ' whatever the bill's status.
                            PPDiscountPerBill = PPDiscountPerBill + PayTypeData.Rows(l)("TotalPayDiscount")

                            PaytotalPerBill = PaytotalPerBill + PayTypeData.Rows(l)("TotalPay")
                            IsFound = True
                        End If
                    Next

                    ' A pay type with no payment in this bill gets a dash cell to keep the columns
                    ' aligned.
                    If IsFound = False Then
                        strSQL.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")
                    End If
                    ' Pay type 2 is followed by one cell per card type in CCTypeList order. The
                    ' total row repeats this layout.
                    If PayTypeList.Rows(k)("PayTypeID") = 2 Then

                        For CCIndex = 0 To CCTypeList.Rows.Count - 1
                            strOperation = "TransactionKey = '" + dtTable.Rows(i)("TransactionKey") + "' AND CCTypeID="
                            strOperation = strOperation & CCTypeList.Rows(CCIndex)("CCTypeID").ToString
                            CreditCardRows = CCTypeData.Select(strOperation)
                            ' Only the first matching card row is shown. Outside per-bill view it
                            ' links to that card type's sale report.
                            If CreditCardRows.GetUpperBound(0) >= 0 Then
                                If ViewOption <> 1 Then
                                    strSQL.Append("<td bgColor=""#ffff99"" align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=" & _
                                                        CCTypeList.Rows(CCIndex)("CCTypeID").ToString & _
                                                        "&ShopID=" & ScriptUrlValue(ShopID) & _
                                                        "&StartDate=" & ScriptUrlValue(FromDate) & _
                                                        "&EndDate=" & ScriptUrlValue(ToDate) & _
                                                        "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                        CDbl(CreditCardRows(0)("TotalPay")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</a></td>")
                                Else
                                    strSQL.Append("<td bgColor=""#ffff99"" align=""right"" class=""" & TransactionClass & """>" & CDbl(CreditCardRows(0)("TotalPay")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                                End If

                                ' Card totals grow only for status 2 bills.
                                If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                                    SumCC(CCIndex) = SumCC(CCIndex) + CreditCardRows(0)("TotalPay")
                                    SumPaytotalPerCC(CCIndex) = SumPaytotalPerCC(CCIndex) + CreditCardRows(0)("TotalPay")
                                End If
                            Else
                                ' An empty cell is written when this card type was not used,
                                ' keeping the card columns aligned.
                                strSQL.Append("<td bgColor=""#ffff99"" align=""right"" class=""" & TransactionClass & """></td>")
                            End If
                        Next
                    End If
                Next
                ' Sum of all payment rows of this bill.
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(PaytotalPerBill).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                ' Both sides are rounded to 2 decimals before comparing, so tiny float differences
                ' show "-". For example 107.7 against 107.70000001 gives "-", while a payment of
                ' 110 against 107.7 shows 2.3.
                If Math.Round(BillNetTotal, 2) - Math.Round(PaytotalPerBill, 2) <> 0 Then
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(PaytotalPerBill - BillNetTotal).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                Else
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>-</td>")
                End If

                ' Paid amount less prepaid discount, written only when some pay type carries a
                ' prepaid discount percent.
                If HasDiscount = True Then
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(PaytotalPerBill - PPDiscountPerBill).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                End If

                If HasService = True Then
                    If OtherSales > 0 Then
                        strSQL.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & TransactionClass & """>" & CDbl(OtherSales).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    Else
                        strSQL.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & TransactionClass & """>-</td>")
                    End If
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(PaytotalPerBill - OtherSales).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                End If

                ' Void count and amount columns appear only outside per-bill view. The amount
                ' links to the void report for this row's range.
                If ViewOption <> 1 Then
                    SaleType = "TransactionKey = '" + dtTable.Rows(i)("TransactionKey") + "'"
                    VoidRows = VoidData.Select(SaleType)
                    If VoidRows.GetUpperBound(0) >= 0 Then
                        strSQL.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" & TransactionClass & """>" & CDbl(VoidRows(0)("NoVoid")).ToString(FormatObject.QtyFormat, CultInfo) & "</td>")
                        strSQL.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'report_void.aspx?ShopID=" & _
                                                    ScriptUrlValue(ShopID) & _
                                                    "&StartDate=" & ScriptUrlValue(FromDate) & _
                                                    "&EndDate=" & ScriptUrlValue(ToDate) & _
                                                    "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                    CDbl(VoidRows(0)("VoidAmount")).ToString(FormatObject.CurrencyFormat, CultInfo) & "</a></td>")
                        ' Void totals grow for every row with void data, whatever the bill's
                        ' status.
                        SumNoVoid = SumNoVoid + VoidRows(0)("NoVoid")
                        SumVoidAmount = SumVoidAmount + VoidRows(0)("VoidAmount")
                    Else
                        strSQL.Append("<td bgColor=""#ffdab9"" align=""center"" class=""" & TransactionClass & """>&nbsp;</td>")
                        strSQL.Append("<td bgColor=""#ffdab9"" align=""center"" class=""" & TransactionClass & """>&nbsp;</td>")
                    End If
                End If
                strSQL.Append("</tr>")

            End If

            ' Updated after the transaction test, so later rows of the same bill are skipped.
            tmpKey = dtTable.Rows(i)("TransactionKey")

            ' The subtotal must be written after this row's figures are added and before the next
            ' row's session header resets them. That is why the next row's SessionKey is looked at
            ' here.
            If ViewOption = 1 And IsAllShop = False Then

                tmpSessionKey = dtTable.Rows(i)("SessionKey")

                ' The bounds check stops the look-ahead past the last row. The last session is
                ' closed after the loop.
                If i < dtTable.Rows.Count - 1 AndAlso dtTable.Rows(i + 1)("SessionKey") <> tmpSessionKey Then
                    strSQL.Append(GenSubSaleReportByGroup(HasDiscount, DealerVATType, ColumnData, PayTypeList, SumSubPaytotal, SumPaytotalPerTran, SumPPDiscountPerTran, CCTypeList, SumPaytotalPerCC, SumIncomePerTran, _
                                                    SumSubTotalBill, SumSubTotalCustomer, SumSubService, SumSubServiceVat, SumSubBefVATNoService, _
                                                    SumSubTotalDiscount, SumSubTrans, SumSubVATable, SumSubVAT, SumSubCashAmount, _
                                                    KeywordData, LangData, LangCol, SMData, IncomeType, ReportOption, objCnn))
                End If

            End If

        Next

        ' Closes the final session. This also runs when dtTable is empty, and then it writes a
        ' subtotal of zeros.
        If ViewOption = 1 And IsAllShop = False Then

            strSQL.Append(GenSubSaleReportByGroup(HasDiscount, DealerVATType, ColumnData, PayTypeList, SumSubPaytotal, SumPaytotalPerTran, SumPPDiscountPerTran, CCTypeList, SumPaytotalPerCC, SumIncomePerTran, _
                                            SumSubTotalBill, SumSubTotalCustomer, SumSubService, SumSubServiceVat, SumSubBefVATNoService, _
                                            SumSubTotalDiscount, SumSubTrans, SumSubVATable, SumSubVAT, SumSubCashAmount, _
                                            KeywordData, LangData, LangCol, SMData, IncomeType, ReportOption, objCnn))

        End If

        SumOtherSales = 0
        ' Spacer row across all columns before the grand-total row.
        strSQL.Append("<tr><td height=""10px"" colspan=""" & ColSpan.ToString & """></td></tr>")
        strSQL.Append("<tr bgColor=""#ebebeb"">")
        ' In all-shop mode the caption spans two cells to cover the extra shop name column.
        If IsAllShop Then
            strSQL.Append("<td colspan=""2"" align=""right"" class=""smallText"">" + LangData.Rows(33)(LangCol) + "</td>")
        Else
            strSQL.Append("<td align=""right"" class=""smallText"">" + LangData.Rows(33)(LangCol) + "</td>")
        End If
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumTotalBill).ToString(FormatObject.QtyFormat, CultInfo) & "</td>")
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumTotalCustomer).ToString(FormatObject.QtyFormat, CultInfo) & "</td>")

        ' Group totals follow the same layout as the bill rows: row 0 only for option 1, otherwise
        ' per sale mode with the same option 3 rule and a subtotal per sale mode.
        If ReportOption = 1 Then
            For k = 0 To ColumnData.Rows.Count - 1
                strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumGroupPaytotal(0, k)).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
            Next
        Else
            For i = 0 To SMData.Rows.Count - 1
                SumSubBefVAT = 0
                For k = 0 To ColumnData.Rows.Count - 1
                    If ReportOption = 2 Or (ReportOption = 3 And SMData.Rows(i)("SaleModeID") = 1) Then
                        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumGroupPaytotal(i, k)).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                    End If
                    SumSubBefVAT += SumGroupPaytotal(i, k)
                Next

                If SMData.Rows.Count > 1 Then
                    strSQL.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""" & TransactionClass & """>" & CDbl(SumSubBefVAT).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
                End If

            Next
        End If

        ' The before-discount total is rebuilt as net plus discount, so it covers only counted
        ' bills.
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumBefVATNoService + SumTotalDiscountNoService).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumTotalDiscountNoService).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumBefVATNoService).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumService).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")

        For k = 0 To IncomeType.Rows.Count - 1
            strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumIncome(k)).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        Next

        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumTrans).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")

        ' In the "E" layout SumVATable already had VAT removed per bill. In the "V" layout VAT is
        ' taken off here.
        If DealerVATType = "E" Then
            strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumVATable).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        Else
            strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumVATable - SumVAT).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        End If
        ' Sales total used for the report-wide check against SumPaytotal below.
        SumTransCheck = SumTransWithVAT
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumVAT).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")

        ' The extra with-VAT total cell exists only in the "E" layout, matching the extra cell in
        ' its bill rows.
        If DealerVATType = "E" Then
            strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumTransWithVAT).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        End If
        ' Both averages show "-" when there are no counted customers or bills.
        strSQL.Append("<td align=""right"" class=""smallText"">" & If(SumTotalCustomer <> 0, CDbl(SumTrans / SumTotalCustomer).ToString(FormatObject.NumericFormat, CultInfo), "-") & "</td>")
        strSQL.Append("<td align=""right"" class=""smallText"">" & If(SumTotalBill <> 0, CDbl(SumTrans / SumTotalBill).ToString(FormatObject.NumericFormat, CultInfo), "-") & "</td>")

        ' One total cell per pay type, in the same order as the bill rows.
        For i = 0 To PayTypeList.Rows.Count - 1

            If PayTypeList.Rows(i)("IsSale") = 1 Then
                TransactionClass = "smallText"
            Else
                TransactionClass = "smallText"
                ' Non-sale pay types add to SumOtherSales. The class is the same in both branches.
                SumOtherSales += sum_paytotal(i)
            End If

            SumPPDiscountTotal += SumPPDiscount(i)

            ' The prepaid discount is shown after a slash only when it is above zero.
            If SumPPDiscount(i) > 0 Then
                PPDiscount = "/" & CDbl(SumPPDiscount(i)).ToString(FormatObject.CurrencyFormat, CultInfo)
            Else
                PPDiscount = ""
            End If

            ' Pay type 7, and sale pay types with id 10 or more that are not other-receipt types,
            ' link to the coupon and voucher report for the whole requested range.
            If PayTypeList.Rows(i)("PayTypeID") = 7 Or (PayTypeList.Rows(i)("PayTypeID") >= 10 And PayTypeList.Rows(i)("IsSale") = 1 And PayTypeList.Rows(i)("IsOtherReceipt") = 0) Then
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & _
                                                PayTypeList.Rows(i)("PayTypeID").ToString & _
                                                "&ShopID=" & ScriptUrlValue(ShopID) & _
                                                "&StartDate=" & ScriptUrlValue(StartDate) & _
                                                "&EndDate=" & ScriptUrlValue(EndDate) & _
                                                "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                CDbl(sum_paytotal(i)).ToString(FormatObject.CurrencyFormat, CultInfo) & PPDiscount & "</a></td>")

            ElseIf PayTypeList.Rows(i)("PayTypeID") = 2 Then
                ' Pay type 2 links to the card sale report for all card types.
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" & _
                                                ScriptUrlValue(ShopID) & _
                                                "&StartDate=" & ScriptUrlValue(StartDate) & _
                                                "&EndDate=" & ScriptUrlValue(EndDate) & _
                                                "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                CDbl(sum_paytotal(i)).ToString(FormatObject.CurrencyFormat, CultInfo) & PPDiscount & "</a></td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 5 Then
                ' Pay types 5, 3 and 9 each link to the credit money report, passing their own
                ' PayTypeID.
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & _
                                                ScriptUrlValue(ShopID) & _
                                                "&StartDate=" & ScriptUrlValue(StartDate) & _
                                                "&EndDate=" & ScriptUrlValue(EndDate) & _
                                                "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                CDbl(sum_paytotal(i)).ToString(FormatObject.CurrencyFormat, CultInfo) & PPDiscount & "</a></td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 3 Then
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & _
                                                ScriptUrlValue(ShopID) & _
                                                "&StartDate=" & ScriptUrlValue(StartDate) & _
                                                "&EndDate=" & ScriptUrlValue(EndDate) & _
                                                "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                CDbl(sum_paytotal(i)).ToString(FormatObject.CurrencyFormat, CultInfo) & PPDiscount & "</a></td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 9 Then
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & _
                                                ScriptUrlValue(ShopID) & _
                                                "&StartDate=" & ScriptUrlValue(StartDate) & _
                                                "&EndDate=" & ScriptUrlValue(EndDate) & _
                                                "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                CDbl(sum_paytotal(i)).ToString(FormatObject.CurrencyFormat, CultInfo) & PPDiscount & "</a></td>")
            Else
                ' Any other pay type gets a plain total without a link.
                strSQL.Append("<td align=""right"" class=""" & TransactionClass & """>" & CDbl(sum_paytotal(i)).ToString(FormatObject.CurrencyFormat, CultInfo) & PPDiscount & "</td>")
            End If

            ' Per-card-type totals follow pay type 2, each linking to the card report for that
            ' type.
            If PayTypeList.Rows(i)("PayTypeID") = 2 Then
                For CCIndex = 0 To CCTypeList.Rows.Count - 1
                    strSQL.Append("<td align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=" & _
                                                        CCTypeList.Rows(CCIndex)("CCTypeID").ToString & _
                                                        "&ShopID=" & ScriptUrlValue(ShopID) & _
                                                        "&StartDate=" & ScriptUrlValue(StartDate) & _
                                                        "&EndDate=" & ScriptUrlValue(EndDate) & _
                                                        "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                        CDbl(SumCC(CCIndex)).ToString(FormatObject.CurrencyFormat, CultInfo) & "</a></td>")
                Next
            End If
        Next
        ' Total of all counted payments.
        strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaytotal).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")

        ' Same 2-decimal comparison as the per-bill check, but made against the with-VAT sales
        ' total.
        If Math.Round(SumTransCheck, 2) - Math.Round(SumPaytotal, 2) <> 0 Then
            strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaytotal - SumTransCheck).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        Else
            strSQL.Append("<td align=""right"" class=""smallText"">-</td>")
        End If

        ' Report-wide paid amount less prepaid discounts, matching the per-bill discount column.
        If HasDiscount = True Then
            strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaytotal - SumPPDiscountTotal).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        End If

        If HasService = True Then
            If SumOtherSales > 0 Then
                strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumOtherSales).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
            Else
                strSQL.Append("<td align=""right"" class=""smallText"">-</td>")
            End If
            strSQL.Append("<td align=""right"" class=""smallText"">" & CDbl(SumPaytotal - SumOtherSales).ToString(FormatObject.CurrencyFormat, CultInfo) & "</td>")
        End If

        ' Void totals and the void report link are written only outside per-bill view, matching
        ' the bill rows.
        If ViewOption <> 1 Then
            strSQL.Append("<td bgColor=""#ffdab9"" align=""right"" class=""smallText"">" & CDbl(SumNoVoid).ToString(FormatObject.QtyFormat, CultInfo) & "</td>")
            strSQL.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" & TransactionClass & """><a class=""" & TransactionClass & """ href=""JavaScript: newWindow = window.open( 'report_void.aspx?ShopID=" & _
                                                ScriptUrlValue(ShopID) & _
                                                "&StartDate=" & ScriptUrlValue(StartDate) & _
                                                "&EndDate=" & ScriptUrlValue(EndDate) & _
                                                "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                                CDbl(SumVoidAmount).ToString(FormatObject.CurrencyFormat, CultInfo) & "</a></td>")
        End If
        strSQL.Append("</tr>")
        ' Returns only table rows. The caller must wrap them in a table whose header uses the same
        ' column layout.
        Return strSQL.ToString
    End Function

    ''' <summary>
    ''' Encodes a value for use inside a single-quoted window.open URL. Nothing becomes an empty
    ''' string.
    ''' </summary>
    Private Shared Function ScriptUrlValue(ByVal Value As String) As String
        If Value Is Nothing Then
            Return ""
        End If
        ' EscapeDataString percent-encodes the value, then apostrophes become %27, then every
        ' percent sign becomes %25. For example "1,2" goes to "1%2C2" and then to "1%252C2".
        Return Uri.EscapeDataString(Value).Replace("'", "%27").Replace("%", "%25")
    End Function

End Class
