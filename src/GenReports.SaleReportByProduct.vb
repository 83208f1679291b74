Imports pRoMiSeUtil.Transform
Imports System.Text
Imports POSDBSQLFront.POSUtilSQL
Imports System.Globalization
Imports BackOfficeClass.Configuration
Partial Public Class GenReports
#Region " Menu Report Electronics sales "

    ''' <summary>
    ''' Builds the HTML rows of a per-product sales report from dtTable. Rows are grouped by product
    ''' group and then by department, with a subtotal row for each department and each group, a
    ''' grand total row and, when ShowSummary is True, service charge, VAT, exempt VAT, an optional
    ''' comment table and the summary from SaleReportSummaryNew. The HTML comes back through
    ''' ResultString and the final total through grandTotal. For each group, a row with the group
    ''' name and its net sale share in percent is added to a new Data table in GraphData.
    ''' </summary>
    Public Function SaleReportByProduct(ByRef GraphData As DataSet, ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                        ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, _
                                        ByVal StartDate As String, ByVal EndDate As String, _
                                        ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, _
                                        ByVal LangID As Integer, ByVal LangPath As String, _
                                        ByVal timeString As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim myCulture As CultureInfo
        Dim dtPropertyFormat As DataTable
        ' FormatParam is given FormatObject before its CultureString and its Qty, Percent,
        ' Currency and Numeric format strings are read, so this call has to stay ahead of the
        ' culture line and of every ToString below.
        dtPropertyFormat = Fm.FormatParam(FormatObject, LangID, objCnn)
        myCulture = New CultureInfo(FormatObject.CultureString)

        Dim dtLang As DataTable
        ' Label table read below by fixed row indexes and by the column named in LangField. Labels
        ' for subtotal, group, grand total, service charge, VAT and total rows all come from here.
        dtLang = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)

        Dim LangField As String
        ' Column name of the language in use: LangID 2 gives lang2, which selects the text from
        ' each dtLang row.
        LangField = "lang" & LangID.ToString

        Dim strBuilder As New StringBuilder
        Dim mstrData As String

        Dim TotalAll As Double
        Dim Amount As Double
        Dim Price As Double
        Dim UnitPrice As Double

        Dim TotalSaleAmount As Double = 0
        Dim GroupSpacialDiscount As Double = 0
        Dim GroupSaleDiscount As Double = 0
        Dim PriceNotOverDiscount As Double = 0
        Dim PriceNotOverSpecialDiscount As Double = 0
        Dim TotalMoneyDiscount As Double = 0
        Dim TotalAmount As Double = 0
        Dim TotalAmountPerGroup As Double = 0
        Dim GrandTotalAmount1 As Double = 0
        Dim GrandTotalAmountAll As Double = 0
        Dim GrandTotalSale As Double = 0
        Dim GrandTotalSaleAmount As Double = 0
        Dim SaleAmountAll As Double = 0
        Dim TotalQtyPerGroup As Double = 0

        Dim GrandTotalPriceAll As Double
        Dim SubTotalDiscount As Double
        Dim SubTotalFillUp As Double
        Dim TotalVATAmount As Double
        Dim SubTotalServiceCharge As Double
        Dim SubTotalVATAmount As Double
        Dim GrandTotalQty As Double
        Dim GrandTotalSaleValue As Double
        Dim DiscountLoop As Double
        ' Discount totals handed to SaleReportSummaryNew. Slot 1 holds price promotion, 2 member,
        ' 3 staff, 4 coupon, 5 voucher, and 6 both the other percent and each-product other
        ' discounts. After the loop, slot 0 is set to the sum of everything and slot 1 also takes
        ' the price differences. Slot 7 is not written in this method.
        Dim DiscountArray(7) As Double
        Dim DiffPrice As Double
        Dim ParentGroupCode As String
        Dim ChildGroupCode As String
        Dim DeptCode As String
        Dim GroupCode As String

        Dim sNo As Integer
        Dim dr As DataRow
        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim ShopName As String
        Dim VATName As String
        Dim WhiteBGColor As String
        Dim row As Integer
        Dim VATAmount As Double
        Dim SummaryPriceValue As Double


        GrandTotalPriceAll = 0
        SubTotalDiscount = 0
        SubTotalFillUp = 0
        TotalVATAmount = 0
        TotalAll = 0
        SubTotalServiceCharge = 0
        SubTotalVATAmount = 0
        GrandTotalQty = 0
        GrandTotalSaleValue = 0
        Price = 0
        ' Item rows and department subtotal rows use white; group subtotals, grand totals and
        ' summary rows use GrayBGColor.
        WhiteBGColor = "white"

        Dim Configuration As New BackOfficeClass.Configuration.CPreferences
        Dim dtProperty As DataTable
        dtProperty = Configuration.PropertyInfo(1, objCnn)

        Dim strAdminCssClass As String = "smallText"
        ' DataTableCollection.Add throws on a duplicate name, so GraphData must not already
        ' contain a table named Data when this runs.
        Dim dt2 As DataTable = GraphData.Tables.Add("Data")
        dt2.Columns.Add("Description")
        ' Value1 receives a group's net sale share times 100. For example, a group netting 300 out
        ' of 1200 gives 25.
        dt2.Columns.Add("Value1", GetType(Double))

        sNo = 1

        Dim TotalAmount1 As Double

        Dim SubTotalSaleValue As Double = 0

        Dim SubTotalPriceValue As Double = 0

        ' The first pass sums, over every row with TransactionStatusID 2, the quantity
        ' (TotalAmount1), the retail price (SubTotalPriceValue) and the sale price
        ' (SubTotalSaleValue). These sums are the denominators of every percentage column in the
        ' second pass, so this pass must finish first.
        TotalAmount1 = 0
        For row = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(row).Item("TransactionStatusID") = 2 Then

                If Not IsDBNull(dtTable.Rows(row).Item("SalePrice")) Then
                    SubTotalSaleValue = SubTotalSaleValue + dtTable.Rows(row).Item("SalePrice")
                End If
                If Not IsDBNull(dtTable.Rows(row).Item("TotalRetailPrice")) Then
                    SubTotalPriceValue = SubTotalPriceValue + dtTable.Rows(row).Item("TotalRetailPrice")
                End If

                TotalAmount1 = TotalAmount1 + dtTable.Rows(row).Item("Amount")
            End If
        Next

        ' Start codes are empty so that the first row normally counts as a break and gets a
        ' header. A first row whose group and department are both null also maps to "", matches
        ' these start values and gets no header.
        ParentGroupCode = ""
        ChildGroupCode = ""
        ' The second pass writes one row per item. Breaks are found only by comparing a row with
        ' the one before it, so dtTable has to be ordered by group and then department. A
        ' department whose rows are not adjacent gets a header and a subtotal for each run.
        For row = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(row).Item("ProductGroupCode")) Then
                GroupCode = dtTable.Rows(row).Item("ProductGroupCode")
            Else
                GroupCode = ""
            End If

            If Not IsDBNull(dtTable.Rows(row).Item("ProductDeptCode")) Then
                DeptCode = dtTable.Rows(row).Item("ProductDeptCode")
            Else
                DeptCode = ""
            End If

            ' When both codes match the previous row, nothing is written here and the item row
            ' follows directly. Any change in group or department starts a new department block.
            If ParentGroupCode = GroupCode And ChildGroupCode = DeptCode Then

            Else
                ' Before the new block starts, the previous department is closed with its
                ' subtotal. The department name comes from row - 1, because the current row
                ' already belongs to the next block.
                If Not row = 0 Then
                    strBuilder = strBuilder.Append("<tr bgColor=""" & WhiteBGColor & """>")
                    strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(91)(LangField) + " " + dtTable.Rows(row - 1).Item("ProductDeptName") + "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & TotalAmount.ToString(FormatObject.QtyFormat, myCulture) & "</td>")
                    ' Quantity share is a ratio handed to PercentFormat. For example, 5 units out
                    ' of a TotalAmount1 of 20 gives 0.25.
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalAmount / TotalAmount1).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & TotalSaleAmount.ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalSaleAmount / SubTotalPriceValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                    ' The discount column adds price differences (GroupSpacialDiscount) to the
                    ' listed discounts (GroupSaleDiscount). This is the same split each item row
                    ' shows as DiscountLoop + DiffPrice.
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (GroupSpacialDiscount + GroupSaleDiscount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalMoneyDiscount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalMoneyDiscount / SubTotalSaleValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                    strBuilder = strBuilder.Append("<td></td></tr>")

                    ' The closed department's totals are added to the group totals here, before
                    ' the group check below. That order makes the group subtotal include the
                    ' department that just ended.
                    GrandTotalAmount1 = GrandTotalAmount1 + GroupSpacialDiscount
                    GrandTotalAmountAll = GrandTotalAmountAll + GroupSaleDiscount
                    GrandTotalSale = GrandTotalSale + PriceNotOverDiscount
                    GrandTotalSaleAmount = GrandTotalSaleAmount + PriceNotOverSpecialDiscount
                    SaleAmountAll = SaleAmountAll + TotalMoneyDiscount
                    TotalAmountPerGroup = TotalAmountPerGroup + TotalSaleAmount
                    TotalQtyPerGroup = TotalQtyPerGroup + TotalAmount

                End If

                ' A group change also closes the current group, with a subtotal that sums all of
                ' its departments already added above.
                If ParentGroupCode <> GroupCode Then
                    If Not row = 0 Then
                        strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                        strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(89)(LangField) + " " + dtTable.Rows(row - 1).Item("ProductGroupName") + dtLang.Rows(90)(LangField) + "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalQtyPerGroup).ToString(FormatObject.QtyFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalQtyPerGroup / TotalAmount1).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalAmountPerGroup).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalAmountPerGroup / SubTotalPriceValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (GrandTotalAmount1 + GrandTotalAmountAll).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (SaleAmountAll).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (SaleAmountAll / SubTotalSaleValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("<td></td></tr>")

                        ' One chart row per finished group. The last group's chart row is written
                        ' after the loop.
                        dr = dt2.NewRow
                        dr("Description") = dtTable.Rows(row - 1).Item("ProductGroupName")
                        ' The share is multiplied by 100 and formatted with NumericFormat before
                        ' it is stored. For example, a net of 300 against a SubTotalSaleValue of
                        ' 1200 stores 25.
                        dr("Value1") = (SaleAmountAll / SubTotalSaleValue * 100).ToString(FormatObject.NumericFormat, myCulture)
                        dt2.Rows.Add(dr)
                    End If

                    ' Group totals reset on every group change, including the first row, where
                    ' they are still zero.
                    GrandTotalAmount1 = 0
                    GrandTotalAmountAll = 0
                    GrandTotalSale = 0
                    GrandTotalSaleAmount = 0
                    SaleAmountAll = 0
                    TotalAmountPerGroup = 0
                    TotalQtyPerGroup = 0
                End If
                ' Header for the new block, showing the current row's group and department names.
                strBuilder = strBuilder.Append("<tr><td colspan=""12"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(row).Item("ProductGroupName") + " :: " + _
                                                                       dtTable.Rows(row).Item("ProductDeptName") + "</td></tr>")

                ' Item numbering restarts at 1 in each department block.
                sNo = 1

                ' Department totals are cleared only after the subtotal above has printed them.
                GroupSpacialDiscount = 0
                GroupSaleDiscount = 0
                PriceNotOverDiscount = 0
                PriceNotOverSpecialDiscount = 0
                TotalMoneyDiscount = 0
                TotalSaleAmount = 0
                TotalAmount = 0

            End If


            ' Each item row has 12 cells to match the colspan used by headers: number, code, name,
            ' unit price, quantity, quantity share, retail price, retail share, discount, net, net
            ' share and VAT letter.
            strBuilder = strBuilder.Append("<tr bgColor=""" & WhiteBGColor & """>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & sNo.ToString & ")</td>")

            If Not IsDBNull(dtTable.Rows(row).Item("ProductCode")) Then
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & strAdminCssClass & """>" & dtTable.Rows(row).Item("ProductCode") & "</td>")
            Else
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & strAdminCssClass & """>-</td>")
            End If

            ' Name marker: a negative ProductSettype or a non-null ProductIDLink gives "**", and
            ' OrderStatusID 5 gives "*". The set-type test comes first, so it wins when several
            ' apply.
            If dtTable.Rows(row).Item("ProductSettype") < 0 Then
                ShopName = "**"
            ElseIf dtTable.Rows(row).Item("OrderStatusID") = 5 Then
                ShopName = "*"
            ElseIf Not IsDBNull(dtTable.Rows(row).Item("ProductIDLink")) Then
                ShopName = "**"
            Else
                ShopName = ""
            End If
            ' The marker is appended only to ProductName. Rows that fall back to OtherFoodName or
            ' to "-" show no marker.
            If Not IsDBNull(dtTable.Rows(row).Item("ProductName")) Then
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & strAdminCssClass & """>" & dtTable.Rows(row).Item("ProductName") + ShopName & "</td>")
            ElseIf Not IsDBNull(dtTable.Rows(row).Item("OtherFoodName")) Then
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & strAdminCssClass & """>" & dtTable.Rows(row).Item("OtherFoodName") & "</td>")
            Else
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & strAdminCssClass & """>-</td>")
            End If

            ' Quantity is shown for every row, but only rows with TransactionStatusID 2 add to the
            ' department quantity and GrandTotalQty. A null Amount counts as 0.
            If Not IsDBNull(dtTable.Rows(row).Item("Amount")) Then
                Amount = dtTable.Rows(row).Item("Amount")
                If dtTable.Rows(row).Item("TransactionStatusID") = 2 Then
                    TotalAmount = TotalAmount + Amount
                    GrandTotalQty = GrandTotalQty + Amount
                End If
            Else
                Amount = 0
            End If


            If Not IsDBNull(dtTable.Rows(row).Item("TotalRetailPrice")) Then
                ' Rows with a negative set type other than -4 show a retail price of 0. Set type
                ' -4 and non-negative types show their TotalRetailPrice.
                If dtTable.Rows(row).Item("ProductSettype") < 0 And dtTable.Rows(row).Item("ProductSettype") <> -4 Then
                    Price = 0
                Else
                    Price = dtTable.Rows(row).Item("TotalRetailPrice")
                End If

                ' Unit price is the shown price divided by quantity. With Amount 0 the Double
                ' division gives Infinity or NaN rather than an exception.
                UnitPrice = Price / Amount

                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & UnitPrice.ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")

                ' Zero or negative quantities show dashes in the quantity and share cells.
                If Amount > 0 Then
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & Amount.ToString(FormatObject.QtyFormat, myCulture) & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (Amount / TotalAmount1).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                Else
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>-</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>-</td>")
                End If

                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (Price).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                ' Retail share is measured against SubTotalPriceValue from the first pass. For
                ' example, 50 out of 1000 gives 0.05.
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (Price / SubTotalPriceValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")


                ' The set-type test mirrors the one used for the displayed price, so the
                ' department and overall retail sums cover only prices that are shown. Only rows
                ' with TransactionStatusID 2 are added.
                If (dtTable.Rows(row).Item("TransactionStatusID") = 2 And (dtTable.Rows(row).Item("ProductSettype") >= 0 Or dtTable.Rows(row).Item("ProductSettype") = -4)) Then

                    TotalSaleAmount = TotalSaleAmount + dtTable.Rows(row).Item("TotalRetailPrice")
                    GrandTotalPriceAll = GrandTotalPriceAll + dtTable.Rows(row).Item("TotalRetailPrice")
                End If

            Else
                ' With no retail price, the price cells show 0 and UnitPrice is cleared; the
                ' quantity cells follow the same rule as above.
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")

                If Amount > 0 Then
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & Amount.ToString(FormatObject.QtyFormat, myCulture) & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (Amount / TotalAmount1).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                Else
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>-</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>-</td>")
                End If
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & CDbl(0).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")


                UnitPrice = 0
            End If

            ' DiffPrice is retail minus TotalPrice, counted as part of the row's discount. It is
            ' shown on every matching row but summed only for TransactionStatusID 2, into the
            ' department price-difference total and SubTotalDiscount.
            If Not IsDBNull(dtTable.Rows(row).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(row).Item("TotalPrice")) And (dtTable.Rows(row).Item("ProductSettype") >= 0 Or dtTable.Rows(row).Item("ProductSettype") = -4) Then
                DiffPrice = dtTable.Rows(row).Item("TotalRetailPrice") - dtTable.Rows(row).Item("TotalPrice")
                If dtTable.Rows(row).Item("TransactionStatusID") = 2 Then
                    GroupSpacialDiscount = GroupSpacialDiscount + (dtTable.Rows(row).Item("TotalRetailPrice") - dtTable.Rows(row).Item("TotalPrice"))
                    SubTotalDiscount = SubTotalDiscount + (dtTable.Rows(row).Item("TotalRetailPrice") - dtTable.Rows(row).Item("TotalPrice"))
                End If
            Else
                DiffPrice = 0
            End If
            ' DiscountLoop is rebuilt for each row and stays 0 unless the row has
            ' TransactionStatusID 2. For example, a member discount of 10 plus a coupon of 5 gives
            ' 15, with 10 added to slot 2 and 5 to slot 4.
            DiscountLoop = 0
            If dtTable.Rows(row).Item("TransactionStatusID") = 2 Then
                If Not IsDBNull(dtTable.Rows(row).Item("MemberDiscount")) Then
                    DiscountLoop = DiscountLoop + dtTable.Rows(row).Item("MemberDiscount")
                    DiscountArray(2) = DiscountArray(2) + dtTable.Rows(row).Item("MemberDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(row).Item("StaffDiscount")) Then
                    DiscountLoop = DiscountLoop + dtTable.Rows(row).Item("StaffDiscount")
                    DiscountArray(3) = DiscountArray(3) + dtTable.Rows(row).Item("StaffDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(row).Item("CouponDiscount")) Then
                    DiscountLoop = DiscountLoop + dtTable.Rows(row).Item("CouponDiscount")
                    DiscountArray(4) = DiscountArray(4) + dtTable.Rows(row).Item("CouponDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(row).Item("OtherPercentDiscount")) Then
                    DiscountLoop = DiscountLoop + dtTable.Rows(row).Item("OtherPercentDiscount")
                    DiscountArray(6) = DiscountArray(6) + dtTable.Rows(row).Item("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(row).Item("EachProductOtherDiscount")) Then
                    DiscountLoop = DiscountLoop + dtTable.Rows(row).Item("EachProductOtherDiscount")
                    DiscountArray(6) = DiscountArray(6) + dtTable.Rows(row).Item("EachProductOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(row).Item("VoucherDiscount")) Then
                    DiscountLoop = DiscountLoop + dtTable.Rows(row).Item("VoucherDiscount")
                    DiscountArray(5) = DiscountArray(5) + dtTable.Rows(row).Item("VoucherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(row).Item("PricePromotionDiscount")) Then
                    DiscountLoop = DiscountLoop + dtTable.Rows(row).Item("PricePromotionDiscount")
                    DiscountArray(1) = DiscountArray(1) + dtTable.Rows(row).Item("PricePromotionDiscount")
                End If
                ' The row's listed discounts go both into the department total and into
                ' SubTotalFillUp, which feeds slot 0 of DiscountArray at the end.
                GroupSaleDiscount = GroupSaleDiscount + DiscountLoop
                SubTotalFillUp = SubTotalFillUp + DiscountLoop
            End If

            ' Discount and net come from the same parts. For example, Price 100, DiffPrice 10 and
            ' DiscountLoop 15 show a discount of 25 and a net of 75, whose share is 75 /
            ' SubTotalSaleValue.
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (DiscountLoop + DiffPrice).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (Price - DiscountLoop - DiffPrice).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & ((Price - DiscountLoop - DiffPrice) / SubTotalSaleValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
            ' Net values of rows with TransactionStatusID 2 build the department net and TotalAll.
            ' Net values of other statuses go only to GrandTotalSaleValue, which is passed to the
            ' summary.
            If dtTable.Rows(row).Item("ProductSettype") >= 0 Or dtTable.Rows(row).Item("ProductSettype") = -4 Then
                If dtTable.Rows(row).Item("TransactionStatusID") = 2 Then
                    TotalMoneyDiscount = TotalMoneyDiscount + (Price - DiscountLoop - DiffPrice)
                    TotalAll = TotalAll + (Price - DiscountLoop - DiffPrice)
                Else
                    GrandTotalSaleValue = GrandTotalSaleValue + (Price - DiscountLoop - DiffPrice)
                End If
            End If

            ' VATType 0 shows N, 1 shows V, and any other value shows E.
            If dtTable.Rows(row).Item("VATType") = 0 Then
                VATName = "N"
            ElseIf dtTable.Rows(row).Item("VATType") = 1 Then
                VATName = "V"
            Else
                VATName = "E"
            End If
            strBuilder = strBuilder.Append("<td align=""center"" class=""" & strAdminCssClass & """>" & VATName & "</td>")

            strBuilder = strBuilder.Append("</tr>")
            sNo = sNo + 1

            ' This row's codes are remembered for the break test on the next row. Nulls become "",
            ' as they did at the top of the loop, so the comparisons line up.
            If Not IsDBNull(dtTable.Rows(row).Item("ProductGroupCode")) Then
                ParentGroupCode = dtTable.Rows(row).Item("ProductGroupCode")
            Else
                ParentGroupCode = ""
            End If

            If Not IsDBNull(dtTable.Rows(row).Item("ProductDeptCode")) Then
                ChildGroupCode = dtTable.Rows(row).Item("ProductDeptCode")
            Else
                ChildGroupCode = ""
            End If

        Next

        ' sNo is at least 1 here, so the last department's subtotal row is always written.
        If sNo > 0 Then
            strBuilder = strBuilder.Append("<tr bgColor=""" & WhiteBGColor & """>")
            ' After a VB For loop, row equals Rows.Count, so row - 1 is the last data row. An
            ' empty dtTable leaves row at 0 and gets a blank label.
            If row > 0 Then
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(91)(LangField) + " " + dtTable.Rows(row - 1).Item("ProductDeptName") + "</td>")
            Else
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" & strAdminCssClass & """></td>")
            End If

            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & TotalAmount.ToString(FormatObject.QtyFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalAmount / TotalAmount1).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & TotalSaleAmount.ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalSaleAmount / SubTotalPriceValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (GroupSpacialDiscount + GroupSaleDiscount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalMoneyDiscount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalMoneyDiscount / SubTotalSaleValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
            strBuilder = strBuilder.Append("<td></td></tr>")

            ' The last group is closed here. The current department's totals were never added to
            ' the group totals, so each column adds the two together.
            If dtTable.Rows.Count > 0 Then
                Dim dr1 As DataRow
                dr1 = dt2.NewRow
                dr1("Description") = dtTable.Rows(row - 1).Item("ProductGroupName")
                ' For example, earlier departments netting 300 (SaleAmountAll) plus the last
                ' department netting 200 (TotalMoneyDiscount), against a SubTotalSaleValue of
                ' 1000, store 50.
                dr1("Value1") = ((SaleAmountAll + TotalMoneyDiscount) / SubTotalSaleValue * 100).ToString(FormatObject.NumericFormat, myCulture)
                dt2.Rows.Add(dr1)

                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(89)(LangField) + " " + dtTable.Rows(row - 1).Item("ProductGroupName") + dtLang.Rows(90)(LangField) + "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalAmount + TotalQtyPerGroup).ToString(FormatObject.QtyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & ((TotalAmount + TotalQtyPerGroup) / TotalAmount1).ToString(FormatObject.PercentFormat, myCulture) & "</td>")

                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (TotalAmountPerGroup + TotalSaleAmount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & ((TotalAmountPerGroup + TotalSaleAmount) / SubTotalPriceValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (GrandTotalAmount1 + GroupSpacialDiscount + GrandTotalAmountAll + GroupSaleDiscount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (SaleAmountAll + TotalMoneyDiscount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & ((SaleAmountAll + TotalMoneyDiscount) / SubTotalSaleValue).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td></td></tr>")

                ' A spacer row and then the grand total row, built from the first-pass sums, so
                ' every share in it is 1.
                strBuilder = strBuilder.Append("<tr><td colspan=""12"" height=""5""></td></tr>")
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(92)(LangField) + "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & CDbl(TotalAmount1).ToString(FormatObject.QtyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & ((TotalAmount1 / TotalAmount1)).ToString(FormatObject.PercentFormat, myCulture) & "</td>")

                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (SubTotalPriceValue).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & ((SubTotalPriceValue / SubTotalPriceValue)).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                ' The grand discount is retail minus sale price from the first pass, not the sum
                ' of the per-row discount columns.
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (SubTotalPriceValue - SubTotalSaleValue).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & (SubTotalSaleValue).ToString(FormatObject.CurrencyFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & strAdminCssClass & """>" & ((SubTotalSaleValue / SubTotalSaleValue)).ToString(FormatObject.PercentFormat, myCulture) & "</td>")
                strBuilder = strBuilder.Append("<td></td></tr>")
            End If

        End If

        Dim ShopQuery As String
        ' The summary section runs only when ShowSummary is True, and the HTML table is closed
        ' only on this path.
        If ShowSummary Then
            ShopQuery = ""
            If ShopID > 0 Then
                ' A ShopID of 0 or less adds no shop filter, so every shop is included.
                ShopQuery = " AND a.ShopID = " & ShopID.ToString
            End If
            Dim DateQuery As String = ""
            If StartDate <> "" And EndDate <> "" Then
                ' StartDate and EndDate are placed into the SQL as written, so they must already
                ' be SQL date literals. The date filter is added only when both are non-empty.
                DateQuery = " AND SaleDate >= " & StartDate & " AND SaleDate < " & EndDate
            End If

            Dim tmpVATOfServiceCharge As Double
            tmpVATOfServiceCharge = 0
            ' The VAT display type comes from ProductLevel for the shop, or for ProductLevelID 1
            ' when ShopID is 0. VATName defaults to V and becomes E when DisplayReceiptVATableType
            ' is 2.
            dt1 = objDB.List("select * from ProductLevel where ProductLevelID=" & If(ShopID = 0, 1, ShopID).ToString, objCnn)
            VATName = "V"
            If dt1.Rows.Count > 0 Then
                If dt1.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                    VATName = "E"
                End If
            Else
                ' If that level is missing, the first row that is a shop and not deleted decides
                ' instead.
                dt1 = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
                If dt1.Rows.Count > 0 Then
                    If dt1.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                        VATName = "E"
                    End If
                End If
            End If

            Dim strExemptVAT As String = ""
            ' When the TransactionExemptVAT column does not exist, a constant 0 is selected under
            ' the same name, so the read below works either way.
            If (POSDBSQLFront.POSUtilSQL.IsFieldNameExist(objDB, objCnn, "OrderTransaction", "TransactionExemptVAT")) = True Then
                strExemptVAT = strExemptVAT & ", Sum(TransactionExemptVAT) as TransactionExemptVAT "
            Else
                strExemptVAT = strExemptVAT & ", 0 as TransactionExemptVAT "
            End If

            ' An aggregate with no GROUP BY returns one row even when nothing matches, with NULL
            ' sums. That is why Rows(0) is read directly and checked for DBNull.
            dt = objDB.List("select SUM(a.ServiceCharge) AS ServiceCharge, SUM(a.ServiceChargeVAT) AS ServiceChargeVAT " & strExemptVAT & _
                            "from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0" & DateQuery & ShopQuery & timeString, objCnn)

            If Not IsDBNull(dt.Rows(0).Item("ServiceCharge")) Then
                ' The service charge is kept with its VAT included, and the VAT part is stored
                ' separately for the E branch.
                SubTotalServiceCharge = dt.Rows(0).Item("ServiceCharge") + dt.Rows(0).Item("ServiceChargeVAT")
                tmpVATOfServiceCharge = dt.Rows(0).Item("ServiceChargeVAT")
            Else
                SubTotalServiceCharge = 0
            End If

            If Not IsDBNull(dt.Rows(0).Item("TransactionExemptVAT")) Then
                SubTotalVATAmount = dt.Rows(0).Item("TransactionExemptVAT")
            Else
                SubTotalVATAmount = 0
            End If
            strBuilder = strBuilder.Append("<tr><td colspan=""12"" height=""5""></td></tr>")

            ' In the V branch, the service charge including its VAT is added and exempt VAT
            ' subtracted. For example, a net of 1000 with a charge of 100 plus 7 VAT and an exempt
            ' VAT of 20 gives 1087.
            If VATName = "V" Then
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""9"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(93)(LangField) + "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & SubTotalServiceCharge.ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                TotalAll = TotalAll + SubTotalServiceCharge
                If SubTotalVATAmount <> 0 Then
                    strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                    strBuilder = strBuilder.Append("<td colspan=""9"" align=""right"" class=""" & strAdminCssClass & """>" & POSBackOfficeReport.BackOfficeReport.GetLanguageText(dtLang, 143, LangField, "Exempt VAT") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & (-SubTotalVATAmount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                    TotalAll = TotalAll - SubTotalVATAmount

                End If
                ' SummaryPriceValue is the displayed total, passed on to SaleReportSummaryNew.
                SummaryPriceValue = TotalAll

                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""9"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(95)(LangField) + "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & TotalAll.ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
            Else

                ' In the E branch, the service charge is shown without its VAT, and that VAT is
                ' shown inside the VAT row instead.
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""9"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(93)(LangField) + "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & ((SubTotalServiceCharge - tmpVATOfServiceCharge)).ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")

                Dim dt10 As DataTable
                ' VAT here is the sum of TransactionExcludeVAT over the same filter as the service
                ' charge query.
                dt10 = objDB.List("select SUM(a.TransactionExcludeVAT) AS TotalVAT " & _
                                                "from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0" & DateQuery & ShopQuery & timeString, objCnn)
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""9"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(94)(LangField) + "</td>")
                If Not IsDBNull(dt10.Rows(0).Item("TotalVAT")) Then
                    strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & CDbl(dt10.Rows(0).Item("TotalVAT") + tmpVATOfServiceCharge).ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")

                    ' For example, a net of 1000, a service charge of 100 + 7 and a TotalVAT of 70
                    ' show a VAT row of 77, give a SummaryPriceValue of 1107 and a TotalAll of
                    ' 1177. When TotalVAT is null, neither value takes the service charge.
                    SummaryPriceValue = TotalAll + SubTotalServiceCharge
                    TotalAll = TotalAll + (SubTotalServiceCharge + dt10.Rows(0).Item("TotalVAT"))
                Else
                    strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & CDbl(0).ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")

                End If

                ' Exempt VAT is taken off both the displayed total and the value passed to the
                ' summary.
                If SubTotalVATAmount <> 0 Then
                    strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                    strBuilder = strBuilder.Append("<td colspan=""9"" align=""right"" class=""" & strAdminCssClass & """>" & POSBackOfficeReport.BackOfficeReport.GetLanguageText(dtLang, 143, LangField, "Exempt VAT") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & (-SubTotalVATAmount).ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
                    TotalAll = TotalAll - SubTotalVATAmount
                    SummaryPriceValue = SummaryPriceValue - SubTotalVATAmount

                End If
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""9"" align=""right"" class=""" + strAdminCssClass + """>" + dtLang.Rows(95)(LangField) + "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & TotalAll.ToString(FormatObject.CurrencyFormat, myCulture) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
            End If
            ' This method does not write the opening table tag, so the caller must supply it ahead
            ' of ResultString.
            strBuilder = strBuilder.Append("</table>")

            Dim dtPropertyValue1 As DataTable
            ' A comment quantity table is added only when this property row exists and its
            ' PropertyValue is 1.
            dtPropertyValue1 = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=1 AND PropertyID=91 AND KeyID=1", objCnn)

            If dtPropertyValue1.Rows.Count > 0 Then
                If dtPropertyValue1.Rows(0).Item("PropertyValue") = 1 Then
                    Dim dtComment As DataTable
                    ' Comment quantities are summed from ordercommentdetail by matching CommentID
                    ' to ProductID and grouping per product, with the same status, receipt, date
                    ' and shop filters as above.
                    dtComment = objDB.List("select SUM(b.Amount) As TotalQty,ProductID,ProductCode,ProductName from ordertransaction a, ordercommentdetail b, Products p " & _
                                                "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.CommentID=p.ProductID AND a.TransactionStatusID=2 AND a.ReceiptID>0 AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ShopQuery & " group by ProductID,ProductCode,ProductName", objCnn)
                    strBuilder = strBuilder.Append("<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
                    strBuilder = strBuilder.Append("<tr bgColor=""" & AdminBGColor & """>")
                    strBuilder = strBuilder.Append("<td align=""center"" class=""tdHeader"">Comment Code</td>")
                    strBuilder = strBuilder.Append("<td align=""center"" class=""tdHeader"">Comment Name</td>")
                    strBuilder = strBuilder.Append("<td align=""center"" class=""tdHeader"">Qty</td>")
                    strBuilder = strBuilder.Append("</tr>")
                    ' Reusing row is harmless here, because the main loop and its row - 1 reads
                    ' are finished.
                    For row = 0 To dtComment.Rows.Count - 1
                        strBuilder = strBuilder.Append("<tr>")
                        strBuilder = strBuilder.Append("<td align=""left"" class=""smallText"">" + dtComment.Rows(row).Item("ProductCode") + "</td>")
                        strBuilder = strBuilder.Append("<td align=""left"" class=""smallText"">" + dtComment.Rows(row).Item("ProductName") + " </td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & CDbl(dtComment.Rows(row).Item("TotalQty")).ToString(FormatObject.QtyFormat, myCulture) & "</td>")
                        strBuilder = strBuilder.Append("</tr>")
                    Next
                    strBuilder = strBuilder.Append("</table>")
                End If
            End If

            ' Slot 0 is the total discount: price differences plus listed discounts from rows with
            ' TransactionStatusID 2.
            DiscountArray(0) = SubTotalDiscount + SubTotalFillUp

            ' Price differences are reported together with the price promotion discount in slot 1.
            DiscountArray(1) = DiscountArray(1) + SubTotalDiscount

            ' The summary HTML is added only when dtTable has rows, and uses the totals and
            ' discounts gathered above.
            If dtTable.Rows.Count > 0 Then
                Dim htmlcode As String
                htmlcode = SaleReportSummaryNew(SummaryPriceValue, GrandTotalPriceAll, VATAmount, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, TotalVATAmount, TotalAll, GrandTotalSaleValue, PaymentResult, PayByCreditMoney, DiscountArray, True, False, LangID, LangPath, timeString, objCnn)
                strBuilder = strBuilder.Append(htmlcode)
            End If
        End If


        ' grandTotal gets TotalAll. With ShowSummary it includes the service charge, VAT and
        ' exempt VAT adjustments; without it, it is the net of rows with TransactionStatusID 2
        ' only.
        grandTotal = TotalAll

        ' The report HTML leaves through ResultString.
        ResultString = strBuilder.ToString
        Return mstrData
    End Function


#End Region

End Class
