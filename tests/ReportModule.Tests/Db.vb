Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The shop database of the tests: made once from db/schema.sql in the database REPORT_DB names,
' then emptied before each test, which inserts the rows it needs.
Public Module Db
    Public ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    Public ReadOnly LangPath As String = IO.Path.Combine(AppContext.BaseDirectory, "lang")
    Private cnn As MySqlConnection

    Private Function FindRoot(ByVal dir As String) As String
        Do Until IO.File.Exists(IO.Path.Combine(dir, "db", "schema.sql"))
            dir = IO.Path.GetDirectoryName(dir)
        Loop
        Return dir
    End Function

    ' An open connection to an empty shop database.
    Public Function Fresh() As MySqlConnection
        If cnn Is Nothing Then
            Dim builder As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("REPORT_DB"), "Server=127.0.0.1;Port=3306;Database=report_test;Uid=report;Pwd=report"))
            Dim name As String = builder.Database
            builder.Database = ""
            Using server As New MySqlConnection(builder.ConnectionString)
                server.Open()
                Call New MySqlCommand("DROP DATABASE IF EXISTS `" & name & "`; CREATE DATABASE `" & name & "`", server).ExecuteNonQuery()
            End Using
            builder.Database = name
            cnn = New MySqlConnection(builder.ConnectionString)
            cnn.Open()
            Call New MySqlScript(cnn, IO.File.ReadAllText(IO.Path.Combine(Root, "db", "schema.sql"))).Execute()
        End If
        Dim tables As New DataTable
        Call New MySqlDataAdapter("select TABLE_NAME from information_schema.TABLES where TABLE_SCHEMA=DATABASE() AND TABLE_TYPE='BASE TABLE'", cnn).Fill(tables)
        For Each row As DataRow In tables.Rows
            Exec("DELETE FROM `" & CStr(row(0)) & "`")
        Next
        Return cnn
    End Function

    ' Runs each statement, for the rows a test inserts.
    Public Sub Exec(ByVal ParamArray sql() As String)
        For Each s As String In sql
            Call New MySqlCommand(s, cnn).ExecuteNonQuery()
        Next
    End Sub
End Module
