Imports ReportModule

Public Class ReportV6SaleTests
    Private Function SaleReport(ByVal ShopID As String, Optional ByVal ReportByBill As Boolean = False, Optional ByVal ReportByProduct As Boolean = False, Optional ByVal ReportByTime As Boolean = False, Optional ByVal GroupByParam As Integer = 0, Optional ByVal ViewOption As Integer = 0) As String
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        Dim report As New ReportV6
        report.CheckConfigReport(1, cnn)
        Dim income As DataTable = Nothing, payTypes As DataTable = Nothing, graph As New DataSet
        Dim output As String = "", grandTotal As Double, vat As Double
        Dim html As String = report.SaleReports(income, payTypes, output, grandTotal, vat, graph, True, "#eee", "#ccc", 1, ViewOption, ReportByBill, ReportByProduct, ReportByTime, GroupByParam,
                                             "'2024-03-01'", "'2024-03-03'", "", "", "", "", ShopID, 0, 0, True, False, False, Db.LangPath, False, 1, cnn)
        Return html & output
    End Function

    <Fact>
    Public Sub ByDateForOneShopHasTheDaysAndPayments()
        Dim html As String = SaleReport("1", ViewOption:=1)
        Assert.Contains("130.00", html)   ' 2024-03-01: 100 + 30
        Assert.Contains("150.00", html)   ' 2024-03-02
        Assert.Contains("280.00", html)   ' total
        Assert.DoesNotContain("120.00", html)   ' shop 2
        Assert.Contains("Cash", html)
        Assert.Contains("250.00", html)   ' cash
        Assert.Contains("Credit Card", html)
    End Sub
End Class
