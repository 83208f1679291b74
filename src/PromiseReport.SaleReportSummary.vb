Imports System.Math
Imports MySql.Data.MySqlclient
Imports System.Globalization
Imports POSMySQL.POSControl

Partial Public Class PromiseReport

    'SaleReportSummary---------------------------------------------------------------------
    Function SaleReportSummary(ByVal grandTotalRetailPrice As Double, ByRef FinalSaleAmount As Double, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal grandTotalVAT As Double, ByVal grandTotalAfterVAT As Double, ByVal grandTotalVoid As Double, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DiscountArray() As Double, ByVal ShowStatistics As Boolean, ByVal VATDisplay As Boolean, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataSet
        'construct data layout
        Dim FormatTable As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Builds the summary DataSet returned to the caller. "PaymentColData" and "PaymentSummary"
        ' are always added; the discount, statistics and bill tables are added only with
        ' ShowStatistics. Each table has Property and ColSpan columns plus Col1..ColN text cells,
        ' with amounts pre-formatted through FormatObject and myCultureInfo. FinalSaleAmount
        ' receives the net sales plus any positive credit money. Bill statistics are read straight
        ' from OrderTransaction and OrderDetail for the same shop and dates.
        Dim LoopIndex As Integer
        Dim myCultureInfo As New CultureInfo(FormatObject.CultureString)
        Dim DiscountTable As DataTable
        Dim SummaryDiscountTable As DataTable
        Dim TmpRow As DataRow
        Dim ResultDataSet As New DataSet
        Dim LinkClass As String
        Dim TotalMinus As Double
        Dim TotalPay As Double
        Dim TotalPayAfterDiscount As Double
        Dim ColIndex As Integer
        Dim Is2Dec As Boolean

        Dim CurrentVATDisplayRow As DataRow
        Dim CurrentPaymentTypeName As String
        Dim PaidByName As String
        Dim PayDiscountTable As DataTable
        Dim SubPayDiscountTable As DataTable
        Dim PayTmpDiscount As Double
        Dim ExtraData As Double
        Dim CreditMoneyVAT As Double
        Dim TotalPayDenominator As Double
        Dim ItemQtyStat As DataTable
        Dim VoidBillStat As DataTable
        Dim BillStat As DataTable
        Dim MinusBillStat As DataTable
        Dim TotalBill As Double
        Dim TotalCustomer As Double

        'For Payment Type Column Name            
        PayDiscountTable = New DataTable

        'For Payment Col Data
        SubPayDiscountTable = New DataTable

        ' TotalPay collects all payments, TotalMinus only sale payments, and ExtraData the VAT of
        ' payment rows whose IsVAT is not 1. All start at zero for each call.
        ExtraData = 0
        LinkClass = ""
        TotalMinus = 0
        TotalPay = 0

        Dim ConsiderVATDisplay As DataTable
        Dim CompanyVAT As Double

        CompanyVAT = 0
        ConsiderVATDisplay = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" & ShopID.ToString, objCnn)
        If ConsiderVATDisplay.Rows.Count > 0 Then
            If Not IsDBNull(ConsiderVATDisplay.Rows(0)!CompanyVAT) Then
                CompanyVAT = ConsiderVATDisplay.Rows(0)!CompanyVAT
            Else
                CompanyVAT = 0
            End If
        End If

        '--------------------------------------

        Is2Dec = False
        TotalPayDenominator = 0
        ' Totals the payments before any row is written, since each row's share divides by these
        ' sums. TotalPayDenominator is the amount after payment discounts; payments of 100 with
        ' discount 10 and 50 with none give TotalPay 150 and a denominator of 140. One discounted
        ' payment sets Is2Dec, which switches the non-VAT table to six columns.
        For LoopIndex = 0 To PaymentResult.Rows.Count - 1
            TotalPay = TotalPay + PaymentResult.Rows(LoopIndex).Item("TotalPay")
            TotalPayDenominator = TotalPayDenominator + (PaymentResult.Rows(LoopIndex).Item("TotalPay") - PaymentResult.Rows(LoopIndex).Item("TotalPayDiscount"))
            If PaymentResult.Rows(LoopIndex).Item("TotalPayDiscount") > 0 Then
                Is2Dec = True
            End If
        Next

        ' The header row takes one of three shapes. The VAT layout uses Payment Type, VAT, Amount
        ' and %. Otherwise there are three columns, or six when discounts exist, adding Disc,
        ' Actual and a second % taken against the discounted total. ColIndex records the count.
        PayDiscountTable.Columns.Add("Property", System.Type.GetType("System.String"))
        PayDiscountTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
        If Not VATDisplay Then
            If Is2Dec Then
                ColIndex = 6
                PayDiscountTable.Columns.Add("Col1", System.Type.GetType("System.String"))
                PayDiscountTable.Columns.Add("Col2", System.Type.GetType("System.String"))
                PayDiscountTable.Columns.Add("Col3", System.Type.GetType("System.String"))
                PayDiscountTable.Columns.Add("Col4", System.Type.GetType("System.String"))
                PayDiscountTable.Columns.Add("Col5", System.Type.GetType("System.String"))
                PayDiscountTable.Columns.Add("Col6", System.Type.GetType("System.String"))
                CurrentVATDisplayRow = PayDiscountTable.NewRow
                CurrentVATDisplayRow("Col1") = "Payment Type"
                CurrentVATDisplayRow("Col2") = "Amount"
                CurrentVATDisplayRow("Col3") = "%"
                CurrentVATDisplayRow("Col4") = "Disc"
                CurrentVATDisplayRow("Col5") = "Actual"
                CurrentVATDisplayRow("Col6") = "%"
                PayDiscountTable.Rows.Add(CurrentVATDisplayRow)
            Else
                ColIndex = 3
                PayDiscountTable.Columns.Add("Col1", System.Type.GetType("System.String"))
                PayDiscountTable.Columns.Add("Col2", System.Type.GetType("System.String"))
                PayDiscountTable.Columns.Add("Col3", System.Type.GetType("System.String"))
                CurrentVATDisplayRow = PayDiscountTable.NewRow
                CurrentVATDisplayRow("Col1") = "Payment Type"
                CurrentVATDisplayRow("Col2") = "Amount"
                CurrentVATDisplayRow("Col3") = "%"
                PayDiscountTable.Rows.Add(CurrentVATDisplayRow)
            End If
        Else
            ColIndex = 4
            PayDiscountTable.Columns.Add("Col1", System.Type.GetType("System.String"))
            PayDiscountTable.Columns.Add("Col2", System.Type.GetType("System.String"))
            PayDiscountTable.Columns.Add("Col3", System.Type.GetType("System.String"))
            PayDiscountTable.Columns.Add("Col4", System.Type.GetType("System.String"))

            CurrentVATDisplayRow = PayDiscountTable.NewRow
            CurrentVATDisplayRow("Col1") = "Payment Type"
            CurrentVATDisplayRow("Col2") = "VAT"
            CurrentVATDisplayRow("Col3") = "Amount"
            CurrentVATDisplayRow("Col4") = "%"
            PayDiscountTable.Rows.Add(CurrentVATDisplayRow)
        End If

        ' The data table gets the same Col1..ColN as the header. Rows added later may only write
        ' columns up to ColIndex, which is why the VAT and discount branches write different
        ' cells.
        SubPayDiscountTable.Columns.Add("Property", System.Type.GetType("System.String"))
        SubPayDiscountTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
        For LoopIndex = 1 To ColIndex
            SubPayDiscountTable.Columns.Add("Col" & LoopIndex.ToString, System.Type.GetType("System.String"))
        Next

        PayDiscountTable.TableName = "PaymentColData"
        ResultDataSet.Tables.Add(PayDiscountTable)

        PayTmpDiscount = 0
        ' One Detail row per payment type. TotalMinus gathers only rows with IsSale = 1 and is
        ' later compared with TotalPay. PayTmpDiscount totals the payment discounts for the Total
        ' row.
        For LoopIndex = 0 To PaymentResult.Rows.Count - 1
            TmpRow = SubPayDiscountTable.NewRow
            TmpRow.Item("Property") = "Detail"
            TmpRow.Item("ColSpan") = 0
            ' CurrentPaymentTypeName is "smallText" in both branches; it only serves as the CSS
            ' class of the link.
            If PaymentResult.Rows(LoopIndex).Item("IsSale") = 1 Then
                TotalMinus = TotalMinus + PaymentResult.Rows(LoopIndex).Item("TotalPay")
                CurrentPaymentTypeName = "smallText"
            Else
                CurrentPaymentTypeName = "smallText"
            End If
            PayTmpDiscount = PayTmpDiscount + PaymentResult.Rows(LoopIndex).Item("TotalPayDiscount")

            ' Payment names become links that open a detail page in a popup. Type 7, or any type
            ' from 10 up that is a sale payment not from another receipt, opens the coupon and
            ' voucher page. Type 2 opens the credit card report, and 3, 5 and 9 open the credit
            ' money report with their type id. Any other type shows its plain name. Single quotes
            ' in the dates are escaped because the URL sits inside a single-quoted JavaScript
            ' string.
            If (PaymentResult.Rows(LoopIndex).Item("PayTypeID") = 7) Or ((PaymentResult.Rows(LoopIndex).Item("PayTypeID") >= 10) And (PaymentResult.Rows(LoopIndex).Item("IsOtherReceipt") = 0) And (PaymentResult.Rows(LoopIndex).Item("IsSale") = 1)) Then
                LinkClass = "<a class=""" & CurrentPaymentTypeName & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PaymentResult.Rows(LoopIndex).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">"
                LinkClass = LinkClass & PaymentResult.Rows(LoopIndex).Item("PayTypeName") & "</a>"
            ElseIf PaymentResult.Rows(LoopIndex).Item("PayTypeID") = 2 Then ' Credit Card
                LinkClass = "<a class=""" & CurrentPaymentTypeName & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">"
                LinkClass = LinkClass & PaymentResult.Rows(LoopIndex).Item("PayTypeName") & "</a>"
            ElseIf PaymentResult.Rows(LoopIndex).Item("PayTypeID") = 5 Then 'Credit Money
                LinkClass = "<a class=""" & CurrentPaymentTypeName & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">"
                LinkClass = LinkClass & PaymentResult.Rows(LoopIndex).Item("PayTypeName") & "</a>"
            ElseIf PaymentResult.Rows(LoopIndex).Item("PayTypeID") = 3 Then
                LinkClass = "<a class=""" & CurrentPaymentTypeName & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">"
                LinkClass = LinkClass & PaymentResult.Rows(LoopIndex).Item("PayTypeName") & "</a>"
            ElseIf PaymentResult.Rows(LoopIndex).Item("PayTypeID") = 9 Then 'Paid in Cash
                LinkClass = "<a class=""" & CurrentPaymentTypeName & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">"
                LinkClass = LinkClass & PaymentResult.Rows(LoopIndex).Item("PayTypeName") & "</a>"
            Else
                LinkClass = PaymentResult.Rows(LoopIndex).Item("PayTypeName")
            End If
            TmpRow.Item("Col1") = LinkClass
            ' In the VAT layout, payments with IsVAT = 1 show "-" in the VAT cell. The others show
            ' their TotalVAT and add it to ExtraData, which is later taken off grandTotalVAT in
            ' the VAT cells of the totals without prepaid and with credit money.
            If VATDisplay Then
                If PaymentResult.Rows(LoopIndex).Item("IsVAT") = 1 Then
                    LinkClass = "-"
                Else
                    ExtraData = ExtraData + PaymentResult.Rows(LoopIndex).Item("TotalVAT")
                    LinkClass = CDbl(PaymentResult.Rows(LoopIndex).Item("TotalVAT")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                End If
                TmpRow.Item("Col2") = LinkClass
                TmpRow.Item("Col3") = CDbl(PaymentResult.Rows(LoopIndex).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                ' Share of all payments; for example, 100 of 150 is about 0.667 before
                ' PercentFormat.
                TmpRow.Item("Col4") = CDbl(PaymentResult.Rows(LoopIndex).Item("TotalPay") / TotalPay).ToString(FormatObject.PercentFormat, myCultureInfo)
            Else
                TmpRow.Item("Col2") = CDbl(PaymentResult.Rows(LoopIndex).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                TmpRow.Item("Col3") = CDbl(PaymentResult.Rows(LoopIndex).Item("TotalPay") / TotalPay).ToString(FormatObject.PercentFormat, myCultureInfo) & ""
                ' With discounts, Col4 shows the payment discount or "-", Col5 the amount after
                ' it, and Col6 that amount's share of TotalPayDenominator, for example 90 of 140.
                If Is2Dec Then
                    If PaymentResult.Rows(LoopIndex).Item("TotalPayDiscount") > 0 Then
                        TmpRow.Item("Col4") = CDbl(PaymentResult.Rows(LoopIndex).Item("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    Else
                        TmpRow.Item("Col4") = "-"
                    End If
                    TmpRow.Item("Col5") = CDbl(PaymentResult.Rows(LoopIndex).Item("TotalPay") - PaymentResult.Rows(LoopIndex).Item("TotalPayDiscount")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col6") = CDbl((PaymentResult.Rows(LoopIndex).Item("TotalPay") - PaymentResult.Rows(LoopIndex).Item("TotalPayDiscount")) / TotalPayDenominator).ToString(FormatObject.PercentFormat, myCultureInfo)
                End If
            End If
            SubPayDiscountTable.Rows.Add(TmpRow)
        Next

        '-------------------------------

        'Total
        LoopIndex = 1
        ' Total Payment row. LoopIndex is set to 1 just above and formatted with PercentFormat as
        ' the full share. In the VAT layout the VAT cell shows grandTotalVAT as passed in, not a
        ' sum of the rows.
        TmpRow = SubPayDiscountTable.NewRow
        TmpRow.Item("Property") = "Summary2"
        TmpRow.Item("ColSpan") = 0
        TmpRow.Item("Col1") = "Total Payment"
        If VATDisplay Then
            TmpRow.Item("Col2") = grandTotalVAT.ToString(FormatObject.CurrencyFormat, myCultureInfo)
            TmpRow.Item("Col3") = TotalPay.ToString(FormatObject.CurrencyFormat, myCultureInfo)
            TmpRow.Item("Col4") = LoopIndex.ToString(FormatObject.PercentFormat, myCultureInfo)
        Else
            TmpRow.Item("Col2") = TotalPay.ToString(FormatObject.CurrencyFormat, myCultureInfo)
            TmpRow.Item("Col3") = LoopIndex.ToString(FormatObject.PercentFormat, myCultureInfo)
            If Is2Dec Then
                TmpRow.Item("Col4") = PayTmpDiscount.ToString(FormatObject.CurrencyFormat, myCultureInfo)
                TmpRow.Item("Col5") = (TotalPay - PayTmpDiscount).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                TmpRow.Item("Col6") = LoopIndex.ToString(FormatObject.PercentFormat, myCultureInfo)
            End If
        End If
        SubPayDiscountTable.Rows.Add(TmpRow)

        '------Show Difference between Net sale and amount on daily sale report-----
        Dim HighPrecisionTotalPay As Double
        Dim HighPrecisionGrandTotalAfterVAT As Double
        Dim AmountDiff As Double

        ' Compares payments and net sales in whole cents, so floating-point noise below a cent
        ' does not produce a difference row; for example, 100.004 and 99.996 both round to 10000.
        ' Math.Round on a Double rounds halves to even.
        HighPrecisionTotalPay = Round(TotalPay * 100)
        HighPrecisionGrandTotalAfterVAT = Round(grandTotalAfterVAT * 100)

        AmountDiff = 0
        AmountDiff = HighPrecisionTotalPay - HighPrecisionGrandTotalAfterVAT
        '--------------------------------------------------------------- 

        Dim ObjPref As New BackOfficeClass.Configuration.CPreferences
        Dim SummaryPrepaidInSaleReport As DataTable

        ' The SummaryPrepaidInSaleReport setting of property set 1 gates both the difference row
        ' and the total without prepaid payments. Rows(0) assumes that property row exists.
        SummaryPrepaidInSaleReport = ObjPref.PropertyInfo(1, objCnn)

        If SummaryPrepaidInSaleReport.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then

            ' The difference row shows the unrounded TotalPay minus grandTotalAfterVAT, in Col2
            ' or, in the VAT layout, in Col3.
            If AmountDiff <> 0 Then
                TmpRow = SubPayDiscountTable.NewRow
                TmpRow.Item("Property") = "Detail"
                TmpRow.Item("ColSpan") = 0
                TmpRow.Item("Col1") = "Amount Diff"

                If VATDisplay Then
                    TmpRow.Item("Col2") = "-"
                    TmpRow.Item("Col3") = (TotalPay - grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col4") = "-"
                Else
                    TmpRow.Item("Col2") = (TotalPay - grandTotalAfterVAT).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = "-"
                End If
                SubPayDiscountTable.Rows.Add(TmpRow)
            End If
            ' Shown when the sale-only total differs from TotalPay, which happens when some
            ' payment rows have IsSale other than 1.
            If TotalPay <> TotalMinus Then
                TmpRow = SubPayDiscountTable.NewRow
                TmpRow.Item("Property") = "Summary2"
                TmpRow.Item("ColSpan") = 0
                TmpRow.Item("Col1") = "Total Payment (Not count prepaid payment)"

                If VATDisplay Then
                    TmpRow.Item("Col2") = (grandTotalVAT - ExtraData).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = TotalMinus.ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col4") = "-"
                Else
                    TmpRow.Item("Col2") = TotalMinus.ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = "-"
                End If
                SubPayDiscountTable.Rows.Add(TmpRow)
            End If

        End If

        '----------------------------------------------------------------------------------

        CurrentPaymentTypeName = "smallText"

        'Summary 
        TotalPayAfterDiscount = 0 'Summary Credit Money After Discount
        ' Credit money section. The first loop sums TotalPay so the second can give each row its
        ' share. Rows whose TotalPay is null are skipped by both loops, so the shares add up over
        ' the rows shown.
        CreditMoneyVAT = 0 'Summary Credit Money VAT
        If PayByCreditMoney.Rows.Count > 0 Then

            For LoopIndex = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(LoopIndex).Item("TotalPay")) Then
                    TotalPayAfterDiscount = TotalPayAfterDiscount + PayByCreditMoney.Rows(LoopIndex).Item("TotalPay")
                End If
            Next
            For LoopIndex = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(LoopIndex).Item("TotalPay")) Then
                    ' Only TotalPay is checked for null; TotalVAT is added as it is.
                    CreditMoneyVAT = CreditMoneyVAT + PayByCreditMoney.Rows(LoopIndex).Item("TotalVAT")
                    TmpRow = SubPayDiscountTable.NewRow
                    If Not IsDBNull(PayByCreditMoney.Rows(LoopIndex).Item("PayTypeName")) Then
                        ' A null PayTypeName is labelled "Back Office".
                        PaidByName = PayByCreditMoney.Rows(LoopIndex).Item("PayTypeName")
                    Else
                        PaidByName = "Back Office"
                    End If
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0

                    ' Link to the credit money report for this pay type; unlike the payment links,
                    ' it carries no ShopID.
                    TmpRow.Item("Col1") = "<a class=""" & CurrentPaymentTypeName & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & PayByCreditMoney.Rows(LoopIndex).Item("PayTypeID").ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Credit Money: Paid By " & PaidByName & "</a>"
                    If VATDisplay Then
                        TmpRow.Item("Col2") = CDbl(PayByCreditMoney.Rows(LoopIndex).Item("TotalVAT")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                        TmpRow.Item("Col3") = CDbl(PayByCreditMoney.Rows(LoopIndex).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                        TmpRow.Item("Col4") = CDbl(PayByCreditMoney.Rows(LoopIndex).Item("TotalPay") / TotalPayAfterDiscount).ToString(FormatObject.PercentFormat, myCultureInfo)
                    Else
                        TmpRow.Item("Col2") = CDbl(PayByCreditMoney.Rows(LoopIndex).Item("TotalPay")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                        TmpRow.Item("Col3") = CDbl(PayByCreditMoney.Rows(LoopIndex).Item("TotalPay") / TotalPayAfterDiscount).ToString(FormatObject.PercentFormat, myCultureInfo)
                    End If
                    SubPayDiscountTable.Rows.Add(TmpRow)
                End If
            Next

            ' Summary rows appear only for a positive credit money total; a zero or negative total
            ' leaves just the detail rows. The Summary3 row adds credit money to TotalPay. In the
            ' VAT layout it also adds the credit money VAT to grandTotalVAT less ExtraData.
            If TotalPayAfterDiscount > 0 Then
                TmpRow = SubPayDiscountTable.NewRow
                TmpRow.Item("Property") = "Summary2"
                TmpRow.Item("ColSpan") = 0
                TmpRow.Item("Col1") = "<a class=""" & CurrentPaymentTypeName & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Summary Credit Money</a>"
                If VATDisplay Then
                    TmpRow.Item("Col2") = (CreditMoneyVAT).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = TotalPayAfterDiscount.ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col4") = "-"
                Else
                    TmpRow.Item("Col2") = (TotalPayAfterDiscount).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = "-"
                End If
                SubPayDiscountTable.Rows.Add(TmpRow)

                TmpRow = SubPayDiscountTable.NewRow
                TmpRow.Item("Property") = "Summary3"
                TmpRow.Item("ColSpan") = 0
                TmpRow.Item("Col1") = "Total Payment (include credit money)"
                If VATDisplay Then
                    TmpRow.Item("Col2") = (grandTotalVAT + CreditMoneyVAT - ExtraData).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (TotalPay + TotalPayAfterDiscount).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col4") = "-"
                Else
                    TmpRow.Item("Col2") = (TotalPay + TotalPayAfterDiscount).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = "-"
                End If
                SubPayDiscountTable.Rows.Add(TmpRow)
            End If
        End If

        SubPayDiscountTable.TableName = "PaymentSummary"
        ResultDataSet.Tables.Add(SubPayDiscountTable)

        'discount result table
        FinalSaleAmount = grandTotalAfterVAT + Max(TotalPayAfterDiscount, 0)
        ' FinalSaleAmount, set just above, is net sales plus credit money, with Max keeping a
        ' negative credit total from lowering it: 1000 plus 200 gives 1200, and 1000 plus -50
        ' gives 1000.
        TotalMinus = grandTotalAfterVAT


        ' DiscountTable holds only the header row (Name, Discount, %), while SummaryDiscountTable
        ' receives the discount lines. Both use three text cells.
        DiscountTable = New DataTable
        DiscountTable.Columns.Add("Property", System.Type.GetType("System.String"))
        DiscountTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
        DiscountTable.Columns.Add("Col1", System.Type.GetType("System.String"))
        DiscountTable.Columns.Add("Col2", System.Type.GetType("System.String"))
        DiscountTable.Columns.Add("Col3", System.Type.GetType("System.String"))


        SummaryDiscountTable = New DataTable
        SummaryDiscountTable.Columns.Add("Property", System.Type.GetType("System.String"))
        SummaryDiscountTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
        SummaryDiscountTable.Columns.Add("Col1", System.Type.GetType("System.String"))
        SummaryDiscountTable.Columns.Add("Col2", System.Type.GetType("System.String"))
        SummaryDiscountTable.Columns.Add("Col3", System.Type.GetType("System.String"))

        TmpRow = DiscountTable.NewRow
        TmpRow.Item("Col1") = "Name"
        TmpRow.Item("Col2") = "Discount"
        TmpRow.Item("Col3") = "%"
        DiscountTable.Rows.Add(TmpRow)

        ' Discount lines are built only with ShowStatistics, and only when the overall discount in
        ' index 0 is non-zero. Each category then gets a row if its own total is non-zero. Indexes
        ' follow the caller's layout: 1 price, 2 member, 3 staff, 4 coupon, 5 voucher, 6 other.
        If ShowStatistics Then 'Discount Info 
            'total Discount
            If DiscountArray(0) <> 0 Then
                'price discount
                If DiscountArray(1) <> 0 Then
                    TmpRow = SummaryDiscountTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "Price Discount"
                    TmpRow.Item("Col2") = DiscountArray(1).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    ' Each share divides by grandTotalRetailPrice; for example, 25 of 500 gives
                    ' 0.05. Because this is Double division, a zero retail base gives NaN or
                    ' infinity.
                    TmpRow.Item("Col3") = (DiscountArray(1) / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, myCultureInfo)
                    SummaryDiscountTable.Rows.Add(TmpRow)
                End If
                'Member Discount
                If DiscountArray(2) <> 0 Then
                    TmpRow = SummaryDiscountTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "Member Discount"
                    TmpRow.Item("Col2") = DiscountArray(2).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (DiscountArray(2) / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, myCultureInfo)
                    SummaryDiscountTable.Rows.Add(TmpRow)
                End If
                'Staff Discount
                If DiscountArray(3) <> 0 Then
                    TmpRow = SummaryDiscountTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "Staff Discount"
                    TmpRow.Item("Col2") = DiscountArray(3).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (DiscountArray(3) / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, myCultureInfo)
                    SummaryDiscountTable.Rows.Add(TmpRow)
                End If
                'Coupon Discount
                If DiscountArray(4) <> 0 Then
                    TmpRow = SummaryDiscountTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    ' Coupon and voucher lines link to the coupon and voucher page with ViewOption
                    ' 4 and 5 respectively.
                    TmpRow.Item("Col1") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=4&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Coupon Discount</a>"
                    TmpRow.Item("Col2") = DiscountArray(4).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (DiscountArray(4) / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, myCultureInfo)
                    SummaryDiscountTable.Rows.Add(TmpRow)
                End If
                'Voucher Discount
                If DiscountArray(5) <> 0 Then
                    TmpRow = SummaryDiscountTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=5&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Voucher Discount</a>"
                    TmpRow.Item("Col2") = DiscountArray(5).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (DiscountArray(5) / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, myCultureInfo)
                    SummaryDiscountTable.Rows.Add(TmpRow)
                End If
                'Other Discount
                If DiscountArray(6) <> 0 Then
                    TmpRow = SummaryDiscountTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "Other Discount"
                    TmpRow.Item("Col2") = DiscountArray(6).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (DiscountArray(6) / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, myCultureInfo)
                    SummaryDiscountTable.Rows.Add(TmpRow)
                End If
                If DiscountArray(0) <> 0 Then
                    TmpRow = SummaryDiscountTable.NewRow
                    TmpRow.Item("Property") = "Summary2"
                    TmpRow.Item("ColSpan") = 0
                    ' The Total Discount row links to the promotion-by-product report, passing on
                    ' the caller's ViewOption.
                    TmpRow.Item("Col1") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_promotion_byproduct.aspx?ViewOption=" & ViewOption.ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Total Discount</a>"
                    TmpRow.Item("Col2") = DiscountArray(0).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (DiscountArray(0) / grandTotalRetailPrice).ToString(FormatObject.PercentFormat, myCultureInfo)
                    SummaryDiscountTable.Rows.Add(TmpRow)
                End If
            End If
            ' These two tables are added only with ShowStatistics, so callers must expect them to
            ' be missing otherwise.
            DiscountTable.TableName = "DiscountColData"
            ResultDataSet.Tables.Add(DiscountTable)
            SummaryDiscountTable.TableName = "DiscountSummary"
            ResultDataSet.Tables.Add(SummaryDiscountTable)


            'bill summary
            Dim BillDiscountTable As DataTable
            Dim BillSummaryTable As DataTable
            Dim SummaryBillDiscountTable As DataTable
            Dim StatSummaryTable As DataTable
            Dim TmpBillRow As DataRow

            'construct bill data
            SummaryBillDiscountTable = New DataTable
            ' StatColData is a header-only table (blank, #, Total, Avg.) for the StatSummary rows.
            SummaryBillDiscountTable.Columns.Add("Property", System.Type.GetType("System.String"))
            SummaryBillDiscountTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            SummaryBillDiscountTable.Columns.Add("Col1", System.Type.GetType("System.String"))
            SummaryBillDiscountTable.Columns.Add("Col2", System.Type.GetType("System.String"))
            SummaryBillDiscountTable.Columns.Add("Col3", System.Type.GetType("System.String"))
            SummaryBillDiscountTable.Columns.Add("Col4", System.Type.GetType("System.String"))

            StatSummaryTable = New DataTable
            StatSummaryTable.Columns.Add("Property", System.Type.GetType("System.String"))
            StatSummaryTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            StatSummaryTable.Columns.Add("Col1", System.Type.GetType("System.String"))
            StatSummaryTable.Columns.Add("Col2", System.Type.GetType("System.String"))
            StatSummaryTable.Columns.Add("Col3", System.Type.GetType("System.String"))
            StatSummaryTable.Columns.Add("Col4", System.Type.GetType("System.String"))

            TmpBillRow = SummaryBillDiscountTable.NewRow
            TmpBillRow.Item("Col1") = ""
            TmpBillRow.Item("Col2") = "#"
            TmpBillRow.Item("Col3") = "Total"
            TmpBillRow.Item("Col4") = "Avg."
            SummaryBillDiscountTable.Rows.Add(TmpBillRow)

            'Query Bill
            Dim DateWhere As String = "1=1"
            ' Without both dates the filter becomes "1=1", so the WHERE clauses below stay valid;
            ' given dates must already be SQL literals. ShopWhereA qualifies ShopID with alias a
            ' for the queries that use that alias.
            If StartDate <> "" And EndDate <> "" Then DateWhere = "(SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
            Dim ShopWhere As String = ""
            Dim ShopWhereA As String = ""
            If ShopID > 0 Then
                ShopWhere = " AND ShopID IN (" & ShopID.ToString & ")"
                ShopWhereA = " AND a.ShopID IN (" & ShopID.ToString & ")"
            End If
            ' Counts status-2 receipts of DocType 4 or 8 with their customers. The queries that
            ' follow find the status-2 receipts that have no OrderDetail row at all (the left join
            ' leaves b null), which are later taken off the counts. They also count receipts of
            ' any other status as voided, and sum the item quantity of status-2 receipts while
            ' leaving out detail lines with OrderStatusID 3.
            BillStat = objDB.List("select count(*) AS TotalBill, SUM(NoCustomer) AS TotalCustomer from OrderTransaction where " & DateWhere & " AND TransactionStatusID=2 AND DocType IN (4,8) AND ReceiptID>0" & ShopWhere, objCnn)

            'cal minus
            MinusBillStat = objDB.List("select count(*) AS MinusBill, SUM(NoCustomer) AS MinusCustomer from OrderTransaction a left outer join orderdetail b on a.transactionid=b.transactionid and a.computerid=b.computerid where b.transactionid is null AND " & DateWhere & " AND TransactionStatusID=2 AND DocType IN (4,8) AND ReceiptID>0" & ShopWhere, objCnn)

            'count voided bill
            VoidBillStat = objDB.List("select count(*) AS VoidBill from OrderTransaction where " & DateWhere & " AND TransactionStatusID<>2 AND ReceiptID>0 AND DocType IN (4,8)" & ShopWhere, objCnn)

            'count qty per bill
            ItemQtyStat = objDB.List("select SUM(b.Amount) AS TotalQty from OrderTransaction a, OrderDetail b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND " & DateWhere & " AND TransactionStatusID=2 AND DocType IN (4,8) AND ReceiptID>0 AND b.OrderStatusID<>3" & ShopWhereA, objCnn)

            ' COUNT(*) always yields a number, so TotalBill is set even when the customer sum is
            ' null. TotalCustomer starts at 1, and the statistics rows are built only when both
            ' sums are present.
            TotalBill = BillStat.Rows(0).Item("TotalBill")
            TotalCustomer = 1

            'get data
            If Not IsDBNull(BillStat.Rows(0).Item("TotalBill")) And Not IsDBNull(BillStat.Rows(0).Item("TotalCustomer")) Then
                TotalBill = BillStat.Rows(0).Item("TotalBill")
                TotalCustomer = BillStat.Rows(0).Item("TotalCustomer")

                ' For example, 40 bills with 100 customers, of which 2 bills and 5 customers have
                ' no detail lines, leaves 38 bills and 95 customers.
                If Not IsDBNull(MinusBillStat.Rows(0).Item("MinusBill")) Then
                    TotalBill = TotalBill - MinusBillStat.Rows(0).Item("MinusBill")
                End If
                If Not IsDBNull(MinusBillStat.Rows(0).Item("MinusCustomer")) Then
                    TotalCustomer = TotalCustomer - MinusBillStat.Rows(0).Item("MinusCustomer")
                End If


                'avg cust
                If Not IsDBNull(BillStat.Rows(0).Item("TotalCustomer")) Then
                    ' Avg Per Customer divides grandTotalAfterVAT, the caller's net sales, by the
                    ' adjusted customer count; 9500 over 95 gives 100. Zero customers shows "-".
                    TmpBillRow = StatSummaryTable.NewRow
                    TmpBillRow.Item("Property") = "Detail"
                    TmpBillRow.Item("ColSpan") = 0
                    TmpBillRow.Item("Col1") = "Avg Per Customer"
                    TmpBillRow.Item("Col2") = TotalCustomer.ToString(FormatObject.QtyFormat, myCultureInfo)
                    TmpBillRow.Item("Col3") = grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    If TotalCustomer > 0 Then
                        TmpBillRow.Item("Col4") = (grandTotalAfterVAT / TotalCustomer).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    Else
                        TmpBillRow.Item("Col4") = "-"
                    End If
                    StatSummaryTable.Rows.Add(TmpBillRow)
                End If

                'avg per bill
                If Not IsDBNull(BillStat.Rows(0).Item("TotalBill")) Then
                    ' Avg Per Bill divides the same net sales by the adjusted bill count; 9500
                    ' over 38 gives 250.
                    TmpBillRow = StatSummaryTable.NewRow
                    TmpBillRow.Item("Property") = "Detail"
                    TmpBillRow.Item("ColSpan") = 0
                    TmpBillRow.Item("Col1") = "Avg Per Bill"
                    TmpBillRow.Item("Col2") = TotalBill.ToString(FormatObject.QtyFormat, myCultureInfo)
                    TmpBillRow.Item("Col3") = grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpBillRow.Item("Col4") = (grandTotalAfterVAT / TotalBill).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    StatSummaryTable.Rows.Add(TmpBillRow)
                End If

                'avg item per bill
                If Not IsDBNull(ItemQtyStat.Rows(0).Item("totalQty")) Then
                    TmpBillRow = StatSummaryTable.NewRow
                    TmpBillRow.Item("Property") = "Detail"
                    TmpBillRow.Item("ColSpan") = 0
                    TmpBillRow.Item("Col1") = "Avg Items Per Bill"
                    TmpBillRow.Item("Col2") = TotalBill.ToString(FormatObject.QtyFormat, myCultureInfo)
                    TmpBillRow.Item("Col3") = CDbl(ItemQtyStat.Rows(0).Item("totalQty")).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    TmpBillRow.Item("Col4") = CDbl(ItemQtyStat.Rows(0).Item("totalQty") / TotalBill).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    StatSummaryTable.Rows.Add(TmpBillRow)
                End If
            End If

            SummaryBillDiscountTable.TableName = "StatColData"
            ResultDataSet.Tables.Add(SummaryBillDiscountTable)
            StatSummaryTable.TableName = "StatSummary"
            ResultDataSet.Tables.Add(StatSummaryTable)

            ' BillColData holds the header row (blank, #, Amount), and BillSummary holds the used,
            ' voided and total bill lines.
            BillSummaryTable = New DataTable
            BillDiscountTable = New DataTable
            BillDiscountTable.Columns.Add("Property", System.Type.GetType("System.String"))
            BillDiscountTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            BillDiscountTable.Columns.Add("Col1", System.Type.GetType("System.String"))
            BillDiscountTable.Columns.Add("Col2", System.Type.GetType("System.String"))
            BillDiscountTable.Columns.Add("Col3", System.Type.GetType("System.String"))

            BillSummaryTable.Columns.Add("Property", System.Type.GetType("System.String"))
            BillSummaryTable.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            BillSummaryTable.Columns.Add("Col1", System.Type.GetType("System.String"))
            BillSummaryTable.Columns.Add("Col2", System.Type.GetType("System.String"))
            BillSummaryTable.Columns.Add("Col3", System.Type.GetType("System.String"))

            TmpRow = BillDiscountTable.NewRow
            TmpRow.Item("Col1") = ""
            TmpRow.Item("Col2") = "#"
            TmpRow.Item("Col3") = "Amount"
            BillDiscountTable.Rows.Add(TmpRow)
            'total bills
            If BillStat.Rows(0).Item("TotalBill") > 0 Or VoidBillStat.Rows(0).Item("VoidBill") > 0 Then


                'used bill
                If Not IsDBNull(BillStat.Rows(0).Item("TotalBill")) Then
                    ' Bill lines appear when there is any status-2 or voided receipt. Used bills
                    ' show the adjusted TotalBill with the net sales amount.
                    TmpRow = BillSummaryTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "Used Bills"
                    TmpRow.Item("Col2") = TotalBill.ToString(FormatObject.QtyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = grandTotalAfterVAT.ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    BillSummaryTable.Rows.Add(TmpRow)
                End If
                If Not IsDBNull(VoidBillStat.Rows(0).Item("VoidBill")) Then
                    TmpRow = BillSummaryTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "Voided Bills"
                    TmpRow.Item("Col2") = CDbl(VoidBillStat.Rows(0).Item("VoidBill")).ToString(FormatObject.QtyFormat, myCultureInfo)
                    ' When the caller passes no void amount but voided receipts exist, the amount
                    ' is rebuilt from the database. Each voided receipt contributes its excluded
                    ' VAT, service charge and service charge VAT, plus the SalePrice summed over
                    ' its orderdiscountdetail rows. Because of the inner join, only voided
                    ' receipts with such rows contribute.
                    If grandTotalVoid = 0 And VoidBillStat.Rows(0).Item("VoidBill") > 0 Then
                        Dim sqlQuery As String = ""
                        Dim voidRecord As DataTable

                        sqlQuery = "select a.transactionid,a.computerid,(a.TransactionExcludeVAT+ServiceCharge+ServiceChargeVAT+Sum(SalePrice)) AS TransactionPrice from ordertransaction a, orderdiscountdetail b where a.transactionid=b.transactionid and a.computerid=b.computerid and a.receiptid>0 and a.transactionstatusid<>2 AND " & DateWhere & ShopWhereA & " group by a.transactionid,a.computerid,a.TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT"
                        voidRecord = objDB.List(sqlQuery, objCnn)
                        For LoopIndex = 0 To voidRecord.Rows.Count - 1
                            grandTotalVoid = grandTotalVoid + voidRecord.Rows(LoopIndex).Item("TransactionPrice")
                        Next
                    End If

                    ' The void amount cell shows grandTotalVoid, whether it was passed in or
                    ' rebuilt above.
                    TmpRow.Item("Col3") = (grandTotalVoid).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    BillSummaryTable.Rows.Add(TmpRow)
                End If

                ' Total Bills adds voided to used counts and the void amount to net sales; for
                ' example, 38 used and 2 voided make 40.
                If Not IsDBNull(BillStat.Rows(0).Item("TotalBill")) And Not IsDBNull(VoidBillStat.Rows(0).Item("VoidBill")) Then
                    TmpRow = BillSummaryTable.NewRow
                    TmpRow.Item("Property") = "Detail"
                    TmpRow.Item("ColSpan") = 0
                    TmpRow.Item("Col1") = "Total Bills"
                    TmpRow.Item("Col2") = CDbl(TotalBill + VoidBillStat.Rows(0).Item("VoidBill")).ToString(FormatObject.QtyFormat, myCultureInfo)
                    TmpRow.Item("Col3") = (grandTotalAfterVAT + grandTotalVoid).ToString(FormatObject.CurrencyFormat, myCultureInfo)
                    BillSummaryTable.Rows.Add(TmpRow)
                End If

            End If
            ' Added last, so the bill tables follow the statistics tables in the DataSet.
            BillDiscountTable.TableName = "BillColData"
            ResultDataSet.Tables.Add(BillDiscountTable)
            BillSummaryTable.TableName = "BillSummary"
            ResultDataSet.Tables.Add(BillSummaryTable)

        End If

        ' The DataSet holds two tables without ShowStatistics and eight with it.
        Return ResultDataSet
    End Function

End Class
