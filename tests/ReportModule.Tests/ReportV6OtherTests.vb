Imports ReportModule

' ReportV6: promotions, the shop list, sale by group and zone, flexible products and the
' look-ups the bill reports show.
Public Class ReportV6OtherTests
    ''' <summary>
    ''' Checks ReportV6's promotion discount reports, shop list, bill look-ups, sale by group and
    ''' zone, and flexible product breakdown against small databases built for each test. Each test
    ''' or shared builder calls Db.Fresh, seeds shops and bills through Shop and adds rows with
    ''' Db.Exec. It then passes the returned connection to one ReportV6 method and checks the
    ''' DataTables that method fills or the HTML it returns. Promotions and ByGroup are the shared
    ''' builders. Cells and HasRows turn report HTML into rows of cell text, and Rows counts the
    ''' DataTable rows that match a DataTable.Select filter.
    ''' </summary>
    Private Shared Function Rows(ByVal dt As DataTable, ByVal filter As String) As Integer
        ' The filter uses DataTable expression syntax, so string values need single quotes and a
        ' misspelt column name throws instead of counting 0.
        Return dt.Select(filter).Length
    End Function

    ' Shop.TwoDaysTwoShops with promotion discounts: bill 1 (shop 1, Fried Rice) 10 off by
    ' promotion 1, bill 2 (shop 1, Green Tea) 5 off by promotion 3, a sub-promotion of 1, bill 3
    ' (shop 1, next day, Fried Rice) 15 off by promotion 2, bill 4 (shop 2, Green Tea) 8 off by
    ' promotion 1; bill 1 was paid with two vouchers of promotion 1.
    Private Shared Function Promotions() As MySql.Data.MySqlClient.MySqlConnection
        ' The database is rebuilt before seeding, and the connection returned here is the one
        ' every report call below is given.
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' PromotionLevels (1,3) makes Happy Drink a sub-promotion of Happy Hour. The four discount
        ' rows give 10 + 5 + 15 + 8 = 38 in all, and the three bills of shop 1 give 30 of it.
        Db.Exec("INSERT INTO PromotionPriceGroup (PriceGroupID, PromotionPriceName) VALUES (1,'Happy Hour'),(2,'Member Day'),(3,'Happy Drink')",
                "INSERT INTO PromotionLevels (PriceGroupID, SubPriceGroupID) VALUES (1,3)",
                "INSERT INTO OrderPromotionDiscountDetail (OrderDetailID, TransactionID, ComputerID, PriceGroupID, DiscountPrice, PriceAfterDiscount) VALUES (1,1,1,1,10,90),(1,2,1,3,5,25),(1,3,1,2,15,135),(1,4,1,1,8,112)",
                "INSERT INTO PayByVoucher (TransactionID, ComputerID, PriceGroupID, VoucherNo) VALUES (1,1,1,'V1'),(1,1,1,'V2')")
        Return cnn
    End Function

    ' Bill 5 (shop 1, day 1) adds 3 Fried Rice, 15 off by promotion 1: 2 + 3 on one day.
    <Fact>
    Public Sub PromotionDiscountOfOnePromotionTakesItsSubPromotions()
        ' Each call to Promotions starts from a new database, so rows added in one test never
        ' reach another.
        Dim cnn = Promotions()
        ' The arguments, as the other calls show them, are bill, shop, sale date, product, amount,
        ' price and pay type: 3 x 50 = 150 here.
        Shop.Bill(5, 1, "2024-03-01", 1, 3, 50, 1)
        ' PriceAfterDiscount is 150 - 15 = 135 for the three Fried Rice of bill 5.
        Db.Exec("INSERT INTO OrderPromotionDiscountDetail (OrderDetailID, TransactionID, ComputerID, PriceGroupID, DiscountPrice, PriceAfterDiscount) VALUES (1,5,1,1,15,135)")
        Dim summary As DataTable = Nothing, levels As DataTable = Nothing, data As DataTable = Nothing
        Assert.Equal("Success", New ReportV6().PromotionDiscountReport(summary, 1, levels, data, "'2024-03-01'", "'2024-03-03'", "1", 1, 1, cnn))
        ' Only Happy Hour and its sub-promotion Happy Drink appear. Member Day on bill 3 and shop
        ' 2's bill 4 are left out.
        Assert.Equal(2, data.Rows.Count)
        ' Bills 1 and 5 fall on one day and merge into one row: amount 2 + 3 = 5, price 100 + 150
        ' = 250 and discount 10 + 15 = 25.
        Assert.Equal(1, Rows(data, "PromotionName='Happy Hour' AND ProductName='Fried Rice' AND Amount=5 AND TotalPrice=250 AND Discount=25 AND ShopName='Shop One'"))
        Assert.Equal(1, Rows(data, "PromotionName='Happy Drink' AND ProductName='Green Tea' AND Amount=1 AND TotalPrice=30 AND Discount=5"))
        Assert.Equal(2, summary.Rows.Count)
        Assert.Equal(1, Rows(summary, "PromotionName='Happy Hour' AND Amount=5 AND TotalPrice=250"))
        ' The summary's discounts add up to 25 + 5 = 30.
        Assert.Equal(30.0, CDbl(summary.Compute("SUM(Discount)", "")))
    End Sub

    ' Report type 90 of sale mode 2, where bill 2 (Happy Drink) was sold, lists its promotion only.
    <Fact>
    Public Sub PromotionDiscountOfOneSaleModeTakesItsPromotionsOnly()
        ' Only bill 2 is moved to sale mode 2; bills 1, 3 and 4 keep their own mode.
        Dim cnn = Promotions()
        Db.Exec("UPDATE OrderTransaction SET SaleMode=2 WHERE TransactionID=2")
        Dim summary As DataTable = Nothing, levels As DataTable = Nothing, data As DataTable = Nothing
        ' This overload takes the sale mode as an extra string argument, "2", after the shop.
        Assert.Equal("Success", New ReportV6().PromotionDiscountReport(summary, 90, levels, data, "'2024-03-01'", "'2024-03-03'", "1", "2", 1, 0, cnn))
        ' One row: Happy Drink with a total discount of 5 over 1 bill. Happy Hour and Member Day,
        ' sold in the other mode, are left out.
        Assert.Equal({"Happy Drink 5 1"}, data.Rows.Cast(Of DataRow).Select(Function(r) $"{r("PromotionName")} {CDbl(r("TotalDiscount"))} {r("TotalBill")}"))
    End Sub

    ' Per product group; shop 0 means every shop.
    <Fact>
    Public Sub PromotionDiscountOfShopZeroTakesEveryShop()
        Dim cnn = Promotions()
        Dim summary As DataTable = Nothing, levels As DataTable = Nothing, data As DataTable = Nothing
        ' Member Day on bill 3 is left out, so the three rows come from promotion 1 and its
        ' sub-promotion 3 only.
        Assert.Equal("Success", New ReportV6().PromotionDiscountReport_SelectGroupOfPromoID(summary, 0, levels, data, "'2024-03-01'", "'2024-03-03'", "0", 1, "1", cnn))
        Assert.Equal(3, data.Rows.Count)
        ' Bill 1's two Fried Rice, Food group, discount 10.
        Assert.Equal(1, Rows(data, "PromotionName='Happy Hour' AND ProductGroupName='Food' AND Amount=2 AND Discount=10 AND TotalQty=2"))
        Assert.Equal(1, Rows(data, "PromotionName='Happy Drink' AND ProductGroupName='Drink' AND Amount=1 AND Discount=5"))
        ' Shop 2's bill 4, four Green Tea with discount 8, is counted because shop "0" takes every
        ' shop. It stays apart from Happy Drink's Drink row because its promotion differs.
        Assert.Equal(1, Rows(data, "PromotionName='Happy Hour' AND ProductGroupName='Drink' AND Amount=4 AND Discount=8"))
    End Sub

    ''' <summary>
    ''' ShopListReport returns checkbox HTML for every shop, with only the chosen ones checked, and
    ''' hands the IDs of all listed shops back through a ByRef argument.
    ''' </summary>
    <Fact>
    Public Sub ShopListChecksTheChosenShops()
        Dim cnn = Db.Fresh()
        Shop.Seed()
        Dim shops As DataTable = Nothing, ids As String = ""
        ' ids is filled through the ByRef argument and lists every shop, not only the chosen shop
        ' 2.
        Dim html As String = New ReportV6().ShopListReport(shops, ids, "2", 1, 1, 1, cnn)
        Assert.Equal("1,2", ids)
        Assert.Contains(">All Shops</label>", html)
        Assert.Contains("value=""1"" name=""ShopID""/><label for=""chkListGroup_1"">Shop One</label>", html)
        ' Only shop 2, the one asked for in the string "2", carries the checked attribute.
        Assert.Contains("value=""2"" name=""ShopID"" checked/><label for=""chkListGroup_2"">Shop Two</label>", html)
    End Sub

    ' These look-ups take the end day itself (SaleDate <= EndDate); shop 2 and other cash-out and
    ' print kinds stay out.
    <Fact>
    Public Sub BillLookUpsReadTheirRowsOfTheShopAndDays()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Staff 2 is Bob. Bill 2's print record has front function 5, and bill 4 belongs to shop
        ' 2, so neither should reach the staff look-up. The last cash-out row, of type 1 and worth
        ' 100, is not a type 6 refund.
        Db.Exec("INSERT INTO Staffs (StaffID, StaffCode, StaffFirstName, StaffLastName) VALUES (2,'ST2','Bob','Kim')",
                "INSERT INTO TELRETRO_PaymentInfo (TransactionID, ComputerID) VALUES (3,1),(1,1),(4,1)",
                "INSERT INTO HistoryOfPrintBillDetail (TransactionID, ComputerID, FrontFunctionID, RequestPrintBillStaffID, PrintDateTime) VALUES (1,1,3,2,'2024-03-01 10:20:00'),(3,1,3,1,'2024-03-02 10:20:00'),(2,1,5,1,'2024-03-01 10:20:00'),(4,1,3,1,'2024-03-01 10:20:00')",
                "INSERT INTO CashOutOrderTransaction (TransactionID, ComputerID, ShopID, CashOutDate, CashMovement, ReferenceTransactionID, ReferenceComputerID) VALUES (1,1,1,'2024-03-01',-1,1,1),(2,1,1,'2024-03-01',-1,2,1),(3,1,1,'2024-03-02',-1,3,1),(4,1,2,'2024-03-01',-1,4,1)",
                "INSERT INTO CashOutOrderDetail (TransactionID, ComputerID, CashOutType, CashOutPrice) VALUES (1,1,6,20),(2,1,6,5),(3,1,6,7),(4,1,6,9),(3,1,1,100)")
        Dim report As New ReportV6
        Dim coca As DataTable = report.GetTELRETRO_CocaPaymentInfo("'2024-03-01'", "'2024-03-02'", "1", cnn)
        ' Bill 4 of shop 2 has a payment row but is left out. Bills 1 and 3 come back in that
        ' order even though they were inserted as 3 then 1.
        Assert.Equal({1, 3}, coca.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TransactionID"))))

        Dim staff As DataTable = report.GetRequestBillStaffInfo("'2024-03-01'", "'2024-03-02'", "1", cnn)
        ' Bob asked for bill 1's print and Ann for bill 3's. Bill 2's print of front function 5
        ' and shop 2's bill 4 are not listed.
        Assert.Equal({"Bob", "Ann"}, staff.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("RequestStaffFirstName"))))

        ' Grouping 2 gives one row per day of shop 1: day 1 adds bill 1's 20 and bill 2's 5 to
        ' give -25, and day 2 has bill 3's 7. The type 1 row worth 100 and shop 2's 9 are not
        ' counted.
        Dim byDay As DataTable = report.GetRefundCashFromVoidQRPayment("'2024-03-01'", "'2024-03-02'", "1", 2, cnn)
        Assert.Equal({-25.0, -7.0}, byDay.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("RefundCash"))))
        ' Grouping 1 gives one row per bill, keyed by transaction and computer.
        Dim byBill As DataTable = report.GetRefundCashFromVoidQRPayment("'2024-03-01'", "'2024-03-02'", "1", 1, cnn)
        Assert.Equal({"T=1:C=1", "T=2:C=1", "T=3:C=1"}, byBill.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TransactionKey"))))
        Assert.Equal(-20.0, CDbl(byBill.Rows(0)("RefundCash")))
    End Sub

    ' Sale by group as report_sale_bygroup.aspx shows it: the rows, then their HTML. Bill 3 is in
    ' a second session, bill 7 (40 cash, shop 1, day 2) was voided; the card paid is a Visa.
    Private Shared Function ByGroup(ByVal ViewOption As Integer, ByVal ShopID As String, ByRef dtTable As DataTable, Optional ByVal ZoneID As Integer = -1, Optional ByVal Mapping As String = "SELECT 1") As String
        ' Every call rebuilds the database, so a Mapping statement given to one call is gone by
        ' the next call.
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Adds bill 7: one Fried Rice at 40, paid with pay type 1, on day 2 of shop 1.
        Shop.Bill(7, 1, "2024-03-02", 1, 1, 40, 1)
        ' A single update puts bills 3 and 7 in session 2. The IF gives bill 7 status 5 and bill 3
        ' status 2.
        Db.Exec("UPDATE OrderTransaction SET SessionID=2, TransactionStatusID=IF(TransactionID=7,5,2) WHERE TransactionID IN (3,7)",
                "INSERT INTO CreditCardType (CCTypeID, CreditCardType) VALUES (1,'Visa')",
                "UPDATE PayDetail SET CreditCardType=1 WHERE PayTypeID=2",
                "INSERT INTO Session (SessionID, ComputerID, OpenStaffID, CloseStaffID, OpenSessionDateTime, CloseSessionDateTime) VALUES (1,1,1,1,'2024-03-01 08:00:00','2024-03-01 22:00:00'),(2,1,1,1,'2024-03-02 08:00:00','2024-03-02 22:00:00')",
                "INSERT INTO ComputerName (ComputerID, RegistrationNumber) VALUES (1,'REG-1')",
                "INSERT INTO TableZone (ZoneID, ZoneName, ShopID) VALUES (1,'Garden',1),(2,'Hall',1)",
                "INSERT INTO TableNo (TableID, TableNumber, TableName, ZoneID) VALUES (1,'T1','T1',1),(2,'T2','T2',2)",
                "UPDATE OrderTransaction SET TableID=IF(TransactionID=2,2,1)", Mapping)
        Dim report As New ReportV6
        Dim columns As DataTable = Nothing, payList As DataTable = Nothing, payData As DataTable = Nothing, ccList As DataTable = Nothing, ccData As DataTable = Nothing
        Dim voids As DataTable = Nothing, incomeType As DataTable = Nothing, income As DataTable = Nothing
        ' The default ZoneID of -1 chooses the plain group report. Zero or more chooses the zone
        ' report, where 0 takes every zone of the shop.
        If ZoneID < 0 Then
            dtTable = report.SaleReportByGroup(columns, payList, payData, ccList, ccData, voids, incomeType, income, ViewOption, "'2024-03-01'", "'2024-03-03'", ShopID, "1,2", 1, 0, 0, 1, cnn)
        Else
            dtTable = report.SaleReportByGroupZone(columns, payList, payData, ccList, ccData, voids, incomeType, income, ViewOption, 1, "'2024-03-01'", "'2024-03-03'", ShopID, ZoneID, 1, cnn)
        End If
        ' GenSaleReportByGroup is given the SaleMode rows read straight from the database.
        Dim saleModes As New DataTable
        Call New MySql.Data.MySqlClient.MySqlDataAdapter("select * from SaleMode", cnn).Fill(saleModes)
        ' The generator is fed the same column, payment, card, void and income tables that the
        ' report call filled, so both calls must see one database.
        Return report.GenSaleReportByGroup(20, "#eee", "#ccc", ShopID, ViewOption, "'2024-03-01'", "'2024-03-03'", columns, dtTable, payList, payData, ccList, ccData,
                                           voids, incomeType, income, "01/03/2024 - 02/03/2024", 1, Db.LangPath, saleModes, 1, cnn)
    End Function

    ' The cells of each row of report HTML, tags taken out.
    Private Shared Function Cells(ByVal html As String) As List(Of String())
        ' Skip(1) drops the text before the first row. Only td cells are kept, so th headers give
        ' no cells, and each cell's inner tags are stripped. Without Singleline, "." does not
        ' cross a line break, so a cell whose content spans lines is not matched. &nbsp; is kept
        ' as written.
        Return html.Split("<tr").Skip(1).Select(Function(r) Text.RegularExpressions.Regex.Matches(r, "<td[^>]*>(.*?)</td>").Select(Function(m) Text.RegularExpressions.Regex.Replace(m.Groups(1).Value, "<[^>]+>", "")).ToArray()).ToList()
    End Function

    ' Each expected row, its cells joined by "|", is one of the rows of the HTML.
    Private Shared Sub HasRows(ByVal html As String, ByVal ParamArray expected() As String)
        ' Each row's cells are joined with "|", so an empty cell shows as "||".
        Dim rows = Cells(html).Select(Function(r) String.Join("|", r)).ToList()
        For Each e As String In expected
            ' Assert.Contains on a list needs a whole row equal to the string, not just part of
            ' one.
            Assert.Contains(e, rows)
        Next
    End Sub

    ' Columns: name, bills, customers, Drink, Food, amount, discount, net, service, total, before
    ' VAT, VAT, per customer, per bill, Cash, Credit Card, Visa, paid, difference. Session 2 is
    ' still open.
    <Fact>
    Public Sub SaleByGroupPerBillHasGroupsPaymentsAndSessionSubTotals()
        Dim dt As DataTable = Nothing
        ' Session 2 is left open, so its header ends with a blank close time.
        Dim html As String = ByGroup(1, "1", dt, Mapping:="UPDATE Session SET CloseSessionDateTime=NULL WHERE SessionID=2")
        ' Four rows: bills 1, 2 and 3 plus the voided bill 7.
        Assert.Equal(4, dt.Rows.Count)
        Assert.Contains(">Ann Lee (Closed By Ann Lee) Reg. No. REG-1 Time 08:00 - 22:00<", html)
        Assert.Contains(">Ann Lee (Closed By Ann Lee) Reg. No. REG-1 Time 08:00 -  <", html)
        ' Void bill 7 keeps its own row of 40 but is not in session 2's sub total of 1 bill and
        ' 150. Session 1 averages 130 / 2 = 65 and the total averages 280 / 3 = 93.33. Bill 2's
        ' card payment appears under both Credit Card and Visa.
        HasRows(html, "R2403/000007 (Void)|1|1|-|40.00|40.00|0.00|40.00|0.00|40.00|40.00|0.00|40.00|40.00|40.00|-||40.00|-",
                "R2403/000001|1|1|-|100.00|100.00|0.00|100.00|0.00|100.00|100.00|0.00|100.00|100.00|100.00|-||100.00|-",
                "R2403/000002|1|1|30.00|-|30.00|0.00|30.00|0.00|30.00|30.00|0.00|30.00|30.00|-|30.00|30.00|30.00|-",
                "Sub Total|2|2|30.00|100.00|130.00|0.00|130.00|0.00|130.00|130.00|0.00|65.00|65.00|100.00|30.00|30.00|130.00|-",
                "Sub Total|1|1|0.00|150.00|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|150.00|150.00|-|-|150.00|-",
                "Total|3|3|30.00|250.00|280.00|0.00|280.00|0.00|280.00|280.00|0.00|93.33|93.33|250.00|30.00|30.00|280.00|-")
        ' Sessions still open whose bills, all voided, had no customers: nothing counted, so no average.
        html = ByGroup(1, "1", dt, Mapping:="UPDATE Session SET CloseSessionDateTime=NULL; UPDATE OrderTransaction SET TransactionStatusID=8, NoCustomer=0")
        ' These rows hold fewer cells than the per-bill rows above. The voided bill 1 shows 100
        ' sold with 0 customers, so its per-customer cell is "-". Its last two cells are 0.00 and
        ' -100.00.
        HasRows(html, "R2403/000001 (Void)|1|0|-|100.00|100.00|0.00|100.00|0.00|100.00|100.00|0.00|-|100.00|0.00|-100.00",
                "Sub Total|0|0|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|-|-|0.00|-",
                "Total|0|0|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|-|-|0.00|-")
        ' Per shop, the exempt VAT of bills 1 and 3 (5 each) adds up for shop 1.
        ByGroup(2, "0", dt, Mapping:="UPDATE OrderTransaction SET TransactionExemptVAT=5 WHERE TransactionID IN (1,3)")
        ' Shop 1's two rows each carry the shop's sum of 5 + 5 = 10 exempt VAT, with
        ' DiffForPaymentNotCalVAT at -10. Shop 2 has 0.
        Assert.Equal({"1:10:-10", "1:10:-10", "2:0:0"}, dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r("ShopID")}:{CDbl(r("TransactionExemptVAT"))}:{CDbl(r("DiffForPaymentNotCalVAT"))}"))
    End Sub

    ' Per day of one shop, and per shop when shop 0 asks for every shop.
    <Theory>
    <InlineData("1", "01/03/2024|2|2|30.00|100.00|130.00|0.00|130.00|0.00|130.00|130.00|0.00|65.00|65.00|100.00|30.00|30.00|130.00|-|&nbsp;|&nbsp;",
                "02/03/2024|1|1|-|150.00|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|150.00|150.00|-||150.00|-|1|40.00",
                "Total|3|3|30.00|250.00|280.00|0.00|280.00|0.00|280.00|280.00|0.00|93.33|93.33|250.00|30.00|30.00|280.00|-|1|40.00")>
    <InlineData("0", "S1|Shop One|3|3|30.00|250.00|280.00|0.00|280.00|0.00|280.00|280.00|0.00|93.33|93.33|250.00|30.00|30.00|280.00|-|1|40.00",
                "S2|Shop Two|1|1|120.00|-|120.00|0.00|120.00|0.00|120.00|120.00|0.00|120.00|120.00|120.00|-||120.00|-|&nbsp;|&nbsp;",
                "Total|4|4|150.00|250.00|400.00|0.00|400.00|0.00|400.00|400.00|0.00|100.00|100.00|370.00|30.00|30.00|400.00|-|1|40.00")>
    Public Sub SaleByGroupPerDayOrPerShopHasTotalsAndVoids(ByVal ShopID As String, ByVal first As String, ByVal second As String, ByVal total As String)
        Dim dt As DataTable = Nothing
        ' The last two cells count the voids: day 2 has bill 7 worth 40, and a day or shop without
        ' voids shows &nbsp;. Shop 2 sells 4 x 30 = 120, so the totals are 400 over 4 bills and
        ' 370 in cash.
        HasRows(ByGroup(2, ShopID, dt), first, second, total)
    End Sub

    ' Mapped, both groups are counted as one.
    <Fact>
    Public Sub SaleByGroupTakesTheGroupMapping()
        Dim dt As DataTable = Nothing
        ' With both groups mapped to Menu, the rows have one group cell fewer. Day 1 shows 30 +
        ' 100 = 130 in it.
        HasRows(ByGroup(2, "1", dt, Mapping:="INSERT INTO ProductGroupMapping (ProductGroupCode, NewProductGroupCode, ProductGroupName) VALUES ('G1','M1','Menu'),('G2','M1','Menu')"),
                "01/03/2024|2|2|130.00|130.00|0.00|130.00|0.00|130.00|130.00|0.00|65.00|65.00|100.00|30.00|30.00|130.00|-|&nbsp;|&nbsp;",
                "Total|3|3|280.00|280.00|0.00|280.00|0.00|280.00|280.00|0.00|93.33|93.33|250.00|30.00|30.00|280.00|-|1|40.00")
    End Sub

    ' Zone 0 means every zone of the shop: Garden holds bills 1 and 3, Hall bill 2; per month of
    ' zone 1 only Garden.
    <Fact>
    Public Sub SaleByGroupZoneHasEachZone()
        Dim dt As DataTable = Nothing
        Dim html As String = ByGroup(2, "1", dt, 0)
        ' Rows are per zone and day: Garden holds bill 1 (100) and bill 3 (150), and Hall holds
        ' bill 2 (30).
        Assert.Equal({"Garden", "Garden", "Hall"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ZoneName"))))
        Assert.Equal({100.0, 150.0, 30.0}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("RetailPrice"))))
        ' The day 1 row shown is Hall's, bill 2 alone with 30 of Drink.
        HasRows(html, "02/03/2024|1|1|-|150.00|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|150.00|150.00|-||150.00|-|1|40.00",
                "01/03/2024|1|1|30.00|-|30.00|0.00|30.00|0.00|30.00|30.00|0.00|30.00|30.00|-|30.00|30.00|30.00|-|&nbsp;|&nbsp;",
                "Total|3|3|30.00|250.00|280.00|0.00|280.00|0.00|280.00|280.00|0.00|93.33|93.33|250.00|30.00|30.00|280.00|-|1|40.00")
        ' Bill 2 moved to Garden: day 1 there adds the exempt VAT of bills 1 and 2 (5 each).
        ByGroup(2, "1", dt, 0, "UPDATE OrderTransaction SET TableID=1, TransactionExemptVAT=5 WHERE TransactionID IN (1,2)")
        ' In this call bill 2 is at table 1 too, so the first row is Garden on day 1 with 5 + 5 =
        ' 10.
        Assert.Equal(10.0, CDbl(dt.Rows(0)("TransactionExemptVAT")))
        ' ByGroup has rebuilt the database, so bill 2 is back in Hall and the exempt VAT is gone.
        html = ByGroup(3, "1", dt, 1)
        ' ViewOption 3 keys a row by month and zone. Garden in March holds 2 + 3 = 5 Fried Rice
        ' worth 250.
        Assert.Equal("032024:Z=1 Garden 5 250", String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r("TransactionKey")} {r("ZoneName")} {CDbl(r("Amount"))} {CDbl(r("RetailPrice"))}")))
        ' 250 over 2 bills gives 125 per customer and per bill. Void bill 7 still shows as 1 worth
        ' 40.
        HasRows(html, "03/2024|2|2|-|250.00|250.00|0.00|250.00|0.00|250.00|250.00|0.00|125.00|125.00|250.00|-||250.00|-|1|40.00")
    End Sub

    ' Lunch Set bills: day 1 one Fried Rice (40) and one Green Tea (20) in each shop, day 2 two of
    ' each in shop 1. Per bill of shop 1, then per day of shop 0, meaning every shop.
    <Fact>
    Public Sub FlexibleProductBreaksDownIntoItsParts()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' The only session has no close time.
        Db.Exec("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName) VALUES (3,1,'P3','Lunch Set')",
                "INSERT INTO Session (SessionID, ComputerID, OpenStaffID, CloseStaffID, OpenSessionDateTime) VALUES (1,1,1,1,'2024-03-01 08:00:00')")
        ' Tuple fields: bill, sale date, quantity of the set, shop.
        For Each b In {(5, "2024-03-01", 1, 1), (6, "2024-03-02", 2, 1), (8, "2024-03-01", 1, 2)}
            ' The set line itself is quantity 1 at price 0. The order detail rows added below hold
            ' the parts.
            Shop.Bill(b.Item1, b.Item4, b.Item2, 3, 1, 0, 1)
            ' The payment is the quantity times 60, the price of one Fried Rice (40) plus one
            ' Green Tea (20).
            Db.Exec($"UPDATE PayDetail SET Amount={b.Item3 * 60} WHERE TransactionID={b.Item1}",
                    $"INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, RetailPrice) VALUES (2,{b.Item1},1,1,{b.Item3},40),(3,{b.Item1},1,2,{b.Item3},20)",
                    $"INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, TotalPrice, TotalRetailPrice, SalePrice) VALUES (2,{b.Item1},1,{b.Item3 * 40},{b.Item3 * 40},{b.Item3 * 40}),(3,{b.Item1},1,{b.Item3 * 20},{b.Item3 * 20},{b.Item3 * 20})",
                    $"INSERT INTO OrderProductLinkDetail (OrderDetailID, TransactionID, ComputerID, OrderLinkID) VALUES (2,{b.Item1},1,1),(3,{b.Item1},1,1)")
        Next
        Db.Exec("UPDATE OrderTransaction SET TransactionExemptVAT=5 WHERE TransactionID=5")
        Dim report As New ReportV6, parts As DataTable = Nothing
        Dim byBill As DataTable = report.SaleReportByProductBreakDownByFlexibleProduct(parts, 1, "'2024-03-01'", "'2024-03-03'", "1", "1,2", 1, 0, 0, 1, cnn)
        ' Per bill of shop 1: bill 8 of shop 2 is left out, and each part is priced as quantity
        ' times unit price, so bill 6 shows 2 x 40 = 80.
        Assert.Equal({"T=5:C=1 Lunch Set Fried Rice 40", "T=5:C=1 Lunch Set Green Tea 20", "T=6:C=1 Lunch Set Fried Rice 80", "T=6:C=1 Lunch Set Green Tea 40"},
                     byBill.Rows.Cast(Of DataRow).Select(Function(r) $"{r("TransactionKey")} {r("FlexibleProductName")} {r("ProductName")} {CDbl(r("RetailPrice"))}"))
        ' Bill 5's exempt VAT of 5 is repeated on both of its parts.
        Assert.Equal({5.0, 5.0, 0.0, 0.0}, byBill.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("TransactionExemptVAT"))))
        Dim byDay As DataTable = report.SaleReportByProductBreakDownByFlexibleProduct(parts, 2, "'2024-03-01'", "'2024-03-03'", "0", "1,2", 1, 0, 0, 1, cnn)
        ' The parts table adds quantities over every shop and day: 1 + 2 + 1 = 4 of each.
        Assert.Equal({"Fried Rice:4", "Green Tea:4"}, parts.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}:{CDbl(r(1))}"))
        ' Day 1 merges bill 5 of shop 1 and bill 8 of shop 2: 2 Fried Rice worth 80 and 2 Green
        ' Tea worth 40.
        Assert.Equal({"01032024 Fried Rice 2 80 5", "01032024 Green Tea 2 40 5", "02032024 Fried Rice 2 80 2", "02032024 Green Tea 2 40 2"},
                     byDay.Rows.Cast(Of DataRow).Select(Function(r) $"{r("TransactionKey")} {r("ProductName")} {CDbl(r("Amount"))} {CDbl(r("RetailPrice"))} {r("TotalBill")}"))
    End Sub
End Class
