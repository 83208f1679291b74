' POSMySQL: the database access, number formats and date texts the reports are built with.
Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    Public Class CDBUtil
        ' Runs a query on the open connection and returns its rows. Values given after the
        ' connection are bound in order to @p0, @p1, ...
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(NewCommand(sql, cnn, values))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ' Runs a statement (CREATE, INSERT, DROP, ALTER ...) and returns the rows it touched.
        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            Using cmd As MySqlCommand = NewCommand(sql, cnn, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function NewCommand(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, cnn)
            cmd.CommandTimeout = 0
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function
    End Class

    ' The number and date formats of the shop; FormatParam fills them from its settings.
    Public Class FormatClass
        Public CurrencyFormat As String = "#,##0.00"
        Public QtyFormat As String = "#,##0"
        Public PercentFormat As String = "#,##0.00%"
        Public NumericFormat As String = "#,##0.00"
        Public AccountingFormat As String = "#,##0.00;(#,##0.00)"
        Public TimeFormat As String = "HH:mm"
        Public ShortDateTime As String = "dd/MM/yyyy HH:mm"
        Public CultureString As String = "en-US"
    End Class

    Public Class UtilityFunction
        ' Reads the shop's settings row and copies each format it holds into FormatObject.
        Public Function FormatParam(ByVal FormatObject As FormatClass, ByVal LangID As Integer, ByVal cnn As MySqlConnection) As DataTable
            Dim dt As DataTable = New CDBUtil().List("select * from Property where PropertyID=1", cnn)
            If dt.Rows.Count > 0 Then
                For Each f As Reflection.FieldInfo In GetType(FormatClass).GetFields()
                    If dt.Columns.Contains(f.Name) AndAlso Not IsDBNull(dt.Rows(0)(f.Name)) Then f.SetValue(FormatObject, CStr(dt.Rows(0)(f.Name)))
                Next
            End If
            Return dt
        End Function
    End Class

    Public Class DBInfo
    End Class

End Namespace

Namespace Global.POSMySQL.GlobalFunctions

    Public Class MyDateTime
        ' The current time as an SQL datetime literal, ready to be joined into SQL text.
        Public Function CurrentDateTime() As String
            Return "'" & Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ' A day as an SQL date literal, for example '2024-03-01'.
        Public Function FormatDate(ByVal DayValue As Object, ByVal MonthValue As Object, ByVal YearValue As Object) As String
            Return "'" & New Date(CInt(YearValue), CInt(MonthValue), CInt(DayValue)).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ' A date as display text: "DateOnly" gives the day, "DateAndTime" the day and time,
        ' "TimeOnly" the time.
        Public Function FormatDateTime(ByVal DateValue As Date, ByVal FormatType As String, Optional ByVal LangID As Integer = 1, Optional ByVal cnn As MySqlConnection = Nothing) As String
            If FormatType = "DateAndTime" Then Return DateValue.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            If FormatType = "TimeOnly" Then Return DateValue.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return DateValue.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class FormatText
        ' The printed receipt number: header, two-digit year and month, then the running number.
        Public Function GetReceiptHeader(ByVal Header As Object, ByVal ReceiptYear As Object, ByVal ReceiptMonth As Object, ByVal ReceiptID As Object) As String
            Return CStr(Header) & (CInt(ReceiptYear) Mod 100).ToString("00") & CInt(ReceiptMonth).ToString("00") & "/" & CLng(ReceiptID).ToString("000000")
        End Function
    End Class

End Namespace
