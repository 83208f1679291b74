Imports System.Data.OleDb
Imports System.Web
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports BackOfficeClass

Partial Public Class ReportV6

    ''' <summary>
    ''' Builds one sale report from a MySQL connection and returns its HTML-like output string. It
    ''' first normalises the receipt type, resolves the shop list and assembles shared WHERE
    ''' fragments. Then it takes one of three routes: the product view, which calls
    ''' SaleReportByProduct and returns early; the expanded single-shop bill view, which returns
    ''' BillDetailReport; or the bill/time/date views, which build SQL, PaymentSummary,
    ''' IncomeSummary and CashInOutSQL, run them and hand the tables to SaleReportByDate.
    ''' IncomeType, PayTypeList, dsAdditoinalData and the totals reach the caller through ByRef. On
    ''' any exception it logs the failing step to ErrorLog, drops its work tables and rethrows.
    ''' </summary>
    Private Function SaleReportProcess(ByRef IncomeType As DataTable, ByRef PayTypeList As DataTable, ByRef dsAdditoinalData As DataSet, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef additionalColumnName As String(), ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, _
               ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal ReceiptSaleNonSaleType As Integer, ByVal ReportByBillFilterOnlySaleModeID As String, ByVal GroupByParam As Integer, _
               ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal groupOfShopID As String, ByVal TransactionID As Integer, _
               ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal BySaleMode As Boolean, ByVal StaffRoleID As Integer, ByVal reportType As SaleReportProcessType, ByVal additionalParameter As String(), ByVal objCnn As MySqlConnection) As String
        Dim strVATTotal As String
        Dim HourlyIncomeTypeSQL As String
        Dim DocTypeCriteria As String = ""
        Dim DisplayRefundCash As Boolean
        ' True when the resolved shop list holds a single entry (set after the split below).
        ' Together with ReportByBill it decides between the per-shop summary, the expanded bill
        ' detail and the wider income status filter.
        Dim distinctDoctype As Boolean
        Dim CheckPaidTime As Boolean
        Dim DTList As DataTable
        Dim RebateDetail As String
        Dim DocDetail As String
        Dim intReportForCompany As Integer
        Dim DataB As DataTable
        Dim Manager As BackOfficeClass.Configuration.CPreferences
        Dim i As Integer
        Dim rtime As Integer
        Dim DummyPayTypeGroupCriteria As String = ""
        Dim PayData As DataTable
        Dim returnOutput As String = ""
        ' Manager serves three purposes here: it reads the preference row (EnableNotInRevenue), it
        ' checks whether tables exist, and it checks whether a column exists on ordertransaction.
        Manager = New BackOfficeClass.Configuration.CPreferences()

        Dim SQL As String
        Dim PaymentSQL As String
        Dim PaymentSummary As String
        Dim IncomeSummary As String
        Dim CashOutDetailCriteria As String = ""
        Dim CashInOutSQL As String
        Dim AllShopSaleModeCriteria As String
        Dim PayTypeGroupSQL As String
        Dim PaidTimeFieldName As String
        Dim strNotInRevenue As String
        Dim PayTypeNameSQL As String
        Dim strProductLevelID As String
        Dim DocTypeArray As String()
        Dim SQLErr As String
        Dim FindErrorOn As String = ""
        Dim FilterDocTypeCriteria As String
        Dim SummaryTableName As String
        Dim SearchJoinCriteria As String
        Dim PayTypeGroupCriteria As String = ""
        ' Reset first so the caller never keeps a stale array. The product path and the
        ' bill-detail path return without passing this array to SaleReportByDate, so after those
        ' paths it stays empty.
        additionalColumnName = New String() {}

        Dim CheckReportOriginalPayType As Boolean
        Dim DtList5 As DataTable
        Dim CheckTable As Boolean
        Dim startTime As String
        Dim endTime As String
        Dim stamp As String
        Dim IncomeTypeSQL As String
        Dim CheckType As Boolean
        Dim TransactionDetail As String
        Dim RDataB As DataTable
        Dim SaleNameForReport As String
        Dim ProductFieldName As String
        Dim DTList2 As DataTable
        Dim DtPreference As DataTable
        Dim ProductListName As String
        Dim GroupBySaleModeID As String
        Dim dtDebug As String
        Dim FilterIncomeType As String
        Dim showDefaultSaleFieldSetting As Boolean
        Dim grpByField As String
        Dim makeGraphByShowOnly As Boolean
        Dim grpByProd As String
        Dim grpByClause As String
        Dim DTList1 As DataTable
        Dim reportTypeByProd As String
        Dim DtList6 As DataTable
        Dim CheckCombineTable As Boolean
        Dim DifferentTableFieldForCombinesSale As String
        Dim CheckReportByBillAllSaleMode As Boolean
        Dim ReportByBillFilterNonGroupSaleMode As Boolean
        Dim ReportByBillFilterSpecificSaleModeID As String
        Dim DocTypeSeperate As String()
        Dim TLangInfo As DataTable
        Dim CLangInfo As DataTable
        Dim CurrentLangPackage As String
        Dim noDocDetail As Boolean
        Dim IncomeData As DataTable
        Dim CheckSummaryReport As Boolean
        Dim ttime As Integer
        Dim otime As Integer
        Dim dtOpenCloseHour As DataTable
        Dim ftime As Integer

        ' Each stage sets FindErrorOn before it starts, so the catch block can record which step
        ' failed.
        Try
            ' Any value outside 1..3 falls back to 1. For example, 0 or -2 become 1, 5 becomes 1,
            ' and 2 or 3 stay as they are. Every later Select Case on this value relies on it
            ' being in range.
            Select Case ReceiptSaleNonSaleType
                Case Is <= 0
                    ReceiptSaleNonSaleType = 1
                Case Is > 3
                    ReceiptSaleNonSaleType = 1
            End Select

            ' The company type is read once. It decides whether refund cash is shown, whether
            ' sale-mode prefixes are added to product names, and which cash-out query the all-shop
            ' bill view uses.
            intReportForCompany = ReportMySQL.ReportTypeForCompany(DBUtil, objCnn)

            ' For FORCOMPANY_LANLAVEL the refund-cash query is never built. The all-shop bill
            ' branch gives that company type a total cash-out query (CashInOutData) instead.
            If Not (intReportForCompany = FORCOMPANY_LANLAVEL) Then
                DisplayRefundCash = ReportMySQL.IsDisplayRefundCashInSaleReport(DBUtil, objCnn)
            Else
                DisplayRefundCash = False
            End If
            ' Only row 0 of this property table is read, for the EnableNotInRevenue column below.
            DtPreference = Manager.PropertyInfo(1, objCnn)

            ' SaleNameForReport is the plain localised name with its own alias. It is used by the
            ' GreyHound "Free" union part, which has no real sale mode and so gets no prefix.
            SaleNameForReport = "p." & getReport.ProductNameForReport(LangID, objCnn) & " As ProductName"
            ProductFieldName = "p." & getReport.ProductNameForReport(LangID, objCnn)
            ' Rows with SaleMode 1 keep the plain name. Other sale modes add sm.PrefixText before
            ' the name when PositionPrefix is 0, and after it otherwise. For example, PrefixText
            ' "(T)" with PositionPrefix 0 turns "Tea" into "(T)Tea". FORCOMPANY_FENMENIX drops the
            ' prefixing entirely.
            ProductListName = "IF(a.SaleMode = 1," & ProductFieldName & ",IF(sm.PositionPrefix=0,CONCAT(sm.PrefixText," & ProductFieldName & "),CONCAT(" & ProductFieldName & ",sm.PrefixText))) As ProductName"
            If intReportForCompany = FORCOMPANY_FENMENIX Then
                ProductListName = ProductFieldName & " as ProductName"
            End If

            ' Any failure while reading the flag leaves it False. This covers no row, a missing
            ' column or a value that cannot be converted. When False, no not-in-revenue work
            ' tables or joins are added to the views built later.
            CheckType = False
            Try
                CheckType = DtPreference.Rows(0)("EnableNotInRevenue")
            Catch ex As Exception
                CheckType = False
            End Try

            FindErrorOn = "Get ShopID"

            ' "0" stands for every shop the staff role may access. The IDs are joined as "3, 7, "
            ' and the trailing ", " is cut off. When access yields nothing, "-1" is used so each
            ' "IN (...)" clause built from this list still has a value.
            If groupOfShopID = "0" Then
                Dim dtPL As DataTable
                Dim clsCategory As BackOfficeClass.Configuration.CCategory
                clsCategory = New BackOfficeClass.Configuration.CCategory()
                dtPL = clsCategory.GetProductLevelAccess(-999, StaffRoleID, objCnn)
                strProductLevelID = ""
                For i = 0 To dtPL.Rows.Count - 1
                    strProductLevelID = strProductLevelID & (dtPL.Rows(i)("ProductLevelID") & ", ")
                Next
                If strProductLevelID <> "" Then
                    ' Mid keeps everything except the last two characters, so "3, 7, " becomes "3,
                    ' 7".
                    strProductLevelID = Mid(strProductLevelID, 1, Len(strProductLevelID) - 2)
                Else
                    strProductLevelID = "-1"
                End If
            Else
                strProductLevelID = groupOfShopID
            End If

            ' The split is on commas, so "3, 7" gives two entries and marks several shops. "5" or
            ' "-1" give one entry, so distinctDoctype becomes True.
            DocTypeArray = Split(strProductLevelID, ",")
            If DocTypeArray.Length > 1 Then
                distinctDoctype = False
            Else
                distinctDoctype = True
            End If

            ' A specific transaction (both IDs above 0) replaces the document-type filter.
            ' Otherwise, type 2 excludes DocType 4 and 8, type 3 adds no document-type condition,
            ' and type 1 keeps only DocType 4 and 8.
            If TransactionID > 0 And ComputerID > 0 Then
                DocTypeCriteria = DocTypeCriteria & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
            Else
                Select Case ReceiptSaleNonSaleType
                    Case 2
                        DocTypeCriteria = DocTypeCriteria & " AND a.DocType NOT IN (4,8)"
                    Case 3
                    Case Else
                        DocTypeCriteria = DocTypeCriteria & " AND a.DocType IN (4,8)"
                End Select
            End If

            ' Four parallel fragments are built because the queries use different aliases.
            ' DocTypeCriteria and DummyPayTypeGroupCriteria use "a.", PayTypeGroupCriteria is
            ' unaliased for paybycreditmoney, and CashOutDetailCriteria uses "ot.".
            If strProductLevelID <> "" Then
                DocTypeCriteria = DocTypeCriteria & " AND a.ShopID IN (" & strProductLevelID & ")"
                PayTypeGroupCriteria = PayTypeGroupCriteria & " AND ShopID IN (" & strProductLevelID & ")"
                DummyPayTypeGroupCriteria = DummyPayTypeGroupCriteria & " AND a.ShopID IN (" & strProductLevelID & ")"
                CashOutDetailCriteria = CashOutDetailCriteria & " AND ot.ShopID IN (" & strProductLevelID & ")"
            End If

            ' The dates are pasted in as they are, so they must already be valid SQL date
            ' literals, quotes included. The range is half-open (>= start, < end), so EndDate must
            ' lie just past the last day to include.
            If StartDate <> "" And EndDate <> "" Then
                DocTypeCriteria = DocTypeCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
                PayTypeGroupCriteria = PayTypeGroupCriteria & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
                DummyPayTypeGroupCriteria = DummyPayTypeGroupCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
                CashOutDetailCriteria = CashOutDetailCriteria & " AND (ot.CashOutDate >= " & StartDate & " AND ot.CashOutDate < " & EndDate & ")"
            End If

            ' The GreyHound product view skips this filter because it splits the sale-mode list
            ' itself further down, where the special -99 entry is handled separately.
            If ReportByBillFilterOnlySaleModeID <> "" And reportType <> SaleReportProcessType.GreyHound_SaleByProduct Then
                DocTypeCriteria = DocTypeCriteria & " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
            End If

            ' strNotInRevenue filters the payment summaries on IsOtherReceipt.
            ' FilterDocTypeCriteria filters the transaction, promotion and income queries on
            ' TransactionStatusID. Type 3 leaves IsOtherReceipt open and accepts both statuses 2
            ' and 11.
            Select Case ReceiptSaleNonSaleType
                Case 1
                    strNotInRevenue = " AND IsOtherReceipt = 0 "
                    FilterDocTypeCriteria = "AND a.TransactionStatusID = 2"
                Case 2
                    strNotInRevenue = " AND IsOtherReceipt = 1 "
                    FilterDocTypeCriteria = "AND a.TransactionStatusID = 11"
                Case 3
                    strNotInRevenue = " "
                    FilterDocTypeCriteria = "AND a.TransactionStatusID IN (2,11)"
                Case Else
                    strNotInRevenue = " AND IsOtherReceipt = 0 "
                    FilterDocTypeCriteria = "AND a.TransactionStatusID = 2 "
            End Select

            ' GroupByParam 3 makes every time-of-day filter and hourly grouping use PaidTime. Any
            ' other value uses OpenTime.
            If GroupByParam = 3 Then
                CheckPaidTime = True
                PaidTimeFieldName = "a.PaidTime"
            Else
                CheckPaidTime = False
                PaidTimeFieldName = "a.OpenTime"
            End If

            startTime = ""
            endTime = ""

            ' A bound is added only when both its hour and minute are numeric. For example, "8"
            ' and "30" give "8:30:0", which the query compares by TIME_TO_SEC as 30600 seconds.
            ' Both bounds are inclusive and are added to DocTypeCriteria, so they reach every
            ' query that uses it.
            If IsNumeric(StartTimeHour) And IsNumeric(StartTimeMinute) Then
                startTime = StartTimeHour & ":" & StartTimeMinute & ":0"
                DocTypeCriteria = DocTypeCriteria & " AND (TIME_TO_SEC(" & PaidTimeFieldName & ") >= TIME_TO_SEC('" & startTime & "') )"
            End If

            If IsNumeric(EndTimeHour) And IsNumeric(EndTimeMinute) Then
                endTime = EndTimeHour & ":" & EndTimeMinute & ":0"
                DocTypeCriteria = DocTypeCriteria & " AND (TIME_TO_SEC(" & PaidTimeFieldName & ") <= TIME_TO_SEC('" & endTime & "') )"
            End If

            ' Without a shop or date condition, "AND 0=1" is substituted, so the credit-money
            ' query below returns no rows instead of every row.
            If Trim(PayTypeGroupCriteria) = "" Then
                PayTypeGroupCriteria = " AND 0=1"
            End If

            GroupBySaleModeID = ""

            ' This condition is the same as the one that picks the product/bill-detail route
            ' further down. The GroupBySaleModeID list chosen here must match the summary tables
            ' that route reads, so the two conditions have to change together.
            If ReportByProduct Or (ReportByBill And distinctDoctype = True And ViewOption = 0 And ExpandReceipt = True) Then
                ' The product view picks its base entry from the receipt type (2 → "12", 3 → "12,
                ' 1, 16", otherwise "1"), then adds "4, 3", and adds "11, 18" when a sale-mode
                ' filter is given. For example, type 1 with no filter builds "1, 4, 3, ".
                If (ReportByProduct = True) Then
                    Select Case ReceiptSaleNonSaleType
                        Case 2
                            GroupBySaleModeID = GroupBySaleModeID & "12, "
                        Case 3
                            GroupBySaleModeID = GroupBySaleModeID & "12, 1, 16, "
                        Case Else
                            GroupBySaleModeID = GroupBySaleModeID & "1, "
                    End Select
                    GroupBySaleModeID = GroupBySaleModeID & "4, 3, "
                    If ReportByBillFilterOnlySaleModeID <> "" Then
                        GroupBySaleModeID = GroupBySaleModeID & "11, 18, "
                    End If
                Else
                    If ReportByBillFilterOnlySaleModeID = "" Then
                        GroupBySaleModeID = ""
                    Else
                        GroupBySaleModeID = "11, 18, "
                    End If
                End If
            Else
                ' The bill, time and date views use "2, 4, 3", add "5" for the time view when
                ' GroupByParam is 2 or more, and use only "11, 18" when a sale-mode filter is set.
                If ReportByBillFilterOnlySaleModeID = "" Then
                    GroupBySaleModeID = "2, 4, 3, "
                    If ReportByTime And GroupByParam >= 2 Then
                        GroupBySaleModeID = GroupBySaleModeID & "5, "
                    End If
                Else
                    GroupBySaleModeID = "11, 18, "
                End If
            End If

            ' The trailing ", " is cut before the list is passed on, so "1, 4, 3, " becomes "1, 4,
            ' 3". An empty list, which comes from the bill-detail view without a filter, skips the
            ' summary preparation entirely.
            If GroupBySaleModeID <> "" Then
                GroupBySaleModeID = Mid(GroupBySaleModeID, 1, Len(GroupBySaleModeID) - 2)
                PreGenDataSQL.PreGenSQL.PrepareSummaryDataForCreateSaleReport(objDB, objCnn, StaffRoleID, GroupBySaleModeID, strProductLevelID, StartDate, EndDate)
            End If

            TransactionDetail = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

            ' The date-time parts are joined without padding to make a per-run suffix for every
            ' work table name (AllProductReport, DummyDocType, DummyHourly and the not-in-revenue
            ' tables). The catch block uses the same suffix to drop them.
            stamp = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString

            ' Sums credit-money payments with status 2 per pay type. The result (RDataB) goes to
            ' whichever renderer runs.
            SQL = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID," & _
                  "b.PayType AS PayTypeName from paybycreditmoney a left outer join paytype b ON a.PayTypeID=b.TypeID " & _
                  "where a.CreditMoneyStatusID=2 " & PayTypeGroupCriteria & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

            RDataB = objDB.List(SQL, objCnn)

            FindErrorOn = "Check For Original Pay Type"
            ' Property 16 equal to 1 switches the report to original pay types. Summary queries
            ' then select OriginalPayTypeID/OriginalPayTypeName, and raw paydetail queries join
            ' through SmartcardType when it is non-zero.
            DtList5 = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
            CheckReportOriginalPayType = False
            If DtList5.Rows.Count > 0 Then
                If DtList5.Rows(0)("PropertyValue") = 1 Then
                    CheckReportOriginalPayType = True
                End If
            End If

            PaymentSummary = "select * from BankName where 0=1"
            FindErrorOn = "Get SalePayTypeFromSummaryPaymentReport"
            ' PayTypeList is returned to the caller and is also passed on to SaleReportByDate.
            PayTypeList = GetSalePayTypeFromSummaryPaymentReport(strProductLevelID, StartDate, EndDate, ReceiptSaleNonSaleType, CheckReportOriginalPayType, ReportByBillFilterOnlySaleModeID, objCnn)

            FindErrorOn = "Check Table OtherIncome"
            ' The other-income detail table may not exist. This flag gates the IncomeType query,
            ' the OtherIncome columns and the IncomeSummary run.
            CheckTable = Manager.CheckTableExist("ordertransactionotherincomedetail", objCnn)

            IncomeTypeSQL = ""
            If CheckTable = True Then
                ' When there is a single shop and the report is by bill, the status set is wider.
                ' For example, type 1 uses IN (2,5,8) instead of = 2, and type 3 uses IN
                ' (2,5,8,11,12,13) instead of IN (2,11).
                Select Case ReceiptSaleNonSaleType
                    Case 2
                        If distinctDoctype = True And ReportByBill = True Then
                            FilterIncomeType = "AND a.TransactionStatusID IN (11,12,13) "
                        Else
                            FilterIncomeType = "AND a.TransactionStatusID = 11"
                        End If
                    Case 3
                        If distinctDoctype = True And ReportByBill = True Then
                            FilterIncomeType = "AND a.TransactionStatusID IN (2,5,8,11,12,13)"
                        Else
                            FilterIncomeType = "AND a.TransactionStatusID IN (2,11)"
                        End If
                    Case Else
                        If distinctDoctype = True And ReportByBill = True Then
                            FilterIncomeType = "AND a.TransactionStatusID IN (2,5,8) "
                        Else
                            FilterIncomeType = "AND a.TransactionStatusID = 2 "
                        End If
                End Select

                If ReportByBillFilterOnlySaleModeID <> "" Then
                    FilterIncomeType = FilterIncomeType & " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
                End If

                FindErrorOn = "Get Income Type"
                ' Lists each active income type found in the filtered transactions, with its code
                ' and a row count. It is returned through IncomeType and passed on to
                ' SaleReportByDate.
                SQL = "Select count(*),b.IncomeTypeID,c.IncomeCode As IncomeName from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where " & _
                      "a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.IncomeTypeID=c.IncomeTypeID AND " & _
                      " b.IncomeStatus=1 " & FilterIncomeType & DummyPayTypeGroupCriteria & " group by b.IncomeTypeID,c.IncomeCode order by b.IncomeTypeID"
                IncomeType = objDB.List(SQL, objCnn)
            Else
                ' With no income table, IncomeType is still a DataTable: a query that returns no
                ' rows, never Nothing.
                IncomeType = objDB.List("select * from BankName where 0=1", objCnn)
            End If

            CashInOutSQL = ""
            DocDetail = ""
            RebateDetail = ""

            dtDebug = DateTimeUtil.CurrentDateTime

            ' A fresh DataSet each call. Refund and cash-out tables are added to it under fixed
            ' names before it reaches a renderer.
            dsAdditoinalData = New DataSet

            If ReportByProduct Or (ReportByBill And distinctDoctype = True And ViewOption = 0 And ExpandReceipt = True) Then

                ' Program property (9,1,5) equal to 1 adds four VAT-related sums to every product
                ' SELECT through grpByField. In receipt type 3 it also adds the matching columns
                ' to the work table.
                If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(DBUtil, objCnn, 9, 1, 5, 0) = 1 Then
                    showDefaultSaleFieldSetting = True
                    grpByField = ", Sum(a.Sale_TotalRetailPriceVAT) as TotalRetailPriceVAT, Sum(a.Sale_SalePriceVAT) as SalePriceVAT, Sum(a.Sale_DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, Sum(a.Sale_DiscountPriceVAT) as DiscountPriceVAT "
                Else
                    showDefaultSaleFieldSetting = False
                    grpByField = " "
                End If

                dtDebug = dtDebug & "<BR>" & DateTimeUtil.CurrentDateTime

                ' The ordering expression defaults to p.ProductName. A non-blank StartTimeHour
                ' replaces it, and for GreyHound a non-empty additionalParameter(0) replaces it
                ' again. That array must then have at least one element.
                If ReportByProduct = True Then
                    grpByProd = "p.ProductName"
                    If Trim(StartTimeHour) <> "" Then
                        grpByProd = StartTimeHour
                    End If
                    reportTypeByProd = "summary_productreport"
                    If reportType = SaleReportProcessType.GreyHound_SaleByProduct Then
                        If additionalParameter(0) <> "" Then
                            grpByProd = additionalParameter(0)
                        End If
                    End If

                    ' grpByClause is used only in ORDER BY. BySaleMode moves sm.SaleModeID to the
                    ' front, so rows are ordered by sale mode first and then by group, department
                    ' and product.
                    grpByClause = "a.GroupOrdering,a.DeptOrdering," & grpByProd & ", a.OrderStatusID, sm.SaleModeID "
                    If BySaleMode Then
                        grpByClause = "sm.SaleModeID,a.GroupOrdering,a.DeptOrdering," & grpByProd & ", a.OrderStatusID "
                    End If

                    FindErrorOn = "Create Script For ReportByProduct"

                    ' Receipt type 2 reads the stock-only summary table. Type 3 merges both
                    ' tables. Every other type reads summary_productreport, which is the default
                    ' set above.
                    Select Case ReceiptSaleNonSaleType
                        Case 2
                            reportTypeByProd = "summary_productreport_stockonly"
                            ' Rows with OrderStatusID 3 or 4 are excluded, and groups whose summed
                            ' Amount is 0 are dropped by HAVING. TransactionStatusID is part of
                            ' the grouping, so it stays a column in the result.
                            SQL = "SELECT a.ProductLinkID As ProductIDLink,a.TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode," & ProductListName & ", " & _
                                  "IF(a.ProductDeptName is NULL,'Other',a.ProductDeptName) As ProductDeptName,IF(a.ProductGroupName is NULL,'Other',a.ProductGroupName) As ProductGroupName," & _
                                  "IF(a.ProductGroupCode is NULL,'',a.ProductGroupCode) As ProductGroupCode,IF(a.ProductDeptCode is NULL,'',a.ProductDeptCode) As ProductDeptCode," & _
                                  "a.GroupOrdering,a.DeptOrdering, " & _
                                  " a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(a.Amount) AS Amount,SUM(a.TotalPrice) AS TotalPrice,SUM(a.TotalRetailPrice) AS TotalRetailPrice, " & _
                                  " SUM(SalePrice) AS SalePrice, SUM(a.MemberDiscount) AS MemberDiscount, SUM(a.StaffDiscount) AS StaffDiscount, SUM(a.CouponDiscount) AS CouponDiscount, " & _
                                  " SUM(a.VoucherDiscount) AS VoucherDiscount, SUM(a.OtherPercentDiscount) AS OtherPercentDiscount, SUM(a.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                                  " SUM(a.PricePromotionDiscount) AS PricePromotionDiscount " & grpByField & "FROM " & reportTypeByProd & " a left outer join Products p ON a.ProductID=p.ProductID " & _
                                  "left outer join SaleMode sm ON a.SaleMode=sm.SaleModeID WHERE a.OrderStatusID NOT IN (3,4) " & DocTypeCriteria & _
                                  "  GROUP BY a.ProductLinkID,a.TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode,p.ProductName, " & _
                                  " a.ProductDeptName,a.ProductGroupName,a.ProductGroupCode,a.ProductDeptCode,a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText HAVING Sum(a.Amount) <> 0 ORDER BY " & grpByClause

                        Case 3

                            CheckCombineTable = Manager.CheckTableExist("Summary_ProductReport_CombineSaleNonSale", objCnn)
                            CheckCombineTable = False
                            If CheckCombineTable = False Then

                                If showDefaultSaleFieldSetting = True Then
                                    DifferentTableFieldForCombinesSale = ", TotalRetailPriceVAT decimal(20,4), SalePriceVAT decimal(20,4), " & _
                                                 " DiscountPriceBeforeVAT decimal(20,4), DiscountPriceVAT decimal(20,4) "
                                Else
                                    DifferentTableFieldForCombinesSale = ""
                                End If

                                ' Receipt type 3 copies status-2 rows from Summary_ProductReport
                                ' and status-11 rows from the stock-only table into one per-run
                                ' table, then groups them together. Dropping first clears any
                                ' table left under the same suffix.
                                objDB.sqlExecute("DROP TABLE IF EXISTS AllProductReport" & stamp, objCnn)
                                ' Column names and order match both INSERT ... SELECT statements
                                ' below. The four VAT columns exist only when grpByField will sum
                                ' them, otherwise the final SELECT would name missing columns.
                                SQL = "Create Table AllProductReport" & stamp & "(ProductLinkID int, TransactionStatusID tinyint,OtherFoodName varchar(100),OrderStatusID tinyint,ProductSetType smallint,VATType tinyint, DocType smallint, " & _
                                      "ProductID int, ProductCode varchar(50), ProductName varchar(100)," & _
                                      "ProductDeptName varchar(100), ProductGroupName varchar(100)," & _
                                      "ProductGroupCode varchar(50), ProductDeptCode varchar(50)," & _
                                      "GroupOrdering int,DeptOrdering int, " & _
                                      " SaleMode tinyint, Amount decimal(20,4), TotalPrice decimal(20,4), TotalRetailPrice decimal(20,4), " & _
                                      "SalePrice decimal(20,4), " & _
                                      " MemberDiscount decimal(20,4), StaffDiscount decimal(20,4), CouponDiscount decimal(20,4), VoucherDiscount decimal(20,4), " & _
                                      " OtherPercentDiscount decimal(20,4), EachProductOtherDiscount decimal(20,4), PricePromotionDiscount decimal(20,4)" & DifferentTableFieldForCombinesSale & ") ENGINE = InnoDB"
                                objDB.sqlExecute(SQL, objCnn)

                                If showDefaultSaleFieldSetting = True Then
                                    DifferentTableFieldForCombinesSale = ", TotalRetailPriceVAT, SalePriceVAT, DiscountPriceBeforeVAT, DiscountPriceVAT "
                                Else
                                    DifferentTableFieldForCombinesSale = ""
                                End If

                                ' DocTypeCriteria refers to alias "a", which here is the source
                                ' summary table, so the shop, date, time and transaction filters
                                ' apply while copying.
                                SQL = "Insert INTO AllProductReport" & stamp & "(ProductLinkID, TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, DocType, " & _
                                      "ProductID, ProductCode, ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, " & _
                                      "SaleMode, Amount, TotalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                                      "OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount" & DifferentTableFieldForCombinesSale & ") Select ProductLinkID, TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, DocType, " & _
                                      "ProductID, ProductCode, ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, " & _
                                      "SaleMode, Amount, totalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                                      "OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount " & DifferentTableFieldForCombinesSale & "From Summary_ProductReport a Where a.TransactionStatusID = 2 " & _
                                      "AND a.OrderStatusID NOT IN (3,4) " & DocTypeCriteria

                                objDB.sqlExecute(SQL, objCnn)

                                ' The second copy has the same shape, but reads status-11 rows
                                ' from Summary_ProductReport_StockOnly.
                                SQL = "Insert INTO AllProductReport" & stamp & "(ProductLinkID, TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, DocType, " & _
                                      "ProductID, ProductCode, ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, " & _
                                      "SaleMode, Amount, TotalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                                      "OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount" & DifferentTableFieldForCombinesSale & ") Select ProductLinkID, TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, DocType, " & _
                                      "ProductID, ProductCode, ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, " & _
                                      "SaleMode, Amount, totalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                                      "OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount " & DifferentTableFieldForCombinesSale & "From Summary_ProductReport_StockOnly a Where a.TransactionStatusID = 11 " & _
                                      "AND a.OrderStatusID NOT IN (3,4) " & DocTypeCriteria

                                objDB.sqlExecute(SQL, objCnn)

                                ' TransactionStatusID is left out of GROUP BY and taken with Min,
                                ' so a product sold under both statuses collapses into one row.
                                ' For example, status 2 with Amount 3 plus status 11 with Amount 2
                                ' gives one row with status 2 and Amount 5.
                                SQL = "SELECT a.ProductLinkID As ProductIDLink,Min(a.TransactionStatusID) as TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode," & ProductListName & ", " & _
                                      "IF(a.ProductDeptName is NULL,'Other',a.ProductDeptName) As ProductDeptName,IF(a.ProductGroupName is NULL,'Other',a.ProductGroupName) As ProductGroupName," & _
                                      "IF(a.ProductGroupCode is NULL,'',a.ProductGroupCode) As ProductGroupCode,IF(a.ProductDeptCode is NULL,'',a.ProductDeptCode) As ProductDeptCode," & _
                                      " Min(a.GroupOrdering) as GroupOrdering, Min(a.DeptOrdering) as DeptOrdering, " & _
                                      " a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(a.Amount) AS Amount,SUM(a.TotalPrice) AS TotalPrice,SUM(a.TotalRetailPrice) AS TotalRetailPrice, " & _
                                      " SUM(SalePrice) AS SalePrice, SUM(a.MemberDiscount) AS MemberDiscount, SUM(a.StaffDiscount) AS StaffDiscount, SUM(a.CouponDiscount) AS CouponDiscount, " & _
                                      " SUM(a.VoucherDiscount) AS VoucherDiscount, SUM(a.OtherPercentDiscount) AS OtherPercentDiscount, SUM(a.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                                      " SUM(a.PricePromotionDiscount) AS PricePromotionDiscount " & grpByField & "FROM AllProductReport" & stamp & " a left outer join Products p ON a.ProductID=p.ProductID " & _
                                      " left outer join SaleMode sm ON a.SaleMode=sm.SaleModeID " & _
                                      "  GROUP BY a.ProductLinkID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode,p.ProductName, " & _
                                      " a.ProductDeptName,a.ProductGroupName,a.ProductGroupCode,a.ProductDeptCode,a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText Having Sum(a.Amount) <> 0 ORDER BY " & grpByClause
                            Else
                                SQL = "SELECT a.ProductLinkID As ProductIDLink,Min(a.TransactionStatusID) as TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode," & ProductListName & ", " & _
                                      "IF(a.ProductDeptName is NULL,'Other',a.ProductDeptName) As ProductDeptName,IF(a.ProductGroupName is NULL,'Other',a.ProductGroupName) As ProductGroupName," & _
                                      "IF(a.ProductGroupCode is NULL,'',a.ProductGroupCode) As ProductGroupCode,IF(a.ProductDeptCode is NULL,'',a.ProductDeptCode) As ProductDeptCode," & _
                                      " Min(a.GroupOrdering) as GroupOrdering, Min(a.DeptOrdering) as DeptOrdering, " & _
                                      " a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(a.Amount) AS Amount,SUM(a.TotalPrice) AS TotalPrice,SUM(a.TotalRetailPrice) AS TotalRetailPrice, " & _
                                      " SUM(SalePrice) AS SalePrice, SUM(a.MemberDiscount) AS MemberDiscount, SUM(a.StaffDiscount) AS StaffDiscount, SUM(a.CouponDiscount) AS CouponDiscount, " & _
                                      " SUM(a.VoucherDiscount) AS VoucherDiscount, SUM(a.OtherPercentDiscount) AS OtherPercentDiscount, SUM(a.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                                      " SUM(a.PricePromotionDiscount) AS PricePromotionDiscount " & grpByField & "FROM Summary_ProductReport_CombineSaleNonSale a left outer join Products p ON a.ProductID=p.ProductID " & _
                                      " left outer join SaleMode sm ON a.SaleMode=sm.SaleModeID WHERE a.OrderStatusID NOT IN (3,4) " & DocTypeCriteria & _
                                      "  GROUP BY a.ProductLinkID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode,p.ProductName, " & _
                                      " a.ProductDeptName,a.ProductGroupName,a.ProductGroupCode,a.ProductDeptCode,a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText Having Sum(a.Amount) <> 0 ORDER BY " & grpByClause

                            End If

                        Case Else

                            ' The default product query, which GreyHound replaces just below.
                            SQL = "SELECT a.ProductLinkID As ProductIDLink,a.TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode," & ProductListName & ", " & _
                                  "IF(a.ProductDeptName is NULL,'Other',a.ProductDeptName) As ProductDeptName,IF(a.ProductGroupName is NULL,'Other',a.ProductGroupName) As ProductGroupName," & _
                                  "IF(a.ProductGroupCode is NULL,'',a.ProductGroupCode) As ProductGroupCode,IF(a.ProductDeptCode is NULL,'',a.ProductDeptCode) As ProductDeptCode," & _
                                  "a.GroupOrdering,a.DeptOrdering, " & _
                                  " a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(a.Amount) AS Amount,SUM(a.TotalPrice) AS TotalPrice,SUM(a.TotalRetailPrice) AS TotalRetailPrice, " & _
                                  " SUM(SalePrice) AS SalePrice, SUM(a.MemberDiscount) AS MemberDiscount, SUM(a.StaffDiscount) AS StaffDiscount, SUM(a.CouponDiscount) AS CouponDiscount, " & _
                                  " SUM(a.VoucherDiscount) AS VoucherDiscount, SUM(a.OtherPercentDiscount) AS OtherPercentDiscount, SUM(a.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                                  " SUM(a.PricePromotionDiscount) AS PricePromotionDiscount " & grpByField & "FROM " & reportTypeByProd & " a left outer join Products p ON a.ProductID=p.ProductID " & _
                                  "left outer join SaleMode sm ON a.SaleMode=sm.SaleModeID WHERE a.OrderStatusID NOT IN (3,4) " & DocTypeCriteria & _
                                  "  GROUP BY a.ProductLinkID,a.TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode,p.ProductName, " & _
                                  " a.ProductDeptName,a.ProductGroupName,a.ProductGroupCode,a.ProductDeptCode,a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText HAVING Sum(a.Amount) <> 0 ORDER BY " & grpByClause

                            ' GreyHound splits the sale-mode filter: -99 asks for the "Free" group
                            ' and every other ID is collected for a normal filter. "1,-99" gives
                            ' "AND a.SaleMode IN (1)" plus the Free part, "-99" alone gives only
                            ' the Free part, and an empty filter gives both parts unfiltered. CInt
                            ' throws on an entry that is not numeric.
                            If reportType = SaleReportProcessType.GreyHound_SaleByProduct Then

                                If ReportByBillFilterOnlySaleModeID = "" Then
                                    CheckReportByBillAllSaleMode = True
                                    ReportByBillFilterSpecificSaleModeID = ""
                                    ReportByBillFilterNonGroupSaleMode = True
                                Else
                                    CheckReportByBillAllSaleMode = False
                                    ReportByBillFilterNonGroupSaleMode = False
                                    ReportByBillFilterSpecificSaleModeID = ""

                                    DocTypeSeperate = Split(ReportByBillFilterOnlySaleModeID, ",")
                                    For i = 0 To DocTypeSeperate.Length - 1

                                        If CInt(DocTypeSeperate(i)) <> -99 Then
                                            CheckReportByBillAllSaleMode = True
                                            ReportByBillFilterSpecificSaleModeID = ReportByBillFilterSpecificSaleModeID & DocTypeSeperate(i) & ", "
                                        Else
                                            ReportByBillFilterNonGroupSaleMode = True
                                        End If
                                    Next
                                End If

                                SQL = ""
                                If CheckReportByBillAllSaleMode = True Then
                                    If ReportByBillFilterSpecificSaleModeID <> "" Then
                                        ReportByBillFilterSpecificSaleModeID = "AND a.SaleMode IN (" & Mid(ReportByBillFilterSpecificSaleModeID, 1, Len(ReportByBillFilterSpecificSaleModeID) - 2) & ") "
                                    Else
                                        ReportByBillFilterSpecificSaleModeID = " "
                                    End If

                                    ' The regular part leaves out OrderStatusID 5 and zero-priced
                                    ' rows with ProductSetType >= 0; the Free part picks up
                                    ' exactly those rows. SaleModeOrdering copies SaleMode so the
                                    ' final ORDER BY can sort both parts by it.
                                    SQL = SQL & "" & _
                                          "SELECT a.ProductLinkID As ProductIDLink,a.TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, p.ProductCode," & ProductListName & ", " & _
                                          "IF(a.ProductDeptName is NULL,'Other',a.ProductDeptName) As ProductDeptName,IF(a.ProductGroupName is NULL,'Other',a.ProductGroupName) As ProductGroupName," & _
                                          "IF(a.ProductGroupCode is NULL,'',a.ProductGroupCode) As ProductGroupCode,IF(a.ProductDeptCode is NULL,'',a.ProductDeptCode) As ProductDeptCode," & _
                                          "a.GroupOrdering,a.DeptOrdering, " & _
                                          " a.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText, a.SaleMode as SaleModeOrdering, " & _
                                          " SUM(a.Amount) AS Amount,SUM(a.TotalPrice) AS TotalPrice, " & _
                                          " SUM(a.TotalRetailPrice) AS TotalRetailPrice, SUM(SalePrice) AS SalePrice, SUM(a.MemberDiscount) AS MemberDiscount, " & _
                                          " SUM(a.StaffDiscount) AS StaffDiscount, SUM(a.CouponDiscount) AS CouponDiscount, " & _
                                          " SUM(a.VoucherDiscount) AS VoucherDiscount, SUM(a.OtherPercentDiscount) AS OtherPercentDiscount, SUM(a.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                                          " SUM(a.PricePromotionDiscount) AS PricePromotionDiscount " & grpByField & _
                                          "FROM " & reportTypeByProd & " a left outer join Products p ON a.ProductID=p.ProductID " & _
                                          "left outer join SaleMode sm ON a.SaleMode=sm.SaleModeID WHERE a.OrderStatusID NOT IN (3,4,5) AND NOT (a.TotalRetailPrice = 0 AND a.TotalPrice = 0 AND a.ProductSetType >=0) " & ReportByBillFilterSpecificSaleModeID & DocTypeCriteria & _
                                          "  GROUP BY a.ProductLinkID,a.TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, " & _
                                          " p.ProductCode,p.ProductName, a.ProductDeptName,a.ProductGroupName,a.ProductGroupCode,a.ProductDeptCode, " & _
                                          " a.SaleMode,sm.SaleModeName,sm.PositionPrefix, sm.PrefixText HAVING Sum(a.Amount) <> 0 "

                                End If

                                If ReportByBillFilterNonGroupSaleMode = True Then
                                    If SQL <> "" Then
                                        SQL = SQL & " UNION "
                                    End If

                                    ' Every zero-priced or status-5 row is reported under SaleMode
                                    ' -99, named 'Free', with ordering 99 and OrderStatusID 5. The
                                    ' columns are listed in the same order as the first part so
                                    ' UNION can line them up; the result takes the first part's
                                    ' column names.
                                    SQL = SQL & "SELECT a.ProductLinkID As ProductIDLink,a.TransactionStatusID,a.OtherFoodName, 5 as OrderStatusID, a.ProductSetType,a.VATType, p.ProductCode," & SaleNameForReport & ", " & _
                                          "IF(a.ProductDeptName is NULL,'Other',a.ProductDeptName) As ProductDeptName,IF(a.ProductGroupName is NULL,'Other',a.ProductGroupName) As ProductGroupName," & _
                                          "IF(a.ProductGroupCode is NULL,'',a.ProductGroupCode) As ProductGroupCode,IF(a.ProductDeptCode is NULL,'',a.ProductDeptCode) As ProductDeptCode," & _
                                          "a.GroupOrdering,a.DeptOrdering, " & _
                                          " -99 as SaleMode, 'Free' as SaleModeName, '' as PositionPrefix, '' as PrefixText, 99 as SaleModeordering, " & _
                                          " SUM(a.Amount) AS Amount,SUM(a.TotalPrice) AS TotalPrice,SUM(a.TotalRetailPrice) AS TotalRetailPrice, " & _
                                          " SUM(SalePrice) AS SalePrice, SUM(a.MemberDiscount) AS MemberDiscount, SUM(a.StaffDiscount) AS StaffDiscount, SUM(a.CouponDiscount) AS CouponDiscount, " & _
                                          " SUM(a.VoucherDiscount) AS VoucherDiscount, SUM(a.OtherPercentDiscount) AS OtherPercentDiscount, SUM(a.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                                          " SUM(a.PricePromotionDiscount) AS PricePromotionDiscount " & grpByField & _
                                          "FROM " & reportTypeByProd & " a left outer join Products p ON a.ProductID=p.ProductID " & _
                                          "left outer join SaleMode sm ON a.SaleMode=sm.SaleModeID WHERE (a.OrderStatusID IN (5) OR (a.TotalRetailPrice = 0 AND a.TotalPrice = 0 AND a.ProductSetType >=0)) " & DocTypeCriteria & _
                                          "  GROUP BY a.ProductLinkID,a.TransactionStatusID,a.OtherFoodName,a.OrderStatusID,a.ProductSetType,a.VATType, " & _
                                          " p.ProductCode,p.ProductName, a.ProductDeptName,a.ProductGroupName,a.ProductGroupCode,a.ProductDeptCode HAVING Sum(a.Amount) <> 0 "

                                End If

                                ' After a UNION, ORDER BY must use result column names, so the
                                ' default here is the bare ProductName rather than p.ProductName.
                                If additionalParameter(0) <> "" Then
                                    grpByProd = additionalParameter(0)
                                Else
                                    grpByProd = "ProductName"
                                End If

                                SQL = SQL & " ORDER BY SaleModeOrdering, GroupOrdering, DeptOrdering, " & grpByProd & ", OrderStatusID, SaleMode "
                            End If
                            SQLErr = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(SQL)
                    End Select
                    ' DataB holds the product rows for the chosen receipt type.
                    DataB = objDB.List(SQL, objCnn)
                    ' For types 2 and 3, status 11 is rewritten to 2 in the loaded table only, so
                    ' the renderer sees a single status for every row.
                    Select Case ReceiptSaleNonSaleType
                        Case 2, 3
                            For i = 0 To DataB.Rows.Count - 1
                                If (DataB.Rows(i)("TransactionStatusID") = 11) Then
                                    DataB.Rows(i)("TransactionStatusID") = 2
                                End If
                            Next
                    End Select

                    dtDebug = dtDebug & "<BR>Out Data:" & DateTimeUtil.CurrentDateTime

                    FindErrorOn = "Get PaymentType For ReportByProduct"
                    ' When original pay types are on, the original IDs and names are aliased back
                    ' to PayTypeID/PayTypeName, so result columns keep the same names in both
                    ' modes.
                    If CheckReportOriginalPayType = False Then
                        PayTypeNameSQL = "PayTypeID, PayTypeName"
                        PayTypeGroupSQL = "PayTypeID, PayTypeName"
                    Else
                        PayTypeNameSQL = "OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName"
                        PayTypeGroupSQL = "OriginalPayTypeID, OriginalPayTypeName"
                    End If

                    SummaryTableName = ""
                    AllShopSaleModeCriteria = ""
                    ' A sale-mode filter switches payment and promotion reads to the BySaleMode
                    ' summary tables, which carry the SaleMode column that this criterion tests.
                    If ReportByBillFilterOnlySaleModeID <> "" Then
                        SummaryTableName = "BySaleMode"
                        AllShopSaleModeCriteria = " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
                    End If

                    ' Payment totals per pay type, split by IsSale, IsVAT and IsOtherReceipt.
                    ' strNotInRevenue restricts IsOtherReceipt according to the receipt type.
                    PaymentSQL = "Select " & PayTypeNameSQL & ",SUM(TotalPay) AS TotalPay,SUM(TotalPayDiscount) AS TotalPayDiscount, Sum(TotalVAT) AS TotalVAT,  IsSale, IsVAT, IsOtherReceipt From Summary_PaymentReport" & SummaryTableName & " a where 0=0 " & DummyPayTypeGroupCriteria & strNotInRevenue & AllShopSaleModeCriteria & " Group by " & PayTypeGroupSQL & ",IsSale,IsVAT,IsOtherReceipt Order by PayTypeID,PayTypeName,IsSale DESC"
                    DTList1 = objDB.List(PaymentSQL, objCnn)

                    dtDebug = dtDebug & "<BR>Payment:" & DateTimeUtil.CurrentDateTime

                    ' Both are cleared before the renderer runs, because it fills them through
                    ' ByRef.
                    outputString = ""
                    grandTotal = 0

                    FindErrorOn = "Get Promotion For ReportByProduct"
                    ' Promotions are summed per promotion and ordered by the largest total
                    ' discount first.
                    SQL = "select PromotionID,PromotionName,SUM(TotalDiscount) As TotalDiscount,SUM(PriceAfterDiscount) As PriceAfterDiscount from Summary_PromotionReport" & SummaryTableName & " a where 0=0 " & DummyPayTypeGroupCriteria & FilterDocTypeCriteria & AllShopSaleModeCriteria & " group by PromotionID,PromotionName Order by SUM(TotalDiscount) DESC"

                    DTList2 = objDB.List(SQL, objCnn)

                    ' Refund cash is summed from cash-out details of type 6. CashMovement
                    ' multiplies each amount, and the join to OrderTransaction through the
                    ' reference IDs lets the sale-mode criterion on "a" apply.
                    If DisplayRefundCash = True Then
                        CashInOutSQL = "Select ot.ShopID, SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from OrderTransaction a, " & _
                                "CashOutOrderTransaction ot, CashOutOrderDetail od " & _
                                "where a.TransactionID = ot.ReferenceTransactionID AND a.ComputerID = ot.ReferenceComputerID AND " & _
                                " ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                                " od.CashOutType = 6" & CashOutDetailCriteria & AllShopSaleModeCriteria & _
                                " Group By ot.ShopID "

                        FindErrorOn = "Create CashInOut Data For ReportByBill All Shop (For Lanlavel) "
                        DTList = objDB.List(CashInOutSQL, objCnn)
                        DTList.TableName = "CashInOutRefundCashData"
                        dsAdditoinalData.Tables.Add(DTList)
                    End If

                    ' The full sale-mode list is loaded only for FORCOMPANY_FENMENIX; other
                    ' company types pass an empty table.
                    If intReportForCompany = FORCOMPANY_FENMENIX Then
                        DtList6 = objDB.List("select * from SaleMode where Deleted=0 order by SaleModeID", objCnn)
                    Else
                        DtList6 = New DataTable
                    End If

                    FindErrorOn = "Generate Output In SaleByProduct"

                    If reportType = SaleReportProcessType.GreyHound_SaleByProduct Then
                        makeGraphByShowOnly = True
                    Else
                        makeGraphByShowOnly = False
                    End If

                    ' Calls the full overload in this class. Argument positions map DtList6 to
                    ' saleModeData, DTList2 to promotions, DataB to the row table, DTList1 to
                    ' payments and RDataB to credit-money payments. It fills outputString,
                    ' grandTotal, VATTotal and GraphData through ByRef.
                    SaleReportByProduct(ReceiptSaleNonSaleType, BySaleMode, intReportForCompany, showDefaultSaleFieldSetting, makeGraphByShowOnly, DtList6, DTList2, GraphData, outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, strProductLevelID, ViewOption, StartDate, EndDate, DataB, DTList1, RDataB, ReportByBillFilterOnlySaleModeID, dsAdditoinalData, LangID, LangPath, objCnn)

                    dtDebug = dtDebug & "<BR>" & DateTimeUtil.CurrentDateTime

                    ' Only receipt type 3 created the AllProductReport table, so only that type
                    ' drops it here. A failure before this point is cleaned up by the catch block.
                    Select Case ReceiptSaleNonSaleType
                        Case 3
                            objDB.sqlExecute("DROP TABLE IF EXISTS AllProductReport" & stamp, objCnn)
                    End Select

                    ' The product path ends here. None of the bill, time or date code below runs
                    ' for it.
                    Return outputString
                Else
                    ' Reached for a single-shop, by-bill, ViewOption 0, expanded view that is not
                    ' a product report. Both language tables are loaded from LangPath and handed
                    ' to BillDetailReport with the shop, sale-mode and transaction filters.
                    TLangInfo = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)
                    CLangInfo = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(999, 2, -1, LangPath)
                    CurrentLangPackage = "lang" & LangID.ToString
                    FindErrorOn = "Generate Output In BillDetailReport"
                    Return BillDetailReport(strVATTotal, GrayBGColor, AdminBGColor, True, LangID, StartDate, EndDate, strProductLevelID, ReportByBillFilterOnlySaleModeID, TransactionID, ComputerID, ReceiptSaleNonSaleType, LangPath, CLangInfo, TLangInfo, "", StaffRoleID, objCnn)
                End If
            End If

            noDocDetail = False
            ' One row per bill is used only for the by-bill view (neither product nor time) with
            ' ViewOption 0 and no expansion. For example, ViewOption 4 or ExpandReceipt True sends
            ' the flow to the monthly or daily branch instead.
            If (ReportByProduct = False And ReportByTime = False) And ViewOption = 0 And ExpandReceipt = False Then
                noDocDetail = True
            End If

            ' These are sum columns for the summary-table views. The one-row-per-bill branch
            ' replaces them with unsummed columns.
            If CheckTable = True Then
                IncomeTypeSQL = ",SUM(a.OtherIncome) As OtherIncome,SUM(a.OtherIncomeVAT) As OtherIncomeVAT"
            End If
            Dim NotInRevenueField As String = "", NotInRevenueJoin As String = "", NotInRevenueKey As String = ""
            ' NotInRevenueField names the aliases r, r1 and up. Every branch that runs with
            ' CheckType True must therefore set both NotInRevenueJoin and a NotInRevenueKey, so
            ' the work tables exist and are joined.
            If CheckType = True Then
                NotInRevenueField = ",r.TotalNotInRevenue1,r1.TotalNotInRevenue2,up.TotalUsedPackage"
            End If
            ' Several shops, by bill: one row per shop. SaleDate carries a "Code:Name" label, for
            ' example "S01:Main", and the not-in-revenue tables are keyed by a.ShopID, which the
            ' join compares with their SaleDate column.
            If distinctDoctype = False And ReportByBill = True Then
                FindErrorOn = "Create Script For ReportByBill(AllShop)"
                If ReportByBillFilterOnlySaleModeID = "" Then
                    SummaryTableName = "Summary_TranReport"
                Else
                    SummaryTableName = "Summary_TranSaleModeReport"
                End If
                If CheckType = True Then
                    NotInRevenueKey = "a.ShopID"
                    NotInRevenueJoin = " left outer join DummyProductRevenue" & stamp & " r ON a.ShopID=r.SaleDate left outer join DummyProductRevenue1" & stamp & " r1 ON a.ShopID=r1.SaleDate left outer join DummyUsedPackage" & stamp & " up ON a.ShopID=up.SaleDate "
                End If
                SQL = "select CONCAT(a.ShopCode,':',a.ShopName) AS SaleDate,a.ShopID,a.ShopCode,a.ShopName,a.ShopOrdering," & _
                      "SUM(a.TotalBill) As TotalBill,SUM(a.TotalCustomer) As TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT," & _
                      "SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT," & _
                      "SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(a.TotalDiscount) AS TotalDiscount, SUM(a.SalePrice) AS SalePrice," & _
                      "SUM(a.TotalRetailPrice) As RetailPrice, Sum(a.TransactionExemptVAT) as TransactionExemptVAT " & IncomeTypeSQL & NotInRevenueField & _
                      " FROM " & SummaryTableName & " a" & NotInRevenueJoin & " where 0=0 " & FilterDocTypeCriteria & DocTypeCriteria & " group by a.ShopID,a.ShopCode,a.ShopName,a.ShopOrdering Order By a.ShopOrdering,a.ShopID"

                If CheckReportOriginalPayType = False Then
                    PayTypeNameSQL = "PayTypeID, PayTypeName"
                    PayTypeGroupSQL = "PayTypeID, PayTypeName"
                Else
                    PayTypeNameSQL = "OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName"
                    PayTypeGroupSQL = "OriginalPayTypeID, OriginalPayTypeName"
                End If

                If (ReportByBillFilterOnlySaleModeID = "") Then
                    SummaryTableName = "Summary_PaymentReport"
                    AllShopSaleModeCriteria = ""
                Else
                    SummaryTableName = "Summary_PaymentReportBySaleMode"
                    AllShopSaleModeCriteria = " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
                End If
                ' Payment rows per shop take their label from ProductLevel in the same "Code:Name"
                ' form as the main query, ordered by ProductLevelOrder.
                PaymentSummary = "select CONCAT(pl.ProductLevelCode,':',pl.ProductLevelName) AS SaleDate,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder, " & PayTypeNameSQL & ",SUM(TotalPay) AS TotalPay," & _
                                 "SUM(TotalPayDiscount) AS TotalPayDiscount, sum(TotalVAT) AS TotalVAT, IsSale, IsVAT,  IsOtherReceipt From " & SummaryTableName & " a, ProductLevel pl Where a.ShopID=pl.ProductLevelID " & DummyPayTypeGroupCriteria & strNotInRevenue & AllShopSaleModeCriteria & " Group By " & PayTypeGroupSQL & ",IsSale,IsVAT,IsOtherReceipt,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder Order by pl.ProductLevelOrder,pl.ProductLevelID,PayTypeID"

                ' Other income is read from the raw transaction tables, limited to issued receipts
                ' (ReceiptID > 0) and active income lines, and grouped per shop and income type.
                IncomeSummary = "select CONCAT(pl.ProductLevelCode,':',pl.ProductLevelName) AS SaleDate,a.ShopID,pl.ProductLevelOrder,b.IncomeTypeID,c.IncomeCode AS IncomeName," & _
                                "SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c, ProductLevel pl where a.transactionid=b.transactionid and " & _
                                "a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ShopID=pl.ProductLevelID " & _
                                "AND a.ReceiptID>0 AND b.IncomeStatus=1 " & FilterDocTypeCriteria & DummyPayTypeGroupCriteria & _
                                AllShopSaleModeCriteria & _
                                " group by b.IncomeTypeID,c.IncomeCode,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder order by pl.ProductLevelOrder,pl.ProductLevelID,b.IncomeTypeID"

                ' FORCOMPANY_LANLAVEL gets total cash-out per shop (TotalCashOutPrice ×
                ' CashMovement). Other company types get only refund cash (type 6), and only when
                ' refund display is on.
                If intReportForCompany = FORCOMPANY_LANLAVEL Then
                    CashInOutSQL = "Select CONCAT(pl.ProductLevelCode,':',pl.ProductLevelName) AS SaleDate,ot.ShopID,pl.ProductLevelOrder, SUM(ot.TotalCashOutPrice * ot.CashMovement) AS TotalCashOutPrice from CashOutOrderTransaction ot, ProductLevel pl where ot.ShopID = pl.ProductLevelID AND ot.TransactionStatusID = 2 " & _
                                CashOutDetailCriteria & " Group By pl.ProductLevelCode, pl.ProductLevelName,ot.ShopID, pl.ProductLevelOrder Order By ProductLevelOrder,ShopID "
                Else
                    If DisplayRefundCash = True Then
                        CashInOutSQL = "Select CONCAT(pl.ProductLevelCode,':',pl.ProductLevelName) AS SaleDate,ot.ShopID,pl.ProductLevelOrder, SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from CashOutOrderTransaction ot, CashOutOrderDetail od, ProductLevel pl where ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                                    " od.CashOutType = 6 AND ot.ShopID = pl.ProductLevelID " & CashOutDetailCriteria & _
                                    " Group By pl.ProductLevelCode, pl.ProductLevelName,ot.ShopID, pl.ProductLevelOrder Order By ProductLevelOrder,ShopID "
                    End If
                End If

            ElseIf noDocDetail = True Then

                ' A single shop, one row per bill, read directly from OrderTransaction instead of
                ' the summary tables.
                FindErrorOn = "Create Script For ReportByBill(OneShop)"

                ' DummyDocType holds document type 11 in the report language. It is joined as dt1
                ' to give the header of a linked full tax invoice, and it is dropped after the
                ' report is built.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType" & stamp, objCnn)
                objDB.sqlExecute("create table DummyDocType" & stamp & " (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
                objDB.sqlExecute("insert into DummyDocType" & stamp & " select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

                'OrderTransaction Field
                Dim orderTransactionHaveReceiptProductRetailPriceField As Boolean
                Dim salePriceField As String
                Dim retailPriceField As String

                ' When ReceiptProductRetailPrice exists, sale = retail − discount. Otherwise sale
                ' = ReceiptSalePrice − ServiceCharge − ServiceChargeVAT − TransactionExcludeVAT,
                ' and retail = that + ReceiptDiscount. For example, 110 − 8 − 2 − 0 = 100 sale,
                ' and with a discount of 5, retail is 105.
                orderTransactionHaveReceiptProductRetailPriceField = Manager.CheckColumnExist("ordertransaction", "ReceiptProductRetailPrice", objCnn)

                If (orderTransactionHaveReceiptProductRetailPriceField = True) Then
                    salePriceField = "a.ReceiptProductRetailPrice-a.ReceiptDiscount"

                    retailPriceField = "a.ReceiptProductRetailPrice"
                Else

                    salePriceField = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT"

                    retailPriceField = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT+a.ReceiptDiscount"
                End If
                ' Reset to unsummed per-row columns, because this query has no GROUP BY.
                IncomeTypeSQL = ""
                If CheckTable = True Then
                    IncomeTypeSQL = IncomeTypeSQL & ",a.OtherIncome,a.OtherIncomeVAT"
                End If

                ' When the column is missing, a literal 0 takes its place, so the result always
                ' has a TransactionExemptVAT column.
                If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(objDB, objCnn, "OrderTransaction", "TransactionExemptVAT") = True Then
                    IncomeTypeSQL = IncomeTypeSQL & ", a.TransactionExemptVAT "
                Else
                    IncomeTypeSQL = IncomeTypeSQL & ", 0 as TransactionExemptVAT "
                End If

                Dim paidStaffTrackingField As String
                Dim paidStaffTrackingTable As String
                ' Program property (9,1,6) equal to 1 adds open, paid, begin and end times and the
                ' paying staff's code and names, joining Staffs on PaidStaffID.
                If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(DBUtil, objCnn, 9, 1, 6, 0) = 1 Then
                    paidStaffTrackingField = ", a.OpenTime, a.PaidTime, a.BeginTime, a.EndTime, s.StaffCode as PaidStaffCode, " & _
                                             " s.StaffFirstName as PaidStaffFirstName, s.StaffLastName as PaidStaffLastName "

                    paidStaffTrackingTable = " LEFT OUTER JOIN Staffs s ON s.StaffID = a.PaidStaffID "
                Else
                    paidStaffTrackingField = ""
                    paidStaffTrackingTable = ""
                End If
                ' The work tables are keyed by the raw "TransactionID:ComputerID" text, for
                ' example "120:3". The join compares against that expression, not against the
                ' "T=120:C=3" label shown as SaleDate.
                If CheckType = True Then
                    NotInRevenueKey = "CONCAT(a.TransactionID,':',a.ComputerID)"
                    NotInRevenueJoin = " left outer join DummyProductRevenue" & stamp & " r ON CONCAT(a.TransactionID,':',a.ComputerID)=r.SaleDate left outer join DummyProductRevenue1" & stamp & " r1 ON CONCAT(a.TransactionID,':',a.ComputerID)=r1.SaleDate left outer join DummyUsedPackage" & stamp & " up ON CONCAT(a.TransactionID,':',a.ComputerID)=up.SaleDate "
                End If

                ' Each bill counts as one TotalBill. Because dt.LangID is tested in WHERE, a bill
                ' appears only when its document type has a row in the report language. Only
                ' DocTypeCriteria filters here, not the status fragment.
                SQL = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ShopID, " & _
                        " a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType, " & _
                        " dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader, " & _
                        " a.TransactionVATable AS TransactionVATable,1 AS TotalBill,a.NoCustomer AS TotalCustomer,a.TransactionVAT AS TransactionVAT,a.TransactionExcludeVAT AS TransactionExcludeVAT, " & _
                        " a.ServiceCharge AS ServiceCharge,a.ServiceChargeVAT AS ServiceChargeVAT,a.ReceiptTotalAmount AS Amount,a.TransactionName,a.QueueName," & _
                        retailPriceField & " AS RetailPrice, " & salePriceField & " AS SalePrice,a.ReceiptDiscount As TotalDiscount,a.TableID,t.TableNumber,t.TableName" & RebateDetail & IncomeTypeSQL & paidStaffTrackingField & NotInRevenueField & " FROM OrderTransaction a left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND " & _
                        "(a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) " & _
                        " left outer join OrderFullTaxInvoiceLink ftl ON a.TransactionID=ftl.TransactionID AND a.ComputerID=ftl.ComputerID AND ftl.FullTaxStatus=2 " & _
                        " left outer join OrderTransactionFullTaxInvoice ft ON ftl.FullTaxInvoiceID=ft.FullTaxInvoiceID AND ftl.FullTaxInvoiceComputerID=ft.FullTaxInvoiceComputerID " & _
                        " AND ft.FullTaxStatus=2 left outer join DummyDocType" & stamp & " dt1 ON ft.DocType=dt1.DocumentTypeID AND " & _
                        "ft.CloseComputerID=dt1.ComputerID " & _
                        " left outer join TableNo t ON a.TableID=t.TableID  " & paidStaffTrackingTable & NotInRevenueJoin & " where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & DocTypeCriteria & " Order By a.CloseComputerID,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID "

                ' With original pay types, a non-zero SmartcardType replaces PayTypeID when
                ' matching paytype rows.
                If CheckReportOriginalPayType = False Then
                    SearchJoinCriteria = " AND b.PayTypeID=c.TypeID "
                Else
                    SearchJoinCriteria = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
                End If

                ' Payments per bill and pay type. TotalPayDiscount is Amount ×
                ' PrepaidDiscountPercent / 100, rounded to 2 places per line before summing; for
                ' example, 250 at 3% gives 7.50.
                PaymentSummary = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType, " & _
                                 "c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                                 "sum(paymentVAT) AS TotalVAT, IsSale, IsVAT " & _
                                 "from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid " & SearchJoinCriteria & DocTypeCriteria & _
                                 " group by c.TypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

                ' Other income per bill, grouped on the same transaction keys and with the same
                ' "T=..:C=.." label as the main query.
                IncomeSummary = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType," & _
                                "b.IncomeTypeID,c.IncomeCode AS IncomeName, " & _
                                "SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where a.transactionid=b.transactionid and " & _
                                "a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND b.IncomeStatus=1 " & DocTypeCriteria & _
                                " group by a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID,b.IncomeTypeID,c.IncomeCode " & _
                                " order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

                If DisplayRefundCash = True Then
                    ' Refunds are attributed to the bill they refer to (the reference IDs), so
                    ' they line up with that bill's row label.
                    CashInOutSQL = "Select CONCAT('T=',ot.ReferenceTransactionID,':C=',ot.ReferenceComputerID) AS SaleDate, " & _
                            " ot.ReferenceTransactionID as TransactionID, ot.ReferenceComputerID as ComputerID, ot.ShopID, SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from CashOutOrderTransaction ot, CashOutOrderDetail od where " & _
                            "ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                            " od.CashOutType = 6" & CashOutDetailCriteria & " Group By " & _
                            "ot.ReferenceTransactionID, ot.ReferenceComputerID, ot.ShopID Order By ComputerID,TransactionID "
                End If

                SQLErr = SQL
                SQLErr = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(SQLErr, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"

            ElseIf ReportByTime = True Then

                FindErrorOn = "Create Script For ReportByTime"

                ' GroupByParam 1 groups by weekday. DAYNAME gives the label and WEEKDAY (0 for
                ' Monday through 6 for Sunday in MySQL) gives grouping and order, so dates from
                ' different weeks that fall on the same weekday share one row.
                If GroupByParam = 1 Then
                    If CheckType = True Then
                        ' The work tables are keyed by WEEKDAY, so their SaleDate column holds
                        ' 0–6.
                        NotInRevenueKey = "WEEKDAY(a.SaleDate)"
                        NotInRevenueJoin = " left outer join DummyProductRevenue" & stamp & " r ON WEEKDAY(a.SaleDate)=r.SaleDate left outer join DummyProductRevenue1" & stamp & " r1 ON WEEKDAY(a.SaleDate)=r1.SaleDate left outer join DummyUsedPackage" & stamp & " up ON WEEKDAY(a.SaleDate)=up.SaleDate "
                    End If

                    SQL = "select DAYNAME(a.SaleDate) AS SaleDate,SUM(a.TotalBill) As TotalBill,SUM(a.TotalCustomer) As TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) " & _
                          "AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT, Sum(a.TransactionExemptVAT) as TransactionExemptVAT, SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount," & _
                          "SUM(a.TotalDiscount) AS TotalDiscount, SUM(a.SalePrice) AS SalePrice,SUM(a.TotalRetailPrice) As RetailPrice" & IncomeTypeSQL & NotInRevenueField & _
                          " FROM Summary_TranReport a" & NotInRevenueJoin & " where 0=0 " & FilterDocTypeCriteria & DocTypeCriteria & " group by WEEKDAY(a.SaleDate) Order By WEEKDAY(a.SaleDate)"

                    If CheckReportOriginalPayType = False Then
                        PayTypeNameSQL = "PayTypeID, PayTypeName"
                        PayTypeGroupSQL = "PayTypeID, PayTypeName"
                    Else
                        PayTypeNameSQL = "OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName"
                        PayTypeGroupSQL = "OriginalPayTypeID, OriginalPayTypeName"
                    End If

                    ' Payments come from the summary table, grouped by weekday and ordered the
                    ' same way as the main query.
                    PaymentSummary = "select DAYNAME(a.SaleDate) AS SaleDate," & PayTypeNameSQL & ",SUM(TotalPay) AS TotalPay,SUM(TotalPayDiscount) AS TotalPayDiscount, " & _
                                     " Sum(TotalVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt From Summary_PaymentReport a Where 0=0 " & DummyPayTypeGroupCriteria & strNotInRevenue & " Group by " & PayTypeGroupSQL & ",IsSale,IsVAT,IsOtherReceipt,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate),PayTypeID"

                    ' Income comes from raw transactions, grouped per income type and weekday.
                    IncomeSummary = "select DAYNAME(a.SaleDate) AS SaleDate,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where a.transactionid=b.transactionid and " & _
                                    "a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                    " b.IncomeStatus=1 " & FilterDocTypeCriteria & DummyPayTypeGroupCriteria & " group by b.IncomeTypeID,c.IncomeCode,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate)"
                    If DisplayRefundCash = True Then
                        ' Refunds are grouped by the weekday of the cash-out date, not of the
                        ' original sale.
                        CashInOutSQL = "Select DAYNAME(ot.CashOutDate) AS SaleDate, ot.ShopID, " & _
                                " SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from CashOutOrderTransaction ot, CashOutOrderDetail od where ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND " & _
                                "ot.ComputerID = od.ComputerID AND " & _
                                " od.CashOutType = 6" & CashOutDetailCriteria & " Group By WEEKDAY(ot.CashOutDate), ot.ShopID Order By " & _
                                "WEEKDAY(ot.CashOutDate) "
                    End If
                Else
                    ' Any other GroupByParam groups by hour. When property 1049 is above 0 for any
                    ' selected shop, only hours with data are listed. Otherwise a list of every
                    ' hour in the opening window is built so that hours without sales still show
                    ' zeros.
                    CheckSummaryReport = False
                    DtList5 = objDB.List("select * from programpropertyvalue where ProgramTypeID=1 AND propertyid=1049 AND KeyID IN (" & strProductLevelID & ") AND PropertyValue>0", objCnn)
                    If DtList5.Rows.Count > 0 Then
                        CheckSummaryReport = True
                    End If

                    If CheckTable = True Then
                        ' The outer query reads derived table bb, whose columns can be NULL, so
                        ' each value is mapped to 0.
                        HourlyIncomeTypeSQL = ",IF(bb.OtherIncome is NULL,0,bb.OtherIncome) As OtherIncome,IF(bb.OtherIncomeVAT is NULL,0,bb.OtherIncomeVAT) As OtherIncomeVAT"
                    End If
                    If CheckType = True Then
                        NotInRevenueKey = "HOUR(" & PaidTimeFieldName & ")"
                        ' Keyed by the hour of the chosen time field. The join uses the
                        ' unqualified Hourly column, which resolves to bb.Hourly in the data-only
                        ' query and to aa.Hourly in the hour-list query.
                        NotInRevenueJoin = " left outer join DummyProductRevenue" & stamp & " r ON Hourly=r.SaleDate left outer join DummyProductRevenue1" & stamp & " r1 ON Hourly=r1.SaleDate left outer join DummyUsedPackage" & stamp & " up ON Hourly=up.SaleDate "
                    End If

                    If CheckSummaryReport = True Then
                        ' SQLErr holds the source table name here: the PaidTime variant when
                        ' GroupByParam is 3.
                        If CheckPaidTime = True Then
                            SQLErr = "Summary_HourlyReport_PaidTime"
                        Else
                            SQLErr = "Summary_HourlyReport"
                        End If

                        ' Every hourly sum comes from the per-hour summary table, filtered by
                        ' DocTypeCriteria only and ordered by hour.
                        SQL = "select bb.Hourly AS SaleDate,IF(bb.TransactionVATable is NULL,0,bb.TransactionVATable) As TransactionVATable,IF(bb.TotalBill is NULL,0,bb.TotalBill) As TotalBill,IF(bb.TotalCustomer is NULL,0,bb.TotalCustomer) As TotalCustomer,IF(bb.TransactionVAT is NULL,0,bb.TransactionVAT) As TransactionVAT,IF(bb.TransactionExcludeVAT is NULL,0,bb.TransactionExcludeVAT) As TransactionExcludeVAT,IF(bb.ServiceCharge is NULL,0,bb.ServiceCharge) As ServiceCharge,IF(bb.ServiceChargeVAT is NULL,0,bb.ServiceChargeVAT) As ServiceChargeVAT,IF(bb.TransactionExemptVAT is NULL,0,bb.TransactionExemptVAT) As TransactionExemptVAT, IF(bb.ReceiptTotalAmount is NULL,0,bb.ReceiptTotalAmount) As Amount,IF(bb.TotalRetailPrice is NULL,0,bb.TotalRetailPrice) As RetailPrice,IF(bb.SalePrice is NULL,0,bb.SalePrice) As SalePrice,IF(bb.TotalDiscount is NULL,0,bb.TotalDiscount) As TotalDiscount" & HourlyIncomeTypeSQL & NotInRevenueField & _
                              " from (select Hourly,SUM(a.TransactionVATable) AS TransactionVATable,SUM(TotalBill) AS TotalBill, SUM(TotalCustomer) AS TotalCustomer,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT, SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT, Sum(a.TransactionExemptVAT) as TransactionExemptVAT, " & _
                              " SUM(ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(TotalRetailPrice) AS TotalRetailPrice, " & _
                              " SUM(SalePrice) AS SalePrice,SUM(TotalDiscount) As TotalDiscount" & IncomeTypeSQL & " FROM " & SQLErr & " a where 0=0 " & DocTypeCriteria & " group by Hourly) bb" & NotInRevenueJoin & " Order By bb.Hourly"
                    Else

                        ' Only the first shop row's hours are used. A missing row or NULL hours
                        ' keep the defaults 0 and 23.
                        SQLErr = "select HOUR(OpenHour) As OpenHour,HOUR(CloseHour) As CloseHour from productlevel where ProductLevelID IN (" & strProductLevelID & ") "
                        dtOpenCloseHour = objDB.List(SQLErr, objCnn)

                        ftime = 0
                        ttime = 23

                        If dtOpenCloseHour.Rows.Count > 0 Then
                            If IsDBNull(dtOpenCloseHour.Rows(0)("OpenHour")) = False Then
                                ftime = CInt(dtOpenCloseHour.Rows(0)("OpenHour"))
                            End If
                            If IsDBNull(dtOpenCloseHour.Rows(0)("CloseHour")) = False Then
                                ttime = CInt(dtOpenCloseHour.Rows(0)("CloseHour"))
                            End If
                        End If

                        objDB.sqlExecute("DROP TABLE IF EXISTS DummyHourly" & stamp, objCnn)
                        objDB.sqlExecute("create table DummyHourly" & stamp & " (ID int, Hourly int)", objCnn)

                        ' rtime numbers the rows in display order. When the window does not wrap,
                        ' for example 8 to 22, hours 8..22 get IDs 1..15.
                        rtime = 1
                        otime = ttime
                        ' When opening is at or after closing, the first loop runs to 23 and the
                        ' second continues from 0. For example, 18 and 2 give 18..23 and then 0..2
                        ' (IDs 1..9). Equal hours such as 10 and 10 give 10..23 and then 0..9, so
                        ' each of the 24 hours appears exactly once.
                        If ftime >= ttime Then
                            otime = 23
                        End If
                        For i = ftime To otime
                            objDB.sqlExecute("insert into DummyHourly" & stamp & " (ID,Hourly) values (" & rtime & "," & i & ")", objCnn)
                            rtime = rtime + 1
                        Next
                        If ftime >= ttime Then
                            If ftime = ttime Then
                                otime = ttime - 1
                            Else
                                otime = ttime
                            End If

                            For i = 0 To otime
                                objDB.sqlExecute("insert into DummyHourly" & stamp & " (ID,Hourly) values (" & rtime & "," & i & ")", objCnn)
                                rtime = rtime + 1
                            Next
                        End If

                        If CheckPaidTime = True Then
                            SQLErr = "Summary_HourlyReport_PaidTime"
                        Else
                            SQLErr = "Summary_HourlyReport"
                        End If

                        ' The hour list is left-joined to the per-hour sums and ordered by aa.ID,
                        ' so a window past midnight keeps its order. For example, 23 is followed
                        ' by 0.
                        SQL = "select aa.Hourly AS SaleDate,IF(bb.TransactionVATable is NULL,0,bb.TransactionVATable) As TransactionVATable,IF(bb.TotalBill is NULL,0,bb.TotalBill) As TotalBill, " & _
                              "IF(bb.TotalCustomer is NULL,0,bb.TotalCustomer) As TotalCustomer,IF(bb.TransactionVAT is NULL,0,bb.TransactionVAT) As TransactionVAT,IF(bb.TransactionExcludeVAT is NULL,0,bb.TransactionExcludeVAT) As TransactionExcludeVAT," & _
                              "IF(bb.ServiceCharge is NULL,0,bb.ServiceCharge) As ServiceCharge,IF(bb.ServiceChargeVAT is NULL,0,bb.ServiceChargeVAT) As ServiceChargeVAT, " & _
                              "IF(bb.TransactionExemptVAT is NULL,0,bb.TransactionExemptVAT) As TransactionExemptVAT,IF(bb.ReceiptTotalAmount is NULL,0,bb.ReceiptTotalAmount) As Amount, " & _
                              "IF(bb.TotalRetailPrice is NULL,0,bb.TotalRetailPrice) As RetailPrice,IF(bb.SalePrice is NULL,0,bb.SalePrice) As SalePrice," & _
                              "IF(bb.TotalDiscount is NULL,0,bb.TotalDiscount) As TotalDiscount" & HourlyIncomeTypeSQL & NotInRevenueField & " from DummyHourly" & stamp & " aa left outer join (select Hourly As OpenHour," & _
                              "SUM(a.TransactionVATable) AS TransactionVATable,SUM(TotalBill) AS TotalBill,SUM(TotalCustomer) AS TotalCustomer,SUM(a.TransactionVAT) AS TransactionVAT, " & _
                              " SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT, " & _
                              "SUM(a.TransactionExemptVAT) as TransactionExemptVAT, SUM(ReceiptTotalAmount) AS ReceiptTotalAmount, " & _
                              " SUM(TotalRetailPrice) AS TotalRetailPrice, SUM(SalePrice) AS SalePrice,SUM(TotalDiscount) As TotalDiscount" & IncomeTypeSQL & " FROM " & SQLErr & _
                              " a where 0=0 " & DocTypeCriteria & " group by Hourly) bb ON aa.Hourly=bb.OpenHour" & NotInRevenueJoin & " Order By aa.ID"
                    End If

                    If CheckReportOriginalPayType = False Then
                        SearchJoinCriteria = " AND b.PayTypeID=c.TypeID "
                    Else
                        SearchJoinCriteria = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
                    End If

                    ' Hourly payments come from raw paydetail rows, grouped by the hour of the
                    ' chosen time field, with both the status and the document-type filters, so
                    ' the time-of-day bounds apply.
                    PaymentSummary = "select HOUR(" & PaidTimeFieldName & ") AS SaleDate,c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid " & SearchJoinCriteria & FilterDocTypeCriteria & DocTypeCriteria & " group by c.TypeID,c.PayType,IsSale,IsVAT,HOUR(" & PaidTimeFieldName & ")  order by SaleDate, PayTypeID"

                    IncomeSummary = "select HOUR(" & PaidTimeFieldName & ") AS SaleDate,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where a.transactionid=b.transactionid and " & _
                                    "a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                    " b.IncomeStatus=1 " & FilterDocTypeCriteria & DocTypeCriteria & " group by b.IncomeTypeID,c.IncomeCode,HOUR(" & PaidTimeFieldName & ")  Order by SaleDate,IncomeTypeID"

                    If DisplayRefundCash = True Then
                        ' Refunds are grouped by the hour of the original transaction's time
                        ' field, not by the cash-out time.
                        CashInOutSQL = "Select HOUR(" & PaidTimeFieldName & ") AS SaleDate, ot.ShopID, " & _
                               " SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from OrderTransaction a, CashOutOrderTransaction ot, CashOutOrderDetail od where a.TransactionID = ot.ReferenceTransactionID AND a.ComputerID = ot.ReferenceComputerID AND " & _
                               " ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                               " od.CashOutType = 6" & CashOutDetailCriteria & " Group By HOUR(" & PaidTimeFieldName & "), ot.ShopID Order By SaleDate "
                    End If
                End If

            Else

                ' ViewOption 4 groups by month. The month name comes from DATE_FORMAT '%M' and
                ' grouping uses MONTH, so the same month from two different years falls into one
                ' row.
                If ViewOption = 4 Then
                    If ReportByBillFilterOnlySaleModeID = "" Then
                        SummaryTableName = "Summary_TranReport"
                    Else
                        SummaryTableName = "Summary_TranSaleModeReport"
                    End If
                    If CheckType = True Then
                        ' The work tables are keyed by MONTH (1–12), matching the grouping of the
                        ' main query.
                        NotInRevenueKey = "MONTH(a.SaleDate)"
                        NotInRevenueJoin = " left outer join DummyProductRevenue" & stamp & " r ON MONTH(a.SaleDate)=r.SaleDate left outer join DummyProductRevenue1" & stamp & " r1 ON MONTH(a.SaleDate)=r1.SaleDate left outer join DummyUsedPackage" & stamp & " up ON MONTH(a.SaleDate)=up.SaleDate "
                    End If
                    SQL = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,SUM(a.TotalBill) As TotalBill,SUM(a.TotalCustomer) As TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT, " & _
                          "SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT, SUM(a.TransactionExemptVAT) as TransactionExemptVAT, SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(a.TotalDiscount) AS TotalDiscount, " & _
                          "SUM(a.SalePrice) AS SalePrice,SUM(a.TotalRetailPrice) As RetailPrice" & IncomeTypeSQL & NotInRevenueField & " FROM " & SummaryTableName & " a" & NotInRevenueJoin & " where 0=0 " & FilterDocTypeCriteria & DocTypeCriteria & " group by MONTH(a.SaleDate) Order By  MONTH(a.SaleDate)"

                    If CheckReportOriginalPayType = False Then
                        PayTypeNameSQL = "PayTypeID, PayTypeName"
                        PayTypeGroupSQL = "PayTypeID, PayTypeName"
                    Else
                        PayTypeNameSQL = "OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName"
                        PayTypeGroupSQL = "OriginalPayTypeID, OriginalPayTypeName"
                    End If

                    If (ReportByBillFilterOnlySaleModeID = "") Then
                        SummaryTableName = "Summary_PaymentReport"
                        AllShopSaleModeCriteria = ""
                    Else
                        SummaryTableName = "Summary_PaymentReportBySaleMode"
                        AllShopSaleModeCriteria = " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
                    End If

                    PaymentSummary = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate," & PayTypeNameSQL & ",SUM(TotalPay) AS TotalPay,SUM(TotalPayDiscount) AS TotalPayDiscount, sum(TotalVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt" & _
                                     " from " & SummaryTableName & " a where 0=0 " & DummyPayTypeGroupCriteria & strNotInRevenue & AllShopSaleModeCriteria & " group by " & PayTypeGroupSQL & ",IsSale,IsVAT,IsOtherReceipt,MONTH(a.SaleDate) order by MONTH(a.SaleDate),PayTypeID"

                    IncomeSummary = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where a.transactionid=b.transactionid and " & _
                                    "a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                    " b.IncomeStatus=1 " & FilterDocTypeCriteria & DummyPayTypeGroupCriteria & AllShopSaleModeCriteria & " group by b.IncomeTypeID,c.IncomeCode,MONTH(a.SaleDate) order by MONTH(a.SaleDate),b.IncomeTypeID"

                    If DisplayRefundCash = True Then
                        ' With a sale-mode filter, the refund query joins OrderTransaction so the
                        ' sale mode of the referenced sale can be tested. Without a filter, the
                        ' join is left out.
                        If ReportByBillFilterOnlySaleModeID <> "" Then
                            CashInOutSQL = "Select DATE_FORMAT(ot.CashOutDate,'%M') AS SaleDate, ot.ShopID, " & _
                           " SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from OrderTransaction a, CashOutOrderTransaction ot, CashOutOrderDetail od where a.TransactionID = ot.ReferenceTransactionID AND a.ComputerID = ot.ReferenceComputerID AND " & _
                           " ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                           " a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") AND  od.CashOutType = 6" & CashOutDetailCriteria & " Group By DATE_FORMAT(ot.CashOutDate,'%M'), ot.ShopID Order By SaleDate "
                        Else
                            CashInOutSQL = "Select DATE_FORMAT(ot.CashOutDate,'%M') AS SaleDate, ot.ShopID, " & _
                                " SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from CashOutOrderTransaction ot, CashOutOrderDetail od where ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND " & _
                                "ot.ComputerID = od.ComputerID AND " & _
                                " od.CashOutType = 6" & CashOutDetailCriteria & " Group By DATE_FORMAT(ot.CashOutDate,'%M'), ot.ShopID Order By SaleDate "
                        End If
                    End If
                Else
                    ' The default view gives one row per SaleDate from the transaction summary, or
                    ' from the sale-mode summary when filtered.
                    If ReportByBillFilterOnlySaleModeID = "" Then
                        SummaryTableName = "Summary_TranReport"
                    Else
                        SummaryTableName = "Summary_TranSaleModeReport"
                    End If

                    If CheckType = True Then
                        ' Keyed by a.SaleDate, so each work-table row matches one day of the view.
                        NotInRevenueKey = "a.SaleDate"
                        NotInRevenueJoin = " left outer join DummyProductRevenue" & stamp & " r ON a.SaleDate=r.SaleDate left outer join DummyProductRevenue1" & stamp & " r1 ON a.SaleDate=r1.SaleDate left outer join DummyUsedPackage" & stamp & " up ON a.SaleDate=up.SaleDate "
                    End If

                    SQL = "select a.SaleDate,SUM(a.TotalBill) As TotalBill,SUM(a.TotalCustomer) As TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT, " & _
                          "SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT, SUM(a.TransactionExemptVAT) as TransactionExemptVAT, SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(a.TotalDiscount) AS TotalDiscount, " & _
                          "SUM(a.SalePrice) AS SalePrice,SUM(a.TotalRetailPrice) As RetailPrice" & IncomeTypeSQL & NotInRevenueField & " FROM " & SummaryTableName & " a" & NotInRevenueJoin & " where 0=0 " & FilterDocTypeCriteria & DocTypeCriteria & " group by a.SaleDate Order By a.SaleDate"

                    If CheckReportOriginalPayType = False Then
                        PayTypeNameSQL = "PayTypeID, PayTypeName"
                        PayTypeGroupSQL = "PayTypeID, PayTypeName"
                    Else
                        PayTypeNameSQL = "OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName"
                        PayTypeGroupSQL = "OriginalPayTypeID, OriginalPayTypeName"
                    End If

                    If (ReportByBillFilterOnlySaleModeID = "") Then
                        SummaryTableName = "Summary_PaymentReport"
                        AllShopSaleModeCriteria = ""
                    Else
                        SummaryTableName = "Summary_PaymentReportBySaleMode"
                        AllShopSaleModeCriteria = " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
                    End If

                    ' Payments per day come from the same summary table choice as the main query,
                    ' with the IsOtherReceipt restriction.
                    PaymentSummary = "select a.SaleDate," & PayTypeNameSQL & ",SUM(TotalPay) AS TotalPay,SUM(TotalPayDiscount) AS TotalPayDiscount, sum(TotalVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from " & SummaryTableName & " a where 0=0 " & DummyPayTypeGroupCriteria & strNotInRevenue & AllShopSaleModeCriteria & " group by " & PayTypeGroupSQL & ",IsSale,IsVAT,IsOtherReceipt,a.SaleDate order by a.SaleDate,PayTypeID"

                    IncomeSummary = "select a.SaleDate,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where a.transactionid=b.transactionid and " & _
                                    "a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                    " b.IncomeStatus=1 " & FilterDocTypeCriteria & DummyPayTypeGroupCriteria & AllShopSaleModeCriteria & " group by b.IncomeTypeID,c.IncomeCode,a.SaleDate " & _
                                    " order by a.SaleDate,b.IncomeTypeID"

                    If DisplayRefundCash = True Then
                        If ReportByBillFilterOnlySaleModeID <> "" Then
                            ' Refunds are dated by the cash-out date. With a sale-mode filter, the
                            ' referenced sale is joined so its sale mode can be checked.
                            CashInOutSQL = "Select ot.CashOutDate AS SaleDate, ot.ShopID, " & _
                           " SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from OrderTransaction a, CashOutOrderTransaction ot, CashOutOrderDetail od where a.TransactionID = ot.ReferenceTransactionID AND a.ComputerID = ot.ReferenceComputerID AND " & _
                           " ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                           " a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") AND  od.CashOutType = 6" & CashOutDetailCriteria & " Group By ot.CashOutDate, ot.ShopID Order By SaleDate "
                        Else
                            CashInOutSQL = "Select ot.CashOutDate AS SaleDate, ot.ShopID, " & _
                                " SUM(od.CashOutPrice * ot.CashMovement) AS RefundCash from CashOutOrderTransaction ot, CashOutOrderDetail od where ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND " & _
                                "ot.ComputerID = od.ComputerID AND " & _
                                " od.CashOutType = 6" & CashOutDetailCriteria & " Group By ot.CashOutDate, ot.ShopID Order By SaleDate "
                        End If
                    End If
                End If
            End If

            ' The key is set only when CheckType is True, by whichever branch ran. The three work
            ' tables must be created here, before the main query below runs, because that query
            ' joins them.
            If NotInRevenueKey <> "" Then
                ' One row a key (the day, weekday, month, bill, hour or shop of a row of the view) in each work table, so its columns join the view's rows unsummed.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue" & stamp, objCnn)
                objDB.sqlExecute("create table DummyProductRevenue" & stamp & " select " & NotInRevenueKey & " AS SaleDate,SUM(c.SalePrice) AS TotalNotInRevenue1 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=1 " & DocTypeCriteria & " group by " & NotInRevenueKey, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1" & stamp, objCnn)
                objDB.sqlExecute("create table DummyProductRevenue1" & stamp & " select " & NotInRevenueKey & " AS SaleDate,SUM(c.SalePrice) AS TotalNotInRevenue2 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=2 " & DocTypeCriteria & " group by " & NotInRevenueKey, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage" & stamp, objCnn)
                Dim CommissionField As String = "c.CommissionPrice"
                ' When any selected shop has DisplayReceiptVATableType 1, package commission is
                ' counted with its VAT.
                If objDB.List("select * from ProductLevel where ProductLevelID IN (" & strProductLevelID & ") AND DisplayReceiptVATableType=1", objCnn).Rows.Count > 0 Then
                    CommissionField = "c.CommissionPrice+c.CommissionPriceVAT"
                End If
                objDB.sqlExecute("create table DummyUsedPackage" & stamp & " select " & NotInRevenueKey & " AS SaleDate,SUM(" & CommissionField & ") AS TotalUsedPackage FROM OrderTransaction a, OrderDetail b, PackageHistory c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & DocTypeCriteria & " group by " & NotInRevenueKey, objCnn)
            End If

            FindErrorOn = "Create Payment Data For ReportByBill/Time"
            ' These overall payment totals feed SaleReportByDate next to the per-row PayData. With
            ' original pay types, ConvertToPayTypeID keeps the smallest underlying PayTypeID of
            ' each group.
            If CheckReportOriginalPayType = False Then
                PayTypeNameSQL = "PayTypeID, PayTypeName"
                PayTypeGroupSQL = "PayTypeID, PayTypeName"
            Else
                PayTypeNameSQL = "OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName"
                PayTypeGroupSQL = "OriginalPayTypeID, OriginalPayTypeName"
            End If

            If (ReportByBillFilterOnlySaleModeID = "") Then
                SummaryTableName = "Summary_PaymentReport"
                AllShopSaleModeCriteria = ""
            Else
                SummaryTableName = "Summary_PaymentReportBySaleMode"
                AllShopSaleModeCriteria = " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
            End If

            PaymentSQL = "select " & PayTypeNameSQL & ",SUM(TotalPay) AS TotalPay,SUM(TotalPayDiscount) AS TotalPayDiscount, " & _
                         " Sum(TotalVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt, Min(PayTypeID) as ConvertToPayTypeID from " & SummaryTableName & " a where 0=0 " & DummyPayTypeGroupCriteria & strNotInRevenue & AllShopSaleModeCriteria & " Group by " & PayTypeGroupSQL & ",IsSale,IsVAT,IsOtherReceipt Order By PayTypeID,PayTypeName,IsSale DESC"

            dtDebug = DateTimeUtil.CurrentDateTime

            ' The main view query runs only now, after any not-in-revenue work tables it joins
            ' have been created.
            DataB = objDB.List(SQL, objCnn)

            dtDebug = dtDebug & "<BR>Out Data:" & DateTimeUtil.CurrentDateTime

            SQLErr = PaymentSummary

            ' PayData holds the payment rows of the chosen view, labelled by the same SaleDate
            ' form as DataB.
            PayData = objDB.List(PaymentSummary, objCnn)

            dtDebug = dtDebug & "<BR>Payment Data:" & DateTimeUtil.CurrentDateTime

            FindErrorOn = "Create Promotion Data For ReportByBill/Time"
            ' Promotions use the BySaleMode summary table when a sale-mode filter is set.
            If ReportByBillFilterOnlySaleModeID = "" Then
                SummaryTableName = "Summary_PromotionReport"
                AllShopSaleModeCriteria = ""
            Else
                SummaryTableName = "Summary_PromotionReportBySaleMode"
                AllShopSaleModeCriteria = " AND a.SaleMode IN (" & ReportByBillFilterOnlySaleModeID & ") "
            End If

            SQL = "select PromotionID,PromotionName,SUM(TotalDiscount) As TotalDiscount,SUM(PriceAfterDiscount) As PriceAfterDiscount from " & SummaryTableName & " a where 0=0 " & DummyPayTypeGroupCriteria & FilterDocTypeCriteria & AllShopSaleModeCriteria & " group by PromotionID,PromotionName order by SUM(TotalDiscount) DESC"

            DTList2 = objDB.List(SQL, objCnn)

            dtDebug = dtDebug & "<BR>Promotion Data:" & DateTimeUtil.CurrentDateTime

            ' Income is read only when a branch built IncomeSummary and the income table exists.
            ' Otherwise an empty table is passed.
            If IncomeSummary <> "" And CheckTable = True Then
                IncomeData = objDB.List(IncomeSummary, objCnn)
            Else
                IncomeData = objDB.List("select * from BankName where 0=1", objCnn)
            End If

            ' Only some branches set CashInOutSQL. The table name tells which kind it is:
            ' CashInOutData for the total cash-out query when refund display is off, otherwise
            ' CashInOutRefundCashData.
            If CashInOutSQL <> "" Then
                FindErrorOn = "Create CashInOut Data For ReportByBill All Shop (For Lanlavel) "
                DTList = objDB.List(CashInOutSQL, objCnn)
                If (DisplayRefundCash = False) Then
                    DTList.TableName = "CashInOutData"
                Else
                    DTList.TableName = "CashInOutRefundCashData"
                End If
                dsAdditoinalData.Tables.Add(DTList)
            End If

            dtDebug = dtDebug & "<BR>Income Data:" & DateTimeUtil.CurrentDateTime

            FindErrorOn = "Generate Output From SaleReportByDate"
            ' PaymentSQL is executed inline as it is passed in. SaleReportByDate receives every
            ' table gathered above and fills GraphData and additionalColumnName.
            returnOutput = SaleReportByDate(GraphData, additionalColumnName, GrayBGColor, AdminBGColor, strProductLevelID, ViewOption, ReceiptSaleNonSaleType, StartDate, EndDate, DataB, objDB.List(PaymentSQL, objCnn), RDataB, PayTypeList, PayData, DTList2, CheckTable, IncomeData, IncomeType, ReportByBillFilterOnlySaleModeID, dsAdditoinalData, DisplayGraph, noDocDetail, LangID, LangPath, objCnn)

            dtDebug = dtDebug & "<BR>Result Data:" & DateTimeUtil.CurrentDateTime

            ' DROP TABLE IF EXISTS lets the same statements run whichever branch ran and whichever
            ' work tables it created.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyHourly" & stamp, objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType" & stamp, objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue" & stamp & ",DummyProductRevenue1" & stamp & ",DummyUsedPackage" & stamp, objCnn)

            Return returnOutput

        Catch ex As Exception
            ' The step name and the full exception text are written to ErrorLog. Quotes are
            ' doubled for the SQL literal, and the time uses the ODBC {ts '...'} escape.
            SQLErr = "Sale Report Error At Step : " & FindErrorOn & " : " & ex.ToString
            SQLErr = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(SQLErr, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"
            objDB.sqlExecute(SQLErr, objCnn)
            ' stamp is still Nothing when the failure happens before it is assigned. VB compares
            ' Nothing as equal to "", so no drops run in that case.
            If stamp <> "" Then
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyHourly" & stamp, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType" & stamp, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS AllProductReport" & stamp, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue" & stamp & ",DummyProductRevenue1" & stamp & ",DummyUsedPackage" & stamp, objCnn)
            End If
            Throw ex
        End Try
    End Function
End Class
