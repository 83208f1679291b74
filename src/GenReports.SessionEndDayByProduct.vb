Imports System.Data.SqlClient
Imports BackOfficeClass
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil

Partial Public Class GenReports

    ''' <summary>
    ''' This method builds an HTML table into the ByRef outputString. It writes product lines from
    ''' dtTable grouped under group/department headers, with per-group summaries, then sale totals,
    ''' service charge, VAT, a payment breakdown and an optional cash in/out total. The product rows
    ''' come from dtTable, while service charge, payments and cash totals are queried here for
    ''' ShopID over [StartDate, EndDate).
    ''' </summary>
    Public Function SessionEndDayReportByProduct(ByRef outputString As String, ByRef grandTotal As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal ShowSummary As Boolean, ByVal SessionIDValue As Integer, ByVal SessionComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim sqlStr As String
        Dim sqlQuery As String
        Dim dtTransaction As DataTable
        Dim dtCashInOut As DataTable


        Dim i As Integer
        Dim l As Integer
        Dim m As Integer
        Dim prevDeptID As Integer
        Dim dblCurr As Double
        Dim dblQty As Double
        Dim idxQty As Integer

        Dim intRecCount As Integer
        Dim grandQty As Double
        Dim grandNormalAmt As Double
        Dim grandPromotionAmt As Double
        Dim grandCashAmt As Double
        Dim grandCreditCardAmt As Double
        Dim grandChequeAmt As Double
        Dim grandCreditCardFeeAmt As Double
        Dim grandServiceCharge As Double
        Dim grandServiceChargeVAT As Double
        Dim grandSmartCardAmt As Double
        Dim grandTipsAmt As Double
        Dim grandCouponAmt As Double
        Dim grandVoucherAmt As Double
        Dim grandTransactionVATAmt As Double
        Dim grandDepositAmt As Double
        Dim grandTotalSale As Double
        Dim grandTotal1 As Double
        Dim grandTotal2 As Double
        Dim grandTotalDiscount As Double
        Dim grandTotalVoid As Double
        Dim ProductSettype As String
        Dim tmpPercentFree As Double
        Dim grandCouponDiscount As Double
        Dim grandVoucherDiscount As Double
        Dim grandPercentDiscount As Double
        Dim grandMemberDiscount As Double
        Dim grandStaffDiscount As Double

        Dim showCommission As Boolean
        Dim AlreadyShowTitle As Boolean
        Dim dtTmp1 As DataTable
        Dim dtTmp2 As DataTable
        Dim dtTmp3 As DataTable
        Dim tmpAmount As Double
        Dim dblNetAmount As Double
        Dim dblNetAmount2 As Double
        Dim dtShopName As DataTable
        Dim strShopName As String
        Dim tmpGrand As Double
        Dim dblComm1 As Double, dblComm2 As Double
        Dim found As Boolean
        Dim numRec As Integer
        Dim tmpShopID As Integer
        Dim tmppluid As Integer
        Dim tmpGroupID As Integer
        Dim tmpGroupName As String
        Dim tmpPLUName As String
        Dim tmpQty As Double
        Dim sqlSelected As String
        Dim dtSelected As DataTable
        Dim tmpKey As String
        Dim selectedGroup(,) As Integer
        Dim tmpIdx As Integer
        Dim tmpIdx2 As Integer
        Dim tmpUnit As Double
        Dim basePLUCommission As Double
        Dim headerCaption As String
        Dim commPrice As Double
        Dim cashierID As Integer
        Dim staffID As Integer
        Dim promotionID As Integer
        Dim Err As Integer
        Dim sqlCheckVoid As String
        Dim dtCheckVoid As DataTable
        Dim sqlDiscDetail As String
        Dim dtDiscDetail As DataTable
        Dim intCompCount As Integer
        Dim openDrawerAmt As Double
        Dim serviceChargeAmt As Double
        Dim serviceChargeTaxAmt As Double
        Dim amountPaid As Double
        Dim cardDetail As String


        Dim vatType As String
        Dim grandTotalNormalSale As Double
        Dim grandTotalDiscountSale As Double

        Dim productGroupID As Integer
        Dim productDeptID As Integer

        Dim paymentStr As String
        Dim dtTransPayment As DataTable
        Dim totalCashOut As Double

        Dim dblTranDisc As Double
        Dim grandTotalServiceChargePromotionAmt As Double

        Dim dtFormat As DataTable
        dtFormat = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' All numbers in the report are formatted with this culture, taken from
        ' FormatObject.CultureString. Separators and decimal marks follow that culture rather than
        ' the server's.
        Dim usDFI As New System.Globalization.CultureInfo(FormatObject.CultureString)

        ' outputString is cleared first, so the report is always rebuilt and never appended to an
        ' earlier one.
        outputString = ""

        Dim preferences As New BackOfficeClass.Configuration.CPreferences
        Dim dtSystem As DataTable
        Dim dtTransPickDetail As DataTable
        Dim shopInfo As String = ""
        Dim SelectSale As String

        Dim totalGrandSale As Double
        Dim totalGrandVAT As Double
        Dim totalGrandDiscount As Double
        Dim totalQty As Double
        Dim subTotalDisc As Double
        Dim subTotalDiscS As Double
        Dim subTotalDiscM As Double
        Dim subTotalDiscC As Double
        Dim subTotalDiscP As Double
        Dim subTotalDiscO As Double
        Dim subTotalDiscV As Double
        Dim subTotalNetSale As Double
        Dim subTotalSubSale As Double
        Dim subTotalTotalSale As Double
        Dim subTotalVAT As Double
        Dim AmountDiscount As Double

        Dim totalGrandSalePro As Double
        Dim totalGrandVATPro As Double
        Dim totalGrandDiscountPro As Double
        Dim totalQtyPro As Double
        Dim subTotalDiscPro As Double
        Dim subTotalNetSalePro As Double
        Dim subTotalVATPro As Double
        Dim AmountDiscountPro As Double
        Dim TransVATAmount As Double
        Dim VATStatus As String
        Dim grandVAT As Double
        Dim grandTotalAmount2 As Double
        Dim subTotalDiscT As Double

        grandTotalVoid = 0
        grandTotalDiscount = 0
        totalGrandSale = 0
        totalGrandDiscount = 0
        subTotalDiscV = 0

        totalGrandSalePro = 0
        totalGrandVATPro = 0
        totalGrandDiscountPro = 0
        totalQtyPro = 0
        subTotalDiscPro = 0
        subTotalNetSalePro = 0
        subTotalVATPro = 0
        TransVATAmount = 0

        grandTotal = 0
        grandVAT = 0
        grandTotal1 = 0
        grandTotal2 = 0
        tmpAmount = 0

        headerCaption = "white"

        dtSystem = preferences.PropertyInfo(1, objCnn)
        Dim tmpClass As String = "smallText"

        i = 1
        ' With ShopID above zero, only that shop is read. Otherwise all shops that are not deleted
        ' are read and only the first row is used. Either query must return a row, or the Rows(0)
        ' read below throws.
        If ShopID > 0 Then
            dtShopName = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        Else
            dtShopName = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
        End If
        VATStatus = "V"
        ' DisplayReceiptVATableType 2 switches the report to VAT-excluded mode ("E"). That changes
        ' the net-line formula and which total rows are shown.
        If dtShopName.Rows(0)("DisplayReceiptVATableType") = 2 Then
            VATStatus = "E"
        End If

        ' Step 1 Get Transaction Summary Data
        Dim totalServiceCharge As Double
        Dim totalSubSale As Double
        Dim totalTotalSale As Double

        Dim strProductGrp As String

        ' This shared filter is used by the payment query. ShopID is pasted in as is, so a zero
        ' ShopID matches only transactions stored with ShopID 0.
        sqlStr = " AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate>=" & StartDate & " AND a.SaleDate<" & EndDate

        ' Receipts are picked only when setting 1/30 is 2, 3 or 4, as SessionReportsB reads them.
        Dim PickJoinSQL As String = ""
        Dim cPickData As DataTable = preferences.PropertyValue(1, 30, ShopID, objCnn)
        ' When setting 1/30 is 2, 3 or 4, the service charge and payment queries gain an inner
        ' join to PickTransactionDetail. Only transactions with pick rows are then counted.
        If cPickData.Rows.Count > 0 AndAlso (cPickData.Rows(0)("PropertyValue") = 2 OrElse cPickData.Rows(0)("PropertyValue") = 3 OrElse cPickData.Rows(0)("PropertyValue") = 4) Then
            PickJoinSQL = " inner join PickTransactionDetail pk ON a.TransactionID=pk.TransactionID AND a.ComputerID=pk.ComputerID "
        End If

        outputString += "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"

        ' The terminal and end-day staff header is written only when there are product rows. It
        ' reads the first row's ComputerName and EndDayStaff columns.
        If (dtTable.Rows.Count > 0) Then
            outputString += "<tr>"
            outputString += "<td colspan=""7"" class=""text""><table><tr>"
            outputString += "<td class=""boldText"">Terminal:</td>"
            outputString += "<td class=""text"">" + dtTable.Rows(0).Item("ComputerName") + "</td>"
            If Not IsDBNull(dtTable.Rows(0).Item("OpenStaff")) Then
            End If

            outputString += "<td class=""boldText"">End Day By:</td>"
            If Not IsDBNull(dtTable.Rows(0).Item("EndDayStaff")) Then
                outputString += "<td class=""text"">" + dtTable.Rows(0).Item("EndDayStaff") + "</td>"
            Else
                outputString += "<td class=""text"">N/A</td>"
            End If
            outputString += "</tr></table></td></tr>"
        End If

        ' The report has seven columns: line number, code, name, qty, discount, subtotal and VAT
        ' type. Every colspan below relies on that count.
        outputString += "<tr>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" + AdminBGColor + """ align=""center""></td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" + AdminBGColor + """ align=""center"">Code</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" + AdminBGColor + """ align=""center"">Product Name</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" + AdminBGColor + """ align=""center"">Qty</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" + AdminBGColor + """ align=""center"">Discount</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" + AdminBGColor + """ align=""center"">SubTotal Sale</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" + AdminBGColor + """ align=""center""></td>"
        outputString += "</tr>"

        Dim transactionPrice As Double
        Dim VATAmount As String
        Dim grandTransPrice As Double
        Dim NewTotalRetailPrice As Double
        Dim grandTotalNormal As Double
        Dim grandTotalNormalPro As Double
        Dim grandTotalDiscPro As Double
        Dim key As String
        Dim TotalDiscount(7) As Double

        Dim StaffDiscountPorM As Double
        Dim MemberDiscountPorM As Double

        ' The loop expects dtTable to be ordered by group and department, because a header is
        ' emitted whenever the pair differs from the previous row's. m and prevDeptID start at 0,
        ' and NULL IDs are mapped to 0. So if the first row has both IDs NULL or 0, no header is
        ' written for it.
        For l = 0 To dtTable.Rows.Count - 1

            If Not IsDBNull(dtTable.Rows(l).Item("ProductGroupID")) Then
                productGroupID = dtTable.Rows(l).Item("ProductGroupID")
            Else
                productGroupID = 0
            End If

            If Not IsDBNull(dtTable.Rows(l).Item("ProductDeptID")) Then
                productDeptID = dtTable.Rows(l).Item("ProductDeptID")
            Else
                productDeptID = 0
            End If

            ' On a change of group or department, the previous block is closed with its Summary
            ' row (skipped for the first row). Then the new header is written, and the line
            ' counter and block subtotals are reset.
            If Not (m = productGroupID And prevDeptID = productDeptID) Then
                If (l <> 0) Then
                    outputString += "<tr bgColor=""" & GrayBGColor & """>"
                    outputString += "<td colspan=""3"" align=""right"" class=""" + tmpClass + """>Summary</td>"
                    outputString += "<td align=""right"" class=""" + tmpClass + """>" & subTotalTotalSale.ToString(FormatObject.QtyFormat, usDFI) & "</td>"
                    outputString += "<td align=""right"" class=""" + tmpClass + """>" & subTotalDisc.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
                    outputString += "<td align=""right"" class=""" + tmpClass + """>" & subTotalNetSale.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
                    outputString += "<td></td></tr>"
                End If
                outputString += "<tr><td colspan=""11"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(l).Item("ProductGroupName") + " :: " + dtTable.Rows(l).Item("ProductDeptName") + "</td></tr>"
                i = 1
                subTotalSubSale = 0
                subTotalDisc = 0
                subTotalDiscC = 0
                subTotalDiscP = 0
                AmountDiscount = 0
                subTotalNetSale = 0
                subTotalTotalSale = 0

            End If

            outputString += "<tr bgColor=""" + headerCaption + """>"
            outputString += "<td align=""right"" class=""" + tmpClass + """>" & i.ToString & ")</td>"
            If Not IsDBNull(dtTable.Rows(l).Item("ProductCode")) Then
                outputString += "<td align=""left"" class=""" + tmpClass + """>" & dtTable.Rows(l).Item("ProductCode") & "</td>"
            Else
                outputString += "<td align=""left"" class=""" + tmpClass + """>-</td>"
            End If

            ' A negative ProductSettype appends "**" to the product name.
            If dtTable.Rows(l).Item("ProductSettype") < 0 Then
                strProductGrp = "**"
            Else
                strProductGrp = ""
            End If


            If Not IsDBNull(dtTable.Rows(l).Item("ProductName")) Then
                outputString += "<td align=""left"" class=""" + tmpClass + """>" & dtTable.Rows(l).Item("ProductName") + strProductGrp & "</td>"
            ElseIf Not IsDBNull(dtTable.Rows(l).Item("OtherFoodName")) Then
                outputString += "<td align=""left"" class=""" + tmpClass + """>" & dtTable.Rows(l).Item("OtherFoodName") & "</td>"
            Else
                outputString += "<td align=""left"" class=""" + tmpClass + """>-</td>"
            End If
            ' Amount is treated as a quantity, formatted with QtyFormat. It feeds both the block's
            ' Summary qty and the overall Total qty.
            If Not IsDBNull(dtTable.Rows(l).Item("Amount")) Then
                outputString += "<td align=""right"" class=""" + tmpClass + """>" & CDbl(dtTable.Rows(l).Item("Amount")).ToString(FormatObject.QtyFormat, usDFI) & "</td>"
                subTotalTotalSale += dtTable.Rows(l).Item("Amount")
                totalTotalSale += dtTable.Rows(l).Item("Amount")
            Else
                outputString += "<td align=""right"" class=""" + tmpClass + """>-</td>"
            End If

            transactionPrice = 0
            ' Discounts are counted only for rows with TransactionStatusID 2. Other rows show a
            ' discount of 0 and add nothing to the discount totals.
            If dtTable.Rows(l).Item("TransactionStatusID") = 2 Then

                If Not IsDBNull(dtTable.Rows(l).Item("MemberDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("MemberDiscount")
                    ' TotalDiscount is bucketed by kind: 1 price promotion, 2 member, 3 staff, 4
                    ' coupon, 5 voucher and 6 the other kinds.
                    TotalDiscount(2) += dtTable.Rows(l).Item("MemberDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(l).Item("StaffDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("StaffDiscount")
                    TotalDiscount(3) += dtTable.Rows(l).Item("StaffDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(l).Item("CouponDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("CouponDiscount")
                    TotalDiscount(4) += dtTable.Rows(l).Item("CouponDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(l).Item("OtherPercentDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("OtherPercentDiscount")
                    TotalDiscount(6) += dtTable.Rows(l).Item("OtherPercentDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(l).Item("EachProductOtherDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("EachProductOtherDiscount")
                    TotalDiscount(6) += dtTable.Rows(l).Item("EachProductOtherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(l).Item("VoucherDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("VoucherDiscount")
                    TotalDiscount(5) += dtTable.Rows(l).Item("VoucherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(l).Item("CompensateOtherDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("CompensateOtherDiscount")
                    TotalDiscount(6) += dtTable.Rows(l).Item("CompensateOtherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(l).Item("PricePromotionDiscount")) Then
                    transactionPrice += dtTable.Rows(l).Item("PricePromotionDiscount")
                    TotalDiscount(1) += dtTable.Rows(l).Item("PricePromotionDiscount")
                    ' This check runs only when PricePromotionDiscount is not NULL. The gap
                    ' between retail and charged price is then also counted as discount. For
                    ' example, PricePromotionDiscount 5 with retail 100 and price 90 adds 5 + 10 =
                    ' 15. Because And does not short-circuit, ProductSetType is compared even when
                    ' a price column is NULL.
                    If CBool(Not IsDBNull(dtTable.Rows(l).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(l).Item("TotalPrice")) And (dtTable.Rows(l).Item("ProductSetType") >= 0 Or dtTable.Rows(l).Item("ProductSetType") = -4)) Then
                        transactionPrice += (dtTable.Rows(l).Item("TotalRetailPrice") - dtTable.Rows(l).Item("TotalPrice"))
                        TotalDiscount(1) += (dtTable.Rows(l).Item("TotalRetailPrice") - dtTable.Rows(l).Item("TotalPrice"))

                    End If

                End If


                ' The row's total discount goes into both the block subtotal and the report-wide
                ' discount.
                subTotalDisc += transactionPrice
                totalGrandDiscount += transactionPrice
            End If
            outputString += "<td align=""right"" class=""" + tmpClass + """>" & transactionPrice.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            'VAT 

            If CBool(Not IsDBNull(dtTable.Rows(l).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(l).Item("ProductExcludeVAT")) And (dtTable.Rows(l).Item("ProductSetType") >= 0 Or dtTable.Rows(l).Item("ProductSetType") = -4)) Then

                If VATStatus = "E" Then

                    ' In VAT-excluded mode, net is retail minus discount, so retail 100 with
                    ' discount 15 shows 85. In the other mode, ProductExcludeVAT is added first,
                    ' so 100 + 7 − 15 shows 92.
                    NewTotalRetailPrice = dtTable.Rows(l).Item("TotalRetailPrice") - transactionPrice
                    outputString += "<td align=""right"" class=""" + tmpClass + """>" & NewTotalRetailPrice.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
                    ' The net value is displayed for every qualifying row, but only status-2 rows
                    ' add it to the block subtotal and grandTotal1.
                    If dtTable.Rows(l).Item("TransactionStatusID") = 2 Then
                        subTotalNetSale += dtTable.Rows(l).Item("TotalRetailPrice") - transactionPrice
                        grandTotal1 += dtTable.Rows(l).Item("TotalRetailPrice") - transactionPrice
                    End If
                Else
                    'VAT Included
                    NewTotalRetailPrice = (dtTable.Rows(l).Item("TotalRetailPrice") + dtTable.Rows(l).Item("ProductExcludeVAT")) - transactionPrice
                    outputString += "<td align=""right"" class=""" + tmpClass + """>" & NewTotalRetailPrice.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
                    If dtTable.Rows(l).Item("TransactionStatusID") = 2 Then
                        subTotalNetSale += (dtTable.Rows(l).Item("TotalRetailPrice") + dtTable.Rows(l).Item("ProductExcludeVAT")) - transactionPrice
                        grandTotal1 += (dtTable.Rows(l).Item("TotalRetailPrice") + dtTable.Rows(l).Item("ProductExcludeVAT")) - transactionPrice
                    End If
                End If
            Else
                outputString += "<td align=""right"" class=""" + tmpClass + """>" & (0).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"

            End If

            ' VATType 0 shows "N" and 1 shows "V"; any other value, including unexpected ones,
            ' shows "E".
            If dtTable.Rows(l).Item("VATType") = 0 Then
                vatType = "N"
            ElseIf dtTable.Rows(l).Item("VATType") = 1 Then
                vatType = "V"
            Else
                vatType = "E"
            End If
            outputString += "<td align=""center"" class=""" + tmpClass + """>" & vatType & "</td>"
            outputString += "</tr>"
            i = i + 1
            ' The group and department are remembered for the next row's comparison. NULL is
            ' mapped to 0 in the same way as above, so the comparison stays consistent.
            If Not IsDBNull(dtTable.Rows(l).Item("ProductGroupID")) Then
                m = dtTable.Rows(l).Item("ProductGroupID")
            Else
                m = 0
            End If

            If Not IsDBNull(dtTable.Rows(l).Item("ProductDeptID")) Then
                prevDeptID = dtTable.Rows(l).Item("ProductDeptID")
            Else
                prevDeptID = 0
            End If

        Next

        'Sub Total
        If i > 0 Then
            ' The counter starts at 1 and only grows, so the last block's Summary row is written
            ' even when dtTable is empty, showing zeros.
            outputString += "<tr bgColor=""" & GrayBGColor & """>"
            outputString += "<td colspan=""3"" align=""right"" class=""" + tmpClass + """>Summary</td>"
            outputString += "<td align=""right"" class=""" + tmpClass + """>" & subTotalTotalSale.ToString(FormatObject.QtyFormat, usDFI) & "</td>"
            outputString += "<td align=""right"" class=""" + tmpClass + """>" & subTotalDisc.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td align=""right"" class=""" + tmpClass + """>" & subTotalNetSale.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td></td></tr>"
        End If

        ' Step 2 get service charge
        dtTransPickDetail = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT, SUM(TransactionVAT) As TotalVAT from  ordertransaction a" & PickJoinSQL & " WHERE a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.ShopID=" & ShopID.ToString &
            " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate, objCnn)
        Dim TransTotalVAT As Double

        ' The service charge query sums completed receipts. When a receipt's TransactionVAT is 0,
        ' its service-charge VAT is folded into ServiceCharge and reported as 0 VAT: for example,
        ' a charge of 10 with VAT 0.7 gives 10.7 and 0. Both sums are NULL together only when no
        ' receipt matches, which is the case this check covers.
        If Not IsDBNull(dtTransPickDetail.Rows(0).Item("ServiceCharge")) Then
            totalServiceCharge = dtTransPickDetail.Rows(0).Item("ServiceCharge") + dtTransPickDetail.Rows(0).Item("ServiceChargeVAT")

            grandVAT += dtTransPickDetail.Rows(0).Item("ServiceChargeVAT")
            totalGrandSale += (dtTransPickDetail.Rows(0).Item("ServiceCharge") + dtTransPickDetail.Rows(0).Item("ServiceChargeVAT"))
            subTotalDiscS += dtTransPickDetail.Rows(0).Item("ServiceCharge")
        Else
            totalServiceCharge = 0
        End If

        TransTotalVAT = 0
        ' TotalVAT is NULL when no receipt matches and then stays 0.
        If Not IsDBNull(dtTransPickDetail.Rows(0).Item("TotalVAT")) Then
            TransTotalVAT = dtTransPickDetail.Rows(0).Item("TotalVAT")
        End If

        outputString += "<tr bgColor=""" & GrayBGColor & """>"
        outputString += "<td colspan=""3"" align=""right"" class=""smalltext"">Total</td>"
        totalGrandSale = grandTotal1 + totalServiceCharge
        outputString += "<td align=""right"" class=""smalltext"">" & totalTotalSale.ToString(FormatObject.QtyFormat, usDFI) & "</td>"
        ' The Total row shows gross as net plus discount, rebuilding the amount before discounts.
        ' For example, net 850 with discount 150 shows 1000.
        outputString += "<td align=""right"" class=""smalltext"">" & (subTotalDiscV + totalGrandDiscount).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
        outputString += "<td align=""right"" class=""smalltext"">" & (grandTotal1 + subTotalDiscV + totalGrandDiscount).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
        outputString += "<td></td>"
        outputString += "</tr>"

        outputString += "<tr>"
        outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Discount</td>"
        outputString += "<td align=""right"" class=""smalltext"">-" & (subTotalDiscV + totalGrandDiscount).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
        outputString += "<td></td>"
        outputString += "</tr>"

        outputString += "<tr>"
        outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Sub Total Sale</td>"
        outputString += "<td align=""right"" class=""smalltext"">" & grandTotal1.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
        outputString += "<td></td>"
        outputString += "</tr>"

        outputString += "<tr>"
        outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Service Charge</td>"
        outputString += "<td align=""right"" class=""smalltext"">" & totalServiceCharge.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
        outputString += "<td></td>"
        outputString += "</tr>"

        Dim grandTotalVATAmt As Double

        ' In VAT-excluded mode, VAT is added on top, so net 1000, service 100 and VAT 77 give a
        ' Total Sale of 1177. In the other mode, amounts already include VAT, and Before VAT is
        ' total minus VAT. grandTotalVATAmt holds the VAT-inclusive total in both modes for the
        ' difference row.
        If VATStatus = "E" Then
            outputString += "<tr>"
            outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">VAT</td>"
            outputString += "<td align=""right"" class=""smalltext"">" & TransTotalVAT.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td></td>"
            outputString += "</tr>"

            outputString += "<tr>"
            outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Total Sale</td>"
            outputString += "<td align=""right"" class=""smalltext"">" & (grandTotal1 + totalServiceCharge + TransTotalVAT).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td></td>"
            outputString += "</tr>"
            grandTotalVATAmt = grandTotal1 + totalServiceCharge + TransTotalVAT
        Else
            outputString += "<tr>"
            outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Total Sale (Include VAT)</td>"
            outputString += "<td align=""right"" class=""smalltext"">" & (grandTotal1 + totalServiceCharge).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td></td>"
            outputString += "</tr>"

            outputString += "<tr>"
            outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Total Sale (Before VAT)</td>"
            outputString += "<td align=""right"" class=""smalltext"">" & (grandTotal1 + totalServiceCharge - TransTotalVAT).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td></td>"
            outputString += "</tr>"

            outputString += "<tr>"
            outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Total VAT</td>"
            outputString += "<td align=""right"" class=""smalltext"">" & TransTotalVAT.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td></td>"
            outputString += "</tr>"
            grandTotalVATAmt = grandTotal1 + totalServiceCharge

        End If

        outputString += "<tr>"
        outputString += "<td colspan=""7"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Payment</td>"
        outputString += "</tr>"


        'Get Transaction Summary
        paymentStr = "select ShopID,b.PayTypeID,IF(d.PayTypeCode is NULL,c.PayTypeCode,d.PayTypeCode) As PayTypeCode,IF(d.PayType is NULL, c.PayType, d.PayType) As PayTypeName,count(distinct a.TransactionID,a.ComputerID) As TotalBill,SUM(b.Amount) As TotalPay from  ordertransaction a" & PickJoinSQL & " left outer join paydetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join PayType c ON b.PayTypeID=c.TypeID left outer join PayType d ON b.SmartCardType=d.TypeID where a.ReceiptID>0 AND a.TransactionStatusID=2 AND a.DocType IN (4,8) " & sqlStr & " group by ShopID,b.PayTypeID,c.PayTypeCode,c.PayType,d.PayType,d.PayTypeCode order by c.PayTypeOrdering,d.PayTypeOrdering"

        ' Payments are grouped by PayTypeID and smartcard type. The name comes from the smartcard
        ' type's PayType when one matches, otherwise from PayTypeID's. TotalBill counts distinct
        ' transaction/computer pairs, and only DocType 4 or 8 is included. The left join lets a
        ' receipt without pay details produce a row whose TotalPay is NULL.
        dtTransPayment = objDB.List(paymentStr, objCnn)
        Dim totalBill As Double
        Dim totalPay As Double


        totalBill = 0
        totalPay = 0

        For l = 0 To dtTransPayment.Rows.Count - 1
            outputString += "<tr>"
            outputString += "<td colspan=""5"" align=""right"" class=""" + tmpClass + """>" & dtTransPayment.Rows(l).Item("PayTypeName") & "</td>"

            If Not IsDBNull(dtTransPayment.Rows(l).Item("TotalBill")) Then
                totalBill += dtTransPayment.Rows(l).Item("TotalBill")
            End If

            ' A NULL TotalPay gives an empty cell and is not added to Total Payment.
            If Not IsDBNull(dtTransPayment.Rows(l).Item("TotalPay")) Then
                outputString += "<td align=""right"" class=""" + tmpClass + """>" & CDbl(dtTransPayment.Rows(l).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
                totalPay += dtTransPayment.Rows(l).Item("TotalPay")
            Else
                outputString += "<td align=""right"" class=""" + tmpClass + """></td>"
            End If

            outputString += "<td></td>"
            outputString += "</tr>"

        Next

        outputString += "<tr bgColor=""" & GrayBGColor & """>"
        outputString += "<td colspan=""5"" align=""right"" class=""" + tmpClass + """>Total Payment</td>"
        outputString += "<td align=""right"" class=""" + tmpClass + """>" & totalPay.ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
        outputString += "<td></td>"
        outputString += "</tr>"

        outputString += "<tr>"
        outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Diff Sale and Payment</td>"
        ' The difference is payments minus the VAT-inclusive total sale. For example, 1200 paid
        ' against 1177 shows 23, and a shortfall shows as a negative value.
        outputString += "<td align=""right"" class=""smalltext"">" & (totalPay - grandTotalVATAmt).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
        outputString += "<td></td>"
        outputString += "</tr>"

        Dim showOtherPayment As Boolean = False
        Dim propCollection As DataTable

        ' Setting 1/23 with value 1 turns on the Cash In/Out Summary section. A missing setting
        ' leaves it off.
        propCollection = preferences.PropertyValue(1, 23, ShopID, objCnn)
        If propCollection.Rows.Count > 0 Then
            If propCollection.Rows(0)("PropertyValue") = 1 Then
                showOtherPayment = True
            End If
        End If

        If showOtherPayment Then
            ' show other
            paymentStr = "select IFNULL(SUM(a.CashMovement*a.TotalCashOutPrice),0) AS TotalAmount from CashOutOrderTransaction a where a.TransactionStatusID=2 AND ShopID=" & ShopID.ToString &
                              " AND CashOutDate >= " & StartDate & " AND CashOutDate < " & EndDate
            ' An aggregate without GROUP BY returns one row, and IFNULL turns the no-match case
            ' into 0. Rows(0) therefore always holds a number. For example, movements of +1×500
            ' and −1×200 give 300.
            dtCashInOut = objDB.List(paymentStr, objCnn)

            outputString += "<tr>"
            outputString += "<td colspan=""7"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Cash In/Out Summary</td>"
            outputString += "</tr>"

            outputString += "<tr>"
            outputString += "<td colspan=""5"" align=""right"" class=""smalltext"">Total Cash In/Out</td>"
            outputString += "<td align=""right"" class=""smalltext"">" & CDbl(dtCashInOut.Rows(0)("TotalAmount")).ToString(FormatObject.CurrencyFormat, usDFI) & "</td>"
            outputString += "<td></td>"
            outputString += "</tr>"
        End If

        Return sqlQuery
    End Function

End Class
