Imports MySql.Data.MySqlClient
Imports ReportModule

' The grouped sale reports of GenReports: by department, sale mode, group, new group, zone, table,
' the group layout of one shop, shared sales, best sellers and payments per pay type. Most run on
' Shop.TwoDaysTwoShops: shop 1 sells Fried Rice (Food/Rice) 2 + 3 = 5 for 250 cash and one
' Green Tea (Drink/Tea) for 30 by card; shop 2 sells 4 Green Tea for 120 cash.
Public Class GenReportsGroupTests
    ''' <summary>
    ''' The dates carry their own single quotes, so the report methods receive ready SQL date
    ''' literals. The range from 1 to 3 March takes in both seeded sale days, 1 and 2 March.
    ''' </summary>
    Private Const StartDate As String = "'2024-03-01'"
    Private Const EndDate As String = "'2024-03-03'"

    ''' <summary>
    ''' Db.Fresh runs before the seed so the seed lands in the new database. The connection Fresh
    ''' returned is handed back for the report calls, so every test built on Open starts from the
    ''' same sales.
    ''' </summary>
    Private Shared Function Open() As MySqlConnection
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        Return cnn
    End Function

    ' Cells next to each other in a row of the HTML, the first one's text and the others whole.
    Private Shared Function Cell(ByVal ParamArray texts() As String) As String
        ' Only ">" comes before the first text, so it matches whatever opening tag that cell has.
        ' Cell("Total Food", "5") gives >Total Food</td><td align="right"
        ' class="smallText">5</td>, which must appear in the HTML exactly, attribute order
        ' included.
        Return ">" & String.Join("</td><td align=""right"" class=""smallText"">", texts) & "</td>"
    End Function

    <Fact>
    Public Sub ProductNameForReportFollowsTheProgramSetting()
        ' Only Db.Fresh is called, since the product name setting needs no sales.
        Dim cnn = Db.Fresh()
        Dim report As New GenReports
        ' With no ProgramPropertyValue row for property 8, the column is ProductName.
        Assert.Equal("ProductName", report.ProductNameForReport(1, cnn))
        ' Value 2 for property 8 of key 1 switches argument 1 to the description column.
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,8,1,2)")
        Assert.Equal("ProductDesp", report.ProductNameForReport(1, cnn))
        ' Any other value, here 99, is expected to give ProductName1.
        Db.Exec("UPDATE ProgramPropertyValue SET PropertyValue=99")
        Assert.Equal("ProductName1", report.ProductNameForReport(1, cnn))
        ' Argument 2 matches no KeyID, so it keeps the default whatever key 1 holds.
        Assert.Equal("ProductName", report.ProductNameForReport(2, cnn))
    End Sub

    ' Credit money paid on 2024-03-01 by shop 1 (40) and shop 2 (20), and by shop 1 after the range (70).
    Private Const CreditMoney As String = "INSERT INTO PayByCreditMoney (TransactionID, ComputerID, ShopID, PayDate, PayTypeID, PayAmount) VALUES (1,1,1,'2024-03-01',1,40),(2,1,2,'2024-03-01',1,20),(3,1,1,'2024-03-05',1,70)"

    <Fact>
    Public Sub SaleReportByDeptRendersDepartmentsAndGroups()
        Dim cnn = Open()
        ' The credit payments go in before the report, so the credit table it returns can be
        ' checked against them.
        Db.Exec(CreditMoney)
        Dim report As New GenReports
        Dim output As String = "", total As Double, vat As Double, pay As DataTable = Nothing, credit As DataTable = Nothing
        ' pay and credit come back ByRef and are passed on to GenOutputSaleByDept and
        ' SalePaymentSummary below, so these calls must run in this order on the same connection.
        Dim dept As DataTable = report.SaleReportByDept(False, output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 1, 0, 0, 1, Db.LangPath, cnn)
        ' One row per department sold in shop 1: Rice first, Tea second.
        Assert.Equal(2, dept.Rows.Count)
        Assert.Equal("Rice", CStr(dept.Rows(0)("ProductDeptName")))
        ' 2 + 3 Fried Rice from the two bills.
        Assert.Equal(5D, CDec(dept.Rows(0)("Amount")))
        Assert.Equal(30D, CDec(dept.Rows(1)("SalePrice")))

        Dim graph As New DataSet, html As String = ""
        report.GenOutputSaleByDept(graph, False, html, total, vat, True, "#eee", "#ccc", dept, pay, credit, 1, StartDate, EndDate, 1, Db.LangPath, cnn)
        ' 250 of 280 is 83.33%, Food's share of shop 1's sales.
        Assert.Contains(Cell("Total Food", "5", "83.33%", "250.00"), html)
        ' 5 Rice + 1 Tea = 6 items, and 250 + 30 = 280.
        Assert.Contains(Cell("Grand Total", "6", "100.00%", "280.00"), html)
        ' GenOutputSaleByDept also fills the DataSet passed in. Its Data table has one row per
        ' department, and its ParentTable feeds the summary below.
        Assert.Equal(2, graph.Tables("Data").Rows.Count)
        ' The payments of the report's bills split over the groups, and the range's credit money.
        Dim summary As String = report.SalePaymentSummary(graph.Tables("ParentTable"), "#eee", "#ccc", 1, 0, StartDate, EndDate, pay, False, 1, cnn)
        Assert.Contains(Cell("223.21"), summary)   ' cash 250 / 280 of the 250 of Food
        Assert.Contains(Cell("3.21"), summary)     ' card 30 / 280 of the 30 of Drink
        Assert.Contains(">Summary</td>" & "<td class=""smallText"" align=""right"">250.00</td><td class=""smallText"" align=""right"">250.00</td>", summary)
        ' Only shop 1's 40 of 1 March counts: the 20 belongs to shop 2 and the 70 falls after
        ' EndDate.
        Assert.Equal(40D, CDec(credit.Rows.Cast(Of DataRow).Single()("TotalPay")))

        ' Shop 0 is every shop, and ShowGroup gives one row per group under "All Groups".
        dept = report.SaleReportByDept(True, output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 0, 0, 0, 1, Db.LangPath, cnn)
        ' Food and Drink, both under the single "All Groups" heading.
        Assert.Equal(2, dept.Rows.Count)
        Assert.Equal("All Groups", CStr(dept.Rows(0)("ProductGroupName")))
        Assert.Equal(150D, CDec(dept.Rows(1)("SalePrice")))   ' Drink: 30 + 120
        html = ""
        report.GenOutputSaleByDept(New DataSet, True, html, total, vat, True, "#eee", "#ccc", dept, pay, credit, 0, StartDate, EndDate, 1, Db.LangPath, cnn)
        ' 250 + 30 + 120 = 400, the grand total of both shops.
        Assert.Contains(Cell("400.00"), html)
        ' Weighed goods: 1.5 Green Tea in bill 2, so shop 1 sells 6.5 and the 5 Rice are 76.92%.
        Db.Exec("UPDATE OrderDetail SET Amount=1.5 WHERE TransactionID=2")
        ' The rerun overwrites pay, credit, total and vat through ByRef.
        dept = report.SaleReportByDept(False, output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 1, 0, 0, 1, Db.LangPath, cnn)
        html = ""
        report.GenOutputSaleByDept(New DataSet, False, html, total, vat, True, "#eee", "#ccc", dept, pay, credit, 1, StartDate, EndDate, 1, Db.LangPath, cnn)
        ' 5 Rice + 1.5 Tea = 6.5 items, and 5 / 6.5 = 76.92%, so fractional amounts count as they
        ' stand.
        Assert.Contains(Cell("Total Food", "5", "76.92%"), html)
    End Sub

    <Fact>
    Public Sub SaleReportBySaleModeSplitsTheSaleModes()
        Dim cnn = Open()
        ' Db.Exec runs each statement given. Bills 2 and 4, the Green Tea sales, move to sale mode
        ' 2, so in shop 1 Food stays Dine In and Drink becomes Take Away.
        Db.Exec("UPDATE OrderDetail SET SaleMode=2 WHERE TransactionID IN (2,4)", CreditMoney)
        Dim report As New GenReports
        Dim output As String = "", total As Double, vat As Double, pay As DataTable = Nothing, credit As DataTable = Nothing
        ' No staff-role argument here; the shop 0 call below passes one more.
        Dim modes As DataTable = report.SaleReportBySaleMode(output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 1, 0, 0, cnn)
        Assert.Equal(2, modes.Rows.Count)
        ' The mode name goes in the group column with a "Sale Mode:" prefix, and the department
        ' sits beside it.
        Assert.Equal("Sale Mode:Dine In", CStr(modes.Rows(0)("ProductGroupName")))
        Assert.Equal("Food", CStr(modes.Rows(0)("ProductDeptName")))
        Assert.Equal(250D, CDec(modes.Rows(0)("SalePrice")))
        Assert.Equal("Sale Mode:Take Away", CStr(modes.Rows(1)("ProductGroupName")))
        Assert.Equal(30D, CDec(modes.Rows(1)("SalePrice")))
        ' Cash 250 from bills 1 and 3, and card 30 from bill 2, all of shop 1.
        Assert.Equal({250D, 30D}, pay.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TotalPay"))))
        Assert.Equal(40D, CDec(credit.Rows.Cast(Of DataRow).Single()("TotalPay")))

        ' Shop 0: every shop the staff role may see.
        modes = report.SaleReportBySaleMode(output, total, vat, New DataSet, pay, credit, StartDate, EndDate, 0, 0, 0, 1, cnn)
        ' Take Away across both shops: Green Tea 30 + 120 = 150 and 1 + 4 = 5 items.
        Assert.Equal(150D, CDec(modes.Rows(1)("SalePrice")))
        Assert.Equal(5D, CDec(modes.Rows(1)("Amount")))
        ' Cash now adds shop 2's 120: 250 + 120 = 370. Card stays 30.
        Assert.Equal({370D, 30D}, pay.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TotalPay"))))
        ' 40 + 20, both in range; the 70 of 5 March stays out.
        Assert.Equal(60D, CDec(credit.Rows.Cast(Of DataRow).Single()("TotalPay")))
    End Sub

    ' SaleReportByGroup then GenSaleReportByGroup, as the page does. Bill 2 is paid by Visa.
    Private Shared Function ByGroup(ByVal ViewOption As Integer, ByVal ShopID As Integer, ByRef CCTypeList As DataTable, Optional ByRef columns As DataTable = Nothing, Optional ByVal mapping As String = "SELECT 1") As String
        ' Seeds Visa and Master and sets bill 2's card to Visa. It adds one session of computer 1
        ' spanning both days and that computer's registration number, then the caller's extra
        ' statement. The default "SELECT 1" changes nothing.
        Dim cnn = Open()
        Db.Exec("INSERT INTO CreditCardType (CCTypeID, CreditCardType) VALUES (1,'Visa'),(2,'Master')",
                "UPDATE PayDetail SET CreditCardType=1 WHERE TransactionID=2",
                "INSERT INTO Session (SessionID, ComputerID, OpenStaffID, CloseStaffID, OpenSessionDateTime, CloseSessionDateTime) VALUES (1,1,1,1,'2024-03-01 08:00:00','2024-03-02 22:00:00')",
                "INSERT INTO ComputerName (ComputerID, RegistrationNumber) VALUES (1,'POS-1')", mapping)
        Dim report As New GenReports
        Dim payTypes As DataTable = Nothing, payData As DataTable = Nothing, ccData As DataTable = Nothing, voids As DataTable = Nothing
        ' ViewOption 1 lists bills, and 0 lists days, or shops when ShopID is 0. columns comes
        ' back ByRef, so a caller can inspect the group columns.
        Dim rows As DataTable = report.SaleReportByGroup(columns, payTypes, payData, CCTypeList, ccData, voids, ViewOption, StartDate, EndDate, ShopID, 0, 0, 1, cnn)
        ' Everything SaleReportByGroup returned ByRef feeds GenSaleReportByGroup, so the two calls
        ' share one connection and must run in this order.
        Return report.GenSaleReportByGroup(20, "#eee", "#ccc", ShopID, ViewOption, StartDate, EndDate, columns, rows, payTypes, payData, CCTypeList, ccData, voids, "01/03/2024", 1, Db.LangPath, cnn)
    End Function

    <Fact>
    Public Sub SaleReportByGroupPerBillHasTheSessionSubtotal()
        Dim cards As DataTable = Nothing
        Dim html As String = ByGroup(1, 1, cards)
        ' Master is seeded but pays nothing, so only Visa is listed.
        Assert.Equal(1, cards.Rows.Count)
        Assert.Equal("Visa", CStr(cards.Rows(0)("CreditCardType")))
        ' The heading names the session's open and close staff (staff 1) and the computer's
        ' registration number.
        Assert.Contains("Ann Lee (Closed By Ann Lee) Reg. No. POS-1", html)
        ' Receipt numbers of shop 1's bills 1 and 3.
        Assert.Contains(">R2403/000001</a>", html)
        Assert.Contains(">R2403/000003</a>", html)
        ' Bill 3's 150 of Fried Rice.
        Assert.Contains(Cell("150.00"), html)
        ' The subtotal row gives two counts of 3, then Drink 30 and Food 250.
        Assert.Contains(Cell("Sub Total", "3", "3", "30.00", "250.00"), html)   ' GenSubSaleReportByGroup
        Assert.Contains(Cell("Total"), html)
        ' Shop 1's report total: 250 + 30.
        Assert.Contains(Cell("280.00"), html)
        Assert.Contains(Cell("93.33"), html)   ' 280 / 3 bills
        ' Shop 2's 120 must not leak into shop 1's report.
        Assert.DoesNotContain("120.00", html)

        ' A session still open whose bills, all voided, had no customers: nothing counted, so no average.
        html = ByGroup(1, 1, cards, Nothing, "UPDATE Session SET CloseSessionDateTime=NULL; UPDATE OrderTransaction SET TransactionStatusID=8, NoCustomer=0")
        ' With no close time, the heading ends right after the dash.
        Assert.Contains("Ann Lee (Closed By Ann Lee) Reg. No. POS-1 Time 08:00 - ", html)
        ' An average over zero customers must not print as NaN or infinity.
        Assert.DoesNotContain("NaN", html)
        Assert.DoesNotContain("∞", html)
        ' Zero counts, and "-" in place of the amount.
        Assert.Contains(Cell("Sub Total", "0", "0", "-"), html)
    End Sub

    <Fact>
    Public Sub SaleReportByGroupPerDayAndPerShop()
        Dim cards As DataTable = Nothing
        Dim html As String = ByGroup(0, 1, cards)
        ' 1 March holds bills 1 and 2: Drink 30, Food 100 (the 2 Fried Rice of bill 1), total 130.
        Assert.Contains(Cell("01/03/2024</a>", "2", "2", "30.00", "100.00", "130.00"), html)
        ' 2 March holds bill 3 only, with "-" for the empty Drink column and 150 of Food.
        Assert.Contains(Cell("02/03/2024</a>", "1", "1", "-", "150.00"), html)
        Assert.Contains(Cell("280.00"), html)

        ' Shop 0: one row per shop.
        html = ByGroup(0, 0, cards)
        ' Shop One sums both days: 3 bills, Drink 30, Food 250.
        Assert.Contains(Cell("Shop One</a>", "3", "3", "30.00", "250.00", "280.00"), html)
        ' Shop Two sells only Drink, so its Food cell shows "-".
        Assert.Contains(Cell("Shop Two</a>", "1", "1", "120.00", "-", "120.00"), html)
        ' 280 + 120.
        Assert.Contains(Cell("400.00"), html)

        ' With rows in ProductGroupMapping the columns are the mapped groups.
        Dim columns As DataTable = Nothing
        ' G1 and G2 both map to code M, so the two groups merge into one Menu column.
        html = ByGroup(0, 1, cards, columns, "INSERT INTO ProductGroupMapping (ProductGroupCode, NewProductGroupCode, ProductGroupName) VALUES ('G1','M','Menu'),('G2','M','Menu')")
        ' columns is filled through the ByRef chain of ByGroup.
        Assert.Equal(1, columns.Rows.Count)
        Assert.Equal("Menu", CStr(columns.Rows(0)("ProductGroupName")))
        ' 1 March's 100 + 30 now fall in the single Menu column.
        Assert.Contains(Cell("01/03/2024</a>", "2", "2", "130.00"), html)
    End Sub

    ' Bills 1 and 3 at table T1 in the Garden, bill 2 at T2 in the Hall. Runs the report by zone
    ' (no table names) or by table, then its output, as the page does.
    Private Shared Function ByPlace(ByVal FromTable As String, ByVal ToTable As String, ByRef header As String, ByRef places As DataTable, Optional ByVal more As String = "SELECT 1") As String
        ' Seeds the zones and tables, puts bill 2 at table 2 and every other bill at table 1, then
        ' runs the caller's extra statements.
        Dim cnn = Open()
        Db.Exec("INSERT INTO TableZone (ZoneID, ZoneName) VALUES (1,'Garden'),(2,'Hall')",
                "INSERT INTO TableNo (TableID, TableNumber, TableName, ZoneID) VALUES (1,'1','T1',1),(2,'2','T2',2)",
                "UPDATE OrderTransaction SET TableID=IF(TransactionID=2,2,1)", more)
        Dim report As New GenReports
        Dim output As String = "", groups As DataTable = Nothing
        header = ""
        ' A Nothing FromTable selects the zone report; the table report also takes a from/to
        ' range.
        If FromTable Is Nothing Then
            ' output passes ByRef through both calls and is returned at the end. places and groups
            ' from the first call feed the second.
            report.SaleReportByZone(output, places, groups, "DummyZoneSale", StartDate, EndDate, 1, cnn)
            report.GenOutputSaleByZone(output, header, "DummyZoneSale", places, groups, "#eee", "#ccc", 1, cnn)
        Else
            report.SaleReportByTable(output, places, groups, "DummyTableSale", StartDate, EndDate, 1, FromTable, ToTable, cnn)
            report.GenOutputSaleByTable(output, header, "DummyTableSale", places, groups, "#eee", "#ccc", 1, cnn)
        End If
        Return output
    End Function

    <Fact>
    Public Sub SaleReportByZoneHasGroupsPerZone()
        Dim header As String = "", zones As DataTable = Nothing
        Dim output As String = ByPlace(Nothing, Nothing, header, zones)
        ' Garden and Hall.
        Assert.Equal(2, zones.Rows.Count)
        ' The header carries one column per product group sold.
        Assert.Contains(">Food</td>", header)
        Assert.Contains(">Drink</td>", header)
        Assert.Contains(">Garden</td>", output)
        ' Garden holds bills 1 and 3, all Food, 250. Hall holds bill 2's 30 of Drink.
        Assert.Contains(Cell("250.00"), output)
        Assert.Contains(Cell("30.00"), output)
        Assert.Contains(">Summary</td>", output)
        Assert.Contains(Cell("280.00"), output)

        ' Bill 1 at no table, with an item of 10 that is no product: one row for no zone.
        output = ByPlace(Nothing, Nothing, header, zones, "UPDATE OrderTransaction SET TableID=0 WHERE TransactionID=1; " &
                         "INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, OtherFoodName, Amount) VALUES (2,1,1,0,'Extra',1); " &
                         "INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, SalePrice) VALUES (2,1,1,10)")
        ' Garden, Hall, and a third row for the bill with no table.
        Assert.Equal(3, zones.Rows.Count)
        ' 280 plus the 10 of the item with no product, which still counts in the summary.
        Assert.Contains(Cell("290.00"), output)
    End Sub

    <Fact>
    Public Sub SaleReportByTableHasGroupsPerTable()
        Dim header As String = "", tables As DataTable = Nothing
        ' Table numbers 1 to 1 pick T1 alone.
        Dim output As String = ByPlace("1", "1", header, tables)
        Assert.Equal(1, tables.Rows.Count)
        Assert.Contains(">Table Name</td>", header)
        ' The zone name follows the table name in the same row.
        Assert.Contains(">T1</td><td class=""smallText"" align=""left"">Garden</td>", output)
        Assert.Contains(Cell("250.00"), output)
        Assert.DoesNotContain(">T2</td>", output)

        ' Table names rather than numbers: T1 to T2.
        output = ByPlace("T1", "T2", header, tables)
        Assert.Equal(2, tables.Rows.Count)
        Assert.Contains(">T2</td><td class=""smallText"" align=""left"">Hall</td>", output)
        ' 250 at T1 + 30 at T2.
        Assert.Contains(Cell("280.00"), output)

        ' A name without a number: the two tables named.
        output = ByPlace("T2", "Bar", header, tables)
        ' No table is named Bar, so only T2 is taken.
        Assert.Equal(1, tables.Rows.Count)
        Assert.Contains(">T2</td><td class=""smallText"" align=""left"">Hall</td>", output)
    End Sub

    ' Rice maps to the new group Kitchen; Tea has no mapping of type 1.
    Private Shared Function NewGroups(ByRef payments As DataTable, Optional ByRef cnn As MySqlConnection = Nothing) As DataTable
        ' cnn is ByRef, so the caller gets the connection and can render the output on the same
        ' database.
        cnn = Open()
        Db.Exec("INSERT INTO ProductNewGroup (ProductNewGroupID, ProductNewGroupCode, ProductNewGroupName, ProductNewGroupType) VALUES (1,'K','Kitchen',1)",
                "INSERT INTO ProductNewGroupMapping (ProductDeptCode, ProductNewGroupID) VALUES ('D1',1)")
        Dim output As String = "", total As Double, vat As Double, credit As DataTable = Nothing
        ' The first argument, 1, matches the ProductNewGroupType seeded above. credit is
        ' discarded.
        Return New GenReports().SaleReportByNewGroup(1, output, total, vat, New DataSet, payments, credit, StartDate, EndDate, 1, 0, 0, cnn)
    End Function

    <Fact>
    Public Sub SaleReportByNewGroupHasTheMappedGroups()
        Dim payments As DataTable = Nothing
        Dim rows As DataTable = NewGroups(payments)
        Assert.Equal(2, rows.Rows.Count)
        ' Unmapped sales fall under "No Mapping" and come before Kitchen. Their department column
        ' holds the product name.
        Assert.Equal("No Mapping", CStr(rows.Rows(0)("ProductGroupName")))
        Assert.Equal("Green Tea", CStr(rows.Rows(0)("ProductDeptName")))
        Assert.Equal("Kitchen", CStr(rows.Rows(1)("ProductGroupName")))
        ' 2 + 3 Fried Rice, all mapped through department D1.
        Assert.Equal(5D, CDec(rows.Rows(1)("Amount")))
        Assert.Equal(250D, CDec(rows.Rows(1)("SalePrice")))
        ' Cash (250) comes first, then card.
        Assert.Equal(2, payments.Rows.Count)
        Assert.Equal(250D, CDec(payments.Rows(0)("TotalPay")))
    End Sub

    <Fact>
    Public Sub SalePaymentSummarySharesEachPaymentOverTheGroups()
        Dim payments As DataTable = Nothing
        Dim cnn As MySqlConnection = Nothing
        Dim rows As DataTable = NewGroups(payments, cnn)
        Dim graph As New DataSet, html As String = "", total As Double, vat As Double
        Dim report As New GenReports
        ' No credit table is passed; the rendering still fills ParentTable in graph.
        report.GenOutputSaleByDept(graph, False, html, total, vat, True, "#eee", "#ccc", rows, payments, Nothing, 1, StartDate, EndDate, 1, Db.LangPath, cnn)
        ' A header row for each group, the unmapped one first.
        Assert.InRange(html.IndexOf("bgColor=""#ccc"">No Mapping</td></tr>"), 0, html.IndexOf("bgColor=""#ccc"">Kitchen</td></tr>"))
        Dim groups As DataTable = graph.Tables("ParentTable")
        ' One parent row per group, read by SalePaymentSummary.
        Assert.Equal(2, groups.Rows.Count)
        Dim summary As String = report.SalePaymentSummary(groups, "#eee", "#ccc", 1, 0, StartDate, EndDate, payments, False, 1, cnn)
        Assert.Contains(">No Mapping</td>", summary)
        Assert.Contains(">Kitchen</td>", summary)
        ' 30 × 250 / 280 = 26.79.
        Assert.Contains(Cell("26.79"), summary)    ' cash 250 / 280 of the 30 of No Mapping
        ' 250 × 250 / 280 = 223.21, Kitchen's share of the cash.
        Assert.Contains(Cell("223.21"), summary)   ' the rest of the cash
        ' 30 × 30 / 280 = 3.21.
        Assert.Contains(Cell("3.21"), summary)     ' card 30 / 280 of 30
        ' No Mapping's summary row shows its 30 in both cells.
        Assert.Contains(">Summary</td>" & "<td class=""smallText"" align=""right"">30.00</td><td class=""smallText"" align=""right"">30.00</td>", summary)
        ' All payments together: 250 + 30.
        Assert.Contains(Cell("280.00"), summary)
    End Sub

    <Fact>
    Public Sub MelvilorSaleByGroupHasOneRowPerDay()
        Dim cnn = Open()
        Dim result As New DataSet, columns As DataTable = Nothing
        ' True marks a report produced for shop 1.
        Assert.True(New GenReports().MelvilorSaleByGroup(result, columns, StartDate, EndDate, 1, 1, cnn))
        Dim days As DataTable = result.Tables("DataOutput")
        ' One row per sale day of shop 1.
        Assert.Equal(2, days.Rows.Count)
        Assert.Equal("S1", CStr(days.Rows(0)("OutletNo")))
        ' Amounts come back as formatted text: 1 March has 100 of G1 and 30 of G2.
        Assert.Equal("100.00", CStr(days.Rows(0)("GroupCode_G1")))
        Assert.Equal("30.00", CStr(days.Rows(0)("GroupCode_G2")))
        ' 100 + 30.
        Assert.Equal("130.00", CStr(days.Rows(0)("TotalSale")))
        Assert.Equal("150.00", CStr(days.Rows(1)("GroupCode_G1")))
        ' A group with no sale that day shows "-".
        Assert.Equal("-", CStr(days.Rows(1)("GroupCode_G2")))
        ' GroupData lists the two groups that make the GroupCode_ columns.
        Assert.Equal(2, result.Tables("GroupData").Rows.Count)

        ' A day whose only bill has no customers has no average per head.
        Db.Exec("UPDATE OrderTransaction SET NoCustomer=0 WHERE TransactionID=3")
        ' A new DataSet for each run, so the tables of the last result are not reused.
        result = New DataSet
        Call New GenReports().MelvilorSaleByGroup(result, columns, StartDate, EndDate, 1, 1, cnn)
        ' Zero heads give "-" rather than a division by zero.
        Assert.Equal("-", CStr(result.Tables("DataOutput").Rows(1)("AvgHead")))

        ' Shop 0 is every shop: on 2024-03-01 shop 1 sells 130 and shop 2 120.
        result = New DataSet
        Assert.True(New GenReports().MelvilorSaleByGroup(result, columns, StartDate, EndDate, 0, 1, cnn))
        ' 130 + 120.
        Assert.Equal("250.00", CStr(result.Tables("DataOutput").Rows(0)("TotalSale")))
    End Sub

    <Fact>
    Public Sub SharingSaleReportsSumsTheMembersSales()
        Dim cnn = Open()
        ' Member 7 gets bill 1 (shop 1, Food 100) and bill 4 (shop 2, Drink 120).
        Db.Exec("UPDATE OrderTransaction SET MemberDiscountID=7 WHERE TransactionID IN (1,4)")
        Dim report As New GenReports
        Dim rows As DataTable = Nothing, total As Double
        ' Shops "1,2", group 0 and department 0, member "7"; rows and total come back ByRef.
        report.SharingSaleReports(rows, total, New DataSet, StartDate, EndDate, "1,2", 0, 0, False, 1, "7", cnn)
        Assert.Equal(2, rows.Rows.Count)
        Assert.Equal("Drink", CStr(rows.Rows(0)("PName")))
        ' Drink's 120 from bill 4 comes first.
        Assert.Equal(120D, CDec(rows.Rows(0)("TotalSale")))
        ' Food's 100 is bill 1 only; bill 3 has no member.
        Assert.Equal(100D, CDec(rows.Rows(1)("TotalSale")))
        ' 120 + 100.
        Assert.Equal(220.0, total)

        ' A group and a department: the products of that department, for every member.
        report.SharingSaleReports(rows, total, New DataSet, StartDate, EndDate, "1", 1, 1, False, 1, "", cnn)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("Fried Rice", CStr(rows.Rows(0)("PName")))
        ' Fried Rice 100 + 150.
        Assert.Equal(250.0, total)
    End Sub

    ' Two more products that nothing sold: Iced Tea in the Drink group of shop 1, Cake in the
    ' Dessert group of shop 2.
    Private Shared Function Unsold() As MySqlConnection
        Dim cnn = Open()
        ' Every existing group moves to level 1. Dessert belongs to level 2, so Cake is a product
        ' of the other shop.
        Db.Exec("UPDATE ProductGroup SET ProductLevelID=1",
                "INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID) VALUES (3,'G3','Dessert',2)",
                "INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName) VALUES (3,3,'D3','Cake')",
                "INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName) VALUES (3,2,'P3','Iced Tea'),(4,3,'P4','Cake')")
        Return cnn
    End Function

    <Fact>
    Public Sub TopSaleReportsOfOneShop()
        Dim cnn = Unsold()
        Dim report As New GenReports
        Dim rows As DataTable = Nothing, qty As Double, total As Double = 1000   ' left from before: the report starts from 0
        ' Report type 2 keeps one row (the 1 after the two "0" texts), yet qty and total still sum
        ' every product: 5 + 1 = 6 and 250 + 30 = 280.
        report.TopSaleReports(rows, qty, total, New DataSet, 2, StartDate, EndDate, "", "", 1, "0", "0", 1, False, 1, "", 1, cnn)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("Fried Rice", CStr(rows.Rows(0)("ProductName")))
        Assert.Equal(5D, CDec(rows.Rows(0)("TotalQty")))
        Assert.Equal(6.0, qty)
        Assert.Equal(280.0, total)

        ' 5: the products that did not sell, less those of groups of other shops.
        total = 0
        ' Type 5 lists unsold products. Iced Tea's Drink group is of level 1 and Cake's Dessert
        ' group of level 2, so only Iced Tea remains.
        report.TopSaleReports(rows, qty, total, New DataSet, 5, StartDate, EndDate, "", "", 1, "0", "0", 10, False, 1, "", 1, cnn)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("Iced Tea", CStr(rows.Rows(0)("ProductName")))
    End Sub

    <Fact>
    Public Sub TopSaleReportsOfAGroupOfShops()
        Dim cnn = Unsold()
        ' Bill 4, shop 2's Green Tea, takes sale mode 2.
        Db.Exec("UPDATE OrderDetail SET SaleMode=2 WHERE TransactionID=4")
        Dim report As New GenReports
        Dim rows As DataTable = Nothing, qty As Double, total As Double
        ' Shops "1,2", sale mode 0 and group "G2": Green Tea 30 + 120.
        report.TopSaleReports(rows, qty, total, New DataSet, 1, StartDate, EndDate, "", "", "1,2", 0, "G2", "0", 10, False, 1, "", 1, cnn)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("Green Tea", CStr(rows.Rows(0)("ProductName")))
        Assert.Equal(150D, CDec(rows.Rows(0)("TotalSale")))
        ' 1 + 4 cups.
        Assert.Equal(5.0, qty)

        ' Sale mode 2 keeps only bill 4.
        report.TopSaleReports(rows, qty, total, New DataSet, 1, StartDate, EndDate, "", "", "1,2", 2, "0", "0", 10, False, 1, "", 1, cnn)
        Assert.Equal(120.0, total)   ' sale mode 2 only

        ' Shop 1 linked to master shop 5, whose member is shop 2: the unsold Cake stays too.
        Db.Exec("UPDATE ProductLevel SET MasterShopLink=5 WHERE ProductLevelID=1", "UPDATE ProductLevel SET MasterShop=5 WHERE ProductLevelID=2")
        ' Type 5 for shop "1" keeps both Iced Tea and Cake.
        report.TopSaleReports(rows, qty, total, New DataSet, 5, StartDate, EndDate, "", "", "1", 0, "0", "0", 10, False, 1, "", 1, cnn)
        Assert.Equal(2, rows.Rows.Count)
    End Sub

    <Fact>
    Public Sub GetSalePayTypeLeavesOutStockDocuments()
        Dim cnn = Open()
        ' Pay type 3 pays stock documents (DocType 20): bill 5 is one and is left out.
        Db.Exec("INSERT INTO PayType (TypeID, PayType, PayTypeCode, IsOtherReceipt, PayTypeGroupID) VALUES (3,'Stock Voucher','SV',1,2)",
                "INSERT INTO PayTypeGroup (PayTypeGroupID, LangID, PayTypeGroupName) VALUES (2,1,'Stock')",
                "INSERT INTO PaymentTypeMaterialDocument (PayTypeID, SaleDocumentTypeID) VALUES (3,20)")
        Shop.Bill(5, 1, "2024-03-01", 1, 1, 50, 3)
        Db.Exec("UPDATE OrderTransaction SET DocType=20 WHERE TransactionID=5")
        Dim report As New GenReports
        ' One stock pay type, with its group name and document type.
        Dim stock As DataTable = report.PayTypeOnlyStockData(0, 0, 1, cnn)
        Assert.Equal(1, stock.Rows.Count)
        Assert.Equal("Stock", CStr(stock.Rows(0)("PayTypeGroupName")))
        Assert.Equal(20, CInt(stock.Rows(0)("SaleDocumentTypeID")))

        ' Bill 5 is of shop 1, yet only Cash and Credit Card are listed.
        Dim pays As DataTable = report.GetSalePayType("1", StartDate, EndDate, cnn)
        Assert.Equal(2, pays.Rows.Count)
        Assert.Equal("Cash", CStr(pays.Rows(0)("PayTypeName")))
        Assert.Equal(2L, CLng(pays.Rows(0)(0)))   ' bills 1 and 3
        Assert.Equal("Credit Card", CStr(pays.Rows(1)("PayTypeName")))
        ' Shop "0" is every shop; no dates, no rows.
        Assert.Equal(3L, CLng(report.GetSalePayType("0", StartDate, EndDate, cnn).Rows(0)(0)))
        Assert.Equal(0, report.GetSalePayType("1", "", "", cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub LookUpsThePagesCall()
        Dim cnn = Open()
        Dim report As New GenReports
        ' The filter and column lists go straight into the SQL. GroupingByReport writes
        ' DummyOutput, which is read back here.
        report.GroupingByReport(1, " AND a.ShopID IN (2)", "", "p.ProductName, p.ProductCode, p.ProductID", "p.ProductID, p.ProductName, p.ProductCode", "", cnn)
        ' CDBUtil.List reads DummyOutput on the same connection.
        Dim output As DataTable = New POSMySQL.POSControl.CDBUtil().List("select PName, TotalQty, TotalSale from DummyOutput", cnn)
        Assert.Equal(1, output.Rows.Count)
        Assert.Equal("Green Tea", CStr(output.Rows(0)("PName")))
        ' Shop 2's 4 Green Tea for 120.
        Assert.Equal(120D, CDec(output.Rows(0)("TotalSale")))

        Db.Exec("INSERT INTO ProductNotInRevenueType (NotInRevenueID, NotInRevenueName) VALUES (1,'Deposit'),(2,'Gift Card')",
                "INSERT INTO ProductType (ProductTypeID, NotInRevenue) VALUES (14,2),(15,2),(16,1)")   ' two types of Gift Card, listed once
        Dim types As DataTable = report.NotInRevenueType(cnn)
        ' Deposit (type 16) and Gift Card (types 14 and 15): each name once.
        Assert.Equal(2, types.Rows.Count)
        Assert.Equal("Gift Card", CStr(types.Rows(1)("NotInRevenueName")))

        ' An existing column gives True, a missing one False.
        Assert.True(report.CheckTableColumn("OrderTransaction", "TableID", cnn))
        Assert.False(report.CheckTableColumn("OrderTransaction", "ZoneID", cnn))
    End Sub

    <Fact>
    Public Sub NotInRevenueTypeWithoutItsTablesIsEmpty()
        Dim cnn = Db.Fresh()
        ' Renaming hides ProductType without losing it.
        Db.Exec("RENAME TABLE ProductType TO ProductTypeAway")
        Try
            ' Without the table, an empty result is expected rather than an exception.
            Assert.Equal(0, New GenReports().NotInRevenueType(cnn).Rows.Count)
        Finally
            ' Finally restores the name even when the assertion fails, so the table never stays
            ' renamed.
            Db.Exec("RENAME TABLE ProductTypeAway TO ProductType")
        End Try
    End Sub
End Class
