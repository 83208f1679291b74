' POSDBSQLFront: the front database checks and the error log.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.POSDBSQLFront

    Public Class POSUtilSQL
        Public Enum CashOutType
            ConsignmentVisaMaster = 7
        End Enum

        ''' <summary>
        ''' objDB is not used; the column check runs through CPreferences.CheckColumnExist on cnn.
        ''' </summary>
        Public Shared Function IsFieldNameExist(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal TableName As String, ByVal FieldName As String) As Boolean
            Return New BackOfficeClass.Configuration.CPreferences().CheckColumnExist(TableName, FieldName, cnn)
        End Function

        Public Shared Sub InsertErrorDetail(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal ErrorText As String)
            ' ErrorText is bound as @p0 rather than joined into the SQL text, and ErrorTime takes
            ' the database server's clock.
            objDB.sqlExecute("insert into ErrorLog (ErrorMessage, ErrorTime) values (@p0, NOW())", cnn, ErrorText)
        End Sub
    End Class

End Namespace
