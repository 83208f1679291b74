Imports System.Globalization
Imports ReportModule

' The costing, material and stock reports of GenReports, and ReportV6.EndingStockReport.
' Stock of March 2024, shop 1: count on 03-01 Rice 10 for 80, Tea 4 for 40; receipt on 03-05
' Rice 30 for 150, Tea 6 for 72; sale use on 03-20 Rice 15, Tea 3; waste on 03-25 Rice 2;
' count on 04-01 Rice 25, Tea 7. Shop 2: receipt on 03-06 Rice 10 for 100, count on 04-01
' Rice 5. So shop 1 costs Rice (80+150)/(10+30) = 5.75 and Tea 112/10 = 11.2 a unit; all
' shops cost Rice 330/50 = 6.6. Recipes: Fried Rice uses 2 Rice, Green Tea 0.5 Tea.
Public Class GenReportsCostingTests
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Builds two material groups, two materials in kg (unit ratio 1, so small amount equals
    ''' amount) and two document type groups: group 1, Receive, with Ordering 1 holds type 2, and
    ''' group 2, Use, with Ordering -1 holds types 20 and 30. It then adds the seven documents of
    ''' the class comment, so every costing figure asserted below can be traced back to these rows.
    ''' </summary>
    Private Sub Stock()
        Exec("INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName) VALUES (1,'MG1','Dry'),(2,'MG2','Leaf')",
             "INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName) VALUES (1,1,'MD1','Grain'),(2,2,'MD2','Tea')",
             "INSERT INTO UnitSmall (UnitSmallID, UnitSmallName) VALUES (1,'kg')",
             "INSERT INTO UnitRatio (UnitLargeID, UnitSmallID, UnitSmallRatio) VALUES (1,1,1)",
             "INSERT INTO Materials (MaterialID, MaterialDeptID, MaterialCode, MaterialName, UnitSmallID) VALUES (1,1,'M1','Rice',1),(2,2,'M2','Tea Leaf',1)",
             "INSERT INTO Vendors (VendorID, VendorName) VALUES (1,'Rice Farm')",
             "INSERT INTO DocumentTypeGroup (DocumentTypeGroupID, GroupHeader, Ordering) VALUES (1,'Receive',1),(2,'Use',-1)",
             "INSERT INTO DocumentTypeGroupValue (DocumentTypeGroupID, DocumentTypeID) VALUES (1,2),(2,20),(2,30)")
        ' Document types are rows per shop, so the same four IDs go in once for shop 1 and once
        ' for shop 2. MovementInStock gives the sign (+1 receive, -1 sale use and waste, 0 count),
        ' and CalculateNetUse marks only 20 and 30 as use.
        For Each shopID As Integer In {1, 2}
            Exec($"INSERT INTO DocumentType (DocumentTypeID, ShopID, LangID, DocumentTypeName, MovementInStock, CalculateStandardProfitLoss, CalculateInProfitLoss, CalculateNetUse) VALUES (10,{shopID},1,'Count',0,0,0,0),(2,{shopID},1,'Receive',1,1,1,0),(20,{shopID},1,'Sale Use',-1,0,0,1),(30,{shopID},1,'Waste',-1,0,0,1)")
        Next
        ' The counts of 03-01 and 04-01 bracket March: the first is the opening stock, and the
        ' second is what the ending-stock tests price. Use and waste documents carry price 0, so
        ' their cost must come from the count and receipt prices.
        Doc(1, 1, 10, "2024-03-01", 10, 80, 4, 40)
        Doc(2, 1, 2, "2024-03-05", 30, 150, 6, 72)
        Doc(3, 1, 20, "2024-03-20", 15, 0, 3, 0)
        Doc(4, 1, 30, "2024-03-25", 2, 0, 0, 0)
        Doc(5, 1, 10, "2024-04-01", 25, 0, 7, 0)
        Doc(6, 2, 2, "2024-03-06", 10, 100, 0, 0)
        Doc(7, 2, 10, "2024-04-01", 5, 0, 0, 0)
    End Sub

    ' A fresh database with the shops and the stock only.
    Private Function Stocked() As MySql.Data.MySqlClient.MySqlConnection
        Dim cnn = Db.Fresh()
        ' Shops are seeded before Stock, whose documents refer to shops 1 and 2.
        Shop.Seed()
        Stock()
        Return cnn
    End Function

    ' An approved document with a Rice line and a Tea line (a line of amount 0 is left out).
    Private Sub Doc(ByVal id As Integer, ByVal shopID As Integer, ByVal typeID As Integer, ByVal day As String, ByVal rice As Double, ByVal ricePrice As Double, ByVal tea As Double, ByVal teaPrice As Double)
        ' DocumentStatus is 2 and ProductLevelID equals the shop ID, which StockCardAllReport's
        ' shop table matches below. VendorID 1 goes on every document, counts and uses included.
        ' DocDetailID repeats as 1 and 2 across documents, so a detail line is only told apart
        ' together with its DocumentID.
        Exec($"INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, ProductLevelID, DocumentStatus, DocumentDate, DocumentNumber, VendorID, ApproveBy, InputBy) VALUES ({id},{shopID},{typeID},{shopID},2,'{day}',{id},1,1,1)")
        ' ProductNetPrice is the line total, not a unit price: Doc 2 gives Rice 30 units for 150,
        ' which is 5 a unit. UnitSmallAmount is what the use tests sum.
        If rice <> 0 Then Exec($"INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, UnitID, ProductAmount, UnitSmallAmount, ProductNetPrice) VALUES (1,{id},{shopID},1,1,1,{rice},{rice},{ricePrice})")
        If tea <> 0 Then Exec($"INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, UnitID, ProductAmount, UnitSmallAmount, ProductNetPrice) VALUES (2,{id},{shopID},2,1,1,{tea},{tea},{teaPrice})")
    End Sub

    ' The bills of Shop.TwoDaysTwoShops (shop 1: 5 Fried Rice for 250, 1 Green Tea for 30; shop
    ' 2: 4 Green Tea), the recipes and the stock.
    Private Function Sales() As MySql.Data.MySqlClient.MySqlConnection
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Recipes live in PGroup 1: Fried Rice (product 1) takes 2 of material 1, and Green Tea
        ' (product 2) takes 0.5 of material 2. ProductType 8 is marked as not counting for profit
        ' and loss; types 0 and 6 count.
        Exec("INSERT INTO PComponentGroup (PGroupID, ProductID, StartDate) VALUES (1,1,'2024-01-01'),(1,2,'2024-01-01')",
             "INSERT INTO ProductComponent (PGroupID, ProductID, MaterialID, MaterialAmount, UnitSmallID) VALUES (1,1,1,2,1),(1,2,2,0.5,1)",
             "INSERT INTO ProductType (ProductTypeID, CalculateProfitLoss) VALUES (0,1),(6,1),(8,0)")
        ' Stock goes in after the bills, so the costing reports find both the sales and the stock
        ' documents in the same fresh database.
        Stock()
        Return cnn
    End Function

    Private Shared Function Row(ByVal dt As DataTable, ByVal column As String, ByVal value As Object) As DataRow
        ' The value is quoted into a DataTable filter, and Single throws unless exactly one row
        ' matches, so each lookup also checks that the row is unique.
        Return dt.Select($"{column} = '{value}'").Single()
    End Function

    Private Shared Sub Near(ByVal expected As Double, ByVal actual As Object)
        ' Precision 3 compares both values rounded to three decimals. CDbl throws on DBNull, so a
        ' missing value fails the test instead of reading as zero.
        Assert.Equal(expected, CDbl(actual), 3)
    End Sub

    <Fact>
    Public Sub MaterialReportsSumsRecipeUseByMonthAndByDay()
        Dim cnn = Sales()
        ' Bill 5: 5 of Rice Set (a fixed set of 1 Fried Rice), as much Rice as the 5 Fried Rice.
        Exec("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductSet) VALUES (3,1,'P3','Rice Set',1)",
             "INSERT INTO PComponentGroup (PGroupID, ProductID, StartDate) VALUES (1,3,'2024-01-01')",
             "INSERT INTO ProductComponent (PGroupID, ProductID, MaterialID, MaterialAmount, UnitSmallID) VALUES (1,3,1,1,1)")
        ' Bill 5 is shop 1's, dated 03-03 and inside March, so the month total picks it up, while
        ' the day range of 03-01 to 03-02 below leaves it out.
        Shop.Bill(5, 1, "2024-03-03", 3, 5, 60, 1)
        ' ProductSetType 1 makes the Rice Set line count through its component, Fried Rice, rather
        ' than as a product with its own recipe.
        Exec("UPDATE OrderDetail SET ProductSetType=1 WHERE TransactionID=5")
        Dim report As New GenReports
        ' Month mode for March 2024 and shop 1, with empty date strings. The rows come back
        ' ordered by material code, and shop 1 sold one Green Tea, so Tea is 1 x 0.5.
        Dim month As DataTable = report.MaterialReports(True, False, False, False, 3, 2024, "", "", 1, cnn)
        Assert.Equal({"M1", "M2"}, month.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MaterialCode"))))
        Near(20, Row(month, "MaterialCode", "M1")("TotalAmount"))      ' 5 Fried Rice x 2 + 5 Rice Set x 1 x 2
        Near(0.5, Row(month, "MaterialCode", "M2")("TotalAmount"))
        Assert.Equal("kg", CStr(Row(month, "MaterialCode", "M1")("UnitSmallName")))

        ' Every shop, a date range, by day.
        Dim days As DataTable = report.MaterialReports(False, True, False, True, 0, 0, "'2024-03-01'", "'2024-03-02'", 0, cnn)
        ' In every-shop, by-day mode, Rice splits into a row for each sale day, while both shops'
        ' Green Tea falls on a single day and so makes one row. Bill 5 of 03-03 lies outside the
        ' range and adds nothing, and the dates are passed already quoted for SQL.
        Assert.Equal(3, days.Rows.Count)
        Near(4, days.Select("MaterialCode='M1' AND SaleDate='2024-03-01'").Single()("TotalAmount"))
        Near(6, days.Select("MaterialCode='M1' AND SaleDate='2024-03-02'").Single()("TotalAmount"))
        Near(2.5, days.Select("MaterialCode='M2'").Single()("TotalAmount"))   ' 1 + 4 Green Tea x 0.5

        ' A range without dates takes every day.
        Dim any As DataTable = report.MaterialReports(False, True, False, False, 0, 0, "", "", 1, cnn)
        ' With no dates, shop 1's total again includes the Rice Set bill of 03-03: 10 + 10 = 20.
        Near(20, Row(any, "MaterialCode", "M1")("TotalAmount"))
    End Sub

    <Fact>
    Public Sub MaterialCostPricesStandardAndActualUse()
        Dim cnn = Stocked()
        Dim data As DataTable = Nothing
        ' data goes in as Nothing and is filled by the call. TotalUse counts only the use
        ' documents (15 sale use + 2 waste), and the price per unit takes only the receipts, so
        ' the 03-01 count at 8 a unit is left out.
        Call New GenReports().MaterialCost(data, 1, 3, 2024, cnn)
        Assert.Equal(2, data.Rows.Count)
        Dim rice As DataRow = Row(data, "MaterialName", "Rice")
        Near(17, rice("TotalUse"))
        Near(5, rice("PricePerUnit"))          ' 150 / 30
        Near(75, rice("SubTotalStd"))          ' 15 sale use
        ' 17 used x 5 = 85. The standard subtotal prices only the 15 of sale use, which leaves the
        ' 2 wasted as the difference.
        Near(85, rice("SubTotalUse"))
        Near(10, rice("SubTotalDiff"))         ' 2 wasted
        Near(36, Row(data, "MaterialName", "Tea Leaf")("SubTotalUse"))   ' 3 x 72 / 6
        ' Rice also received in a second unit, a sack of 20 for 120.
        Exec("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, UnitID, ProductAmount, UnitSmallAmount, ProductNetPrice) VALUES (3,2,1,1,2,2,1,20,120)")
        ' The new line adds 20 small units for 120 to receipt 2. The price then works on small
        ' amounts, (150 + 120) / (30 + 20) = 5.4, while TotalUse stays 17 because receipts are not
        ' use.
        Call New GenReports().MaterialCost(data, 1, 3, 2024, cnn)
        rice = Row(data, "MaterialName", "Rice")
        Near(17, rice("TotalUse"))
        Near(5.4, rice("PricePerUnit"))        ' 270 / 50
    End Sub

    <Fact>
    Public Sub OtherProductCostThenPackageProductCost()
        Dim cnn = Db.Fresh()
        Shop.Seed()
        Shop.Bill(1, 1, "2024-03-01", 1, 2, 50, 1)
        Shop.Bill(2, 1, "2024-03-02", 2, 1, 30, 1)
        Shop.Bill(3, 2, "2024-03-02", 2, 4, 30, 1)
        ' Transaction 1 gains a line with ProductID 0 named Corkage, with a discount row giving
        ' its sale price of 20. Green Tea's lines move to set type 8, which ProductType marks as
        ' not counting for profit and loss.
        Exec("INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, RetailPrice, OtherFoodName) VALUES (2,1,1,0,1,20,'Corkage')",
             "INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, TotalPrice, TotalRetailPrice, SalePrice) VALUES (2,1,1,20,20,20)",
             "UPDATE OrderDetail SET ProductSetType=8 WHERE ProductID=2",
             "INSERT INTO ProductType (ProductTypeID, CalculateProfitLoss) VALUES (0,1),(8,0)")
        Dim report As New GenReports
        ' Only the ProductID 0 line comes back; bill 1's Fried Rice and the Green Tea lines are
        ' not in it.
        Dim other As DataTable = report.OtherProductCost(1, 3, 2024, cnn)
        Assert.Equal("Corkage", CStr(other.Rows.Cast(Of DataRow).Single()("OtherFoodName")))
        Near(20, other.Rows(0)("SalePrice"))

        ' Only Green Tea, whose lines now carry set type 8, is returned, and only shop 1's bill of
        ' 1 for 30.
        Dim package As DataTable = report.PackageProductCost(1, 3, 2024, cnn)
        Dim tea As DataRow = package.Rows.Cast(Of DataRow).Single()
        Assert.Equal("Green Tea", CStr(tea("ProductName")))
        Near(1, tea("Amount"))                 ' shop 2's 4 are left out
        Near(30, tea("SalePriceBeforeVAT"))
    End Sub

    <Fact>
    Public Sub ProductCostThenProductCostingAndMaterialFormularUse()
        Dim cnn = Sales()
        Dim report As New GenReports
        Dim cost As DataTable = report.ProductCost(1, 3, 2024, "S1", cnn)
        ' Rows are kept per session key, so running shop 2 under S2 must not replace what S1
        ' holds. The table returned for S1 is read after that second call.
        report.ProductCost(2, 3, 2024, "S2", cnn)   ' another session leaves S1's rows as they are
        Assert.Equal(2, cost.Rows.Count)
        Dim rice As DataRow = Row(cost, "ProductName", "Fried Rice")
        Near(5, rice("totalUse"))
        ' Shop 1 sold 5 Fried Rice for 250, so the price is 50 a plate.
        Near(50, rice("ProductPrice"))         ' 250 / 5
        Near(10, rice("ProductStandardCost"))  ' 10 Rice x 5 / 5 sold
        ' Real cost spreads the stock use over the plates sold: 17 Rice x 5 = 85, and 85 / 5 = 17
        ' a plate, against 10 by recipe.
        Near(17, rice("RealPrice"))            ' 17 used in stock against 10 by recipe
        Dim tea As DataRow = Row(cost, "ProductName", "Green Tea")
        Near(6, tea("ProductStandardCost"))    ' 0.5 x 12
        Near(36, tea("RealPrice"))             ' 3 used against 0.5

        ' The first argument picks the product: 1 gives Fried Rice's single material, Rice, with 5
        ' x 2 = 10 used by recipe against 17 in the stock documents. An argument of 0 returns both
        ' products.
        Dim costing As DataTable = report.ProductCosting(1, "S1", cnn)
        Dim line As DataRow = costing.Rows.Cast(Of DataRow).Single()
        Assert.Equal("Rice", CStr(line("MaterialName")))
        Near(10, line("TotalMaterialUse"))
        Near(5, line("MaterialStdPricePerUnit"))
        Near(17, line("MaterialNetUse"))
        Assert.Equal(2, report.ProductCosting(0, "S1", cnn).Rows.Count)

        ' The second argument selects the material: 2 (Tea Leaf) returns only Green Tea, 1 sold x
        ' 0.5, and 0 returns both recipes.
        Dim use As DataTable = report.MaterialFormularUse(1, 2, "S1", cnn)
        Assert.Equal("Green Tea", CStr(use.Rows.Cast(Of DataRow).Single()("ProductName")))
        Near(0.5, use.Rows(0)("TotalUse"))
        Assert.Equal(2, report.MaterialFormularUse(1, 0, "S1", cnn).Rows.Count)
        ' Only the recipe rows of S1 and S2 are kept, none without a session.
        Assert.Equal(4L, CLng(New MySql.Data.MySqlClient.MySqlCommand("SELECT COUNT(*) FROM DummyProducts1_Costing_Temp", cnn).ExecuteScalar()))

        ' Bills 5 and 6: 1 Rice Box (a set) each, its choice 1 Fried Rice, so 2 Rice each.
        Exec("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductSet) VALUES (3,1,'P3','Rice Box',1)",
             "INSERT INTO ProductType (ProductTypeID, CalculateProfitLoss) VALUES (1,1)")
        ' Each Rice Box bill has a parent line of set type 1 and a child line for Fried Rice of
        ' set type -1, tied together by a link row. The child line, not a recipe of Rice Box,
        ' carries the Rice.
        Shop.Bill(5, 1, "2024-03-03", 3, 1, 60, 1)
        Shop.Bill(6, 1, "2024-03-04", 3, 1, 60, 1)
        Exec("UPDATE OrderDetail SET ProductSetType=1 WHERE TransactionID IN (5,6)",
             "INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, ProductSetType) VALUES (2,5,1,1,1,-1),(2,6,1,1,1,-1)",
             "INSERT INTO OrderSpaProductSetLinkDetail (OrderDetailID, TransactionID, ComputerID, OrderLinkID, ProductID) VALUES (2,5,1,1,1),(2,6,1,1,1)")
        ' Running S1 again replaces its rows. Rice for Rice Box is then 2 bills x 1 Fried Rice x 2
        ' Rice = 4.
        report.ProductCost(1, 3, 2024, "S1", cnn)
        Near(4, Row(report.MaterialFormularUse(1, 1, "S1", cnn), "ProductName", "Rice Box")("TotalUse"))
        ' Rice Box's recipe: half a Fried Rice (2 Rice) and 1 Plain Rice (1 Rice), 1 Rice each, so 2 Rice.
        Exec("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName) VALUES (4,1,'P4','Plain Rice')",
             "INSERT INTO PComponentGroup (PGroupID, ProductID, StartDate) VALUES (1,3,'2024-01-01'),(1,4,'2024-01-01')",
             "INSERT INTO ProductComponent (PGroupID, ProductID, MaterialID, MaterialAmount, UnitSmallID) VALUES (1,3,1,0.5,1),(1,3,4,1,1),(1,4,1,1,1)")
        ' Here Rice Box's components are read as products (1 Fried Rice, 4 Plain Rice). Single
        ' checks that the two paths to Rice are merged into one line of 0.5 x 2 + 1 x 1 = 2.
        report.ProductCost(1, 3, 2024, "S1", cnn)
        Near(2, report.ProductCosting(3, "S1", cnn).Rows.Cast(Of DataRow).Single()("MaterialAmount"))
    End Sub

    <Fact>
    Public Sub ProductFlexibleUnitCostSharesTheChosenItemsOverUnitsSold()
        Dim cnn = Sales()
        ' Bill 5: 2 of Combo (flexible), its choice Fried Rice and Green Tea. Bill 6, shop 2's:
        ' 1 Combo of Fried Rice, left out of shop 1's figures.
        Exec("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductSet) VALUES (3,1,'P3','Combo',6)",
             "INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, ReceiptID) VALUES (5,1,1,'2024-03-03',5),(6,1,2,'2024-03-03',6)",
             "INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, ProductSetType) VALUES (1,5,1,3,2,6),(1,6,1,3,1,6)",
             "INSERT INTO OrderSpaProductSetLinkDetail (OrderDetailID, TransactionID, ComputerID, OrderLinkID, ProductID) VALUES (2,5,1,1,1),(3,5,1,1,2),(2,6,1,1,1)")
        Dim report As New GenReports
        report.ProductCost(1, 3, 2024, "S1", cnn)
        report.ProductCost(2, 3, 2024, "S2", cnn)
        ' The arguments are shop 1, product 3 (Combo) and March 2024 under S1. Tea Leaf works out
        ' the same way as Rice: 0.5 by recipe over 2 sold = 0.25.
        Dim flexible As DataTable = report.ProductFlexibleUnitCost(1, 3, 3, 2024, "S1", cnn)
        Assert.Equal(2, flexible.Rows.Count)
        Dim rice As DataRow = Row(flexible, "MaterialName", "Rice")
        Near(1, rice("MaterialAmount"))        ' 2 Rice over 2 sold
        Near(2, rice("TotalSold"))
        Near(150, rice("TotalPrice"))
        Near(0.25, Row(flexible, "MaterialName", "Tea Leaf")("MaterialAmount"))
        ' With copy tables on, the bills are read from shop 1's copies (0001) alone.
        Dim copies() As String = {"OrderTransaction", "OrderDetail", "OrderDiscountDetail", "OrderSpaProductSetLinkDetail", "OrderUnselectComponent"}
        ' Each order table is copied to a 0001 table and the original is emptied, so with
        ' ImportDataToCopyTable set, any result must come from the copies. Getting 1 again shows
        ' the figures survive the switch.
        Try
            For Each name In copies
                Exec($"CREATE TABLE IF NOT EXISTS {name}0001 LIKE {name}", $"INSERT INTO {name}0001 SELECT * FROM {name}", $"DELETE FROM {name}")
            Next
            Exec("UPDATE Property SET ImportDataToCopyTable=1")
            report.ProductCost(1, 3, 2024, "S1", cnn)
            Near(1, Row(report.ProductFlexibleUnitCost(1, 3, 3, 2024, "S1", cnn), "MaterialName", "Rice")("MaterialAmount"))
        Finally
            ' Dropping the copies in Finally runs even when an assertion fails. A leftover table
            ' would otherwise be reused by CREATE TABLE IF NOT EXISTS and given the same rows a
            ' second time.
            For Each name In copies
                Exec($"DROP TABLE IF EXISTS {name}0001")
            Next
        End Try
    End Sub

    <Fact>
    Public Sub MaterialNetUseListsTheUseDocuments()
        Dim cnn = Stocked()
        Dim report As New GenReports
        ' Material 0 takes every material. Only the documents of types with CalculateNetUse are
        ' listed: Rice 15 and 2, Tea 3, totalling 20. Counts and receipts are left out.
        Dim all As DataTable = report.MaterialNetUse(1, 0, 3, 2024, 1, cnn)
        Assert.Equal(3, all.Rows.Count)
        Near(20, all.Compute("SUM(UnitSmallAmount)", ""))
        Dim rice As DataTable = report.MaterialNetUse(1, 1, 3, 2024, 1, cnn)
        Assert.Equal({"Rice", "Rice"}, rice.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MaterialName"))))
        Near(17, rice.Compute("SUM(UnitSmallAmount)", ""))
    End Sub

    <Fact>
    Public Sub StockCardReportHasBeginningGroupsAndStandardCost()
        Dim cnn = Stocked()
        Dim data As DataTable = Nothing, groups As DataTable = Nothing, groupsL As DataTable = Nothing
        ' The empty filter strings take every group. The Receive group (Ordering 1) comes back in
        ' groups and the Use group (Ordering -1) in groupsL. The order clause names the column
        ' through the alias a.
        Call New GenReports().StockCardReport("", "", data, groups, groupsL, 1, 3, 2024, "a.MaterialCode", cnn)
        Assert.Equal("Receive", CStr(groups.Rows.Cast(Of DataRow).Single()("GroupHeader")))
        Assert.Equal("Use", CStr(groupsL.Rows.Cast(Of DataRow).Single()("GroupHeader")))
        Assert.Equal(2, data.Rows.Count)
        Dim rice As DataRow = Row(data, "MaterialName", "Rice")
        ' The 03-01 count is the beginning amount, 10 for 80, so 8 a unit. The group columns
        ' follow the groups: 30 received, and 15 + 2 used shows as -17. TotalPrice and TotalAmount
        ' add the beginning and the receipt, 80 + 150 and 10 + 30.
        Near(10, rice("TotalAmount0"))
        Near(30, rice("NetSmallAmount1"))
        Near(-17, rice("NetSmallAmount2"))
        Near(230, rice("TotalPrice"))
        Near(40, rice("TotalAmount"))
        Near(8, rice("BeginningPricePerUnit"))
        Near(150, rice("RecTotalPrice"))
        Near(30, rice("RecTotalAmount"))
        Near(-3, Row(data, "MaterialName", "Tea Leaf")("NetSmallAmount2"))
        Dim tea As DataTable = Nothing
        ' The first argument takes a quoted material group code, here the Leaf group, so only Tea
        ' Leaf remains.
        Call New GenReports().StockCardReport("'MG2'", "", tea, groups, groupsL, 1, 3, 2024, "a.MaterialCode", cnn)
        Assert.Equal("Tea Leaf", CStr(tea.Rows.Cast(Of DataRow).Single()("MaterialName")))
    End Sub

    <Fact>
    Public Sub StockCardAllReportHasAColumnOfEachShop()
        Dim cnn = Stocked()
        ' Each shop is a row of ProductLevelID, matching the value Doc writes. Qty1 and Qty2
        ' follow the rows in that order.
        Dim shops As New DataTable
        shops.Columns.Add("ProductLevelID", GetType(Integer))
        shops.Rows.Add(1)
        shops.Rows.Add(2)
        Dim report As New GenReports
        Dim data As DataTable = Nothing
        report.StockCardAllReport(data, "DummyStockAll", shops, 3, 2024, "MaterialCode", cnn)
        Assert.Equal(2, data.Rows.Count)
        Dim rice As DataRow = Row(data, "MaterialName", "Rice")
        Near(13, rice("Qty1"))                 ' 30 - 15 - 2
        Near(10, rice("Qty2"))
        Near(4, rice("DocCount"))
        ' Shop 1's cost is (80 + 150) / (10 + 30) = 5.75. Shop 2 has no Tea, so its column is
        ' DBNull instead of 0.
        Near(5.75, rice("PricePerUnit"))       ' shop 1's cost
        Dim tea As DataRow = Row(data, "MaterialName", "Tea Leaf")
        Near(3, tea("Qty1"))
        Assert.True(IsDBNull(tea("Qty2")))
        Near(11.2, tea("PricePerUnit"))

        ' The extra "2" argument narrows the result to Tea Leaf alone, and data is replaced by the
        ' new table.
        report.StockCardAllReport(data, "DummyStockAll", shops, 3, 2024, "2", "MaterialCode", cnn)
        Assert.Equal("Tea Leaf", CStr(data.Rows.Cast(Of DataRow).Single()("MaterialName")))
    End Sub

    ' The ending stock of March 2024: the counts of 1 April, at March's cost.
    Private Function EndingStock(ByVal ShopID As Integer, ByVal OrderParam As String) As DataTable
        Dim data As DataTable = Nothing
        ' Each call seeds its own fresh stocked database and passes shop, March 2024 and the order
        ' clause through.
        Call New ReportV6().EndingStockReport(data, "DummyEndingStock", ShopID, 3, 2024, OrderParam, 1, Stocked())
        Return data
    End Function

    <Fact>
    Public Sub EndingStockReportPricesNextMonthsCountAtTheMonthsCost()
        Dim data As DataTable = EndingStock(1, "MaterialCode")
        Assert.Equal({"Rice", "Tea Leaf"}, data.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MaterialName"))))
        ' Rows follow MaterialCode. Rice's count of 25 on 1 April is priced at shop 1's March
        ' cost, 5.75.
        Near(143.75, data.Rows(0)("ProductNetPrice"))   ' 25 x 5.75
        Near(5.75, data.Rows(0)("CalPricePerUnit"))
        Near(78.4, data.Rows(1)("ProductNetPrice"))     ' 7 x 11.2
        Assert.Equal("Dry", CStr(data.Rows(0)("MaterialGroupName")))
    End Sub

    <Fact>
    Public Sub EndingStockReportOfEveryShopUsesTheCostOfEveryShop()
        ' Shop 0 returns shop 1's Rice and Tea and shop 2's Rice. Ordering by amount too puts shop
        ' 2's 5 Rice before shop 1's 25, and every row uses the all-shop cost of (80 + 150 + 100)
        ' / (10 + 30 + 10) = 6.6.
        Dim data As DataTable = EndingStock(0, "MaterialCode, UnitSmallAmount")
        Assert.Equal(3, data.Rows.Count)
        Near(33, data.Rows(0)("ProductNetPrice"))       ' shop 2: 5 x 330 / 50
        Near(165, data.Rows(1)("ProductNetPrice"))      ' shop 1: 25 x 6.6
    End Sub

    <Fact>
    Public Sub DocumentByGroupReportTotalsEachDocumentByMaterialGroup()
        Dim cnn = Stocked()
        ' Group 1 holds the Receive type, so only receipt 2 is listed, split by material group and
        ' priced at the month's cost. TotalNetPrice keeps the receipt's own 150.
        Dim data As DataTable = New GenReports().DocumentByGroupReport("DummyDocByGroup", 1, 1, "'2024-03-01'", "'2024-04-01'", 3, 2024, 1, "", cnn)
        Assert.Equal({"Dry", "Leaf"}, data.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MaterialGroupName"))))
        Near(172.5, data.Rows(0)("TotalDocPrice"))      ' 30 Rice x 5.75
        Near(150, data.Rows(0)("TotalNetPrice"))
        Near(67.2, data.Rows(1)("TotalDocPrice"))       ' 6 Tea x 11.2
        Assert.Equal("Rice Farm", CStr(data.Rows(1)("VendorName")))
        Assert.Equal("Receive", CStr(data.Rows(1)("DocumentTypeName")))
        Dim work As New DataTable
        ' The report also leaves its rows in the named work table: one per material group of the
        ' receipt.
        Call New MySql.Data.MySqlClient.MySqlDataAdapter("select * from DummyDocByGroup", cnn).Fill(work)
        Assert.Equal(2, work.Rows.Count)

        ' Shop 0: every shop, at the cost of every shop; shop 2's 10 Rice x 6.6.
        Dim all As DataTable = New GenReports().DocumentByGroupReport("DummyDocByGroup", 0, 1, "'2024-03-01'", "'2024-04-01'", 3, 2024, 1, "", cnn)
        Assert.Equal(3, all.Rows.Count)
        Near(66, all.Rows(2)("TotalDocPrice"))
        ' Group 0: the stock counts.
        Dim counts As DataTable = New GenReports().DocumentByGroupReport("DummyDocByGroup", 1, 0, "'2024-03-01'", "'2024-04-01'", 3, 2024, 1, "", cnn)
        Assert.Equal({"Count", "Count"}, counts.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DocumentTypeName"))))
    End Sub
End Class
