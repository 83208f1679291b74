Imports BackOfficeClass.Configuration
Imports POSBackOfficeReport.BackOfficeReport
Imports POSDBSQLFront

Partial Public Class ReportV6


#Region "Front Report Module"

#Region "Order Transaction"


    ''' <summary>
    ''' Builds the body of an HTML sales-by-product report from the order lines in dtTable. The HTML
    ''' goes out through ResultString, and the function itself returns Nothing. A first pass fills
    ''' missing codes and names and totals the status-2 quantity, retail price and sale price that
    ''' later rows use as share denominators. A second pass prints the rows, adding department,
    ''' group and sale-mode subtotals wherever the next row's key changes; in the FENMENIX layout it
    ''' prints one row per product with a quantity per sale mode. With ShowSummary it queries
    ''' service charge, VAT and other income, prints the closing totals, and appends
    ''' SaleReportSummaryNew's output.
    ''' </summary>
    Function SaleReportByProduct(ByVal receiptSaleNonSaleType As Integer, ByVal BySaleMode As Boolean, ByVal forCompanyType As Integer, ByVal isAddSalePriceVATColumn As Boolean, ByVal isDisplayProductGroupAndDeptColumn As Boolean, ByVal saleModeData As DataTable, ByVal PromotionData As DataTable, ByRef GraphData As DataSet, ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As String, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal filterSaleModeID As String, ByVal dsAdditionalData As DataSet, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim strHTML As String
        Dim mCulture As System.Globalization.CultureInfo
        Dim c As Integer
        Dim nRow As Integer
        Dim allNetPriceVat As Decimal
        Dim allPriceVat As Decimal
        Dim myNetPriceVat As Decimal = 0
        Dim myVatAmount As Decimal = 0
        Dim saleModeNetPriceVat As Double
        Dim saleModePriceVat As Double
        Dim groupNetPriceVat As Decimal = 0
        Dim groupPriceVat As Decimal = 0
        Dim deptNetPriceVat As Decimal = 0
        Dim deptPriceVat As Decimal = 0
        Dim pOtherDesc As String
        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' The culture is built from FormatObject.CultureString right after the FormatParam call,
        ' so that call must stay first. Every number in the report is formatted with this culture
        ' and with FormatObject's currency, quantity, percent and numeric format strings.
        mCulture = New System.Globalization.CultureInfo(FormatObject.CultureString)

        Dim nRb As Integer
        ' Labels for subtotal and total rows are read from this table by row index. The column
        ' used is the one named by lang, so the same row index yields the label in the caller's
        ' language.
        Dim dtLang As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)
        ' Builds the column name used to pick a label from dtLang. For example, LangID 2 gives
        ' "lang2". The column must exist in dtLang for each label lookup below to succeed.
        Dim lang As String = "lang" + LangID.ToString

        Dim returntext As New System.Text.StringBuilder
        Dim myTotal As Double
        Dim RowTotalAmount As Double
        Dim totalItemQty As Double
        Dim RowTotalPrice As Double = 0
        Dim sqlstr As String
        Dim descProductGroup As String

        ' totals of the current department
        Dim deptRetailPrice As Double = 0
        Dim deptDiscount As Double = 0
        Dim deptOtherDiscount As Double = 0
        Dim deptNetTotal As Double = 0
        Dim deptQty As Double = 0

        ' totals of the current product group
        Dim groupRetailPrice As Double = 0
        Dim groupDiscount As Double = 0
        Dim groupOtherDiscount As Double = 0
        Dim groupNetTotal As Double = 0
        Dim groupQty As Double = 0

        ' totals of the current sale mode
        Dim saleModeRetailPrice As Double = 0
        Dim saleModeDiscount As Double = 0
        Dim saleModeOtherDiscount As Double = 0
        Dim saleModeNetTotal As Double = 0
        Dim saleModeQty As Double = 0

        Dim sumAllPrice As Double = 0
        Dim totalDiscount As Double = 0
        Dim totalOtherDiscount As Double = 0
        Dim totalNetSale As Double = 0
        Dim sumOpenTotal As Double = 0
        Dim ServiceChargeAmount As Double = 0
        Dim ExemptVAT As Double = 0
        ' Eight slots, indexes 0 to 7, that collect discount totals per kind and are passed to
        ' SaleReportSummaryNew. Slot 1 collects price promotion, 2 member, 3 staff, 4 coupon, 5
        ' voucher, and 6 both other-percent and each-product-other discounts. Slot 0 is filled
        ' with the grand discount total near the end.
        Dim AllPrice(7) As Double
        Dim totalNetProfit As Double = 0
        ' Row background used for every detail and department-subtotal row. Group and sale-mode
        ' subtotals use GrayBGColor instead, and headers use AdminBGColor.
        Dim rowColor As String = "white"

        Dim v As New CPreferences
        Dim dtProperty As DataTable = v.PropertyInfo(1, objCnn)
        ' CSS class applied to nearly every generated cell. Changing it here restyles the whole
        ' detail table, but not the summary cells, which name smallText directly.
        Dim temp As String = "smallText"
        ' Adds a table named "Data" to the caller's GraphData, with one row per product group
        ' written at each group break. The DataSet must not already hold a table of that name, or
        ' Tables.Add throws.
        Dim dtGraph As DataTable = GraphData.Tables.Add("Data")
        dtGraph.Columns.Add("Description")
        dtGraph.Columns.Add("Value1", GetType(Double))
        nRow = 1
        Dim misc As Double
        Dim totalQty As Double = 0
        Dim totalSalePrice As Double = 0
        Dim totalRetailPrice As Double = 0
        saleModeNetPriceVat = 0
        saleModePriceVat = 0

        ' Adds the processed flag that the FENMENIX layout uses to avoid printing one product line
        ' twice. Because the column is added to the caller's dtTable, passing the same table into
        ' a second call fails with a duplicate column name.
        dtTable.Columns.Add("AlreadyProcess", System.Type.GetType("System.Int32"))
        allNetPriceVat = 0
        allPriceVat = 0

        Dim cc As Integer
        Dim strStatus As String
        Dim nGraphData As DataRow
        Dim My_RowTotalPrice As Double
        Dim My_ProductTotalPrice As Double
        Dim sumRowTotalQty As Double
        Dim dtGroup() As DataRow
        Dim sSearch As String
        Dim j As Integer
        Dim blnHaveOrderTransactionOtherIncomeDetail As Boolean
        Dim rtEachProductComment As DataTable
        Dim txVatType As String
        Dim newTableVAT As DataTable
        Dim sumOpenPaymentTotal As Double = 0
        Dim OtherIncomeTotal As Double
        Dim sumNonVatVatTransactionTotal As Double = 0
        Dim ServiceChargeVATAmount As Double
        Dim OtherIncomeResult As String
        Dim summary As DataTable
        Dim other_desc As String
        Dim vatSetting As String
        Dim OtherIncomeDetail As DataTable
        Dim TotalVATTransactionRec As DataTable
        Dim rtEachProductCommentResult As DataTable
        Dim i As Integer

        ' The first pass must finish before any row is printed. Every share column divides by
        ' totalQty, totalRetailPrice or totalSalePrice, and those totals are only complete once
        ' all rows are summed.
        For i = 0 To dtTable.Rows.Count - 1
            ' Only rows with TransactionStatusID 2 feed the grand totals. Rows of any other status
            ' are still printed, but their values never enter the denominators.
            If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                If Not IsDBNull(dtTable.Rows(i)("SalePrice")) Then
                    totalSalePrice += dtTable.Rows(i)("SalePrice")
                End If
                If Not IsDBNull(dtTable.Rows(i)("TotalRetailPrice")) Then
                    totalRetailPrice += dtTable.Rows(i)("TotalRetailPrice")
                End If
                ' VAT totals skip rows whose ProductSettype is negative, except -4; those are the
                ' same rows that print a zero price later. For VATType 1 the net is the retail
                ' price less its VAT, for example 107 less 7 gives 100. Every other VAT type uses
                ' the full retail price as the net.
                If isAddSalePriceVATColumn AndAlso Not ((dtTable.Rows(i)("ProductSettype") < 0) And (dtTable.Rows(i)("ProductSettype") <> -4)) Then
                    allPriceVat += dtTable.Rows(i)("TotalRetailPriceVAT")
                    Select Case dtTable.Rows(i)("VATType")
                        Case 1
                            allNetPriceVat += dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalRetailPriceVAT")
                        Case Else
                            allNetPriceVat += dtTable.Rows(i)("TotalRetailPrice")
                    End Select
                End If
                ' The Amount field is added without a null check, unlike the price fields, so
                ' status-2 rows must carry a quantity.
                totalQty += dtTable.Rows(i)("Amount")
            End If
            ' Fills missing codes and names in place, so the caller's dtTable comes back changed.
            ' A missing name takes OtherFoodName, or "-" if that is also missing. The FENMENIX
            ' branch later compares codes and names in Select filters, which rely on these filled
            ' values.
            If IsDBNull(dtTable.Rows(i)("ProductCode")) Then
                dtTable.Rows(i)("ProductCode") = ""
            End If
            If IsDBNull(dtTable.Rows(i)("ProductName")) Then
                If Not IsDBNull(dtTable.Rows(i)("OtherFoodName")) Then
                    dtTable.Rows(i)("ProductName") = dtTable.Rows(i)("OtherFoodName")
                Else
                    dtTable.Rows(i)("ProductName") = "-"
                End If
            End If
            ' Every row starts unprocessed. Only the FENMENIX branch reads or sets this flag
            ' afterwards.
            dtTable.Rows(i)("AlreadyProcess") = 0
        Next

        ' Chooses between two layouts. The standard layout prints each line with its own prices.
        ' The FENMENIX layout merges matching lines across sale modes into one row, with a
        ' quantity column per sale mode taken from saleModeData.
        If forCompanyType <> FORCOMPANY_FENMENIX Then
            ' Column counts for the standard layout. c is the full row width, nRb is the label
            ' span of subtotal rows, and cc is the label span of summary rows. The base is 12
            ' columns: number, code, name, unit price, qty, qty share, retail, retail share,
            ' discount, net, net share and VAT letter. With both optional flags on, c is 16, nRb
            ' is 6 and cc is 13.
            c = 12
            nRb = 4
            cc = 9
            If isAddSalePriceVATColumn Then
                c += 2
                cc += 2
            End If

            If isDisplayProductGroupAndDeptColumn Then
                nRb += 2
                c += 2
                cc += 2
            End If

            ' The subtotal logic compares each row with the next one. It therefore assumes dtTable
            ' is ordered so that rows of the same sale mode, product group and department sit next
            ' to each other.
            For i = 0 To dtTable.Rows.Count - 1
                ' The first sale-mode banner is written here. Each later banner is written at a
                ' sale-mode break, after the previous mode's summary row.
                If BySaleMode AndAlso i = 0 Then
                    returntext = returntext.Append("<tr><td align=""center"" colspan=""" & c & """ class=""smallboldtext"" bgColor=""#ffe4b5"">" + dtTable.Rows(i)("SaleModeName") + "</td></tr>")
                End If
                ' When group and department have no columns of their own, a "group :: department"
                ' header row stands in for them. It is written here for the first row and again at
                ' each department or sale-mode change.
                If i = 0 AndAlso Not isDisplayProductGroupAndDeptColumn Then
                    descProductGroup = dtTable.Rows(i)("ProductGroupName") + " :: " + dtTable.Rows(i)("ProductDeptName")
                    returntext = returntext.Append("<tr><td colspan=""" & c & """ class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & descProductGroup & "</td></tr>")
                End If

                returntext = returntext.Append("<tr bgColor=""" & rowColor & """>")
                ' nRow numbers lines within a department. It restarts at 1 after each department
                ' subtotal.
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & nRow.ToString & ")</td>")
                If isDisplayProductGroupAndDeptColumn Then
                    returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("ProductGroupName") & "</td>")
                    returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("ProductDeptName") & "</td>")
                End If

                If Not IsDBNull(dtTable.Rows(i)("ProductCode")) Then
                    returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("ProductCode") & "</td>")
                Else
                    returntext = returntext.Append("<td align=""left"" class=""" & temp & """>-</td>")
                End If

                ' Surcharge or Discount or OpenProduct
                If dtTable.Rows(i)("ProductSettype") < 0 Then
                    pOtherDesc = "**"
                ElseIf dtTable.Rows(i)("OrderStatusID") = 5 Then
                    pOtherDesc = "*"
                ElseIf Not IsDBNull(dtTable.Rows(i)("ProductIDLink")) Then
                    pOtherDesc = "**"
                Else
                    pOtherDesc = ""
                End If

                If Not IsDBNull(dtTable.Rows(i)("ProductName")) Then
                    returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("ProductName") + pOtherDesc & "</td>")
                ElseIf Not IsDBNull(dtTable.Rows(i)("OtherFoodName")) Then
                    returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("OtherFoodName") & "</td>")
                Else
                    returntext = returntext.Append("<td align=""left"" class=""" & temp & """>-</td>")
                End If

                ' Quantities count toward the department, group and sale-mode subtotals only for
                ' status-2 rows. The quantity cell itself shows the row's amount whatever its
                ' status.
                If Not IsDBNull(dtTable.Rows(i)("Amount")) Then
                    totalItemQty = CDbl(dtTable.Rows(i)("Amount"))
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        deptQty += totalItemQty
                        groupQty += totalItemQty
                        saleModeQty += totalItemQty
                    End If
                Else
                    totalItemQty = 0
                End If

                If Not IsDBNull(dtTable.Rows(i)("TotalRetailPrice")) Then
                    ' Rows with a negative set type other than -4 show a zero price and are left
                    ' out of every price subtotal. Their quantity is still printed and counted.
                    If (dtTable.Rows(i)("ProductSettype") < 0) And (dtTable.Rows(i)("ProductSettype") <> -4) Then
                        RowTotalPrice = 0
                    Else
                        RowTotalPrice = CDbl(dtTable.Rows(i)("TotalRetailPrice"))
                    End If

                    ' Unit price is the line's retail total divided by its quantity. For example,
                    ' 150 over 3 gives 50. A zero quantity prints 0 instead of dividing.
                    If totalItemQty <> 0 Then RowTotalAmount = RowTotalPrice / totalItemQty Else RowTotalAmount = 0
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & RowTotalAmount.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    If totalItemQty > 0 Then
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & totalItemQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        ' The quantity share is this row's amount over the status-2 total quantity
                        ' from the first pass. For example, 3 of 60 gives the ratio 0.05, which
                        ' the percent format string then renders.
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (totalItemQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    Else
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>-</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>-</td>")
                    End If

                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & RowTotalPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")

                    ' The optional net and VAT cells use the same rule as the first pass, so a
                    ' row's cells add up to the grand total columns. VATType 1 subtracts
                    ' TotalRetailPriceVAT from the retail price. Other types keep the full retail
                    ' price. Excluded set types show zeros.
                    If isAddSalePriceVATColumn Then
                        If (dtTable.Rows(i)("ProductSettype") < 0) And (dtTable.Rows(i)("ProductSettype") <> -4) Then
                            myNetPriceVat = 0
                            myVatAmount = 0
                        Else
                            myVatAmount = CDec(dtTable.Rows(i)("TotalRetailPriceVAT"))
                            Select Case dtTable.Rows(i)("VATType")
                                Case 1
                                    myNetPriceVat = CDec(dtTable.Rows(i)("TotalRetailPrice") - myVatAmount)
                                Case Else
                                    myNetPriceVat = CDec(dtTable.Rows(i)("TotalRetailPrice"))
                            End Select
                        End If
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & myNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & myVatAmount.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    End If

                    ' Retail share is measured against totalRetailPrice. That total includes every
                    ' status-2 row, even set types whose price is printed here as zero.
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (RowTotalPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")

                    ' Retail and VAT amounts go into the department, group and sale-mode subtotals
                    ' at the same time. Status-2 rows with a valid set type also go into
                    ' sumAllPrice, which is later passed to SaleReportSummaryNew.
                    If (dtTable.Rows(i)("TransactionStatusID") = 2) And ((dtTable.Rows(i)("ProductSettype") >= 0) Or (dtTable.Rows(i)("ProductSettype") = -4)) Then
                        deptRetailPrice += dtTable.Rows(i)("TotalRetailPrice")
                        sumAllPrice += dtTable.Rows(i)("TotalRetailPrice")
                        groupRetailPrice += dtTable.Rows(i)("TotalRetailPrice")
                        saleModeRetailPrice += dtTable.Rows(i)("TotalRetailPrice")

                        If isAddSalePriceVATColumn Then
                            deptNetPriceVat += myNetPriceVat
                            deptPriceVat += myVatAmount
                            groupNetPriceVat += myNetPriceVat
                            groupPriceVat += myVatAmount
                            saleModeNetPriceVat += myNetPriceVat
                            saleModePriceVat += myVatAmount
                        End If
                    End If
                Else
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    If totalItemQty > 0 Then
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & totalItemQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (totalItemQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    Else
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>-</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>-</td>")
                    End If

                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    If isAddSalePriceVATColumn Then
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    End If
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    ' Both are cleared so the net column computed further down starts from zero
                    ' for this row. Otherwise the previous row's price would carry over.
                    RowTotalAmount = 0
                    RowTotalPrice = 0
                End If

                ' myTotal is the line-level discount, retail price less sale price. For example,
                ' 100 less 90 gives 10. It needs both prices present and a valid set type;
                ' otherwise it is 0.
                If Not IsDBNull(dtTable.Rows(i)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(i)("TotalPrice")) And ((dtTable.Rows(i)("ProductSettype") >= 0) Or (dtTable.Rows(i)("ProductSettype") = -4)) Then
                    myTotal = CDbl(dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice"))
                    ' Only status-2 discounts roll into the department, group, sale-mode and grand
                    ' discount totals. The cell still shows myTotal for other statuses.
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        deptDiscount += dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")
                        totalDiscount += dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")
                        groupDiscount += dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")
                        saleModeDiscount += dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")
                    End If
                Else
                    myTotal = 0
                End If

                '-----------------------Total Discount-----------
                misc = 0
                If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(i)("MemberDiscount")) Then
                        misc += dtTable.Rows(i)("MemberDiscount")
                        AllPrice(2) += dtTable.Rows(i)("MemberDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(i)("StaffDiscount")) Then
                        misc += dtTable.Rows(i)("StaffDiscount")
                        AllPrice(3) += dtTable.Rows(i)("StaffDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(i)("CouponDiscount")) Then
                        misc += dtTable.Rows(i)("CouponDiscount")
                        AllPrice(4) += dtTable.Rows(i)("CouponDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(i)("OtherPercentDiscount")) Then
                        misc += dtTable.Rows(i)("OtherPercentDiscount")
                        AllPrice(6) += dtTable.Rows(i)("OtherPercentDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(i)("EachProductOtherDiscount")) Then
                        misc += dtTable.Rows(i)("EachProductOtherDiscount")
                        AllPrice(6) += dtTable.Rows(i)("EachProductOtherDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(i)("VoucherDiscount")) Then
                        misc += dtTable.Rows(i)("VoucherDiscount")
                        AllPrice(5) += dtTable.Rows(i)("VoucherDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(i)("PricePromotionDiscount")) Then
                        misc += dtTable.Rows(i)("PricePromotionDiscount")
                        AllPrice(1) += dtTable.Rows(i)("PricePromotionDiscount")
                    End If

                    deptOtherDiscount += misc
                    totalOtherDiscount += misc
                    groupOtherDiscount += misc
                    saleModeOtherDiscount += misc
                End If

                ' Discount cell is misc + myTotal, and net is the row price less both. For
                ' example, retail 100, sale price 90 and member discount 5 give a discount of 15
                ' and a net of 85. The net share divides 85 by totalSalePrice.
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (misc + myTotal).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (RowTotalPrice - misc - myTotal).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & ((RowTotalPrice - misc - myTotal) / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")

                ' Nets of valid set types go to the department, group, sale-mode and grand net
                ' totals when the status is 2. For any other status the net goes to
                ' totalNetProfit, which is passed to SaleReportSummaryNew.
                If (dtTable.Rows(i)("ProductSettype") >= 0) Or (dtTable.Rows(i)("ProductSettype") = -4) Then
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        deptNetTotal += RowTotalPrice - misc - myTotal
                        totalNetSale += RowTotalPrice - misc - myTotal
                        groupNetTotal += RowTotalPrice - misc - myTotal
                        saleModeNetTotal += RowTotalPrice - misc - myTotal
                    Else
                        totalNetProfit += RowTotalPrice - misc - myTotal
                    End If
                End If

                ' VAT letter: 0 prints N, 1 prints V, and any other value prints E.
                If dtTable.Rows(i)("VATType") = 0 Then
                    strStatus = "N"
                ElseIf dtTable.Rows(i)("VATType") = 1 Then
                    strStatus = "V"
                Else
                    strStatus = "E"
                End If
                returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & strStatus & "</td>")
                returntext = returntext.Append("</tr>")

                ' <-------------------manage print--------------->
                nRow = nRow + 1

                ' Subtotals are only written here when a next row exists to compare against. The
                ' last department, group and sale mode are closed after the loop.
                If i < dtTable.Rows.Count - 1 Then
                    ' Department break. The department subtotal row is written, then line
                    ' numbering and the department accumulators restart. The check is skipped when
                    ' group and department are shown as columns, because that layout has no
                    ' department subtotals.
                    If dtTable.Rows(i + 1)("ProductDeptCode") <> dtTable.Rows(i)("ProductDeptCode") AndAlso Not isDisplayProductGroupAndDeptColumn Then
                        returntext = returntext.Append("<tr bgColor=""" & rowColor & """>")
                        returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(FORCOMPANY_LANLAVEL)(lang) + " " + dtTable.Rows(i)("ProductDeptName") + "</td>")
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & deptQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        If isAddSalePriceVATColumn Then
                            returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                            returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        End If
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptDiscount + deptOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td></td></tr>")

                        nRow = 1
                        deptDiscount = 0
                        deptOtherDiscount = 0
                        deptNetTotal = 0
                        deptRetailPrice = 0
                        deptQty = 0
                        deptNetPriceVat = 0
                        deptPriceVat = 0
                    End If

                    ' Group break. Besides closing the group, it clears the department
                    ' accumulators again. This matters when the group code changes while the
                    ' department code stays the same, because then the department branch above did
                    ' not run.
                    If dtTable.Rows(i + 1)("ProductGroupCode") <> dtTable.Rows(i)("ProductGroupCode") AndAlso Not isDisplayProductGroupAndDeptColumn Then
                        returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                        returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(89)(lang) + " " + dtTable.Rows(i)("ProductGroupName") + dtLang.Rows(FORCOMPANY_FENMENIX)(lang) + "</td>")
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & groupQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        If isAddSalePriceVATColumn Then
                            returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                            returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        End If
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupDiscount + groupOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td></td></tr>")

                        ' Adds one graph point per group: its net as a percentage of
                        ' totalSalePrice. For example, 250 of 1000 gives 25. The value is
                        ' formatted with NumericFormat and then stored in the Double column.
                        nGraphData = dtGraph.NewRow
                        nGraphData("Description") = dtTable.Rows(i)("ProductGroupName")
                        nGraphData("Value1") = (groupNetTotal / totalSalePrice * 100).ToString(FormatObject.NumericFormat, mCulture)
                        dtGraph.Rows.Add(nGraphData)

                        groupDiscount = 0
                        groupOtherDiscount = 0
                        groupNetTotal = 0
                        groupRetailPrice = 0
                        groupQty = 0
                        groupNetPriceVat = 0
                        groupPriceVat = 0
                        deptDiscount = 0
                        deptOtherDiscount = 0
                        deptNetTotal = 0
                        deptRetailPrice = 0
                        deptQty = 0
                        deptNetPriceVat = 0
                        deptPriceVat = 0
                    End If

                    ' <------------------Summary By SaleMode------------------>
                    If BySaleMode AndAlso dtTable.Rows(i + 1)("SaleMode") <> dtTable.Rows(i)("SaleMode") Then
                        returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                        returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + "Summary for Sale Mode " + dtTable.Rows(i)("SaleModeName") + "</td>")
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & saleModeQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        If isAddSalePriceVATColumn Then
                            returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                            returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModePriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        End If
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeDiscount + saleModeOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td></td></tr>")
                        returntext = returntext.Append("<tr><td align=""center"" colspan=""" & c & """ class=""smallboldtext"" bgColor=""#ffe4b5"">" + dtTable.Rows(i + 1)("SaleModeName") + "</td></tr>")

                        saleModeDiscount = 0
                        saleModeOtherDiscount = 0
                        saleModeNetPriceVat = 0
                        saleModePriceVat = 0
                        saleModeNetTotal = 0
                        saleModeRetailPrice = 0
                        saleModeQty = 0
                        groupDiscount = 0
                        groupOtherDiscount = 0
                        groupNetTotal = 0
                        groupRetailPrice = 0
                        groupQty = 0
                        groupNetPriceVat = 0
                        groupPriceVat = 0
                        deptDiscount = 0
                        deptOtherDiscount = 0
                        deptNetTotal = 0
                        deptRetailPrice = 0
                        deptQty = 0
                        deptNetPriceVat = 0
                        deptPriceVat = 0
                    End If

                    ' A new "group :: department" header is needed after a department change, and
                    ' also after a sale-mode change when BySaleMode is set. The header shows the
                    ' next row's names.
                    If Not isDisplayProductGroupAndDeptColumn AndAlso (dtTable.Rows(i + 1)("ProductDeptCode") <> dtTable.Rows(i)("ProductDeptCode") Or (dtTable.Rows(i + 1)("SaleMode") <> dtTable.Rows(i)("SaleMode") And BySaleMode)) Then
                        descProductGroup = dtTable.Rows(i + 1)("ProductGroupName") + " :: " + dtTable.Rows(i + 1)("ProductDeptName")
                        returntext = returntext.Append("<tr><td colspan=""" & c & """ class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & descProductGroup & "</td></tr>")
                    End If
                End If
            Next
        Else
            ' The FENMENIX layout adds one quantity column per sale mode and has no VAT or
            ' group/department columns. With 3 sale modes, c is 14, nRb is 6 and cc is 11.
            c = 11 + saleModeData.Rows.Count
            nRb = 3 + saleModeData.Rows.Count
            cc = 8 + saleModeData.Rows.Count

            For i = 0 To dtTable.Rows.Count - 1
                If BySaleMode AndAlso i = 0 Then
                    returntext = returntext.Append("<tr><td align=""center"" colspan=""" & c & """ class=""smallboldtext"" bgColor=""#ffe4b5"">" + dtTable.Rows(i)("SaleModeName") + "</td></tr>")
                End If
                If i = 0 Then
                    returntext = returntext.Append("<tr><td colspan=""" & c & """ class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(i)("ProductGroupName") + " :: " + dtTable.Rows(i)("ProductDeptName") + "</td></tr>")
                End If
                ' Only rows not yet merged into an earlier product row are printed. The break
                ' checks further down still run for every row, so subtotals close correctly even
                ' when a merged row is skipped.
                If dtTable.Rows(i)("AlreadyProcess") = 0 Then
                    returntext = returntext.Append("<tr bgColor=""" & rowColor & """>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & nRow.ToString & ")</td>")

                    If Not IsDBNull(dtTable.Rows(i)("ProductCode")) Then
                        returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("ProductCode") & "</td>")
                    Else
                        returntext = returntext.Append("<td align=""left"" class=""" & temp & """>-</td>")
                    End If

                    ' Surcharge or Discount or OpenProduct
                    If dtTable.Rows(i)("ProductSettype") < 0 Then
                        pOtherDesc = "**"
                    ElseIf dtTable.Rows(i)("OrderStatusID") = 5 Then
                        pOtherDesc = "*"
                    ElseIf Not IsDBNull(dtTable.Rows(i)("ProductIDLink")) Then
                        pOtherDesc = "**"
                    Else
                        pOtherDesc = ""
                    End If

                    If Not IsDBNull(dtTable.Rows(i)("ProductName")) Then
                        returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("ProductName") + pOtherDesc & "</td>")
                    ElseIf Not IsDBNull(dtTable.Rows(i)("OtherFoodName")) Then
                        returntext = returntext.Append("<td align=""left"" class=""" & temp & """>" & dtTable.Rows(i)("OtherFoodName") & "</td>")
                    Else
                        returntext = returntext.Append("<td align=""left"" class=""" & temp & """>-</td>")
                    End If

                    My_ProductTotalPrice = 0
                    My_RowTotalPrice = 0
                    sumRowTotalQty = 0

                    ' One quantity cell per sale mode, in saleModeData order. Each cell holds the
                    ' quantity of the first row matching the same code, set type, VAT type, order
                    ' status, name and link in that sale mode, or 0 if no row matches.
                    For j = 0 To saleModeData.Rows.Count - 1
                        ' An empty name selects rows with null code and null name, since the
                        ' filter cannot compare with an empty literal.
                        If dtTable.Rows(i)("ProductName") = "" Then
                            sSearch = "ProductCode IS NULL AND ProductSetType=" & dtTable.Rows(i)("ProductSetType").ToString & " AND SaleMode=" & saleModeData.Rows(j)("SaleModeID").ToString & " AND VATType=" & dtTable.Rows(i)("VATType").ToString & " AND OrderStatusID=" & dtTable.Rows(i)("OrderStatusID").ToString & " AND ProductName IS NULL"
                        Else
                            ' Single quotes in the name are doubled so the name can sit inside a
                            ' quoted DataTable.Select literal without ending it early.
                            sSearch = Replace(dtTable.Rows(i)("ProductName"), "'", "''", 1, -1, CompareMethod.Binary).ToString
                            sSearch = "ProductCode='" & dtTable.Rows(i)("ProductCode").ToString & "' AND ProductSetType=" & dtTable.Rows(i)("ProductSetType").ToString & " AND SaleMode=" & saleModeData.Rows(j)("SaleModeID").ToString & " AND VATType=" & dtTable.Rows(i)("VATType").ToString & " AND OrderStatusID=" & dtTable.Rows(i)("OrderStatusID").ToString & " AND ProductName='" & sSearch & "'"
                        End If

                        ' in new version IDLink can related to same product from same IDLink
                        If Not IsDBNull(dtTable.Rows(i)("ProductIDLink")) Then
                            sSearch = sSearch & "AND ProductIDLink=" & dtTable.Rows(i)("ProductIDLink").ToString & " "
                        Else
                            sSearch &= "AND ProductIDLink IS NULL "
                        End If

                        ' Select searches the whole dtTable, not only the rows after i. A matching
                        ' row anywhere in the table can therefore be merged into this product row.
                        dtGroup = dtTable.Select(sSearch)

                        totalItemQty = 0
                        If dtGroup.Length > 0 Then
                            ' Only the first match is consumed and marked. Any further matches
                            ' keep AlreadyProcess 0, so they get their own row when the outer loop
                            ' reaches them.
                            dtGroup(0)("AlreadyProcess") = 1
                            totalItemQty = CDbl(dtGroup(0)("Amount"))
                            sumRowTotalQty += totalItemQty
                            If Not IsDBNull(dtGroup(0)("TotalRetailPrice")) And Not IsDBNull(dtGroup(0)("TotalPrice")) Then

                                ' For a status-2 line with a valid set type, the retail price goes
                                ' to My_ProductTotalPrice. The line discount plus every non-null
                                ' extra discount goes to My_RowTotalPrice. For example, retail
                                ' 100, sale price 90 and staff discount 5 add 100 and 15.
                                If dtGroup(0)("TransactionStatusID") = 2 And ((dtGroup(0)("ProductSettype") >= 0) Or (dtGroup(0)("ProductSettype") = -4)) Then
                                    My_ProductTotalPrice += dtGroup(0)("TotalRetailPrice")
                                    My_RowTotalPrice += dtGroup(0)("TotalRetailPrice") - dtGroup(0)("TotalPrice")
                                    If Not IsDBNull(dtGroup(0)("MemberDiscount")) Then
                                        My_RowTotalPrice += dtGroup(0)("MemberDiscount")
                                        AllPrice(2) += dtGroup(0)("MemberDiscount")
                                    End If
                                    If Not IsDBNull(dtGroup(0)("StaffDiscount")) Then
                                        My_RowTotalPrice += dtGroup(0)("StaffDiscount")
                                        AllPrice(3) += dtGroup(0)("StaffDiscount")
                                    End If
                                    If Not IsDBNull(dtGroup(0)("CouponDiscount")) Then
                                        My_RowTotalPrice += dtGroup(0)("CouponDiscount")
                                        AllPrice(4) += dtGroup(0)("CouponDiscount")
                                    End If
                                    If Not IsDBNull(dtGroup(0)("OtherPercentDiscount")) Then
                                        My_RowTotalPrice += dtGroup(0)("OtherPercentDiscount")
                                        AllPrice(6) += dtGroup(0)("OtherPercentDiscount")
                                    End If
                                    If Not IsDBNull(dtGroup(0)("EachProductOtherDiscount")) Then
                                        My_RowTotalPrice += dtGroup(0)("EachProductOtherDiscount")
                                        AllPrice(6) += dtGroup(0)("EachProductOtherDiscount")
                                    End If
                                    If Not IsDBNull(dtGroup(0)("VoucherDiscount")) Then
                                        My_RowTotalPrice += dtGroup(0)("VoucherDiscount")
                                        AllPrice(5) += dtGroup(0)("VoucherDiscount")
                                    End If
                                    If Not IsDBNull(dtGroup(0)("PricePromotionDiscount")) Then
                                        My_RowTotalPrice += dtGroup(0)("PricePromotionDiscount")
                                        AllPrice(1) += dtGroup(0)("PricePromotionDiscount")
                                    End If

                                Else
                                    ' Lines of other statuses are not shown in the price cells.
                                    ' Their net after all discounts goes to totalNetProfit, and
                                    ' invalid set types contribute 0.
                                    RowTotalPrice = 0
                                    If Not IsDBNull(dtGroup(0)("TotalRetailPrice")) And Not IsDBNull(dtGroup(0)("TotalPrice")) Then
                                        If (dtGroup(0)("ProductSettype") >= 0) Or (dtGroup(0)("ProductSettype") = -4) Then
                                            RowTotalPrice = CDbl(dtGroup(0)("TotalRetailPrice") - dtGroup(0)("TotalPrice"))

                                            '--------------------Total Discount------------
                                            If Not IsDBNull(dtGroup(0)("MemberDiscount")) Then
                                                RowTotalPrice -= dtGroup(0)("MemberDiscount")
                                            End If

                                            If Not IsDBNull(dtGroup(0)("StaffDiscount")) Then
                                                RowTotalPrice -= dtGroup(0)("StaffDiscount")
                                            End If

                                            If Not IsDBNull(dtGroup(0)("CouponDiscount")) Then
                                                RowTotalPrice -= dtGroup(0)("CouponDiscount")
                                            End If

                                            If Not IsDBNull(dtGroup(0)("OtherPercentDiscount")) Then
                                                RowTotalPrice -= dtGroup(0)("OtherPercentDiscount")
                                            End If

                                            If Not IsDBNull(dtGroup(0)("EachProductOtherDiscount")) Then
                                                RowTotalPrice -= dtGroup(0)("EachProductOtherDiscount")
                                            End If

                                            If Not IsDBNull(dtGroup(0)("VoucherDiscount")) Then
                                                RowTotalPrice -= dtGroup(0)("VoucherDiscount")
                                            End If

                                            If Not IsDBNull(dtGroup(0)("PricePromotionDiscount")) Then
                                                RowTotalPrice -= dtGroup(0)("PricePromotionDiscount")
                                            End If

                                        End If
                                        totalNetProfit += RowTotalPrice
                                    End If
                                End If

                            End If

                        End If

                        ' The quantity cell is written for every sale mode, including those with
                        ' no match, so every row keeps the width set in c.
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & totalItemQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                    Next j

                    ' The merged row's totals are added to the department, group and sale-mode
                    ' subtotals only after all sale modes are scanned. In this layout line
                    ' discounts are folded into the "other" discount accumulators, so
                    ' totalDiscount and the department and group discount accumulators stay 0.
                    deptQty += sumRowTotalQty
                    groupQty += sumRowTotalQty
                    saleModeQty += sumRowTotalQty

                    deptOtherDiscount += My_RowTotalPrice
                    totalOtherDiscount += My_RowTotalPrice
                    groupOtherDiscount += My_RowTotalPrice
                    saleModeOtherDiscount += My_RowTotalPrice

                    deptRetailPrice += My_ProductTotalPrice
                    sumAllPrice += My_ProductTotalPrice
                    groupRetailPrice += My_ProductTotalPrice
                    saleModeRetailPrice += My_ProductTotalPrice

                    ' Net equals retail price less all discounts. For example, 100 less 15 gives
                    ' 85. The same value is printed in the net cell below.
                    deptNetTotal += My_ProductTotalPrice - My_RowTotalPrice
                    totalNetSale += My_ProductTotalPrice - My_RowTotalPrice
                    groupNetTotal += My_ProductTotalPrice - My_RowTotalPrice
                    saleModeNetTotal += My_ProductTotalPrice - My_RowTotalPrice

                    If sumRowTotalQty > 0 Then
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & sumRowTotalQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (sumRowTotalQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    Else
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>-</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>-</td>")
                    End If

                    ' The retail share divides by totalRetailPrice and the net share by
                    ' totalSalePrice. Both come from the first pass.
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & My_ProductTotalPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (My_ProductTotalPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & My_RowTotalPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (My_ProductTotalPrice - My_RowTotalPrice).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & ((My_ProductTotalPrice - My_RowTotalPrice) / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")

                    If dtTable.Rows(i)("VATType") = 0 Then
                        strStatus = "N"
                    ElseIf dtTable.Rows(i)("VATType") = 1 Then
                        strStatus = "V"
                    Else
                        strStatus = "E"
                    End If
                    returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & strStatus & "</td>")

                    returntext = returntext.Append("</tr>")
                    nRow = nRow + 1
                End If

                ' The break handling matches the standard layout but has no VAT cells. Department
                ' and group subtotals are always written here, because this layout never shows
                ' group and department as columns.
                If i < dtTable.Rows.Count - 1 Then
                    If dtTable.Rows(i + 1)("ProductDeptCode") <> dtTable.Rows(i)("ProductDeptCode") Then
                        returntext = returntext.Append("<tr bgColor=""" & rowColor & """>")
                        returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(FORCOMPANY_LANLAVEL)(lang) + " " + dtTable.Rows(i)("ProductDeptName") + "</td>")
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & deptQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptDiscount + deptOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td></td></tr>")

                        nRow = 1
                        deptDiscount = 0
                        deptOtherDiscount = 0
                        deptNetTotal = 0
                        deptRetailPrice = 0
                        deptQty = 0
                    End If

                    If dtTable.Rows(i + 1)("ProductGroupCode") <> dtTable.Rows(i)("ProductGroupCode") Then
                        returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                        returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(89)(lang) + " " + dtTable.Rows(i)("ProductGroupName") + dtLang.Rows(FORCOMPANY_FENMENIX)(lang) + "</td>")
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & groupQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupDiscount + groupOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td></td></tr>")

                        nGraphData = dtGraph.NewRow
                        nGraphData("Description") = dtTable.Rows(i)("ProductGroupName")
                        nGraphData("Value1") = (groupNetTotal / totalSalePrice * 100).ToString(FormatObject.NumericFormat, mCulture)
                        dtGraph.Rows.Add(nGraphData)

                        groupDiscount = 0
                        groupOtherDiscount = 0
                        groupNetTotal = 0
                        groupRetailPrice = 0
                        groupQty = 0
                        deptDiscount = 0
                        deptOtherDiscount = 0
                        deptNetTotal = 0
                        deptRetailPrice = 0
                        deptQty = 0
                    End If

                    If BySaleMode AndAlso dtTable.Rows(i + 1)("SaleMode") <> dtTable.Rows(i)("SaleMode") Then
                        returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                        returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + "Summary for Sale Mode " + dtTable.Rows(i)("SaleModeName") + "</td>")
                        returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & saleModeQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeDiscount + saleModeOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td></td></tr>")
                        returntext = returntext.Append("<tr><td align=""center"" colspan=""" & c & """ class=""smallboldtext"" bgColor=""#ffe4b5"">" + dtTable.Rows(i + 1)("SaleModeName") + "</td></tr>")

                        saleModeDiscount = 0
                        saleModeOtherDiscount = 0
                        saleModeNetPriceVat = 0
                        saleModePriceVat = 0
                        saleModeNetTotal = 0
                        saleModeRetailPrice = 0
                        saleModeQty = 0
                        groupDiscount = 0
                        groupOtherDiscount = 0
                        groupNetTotal = 0
                        groupRetailPrice = 0
                        groupQty = 0
                        deptDiscount = 0
                        deptOtherDiscount = 0
                        deptNetTotal = 0
                        deptRetailPrice = 0
                        deptQty = 0
                    End If

                    If dtTable.Rows(i + 1)("ProductDeptCode") <> dtTable.Rows(i)("ProductDeptCode") Or (dtTable.Rows(i + 1)("SaleMode") <> dtTable.Rows(i)("SaleMode") And BySaleMode) Then
                        returntext = returntext.Append("<tr><td colspan=""" & c & """ class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(i + 1)("ProductGroupName") + " :: " + dtTable.Rows(i + 1)("ProductDeptName") + "</td></tr>")
                    End If
                End If
            Next
        End If

        ' Closes the last department, group and sale mode, then writes the grand total row. These
        ' were not closed inside the loop because no following row triggered them.
        If nRow > 0 Then
            If Not isDisplayProductGroupAndDeptColumn Then
                returntext = returntext.Append("<tr bgColor=""" & rowColor & """>")

                ' After the For loop, i equals dtTable.Rows.Count. So i - 1 is the last row, and i
                ' > 0 means the table had at least one row to take the department name from.
                If i > 0 Then
                    returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(FORCOMPANY_LANLAVEL)(lang) + " " + dtTable.Rows(i - 1)("ProductDeptName") + "</td>")
                Else
                    returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" & temp & """></td>")
                End If

                returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & deptQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                If isAddSalePriceVATColumn Then
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                End If
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptDiscount + deptOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & deptNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (deptNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td></td></tr>")
            End If

            ' Guards every i - 1 lookup below. An empty dtTable produces the department subtotal
            ' row but no group, sale-mode or grand total rows.
            If dtTable.Rows.Count > 0 Then

                ' Summary By Group
                nGraphData = dtGraph.NewRow
                nGraphData("Description") = dtTable.Rows(i - 1)("ProductGroupName")
                nGraphData("Value1") = (groupNetTotal / totalSalePrice * 100).ToString(FormatObject.NumericFormat, mCulture)
                dtGraph.Rows.Add(nGraphData)

                If Not isDisplayProductGroupAndDeptColumn Then
                    returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                    returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(89)(lang) + " " + dtTable.Rows(i - 1)("ProductGroupName") + dtLang.Rows(FORCOMPANY_FENMENIX)(lang) + "</td>")
                    returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & groupQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    If isAddSalePriceVATColumn Then
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    End If
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupDiscount + groupOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & groupNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (groupNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td></td></tr>")
                End If

                If BySaleMode Then
                    returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                    returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + "Summary for Sale Mode " + dtTable.Rows(i - 1)("SaleModeName") + "</td>")
                    returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & saleModeQty.ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    If isAddSalePriceVATColumn Then
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                        returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModePriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    End If
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeDiscount + saleModeOtherDiscount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & saleModeNetTotal.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (saleModeNetTotal / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td></td></tr>")
                End If

                ' --------------------------- total summary --------------------------------
                returntext = returntext.Append("<tr><td colspan=""" & c & """ height=""5""></td></tr>")
                returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                returntext = returntext.Append("<td colspan=""" & nRb & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(FORCOMPANY_GREYHOUND)(lang) + "</td>")
                returntext = returntext.Append("<td align=""center"" class=""" & temp & """>" & CDbl(totalQty).ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (totalQty / totalQty).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & totalRetailPrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                If isAddSalePriceVATColumn Then
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & allNetPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & allPriceVat.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                End If
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (totalRetailPrice / totalRetailPrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (totalRetailPrice - totalSalePrice).ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & totalSalePrice.ToString(FormatObject.CurrencyFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td align=""right"" class=""" & temp & """>" & (totalSalePrice / totalSalePrice).ToString(FormatObject.PercentFormat, mCulture) & "</td>")
                returntext = returntext.Append("<td></td></tr>")
            End If
        End If

        ' The summary block reruns totals from the database. It also replaces totalNetSale, so
        ' grandTotal then reflects service charge, other income and VAT rather than only the sum
        ' of the printed net cells.
        If ShowSummary Then
            other_desc = ""
            ' ShopID is placed into an IN list exactly as given, so it is expected to be a
            ' comma-separated list of IDs. An empty string drops the shop filter.
            If ShopID <> "" Then
                other_desc = " AND a.ShopID IN (" & ShopID & ")"
            End If

            ServiceChargeVATAmount = 0
            txVatType = "V"

            ' If any selected shop's ProductLevel row has DisplayReceiptVATAbleType 2, txVatType
            ' becomes E. Otherwise it stays V. This choice decides how service charge, other
            ' income and VAT are shown below.
            If ShopID <> "" Then
                sqlstr = "Select * from ProductLevel where ProductLevelID IN (" & ShopID & ") AND DisplayReceiptVATAbleType = 2 "
                newTableVAT = objDB.List(sqlstr, objCnn)

                If newTableVAT.Rows.Count > 0 Then
                    txVatType = "E"
                End If
            End If

            returntext = returntext.Append("<tr><td colspan=""" & c & """ height=""5""></td></tr>")

            ' Picks which transaction statuses the summary queries count: 2 selects status 11, 3
            ' selects statuses 2 and 11, and any other value selects status 2.
            Select Case receiptSaleNonSaleType
                Case 2
                    other_desc += " AND a.TransactionStatusID = 11 "

                Case 3
                    other_desc += " AND a.TransactionStatusID IN (2,11) "

                Case Else
                    other_desc += " AND a.TransactionStatusID = 2 "
            End Select

            ' The exempt-VAT sum is requested only if the OrderTransaction table has a
            ' TransactionExemptVAT column. Otherwise the query returns a constant 0, so the same
            ' SQL works on either schema.
            If POSUtilSQL.IsFieldNameExist(objDB, objCnn, "OrderTransaction", "TransactionExemptVAT") Then
                vatSetting &= ", Sum(TransactionExemptVAT) as TransactionExemptVAT "
            Else
                vatSetting &= ", 0 as TransactionExemptVAT "
            End If
            ' StartDate and EndDate are inserted as they are, so they must already be SQL
            ' expressions. The range includes the start date and excludes the end date.
            sqlstr = "select SUM(a.ServiceCharge) AS ServiceCharge, SUM(a.ServiceChargeVAT) AS ServiceChargeVAT " & vatSetting & " from  Summary_TranReport a WHERE SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & other_desc

            summary = objDB.List(sqlstr, objCnn)
            ' ServiceChargeAmount includes its VAT. For example, 50 plus 3.5 gives 53.5. When the
            ' sum is null, for instance when no transaction matches, both amounts stay 0.
            If Not IsDBNull(summary.Rows(0)("ServiceCharge")) Then
                ServiceChargeAmount = CDbl(summary.Rows(0)("ServiceCharge") + summary.Rows(0)("ServiceChargeVAT"))
                ServiceChargeVATAmount = CDbl(summary.Rows(0)("ServiceChargeVAT"))
            Else
                ServiceChargeAmount = 0
            End If

            If Not IsDBNull(summary.Rows(0)("TransactionExemptVAT")) Then
                ExemptVAT = CDbl(summary.Rows(0)("TransactionExemptVAT"))
            Else
                ExemptVAT = 0
            End If

            OtherIncomeTotal = 0

            ' Per-type other income is listed only when the detail table exists. Otherwise
            ' OtherIncomeTotal stays 0 and no income rows are written.
            blnHaveOrderTransactionOtherIncomeDetail = v.CheckTableExist("ordertransactionotherincomedetail", objCnn)

            OtherIncomeResult = ""

            If blnHaveOrderTransactionOtherIncomeDetail Then
                ' Sums active income rows (IncomeStatus 1) on transactions with a receipt ID above
                ' 0. The date range and status filter are the same as in the service-charge query,
                ' and rows are grouped and ordered by income type.
                sqlstr = "select b.IncomeTypeID,c.DisplayName As IncomeName,SUM(b.Income) AS Income, SUM(b.IncomeVAT) AS IncomeVAT from ordertransaction a, ordertransactionotherincomedetail b, OtherIncomeType c  WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.IncomeTypeID=c.IncomeTypeID AND b.IncomeStatus=1 AND  ReceiptID > 0 AND SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & other_desc & " group by b.IncomeTypeID,c.DisplayName order by b.IncomeTypeID"

                OtherIncomeDetail = objDB.List(sqlstr, objCnn)
                For i = 0 To OtherIncomeDetail.Rows.Count - 1
                    OtherIncomeResult += "<tr bgColor=""" & GrayBGColor & """>"
                    OtherIncomeResult += "<td colspan=""" & cc & """ align=""right"" class=""" + temp + """>" + OtherIncomeDetail.Rows(i)("IncomeName") + "</td>"
                    ' In V mode each income row shows its amount including VAT. In E mode it shows
                    ' the amount without VAT, because E mode adds VAT as a separate total below.
                    If txVatType = "V" Then
                        OtherIncomeResult += "<td align=""right"" class=""smallText"">" & CDbl(OtherIncomeDetail.Rows(i)("Income") + OtherIncomeDetail.Rows(i)("IncomeVAT")).ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td>"
                        OtherIncomeTotal += OtherIncomeDetail.Rows(i)("Income") + OtherIncomeDetail.Rows(i)("IncomeVAT")
                    Else
                        OtherIncomeResult += "<td align=""right"" class=""smallText"">" & CDbl(OtherIncomeDetail.Rows(i)("Income")).ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td>"
                        OtherIncomeTotal += OtherIncomeDetail.Rows(i)("Income")
                    End If

                    OtherIncomeResult += "</tr>"
                Next
            End If

            ' TxVatType
            If txVatType = "V" Then
                returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                returntext = returntext.Append("<td colspan=""" & cc & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(93)(lang) + "</td>")
                returntext = returntext.Append("<td align=""right"" class=""smallText"">" & ServiceChargeAmount.ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                totalNetSale = totalSalePrice
                totalNetSale += ServiceChargeAmount + OtherIncomeTotal

                If ExemptVAT <> 0 Then
                    returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                    returntext = returntext.Append("<td colspan=""" & cc & """ align=""right"" class=""" & temp & """>" & GetLanguageText(dtLang, 143, lang, "Exempt VAT") & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""smallText"">" & (-ExemptVAT).ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                    totalNetSale -= ExemptVAT
                End If

                sumNonVatVatTransactionTotal = totalNetSale

                If OtherIncomeResult <> "" Then
                    returntext = returntext.Append(OtherIncomeResult)
                End If

                returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                returntext = returntext.Append("<td colspan=""" & cc & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(95)(lang) + "</td>")
                returntext = returntext.Append("<td align=""right"" class=""smallText"">" & totalNetSale.ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")

            Else

                ' E mode shows the service charge without its VAT, because transaction VAT is
                ' listed as its own line below.
                returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                returntext = returntext.Append("<td colspan=""" & cc & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(93)(lang) + "</td>")
                returntext = returntext.Append("<td align=""right"" class=""smallText"">" & (ServiceChargeAmount - ServiceChargeVATAmount).ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")

                If ExemptVAT <> 0 Then
                    returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                    returntext = returntext.Append("<td colspan=""" & cc & """ align=""right"" class=""" & temp & """>" & GetLanguageText(dtLang, 143, lang, "Exempt VAT") & "</td>")
                    returntext = returntext.Append("<td align=""right"" class=""smallText"">" & (-ExemptVAT).ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                End If

                If OtherIncomeResult <> "" Then
                    returntext = returntext.Append(OtherIncomeResult)
                End If

                sqlstr = "select SUM(a.TransactionVAT) AS TotalVAT from  Summary_TranReport a WHERE SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & other_desc

                ' Total transaction VAT over the same date and status filter. It is printed, then
                ' added to the net sale.
                TotalVATTransactionRec = objDB.List(sqlstr, objCnn)
                returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                returntext = returntext.Append("<td colspan=""" & cc & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(94)(lang) + "</td>")
                ' E mode net: sale price + service charge − its VAT + other income + transaction
                ' VAT − exempt VAT. For example, 1000 + 53.5 − 3.5 + 20 + 70 − 0 gives 1140. If
                ' the VAT sum is null, totalNetSale stays equal to totalSalePrice and
                ' sumNonVatVatTransactionTotal stays 0.
                totalNetSale = totalSalePrice

                If Not IsDBNull(TotalVATTransactionRec.Rows(0)("TotalVAT")) Then
                    returntext = returntext.Append("<td align=""right"" class=""smallText"">" & CDbl(TotalVATTransactionRec.Rows(0)("TotalVAT")).ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                    sumNonVatVatTransactionTotal += totalNetSale + ServiceChargeAmount - ServiceChargeVATAmount + OtherIncomeTotal - ExemptVAT
                    totalNetSale += ServiceChargeAmount - ServiceChargeVATAmount + OtherIncomeTotal + TotalVATTransactionRec.Rows(0)("TotalVAT") - ExemptVAT
                Else
                    returntext = returntext.Append("<td align=""right"" class=""smallText"">" & CDbl(0).ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                End If

                returntext = returntext.Append("<tr bgColor=""" & GrayBGColor & """>")
                returntext = returntext.Append("<td colspan=""" & cc & """ align=""right"" class=""" + temp + """>" + dtLang.Rows(95)(lang) + "</td>")
                returntext = returntext.Append("<td align=""right"" class=""smallText"">" & totalNetSale.ToString(FormatObject.CurrencyFormat, mCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")

            End If

            ' Closes the main report table, so the comment table and the summary output below
            ' start outside it.
            returntext = returntext.Append("</table>")

            '----------------------Eachproduct Comment-----------------
            rtEachProductComment = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=1 AND PropertyID=91 AND KeyID=1", objCnn)
            If rtEachProductComment.Rows.Count > 0 AndAlso rtEachProductComment.Rows(0)("PropertyValue") = 1 Then
                ' Sums comment quantities for status-2 receipts in the date range, joining each
                ' comment to its product record. Here ShopID is passed as parameter @p0 and
                ' matched with FIND_IN_SET after spaces are removed, so "1, 2" matches shops 1 and
                ' 2.
                rtEachProductCommentResult = objDB.List("select SUM(b.Amount) As TotalQty,ProductID,ProductCode,ProductName from ordertransaction a, ordercommentdetail b, Products p where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.CommentID=p.ProductID AND a.TransactionStatusID=2 AND a.ReceiptID>0 AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & If(ShopID <> "", " AND FIND_IN_SET(a.ShopID, REPLACE(@p0, ' ', '')) > 0", "") & " group by ProductID,ProductCode,ProductName", objCnn, ShopID)
                returntext = returntext.Append("<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
                returntext = returntext.Append("<tr bgColor=""" & AdminBGColor & """>")
                returntext = returntext.Append("<td align=""center"" class=""tdHeader"">Comment Code</td>")
                returntext = returntext.Append("<td align=""center"" class=""tdHeader"">Comment Name</td>")
                returntext = returntext.Append("<td align=""center"" class=""tdHeader"">Qty</td>")
                returntext = returntext.Append("</tr>")
                For i = 0 To rtEachProductCommentResult.Rows.Count - 1
                    returntext = returntext.Append("<tr>")
                    returntext = returntext.Append("<td align=""left"" class=""smallText"">" + rtEachProductCommentResult.Rows(i)("ProductCode") + "</td>")
                    returntext = returntext.Append("<td align=""left"" class=""smallText"">" + rtEachProductCommentResult.Rows(i)("ProductName") + " </td>")
                    returntext = returntext.Append("<td align=""right"" class=""smallText"">" & CDbl(rtEachProductCommentResult.Rows(i)("TotalQty")).ToString(FormatObject.QtyFormat, mCulture) & "</td>")
                    returntext = returntext.Append("</tr>")
                Next i

                returntext = returntext.Append("</table>")
            End If
            ' Slot 0 becomes the grand discount total: line discounts plus the extra discounts.
            ' Slot 1, which already holds price promotion discounts, also gets the line discounts
            ' added. In the FENMENIX layout totalDiscount is 0, so slot 1 keeps only the promotion
            ' amounts.
            AllPrice(0) = totalDiscount + totalOtherDiscount
            AllPrice(1) += totalDiscount

            ' The summary output is appended only when there were order lines. For an empty
            ' dtTable the report ends after the totals and the comment table.
            If dtTable.Rows.Count > 0 Then
                strHTML = SaleReportSummaryNew(receiptSaleNonSaleType, filterSaleModeID, PromotionData, sumNonVatVatTransactionTotal, sumAllPrice, sumOpenPaymentTotal, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, sumOpenTotal, totalNetSale, totalNetProfit, PaymentResult, PayByCreditMoney, dsAdditionalData, AllPrice, True, False, LangID, LangPath, objCnn)
                returntext = returntext.Append(strHTML)
            End If
        Else
            ' Without the summary, the main table is closed here, and grandTotal receives the sum
            ' of the printed net cells of status-2 rows.
            returntext = returntext.Append("</table>")
        End If

        ' grandTotal and ResultString carry the results. The function's own return value is always
        ' Nothing.
        grandTotal = totalNetSale
        ResultString = returntext.ToString
        Return Nothing
    End Function

#End Region

#End Region

End Class
