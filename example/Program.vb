Imports MySql.Data.MySqlClient

' Does what a back-office page does for the sale report by date:
'   dotnet run --project example -- <ShopID> <first day> <day after the last>, e.g. 1 2024-03-01 2024-04-01
Module Program
    ''' <summary>
    ''' Expects three arguments: the shop id, the first day and the day after the last, so the
    ''' period is half-open. With fewer arguments, or a date that will not parse, it throws before
    ''' any connection is opened.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim dates As New POSMySQL.GlobalFunctions.MyDateTime
        Dim first As Date = Date.Parse(args(1)), after As Date = Date.Parse(args(2))
        ' When the REPORT_DB environment variable is set, it replaces the built-in local
        ' connection string. Using closes the connection even if the report throws.
        Using cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("REPORT_DB"), "Server=127.0.0.1;Port=3306;Database=shop;Uid=report;Pwd=report"))
            cnn.Open()
            Dim report As New ReportModule.ReportV6
            report.CheckConfigReport(1, cnn)
            Dim incomeType As DataTable = Nothing, payTypes As DataTable = Nothing
            Dim output As String = "", grandTotal As Double, vatTotal As Double
            ' Both ends of the period go through FormatDate, and the shop id is passed as the raw
            ' first-argument text.
            Dim html As String = report.SaleReports(incomeType, payTypes, output, grandTotal, vatTotal, New DataSet, True, "#eeeeee", "#cccccc", 1, 1,
                                                    False, False, False, 0, dates.FormatDate(first.Day, first.Month, first.Year), dates.FormatDate(after.Day, after.Month, after.Year),
                                                    "", "", "", "", args(0), 0, 0, True, False, False, IO.Path.Combine(AppContext.BaseDirectory, "lang"), False, 1, cnn)
            ' The returned markup and the output string are joined inside one table element and
            ' printed.
            Console.WriteLine("<table>" & html & output & "</table>")
        End Using
    End Sub
End Module
