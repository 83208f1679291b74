Imports System.Text
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports pRoMiSe.Library.Database
Imports pRoMiSe.Library.DataInfo
Imports pRoMiSe.Library.Utility
Imports pRoMiSe.Library.HardCode
Imports pRoMiSe.Library.HardCodeFix
Imports BackOfficeClass.V4
Imports ReportClass
Imports POSBackOfficeReport

Partial Public Class ReportV6
    ''' <summary>
    ''' Writes the bill detail rows into ResultString and closes the table. The caller must already
    ''' have opened the table and written its header row. Rows in every input table are matched to a
    ''' bill by TransactionID and ComputerID.
    ''' </summary>
    Public Function BillDetailData(ByRef ResultString As String, ByVal BillData As DataTable, ByVal FullTaxData As DataTable, ByVal PromotionData As DataTable, ByVal PaymentData As DataTable, _
                                  ByVal OrderLinkData As DataTable, ByVal IncomeData As DataTable, ByVal CouponData As DataTable, ByVal LangDefault As DataTable, ByVal LangData As DataTable, ByVal LangID As Integer, _
                                  ByVal ShopID As String, ByVal ShowSubmitOrderDetail As Boolean, ByVal objCnn As MySqlConnection) As String
        ' With an IncomeAmount column, each income row gets a 4-column name cell plus a quantity
        ' cell. Without it, the name spans 5 columns.
        Dim compColumnName As Boolean = getProp.CheckColumnExist("ordertransactionotherincomedetail", "IncomeAmount", objCnn)
        ' Every row spans 4 + CountColspan columns: 8 normally, or 11 with the three order-detail
        ' cells (computer, staff, submit time). Each row builder below pads to that width when
        ' ShowSubmitOrderDetail is set.
        Dim CountColspan As Integer = 4
        ' The header rows and the void note use CountColspan directly, while every other row
        ' reaches the same width by adding three empty cells when ShowSubmitOrderDetail is set, so
        ' both must change together.
        If ShowSubmitOrderDetail Then CountColspan = 7

        Dim FormatData As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)

        ' All amounts and quantities are formatted with this culture and the FormatObject
        ' patterns.
        Dim ci As New CultureInfo(FormatObject.CultureString)

        ' row holds every BillData row of the bill being written; row(0) supplies the bill-level
        ' fields and each element is one item line. IncomeRow is reused in turn for FullTaxData,
        ' PromotionData, IncomeData and PaymentData matches, so each section re-selects before it
        ' reads.
        Dim row(), IncomeRow(), CouponRow() As DataRow
        ' k walks the distinct bills, LineNumber is reused as the index of the item, promotion,
        ' income and payment loops, and j walks the coupons of one promotion.
        Dim k, j, LineNumber As Integer
        ' CheckCloseAndVoid holds a footer layout letter, "V" or "E", set once for the whole
        ' report; ReturnDocNumber holds the tax-invoice suffix and StrStatus the status-column
        ' text of the current line.
        Dim HeaderDocString, ReturnDocNumber, StrStatus, CheckCloseAndVoid As String
        Dim LangObj As String = "lang" & LangID.ToString
        Dim Remark, MemberInfo As String
        Dim CouponName, SmartCardStatus, strName As String
        ' ShowAllNotes collects the HTML of every bill; StringBuilder.Append returns the same
        ' builder, so the repeated reassignments below keep a single instance.
        Dim ShowAllNotes As StringBuilder = New StringBuilder
        ' ResultDT is reused for the property 29 query and then the doc type 11 query; DocTypeDT
        ' holds the doc type 8 lookup.
        Dim ResultDT, DocTypeDT, propTable As DataTable
        Dim Header As String
        Dim IncomeTax As Integer
        Dim ProductFontName As String
        Dim ReceiptNumber, TableName As String
        Dim CancelBillText, VATType As String
        Dim STableHead As String = ""
        Dim NoteString As String = ""
        ' ProductStyle and ProductFontName are CSS class names; ProductStyle colors the cells, and
        ' ProductFontName is used by the price, quantity, total and regular product-name cells, so
        ' a voided item can be struck through without striking its status cells.
        Dim ProductStyle As String = "smallText"
        ' The distinct bill list comes from the table's default view, so its sort order, when set,
        ' decides the order in which bills are written.
        Dim BillDV As DataView = BillData.DefaultView
        Dim GroupByTitle1 As Boolean = True

        ' With the distinct flag True, ToTable keeps one row per TransactionID and ComputerID
        ' pair; for example, rows for bills (10,1), (10,1) and (11,1) give two bills, each written
        ' as one block.
        Dim resultTable As DataTable = BillDV.ToTable(GroupByTitle1, "TransactionID", "ComputerID")

        ' ExemptOfVAT is set again for each bill from its first row, so one bill's exempt amount
        ' never carries into the next.
        Dim ExemptOfVAT As Decimal
        Dim Total_Discount As Double

        ' propTable.Rows(0) is read for each bill whose DocType is not 37, so PropertyInfo(1) must
        ' return at least one row with FrontSystemType whenever such a bill is present.
        propTable = getProp.PropertyInfo(1, objCnn)
        ' Header is the doc type 8 header in the report language and serves as the receipt head
        ' for back-and-front bills of a DocType other than 35 when no running value applies.
        DocTypeDT = getInfo.GetDocType(1, 0, 8, LangID, objCnn)
        If DocTypeDT.Rows.Count > 0 AndAlso Not IsDBNull(DocTypeDT.Rows(0)("DocumentTypeHeader")) Then
            Header = DocTypeDT.Rows(0)("DocumentTypeHeader")
        End If
        ' Looked up with LangID 1 regardless of the report language.
        Dim VoidBillDocType As DataTable = getInfo.GetDocType(1, 0, 35, 1, objCnn)
        ' With no row or a null header, PrVoidBillDocType stays "", and DocType 35 bills in a
        ' back-and-front system then get an empty receipt head.
        Dim PrVoidBillDocType As String = ""
        If VoidBillDocType.Rows.Count > 0 AndAlso Not IsDBNull(VoidBillDocType.Rows(0)("DocumentTypeHeader")) Then
            PrVoidBillDocType = VoidBillDocType.Rows(0)("DocumentTypeHeader")
        End If

        IncomeTax = 0
        ' PropertyID 29 under program type 1 and key 1 supplies the running value read below.
        ResultDT = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
        ' Only a value above 5 is kept; 5 or less, or no row, leaves IncomeTax at 0. For example,
        ' 8 makes every non-37 receipt head "Running,8", while 4 leaves the doc-type headers in
        ' use.
        If ResultDT.Rows.Count > 0 AndAlso ResultDT.Rows(0)("PropertyValue") > 5 Then
            IncomeTax = ResultDT.Rows(0)("PropertyValue")
        End If

        ' The doc type 11 header in the report language is used as the tax-invoice header. If it
        ' is empty, no tax-invoice number is looked up.
        ResultDT = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=11 AND LangID=" & LangID.ToString, objCnn)
        ' A missing DocumentType row and a null header both leave HeaderDocString empty.
        If ResultDT.Rows.Count > 0 Then
            If Not IsDBNull(ResultDT.Rows(0)("DocumentTypeHeader")) Then
                HeaderDocString = ResultDT.Rows(0)("DocumentTypeHeader")
            Else
                HeaderDocString = ""
            End If
        Else
            HeaderDocString = ""
        End If

        ' "0" is read as shop 1.
        If ShopID = "0" Then ShopID = "1"
        ' ShopIDList collects the IDs used in the IN list below.
        Dim ShopIDList As New List(Of String)
        ' Only entries that parse as integers reach the SQL text, re-rendered with the invariant
        ' culture. "1, 2,x" gives "1,2", since Integer.TryParse accepts surrounding spaces.
        If ShopID IsNot Nothing Then
            For Each ShopItem As String In ShopID.Split(","c)
                Dim ShopValue As Integer
                If Integer.TryParse(ShopItem, ShopValue) Then ShopIDList.Add(ShopValue.ToString(CultureInfo.InvariantCulture))
            Next
        End If
        ' When nothing parses, for example a ShopID of "abc" or Nothing, the list becomes "IN
        ' (NULL)", which matches no row, so the layout stays "V".
        Dim StrFilterShop As String = "Select * from ProductLevel where ProductLevelID IN (" & If(ShopIDList.Count > 0, String.Join(",", ShopIDList), "NULL") & ") AND DisplayReceiptVATableType = 2 "
        ' Only the row count of TaxResult is used.
        Dim TaxResult As DataTable = objDB.List(StrFilterShop, objCnn)
        ' "E" is chosen if any selected shop has DisplayReceiptVATableType = 2. It changes the
        ' bill footer. "V" shows service charge and other income with their VAT added, then
        ' vatable, pre-VAT and VAT rows after the payments. "E" shows them without VAT, followed
        ' by a single VAT row before the total.
        CheckCloseAndVoid = "V"
        If TaxResult.Rows.Count > 0 Then
            CheckCloseAndVoid = "E"
        End If

        Dim ExtraAmount As Double = 0
        Dim ExtraMoney As Double = 0
        ExemptOfVAT = 0D
        ' Each pass writes one bill block in this order: two header rows, an optional void note,
        ' item lines, subtotal, promotions, the after-discount total, service charge and income,
        ' the "E" VAT row, exempt VAT, total, payments, Diff and the "V" tax rows.
        For k = 0 To resultTable.Rows.Count - 1
            NoteString = NoteString & "<br>" & resultTable.Rows(k)("TransactionID").ToString & ":" & resultTable.Rows(k)("ComputerID").ToString
            ' The IDs are inserted without quotes, so the filter expects numeric ID columns; for
            ' example, bill 10 on computer 1 gives "TransactionID = 10 AND ComputerID = 1".
            Dim filterstr As String = "TransactionID = " & resultTable.Rows(k)("TransactionID").ToString & " AND ComputerID = " & resultTable.Rows(k)("ComputerID").ToString
            ' Select searches the whole BillData table and returns one row per item line of this
            ' bill.
            row = BillData.Select(filterstr)
            ' The whole block, including all summary rows, is written only when at least one row
            ' matches.
            If row.GetUpperBound(0) >= 0 Then
                ' TransactionExemptVAT is optional in BillData. When it is absent, ExemptOfVAT
                ' stays 0 and the exempt-VAT row is not written.
                If BillData.Columns.Contains("TransactionExemptVAT") Then
                    ' The value is taken from row(0) only; other item rows of the bill are not
                    ' read for it.
                    ExemptOfVAT = row(0)("TransactionExemptVAT")
                Else
                    ExemptOfVAT = 0D
                End If

                ' Only status 2 or 11 renders as a normal bill. Every other status is treated as
                ' voided: red text, plus a note with the void staff name, time and any non-blank
                ' reason.
                Select Case row(0)("TransactionStatusID")
                    Case 2, 11
                        ProductStyle = "smallText"
                        ' ProductFontName follows ProductStyle here; the item loop may switch it
                        ' to a strike-through class for single voided items.
                        ProductFontName = "smallText"
                        CancelBillText = ""
                    Case Else
                        ProductStyle = "smallRedText"
                        ProductFontName = "smallRedText"
                        ' LangData is indexed by row position, so its rows must stay in the fixed
                        ' order this report expects. The highest position read directly is 137.
                        ' Row 143 is read through GetLanguageText with an "Exempt VAT" fallback.
                        CancelBillText = LangData.Rows(110).Item(LangObj) + " " + HtmlEncodeText(row(0)("VoidBillStaffName")) + " " + LangData.Rows(132).Item(LangObj) + ": " + DateTimeUtil.FormatDateTime(CDate(row(0)("VoidTime")), "DateAndTime", LangID, objCnn)
                        ' Only a reason with visible characters adds the reason label; labels from
                        ' LangData are inserted unencoded, while the staff name and reason go
                        ' through HtmlEncodeText.
                        If Trim(row(0)("VoidReason")) <> "" Then
                            CancelBillText += " " + LangData.Rows(133).Item(LangObj) + ": " + HtmlEncodeText(row(0)("VoidReason"))
                        End If
                End Select

                ' Resetting ReceiptHead per bill keeps a previous bill's header from carrying over
                ' when the row's header is null.
                Dim ReceiptHead As String = ""
                ' DocType 37 always uses the row's own header. For other bills, a property 29
                ' value above 5 gives "Running," plus that value. Without it, a front-only system
                ' uses the row's header. Any other system uses the doc type 35 header for DocType
                ' 35 and the doc type 8 header for the rest.
                If row(0)("DocType") = 37 Then
                    ' A null header on a DocType 37 bill leaves ReceiptHead as "".
                    If Not IsDBNull(row(0)("DocumentTypeHeader")) Then ReceiptHead = row(0)("DocumentTypeHeader")
                Else
                    '-- ReceiptType
                    If propTable.Rows(0)("FrontSystemType") = 1 Then 'Front Only
                        If IncomeTax > 5 Then
                            ' For example, an IncomeTax of 8 gives "Running,8", which
                            ' GetReceiptHeader receives in place of a doc-type header.
                            ReceiptHead = "Running," & IncomeTax.ToString
                        Else
                            If Not IsDBNull(row(0)("DocumentTypeHeader")) Then ReceiptHead = row(0)("DocumentTypeHeader")
                        End If
                    Else 'Back and Front
                        If IncomeTax > 5 Then
                            ReceiptHead = "Running," & IncomeTax.ToString
                        Else
                            ' The back-and-front branch ignores the row's own header and chooses
                            ' between the two doc-type headers loaded before the loop.
                            If row(0)("DocType") = 35 Then
                                ReceiptHead = PrVoidBillDocType
                            Else
                                ReceiptHead = Header
                            End If
                        End If
                    End If
                End If

                ' A receipt number needs ID, month and year. If any one is null, "-" is shown.
                If IsDBNull(row(0)("ReceiptID")) Or IsDBNull(row(0)("ReceiptMonth")) Or IsDBNull(row(0)("ReceiptYear")) Then
                    ReceiptNumber = "-"
                Else
                    ' GetReceiptHeader takes the head followed by year, month and ID, in that
                    ' order.
                    ReceiptNumber = FormatDocNumber.GetReceiptHeader(ReceiptHead, row(0)("ReceiptYear"), row(0)("ReceiptMonth"), row(0)("ReceiptID"))
                End If

                ' The tax-invoice number comes from the first FullTaxData row linked through
                ' LinkTransactionID/LinkComputerID. It is shown in parentheses after the receipt
                ' number.
                If HeaderDocString <> "" Then
                    ' The link columns hold the sale bill's IDs, so the tax invoice is found
                    ' through the sale rather than by its own TransactionID.
                    filterstr = "LinkTransactionID = " & resultTable.Rows(k)("TransactionID").ToString & " AND LinkComputerID = " & resultTable.Rows(k)("ComputerID").ToString
                    IncomeRow = FullTaxData.Select(filterstr)
                    If IncomeRow.GetUpperBound(0) >= 0 Then
                        Dim FullTaxHeader As String
                        If Not IsDBNull(IncomeRow(0)("DocumentTypeHeader")) Then
                            FullTaxHeader = IncomeRow(0)("DocumentTypeHeader")
                        Else
                            FullTaxHeader = ""
                        End If
                        ' The number keeps a leading and trailing space and is appended straight
                        ' after ReceiptNumber; a null FullTaxHeader is passed as "".
                        ReturnDocNumber = " (" & FormatDocNumber.GetReceiptHeader(FullTaxHeader, IncomeRow(0)("ReceiptYear"), IncomeRow(0)("ReceiptMonth"), IncomeRow(0)("ReceiptID")) & ") "
                    Else
                        ' Without a linked FullTaxData row the suffix is empty and the receipt
                        ' number stands alone.
                        ReturnDocNumber = ""
                    End If
                Else
                    ReturnDocNumber = ""
                End If

                ' A blank member name shows the label with "-" so the member cell is never empty.
                If Trim(row(0)("MemberName")) <> "" Then
                    MemberInfo = LangData.Rows(111).Item(LangObj) + ": " + HtmlEncodeText(row(0)("MemberName"))
                Else
                    MemberInfo = LangData.Rows(111).Item(LangObj) + ": -"
                End If

                ' TableName is reset per bill; the "Table: " prefix is fixed English text, not
                ' taken from LangData.
                TableName = ""
                If Not IsDBNull(row(0)("TableName")) Then
                    TableName = "Table: " + HtmlEncodeText(row(0)("TableName"))
                End If

                ' The grey background marks the first row of each bill block.
                ShowAllNotes = ShowAllNotes.Append("<tr bgColor=""#ebebeb"">")

                ' Header row: receipt number, tax-invoice number and sale date on the left, member
                ' on the right.
                ShowAllNotes = ShowAllNotes.Append("<td colspan=""4"" align=""left"" class=""" + ProductStyle + """>" + LangData.Rows(18).Item(LangObj) + " " + ReceiptNumber + ReturnDocNumber + " : " + LangData.Rows(136).Item(LangObj) + " " + DateTimeUtil.FormatDateTime(CDate(row(0)("SaleDate")), "DateOnly", LangID, objCnn) + "</td>")

                ' The member cell spans CountColspan, so this row totals 4 + CountColspan columns,
                ' the same as an item line with its optional three cells.
                ShowAllNotes = ShowAllNotes.Append("<td colspan=""" & CountColspan.ToString & """ align=""right"" class=""" & ProductStyle & """>" & MemberInfo & "</td>")

                ShowAllNotes = ShowAllNotes.Append("</tr>")

                ' The second header row uses the same split: four columns on the left and
                ' CountColspan on the right.
                ShowAllNotes = ShowAllNotes.Append("<tr>")

                ' Second header line: paid time, table, sale mode and customer count.
                STableHead = LangData.Rows(137).Item(LangObj) + " " + DateTimeUtil.FormatDateTime(CDate(row(0)("PaidTime")), "DateAndTime", LangID, objCnn) + ": " & TableName + " [" + HtmlEncodeText(row(0)("TransactionSaleModeName")) + "] : " & LangData.Rows(21).Item(LangObj) & " " & row(0)("NoCustomer")
                ' STableHead is rebuilt for each bill; NoCustomer is appended as its plain text
                ' value.
                ShowAllNotes = ShowAllNotes.Append("<td colspan=""4"" align=""left"" class=""" & ProductStyle & """>" & STableHead & "</td>")

                ' The "Cashier: " label is fixed text; the name is encoded.
                ShowAllNotes = ShowAllNotes.Append("<td colspan=""" + CountColspan.ToString + """ align=""right"" class=""" + ProductStyle + """>" + "Cashier: " + HtmlEncodeText(row(0)("CashierName")) + "</td>")
                ShowAllNotes = ShowAllNotes.Append("</tr>")

                ' CancelBillText is non-blank only for bills whose status is neither 2 nor 11,
                ' since that case sets it to "".
                If Trim(CancelBillText) <> "" Then
                    'Void Message
                    ShowAllNotes = ShowAllNotes.Append("<tr>")
                    ' The void note spans 4 + CountColspan columns.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""" & (4 + CountColspan).ToString & """ align=""left"" class=""" & ProductStyle & """>" & CancelBillText & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("</tr>")
                End If

                ' Item lines are numbered from 1 in the order Select returned them for this bill.
                For LineNumber = 0 To row.GetUpperBound(0) 'Bill Detail
                    ' StrStatus is cleared for each line so a void-item name shows only on its own
                    ' line.
                    StrStatus = ""
                    ' Status is read per row. In Case Else only ProductStyle changes;
                    ' ProductFontName keeps what the bill-level choice or the previous line set.
                    Select Case row(LineNumber)("TransactionStatusID")
                        Case 2, 11
                            ' Both classes are reset at the start of each normal line, so a
                            ' struck-through voided item never passes its style to the next line.
                            ProductStyle = "smallText"
                            ProductFontName = "smallText"

                            ' Order status 3 or 4 on a normal bill strikes through the product
                            ' cells and puts the void-item staff name in the status cell.
                            If row(LineNumber)("OrderStatusID") = 3 Or row(LineNumber)("OrderStatusID") = 4 Then
                                ProductStyle = "smallRedText"
                                ProductFontName = "smallRedTextStrike"
                                ' The status text reuses the LangData row 110 label from the
                                ' void-bill note, followed by the encoded staff name.
                                StrStatus = LangData.Rows(110).Item(LangObj) + " " + HtmlEncodeText(row(LineNumber)("VoidItemStaffName"))
                            End If

                        Case Else
                            ProductStyle = "smallRedText"
                    End Select

                    ' The per-line letter comes from VATType: 1 gives "V", 2 gives "E", and any
                    ' other value, including 0, gives "N". It is independent of the bill layout
                    ' letter.
                    If row(LineNumber)("VATType") = 1 Then
                        VATType = "V"
                    Else
                        If row(LineNumber)("VATType") = 2 Then
                            VATType = "E"
                        Else
                            VATType = "N"
                        End If
                    End If

                    ShowAllNotes = ShowAllNotes.Append("<tr>")
                    ' The first cell shows the position, e.g. "1)" for the first item.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & (LineNumber + 1).ToString & ")</td>")
                    ' ProductCode uses ProductStyle, so it is red for a voided item but never
                    ' struck.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" + ProductStyle + """>" + HtmlEncodeText(row(LineNumber)("ProductCode")) + "</td>")

                    ' Negative ProductSetType marks a set component. It is indented, with the
                    ' quantity folded into the name, and the quantity cell is left empty. For
                    ' example, amount 2 of "Rice" shows as "2xRice**", with the 2 formatted by
                    ' QtyFormat.
                    If row(LineNumber)("ProductSetType") < 0 Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" + ProductStyle + """>&nbsp;&nbsp;&nbsp;&nbsp;" + CDbl(row(LineNumber)("Amount")).ToString(FormatObject.QtyFormat, ci) + "x" + HtmlEncodeText(row(LineNumber)("SaleModeProductName")) + "**</td>")
                    Else
                        ' Regular product names use ProductFontName and so are struck for a voided
                        ' item, while set component names use ProductStyle and are never struck.
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" + ProductFontName + """>" + HtmlEncodeText(row(LineNumber)("SaleModeProductName")) + "</td>")
                    End If


                    ' Price, quantity and line total use ProductFontName, so they are struck
                    ' together with the name.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductFontName & """>" & CDbl(row(LineNumber)("Price")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")

                    If row(LineNumber)("ProductSetType") < 0 Then
                        ' The empty cell keeps the column count at eight, or eleven, for a set
                        ' component.
                        ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductFontName & """></td>")
                    Else
                        ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductFontName & """>" & CDbl(row(LineNumber)("Amount")).ToString(FormatObject.QtyFormat, ci) & "</td>")
                    End If

                    ' The line total is computed here as Price × Amount and not read from a stored
                    ' total. For example, 45.50 × 2 shows 91.00.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductFontName & """>" & CDbl(row(LineNumber)("Price") * row(LineNumber)("Amount")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")

                    ' The VAT letter and status cells use ProductStyle, so they are red but not
                    ' struck for a voided item.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """>" & VATType & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """>" & StrStatus & "</td>")

                    ' These three cells fill the columns that a CountColspan of 7 adds to the
                    ' header rows.
                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" + ProductStyle + """>" + HtmlEncodeText(row(LineNumber)("OrderComputerName")) + "</td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" + ProductStyle + """>" + HtmlEncodeText(row(LineNumber)("OrderStaffName")) + "</td>")
                        ' Only the time part of SubmitOrderDateTime is shown.
                        ShowAllNotes = ShowAllNotes.Append("<td align=""center"" class=""" & ProductStyle & """>" & DateTimeUtil.FormatDateTime(CDate(row(LineNumber)("SubmitOrderDateTime")), "TimeOnly", LangID, objCnn) & "</td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")
                Next

                ' The item loop may have switched ProductStyle to red for a voided line. This
                ' resets it from the bill's own status so the summary rows are red only for a
                ' voided bill.
                Select Case row(0)("TransactionStatusID")
                    Case 2, 11
                        ProductStyle = "smallText"
                    Case Else
                        ProductStyle = "smallRedText"
                End Select

                ShowAllNotes = ShowAllNotes.Append("<tr>")
                ' The label spans the number, code, name and price columns, so the two values land
                ' under the quantity and line-total columns.
                ShowAllNotes = ShowAllNotes.Append("<td colspan=""4"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(22).Item(LangObj) + "</td>")
                ' The subtotal row puts ReceiptTotalAmount in the quantity column and
                ' ReceiptProductRetailPrice in the total column.
                ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("ReceiptTotalAmount")).ToString(FormatObject.QtyFormat, ci) & "</td>")
                ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("ReceiptProductRetailPrice")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                ' Two empty cells fill the VAT and status columns.
                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                ' This pads to the 11-column width; the same three empty cells follow each summary
                ' row below.
                If ShowSubmitOrderDetail Then
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                End If
                ShowAllNotes = ShowAllNotes.Append("</tr>")


                ' filterstr is rebuilt because the tax-invoice lookup may have replaced it with a
                ' link filter.
                filterstr = "TransactionID = " & resultTable.Rows(k)("TransactionID").ToString & " AND ComputerID = " & resultTable.Rows(k)("ComputerID").ToString
                ' Each promotion row is matched to its coupons by PriceGroupID within the same
                ' bill.
                IncomeRow = PromotionData.Select(filterstr)
                ' Total_Discount starts at 0 for each bill and sums TotalDiscount over its
                ' promotion rows.
                Total_Discount = 0
                ' One row is written per promotion row of this bill; with none, the loop body
                ' never runs and Total_Discount stays 0.
                For LineNumber = 0 To IncomeRow.GetUpperBound(0)

                    ' Adding PriceGroupID limits the coupons to the ones tied to this promotion.
                    filterstr = "TransactionID = " & resultTable.Rows(k)("TransactionID").ToString & " AND ComputerID = " & resultTable.Rows(k)("ComputerID").ToString & " AND PriceGroupID=" & IncomeRow(LineNumber)("PriceGroupID").ToString
                    CouponRow = CouponData.Select(filterstr)
                    ' Both strings are reset per promotion, so coupon numbers and the authorizer
                    ' from one promotion never carry into the next.
                    CouponName = ""
                    strName = ""
                    For j = 0 To CouponRow.GetUpperBound(0)
                        ' Coupons with ReuseCoupon = 1 are not listed by number. A null
                        ' CouponNumber is overwritten with "" in the caller's CouponData row.
                        If CouponRow(j)("ReuseCoupon") <> 1 Then
                            If IsDBNull(CouponRow(j)("CouponNumber")) Then CouponRow(j)("CouponNumber") = ""
                            ' Non-empty numbers are joined with commas, e.g. numbers "A1" and "B2"
                            ' give "A1,B2".
                            If CouponRow(j)("CouponNumber") <> "" Then

                                If CouponName = "" Then
                                    CouponName = CouponRow(j)("CouponNumber")
                                Else
                                    CouponName += "," + CouponRow(j)("CouponNumber")
                                End If
                            End If
                        End If

                        ' AuthorizeStaff is optional in CouponData. If several coupons carry it,
                        ' the last non-null one is the name shown.
                        If CouponData.Columns.Contains("AuthorizeStaff") AndAlso Not IsDBNull(CouponRow(j)("AuthorizeStaff")) Then
                            strName = " (Authorized By:" + HtmlEncodeText(CouponRow(j)("AuthorizeStaff")) + ")"
                        End If
                    Next

                    ' Remark is cleared per promotion, so a percent shown for one promotion does
                    ' not repeat on the next.
                    Remark = ""
                    ' The percent is shown only when above 0, using CurrencyFormat plus "%". For
                    ' example, 10 gives " 10.00%" under a two-decimal currency format.
                    If IncomeRow(LineNumber)("OtherPercentDiscount") > 0 Then Remark = " " & CDbl(IncomeRow(LineNumber)("OtherPercentDiscount")).ToString(FormatObject.CurrencyFormat, ci) & "%"
                    ShowAllNotes = ShowAllNotes.Append("<tr>")
                    ' The name cell spans five columns, so the discount lands in the line-total
                    ' column; the percent and authorizer are appended after the encoded name.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + HtmlEncodeText(IncomeRow(LineNumber)("PromotionName")) _
                                                       + Remark + strName + "</td>")
                    ' TotalDiscount is shown with the sign it is stored with.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(IncomeRow(LineNumber)("TotalDiscount")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ' Coupon numbers go in the status column and are encoded as one string here,
                    ' since they were joined unencoded.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """>" & HtmlEncodeText(CouponName) & "</td>")
                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")

                    ' This sum only decides whether the after-discount row appears; zero or a
                    ' negative total hides it. The amount shown there is ReceiptProductRetailPrice
                    ' − ReceiptDiscount, e.g. 500 − 50 = 450.
                    Total_Discount += IncomeRow(LineNumber)("TotalDiscount")

                Next
                ' Only a positive sum shows the after-discount row.
                If Total_Discount > 0 Then
                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ' LangData row 24 supplies the label.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(24).Item(LangObj) + "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("ReceiptProductRetailPrice") - row(0)("ReceiptDiscount")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")
                End If

                'Income
                filterstr = "TransactionID = " & resultTable.Rows(k)("TransactionID").ToString & " AND ComputerID = " & resultTable.Rows(k)("ComputerID").ToString
                ' IncomeRow now holds this bill's IncomeData rows, used by both layouts below.
                IncomeRow = IncomeData.Select(filterstr)
                ExtraAmount = 0
                ExtraMoney = 0

                ' The two branches differ in whether VAT is added to service charge and income,
                ' and in the extra VAT row of the "E" branch.
                If CheckCloseAndVoid = "V" Then

                    ' A service charge of 0 or less writes no row.
                    If row(0)("ServiceCharge") > 0 Then
                        'ServiceCharge
                        ShowAllNotes = ShowAllNotes.Append("<tr>")
                        ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(135).Item(LangObj) + "</td>")
                        ' In the "V" layout, service charge includes its VAT, e.g. 50 + 3.50 =
                        ' 53.50.
                        ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("ServiceCharge") + row(0)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                        If ShowSubmitOrderDetail Then
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        End If
                        ShowAllNotes = ShowAllNotes.Append("</tr>")
                    End If

                    ' An empty IncomeData skips the loop; when rows exist only for other bills,
                    ' the match array is empty and the loop runs zero times.
                    If IncomeData.Rows.Count > 0 Then
                        For LineNumber = 0 To IncomeRow.GetUpperBound(0)
                            ShowAllNotes = ShowAllNotes.Append("<tr>")
                            ' compColumnName is checked once before the loop and applies to every
                            ' income row of every bill.
                            If compColumnName Then
                                ShowAllNotes = ShowAllNotes.Append("<td colspan=""4"" align=""right"" class=""" + ProductStyle + """>" + HtmlEncodeText(IncomeRow(LineNumber)("IncomeName")) + "</td>")
                                ' IncomeAmount is a count and is formatted with QtyFormat, not
                                ' CurrencyFormat.
                                ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(IncomeRow(LineNumber)("IncomeAmount")).ToString(FormatObject.QtyFormat, ci) & "</td>")
                            Else
                                ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + HtmlEncodeText(IncomeRow(LineNumber)("IncomeName")) + "</td>")
                            End If

                            ' Other income also includes its VAT in the "V" layout.
                            ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(IncomeRow(LineNumber)("Income") + IncomeRow(LineNumber)("IncomeVAT")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                            If ShowSubmitOrderDetail Then
                                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            End If
                            ShowAllNotes = ShowAllNotes.Append("</tr>")
                        Next
                    End If
                Else
                    ' In the "E" layout the service charge is shown without ServiceChargeVAT, e.g.
                    ' 50 stays 50.00.
                    If row(0)("ServiceCharge") > 0 Then
                        'ServiceCharge
                        ShowAllNotes = ShowAllNotes.Append("<tr>")
                        ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(135).Item(LangObj) + "</td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("ServiceCharge")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                        If ShowSubmitOrderDetail Then
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        End If
                        ShowAllNotes = ShowAllNotes.Append("</tr>")
                    End If
                    ' These are the same income rows as in the "V" branch, shown without
                    ' IncomeVAT.
                    If IncomeData.Rows.Count > 0 Then
                        For LineNumber = 0 To IncomeRow.GetUpperBound(0)
                            ShowAllNotes = ShowAllNotes.Append("<tr>")
                            If compColumnName Then
                                ShowAllNotes = ShowAllNotes.Append("<td colspan=""4"" align=""right"" class=""" + ProductStyle + """>" + HtmlEncodeText(IncomeRow(LineNumber)("IncomeName")) + "</td>")
                                ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(IncomeRow(LineNumber)("IncomeAmount")).ToString(FormatObject.QtyFormat, ci) & "</td>")
                            Else
                                ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + HtmlEncodeText(IncomeRow(LineNumber)("IncomeName")) + "</td>")
                            End If

                            ' This shows Income alone, e.g. 100 with IncomeVAT 7 shows 100.00 here
                            ' but 107.00 in the "V" layout.
                            ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(IncomeRow(LineNumber)("Income")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                            If ShowSubmitOrderDetail Then
                                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                            End If
                            ShowAllNotes = ShowAllNotes.Append("</tr>")
                        Next
                    End If

                    ' This VAT row is written for every bill in the "E" layout, even when
                    ' TransactionVAT is 0.
                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ' VATPercent is shown as stored with "%" appended, e.g. "7%".
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(73).Item(LangObj) + " " + row(0)("VATPercent").ToString + "%</td>")

                    ' TransactionVAT from row(0) is the same value the "V" layout shows in its
                    ' last row.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")

                End If
                ' The exempt amount is shown negated in both layouts, e.g. 12.50 shows as -12.50.
                If ExemptOfVAT <> 0D Then
                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" & ProductStyle & """>" & BackOfficeReport.GetLanguageText(LangData, 143, LangObj, "Exempt VAT") & "</td>")

                    ' ExemptOfVAT is a Decimal, so the negation is exact before formatting.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & (-ExemptOfVAT).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")

                End If
                ' The total row is written for every bill, voided or not, in the bill's color.
                ShowAllNotes = ShowAllNotes.Append("<tr>")

                ' LangData row 40 supplies the label.
                ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(40).Item(LangObj) + "</td>")

                ' The bill total is ReceiptSalePrice, written before the payments so the Diff row
                ' can be compared against it.
                ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("ReceiptSalePrice")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                If ShowSubmitOrderDetail Then
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                End If
                ShowAllNotes = ShowAllNotes.Append("</tr>")

                filterstr = "TransactionID = " & resultTable.Rows(k)("TransactionID").ToString & " AND ComputerID = " & resultTable.Rows(k)("ComputerID").ToString
                ' IncomeRow now holds this bill's PaymentData rows, with one output row each.
                IncomeRow = PaymentData.Select(filterstr)

                'paid
                For LineNumber = 0 To IncomeRow.GetUpperBound(0)
                    ' Both strings are cleared per payment, so card details or a payer name never
                    ' carry to the next row.
                    StrStatus = ""
                    SmartCardStatus = ""
                    ' A SmartCardType that is non-zero and differs from PayTypeID appends the
                    ' previous pay type name after the pay type.
                    If IncomeRow(LineNumber)("PayTypeID") <> IncomeRow(LineNumber)("SmartCardType") And IncomeRow(LineNumber)("SmartCardType") <> 0 Then
                        If Not IsDBNull(IncomeRow(LineNumber)("PreviousTypeName")) Then
                            ' The previous type name follows a ": " separator after the pay type;
                            ' a null name adds nothing.
                            SmartCardStatus += ": " & HtmlEncodeText(IncomeRow(LineNumber)("PreviousTypeName"))
                        End If
                    End If

                    ' TypeID 2 is shown with card details: type, number, bank, and ChequeNumber as
                    ' the approve code. A null CreditCardNo is replaced with "" and trimmed in the
                    ' caller's PaymentData row. The number goes through
                    ' DisplayCreditCardNumberInReport before encoding.
                    If IncomeRow(LineNumber)("TypeID") = 2 Then
                        If IsDBNull(IncomeRow(LineNumber)("CreditCardNo")) Then IncomeRow(LineNumber)("CreditCardNo") = ""
                        IncomeRow(LineNumber)("CreditCardNo") = Trim(IncomeRow(LineNumber)("CreditCardNo"))
                        ' The text contains "<BR>" markup, so each field is encoded on its own
                        ' instead of encoding SmartCardStatus as a whole.
                        SmartCardStatus += "<BR>(" + HtmlEncodeText(IncomeRow(LineNumber)("CreditCardTypeName")) + "; No: " & HtmlEncodeText(DisplayCreditCardNumberInReport(CStr(IncomeRow(LineNumber)("CreditCardNo")))) & "; Bank:" + HtmlEncodeText(IncomeRow(LineNumber)("CreditCardBankName")) + "; Approve Code: " + HtmlEncodeText(IncomeRow(LineNumber)("ChequeNumber")) + ")"
                    Else
                        ' Payment types other than 2 show PaidByName in the status cell.
                        If Trim(IncomeRow(LineNumber)("PaidByName")) <> "" Then
                            ' The payer name goes to the status column instead of the name cell.
                            StrStatus = "" + HtmlEncodeText(IncomeRow(LineNumber)("PaidByName"))
                        End If
                    End If

                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ' PayType is encoded here, while SmartCardStatus is appended as is because its
                    ' parts were encoded when it was built.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + HtmlEncodeText(IncomeRow(LineNumber)("PayType")) + SmartCardStatus + "</td>")
                    ' Amount is shown as stored, with one row per payment in the order Select
                    ' returned them.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(IncomeRow(LineNumber)("Amount")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ' The status column carries the payer name; it stays empty for card payments.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """>" & StrStatus & "</td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")
                Next


                'Diff
                If row(0)("ReceiptSalePrice") <> row(0)("ReceiptPayPrice") Then
                    ' Diff is ReceiptPayPrice − ReceiptSalePrice and appears only when the two
                    ' differ. For example, paying 1000 on 980 shows 20.00.
                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ' The "Diff" label is fixed text, not taken from LangData.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" & ProductStyle & """>Diff</td>")

                    ' An underpayment gives a negative value, e.g. paying 950 on 980 shows -30.00.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("ReceiptPayPrice") - row(0)("ReceiptSalePrice")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")
                End If

                ' The "V" layout writes its three tax rows after the payments and Diff, unlike the
                ' single VAT row of the "E" layout, which comes before the total.
                If CheckCloseAndVoid = "V" Then
                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ' LangData row 29 labels the vatable amount.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(29).Item(LangObj) + "</td>")

                    ' TransactionVatable is shown as stored; it is also the base for the pre-VAT
                    ' row that follows.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("TransactionVatable")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")

                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ' LangData row 134 labels the pre-VAT row.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(134).Item(LangObj) + "</td>")

                    ' The pre-VAT amount is vatable minus VAT, e.g. 107 − 7 = 100.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("TransactionVatable") - row(0)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")


                    ShowAllNotes = ShowAllNotes.Append("<tr>")

                    ' VATPercent is divided by 100 before PercentFormat is applied, e.g. 7 becomes
                    ' 0.07; a .NET percent pattern multiplies it back and adds the sign, whereas
                    ' the "E" layout appends "%" to the raw value.
                    ShowAllNotes = ShowAllNotes.Append("<td colspan=""5"" align=""right"" class=""" + ProductStyle + """>" + LangData.Rows(30).Item(LangObj) + " " + CDbl(row(0)("VATPercent") / 100).ToString(FormatObject.PercentFormat, ci) + "</td>")

                    ' The VAT amount row ends the bill block in the "V" layout.
                    ShowAllNotes = ShowAllNotes.Append("<td align=""right"" class=""" & ProductStyle & """>" & CDbl(row(0)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")

                    If ShowSubmitOrderDetail Then
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                        ShowAllNotes = ShowAllNotes.Append("<td align=""left"" class=""" & ProductStyle & """></td>")
                    End If
                    ShowAllNotes = ShowAllNotes.Append("</tr>")
                End If
            End If
        Next
        ' Closes the table the caller opened, even when no bills were written.
        ShowAllNotes = ShowAllNotes.Append("</table>")

        ' ResultString receives the HTML of all bills plus the closing tag; the caller reads the
        ' report through this ByRef parameter.
        ResultString = ShowAllNotes.ToString
    End Function

    ''' <summary>
    ''' Returns "" for Nothing or DBNull; other values are HTML-encoded from their ToString text.
    ''' </summary>
    Private Shared Function HtmlEncodeText(ByVal Value As Object) As String
        ' Nothing and DBNull both give "", so null database fields print as empty cells instead of
        ' failing on ToString.
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        ' WebUtility.HtmlEncode turns characters such as <, > and & into entities, e.g. "A&B"
        ' becomes "A&amp;B", so stored text cannot add markup to the report.
        Return System.Net.WebUtility.HtmlEncode(Value.ToString())
    End Function
End Class
