Imports System.Globalization
Imports pRoMiSeLanguage
Imports BackOfficeClass
Imports POSMySQL.POSControl
Imports POSMySQL.POSTable
Imports CostingClass
Imports PreGenDataSQL
Imports PreGenDataSQL.PreGenData
Imports pRoMiSeUtil.GenFunctions
Imports pRoMiSeProgramProperty.GenParameters

Partial Public Class GenReports

    ''' <summary>
    ''' Writes an HTML table of product rows, split into sections by group and department with a
    ''' subtotal for each. It then adds a total summary table and, when ShowSummary is True, the
    ''' SaleReportSummary block and a cash reconciliation. Results go out through outputString and
    ''' grandTotal, both reset first. Rows of one group and department must be next to each other in
    ''' dtTable, or that pair is split across several sections.
    ''' </summary>
    Function SessionReportStaffByProduct(ByRef outputString As String, ByRef grandTotal As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal ShowSummary As Boolean, ByVal StaffID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim RowColor, MenuName As String
        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim MyCultureInfo As New System.Globalization.CultureInfo(FormatObject.CultureString)
        outputString = ""
        Dim GrandNumTransaction, GrandTotalExclVat, GrandReceiptDiscount, GrandSubtotal As Double
        Dim SubtotalExclVat, SubtotalSales, SubTotalNumTrans As Double
        Dim ChargeNum() As Double
        Dim TotalListReceiptSale, ServiceChargeVAT, TotalReceiptServiceCharge As Double
        Dim PriceTotal As Double
        Dim i As Integer
        Dim sql As String
        Dim CashSales, PriceAfterDiscount As Double
        Dim dt As DataTable
        Dim dtPropertyInfo As DataTable
        Dim SubtotalStyle As String
        Dim id As Integer
        Dim product_group_id As Integer
        Dim product_dept_id As Integer
        Dim ProdGroupID, ProdDeptID As Integer
        Dim VATString As String
        Dim CheckCash As Double
        Dim dtCash, dtCash2, dtCash3, dtSession As DataTable
        Dim SummaryTotal As Double
        Dim SummaryString As String

        SubtotalExclVat = 0.0
        SubtotalSales = 0.0
        GrandTotalExclVat = 0.0
        GrandReceiptDiscount = 0.0
        GrandSubtotal = 0.0
        ServiceChargeVAT = 0.0
        TotalListReceiptSale = 0.0
        TotalReceiptServiceCharge = 0.0
        SubTotalNumTrans = 0.0
        GrandNumTransaction = 0.0
        ' ChargeNum holds slots 0 to 7 and collects discount totals by kind for SaleReportSummary.
        ' Slot 1 takes price promotion plus the retail-over-price difference, 2 member, 3 staff, 4
        ' coupon, 5 voucher, and 6 the other-percent, per-product-other and compensated-other
        ' discounts. Slot 0 is filled just before the summary.
        ReDim ChargeNum(7)
        grandTotal = 0.0
        PriceTotal = 0.0

        RowColor = "white"
        dt = getProp.PropertyInfo(1, objCnn)
        SubtotalStyle = "smallText"
        ' id numbers the rows within a section and goes back to 1 at each new section.
        id = 1
        outputString += "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">"
        outputString += "<tr>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center""></td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Code</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Product Name</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Qty</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">Discount</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">SubTotal Sale</td>"
        outputString += "<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center""></td>"
        outputString += "</tr>"
        For i = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(i)("ProductGroupID")) Then
                product_group_id = CInt(dtTable.Rows(i)("ProductGroupID"))
            Else
                product_group_id = 0
            End If

            If Not IsDBNull(dtTable.Rows(i)("ProductDeptID")) Then
                product_dept_id = CInt(dtTable.Rows(i)("ProductDeptID"))
            Else
                product_dept_id = 0
            End If

            ' A section starts when the group or department differs from the previous row's.
            ' ProdGroupID and ProdDeptID begin at 0, so a first row whose group and department are
            ' both null or 0 gets no header line.
            If ((ProdGroupID = product_group_id) And (ProdDeptID = product_dept_id)) = False Then
                ' The first row has no earlier section to close, so no subtotal is written before
                ' its header.
                If Not i = 0 Then
                    outputString += "<tr bgColor=""" & GrayBGColor & """>"
                    outputString += "<td colspan=""3"" align=""right"" class=""" & SubtotalStyle & """>Summary</td>"
                    ' The subtotal cells line up with the row cells. SubtotalSales sits under
                    ' Discount and holds the section's discount sum, and SubtotalExclVat sits
                    ' under SubTotal Sale.
                    outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & SubTotalNumTrans.ToString(FormatObject.QtyFormat, MyCultureInfo) & "</td>"
                    outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & SubtotalSales.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
                    outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & SubtotalExclVat.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
                    outputString += "<td></td></tr>"
                End If
                outputString += "<tr><td colspan=""11"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(i)("ProductGroupName") + " :: " + dtTable.Rows(i)("ProductDeptName") + "</td></tr>"
                id = 1
                ' The counters are reset only after the previous section's subtotal has been
                ' written. Resetting any earlier would print zeros for that section.
                SubtotalSales = 0.0
                SubtotalExclVat = 0.0
                SubTotalNumTrans = 0.0
            End If

            outputString += "<tr bgColor=""" & RowColor & """>"
            outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & id.ToString & ")</td>"
            If Not IsDBNull(dtTable.Rows(i)("ProductCode")) Then
                outputString += "<td align=""left"" class=""" & SubtotalStyle & """>" & dtTable.Rows(i)("ProductCode") & "</td>"
            Else
                outputString += "<td align=""left"" class=""" & SubtotalStyle & """>-</td>"
            End If
            ' product set promotion
            If dtTable.Rows(i)("ProductSettype") < 0 Then
                MenuName = "**"
            Else
                MenuName = ""
            End If

            If Not IsDBNull(dtTable.Rows(i)("ProductName")) Then
                outputString += "<td align=""left"" class=""" & SubtotalStyle & """>" & dtTable.Rows(i)("ProductName") + MenuName & "</td>"
            ElseIf Not IsDBNull(dtTable.Rows(i)("OtherFoodName")) Then
                outputString += "<td align=""left"" class=""" & SubtotalStyle & """>" & dtTable.Rows(i)("OtherFoodName") & "</td>"
            Else
                outputString += "<td align=""left"" class=""" & SubtotalStyle & """>-</td>"
            End If

            ' A null Amount prints a dash and adds nothing to either quantity total.
            If Not IsDBNull(dtTable.Rows(i)("Amount")) Then
                outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & CDbl(dtTable.Rows(i)("Amount")).ToString(FormatObject.QtyFormat, MyCultureInfo) & "</td>"
                SubTotalNumTrans += dtTable.Rows(i)("Amount")
                GrandNumTransaction += dtTable.Rows(i)("Amount")
            Else
                outputString += "<td align=""right"" class=""" & SubtotalStyle & """>-</td>"
            End If

            ' PriceAfterDiscount sums every discount of the row and is shown in the Discount
            ' column. It stays 0 for rows whose TransactionStatusID is not 2.
            PriceAfterDiscount = 0.0
            If dtTable.Rows(i)("TransactionStatusID") = 2 Then

                If Not IsDBNull(dtTable.Rows(i)("MemberDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("MemberDiscount")
                    ChargeNum(2) += dtTable.Rows(i)("MemberDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(i)("StaffDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("StaffDiscount")
                    ChargeNum(3) += dtTable.Rows(i)("StaffDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(i)("CouponDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("CouponDiscount")
                    ChargeNum(4) += dtTable.Rows(i)("CouponDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(i)("OtherPercentDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("OtherPercentDiscount")
                    ChargeNum(6) += dtTable.Rows(i)("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(i)("EachProductOtherDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("EachProductOtherDiscount")
                    ChargeNum(6) += dtTable.Rows(i)("EachProductOtherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(i)("VoucherDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("VoucherDiscount")
                    ChargeNum(5) += dtTable.Rows(i)("VoucherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(i)("CompensateOtherDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("CompensateOtherDiscount")
                    ChargeNum(6) += dtTable.Rows(i)("CompensateOtherDiscount")
                End If

                ' The retail-over-price difference counts only when PricePromotionDiscount is not
                ' null and the set type is 0 or more. Example: member 5, coupon 3, promotion 2,
                ' TotalRetailPrice 100 and TotalPrice 90 give 5+3+2+10 = 20, of which 12 goes to
                ' ChargeNum(1).
                If Not IsDBNull(dtTable.Rows(i)("PricePromotionDiscount")) Then
                    PriceAfterDiscount += dtTable.Rows(i)("PricePromotionDiscount")
                    ChargeNum(1) += dtTable.Rows(i)("PricePromotionDiscount")

                    If Not IsDBNull(dtTable.Rows(i)("TotalRetailPrice")) And _
                       Not IsDBNull(dtTable.Rows(i)("TotalPrice")) And dtTable.Rows(i)("ProductSetType") >= 0 Then
                        PriceAfterDiscount += dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")
                        ChargeNum(1) += dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")
                    End If
                End If

                SubtotalSales += PriceAfterDiscount
                GrandSubtotal += PriceAfterDiscount
            End If

            outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & PriceAfterDiscount.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"

            ' The sale cell is retail price plus excluded VAT minus the row's discounts, for
            ' example 100 + 7 − 20 = 87. Rows with a negative set type or a null input show 0 and
            ' add nothing. The value is shown for any status but added to the totals only for
            ' status 2.
            If Not IsDBNull(dtTable.Rows(i)("TotalRetailPrice")) And _
               Not IsDBNull(dtTable.Rows(i)("ProductExcludeVAT")) And dtTable.Rows(i)("ProductSetType") >= 0 Then
                PriceTotal = dtTable.Rows(i)("TotalRetailPrice") + dtTable.Rows(i)("ProductExcludeVAT") - PriceAfterDiscount
                outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & PriceTotal.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
                If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                    SubtotalExclVat += dtTable.Rows(i)("TotalRetailPrice") + dtTable.Rows(i)("ProductExcludeVAT") - PriceAfterDiscount
                    GrandTotalExclVat += dtTable.Rows(i)("TotalRetailPrice") + dtTable.Rows(i)("ProductExcludeVAT") - PriceAfterDiscount
                End If
            Else
                outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & (0).ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
            End If

            ' VATType 0 shows N, 1 shows V, and every other value shows E.
            If dtTable.Rows(i)("VATType") = 0 Then
                VATString = "N"
            ElseIf dtTable.Rows(i)("VATType") = 1 Then
                VATString = "V"
            Else
                VATString = "E"
            End If
            outputString += "<td align=""center"" class=""" & SubtotalStyle & """>" & VATString & "</td>"

            outputString += "</tr>"
            id += 1

            ' The current group and department are kept for the next row's section test, with null
            ' read as 0 as above.
            If Not IsDBNull(dtTable.Rows(i)("ProductGroupID")) Then
                ProdGroupID = CInt(dtTable.Rows(i)("ProductGroupID"))
            Else
                ProdGroupID = 0
            End If
            If Not IsDBNull(dtTable.Rows(i)("ProductDeptID")) Then
                ProdDeptID = CInt(dtTable.Rows(i)("ProductDeptID"))
            Else
                ProdDeptID = 0
            End If
        Next

        ' id starts at 1 and is only ever incremented or reset to 1, so this closing subtotal is
        ' always written, with zeros when dtTable is empty.
        If id > 0 Then
            outputString += "<tr bgColor=""" & GrayBGColor & """>"
            outputString += "<td colspan=""3"" align=""right"" class=""" & SubtotalStyle & """>Summary</td>"
            outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & SubTotalNumTrans.ToString(FormatObject.QtyFormat, MyCultureInfo) & "</td>"
            outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & SubtotalSales.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
            outputString += "<td align=""right"" class=""" & SubtotalStyle & """>" & SubtotalExclVat.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
            outputString += "<td></td></tr>"
        End If
        outputString += "</table>"
        Dim StaffSQL As String = ""
        ' The staff filter matches the session's opening staff and is reused by the service-charge
        ' query and the cash queries below.
        If StaffID > 0 Then
            StaffSQL = " AND ss.OpenStaffID=" & StaffID.ToString
        End If
        ' Service charge is summed over the same date range from the unsuffixed ordertransaction
        ' and Session tables. When TransactionVAT is 0, the VAT is folded into ServiceCharge and
        ' ServiceChargeVAT adds 0. Otherwise the two are kept apart. With no matching rows, the
        ' aggregate still returns one row of NULLs, which the IsDBNull test handles.
        dtSession = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, " & _
            "SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT from  ordertransaction a, Session ss WHERE " & _
            "TransactionStatusID=2 AND ReceiptID > 0 AND a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID AND (ss.SessionDate >= " & _
            StartDate & " AND ss.SessionDate < " & EndDate & ")" & StaffSQL & " AND a.ShopID=" & ShopID.ToString, objCnn)
        If Not IsDBNull(dtSession.Rows(0)("ServiceCharge")) Then
            ' Example: a ServiceCharge of 10 and a ServiceChargeVAT of 0.7 give 10.7.
            TotalReceiptServiceCharge = dtSession.Rows(0)("ServiceCharge") + dtSession.Rows(0)("ServiceChargeVAT")
            ServiceChargeVAT += dtSession.Rows(0)("ServiceChargeVAT")
            TotalListReceiptSale += dtSession.Rows(0)("ServiceCharge") + dtSession.Rows(0)("ServiceChargeVAT")
        Else
            TotalReceiptServiceCharge = 0
        End If
        outputString += "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">"
        outputString += "<tr><td colspan=""8"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Total Summary</td></tr>"
        outputString += "<tr bgColor=""white"">"
        outputString += "<td align=""center"" class=""smalltext"">Total Qty</td>"
        outputString += "<td align=""center"" class=""smalltext"">Total Price</td>"
        outputString += "<td align=""center"" class=""smalltext"">Total Discount</td>"
        outputString += "<td align=""center"" class=""smalltext"">Service Charge</td>"
        outputString += "<td align=""center"" class=""smalltext"">Total Sale</td>"
        outputString += "</tr>"
        outputString += "<tr bgColor=""white"">"
        ' TotalListReceiptSale is overwritten here with product sales plus service charge. This is
        ' the figure passed to SaleReportSummary.
        TotalListReceiptSale = GrandTotalExclVat + TotalReceiptServiceCharge
        outputString += "<td align=""right"" class=""smalltext"">" & GrandNumTransaction.ToString(FormatObject.QtyFormat, MyCultureInfo) & "</td>"
        ' GrandReceiptDiscount is never changed from 0 in this method, so Total Price is sales
        ' plus discounts, for example 87 + 20 = 107, and Total Discount equals GrandSubtotal.
        outputString += "<td align=""right"" class=""smalltext"">" & (GrandTotalExclVat + GrandReceiptDiscount + GrandSubtotal).ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
        outputString += "<td align=""right"" class=""smalltext"">" & (GrandReceiptDiscount + GrandSubtotal).ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
        outputString += "<td align=""right"" class=""smalltext"">" & TotalReceiptServiceCharge.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
        outputString += "<td align=""right"" class=""smalltext"">" & (GrandTotalExclVat + TotalReceiptServiceCharge).ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
        outputString += "</tr>"

        Dim showWO As Boolean
        showWO = False
        ' The Cash In and Cash Out rows appear only when this shop property is 1. Any other value,
        ' or no row at all, leaves them out.
        dtPropertyInfo = getProp.PropertyValue(1, 23, ShopID, objCnn)
        If dtPropertyInfo.Rows.Count > 0 AndAlso dtPropertyInfo.Rows(0)("PropertyValue") = 1 Then
            showWO = True
        End If

        CashSales = 0.0
        ' The summary and cash rows are written into the total summary table, which stays open
        ' until the final closing tag.
        If ShowSummary = True Then
            ' Slot 0 gets the whole discount total, and slot 1 adds the receipt discount, before
            ' the array goes to SaleReportSummary.
            ChargeNum(0) = GrandReceiptDiscount + GrandSubtotal
            ChargeNum(1) = ChargeNum(1) + GrandReceiptDiscount
            SummaryString = SaleReportSummary(SummaryTotal, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, ServiceChargeVAT, TotalListReceiptSale, PaymentResult, PayByCreditMoney, ChargeNum, 4, False, LangID, objCnn)
            outputString += SummaryString

            'CASH FOR THIS SESSION 
            For i = 0 To PaymentResult.Rows.Count - 1
                If PaymentResult.Rows(i)("PayTypeID") = 1 Then
                    CashSales += PaymentResult.Rows(i)("TotalPay")
                End If
            Next
            grandTotal = CashSales

            CheckCash = 0.0
            sql = ""
            ' Opening and closing amounts are summed over every session in range for the shop and
            ' staff filter, so several sessions are reported as one figure.
            dtCash = objDB.List("select OpenStaffID,SUM(OpenSessionAmount) AS OpenSessionAmount, SUM(CloseSessionAmount) AS CloseSessionAmount from Session ss " & _
                "where (SessionDate >= " & StartDate & " AND SessionDate < " & EndDate & ")" & StaffSQL & _
                " AND ProductLevelID=" & ShopID.ToString, objCnn)
            ' The cash lines appear only when dtTable has product rows.
            If dtTable.Rows.Count > 0 Then
                outputString += "<tr>"
                outputString += "<td colspan=""4"" class=""smalltext"" align=""right"">Cash Only</td>"
                outputString += "<td align=""right"" class=""smalltext"">" & CashSales.ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
                outputString += "</tr>"
                outputString += "<tr>"
                outputString += "<td colspan=""4"" class=""smalltext"" align=""right"">Initial Money</td>"
                outputString += "<td align=""right"" class=""smalltext"">" & CDbl(dtCash.Rows(0)("OpenSessionAmount")).ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
                outputString += "</tr>"

                If showWO = True Then
                    ' Cash in has CashMovement 1 and cash out has -1. Multiplying by
                    ' TotalCashOutPrice makes cash-out totals negative, so adding both to
                    ' CheckCash nets them. Example: 200 in and 50 out give +200 and -50, so
                    ' CheckCash is 150.
                    sql = "select ss.OpenStaffID,a.CashMovement,SUM(a.CashMovement*a.TotalCashOutPrice) AS TotalAmount from CashOutOrderTransaction a, Session ss " & _
                        "where a.SessionID=ss.SessionID AND a.ComputerID=ss.ComputerID AND a.CashMovement=1 AND a.TransactionStatusID=2  AND " & _
                        "(ss.SessionDate >= " & StartDate & " AND ss.SessionDate < " & EndDate & ")" & StaffSQL & _
                        " AND a.ShopID=" & ShopID.ToString & " group by a.CashMovement"
                    dtCash2 = objDB.List(sql, objCnn)

                    sql = "select ss.OpenStaffID,a.CashMovement,a.CashMovement,SUM(a.CashMovement*a.TotalCashOutPrice) AS TotalAmount from CashOutOrderTransaction a, Session ss " & _
                        "where a.SessionID=ss.SessionID AND a.ComputerID=ss.ComputerID AND a.CashMovement=-1 AND a.TransactionStatusID=2  AND " & _
                        "(ss.SessionDate >= " & StartDate & " AND ss.SessionDate < " & EndDate & ")" & StaffSQL & _
                        " AND a.ShopID=" & ShopID.ToString & " group by a.CashMovement"
                    dtCash3 = objDB.List(sql, objCnn)

                    If dtCash2.Rows.Count > 0 Then
                        CheckCash += dtCash2.Rows(0).Item("TotalAmount")

                        outputString += "<tr>"
                        outputString += "<td colspan=""4"" class=""smalltext"" align=""right"">Cash In</td>"
                        outputString += "<td align=""right"" class=""smalltext"">" & CDbl(dtCash2.Rows(0).Item("TotalAmount")).ToString(FormatObject.AccountingFormat, MyCultureInfo) & "</td>"
                        outputString += "</tr>"
                    End If

                    If dtCash3.Rows.Count > 0 Then
                        CheckCash += dtCash3.Rows(0).Item("TotalAmount")

                        outputString += "<tr>"
                        outputString += "<td colspan=""4"" class=""smalltext"" align=""right"">Cash Out</td>"
                        outputString += "<td align=""right"" class=""smalltext"">" & CDbl(dtCash3.Rows(0).Item("TotalAmount")).ToString(FormatObject.AccountingFormat, MyCultureInfo) & "</td>"
                        outputString += "</tr>"
                    End If
                End If

                outputString += "<tr>"
                outputString += "<td colspan=""4"" class=""smalltext"" align=""right"" bgColor=""" & GrayBGColor & """>Total Cash For this Session</td>"
                ' Expected cash is cash sales plus opening money plus net movement, for example
                ' 1000 + 500 + 150 = 1650.
                outputString += "<td align=""right"" class=""smalltext"">" & CDbl(CashSales + dtCash.Rows(0).Item("OpenSessionAmount") + CheckCash).ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
                outputString += "</tr>"
                outputString += "<tr>"
                outputString += "<td colspan=""4"" class=""smalltext"" align=""right"" bgColor=""" & GrayBGColor & """>Cash Count</td>"
                outputString += "<td align=""right"" class=""smalltext"">" & CDbl(dtCash.Rows(0)("CloseSessionAmount")).ToString(FormatObject.CurrencyFormat, MyCultureInfo) & "</td>"
                outputString += "</tr>"
                outputString += "<tr>"
                outputString += "<td colspan=""4"" class=""smalltext"" align=""right"" bgColor=""" & GrayBGColor & """>Cash Diff</td>"
                ' Cash Diff is the counted closing amount minus expected cash. A count of 1600
                ' against 1650 shows -50.
                outputString += "<td align=""right"" class=""smalltext"">" & CDbl((dtCash.Rows(0)("CloseSessionAmount")) - (CashSales + dtCash.Rows(0)("OpenSessionAmount") + CheckCash)).ToString(FormatObject.AccountingFormat, MyCultureInfo) & "</td>"
                outputString += "</tr>"

                ' grandTotal ends equal to the expected cash shown above. With ShowSummary False,
                ' it stays 0.
                grandTotal += dtCash.Rows(0)("OpenSessionAmount") + CheckCash
            End If
        End If

        outputString += "</table><br>"
    End Function
End Class
