Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Globalization

Imports POSMySQL.POSModule
Imports BackOfficeClass
Imports pRoMiSeUtil
Imports pRoMiSeLanguage
Imports pRoMiSeProgramProperty
Imports PreGenDataSQL
Imports POSBackOfficeReport
Imports Newtonsoft.Json
Imports POSDBSQLFront

Imports CostingClass

Partial Public Class ReportV6

#Region "  Gen sub total sale data by group to String "


    ''' <summary>
    ''' Builds one HTML table row holding the subtotals of the sale-by-group report and returns it
    ''' as a string. The cells are appended left to right in a fixed order: label, bills, customers,
    ''' group columns, amounts, service charge, income types, sale, VAT, averages, payment types,
    ''' payment total, difference and prepaid net. The caller's header row must list its columns in
    ''' the same order and under the same conditions, or the cells will sit under the wrong
    ''' headings.
    ''' </summary>
    Function GenSubSaleReportByGroup(ByVal HavePrepaidDiscount As Boolean, _
                                     ByVal DisplayVATType As String, _
                                     ByVal ColumnData As DataTable, _
                                     ByVal PayTypeList As DataTable, _
                                     ByVal SumSubSaleGroup(,) As Double, _
                                     ByVal SumSubPayment() As Double, _
                                     ByVal SumSubPaymentDiscount() As Double, _
                                     ByVal CCTypeList As DataTable, _
                                     ByVal SumSubCCType() As Double, _
                                     ByVal SumSubIncome() As Double, _
                                     ByVal SubTotalBill As Double, _
                                     ByVal SubTotalCustomer As Double, _
                                     ByVal SubTotalServiceCharge As Double, _
                                     ByVal SubTotalServiceChargeVAT As Double, _
                                     ByVal SubTotalAmount As Double, _
                                     ByVal SubTotalDiscount As Double, _
                                     ByVal SubTotalSale As Double, _
                                     ByVal SubTotalVatable As Double, _
                                     ByVal SubTotalVAT As Double, _
                                     ByVal SubPayment As Double, _
                                     ByVal FormatData As DataTable, _
                                     ByVal LangData2 As DataTable, _
                                     ByVal LangText As String, _
                                     ByVal SMData As DataTable, _
                                     ByVal IncomeType As DataTable, _
                                     ByVal ReportOption As Integer, _
                                     ByVal objCnn As MySqlConnection) As String


        ' Every number is formatted with this culture, so decimal and grouping separators follow
        ' FormatObject.CultureString and not the culture of the server thread.
        Dim c As CultureInfo = New CultureInfo(FormatObject.CultureString)

        Dim i, j, k As Integer
        Dim SaleModeTotal As Double

        Dim PrepaidDisString As String

        ' This is the figure that payments are checked against further down. It includes VAT only
        ' when DisplayVATType is "E".
        Dim GrandSubTotalSale As Double


        ' Running total of the prepaid discounts across all payment types, used only by the
        ' optional last cell.
        Dim SubPrepaidDiscount As Double
        Dim OutputString As New StringBuilder
        SubPrepaidDiscount = 0

        OutputString = OutputString.Append("<tr bgColor=""#ebebeb"">")
        ' The label comes from row 34 of LangData2, in the column whose name is passed in
        ' LangText. The table must therefore have at least 35 rows and that column.
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" + LangData2.Rows(34).Item(LangText) + "</td>")

        ' Bill and customer counts use QtyFormat, while money columns further on use
        ' CurrencyFormat.
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubTotalBill.ToString(FormatObject.QtyFormat, c) & "</td>")

        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubTotalCustomer.ToString(FormatObject.QtyFormat, c) & "</td>")

        '=== display menu group column =====
        If ReportOption = 1 Then ' by sm total
            ' With option 1, only row 0 of SumSubSaleGroup is read, giving one cell per ColumnData
            ' row and no per-sale-mode totals.
            For j = 0 To ColumnData.Rows.Count - 1
                OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SumSubSaleGroup(0, j).ToString(FormatObject.CurrencyFormat, c) & "</td>")
            Next

        Else
            ' For any other option, row i of SumSubSaleGroup belongs to row i of SMData. The array
            ' must therefore have at least SMData.Rows.Count rows and ColumnData.Rows.Count
            ' columns.
            For i = 0 To SMData.Rows.Count - 1
                SaleModeTotal = 0
                For j = 0 To ColumnData.Rows.Count - 1

                    ' Option 2 shows every sale mode's group cells, while option 3 shows them only
                    ' for SaleModeID 1. Options above 3 show none. Whatever the option, the value
                    ' is still added to SaleModeTotal below.
                    If ReportOption = 2 Or (ReportOption = 3 And SMData.Rows(i).Item("SaleModeID") = 1) Then ' deli or order & deli
                        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SumSubSaleGroup(i, j).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                    End If
                    SaleModeTotal = SaleModeTotal + SumSubSaleGroup(i, j)

                Next
                ' The shaded per-sale-mode total is added only when there is more than one sale
                ' mode. For example, under option 3 with two modes, mode 1 shows its group cells
                ' plus a total, and mode 2 shows only its total.
                If SMData.Rows.Count > 1 Then _
                OutputString = OutputString.Append("<td bgColor=""#ffe4b5"" align=""right"" class=""smallText"">" & SaleModeTotal.ToString(FormatObject.CurrencyFormat, c) & "</td>")
            Next

        End If

        '=== end display menu group column =====''

        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & (SubTotalAmount + SubTotalDiscount).ToString(FormatObject.CurrencyFormat, c) & "</td>")
        ' The cell before this shows the gross amount as amount plus discount, so it must agree
        ' with this one. For example, an amount of 900 and a discount of 100 produce 1,000, then
        ' 100, then 900.
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubTotalDiscount.ToString(FormatObject.CurrencyFormat, c) & "</td>")
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubTotalAmount.ToString(FormatObject.CurrencyFormat, c) & "</td>")

        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubTotalServiceCharge.ToString(FormatObject.CurrencyFormat, c) & "</td>")

        ' There is one cell per IncomeType row, read by the same index from SumSubIncome. The
        ' array must be at least that long.
        For i = 0 To IncomeType.Rows.Count - 1
            OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SumSubIncome(i).ToString(FormatObject.CurrencyFormat, c) & "</td>")
        Next


        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubTotalSale.ToString(FormatObject.CurrencyFormat, c) & "</td>")

        ' Under "E" the vatable amount is shown as passed in. Under any other type, VAT is taken
        ' out of it: a vatable of 107 with VAT of 7 shows 100.
        If DisplayVATType = "E" Then
            OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & (SubTotalVatable).ToString(FormatObject.CurrencyFormat, c) & "</td>")
        Else
            OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & (SubTotalVatable - SubTotalVAT).ToString(FormatObject.CurrencyFormat, c) & "</td>")
        End If
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubTotalVAT.ToString(FormatObject.CurrencyFormat, c) & "</td>")

        ' Only under "E" is an extra column added for sale plus VAT, so the number of cells in the
        ' row depends on DisplayVATType. For example, a sale of 1,000 with VAT of 70 gives a grand
        ' total of 1,070. Otherwise the grand total is the sale alone.
        If DisplayVATType = "E" Then

            OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & (SubTotalSale + SubTotalVAT).ToString(FormatObject.CurrencyFormat, c) & "</td>")
            GrandSubTotalSale = SubTotalSale + SubTotalVAT
        Else
            GrandSubTotalSale = SubTotalSale

        End If

        ' --display avg cover price
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & If(SubTotalCustomer <> 0, (SubTotalSale / SubTotalCustomer).ToString(FormatObject.NumericFormat, c), "-") & "</td>")

        ' This average per bill uses the sale without VAT, as the per-customer cell before it
        ' does. A zero count shows "-" so there is no division by zero. For example, 1,000 over 4
        ' bills gives 250.
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & If(SubTotalBill <> 0, (SubTotalSale / SubTotalBill).ToString(FormatObject.NumericFormat, c), "-") & "</td>")

        'PayTypeData
        For j = 0 To PayTypeList.Rows.Count - 1
            ' A positive prepaid discount is added after a slash in the same cell, as in
            ' "500.00/25.00". A zero or negative discount adds nothing.
            If SumSubPaymentDiscount(j) > 0 Then
                PrepaidDisString = "/" & SumSubPaymentDiscount(j).ToString(FormatObject.CurrencyFormat, c)
            Else
                PrepaidDisString = ""
            End If

            ' This sum is taken for every payment type, including those whose payment is zero and
            ' which therefore display "-".
            SubPrepaidDiscount = SubPrepaidDiscount + SumSubPaymentDiscount(j)
            If (SumSubPayment(j) = 0) Then
                OutputString = OutputString.Append("<td align=""right"" class=""smallText"">-</td>")
            Else
                OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SumSubPayment(j).ToString(FormatObject.CurrencyFormat, c) & PrepaidDisString & "</td>")
            End If
            ' Right after the payment type with PayTypeID 2, one cell per CCTypeList row is
            ' inserted, read by index from SumSubCCType. These credit-card columns therefore sit
            ' between that payment type and the next one.
            If PayTypeList.Rows(j).Item("PayTypeID") = 2 Then
                For k = 0 To CCTypeList.Rows.Count - 1
                    If SumSubCCType(k) = 0 Then
                        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">-</td>")
                    Else
                        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SumSubCCType(k).ToString(FormatObject.CurrencyFormat, c) & "</td>")
                    End If
                Next k
            End If


        Next j


        ' The total of all payments, followed by its difference from the grand total computed
        ' above.
        OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & SubPayment.ToString(FormatObject.CurrencyFormat, c) & "</td>")
        ' Both sides are rounded to 2 decimals before comparing, so tiny floating-point remainders
        ' show "-". For example, a payment of 1,100 against 1,070 shows 30.00, while 1,070.004
        ' against 1,070.001 shows "-".
        If (Math.Round(GrandSubTotalSale, 2)) - (Math.Round(SubPayment, 2)) <> 0 Then
            OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & (SubPayment - GrandSubTotalSale).ToString(FormatObject.CurrencyFormat, c) & "</td>")
        Else
            OutputString = OutputString.Append("<td align=""right"" class=""smallText"">-</td>")
        End If
        ' This column is present only when HavePrepaidDiscount is set, and shows payments less all
        ' prepaid discounts. For example, 1,100 less 25 gives 1,075.
        If HavePrepaidDiscount Then
            OutputString = OutputString.Append("<td align=""right"" class=""smallText"">" & (SubPayment - SubPrepaidDiscount).ToString(FormatObject.CurrencyFormat, c) & "</td>")
        End If
        OutputString = OutputString.Append("</tr>")

        Return OutputString.ToString

    End Function
#End Region


#Region "Sale"

    'For POS Report End V6

    Function GetSalePayTypeFromSummaryPaymentReport(ByVal ShopID As String, _
                                             ByVal StartDate As String, ByVal EndDate As String, _
                                             ByVal receiptSaleNonSaleType As Integer, ByVal objCnn As MySqlConnection) As DataTable

        ' Reads the program setting for ProgramTypeID 2, PropertyID 16, KeyID 1. Pay types are
        ' grouped by their original IDs only when its PropertyValue equals 1. A missing row leaves
        ' the flag False.
        Dim useOriginalPayType As Boolean
        Dim checkSql As String = "select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1"

        Dim useOriginalPayTypeTb As DataTable = objDB.List(checkSql, objCnn)
        useOriginalPayType = False
        If useOriginalPayTypeTb.Rows.Count > 0 Then
            If useOriginalPayTypeTb.Rows(0)("PropertyValue") = 1 Then
                useOriginalPayType = True
            End If
        End If

        ' This hands off to the overload that takes the flag explicitly, so callers that already
        ' know the setting can skip this lookup.
        Return GetSalePayTypeFromSummaryPaymentReport(ShopID, StartDate, EndDate, receiptSaleNonSaleType, useOriginalPayType, objCnn)

    End Function

    Function GetSalePayTypeFromSummaryPaymentReport(ByVal ShopID As String, _
                                         ByVal StartDate As String, ByVal EndDate As String, _
                                         ByVal receiptSaleNonSaleType As Integer, _
                                         ByVal useOriginalPayType As Boolean, _
                                         ByVal objCnn As MySqlConnection) As DataTable

        ' An empty sale-mode filter makes the next overload read Summary_PaymentReport without
        ' restricting sale modes.
        Return GetSalePayTypeFromSummaryPaymentReport(ShopID, StartDate, EndDate, receiptSaleNonSaleType, useOriginalPayType, "", objCnn)

    End Function

    ''' <summary>
    ''' Returns one row per payment type found in the pre-summarised payment tables for the given
    ''' shops, dates and receipt kind. Each row carries a count and the pay type's flags.
    ''' </summary>
    Function GetSalePayTypeFromSummaryPaymentReport(ByVal ShopID As String, _
                                                    ByVal StartDate As String, ByVal EndDate As String, _
                                                    ByVal receiptSaleNonSaleType As Integer, _
                                                    ByVal useOriginalPayType As Boolean, _
                                                    ByVal filterOnlySaleModeID As String, _
                                                    ByVal objCnn As MySqlConnection) As DataTable

        Dim TimeStr As String = ""
        Dim billTypeTb As DataTable
        Dim i As Integer
        Dim billTypeStr As String
        Dim tableName As String
        Dim filterString As String
        ' Collects the SaleDocumentTypeID values into a comma list that starts with "0", so it is
        ' never empty. For example, IDs 1 and 3 give "0,1,3".
        billTypeTb = getReport.PayTypeOnlyStockData(0, 0, 1, objCnn)
        billTypeStr = ""
        For i = 0 To billTypeTb.Rows.Count - 1
            billTypeStr &= "," & billTypeTb.Rows(i)("SaleDocumentTypeID").ToString
        Next
        billTypeStr = "0" & billTypeStr


        ' A ShopID of "0" means no shop restriction. Any other non-empty value is placed inside
        ' IN(...), so a comma list of IDs works. The dates are pasted into the SQL as they are, so
        ' they must already be valid SQL values. The range includes the start and excludes the
        ' end.
        If ShopID = "0" And Not StartDate = "" And Not EndDate = "" Then
            TimeStr = " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ")"
        ElseIf Not ShopID = "" And Not StartDate = "" And Not EndDate = "" Then
            TimeStr = " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ") AND ShopID IN (" + ShopID + ")"
        Else

            ' A missing shop or date makes the condition always false, so the query returns an
            ' empty table instead of every row.
            TimeStr = " AND 0=1"
        End If

        ' Type 2 keeps only other receipts, type 3 keeps both kinds, and any other value,
        ' including 1, keeps only ordinary sales.
        Select Case receiptSaleNonSaleType
            Case 2
                TimeStr &= " AND IsOtherReceipt = 1 "
            Case 3
                TimeStr &= " "
            Case Else
                TimeStr &= " AND IsOtherReceipt = 0 "
        End Select

        ' A sale-mode list switches the source to the table split by sale mode and adds SaleMode
        ' IN(...). The preparation call runs before the query reads that table.
        If filterOnlySaleModeID = "" Then
            tableName = "Summary_PaymentReport"
            filterString = ""
        Else
            tableName = "Summary_PaymentReportBySaleMode"
            filterString = " AND SaleMode IN (" & filterOnlySaleModeID & ") "
            PreGenDataSQL.PreGenSQL.PrepareSummaryDataForCreateSaleReport(objDB, objCnn, 0, "11", ShopID, StartDate, EndDate)
        End If

        Dim sql As String
        ' With original pay types, rows are grouped by OriginalPayTypeID, and ConvertToPayTypeID
        ' takes the smallest PayTypeID that the original was converted to. Otherwise
        ' ConvertToPayTypeID simply repeats PayTypeID. The "0=0" lets every filter be appended
        ' starting with AND.
        If useOriginalPayType Then
            sql = "Select Count(*), OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName, " & _
                  " TotalPayDiscount As PrepaidDiscountPercent,IsVAT,IsSale,IsOtherReceipt, Min(PayTypeID) as ConvertToPayTypeID " & _
                  "from " & tableName & " Where 0=0 " & TimeStr & filterString & _
                  " group by OriginalPayTypeID,OriginalPayTypeName,IsVAT,IsSale,IsOtherReceipt Order By PayTypeID"
        Else
            sql = "Select Count(*),PayTypeID,PayTypeName,TotalPayDiscount As PrepaidDiscountPercent,IsVAT,IsSale,IsOtherReceipt,  " & _
                  "PayTypeID as ConvertToPayTypeID " & _
                  "from " & tableName & " Where 0=0 " & TimeStr & filterString & _
                  " group by PayTypeID,PayTypeName,IsVAT,IsSale,IsOtherReceipt Order by PayTypeID"
        End If

        Dim returnTB As DataTable
        returnTB = objDB.List(sql, objCnn)
        Return returnTB

    End Function


    ''' <summary>
    ''' The defaults are ReportOption 0, which applies no sale-mode filter, and receipt type 1,
    ''' which falls to the ordinary-sales case.
    ''' </summary>
    Function GetSalePayType(ByVal ShopID As String, _
                            ByVal StartDate As String, ByVal EndDate As String, _
                            ByVal objCnn As MySqlConnection) As DataTable

        Return GetSalePayType(ShopID, StartDate, EndDate, 0, 1, objCnn)

    End Function


    ''' <summary>
    ''' Lists the payment types used in the period. It reads Summary_PaymentReport when that exists
    ''' as a real table, and otherwise joins OrderTransaction, PayDetail and PayType directly. Both
    ''' branches return the PayType row's name, flags and EDCType plus ConvertToPayTypeID.
    ''' </summary>
    Function GetSalePayType(ByVal ShopID As String, _
                            ByVal StartDate As String, ByVal EndDate As String, _
                            ByVal ReportOption As Integer, _
                            ByVal receiptSaleNonSaleType As Integer, _
                            ByVal objCnn As MySqlConnection) As DataTable
        '--check If Default is On

        Dim TimeStr As String = ""
        Dim FilterPayType As String = ""
        Dim billTypeTb As DataTable

        Dim useOriginalPayType As Boolean = False
        ' This is the same setting lookup as the first GetSalePayTypeFromSummaryPaymentReport
        ' overload: PropertyValue 1 turns on grouping by original pay type.
        Dim useOriginalPayTypeTb As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        If useOriginalPayTypeTb.Rows.Count > 0 Then
            If useOriginalPayTypeTb.Rows(0)("PropertyValue") = 1 Then
                useOriginalPayType = True
            End If
        End If

        Dim sql As String

        ''================ Check Summary_PaymentReport Exist? ===========================
        Dim checkTablesql As String = "SHOW TABLE STATUS WHERE NAME='summary_paymentreport' AND COMMENT <> 'VIEW'"
        Dim checkTableTB As DataTable
        checkTableTB = DBUtil.List(checkTablesql, objCnn)


        ''================ Select by Summary if  Summary_PaymentReport exist ===========
        If (checkTableTB.Rows.Count > 0) Then

            TimeStr = ""
            If ShopID = "0" And Not StartDate = "" And Not EndDate = "" Then
                TimeStr = TimeStr + " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ")"
            ElseIf Not ShopID = "" And Not StartDate = "" And Not EndDate = "" Then
                TimeStr = TimeStr + " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ") AND ShopID IN (" + ShopID + ")"
            Else
                TimeStr = TimeStr + " AND 0=1"
            End If
            ' In the summary branch the receipt kind is filtered on a.DocType: type 2 excludes
            ' DocType 8, type 3 keeps everything, and any other value keeps only DocType 8.
            Select Case receiptSaleNonSaleType
                Case 2
                    TimeStr = TimeStr + " AND a.DocType <> 8 "
                Case 3
                    TimeStr = TimeStr + " "
                Case Else
                    TimeStr = TimeStr + " AND a.DocType = 8 "
            End Select
            '--retrieve paytype data from PAYTYPE table    


            Dim joinCommand As String
            Dim ConvertToPayTypeID As String

            ' This chooses which summary column is joined to PayType.TypeID. With original pay
            ' types, several converted IDs collapse into one row whose ConvertToPayTypeID is the
            ' smallest of them.
            If useOriginalPayType Then
                joinCommand = " a.OriginalPayTypeID = c.TypeID "
                ConvertToPayTypeID = ", Min(a.PayTypeID) as ConvertToPayTypeID "
            Else
                joinCommand = " a.PayTypeID = c.TypeID "
                ConvertToPayTypeID = ", c.TypeID as ConvertToPayTypeID "
            End If

            ' ReportOption is not applied in this branch, so no sale-mode filter is used when the
            ' summary table exists.
            sql = "select count(*),c.TypeID As PayTypeID,c.PayType AS PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale, " & _
                    " c.IsOtherReceipt, c.EDCType " & ConvertToPayTypeID & "from Summary_PaymentReport a, PayType c " & _
                  "Where " & joinCommand & TimeStr & " Group by c.TypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt, " & _
                  "c.PrepaidDiscountPercent, c.EDCType Order by c.TypeID"

            Return DBUtil.List(sql, objCnn)

        Else
            '================  Select by OrderTransaction if Summary_PaymentReport Not Exist=====
            '----- set string according to condition
            If ShopID = "0" And Not StartDate = "" And Not EndDate = "" Then
                TimeStr = " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ")"
            ElseIf Not ShopID = "" And Not StartDate = "" And Not EndDate = "" Then
                TimeStr = " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ") AND ShopID IN (" + ShopID + ")"
            Else
                TimeStr = " AND 0=1"
            End If

            ' In the fallback branch the receipt kind is filtered on TransactionStatusID: 11 for
            ' type 2, both 2 and 11 for type 3, and 2 otherwise.
            Select Case receiptSaleNonSaleType
                Case 2
                    TimeStr = TimeStr + " AND a.TransactionStatusID = 11 "
                Case 3
                    TimeStr = TimeStr + " AND a.TransactionStatusID IN (2,11) "
                Case Else
                    TimeStr = TimeStr + " AND a.TransactionStatusID = 2 "

            End Select


            Dim saleFilter As Integer = 0
            ' Options above 3 are turned into a sale mode by subtracting 3, so option 4 filters
            ' SaleMode=1 and option 5 filters SaleMode=2.
            If ReportOption > 3 Then
                saleFilter = ReportOption - 3
                TimeStr += " AND a.SaleMode=" & saleFilter.ToString
            End If

            billTypeTb = getReport.PayTypeOnlyStockData(0, 0, 1, objCnn)
            Dim i As Integer
            Dim billTypeStr As String = ""
            For i = 0 To billTypeTb.Rows.Count - 1
                billTypeStr &= "," & billTypeTb.Rows(i)("SaleDocumentTypeID").ToString
            Next
            billTypeStr = "0" & billTypeStr

            '----------------------------------------------------------------------
            If Not useOriginalPayType Then
                ' Only transactions with ReceiptID above 0 count, and every matching PayDetail row
                ' adds to count(*).
                sql = "select count(*),c.TypeID as PayTypeID,c.PayType AS PayTypeName,c.PrepaidDiscountPercent,c.IsVAT, " & _
                  " c.IsSale,c.IsOtherReceipt, c.TypeID as ConvertToPayTypeID, c.EDCType from OrderTransaction a, PayDetail b, PayType c " & _
                  "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND ReceiptID>0 " & TimeStr & _
                  " group by c.TypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt, c.EDCType order by PayTypeID"
            Else
                ' With original pay types, the PayType row is matched on SmartcardType when that
                ' is positive and on PayTypeID otherwise. ConvertToPayTypeID is the smallest
                ' PayTypeID seen for that group.
                sql = "select count(*),c.TypeID As PayTypeID,c.PayType AS PayTypeName,c.PrepaidDiscountPercent,c.IsVAT, " & _
                  " c.IsSale,c.IsOtherReceipt, Min(b.PayTypeID) as ConvertToPayTypeID, c.EDCType" & _
                  " from OrderTransaction a, PayDetail b, PayType c " & _
                  "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID)=c.TypeID AND ReceiptID>0 " & TimeStr & _
                  " group by c.TypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt, c.EDCType order by PayTypeID"
            End If

            Dim returnTB As DataTable

            returnTB = objDB.List(sql, objCnn)
            Return returnTB

        End If

    End Function

    ''' <summary>
    ''' Lists the credit card types used in payments with PayTypeID 2 on transactions with status 2
    ''' and a ReceiptID above 0, within the shop and date rules used above.
    ''' </summary>
    Function GetSaleCCType(ByVal ShopID As String, _
                           ByVal StartDate As String, ByVal EndDate As String, _
                           ByVal ReportOption As Integer, _
                           ByVal objCnn As MySqlConnection) As DataTable

        Dim TimeStr As String = ""
        Dim returnTB As DataTable
        If ShopID = "0" And Not StartDate = "" And Not EndDate = "" Then
            TimeStr = " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ")"
        ElseIf Not ShopID = "" And Not StartDate = "" And Not EndDate = "" Then
            TimeStr = " AND (SaleDate >= " + StartDate + " and SaleDate < " + EndDate + ") AND ShopID IN (" + ShopID + ")"
        Else

            TimeStr = " AND 0=1"
        End If
        Dim saleFilter As Integer = 0
        ' This follows the same mapping as GetSalePayType: options above 3 become a SaleMode
        ' filter of option minus 3.
        If ReportOption > 3 Then
            saleFilter = ReportOption - 3
            TimeStr += " AND a.SaleMode=" & saleFilter.ToString
        End If


        ' A payment whose card type has no match in CreditCardType is reported as CCTypeID 0 with
        ' the name 'N/A'. The rows are ordered by CCTypeID.
        Dim sql As String = "select count(*),IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID," & _
                        "IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType " & _
                        "from OrderTransaction a left outer join PayDetail b " & _
                        "ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                        "left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID " & _
                        "where b.PayTypeID=2 AND TransactionStatusID=2 AND ReceiptID>0 " & TimeStr & _
                        " group by c.CCTypeID,c.CreditCardType order by c.CCTypeID"

        returnTB = objDB.List(sql, objCnn)

        Return returnTB

    End Function

    '-- Get Bill Detail Report
    Function BillDetailReport(ByRef outputString As String, _
                              ByVal GrayBGColor As String, _
                              ByVal AdminBGColor As String, _
                              ByVal ShowSubmitOrderDetail As Boolean, _
                              ByVal LangID As Integer, _
                              ByVal StartDate As String, ByVal EndDate As String, _
                              ByVal ShopID As String, _
                              ByVal TransactionID As Integer, _
                              ByVal ComputerID As Integer, _
                              ByVal LangPath As String, _
                              ByVal LangDefault As DataTable, _
                              ByVal LangData As DataTable, _
                              ByVal OrderBy As String, _
                              ByVal StaffRoleID As Integer, _
                              ByVal objCnn As MySqlConnection) As String

        ' Fills in receipt type 1, which means ordinary sales, and passes outputString through by
        ' reference so the callee's text reaches the caller.
        Return BillDetailReport(outputString, _
                                GrayBGColor, _
                                AdminBGColor, _
                                ShowSubmitOrderDetail, _
                                LangID, _
                                StartDate, _
                                EndDate, _
                                ShopID, _
                                TransactionID, _
                                ComputerID, _
                                1, _
                                LangPath, _
                                LangDefault, _
                                LangData, _
                                OrderBy, _
                                StaffRoleID, _
                                objCnn)

    End Function

    '-- Get Bill Detail Report

    Function BillDetailReport(ByRef outputString As String, _
                              ByVal GrayBGColor As String, _
                              ByVal AdminBGColor As String, _
                              ByVal ShowSubmitOrderDetail As Boolean, _
                              ByVal LangID As Integer, _
                              ByVal StartDate As String, ByVal EndDate As String, _
                              ByVal ShopID As String, _
                              ByVal TransactionID As Integer, _
                              ByVal ComputerID As Integer, _
                              ByVal receiptSaleNonSaleType As Integer, _
                              ByVal LangPath As String, _
                              ByVal LangDefault As DataTable, _
                              ByVal LangData As DataTable, _
                              ByVal OrderBy As String, _
                              ByVal StaffRoleID As Integer, _
                              ByVal objCnn As MySqlConnection) As String

        ' Adds an empty string after ShopID and forwards everything else unchanged, including the
        ' by-reference outputString.
        Return BillDetailReport(outputString, _
                                GrayBGColor, _
                                AdminBGColor, _
                                ShowSubmitOrderDetail, _
                                LangID, _
                                StartDate, _
                                EndDate, _
                                ShopID, _
                                "", _
                                TransactionID, _
                                ComputerID, _
                                receiptSaleNonSaleType, _
                                LangPath, _
                                LangDefault, _
                                LangData, _
                                OrderBy, _
                                StaffRoleID, _
                                objCnn)

    End Function

#End Region




End Class
