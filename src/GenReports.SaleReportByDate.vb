' Builds the HTML body of a sale report: one table row per row of dtTable (a date, an hour, a shop
' or a single receipt), then a totals row, then the output of SaleReportSummaryNew when there is
' any data. For each row it derives a net amount from price, charges and several discount columns,
' and it matches the row against PayTypeData to fill one cell per pay type in PayTypeList. The
' column set therefore depends on PayTypeList, on the shop's settings and on property flags, and
' the footer has to emit exactly the same columns. The same pass adds a label and an amount per
' row to a new Data table in GraphData, and it keeps the running totals that the footer and the
' summary use. EscapeReportLinkValue encodes the date range that goes into the footer's JavaScript
' popup links.
Imports System.Globalization

Imports MySql.Data.MySqlClient

Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports POSBackOfficeReport.BackOfficeReport
Imports BackOfficeClass.Configuration

Partial Public Class GenReports


    ''' <summary>
    ''' Returns HTML rows followed by a closing &lt;/table&gt; tag, so the caller must write the
    ''' opening table and a header whose columns match. GraphData gets a new table named Data, so a
    ''' DataSet that already holds one makes Tables.Add throw. additionalColumnName is ByRef, so the
    ''' extra slot added here is visible to the caller. When DisplayReceipt is True and ShopID &gt;
    ''' 0, the report runs per transaction: only rows with TransactionStatusID 2 count toward
    ''' totals. In every other case, all rows count.
    ''' </summary>
    Public Function SaleReportByDate(ByRef GraphData As DataSet, ByRef additionalColumnName() As String, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
         ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, _
         ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal displaygraph As Boolean, _
         ByVal DisplayReceipt As Boolean, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String
        ' FormatParam runs before FormatObject.CultureString is read. The culture built here is
        ' passed with FormatObject.QtyFormat for counts and FormatObject.CurrencyFormat for money
        ' to every ToString below, so all numbers share one culture.
        Dim LangTable As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim formatter As CultureInfo = New CultureInfo(FormatObject.CultureString)


        Dim DtPVat As Boolean
        Dim clsCat As New CCategory

        Dim objPrefer As New CPreferences

        ' Only row 0 of this table is read, for SummaryPrepaidInSaleReport, EnableNotInRevenue and
        ' FrontSystemType. The result must therefore have at least one row.
        Dim dtPropertyInfo As DataTable = objPrefer.PropertyInfo(1, objCnn)
        Dim sb As New System.Text.StringBuilder()

        Dim TransDate As String

        Dim dtProductLevel As DataTable
        Dim tmpColor As String
        Dim i1 As Integer

        ' TotalAmount and TotalAmount1 hold the current row's values and are overwritten each
        ' iteration. The Total* values and the i* counters collect footer totals across rows.
        ' TotalCost adds up TransactionVAT in the same way as TotalVAT, and only the E-mode footer
        ' prints it.
        Dim DiscountTotal, TotalAmount, TotalAmount1, TotalAmountExcl, TotalAmountExVat1, TotalRetailPrice, TotalDiscount, TotalPrice, TotalVAT, TotalVatable, TotalCost As Double
        Dim iTotalBill, iTotalCustomer As Integer
        Dim TotalServiceCharge, TotalVATServiceCharge, TotalExemptVAT As Double

        Dim TotalDeliveryCharge As Double
        Dim HasMemberDiscount, HasCouponDiscount As Boolean

        Dim TotalPayByCreditCard, TotalPayByCreditMoney, TotalTotalPayByCreditMoney, TotalPayByCredit, TotalPayAfterVAT As Double
        Dim TotalPayment, TotalPaid, TotalOtherRevenue As Double


        Dim GraphTitle, GraphTitle1, TransNote As String
        Dim PayTypeTotal(), PayTypeDiscountTotal(), TotalNotInRevenue_All() As Double

        Dim String1 As String
        Dim j, k, m As Integer
        Dim result, IsMatch As Boolean

        Dim TotalNotInRevenue, TotalPaidPackage, TotalNotInRevenueAll As Double
        Dim dtNotInRevenueType As DataTable

        'Used Discount Type
        Dim UseDiscountSummary(7) As Double
        ' All footer totals start at zero. UseDiscountSummary collects discounts by kind: slot 1
        ' holds price promotion plus the retail-minus-price difference, 2 member, 3 staff, 4
        ' coupon, 5 voucher, and 6 the other percent, amount and per-product discounts. Slot 0
        ' receives TotalDiscount at the end.
        DiscountTotal = 0 : TotalRetailPrice = 0 : TotalDiscount = 0 : TotalServiceCharge = 0 : TotalVATServiceCharge = 0 : TotalExemptVAT = 0 : TotalPrice = 0 : TotalVAT = 0
        TotalAmountExVat1 = 0 : iTotalBill = 0 : iTotalCustomer = 0 : TotalOtherRevenue = 0 : TotalPayment = 0 : TotalPayByCredit = 0 : TotalPayByCreditCard = 0 : TotalPaid = 0
        TotalTotalPayByCreditMoney = 0 : TotalVatable = 0 : TotalCost = 0
        HasMemberDiscount = False : HasCouponDiscount = False
        ' These arrays hold one paid total and one pay-discount total per pay type, indexed like
        ' PayTypeList rows, so the footer's pay type cells line up with the per-row cells. If
        ' PayTypeList is empty, ReDim with upper bound -1 yields zero-length arrays and no pay
        ' type columns are written.
        ReDim PayTypeTotal(PayTypeList.Rows.Count - 1) : ReDim PayTypeDiscountTotal(PayTypeList.Rows.Count - 1)

        ' Besides zeroing the arrays, this pass sets the flags for the optional trailing columns.
        ' HasMemberDiscount needs at least one pay type with IsSale 0 and the property
        ' SummaryPrepaidInSaleReport set to 1. HasCouponDiscount needs any pay type with
        ' PrepaidDiscountPercent above 0.
        For k = 0 To PayTypeList.Rows.Count - 1
            PayTypeTotal(k) = 0
            PayTypeDiscountTotal(k) = 0
            If PayTypeList.Rows(k).Item("IsSale") = 0 Then
                If dtPropertyInfo.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then HasMemberDiscount = True
            End If
            If PayTypeList.Rows(k).Item("PrepaidDiscountPercent") > 0 Then HasCouponDiscount = True
        Next
        Dim dt1 As DataTable
        Dim PayName As String
        ' dt1 is the language table. Its text sits in the column named "lang" plus the language
        ' ID, so LangID 2 reads column lang2. The row lookups dt1.Rows(96) and dt1.Rows(97) below
        ' use this same column.
        dt1 = LangInfo(6, 2, -1, LangPath)
        PayName = "lang" & LangID.ToString

        ' The graph table holds one row per report row: Description is the label and Value1 is
        ' that row's TotalAmount. This includes rows that the totals skip.
        Dim pt As DataTable = GraphData.Tables.Add("Data")
        pt.Columns.Add("Description")
        pt.Columns.Add("Value1", GetType(System.Double))

        GraphTitle1 = ""

        ' A positive ShopID loads that one product level. Otherwise every non-deleted shop is
        ' loaded. Either way only row 0 is read for the VATable display type and the shop type, so
        ' the query must return a row.
        If ShopID > 0 Then
            dtProductLevel = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        Else
            dtProductLevel = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
        End If

        ' "V" is the default layout. A DisplayReceiptVATableType of 2 switches to "E", which
        ' changes which amount, VATable and service charge columns are printed and how the
        ' per-bill averages are based.
        Dim DisplayReceiptVATableType As String = "V"

        If dtProductLevel.Rows(0).Item("DisplayReceiptVATableType") = 2 Then DisplayReceiptVATableType = "E"

        Dim CloseFrontEnd As Boolean = False
        ' ShopType 1 turns on CloseFrontEnd. This adds customer-count and per-customer average
        ' columns to every row and to the footer. In receipt mode for a shop, it also adds a table
        ' name column.
        If dtProductLevel.Rows(0).Item("ShopType") = 1 Then CloseFrontEnd = True

        Dim FReceiptID_Type As String = ""
        Dim displayrunning As Integer = 0

        Dim dsProgramPropertyValue As DataTable
        ' Grows the caller's column-name array by one slot and blanks that slot. For an array of 3
        ' names, the new slot is index 3. It stays empty unless some row carries exempt VAT.
        ReDim Preserve additionalColumnName(additionalColumnName.Length)
        additionalColumnName(additionalColumnName.Length - 1) = ""


        ' The exempt VAT column appears only if at least one row of dtTable has a nonzero
        ' TransactionExemptVAT. DtPVat then adds that cell to every row and to the footer, and the
        ' new column name gets the localized label.
        If dtTable.Select("TransactionExemptVAT <> 0").Length <> 0 Then
            DtPVat = True
            additionalColumnName(additionalColumnName.Length - 1) = GetLanguageText(dt1, 143, PayName, "Exempt VAT") 'Exempt VAT
        Else
            DtPVat = False
        End If


        Dim DocType As DataTable
        Dim ReceiptDocType As DataTable
        Dim ReceiptString As String

        ' In receipt mode, the default document headers are loaded once, before the loop.
        ' ReceiptString comes from document type 8, and FReceiptID_Type comes from document type
        ' 35 for rows whose DocType is 35. A header is only taken when the lookup returns a
        ' non-null value.
        If DisplayReceipt = True Then

            ' Document type header for the transaction listing
            DocType = clsCat.GetDocType(1, 0, "8", 1, objCnn)
            If DocType.Rows.Count > 0 AndAlso Not IsDBNull(DocType.Rows(0).Item("DocumentTypeHeader")) Then
                ReceiptString = CStr(DocType.Rows(0).Item("DocumentTypeHeader"))
            End If

            ReceiptDocType = clsCat.GetDocType(1, 0, "35", 1, objCnn)
            If ReceiptDocType.Rows.Count > 0 AndAlso Not IsDBNull(ReceiptDocType.Rows(0).Item("DocumentTypeHeader")) Then
                FReceiptID_Type = CStr(ReceiptDocType.Rows(0).Item("DocumentTypeHeader"))
            End If

            ''Display Running
            dsProgramPropertyValue = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
            ' Only a running-number property value above 5 is kept. Otherwise displayrunning stays
            ' 0, and the later checks for displayrunning > 5 fall back to the document headers.
            If dsProgramPropertyValue.Rows.Count > 0 Then
                If dsProgramPropertyValue.Rows(0).Item("PropertyValue") > 5 Then
                    displayrunning = CInt(dsProgramPropertyValue.Rows(0).Item("PropertyValue"))
                End If

            End If

        End If

        ' If the EnableNotInRevenue value cannot be converted to Boolean, the Catch leaves the
        ' feature off. When the feature is on, HasCouponDiscount is forced on as well, because the
        ' net column after coupons subtracts not-in-revenue amounts.
        Dim EnableNotInRevenue As Boolean = False
        Try
            EnableNotInRevenue = CBool(dtPropertyInfo.Rows(0).Item("EnableNotInRevenue"))
            If EnableNotInRevenue = True Then
                HasCouponDiscount = True
            End If

        Catch ex As Exception
            EnableNotInRevenue = False
        End Try


        ' The report keeps one accumulator per not-in-revenue type, in the same order as
        ' dtNotInRevenueType. Each row reads the column "TotalNotInRevenue" plus the type's
        ' NotInRevenueID, so dtTable must hold a column for every type listed.
        dtNotInRevenueType = NotInRevenueType(objCnn)

        ReDim TotalNotInRevenue_All(dtNotInRevenueType.Rows.Count - 1)
        TotalNotInRevenueAll = 0
        For i1 = 0 To dtNotInRevenueType.Rows.Count - 1
            TotalNotInRevenue_All(i1) = 0
        Next

        ' TotalDeliveryCharge collects TotalUsedPackage across rows for the footer's package cell.
        ' TotalPaidPackage holds only the current row's package amount.
        TotalDeliveryCharge = 0 : TotalPaidPackage = 0
        IsMatch = False

        ' Per row, the steps run in this order: sum the discounts, derive TotalAmount, add the
        ' graph point, pick a label, add to the totals, then write the cells. The payment cells
        ' are filled from PayTypeData, and the difference and average cells follow them.
        For j = 0 To dtTable.Rows.Count - 1
            DiscountTotal = 0

            ' In per-transaction mode, only rows with TransactionStatusID 2 add to DiscountTotal
            ' and to UseDiscountSummary, so other rows show a discount of zero. In every other
            ' mode, the identical block below runs for all rows.
            If DisplayReceipt = True And ShopID > 0 Then

                If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(j).Item("MemberDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("MemberDiscount") ' member discount
                        UseDiscountSummary(2) += dtTable.Rows(j).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(j).Item("StaffDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("StaffDiscount") ' staff discount
                        UseDiscountSummary(3) += dtTable.Rows(j).Item("StaffDiscount")
                    End If


                    If Not IsDBNull(dtTable.Rows(j).Item("CouponDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("CouponDiscount") ' Coupon Discount
                        UseDiscountSummary(4) += dtTable.Rows(j).Item("CouponDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(j).Item("OtherPercentDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("OtherPercentDiscount")
                        UseDiscountSummary(6) += dtTable.Rows(j).Item("OtherPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(j).Item("EachProductOtherDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("EachProductOtherDiscount")
                        UseDiscountSummary(6) += dtTable.Rows(j).Item("EachProductOtherDiscount")
                    End If
                    'VoucherDiscount
                    If Not IsDBNull(dtTable.Rows(j).Item("VoucherDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("VoucherDiscount")
                        UseDiscountSummary(5) += dtTable.Rows(j).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(j).Item("OtherAmountDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("OtherAmountDiscount")
                        UseDiscountSummary(6) += dtTable.Rows(j).Item("OtherAmountDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(j).Item("PricePromotionDiscount")) Then
                        DiscountTotal += dtTable.Rows(j).Item("PricePromotionDiscount") ' promotion discount
                        UseDiscountSummary(1) += dtTable.Rows(j).Item("PricePromotionDiscount")
                    End If

                    ' A retail price above the selling price counts as a discount. RetailPrice 100
                    ' with Price 90 adds 10 both to this row's DiscountTotal and to summary slot
                    ' 1.
                    If Not IsDBNull(dtTable.Rows(j).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(j).Item("Price")) Then
                        DiscountTotal += (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                        UseDiscountSummary(1) += (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                    End If

                End If

            Else

                If Not IsDBNull(dtTable.Rows(j).Item("MemberDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("MemberDiscount") ' member discount
                    UseDiscountSummary(2) += dtTable.Rows(j).Item("MemberDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("StaffDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("StaffDiscount") ' staff discount
                    UseDiscountSummary(3) += dtTable.Rows(j).Item("StaffDiscount")
                End If


                If Not IsDBNull(dtTable.Rows(j).Item("CouponDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("CouponDiscount") ' Coupon Discount
                    UseDiscountSummary(4) += dtTable.Rows(j).Item("CouponDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(j).Item("OtherPercentDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("OtherPercentDiscount")
                    UseDiscountSummary(6) += dtTable.Rows(j).Item("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("EachProductOtherDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("EachProductOtherDiscount")
                    UseDiscountSummary(6) += dtTable.Rows(j).Item("EachProductOtherDiscount")
                End If
                'VoucherDiscount
                If Not IsDBNull(dtTable.Rows(j).Item("VoucherDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("VoucherDiscount")
                    UseDiscountSummary(5) += dtTable.Rows(j).Item("VoucherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("OtherAmountDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("OtherAmountDiscount")
                    UseDiscountSummary(6) += dtTable.Rows(j).Item("OtherAmountDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(j).Item("PricePromotionDiscount")) Then
                    DiscountTotal += dtTable.Rows(j).Item("PricePromotionDiscount") ' promotion discount
                    UseDiscountSummary(1) += dtTable.Rows(j).Item("PricePromotionDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(j).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(j).Item("Price")) Then
                    DiscountTotal += (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                    UseDiscountSummary(1) += (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                End If

            End If

            ' Net amount of the row: retail price plus excluded VAT plus the service charge and
            ' its VAT, minus the discounts and exempt VAT. For example, 100 + 0 + 10 + 0.7 - 5 - 0
            ' = 105.7. This value feeds the graph, the amount cell, the payment difference and the
            ' averages.
            TotalAmount = dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT") + dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT") - DiscountTotal - dtTable.Rows(j).Item("TransactionExemptVAT")

            Dim NewRow As DataRow = pt.NewRow
            ' The label depends on what SaleDate holds. A date gives the day number on the graph
            ' and a formatted date in the table. A number is an hour. Otherwise, if there is a
            ' TransactionID column, the row is a receipt. Anything else is printed as it stands.
            If IsDate(dtTable.Rows(j).Item("SaleDate")) = True Then
                NewRow.Item("Description") = Day(CDate(dtTable.Rows(j).Item("SaleDate")))
                GraphTitle = DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(j).Item("SaleDate")), "DateOnly", LangID, objCnn)
            ElseIf IsNumeric(dtTable.Rows(j).Item("SaleDate")) = True Then
                ' A numeric SaleDate is a starting hour. For 13, the graph label is "13 - 14" and
                ' the table label is "13:00 - 14:00".
                Dim hour As Integer = dtTable.Rows(j).Item("SaleDate") + 1
                NewRow.Item("Description") = dtTable.Rows(j).Item("SaleDate").ToString & " - " & hour.ToString
                GraphTitle = dtTable.Rows(j).Item("SaleDate").ToString & ":00 - " & hour.ToString & ":00"
            ElseIf dtTable.Columns.Contains("TransactionID") = True Then
                Dim DocTypeHeader As String = ""

                ' Rows with DocType 37 use their own DocumentTypeHeader. For other rows, a kept
                ' running-number setting produces a "Running,n" header. Otherwise FrontSystemType
                ' 1 uses the row's header, while other systems use FReceiptID_Type for DocType 35
                ' and ReceiptString for everything else.
                If dtTable.Rows(j).Item("DocType") = 37 Then
                    If Not IsDBNull(dtTable.Rows(j).Item("DocumentTypeHeader")) Then
                        DocTypeHeader = dtTable.Rows(j).Item("DocumentTypeHeader")
                    End If
                Else
                    If dtPropertyInfo.Rows(0).Item("FrontSystemType") = 1 Then ' Staff Mode
                        If displayrunning > 5 Then
                            DocTypeHeader = "Running," & displayrunning.ToString
                        ElseIf Not IsDBNull(dtTable.Rows(j).Item("DocumentTypeHeader")) Then
                            DocTypeHeader = dtTable.Rows(j).Item("DocumentTypeHeader")
                        End If
                    Else
                        If displayrunning > 5 Then
                            DocTypeHeader = "Running," & displayrunning.ToString
                        Else
                            If dtTable.Rows(j).Item("DocType") = 35 Then
                                DocTypeHeader = FReceiptID_Type
                            Else
                                DocTypeHeader = ReceiptString
                            End If
                        End If
                    End If
                End If

                ' If the receipt ID, month or year is null, the label becomes "-". This also means
                ' the row gets no BillDetails link below.
                If IsDBNull(dtTable.Rows(j).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(j).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(j).Item("ReceiptYear")) Then
                    TransDate = "-"

                Else
                    TransDate = FormatDocNumber.GetReceiptHeader(DocTypeHeader, CInt(dtTable.Rows(j).Item("ReceiptYear")), CInt(dtTable.Rows(j).Item("ReceiptMonth")), CStr(dtTable.Rows(j).Item("ReceiptID")))


                End If

                ' When the row has a DocTypeHeader, a second receipt number built from the
                ' FReceipt columns is added on a new line under the main one.
                If Not IsDBNull(dtTable.Rows(j).Item("DocTypeHeader")) Then
                    GraphTitle1 = "<br>" & FormatDocNumber.GetReceiptHeader(CStr(dtTable.Rows(j).Item("DocTypeHeader")), CInt(dtTable.Rows(j).Item("FReceiptYear")), CInt(dtTable.Rows(j).Item("FReceiptMonth")), CStr(dtTable.Rows(j).Item("FReceiptID")))
                Else
                    GraphTitle1 = ""
                End If


                ' Real receipt numbers open BillDetails.aspx in a popup. The link carries the
                ' row's ComputerID and TransactionID together with the report's ShopID.
                If TransDate <> "-" Then ' display hyper link
                    GraphTitle = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(j).Item("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(j).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & TransDate & "</a>" & TransNote & GraphTitle1
                Else
                    GraphTitle = TransDate & TransNote
                End If

                NewRow.Item("Description") = GraphTitle
            Else
                NewRow.Item("Description") = dtTable.Rows(j).Item("SaleDate")
                GraphTitle = CStr(dtTable.Rows(j).Item("SaleDate"))
            End If

            NewRow.Item("Value1") = TotalAmount

            pt.Rows.Add(NewRow)


            ' Totals mirror the discount rule above. In per-transaction mode, only status 2 rows
            ' add to the money totals and to the bill and customer counts. In every other mode,
            ' all rows do. The footer and the summary rely on these sums.
            If DisplayReceipt = True And ShopID > 0 Then
                If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                    tmpColor = "smallText"
                    TotalRetailPrice += dtTable.Rows(j).Item("RetailPrice")
                    TotalDiscount += DiscountTotal
                    TotalServiceCharge += dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT")
                    TotalVATServiceCharge += dtTable.Rows(j).Item("ServiceChargeVAT")
                    TotalExemptVAT += dtTable.Rows(j).Item("TransactionExemptVAT")
                    TotalPrice += (TotalAmount - dtTable.Rows(j).Item("TransactionVAT"))
                    TotalVAT += dtTable.Rows(j).Item("TransactionVAT")
                    TotalAmountExVat1 += TotalAmount
                    TotalVatable += dtTable.Rows(j).Item("TransactionVATable")
                    TotalCost += dtTable.Rows(j).Item("TransactionVAT")
                    iTotalCustomer += dtTable.Rows(j).Item("TotalCustomer")
                    iTotalBill += dtTable.Rows(j).Item("TotalBill")

                Else
                    ' Rows with any other status are styled in red and get the language text from
                    ' row 96 appended to their label. Their amounts stay out of every footer
                    ' total.
                    tmpColor = "smallRedText"
                    GraphTitle += " " + dt1.Rows(96)(PayName)
                End If

            Else
                tmpColor = "smallText"

                TotalRetailPrice += dtTable.Rows(j).Item("RetailPrice")
                TotalDiscount += DiscountTotal
                TotalServiceCharge += dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT")
                TotalVATServiceCharge += dtTable.Rows(j).Item("ServiceChargeVAT")
                TotalExemptVAT += dtTable.Rows(j).Item("TransactionExemptVAT")
                TotalPrice += (TotalAmount - dtTable.Rows(j).Item("TransactionVAT"))
                TotalVAT += dtTable.Rows(j).Item("TransactionVAT")
                TotalAmountExVat1 += TotalAmount
                TotalVatable += dtTable.Rows(j).Item("TransactionVATable")
                TotalCost += dtTable.Rows(j).Item("TransactionVAT")
                iTotalCustomer += dtTable.Rows(j).Item("TotalCustomer")
                iTotalBill += dtTable.Rows(j).Item("TotalBill")
            End If

            ' The cell order here must match the header and the footer. The order is: label,
            ' optional table name, bill count (not in per-transaction mode), optional customer
            ' count, retail price, discount, price after discount, and then the VAT block.
            sb = sb.Append("<tr bgColor=""white"">")
            sb = sb.Append("<td align=""left"" class=""" & tmpColor & """>" & GraphTitle & "</td>")
            If DisplayReceipt = True And CloseFrontEnd = True And Not ShopID = 0 Then

                sb = sb.Append("<td align=""center"" class=""" + tmpColor + """>" + dtTable.Rows(j).Item("TableName") + "</td>")
            End If
            If DisplayReceipt = False Or (DisplayReceipt = True And ShopID = 0) Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TotalBill")).ToString(FormatObject.QtyFormat, formatter) & "</td>")
            End If
            If CloseFrontEnd = True Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TotalCustomer")).ToString(FormatObject.QtyFormat, formatter) & "</td>")
            End If

            sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("RetailPrice")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(DiscountTotal).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")

            'retail
            sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("RetailPrice") - DiscountTotal).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")

            ' In the V layout, service charge is shown including its VAT, followed by amount,
            ' VATable and VAT, and the averages use the full TotalAmount. The E layout prints five
            ' different value cells.
            If DisplayReceiptVATableType = "V" Then
                TotalAmount1 = TotalAmount
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                If DtPVat = True Then
                    sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TransactionExemptVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                End If
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalAmount).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TransactionVATable")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            Else
                ' In E mode, the averages exclude the excluded VAT and the service charge VAT.
                ' TotalAmount 105.7 with ExcludeVAT 0 and ServiceChargeVAT 0.7 gives 105.0 as the
                ' base.
                TotalAmount1 = CDbl(TotalAmount) - dtTable.Rows(j).Item("TransactionExcludeVAT") - dtTable.Rows(j).Item("ServiceChargeVAT")
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("ServiceCharge")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                If DtPVat = True Then
                    sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TransactionExemptVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                End If
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalAmount - dtTable.Rows(j).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalAmount).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TransactionVATable") - dtTable.Rows(j).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TransactionVAT")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")

            End If

            ' These payment sums are reset for each row. TotalPayment adds up every matched
            ' TotalPay, TotalPayByCredit adds those whose IsSale is not 1, and
            ' TotalPayByCreditCard adds the matched TotalPayDiscount values.
            TotalPayment = 0 : TotalPayByCredit = 0 : TotalPayByCreditCard = 0

            ' Each pay type scans all of PayTypeData for rows that belong to the current report
            ' row. A matching row writes its cell and adds to the per-type totals, with the same
            ' status filter used above.
            For k = 0 To PayTypeList.Rows.Count - 1

                result = False
                For m = 0 To PayTypeData.Rows.Count - 1
                    IsMatch = False
                    ' The key depends on the grouping: TransactionID plus ComputerID for receipts,
                    ' then ShopID if that column exists, and otherwise the SaleDate text.
                    If dtTable.Columns.Contains("TransactionID") = True Then
                        If dtTable.Rows(j).Item("TransactionID") = PayTypeData.Rows(m).Item("TransactionID") And dtTable.Rows(j).Item("ComputerID") = PayTypeData.Rows(m).Item("ComputerID") Then IsMatch = True
                    Else
                        If dtTable.Columns.Contains("ShopID") = True Then
                            If dtTable.Rows(j).Item("ShopID") = PayTypeData.Rows(m).Item("ShopID") Then IsMatch = True
                        Else
                            If dtTable.Rows(j).Item("SaleDate").ToString = PayTypeData.Rows(m).Item("SaleDate").ToString Then IsMatch = True
                        End If
                    End If


                    ' tmpColor is reassigned here, so the cells that follow in this row use the
                    ' style of the last matched payment.
                    If PayTypeData.Rows(m).Item("PayTypeID") = PayTypeList.Rows(k).Item("PayTypeID") And IsMatch Then
                        If DisplayReceipt = True And ShopID > 0 Then
                            If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                                tmpColor = "smallText"


                                PayTypeTotal(k) += PayTypeData.Rows(m).Item("TotalPay")
                                PayTypeDiscountTotal(k) += PayTypeData.Rows(m).Item("TotalPayDiscount")
                                TotalPaid += PayTypeData.Rows(m).Item("TotalPay")
                            Else
                                tmpColor = "smallRedText"
                            End If
                        Else ' Not Display receipt or display all transaction by all branch
                            tmpColor = "smallText"
                            PayTypeTotal(k) += PayTypeData.Rows(m).Item("TotalPay")
                            PayTypeDiscountTotal(k) += PayTypeData.Rows(m).Item("TotalPayDiscount")
                            TotalPaid += PayTypeData.Rows(m).Item("TotalPay")

                        End If
                        If PayTypeData.Rows(m).Item("IsSale") = 1 Then
                        Else
                            TotalPayByCredit += PayTypeData.Rows(m).Item("TotalPay")
                        End If
                        ' If the payment has a pay discount, the cell shows "paid/discount". For
                        ' example, 100 with a discount of 10 shows as "100.00/10.00" under a
                        ' typical currency format.
                        If PayTypeData.Rows(m).Item("TotalPayDiscount") > 0 Then
                            sb = sb.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & tmpColor & """>" & CDbl(PayTypeData.Rows(m).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, formatter) & "/" & CDbl(PayTypeData.Rows(m).Item("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                        Else
                            sb = sb.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & tmpColor & """>" & CDbl(PayTypeData.Rows(m).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                        End If
                        TotalPayByCreditCard += PayTypeData.Rows(m).Item("TotalPayDiscount")
                        TotalPayment += PayTypeData.Rows(m).Item("TotalPay")

                        result = True
                    End If
                Next
                ' If nothing matched for this pay type, a "-" cell is written so the columns stay
                ' aligned with the header.
                If result = False Then sb = sb.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")

            Next


            sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalPayment).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            ' Both values are rounded to two decimals before comparing, so tiny floating-point
            ' residues do not show as a difference. Paid 110 against an amount of 105.7 shows
            ' 4.30. In per-transaction mode, rows that are not status 2 show "-" instead.
            If System.Math.Round(TotalAmount, 2) - System.Math.Round(TotalPayment, 2) <> 0 Then

                If DisplayReceipt = True And ShopID > 0 Then
                    If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                        sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalPayment - TotalAmount).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                    Else
                        sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>-</td>")
                    End If
                Else
                    sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalPayment - TotalAmount).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                End If
            Else
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>-</td>")
            End If

            ' The average per bill is TotalAmount1 divided by TotalBill, for example 300 over 3
            ' bills gives 100. A count of zero prints "-" instead of dividing. The per-customer
            ' average follows the same rule.
            If dtTable.Rows(j).Item("TotalBill") = 0 Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>-</td>")
            Else
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalAmount1 / dtTable.Rows(j).Item("TotalBill")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            End If
            If CloseFrontEnd = True Then
                If dtTable.Rows(j).Item("TotalCustomer") = 0 Then
                    sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>-</td>")
                Else
                    sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalAmount1 / dtTable.Rows(j).Item("TotalCustomer")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                End If

            End If
            ' There is one cell per not-in-revenue type, shown in parentheses. TotalNotInRevenue
            ' sums them for the coupon net column of this row.
            If EnableNotInRevenue = True Then
                TotalNotInRevenue = 0 : TotalPaidPackage = 0
                ' Same filter as the totals above. Outside per-transaction mode every row
                ' qualifies; inside it, only status 2 rows add to the footer accumulators.
                Dim RowInTotals As Boolean = Not (DisplayReceipt = True And ShopID > 0) OrElse CInt(dtTable.Rows(j).Item("TransactionStatusID")) = 2
                For i1 = 0 To dtNotInRevenueType.Rows.Count - 1
                    If Not IsDBNull(dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i1).Item("NotInRevenueID").ToString)) Then
                        sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>(" & CDbl(dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i1).Item("NotInRevenueID").ToString)).ToString(FormatObject.CurrencyFormat, formatter) & ")</td>")
                        TotalNotInRevenue += dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i1).Item("NotInRevenueID").ToString)
                        If RowInTotals Then TotalNotInRevenue_All(i1) += dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(i1).Item("NotInRevenueID").ToString)
                    Else
                        sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>-</td>")
                    End If
                Next

                ' The row's package amount is shown and is also added back in the coupon net
                ' column. For rows that pass the filter, it also adds to TotalDeliveryCharge for
                ' the footer.
                If Not IsDBNull(dtTable.Rows(j).Item("TotalUsedPackage")) Then
                    sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(dtTable.Rows(j).Item("TotalUsedPackage")).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                    TotalPaidPackage = dtTable.Rows(j).Item("TotalUsedPackage")
                    If RowInTotals Then TotalDeliveryCharge += dtTable.Rows(j).Item("TotalUsedPackage")
                Else
                    sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>-</td>")
                End If

            End If
            ' Net after coupons: payment minus pay discounts minus not-in-revenue plus package.
            ' For example, 110 - 10 - 20 + 5 = 85. When not-in-revenue is off, the last two terms
            ' stay zero.
            If HasCouponDiscount = True Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalPayment - TotalPayByCreditCard - TotalNotInRevenue + TotalPaidPackage).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")

            End If

            ' These two cells show the payments by pay types that are not sales, and the remainder
            ' of the row's payment after removing them. Zero shows as "-".
            If HasMemberDiscount = True Then
                If TotalPayByCredit > 0 Then
                    sb = sb.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & tmpColor & """>" & CDbl(TotalPayByCredit).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
                Else
                    sb = sb.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & tmpColor & """>-</td>")
                End If
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(TotalPayment - TotalPayByCredit).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            End If

            sb = sb.Append("</tr>")
        Next

        ' Footer row. Its cells follow the same order and conditions as the data rows, using the
        ' accumulated totals. When the table name column is shown, the label cell spans two
        ' columns to cover it.
        TotalPayByCreditMoney = 0
        sb = sb.Append("<tr bgColor=""#ebebeb"">")
        If DisplayReceipt = True And CloseFrontEnd = True And Not ShopID = 0 Then

            sb = sb.Append("<td align=""right"" colspan=""2"" class=""smallText"">" + dt1.Rows(97)(PayName) + "</td>")
        Else
            sb = sb.Append("<td align=""right"" class=""smallText"">" + dt1.Rows(97)(PayName) + "</td>")
        End If

        If DisplayReceipt = False Or (DisplayReceipt = True And ShopID = 0) Then
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(iTotalBill).ToString(FormatObject.QtyFormat, formatter) & "</td>")
        End If

        If CloseFrontEnd = True Then
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(iTotalCustomer).ToString(FormatObject.QtyFormat, formatter) & "</td>")
        End If

        sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalRetailPrice).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
        sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalDiscount).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
        sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalRetailPrice - TotalDiscount).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")

        ' In V mode, the per-bill averages use TotalAmountExVat1. In E mode they use the net
        ' amount before VAT, and the service charge is printed without its VAT.
        If DisplayReceiptVATableType = "V" Then
            TotalAmountExcl = TotalAmountExVat1

            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalServiceCharge).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            If DtPVat = True Then
                sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalExemptVAT).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            End If
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalAmountExVat1).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalVatable).ToString(FormatObject.CurrencyFormat, formatter) & "</td>") 'TotalVatable
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalVAT).ToString(FormatObject.CurrencyFormat, formatter) & "</td>") 'TotalVAT
        Else
            ' TotalServiceCharge already includes the service charge VAT, so that VAT is
            ' subtracted back out. Retail 1000, discount 50, service charge total 107 with VAT 7
            ' gives 1000 - 50 + 107 - 7 = 1050.
            TotalAmountExcl = TotalRetailPrice - TotalDiscount + TotalServiceCharge - TotalVATServiceCharge
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalServiceCharge - TotalVATServiceCharge).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            If DtPVat = True Then
                sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalExemptVAT).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            End If
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalAmountExVat1 - TotalCost).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalCost).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")

            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalAmountExVat1).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")

            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalVatable - TotalVAT).ToString(FormatObject.CurrencyFormat, formatter) & "</td>") 'TotalVatable

            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalVAT).ToString(FormatObject.CurrencyFormat, formatter) & "</td>") 'TotalVAT
        End If
        ' Each pay type's total goes into its footer cell, with "/discount" appended when its
        ' discount total is above 0. Totals of pay types whose IsSale is not 1 also add to
        ' TotalPayByCreditMoney.
        For j = 0 To PayTypeList.Rows.Count - 1

            If PayTypeList.Rows(j).Item("IsSale") = 1 Then
                tmpColor = "smallText"
            Else
                tmpColor = "smallText"
                TotalPayByCreditMoney += PayTypeTotal(j)
            End If

            TotalTotalPayByCreditMoney += PayTypeDiscountTotal(j)


            If PayTypeDiscountTotal(j) > 0 Then
                String1 = "/" & CDbl(PayTypeDiscountTotal(j)).ToString(FormatObject.CurrencyFormat, formatter)
            Else
                String1 = ""
            End If
            ' Depending on PayTypeID, some totals become popup links. Pay type 7, or ID 10 and
            ' above that is a sale but not another receipt, opens coupon_voucher.aspx. Type 2
            ' opens the credit card sale report. Types 5, 3 and 9 open report_creditmoney.aspx.
            ' All other types print plain text.
            If PayTypeList.Rows(j).Item("PayTypeID") = 7 Or (PayTypeList.Rows(j).Item("PayTypeID") >= 10 And PayTypeList.Rows(j).Item("IsSale") = 1 And PayTypeList.Rows(j).Item("IsOtherReceipt") = 0) Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """><a class=""" & tmpColor & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(j).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportLinkValue(StartDate) & "&EndDate=" & EscapeReportLinkValue(EndDate) & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeTotal(j)).ToString(FormatObject.CurrencyFormat, formatter) & String1 & "</a></td>")

            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 2 Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """><a class=""" & tmpColor & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportLinkValue(StartDate) & "&EndDate=" & EscapeReportLinkValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeTotal(j)).ToString(FormatObject.CurrencyFormat, formatter) & String1 & "</a></td>")
            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 5 Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """><a class=""" & tmpColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportLinkValue(StartDate) & "&EndDate=" & EscapeReportLinkValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeTotal(j)).ToString(FormatObject.CurrencyFormat, formatter) & String1 & "</a></td>")
            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 3 Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """><a class=""" & tmpColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportLinkValue(StartDate) & "&EndDate=" & EscapeReportLinkValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeTotal(j)).ToString(FormatObject.CurrencyFormat, formatter) & String1 & "</a></td>")
            ElseIf PayTypeList.Rows(j).Item("PayTypeID") = 9 Then
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """><a class=""" & tmpColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportLinkValue(StartDate) & "&EndDate=" & EscapeReportLinkValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(PayTypeTotal(j)).ToString(FormatObject.CurrencyFormat, formatter) & String1 & "</a></td>")
            Else
                sb = sb.Append("<td align=""right"" class=""" & tmpColor & """>" & CDbl(PayTypeTotal(j)).ToString(FormatObject.CurrencyFormat, formatter) & String1 & "</td>")
            End If
        Next
        ' The footer difference compares the amount total with the paid total only for counted
        ' rows, rounded to two decimals in the same way as each row.
        sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalPaid).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
        If System.Math.Round(TotalAmountExVat1, 2) - System.Math.Round(TotalPaid, 2) <> 0 Then
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalPaid - TotalAmountExVat1).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
        Else
            sb = sb.Append("<td align=""right"" class=""smallText"">-</td>")
        End If
        ' The footer averages divide TotalAmountExcl by the bill count and the customer count, and
        ' print "-" when the divisor is zero.
        If iTotalBill = 0 Then
            sb = sb.Append("<td align=""right"" class=""smallText"">-</td>")
        Else
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalAmountExcl / iTotalBill).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
        End If
        If CloseFrontEnd = True Then
            If iTotalCustomer = 0 Then
                sb = sb.Append("<td align=""right"" class=""smallText"">-</td>")
            Else
                sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalAmountExcl / iTotalCustomer).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            End If
        End If

        'Other Revenue
        If EnableNotInRevenue = True Then

            ' Only positive type totals print, in parentheses, and only those add to
            ' TotalNotInRevenueAll. The first type's total links to report_packagesummary.aspx.
            ' Zero or negative totals print "-".
            For i1 = 0 To dtNotInRevenueType.Rows.Count - 1

                If TotalNotInRevenue_All(i1) > 0 Then
                    If i1 = 0 Then
                        sb = sb.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportLinkValue(StartDate) & "&EndDate=" & EscapeReportLinkValue(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">(" & CDbl(TotalNotInRevenue_All(i1)).ToString(FormatObject.CurrencyFormat, formatter) & ")</a></td>")

                    Else
                        sb = sb.Append("<td align=""right"" class=""smallText"">(" & CDbl(TotalNotInRevenue_All(i1)).ToString(FormatObject.CurrencyFormat, formatter) & ")</td>")

                    End If
                    TotalNotInRevenueAll += TotalNotInRevenue_All(i1)
                Else

                    sb = sb.Append("<td align=""right"" class=""smallText"">-</td>")
                End If

            Next
            ' The summed package amounts link to report_service_package.aspx when the sum is above
            ' 0.
            If TotalDeliveryCharge > 0 Then
                sb = sb.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportLinkValue(StartDate) & "&EndDate=" & EscapeReportLinkValue(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & CDbl(TotalDeliveryCharge).ToString(FormatObject.CurrencyFormat, formatter) & "</a></td>")
            Else
                sb = sb.Append("<td align=""right"" class=""smallText"">-</td>")
            End If

        End If

        ' This is the footer version of the per-row coupon net: paid minus pay discounts minus the
        ' positive not-in-revenue totals plus packages.
        If HasCouponDiscount = True Then
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalPaid - TotalTotalPayByCreditMoney - TotalNotInRevenueAll + TotalDeliveryCharge).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
        End If

        ' This is the footer version of the per-row member cells, using the per-type totals of pay
        ' types that are not sales.
        If HasMemberDiscount = True Then
            If TotalPayByCreditMoney > 0 Then
                sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalPayByCreditMoney).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
            Else
                sb = sb.Append("<td align=""right"" class=""smallText"">-</td>")
            End If
            sb = sb.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalPaid - TotalPayByCreditMoney).ToString(FormatObject.CurrencyFormat, formatter) & "</td>")
        End If
        sb = sb.Append("</tr>")
        sb = sb.Append("</table>")

        ' Slot 0 gets the overall discount so that SaleReportSummaryNew receives it along with the
        ' per-kind slots.
        UseDiscountSummary(0) = TotalDiscount

        ' The summary block is appended only when there are data rows. An empty dtTable returns
        ' just the footer row and the closing tag.
        If dtTable.Rows.Count > 0 Then

            Dim strx As String = SaleReportSummaryNew(TotalAmountExcl, TotalRetailPrice, TotalPayAfterVAT, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, _
                                                      TotalVAT, TotalAmountExVat1, TotalOtherRevenue, PaymentResult, PayByCreditMoney, _
                                                      UseDiscountSummary, True, False, LangID, LangPath, "", objCnn)
            sb = sb.Append(strx)
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Percent-encodes a value for the query strings inside the single-quoted window.open calls,
    ''' and returns "" for Nothing. The Replace makes any apostrophe %27 in the output, so the value
    ''' cannot end the JavaScript string literal it is placed in.
    ''' </summary>
    Private Shared Function EscapeReportLinkValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return Uri.EscapeDataString(value).Replace("'", "%27")
    End Function


End Class
