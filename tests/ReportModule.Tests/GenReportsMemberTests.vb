Imports MySql.Data.MySqlClient
Imports ReportModule

' GenReports: members, cards, vouchers, packages and promotions.
Public Class GenReportsMemberTests
    ''' <summary>
    ''' Quoted SQL date literals from 1 March to 1 April, so entries of 2 and 5 April fall outside.
    ''' </summary>
    Private Const March As String = "'2024-03-01'", April As String = "'2024-04-01'"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own GenReports.
    ''' </summary>
    Private ReadOnly g As New GenReports

    ' The shop of Shop.TwoDaysTwoShops, plus two members of group 2: John Smith (1) and Mary Jones (2).
    Private Function Members() As MySqlConnection
        ' The fresh database comes first, so the seeds below land in it.
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Both members are of group 2, so a search by group 2 finds both.
        Exec("INSERT INTO MemberGroup (MemberGroupID, MemberGroupName) VALUES (2,'Gold')",
             "INSERT INTO Members (MemberID, MemberCode, MemberFirstName, MemberLastName, MemberTelephone, MemberMobile, MemberGroupID) VALUES (1,'M001','John','Smith','021','081',2),(2,'M002','Mary','Jones','022','082',2)")
        Return cnn
    End Function

    ' The rows as texts, the named columns joined by |, numbers without trailing zeros.
    Private Shared Function Rows(ByVal dt As DataTable, ByVal ParamArray names() As String) As String()
        ' Numbers are printed in invariant culture with up to two decimals: 100.50 gives "100.5"
        ' and 280.0 gives "280". DBNull and other values go through ToString, so a null shows as
        ' "".
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", names.Select(Function(n) If(TypeOf r(n) Is Decimal OrElse TypeOf r(n) Is Double, CDbl(r(n)).ToString("0.##", Globalization.CultureInfo.InvariantCulture), r(n).ToString())))).ToArray()
    End Function

    ' Card 10 of John and card 20 of Mary, both of shop 1, in SmartCard* or PrepaidCard* tables:
    ' top-ups of 500 (shop 1, 1 March), 300 (shop 2, 2 March) and 100 (shop 1, 5 April); John's
    ' card pays 120 of bill 1.
    Private Function Cards(ByVal Kind As String) As MySqlConnection
        Dim cnn = Members()
        ' The Prepaid tables take an extra PayTypeID column: 1 on top-ups and 9 on the card use.
        ' For SmartCard all three strings are empty, and the statements stay valid.
        Dim pay As String = If(Kind = "PrepaidCard", ", PayTypeID", ""), used As String = If(Kind = "PrepaidCard", ",9", ""), refill As String = If(Kind = "PrepaidCard", ",1", "")
        ' The card rows hold balances of 380 and 300. History rows with TransactionID 0 are
        ' top-ups; the -120 row is bill 1 of computer 1.
        Exec($"INSERT INTO {Kind}Info (CardID, ProductLevelID, MemberID, CurrentAmountMoney, ExpireDate) VALUES (10,1,1,380,'2025-01-31'),(20,1,2,300,'2025-01-31')",
             $"INSERT INTO {Kind}History (CardID, ProductLevelID, TransactionID, ComputerID, Amount, HistoryDateTime, InsertProductLevelID, StaffID{pay}) VALUES " &
             $"(10,1,0,0,500,'2024-03-01 09:00:00',1,1{refill}),(20,1,0,0,300,'2024-03-02 09:00:00',2,1{refill}),(10,1,1,1,-120,'2024-03-01 10:45:00',0,1{used}),(10,1,0,0,100,'2024-04-05 09:00:00',1,1{refill})")
        Return cnn
    End Function

    <Theory>
    <InlineData("SmartCard")>
    <InlineData("PrepaidCard")>
    Public Sub RefillReportsListTheTopUpsOfTheMonthByShop(ByVal Kind As String)
        Dim cnn = Cards(Kind)
        ' refill picks the method by Kind and passes the date range, with month and year 0.
        Dim refill = Function(shops As String) If(Kind = "PrepaidCard", g.RefillPrepaidReports(False, True, 0, 0, March, April, shops, cnn), g.RefillSmartCardReports(False, True, 0, 0, March, April, shops, cnn))
        ' The 5 April top-up falls after 1 April. The shop follows InsertProductLevelID, which is
        ' 2 for Mary's top-up.
        Assert.Equal({"500|Shop One|John Smith|Ann Lee", "300|Shop Two|Mary Jones|Ann Lee"}, Rows(refill("1,2"), "RefillAmount", "ProductLevelName", "MemberName", "StaffName"))
        ' Shops "2" keep only the top-up made at shop 2.
        Assert.Equal({"300"}, Rows(refill("2"), "RefillAmount"))
        ' With the flags swapped to month mode, April 2024 gives only the 100 of 5 April.
        Dim byMonth As DataTable = If(Kind = "PrepaidCard", g.RefillPrepaidReports(True, False, 4, 2024, "", "", "1", cnn), g.RefillSmartCardReports(True, False, 4, 2024, "", "", "1", cnn))
        Assert.Equal({"100"}, Rows(byMonth, "RefillAmount"))
    End Sub

    <Theory>
    <InlineData("SmartCard")>
    <InlineData("PrepaidCard")>
    Public Sub SearchCardMemberThenDetailsGiveTheBalanceAndTheUses(ByVal Kind As String)
        Dim cnn = Cards(Kind)
        ' The arguments are the group and the first name; the other search fields stay empty.
        Dim search = Function(group As String, first As String) If(Kind = "PrepaidCard", g.SearchPrepaidMember(group, "", first, "", "", "", "", cnn), g.SearchSmartCardMember(group, "", first, "", "", "", "", cnn))
        Dim found As DataTable = search("2", "")
        ' Card 10's 480 is 500 + 100 − 120 from its history, not the 380 stored on its card row.
        Assert.Equal({"10|480|John Smith", "20|300|Mary Jones"}, Rows(found, "CardID", "RemainingAmount", "MemberFullName"))
        ' First name Mary finds card 20 alone.
        Assert.Equal({"20"}, Rows(search("", "Mary"), "CardID"))
        Assert.Equal(0, search("", "").Rows.Count)   ' nothing asked, nothing listed
        ' Details of card 10 of level 1.
        Dim card As DataTable = If(Kind = "PrepaidCard", g.PrepaidDetails(10, 1, 1, cnn), g.SmartCardDetails(10, 1, 1, cnn))
        If Kind = "PrepaidCard" Then
            Assert.Equal({"-120"}, Rows(card, "Amount"))   ' the uses paid with the card
        Else
            Assert.Equal({"500", "100", "-120"}, Rows(card, "Amount"))
        End If
        ' The only negative row is the use in bill 1.
        Dim use As DataRow = card.Select("Amount < 0")(0)
        Assert.Equal("Shop One", CStr(use("UseShop")))
        ' The use points back to receipt 1 of shop 1, with document header R.
        Assert.Equal("R", CStr(use("DocumentTypeHeader")))
        Assert.Equal(1, CInt(use("ReceiptID")))
    End Sub

    ' Card payments: bill 2 (shop 1, 1 March, 30, Master), bill 5 (shop 1, 2 March, 80, Visa),
    ' bill 6 (shop 2, 1 March, 50, Visa); bill 1 is cash.
    Private Function CardPayments() As MySqlConnection
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Bills 5 and 6 are added on top of the two-day shop data.
        Shop.Bill(5, 1, "2024-03-02", 2, 2, 40, 2)
        Shop.Bill(6, 2, "2024-03-01", 1, 1, 50, 2)
        Exec("INSERT INTO CreditCardType (CCTypeID, CreditCardType) VALUES (1,'Visa'),(2,'Master')",
             "INSERT INTO BankName (BankNameID, BankName) VALUES (1,'First Bank')",
             "UPDATE PayDetail SET CreditCardType=IF(TransactionID=2,2,1), BankName=1, CreditCardNo=CONCAT('4111-', TransactionID), CardHolderName=CONCAT('HOLDER ', TransactionID) WHERE PayTypeID=2")
        Return cnn
    End Function

    <Fact>
    Public Sub CreditCardReportListsOrGroupsTheCardPayments()
        Dim cnn = CardPayments()
        ' Property 1050 for key 1 is on.
        Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,1050,1,1)")
        ' The long overload, for shop "1": bills 2 and 5; bill 6 belongs to shop 2.
        Dim dt As DataTable = g.CreditCardReport(1, False, True, 0, 0, March, April, "1", "", 1, False, -99, 2, "", cnn)
        Assert.Equal({"30|HOLDER 2|Master", "80|HOLDER 5|Visa"}, Rows(dt, "totalAmount", "CardHolderName", "CreditCardType"))
        Assert.Equal("First Bank", CStr(dt.Rows(0)("BankName")))
        ' Option 2 groups by card type: Visa 80 comes before Master 30.
        dt = g.CreditCardReport(1, False, True, 0, 0, March, April, "1", 2, False, cnn)
        Assert.Equal({"80", "30"}, Rows(dt, "totalAmount"))   ' by card type, largest first
        ' Without the property row, the holder column is gone.
        Exec("DELETE FROM ProgramPropertyValue")
        dt = g.CreditCardReport(1, False, True, 0, 0, March, April, "1", 1, False, cnn)
        Assert.False(dt.Columns.Contains("CardHolderName"))
        ' Still one row per card bill of shop 1.
        Assert.Equal(2, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub CreditCardReportOfShopZeroTakesEveryShop()
        Dim cnn = CardPayments()
        ' Shop "0" also takes bill 6 of shop 2; the final True splits the rows by day.
        Dim dt As DataTable = g.CreditCardReport(1, False, True, 0, 0, March, April, "0", 2, True, cnn)
        Assert.Equal({"50", "30", "80"}, Rows(dt, "totalAmount"))   ' by day and card type: 1 March Visa (shop 2), Master, then 2 March Visa
    End Sub

    Private Function EdcPayments() As MySqlConnection
        Dim cnn = CardPayments()
        ' Terminal data for bill 2 is 30 with 0 redeemed. For bill 5 it is 70 of its 80 by card,
        ' with 10 redeemed.
        Exec("INSERT INTO EDC_PaymentInfo (TransactionID, ComputerID, PayDetailID, EDC_TerminalID, EDC_MerchantNo, EDC_PayCreditCardAmount, EDC_UseRedeemAmount) VALUES (2,1,1,'T1','M1',30,0),(5,1,1,'T1','M1',70,10)")
        Return cnn
    End Function

    <Fact>
    Public Sub CreditCardReportVelleVexAddsTheTerminalAmounts()
        Dim cnn = EdcPayments()
        Dim dt As DataTable = g.CreditCardReport_VelleVex(1, False, True, 0, 0, March, April, "1", 1, False, cnn)
        ' Amount is the bill's payment and PayCreditAmount the terminal's: 80 against 70 for bill
        ' 5.
        Assert.Equal({"30|30|T1", "80|70|T1"}, Rows(dt, "Amount", "PayCreditAmount", "EDC_TID"))
        dt = g.CreditCardReport_VelleVex(1, False, True, 0, 0, March, April, "1,2", 2, False, cnn)
        ' Option 2 with shops "1,2" gives one row per shop and card type.
        Assert.Equal({"Shop One|Visa|80", "Shop One|Master|30", "Shop Two|Visa|50"}, Rows(dt, "ShopName", "CreditCardType", "Amount"))
        ' Shop One's Visa row carries bill 5's 10 redeemed.
        Assert.Equal(10.0, CDbl(dt.Rows(0)("PayRedeemAmount")))
    End Sub

    <Fact>
    Public Sub CreditCardReportVelleVexWithoutPayDetailIDInTheTerminalData()
        Dim cnn = EdcPayments()
        ' Finally adds the column back, so the table keeps its shape for later tests even when the
        ' assertion fails.
        Exec("ALTER TABLE EDC_PaymentInfo DROP COLUMN PayDetailID")
        Try
            Dim dt As DataTable = g.CreditCardReport_VelleVex(1, False, True, 0, 0, March, April, "1", 1, False, cnn)
            ' The terminal amounts still come through without PayDetailID to match on.
            Assert.Equal({"30", "70"}, Rows(dt, "PayCreditAmount"))
        Finally
            Exec("ALTER TABLE EDC_PaymentInfo ADD COLUMN PayDetailID int DEFAULT 0 AFTER ComputerID")
        End Try
    End Sub

    ' Package 1 (John, Fried Rice, bought in bill 1 for 100): 4 uses of 25, one taken in bill 5
    ' on 1 March; package 2 (Mary, Green Tea, bill 2 for 30): 3 uses of 10, one taken in bill 6
    ' on 2 March. Changes: package 1 twice (one deletion), package 2 once.
    Private Function Packages() As MySqlConnection
        Dim cnn = Members()
        ' Bills 5 and 6 carry no amount; they only hold the package uses.
        Shop.Bill(5, 1, "2024-03-01", 1, 1, 0, 1)
        Shop.Bill(6, 1, "2024-03-02", 2, 1, 0, 1)
        ' Bill 5 goes to member 1 and bill 6 to member 2. The history rows with a bill and status
        ' 1 are the uses; the rest have status 0 and no bill. Record status -2 is the deletion.
        Exec("UPDATE OrderTransaction SET MemberDiscountID=TransactionID-4 WHERE TransactionID IN (5,6)",
             "UPDATE ProductGroup SET ProductLevelID=1",
             "INSERT INTO PackageDetail (PackageID, ProductLevelID, ProductCode, ExpireDate, TransactionID, ComputerID, OrderDetailID, MemberID, PackageFirstName, PackageLastName) VALUES (1,1,'P1','2024-12-31',1,1,1,1,'John','Smith'),(2,1,'P2','2024-12-31',2,1,1,2,'Mary','Jones')",
             "INSERT INTO PackageHistory (PackageHistoryID, PackageID, ProductLevelID, TransactionID, ComputerID, OrderDetailID, PackageStatus, CommissionPrice) VALUES " &
             "(1,1,1,5,1,1,1,25),(2,1,1,0,0,0,0,25),(3,1,1,0,0,0,0,25),(4,1,1,0,0,0,0,25),(5,2,1,6,1,1,1,10),(6,2,1,0,0,0,0,10),(7,2,1,0,0,0,0,10)",
             "INSERT INTO PackageHistoryRecord (PackageID, ProductLevelID, HistoryStatus) VALUES (1,1,0),(1,1,-2),(2,1,0)",
             "INSERT INTO OrderStaffDetail (OrderDetailID, TransactionID, ComputerID, StaffID) VALUES (1,5,1,1),(1,6,1,1)")
        Return cnn
    End Function

    <Fact>
    Public Sub GetPackageSummaryCountsUsesAndRemainingValue()
        Dim cnn = Packages()
        ' Shop list "1"; the other filters are empty or "-1".
        Dim dt As DataTable = g.GetPackageSummary("-1", "", "", "", "1", 0, cnn)
        ' used, uses, value left: 3 x 25 x 100/100 and 2 x 10 x 30/30
        Assert.Equal({"Fried Rice|John Smith|1|4|75|R", "Green Tea|Mary Jones|1|3|20|R"}, Rows(dt, "ProductName", "MemberFullName", "totalUsed", "totalNum", "RemainingPrice", "DocumentTypeHeader"))
        ' Member code M002 picks package 2 alone.
        Assert.Equal({"2"}, Rows(g.GetPackageSummary("", "M002", "", "", "1", 0, cnn), "PackageID"))
    End Sub

    <Fact>
    Public Sub GetPackageHistoryCountsChangesAndUses()
        Dim cnn = Packages()
        Dim dt As DataTable = g.GetPackageHistory("-1", "", "", "", "1", 0, cnn)
        ' Fried Rice: 2 records (one of them the -2 deletion), 4 uses with 1 taken, sold for 100.
        Assert.Equal({"Fried Rice|2|1|4|1|100", "Green Tea|1|0|3|1|30"}, Rows(dt, "ProductName", "TotalChangeRecord", "TotalDelRecord", "TotalNum", "TotalUsed", "SalePrice"))
        ' No shop list: every shop's packages, with package 3 of shop 2 (John, Green Tea, bill 4 for 120).
        Exec("INSERT INTO PackageDetail (PackageID, ProductLevelID, ProductCode, ExpireDate, TransactionID, ComputerID, OrderDetailID, MemberID, PackageFirstName, PackageLastName) VALUES (3,2,'P2','2024-12-31',4,1,1,1,'John','Smith')",
             "INSERT INTO PackageHistory (PackageHistoryID, PackageID, ProductLevelID, PackageStatus, CommissionPrice) VALUES (8,3,2,0,30)",
             "INSERT INTO PackageHistoryRecord (PackageID, ProductLevelID, HistoryStatus) VALUES (3,2,0)")
        ' An empty shop list takes every shop, bringing in package 3 of level 2.
        dt = g.GetPackageHistory("-1", "", "", "", "", 0, cnn)
        ' Package 3 has one change and one history row with no bill, so none are used; it sold in
        ' bill 4 for 120.
        Dim all As String() = {"Fried Rice|John Smith|2|1|4|1|100", "Green Tea|John Smith|1|0|1|0|120", "Green Tea|Mary Jones|1|0|3|1|30"}
        Assert.Equal(all, Rows(dt, "ProductName", "MemberFullName", "TotalChangeRecord", "TotalDelRecord", "TotalNum", "TotalUsed", "SalePrice"))
        ' With copy tables on, the bills of shops 1 and 2 are read from their copies (0001, 0002).
        Try
            For Each shopID In {1, 2}
                ' {shopID:0000} gives 0001 and 0002. Each copy holds that shop's bills and their
                ' discount rows.
                Exec($"CREATE TABLE IF NOT EXISTS OrderTransaction{shopID:0000} LIKE OrderTransaction", $"INSERT INTO OrderTransaction{shopID:0000} SELECT * FROM OrderTransaction WHERE ShopID={shopID}",
                     $"CREATE TABLE IF NOT EXISTS OrderDiscountDetail{shopID:0000} LIKE OrderDiscountDetail", $"INSERT INTO OrderDiscountDetail{shopID:0000} SELECT d.* FROM OrderDiscountDetail d JOIN OrderTransaction{shopID:0000} t USING (TransactionID, ComputerID)")
            Next
            ' The copy tables are switched on and the main tables emptied, so the same result can
            ' only come from the copies.
            Exec("UPDATE Property SET ImportDataToCopyTable=1", "DELETE FROM OrderTransaction", "DELETE FROM OrderDiscountDetail")
            Assert.Equal(all, Rows(g.GetPackageHistory("-1", "", "", "", "1,2", 0, cnn), "ProductName", "MemberFullName", "TotalChangeRecord", "TotalDelRecord", "TotalNum", "TotalUsed", "SalePrice"))
        Finally
            ' Finally drops the copies even when the assertion fails.
            Exec("DROP TABLE IF EXISTS OrderTransaction0001, OrderTransaction0002, OrderDiscountDetail0001, OrderDiscountDetail0002")
        End Try
    End Sub

    <Fact>
    Public Sub ServicePackageReportsListsTheUsesWithStaffAndCommission()
        Dim cnn = Packages()
        ' Staff come from OrderStaffDetail: staff 1 on bills 5 and 6.
        Dim dt As DataTable = g.ServicePackageReports("", "", False, True, False, False, 0, 0, March, April, "1", 1, cnn)
        ' CommissionPrice of each used history row: 25 and 10.
        Assert.Equal({"Fried Rice|John Smith|25|Ann", "Green Tea|Mary Jones|10|Ann"}, Rows(dt, "PackageName", "MemberFullName", "CommissionPrice", "StaffFirstName"))
        ' The first argument "Mary" keeps member 2's package use.
        Assert.Equal({"Green Tea"}, Rows(g.ServicePackageReports("Mary", "", False, True, False, False, 0, 0, March, April, "1", 1, cnn), "ProductName"))
    End Sub

    ' Bills 1 (shop 1, John) and 4 (shop 2) paid with vouchers 101 (type 1, "VA") and 102 (type 2, "VB");
    ' voucher type 3 ("CP") is a coupon.
    Private Function Vouchers() As MySqlConnection
        Dim cnn = Members()
        ' Bill 1 goes to member 1. Voucher types 1 and 2 are of TypeID 5 and type 3 of TypeID 4.
        ' Bill 4's voucher has no authorizing staff.
        Exec("UPDATE OrderTransaction SET MemberDiscountID=1 WHERE TransactionID=1",
             "INSERT INTO VoucherDetail (VoucherTypeID, TypeID, VoucherHeader) VALUES (1,5,'VA'),(2,5,'VB'),(3,4,'CP')",
             "INSERT INTO Vouchers (VoucherTypeID, VoucherID, ComputerID) VALUES (1,101,1),(2,102,1)",
             "INSERT INTO PayByVoucher (TransactionID, ComputerID, PriceGroupID, VoucherNo, TypeID, VoucherID, VoucherTypeID, AuthorizeStaffID, OriginalAmount, UsedAmount) VALUES (1,1,0,'VA101',5,101,1,1,100,100),(4,1,0,'VB102',5,102,2,0,120,120)")
        Return cnn
    End Function

    <Fact>
    Public Sub VoucherReportsListsTheVouchersUsed()
        Dim cnn = Vouchers()
        ' Shops "1,2", with no header or voucher filter.
        Dim dt As DataTable = g.VoucherReports(1, False, True, 0, 0, March, April, "1,2", "", "", cnn)
        Assert.Equal({"101|100", "102|120"}, Rows(dt, "VoucherID", "ReceiptPayPrice"))
        ' Staff 1 authorized voucher 101.
        Assert.Equal("Ann Lee", CStr(dt.Rows(0)("AuthorizeStaff")))
        ' Header "VB" keeps voucher 102.
        Assert.Equal({"102"}, Rows(g.VoucherReports(1, False, True, 0, 0, March, April, "1,2", "VB", "", cnn), "VoucherID"))
        ' March 2024 in month mode, shop 1 passed as a number, voucher id "101".
        Assert.Equal({"101"}, Rows(g.VoucherReports(1, True, False, 3, 2024, "", "", 1, "", "101", cnn), "VoucherID"))
        Assert.Equal({"101", "102"}, Rows(g.VoucherReports(1, True, False, 0, 2024, "", "", "1,2", "", "", cnn), "VoucherID"))   ' month 0: the whole year
    End Sub

    <Fact>
    Public Sub CouponRemarkReportListsTheVoucherBillsOfAShop()
        Dim cnn = Vouchers()
        Dim dt As DataTable = Nothing
        ' Shop 1 keeps bill 1's VA101.
        g.CouponRemarkReport(dt, March, April, 1, 1, cnn)
        Assert.Equal({"VA101"}, Rows(dt, "VoucherNo"))
        ' The member of bill 1.
        Assert.Equal("John Smith", CStr(dt.Rows(0)("MemberFullName")))
        Assert.Equal("Shop One", CStr(dt.Rows(0)("ShopName")))
        g.CouponRemarkReport(dt, "", "", 1, 1, cnn)
        Assert.Equal(0, dt.Rows.Count)   ' no dates, no rows
    End Sub

    <Fact>
    Public Sub CouponRemarkReportOfShopZeroTakesEveryShop()
        Dim cnn = Vouchers()
        Dim dt As DataTable = Nothing
        g.CouponRemarkReport(dt, March, April, 0, 1, cnn)
        ' The voucher bills of both shops, shop 1 first.
        Assert.Equal({"VA101", "VB102"}, Rows(dt, "VoucherNo"))
        Assert.Equal({"Shop One", "Shop Two"}, Rows(dt, "ShopName"))
    End Sub

    <Fact>
    Public Sub CouponVoucherListsCouponDiscountsAndVoucherPayments()
        Dim cnn = Vouchers()
        ' Bills 2 and 3 get coupon discounts of 2 × 5 = 10 and 3 × 5 = 15, with coupon ids 202 and
        ' 203 of voucher type 3.
        Exec("UPDATE OrderDiscountDetail SET CouponDiscount=TransactionID*5 WHERE TransactionID IN (2,3)",
             "UPDATE OrderTransaction SET CouponDiscountID=200+TransactionID, CouponDiscountTypeID=3 WHERE TransactionID IN (2,3)")
        ' 4 is CP's TypeID: the coupon discounts of shop 1.
        Dim dt As DataTable = g.CouponVoucher(1, 4, March, April, "1", cnn)
        Assert.Equal({"202|CP|10", "203|CP|15"}, Rows(dt, "VoucherID", "VoucherHeader", "CouponDiscount"))
        ' 5 is the TypeID of VA and VB, and only bill 1's voucher is of shop 1.
        dt = g.CouponVoucher(1, 5, March, April, "1", cnn)
        Assert.Equal({"101|VA|100"}, Rows(dt, "VoucherID", "VoucherHeader", "Amount"))
    End Sub

    <Fact>
    Public Sub PayTypeDetailListsThePaymentsOfOneType()
        Dim cnn = Members()
        ' Pay type 1 in shop 1: bill 1's 100 and bill 3's 150. Bill 2 was paid by card.
        Dim dt As DataTable = g.PayTypeDetail(1, 1, 0, March, April, 1, cnn)
        Assert.Equal({"100", "150"}, Rows(dt, "TotalPayment").OrderBy(Function(x) x))   ' no order asked
        Assert.Equal({"Cash", "Cash"}, Rows(dt, "PayType"))
        ' Shop 0 adds bill 4.
        Assert.Equal(3, g.PayTypeDetail(1, 1, 0, March, April, 0, cnn).Rows.Count)   ' every shop
        ' Empty dates give no rows.
        Assert.Equal(0, g.PayTypeDetail(1, 1, 0, "", "", 1, cnn).Rows.Count)
    End Sub

    ' John bought bills 1, 2 and 3 of shop 1, Mary bill 4 of shop 2.
    Private Function MemberBills() As MySqlConnection
        Dim cnn = Members()
        ' Bill 4 goes to member 2 and every other bill to member 1.
        Exec("UPDATE OrderTransaction SET MemberDiscountID=IF(TransactionID=4,2,1)")
        Return cnn
    End Function

    <Fact>
    Public Sub MemberPurchaseReportsGivesTheProductsAndTheBillsOfAMember()
        Dim cnn = MemberBills()
        Dim net As Double
        ' Option 0 sums member 1's products in shop 1; net gets 250 + 30 ByRef.
        Dim dt As DataTable = g.MemberPurchaseReports(0, March, April, "1", 1, 1, net, cnn)
        Assert.Equal({"Fried Rice|5|250", "Green Tea|1|30"}, Rows(dt, "ProductName", "Amount", "TotalSale"))
        Assert.Equal(280.0, net)
        dt = g.MemberPurchaseReports(1, March, April, "1,2", 1, 1, net, cnn)
        ' Option 1 lists member 1's bills 1, 2 and 3, each with header R; bill 4 is member 2's.
        Assert.Equal({"R|100", "R|30", "R|150"}, Rows(dt, "DocumentTypeHeader", "TotalSale"))
    End Sub

    <Fact>
    Public Sub CreditMoneyReportGivesRepaymentsAndCreditSales()
        ' Bills 2 (30) and 3 (150) on credit: bill 2 paid back 10 and 20 in March, bill 3 in April.
        Dim cnn = MemberBills()
        ' Bills 2 and 3 switch to credit pay type 5. The repayments carry document type 20, header
        ' CM.
        Exec("INSERT INTO PayType (TypeID, PayType, PayTypeCode) VALUES (5,'Credit','CR')",
             "UPDATE PayDetail SET PayTypeID=5, PaidByName='John' WHERE TransactionID IN (2,3)",
             "INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader) VALUES (20,0,1,1,'Credit Payment','CM')",
             "INSERT INTO PayByCreditMoney (TransactionID, ComputerID, ShopID, PayDate, PayTypeID, PayAmount, ReceiptID, ReceiptMonth, ReceiptYear, DocType, CMComputerID, PaidStaffID) VALUES " &
             "(2,1,1,'2024-03-05',1,10,1,3,2024,20,1,1),(2,1,1,'2024-03-09',1,20,2,3,2024,20,1,1),(3,1,1,'2024-04-02',1,150,3,4,2024,20,1,1)")
        ' Option 0 for shop 1 keeps the two March repayments of bill 2; the 2 April one is after 1
        ' April. TotalPay is bill 2's 30.
        Dim dt As DataTable = g.CreditMoneyReport(0, March, April, 1, -1, 1, "InsertDate", cnn)
        Assert.Equal({"CM|10|30", "CM|20|30"}, Rows(dt, "CMDocumentTypeHeader", "ThisPeriodPaid", "TotalPay"))
        ' Staff 1 took the repayments.
        Assert.Equal("Ann Lee", CStr(dt.Rows(0)("PaidStaffName")))
        ' Option 1 with pay type 5 lists bills 2 and 3 sold on credit.
        dt = g.CreditMoneyReport(1, March, April, 1, 5, 1, "", cnn)
        Assert.Equal({"John|30", "John|150"}, Rows(dt, "PaidByName", "ThisPeriodPaid"))
    End Sub

    <Fact>
    Public Sub MemberStatCountsBillsAndMembersByOptionAndMonth()
        Dim cnn = MemberBills()
        ' Bill 5 of shop 1, in April, goes to member 2 below.
        Shop.Bill(5, 1, "2024-04-03", 1, 1, 50, 1)
        ' Option 2 (Male) goes to member 1 and option 1 (Female) to member 2, both for define 1.
        Exec("UPDATE OrderTransaction SET MemberDiscountID=2 WHERE TransactionID=5",
             "INSERT INTO UserDefineOption (UDDID, OptionID, OptionName) VALUES (1,1,'Female'),(1,2,'Male')",
             "INSERT INTO UserDefineValue (UDDID, OptionID, MemberStaffID, MemberOrStaff) VALUES (1,2,1,1),(1,1,2,1)")
        Dim dt As DataTable = g.MemberStat(1, 1, "2024", False, cnn)
        Assert.Equal(24, dt.Rows.Count)   ' two options by twelve months
        Dim count = Function(t As DataTable, opt As String, m As Integer) CInt(t.Select($"OptionName='{opt}' AND Month={m}")(0)("TotalNum"))
        ' Member 1's three March bills in shop 1.
        Assert.Equal(3, count(dt, "Male", 3))
        ' Member 2's April bill 5.
        Assert.Equal(1, count(dt, "Female", 4))
        ' Member 2's March bill 4 is of shop 2 and is not counted.
        Assert.Equal(0, count(dt, "Female", 3))
        ' True counts members, not bills: member 1 once.
        Assert.Equal(1, count(g.MemberStat(1, 1, "2024", True, cnn), "Male", 3))   ' members, not bills
    End Sub

    ' Points: redeemed -100 (John) and -50 (Mary) in shop 1, earned 30 (John) in shop 2, all in March;
    ' -70 in shop 1 in April.
    Private Function Points() As MySqlConnection
        Dim cnn = Members()
        ' Point group 1 is Redeem and group 2 is Earn.
        Exec("INSERT INTO RewardPointGroup (PointTypeGroupID, PointTypeGroupName) VALUES (1,'Redeem'),(2,'Earn')",
             "INSERT INTO RewardPointType (PointTypeID, PointTypeGroup, PointTypeName) VALUES (1,1,'Gift'),(2,2,'Sale')",
             "INSERT INTO RewardPointHistory (ShopID, MemberID, StaffID, PointType, TotalPoint, PointDate, HistoryDateTime) VALUES " &
             "(1,1,1,1,-100,'2024-03-01','2024-03-01 10:00:00'),(1,2,1,1,-50,'2024-03-02','2024-03-02 10:00:00'),(2,1,1,2,30,'2024-03-01','2024-03-01 11:00:00'),(1,1,1,1,-70,'2024-04-01','2024-04-01 10:00:00')")
        Return cnn
    End Function

    <Fact>
    Public Sub RedeemRewardSummaryReportSumsThePointsByGroup()
        Dim cnn = Points()
        Dim shops As DataTable = Nothing
        ' Shop "1" in March: -100 + -50. April's -70 is out of range.
        Dim dt As DataTable = g.RedeemRewardSummaryReport(shops, "1", 1, March, April, cnn)
        Assert.Equal({"Redeem|-150"}, Rows(dt, "PointTypeGroupName", "TotalPoint"))
        ' shops comes back ByRef with the shops in the report.
        Assert.Equal({"Shop One"}, Rows(shops, "ProductLevelName"))
    End Sub

    <Fact>
    Public Sub RedeemRewardSummaryReportOfShopZeroTakesEveryShop()
        Dim cnn = Points()
        Dim shops As DataTable = Nothing
        Dim dt As DataTable = g.RedeemRewardSummaryReport(shops, "0", 1, March, April, cnn)
        ' Shop "0" adds shop 2's earned 30.
        Assert.Equal({"-150", "30"}, Rows(dt, "TotalPoint"))
        Assert.Equal({"Shop One", "Shop Two"}, Rows(shops, "ProductLevelName"))
    End Sub

    <Fact>
    Public Sub RedeemRewardDetailReportListsThePointsOfAGroup()
        Dim cnn = Points()
        ' Group 1 in shop "1": the two March redeems.
        Dim dt As DataTable = g.RedeemRewardDetailReport(1, "1", 1, March, April, cnn)
        Assert.Equal({"M001|Shop One|-100", "M002|Shop One|-50"}, Rows(dt, "MemberCode", "ShopName", "TotalPoint"))
        ' Staff 1 recorded the points.
        Assert.Equal("Ann", CStr(dt.Rows(0)("StaffFirstName")))
    End Sub

    <Fact>
    Public Sub RedeemRewardDetailReportOfShopZeroTakesEveryShop()
        Dim cnn = Points()
        Dim dt As DataTable = g.RedeemRewardDetailReport(0, "0", 1, March, April, cnn)
        ' Group 0 and shop "0" take all three March rows, in HistoryDateTime order.
        Assert.Equal({"-100", "30", "-50"}, Rows(dt, "TotalPoint"))
    End Sub

    ' Discounts of shop 1: bill 1 (2 Fried Rice, 100) member promotion 11 of 10; bill 2 (1 Green Tea,
    ' 30) price promotion 12 of 5; bill 3 (3 Fried Rice, 150, session 2) a manual 15. Shop 2: bill 4
    ' (4 Green Tea, 120) member promotion 11 of 20, and a coupon of promotion 11.
    Private Function Promotions() As MySqlConnection
        Dim cnn = Members()
        ' Prices come from RetailPrice and FoodID is copied from the product. Bills 1 and 4 get
        ' member group 11, and bill 3 gets session 2. The UPDATE assigns left to right, so
        ' SalePrice uses the new MemberDiscount: 100 − 10 = 90. Bill 3: 150 − 15 = 135.
        Exec("INSERT INTO PromotionPriceGroup (PriceGroupID, PromotionPriceName) VALUES (11,'Member 10%'),(12,'Happy Hour')",
             "INSERT INTO ComputerName (ComputerID, RegistrationNumber) VALUES (1,'REG-01')",
             "INSERT INTO Session (SessionID, ComputerID, OpenStaffID, CloseStaffID, OpenSessionDateTime, CloseSessionDateTime) VALUES (1,1,1,1,'2024-03-01 08:00:00','2024-03-01 22:00:00'),(2,1,1,1,'2024-03-02 08:00:00','2024-03-02 22:00:00')",
             "UPDATE OrderDiscountDetail d JOIN OrderDetail o USING (OrderDetailID, TransactionID, ComputerID) SET d.FoodID=o.ProductID",
             "UPDATE OrderDetail SET Price=RetailPrice, PromotionPriceID=IF(TransactionID=2,12,0)",
             "UPDATE OrderTransaction SET MemberPriceGroupID=IF(TransactionID IN (1,4),11,0), SessionID=IF(TransactionID=3,2,1)",
             "UPDATE OrderDiscountDetail SET MemberDiscount=IF(TransactionID=1,10,20), SalePrice=TotalPrice-MemberDiscount WHERE TransactionID IN (1,4)",
             "UPDATE OrderDiscountDetail SET TotalPrice=25, SalePrice=25 WHERE TransactionID=2",
             "UPDATE OrderDiscountDetail SET OtherPercentDiscount=15, SalePrice=135 WHERE TransactionID=3",
             "INSERT INTO OrderPromotionDiscountDetail (OrderDetailID, TransactionID, ComputerID, PriceGroupID, DiscountPrice) VALUES (1,1,1,11,10),(1,2,1,12,5),(1,4,1,11,20)",
             "INSERT INTO PayByVoucher (TransactionID, ComputerID, PriceGroupID, VoucherNo, TypeID) VALUES (4,1,11,'C1',4)")
        Return cnn
    End Function

    <Fact>
    Public Sub PromotionDiscountReportGivesEachPromotionByProductAndByGroup()
        Dim cnn = Promotions()
        Dim dt As DataTable = Nothing, data As DataTable = Nothing
        ' Type 1 (by product) for shop 1 returns "Success".
        Assert.Equal("Success", g.PromotionDiscountReport(1, dt, data, March, April, 1, 1, 0, cnn))
        ' dt has one row per discount kind: manual, Member 10% and Happy Hour.
        Assert.Equal(3, dt.Rows.Count)
        ' The manual 15 of bill 3 comes first, then 10 of 100 and 5 of 30.
        Assert.Equal({"Other Discount (Manual)|Fried Rice|3|150|15", "Member 10%|Fried Rice|2|100|10", "Happy Hour|Green Tea|1|30|5"}, Rows(data, "PromotionName", "ProductName", "Amount", "TotalPrice", "Discount"))
        g.PromotionDiscountReport(0, dt, data, March, April, 1, 1, 0, cnn)
        ' Type 0 gives the same discounts under each product group.
        Assert.Equal({"Food|Other Discount (Manual)|15", "Food|Member 10%|10", "Drink|Happy Hour|5"}, Rows(data, "ProductGroupName", "PromotionName", "Discount"))
        ' One promotion asked for: Happy Hour alone.
        g.PromotionDiscountReport(0, dt, data, March, April, 1, 1, 12, cnn)
        Assert.Equal({"Drink|Happy Hour|5"}, Rows(data, "ProductGroupName", "PromotionName", "Discount"))
        ' Type 99, every shop: the items given free, by shop. Bill 7 (shop 1) 1 Fried Rice and bill
        ' 8 (shop 2) 1 Green Tea, both free by promotion 12.
        Shop.Bill(7, 1, "2024-03-02", 1, 1, 50, 1)
        Shop.Bill(8, 2, "2024-03-02", 2, 1, 30, 1)
        ' Both items are under promotion 12 with a price of 0.
        Exec("UPDATE OrderDetail SET PromotionPriceID=12 WHERE TransactionID IN (7,8)",
             "UPDATE OrderDiscountDetail SET FoodID=IF(TransactionID=7,1,2), TotalPrice=0, SalePrice=0 WHERE TransactionID IN (7,8)")
        ' Type 99, shop 0.
        g.PromotionDiscountReport(99, dt, data, March, April, 0, 1, 0, cnn)
        ' Discount equals the full price, 50 and 30, as nothing was paid.
        Assert.Equal({"Shop One|Happy Hour|Fried Rice|1|50|50", "Shop Two|Happy Hour|Green Tea|1|30|30"}, Rows(data, "ShopName", "PromotionName", "ProductName", "Amount", "TotalPrice", "Discount"))
    End Sub

    <Fact>
    Public Sub PromotionDiscountReportFromPromotionDetailGivesShopsProductsAndCoupons()
        Dim cnn = Promotions()
        Dim summary As DataTable = Nothing, dt As DataTable = Nothing, data As DataTable = Nothing
        ' The overload with a summary table reads OrderPromotionDiscountDetail.
        Assert.Equal("Success", g.PromotionDiscountReport(summary, 1, dt, data, March, April, 0, 1, 0, cnn))
        ' Bill 3's manual 15 has no promotion row and is absent; shop 2's 20 joins.
        Assert.Equal({"Shop One|Member 10%|Fried Rice|100|10", "Shop One|Happy Hour|Green Tea|30|5", "Shop Two|Member 10%|Green Tea|120|20"}, Rows(data, "ShopName", "PromotionName", "ProductName", "TotalPrice", "Discount"))
        ' Summary by promotion and product: 11 covers Fried Rice 2 and Green Tea 4, and 12 covers
        ' Green Tea 1.
        Assert.Equal({"11|Fried Rice|2|10", "11|Green Tea|4|20", "12|Green Tea|1|5"}, Rows(summary, "PromotionID", "ProductName", "Amount", "Discount"))
        g.PromotionDiscountReport(summary, 0, dt, data, March, April, 0, 1, 0, cnn)
        ' Happy Hour has no TotalQty, shown as "" through Rows; the Member 10% rows have 1.
        Assert.Equal({"G1|Member 10%|10|1", "G2|Member 10%|20|1", "G2|Happy Hour|5|"}, Rows(data, "ProductGroupCode", "PromotionName", "Discount", "TotalQty"))
        ' One promotion asked for: Happy Hour alone.
        g.PromotionDiscountReport(summary, 0, dt, data, March, April, 0, 1, 12, cnn)
        Assert.Equal({"G2|Happy Hour|5|"}, Rows(data, "ProductGroupCode", "PromotionName", "Discount", "TotalQty"))
    End Sub

    ' The by-staff report and its old form give the same figures of each session.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PromotionDiscountByStaffReportGivesEachSessionsPromotions(ByVal Old As Boolean)
        Dim cnn = Promotions()
        Dim dt As DataTable = Nothing, data As DataTable = Nothing
        ' Both forms return "Success".
        Assert.Equal("Success", If(Old, g.PromotionDiscountByStaffReport_Old(0, dt, data, March, April, 1, 1, 0, cnn), g.PromotionDiscountByStaffReport(0, dt, data, March, April, 1, 1, 0, cnn)))
        ' Only the old form fills dt, with three rows.
        Assert.Equal(If(Old, 3, 0), dt.Rows.Count)
        ' Bills 1 and 2 fall in session 1 and bill 3 in session 2, all on computer 1.
        Assert.Equal({"1:1|Food|Member 10%|100|10", "1:1|Drink|Happy Hour|30|5", "2:1|Food|Other Discount (Manual)|150|15"}, Rows(data, "SessionKey", "ProductGroupName", "PromotionName", "TotalPrice", "Discount"))
        ' Distinct leaves a single open staff and register across every row.
        Assert.Equal({"Ann Lee|REG-01"}, Rows(data, "OpenStaffName", "RegistrationNumber").Distinct())
        ' One promotion asked for: Happy Hour alone.
        If Old Then g.PromotionDiscountByStaffReport_Old(0, dt, data, March, April, 1, 1, 12, cnn) Else g.PromotionDiscountByStaffReport(0, dt, data, March, April, 1, 1, 12, cnn)
        Assert.Equal({"1:1|Drink|Happy Hour|30|5"}, Rows(data, "SessionKey", "ProductGroupName", "PromotionName", "TotalPrice", "Discount"))
    End Sub
End Class
