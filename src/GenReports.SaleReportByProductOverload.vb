' Offers a shorter overload of the product sale report that forwards every argument to the fuller
' overload, adding an empty string in one position.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.AdminClass
Imports Newtonsoft.Json
Imports ReportClass

Partial Public Class GenReports
#Region "Print Sale Report by Product by using temp"
    ''' <summary>
    ''' The ByRef parameters GraphData, ResultString, grandTotal and VATTotal are handed straight
    ''' through, so whatever the called overload assigns to them reaches this caller.
    ''' </summary>
    Function SaleReportByProduct(ByRef GraphData As DataSet, ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal LangID As Integer, ByVal LangPath As String, objCnn As MySqlConnection) As String
        ' The empty string goes between LangPath and objCnn, and all other arguments keep their
        ' order.
        Return SaleReportByProduct(GraphData, ResultString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtTable, PaymentResult, PayByCreditMoney, LangID, LangPath, "", objCnn)
    End Function
#End Region
End Class
