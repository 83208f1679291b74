' Builds the display table for a borrow history-order report from raw movement rows. It emits a
' date header whenever the move date changes and one detail row per raw row. When the
' combine-table flag is set, it also emits per-day subtotal rows and, if more than one date was
' seen, a final grand total. Quantities and prices are picked per FrontFunctionID and added to
' running day sums, which are folded into grand sums at each subtotal. Grouping compares each row
' only with the one before it, so raw rows must arrive ordered by MoveDateTime.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Partial Public Class GenReports

#Region "More Report 5"

#Region "Retrieve Report for Borrow"

#Region "Create DataTable for History Order"
    ''' <summary>
    ''' Every output row, whether header, detail or sum, goes through
    ''' InsertDataIntoHistoryOrderDataTable. Header and sum rows pass -1 ids and put their text
    ''' where the product name would go. Some raw cells are written back: a ProductPrice of -99
    ''' becomes 0 and null pay type names become empty strings.
    ''' </summary>
    Function CreateHistoryOrderReportDataTable(ByVal dtHistRawData As DataTable, ByVal displayDetailForChangeCombineTable As Boolean, ByVal displayDataType() As Boolean, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim dtFormat As DataTable
        Dim dtProperty As DataTable
        Dim dtResult As DataTable

        dtFormat = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim objCultureInfo As New System.Globalization.CultureInfo(FormatObject.CultureString)

        'create datatable for datashowing (resultset)
        dtResult = CreateHistoryOrderDataTableStructure()

        'Transfer from raw data into this datatable
        Dim _sum, changeDate As Boolean
        ' _dt is reused for the move time, then briefly for the order time within one iteration,
        ' and _prevDate holds the date of the group currently open.
        Dim _dt, _prevDate As DateTime
        Dim _sumqty, _sumsumqty, _sumtotal, _sumsumtotal As Decimal
        Dim _move_amt, _sumqty2, _move_price, _sumtotal2, _tmp_price As Decimal
        Dim _sumsumqty2, _sumsumtotal2, move_amt_org As Decimal
        ' Starting _prevDate one day before the first row's date forces a date header on the first
        ' row. With no rows the loop runs once at i = 0, emits nothing and returns the empty
        ' structure.
        If dtHistRawData.Rows.Count > 0 Then
            _dt = dtHistRawData.Rows(0).Item("MoveDateTime")
            _prevDate = _dt.Date.AddDays(-1)
        End If

        ' Only a PropertyValue above 5 is kept in dft. Otherwise dft stays 0, which selects the
        ' document-header receipt format further down.
        dtProperty = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)

        Dim dft As Integer
        If dtProperty.Rows.Count > 0 Then
            If dtProperty.Rows(0).Item("PropertyValue") > 5 Then
                dft = dtProperty.Rows(0).Item("PropertyValue")
            End If
        End If

        _sum = False
        _sumqty = 0
        _sumsumqty = 0
        _sumtotal = 0
        _sumsumtotal = 0
        _sumqty2 = 0
        _sumtotal2 = 0
        _sumsumqty2 = 0
        _sumsumtotal2 = 0
        ' The loop deliberately runs one step past the last row (i = Rows.Count) so the last day's
        ' subtotal and the grand total can be written before Exit For.
        For i = 0 To dtHistRawData.Rows.Count
            '****
            'Display Sum Line
            '****

            If displayDetailForChangeCombineTable Then
                ' changeDate marks the close of a date group. It is never set on the first row,
                ' always set on the extra final pass, and otherwise set when this row's date
                ' differs from the open group's date.
                If i = 0 Then
                    changeDate = False
                ElseIf i = dtHistRawData.Rows.Count Then
                    changeDate = True
                Else
                    changeDate = False
                    ' This reads MoveDateTime before the header section updates _prevDate, so the
                    ' subtotal for the old day is written before the new day's header row.
                    _dt = dtHistRawData.Rows(i).Item("MoveDateTime")
                    If _prevDate <> _dt.Date Then
                        changeDate = True
                    End If
                End If

                If changeDate Then
                    Dim _date, _txt As String
                    _txt = "รวมจำนวน"
                    _date = ""
                    Dim _qty, _total, _orgqty, _orgtotal As String
                    _qty = Format(_sumqty, FormatObject.QtyFormat)
                    _total = Format(_sumtotal, FormatObject.CurrencyFormat)
                    _orgqty = Format(_sumqty2, FormatObject.QtyFormat)
                    _orgtotal = Format(_sumtotal2, FormatObject.CurrencyFormat)

                    ' The sum row lands in the detail columns by position: the label goes in the
                    ' product column, the price column is left blank, and the four values fill
                    ' quantity, total, original quantity and original total.
                    InsertDataIntoHistoryOrderDataTable(dtResult, -1, -1, -1, -1, "", "", -1, "", "", "", "", "", "", _txt, _date, _qty, _total, _orgqty, _orgtotal, "", "", "", "", "")

                    ' Grand sums are built by adding each finished day, so they always equal the
                    ' sum of the printed subtotals.
                    _sumsumqty = _sumsumqty + _sumqty
                    _sumsumtotal = _sumsumtotal + _sumtotal
                    _sumsumqty2 = _sumsumqty2 + _sumqty2
                    _sumsumtotal2 = _sumsumtotal2 + _sumtotal2

                    ' The grand total appears only on the final pass and only when _sum is set,
                    ' meaning at least two date groups occurred. For example, rows on 1 and 2
                    ' March give two subtotals plus a grand total, while rows on 1 March alone
                    ' give one subtotal and nothing more.
                    If i = dtHistRawData.Rows.Count And _sum Then
                        _txt = "รวมจำนวนทั้งหมด"
                        _date = ""
                        _qty = Format(_sumsumqty, FormatObject.QtyFormat)
                        _total = Format(_sumsumtotal, FormatObject.CurrencyFormat)
                        _orgqty = Format(_sumsumqty2, FormatObject.QtyFormat)
                        _orgtotal = Format(_sumsumtotal2, FormatObject.CurrencyFormat)

                        InsertDataIntoHistoryOrderDataTable(dtResult, -1, -1, -1, -1, "", "", -1, "", "", "", "", "", "", _txt, _date, _qty, _total, _orgqty, _orgtotal, "", "", "", "", "")

                    End If
                    ' Resetting the day accumulators here keeps each subtotal limited to its own
                    ' date group.
                    _sumqty = 0
                    _sumtotal = 0
                    _sumqty2 = 0
                    _sumtotal2 = 0
                End If


            End If
            If i = dtHistRawData.Rows.Count Then
                Exit For
            End If
            '****
            'Display Header Date
            '****
            Dim _dateHeader As String
            _dt = dtHistRawData.Rows(i).Item("MoveDateTime")
            If _prevDate <> _dt.Date Then

                ' A date change on the first row opens the initial group and does not count toward
                ' enabling the grand total.
                If i <> 0 Then
                    _sum = True
                End If

                _prevDate = _dt.Date
                ' The header is formatted with the report culture, so the month name follows
                ' FormatObject.CultureString.
                _dateHeader = _prevDate.ToString("dd MMMM yyyy", objCultureInfo)
                InsertDataIntoHistoryOrderDataTable(dtResult, -1, -1, -1, -1, "", "", -1, "", "", "", "", "", "", _dateHeader, "", "", "", "", "", "", "", "", "", "")

            End If

            '****
            'Display Detail
            '****
            Dim att As String
            Dim tname, to_table_name As String
            Dim ffunc, fdesc, move_amt_str, move_price_str As String
            Dim move_amt_org_str As String
            Dim move_price_total_str, move_price_org_str As String
            Dim bill_num, pay_name, createby_name, notes As String
            Dim to_bill_num, to_pay_name As String
            Dim att_org, styear, order_time As String

            'Find Table Name
            If Not IsDBNull(dtHistRawData.Rows(i).Item("TableName")) Then
                tname = dtHistRawData.Rows(i).Item("TableName")
            Else
                tname = ""
            End If

            'Find To Table Name
            If Not IsDBNull(dtHistRawData.Rows(i).Item("ToTableName")) Then
                to_table_name = dtHistRawData.Rows(i).Item("ToTableName")
            Else
                to_table_name = ""
            End If

            'Find Function Code
            ffunc = dtHistRawData.Rows(i).Item("FrontFunctionCode")
            ' A price of -99 is treated as zero and written back into the input table, so later
            ' price checks and products on this row see 0.
            If dtHistRawData.Rows(i).Item("ProductPrice") = -99 Then
                dtHistRawData.Rows(i).Item("ProductPrice") = 0
            End If
            move_price_str = ""
            move_price_total_str = ""
            move_price_org_str = ""
            ' Each branch sets the displayed quantity, the original quantity and optional prices,
            ' and adds them to the day sums. Function IDs outside the listed cases only get values
            ' when the combine-table flag is set.
            Select Case dtHistRawData.Rows(i).Item("FrontFunctionID")
                Case 10, 13, 31
                    att = dtHistRawData.Rows(i).Item("ProductName")
                    move_amt_str = CDbl(dtHistRawData.Rows(i).Item("MoveAmount")).ToString(FormatObject.QtyFormat, objCultureInfo)
                    ' The original quantity here is the moved amount plus the destination's
                    ' original amount. For example, MoveAmount 2 and ToTransactionOriginalAmount 3
                    ' give 5; at price 10 the total is 20 and the original total is 50.
                    move_amt_org = dtHistRawData.Rows(i).Item("MoveAmount") + dtHistRawData.Rows(i).Item("ToTransactionOriginalAmount")
                    move_amt_org_str = Format(move_amt_org, FormatObject.QtyFormat)

                    _sumqty = _sumqty + dtHistRawData.Rows(i).Item("MoveAmount")
                    _sumqty2 = _sumqty2 + move_amt_org

                    ' This branch prices only positive ProductPrice values, while the other
                    ' branches price any non-zero value.
                    If dtHistRawData.Rows(i).Item("ProductPrice") > 0 Then
                        move_price_str = CDbl(dtHistRawData.Rows(i).Item("ProductPrice")).ToString(FormatObject.CurrencyFormat, objCultureInfo)

                        _move_price = dtHistRawData.Rows(i).Item("ProductPrice") * dtHistRawData.Rows(i).Item("MoveAmount")
                        move_price_total_str = Format(_move_price, FormatObject.CurrencyFormat)
                        _sumtotal = _sumtotal + _move_price

                        _move_price = dtHistRawData.Rows(i).Item("ProductPrice") * move_amt_org
                        move_price_org_str = Format(_move_price, FormatObject.CurrencyFormat)
                        _sumtotal2 = _sumtotal2 + _move_price
                    End If
                    styear = StringForOrderDiffMinute(dtHistRawData.Rows(i))

                Case 1, 6, 7, 27, 28, 2
                    att = dtHistRawData.Rows(i).Item("ProductName")
                    Select Case dtHistRawData.Rows(i).Item("FrontFunctionID")
                        Case 1, 6, 7, 27, 28
                            move_amt_str = CDbl(dtHistRawData.Rows(i).Item("MoveAmount")).ToString(FormatObject.QtyFormat, objCultureInfo)
                            ' For these functions the original quantity is what remains of the
                            ' order after the move. OrderAmount 5 and MoveAmount 2 give 3.
                            move_amt_org = dtHistRawData.Rows(i).Item("OrderAmount") - dtHistRawData.Rows(i).Item("MoveAmount")
                            move_amt_org_str = Format(move_amt_org, FormatObject.QtyFormat)
                        Case 2
                            ' Function 2 swaps roles: the shown quantity is OrderAmount and the
                            ' original quantity is MoveAmount, matching the If in the day-sum line
                            ' below.
                            move_amt_str = CDbl(dtHistRawData.Rows(i).Item("OrderAmount")).ToString(FormatObject.QtyFormat, objCultureInfo)
                            move_amt_org = dtHistRawData.Rows(i).Item("MoveAmount")
                            move_amt_org_str = Format(move_amt_org, FormatObject.QtyFormat)
                    End Select

                    _sumqty = _sumqty + If(CInt(dtHistRawData.Rows(i).Item("FrontFunctionID")) = 2, dtHistRawData.Rows(i).Item("OrderAmount"), dtHistRawData.Rows(i).Item("MoveAmount"))
                    _sumqty2 = _sumqty2 + move_amt_org

                    If dtHistRawData.Rows(i).Item("ProductPrice") <> 0 Then
                        move_price_str = CDbl(dtHistRawData.Rows(i).Item("ProductPrice")).ToString(FormatObject.CurrencyFormat, objCultureInfo)

                        ' The line total still multiplies by MoveAmount even for function 2. With
                        ' price 10, OrderAmount 5 and MoveAmount 2, the shown quantity is 5 but
                        ' the total is 20 and the original total is also 20.
                        _move_price = dtHistRawData.Rows(i).Item("ProductPrice") * dtHistRawData.Rows(i).Item("MoveAmount")
                        move_price_total_str = Format(_move_price, FormatObject.CurrencyFormat)
                        _sumtotal = _sumtotal + _move_price

                        _move_price = dtHistRawData.Rows(i).Item("ProductPrice") * move_amt_org
                        move_price_org_str = Format(_move_price, FormatObject.CurrencyFormat)
                        _sumtotal2 = _sumtotal2 + _move_price

                    End If
                    styear = StringForOrderDiffMinute(dtHistRawData.Rows(i))
                Case Else
                    att = "-"
                    move_amt_str = ""
                    move_amt_org_str = ""
                    styear = ""
                    ' Without the combine-table flag these rows show only "-" and blanks and add
                    ' nothing to the sums. With it, IDs 8, 9, 11 and 12 are filled like the
                    ' moved-amount case above.
                    If displayDetailForChangeCombineTable Then
                        Select Case dtHistRawData.Rows(i).Item("FrontFunctionID")
                            Case 8, 9, 11, 12
                                att = dtHistRawData.Rows(i).Item("ProductName")
                                move_amt_str = CDbl(dtHistRawData.Rows(i).Item("MoveAmount")).ToString(FormatObject.QtyFormat, objCultureInfo)

                                ' Same rule as functions 10, 13 and 31: moved amount plus the
                                ' destination's original amount, held in _move_amt and _tmp_price
                                ' so move_amt_org and _move_price are left untouched.
                                _move_amt = dtHistRawData.Rows(i).Item("MoveAmount") + dtHistRawData.Rows(i).Item("ToTransactionOriginalAmount")
                                move_amt_org_str = Format(_move_amt, FormatObject.QtyFormat)

                                _sumqty = _sumqty + dtHistRawData.Rows(i).Item("MoveAmount")
                                _sumqty2 = _sumqty2 + _move_amt

                                If dtHistRawData.Rows(i).Item("ProductPrice") <> 0 Then
                                    move_price_str = CDbl(dtHistRawData.Rows(i).Item("ProductPrice")).ToString(FormatObject.CurrencyFormat, objCultureInfo)

                                    _tmp_price = dtHistRawData.Rows(i).Item("ProductPrice") * dtHistRawData.Rows(i).Item("MoveAmount")
                                    move_price_total_str = Format(_tmp_price, FormatObject.CurrencyFormat)
                                    _sumtotal = _sumtotal + _tmp_price

                                    _tmp_price = dtHistRawData.Rows(i).Item("ProductPrice") * _move_amt
                                    move_price_org_str = Format(_tmp_price, FormatObject.CurrencyFormat)
                                    _sumtotal2 = _sumtotal2 + _tmp_price

                                End If
                                styear = StringForOrderDiffMinute(dtHistRawData.Rows(i))
                        End Select

                    End If
            End Select

            'find bill and time
            If (dtHistRawData.Rows(i).Item("FromReceiptID") = 0) Then
                ' A zero FromReceiptID means no receipt number exists, so the source is shown as
                ' (TransactionID/ComputerID), followed by the close time when one exists, with no
                ' pay name.
                bill_num = "(" & dtHistRawData.Rows(i).Item("TransactionID") & "/" & dtHistRawData.Rows(i).Item("ComputerID") & ")"
                If Not IsDBNull(dtHistRawData.Rows(i).Item("FromCloseTime")) Then
                    bill_num = bill_num & " - " & Format(dtHistRawData.Rows(i).Item("FromCloseTime"), FormatObject.ShortDateTime)
                End If
                pay_name = ""
            Else
                ' When the property loaded above exceeds 5, the bare receipt id is shown.
                ' Otherwise the document type header (or just "#" if it is null) is put in front
                ' of "/receipt id".
                If dft > 5 Then
                    bill_num = "#" & dtHistRawData.Rows(i).Item("FromReceiptID")
                Else
                    If Not IsDBNull(dtHistRawData.Rows(i).Item("FromDocumentTypeHeader")) Then
                        bill_num = "#" & dtHistRawData.Rows(i).Item("FromDocumentTypeHeader")
                    Else
                        bill_num = "#"
                    End If
                    bill_num = bill_num & "/" & dtHistRawData.Rows(i).Item("FromReceiptID")
                End If

                ' The receipt text is wrapped in an anchor that opens a popup. Transaction
                ' statuses 11, 12 and 13 open BillDetailsStockOnly.aspx and all others open
                ' BillDetails.aspx, keyed by ComputerID, ShopID and TransactionID.
                Select Case dtHistRawData.Rows(i).Item("FromTransactionStatusID")
                    Case 11, 12, 13
                        bill_num = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetailsStockOnly.aspx?ComputerID=" & dtHistRawData.Rows(i).Item("ComputerID").ToString() & "&ShopID=" & ShopID.ToString() & "&TransactionID=" & dtHistRawData.Rows(i).Item("TransactionID").ToString() & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & bill_num & "</a>"
                    Case Else
                        bill_num = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtHistRawData.Rows(i).Item("ComputerID").ToString() & "&ShopID=" & ShopID.ToString() & "&TransactionID=" & dtHistRawData.Rows(i).Item("TransactionID").ToString() & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & bill_num & "</a>"
                End Select
                ' A null pay type name is replaced in the raw row so the following assignment to a
                ' String gets an empty value.
                If IsDBNull(dtHistRawData.Rows(i).Item("FromPayTypeName")) Then
                    dtHistRawData.Rows(i).Item("FromPayTypeName") = ""
                End If
                pay_name = dtHistRawData.Rows(i).Item("FromPayTypeName")
            End If

            'find to bill
            Select Case dtHistRawData.Rows(i).Item("FrontFunctionID")
                ' These function IDs have no destination bill, so both destination columns stay
                ' empty. Every other ID builds a destination reference from the To* columns.
                Case 1, 6, 7, 27, 28, 33, 34, 2
                    to_bill_num = ""
                    to_pay_name = ""
                Case Else
                    ' The destination follows the same zero-receipt rule as the source, but its
                    ' receipt form always uses the document type header and ignores the dft
                    ' property.
                    If dtHistRawData.Rows(i).Item("ToReceiptID") = 0 Then
                        to_bill_num = "(" & dtHistRawData.Rows(i).Item("ToTransactionID") & "/" & dtHistRawData.Rows(i).Item("ToComputerID") & ")"
                        If Not IsDBNull(dtHistRawData.Rows(i).Item("ToCloseTime")) Then
                            to_bill_num = to_bill_num & " - " & Format(dtHistRawData.Rows(i).Item("ToCloseTime"), FormatObject.ShortDateTime)
                        End If
                        to_pay_name = ""
                    Else
                        If Not IsDBNull(dtHistRawData.Rows(i).Item("ToDocumentTypeHeader")) Then
                            to_bill_num = "#" & dtHistRawData.Rows(i).Item("ToDocumentTypeHeader")
                        Else
                            to_bill_num = "#"
                        End If
                        to_bill_num = to_bill_num & "/" & dtHistRawData.Rows(i).Item("ToReceiptID")

                        ' The link target is chosen from ToTransactionStatusID and built from the
                        ' destination's ComputerID and TransactionID, using the same 11, 12, 13
                        ' split as the source.
                        Select Case dtHistRawData.Rows(i).Item("ToTransactionStatusID")
                            Case 11, 12, 13
                                to_bill_num = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetailsStockOnly.aspx?ComputerID=" & dtHistRawData.Rows(i).Item("ToComputerID").ToString() & "&ShopID=" & ShopID.ToString() & "&TransactionID=" & dtHistRawData.Rows(i).Item("ToTransactionID").ToString() & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & to_bill_num & "</a>"
                            Case Else
                                to_bill_num = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtHistRawData.Rows(i).Item("ToComputerID").ToString() & "&ShopID=" & ShopID.ToString() & "&TransactionID=" & dtHistRawData.Rows(i).Item("ToTransactionID").ToString() & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & to_bill_num & "</a>"
                        End Select

                        ' This does the same null-to-empty write-back as for the source pay name.
                        If IsDBNull(dtHistRawData.Rows(i).Item("ToPayTypeName")) Then
                            dtHistRawData.Rows(i).Item("ToPayTypeName") = ""
                        End If
                        to_pay_name = dtHistRawData.Rows(i).Item("ToPayTypeName")
                    End If
            End Select
            'find year and time

            order_time = _dt.ToString("HH:mm", objCultureInfo)
            If IsDBNull(dtHistRawData.Rows(i).Item("OrderDateTime")) Then
                att_org = ""
            Else
                ' order_time has already captured the move time from _dt before it is overwritten
                ' with the order time here. The next iteration reloads _dt from MoveDateTime
                ' before using it.
                _dt = dtHistRawData.Rows(i).Item("OrderDateTime")
                att_org = _dt.ToString("HH:mm", objCultureInfo)
            End If

            'find emp name
            createby_name = dtHistRawData.Rows(i).Item("MoveStaffCode") & "  " & dtHistRawData.Rows(i).Item("MoveStaffFirstName") & " " & dtHistRawData.Rows(i).Item("MoveStaffLastName")

            'find note
            If Not IsDBNull(dtHistRawData.Rows(i).Item("HistoryNote")) Then
                ' Note and description are trimmed, and null becomes an empty string, so the
                ' detail row never carries DBNull in these columns.
                notes = Trim(dtHistRawData.Rows(i).Item("HistoryNote"))
            Else
                notes = ""
            End If
            If Not IsDBNull(dtHistRawData.Rows(i).Item("Description")) Then
                fdesc = Trim(dtHistRawData.Rows(i).Item("Description"))
            Else
                fdesc = ""
            End If

            ' The argument order sets the column layout. The product name, price, quantity, total,
            ' original quantity and original total sit in the same positions the date header and
            ' sum rows fill with their own text.
            InsertDataIntoHistoryOrderDataTable(dtResult, dtHistRawData.Rows(i).Item("TransactionID"), dtHistRawData.Rows(i).Item("ComputerID"), dtHistRawData.Rows(i).Item("ToTransactionID"), dtHistRawData.Rows(i).Item("ToComputerID"), tname, to_table_name, dtHistRawData.Rows(i).Item("FrontFunctionID"), ffunc, fdesc, createby_name, order_time, att_org, styear, att, move_price_str, move_amt_str, move_price_total_str, move_amt_org_str, move_price_org_str, bill_num, to_bill_num, pay_name, to_pay_name, notes)
        Next

        ' The returned table holds only formatted strings and ids ready for display. The raw table
        ' has been changed in place for prices and pay names.
        Return dtResult
    End Function


#End Region
#End Region


#End Region

End Class
