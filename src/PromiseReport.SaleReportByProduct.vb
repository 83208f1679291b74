Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Text
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Math
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Financial
Imports System.Data.SqlClient
Imports POSBackOfficeReport.POSBORptControl
Partial Public Class PromiseReport

#Region "Normal Report"

    ''' <summary>
    ''' Builds the product sales report rows into dtTableOut. It groups the input rows by group and
    ''' department, then adds grand totals, the service charge and a Total Sale line. It fills
    ''' GraphData with one value per group and hands discount and payment figures to
    ''' SaleReportSummary, whose DataSet goes back through SummaryResult. dtTable must arrive sorted
    ''' by group and then department, because a break is found only by comparing each row with the
    ''' one before. dtTableOut must already hold every column written here. Results leave only
    ''' through the ByRef tables and datasets.
    ''' </summary>
    Function SaleReportByProductDataTable(ByRef dtTableOut As DataTable, ByRef SummaryResult As DataSet, ByRef GraphData As DataSet, ByVal ShopID As String, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal StartTime As String, ByVal EndTime As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim culture = New CultureInfo(FormatObject.CultureString)
        Dim preferences As New BackOfficeClass.Configuration.CPreferences

        Dim sbResult As New StringBuilder
        Dim dblTotalQty, dblTotalRealPrice, dblTotalRetailPrice, dblPromotionDiscount As Double
        Dim dblTotalRealPriceAll, dblTotalRetailPriceAll, dblPromotionDiscountAll, dblDiscountAll As Double
        Dim dblSumProductTotalRealPrice, dblSumProductTotalRetailPrice, dblSumPromotionDiscount As Double
        Dim dblTotalDiscount, dblProductTotalDiscount, dblProductMemberDisc, dblProductStaffDisc As Double
        Dim dblGroupPromotionDiscount, dblGroupProductDiscount, dblGroupMemberDisc, dblGroupStaffDisc As Double
        Dim dblGrandSumTotalRealPrice, dblGrandSumTotalRetailPrice, sumGroupQty As Double
        Dim dblProductTotalSubTotal, dblCashBackResult, dblMerchantCommission As Double
        Dim dblQty, dblCost, dblDiscount As Double
        Dim strResult As String = Nothing

        Dim Group_Code As String = ""
        Dim Productname As String = ""
        Dim CheckValidCreditCard As Boolean


        ' Per-category discount totals passed on to SaleReportSummary. Index 1 is price promotion,
        ' 2 member, 3 staff, 4 coupon, 5 voucher, and 6 other, which gets both other-discount
        ' columns. Index 0, the overall total, is filled in after the loop. Index 7 is never
        ' written.
        Dim dblFoodDiscount(7) As Double
        Dim PromotionName As String


        Dim dblServiceCharge As Double
        Dim dr As DataRow

        PromotionName = "white"
        Dim tableproperty As DataTable
        tableproperty = preferences.PropertyInfo(1, objCnn)

        Dim cssClassHeader As String = "smallText"
        Dim i As Integer = 1
        Dim sumqty As Double = 0
        Dim totalQty As Double = 0
        ' Chart data: one row per product group, holding the group's name and its net total, later
        ' published as the "Data" table of GraphData.
        Dim dtLabels As New DataTable
        dtLabels.Columns.Add("Description", Type.GetType("System.String"))
        dtLabels.Columns.Add("Value1", Type.GetType("System.Double"))
        Dim drr As DataRow
        Dim p As Integer
        ' The first pass gathers the report-wide denominators that every percentage column divides
        ' by: net sale price, retail price and quantity. A DBNull value adds nothing. These are
        ' Double divisions, so a zero total gives NaN or infinity in the percent text rather than
        ' an exception.
        For p = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(p)("SalePrice")) Then
                dblTotalRealPriceAll += dtTable.Rows(p)("SalePrice")
            End If
            If Not IsDBNull(dtTable.Rows(p)("TotalRetailPrice")) Then
                dblTotalRetailPriceAll += dtTable.Rows(p)("TotalRetailPrice")
            End If
            If Not IsDBNull(dtTable.Rows(p)("Amount")) Then
                totalQty += dtTable.Rows(p)("Amount")
            End If
        Next




        Dim ProductGroupCode, ProductDeptCode As String

        ' The second pass writes the rows. Group_Code and Productname hold the previous row's
        ' ProductGroupCode and ProductDeptCode columns. A change in either column closes the
        ' current department, and a change in the group code also closes the group.
        For p = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(p)("ProductGroupCode")) Then
                ' The local ProductDeptCode receives the ProductGroupCode column and
                ' ProductGroupCode receives the ProductDeptCode column. The comparison below
                ' matches them against Group_Code and Productname in that pairing.
                ProductDeptCode = dtTable.Rows(p)("ProductGroupCode")
            Else
                ProductDeptCode = ""
            End If
            If Not IsDBNull(dtTable.Rows(p)("ProductDeptCode")) Then
                ProductGroupCode = dtTable.Rows(p)("ProductDeptCode")
            Else
                ProductGroupCode = ""
            End If
            ' The first row also breaks, since Group_Code and Productname start empty, unless both
            ' of its codes are empty or null. With p = 0 a break only opens a header, because
            ' there is no earlier department to close.
            If Not (Group_Code = ProductDeptCode And Productname = ProductGroupCode) Then
                If p <> 0 Then

                    ' Closes the previous department with a Summary1 row labelled from row p - 1.
                    ' Its shown discount is the promotion discount plus the other discounts. Its
                    ' totals are then folded into the running group totals before the department
                    ' accumulators are reset below.
                    dr = dtTableOut.NewRow
                    dr("Property") = "Summary1"
                    dr("ColSpan") = 4
                    dr("Header") = "Total for " + dtTable.Rows(p - 1)("ProductDeptName")
                    dr("Qty") = sumqty.ToString(FormatObject.QtyFormat, culture)
                    ' Example: 3 items in a department out of 12 in the whole report gives 0.25,
                    ' which is then rendered by PercentFormat.
                    dr("QtyPercent") = (sumqty / totalQty).ToString(FormatObject.PercentFormat, culture)
                    dr("SubTotal") = dblSumProductTotalRetailPrice.ToString(FormatObject.CurrencyFormat, culture)
                    dr("SubTotalPercent") = (dblSumProductTotalRetailPrice / dblTotalRetailPriceAll).ToString(FormatObject.PercentFormat, culture)
                    dr("Discount") = (dblSumPromotionDiscount + dblProductTotalDiscount).ToString(FormatObject.CurrencyFormat, culture)
                    dr("Total") = dblSumProductTotalRealPrice.ToString(FormatObject.CurrencyFormat, culture)
                    dr("TotalPercent") = (dblSumProductTotalRealPrice / dblTotalRealPriceAll).ToString(FormatObject.PercentFormat, culture)
                    dr("VAT") = ""
                    dtTableOut.Rows.Add(dr)
                    dblGroupPromotionDiscount += dblSumPromotionDiscount
                    dblGroupProductDiscount += dblProductTotalDiscount
                    dblGroupMemberDisc += dblProductMemberDisc
                    dblGroupStaffDisc += dblProductStaffDisc
                    dblGrandSumTotalRealPrice += dblSumProductTotalRealPrice
                    dblGrandSumTotalRetailPrice += dblSumProductTotalRetailPrice
                    sumGroupQty += sumqty

                End If

                ' A group change also emits a Summary2 row and a chart label for the finished
                ' group. The group accumulators are reset only here, so all departments of one
                ' group add into the same Summary2.
                If Group_Code <> ProductDeptCode Then
                    If p <> 0 Then
                        dr = dtTableOut.NewRow
                        dr("Property") = "Summary2"
                        dr("ColSpan") = 4
                        dr("Header") = "Summary for " + dtTable.Rows(p - 1)("ProductGroupName")
                        dr("Qty") = sumGroupQty.ToString(FormatObject.QtyFormat, culture)
                        dr("QtyPercent") = (sumGroupQty / totalQty).ToString(FormatObject.PercentFormat, culture)
                        dr("SubTotal") = dblGrandSumTotalRetailPrice.ToString(FormatObject.CurrencyFormat, culture)
                        dr("SubTotalPercent") = (dblGrandSumTotalRetailPrice / dblTotalRetailPriceAll).ToString(FormatObject.PercentFormat, culture)
                        dr("Discount") = (dblGroupPromotionDiscount + dblGroupProductDiscount).ToString(FormatObject.CurrencyFormat, culture)
                        dr("Total") = dblGrandSumTotalRealPrice.ToString(FormatObject.CurrencyFormat, culture)
                        dr("TotalPercent") = (dblGrandSumTotalRealPrice / dblTotalRealPriceAll).ToString(FormatObject.PercentFormat, culture)
                        dr("VAT") = ""
                        dtTableOut.Rows.Add(dr)

                        drr = dtLabels.NewRow
                        drr("Description") = dtTable.Rows(p - 1)("ProductGroupName")
                        drr("Value1") = dblGrandSumTotalRealPrice
                        dtLabels.Rows.Add(drr)
                    End If


                    dblGroupPromotionDiscount = 0
                    dblGroupProductDiscount = 0
                    dblGroupMemberDisc = 0
                    dblGroupStaffDisc = 0
                    dblGrandSumTotalRealPrice = 0
                    dblGrandSumTotalRetailPrice = 0
                    sumGroupQty = 0
                End If
                ' Header1 spans the full row and names the new group and department. The item
                ' counter i and the department accumulators restart for it.
                dr = dtTableOut.NewRow
                dr("Property") = "Header1"
                dr("ColSpan") = 12
                dr("Header") = dtTable.Rows(p)("ProductGroupName") + " :: " + dtTable.Rows(p)("ProductDeptName")
                dtTableOut.Rows.Add(dr)

                i = 1
                dblSumPromotionDiscount = 0
                dblProductTotalDiscount = 0
                dblProductMemberDisc = 0
                dblProductStaffDisc = 0
                dblSumProductTotalRealPrice = 0
                dblSumProductTotalRetailPrice = 0
                sumqty = 0

            End If

            ' Detail row for one sale line. Header carries the running item number within the
            ' department.
            dr = dtTableOut.NewRow
            dr("Property") = "Detail"
            dr("ColSpan") = 0
            dr("Header") = i.ToString
            sbResult = sbResult.Append("<tr bgColor=""" & PromotionName & """>")
            sbResult = sbResult.Append("<td align=""right"" class=""" & cssClassHeader & """>" & i.ToString & ")</td>")
            If Not IsDBNull(dtTable.Rows(p)("ProductCode")) Then
                dr("ProductCode") = dtTable.Rows(p)("ProductCode")
            Else
                dr("ProductCode") = "-"
            End If
            Dim ChkTrackings As String

            ' Marker appended to the product name: "**" for a negative ProductSettype, otherwise
            ' "*" when OrderStatusID is 5.
            If dtTable.Rows(p)("ProductSettype") < 0 Then
                ChkTrackings = "**"
            Else
                If dtTable.Rows(p)("OrderStatusID") = 5 Then
                    ChkTrackings = "*"
                Else
                    ChkTrackings = ""
                End If

            End If

            ' Falls back to OtherFoodName and then "-". Only ProductName gets the marker.
            If Not IsDBNull(dtTable.Rows(p)("ProductName")) Then
                dr("ProductName") = dtTable.Rows(p)("ProductName") + ChkTrackings
            ElseIf Not IsDBNull(dtTable.Rows(p)("OtherFoodName")) Then
                dr("ProductName") = dtTable.Rows(p)("OtherFoodName")
            Else
                dr("ProductName") = "-"
            End If


            ' A null Amount counts as zero quantity and adds nothing to the department or report
            ' quantity.
            If Not IsDBNull(dtTable.Rows(p)("Amount")) Then
                dblQty = dtTable.Rows(p)("Amount")
                sumqty += dblQty
                dblTotalQty += dblQty
            Else
                dblQty = 0
            End If

            If Not IsDBNull(dtTable.Rows(p)("TotalRetailPrice")) Then

                ' Negative set types other than -4 show a zero subtotal and stay out of the
                ' department retail and net sums. Rows with -4 count like ordinary products.
                If dtTable.Rows(p)("ProductSettype") < 0 And dtTable.Rows(p)("ProductSettype") <> -4 Then
                    dblTotalRetailPrice = 0
                Else
                    dblTotalRetailPrice = dtTable.Rows(p)("TotalRetailPrice")
                End If

                ' Unit price is retail divided by quantity; for example, 30.00 for 3 items gives
                ' 10.00. Zero quantity shows 0 instead of dividing.
                If dblQty <> 0 Then dblCost = dblTotalRetailPrice / dblQty Else dblCost = 0

                dr("UnitPrice") = dblCost.ToString(FormatObject.CurrencyFormat, culture)
                ' A zero or negative quantity prints "-" for both the quantity and its share.
                If dblQty > 0 Then
                    dr("Qty") = dblQty.ToString(FormatObject.QtyFormat, culture)
                    dr("QtyPercent") = (dblQty / totalQty).ToString(FormatObject.PercentFormat, culture)
                Else
                    dr("Qty") = "-"
                    dr("QtyPercent") = "-"
                End If
                dr("SubTotal") = dblTotalRetailPrice.ToString(FormatObject.CurrencyFormat, culture)
                dr("SubTotalPercent") = (dblTotalRetailPrice / dblTotalRetailPriceAll).ToString(FormatObject.PercentFormat, culture)

                ' dblProductTotalSubTotal collects the retail price of counted rows across the
                ' whole report. It later becomes the base for the discount percentages in
                ' SaleReportSummary.
                If dtTable.Rows(p)("ProductSettype") >= 0 Or dtTable.Rows(p)("ProductSettype") = -4 Then
                    dblSumProductTotalRetailPrice += dtTable.Rows(p)("TotalRetailPrice")
                    dblProductTotalSubTotal += dtTable.Rows(p)("TotalRetailPrice")
                End If
            Else
                dr("UnitPrice") = (0).ToString(FormatObject.CurrencyFormat, culture)


                If dblQty > 0 Then
                    dr("Qty") = dblQty.ToString(FormatObject.QtyFormat, culture)
                    dr("QtyPercent") = (dblQty / totalQty).ToString(FormatObject.PercentFormat, culture)
                Else
                    dr("Qty") = "-"
                    dr("QtyPercent") = "-"
                End If
                dr("SubTotal") = (0).ToString(FormatObject.CurrencyFormat, culture)
                dr("SubTotalPercent") = (0).ToString(FormatObject.PercentFormat, culture)
                dblCost = 0

            End If

            ' The promotion discount is the gap between retail and charged price, for example 100
            ' - 90 = 10. It is counted only when both prices exist and the set type counts;
            ' otherwise the row has no promotion discount.
            If Not IsDBNull(dtTable.Rows(p)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(p)("TotalPrice")) And (dtTable.Rows(p)("ProductSettype") >= 0 Or dtTable.Rows(p)("ProductSettype") = -4) Then

                dblPromotionDiscount = dtTable.Rows(p)("TotalRetailPrice") - dtTable.Rows(p)("TotalPrice")
                dblSumPromotionDiscount += dtTable.Rows(p)("TotalRetailPrice") - dtTable.Rows(p)("TotalPrice")
                dblPromotionDiscountAll += dtTable.Rows(p)("TotalRetailPrice") - dtTable.Rows(p)("TotalPrice")

            Else
                dblPromotionDiscount = 0

            End If
            ' Sums the row's remaining discount columns. Each null column is skipped, and each
            ' non-null one also lands in its dblFoodDiscount slot.
            dblDiscount = 0

            If Not IsDBNull(dtTable.Rows(p)("MemberDiscount")) Then
                dblDiscount += dtTable.Rows(p)("MemberDiscount")
                dblFoodDiscount(2) += dtTable.Rows(p)("MemberDiscount")
            End If


            If Not IsDBNull(dtTable.Rows(p)("StaffDiscount")) Then
                dblDiscount += dtTable.Rows(p)("StaffDiscount")
                dblFoodDiscount(3) += dtTable.Rows(p)("StaffDiscount")
            End If


            If Not IsDBNull(dtTable.Rows(p)("CouponDiscount")) Then
                dblDiscount += dtTable.Rows(p)("CouponDiscount")
                dblFoodDiscount(4) += dtTable.Rows(p)("CouponDiscount")
            End If


            If Not IsDBNull(dtTable.Rows(p)("OtherPercentDiscount")) Then
                dblDiscount += dtTable.Rows(p)("OtherPercentDiscount")
                dblFoodDiscount(6) += dtTable.Rows(p)("OtherPercentDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(p)("EachProductOtherDiscount")) Then
                dblDiscount += dtTable.Rows(p)("EachProductOtherDiscount")
                dblFoodDiscount(6) += dtTable.Rows(p)("EachProductOtherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(p)("VoucherDiscount")) Then
                dblDiscount += dtTable.Rows(p)("VoucherDiscount")

                dblFoodDiscount(5) += dtTable.Rows(p)("VoucherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(p)("PricePromotionDiscount")) Then
                dblDiscount += dtTable.Rows(p)("PricePromotionDiscount")

                dblFoodDiscount(1) += dtTable.Rows(p)("PricePromotionDiscount")
            End If


            ' These other discounts go into the department and report totals whatever the set
            ' type.
            dblProductTotalDiscount += dblDiscount
            dblDiscountAll += dblDiscount

            ' The shown discount is other discounts plus promotion, and the net total is retail
            ' minus both. For example, retail 100 with promotion 10 and member 5 gives a discount
            ' of 15 and a total of 85. Its share is taken against the report's net sale price
            ' total.
            dr("Discount") = (dblDiscount + dblPromotionDiscount).ToString(FormatObject.CurrencyFormat, culture)
            dr("Total") = (dblTotalRetailPrice - dblDiscount - dblPromotionDiscount).ToString(FormatObject.CurrencyFormat, culture)
            dr("TotalPercent") = ((dblTotalRetailPrice - dblDiscount - dblPromotionDiscount) / dblTotalRealPriceAll).ToString(FormatObject.PercentFormat, culture)

            ' Only counted set types add to the department net sum and to dblTotalRealPrice.
            ' dblTotalRealPrice later grows by the service charge and becomes grandTotalAfterVAT.
            If dtTable.Rows(p)("ProductSettype") >= 0 Or dtTable.Rows(p)("ProductSettype") = -4 Then
                dblSumProductTotalRealPrice += dblTotalRetailPrice - dblDiscount - dblPromotionDiscount
                dblTotalRealPrice += dblTotalRetailPrice - dblDiscount - dblPromotionDiscount
            End If

            ' VATType 0 shows "N", 1 shows "V", and any other value shows "E".
            If dtTable.Rows(p)("VATType") = 0 Then
                dr("VAT") = "N"

            ElseIf dtTable.Rows(p)("VATType") = 1 Then
                dr("VAT") = "V"

            Else
                dr("VAT") = "E"
            End If


            dtTableOut.Rows.Add(dr)
            i += 1

            ' Remembers this row's codes for the break check on the next row; null codes compare
            ' as empty strings.
            If Not IsDBNull(dtTable.Rows(p)("ProductGroupCode")) Then
                Group_Code = dtTable.Rows(p)("ProductGroupCode")
            Else
                Group_Code = ""
            End If
            If Not IsDBNull(dtTable.Rows(p)("ProductDeptCode")) Then
                Productname = dtTable.Rows(p)("ProductDeptCode")
            Else
                Productname = ""
            End If


        Next p


        ' i starts at 1 and is only ever reset to 1 or incremented, so this closing block always
        ' runs. After the loop p equals the row count, so p - 1 is the last row. With no input
        ' rows p stays 0, and the Summary1 row gets an empty header.
        If i > 0 Then

            dr = dtTableOut.NewRow
            dr("Property") = "Summary1"
            dr("ColSpan") = 4
            If p > 0 Then
                dr("Header") = "Total for " + dtTable.Rows(p - 1)("ProductDeptName")
            Else
                dr("Header") = ""
            End If

            dr("Qty") = sumqty.ToString(FormatObject.QtyFormat, culture)
            dr("QtyPercent") = (sumqty / totalQty).ToString(FormatObject.PercentFormat, culture)
            dr("SubTotal") = dblSumProductTotalRetailPrice.ToString(FormatObject.CurrencyFormat, culture)
            dr("SubTotalPercent") = (dblSumProductTotalRetailPrice / dblTotalRetailPriceAll).ToString(FormatObject.PercentFormat, culture) & ""

            dr("Discount") = (dblSumPromotionDiscount + dblProductTotalDiscount).ToString(FormatObject.CurrencyFormat, culture)
            dr("Total") = dblSumProductTotalRealPrice.ToString(FormatObject.CurrencyFormat, culture)
            dr("TotalPercent") = (dblSumProductTotalRealPrice / dblTotalRealPriceAll).ToString(FormatObject.PercentFormat, culture)
            dr("VAT") = ""
            dtTableOut.Rows.Add(dr)


            ' The last group's Summary2 adds the open department, still held in the Sum variables,
            ' to the group totals from earlier departments. The loop only folds a department in
            ' when the next one starts.
            If dtTable.Rows.Count > 0 Then
                dr = dtTableOut.NewRow
                dr("Property") = "Summary2"
                dr("ColSpan") = 4
                dr("Header") = "Summary for " + dtTable.Rows(p - 1)("ProductGroupName")
                dr("Qty") = (sumqty + sumGroupQty).ToString(FormatObject.QtyFormat, culture)
                dr("QtyPercent") = ((sumqty + sumGroupQty) / totalQty).ToString(FormatObject.PercentFormat, culture)
                dr("SubTotal") = (dblGrandSumTotalRetailPrice + dblSumProductTotalRetailPrice).ToString(FormatObject.CurrencyFormat, culture)
                dr("SubTotalPercent") = ((dblGrandSumTotalRetailPrice + dblSumProductTotalRetailPrice) / dblTotalRetailPriceAll).ToString(FormatObject.PercentFormat, culture)
                dr("Discount") = (dblGroupPromotionDiscount + dblSumPromotionDiscount + dblGroupProductDiscount + dblProductTotalDiscount).ToString(FormatObject.CurrencyFormat, culture)

                dr("Total") = (dblGrandSumTotalRealPrice + dblSumProductTotalRealPrice).ToString(FormatObject.CurrencyFormat, culture)
                dr("TotalPercent") = ((dblGrandSumTotalRealPrice + dblSumProductTotalRealPrice) / dblTotalRealPriceAll).ToString(FormatObject.PercentFormat, culture)
                dr("VAT") = ""
                dtTableOut.Rows.Add(dr)

                drr = dtLabels.NewRow
                drr("Description") = dtTable.Rows(p - 1)("ProductGroupName")
                drr("Value1") = dblGrandSumTotalRealPrice + dblSumProductTotalRealPrice
                dtLabels.Rows.Add(drr)

                ' Grand Total uses the first-pass totals. Its discount is therefore retail minus
                ' sale price over all rows, not the sum of the discount columns, and each of its
                ' shares is a total divided by itself.
                dr = dtTableOut.NewRow
                dr("Property") = "Summary3"
                dr("ColSpan") = 4
                dr("Header") = "Grand Total"
                dr("Qty") = CDbl(totalQty).ToString(FormatObject.QtyFormat, culture)
                dr("QtyPercent") = (totalQty / totalQty).ToString(FormatObject.PercentFormat, culture)
                dr("SubTotal") = dblTotalRetailPriceAll.ToString(FormatObject.CurrencyFormat, culture)
                dr("SubTotalPercent") = (dblTotalRetailPriceAll / dblTotalRetailPriceAll).ToString(FormatObject.PercentFormat, culture) & ""

                dr("Discount") = (dblTotalRetailPriceAll - dblTotalRealPriceAll).ToString(FormatObject.CurrencyFormat, culture)
                dr("Total") = dblTotalRealPriceAll.ToString(FormatObject.CurrencyFormat, culture)
                dr("TotalPercent") = (dblTotalRealPriceAll / dblTotalRealPriceAll).ToString(FormatObject.PercentFormat, culture)
                dr("VAT") = ""
                dtTableOut.Rows.Add(dr)


                ' Service charge part: sums the service charge over status-2 receipts with a
                ' receipt id above zero, within the shop and date range.
                Dim strCondition As String = ""


                'Service Charge
                If ShopID > 0 Then
                    ' The filter is built before ShopID is changed below. A ShopID of 0 therefore
                    ' queries across all shops, while the product level lookup uses 1. StartDate
                    ' and EndDate are pasted in as they are, so they must already be valid SQL
                    ' literals.
                    strCondition = " AND a.ShopID = " + CDbl(ShopID).ToString(CultureInfo.InvariantCulture)
                End If
                If StartDate <> "" And EndDate <> "" Then strCondition = strCondition & " AND SaleDate >= " & StartDate & " AND SaleDate < " & EndDate
                Dim dblServiceChargeVAT As Double = 0.0

                If ShopID = 0 Then
                    ShopID = 1
                End If
                Dim ProductLevel1 As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" & CDbl(ShopID).ToString(CultureInfo.InvariantCulture), objCnn)

                ' VAT display defaults to "V", and a DisplayReceiptVATableType of 2 switches it to
                ' "E". When no product level matches the id, the first undeleted shop level
                ' decides.
                Dim VATType As String = "V"
                If ProductLevel1.Rows.Count > 0 Then
                    If ProductLevel1.Rows(0)("DisplayReceiptVATableType") = 2 Then
                        VATType = "E"
                    End If
                Else
                    ProductLevel1 = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
                    If ProductLevel1.Rows.Count > 0 AndAlso ProductLevel1.Rows(0)("DisplayReceiptVATableType") = 2 Then
                        VATType = "E"
                    End If
                End If




                Dim dtVat As DataTable = objDB.List("select SUM(a.ServiceCharge) AS ServiceCharge, SUM(a.ServiceChargeVAT) AS ServiceChargeVAT from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0" & strCondition, objCnn)

                ' A null sum means no matching receipts. dblServiceCharge includes its VAT; for
                ' example, 50 + 3.5 = 53.5.
                If Not IsDBNull(dtVat.Rows(0)("ServiceCharge")) Then
                    dblServiceCharge = dtVat.Rows(0)("ServiceCharge") + dtVat.Rows(0)("ServiceChargeVAT")
                    dblServiceChargeVAT = dtVat.Rows(0)("ServiceChargeVAT")
                Else
                    dblServiceCharge = 0
                End If

                ' Nothing is added when there is no positive service charge, so no Total Sale row
                ' appears either.
                If dblServiceCharge > 0 Then
                    ' In "V" mode the service charge, including its VAT, is one line, and it is
                    ' added to the net sales for Total Sale.
                    If VATType = "V" Then
                        dr = dtTableOut.NewRow
                        dr("Property") = "Detail"
                        dr("ColSpan") = 9
                        dr("Header") = "Service Charge"
                        dr("Total") = dblServiceCharge.ToString(FormatObject.CurrencyFormat, culture)
                        dtTableOut.Rows.Add(dr)

                        dblTotalRealPrice += dblServiceCharge

                        dr = dtTableOut.NewRow
                        dr("Property") = "Summary3"
                        dr("ColSpan") = 9
                        dr("Header") = "Total Sale"
                        dr("Total") = dblTotalRealPrice.ToString(FormatObject.CurrencyFormat, culture)
                        dtTableOut.Rows.Add(dr)
                    Else
                        ' In "E" mode the service charge is shown net of its VAT, for example 50
                        ' of 53.5. A separate VAT line adds the receipts' TransactionExcludeVAT to
                        ' the service charge VAT. Total Sale then adds both the full service
                        ' charge and that excluded VAT.
                        Dim dtVat1 As DataTable = objDB.List("select SUM(a.TransactionExcludeVAT) AS TotalVAT from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0" & strCondition, objCnn)
                        dr = dtTableOut.NewRow
                        dr("Property") = "Detail"
                        dr("ColSpan") = 9
                        dr("Header") = "Service Charge"
                        dr("Total") = (dblServiceCharge - dblServiceChargeVAT).ToString(FormatObject.CurrencyFormat, culture)
                        dtTableOut.Rows.Add(dr)

                        dr = dtTableOut.NewRow
                        dr("Property") = "Detail"
                        dr("ColSpan") = 9
                        dr("Header") = "VAT"
                        dr("Total") = CDbl(dtVat1.Rows(0)("TotalVAT") + dblServiceChargeVAT).ToString(FormatObject.CurrencyFormat, culture)
                        dtTableOut.Rows.Add(dr)

                        dblTotalRealPrice += dblServiceCharge + dtVat1.Rows(0)("TotalVAT")

                        dr = dtTableOut.NewRow
                        dr("Property") = "Summary3"
                        dr("ColSpan") = 9
                        dr("Header") = "Total Sale"
                        dr("Total") = dblTotalRealPrice.ToString(FormatObject.CurrencyFormat, culture)
                        dtTableOut.Rows.Add(dr)


                    End If
                End If

            End If
        End If
        ' The chart table goes into GraphData, which must not already hold a table named "Data",
        ' since DataSet names are unique.
        dtLabels.TableName = "Data"
        GraphData.Tables.Add(dtLabels)

        CheckValidCreditCard = True
        If CheckValidCreditCard Then
            ' Index 0 gets every discount. Index 1 adds the retail-minus-price promotion gaps to
            ' the PricePromotionDiscount column, so the summary's Price Discount line covers both.
            dblFoodDiscount(0) = dblPromotionDiscountAll + dblDiscountAll
            dblFoodDiscount(1) += dblPromotionDiscountAll
            ' dblProductTotalSubTotal becomes the retail base for discount percentages.
            ' dblTotalRealPrice, now including any service charge, becomes grandTotalAfterVAT.
            ' Statistics are on and the VAT column layout is off. The ByRef FinalSaleAmount slot
            ' writes back into dblMerchantCommission.
            SummaryResult = SaleReportSummary(dblProductTotalSubTotal, dblMerchantCommission, ShopID, ViewOption, StartDate, EndDate, dblTotalDiscount, dblTotalRealPrice, dblCashBackResult, PaymentResult, PayByCreditMoney, dblFoodDiscount, True, False, LangID, objCnn)
        End If


        Return strResult
    End Function
#End Region



  End Class
