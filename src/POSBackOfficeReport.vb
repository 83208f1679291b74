' POSBackOfficeReport: shared pieces of the back-office reports.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.POSBackOfficeReport

    ' The extra columns the credit card report shows.
    Public Class Report_CreditCard_DisplayAdditionalColumn
        Public Column_CardHolderName As Boolean
    End Class

    Public Class BackOfficeReport
        ' Text RowNo of a language table, or DefaultText when the table lacks it.
        Public Shared Function GetLanguageText(ByVal LangTable As DataTable, ByVal RowNo As Integer, ByVal LangColumn As String, ByVal DefaultText As String) As String
            If LangTable Is Nothing OrElse RowNo >= LangTable.Rows.Count OrElse Not LangTable.Columns.Contains(LangColumn) Then Return DefaultText
            Dim text As Object = LangTable.Rows(RowNo)(LangColumn)
            If IsDBNull(text) OrElse CStr(text) = "" Then Return DefaultText
            Return CStr(text)
        End Function

        ' The card holder column is shown when program setting 2/1/1050 is 1.
        Public Shared Function CreditCardReport_GetDisplayAdditionalColumn(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection) As Report_CreditCard_DisplayAdditionalColumn
            Dim result As New Report_CreditCard_DisplayAdditionalColumn
            result.Column_CardHolderName = CInt(pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(objDB, cnn, 2, 1, 1050, 0)) = 1
            Return result
        End Function
    End Class

End Namespace
