' Provides shorter overloads of SaleReportByDate. Each one fills in a single default argument and
' forwards to the next longer overload, so every call ends in the version that takes a string
' array and the shop ID as text. The defaults are added in a fixed order: receiptSaleNonSaleType
' is set to 1, then a new DataSet is given for dsAdditionalData, then an empty filterSaleModeID,
' and finally an empty string array and CStr(ShopID). GraphData is passed ByRef at every step, so
' whatever the final overload assigns to it reaches the first caller. The returned string comes
' unchanged from the final overload.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Report
Imports CostingClass
Imports POSBackOfficeReport
Imports pRoMiSeUtil
Imports pRoMiSeLanguage
Imports pRoMiSeProgramProperty
Imports POSMySQL
Imports PreGenDataSQL

Partial Public Class ReportV6

#Region "4.2. SALE REPORT BY DATE"
    ''' <summary>
    ''' Callers that don't choose a receipt type get receiptSaleNonSaleType 1, inserted right after
    ''' ViewOption. All other arguments keep their order.
    ''' </summary>
    Public Function SaleReportByDate(ByRef GraphData As DataSet, GrayBGColor As String, AdminBGColor As String, ShopID As Integer, ViewOption As Integer, StartDate As String, EndDate As String, dtTable As DataTable, PaymentResult As DataTable, PayByCreditMoney As DataTable, PayTypeList As DataTable, PayTypeData As DataTable, PromotionData As DataTable, ChkIncome As Boolean, IncomeData As DataTable, IncomeType As DataTable, displaygraph As Boolean, DisplayReceipt As Boolean, LangID As Integer, LangPath As String, objCnn As MySqlConnection) As String
        Return SaleReportByDate(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption, 1, StartDate, EndDate, dtTable, PaymentResult, PayByCreditMoney, PayTypeList, PayTypeData, PromotionData, ChkIncome, IncomeData, IncomeType, displaygraph, DisplayReceipt, LangID, LangPath, objCnn)
    End Function
    Public Function SaleReportByDate(ByRef GraphData As DataSet, GrayBGColor As String, AdminBGColor As String, ShopID As Integer, ViewOption As Integer, receiptSaleNonSaleType As Integer, StartDate As String, EndDate As String, dtTable As DataTable, PaymentResult As DataTable, PayByCreditMoney As DataTable, PayTypeList As DataTable, PayTypeData As DataTable, PromotionData As DataTable, ChkIncome As Boolean, IncomeData As DataTable, IncomeType As DataTable, displaygraph As Boolean, DisplayReceipt As Boolean, LangID As Integer, LangPath As String, objCnn As MySqlConnection) As String
        ' Each call builds a fresh DataSet for dsAdditionalData, so no extra data carries over
        ' from one report to the next. It goes after IncomeType and before displaygraph.
        Return SaleReportByDate(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption, receiptSaleNonSaleType, StartDate, EndDate, dtTable, PaymentResult, PayByCreditMoney, PayTypeList, PayTypeData, PromotionData, ChkIncome, IncomeData, IncomeType, New DataSet, displaygraph, DisplayReceipt, LangID, LangPath, objCnn)
    End Function

    Public Function SaleReportByDate(ByRef GraphData As DataSet, GrayBGColor As String, AdminBGColor As String, ShopID As Integer, ViewOption As Integer, receiptSaleNonSaleType As Integer, StartDate As String, EndDate As String, dtTable As DataTable, PaymentResult As DataTable, PayByCreditMoney As DataTable, PayTypeList As DataTable, PayTypeData As DataTable, PromotionData As DataTable, ChkIncome As Boolean, IncomeData As DataTable, IncomeType As DataTable, dsAdditionalData As DataSet, displaygraph As Boolean, DisplayReceipt As Boolean, LangID As Integer, LangPath As String, objCnn As MySqlConnection) As String
        ' An empty string is passed as filterSaleModeID, between IncomeType and dsAdditionalData.
        ' Several neighbouring parameters share types, so a slip in the order here would still
        ' compile.
        Return SaleReportByDate(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption, receiptSaleNonSaleType, StartDate, EndDate, dtTable, PaymentResult, PayByCreditMoney, PayTypeList, PayTypeData, PromotionData, ChkIncome, IncomeData, IncomeType, "", dsAdditionalData, displaygraph, DisplayReceipt, LangID, LangPath, objCnn)
    End Function
    Public Function SaleReportByDate(ByRef GraphData As DataSet, GrayBGColor As String, AdminBGColor As String, ShopID As Integer, ViewOption As Integer, receiptSaleNonSaleType As Integer, StartDate As String, EndDate As String, dtTable As DataTable, PaymentResult As DataTable, PayByCreditMoney As DataTable, PayTypeList As DataTable, PayTypeData As DataTable, PromotionData As DataTable, ChkIncome As Boolean, IncomeData As DataTable, IncomeType As DataTable, filterSaleModeID As String, dsAdditionalData As DataSet, displaygraph As Boolean, DisplayReceipt As Boolean, LangID As Integer, LangPath As String, objCnn As MySqlConnection) As String
        ' ShopID is turned into text with CStr, so 12 becomes "12". An empty String array is
        ' placed right after GraphData, ahead of the two colour arguments.
        Return SaleReportByDate(GraphData, New String() {}, GrayBGColor, AdminBGColor, CStr(ShopID), ViewOption, receiptSaleNonSaleType, StartDate, EndDate, dtTable, PaymentResult, PayByCreditMoney, PayTypeList, PayTypeData, PromotionData, ChkIncome, IncomeData, IncomeType, filterSaleModeID, dsAdditionalData, displaygraph, DisplayReceipt, LangID, LangPath, objCnn)
    End Function
#End Region

End Class
