' Adds a SaleReportByDate overload to the partial GenReports class that lacks a string-array
' parameter and delegates all work to the fuller overload.
Imports System.Data
Imports System.Data.OleDb
Imports POSDB
Imports POSReport.ReportClass
Imports BackOfficeClass.BackOfficeClass
Imports pRoMiSeUtil.pRoMiSeClass
Imports pRoMiSeLanguage.pRoMiSeLanguageClass
Imports POSSecurity.POSSecurity
Imports CostingClass.CostingClass
Partial Public Class GenReports


    ''' <summary>
    ''' Returns whatever string the fuller overload builds; GraphData stays ByRef, so any dataset
    ''' that overload assigns reaches this caller too.
    ''' </summary>
    Public Function SaleReportByDate(ByRef GraphData As DataSet, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        ' An empty String array fills the second argument; every other argument passes through
        ' unchanged and in order.
        Return SaleReportByDate(GraphData, New String() {}, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtTable, PaymentResult, PayByCreditMoney, PayTypeList, PayTypeData, displaygraph, DisplayReceipt, LangID, LangPath, objCnn)
    End Function
End Class
