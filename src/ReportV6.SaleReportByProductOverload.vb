Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Math
Imports POSBackOfficeReport
Imports Newtonsoft.Json.Linq
Imports BackOfficeClass
Imports pRoMiSeUtil.ClsJson
Imports pRoMiSeLanguage.LanguageClass

Partial Public Class ReportV6


#Region "Sale Report"
    ''' <summary>
    ''' Overload that passes every argument through unchanged. GraphData, ResultString, grandTotal
    ''' and VATTotal are ByRef, so whatever the full routine assigns to them reaches the caller.
    ''' </summary>
    Public Function SaleReportByProduct(ByVal BySaleMode As Boolean, ByVal forCompanyType As Integer, ByVal saleModeData As DataTable, ByVal PromotionData As DataTable, ByRef GraphData As DataSet, ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As String, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String
        ' The leading 1, the two False flags, the empty sale-mode filter and the new DataSet are
        ' fixed here, so callers needing other values must call the full overload directly.
        Return SaleReportByProduct(1, BySaleMode, forCompanyType, False, False, saleModeData, PromotionData, GraphData, ResultString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtTable, PaymentResult, PayByCreditMoney, "", New DataSet, LangID, LangPath, objCnn)
    End Function


#End Region


  End Class
