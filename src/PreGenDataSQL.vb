' PreGenDataSQL: makes ready the Summary_* data a sale report reads.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.PreGenDataSQL

    Public Class PreGenSQL
        ' ReportTypes lists the summaries the caller reads next; ShopIDList and the dates bound the
        ' data it needs. The Summary_* views read the order tables directly, so readying them means
        ' making sure every one of them is there.
        Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal StaffRoleID As Integer, ByVal ReportTypes As String, ByVal ShopIDList As String, ByVal StartDate As String, ByVal EndDate As String)
            Call New ReportModule.ReportV6().CheckConfigReport(0, cnn)
        End Sub
    End Class

End Namespace
