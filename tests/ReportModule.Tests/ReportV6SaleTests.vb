Imports System.Text.RegularExpressions
Imports POSMySQL.POSControl
Imports ReportModule

' The sale report of ReportV6 on the rows of Shop.TwoDaysTwoShops: shop 1 has bills 1 (2 x Fried
' Rice 50, cash) and 2 (1 x Green Tea 30, card) on 2024-03-01 and bill 3 (3 x Fried Rice, cash) on
' 2024-03-02; shop 2 has bill 4 (4 x Green Tea, cash) on 2024-03-01. All bills open at 10:15.
Public Class ReportV6SaleTests
    ''' <summary>
    ''' Checks ReportV6's sale report HTML and its pay-type, card-type and configuration helpers
    ''' against a small seeded database. Tests call Setup, or Db.Fresh directly, which rebuilds the
    ''' data and stores the connection in cnn. Sale runs SaleReports with one set of options, Rows
    ''' flattens the returned HTML into pipe-joined lines, and HasRows searches those lines. Every
    ''' Setup starts a new database, so a test can call it more than once to try variants without
    ''' earlier changes carrying over. cnn is shared by the helpers and is set only when a database
    ''' is rebuilt.
    ''' </summary>
    Private cnn As MySql.Data.MySqlClient.MySqlConnection

    Private Sub Setup(ByVal ParamArray extra() As String)
        cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Each order line gets its sale price and a submit time of 10:20 on its bill's sale date,
        ' taken per row from OrderTransaction.
        Db.Exec("UPDATE OrderDetail SET Price=RetailPrice, SubmitOrderDateTime=CONCAT((SELECT SaleDate FROM OrderTransaction t WHERE t.TransactionID=OrderDetail.TransactionID), ' 10:20:00')")
        ' The extra statements run before CheckConfigReport, so the report configuration is built
        ' on the changed rows.
        Db.Exec(extra)
        Call New ReportV6().CheckConfigReport(1, cnn)
    End Sub

    ' The report as a page asks for it, from 2024-03-01 up to 2024-03-03 by default, as table rows whose
    ' cells are joined by "|", one row a line.
    Private Function Sale(ByVal ShopID As String, Optional ByVal ViewOption As Integer = 1, Optional ByVal ReportByBill As Boolean = False, Optional ByVal ReportByProduct As Boolean = False,
                          Optional ByVal ReportByTime As Boolean = False, Optional ByVal GroupByParam As Integer = 0, Optional ByVal ExpandReceipt As Boolean = False, Optional ByVal BySaleMode As Boolean = False,
                          Optional ByVal SaleModeID As String = "", Optional ByVal TransactionID As Integer = 0, Optional ByVal StaffRoleID As Integer = 1, Optional ByVal ReceiptType As Integer = 1,
                          Optional ByVal StartDate As String = "'2024-03-01'", Optional ByVal EndDate As String = "'2024-03-03'") As String
        Dim income As DataTable = Nothing, payTypes As DataTable = Nothing, graph As New DataSet, additional As New DataSet
        Dim output As String = "", grandTotal As Double, vat As Double
        ' Every ByRef output except the returned HTML is thrown away.
        Dim html As String = New ReportV6().SaleReports(income, payTypes, additional, output, grandTotal, vat, graph, True, "#eee", "#ccc", 1, ViewOption, ReportByBill, ReportByProduct, ReportByTime, ReceiptType, SaleModeID, GroupByParam,
                                             StartDate, EndDate, "", "", "", "", ShopID, TransactionID, If(TransactionID > 0, 1, 0), True, ExpandReceipt, False, Db.LangPath, BySaleMode, StaffRoleID, cnn)
        Return Rows(html)
    End Function

    Private Shared Function Rows(ByVal html As String) As String
        ' Trace "<tr><td>A </td><td> 1</td></tr>": the row end becomes a line break, cell ends
        ' become "|", the tags go, and spaces around separators are trimmed, giving "A|1|" on its
        ' own line.
        Dim s As String = Regex.Replace(html, "</tr>", vbLf, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "</t[dh]>", "|", RegexOptions.IgnoreCase)
        ' &nbsp; is removed, so blank cells appear as nothing between two pipes.
        s = Regex.Replace(s, "<[^>]*>|&nbsp;", "")
        ' The leading line feed lets the first row be found by the vbLf that HasRows puts in front
        ' of each row.
        Return vbLf & Regex.Replace(s, "[ \t\r]*(\||\n)[ \t\r]*", "$1")
    End Function

    ' Each row must begin a line of the report.
    Private Shared Sub HasRows(ByVal report As String, ByVal ParamArray rows() As String)
        For Each row As String In rows
            ' Matching starts a line but need not end it, so "Total|3|280.00|" also matches a
            ' Total row with more cells after these.
            Assert.Contains(vbLf & row, report)
        Next
    End Sub

    Private Shared Function Names(ByVal dt As DataTable, ByVal column As String) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(column))))
    End Function

    <Fact>
    Public Sub CheckConfigKeepsRecentOrderingAndRebuildsOldOne()
        cnn = Db.Fresh()
        Shop.Seed()
        Dim report As New ReportV6
        report.CheckConfigReport(1, cnn)
        Dim views = New CDBUtil().List("select TABLE_NAME from information_schema.VIEWS where TABLE_SCHEMA=DATABASE() order by TABLE_NAME", cnn)
        ' Views are sorted by name and joined with commas, so these pairs are found only when both
        ' views exist. ToLower makes the check ignore letter case.
        Assert.Contains("summary_productreport,summary_productreportall", Names(views, "TABLE_NAME").ToLower())
        Assert.Contains("summary_tranreport,summary_transalemodereport", Names(views, "TABLE_NAME").ToLower())
        ' The first call fills the group ordering with the two seeded groups.
        Assert.Equal("G1,G2", Names(New CDBUtil().List("select ProductGroupCode from DummyGroupOrdering order by GroupOrdering", cnn), "ProductGroupCode"))

        Db.Exec("INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName) VALUES (3,'G0','Dessert')",
                "INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName) VALUES (3,3,'D0','Cake')")
        ' Group G0 was added, but the ordering was built moments ago, so this call leaves it as it
        ' was.
        report.CheckConfigReport(1, cnn)
        Assert.Equal("G1,G2", Names(New CDBUtil().List("select ProductGroupCode from DummyGroupOrdering order by GroupOrdering", cnn), "ProductGroupCode"))

        Db.Exec("UPDATE DummyGroupOrdering SET UpdateDate = NOW() - INTERVAL 2 HOUR", "UPDATE DummyDeptOrdering SET UpdateDate = NOW() - INTERVAL 2 HOUR")
        ' With the ordering dated two hours back, this call rebuilds it, and G0 now sorts first.
        report.CheckConfigReport(1, cnn)
        Assert.Equal("G0,G1,G2", Names(New CDBUtil().List("select ProductGroupCode from DummyGroupOrdering order by GroupOrdering", cnn), "ProductGroupCode"))
        Assert.Equal("D0,D1,D2", Names(New CDBUtil().List("select ProductDeptCode from DummyDeptOrdering order by DeptOrdering", cnn), "ProductDeptCode"))
    End Sub

    <Fact>
    Public Sub ByDateForOneShopHasTheDaysAndPayments()
        Setup()
        Dim html As String = Sale("1", ViewOption:=1)
        ' Shop 1 only: day 1 adds bills 1 and 2, 100 + 30 = 130, and day 2 has bill 3's 150.
        HasRows(html, "01/03/2024|2|130.00|", "02/03/2024|1|150.00|", "Total|3|280.00|")
        ' 120 is shop 2's bill 4, 4 x 30.
        Assert.DoesNotContain("120.00", html)   ' shop 2
        Assert.Equal(html, Sale("1", ReceiptType:=9))   ' an unknown receipt type means sale receipts
        ' Shares of the 280: cash 250 / 280 = 89.29% and card 30 / 280 = 10.71%.
        HasRows(html, "Cash|250.00|89.29%|", "Credit Card|30.00|10.71%|")

        ' Two Green Tea at 30 on a day in April, 60 in all, outside the default range.
        Shop.Bill(5, 1, "2024-04-01", 2, 2, 30, 1)
        ' The new bill brings the total to 280 + 60 = 340 over 4 bills.
        HasRows(Sale("1", StartDate:="", EndDate:=""), "01/04/2024|1|60.00|", "Total|4|340.00|", "Used Bills|4|340.00|")   ' no dates: every day

        ' The payment summary gives its caller the sale of 280 and the credit money of 40.
        Dim final As Double
        ' The sale of 280 is passed in, and the second pay table adds 40 of credit money.
        Call New ReportV6().SaleReportSummaryNew(1, New DataTable, 0, 0, final, "#eee", "#ccc", "1", 1, "'2024-03-01'", "'2024-03-03'", 0, 280, 0,
            New CDBUtil().List("select 1 AS PayTypeID, 'Cash' AS PayTypeName, 280 AS TotalPay, 0 AS TotalVAT, 0 AS TotalPayDiscount, 1 AS IsSale, 1 AS IsVAT, 0 AS IsOtherReceipt", cnn),
            New CDBUtil().List("select 1 AS PayTypeID, 'Cash' AS PayTypeName, 40 AS TotalPay, 0 AS TotalVAT", cnn), New Double(7) {}, False, False, 1, Db.LangPath, cnn)
        ' final comes back as 280 + 40 = 320.
        Assert.Equal(320, final)
    End Sub

    <Fact>
    Public Sub ByDateShowsTheSalesNotInRevenue()
        ' Bill 2 (30, 2024-03-01) sells a deposit, a type not in revenue; bill 3 (2024-03-02) uses
        ' a service package worth 40.
        Setup("UPDATE Property SET EnableNotInRevenue=1", "INSERT INTO ProductNotInRevenueType (NotInRevenueID, NotInRevenueName) VALUES (1,'Deposit')",
              "INSERT INTO ProductType (ProductTypeID, ProductTypeName, NotInRevenue) VALUES (20,'Deposit item',1)", "UPDATE OrderDetail SET ProductSetType=20 WHERE TransactionID=2",
              "INSERT INTO PackageHistory (TransactionID, ComputerID, OrderDetailID, CommissionPrice, PackageHistoryID, PackageID, ProductLevelID, PackageStatus) VALUES (3,1,1,40,1,1,1,1)")
        ' After each day: the deposit in brackets, the used package, and the revenue, payments less
        ' deposits plus packages: 130 - 30 = 100, 150 + 40 = 190.
        HasRows(Sale("1"), "01/03/2024|2|130.00|0.00|130.00|0.00|130.00|130.00|0.00|100.00|30.00|130.00|-|65.00|(30.00)|-|100.00|",
                "02/03/2024|1|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|-|150.00|-|150.00|-|40.00|190.00|", "Total|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|(30.00)|40.00|290.00|")
        ' Two shops sell on 2024-03-01: the deposit is counted once, 250 - 30 = 220.
        HasRows(Sale("1, 2"), "01/03/2024|3|250.00|0.00|250.00|0.00|250.00|250.00|0.00|220.00|30.00|250.00|-|83.33|(30.00)|-|220.00|", "Total|4|400.00|0.00|400.00|0.00|400.00|400.00|0.00|370.00|30.00|400.00|-|100.00|(30.00)|40.00|410.00|")
        ' The same per weekday, month, bill, hour and shop: Friday 100 and Saturday 190 as their days, March
        ' and the hour of 10:00 280 - 30 + 40 = 290, bill 2 30 - 30 = 0, bill 3 150 + 40 = 190, shop 2 120
        ' with neither.
        HasRows(Sale("1", ReportByTime:=True, GroupByParam:=1), "Friday|2|130.00|0.00|130.00|0.00|130.00|130.00|0.00|100.00|30.00|130.00|-|65.00|(30.00)|-|100.00|",
                "Saturday|1|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|-|150.00|-|150.00|-|40.00|190.00|")
        Dim all As String = "|3|280.00|0.00|280.00|0.00|280.00|280.00|0.00|250.00|30.00|280.00|-|93.33|(30.00)|40.00|290.00|"
        ' All three bills fall in March and in the 10:00 hour, so these rows repeat the Total
        ' row's cells.
        HasRows(Sale("1", ViewOption:=4), "March" & all)
        HasRows(Sale("1", ReportByTime:=True, GroupByParam:=2), "10:00 - 11:00" & all)
        ' Per bill, only the bill's own deposit or package shows.
        HasRows(Sale("1", ViewOption:=0), "R2403/000002|30.00|0.00|30.00|0.00|30.00|30.00|0.00|-|30.00|30.00|-|30.00|(30.00)|-|0.00|", "R2403/000003|150.00|0.00|150.00|0.00|150.00|150.00|0.00|150.00|-|150.00|-|150.00|-|40.00|190.00|")
        ' The shop 1 row repeats the shop's totals. Shop 2 has "-" for both the deposit and the
        ' package.
        HasRows(Sale("1, 2", ReportByBill:=True), "S1:Shop One" & all, "S2:Shop Two|1|120.00|0.00|120.00|0.00|120.00|120.00|0.00|120.00|-|120.00|-|120.00|-|-|120.00|")
    End Sub

    <Fact>
    Public Sub ByDateListsTheBillsOrTheMonths()
        Setup()
        Dim bills As String = Sale("1", ViewOption:=0)
        ' Receipt numbers are listed for shop 1 only, and Total adds 100 + 30 + 150 = 280.
        HasRows(bills, "R2403/000001|100.00|", "R2403/000002|30.00|", "R2403/000003|150.00|", "Total|280.00|")
        Assert.DoesNotContain("R2403/000004", bills)
        ' A void document type stored without a header still lists the bills.
        Db.Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        HasRows(Sale("1", ViewOption:=0), "R2403/000001|100.00|")

        Dim months As String = Sale("1", ViewOption:=4)
        HasRows(months, "March|3|280.00|")
        ' The month view has no day rows.
        Assert.DoesNotContain("01/03/2024", months)
    End Sub

    <Fact>
    Public Sub ByDateForGroupOfShopsAndForAllShopsOfARole()
        ' Role 2 is given access only to level 2.
        Setup("INSERT INTO StaffRoleProductLevelAccess (StaffRoleID, ProductLevelID) VALUES (2,2)")
        For Each shops As String In {"1, 2", "0"}
            Dim html As String = Sale(shops)
            ' With every shop, day 1 adds shop 2's 120 to 130 for 250, and cash is 250 + 120 = 370
            ' of 400, or 92.50%.
            HasRows(html, "01/03/2024|3|250.00|", "02/03/2024|1|150.00|", "Cash|370.00|92.50%|")
        Next
        Dim role2 As String = Sale("0", StaffRoleID:=2)   ' role 2 sees shop 2 only
        HasRows(role2, "01/03/2024|1|120.00|")
        Assert.DoesNotContain("02/03/2024", role2)
        Dim role3 As String = Sale("0", StaffRoleID:=3)   ' a role without shops sees nothing
        ' With no shops the report still gives a Total row, made of zeros.
        HasRows(role3, "Total|0|0.00|")
        Assert.DoesNotContain("01/03/2024", role3)
    End Sub

    <Fact>
    Public Sub ByBillForGroupOfShopsHasOneRowPerShop()
        Setup()
        Dim html As String = Sale("1, 2", ReportByBill:=True)
        ' Grouping by bill over two shops gives one row per shop, keyed by code and name.
        HasRows(html, "S1:Shop One|3|280.00|", "S2:Shop Two|1|120.00|", "Total|4|400.00|")
    End Sub

    <Fact>
    Public Sub ByBillExpandedShowsEachBillWithItsItemsAndPayments()
        Setup("INSERT INTO CreditCardType (CCTypeID, CreditCardType) VALUES (1,'Visa')",
              "UPDATE PayDetail SET CreditCardType=1, CreditCardNo='4111222233334444' WHERE TransactionID=2")
        Dim html As String = Sale("1", ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True)
        Assert.Contains("Receipt No. R2403/000001 : Sale Date 01/03/2024|", html)
        ' Item cells run index, code, name, price, quantity and line total, with the 10:20:00
        ' submit time from Setup further along. The card number keeps only its last four digits.
        HasRows(html, "1)|P1|Fried Rice|50.00|2|100.00|V||||10:20:00|", "1)|P2|Green Tea|30.00|1|30.00|V|", "Credit Card(Visa; No: xxxx-xxxx-xxxx-4444;")
        Assert.Contains("Receipt No. R2403/000003 : Sale Date 02/03/2024|", html)
        HasRows(html, "1)|P1|Fried Rice|50.00|3|150.00|")
        ' Bill 4 belongs to shop 2 and is not shown.
        Assert.DoesNotContain("R2403/000004", html)
    End Sub

    <Fact>
    Public Sub OneBillByTransactionAndComputer()
        Setup()
        Dim list As String = Sale("1", ViewOption:=0, TransactionID:=2)
        ' Only bill 2 is listed, and the Total is its 30.
        HasRows(list, "R2403/000002|30.00|", "Total|30.00|")
        Assert.DoesNotContain("R2403/000001", list)
        ' With no dates, the bill is still found by its transaction number.
        HasRows(Sale("1", ViewOption:=0, TransactionID:=2, StartDate:="", EndDate:=""), "R2403/000002|30.00|")
        Dim expanded As String = Sale("1", ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True, TransactionID:=2)
        Assert.Contains("Receipt No. R2403/000002", expanded)
        Assert.DoesNotContain("R2403/000001", expanded)

        Dim detail As String = ""
        ' This asks for bill 3 of computer 1 in shop 1, with no dates.
        detail = Rows(New ReportV6().BillDetailReport(detail, "#eee", "#ccc", False, 1, "", "", "1", 3, 1, Db.LangPath, New DataTable, New DataTable, "", 1, cnn))
        Assert.Contains("Receipt No. R2403/000003", detail)
        HasRows(detail, "1)|P1|Fried Rice|50.00|3|150.00|V|")
        Assert.DoesNotContain("R2403/000001", detail)
        ' Tax invoices: bill 1's has a document type without a header, bill 3's is of type 11 (TX).
        Db.Exec("INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) VALUES (11,0,1,1,'TX')",
                "INSERT INTO OrderFullTaxInvoiceLink (TransactionID, ComputerID, FullTaxInvoiceID, FullTaxInvoiceComputerID) VALUES (1,1,1,1),(3,1,2,1)",
                "INSERT INTO OrderTransactionFullTaxInvoice (FullTaxInvoiceID, FullTaxInvoiceComputerID, TransactionID, ComputerID, DocType, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (1,1,1,1,99,1,3,2024),(2,1,3,1,11,2,3,2024)")
        ' With transaction 0 every bill of the shop is shown.
        detail = Rows(New ReportV6().BillDetailReport(detail, "#eee", "#ccc", False, 1, "", "", "1", 0, 0, Db.LangPath, New DataTable, New DataTable, "", 1, cnn))
        ' Bill 3's invoice number is the type 11 header followed by its year and month and a
        ' six-digit ID, as in TX2403/000002.
        Assert.Contains("Receipt No. R2403/000003 (TX2403/000002)", detail)
        ' A void document type stored without a header still shows the bill.
        Db.Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        Assert.Contains("Receipt No. R2403/000002", Sale("1", ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True, TransactionID:=2))
    End Sub

    <Fact>
    Public Sub ByTimeGroupsByWeekdayOpenHourOrPaidHour()
        Setup("UPDATE OrderTransaction SET PaidTime='2024-03-02 11:05:00' WHERE TransactionID=3")
        Dim weekday As String = Sale("1", ReportByTime:=True, GroupByParam:=1)
        ' 2024-03-01 is a Friday and 2024-03-02 a Saturday.
        HasRows(weekday, "Friday|2|130.00|", "Saturday|1|150.00|")

        Dim opened As String = Sale("1", ReportByTime:=True, GroupByParam:=2)
        ' Every bill opens at 10:15, so all three fall in the 10:00 hour. The empty 11:00 hour
        ' still gets a row.
        HasRows(opened, "10:00 - 11:00|3|280.00|", "11:00 - 12:00|0|0.00|")

        Dim paid As String = Sale("1", ReportByTime:=True, GroupByParam:=3)
        ' By paid time, bill 3, paid at 11:05, moves to the 11:00 hour, and the other two stay in
        ' 10:00.
        HasRows(paid, "10:00 - 11:00|2|130.00|", "11:00 - 12:00|1|150.00|", "Total|3|280.00|")
    End Sub

    <Fact>
    Public Sub ByProductHasEachProductInItsGroup()
        Setup()
        Dim html As String = Sale("1", ReportByProduct:=True)
        ' Shares are by quantity, not by money: Fried Rice is 2 + 3 = 5 of the 6 items, or 83.33%,
        ' while its 250 is 89.29% of 280.
        HasRows(html, "Food :: Rice|" & vbLf & "1)|P1|Fried Rice|50.00|5|83.33%|250.00|", "Drink :: Tea|" & vbLf & "1)|P2|Green Tea|30.00|1|16.67%|30.00|", "Total|6|100.00%|280.00|", "Cash|250.00|")
        ' Half a cup of tea: 5 of the 5.5 items are Fried Rice.
        Setup("UPDATE OrderDetail SET Amount=0.5 WHERE TransactionID=2")
        ' 5 / 5.5 = 90.91%.
        HasRows(Sale("1", ReportByProduct:=True), "1)|P1|Fried Rice|50.00|5|90.91%|250.00|")
        ' The comments of shop 1's bill are counted, not those of shop 2's.
        Setup("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,91,1,1)",
              "INSERT INTO OrderCommentDetail (TransactionID, ComputerID, CommentID, Amount) VALUES (1,1,2,2),(4,1,2,3)")
        ' Only bill 1's comment amount of 2 is counted, under Green Tea. Shop 2's amount of 3 is
        ' left out.
        HasRows(Sale("1", ReportByProduct:=True), "P2|Green Tea|2|")
        ' Promoted lines on a sale bill (1, discount 10) and an other-receipt bill (2, discount 5) of one
        ' shop and day: each receipt type shows only its own discount, with or without a sale mode filter.
        Setup("UPDATE OrderTransaction SET TransactionStatusID=11, DocType=9 WHERE TransactionID=2",
              "INSERT INTO PromotionPriceGroup (PriceGroupID, PromotionPriceName) VALUES (1,'Happy Hour')",
              "INSERT INTO OrderPromotionDiscountDetail (OrderDetailID, TransactionID, ComputerID, PriceGroupID, DiscountPrice, PriceAfterDiscount) VALUES (1,1,1,1,10,90),(1,2,1,1,5,25)")
        For Each mode As String In {"", "1"}
            ' Receipt type 1, sale receipts, shows only bill 1's 10.
            HasRows(Sale("1", ReportByProduct:=True, SaleModeID:=mode), "Happy Hour|10.00|")
            HasRows(Sale("1", ReportByProduct:=True, SaleModeID:=mode, ReceiptType:=2), "Happy Hour|5.00|")
            ' Receipt type 3 takes both kinds of bill: 10 + 5 = 15.
            HasRows(Sale("1", ReportByProduct:=True, SaleModeID:=mode, ReceiptType:=3), "Happy Hour|15.00|")
        Next
    End Sub

    ' Bill 2 (the green tea on card) is taken away; the others are eaten in.
    Private Const TakeAway As String = "UPDATE OrderTransaction t, OrderDetail d SET t.SaleMode=2, d.SaleMode=2 WHERE t.TransactionID=2 AND d.TransactionID=2"

    <Fact>
    Public Sub ByProductBySaleModeHasASectionPerSaleMode()
        Setup(TakeAway)
        Dim html As String = Sale("1", ReportByProduct:=True, BySaleMode:=True)
        ' Sale mode shares are of the whole quantity: 5 / 6 and 1 / 6.
        HasRows(html, "Summary for Sale Mode Dine In|5|83.33%|250.00|", "Summary for Sale Mode Take Away|1|16.67%|30.00|")
        ' Fried Rice is listed under Dine In, before the Take Away section, and Green Tea after
        ' it.
        Assert.True(html.IndexOf("Fried Rice") < html.IndexOf("Take Away|") AndAlso html.IndexOf("Take Away|") < html.IndexOf("Green Tea"))
    End Sub

    <Fact>
    Public Sub FilteredToOneSaleModeLeavesTheOtherModesOut()
        Setup(TakeAway, "INSERT INTO PromotionPriceGroup (PriceGroupID, PromotionPriceName) VALUES (1,'Happy Hour')",
              "INSERT INTO OrderPromotionDiscountDetail (OrderDetailID, TransactionID, ComputerID, PriceGroupID, DiscountPrice, PriceAfterDiscount) VALUES (1,1,1,1,10,90),(1,2,1,1,5,25)",
              "INSERT INTO EDC_TypeName (EDCTypeID, EDCTypeName, Deleted) VALUES (22,'QR void',0)",   ' 15 cash refunded on dine-in bill 1
              "INSERT INTO CashOutOrderTransaction (TransactionID, ComputerID, ShopID, CashOutDate, CashMovement, ReferenceTransactionID, ReferenceComputerID) VALUES (1,1,1,'2024-03-01',-1,1,1)",
              "INSERT INTO CashOutOrderDetail (TransactionID, ComputerID, CashOutType, CashOutPrice) VALUES (1,1,6,15)")
        ' Unfiltered, the two promotion discounts add up to 10 + 5 = 15.
        HasRows(Sale("1"), "Happy Hour|15.00|")
        Dim byDate As String = Sale("1", SaleModeID:="1")
        ' Dine-in only: 10 of 250 is 4.00%, day 1 holds bill 1's 100 alone, and cash is all of the
        ' 250.
        HasRows(byDate, "Happy Hour|10.00|4.00%|", "01/03/2024|1|100.00|", "Total|2|250.00|", "Cash|250.00|100.00%|")
        Assert.DoesNotContain("Credit Card", byDate)

        Dim bills As String = Sale("1", ViewOption:=0, ReportByBill:=True, ExpandReceipt:=True, SaleModeID:="1")
        Assert.Contains("R2403/000001", bills)
        Assert.Contains("R2403/000003", bills)
        Assert.DoesNotContain("R2403/000002", bills)

        ' The by-date builder's overload that takes the filter, given the dine-in days.
        Dim days As DataTable = New CDBUtil().List("select *, TotalRetailPrice As RetailPrice from Summary_TranSaleModeReport where ShopID=1 AND SaleMode=1 AND TransactionStatusID=2 order by SaleDate", cnn)
        Dim none As New DataTable
        ' Empty tables stand in for the payment, card and other inputs the builder takes.
        HasRows(Rows(New ReportV6().SaleReportByDate(New DataSet, "#eee", "#ccc", 1, 1, 1, "'2024-03-01'", "'2024-03-03'", days, none, none, none, none, none, False, none, none, "1", New DataSet, False, False, 1, Db.LangPath, cnn)),
                "Total|2|250.00|", "Avg Per Customer|2|", "Used Bills|2|250.00|")

        ' By product, and Greyhound's by product, filtered to take away: only bill 2's payment, discount, count and refund.
        For Each byProduct As String In {Sale("1", ReportByProduct:=True, SaleModeID:="2"),
                                         Rows(New ReportV6().GH_SaleReportByProduct(Nothing, New DataSet, New DataSet, New String() {}, "", True, "#eee", "#ccc", 1, 1, 1, "2", "'2024-03-01'", "'2024-03-03'", "1", True, False, Db.LangPath, False, 1, cnn))}
            ' Bill 1's refund of 15 is dine-in, so the take-away report shows a refund of 0.00.
            HasRows(byProduct, "Total|1|100.00%|30.00|", "Credit Card|30.00|100.00%|", "Happy Hour|5.00|", "Used Bills|1|30.00|", "Cash Refund (Void QR)|0.00|")
            Assert.DoesNotContain("250.00", byProduct)
        Next
    End Sub

    <Theory>
    <InlineData("ProductName", "Fried Rice", "Rice Soup")>
    <InlineData("ProductCode", "Rice Soup", "Fried Rice")>
    Public Sub GreyhoundByProductInTheOrderAsked(ByVal ordering As String, ByVal first As String, ByVal second As String)
        ' Code P0 sorts before P1, while the name Fried Rice sorts before Rice Soup, so the two
        ' orderings differ.
        Setup("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductName1) VALUES (3,1,'P0','Rice Soup','Rice Soup 1')")
        ' One Rice Soup at 40 on day 2 of shop 1.
        Shop.Bill(5, 1, "2024-03-02", 3, 1, 40, 1)
        Dim payTypes As DataTable = Nothing, additional As New DataSet, graph As New DataSet, columns As String() = {}
        Dim html As String = Rows(New ReportV6().GH_SaleReportByProduct(payTypes, additional, graph, columns, ordering, True, "#eee", "#ccc", 1, 1, 1, "", "'2024-03-01'", "'2024-03-03'", "1", True, False, Db.LangPath, False, 1, cnn))
        Assert.Contains("|" & first & "|", html)
        Assert.True(html.IndexOf("|" & first & "|") < html.IndexOf("|" & second & "|"))
        Assert.Contains("|Rice Soup|40.00|1|", html)
        Assert.Contains("|Fried Rice|50.00|5|", html)
        ' 5 Fried Rice + 1 Green Tea + 1 Rice Soup = 7.
        HasRows(html, "Total|7|")
    End Sub

    <Fact>
    Public Sub PayTypesAndCardTypesUsedInARange()
        Setup("INSERT INTO CreditCardType (CCTypeID, CreditCardType) VALUES (1,'Visa'),(2,'Master')")
        ' Bill 5 is paid with pay type 2, by card: 2 x 30 on day 2 of shop 1.
        Shop.Bill(5, 1, "2024-03-02", 2, 2, 30, 2)
        ' Integer division gives bill 2 card type 2 DIV 2 = 1 (Visa) and bill 5 card type 5 DIV 2
        ' = 2 (Master). Only bill 5 moves to sale mode 2.
        Db.Exec("UPDATE PayDetail SET CreditCardType=TransactionID DIV 2 WHERE PayTypeID=2", "UPDATE OrderTransaction SET SaleMode=2 WHERE TransactionID=5")
        Dim report As New ReportV6
        Assert.Equal("Cash,Credit Card", Names(report.GetSalePayType("1", "'2024-03-01'", "'2024-03-03'", cnn), "PayTypeName"))
        ' Shop 2 sold only bill 4, paid in cash.
        Assert.Equal("Cash", Names(report.GetSalePayType("2", "'2024-03-01'", "'2024-03-03'", cnn), "PayTypeName"))
        Assert.Empty(report.GetSalePayType("1", "", "", cnn).Rows)   ' no range
        Assert.Equal("Cash,Credit Card", Names(report.GetSalePayType("0", "'2024-03-01'", "'2024-03-02'", cnn), "PayTypeName"))
        Assert.Equal(2, CInt(report.GetSalePayType("1", "'2024-03-01'", "'2024-03-03'", cnn).Rows(1)(0)))   ' two card bills

        Dim fromSummary As DataTable = report.GetSalePayTypeFromSummaryPaymentReport("1", "'2024-03-01'", "'2024-03-02'", 1, cnn)
        Assert.Equal("Cash,Credit Card", Names(fromSummary, "PayTypeName"))
        Assert.Equal("Cash", Names(report.GetSalePayTypeFromSummaryPaymentReport("2", "'2024-03-01'", "'2024-03-03'", 1, cnn), "PayTypeName"))
        Assert.Empty(report.GetSalePayTypeFromSummaryPaymentReport("1", "", "", 1, cnn).Rows)
        ' The sale mode overload below must still answer when this view is missing.
        Db.Exec("DROP VIEW IF EXISTS Summary_PaymentReportBySaleMode")   ' as on a new database, where no filtered report has run
        Assert.Equal("Credit Card", Names(report.GetSalePayTypeFromSummaryPaymentReport("1", "'2024-03-01'", "'2024-03-03'", 1, False, "2", cnn), "PayTypeName"))   ' sale mode 2 only

        ' The summary view is replaced by a table with the same rows.
        Db.Exec("CREATE TABLE PaymentCopy AS SELECT * FROM Summary_PaymentReport", "DROP VIEW Summary_PaymentReport", "RENAME TABLE PaymentCopy TO Summary_PaymentReport")
        Try   ' pre-generated summary data in a table instead of the view
            Assert.Equal("Cash,Credit Card", Names(report.GetSalePayType("1", "'2024-03-01'", "'2024-03-03'", cnn), "PayTypeName"))
            Assert.Equal("Cash", Names(report.GetSalePayType("2", "'2024-03-01'", "'2024-03-03'", 0, 1, cnn), "PayTypeName"))
        Finally
            ' The copy table is dropped, and CheckConfigReport runs again so the tests after this
            ' one have the report views it prepares.
            Db.Exec("DROP TABLE Summary_PaymentReport")
            report.CheckConfigReport(1, cnn)
        End Try

        ' Bill 2's Visa comes before bill 5's Master.
        Assert.Equal("Visa,Master", Names(report.GetSaleCCType("1", "'2024-03-01'", "'2024-03-03'", 0, cnn), "CreditCardType"))
        Assert.Equal("Master", Names(report.GetSaleCCType("1", "'2024-03-01'", "'2024-03-03'", 5, cnn), "CreditCardType"))   ' sale mode 2 only
        ' Bill 5's Master, sold on 2024-03-02, is left out when the range ends at 2024-03-02, so
        ' only Visa remains.
        Assert.Equal("Visa", Names(report.GetSaleCCType("0", "'2024-03-01'", "'2024-03-02'", 0, cnn), "CreditCardType"))
    End Sub

    <Fact>
    Public Sub CompanyReportTypeAndRefundCashSetting()
        cnn = Db.Fresh()
        Dim util As New CDBUtil
        ' A new database gives report type 0 and no refund display.
        Assert.Equal(0, ReportMySQL.ReportTypeForCompany(util, cnn))
        Assert.False(ReportMySQL.IsDisplayRefundCashInSaleReport(util, cnn))
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,15,1,91),(2,14,1,90)",
                "INSERT INTO EDC_TypeName (EDCTypeID, EDCTypeName, Deleted) VALUES (21,'QR refund',1),(5,'Card',0)")
        Assert.Equal(ReportV6.FORCOMPANY_LANLAVEL, ReportMySQL.ReportTypeForCompany(util, cnn))
        Assert.False(ReportMySQL.IsDisplayRefundCashInSaleReport(util, cnn))   ' only a deleted one
        Db.Exec("INSERT INTO EDC_TypeName (EDCTypeID, EDCTypeName, Deleted) VALUES (22,'QR void',0)")
        ' Only type 22, not marked deleted, turns the refund display on.
        Assert.True(ReportMySQL.IsDisplayRefundCashInSaleReport(util, cnn))
    End Sub

    <Fact>
    Public Sub CreditCardNumberShowsOnlyItsLastFourDigits()
        ' Sixteen digits are shown as three masked groups of four and then the last four digits.
        Assert.Equal("xxxx-xxxx-xxxx-4444", ReportV6.DisplayCreditCardNumberInReport("4111222233334444"))
        ' Nine digits keep their last four, 2345, and the five before them become "xxxx-x".
        Assert.Equal("xxxx-x-2345", ReportV6.DisplayCreditCardNumberInReport("123412345"))
        ' Four digits or fewer are returned unchanged.
        Assert.Equal("1234", ReportV6.DisplayCreditCardNumberInReport("1234"))
    End Sub
End Class
