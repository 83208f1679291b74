' Renders a sales-by-department report as HTML table rows, grouped by product group, into the
' ByRef outputString, and fills GraphData with chart rows and per-group net sales. A first pass
' over dtTable sums the denominators used for every percentage column, and a second pass emits one
' row per department. The second pass closes a group with a subtotal row whenever the group code
' changes from the previous row, so rows of one group must be adjacent in dtTable. After the loop
' the last group's subtotal and a grand-total row are written, then the table is closed and the
' group sales table is added to GraphData.
Imports System
Imports System.Data
Imports System.Math
Imports System.Data.SqlClient
Imports System.Globalization

Imports BackOfficeClass.Configuration
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient


Partial Public Class GenReports

    ''' <summary>
    ''' Appends to outputString after clearing it, and adds two tables, "Data" and "ParentTable", to
    ''' GraphData. ShowGrop picks the chart granularity: one GraphData row per department when True,
    ''' one per product group when False; it also decides whether the subtotal label carries the
    ''' language prefix. isAddSalePriceVATColumn adds two VAT cells to every row.
    ''' </summary>
    Public Function GenOutputSaleByDept(ByRef GraphData As DataSet, ShowGrop As Boolean, isAddSalePriceVATColumn As Boolean, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double,
    ShowSummary As Boolean, GrayBGColor As String, AdminBGColor As String, dtTable As DataTable, PaymentResult As DataTable, PayByCreditMoney As DataTable,
    ShopID As Integer, StartDate As String, EndDate As String, LangID As Integer,
    LangPath As String, objCnn As MySqlConnection) As String

        ' Rows 13 and 14 of this language table give the subtotal prefix and the grand-total
        ' label, read from the column named by lang.
        Dim rs2 As DataTable = LangInfo(10, 2, -1, LangPath)
        Dim bgcolor As String
        Dim i As Integer
        Dim rowCount As Integer
        Dim sql As String
        Dim TotalAmount As Double
        Dim TotalProductAmount As Double
        Dim UseCurrency As String

        Dim pProductDeptCode As String
        Dim lang As String
        Dim PCur As DataTable

        Dim usePref As CPreferences
        Dim PrefCur As DataTable

        Dim categoryCur As String
        Dim TotalCost As Double

        Dim TotalSale As Double
        Dim TotalGroupSale As Double
        Dim TotalOtherSale As Double

        Dim TotalMemberSale As Double
        Dim TotalMemberDiscount As Double

        Dim tmpSaleByVAT As Decimal
        Dim tmpSaleByVATDisv As Decimal

        lang = "lang" & CStr(LangID)
        PCur = Fm.FormatParam(FormatObject, LangID, objCnn)

        'configure currency
        Dim cultureInfo As CultureInfo = New CultureInfo(FormatObject.CultureString)

        outputString = ""

        Dim tmpNetSale As Double
        Dim tmpDiscount As Double
        Dim tmpPrice As Double

        TotalMemberSale = 0.0
        TotalCost = 0.0
        TotalMemberDiscount = 0.0
        TotalProductAmount = 0.0

        TotalGroupSale = 0.0
        TotalSale = 0.0
        TotalOtherSale = 0.0
        TotalAmount = 0.0

        ' Adding a table whose name GraphData already holds throws, so GraphData must not already
        ' contain "Data".
        Dim GraphTable As DataTable = GraphData.Tables.Add("Data")
        GraphTable.Columns.Add("Description")
        GraphTable.Columns.Add("Value1", GetType(Double))

        ' VB bounds make this eight slots, 0 to 7. The row loop fills slots 1 to 6 by discount
        ' kind, and slot 0 is set after the loop.
        Dim OtherDiscSum(7) As Double

        Dim tmpRetailPrice As Double

        tmpRetailPrice = 0

        bgcolor = "white"

        usePref = New CPreferences

        PrefCur = usePref.PropertyInfo(usePref.group.Shop, objCnn)

        Dim CSSclass As String
        CSSclass = "smallText"
        rowCount = 1

        Dim GrandTotalAmount As Double
        Dim TotalSalePrice As Double
        Dim TotalSalePriceNoVAT As Double = 0.0
        GrandTotalAmount = 0
        TotalSalePrice = 0.0

        Dim TotalOtherDisc As Double

        ' Collects one row per product group, holding its net sale. It is added to GraphData only
        ' after every group has been closed.
        Dim dtSaleGroup As New DataTable("ParentTable")
        Dim dr2 As DataRow

        Dim dc As DataColumn

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.ColumnName = "ProductGroupName"
        dtSaleGroup.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.Double")
        dc.ColumnName = "ProductGroupSale"
        dtSaleGroup.Columns.Add(dc)

        Dim TotalRetailPriceBeforeVAT As Decimal = 0
        Dim TotalRetailPriceVAT As Decimal = 0
        Dim TotalPbV As Decimal = 0

        ' Nine cells per row: code, name, quantity, quantity share, sale, sale share, discount,
        ' net sale and net share. The two VAT cells make eleven, and the value is used as the
        ' colspan of each group header.
        Dim ColumnCount As Integer = 9
        If isAddSalePriceVATColumn = True Then
            ColumnCount += 2
        End If

        ' The first pass computes whole-report totals before any row is written, because each
        ' row's share columns divide by them. Null cells are skipped, so they add nothing.
        For i = 0 To dtTable.Rows.Count - 1

            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                TotalSalePriceNoVAT += dtTable.Rows(i).Item("SalePrice")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                TotalSalePrice += dtTable.Rows(i).Item("TotalRetailPrice")
            End If

            If isAddSalePriceVATColumn = True Then
                If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPriceBeforeVAT")) Then
                    TotalRetailPriceBeforeVAT += dtTable.Rows(i).Item("TotalRetailPriceBeforeVAT")
                End If
                If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPriceVAT")) Then
                    TotalRetailPriceVAT += dtTable.Rows(i).Item("TotalRetailPriceVAT")
                End If
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then
                GrandTotalAmount += dtTable.Rows(i).Item("Amount")
            End If
        Next

        ' Per-group accumulators; they are printed in the subtotal row and reset when the next
        ' group starts.
        Dim GroupRetailPriceBeforeVAT As Decimal = 0, GroupRetailPriceVAT As Decimal = 0, GroupNetSale As Decimal = 0

        For i = 0 To dtTable.Rows.Count - 1

            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                categoryCur = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                categoryCur = ""
            End If

            'Group item by ProductGroupCode
            If pProductDeptCode <> categoryCur Then
                ' Closes the previous group, which is why the label and graph rows read row i - 1
                ' rather than the current row.
                If i <> 0 Then
                    outputString = outputString & "<tr bgColor=""" & bgcolor & """>"
                    If ShowGrop Then
                        outputString += "<td colspan=""2"" align=""right"" class=""" + CSSclass + """>" + dtTable.Rows(i - 1).Item("ProductGroupName") + "</td>"
                    Else
                        outputString += "<td colspan=""2"" align=""right"" class=""" + CSSclass + """>" + rs2.Rows(13).Item(lang) + " " + dtTable.Rows(i - 1).Item("ProductGroupName") + "</td>"
                    End If

                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalProductAmount.ToString(FormatObject.QtyFormat, cultureInfo) & "</td>"
                    ' Quantity share of the whole report; for example, a group quantity of 5 out
                    ' of GrandTotalAmount 20 gives 0.25, shown in PercentFormat.
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalProductAmount / GrandTotalAmount).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
                    If isAddSalePriceVATColumn = True Then
                        outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & GroupRetailPriceBeforeVAT.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                        outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & GroupRetailPriceVAT.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                    End If
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalMemberSale.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalMemberSale / TotalSalePrice).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
                    ' Group discount is retail minus charged price (TotalCost) plus the summed
                    ' member, staff, coupon, voucher, promotion and other discounts
                    ' (TotalMemberDiscount).
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalCost + TotalMemberDiscount).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & CDbl(GroupNetSale).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                    ' Net-sale share divides by the SalePrice total from the first pass, not by
                    ' the retail total used for the sale share.
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (GroupNetSale / TotalSalePriceNoVAT).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
                    outputString = outputString & "</tr>"

                    If ShowGrop = False Then
                        dr2 = GraphTable.NewRow()
                        dr2("Description") = dtTable.Rows(i - 1).Item("ProductGroupName")
                        ' Value1 is the group's net share times 100, formatted as text in
                        ' NumericFormat and stored into the Double column.
                        dr2("Value1") = (GroupNetSale / TotalSalePriceNoVAT * 100).ToString(FormatObject.NumericFormat, cultureInfo)
                        GraphTable.Rows.Add(dr2)
                    End If

                    'Keep data for graph
                    dr2 = dtSaleGroup.NewRow()
                    dr2("ProductGroupName") = dtTable.Rows(i - 1).Item("ProductGroupName")
                    dr2("ProductGroupSale") = GroupNetSale
                    dtSaleGroup.Rows.Add(dr2)

                    ' Only the group accumulators are reset; TotalAmount, TotalGroupSale,
                    ' TotalSale, TotalOtherSale and TotalPbV keep running for the grand-total row.
                    TotalCost = 0
                    TotalMemberDiscount = 0
                    GroupRetailPriceBeforeVAT = 0
                    GroupRetailPriceVAT = 0
                    GroupNetSale = 0
                    TotalMemberSale = 0
                    TotalProductAmount = 0
                End If

                ' The header for the new group is written after any subtotal, so each group
                ' appears as header, department rows, then subtotal.
                outputString += "<tr><td colspan=""" & ColumnCount & """ class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(i).Item("ProductGroupName") + "</td></tr>"

            End If

            outputString = outputString & "<tr bgColor=""" & bgcolor & """>"

            'DeptCode
            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                outputString += "<td align=""left"" class=""" & CSSclass & """>" & dtTable.Rows(i).Item("ProductDeptCode") & "</td>"
            Else
                outputString = outputString & "<td align=""left"" class=""" & CSSclass & """>-</td>"
            End If

            'Dept Name
            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptName")) Then
                outputString += "<td align=""left"" class=""" & CSSclass & """>" & dtTable.Rows(i).Item("ProductDeptName") + UseCurrency & "</td>"
            Else
                outputString = outputString & "<td align=""left"" class=""" & CSSclass & """>-</td>"
            End If

            'Amount
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & CDbl(dtTable.Rows(i).Item("Amount")).ToString(FormatObject.QtyFormat, cultureInfo) & "</td>"
                ' tmpPrice carries the row's Amount quantity here. It feeds both the group and the
                ' grand quantity totals.
                tmpPrice = CDbl(dtTable.Rows(i).Item("Amount"))
                TotalProductAmount += tmpPrice
                TotalAmount += tmpPrice
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (tmpPrice / GrandTotalAmount).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            Else
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & "-" & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & "-" & "</td>"
                tmpPrice = 0
            End If

            'Sale Price
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then

                ' tmpRetailPrice keeps its value across rows and is reassigned only when this cell
                ' is not null.
                tmpRetailPrice = dtTable.Rows(i).Item("TotalRetailPrice")

                If isAddSalePriceVATColumn = True Then

                    ' Null VAT cells are written back as 0 into the caller's dtTable, so later
                    ' reads of those columns see 0. The first-pass totals already skipped the
                    ' nulls, so they are unchanged.
                    If IsDBNull(dtTable.Rows(i).Item("TotalRetailPriceBeforeVAT")) Then
                        dtTable.Rows(i).Item("TotalRetailPriceBeforeVAT") = 0
                    End If

                    If IsDBNull(dtTable.Rows(i).Item("TotalRetailPriceVAT")) Then
                        dtTable.Rows(i).Item("TotalRetailPriceVAT") = 0
                    End If

                    tmpSaleByVAT = dtTable.Rows(i).Item("TotalRetailPriceBeforeVAT")
                    tmpSaleByVATDisv = dtTable.Rows(i).Item("TotalRetailPriceVAT")

                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & tmpSaleByVAT.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & tmpSaleByVATDisv.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"

                    GroupRetailPriceBeforeVAT += tmpSaleByVAT
                    GroupRetailPriceVAT += tmpSaleByVATDisv
                End If

                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & tmpRetailPrice.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (tmpRetailPrice / TotalSalePrice).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"

                ' TotalMemberSale is the per-group retail subtotal and TotalGroupSale is the
                ' report-wide retail total.
                TotalMemberSale += dtTable.Rows(i).Item("TotalRetailPrice")
                TotalGroupSale += dtTable.Rows(i).Item("TotalRetailPrice")
            Else
                If isAddSalePriceVATColumn = True Then
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (0.0).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (0.0).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                End If

                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (0.0).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"

                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (0.0).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            End If

            ' The price-gap discount needs both prices; if either is null the row counts no such
            ' discount.
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(i).Item("TotalPrice")) Then
                ' Example: TotalRetailPrice 100 and TotalPrice 90 give tmpDiscount 10, added to
                ' the group (TotalCost) and report (TotalSale) discount totals.
                tmpDiscount = dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalPrice")
                TotalCost += dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalPrice")
                TotalSale += dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalPrice")
            Else
                tmpDiscount = 0
            End If

            ' Reset per row so each row's discount cell shows only its own discounts, while the
            ' group and report totals receive the sum below.
            TotalOtherDisc = 0
            'MemberDiscount 2
            If Not IsDBNull(dtTable.Rows(i).Item("MemberDiscount")) Then
                TotalOtherDisc += dtTable.Rows(i).Item("MemberDiscount")
                OtherDiscSum(2) += dtTable.Rows(i).Item("MemberDiscount")
            End If

            'StaffDiscount 3
            If Not IsDBNull(dtTable.Rows(i).Item("StaffDiscount")) Then
                TotalOtherDisc += dtTable.Rows(i).Item("StaffDiscount")
                OtherDiscSum(3) += dtTable.Rows(i).Item("StaffDiscount")
            End If

            'CouponDiscount 4
            If Not IsDBNull(dtTable.Rows(i).Item("CouponDiscount")) Then
                TotalOtherDisc += dtTable.Rows(i).Item("CouponDiscount")
                OtherDiscSum(4) += dtTable.Rows(i).Item("CouponDiscount")
            End If

            'OtherPercentDiscount 6
            If Not IsDBNull(dtTable.Rows(i).Item("OtherPercentDiscount")) Then
                TotalOtherDisc += dtTable.Rows(i).Item("OtherPercentDiscount")
                OtherDiscSum(6) += dtTable.Rows(i).Item("OtherPercentDiscount")
            End If

            ' Per-product other discounts share slot 6 with the percentage discount.
            If Not IsDBNull(dtTable.Rows(i).Item("EachProductOtherDiscount")) Then
                TotalOtherDisc += dtTable.Rows(i).Item("EachProductOtherDiscount")
                OtherDiscSum(6) += dtTable.Rows(i).Item("EachProductOtherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("VoucherDiscount")) Then
                TotalOtherDisc += dtTable.Rows(i).Item("VoucherDiscount")
                OtherDiscSum(5) += dtTable.Rows(i).Item("VoucherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("PricePromotionDiscount")) Then
                TotalOtherDisc += dtTable.Rows(i).Item("PricePromotionDiscount")
                OtherDiscSum(1) += dtTable.Rows(i).Item("PricePromotionDiscount")
            End If

            ' The same row discount feeds the group total (TotalMemberDiscount) and the report
            ' total (TotalOtherSale).
            TotalMemberDiscount += TotalOtherDisc
            TotalOtherSale += TotalOtherDisc

            ' The discount cell combines both sources; continuing the example, a MemberDiscount of
            ' 5 with the price gap of 10 shows 15.
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalOtherDisc + tmpDiscount).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"

            'Manual Discount
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                ' Net sale is retail minus both discount sources; in the example, 100 - 5 - 10
                ' gives 85. With a null retail price the row shows zeros and adds nothing to the
                ' net totals.
                tmpNetSale = dtTable.Rows(i).Item("TotalRetailPrice") - TotalOtherDisc - tmpDiscount
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (tmpNetSale).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (tmpNetSale / TotalSalePriceNoVAT).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"

                GroupNetSale += tmpNetSale
                ' TotalPbV is the report-wide net sale, printed in the grand-total row.
                TotalPbV += tmpNetSale

            Else
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (0.0).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (0.0).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            End If


            ' With ShowGrop each department gets its own graph row; otherwise graph rows come only
            ' from the group subtotals.
            If ShowGrop Then
                dr2 = GraphTable.NewRow()

                If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptName")) Then
                    dr2("Description") = dtTable.Rows(i).Item("ProductDeptName")
                Else
                    dr2("Description") = "-"
                End If

                If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                    ' tmpNetSale is set earlier in this iteration under the same non-null test, so
                    ' it is the current row's value. For example, 85 out of a SalePrice total of
                    ' 425 gives 20.
                    dr2("Value1") = (tmpNetSale / TotalSalePriceNoVAT * 100).ToString(FormatObject.NumericFormat, cultureInfo)
                Else
                    dr2("Value1") = (0.0).ToString(FormatObject.NumericFormat, cultureInfo)
                End If

                GraphTable.Rows.Add(dr2)
            End If

            outputString = outputString & "</tr>"

            rowCount = rowCount + 1

            ' Saved for the next iteration's group-change test; a null code is kept as an empty
            ' string.
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                pProductDeptCode = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                pProductDeptCode = ""
            End If
        Next

        ' rowCount starts at 1 and only increases, so this block runs exactly when dtTable has
        ' rows.
        If rowCount > 0 And dtTable.Rows.Count > 0 Then

            outputString = outputString & "<tr bgColor=""" & bgcolor & """>"

            ' After a For loop, i holds the upper bound plus one, so here it equals the row count
            ' and i - 1 indexes the last row, which belongs to the group still open.
            If i > 0 Then
                If ShowGrop Then
                    outputString += "<td colspan=""2"" align=""right"" class=""" + CSSclass + """>" + dtTable.Rows(i - 1).Item("ProductGroupName") + "</td>"
                Else
                    outputString += "<td colspan=""2"" align=""right"" class=""" + CSSclass + """>" + rs2.Rows(13).Item(lang) + " " + dtTable.Rows(i - 1).Item("ProductGroupName") + "</td>"
                End If
            Else
                outputString = outputString & "<td colspan=""2"" align=""right"" class=""" & CSSclass & """></td>"
            End If

            ' This repeats the in-loop subtotal for the final group, whose change of code never
            ' comes inside the loop.
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalProductAmount.ToString(FormatObject.QtyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalProductAmount / GrandTotalAmount).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            If isAddSalePriceVATColumn = True Then
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & GroupRetailPriceBeforeVAT.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & GroupRetailPriceVAT.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            End If
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalMemberSale.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalMemberSale / TotalSalePrice).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalCost + TotalMemberDiscount).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & CDbl(GroupNetSale).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (GroupNetSale / TotalSalePriceNoVAT).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            outputString = outputString & "</tr>"

            If ShowGrop = False Then
                dr2 = GraphTable.NewRow()
                dr2("Description") = dtTable.Rows(i - 1).Item("ProductGroupName")
                dr2("Value1") = (GroupNetSale / TotalSalePriceNoVAT * 100).ToString(FormatObject.NumericFormat, cultureInfo)
                GraphTable.Rows.Add(dr2)
            End If

            'Keep data for graph
            dr2 = dtSaleGroup.NewRow()
            dr2("ProductGroupName") = dtTable.Rows(i - 1).Item("ProductGroupName")
            dr2("ProductGroupSale") = GroupNetSale
            dtSaleGroup.Rows.Add(dr2)

        End If

        ' The grand-total row uses the report-wide running sums. Its VAT cells come from the
        ' first-pass totals, which skipped null cells.
        If dtTable.Rows.Count > 0 Then
            outputString = outputString & "<tr bgColor=""" & GrayBGColor & """>"
            outputString += "<td colspan=""2"" align=""right"" class=""" + CSSclass + """>" + rs2.Rows(14).Item(lang) + "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalAmount.ToString(FormatObject.QtyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalAmount / GrandTotalAmount).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"

            If isAddSalePriceVATColumn = True Then
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalRetailPriceBeforeVAT.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalRetailPriceVAT.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            End If
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & TotalGroupSale.ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalGroupSale / TotalSalePrice).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            ' Report discount mirrors the per-group discount: price-gap total plus all other
            ' discounts.
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalSale + TotalOtherSale).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & CDbl(TotalPbV).ToString(FormatObject.CurrencyFormat, cultureInfo) & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & CSSclass & """>" & (TotalPbV / TotalSalePriceNoVAT).ToString(FormatObject.PercentFormat, cultureInfo) & "</td>"
            outputString = outputString & "</tr>"

        End If

        ' The closing tag is written even when dtTable is empty, in which case only this tag is
        ' output.
        outputString = outputString & "</table>"

        ' Slot 0 holds the report's total discount, and slot 1 adds the price-gap total to the
        ' promotion discounts gathered in the loop.
        OtherDiscSum(0) = TotalSale + TotalOtherSale
        OtherDiscSum(1) += TotalSale
        ' Adding a table named "ParentTable" throws if GraphData already holds one, so each call
        ' needs a GraphData without it.
        GraphData.Tables.Add(dtSaleGroup)

        Return sql

    End Function


End Class
