Imports ReportModule

''' <summary>
''' Tests of PromiseReport. Most of them run SaleReports through Sale over the copy tables DummyTran
''' and DummyTranPayment, then read the formatted strings it puts in DataOutput.
''' </summary>
Public Class PromiseReportTests
    Private ReadOnly report As New PromiseReport

    ' The copy tables of the paid bills: shop 1 sells 2 Fried Rice (100, cash) and 1 Green Tea (30,
    ' card) on 2024-03-01 and 3 Fried Rice (150, cash) on 2024-03-02; shop 2 one Green Tea (30).
    Private Sub Copies()
        Shop.Seed()
        ' Each bill writes one copy line and one payment of its full price. OpenTime's hour is "1"
        ' followed by the id, so bill 2 opens at 12:00 and bills 1–4 open at 11 through 14
        ' o'clock.
        Dim bill = Sub(id As Integer, shopID As Integer, day As String, productID As Integer, qty As Integer, price As Integer, payTypeID As Integer, payName As String)
                       Exec($"INSERT INTO DummyTran (TransactionID, ComputerID, OrderDetailID, ShopID, SaleDate, OpenTime, DocType, ReceiptID, ReceiptMonth, ReceiptYear, TransactionVATable, ProductID, Amount, TotalPrice, TotalRetailPrice, SalePrice) VALUES ({id},1,1,{shopID},'{day}','{day} 1{id}:00:00',8,{id},3,2024,{price},{productID},{qty},{price},{price},{price})",
                            $"INSERT INTO DummyTranPayment (TransactionID, ComputerID, ShopID, SaleDate, OpenTime, ReceiptID, ReceiptMonth, ReceiptYear, PayTypeID, PayTypeName, PaidAmount) VALUES ({id},1,{shopID},'{day}','{day} 1{id}:00:00',{id},3,2024,{payTypeID},'{payName}',{price})")
                   End Sub
        bill(1, 1, "2024-03-01", 1, 2, 100, 1, "Cash")
        bill(2, 1, "2024-03-01", 2, 1, 30, 2, "Credit Card")
        bill(3, 1, "2024-03-02", 1, 3, 150, 1, "Cash")
        bill(4, 2, "2024-03-01", 2, 1, 30, 1, "Cash")
    End Sub

    ''' <summary>
    ''' Sale takes a new database, writes the copies, runs the optional extra setup, and calls
    ''' SaleReports with fixed remaining arguments. The graph set is discarded. summary is passed
    ''' ByRef so callers can read the summary tables. ViewOption 0 lists by bill, 1 by date and 4 by
    ''' month.
    ''' </summary>
    Private Function Sale(ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, Optional ByRef summary As DataSet = Nothing, Optional ByVal ShopID As Integer = 1, Optional ByVal StartDate As String = "'2024-03-01'", Optional ByVal EndDate As String = "'2024-03-03'", Optional ByVal more As Action = Nothing) As DataSet
        Dim cnn = Db.Fresh() : Copies()
        If more IsNot Nothing Then more()
        Dim result As New DataSet, graph As New DataSet
        report.SaleReports(result, summary, graph, 0, ViewOption, ReportByBill, ReportByProduct, ReportByTime, 0, False, ShopID, StartDate, EndDate, 2024, "", "", "", "", 0, 0, 1, cnn)
        Return result
    End Function

    ''' <summary>
    ''' Reads one DataOutput column as strings, in row order, summary rows included.
    ''' </summary>
    Private Shared Function Column(ByVal data As DataSet, ByVal name As String) As String()
        Return data.Tables("DataOutput").AsEnumerable().Select(Function(r) CStr(r(name))).ToArray()
    End Function

    <Fact>
    Public Sub SaleByDateHasADayRowEachWithPaymentsAndASummary()
        Dim summary As DataSet = Nothing
        Dim data As DataSet = Sale(1, True, False, False, summary)
        ' Days print as dd/MM/yyyy. Shop 2's bill is not in shop 1's view.
        Assert.Equal({"01/03/2024", "02/03/2024", "Summary"}, Column(data, "Header"))
        ' Day one is 100 + 30 = 130, day two 150, and the summary 280.
        Assert.Equal({"130.00", "150.00", "280.00"}, Column(data, "TotalSale"))
        ' PayType_1 is cash: 100 on day one and 150 on day two. The 30 card payment is excluded.
        Assert.Equal({"100.00", "150.00", "250.00"}, Column(data, "PayType_1"))
        Assert.Equal({"130.00", "150.00", "280.00"}, Column(Sale(1, True, False, False, Nothing, 1, "", ""), "TotalSale"))   ' no dates: every day
        Dim payments As DataTable = summary.Tables("PaymentSummary")
        ' Cash 100 + 150 comes first, the card's 30 in row 1, and the total 280 in row 2.
        Assert.Equal("Cash 250.00", CStr(payments.Rows(0)("Col1") & " " & payments.Rows(0)("Col2")))
        Assert.Equal("Total Payment 280.00", CStr(payments.Rows(2)("Col1") & " " & payments.Rows(2)("Col2")))
        ' Cash, the first pay type, is prepaid money, not a sale: the Prepaid column shows it.
        Dim prepaid = Sub() Exec("UPDATE Property SET SummaryPrepaidInSaleReport=1", "UPDATE PayType SET IsSale=0 WHERE TypeID=1", "UPDATE DummyTranPayment SET IsSale=0 WHERE PayTypeID=1")
        Assert.Equal({"100.00", "150.00", "250.00"}, Column(Sale(1, True, False, False, more:=prepaid), "Prepaid"))
    End Sub

    ' A shop that keeps sales out of revenue: bill 2 (30, 2024-03-01) sells a deposit, a type not
    ' in revenue, and bill 3 (2024-03-02) uses a service package worth 40, in the order tables
    ' the not-in-revenue work tables are made from.
    Private Shared Sub NotInRevenueSales()
        ' Setting NotInRevenue to 1 on product type 20 links it to the Deposit type, which is
        ' shown as column NotInRevenue_1.
        Exec("UPDATE Property SET EnableNotInRevenue=1", "INSERT INTO ProductNotInRevenueType VALUES (1,'Deposit')", "INSERT INTO ProductType (ProductTypeID, ProductTypeName, NotInRevenue) VALUES (20,'Deposit item',1)")
        ' Bills 2 and 3 are also written to the order tables, matching the copy bills of the same
        ' ids. Bill 2 becomes a deposit through ProductSetType 20, and bill 3 gets a package worth
        ' 40 through CommissionPrice.
        Shop.Bill(2, 1, "2024-03-01", 2, 1, 30, 2)
        Shop.Bill(3, 1, "2024-03-02", 1, 3, 50, 1)
        Exec("UPDATE OrderDetail SET ProductSetType=20 WHERE TransactionID=2",
             "INSERT INTO PackageHistory (TransactionID, ComputerID, OrderDetailID, CommissionPrice, PackageHistoryID, PackageID, ProductLevelID, PackageStatus) VALUES (3,1,1,40,1,1,1,1)")
    End Sub

    <Fact>
    Public Sub SaleByDateAndByBillShowTheSalesNotInRevenue()
        ' Revenue is payments less deposits plus used packages: 130 - 30 = 100 and 150 + 40 = 190.
        Dim byDate As DataSet = Sale(1, True, False, False, Nothing, 1, more:=AddressOf NotInRevenueSales)
        ' Take drops the summary row. A dash marks no amount and parentheses mark a deduction.
        Assert.Equal({"(30.00)", "-"}, Column(byDate, "NotInRevenue_1").Take(2))
        Assert.Equal({"-", "40.00"}, Column(byDate, "Package").Take(2))
        Assert.Equal({"100.00", "190.00", "290.00"}, Column(byDate, "TotalRevenue1"))
        ' By bill: bill 1 100, bill 2 30 - 30 = 0, bill 3 150 + 40 = 190.
        Dim byBill As DataSet = Sale(0, True, False, False, Nothing, 1, more:=AddressOf NotInRevenueSales)
        ' In the by-bill view, the deduction and the package sit on the rows of bills 2 and 3.
        Assert.Equal({"-", "(30.00)", "-"}, Column(byBill, "NotInRevenue_1").Take(3))
        Assert.Equal({"-", "-", "40.00"}, Column(byBill, "Package").Take(3))
        Assert.Equal({"100.00", "0.00", "190.00", "290.00"}, Column(byBill, "TotalRevenue1"))
    End Sub

    <Fact>
    Public Sub SaleByProductGroupsProductsWithTheirShare()
        Dim data As DataSet = Sale(0, False, True, False)
        Dim rows = data.Tables("DataOutput").AsEnumerable().Where(Function(r) CStr(r("Property")) = "Detail").ToArray()
        ' Fried Rice 2 + 3 = 5 pieces for 250. Green Tea has 1 piece for 30. Shop 2's cup is left
        ' out.
        Assert.Equal({"Fried Rice:5:250.00", "Green Tea:1:30.00"}, rows.Select(Function(r) r("ProductName") & ":" & r("Qty") & ":" & r("Total")).ToArray())
        Assert.Equal("280.00", data.Tables("DataOutput").Select("Property='Summary3'")(0)("Total").ToString())
        Assert.Equal("280.00", Sale(0, False, True, False, Nothing, 1, "", "").Tables("DataOutput").Select("Property='Summary3'")(0)("Total").ToString())   ' no dates: every day
        ' Half a cup of tea: 5 of the 5.5 items are Fried Rice.
        Dim half As DataSet = Sale(0, False, True, False, more:=Sub() Exec("UPDATE DummyTran SET Amount=0.5 WHERE TransactionID=2"))
        ' 5 / 5.5 = 90.91% and 0.5 / 5.5 = 9.09%.
        Assert.Equal({"90.91%", "9.09%"}, half.Tables("DataOutput").Select("Property='Detail'").Select(Function(r) CStr(r("QtyPercent"))).ToArray())
    End Sub

    <Fact>
    Public Sub SaleByBillListsTheBillsOfTheShop()
        Dim data As DataSet = Sale(0, True, False, False)
        ' Bills in receipt order: 100, 30, 150, then the total.
        Assert.Equal({"100.00", "30.00", "150.00", "280.00"}, Column(data, "TotalSale"))
        Dim noVoidHeader = Sub() Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        ' Without a header for document type 35, the same bill rows and total come back.
        Assert.Equal({"100.00", "30.00", "150.00", "280.00"}, Column(Sale(0, True, False, False, more:=noVoidHeader), "TotalSale"))
    End Sub

    <Fact>
    Public Sub SaleByTimeGroupsTheHoursBillsWereOpened()
        Dim data As DataSet = Sale(0, False, False, True)
        ' Shop 1's bills open at 11, 12 and 13. Shop 2's bill at 14 is not in this view.
        Assert.Equal({"11 - 12", "12 - 13", "13 - 14", "Summary"}, Column(data, "Header"))
    End Sub

    <Fact>
    Public Sub SaleByMonthAddsTheDaysOfTheMonth()
        Dim data As DataSet = Sale(4, True, False, False)
        ' All of shop 1's March days fold into one month row.
        Assert.Equal({"March", "Summary"}, Column(data, "Header"))
        Assert.Equal({"280.00", "280.00"}, Column(data, "TotalSale"))
    End Sub

    <Fact>
    Public Sub SaleOfAllShopsAddsEveryShop()
        Dim data As DataSet = Sale(0, False, True, False, Nothing, 0)
        ' Shop 0 takes every shop: 280 + shop 2's 30.
        Assert.Equal("310.00", data.Tables("DataOutput").Select("Property='Summary3'")(0)("Total").ToString())
        ' Shop 1, the first shop, shows VAT-included receipts: its own view has those columns, the
        ' every-shop views keep their layout.
        Dim vatIncluded = Sub() Exec("UPDATE ProductLevel SET DisplayReceiptVATableType=2 WHERE ProductLevelID=1")
        Assert.True(Sale(1, True, False, False, Nothing, 1, more:=vatIncluded).Tables("DataOutput").Columns.Contains("ProductVAT"))
        ' The every-shop by-date view keeps its columns, and day one gets 130 + 30 = 160.
        Assert.Equal({"160.00", "150.00", "310.00"}, Column(Sale(1, True, False, False, Nothing, 0, more:=vatIncluded), "TotalSale"))
        ' Receipts of every shop, the first a restaurant; the summary counts the order rows of both
        ' shops: bills 1 to 3 of shop 1 and 4 of shop 2 used (one customer each), bill 5 voided.
        Dim summary As DataSet = Nothing
        Dim restaurant = Sub()
                             Exec("UPDATE ProductLevel SET ShopType=1") : vatIncluded()
                             ' Bills 1–3 go to shop 1 and bills 4–5 to shop 2. All are priced 10
                             ' in the order tables, which the bill counts read.
                             For id = 1 To 5 : Shop.Bill(id, If(id < 4, 1, 2), "2024-03-01", 1, 1, 10, 1) : Next
                             Exec("UPDATE OrderTransaction SET TransactionStatusID=4 WHERE TransactionID=5")
                         End Sub
        Dim receipts As DataSet = Sale(0, True, False, False, summary, 0, more:=restaurant)
        ' Receipt amounts still come from the copy tables, so shop 2's 30 shows as its own row.
        Assert.Equal({"100.00", "30.00", "150.00", "30.00", "310.00"}, Column(receipts, "TotalSale"))
        Assert.Equal({"Used Bills:4", "Voided Bills:1"}, summary.Tables("BillSummary").AsEnumerable().Take(2).Select(Function(r) r("Col1") & ":" & r("Col2")).ToArray())
        Assert.Equal("4", CStr(summary.Tables("StatSummary").Rows(0)("Col2")))   ' customers
        ' Only a voided bill in the order tables: no bill used.
        Sale(0, True, False, False, summary, more:=Sub() Exec("INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, ReceiptID, TransactionStatusID) VALUES (5,1,1,'2024-03-01',5,4)"))
        ' The only order row is voided, so no bill is used and the total is 0 + 1.
        Assert.Equal({"Used Bills:0", "Voided Bills:1", "Total Bills:1"}, summary.Tables("BillSummary").AsEnumerable().Take(3).Select(Function(r) r("Col1") & ":" & r("Col2")).ToArray())
        ' Across every shop, bill 4's hour 14 adds the "14 - 15" group.
        Assert.Equal({"11 - 12", "12 - 13", "13 - 14", "14 - 15", "Summary"}, Column(Sale(0, False, False, True, Nothing, 0), "Header"))
        Assert.Equal({"310.00", "310.00"}, Column(Sale(4, True, False, False, Nothing, 0), "TotalSale"))
    End Sub

    <Fact>
    Public Sub ProductNameFollowsTheSetting()
        Dim cnn = Db.Fresh()
        ' With no property row the report uses ProductName. The inserted row with value 2 switches
        ' it to ProductDesp.
        Assert.Equal("ProductName", report.ProductNameForReport(cnn))
        Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,8,1,2)")
        Assert.Equal("ProductDesp", report.ProductNameForReport(cnn))
    End Sub

    <Fact>
    Public Sub CreditMoneyListsCreditBillsAndTheirPayments()
        Dim cnn = Db.Fresh() : Shop.Seed()
        Exec("INSERT INTO PayType (TypeID, PayType) VALUES (5,'Credit')")
        Shop.Bill(1, 1, "2024-03-01", 1, 2, 50, 5)
        Shop.Bill(2, 1, "2024-03-02", 2, 1, 30, 5)
        Exec("UPDATE PayDetail SET PaidByName='Bob' WHERE TransactionID=2", "UPDATE PayDetail SET PaidByName='Amy' WHERE TransactionID=1",
             "INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) VALUES (20,0,1,1,'CM')",
             "INSERT INTO PayByCreditMoney (TransactionID, ComputerID, ShopID, PayDate, PayTypeID, PayAmount, DocType, ReceiptID) VALUES (1,1,1,'2024-03-05',1,60,20,1),(1,1,1,'2024-03-06',1,40,20,2),(2,1,1,'2024-03-06',1,30,20,3)")
        ' Mode 0 lists the payments dated in the period, sorted by the given columns. Bill 1 is
        ' paid 60 + 40 of its 100 and bill 2 pays 30 of 30, with amounts at four decimals.
        Dim payments As DataTable = report.CreditMoneyReport(0, "'2024-03-05'", "'2024-03-07'", 1, 1, 1, "c.PayDate, a.TransactionID", "", cnn)
        Assert.Equal({"60.0000/100.0000", "40.0000/100.0000", "30.0000/30.0000"}, payments.AsEnumerable().Select(Function(r) r("ThisPeriodPaid") & "/" & r("TotalPay")).ToArray())
        ' Mode 1 lists the credit bills sold in the period, with payer and amount.
        Dim bills As DataTable = report.CreditMoneyReport(1, "'2024-03-01'", "'2024-03-03'", 1, 5, 1, "", "", cnn)
        Assert.Equal({"Amy:100.0000", "Bob:30.0000"}, bills.AsEnumerable().Select(Function(r) r("PaidByName") & ":" & r("ThisPeriodPaid")).ToArray())
        ' A zone filter keeps the payments of bills at tables of that zone.
        Exec("INSERT INTO TableNo (TableID, ZoneID) VALUES (1,7),(2,8)", "UPDATE OrderTransaction SET TableID=TransactionID")
        payments = report.CreditMoneyReport(0, "'2024-03-05'", "'2024-03-07'", 1, 1, 1, "c.PayDate, a.TransactionID", "7", cnn)
        Assert.Equal({"60.0000/100.0000", "40.0000/100.0000"}, payments.AsEnumerable().Select(Function(r) r("ThisPeriodPaid") & "/" & r("TotalPay")).ToArray())
    End Sub

    <Fact>
    Public Sub NotInRevenueTypesAreThoseProductTypesUseOrNoneWithoutTheTable()
        Dim cnn = Db.Fresh()
        ' Unused has no product type, so it is missing. Gift appears once although two product
        ' types use it.
        Exec("INSERT INTO ProductNotInRevenueType VALUES (1,'Deposit'),(2,'Gift'),(3,'Unused')", "INSERT INTO ProductType (ProductTypeID, ProductTypeName, NotInRevenue) VALUES (20,'Deposit item',1),(21,'Gift item',2),(22,'Gift box',2)")
        Assert.Equal({"Deposit", "Gift"}, report.NotInRevenueType(cnn).AsEnumerable().Select(Function(r) CStr(r("NotInRevenueName"))).ToArray())
        ' Renaming ProductType away makes the call return an empty table instead of failing.
        ' Finally restores the name whatever the assertion does.
        Exec("RENAME TABLE ProductType TO ProductTypeAway")
        Try
            Assert.Equal(0, report.NotInRevenueType(cnn).Rows.Count)
        Finally
            Exec("RENAME TABLE ProductTypeAway TO ProductType")
        End Try
    End Sub

    <Fact>
    Public Sub ReportLogIsNewestFirst()
        Dim cnn = Db.Fresh()
        Exec("INSERT INTO ReportLog (LogDateTime, LogDetail) VALUES ('2024-03-01 10:00:00','first'),('2024-03-02 10:00:00','second')")
        ' Rows come back by LogDateTime, newest first.
        Assert.Equal({"second", "first"}, report.ReportLog(cnn).AsEnumerable().Select(Function(r) CStr(r("LogDetail"))).ToArray())
    End Sub
End Class
