Imports MySql.Data.MySqlClient
Imports ReportModule

' The grouped sale reports of GenReports: by department, sale mode, group, new group, zone, table,
' the group layout of one shop, shared sales, best sellers and payments per pay type. Most run on
' Shop.TwoDaysTwoShops: shop 1 sells Fried Rice (Food/Rice) 2 + 3 = 5 for 250 cash and one
' Green Tea (Drink/Tea) for 30 by card; shop 2 sells 4 Green Tea for 120 cash.
Public Class GenReportsGroupTests
    Private Const StartDate As String = "'2024-03-01'"
    Private Const EndDate As String = "'2024-03-03'"

    Private Shared Function Open() As MySqlConnection
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        Return cnn
    End Function

    Private Shared Function Cell(ByVal text As String) As String
        Return ">" & text & "</td>"
    End Function

    <Fact>
    Public Sub ProductNameForReportFollowsTheProgramSetting()
        Dim cnn = Db.Fresh()
        Dim report As New GenReports
        Assert.Equal("ProductName", report.ProductNameForReport(1, cnn))
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,8,1,2)")
        Assert.Equal("ProductDesp", report.ProductNameForReport(1, cnn))
        Db.Exec("UPDATE ProgramPropertyValue SET PropertyValue=99")
        Assert.Equal("ProductName1", report.ProductNameForReport(1, cnn))
        Assert.Equal("ProductName", report.ProductNameForReport(2, cnn))
    End Sub

    <Fact>
    Public Sub SaleReportByDeptRendersDepartmentsAndGroups()
        Dim cnn = Open()
        Dim report As New GenReports
        Dim output As String = "", total As Double, vat As Double, pay As DataTable = Nothing, credit As DataTable = Nothing
        Dim dept As DataTable = report.SaleReportByDept(False, output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 1, 0, 0, 1, Db.LangPath, cnn)
        Assert.Equal(2, dept.Rows.Count)
        Assert.Equal("Rice", CStr(dept.Rows(0)("ProductDeptName")))
        Assert.Equal(5D, CDec(dept.Rows(0)("Amount")))
        Assert.Equal(30D, CDec(dept.Rows(1)("SalePrice")))

        Dim graph As New DataSet, html As String = ""
        report.GenOutputSaleByDept(graph, False, html, total, vat, True, "#eee", "#ccc", dept, pay, credit, 1, StartDate, EndDate, 1, Db.LangPath, cnn)
        Assert.Contains(Cell("Total Food"), html)
        Assert.Contains(Cell("250.00"), html)
        Assert.Contains(Cell("Grand Total"), html)
        Assert.Contains(Cell("280.00"), html)
        Assert.Equal(2, graph.Tables("Data").Rows.Count)

        ' Shop 0 is every shop, and ShowGroup gives one row per group under "All Groups".
        dept = report.SaleReportByDept(True, output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 0, 0, 0, 1, Db.LangPath, cnn)
        Assert.Equal(2, dept.Rows.Count)
        Assert.Equal("All Groups", CStr(dept.Rows(0)("ProductGroupName")))
        Assert.Equal(150D, CDec(dept.Rows(1)("SalePrice")))   ' Drink: 30 + 120
        html = ""
        report.GenOutputSaleByDept(New DataSet, True, html, total, vat, True, "#eee", "#ccc", dept, pay, credit, 0, StartDate, EndDate, 1, Db.LangPath, cnn)
        Assert.Contains(Cell("400.00"), html)
    End Sub

    <Fact>
    Public Sub SaleReportBySaleModeSplitsTheSaleModes()
        Dim cnn = Open()
        Db.Exec("UPDATE OrderDetail SET SaleMode=2 WHERE TransactionID IN (2,4)")
        Dim report As New GenReports
        Dim output As String = "", total As Double, vat As Double, pay As DataTable = Nothing, credit As DataTable = Nothing
        Dim modes As DataTable = report.SaleReportBySaleMode(output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 1, 0, 0, cnn)
        Assert.Equal(2, modes.Rows.Count)
        Assert.Equal("Sale Mode:Dine In", CStr(modes.Rows(0)("ProductGroupName")))
        Assert.Equal("Food", CStr(modes.Rows(0)("ProductDeptName")))
        Assert.Equal(250D, CDec(modes.Rows(0)("SalePrice")))
        Assert.Equal("Sale Mode:Take Away", CStr(modes.Rows(1)("ProductGroupName")))
        Assert.Equal(30D, CDec(modes.Rows(1)("SalePrice")))

        ' Shop 0: every shop the staff role may see.
        modes = report.SaleReportBySaleMode(output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 0, 0, 0, 1, cnn)
        Assert.Equal(150D, CDec(modes.Rows(1)("SalePrice")))
        Assert.Equal(5D, CDec(modes.Rows(1)("Amount")))
    End Sub
End Class
