Imports System.Text.RegularExpressions
Imports ReportModule

' GenReports sale reports, called as the back-office sale report pages call them, on the bills of
' Shop.TwoDaysTwoShops: shop 1 sells 2 x 50 cash and 1 x 30 card on 2024-03-01 and 3 x 50 cash on
' 2024-03-02; shop 2 sells 4 x 30 cash on 2024-03-01.
Public Class GenReportsSaleTests
    ''' <summary>
    ''' The dates carry their own single quotes, in the form the report methods take them, and span
    ''' both sale days of the fixture, 2024-03-01 and 2024-03-02.
    ''' </summary>
    Private Const StartDate As String = "'2024-03-01'", EndDate As String = "'2024-03-03'"

    ' The HTML as one line a table row, each cell's text between bars: "|Cash|250.00|".
    Private Shared Function Cells(ByVal html As String) As String
        ' A newline goes before each "<tr" so every table row starts its own line. Then every tag
        ' becomes one bar, so "<tr><td>Cash</td><td>250.00</td></tr>" turns into a new line
        ' holding "||Cash||250.00||".
        Dim text As String = Regex.Replace(Regex.Replace(html, "<tr", vbLf & "<tr"), "<[^>]*>", "|")
        ' A bar followed only by spaces or tabs and then another bar is dropped, which folds
        ' "||Cash||250.00||" into "|Cash|250.00|". Empty cells vanish entirely, so an expected row
        ' cannot tell an empty cell from no cell. Trailing spaces before a bar are also stripped.
        ' Newlines are not matched, so bars never merge across rows.
        Return Regex.Replace(Regex.Replace(text, "\|[ \t]*(?=\|)", ""), " +\|", "|")
    End Function

    ''' <summary>
    ''' Each expected row only has to occur somewhere in the flattened HTML as a substring. Order is
    ''' not checked, and a short row such as "|Total|3|280.00|" also matches the start of a longer
    ''' row.
    ''' </summary>
    Private Shared Sub HasRows(ByVal html As String, ByVal ParamArray rows() As String)
        For Each row As String In rows
            ' Assert.Contains on two strings does a substring search.
            Assert.Contains(row, html)
        Next
    End Sub

    ''' <summary>
    ''' The shared connection is replaced by Db.Fresh at the start of every test. Query, SaleReport
    ''' and the direct GenReports calls all use it, so they only work after TwoDaysTwoShops has run.
    ''' </summary>
    Private Shared cnn As MySql.Data.MySqlClient.MySqlConnection
    ' The DummySaleReport work tables that SaleReports leaves in the database.
    Private Const SaleReportTables As String = "select TABLE_NAME from information_schema.TABLES where TABLE_SCHEMA=DATABASE() AND TABLE_NAME LIKE 'DummySaleReport%'"

    Private Shared Function Query(ByVal sql As String) As DataTable
        ' CDBUtil.List runs the SQL on the shared connection and returns the rows as a DataTable.
        Return New POSMySQL.POSControl.CDBUtil().List(sql, cnn)
    End Function

    ''' <summary>
    ''' Calls SaleReports for one shop with fixed colours and switches, and returns the flattened
    ''' cells. ShopID 0 asks for every shop, as the shop-zero test shows. FromDate and ToDate
    ''' default to the fixture's range.
    ''' </summary>
    Private Shared Function SaleReport(ByVal ShopID As Integer, Optional ByVal ViewOption As Integer = 1, Optional ByVal ReportByBill As Boolean = False, Optional ByVal ReportByProduct As Boolean = False, Optional ByVal ExpandReceipt As Boolean = False, Optional ByVal ReportByTime As Boolean = False, Optional ByVal GroupByParam As Integer = 0, Optional ByVal FromDate As String = StartDate, Optional ByVal ToDate As String = EndDate) As String
        Dim payTypes As DataTable = Nothing, graph As New DataSet
        Dim output As String = "", grandTotal As Double, vat As Double
        ' The options are passed in the positional order SaleReports takes them; the named ones
        ' here pick the view (by date, by receipt, by product, by hour or weekday).
        Dim html As String = New GenReports().SaleReports(payTypes, output, grandTotal, vat, graph, True, "#eee", "#ccc", 1, ViewOption, ReportByBill, ReportByProduct, ReportByTime, GroupByParam,
                                                          FromDate, ToDate, "", "", "", "", ShopID, 0, 0, True, ExpandReceipt, False, Db.LangPath, cnn)
        ' Returns only the flattened cell text; the payment-type table, output string, totals and
        ' graph data set are not used by callers.
        Return Cells(html)
    End Function

    Private Shared Sub TwoDaysTwoShops()
        ' A fresh database per test keeps one test's inserts and updates from leaking into the
        ' next.
        cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Setting every line's Price to its RetailPrice makes the two agree before any test
        ' changes one of them.
        Db.Exec("UPDATE OrderDetail SET Price=RetailPrice")
    End Sub

    <Fact>
    Public Sub SaleReportsByDateHasTheDaysPaymentsAndSummary()
        TwoDaysTwoShops()
        ' Shop 1 alone: on 2024-03-01 it has two bills, 100 cash and 30 card, making 130; on
        ' 2024-03-02 it has one bill of 150; in all, 3 bills and 280.
        Dim html As String = SaleReport(1)
        HasRows(html, "|01/03/2024|2|130.00|0.00|130.00|",
                "|02/03/2024|1|150.00|0.00|150.00|",
                "|Total|3|280.00|0.00|280.00|")
        ' 120.00 is shop 2's only sale, so its absence shows the other shop is filtered out.
        Assert.DoesNotContain("120.00", html)
        ' SaleReportSummaryNew: payments and statistics.
        HasRows(html, "|Cash|250.00|89.29%|",
                "|Credit Card|30.00|10.71%|",
                "|Total Payment|280.00|100.00%|",
                "|Avg Per Bill|3|280.00|93.33|",
                "|Used Bills|3|280.00|")
    End Sub

    <Fact>
    Public Sub SaleReportsListsTheReceiptsOfOneShop()
        TwoDaysTwoShops()
        ' ViewOption 0 lists one row per receipt. Cash and card each have their own column, and a
        ' "-" stands where a bill paid nothing of that type. The Total row ends with the average
        ' of 93.33 per bill.
        Dim html As String = SaleReport(1, ViewOption:=0)
        HasRows(html, "|R2403/000001|100.00|0.00|100.00|0.00|100.00|100.00|0.00|100.00|-|100.00|-|100.00|",
                "|R2403/000002|30.00|0.00|30.00|0.00|30.00|30.00|0.00|-|30.00|30.00|-|30.00|",
                "|R2403/000003|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|-|150.00|-|150.00|",
                "|Total|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|")
        ' A void document type stored without a header still lists the receipts.
        Db.Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        ' Document type 35 is set up just above with a NULL header; receipt 1 must still appear.
        HasRows(SaleReport(1, ViewOption:=0), "|R2403/000001|100.00|0.00|100.00|")
    End Sub

    <Fact>
    Public Sub SaleReportsByHourWithinTheShopHours()
        TwoDaysTwoShops()
        ' Only the hour of OpenHour and CloseHour decides the hour rows: their date, 2024-01-01,
        ' lies outside the sale days, yet the bills still land in the rows.
        Db.Exec("UPDATE ProductLevel SET OpenHour='2024-01-01 09:00:00', CloseHour='2024-01-01 11:00:00' WHERE ProductLevelID=1")
        Dim html As String = SaleReport(1, ReportByTime:=True)
        ' With hours 9:00 to 11:00 the rows run from 9:00-10:00 to 11:00-12:00, so the hour
        ' starting at closing time is included. All three bills are opened between 10:00 and
        ' 11:00, as their receipt times of 10:45 also show.
        HasRows(html, "|9:00 - 10:00|0|0.00|",
                "|10:00 - 11:00|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|",
                "|11:00 - 12:00|0|0.00|",
                "|Total|3|280.00|")
        ' No row is made outside the opening and closing hours, neither before nor after.
        Assert.DoesNotContain("|12:00 - 13:00|", html)
        Assert.DoesNotContain("|8:00 - 9:00|", html)
    End Sub

    <Fact>
    Public Sub SaleReportsByWeekdayCountsThePaymentsOfPaidBillsOnly()
        TwoDaysTwoShops()
        ' A voided bill of shop 1 on Friday 2024-03-01.
        Shop.Bill(6, 1, "2024-03-01", 2, 1, 30, 1)
        ' Status 4 is what turns bill 6 into the voided bill the row below counts.
        Db.Exec("UPDATE OrderTransaction SET TransactionStatusID=4 WHERE TransactionID=6")
        ' ReportByTime with GroupByParam 1 groups by weekday: 2024-03-01 is a Friday and
        ' 2024-03-02 a Saturday.
        Dim html As String = SaleReport(1, ReportByTime:=True, GroupByParam:=1)
        ' Friday keeps 2 bills and 130 (average 65), exactly as without bill 6, so the voided 30
        ' adds neither a bill nor a payment there. It shows up only in the Voided Bills row.
        HasRows(html, "|Friday|2|130.00|0.00|130.00|0.00|130.00|130.00|0.00|100.00|30.00|130.00|-|65.00|",
                "|Saturday|1|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|-|150.00|-|150.00|",
                "|Total|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|",
                "|Voided Bills|1|30.00|")
    End Sub

    <Fact>
    Public Sub SaleReportsOfShopZeroHasEveryShopAndItsPayments()
        TwoDaysTwoShops()
        ' A voided bill of shop 2.
        Shop.Bill(6, 2, "2024-03-01", 2, 1, 30, 1)
        ' Status 4 voids bill 6 of shop 2, so it should stay out of Shop Two's totals.
        Db.Exec("UPDATE OrderTransaction SET TransactionStatusID=4 WHERE TransactionID=6")
        ' Shop 0 with ReportByBill gives one row per shop.
        Dim html As String = SaleReport(0, ReportByBill:=True)
        ' Shop One has 3 bills and 280, and Shop Two 1 bill and 120; the voided 30 is not in Shop
        ' Two's row. Cash is 250 + 120 = 370 and the average is 400 / 4 = 100. Items are 2 + 1 + 3
        ' + 4 = 10, giving 10 / 4 = 2.50 items per bill.
        HasRows(html, "|S1:Shop One|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|",
                "|S2:Shop Two|1|120.00|0.00|120.00|0.00|120.00|120.00|0.00|120.00|-|120.00|-|",
                "|Total|4|400.00|0.00|400.00|0.00|400.00|400.00|0.00|370.00|30.00|400.00|-|",
                "|Avg Per Bill|4|400.00|100.00|",
                "|Avg Items Per Bill|4|10|2.50|",
                "|Used Bills|4|400.00|",
                "|Voided Bills|1|30.00|")
        ' By product: the statistics of both shops too, not shop 1's.
        HasRows(SaleReport(0, ReportByProduct:=True), "|Total|10|100.00%|400.00|100.00%|0.00|400.00|100.00%|",
                "|Avg Per Bill|4|400.00|100.00|",
                "|Used Bills|4|400.00|")
    End Sub

    <Fact>
    Public Sub SaleReportsByProductHasGroupsAndProducts()
        TwoDaysTwoShops()
        ' Fried Rice is 2 + 3 = 5 of shop 1's 6 items (83.33%) and 250 of 280 (89.29%). Green Tea
        ' is 1 item (16.67%) and 30 (10.71%).
        Dim html As String = SaleReport(1, ReportByProduct:=True)
        HasRows(html, "|P1|Fried Rice|50.00|5|83.33%|250.00|89.29%|",
                "|P2|Green Tea|30.00|1|16.67%|30.00|10.71%|",
                "|Total Food Group|5|83.33%|250.00|89.29%|",
                "|Total Drink Group|1|16.67%|30.00|10.71%|",
                "|Total|6|100.00%|280.00|100.00%|0.00|280.00|100.00%|")
        ' The comments of shop 1's bill are counted, not those of shop 2's.
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,91,1,1)",
                "INSERT INTO OrderCommentDetail (TransactionID, ComputerID, CommentID, Amount) VALUES (1,1,2,2),(4,1,2,3)")
        ' The expected 2 is bill 1's comment amount alone; adding bill 4's 3 would give 5.
        HasRows(SaleReport(1, ReportByProduct:=True), "|P2|Green Tea|2|")
        ' A shop that shows amounts without VAT (E) still gives the summary its sale total.
        Db.Exec("UPDATE ProductLevel SET DisplayReceiptVATableType=2 WHERE ProductLevelID=1")
        ' The summary's average is still 280 / 3 = 93.33 with the display type set to 2.
        HasRows(SaleReport(1, ReportByProduct:=True), "|Avg Per Bill|3|280.00|93.33|")
        ' The display type is set back so the later calls in this test run with type 0.
        Db.Exec("UPDATE ProductLevel SET DisplayReceiptVATableType=0 WHERE ProductLevelID=1")
        ' The report drops the work table it made.
        Dim tables As Integer = Query(SaleReportTables).Rows.Count
        SaleReport(1, ReportByProduct:=True)
        Assert.Equal(tables, Query(SaleReportTables).Rows.Count)
        ' Weighed goods: 1.5 Green Tea at 20 make 6.5 in all; Fried Rice is 5 / 6.5 of it.
        Db.Exec("UPDATE OrderDetail SET Amount=1.5 WHERE TransactionID=2")
        ' Bill 2's line keeps a total of 30, so its unit price shows as 30 / 1.5 = 20.00. The
        ' count cell reads 2, but the shares use 1.5: 1.5 / 6.5 = 23.08% and 5 / 6.5 = 76.92%.
        HasRows(SaleReport(1, ReportByProduct:=True), "|P1|Fried Rice|50.00|5|76.92%|", "|P2|Green Tea|20.00|2|23.08%|")
        ' A page's rows of Fried Rice by bill status: bill 1 paid with a member discount of 10, then
        ' bill 6 voided (1 x 50), which shows no discount and its own net of 50 (50 / 90 of the sale).
        Shop.Bill(6, 1, "2024-03-01", 1, 1, 50, 1)
        ' Bill 6 is voided, and bill 1's two Fried Rice lines get a member discount of 10,
        ' bringing their sale price down to 90.
        Db.Exec("UPDATE OrderTransaction SET TransactionStatusID=4 WHERE TransactionID=6",
                "UPDATE OrderDiscountDetail SET MemberDiscount=10, SalePrice=90 WHERE TransactionID=1")
        ' Returns one summed row per transaction status for bills 1 and 6. ORDER BY puts bill 1's
        ' status before 4, so the paid row comes first. The NULL ProductIDLink and the discount
        ' sums fill the columns SaleReportByProduct reads from its rows table.
        Dim rows As DataTable = Query("SELECT a.TransactionStatusID, NULL AS ProductIDLink, b.OtherFoodName, b.OrderStatusID, b.ProductSetType, b.VATType, p.ProductCode, p.ProductName, pd.ProductDeptCode, pd.ProductDeptName, pg.ProductGroupCode, pg.ProductGroupName, " &
                                      "SUM(b.Amount) AS Amount, SUM(c.TotalPrice) AS TotalPrice, SUM(c.TotalRetailPrice) AS TotalRetailPrice, SUM(c.SalePrice) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, " &
                                      "SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount " &
                                      "FROM OrderTransaction a JOIN OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID JOIN OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " &
                                      "JOIN Products p ON b.ProductID=p.ProductID JOIN ProductDept pd ON p.ProductDeptID=pd.ProductDeptID JOIN ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID WHERE a.TransactionID IN (1,6) GROUP BY a.TransactionStatusID ORDER BY a.TransactionStatusID")
        Dim result As String = "", total As Double, vat As Double
        ' SaleReportByProduct is fed the prepared rows directly, with empty tables for its other
        ' inputs.
        Call New GenReports().SaleReportByProduct(New DataSet, result, total, vat, False, "#eee", "#ccc", 1, 1, StartDate, EndDate, rows, New DataTable, New DataTable, 1, Db.LangPath, cnn)
        ' The voided row's shares are measured against the paid row, not against the two rows
        ' together: 1 / 2 = 50% of items, 50 / 100 = 50% of the price, and 50 / 90 = 55.56% of the
        ' net.
        HasRows(Cells(result), "|1)|P1|Fried Rice|50.00|2|100.00%|100.00|100.00%|10.00|90.00|100.00%|",
                "|2)|P1|Fried Rice|50.00|1|50.00%|50.00|50.00%|0.00|50.00|55.56%|")
    End Sub

    <Fact>
    Public Sub SaleReportDetailsListsEachReceiptWithItsPriceCut()
        TwoDaysTwoShops()
        ' Bill 1 sells its two lines at 50, cut from a retail price of 60.
        Db.Exec("UPDATE OrderDetail SET RetailPrice=60 WHERE TransactionID=1", "UPDATE OrderDiscountDetail SET TotalRetailPrice=120 WHERE TransactionID=1")
        ' ViewOption 0 with ReportByBill and ExpandReceipt lists each receipt with its lines.
        Dim html As String = SaleReport(1, ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True)
        ' Each receipt with its lines and payment, then the grand total: sub total, discount,
        ' service charge, net sale.
        HasRows(html, "|R2403/000001 : 01/03/2024 10:45:00|",
                "|P1|Fried Rice|60.00|2|120.00|20.00|100.00|V|",
                "|P2|Green Tea|30.00|1|30.00|0.00|30.00|V|",
                "|Paid By Credit Card|30.00|",
                "|R2403/000003 : 02/03/2024 10:45:00|",
                "|300.00|20.00|0.00|280.00|",
                "|Price Discount|20.00|")
        ' A void document type stored without a header still lists the receipts.
        Db.Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        ' It drops the work table it made.
        Dim tables As Integer = Query(SaleReportTables).Rows.Count
        ' The DummySaleReport count is taken just before this call and compared right after it.
        HasRows(SaleReport(1, ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True), "|R2403/000003 : 02/03/2024 10:45:00|")
        Assert.Equal(tables, Query(SaleReportTables).Rows.Count)
        ' An exempt VAT of 5 on bill 1 shows as -5.00 in the grand total, with VAT or without (E).
        Db.Exec("UPDATE OrderTransaction SET TransactionExemptVAT=5 WHERE TransactionID=1")
        ' The exempt VAT of bill 1 gets its own column, and the net falls from 280 to 275.
        HasRows(SaleReport(1, ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True), "|300.00|20.00|0.00|-5.00|275.00|")
        Db.Exec("UPDATE ProductLevel SET DisplayReceiptVATableType=2 WHERE ProductLevelID=1")
        ' In mode 2 the same -5.00 appears; the net cell after it is not checked.
        HasRows(SaleReport(1, ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True), "|300.00|20.00|0.00|-5.00|")
        ' In E mode a receipt's sub total is the sum of its line totals, VAT or not.
        Db.Exec("UPDATE OrderTransaction SET TransactionVAT=7 WHERE TransactionID=1")
        ' Bill 1's receipt total is 2 items and 120 at retail, less the 20 discount; 100 less its
        ' VAT of 7 gives 93.00.
        HasRows(SaleReport(1, ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True), "|Total|2.00|120.00|20.00|93.00|")
    End Sub

    <Fact>
    Public Sub SaleReportSummaryListsThePaymentsAndCreditMoney()
        TwoDaysTwoShops()
        ' Pay type 2, the card, is marked not a sale. Shop 1's bill 1 gets 40 of credit money paid
        ' in cash.
        Db.Exec("UPDATE PayType SET IsSale=0 WHERE TypeID=2",
                "INSERT INTO PayByCreditMoney (TransactionID, ComputerID, ShopID, PayDate, PayTypeID, PayAmount) VALUES (1,1,1,'2024-03-01',1,40)")
        ' Shop 1's payments, summed per pay type together with the IsSale, IsVAT and
        ' IsOtherReceipt flags the summary reads.
        Dim payments As DataTable = Query("select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(b.PaymentVAT) AS TotalVAT,0 AS TotalPayDiscount,c.IsSale,c.IsVAT,c.IsOtherReceipt from OrderTransaction a, PayDetail b, PayType c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND a.ShopID=1 group by b.PayTypeID,c.PayType,c.IsSale,c.IsVAT,c.IsOtherReceipt order by b.PayTypeID")
        ' The left outer join keeps credit money whose pay type has no PayType row, with a NULL
        ' name.
        Dim credit As DataTable = Query("select sum(a.PayAmount) AS TotalPay, sum(a.PaymentVAT) AS TotalVAT, a.PayTypeID, b.PayType AS PayTypeName from PayByCreditMoney a left outer join PayType b ON a.PayTypeID=b.TypeID group by a.PayTypeID, b.PayType")
        Dim final As Double
        ' New Double(7) {} is an array of eight zeros.
        Dim html As String = Cells(New GenReports().SaleReportSummary(final, "#eee", "#ccc", 1, 1, StartDate, EndDate, 0, 280, payments, credit, New Double(7) {}, 5, False, 1, cnn))
        ' The payments without the non-sale card come to 280 - 30 = 250. Adding the 40 of credit
        ' money gives 250 + 40 = 290, the figure also returned in final.
        HasRows(html, "|Cash|250.00|",
                "|Credit Card|30.00|",
                "|Total Payment|280.00|",
                "|Total Payment (Not count prepaid payment)|250.00|",
                "|Credit Money: Paid By Cash|40.00|",
                "|Total Payment (include credit money)|290.00|")
        Assert.Equal(290, final)
        ' The form with statistics gives the sale and the credit money too, and on days without
        ' bills no statistics table, so the outer table closes once.
        html = New GenReports().SaleReportSummary(final, "#eee", "#ccc", 1, 1, "'2024-04-01'", "'2024-04-02'", 0, 280, 0, payments, credit, New Double(7) {}, True, False, "", "", 1, cnn)
        ' In this form final is the 280 passed in plus the 40 of credit money, 320.
        Assert.Equal(320, final)
        ' The string ends with an empty table row and exactly one closing table tag.
        Assert.EndsWith("<br><table><tr></tr></table>", html)
        ' So does the summary of the receipt listing.
        final = 0
        Call New GenReports().SaleReportSummaryNew(0, 0, final, "#eee", "#ccc", 1, 1, StartDate, EndDate, 0, 280, 0, payments, credit, New Double(7) {}, False, False, 1, Db.LangPath, "", cnn)
        Assert.Equal(320, final)
    End Sub

    ' DummyTran and DummyTranPayment hold one row a bill line and one a payment, as the back
    ' office readies them for the all-shops report.
    Private Shared Sub FillDummyTran()
        ' Copies every bill line with its discount totals, and every payment with its pay-type
        ' flags, from all shops, dates and statuses without any filter. It must run after a test
        ' adds its own bills, or those bills stay out of these tables.
        Db.Exec("INSERT INTO DummyTran (TransactionID, ComputerID, ShopID, SaleDate, OpenTime, DocType, TransactionStatusID, ReceiptID, NoCustomer, ProductID, ProductSetType, Amount, TotalPrice, TotalRetailPrice, SalePrice, TransactionVATable) select a.TransactionID,a.ComputerID,a.ShopID,a.SaleDate,a.OpenTime,a.DocType,a.TransactionStatusID,a.ReceiptID,a.NoCustomer,b.ProductID,b.ProductSetType,b.Amount,c.TotalPrice,c.TotalRetailPrice,c.SalePrice,a.TransactionVATable from OrderTransaction a, OrderDetail b, OrderDiscountDetail c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID",
                "INSERT INTO DummyTranPayment (TransactionID, ComputerID, ShopID, SaleDate, OpenTime, DocType, TransactionStatusID, ReceiptID, PayTypeID, PayTypeName, PaidAmount, IsSale, IsVAT, IsOtherReceipt) select a.TransactionID,a.ComputerID,a.ShopID,a.SaleDate,a.OpenTime,a.DocType,a.TransactionStatusID,a.ReceiptID,b.PayTypeID,c.PayType,b.Amount,c.IsSale,c.IsVAT,c.IsOtherReceipt from OrderTransaction a, PayDetail b, PayType c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID")
    End Sub

    <Fact>
    Public Sub SaleReportsAllHasTheShopsSideBySide()
        TwoDaysTwoShops()
        FillDummyTran()
        Dim payTypes As DataTable = Nothing, graph As New DataSet, output As String = "", grandTotal As Double
        ' The argument 0 after the dates asks for all shops; each shop gets a row, then a Summary
        ' row.
        Dim html As String = Cells(New GenReports().SaleReportsAll(payTypes, output, grandTotal, graph, True, "#eee", "#ccc", 1, 1, True, False, False, 0, StartDate, EndDate, 0, 0, 0, True, False, False, cnn))
        ' Each shop, then SaleReportSummary: the payments and statistics of both shops.
        HasRows(html, "|Shop One|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|",
                "|Shop Two|1|120.00|0.00|120.00|0.00|120.00|120.00|0.00|120.00|-|120.00|-|",
                "|Summary|4|400.00|0.00|400.00|0.00|400.00|400.00|0.00|370.00|30.00|400.00|-|",
                "|Cash|370.00|92.50%|",
                "|Avg Items Per Bill|4|10.00|2.50|",
                "|Used Bills|4|400.00|")
        ' Bills that count no customers give no average per customer.
        Db.Exec("UPDATE OrderTransaction SET NoCustomer=0")
        Assert.DoesNotContain("Avg Per Customer", New GenReports().SaleReportsAll(payTypes, output, grandTotal, New DataSet, True, "#eee", "#ccc", 1, 1, True, False, False, 0, StartDate, EndDate, 0, 0, 0, True, False, False, cnn))
        ' Shop 1 with its data in copy tables.
        Db.Exec("UPDATE Property SET ImportDataToCopyTable=1", "CREATE TABLE PayByCreditMoney0001 LIKE PayByCreditMoney")
        ' With shop 1 asked for in copy-table mode, Shop One's row keeps the same figures as
        ' before.
        HasRows(Cells(New GenReports().SaleReportsAll(payTypes, output, grandTotal, New DataSet, True, "#eee", "#ccc", 1, 1, True, False, False, 0, StartDate, EndDate, 1, 0, 0, True, False, False, cnn)),
                "|Shop One|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|")
    End Sub

    <Fact>
    Public Sub SaleReportAllByProductSumsTheProductsOfAllShops()
        TwoDaysTwoShops()
        ' Sums every shop's lines per status and product, ordered by group, department and then
        ' status. The constant 0 columns stand in for VAT and compensation figures the report
        ' reads.
        Dim sql As String = "select a.TransactionStatusID,b.ProductSetType,b.VATType,p.ProductCode,p.ProductName,b.OtherFoodName,pg.ProductGroupCode,pg.ProductGroupName,pd.ProductDeptCode,pd.ProductDeptName,SUM(b.Amount) AS Amount,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(c.TotalPrice) AS TotalPrice,SUM(c.SalePrice) AS SalePriceBeforeVAT,0 AS ProductVAT,0 AS ProductExcludeVAT,0 AS CompensateOtherDiscount,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" &
            " from OrderTransaction a, OrderDetail b, OrderDiscountDetail c, Products p, ProductDept pd, ProductGroup pg where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID" &
            " group by a.TransactionStatusID,b.ProductSetType,b.VATType,p.ProductCode,p.ProductName,b.OtherFoodName,pg.ProductGroupCode,pg.ProductGroupName,pd.ProductDeptCode,pd.ProductDeptName order by pg.ProductGroupCode,pd.ProductDeptCode,a.TransactionStatusID"
        Dim products As DataTable = Query(sql)
        ' Payments per shop and pay type, with the shop's name taken from ProductLevel.
        Dim payments As DataTable = Query("select a.ShopID,pl.ProductLevelName AS ShopName,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(b.PaymentVAT) AS TotalVAT,c.IsSale,c.IsVAT from OrderTransaction a, PayDetail b, PayType c, ProductLevel pl where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND a.ShopID=pl.ProductLevelID group by a.ShopID,pl.ProductLevelName,b.PayTypeID,c.PayType,c.IsSale,c.IsVAT order by a.ShopID,b.PayTypeID")
        Dim output As String = "", grandTotal As Double
        ' The products and payments are passed in already summed; the report adds them up into
        ' grandTotal.
        Call New GenReports().SaleReportAllByProduct(output, grandTotal, True, "#eee", "#ccc", "0", 1, StartDate, EndDate, products, payments, New DataTable, "OrderTransaction", 1, cnn)
        Dim html As String = Cells(output)
        ' Green Tea is 1 from shop 1 plus 4 from shop 2, so 5 items and 30 + 120 = 150. Fried Rice
        ' sells in shop 1 only, 5 for 250.
        HasRows(html, "|P1|Fried Rice|5|250.00|0.00|0.00|250.00|0.00|250.00|V|",
                "|P2|Green Tea|5|150.00|0.00|0.00|150.00|0.00|150.00|V|",
                "|Summary for Drink group|150.00|")
        ' 250 + 150 = 400, the sale of both shops.
        Assert.Equal(400, grandTotal)
        ' SaleReportSummaryAll: each shop's payments, then the statistics of the bills.
        HasRows(html, "|Shop One|Cash|-|250.00|",
                "|Shop Two|Cash|-|120.00|",
                "|Total Payment|400.00|",
                "|Avg Per Bill|4.00|400.00|100.00|")
        ' A voided Green Tea right after the discounted ones shows no discount of its own, and bills
        ' that count no customers give no average per customer.
        Shop.Bill(6, 1, "2024-03-01", 2, 1, 30, 1)
        ' Bill 6 is voided, bill 4's Green Tea gets a member discount of 10 while its sale price
        ' stays, and every bill counts no customers.
        Db.Exec("UPDATE OrderTransaction SET TransactionStatusID=4 WHERE TransactionID=6", "UPDATE OrderDiscountDetail SET MemberDiscount=10 WHERE TransactionID=4", "UPDATE OrderTransaction SET NoCustomer=0")
        ' The product query is run again to pick up these changes; the payments table is reused as
        ' it was.
        Call New GenReports().SaleReportAllByProduct(output, grandTotal, True, "#eee", "#ccc", "0", 1, StartDate, EndDate, Query(sql), payments, New DataTable, "OrderTransaction", 1, cnn)
        ' The paid Green Tea row now shows the discount of 10, while the voided row that follows
        ' shows its own 1 item, 30 and no discount.
        HasRows(Cells(output), "|P2|Green Tea|5|150.00|0.00|10.00|150.00|0.00|150.00|V|", "|P2|Green Tea|1|30.00|0.00|0.00|30.00|0.00|30.00|V|")
        Assert.DoesNotContain("Avg Per Customer", output)
    End Sub

    <Fact>
    Public Sub SaleReportsWithoutDatesCoverEveryDay()
        TwoDaysTwoShops()
        ' A bill of shop 1 in February, outside the dates the other tests ask for: "" dates take every day.
        Shop.Bill(5, 1, "2024-02-15", 2, 2, 30, 1)
        ' DummyTran is filled after bill 5 so the all-shops report sees it too.
        FillDummyTran()
        ' By date and by product, with SaleReportSummaryNew's statistics of shop 1's four bills.
        HasRows(SaleReport(1, FromDate:="", ToDate:=""), "|15/02/2024|1|60.00|", "|Total|4|340.00|",
                "|Avg Per Bill|4|340.00|85.00|", "|Used Bills|4|340.00|")
        ' Green Tea is 1 + 2 = 3 of 8 items (37.50%) and 30 + 60 = 90 of 340 (26.47%).
        HasRows(SaleReport(1, ReportByProduct:=True, FromDate:="", ToDate:=""), "|P2|Green Tea|30.00|3|37.50%|90.00|26.47%|",
                "|Grand Total|340.00|", "|Used Bills|4|340.00|")
        ' SaleReportsAll with SaleReportSummary, and SaleReportsByTime by product.
        Dim payTypes As DataTable = Nothing, graph As New DataSet, output As String = "", grandTotal As Double, vat As Double
        ' All shops: 5 bills, 400 + 60 = 460, with 12 items, 2.40 per bill.
        HasRows(Cells(New GenReports().SaleReportsAll(payTypes, output, grandTotal, graph, True, "#eee", "#ccc", 1, 1, True, False, False, 0, "", "", 0, 0, 0, True, False, False, cnn)),
                "|Summary|5|460.00|", "|Avg Items Per Bill|5|12.00|2.40|", "|Used Bills|5|460.00|")
        ' With no dates and no hours given, the by-time product report covers shop 1's 8 items and
        ' 340.
        HasRows(Cells(New GenReports().SaleReportsByTime(payTypes, output, grandTotal, vat, graph, True, "#eee", "#ccc", 1, 1, False, True, True, 0, "", "", "", "", "", "", 1, 0, 0, True, False, False, cnn)),
                "|P2|Green Tea|30.00|3|37.50%|90.00|26.47%|", "|8|340.00|0.00|0.00|340.00|")
    End Sub

    Private Shared Function SaleReportA(ByVal ReportByProduct As Boolean, Optional ByVal ViewOption As Integer = 1) As String
        Dim payTypes As DataTable = Nothing, graph As New DataSet, output As String = "", grandTotal As Double, vat As Double
        ' Same call shape as SaleReports, for shop 1 over the fixture dates, with only the product
        ' switch and the view option varying.
        Return Cells(New GenReports().SaleReports_A(payTypes, output, grandTotal, vat, graph, True, "#eee", "#ccc", 1, ViewOption, False, ReportByProduct, False, 0, StartDate, EndDate, "", "", "", "", 1, 0, 0, True, False, False, Db.LangPath, cnn))
    End Function

    <Fact>
    Public Sub SaleReportsAGoesByDate()
        TwoDaysTwoShops()
        ' SaleReportByDate_B: a row a day, each pay type, and the total.
        HasRows(SaleReportA(False), "|01/03/2024|2|130.00|0.00|130.00|0.00|130.00|130.00|0.00|100.00|30.00|130.00|-|65.00|",
                "|02/03/2024|1|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|-|150.00|-|150.00|",
                "|Total|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|")
        ' The receipts, also when the void document type has no header.
        Db.Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        ' ViewOption 0 lists the receipts; document type 35's header is NULL at this point.
        HasRows(SaleReportA(False, ViewOption:=0), "|R2403/000001|100.00|0.00|100.00|")
    End Sub

    <Fact>
    Public Sub SaleReportsAByProduct()
        TwoDaysTwoShops()
        ' The same product figures as SaleReports gives: 5 of 6 items and 250 of 280 for Fried
        ' Rice.
        HasRows(SaleReportA(True), "|P1|Fried Rice|50.00|5|83.33%|250.00|89.29%|",
                "|P2|Green Tea|30.00|1|16.67%|30.00|10.71%|",
                "|Total|6|100.00%|280.00|100.00%|0.00|280.00|100.00%|")
    End Sub

    <Fact>
    Public Sub SaleReportsByDateShowTheSalesNotInRevenue()
        TwoDaysTwoShops()
        ' A shop that keeps sales out of revenue: bill 2 (30, 2024-03-01) sells a deposit, a type
        ' not in revenue, and bill 3 (2024-03-02) uses a service package worth 40.
        Db.Exec("UPDATE Property SET EnableNotInRevenue=1",
                "INSERT INTO ProductNotInRevenueType (NotInRevenueID, NotInRevenueName) VALUES (1,'Deposit')",
                "INSERT INTO ProductType (ProductTypeID, ProductTypeName, NotInRevenue) VALUES (20,'Deposit item',1)",
                "UPDATE OrderDetail SET ProductSetType=20 WHERE TransactionID=2",
                "INSERT INTO PackageHistory (TransactionID, ComputerID, OrderDetailID, CommissionPrice, PackageHistoryID, PackageID, ProductLevelID, PackageStatus) VALUES (3,1,1,40,1,1,1,1)")
        ' After each day's bills and payments: the deposit in brackets, the used package, and the
        ' revenue, payments less deposits plus packages: 130 - 30 = 100 and 150 + 40 = 190.
        For Each html As String In {SaleReport(1), SaleReportA(False)}
            ' The day rows keep their sales and payments. The deposit of 30 appears in brackets
            ' and is taken off; the package of 40 is added. The total is 280 - 30 + 40 = 290.
            HasRows(html, "|01/03/2024|2|130.00|0.00|130.00|0.00|130.00|130.00|0.00|100.00|30.00|130.00|-|65.00|(30.00)|-|100.00|",
                    "|02/03/2024|1|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|-|150.00|-|150.00|-|40.00|190.00|",
                    "|Total|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|(30.00)|40.00|290.00|")
        Next
        ' By hour over the shop's hours: every bill was opened between 10:00 and 11:00.
        Db.Exec("UPDATE ProductLevel SET OpenHour='2024-01-01 09:00:00', CloseHour='2024-01-01 11:00:00' WHERE ProductLevelID=1")
        ' With all three bills in the one hour, that hour's row carries the same deposit, package
        ' and revenue as the Total row.
        HasRows(SaleReport(1, ReportByTime:=True), "|10:00 - 11:00|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|(30.00)|40.00|290.00|")
    End Sub

    <Fact>
    Public Sub SaleReportsByTimeKeepsTheBillsOpenedInTheHours()
        TwoDaysTwoShops()
        ' A bill of shop 1 opened at 15:15, after the hours asked for.
        Shop.Bill(5, 1, "2024-03-02", 2, 2, 30, 1)
        ' Bill 5 is opened at 15:15, after the hours asked for.
        Db.Exec("UPDATE OrderTransaction SET OpenTime='2024-03-02 15:15:00' WHERE TransactionID=5")
        Dim payTypes As DataTable = Nothing, graph As New DataSet, output As String = "", grandTotal As Double, vat As Double
        ' The hours are given as hour and minute strings, "10","00" to "11","00", for shop 1.
        Dim html As String = Cells(New GenReports().SaleReportsByTime(payTypes, output, grandTotal, vat, graph, True, "#eee", "#ccc", 1, 1, False, True, True, 0, StartDate, EndDate, "10", "00", "11", "00", 1, 0, 0, True, False, False, cnn))
        ' SaleReportByProductByTime: the products sold between 10:00 and 11:00.
        HasRows(html, "|P1|Fried Rice|50.00|5|83.33%|250.00|89.29%|",
                "|P2|Green Tea|30.00|1|16.67%|30.00|10.71%|",
                "|Summary for Drink group|1|16.67%|30.00|10.71%|",
                "|6|280.00|0.00|0.00|280.00|")
        ' grandTotal holds the sale within the hours, 280.
        Assert.Equal(280, grandTotal)

        ' Weighed goods: half a Green Tea is 0.5 of 5.5 in all.
        Db.Exec("UPDATE OrderDetail SET Amount=0.5 WHERE TransactionID=2")
        html = Cells(New GenReports().SaleReportsByTime(payTypes, output, grandTotal, vat, graph, True, "#eee", "#ccc", 1, 1, False, True, True, 0, StartDate, EndDate, "10", "00", "11", "00", 1, 0, 0, True, False, False, cnn))
        ' The count cell still reads 1 and the sale share stays 30 / 280 = 10.71%, but the item
        ' share is 0.5 / 5.5 = 9.09%.
        HasRows(html, "|Summary for Drink group|1|9.09%|30.00|10.71%|")
    End Sub

    <Fact>
    Public Sub SaleSummaryReportComparesEachShopDayWithItsEndOfDay()
        TwoDaysTwoShops()
        ' Shop 1's end of day for 2024-03-01 records 100 and 2 receipts, against the 130 its bills
        ' make.
        Db.Exec("INSERT INTO SessionEndDayDetail (ProductLevelID, SessionDate, IsEndDay, TotalPayPrice, TotalReceipt) VALUES (1,'2024-03-01',1,100,2)")
        Dim data As New DataSet
        ' Shop 0 covers every shop, and the rows are ordered by shop code, then sale date.
        Dim rows As DataTable = New GenReports().SaleSummaryReport(data, StartDate, EndDate, 0, "ProductLevelCode,SaleDate", "t1", False, cnn)
        ' The returned table is the DataOutput table placed in the data set passed in.
        Assert.Same(data.Tables("DataOutput"), rows)
        ' One row per shop and day: S1 on 2024-03-01 (130, 2 bills), S1 on 2024-03-02 (150, 1
        ' bill), and S2 on 2024-03-01 (120, 1 bill).
        Assert.Equal({"S1", "S1", "S2"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ProductLevelCode"))))
        Assert.Equal({130D, 150D, 120D}, rows.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TotalSale"))))
        Assert.Equal({2L, 1L, 1L}, rows.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("TotalBill"))))
        ' 130 from the bills less the 100 recorded at end of day gives a difference of 30.
        Assert.Equal(30D, CDec(rows.Rows(0)("DiffAmount")))
        Assert.Equal(1L, CLng(rows.Rows(0)("EndDayStatus")))
        ' 2024-03-02 has no end-of-day row and gets -1, while the closed day got 1.
        Assert.Equal(-1L, CLng(rows.Rows(1)("EndDayStatus")))
        ' The fixture has two shops and two sale days, so this count of 2 does not tell the two
        ' apart.
        Assert.Equal(2, data.Tables("RowData").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaleSummaryReportFromOrderDetailSummaryOfOneShopType()
        TwoDaysTwoShops()
        ' Each shop gets the shop type with its own ID, so shop 1 is Cafe and shop 2 is Kiosk. The
        ' summary table gets one row per shop and day.
        Db.Exec("INSERT INTO ShopType (ShopTypeID, ShopTypeCode, ShopTypeName, ShopTypeOrdering) VALUES (1,'T1','Cafe',1),(2,'T2','Kiosk',2)",
                "UPDATE ProductLevel SET ShopTypeID=ProductLevelID",
                "INSERT INTO Summary_SaleSummaryFromOrderDetail (ShopID, SaleDate, TransactionStatusID, TotalAmount, TotalRetailPrice, SalePrice, TotalDiscount, TotalPay, TotalReceipt) VALUES (1,'2024-03-01',2,3,140,130,10,130,2),(1,'2024-03-02',2,3,150,150,0,150,1),(2,'2024-03-01',2,4,120,120,0,120,1)")
        Dim data As New DataSet
        ' The report reads the pre-summed Summary_SaleSummaryFromOrderDetail rows, for shop type
        ' 1.
        Call New GenReports().SaleSummaryReport(data, StartDate, EndDate, 1, "", "t2", True, cnn)
        Dim rows As DataTable = data.Tables("DataOutput")
        ' Only shop 1's two days come back, the rows of shop type 1.
        Assert.Equal(2, rows.Rows.Count)
        ' 130 + 150 = 280 of sale, and 140 + 150 = 290 at retail; shop 2's 120 is left out.
        Assert.Equal(280D, rows.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("TotalSale"))))
        Assert.Equal(290D, rows.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("TotalRetailPrice"))))
        Assert.Equal("Cafe", CStr(rows.Rows(0)("ShopTypeName")))
        Assert.Equal(1, data.Tables("RowData").Rows.Count)
    End Sub
End Class
