Imports System.Data.SqlClient
Imports System.Globalization
Imports POSMySQL.GlobalFunctions
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeLanguage.multiLanguage
Imports POSBackOfficeReport.POSReportControl
Imports RMFO = ReportModule.FollowOrderBy
Imports pRoMiSeProgramProperty
Imports POSBackOfficeReport.POSReport
Imports POSDBSQLFront.CDBUtil
Imports POSBackOfficeReport.Constant
Imports Newtonsoft.Json
Imports PreGenDataSQL
Imports ReportModule.CSVExportFunc
Imports ReportModule.GenReports
Imports pRoMiSeUtil
Imports System.Text

Partial Public Class GenReports

    ''' <summary>
    ''' Builds one output row per transaction in dtTable, with one text column per product group in
    ''' ColumnData followed by the discount, sale, service charge, VAT and per-guest columns. Money
    ''' values are stored as strings already formatted with FormatObject.CurrencyFormat. A new row
    ''' starts only when TransactionKey differs from the previous row's key, so dtTable must keep
    ''' each transaction's rows next to each other. Rows with the same key that are split apart
    ''' produce a second output row for that transaction. The finished table is added to
    ''' ResultDataSet together with ColumnData and the shop row.
    ''' </summary>
    Function MelvilorByGroupOutput(ByRef ResultDataSet As DataSet, ShopID As Integer, StartDate As String, EndDate As String, ColumnData As DataTable, dtTable As DataTable, PayTypeList As DataTable, PayTypeData As DataTable, LangID As Integer, objCnn As MySqlConnection) As String
        Dim EndCashCard As String
        Dim strOutputFormat As String
        Dim strTempValue As String
        Dim strTempData As String
        Dim strDiscountFieldName As String
        Dim strTransactionCode As String
        Dim strDisplayReceiptVATableType As String
        Dim strShopCode As String
        Dim dblRetailPrice As Double
        Dim strSQLStatement As String
        Dim dtFormat As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every currency string written into OutputTable below is formatted with this culture, so
        ' its decimal and group separators decide how the report's numbers look.
        Dim objCultureInfo As CultureInfo = New CultureInfo(FormatObject.CultureString)
        Dim objPreference As BackOfficeClass.Configuration.CPreferences
        Dim objProductDept As BackOfficeClass.Configuration.CProductDept
        Dim objCategory As BackOfficeClass.Configuration.CCategory
        Dim objTaxPrefix As BackOfficeClass.Configuration.CTax
        Dim objData As DataTable
        Dim objData2 As DataTable
        Dim objShop As DataTable
        Dim objFormatData As DataTable
        Dim intLenShopID As Integer
        Dim intBarIndex As Integer
        Dim intTransactionIndex As Integer
        Dim intCount As Integer
        Dim intCount2 As Integer
        Dim intNumberOfColumn As Integer
        Dim intColumnIndex As Integer
        Dim intProductGroupID As Integer
        Dim intRowCount As Integer
        Dim intIndex As Integer
        Dim intLoop As Integer
        Dim sbOutput As New StringBuilder()

        Dim dblTempRetailPrice As Double
        Dim dblTotalSales As Double
        Dim dblTotalVatable As Double
        Dim dblTotalVAT As Double
        Dim dblTotalDiscount As Double
        Dim dblTotalSC As Double
        Dim dblQty As Double
        Dim dblTotalDepartmentSale As Double
        Dim dblTotalServicePrice As Double
        Dim dblTotalServiceLessVatable As Double
        Dim dblTotalServiceVAT As Double
        Dim dblTotalServiceDiscount As Double
        Dim dblTotalServiceNet As Double
        Dim dblTotalServiceTotalSC As Double
        Dim dblTempTotalQuantity As Double
        Dim dblTempTotalSale As Double
        Dim dblTempQuantity As Double
        Dim dblTempSale As Double
        Dim dblTempLessVatable As Double
        Dim dblTempVAT As Double
        Dim dblTempDiscount As Double = 0
        Dim dblTempTotalSC As Double
        Dim dblTotalPayAmount As Double
        Dim dblTotalChangeAmount As Double
        Dim dblTotalPayCur As Double
        Dim dblTotalAmountBeforeVAT As Double
        Dim dblExchangeRate As Double
        Dim dblTransactionTotalAmount As Double
        Dim dblTransactionDiscountAmount As Double
        Dim dblTransactionVoidAmount As Double
        Dim dblFoodAndBev As Double
        Dim dblMinibar As Double
        Dim dblTotalVatFoodAndBev As Double
        Dim dblTotalVatMinibar As Double
        Dim dblTotalVAT_FoodAndBev As Double
        Dim dblTotalVAT_Minibar As Double
        Dim dblTotalSC_FoodAndBev As Double
        Dim dblTotalSC_Minibar As Double
        Dim dblTotalDiscount_FoodAndBev As Double
        Dim dblTotalDiscount_Minibar As Double
        Dim dblTotalSales_FoodAndBev As Double
        Dim dblTotalSales_Minibar As Double

        Dim bolIncVAT As Boolean
        Dim bolIncVatable As Boolean
        Dim bolHasDisPercent As Boolean
        Dim AutoServiceCharge As Boolean

        Dim dblSumX() As Double
        Dim dblSumY() As Double
        Dim intSaleTypeID() As Integer
        Dim dblPPDSalesPercent() As Double
        Dim dblColumnSale() As Double
        Dim dblColumnNonVoid() As Double
        Dim dtReceiptTax As DataTable
        Dim InvoiceDate As String
        Dim dblTranNetAmount As Double
        Dim dblTemp1 As Double
        Dim dblTranCashCardDeduct As Double
        Dim dblSumTotalData() As Double
        Dim dblSumTotalY() As Double
        Dim TempNetAmount As Double

        Dim dblTotalGrossAmount As Double
        Dim strEmpID As String


        Dim dblTempGrossAmount As Double
        Dim dblTotalSC_PerTran As Double
        Dim strProductDeptID As String
        Dim dblProductDiscount As Double
        Dim dblSC_FoodAndBev_PerTran As Double
        Dim dblSC_Minibar_PerTran As Double
        Dim DocType As String


        Dim dblTotalDropAmount As Double
        Dim dblTotalRemainAmount As Double
        Dim dblReceiptDiscountAmount As Double
        Dim dblTotalNetAmount As Double
        Dim dblTotalGrossSale As Double
        Dim dblTotalGrossSaleNonVat As Double
        Dim dblTotalGrandTotalSale As Double
        Dim dblTotalGrandTotalSaleNonVat As Double
        Dim dblTotalGrandTotalSaleMinusCoupon As Double
        Dim dblTotalGrandTotalSaleMinusCouponNonVat As Double
        Dim dblTotalMemberCardAmount As Double
        Dim dblTotalMarketing As Double
        Dim dblTotalAirportTax As Double
        Dim dblTotalPrepaid As Double
        Dim dblTotalL1 As Double
        Dim dblTotalL2 As Double

        Dim dblTotalChangeCur As Double
        Dim dblTotalPrepaidAmt As Double
        Dim dblCurRetailPrice As Double
        Dim dblCurServicePrice As Double
        Dim strCurrentGuest As String
        Dim intCount3 As Integer
        Dim dblSumData As Double
        Dim ComputerName As String
        Dim strTransaction As String
        Dim strCurrentTransaction As String
        Dim intGroupOrdering As Integer
        Dim intTempGroupOrdering As Integer
        Dim Code As String
        Dim GrandTotalSaleNonVatCase As Boolean
        Dim GrandTotalSaleMinusCouponNonVatCase As Boolean

        Dim dblTotalSales_Backup As Double
        Dim dblTotalDiscount_Backup As Double
        Dim dblTotalVAT_Backup As Double

        Dim dblTotalVoidAmount As Double

        ' These running totals grow only from transactions with TransactionStatusID 2. Output rows
        ' for other statuses are still written but add nothing to them.
        dblTotalSales = 0
        dblTotalVatable = 0
        dblTotalVAT = 0
        dblTotalDiscount = 0
        dblTotalSC = 0
        dblTotalServicePrice = 0
        dblTotalServiceLessVatable = 0
        intRowCount = 0
        intIndex = 0
        dblTotalServiceVAT = 0
        dblTotalServiceDiscount = 0
        dblTotalServiceNet = 0
        dblTotalServiceTotalSC = 0
        dblTotalDepartmentSale = 0
        dblTempTotalQuantity = 0
        dblTempTotalSale = 0

        bolIncVAT = False
        bolHasDisPercent = False

        ReDim dblPPDSalesPercent(7)

        ' One slot per pay type. An empty PayTypeList gives ReDim(-1), which makes zero-length
        ' arrays, and the loop below then does not run.
        ReDim dblSumX(PayTypeList.Rows.Count - 1)
        ReDim dblSumY(PayTypeList.Rows.Count - 1)
        For intCount = 0 To PayTypeList.Rows.Count - 1
            dblSumX(intCount) = 0
            dblSumY(intCount) = 0
            If PayTypeList.Rows(intCount)("IsSale") = 0 Then
            End If
            ' The flag becomes True as soon as any pay type has a PrepaidDiscountPercent above 0,
            ' and nothing here sets it back to False.
            If PayTypeList.Rows(intCount)("PrepaidDiscountPercent") > 0 Then
                bolHasDisPercent = True
            End If
        Next
        ' One accumulator per ColumnData row, in the same order, so index intColumnIndex in the
        ' transaction loop points at the matching group's total.
        ReDim dblColumnSale(ColumnData.Rows.Count - 1)
        For intCount = 0 To ColumnData.Rows.Count - 1
            dblColumnSale(intCount) = 0
        Next

        ReDim dblColumnNonVoid(ColumnData.Rows.Count - 1)
        ReDim dblSumTotalData(PayTypeList.Rows.Count - 1)
        ReDim dblSumTotalY(PayTypeList.Rows.Count - 1)

        strDiscountFieldName = ""

        objCategory = New BackOfficeClass.Configuration.CCategory
        objPreference = New BackOfficeClass.Configuration.CPreferences
        objShop = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString(), objCnn)
        strDisplayReceiptVATableType = "V"
        ' A DisplayReceiptVATableType of 2 switches to "E" mode, which changes how ServiceCharge,
        ' VATable, TotalSale and GrossSale are worked out further down. AndAlso keeps an empty
        ' shop result from being indexed.
        If objShop.Rows.Count > 0 AndAlso objShop.Rows(0)("DisplayReceiptVATableType") = 2 Then
            strDisplayReceiptVATableType = "E"    'NonVatable
        End If


        objFormatData = objPreference.PropertyInfo(1, objCnn)

        objData = objCategory.GetDocType(1, 0, 8, 1, objCnn)

        If objData.Rows.Count > 0 Then
            If Not IsDBNull(objData.Rows(0)("DocumentTypeHeader")) Then
                strTempValue = objData.Rows(0)("DocumentTypeHeader")
            End If
        End If

        strTransactionCode = ""
        dblTotalGrossAmount = 0
        dblTranNetAmount = 0


        ' Without a ProductLevel row for ShopID, OutletNo is an empty string on every output row.
        strShopCode = If(objShop.Rows.Count > 0, objShop.Rows(0)("ProductLevelCode"), "")

        ' Column order sets the layout: OutletNo, SaleDate (the only DateTime column), Guest, then
        ' one GroupCode_ column per ColumnData row, then Discount, SaleAmount, ServiceCharge,
        ' TotalSale, VATable, VAT, GrossSale and AvgHead.
        Dim OutputTable As New DataTable("DataOutput")
        Dim OutputColumn As New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "OutletNo"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.DateTime")
        OutputColumn.ColumnName = "SaleDate"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "Guest"
        OutputTable.Columns.Add(OutputColumn)

        ' Column names come from ProductGroupCode. A ProductGroupID with no ProductGroup row
        ' throws on Rows(0), and two groups that share a code give the same column name, so
        ' Columns.Add throws a DuplicateNameException.
        For intCount = 0 To ColumnData.Rows.Count - 1
            objData2 = objDB.List("select * from ProductGroup where ProductGroupID=" & ColumnData.Rows(intCount)("ProductGroupID").ToString(), objCnn)
            OutputColumn = New DataColumn
            OutputColumn.DataType = Type.GetType("System.String")
            OutputColumn.ColumnName = "GroupCode_" & objData2.Rows(0)("ProductGroupCode").ToString()
            OutputTable.Columns.Add(OutputColumn)
        Next

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "Discount"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "SaleAmount"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "ServiceCharge"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "TotalSale"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "VATable"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "VAT"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "GrossSale"
        OutputTable.Columns.Add(OutputColumn)

        OutputColumn = New DataColumn
        OutputColumn.DataType = Type.GetType("System.String")
        OutputColumn.ColumnName = "AvgHead"
        OutputTable.Columns.Add(OutputColumn)

        ' Walks dtTable in its given order. The key check compares with the previous row's key, so
        ' only the first row of each run of equal keys produces an output row.
        For intTransactionIndex = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(intTransactionIndex)("TransactionKey") <> strTransactionCode Then
                Dim TempRow As DataRow
                TempRow = OutputTable.NewRow
                TempRow("OutletNo") = strShopCode
                strTempData = DateTimeUtil.FormatDateTime(dtTable.Rows(intTransactionIndex)("SaleDate"), "DateOnly")
                TempRow("SaleDate") = dtTable.Rows(intTransactionIndex)("SaleDate")
                TempRow("Guest") = dtTable.Rows(intTransactionIndex)("TotalCustomer")
                ' dblTemp and dblTempDiscount gather the retail price and discount of every
                ' matched line in this transaction. They are reset here, so nothing carries over
                ' between transactions.
                Dim dblTemp As Double = 0
                dblTempDiscount = 0
                Dim CurRow As DataRow()
                ' Select picks every row with this key from the whole of dtTable, not only the
                ' adjacent run, so all of a transaction's lines are summed here.
                strCurrentTransaction = "TransactionKey = '" + dtTable.Rows(intTransactionIndex)("TransactionKey") + "'"
                CurRow = dtTable.Select(strCurrentTransaction)
                ' For each group column, every line in the transaction with that ProductGroupID
                ' adds to dblTemp and the discount. The cell keeps only the price of the last
                ' matching line. For example, lines of 100 and 50 in one group raise dblTemp by
                ' 150 but show 50.
                For intColumnIndex = 0 To ColumnData.Rows.Count - 1
                    Dim exist As Boolean = False
                    For intCount2 = 0 To CurRow.GetUpperBound(0)
                        If ColumnData.Rows(intColumnIndex)("ProductGroupID") = CurRow(intCount2)("ProductGroupID") Then
                            If strDisplayReceiptVATableType = "V" Then
                                dblTempRetailPrice = CurRow(intCount2)("RetailPrice")
                            Else
                                dblTempRetailPrice = CurRow(intCount2)("RetailPrice")
                            End If
                            dblTemp += dblTempRetailPrice
                            dblTempDiscount += CurRow(intCount2)("TotalDiscount")

                            ' Only status 2 lines add to the per-column totals. Lines with other
                            ' statuses still add to this row's dblTemp and discount.
                            If CurRow(intCount2)("TransactionStatusID") = 2 Then
                                strTempValue = "smallText"
                                dblColumnSale(intColumnIndex) += dblTempRetailPrice
                                dblColumnNonVoid(intColumnIndex) += dblTempRetailPrice
                            Else
                                strTempValue = "smallRedText"
                            End If
                            objData2 = objDB.List("select * from ProductGroup where ProductGroupID=" & ColumnData.Rows(intColumnIndex)("ProductGroupID").ToString(), objCnn)

                            ' The test uses the transaction's running dblTemp, not this line's
                            ' price. A zero-price line therefore prints a formatted 0 once an
                            ' earlier group has added value, and shows "-" only while the running
                            ' total is still zero.
                            If dblTemp <> 0 Then
                                TempRow("GroupCode_" & objData2.Rows(0)("ProductGroupCode").ToString()) = dblTempRetailPrice.ToString(FormatObject.CurrencyFormat, objCultureInfo)
                            Else
                                TempRow("GroupCode_" & objData2.Rows(0)("ProductGroupCode").ToString()) = "-"
                            End If

                            exist = True
                        End If
                    Next
                    ' Groups with no line in this transaction get "-", so every group column is
                    ' filled on every row.
                    If Not exist Then
                        objData2 = objDB.List("select * from ProductGroup where ProductGroupID=" & ColumnData.Rows(intColumnIndex)("ProductGroupID").ToString(), objCnn)
                        TempRow("GroupCode_" & objData2.Rows(0)("ProductGroupCode").ToString()) = "-"
                    End If
                Next

                ' "V" mode: ServiceCharge includes ServiceChargeVAT, and TotalSale equals
                ' GrossSale. Example: retail 1000, discount 100, service charge 90 and service
                ' charge VAT 6.3 give SaleAmount 900, ServiceCharge 96.30, and TotalSale and
                ' GrossSale 996.30.
                If strDisplayReceiptVATableType = "V" Then
                    ' The status check uses the transaction's first dtTable row, so that row's
                    ' TransactionStatusID decides whether the whole transaction enters the running
                    ' totals.
                    If dtTable.Rows(intTransactionIndex)("TransactionStatusID") = 2 Then
                        dblTotalSales += dblTemp - dblTempDiscount
                        dblTotalVatable += dblTempDiscount

                        dblTotalSC += dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") + dtTable.Rows(intTransactionIndex)("ServiceChargeVAT") - dblTempDiscount
                        dblTotalGrossSale += dblTemp - dblTempDiscount
                        dblTotalGrandTotalSale += dblTempDiscount
                        dblTotalGrandTotalSaleMinusCoupon += dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") + dtTable.Rows(intTransactionIndex)("ServiceChargeVAT") - dblTempDiscount
                    End If
                    TempRow("Discount") = dblTempDiscount.ToString(FormatObject.CurrencyFormat, objCultureInfo)

                    TempRow("SaleAmount") = (dblTemp - dblTempDiscount).ToString(FormatObject.CurrencyFormat, objCultureInfo)

                    TempRow("ServiceCharge") = CDbl(dtTable.Rows(intTransactionIndex)("ServiceCharge") + dtTable.Rows(intTransactionIndex)("ServiceChargeVAT")).ToString(FormatObject.CurrencyFormat, objCultureInfo)

                    TempRow("TotalSale") = CDbl(dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") + dtTable.Rows(intTransactionIndex)("ServiceChargeVAT") - dblTempDiscount).ToString(FormatObject.CurrencyFormat, objCultureInfo)


                    ' In this mode VATable and VAT are copied from the transaction's stored
                    ' TransactionVATable and TransactionVAT, with no recalculation from the lines.
                    TempRow("VATable") = CDbl(dtTable.Rows(intTransactionIndex)("TransactionVATable")).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    TempRow("VAT") = CDbl(dtTable.Rows(intTransactionIndex)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    TempRow("GrossSale") = CDbl(dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") + dtTable.Rows(intTransactionIndex)("ServiceChargeVAT") - dblTempDiscount).ToString(FormatObject.CurrencyFormat, objCultureInfo)

                    ' AvgHead divides TotalSale by TotalCustomer and shows "-" for zero guests,
                    ' which also avoids dividing by zero. With the figures above and 3 guests,
                    ' 996.30 / 3 = 332.10.
                    TempRow("AvgHead") = If(CDbl(dtTable.Rows(intTransactionIndex)("TotalCustomer")) = 0, "-", CDbl((dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") + dtTable.Rows(intTransactionIndex)("ServiceChargeVAT") - dblTempDiscount) / dtTable.Rows(intTransactionIndex)("TotalCustomer")).ToString(FormatObject.CurrencyFormat, objCultureInfo))

                    dblTotalGrossAmount = dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") + dtTable.Rows(intTransactionIndex)("ServiceChargeVAT") - dblTempDiscount
                Else
                    If dtTable.Rows(intTransactionIndex)("TransactionStatusID") = 2 Then
                        dblTotalSales += dblTemp - dblTempDiscount
                        dblTotalVatable += dblTempDiscount

                        dblTotalSC += dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") - dblTempDiscount
                        dblTotalGrossSale += dblTemp - dblTempDiscount
                        dblTotalGrandTotalSale += dblTempDiscount
                        dblTotalGrandTotalSaleMinusCoupon += dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") - dblTempDiscount
                    End If

                    TempRow("Discount") = dblTempDiscount.ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    TempRow("SaleAmount") = (dblTemp - dblTempDiscount).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    TempRow("ServiceCharge") = CDbl(dtTable.Rows(intTransactionIndex)("ServiceCharge")).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    TempRow("TotalSale") = CDbl(dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") - dblTempDiscount).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    ' Example: TransactionVATable 1070 with TransactionVAT 70 shows VATable
                    ' 1000.00.
                    TempRow("VATable") = CDbl(dtTable.Rows(intTransactionIndex)("TransactionVATable") - dtTable.Rows(intTransactionIndex)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    TempRow("VAT") = CDbl(dtTable.Rows(intTransactionIndex)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    TempRow("GrossSale") = CDbl(dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") - dblTempDiscount + dtTable.Rows(intTransactionIndex)("TransactionVAT")).ToString(FormatObject.CurrencyFormat, objCultureInfo)
                    ' AvgHead here divides TotalSale, which has no VAT, not GrossSale. So 990 over
                    ' 3 guests shows 330.00.
                    TempRow("AvgHead") = If(CDbl(dtTable.Rows(intTransactionIndex)("TotalCustomer")) = 0, "-", CDbl((dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") - dblTempDiscount) / dtTable.Rows(intTransactionIndex)("TotalCustomer")).ToString(FormatObject.CurrencyFormat, objCultureInfo))
                    dblTotalGrossAmount = dblTemp + dtTable.Rows(intTransactionIndex)("ServiceCharge") - dblTempDiscount + dtTable.Rows(intTransactionIndex)("TransactionVAT")

                End If
                ' The row is added only inside the key-change block, so each run of one
                ' TransactionKey gives exactly one output row.
                OutputTable.Rows.Add(TempRow)
            End If

            ' The previous key is updated on every iteration, including rows skipped as repeats of
            ' the same transaction.
            strTransactionCode = dtTable.Rows(intTransactionIndex)("TransactionKey")
        Next
        OutputTable.TableName = "DataOutput"
        ' ResultDataSet receives DataOutput, GroupData and ProductLevel in that order. If a table
        ' with one of these names is already in the set, Tables.Add throws a
        ' DuplicateNameException.
        ResultDataSet.Tables.Add(OutputTable)


        ' The caller's ColumnData object is renamed and added as it is. A DataTable can belong to
        ' only one DataSet, so a ColumnData already held by another DataSet makes Add throw an
        ' ArgumentException.
        ColumnData.TableName = "GroupData"
        ResultDataSet.Tables.Add(ColumnData)


        objShop.TableName = "ProductLevel"
        ResultDataSet.Tables.Add(objShop)


        Return strOutputFormat
    End Function

#Region "Order Staffs Report"
    ''' <summary>
    ''' Passes receiptSaleNonSaleType 1, which falls to Case Else below: document types 8 or 4 with
    ''' TransactionStatusID 2.
    ''' </summary>
    Function OrderStaffReport(ByVal LangID As Integer, ByVal FilteringParam As Integer, ByVal CodeString As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, objCnn As MySqlConnection) As DataTable
        Return OrderStaffReport(LangID, FilteringParam, 1, CodeString, StartDate, EndDate, ShopID, objCnn)
    End Function
    ''' <summary>
    ''' Returns quantity and SalePrice summed per ordering staff member and product, limited to
    ''' receipts, a date range, a shop and optional group or product codes. The filters are gathered
    ''' into strFilter and then added after "a.ReceiptID&gt;0".
    ''' </summary>
    Function OrderStaffReport(ByVal LangID As Integer, ByVal FilteringParam As Integer, ByVal receiptSaleNonSaleType As Integer, ByVal CodeString As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, objCnn As MySqlConnection) As DataTable
        Dim strFilter As String = ""
        Dim strCode As String
        Dim strFoodName As String
        Dim strSQLString As String = "text"

        ' The date range is used only when both strings are non-empty, and it is pasted into the
        ' SQL as given, so the caller must pass values MySQL reads as dates. The end date is
        ' exclusive.
        If StartDate <> "" And EndDate <> "" Then
            strFilter = strFilter & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' A ShopID of 0 or below adds no shop condition, so every shop is included.
        If ShopID > 0 Then
            strFilter = strFilter & " AND a.ShopID=" & ShopID.ToString()
        End If

        ' FilteringParam 1 filters on product group codes, and any other positive value on product
        ' codes. A value of 0 or less, or a blank CodeString, adds no code filter.
        If FilteringParam > 0 Then
            If Trim(CodeString) <> "" Then
                ' The list is escaped as a whole, then each comma becomes "','", so "A01,B02"
                ' becomes 'A01','B02'. Spaces after the commas stay inside the quoted codes.
                strCode = "'" & Replace(MySqlHelper.EscapeString(CodeString), ",", "','") & "'"

                If FilteringParam = 1 Then
                    strFilter = strFilter & " AND pg.ProductGroupCode IN (" & strCode & ")"
                Else
                    strFilter = strFilter & " AND p.ProductCode IN (" & strCode & ")"
                End If
            End If
        End If

        ' Receipt / Non-Receipt Parameter 
        Select Case receiptSaleNonSaleType
            ' Type 2 selects transactions with status 11 whose DocType is neither 8 nor 4.
            Case 2
                strFilter &= " AND a.DocType NOT IN (8,4) AND a.TransactionStatusID=11 "
            ' Type 3 takes statuses 2 and 11 with any DocType.
            Case 3
                strFilter &= " AND a.TransactionStatusID IN (2,11) "
            Case Else
                strFilter &= " AND a.DocType IN (8,4)  AND a.TransactionStatusID=2 "
        End Select
        ' Whatever the type, only order lines with OrderStatusID 1, 2 or 5 are counted.
        strFilter &= " AND b.OrderStatusID IN (1,2,5) "

        ' strFoodName is a SQL column expression for the product name in LangID. It is used in the
        ' select list, in the NULL test and in the GROUP BY, so all three must use the same text.
        strFoodName = ProductNameForReport(LangID, objCnn)
        ' The outer joins keep lines with no product, staff or group row. Such lines show "-"
        ' codes, an empty group name and OtherFoodName as the product name. The WHERE conditions
        ' on a still drop transactions without a receipt ID.
        strSQLString = "select pg.ProductGroupOrdering,IF(pg.ProductGroupCode is NULL,'-',pg.ProductGroupCode) As ProductGroupCode,IF(pg.ProductGroupName is NULL,'', pg.ProductGroupName) As ProductGroupName,IF(p.ProductID is NULL,'',p.ProductID) As ProductID,IF(p.ProductCode is NULL,'-',p.ProductCode) As ProductCode,IF(" & strFoodName & " is NULL,b.OtherFoodName," & strFoodName & ") As ProductName" & ",s.StaffID" & ",s.StaffCode" & ",CONCAT(s.StaffFirstName, ' ',s.StaffLastName) AS OrderStaffName" & ",sum(b.Amount) as TotalQty" & ",sum(c.SalePrice) As TotalSale" & "" & " from ordertransaction a left outer join orderdetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & " left outer join orderdiscountdetail c ON b.transactionid=c.transactionid and b.computerid=c.computerid and b.orderdetailid=c.orderdetailid " & " left outer join staffs s ON b.OrderStaffID=s.StaffID" & " left outer join products p ON b.ProductID=p.ProductID " & " left outer join productdept pd ON p.ProductDeptID=pd.ProductDeptID" & " left outer join productgroup pg ON pd.ProductGroupID=pg.ProductGroupID " & " where a.ReceiptID>0 " & strFilter & " group by s.StaffFirstName,s.StaffLastName,s.StaffID,s.StaffCode,p.ProductID,p.ProductCode," & strFoodName & ",pg.ProductGroupCode,pg.ProductGroupName, pg.ProductGroupOrdering" & " order by s.StaffID" & ",pg.ProductGroupOrdering,pg.ProductGroupCode,p.ProductCode"

        Return objDB.List(strSQLString, objCnn)
    End Function
#End Region

#Region "Search for report by Table"
    ''' <summary>
    ''' Returns one row per paid transaction, with its table, document header, opening and paying
    ''' staff names, times and the SalePrice summed over its lines. It can be filtered by shop, date
    ''' range and table.
    ''' </summary>
    Function SearchReportByTable(ByVal SessionParam As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TableID As Integer, ByVal LangID As Integer, objCnn As MySqlConnection) As DataTable
        Dim strFilter As String = ""
        Dim strBarName As String
        Dim objPreference As BackOfficeClass.Configuration.CPreferences
        Dim Ididx As Integer
        Dim objData As DataTable
        Dim strBarString As String = ""
        Dim strSQLString As String
        Dim strShopCode As String
        Dim strTempShopCodeFilter As String
        Dim strTempShopCode As String = ""
        Dim strTempBarFilter As String
        Dim strShopFilter As String

        objPreference = New BackOfficeClass.Configuration.CPreferences
        ' Rows(0) must exist, so property set 1 needs a row before this method can run.
        objData = objPreference.PropertyInfo(1, objCnn)
        ' When ImportDataToCopyTable is 1, ShopID is left-padded with zeros to four characters, so
        ' 7 becomes "0007". IDs of four or more digits get no padding.
        If objData.Rows(0)("ImportDataToCopyTable") = 1 Then
            For Ididx = 1 To 4 - Len(ShopID.ToString)
                strTempShopCode = strTempShopCode & "0"
            Next
            strShopCode = strTempShopCode & ShopID.ToString
        Else
            strShopCode = ""
        End If

        If ShopID > 0 Then
            ' The shop condition is added only for ShopID above 0, so 0 or a negative value
            ' includes every shop.
            strFilter &= " AND a.ShopID IN (" & ShopID.ToString() & ")"
            strShopFilter &= " AND ShopID IN (" & ShopID.ToString() & ")"
            strTempShopCodeFilter &= " AND a.ShopID IN (" & ShopID.ToString() & ")"
        End If

        ' As in OrderStaffReport, both dates must be non-empty. They are pasted in as given, and
        ' the end date is exclusive.
        If StartDate <> "" And EndDate <> "" Then
            strFilter &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' TableID 0 is a real filter value, and only a negative ID such as -1 returns every table.
        If TableID >= 0 Then
            strFilter &= " AND a.TableID=" & TableID.ToString()
        End If

        ' The inner joins to OrderDetail and OrderDiscountDetail, with ProductSetType -1 and -3
        ' left out, mean a transaction with only those lines does not appear at all. Rows are
        ' ordered by table, then sale date, document type and receipt year, month and ID.
        strSQLString = "select a.TableID" & ",a.TransactionID,a.ComputerID,a.ShopID,a.TransactionStatusID" & ",a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader" & ",a.SaleDate,tb.TableName" & ",CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS OpenBy" & ",CONCAT(s2.StaffFirstName,' ',s2.StaffLastName) AS PaidBy" & ",OpenTime,PaidTime" & ", SUM(c.SalePrice) AS SalePrice" & " from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & " left outer join TableNo tb ON a.TableID=tb.TableID" & " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) AND dt.LangID=" & LangID.ToString & " left outer join Staffs s1 ON a.OpenStaffID=s1.StaffID" & " left outer join Staffs s2 ON a.PaidStaffID=s2.StaffID" & " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & strFilter & " GROUP BY a.TableID,a.TransactionID,a.ComputerID,a.ShopID,a.TransactionStatusID" & ",a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader" & ",a.SaleDate,tb.TableName" & ",s1.StaffFirstName,s1.StaffLastName" & ",s2.StaffFirstName,s2.StaffLastName" & ",OpenTime,PaidTime Order By a.TableID,a.SaleDate,a.DocType,a.ReceiptYear" & ",a.ReceiptMonth,a.ReceiptID"

        Return objDB.List(strSQLString, objCnn)
    End Function
#End Region
End Class
