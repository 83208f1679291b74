' pRoMiSeUtil: small text and time helpers.
Namespace Global.pRoMiSeUtil

    Public Class pRoMiSeUtil
        ' The time from BeginTime to EndTime as hours:minutes:seconds.
        Public Shared Function CompareBetween2TimeToTimeFormat(ByVal BeginTime As Date, ByVal EndTime As Date) As String
            Dim span As TimeSpan = EndTime - BeginTime
            Return Math.Floor(span.TotalHours).ToString() & ":" & span.Minutes.ToString("00") & ":" & span.Seconds.ToString("00")
        End Function

        ' The text made safe to stand inside a quoted SQL string.
        Public Shared Function ReplaceSuitableStringForSQL(ByVal Text As String) As String
            Return Replace(Replace(Text, "\", "\\"), "'", "''")
        End Function

        ' A day as an SQL date literal, as MyDateTime.FormatDate writes it.
        Public Shared Function FormatDateForMySQL(ByVal DateValue As Date) As String
            Return New POSMySQL.GlobalFunctions.MyDateTime().FormatDate(DateValue.Day, DateValue.Month, DateValue.Year)
        End Function
    End Class

End Namespace
