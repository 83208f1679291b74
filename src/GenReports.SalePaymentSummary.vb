Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Globalization

Imports POSMySQL.POSControl
Imports BackOfficeClass.BOControl
Imports CostingClass.Costing
Imports PreGenDataSQL.PreGenDataControl
Partial Public Class GenReports

    ''' <summary>
    ''' Builds an HTML table that spreads each payment type's takings across the product groups in
    ''' dtTable. The split follows each group's ProductGroupSale, with two cells per group and two
    ''' total cells per payment row. dtTable must supply ProductGroupName and ProductGroupSale.
    ''' PaymentResult must supply PayTypeID, PayTypeName, TotalPay, TotalPayDiscount, IsOtherReceipt
    ''' and IsSale.
    ''' </summary>
    Public Function SalePaymentSummary(ByVal dtTable As DataTable, _
                ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                ByVal ShopID As Integer, _
                ByVal ViewOption As Integer, ByVal StartDate As String, _
                ByVal EndDate As String, _
                ByVal PaymentResult As DataTable, _
                ByVal VATDisplay As Boolean, ByVal LangID As Integer, _
                ByVal objCnn As MySqlConnection) As String
        ' FormatParam runs before FormatObject's CultureString and CurrencyFormat are read below;
        ' every amount in the table is formatted with that currency pattern and culture.
        Dim tmpFormatObject As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim MyNumFormat As New Globalization.CultureInfo(FormatObject.CultureString)
     
        Dim i As Integer, j As Integer
        Dim SaleResult As String = ""
        ' Index of the last payment row. An empty PaymentResult gives -1, so both payment loops
        ' are skipped and only the headers and a summary row are written.
        Dim PayListCount As Integer = PaymentResult.Rows.Count - 1
        Dim PercentCol As Double
        Dim TotalPay As Double = 0 : Dim TotalBeforeDisc As Double = 0 : Dim TotalAfterDisc As Double = 0
        Dim TotalBefore As Double = 0 : Dim TotalQty As Double = 0
        Dim tmpDT As DataTable
        Dim AfterPercentCol As Double : Dim BeforePercentCol As Double
        Dim RowClass As String
        Dim TotalPayBeforeDisc As Double : Dim TotalPayAfterDisc As Double : Dim TotalBeforeVat As Double = 0
        Dim ColSpan As Integer : Dim ColStr As String
        Dim VATValue As Double = 0
        Dim tmpVATLoop As DataTable
        Dim VatPercent As DataTable
        Dim VatAmount As Double : Dim NonVatAmount As Double
        Dim ColNo As Integer

        ' The company VAT rate is looked up for ShopID. A missing row leaves VATValue at its
        ' initial 0, and a null column sets it to 0 explicitly.
        tmpVATLoop = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" & ShopID.ToString, objCnn)
        If tmpVATLoop.Rows.Count > 0 Then
            If Not IsDBNull(tmpVATLoop.Rows(0).Item("CompanyVAT")) Then
                VATValue = tmpVATLoop.Rows(0).Item("CompanyVAT")
            Else
                VATValue = 0
            End If
        End If

        Dim OverDisplay As Boolean = False
        Dim TotalDisc As Double = 0

        ' Each product group takes two columns, plus one for the payment type name and two for the
        ' totals. With 3 groups the title cell spans 2*3+3 = 9 columns.
        ColNo = (2 * dtTable.Rows.Count) + 3
        ColStr = ColNo.ToString
        SaleResult = SaleResult & "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        SaleResult = SaleResult & "<tr bgColor=""" & AdminBGColor & """>"
        SaleResult = SaleResult & "<td colspan=""" & ColStr.ToString & """ align=""center"" class=""tdHeader"">Payment Summary By Product Group</td>"
        SaleResult = SaleResult & "</tr>"

        SaleResult = SaleResult & "<tr bgColor=""" & AdminBGColor & """>"
        ' Spans both header rows because the second header row holds only the Before/After Disc
        ' labels.
        SaleResult = SaleResult & "<td align=""center"" class=""tdHeader"" rowspan=""2"">Payment Type</td>"

        For j = 0 To (dtTable.Rows.Count - 1)
            SaleResult &= "<td align=""center"" class=""tdHeader"" colspan=""2"">" & dtTable.Rows(j).Item("ProductGroupName") & "</td>"
        Next

        SaleResult &= "<td align=""center"" class=""tdHeader"" colspan=""2"">Total</td>"

        SaleResult &= "</tr>"
        SaleResult = SaleResult & "<tr bgColor=""" & AdminBGColor & """>"
        ' Runs from 0 to Count, one pass more than the group loop above, so the Total column also
        ' gets its pair of labels. 3 groups give 4 pairs.
        For j = 0 To (dtTable.Rows.Count)
            SaleResult &= "<td align=""center"" class=""tdHeader"">Before Disc</td>"
            SaleResult &= "<td align=""center"" class=""tdHeader"">After Disc</td>"
        Next
        SaleResult &= "</tr>"

        ' First pass over all payments. TotalPay becomes the grand total, used as the denominator
        ' for each payment's share. TotalBeforeDisc collects the discounts, which the summary row
        ' subtracts from TotalPay.
        TotalBeforeDisc = 0
        For i = 0 To PayListCount
            TotalPay = TotalPay + PaymentResult.Rows(i).Item("TotalPay")
            TotalBeforeDisc = TotalBeforeDisc + PaymentResult.Rows(i).Item("TotalPayDiscount")
        Next

        ' A VB array bound is the upper index, so this has Count+1 slots. Slots 0 to Count-1
        ' accumulate each group's second cell over all payment rows, for the summary row.
        Dim SubTotal(dtTable.Rows.Count) As Double

        For i = 0 To PayListCount
            RowClass = "smallText"
            SaleResult &= "<tr>"
            ' Pay type 7, and pay types from 10 upward that are sales and not other receipts, link
            ' to the coupon/voucher detail page. Types 2, 5, 3 and 9 link to their own pages, and
            ' anything else is plain text. Single quotes in the dates become \' because the URL
            ' sits inside a JavaScript string literal.
            If (PaymentResult.Rows(i).Item("PayTypeID") = 7 Or (PaymentResult.Rows(i).Item("PayTypeID") >= 10 And PaymentResult.Rows(i).Item("IsOtherReceipt") = 0 And PaymentResult.Rows(i).Item("IsSale") = 1)) Then
                SaleResult = SaleResult & "<td align=""right"" class=""" & RowClass & """><a class=""" & RowClass & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(i).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
            ElseIf (PaymentResult.Rows(i).Item("PayTypeID") = 2) Then
                SaleResult = SaleResult & "<td align=""right"" class=""" & RowClass & """><a class=""" & RowClass & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
            ElseIf (PaymentResult.Rows(i).Item("PayTypeID") = 5) Then
                SaleResult = SaleResult & "<td align=""right"" class=""" & RowClass & """><a class=""" & RowClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
            ElseIf (PaymentResult.Rows(i).Item("PayTypeID") = 3) Then
                SaleResult = SaleResult & "<td align=""right"" class=""" & RowClass & """><a class=""" & RowClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"

            ElseIf (PaymentResult.Rows(i).Item("PayTypeID") = 9) Then
                SaleResult = SaleResult & "<td align=""right"" class=""" & RowClass & """><a class=""" & RowClass & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
            Else
                SaleResult = SaleResult & "<td align=""right"" class=""" & RowClass & """>" & PaymentResult.Rows(i).Item("PayTypeName") & "</td>"
            End If

            TotalPayBeforeDisc = 0 : TotalPayAfterDisc = 0
            For j = 0 To (dtTable.Rows.Count - 1)
                ' Gross share of this payment for group j is the payment's fraction of all
                ' payments times the group's sale. Example: a payment of 250 out of a 1000 total,
                ' with a group sale of 400, gives 0.25 * 400 = 100.
                AfterPercentCol = (PaymentResult.Rows(i).Item("TotalPay") / TotalPay) * dtTable.Rows(j).Item("ProductGroupSale")
               
                ' The last group takes whatever is left of the payment after the rounded cells
                ' before it, so the row adds up to TotalPay exactly. Example: 100 split over three
                ' equal groups shows 33.33, 33.33 and 33.34.
                If j = (dtTable.Rows.Count - 1) Then
                    SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & CDbl(PaymentResult.Rows(i).Item("TotalPay") - TotalPayAfterDisc).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
                Else
                    SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & AfterPercentCol.ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
                End If

                If PaymentResult.Rows(i).Item("TotalPayDiscount") > 0 Then
                    ' The payment's discount is removed in the same proportion it bears to
                    ' TotalPay. Example: a share of 100, TotalPay 250 and discount 25 give 100 -
                    ' 100*0.1 = 90.
                    BeforePercentCol = AfterPercentCol - (AfterPercentCol * (PaymentResult.Rows(i).Item("TotalPayDiscount") / PaymentResult.Rows(i).Item("TotalPay")))
                    If j = (dtTable.Rows.Count - 1) Then
                        ' Remainder of the net amount (TotalPay minus discount) after the rounded
                        ' net cells already written, so the net cells also sum exactly. The same
                        ' value goes into SubTotal.
                        SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & CDbl((PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount")) - TotalPayBeforeDisc).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
                        SubTotal(j) += ((PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount")) - TotalPayBeforeDisc)
                    Else
                        SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & BeforePercentCol.ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
                        SubTotal(j) += BeforePercentCol
                    End If
                    ' Accumulated at two decimal places so the remainder matches the displayed
                    ' figures. Math.Round without a mode rounds halves to even.
                    TotalPayBeforeDisc = TotalPayBeforeDisc + Round(BeforePercentCol * 100) / 100
                Else
                    ' Without a discount the second cell repeats the gross value, including the
                    ' remainder for the last group.
                    If j = (dtTable.Rows.Count - 1) Then
                        SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & CDbl(PaymentResult.Rows(i).Item("TotalPay") - TotalPayAfterDisc).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
                        SubTotal(j) += (PaymentResult.Rows(i).Item("TotalPay") - TotalPayAfterDisc)
                    Else
                        SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & AfterPercentCol.ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
                        SubTotal(j) += AfterPercentCol
                    End If
                End If

                ' Added only after both cells are written. This way, when the last group is
                ' reached, TotalPayAfterDisc still holds the earlier groups alone.
                TotalPayAfterDisc = TotalPayAfterDisc + Round(AfterPercentCol * 100) / 100
            Next
            ' Row totals are the gross payment and, when there is a discount, the payment less its
            ' discount.
            SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & CDbl(PaymentResult.Rows(i).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
            If PaymentResult.Rows(i).Item("TotalPayDiscount") > 0 Then
                SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & CDbl(PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
            Else
                SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & CDbl(PaymentResult.Rows(i).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
            End If
            SaleResult = SaleResult & "</tr>"
        Next
        RowClass = "smallText"
        SaleResult = SaleResult & "<tr bgColor=""" & GrayBGColor & """>"
        SaleResult = SaleResult & "<td align=""right"" class=""" & RowClass & """>Summary</td>"

        ' The summary's first cell per group is the group's own ProductGroupSale, not a sum of the
        ' rows above. The second cell is the accumulated SubTotal.
        For j = 0 To (dtTable.Rows.Count - 1)
            SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & CDbl(dtTable.Rows(j).Item("ProductGroupSale")).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
            SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & (SubTotal(j)).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
        Next

        SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & (TotalPay).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
        ' Grand net total is all payments less all discounts gathered in the first pass.
        SaleResult = SaleResult & "<td class=""" & RowClass & """ align=""right"">" & (TotalPay - TotalBeforeDisc).ToString(FormatObject.CurrencyFormat, MyNumFormat) & "</td>"
        SaleResult = SaleResult & "</tr>"

        SaleResult = SaleResult & "</table>"
        SalePaymentSummary = SaleResult
    End Function

    ''' <summary>
    ''' Returns pay types flagged as other receipts, joined with their group and their material
    ''' document row, skipping deleted ones. Each filter argument is applied only when it is above
    ''' zero, so passing 0 for all three applies no group, type or language filter. Rows are ordered
    ''' by PayTypeOrdering, then TypeID.
    ''' </summary>
    Public Function PayTypeOnlyStockData(ByVal PayTypeGroupID As Integer, ByVal PayTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim tmpCondition As String = ""
        Dim tmpStockData As DataTable
        Dim SqlCommand As String

        If PayTypeGroupID > 0 Then
            tmpCondition = tmpCondition & " AND a.PayTypeGroupID=" & PayTypeGroupID.ToString
        End If

        If PayTypeID > 0 Then
            tmpCondition = tmpCondition & " AND a.TypeID=" & PayTypeID.ToString
        End If

        If LangID > 0 Then
            tmpCondition = tmpCondition & " AND b.LangID=" & LangID.ToString
        End If

        tmpCondition &= " AND a.IsOtherReceipt=1"

        SqlCommand = "select a.*,b.PayTypeGroupName,c.* from PayType a, PayTypeGroup b, PaymentTypeMaterialDocument c where a.PayTypeGroupID=b.PayTypeGroupID AND a.TypeID=c.PayTypeID AND a.Deleted=0 " & tmpCondition & " order by a.PayTypeOrdering,a.TypeID"
        tmpStockData = objDB.List(SqlCommand, objCnn)

        Return tmpStockData

    End Function

    ''' <summary>
    ''' Returns one row per pay type used in completed, receipted sales in the date range. Each row
    ''' carries a count, the name, PrepaidDiscountPercent, the VAT/sale/other-receipt flags and
    ''' ConvertToPayTypeID. It reads summary_paymentreport when that exists as a real table;
    ''' otherwise it aggregates OrderTransaction and PayDetail directly.
    ''' </summary>
    Public Function GetSalePayType(ByVal ShopID As String, _
                ByVal StartDate As String, ByVal EndDate As String, _
                ByVal objCnn As MySqlConnection) As DataTable
        Dim Condition As String = ""
        Dim ConvertPay As Boolean
        Dim tmpDT As DataTable
        ' ConvertPay is on only when this program property row exists and holds 1. It switches the
        ' join so payments are grouped under their original or smartcard pay type, while
        ' ConvertToPayTypeID carries the smallest recorded pay type.
        tmpDT = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        If tmpDT.Rows.Count > 0 Then
            If tmpDT.Rows(0).Item("PropertyValue") = 1 Then
                ConvertPay = True
            End If
        End If

        Dim SqlCmd As String : Dim Id As String : Dim SqlCmd1 As String
        Dim rsYes As DataTable : Dim rsSumPay As DataTable : Dim rsPayTypeMatDoc As DataTable
        Dim docIndex As Integer
        Dim GetMatDocListSqlCmd As String : Dim ExcludeMatDocCondition As String

        Dim GetTableSummarySQLCmd As String
        Dim rsGetTableSummarySQLCmd As DataTable
        Dim CalValueCondition As String
        Dim PayTypeIDJoinCondition As String
        Dim GroupByPayTypeID As String

        ' MySQL's SHOW TABLE STATUS reports views with the comment VIEW, so a row here means
        ' summary_paymentreport exists as a base table.
        GetTableSummarySQLCmd = "SHOW TABLE STATUS WHERE NAME='summary_paymentreport' AND COMMENT <> 'VIEW'"
        rsGetTableSummarySQLCmd = DBUtil.List(GetTableSummarySQLCmd, objCnn)

        If rsGetTableSummarySQLCmd.Rows.Count > 0 Then
            ' ShopID "0" means all shops. Any other non-empty value is placed inside IN (...), so
            ' a comma list such as "1,2" works. A missing shop or date yields AND 0=1, an empty
            ' result. The dates are concatenated as they are, so they must already be SQL date
            ' expressions, and the range excludes EndDate itself.
            If ShopID = "0" And StartDate <> "" And EndDate <> "" Then
                CalValueCondition = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
            ElseIf ShopID <> "" And StartDate <> "" And EndDate <> "" Then
                CalValueCondition = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
            Else
                CalValueCondition = " AND 0=1"
            End If

            ' With ConvertPay the summary rows are matched on OriginalPayTypeID, and
            ' ConvertToPayTypeID is the smallest stored PayTypeID in the group. Otherwise both are
            ' the pay type itself.
            If ConvertPay Then
                PayTypeIDJoinCondition = " a.OriginalPayTypeID = c.TypeID "
                GroupByPayTypeID = ", Min(a.PayTypeID) as ConvertToPayTypeID "
            Else
                PayTypeIDJoinCondition = " a.PayTypeID = c.TypeID "
                GroupByPayTypeID = ", c.TypeID as ConvertToPayTypeID "
            End If

            SqlCmd = "select count(*),c.TypeID As PayTypeID,c.PayType AS PayTypeName," & _
                     "c.PrepaidDiscountPercent,c.IsVAT,  c.IsSale,c.IsOtherReceipt " & GroupByPayTypeID & _
                     " From Summary_PaymentReport a, PayType c Where " & PayTypeIDJoinCondition & CalValueCondition & _
                     " group by c.TypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by c.TypeID"

            GetSalePayType = DBUtil.List(SqlCmd, objCnn)
        Else
            ' Same shop and date condition as in the summary-table branch.
            CalValueCondition = ""
            If ShopID = "0" And StartDate <> "" And EndDate <> "" Then
                CalValueCondition = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
            ElseIf ShopID <> "" And StartDate <> "" And EndDate <> "" Then
                CalValueCondition = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
            Else
                CalValueCondition = " AND 0=1"
            End If

            ' Lists all other-receipt pay types, with no group or type filter and language 1.
            ' Their sale document types are then excluded, so those receipts are not counted as
            ' sales.
            rsPayTypeMatDoc = PayTypeOnlyStockData(0, 0, 1, objCnn)

            'Get Paytype & it's material doc
            SqlCmd1 = ""
            For docIndex = 0 To rsPayTypeMatDoc.Rows.Count - 1
                SqlCmd1 = SqlCmd1 & "," & rsPayTypeMatDoc.Rows(docIndex).Item("SaleDocumentTypeID").ToString
            Next

            ' The leading 0 keeps the NOT IN list well formed, e.g. "0,5,7". The clause is added
            ' only when at least one document type was found.
            SqlCmd1 = "0" & SqlCmd1
            If rsPayTypeMatDoc.Rows.Count > 0 Then
                CalValueCondition = CalValueCondition & " AND a.DocType NOT IN (" & SqlCmd1 & ")"
            End If

            ' Only transactions with status 2 and a receipt number above zero are counted.
            If Not ConvertPay Then
                SqlCmd = "select count(*),c.TypeID as PayTypeID,c.PayType AS PayTypeName," & _
                         "c.PrepaidDiscountPercent,c.IsVAT,  c.IsSale,c.IsOtherReceipt, c.TypeID as ConvertToPayTypeID " & _
                         "from OrderTransaction a, PayDetail b, PayType c where a.TransactionID=b.TransactionID " & _
                         "AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND ReceiptID>0 AND TransactionStatusID = 2 " & _
                         CalValueCondition & _
                         " group by c.TypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID"
            Else
                ' Under ConvertPay, a payment with SmartcardType above zero is grouped under that
                ' smartcard type instead of its PayTypeID.
                SqlCmd = "select count(*),c.TypeID As PayTypeID,c.PayType AS PayTypeName," & _
                         "c.PrepaidDiscountPercent,c.IsVAT,  c.IsSale,c.IsOtherReceipt, " & _
                         "Min(b.PayTypeID) as ConvertToPayTypeID " & _
                         "from OrderTransaction a, PayDetail b, PayType c " & _
                         "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                         "AND IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID)=c.TypeID " & _
                         "AND ReceiptID>0 AND TransactionStatusID = 2 " & CalValueCondition & _
                         " group by c.TypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID"
            End If
            rsSumPay = objDB.List(SqlCmd, objCnn)
            GetSalePayType = rsSumPay
        End If

    End Function


End Class
