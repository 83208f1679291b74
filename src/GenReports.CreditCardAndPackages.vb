Imports System.Data
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Math
Imports POSMySQL.POSControl.CDBUtil
Imports POSBackOfficeReport.Report
Imports POSBackOfficeReport
Imports Newtonsoft.Json

Partial Public Class GenReports
    ''' <summary>
    ''' Builds one SQL SELECT over the order-transaction and pay-detail tables, joined to bank, card
    ''' type, document type, shop and pay-type lookups, and returns the rows objDB.List produces.
    ''' Each filter is added to tmpSQL as an " AND ..." fragment, and these fragments follow the
    ''' fixed WHERE clause. GroupByOption and GroupDate together pick the GROUP BY and ORDER BY
    ''' pieces that end the statement.
    ''' </summary>
    Public Function CreditCardReport(ByVal LangID As Integer, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal filterSaleModeID As String, ByVal GroupByOption As Integer, ByVal GroupDate As Boolean, ByVal CCTypeID As Integer, ByVal forOriginalPayTypeID As Integer, ByVal OrderBy As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim tmpSQL As String = ""
        Dim isAllShop As Boolean
        Dim useOriginalPayType As Boolean

        Dim ShopIDStr_ForCopyData As String

        ' Row 0 of the preferences table decides whether the report reads per-shop copy tables.
        ' The code expects PropertyInfo to return at least one row, because Rows(0) is read
        ' without a check.
        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim objDTPref As DataTable
        objDTPref = objPref.PropertyInfo(1, objCnn)

        ' Additional display columns are loaded only for GroupByOption 1. Other options get a
        ' newly constructed settings object, so Column_CardHolderName keeps that class's default
        ' value.
        Dim dt_CK_ColumnDisplayCreditCard As POSBackOfficeReport.Report_CreditCard_DisplayAdditionalColumn
        If GroupByOption = 1 Then
            dt_CK_ColumnDisplayCreditCard = POSBackOfficeReport.BackOfficeReport.CreditCardReport_GetDisplayAdditionalColumn(objDB, objCnn)
        Else
            dt_CK_ColumnDisplayCreditCard = New POSBackOfficeReport.Report_CreditCard_DisplayAdditionalColumn
        End If

        Dim dt As DataTable

        ' When copy tables are on, ShopIDList is left-padded with zeros to four characters and
        ' becomes a table-name suffix. For example, "12" becomes "0012" and the query reads
        ' ordertransaction0012 and paydetail0012. If the text already has four or more characters,
        ' the loop runs zero times and nothing is padded.
        If objDTPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim StrZero As String = ""
            For i As Integer = 1 To 4 - Len(ShopIDList.ToString)
                StrZero += "0"
            Next
            ShopIDStr_ForCopyData = StrZero + ShopIDList.ToString
        Else
            ShopIDStr_ForCopyData = ""
        End If

        ' CheckAllShop decides whether a shop filter is needed. When it reports all shops, no
        ' ShopID IN clause is added.
        isAllShop = CheckAllShop(ShopIDList, objCnn)
        If isAllShop = False Then
            tmpSQL = tmpSQL & " AND a.ShopID IN (" + ShopIDList + ")"
        End If
        ' CCTypeID above 0 keeps one card type. CCTypeID 0 keeps payments with no matching
        ' CreditCardType row, which works because that table is LEFT OUTER JOINed and yields NULL.
        ' Negative values add no card-type filter.
        If CCTypeID > 0 Then
            tmpSQL = tmpSQL & " AND d.CCTypeID=" & CCTypeID.ToString
        ElseIf CCTypeID = 0 Then
            tmpSQL = tmpSQL & " AND d.CCTypeID is NULL"
        End If

        ' Radio1 is checked first, so it wins when both radios are true. Month and year are added
        ' independently: a year with month 0 gives the whole year, and a month with year 0 matches
        ' that month in every year.
        If Radio1 = True Then
            If selMonth > 0 And IsNumeric(selMonth) Then
                tmpSQL = tmpSQL & " AND MONTH(a.SaleDate)=" + selMonth.ToString
            End If
            If selYear > 0 And IsNumeric(selYear) Then
                tmpSQL = tmpSQL & " AND YEAR(a.SaleDate)=" + selYear.ToString
            End If
        ElseIf Radio2 = True Then
            ' DateFrom is inclusive and DateTo is exclusive. Both strings are pasted in unchanged,
            ' so the caller must pass complete SQL date literals. If either is blank, no date
            ' filter is applied.
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                tmpSQL = tmpSQL & " AND a.SaleDate >= " & DateFrom & " AND a.SaleDate < " & DateTo
            End If
        End If
        ' filterSaleModeID is placed inside IN (...), so it must be a comma-separated list of
        ' values.
        If filterSaleModeID <> "" Then
            tmpSQL &= " AND a.SaleMode IN (" & filterSaleModeID & ") "
        End If
        ' useOriginalPayType is set only when the ProgramPropertyValue row with these keys exists
        ' and its value is 1. A missing row leaves it False.
        useOriginalPayType = False
        Dim dtProPerValue As DataTable
        dtProPerValue = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        If dtProPerValue.Rows.Count > 0 Then
            If dtProPerValue.Rows(0)("PropertyValue") = 1 Then useOriginalPayType = True
        End If
        ' Only CCTypeID exactly -1 triggers this branch, and only with the setting on. The rows
        ' are then limited to the pay-detail SmartcardType given by forOriginalPayTypeID. Other
        ' negative CCTypeID values skip this filter.
        If CCTypeID = -1 And useOriginalPayType = True Then
            tmpSQL = tmpSQL & " AND b.SmartcardType=" & forOriginalPayTypeID
        End If

        Dim strGroupBy As String = ""
        ' A non-blank OrderBy replaces this default, and it must include its own " Order By"
        ' keyword. Every grouping branch below overwrites tmpOrderBy. The caller's value therefore
        ' survives only in the ungrouped detail case: an option other than 2 to 5 with GroupDate
        ' False.
        Dim tmpOrderBy As String = " Order By a.ShopID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        If Trim(OrderBy) <> "" Then tmpOrderBy = OrderBy
        Dim str_totalAmount As String = "SUM(b.Amount) AS totalAmount"
        ' Option 2 groups by card type, 3 by bank, 4 by bank and card type, and 5 by pay type. Any
        ' other value, including 1, groups only by date and shop, or returns one row per payment
        ' when GroupDate is False. a.ShopID is in every GROUP BY, so totals never merge shops.
        ' Without date grouping, rows are ordered largest totalAmount first.
        If GroupByOption = 2 Then
            If GroupDate = True Then
                strGroupBy = " Group By a.SaleDate,b.CreditCardType,a.ShopID"
                tmpOrderBy = " Order By a.SaleDate,b.CreditCardType"
            Else
                strGroupBy = " Group By b.CreditCardType,a.ShopID"
                tmpOrderBy = " Order By totalAmount DESC"
            End If
        ElseIf GroupByOption = 3 Then
            If GroupDate = True Then
                strGroupBy = " Group By a.SaleDate,b.BankName,a.ShopID"
                tmpOrderBy = " Order By a.SaleDate,b.BankName"
            Else
                strGroupBy = " Group By b.BankName,a.ShopID"
                tmpOrderBy = " Order By totalAmount DESC"
            End If
        ElseIf GroupByOption = 4 Then
            If GroupDate = True Then
                strGroupBy = " Group By a.SaleDate,b.BankName,b.CreditCardType,a.ShopID"
                tmpOrderBy = " Order By a.SaleDate,b.BankName,b.CreditCardType"
            Else
                strGroupBy = " Group By b.BankName,b.CreditCardType,a.ShopID"
                tmpOrderBy = " Order By totalAmount DESC"
            End If
        ElseIf GroupByOption = 5 Then
            If GroupDate = True Then
                strGroupBy = " Group By a.SaleDate,pt.PayType,a.ShopID"
                tmpOrderBy = " Order By a.SaleDate,pt.PayType"
            Else
                strGroupBy = " Group By pt.PayType,a.ShopID"
                tmpOrderBy = " Order By totalAmount DESC"
            End If
        Else
            If GroupDate = True Then
                strGroupBy = " Group By a.SaleDate,a.ShopID"
                tmpOrderBy = " Order By a.SaleDate"
            Else
                ' In detail mode there is no GROUP BY. Each payment's own amount is still aliased
                ' totalAmount, so callers read the same column name in every mode. CardHolderName
                ' is added only when the display setting is on, and that setting can be loaded
                ' only under option 1.
                str_totalAmount = " b.Amount As totalAmount"
                If dt_CK_ColumnDisplayCreditCard.Column_CardHolderName = True Then
                    str_totalAmount &= ", b.CardHolderName "
                End If

            End If
        End If


        Dim strSQL As String
        ' The INNER JOIN keeps only transactions with pay-detail rows. The lookups are outer
        ' joins, so payments with unknown bank, card type, shop or pay type still appear, with
        ' NULL names. Columns such as TransactionID and CreditCardNo are not in any GROUP BY, so
        ' in grouped modes they describe one row of each group only.
        strSQL = "select " & str_totalAmount & ",a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,b.BankName AS BankNameID, c.BankName AS BankName, d.CCTypeID,d.CreditCardType,a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,e.DocumentTypeHeader,a.SaleDate, b.CreditCardNo,b.ExpireMonth,b.ExpireYear,pt.PayType From ordertransaction" & ShopIDStr_ForCopyData & " a inner join paydetail" & ShopIDStr_ForCopyData & " b ON a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID " & _
        " LEFT OUTER JOIN BankName c ON b.BankName=c.BankNameID" & _
        " LEFT OUTER JOIN CreditCardType d ON b.CreditCardType=d.CCTypeID " & _
        " left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=" & LangID.ToString & " AND e.DocumentTypeID=8 " & _
        " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID " & _
            " left outer join PayType pt ON b.SmartCardType=pt.TypeID Where b.PayTypeID=2 AND a.TransactionStatusID=2 " & tmpSQL & strGroupBy & tmpOrderBy

        ' The assignment to the function name returns this table.
        dt = objDB.List(strSQL, objCnn)
        CreditCardReport = dt
    End Function

    ''' <summary>
    ''' Variant credit card report that adds each transaction's total paid amount and its EDC
    ''' terminal data. Every grouping option writes its own select list, group list and order list.
    ''' These are joined to a shared FROM clause. A derived table dt totals all payments per
    ''' transaction.
    ''' </summary>
    Public Function CreditCardReport_VelleVex(ByVal LangID As Integer, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal GroupByOption As Integer, ByVal GroupDate As Boolean, ByVal objCnn As MySqlConnection) As DataTable

        Dim tmpSQL As String = ""
        Dim ShopIDStr_ForCopyData As String

        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim dtPref As DataTable = objPref.PropertyInfo(1, objCnn)

        ' Same zero-padded copy-table suffix as in CreditCardReport. For example, "7" becomes
        ' "0007".
        If dtPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim StrZero As String = ""
            For i As Integer = 1 To 4 - Len(ShopIDList.ToString)
                StrZero += "0"
            Next
            ShopIDStr_ForCopyData = StrZero + ShopIDList.ToString
        Else
            ShopIDStr_ForCopyData = ""
        End If

        ' Unlike CreditCardReport, this adds the shop filter whenever the list is non-blank,
        ' without calling CheckAllShop.
        If Trim(ShopIDList) <> "" Then
            tmpSQL = tmpSQL & " AND a.ShopID IN (" + ShopIDList + ")"
        End If

        ' Same month/year or half-open date-range logic as CreditCardReport. Radio1 takes
        ' precedence.
        If Radio1 = True Then
            If selMonth > 0 And IsNumeric(selMonth) Then
                tmpSQL = tmpSQL & " AND MONTH(a.SaleDate)=" + selMonth.ToString
            End If
            If selYear > 0 And IsNumeric(selYear) Then
                tmpSQL = tmpSQL & " AND YEAR(a.SaleDate)=" + selYear.ToString
            End If
        ElseIf Radio2 = True Then
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                tmpSQL = tmpSQL & " AND a.SaleDate >= " & DateFrom & " AND a.SaleDate < " & DateTo
            End If
        End If

        Dim subStatement As String = ""
        Dim mainStatement As String = ""

        Dim Groupstring As String = ""
        Dim Orderstring As String = " Order By a.ShopID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        Dim totalAmount As String = "SUM(b.Amount) AS totalAmount"

        Dim tmpMatchParamWithPayDetailID As String = ""

        ' CheckTableColumn reports whether EDC_PaymentInfo has a PayDetailID column. When it does,
        ' each payment joins only its own EDC row or rows with PayDetailID 0. Otherwise every EDC
        ' row of the transaction joins every payment.
        Dim EDCPaymentInfoExist As Boolean = CheckTableColumn("EDC_PaymentInfo", "PayDetailID", objCnn)
        ' Options 2, 3 and 4 group by card type, bank, or bank and card type, as in
        ' CreditCardReport; any other value falls to the last branch. Each group list repeats the
        ' non-aggregated select columns, so one output row is one combination of key, terminal,
        ' merchant and shop.
        If GroupByOption = 2 Then
            If GroupDate = True Then
                ' dt.TotalPayAmount repeats on every joined payment row, so Sum counts it once per
                ' row. For example, a transaction paid by two cards of 30 and 70 has
                ' TotalPayAmount 100 and adds 200 here.
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " &
                                " Sum(b.Amount) as Amount,b.CreditCardType as CCTypeID,d.CreditCardType, a.SaleDate, " &
                                " Sum(dt.TotalPayAmount) as TotalPayAmount, f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " Sum(f.EDC_PayCreditCardAmount) as PayCreditAmount, Sum(f.EDC_UseRedeemAmount) as PayRedeemAmount, f.EDC_CardIssueName "

                Groupstring = " Group By a.SaleDate,b.CreditCardType, d.CreditCardType, f.EDC_TerminalID, f.EDC_MerchantNo, f.EDC_CardIssueName, pl.ProductLevelCode, pl.ProductLevelName "
                Orderstring = " Order By ShopCode, ShopName, a.SaleDate,CCTypeID, EDC_TID, EDC_MID "

            Else
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " &
                                " Sum(b.Amount) as Amount,b.CreditCardType as CCTypeID,d.CreditCardType, " &
                                " Sum(dt.TotalPayAmount) as TotalPayAmount, f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " Sum(f.EDC_PayCreditCardAmount) as PayCreditAmount, Sum(f.EDC_UseRedeemAmount) as PayRedeemAmount, " &
                                "f.EDC_CardIssueName "

                Groupstring = " Group By b.CreditCardType, d.CreditCardType, f.EDC_TerminalID, f.EDC_MerchantNo, f.EDC_CardIssueName, " &
                               " pl.ProductLevelCode, pl.ProductLevelName  "

                Orderstring = " Order By ShopCode, ShopName, CCTypeID, EDC_TID, EDC_MID "
            End If
        ElseIf GroupByOption = 3 Then
            If GroupDate = True Then
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " &
                                " Sum(b.Amount) as Amount,b.BankName AS BankNameID, c.BankName AS BankName,a.SaleDate, " &
                                " Sum(dt.TotalPayAmount) as TotalPayAmount, f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " Sum(f.EDC_PayCreditCardAmount) as PayCreditAmount, Sum(f.EDC_UseRedeemAmount) as PayRedeemAmount "

                Groupstring = " Group By a.SaleDate,b.BankName, c.BankName, f.EDC_TerminalID, f.EDC_MerchantNo, pl.ProductLevelCode, pl.ProductLevelName "

                Orderstring = " Order By ShopCode, ShopName, a.SaleDate,BankNameID, c.BankName, EDC_TID, EDC_MID"

            Else
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " &
                                " Sum(b.Amount) as Amount,b.BankName AS BankNameID, c.BankName AS BankName, " &
                                " Sum(dt.TotalPayAmount) as TotalPayAmount, f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " Sum(f.EDC_PayCreditCardAmount) as PayCreditAmount, Sum(f.EDC_UseRedeemAmount) as PayRedeemAmount "

                Groupstring = " Group By b.BankName, c.BankName, f.EDC_TerminalID, f.EDC_MerchantNo, pl.ProductLevelCode, pl.ProductLevelName "

                Orderstring = " Order By ShopCode, ShopName, BankNameID, EDC_TID, EDC_MID"
            End If
        ElseIf GroupByOption = 4 Then
            If GroupDate = True Then
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " &
                                " Sum(b.Amount) as Amount,b.BankName AS BankNameID, c.BankName AS BankName,b.CreditCardType as CCTypeID,d.CreditCardType, a.SaleDate, " &
                                " Sum(dt.TotalPayAmount) as TotalPayAmount, f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " Sum(f.EDC_PayCreditCardAmount) as PayCreditAmount, Sum(f.EDC_UseRedeemAmount) as PayRedeemAmount, f.EDC_CardIssueName "

                Groupstring = " Group By a.SaleDate,b.BankName, c.BankName, b.CreditCardType, d.CreditCardType, f.EDC_TerminalID, f.EDC_MerchantNo, " &
                              " f.EDC_CardIssueName, pl.ProductLevelCode, pl.ProductLevelName "

                Orderstring = " Order By ShopCode, ShopName, a.SaleDate, BankNameID, CCTypeID, EDC_TID, EDC_MID"

            Else
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " &
                                " Sum(b.Amount) as Amount,b.BankName AS BankNameID, c.BankName AS BankName,b.CreditCardType as CCTypeID,d.CreditCardType, " &
                                " Sum(dt.TotalPayAmount) as TotalPayAmount, f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " Sum(f.EDC_PayCreditCardAmount) as PayCreditAmount, Sum(f.EDC_UseRedeemAmount) as PayRedeemAmount, f.EDC_CardIssueName "

                Groupstring = " Group By b.BankName, c.BankName, b.CreditCardType, d.CreditCardType, f.EDC_TerminalID, f.EDC_MerchantNo, " &
                              " f.EDC_CardIssueName, pl.ProductLevelCode, pl.ProductLevelName "

                Orderstring = " Order By ShopCode, ShopName, BankNameID, CCTypeID, EDC_TID, EDC_MID"
            End If
        Else
            If GroupDate = True Then
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " &
                                " Sum(b.Amount) as Amount, a.SaleDate, Sum(dt.TotalPayAmount) as TotalPayAmount, " &
                                " f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " Sum(f.EDC_PayCreditCardAmount) as PayCreditAmount, Sum(f.EDC_UseRedeemAmount) as PayRedeemAmount "

                Groupstring = " Group By a.SaleDate, f.EDC_TerminalID, f.EDC_MerchantNo, pl.ProductLevelCode, pl.ProductLevelName  "

                Orderstring = " Order By ShopCode, ShopName, a.SaleDate, EDC_TID, EDC_MID "

            Else
                ' Detail branch with no GROUP BY: one row per card payment, with receipt numbers,
                ' card number, expiry and the raw EDC amounts.
                mainStatement = "select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, pl.ProductLevelID as ShopID, " &
                                " b.Amount,b.BankName AS BankNameID, c.BankName AS BankName,d.CCTypeID,d.CreditCardType, " &
                                " a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,e.DocumentTypeHeader,a.SaleDate, b.CreditCardNo, " &
                                " b.ExpireMonth,b.ExpireYear, dt.TotalPayAmount, f.EDC_TerminalID as EDC_TID, f.EDC_MerchantNo as EDC_MID, " &
                                " f.EDC_PayCreditCardAmount as PayCreditAmount, f.EDC_UseRedeemAmount as PayRedeemAmount, f.BlueCardNumber, f.EDC_CardIssueName "

                Groupstring = ""

                Orderstring = " Order By ShopCode, ShopName, a.ShopID, a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            End If
        End If

        ' The leading and trailing spaces keep the fragment from running into the next word of the
        ' concatenated statement.
        If EDCPaymentInfoExist = True Then
            tmpMatchParamWithPayDetailID = " AND (b.PayDetailID = f.PayDetailID OR f.PayDetailID = 0) "
        Else
            tmpMatchParamWithPayDetailID = " "
        End If

        ' The derived table dt applies the same tmpSQL filters, so its totals come from the
        ' transactions the report shows. Its aliases a and b are local to the subquery. It sums
        ' payments of every pay type, not only PayTypeID 2, and requires a non-zero ReceiptID.
        ' Because ProductLevel and dt are inner joins, a transaction without a shop row or without
        ' a receipt number drops out entirely. DocumentType is matched on the transaction's own
        ' Doctype here.
        subStatement = mainStatement & "from ordertransaction" & ShopIDStr_ForCopyData & " a INNER JOIN paydetail" & ShopIDStr_ForCopyData & " b ON a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID " & _
        " INNER JOIN ProductLevel pl ON a.ShopID = pl.ProductLevelID " & _
        " INNER JOIN (Select a.TransactionID, a.ComputerID, Sum(Amount) as TotalPayAmount " & _
        "           From ordertransaction" & ShopIDStr_ForCopyData & " a, paydetail" & ShopIDStr_ForCopyData & " b " & _
        "           Where a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID <> 0 " & tmpSQL & _
        "           Group By a.TransactionID, a.ComputerID) dt ON a.TransactionID = dt.TransactionID AND a.ComputerID = dt.ComputerID " & _
        " LEFT OUTER JOIN BankName c ON b.BankName=c.BankNameID " & _
        " LEFT OUTER JOIN CreditCardType d ON b.CreditCardType=d.CCTypeID " & _
        " left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=" & LangID.ToString & " AND e.DocumentTypeID=a.Doctype " & _
        " LEFT OUTER JOIN EDC_PaymentInfo f ON f.TransactionID = a.TransactionID AND f.ComputerID = a.ComputerID " & tmpMatchParamWithPayDetailID & _
        "Where b.PayTypeID=2 AND a.TransactionStatusID=2 AND  a.TransactionID = dt.TransactionID AND a.ComputerID = dt.ComputerID " & tmpSQL & Groupstring & Orderstring
        Dim strEx As String = subStatement

        ' Builds an ErrorLog insert text that holds the query with single quotes doubled and the
        ' current time as an ODBC timestamp literal.
        strEx = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strEx, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"

        Dim dt As DataTable
        ' The final query runs on the caller's connection, and its table is returned unchanged.
        dt = objDB.List(subStatement, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Lists sold packages with usage counts and remaining value per package row, filtered by
    ''' member fields and shop. A temporary table of commission totals per package and shop is
    ''' created first. It exists only on objCnn, so the main query must run on that same connection.
    ''' </summary>
    Public Function GetPackageSummary(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal ShopList As String, ByVal OrderBy As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim tmpSQL As String = ""
        Dim ShopIDStr_ForCopyData As String

        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim dtPref As DataTable = objPref.PropertyInfo(1, objCnn)

        ' Same copy-table padding, here taken from ShopList. That list is also used below as an IN
        ' list for ProductLevelID.
        If dtPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim StrZero As String = ""
            For i As Integer = 1 To 4 - Len(ShopList.ToString)
                StrZero += "0"
            Next
            ShopIDStr_ForCopyData = StrZero + ShopList.ToString
        Else
            ShopIDStr_ForCopyData = ""
        End If

        Dim strGroupBy As String
        ' Despite its name, strGroupBy holds the ORDER BY clause. The default sorts by product
        ' then member name. OrderBy 1 sorts by member, then package holder name, then product.
        strGroupBy = " Order By c.ProductName, h.MemberFirstName, h.MemberLastName"
        If OrderBy = 1 Then strGroupBy = " Order By h.MemberFirstName, h.MemberLastName, a.PackageFirstName, a.PackageLastName, c.ProductName"

        If Trim(ShopList) <> "" Then
            tmpSQL = tmpSQL & " AND a.ProductLevelID IN (" & ShopList & ")"
        End If
        ' Member code and name filters are substring LIKE matches. Input is trimmed and single
        ' quotes are doubled before it is placed inside the quoted pattern.
        If Trim(MemberCode) <> "" Then
            tmpSQL = tmpSQL & " AND h.MemberCode LIKE '%" & Trim(Replace(MemberCode, "'", "''")) & "%'"
        End If
        If Trim(MemberFirstName) <> "" Then
            tmpSQL = tmpSQL & " AND h.MemberFirstName LIKE '%" & Trim(Replace(MemberFirstName, "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            tmpSQL = tmpSQL & " AND h.MemberLastName LIKE '%" & Trim(Replace(MemberLastName, "'", "''")) & "%'"
        End If
        ' A group ID of "-1" or 0 adds no group filter; any other non-blank value is appended as a
        ' numeric comparison.
        If Trim(MemberGroupID) <> "" AndAlso (MemberGroupID <> "-1" And MemberGroupID <> 0) Then
            tmpSQL = tmpSQL & " AND h.MemberGroupID=" & MemberGroupID
        End If

        ' If no filter was produced and MemberGroupID is not "-1", the "0=1" clause makes the
        ' query return no rows. For example, MemberGroupID "0" with blank name, code and shop
        ' fields returns an empty table. Passing "-1" with no other filters lists every package.
        If Trim(tmpSQL) = "" And MemberGroupID <> "-1" Then
            tmpSQL = " And 0=1"
        End If

        Dim sql As String
        ' DummyPackage stores, per package and shop, the rounded sum of CommissionPrice across all
        ' history rows. It is dropped first, because a temporary table lives for the whole
        ' connection and an earlier failed call may have left one.
        sql = "select PackageID,ProductLevelID,Round(SUM(CommissionPrice)) AS TotalSum FROM PackageHistory GROUP BY PackageID,ProductLevelID"
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPackage", objCnn)
        objDB.sqlExecute("create temporary table DummyPackage (PackageID int, ProductLevelID int, TotalSum decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummyPackage " & sql, objCnn)

        Dim dt As DataTable
        ' totalNum counts history rows, and totalUsed sums their PackageStatus. (1-PackageStatus)
        ' weighs status 0 as 1 and status 1 as 0. RemainingPrice1 is the remaining raw commission.
        ' RemainingPrice scales each commission by SalePrice/TotalSum. For example, commission 50,
        ' TotalSum 200 and sale price 160 give 40 per remaining item. The NULL test keeps packages
        ' without history, whose count is 0. h.Deleted=0 requires a member row that is not
        ' deleted.
        sql = "SELECT a.ProductCode,c.ProductName,a.PackageID,a.ProductLevelID,a.ExpireDate,a.TransactionID,a.ComputerID,ot.ReceiptID,ot.ReceiptMonth,ot.ReceiptYear,DocumentTypeHeader, " & _
            "sum(PackageStatus) AS totalUsed, count(PackageStatus) AS totalNum, h.MemberID, h.MemberCode, CONCAT(h.MemberFirstName, ' ',h.MemberLastName) AS MemberFullName, CONCAT(a.PackageFirstName, ' ',a.PackageLastName) AS PackageFullName " & _
            ",g.SalePrice, sum((1-PackageStatus)*CommissionPrice) AS RemainingPrice1, " & _
            "SUM((1-PackageStatus)*(CommissionPrice*g.SalePrice/dp.TotalSum)) AS RemainingPrice " & _
            "FROM PackageDetail a inner join Products c ON a.ProductCode=c.ProductCode inner join ProductDept d ON c.ProductDeptID=d.ProductDeptID " & _
            "inner join ProductGroup e ON d.ProductGroupID=e.ProductGroupID inner join ProductLevel f ON a.ProductLevelID=f.ProductLevelID " & _
            "left outer join PackageHistory b ON a.PackageID=b.PackageID AND a.ProductLevelID=b.ProductLevelID " & _
            "left outer join OrderDiscountDetail" & ShopIDStr_ForCopyData & " g ON a.OrderDetailID=g.OrderDetailID AND a.TransactionID=g.TransactionID AND a.ComputerID=g.ComputerID " & _
            "left outer join OrderTransaction" & ShopIDStr_ForCopyData & " ot ON a.TransactionID=ot.TransactionID AND a.ComputerID=ot.ComputerID " & _
            "left outer join Members h ON a.MemberID=h.MemberID left outer join DummyPackage dp ON a.PackageID=dp.PackageID AND a.ProductLevelID=dp.ProductLevelID " & _
            "left outer join DocumentType z ON ot.CloseComputerID=z.ComputerID AND z.LangID=1 AND z.DocumentTypeID=8 " & _
            "WHERE a.Deleted=0 And c.Deleted=0 AND h.Deleted=0 AND (PackageStatus>=0 Or PackageStatus is NULL) " & tmpSQL & _
            " GROUP BY a.ProductCode,c.ProductName,a.PackageID,a.ProductLevelID,a.ExpireDate,a.TransactionID,a.ComputerID,ot.ReceiptID,ot.ReceiptMonth,ot.ReceiptYear,DocumentTypeHeader " & strGroupBy
        dt = objDB.List(sql, objCnn)
        ' Drops the temporary table once the rows are read, so later calls on the connection start
        ' without it. If List throws, this line is skipped, and the drop at the start of the next
        ' call clears it.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPackage", objCnn)
        Return dt
    End Function
End Class
