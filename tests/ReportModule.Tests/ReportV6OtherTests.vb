Imports ReportModule

' ReportV6: promotions, the shop list, sale by group and zone, flexible products and the
' look-ups the bill reports show.
Public Class ReportV6OtherTests
    Private Shared Function Rows(ByVal dt As DataTable, ByVal filter As String) As Integer
        Return dt.Select(filter).Length
    End Function

    ' Shop.TwoDaysTwoShops with promotion discounts: bill 1 (shop 1, Fried Rice) 10 off by
    ' promotion 1, bill 2 (shop 1, Green Tea) 5 off by promotion 3, a sub-promotion of 1, bill 3
    ' (shop 1, next day, Fried Rice) 15 off by promotion 2, bill 4 (shop 2, Green Tea) 8 off by
    ' promotion 1; bill 1 was paid with two vouchers of promotion 1.
    Private Shared Function Promotions() As MySql.Data.MySqlClient.MySqlConnection
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        Db.Exec("INSERT INTO PromotionPriceGroup (PriceGroupID, PromotionPriceName) VALUES (1,'Happy Hour'),(2,'Member Day'),(3,'Happy Drink')",
                "INSERT INTO PromotionLevels (PriceGroupID, SubPriceGroupID) VALUES (1,3)",
                "INSERT INTO OrderPromotionDiscountDetail (OrderDetailID, TransactionID, ComputerID, PriceGroupID, DiscountPrice, PriceAfterDiscount) VALUES (1,1,1,1,10,90),(1,2,1,3,5,25),(1,3,1,2,15,135),(1,4,1,1,8,112)",
                "INSERT INTO PayByVoucher (TransactionID, ComputerID, PriceGroupID, VoucherNo) VALUES (1,1,1,'V1'),(1,1,1,'V2')")
        Return cnn
    End Function

    <Fact>
    Public Sub PromotionDiscountOfOnePromotionTakesItsSubPromotions()
        Dim cnn = Promotions()
        Dim summary As DataTable = Nothing, levels As DataTable = Nothing, data As DataTable = Nothing
        Assert.Equal("Success", New ReportV6().PromotionDiscountReport(summary, 1, levels, data, "'2024-03-01'", "'2024-03-03'", "1", 1, 1, cnn))
        Assert.Equal(2, data.Rows.Count)
        Assert.Equal(1, Rows(data, "PromotionName='Happy Hour' AND ProductName='Fried Rice' AND Amount=2 AND TotalPrice=100 AND Discount=10 AND ShopName='Shop One'"))
        Assert.Equal(1, Rows(data, "PromotionName='Happy Drink' AND ProductName='Green Tea' AND Amount=1 AND TotalPrice=30 AND Discount=5"))
        Assert.Equal(2, summary.Rows.Count)
        Assert.Equal(15.0, CDbl(summary.Compute("SUM(Discount)", "")))
    End Sub

    <Fact>
    Public Sub PromotionDiscountOfShopZeroAndNoPromotionTakesAll()
        Dim cnn = Promotions()
        Dim summary As DataTable = Nothing, levels As DataTable = Nothing, data As DataTable = Nothing
        Assert.Equal("Success", New ReportV6().PromotionDiscountReport_SelectGroupOfPromoID(summary, 0, levels, data, "'2024-03-01'", "'2024-03-03'", "0", 1, "", cnn))
        Assert.Equal(4, data.Rows.Count)
        Assert.Equal(1, Rows(data, "PromotionName='Happy Hour' AND ProductGroupName='Food' AND Amount=2 AND Discount=10 AND TotalQty=2"))
        Assert.Equal(1, Rows(data, "PromotionName='Happy Drink' AND ProductGroupName='Drink' AND Amount=1 AND Discount=5"))
        Assert.Equal(1, Rows(data, "PromotionName='Member Day' AND ProductGroupName='Food' AND Amount=3 AND Discount=15"))
        Assert.Equal(1, Rows(data, "PromotionName='Happy Hour' AND ProductGroupName='Drink' AND Amount=4 AND Discount=8"))
    End Sub

    <Fact>
    Public Sub ShopListChecksTheChosenShops()
        Dim cnn = Db.Fresh()
        Shop.Seed()
        Dim shops As DataTable = Nothing, ids As String = ""
        Dim html As String = New ReportV6().ShopListReport(shops, ids, "2", 1, 1, 1, cnn)
        Assert.Equal("1,2", ids)
        Assert.Contains(">All Shops</label>", html)
        Assert.Contains("value=""1"" name=""ShopID""/><label for=""chkListGroup_1"">Shop One</label>", html)
        Assert.Contains("value=""2"" name=""ShopID"" checked/><label for=""chkListGroup_2"">Shop Two</label>", html)
    End Sub

    <Fact>
    Public Sub BillLookUpsReadTheirRowsOfTheShopAndDays()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        Db.Exec("INSERT INTO Staffs (StaffID, StaffCode, StaffFirstName, StaffLastName) VALUES (2,'ST2','Bob','Kim')",
                "INSERT INTO TELRETRO_PaymentInfo (TransactionID, ComputerID) VALUES (3,1),(1,1),(4,1)",
                "INSERT INTO HistoryOfPrintBillDetail (TransactionID, ComputerID, FrontFunctionID, RequestPrintBillStaffID, PrintDateTime) VALUES (1,1,3,2,'2024-03-01 10:20:00'),(3,1,3,1,'2024-03-02 10:20:00'),(2,1,5,1,'2024-03-01 10:20:00'),(4,1,3,1,'2024-03-01 10:20:00')",
                "INSERT INTO CashOutOrderTransaction (TransactionID, ComputerID, ShopID, CashOutDate, CashMovement, ReferenceTransactionID, ReferenceComputerID) VALUES (1,1,1,'2024-03-01',-1,1,1),(2,1,1,'2024-03-01',-1,2,1),(3,1,1,'2024-03-02',-1,3,1),(4,1,2,'2024-03-01',-1,4,1)",
                "INSERT INTO CashOutOrderDetail (TransactionID, ComputerID, CashOutType, CashOutPrice) VALUES (1,1,6,20),(2,1,6,5),(3,1,6,7),(4,1,6,9),(3,1,1,100)")
        Dim report As New ReportV6
        Dim coca As DataTable = report.GetTELRETRO_CocaPaymentInfo("'2024-03-01'", "'2024-03-02'", "1", cnn)
        Assert.Equal({1, 3}, coca.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TransactionID"))))

        Dim staff As DataTable = report.GetRequestBillStaffInfo("'2024-03-01'", "'2024-03-02'", "1", cnn)
        Assert.Equal({"Bob", "Ann"}, staff.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("RequestStaffFirstName"))))

        Dim byDay As DataTable = report.GetRefundCashFromVoidQRPayment("'2024-03-01'", "'2024-03-02'", "1", 2, cnn)
        Assert.Equal({-25.0, -7.0}, byDay.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("RefundCash"))))
        Dim byBill As DataTable = report.GetRefundCashFromVoidQRPayment("'2024-03-01'", "'2024-03-02'", "1", 1, cnn)
        Assert.Equal({"T=1:C=1", "T=2:C=1", "T=3:C=1"}, byBill.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TransactionKey"))))
        Assert.Equal(-20.0, CDbl(byBill.Rows(0)("RefundCash")))
    End Sub
End Class
