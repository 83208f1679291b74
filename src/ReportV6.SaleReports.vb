' Builds a sales report by funnelling a chain of SaleReports overloads, plus one by-product entry
' point, into the shared SaleReportProcess routine. Each shorter SaleReports overload fills in
' exactly one default value and calls the next longer one. The longest overload then hands
' everything to SaleReportProcess with the NormalSaleReport type. Output parameters such as
' IncomeType, PayTypeList, outputString, grandTotal, VATTotal and GraphData are passed ByRef at
' every step, so whatever SaleReportProcess writes into them reaches the original caller.
' GH_SaleReportByProduct skips the chain: it calls SaleReportProcess directly with fixed
' by-product options and keeps the totals and text output to itself.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Web
Imports AdminWebTooll
Imports POSSQLReports
Imports pRoMiSeUtil.GensUtil
Imports pRoMiSeUtil
Imports POSBackOfficeReport
Imports pRoMiSeLanguage
Imports POSMySQL
Imports pRoMiSeProgramProperty
Imports BackOfficeClass
Imports PreGenDataSQL
Imports CostingClass

Partial Public Class ReportV6

    ''' <summary>
    ''' Shortest overload and first link of the chain. It has no receipt-type argument, so it passes
    ''' the literal 1 in the ReceiptSaleNonSaleType position, between ReportByTime and GroupByParam.
    ''' Every other argument is forwarded in the same order. Callers that omit the receipt type
    ''' therefore always get the report SaleReportProcess produces for type 1.
    ''' </summary>
    Public Function SaleReports(ByRef IncomeType As DataTable, ByRef PayTypeList As DataTable, ByRef outputString As String, _
                                ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                ByRef GraphData As DataSet, _
                                ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, _
                                ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, _
                                ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, _
                                ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal ShopID As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, _
                                ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal BySaleMode As Boolean, ByVal StaffRoleID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Return SaleReports(IncomeType, PayTypeList, outputString, grandTotal, VATTotal, GraphData, ShowSummary, _
                           GrayBGColor, AdminBGColor, LangID, ViewOption, ReportByBill, ReportByProduct, ReportByTime, 1, GroupByParam, StartDate, EndDate, StartTimeHour, StartTimeMinute, EndTimeHour, _
                           EndTimeMinute, ShopID, TransactionID, ComputerID, DisplaySummary, ExpandReceipt, DisplayGraph, LangPath, BySaleMode, StaffRoleID, objCnn)
    End Function

    ''' <summary>
    ''' Adds the receipt-type choice but gives no access to the additional-data DataSet, which the
    ''' next overload in the chain requires.
    ''' </summary>
    Public Function SaleReports(ByRef IncomeType As DataTable, ByRef PayTypeList As DataTable, ByRef outputString As String, _
                                ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                ByRef GraphData As DataSet, _
                                ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, _
                                ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal ReceiptSaleNonSaleType As Integer, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, _
                                ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal ShopID As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, _
                                ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal BySaleMode As Boolean, ByVal StaffRoleID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        ' This DataSet is local and is never returned to the caller. Anything SaleReportProcess
        ' puts into it, or any DataSet it swaps in through the ByRef chain, is lost when this
        ' overload returns. Callers that need that data must call an overload that takes
        ' dsAdditoinalData.
        Dim emtpyDS As New DataSet
        Return SaleReports(IncomeType, PayTypeList, emtpyDS, outputString, grandTotal, VATTotal, GraphData, ShowSummary, _
                           GrayBGColor, AdminBGColor, LangID, ViewOption, ReportByBill, ReportByProduct, ReportByTime, ReceiptSaleNonSaleType, GroupByParam, StartDate, EndDate, StartTimeHour, StartTimeMinute, EndTimeHour, _
                           EndTimeMinute, ShopID, TransactionID, ComputerID, DisplaySummary, ExpandReceipt, DisplayGraph, LangPath, BySaleMode, StaffRoleID, objCnn)
    End Function

    ''' <summary>
    ''' Supplies an empty string for ReportByBillFilterOnlySaleModeID, placed between
    ''' ReceiptSaleNonSaleType and GroupByParam. How an empty filter is treated is decided entirely
    ''' by SaleReportProcess.
    ''' </summary>
    Public Function SaleReports(ByRef IncomeType As DataTable, ByRef PayTypeList As DataTable, ByRef dsAdditoinalData As DataSet, ByRef outputString As String, _
                                ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                ByRef GraphData As DataSet, _
                                ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, _
                                ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal ReceiptSaleNonSaleType As Integer, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, _
                                ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal ShopID As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, _
                                ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal BySaleMode As Boolean, ByVal StaffRoleID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Return SaleReports(IncomeType, PayTypeList, dsAdditoinalData, outputString, grandTotal, VATTotal, GraphData, ShowSummary, _
                           GrayBGColor, AdminBGColor, LangID, ViewOption, ReportByBill, ReportByProduct, ReportByTime, ReceiptSaleNonSaleType, "", GroupByParam, StartDate, EndDate, StartTimeHour, StartTimeMinute, EndTimeHour, _
                           EndTimeMinute, ShopID, TransactionID, ComputerID, DisplaySummary, ExpandReceipt, DisplayGraph, LangPath, BySaleMode, StaffRoleID, objCnn)
    End Function

    Public Function SaleReports(ByRef IncomeType As DataTable, ByRef PayTypeList As DataTable, ByRef dsAdditoinalData As DataSet, ByRef outputString As String, _
                                ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                ByRef GraphData As DataSet, _
                                ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, _
                                ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal ReceiptSaleNonSaleType As Integer, ByVal ReportByBillFilterOnlySaleModeID As String, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, _
                                ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal ShopID As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, _
                                ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal BySaleMode As Boolean, ByVal StaffRoleID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        ' A zero-length array is passed ByRef for the extra column names. Because it is a local,
        ' any array SaleReportProcess assigns back is dropped here, just like the additional
        ' DataSet in the overload above.
        Dim additionalColumnName As String() = {}
        Return SaleReports(IncomeType, PayTypeList, dsAdditoinalData, outputString, grandTotal, VATTotal, GraphData, additionalColumnName, ShowSummary, _
                           GrayBGColor, AdminBGColor, LangID, ViewOption, ReportByBill, ReportByProduct, ReportByTime, ReceiptSaleNonSaleType, ReportByBillFilterOnlySaleModeID, GroupByParam, StartDate, EndDate, StartTimeHour, StartTimeMinute, EndTimeHour, _
                           EndTimeMinute, ShopID, TransactionID, ComputerID, DisplaySummary, ExpandReceipt, DisplayGraph, LangPath, BySaleMode, StaffRoleID, objCnn)
    End Function

    ''' <summary>
    ''' Final SaleReports overload. Its shop argument is named groupOfShopID, while every shorter
    ''' overload fills that position from a parameter called ShopID. A single shop ID and a group
    ''' string therefore travel through the same argument. Keep the argument order intact: many
    ''' adjacent parameters share a type, so a swap would still compile but pass values into the
    ''' wrong slots.
    ''' </summary>
    Public Function SaleReports(ByRef IncomeType As DataTable, ByRef PayTypeList As DataTable, ByRef dsAdditoinalData As DataSet, ByRef outputString As String, _
                                ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                ByRef GraphData As DataSet, _
                                ByRef additionalColumnName As String(), _
                                ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, _
                                ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal ReceiptSaleNonSaleType As Integer, ByVal ReportByBillFilterOnlySaleModeID As String, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, _
                                ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal groupOfShopID As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, _
                                ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal BySaleMode As Boolean, ByVal StaffRoleID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        ' An empty product-ordering list is passed for the normal report. GH_SaleReportByProduct
        ' passes a one-element list in this slot instead.
        Dim productOrderString As String() = {}

        ' NormalSaleReport is the only report type any SaleReports overload selects. Every caller
        ' of this chain ends here with that type.
        Return SaleReportProcess(IncomeType, PayTypeList, dsAdditoinalData, outputString, _
                                 grandTotal, VATTotal, GraphData, additionalColumnName, ShowSummary, GrayBGColor, AdminBGColor, _
                                 LangID, ViewOption, ReportByBill, ReportByProduct, ReportByTime, _
                                 ReceiptSaleNonSaleType, ReportByBillFilterOnlySaleModeID, _
                                 GroupByParam, StartDate, EndDate, StartTimeHour, _
                                 StartTimeMinute, EndTimeHour, EndTimeMinute, groupOfShopID, TransactionID, ComputerID, _
                                 DisplaySummary, ExpandReceipt, DisplayGraph, LangPath, BySaleMode, StaffRoleID, SaleReportProcessType.NormalSaleReport, _
                                 productOrderString, objCnn)
    End Function

    ''' <summary>
    ''' Runs SaleReportProcess in the GreyHound_SaleByProduct mode with most options fixed. Bill and
    ''' time grouping are off, product grouping is on, GroupByParam is 1, and receipt expansion is
    ''' off. No start or end hour and minute are sent, and transaction and computer IDs are 0, so
    ''' only StartDate and EndDate bound the period. Results come back through the return value and
    ''' the ByRef PayTypeList, dsAdditoinalData, GraphData and additionalColumnName arguments.
    ''' </summary>
    Public Function GH_SaleReportByProduct(ByRef PayTypeList As DataTable, ByRef dsAdditoinalData As DataSet, ByRef GraphData As DataSet, _
                            ByRef additionalColumnName As String(), ByVal productOrderingType As String, _
                            ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                            ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReceiptSaleNonSaleType As Integer, ByVal ReportByBillFilterOnlySaleModeID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal groupOfShopID As String, ByVal DisplaySummary As Boolean, ByVal DisplayGraph As Boolean, _
                            ByVal LangPath As String, ByVal BySaleMode As Boolean, ByVal StaffRoleID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        ' outputString, grandTotal, VATTotal and IncomeType are locals that are never returned, so
        ' whatever SaleReportProcess writes to them is discarded. grandTotal and VATTotal are
        ' declared Decimal here, whereas the SaleReports chain forwards Double totals into the
        ' same positions.
        Dim outputString As String = ""
        Dim grandTotal As Decimal = 0
        Dim VATTotal As Decimal = 0
        Dim IncomeType As New DataTable
        Dim productOrderString As String()

        ' ReDim with upper bound 0 makes a one-element array. Index 0 is then the only slot, and
        ' it receives productOrderingType. For example, any ordering value passed in becomes the
        ' single entry of productOrderString.
        ReDim productOrderString(0)

        productOrderString(0) = productOrderingType

        ' The positional literals map onto SaleReportProcess parameters as follows. False, True
        ' and False are ReportByBill, ReportByProduct and ReportByTime. 1 is GroupByParam. The
        ' four empty strings are the start and end hour and minute. The two zeros are
        ' TransactionID and ComputerID. The False after DisplaySummary is ExpandReceipt.
        Return SaleReportProcess(IncomeType, PayTypeList, dsAdditoinalData, outputString, _
                                 grandTotal, VATTotal, GraphData, additionalColumnName, ShowSummary, GrayBGColor, AdminBGColor, _
                                 LangID, ViewOption, False, True, False, _
                                 ReceiptSaleNonSaleType, ReportByBillFilterOnlySaleModeID, _
                                 1, StartDate, EndDate, "", _
                                 "", "", "", groupOfShopID, 0, 0, _
                                 DisplaySummary, False, DisplayGraph, LangPath, BySaleMode, StaffRoleID, SaleReportProcessType.GreyHound_SaleByProduct, _
                                 productOrderString, objCnn)
    End Function

End Class
