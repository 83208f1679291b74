Imports BackOfficeClass.Configuration
Imports pRoMiSeLanguage.LanguageConversion
Imports pRoMiSeProgramProperty
Imports pRoMiSeUtil.FormatLanguage
Imports pRoMiSeUtil.pRoMiSeText
Imports pRoMiSeUtil.DateTimeUtil
Imports pRoMiSeUtil.Constants
Imports BackOfficeClass.clsDPMComponent
Imports BackOfficeClass
Imports pRoMiSeUtil.Message
Imports pRoMiSeUtil
Partial Public Class GenReports
#Region "Sale Reports"
#Region "Sale report all product"
    ''' <summary>
    ''' Writes product sale rows, grouped by product group and department, into outputString, with a
    ''' summary row after each department and each group. The final sale-plus-VAT total is left in
    ''' grandTotal. Breaks are found by comparing each row with the previous one, so dtTable must be
    ''' sorted by group and then department. A group or department that reappears later gets a
    ''' second header and summary.
    ''' </summary>
    Function SaleReportAllByProduct(ByRef outputString As String, ByRef grandTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As String, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal TableDummy As String, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        ' FormatParam runs before FormatObject's CultureString, CurrencyFormat and QtyFormat are
        ' read for every figure below.
        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim formatHelper As New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim errorText As String = ""
        outputString = ""

        Dim preferences As BackOfficeClass.Configuration.CPreferences = New BackOfficeClass.Configuration.CPreferences()
        Dim dtProperty As DataTable = preferences.PropertyInfo(1, objCnn)

        Dim TrMember As Double = 0

        Dim trDiscountMember As Double = 0
        Dim trDiscountStaff As Double = 0
        Dim AllDiscount As Double = 0
        Dim TrServiceCharge As Double = 0
        Dim TrDiscountStaffAfterScr As Double = 0

        Dim TrServiceChargeVAT As Double = 0
        Dim AllServiceCharge As Double = 0
        Dim AllServiceChargeVAT As Double = 0
        Dim TrTotalPayByCash As Double = 0
        Dim trDiscount As Double = 0
        Dim trVat As Double = 0
        Dim ProductPrice As Double = 0
        Dim ProductDiscount As Double = 0
        Dim ProductVAT As Double

        Dim TrTotalGoods As Double = 0
        Dim AllTrTotalGoods As Double = 0
        Dim AllTrTotalPrice As Double = 0
        Dim AllTrTotalDiscount As Double = 0
        Dim AllTrSaleBeforeVat As Double = 0
        Dim AllTrTotalVAT As Double = 0
        Dim AllTrTotalSaleAndVat As Double = 0

        Dim SumTrTotalGoods As Double = 0
        Dim SumTrTotalPrice As Double = 0
        Dim SumTrTotalDiscount As Double = 0
        Dim SumTrTotalSale As Double = 0
        Dim SumTrSaleBeforeVat As Double = 0
        Dim SumTrTotalVAT As Double = 0

        Dim GroupTrTotalGoods As Double = 0
        Dim GroupTrTotalPrice As Double = 0
        Dim GroupTrTotalDiscount As Double = 0
        Dim GroupTrTotalSale As Double = 0
        Dim GroupTrSaleBeforeVat As Double = 0
        Dim GroupTrTotalVAT As Double = 0

        ' Codes of the previous row, compared with the current row to detect a break. Null codes
        ' are treated as empty strings on both sides.
        Dim lastDeptCode As String = ""
        Dim LastGroupCode As String = ""
        Dim currentDeptCode As String
        Dim currentGroupCode As String

        Dim forLoopCnt As Integer = 0

        ' Discount buckets passed to SaleReportSummaryAll: slot 1 price promotion, 2 member, 3
        ' staff, 4 coupon, 5 voucher, and 6 the other kinds combined. Slots 0 and 1 are finalised
        ' after the loop.
        Dim ftArray(7) As Double
        Dim rowBGColor As String = "white"
        Dim VatTypeString As String

        Dim textSetType As String

        Dim ftTag As String = "smallText"
        ' Running line number shown in the first column; it restarts at 1 in each new department
        ' section.
        Dim data As Integer = 1
        Dim totalIC As Double = 0
        Dim totalPrcIC As Double = 0

        Dim countIC As Integer = 0

        Dim tempTotalPrice As Double

        Dim dtTransaction As DataTable
        Dim summaryTotal As Double
        Dim summaryText As String
        ' Pre-pass over completed rows only (TransactionStatusID 2). totalPrcIC sums sale before
        ' VAT plus VAT, and totalIC sums retail price plus excluded VAT, each skipping rows where
        ' either part is null. countIC sums Amount.
        For forLoopCnt = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(forLoopCnt).Item("TransactionStatusID") = 2 Then
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductVAT")) Then
                    totalPrcIC = totalPrcIC + (dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT") + dtTable.Rows(forLoopCnt).Item("ProductVAT"))
                End If
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductExcludeVAT")) Then
                    totalIC = totalIC + (dtTable.Rows(forLoopCnt).Item("TotalRetailPrice") + dtTable.Rows(forLoopCnt).Item("ProductExcludeVAT"))
                End If
                countIC = countIC + dtTable.Rows(forLoopCnt).Item("Amount")
            End If
        Next
        ' Main pass. Every row is printed whatever its status, but only status 2 rows feed the
        ' department, group and grand totals.
        For forLoopCnt = 0 To dtTable.Rows.Count - 1

            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductGroupCode")) Then
                currentGroupCode = dtTable.Rows(forLoopCnt).Item("ProductGroupCode")
            Else
                currentGroupCode = ""
            End If

            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductDeptCode")) Then
                currentDeptCode = dtTable.Rows(forLoopCnt).Item("ProductDeptCode")
            Else
                currentDeptCode = ""
            End If
            ' A change in either code starts a new department section, so the same department code
            ' under a new group still opens a new section.
            If LastGroupCode = currentGroupCode And lastDeptCode = currentDeptCode Then
                'Do nothing
            Else
                'Check Last Dept Code to sum last group
                If Not forLoopCnt = 0 Then
                    ' Closes the previous department with its summary row, then folds its sums
                    ' into the group sums. This is skipped on the first row, when there is nothing
                    ' to close.
                    outputString = outputString & "<tr bgColor=""" & rowBGColor & """>"
                    outputString = outputString & "<td colspan=""4"" align=""right"" class=""" & ftTag & """>Summary</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalGoods).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalPrice).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalDiscount).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrSaleBeforeVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalVAT).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalSale).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                    outputString = outputString & "<td></td></tr>"

                    ' The closed department must be folded in here, before the group summary below
                    ' is written, or that summary would miss it.
                    GroupTrTotalPrice = GroupTrTotalPrice + SumTrTotalPrice
                    GroupTrTotalDiscount = GroupTrTotalDiscount + SumTrTotalDiscount
                    GroupTrSaleBeforeVat = GroupTrSaleBeforeVat + SumTrSaleBeforeVat
                    GroupTrTotalVAT = GroupTrTotalVAT + SumTrTotalVAT
                    GroupTrTotalSale = GroupTrTotalSale + SumTrTotalSale
                    GroupTrTotalGoods = GroupTrTotalGoods + SumTrTotalGoods
                End If
                ' On a group change, the group summary is written before the group sums are reset.
                ' The group name comes from the previous row, which still belongs to the old
                ' group.
                If LastGroupCode <> currentGroupCode Then
                    ' summary group
                    If Not forLoopCnt = 0 Then
                        outputString = outputString & "<tr bgColor=""" & GrayBGColor & """>"
                        outputString = outputString & "<td colspan=""4"" align=""right"" class=""" & ftTag & """>Summary for " & dtTable.Rows(forLoopCnt - 1).Item("ProductGroupName") & " group</td>"
                        outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalGoods).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                        outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalPrice).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                        outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalDiscount).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                        outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrSaleBeforeVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                        outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalVAT).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                        outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalSale).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                        outputString = outputString & "<td></td></tr>"
                    End If

                    ' Group sums restart only on a group change, so they keep accumulating across
                    ' all departments of one group.
                    GroupTrTotalPrice = 0
                    GroupTrTotalDiscount = 0
                    GroupTrSaleBeforeVat = 0
                    GroupTrTotalVAT = 0
                    GroupTrTotalSale = 0
                    GroupTrTotalGoods = 0
                End If

                ' Header for the new group and department. Colspan 11 matches the eleven cells of
                ' each detail row and the 4+6+1 cells of each summary row.
                outputString = outputString & "<tr><td colspan=""11"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & dtTable.Rows(forLoopCnt).Item("ProductGroupName") & " :: " & dtTable.Rows(forLoopCnt).Item("ProductDeptName") & "</td></tr>"
                data = 1

                ' Department sums restart for the new section.
                SumTrTotalPrice = 0
                SumTrTotalDiscount = 0
                SumTrSaleBeforeVat = 0
                SumTrTotalVAT = 0
                SumTrTotalSale = 0
                SumTrTotalGoods = 0
            End If
            outputString = outputString & "<tr bgColor=""" & rowBGColor & """>"
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & data.ToString & ")</td>"
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductCode")) Then
                outputString = outputString & "<td align=""left"" class=""" & ftTag & """>" & dtTable.Rows(forLoopCnt).Item("ProductCode") & "</td>"
            Else
                outputString = outputString & "<td align=""left"" class=""" & ftTag & """>-</td>"
            End If
            ' A negative set type appends ** to the product name. Such rows show 0 in the two
            ' price columns and add nothing to those sums.
            If dtTable.Rows(forLoopCnt).Item("ProductSettype") < 0 Then
                textSetType = "**"
            Else
                textSetType = ""
            End If
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductName")) Then
                ' The product name is preferred, with the set marker appended. Otherwise the
                ' other-food name is used, and failing both a dash.
                outputString = outputString & "<td align=""left"" class=""" & ftTag & """>" & dtTable.Rows(forLoopCnt).Item("ProductName") + textSetType & "</td>"
            ElseIf Not IsDBNull(dtTable.Rows(forLoopCnt).Item("OtherFoodName")) Then
                outputString = outputString & "<td align=""left"" class=""" & ftTag & """>" & dtTable.Rows(forLoopCnt).Item("OtherFoodName") & "</td>"
            Else
                outputString = outputString & "<td align=""left"" class=""" & ftTag & """>-</td>"
            End If
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("Amount")) Then
                ' Quantity uses QtyFormat and is not summed anywhere.
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(dtTable.Rows(forLoopCnt).Item("Amount")).ToString(FormatObject.QtyFormat, formatHelper) & "</td>"
            Else
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>-</td>"
            End If
            ' Gross goods value is TotalRetailPrice plus ProductExcludeVAT. A null in either part,
            ' or a negative set type, prints 0.
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductExcludeVAT")) And dtTable.Rows(forLoopCnt).Item("ProductSetType") >= 0 Then
                tempTotalPrice = dtTable.Rows(forLoopCnt).Item("TotalRetailPrice") + dtTable.Rows(forLoopCnt).Item("ProductExcludeVAT")
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(tempTotalPrice).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                If dtTable.Rows(forLoopCnt).Item("TransactionStatusID") = 2 Then
                    ' for product
                    SumTrTotalGoods = SumTrTotalGoods + (dtTable.Rows(forLoopCnt).Item("TotalRetailPrice") + dtTable.Rows(forLoopCnt).Item("ProductExcludeVAT"))
                    AllTrTotalGoods = AllTrTotalGoods + (dtTable.Rows(forLoopCnt).Item("TotalRetailPrice") + dtTable.Rows(forLoopCnt).Item("ProductExcludeVAT"))
                End If


            Else
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CInt(0).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            End If
            'Region Total Price
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(forLoopCnt).Item("TotalPrice")) And dtTable.Rows(forLoopCnt).Item("ProductSetType") >= 0 Then
                ' Price reduction is shown as TotalRetailPrice minus TotalPrice, e.g. 120 - 100 =
                ' 20. The total summary later adds it to the discount figure.
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(dtTable.Rows(forLoopCnt).Item("TotalRetailPrice") - dtTable.Rows(forLoopCnt).Item("TotalPrice")).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                If dtTable.Rows(forLoopCnt).Item("TransactionStatusID") = 2 Then
                    ' for Product
                    SumTrTotalPrice = SumTrTotalPrice + (dtTable.Rows(forLoopCnt).Item("TotalRetailPrice") - dtTable.Rows(forLoopCnt).Item("TotalPrice"))
                    AllTrTotalPrice = AllTrTotalPrice + (dtTable.Rows(forLoopCnt).Item("TotalRetailPrice") - dtTable.Rows(forLoopCnt).Item("TotalPrice"))
                End If
            Else
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CInt(0).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            End If
            'Region  Discount
            trDiscount = 0
            ' Discounts are counted only for completed rows; other rows show 0. Each non-null kind
            ' adds to both the row's discount and its ftArray bucket.
            If dtTable.Rows(forLoopCnt).Item("TransactionStatusID") = 2 Then

                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("MemberDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("MemberDiscount")
                    ftArray(2) += dtTable.Rows(forLoopCnt).Item("MemberDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("StaffDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("StaffDiscount")
                    ftArray(3) += dtTable.Rows(forLoopCnt).Item("StaffDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("CouponDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("CouponDiscount")
                    ftArray(4) += dtTable.Rows(forLoopCnt).Item("CouponDiscount")
                End If
                ' Percent, per-product and compensate discounts all share bucket 6.
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("OtherPercentDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("OtherPercentDiscount")
                    ftArray(6) += dtTable.Rows(forLoopCnt).Item("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("EachProductOtherDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("EachProductOtherDiscount")
                    ftArray(6) += dtTable.Rows(forLoopCnt).Item("EachProductOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("VoucherDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("VoucherDiscount")
                    ftArray(5) += dtTable.Rows(forLoopCnt).Item("VoucherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("CompensateOtherDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("CompensateOtherDiscount")
                    ftArray(6) += dtTable.Rows(forLoopCnt).Item("CompensateOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("PricePromotionDiscount")) Then
                    trDiscount += dtTable.Rows(forLoopCnt).Item("PricePromotionDiscount")
                    ftArray(1) += dtTable.Rows(forLoopCnt).Item("PricePromotionDiscount")
                End If
                SumTrTotalDiscount = SumTrTotalDiscount + trDiscount
                AllTrTotalDiscount = AllTrTotalDiscount + trDiscount ' for recipt

            End If
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(trDiscount).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            'End Region
            'Region Total Sale
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT")) Then
                If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductVAT")) Then
                    ' Here ProductVAT holds only the part of the VAT beyond two decimals, e.g.
                    ' 7.004 - 7.00 = 0.004. It is added to the displayed sale before VAT, while
                    ' the sums take the raw SalePriceBeforeVAT.
                    ProductVAT = dtTable.Rows(forLoopCnt).Item("ProductVAT") - Math.Round(dtTable.Rows(forLoopCnt).Item("ProductVAT"), 2)
                Else
                    ProductVAT = 0
                End If
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT") + ProductVAT).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                If dtTable.Rows(forLoopCnt).Item("TransactionStatusID") = 2 Then
                    SumTrSaleBeforeVat = SumTrSaleBeforeVat + dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT")
                    AllTrSaleBeforeVat = AllTrSaleBeforeVat + dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT")
                End If
            Else
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CInt(0).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            End If
            'Region Total VAT
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductVAT")) Then
                ' The VAT cell and its sums use the full ProductVAT value.
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(dtTable.Rows(forLoopCnt).Item("ProductVAT")).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                If dtTable.Rows(forLoopCnt).Item("TransactionStatusID") = 2 Then
                    SumTrTotalVAT = SumTrTotalVAT + dtTable.Rows(forLoopCnt).Item("ProductVAT")
                    AllTrTotalVAT = AllTrTotalVAT + dtTable.Rows(forLoopCnt).Item("ProductVAT")
                End If

            Else
                ' A null VAT prints 0 using the quantity format rather than the currency format.
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CInt(0).ToString(FormatObject.QtyFormat, formatHelper) & "</td>"
            End If
            'Region Total Sale VAT
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductVAT")) Then
                ' Sale including VAT is shown only when both parts are present. The same value
                ' feeds both SumTrTotalSale and AllTrTotalSaleAndVat.
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT") + dtTable.Rows(forLoopCnt).Item("ProductVAT")).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                If dtTable.Rows(forLoopCnt).Item("TransactionStatusID") = 2 Then
                    SumTrTotalSale = SumTrTotalSale + (dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT") + dtTable.Rows(forLoopCnt).Item("ProductVAT"))
                    AllTrTotalSaleAndVat = AllTrTotalSaleAndVat + (dtTable.Rows(forLoopCnt).Item("SalePriceBeforeVAT") + dtTable.Rows(forLoopCnt).Item("ProductVAT"))
                End If
            Else
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CInt(0).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            End If

            ' VATType 0 shows N, 1 shows V, and any other value shows E.
            If dtTable.Rows(forLoopCnt).Item("VATType") = 0 Then
                VatTypeString = "N"
            ElseIf dtTable.Rows(forLoopCnt).Item("VATType") = 1 Then
                VatTypeString = "V"
            Else
                VatTypeString = "E"
            End If
            'Region VATType
            outputString = outputString & "<td align=""center"" class=""" & ftTag & """>" & VatTypeString & "</td>"

            outputString = outputString & "</tr>"

            data = data + 1
            ' Codes are saved after the row is printed so the next iteration can compare against
            ' them.
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductGroupCode")) Then
                LastGroupCode = dtTable.Rows(forLoopCnt).Item("ProductGroupCode")
            Else
                LastGroupCode = ""
            End If
            If Not IsDBNull(dtTable.Rows(forLoopCnt).Item("ProductDeptCode")) Then
                lastDeptCode = dtTable.Rows(forLoopCnt).Item("ProductDeptCode")
            Else
                lastDeptCode = ""
            End If

        Next
        'Summary each dept.
        If data > 0 Then
            ' data starts at 1 and only grows, so this block always runs and closes the last
            ' department; an empty table yields a summary row of zeros. The last department was
            ' never folded into the group sums inside the loop, so the group row below adds the
            ' SumTr values itself.
            outputString = outputString & "<tr bgColor=""" & rowBGColor & """>"
            outputString = outputString & "<td colspan=""4"" align=""right"" class=""" & ftTag & """>Summary</td>"
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalGoods).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalPrice).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalDiscount).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrSaleBeforeVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalVAT).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(SumTrTotalSale).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td></td></tr>"
            ' Guarded because it reads row forLoopCnt - 1. After the For loop the counter is one
            ' past the last index, so this is the last row's group name.
            If dtTable.Rows.Count > 0 Then
                outputString = outputString & "<tr bgColor=""" & GrayBGColor & """>"
                outputString = outputString & "<td colspan=""4"" align=""right"" class=""" & ftTag & """>Summary for " & dtTable.Rows(forLoopCnt - 1).Item("ProductGroupName") & " group</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalGoods + SumTrTotalGoods).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalPrice + SumTrTotalPrice).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalDiscount + SumTrTotalDiscount).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrSaleBeforeVat + SumTrSaleBeforeVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalVAT + SumTrTotalVAT).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(GroupTrTotalSale + SumTrTotalSale).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td></td></tr>"
            End If
            ' Without the total summary, a grand-total row fills the last three value columns
            ' (colspan 7, plus 3 cells, plus 1 empty cell).
            If ShowSummary = False Then
                outputString = outputString & "<tr bgColor=""" & GrayBGColor & """>"
                outputString = outputString & "<td colspan=""7"" align=""right"" class=""" & ftTag & """>Grand Total</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(AllTrSaleBeforeVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(AllTrTotalVAT).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ftTag & """>" & CDbl(AllTrTotalSaleAndVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
                outputString = outputString & "<td></td></tr>"
            End If
        End If
        outputString = outputString & "</table>"
        If ShowSummary = True Then
            ' Service charge for completed, receipted transactions in the date range. When
            ' TransactionVAT is 0, the service-charge VAT is folded into ServiceCharge and
            ' reported as zero VAT. An aggregate without GROUP BY returns one row, so Rows(0)
            ' exists, and a null sum means no rows matched.
            dtTransaction = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0 AND SaleDate >= " + StartDate + " AND SaleDate < " + EndDate, objCnn)
            If Not IsDBNull(dtTransaction.Rows(0).Item("ServiceCharge")) Then
                ' Service charge enters the grand figures: its VAT goes into total VAT, its net
                ' into sale before VAT, and both into sale with VAT. The displayed service charge
                ' includes its VAT.
                AllServiceCharge = dtTransaction.Rows(0).Item("ServiceCharge") + dtTransaction.Rows(0).Item("ServiceChargeVAT")
                AllTrTotalVAT = AllTrTotalVAT + dtTransaction.Rows(0).Item("ServiceChargeVAT")
                AllTrTotalSaleAndVat = AllTrTotalSaleAndVat + (dtTransaction.Rows(0).Item("ServiceCharge") + dtTransaction.Rows(0).Item("ServiceChargeVAT"))
                AllTrSaleBeforeVat = AllTrSaleBeforeVat + dtTransaction.Rows(0).Item("ServiceCharge")
            Else
                AllServiceCharge = 0
            End If
            'Region Total Reprot
            outputString = outputString & "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">"
            outputString = outputString & "<tr><td colspan=""8"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Total Summary</td></tr>"
            ' Total Price here is the gross goods value (retail price plus excluded VAT) of
            ' completed rows.
            outputString = outputString & "<tr bgColor=""white"">"
            outputString = outputString & "<td align=""center"" class=""smallText"">Total Price</td>"
            outputString = outputString & "<td align=""center"" class=""smallText"">Total Discount</td>"
            outputString = outputString & "<td align=""center"" class=""smallText"">Service Charge</td>"
            outputString = outputString & "<td align=""center"" class=""smallText"">Total Sale</td>"
            outputString = outputString & "<td align=""center"" class=""smallText"">&nbsp;</td>"
            outputString = outputString & "<td align=""center"" class=""smallText"">Total Sale<br>(Before VAT)</td>"
            outputString = outputString & "<td align=""center"" class=""smallText"">Total VAT</td>"
            outputString = outputString & "<td align=""center"" class=""smallText"">Total Sale</td>"
            outputString = outputString & "</tr>"
            outputString = outputString & "<tr bgColor=""white"">"
            outputString = outputString & "<td align=""right"" class=""smallText"">" & CDbl(AllTrTotalGoods).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            ' Total Discount is the price reduction plus all recorded discounts.
            outputString = outputString & "<td align=""right"" class=""smallText"">" & CDbl(AllTrTotalPrice + AllTrTotalDiscount).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""smallText"">" & CDbl(AllServiceCharge).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            ' The same sale-with-VAT total appears twice: once after the service charge and again
            ' after the VAT breakdown.
            outputString = outputString & "<td align=""right"" class=""smallText"">" & CDbl(AllTrTotalSaleAndVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td></td>"
            outputString = outputString & "<td align=""right"" class=""smallText"">" & CDbl(AllTrSaleBeforeVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""smallText"">" & CDbl(AllTrTotalVAT).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "<td align=""right"" class=""smallText"">" & CDbl(AllTrTotalSaleAndVat).ToString(FormatObject.CurrencyFormat, formatHelper) & "</td>"
            outputString = outputString & "</tr>"
            ' ftArray(0) gets the same combined discount, and the price reduction is added to the
            ' price-promotion bucket before the array is passed on.
            ftArray(0) = AllTrTotalPrice + AllTrTotalDiscount
            ftArray(1) = ftArray(1) + AllTrTotalPrice
            'Region Payment Summary
            summaryText = SaleReportSummaryAll(summaryTotal, GrayBGColor, AdminBGColor, 0, ViewOption, StartDate, EndDate, AllTrTotalVAT, AllTrTotalSaleAndVat, PaymentResult, PayByCreditMoney, ftArray, 6, True, TableDummy, LangID, objCnn)
            outputString = outputString & summaryText
            outputString = outputString & "</table>"
        End If
        ' grandTotal includes service charge only when ShowSummary is on and the query returned a
        ' non-null sum.
        grandTotal = AllTrTotalSaleAndVat
    End Function
#End Region
#End Region
End Class
