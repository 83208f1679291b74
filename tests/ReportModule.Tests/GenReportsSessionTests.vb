Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions
Imports ReportModule

''' <summary>
''' Each test starts from Sessions(), which calls Db.Fresh and Shop.TwoDaysTwoShops and adds the
''' sessions. It may add cash movements or voids, then calls GenReports and checks rows or the HTML
''' text as flattened by Rows.
''' </summary>
Public Class GenReportsSessionTests
    ''' <summary>
    ''' Both values carry their own single quotes, and each report call gets them as they are;
    ''' together they span the first three days of March 2024, which holds every session built here.
    ''' </summary>
    Private Const Range1 As String = "'2024-03-01'", Range2 As String = "'2024-03-03'"

    ' Shop.TwoDaysTwoShops in three sessions of 500 opening money: session 1 (computer 1, shop 1,
    ' 2024-03-01, Ann) holds bills 1 (100 cash) and 2 (30 card) and counts 610; session 2 (computer 1,
    ' shop 1, 2024-03-02, Ann) bill 3 (150 cash), counts 640; session 3 (computer 2, shop 2,
    ' 2024-03-01, Bob) bill 4 (120 cash), counts 620.
    Private Function Sessions() As MySqlConnection
        ' Db.Fresh must run before Shop.TwoDaysTwoShops, and the bills must exist before the
        ' updates below move them into their sessions.
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Registration numbers 'Front 1' and 'Front 2' are what the session headers print. The two
        ' updates put bill 3 in session 2 and give bill 4 to session 3 on computer 2 with Bob as
        ' every staff, so each session holds the bills listed above.
        Exec("INSERT INTO Staffs (StaffID, StaffCode, StaffFirstName, StaffLastName) VALUES (2,'ST2','Bob','Kim')",
             "INSERT INTO ComputerName (ComputerID, ComputerName, RegistrationNumber) VALUES (1,'POS1','Front 1'),(2,'POS2','Front 2')",
             "INSERT INTO Session (SessionID, ComputerID, ProductLevelID, SessionDate, OpenStaffID, CloseStaffID, OpenSessionDateTime, CloseSessionDateTime, OpenSessionAmount, CloseSessionAmount) VALUES " &
             "(1,1,1,'2024-03-01',1,1,'2024-03-01 09:00:00','2024-03-01 18:00:00',500,610),(2,1,1,'2024-03-02',1,1,'2024-03-02 09:00:00','2024-03-02 18:00:00',500,640)," &
             "(3,2,2,'2024-03-01',2,2,'2024-03-01 08:00:00','2024-03-01 17:00:00',500,620)",
             "UPDATE OrderTransaction SET SessionID=2 WHERE TransactionID=3",
             "UPDATE OrderTransaction SET SessionID=3, CloseComputerID=2, OpenStaffID=2, PaidStaffID=2 WHERE TransactionID=4")
        Return cnn
    End Function

    ' Cash in 200 and out 50 in session 1, out 20 in session 3, and session 4 (computer 2, shop 1,
    ' 2024-03-02, Bob) with no bill but a cash in of 80; cash rows are shown for shop 1 only (program
    ' setting 1/23, key the shop).
    Private Sub CashInOut()
        ' Session 4 opens at 0 and closes at 80, so its counted cash equals its one cash in.
        ' CashMovement carries the sign (1 in, -1 out) while TotalCashOutPrice stays positive.
        ' Session 3's out of 20 belongs to shop 2.
        Exec("INSERT INTO Session (SessionID, ComputerID, ProductLevelID, SessionDate, OpenStaffID, CloseStaffID, OpenSessionDateTime, CloseSessionDateTime, OpenSessionAmount, CloseSessionAmount) VALUES (4,2,1,'2024-03-02',2,2,'2024-03-02 12:00:00','2024-03-02 13:00:00',0,80)",
             "INSERT INTO CashOutOrderTransaction (TransactionID, ComputerID, ShopID, SessionID, CashOutDate, CashMovement, TotalCashOutPrice, CashOutStaffID) VALUES " &
             "(1,1,1,1,'2024-03-01',1,200,1),(2,1,1,1,'2024-03-01',-1,50,1),(3,2,2,3,'2024-03-01',-1,20,2),(4,2,1,4,'2024-03-02',1,80,2)",
             "INSERT INTO CashOutOrderDetail (TransactionID, ComputerID, CashOutType, CashOutPrice) VALUES (1,1,1,200),(2,1,2,50),(3,2,2,20),(4,2,1,80)",
             "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,23,1,1)")
    End Sub

    ' Voided QR payments: by hand 25 in session 1 and 5 in session 2 (99 not by hand), and a voided
    ' bill 5 of session 1 paid 25 by QR, as much as the void by hand.
    Private Sub ManualVoids()
        ' The 99 has IsManualVoid 0, so it is not counted. The by-hand voids are keyed by
        ' VoidSessionID and VoidSessionComputerID, not by a bill.
        Exec("INSERT INTO EDC_PaymentInfo (PaymentAmount, IsManualVoid, VoidSessionID, VoidSessionComputerID) VALUES (25,1,1,1),(99,0,1,1),(5,1,2,1)")
        ' Bill 5 lands in session 1 on 2024-03-01 with its 25, as the comment above sets out.
        Shop.Bill(5, 1, "2024-03-01", 1, 1, 25, 2)
        ' With this status and these card fields, bill 5 counts beside the by-hand void: session 1
        ' sums to 25 + 25 = 50 in ManualQRVoidsAreSummedBySession.
        Exec("UPDATE OrderTransaction SET TransactionStatusID=8 WHERE TransactionID=5",
             "UPDATE PayDetail SET SmartCardID=13, CreditCardType=2 WHERE TransactionID=5")
    End Sub

    ' The text of an HTML report, one table row a line.
    Private Function Rows(ByVal html As String) As String
        ' A line feed before each "<tr" starts every table row on its own line, and each tag
        ' becomes a space, so cells come out space-separated: "<tr><td>Cash
        ' Diff</td><td>10.00</td></tr>" gives a line feed then "  Cash Diff  10.00  ".
        Dim text As String = Regex.Replace(html.Replace("<tr", vbLf & "<tr"), "<[^>]*>", " ")
        ' Collapsing runs of spaces to one lets assertions match " Cash Diff 10.00 " exactly. Line
        ' feeds are kept, so one match never crosses two rows.
        Return Regex.Replace(text, " +", " ")
    End Function

    <Fact>
    Public Sub SessionReportsShowEachSessionOfTheShopWithItsCash()
        Dim cnn = Sessions()
        Exec("INSERT INTO PayByCreditMoney (TransactionID, ComputerID, ShopID, PayDate, PayTypeID, PayAmount, SessionID, CloseComputerID) VALUES (1,1,1,'2024-03-01',1,40,1,1),(2,1,1,'2024-03-02',1,60,2,1),(4,2,2,'2024-03-01',1,25,3,2)")   ' 25 in shop 2
        Dim products As DataTable = Nothing, payments As DataTable = Nothing
        ' products and payments start as Nothing and come back filled, which is how
        ' SessionOneByProduct reuses them.
        Dim html As String = New GenReports().SessionReports(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 0, cnn)
        Dim text As String = Rows(html)
        Assert.Contains(" Front 1 Duration: 09:00 - 18:00 Opened By: Ann Lee Closed By: Ann Lee ", text)
        Assert.Contains(" 1) P1 Fried Rice 2 0.00 100.00 V ", text)
        Assert.Contains(" 1) P2 Green Tea 1 0.00 30.00 V ", text)
        ' 100 cash of bill 1 plus 500 opening gives 600. Bill 2's 30 by card is not cash.
        Assert.Contains(" Total Cash For this Session 600.00 ", text)
        ' Counted 610 less expected 600 gives 10. Session 2 expects 150 + 500 = 650 against 640
        ' counted, so its -10 prints in parentheses.
        Assert.Contains(" Cash Diff 10.00 ", text)
        Assert.Contains(" 1) P1 Fried Rice 3 0.00 150.00 V ", text)
        Assert.Contains(" Cash Diff (10.00) ", text)
        ' 600 + 650 = 1,250. The credit money paid by cash, 40 + 60 = 100, brings the total amount
        ' to 1,350. Shop 2's 25 stays out.
        Assert.Contains(" Total Cash for All Sessions 1,250.00 ", text)
        Assert.Contains(" Credit Money: Paid By Cash 100.00 ", text)   ' 40 + 60
        Assert.Contains(" Total Amount 1,350.00 ", text)
        ' Only bill 4 of shop 2 would print 120.00, so its absence shows the shop filter.
        Assert.DoesNotContain("120.00", text)   ' shop 2
        ' Shop 0 is every shop.
        text = Rows(New GenReports().SessionReports(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 0, 0, 0, cnn))
        Assert.Contains(" Front 2 Duration: 08:00 - 17:00 Opened By: Bob Kim Closed By: Bob Kim ", text)
        Assert.Contains(" 1) P2 Green Tea 4 0.00 120.00 V ", text)
        ' Session 3 adds 120 + 500 = 620, so all sessions total 1,250 + 620 = 1,870.
        Assert.Contains(" Total Cash for All Sessions 1,870.00 ", text)
    End Sub

    ' The product report of session 1 with its cash rows, as SessionReports hands it on.
    Private Function SessionOneByProduct(ByVal cnn As MySqlConnection, ByRef cash As Double) As String
        Dim report As New GenReports, products As DataTable = Nothing, payments As DataTable = Nothing
        ' SessionReports must run first: it fills products and payments for shop 1 and session 1
        ' (last argument), which SessionReportByProduct then renders.
        report.SessionReports(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 1, cnn)
        Dim html As String = ""
        ' html and cash are written back. Cash receives the session's total cash, which the tests
        ' compare with the printed total.
        report.SessionReportByProduct(html, cash, "#eee", "#ccc", 1, 0, Range1, Range2, products, payments, New DataTable, True, 1, 1, 1, cnn)
        Return Rows(html)
    End Function

    <Fact>
    Public Sub SessionReportByProductAddsCashInOutAndManualQRVoids()
        ' Sessions(), then CashInOut, then ManualVoids: each later step needs the sessions,
        ' computers and bills of the first.
        Dim cnn = Sessions(), cash As Double
        CashInOut()
        ManualVoids()
        Dim text As String = SessionOneByProduct(cnn, cash)
        Assert.Contains(" Cash Only 100.00 ", text)
        Assert.Contains(" Cash In 200.00 ", text)
        Assert.Contains(" Cash Out -50.00 ", text)
        ' 25 voided by hand plus voided bill 5's 25 by QR gives 50, shown as a negative line.
        Assert.Contains(" Manual Void From QR -50.00 ", text)
        Assert.Contains(" Total Cash For this Session 700.00 ", text)   ' 100 + 500 + 200 - 50 - 50
        ' Counted 610 less 700 gives -90, printed in parentheses.
        Assert.Contains(" Cash Diff (90.00) ", text)   ' counted 610
        Assert.Equal(700, cash)
    End Sub

    <Fact>
    Public Sub SessionReportByProductFollowsTheOptionalCashAndVoidColumns()
        Dim cnn = Sessions(), cash As Double
        CashInOut()
        ManualVoids()
        ' Adding CashOutAmount and dropping IsManualVoid checks that the report reads these
        ' columns only when they exist. Every cash row then has CashOutAmount 1 unless updated.
        Exec("ALTER TABLE CashOutOrderDetail ADD CashOutAmount int DEFAULT 1", "ALTER TABLE EDC_PaymentInfo DROP COLUMN IsManualVoid")
        Try
            ' A CashOutAmount of 2 on the cash in of 200 should double it.
            Exec("UPDATE CashOutOrderDetail SET CashOutAmount=2 WHERE TransactionID=1")
            Dim text As String = SessionOneByProduct(cnn, cash)
            Assert.Contains(" Cash In 400.00 ", text)   ' 2 x 200
            ' Without IsManualVoid the void line drops out, and so does its 50 from the cash
            ' total.
            Assert.DoesNotContain("Manual Void", text)
            Assert.Equal(950, cash)   ' 100 + 500 + 400 - 50
        Finally
            ' The schema is put back even when an assertion fails, so the tables end as they
            ' began.
            Exec("ALTER TABLE CashOutOrderDetail DROP COLUMN CashOutAmount", "ALTER TABLE EDC_PaymentInfo ADD IsManualVoid int DEFAULT 0")
        End Try
    End Sub

    <Fact>
    Public Sub SessionReportsBShowsTheEndOfDayOfTheShop()
        ' SessionReportsB sums every session of the shop in the range, so Fried Rice from bills 1
        ' and 3 merges into one line of 5 and 250.
        Dim cnn = Sessions()
        ' Shop 1 does not pick its receipt numbers; bill 1 adds a service charge of 10, paid cash.
        Exec("UPDATE OrderTransaction SET ServiceCharge=10 WHERE TransactionID=1", "UPDATE PayDetail SET Amount=110 WHERE TransactionID=1",
             "INSERT INTO SessionEndDayDetail (SessionDate, ProductLevelID, EndDayStaffID) VALUES ('2024-03-01',1,2),('2024-03-02',1,2)",
             "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,23,1,1)")   ' cash in/out shown, none made
        Dim products As DataTable = Nothing, payments As DataTable = Nothing
        Dim text As String = Rows(New GenReports().SessionReportsB(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 0, cnn))
        Assert.Contains(" Front 1 End Day By: Bob Kim ", text)
        Assert.Contains(" 1) P1 Fried Rice 5 0.00 250.00 V ", text)
        Assert.Contains(" 1) P2 Green Tea 1 0.00 30.00 V ", text)
        Assert.Contains(" Service Charge 10.00 ", text)
        ' 250 + 30 + 10 service charge = 290. Cash is 110 + 150 = 260 and card 30, so the
        ' difference is 0.
        Assert.Contains(" Total Sale (Include VAT) 290.00 ", text)
        Assert.Contains(" Cash 260.00 ", text)
        Assert.Contains(" Credit Card 30.00 ", text)
        Assert.Contains(" Total Payment 290.00 ", text)
        Assert.Contains(" Diff Sale and Payment 0.00 ", text)
        Assert.Contains(" Total Cash In/Out 0.00 ", text)
        Assert.DoesNotContain("120.00", text)   ' shop 2
        ' A last argument of 2 narrows the report to session 2, which holds only bill 3.
        text = Rows(New GenReports().SessionReportsB(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 2, cnn))
        Assert.Contains(" 1) P1 Fried Rice 3 0.00 150.00 V ", text)   ' session 2 only
        Assert.DoesNotContain("Green Tea", text)
        ' Bill 3 also sells a Green Tea of 20 free of VAT.
        Exec("INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, RetailPrice, VATType) VALUES (2,3,1,2,1,20,0)",
             "INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, TotalPrice, TotalRetailPrice, SalePrice) VALUES (2,3,1,20,20,20)")
        text = Rows(New GenReports().SessionReportsB(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 2, cnn))
        Assert.Contains(" 1) P1 Fried Rice 3 0.00 150.00 V ", text)
        Assert.Contains(" P2 Green Tea 1 0.00 20.00 ", text)
        ' Shop 1 with its bills and sessions in copy tables.
        Dim copies() As String = {"OrderTransaction", "OrderDetail", "OrderDiscountDetail", "PayDetail", "Session", "PayByCreditMoney"}
        Try
            For Each name As String In copies
                ' Each table gets a copy under the suffix 0001, made LIKE the original and filled
                ' from it.
                Exec("CREATE TABLE IF NOT EXISTS " & name & "0001 LIKE " & name, "INSERT INTO " & name & "0001 SELECT * FROM " & name)
            Next
            ' Emptying OrderTransaction and setting ImportDataToCopyTable=1 means the unchanged
            ' totals below can only come from the 0001 copies.
            Exec("DELETE FROM OrderTransaction", "UPDATE Property SET ImportDataToCopyTable=1")
            text = Rows(New GenReports().SessionReportsB(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 0, cnn))
            Assert.Contains(" 1) P1 Fried Rice 5 0.00 250.00 V ", text)
            Assert.Contains(" 1) P2 Green Tea 1 0.00 30.00 V ", text)
        Finally
            For Each name As String In copies
                ' The copies are dropped even when an assertion fails.
                Exec("DROP TABLE IF EXISTS " & name & "0001")
            Next
        End Try
    End Sub

    <Fact>
    Public Sub SessionEndDayReportByProductAddsTheCashInOutOfTheShop()
        ' No SessionEndDayDetail rows are added here, so the header falls back to "End Day By:
        ' N/A".
        Dim cnn = Sessions()
        CashInOut()
        ' Bills 1 to 3 get PickTransactionDetail rows, and program property 30 for shop 1 is set
        ' to 2.
        Exec("INSERT INTO PickTransactionDetail (TransactionID, ComputerID) VALUES (1,1),(2,1),(3,1)",
             "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,30,1,2)")   ' shop 1 picks
        Dim report As New GenReports, products As DataTable = Nothing, payments As DataTable = Nothing
        ' SessionReportsB fills products and payments for shop 1, every session, before
        ' SessionEndDayReportByProduct renders them.
        report.SessionReportsB(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 0, cnn)
        Dim html As String = "", total As Double
        report.SessionEndDayReportByProduct(html, total, "#eee", "#ccc", 1, 0, Range1, Range2, products, payments, New DataTable, True, 1, 1, 1, cnn)
        Dim text As String = Rows(html)
        Assert.Contains(" End Day By: N/A ", text)
        ' Payments of bills 1, 2 and 3: 100 + 30 + 150 = 280.
        Assert.Contains(" Total Payment 280.00 ", text)
        ' Shop 1's movements come from sessions 1 and 4, which run on different computers. Session
        ' 3's -20 belongs to shop 2 and stays out.
        Assert.Contains(" Total Cash In/Out 230.00 ", text)   ' 200 - 50 + 80
        ' Session 1 with a member discount of 10 on bill 1 (2 Fried Rice), and a voided line of the
        ' same after it: the voided line shows no discount and its own 100.
        Exec("UPDATE OrderDiscountDetail SET MemberDiscount=10 WHERE TransactionID=1")
        ' Refilling products for session 1 picks up the member discount written just above.
        report.SessionReportsB(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 1, cnn)
        Dim voided As DataRow = products.NewRow()
        ' The voided row starts as a copy of the first product row, so only its status and
        ' discount differ.
        voided.ItemArray = products.Rows(0).ItemArray
        voided("TransactionStatusID") = 4
        voided("MemberDiscount") = 0
        ' Inserting at index 1 puts the voided copy right after its original.
        ' SessionEndDayReportByProduct renders this edited table, not a fresh query.
        products.Rows.InsertAt(voided, 1)
        report.SessionEndDayReportByProduct(html, total, "#eee", "#ccc", 1, 0, Range1, Range2, products, payments, New DataTable, True, 1, 1, 1, cnn)
        text = Rows(html)
        ' 100 less the member discount of 10 gives 90.
        Assert.Contains(" 1) P1 Fried Rice 2 10.00 90.00 V ", text)
        Assert.Contains(" 2) P1 Fried Rice 2 0.00 100.00 V ", text)
    End Sub

    <Fact>
    Public Sub SessionStaffReportsShowTheSalesAndCashOfOneStaff()
        Dim cnn = Sessions()
        Exec("INSERT INTO PayByCreditMoney (TransactionID, ComputerID, ShopID, PayDate, PayTypeID, PayAmount, SessionID, CloseComputerID) VALUES (1,1,1,'2024-03-01',1,40,1,1)")
        Dim products As DataTable = Nothing, payments As DataTable = Nothing
        ' Arguments 1, 1, 0 pick shop 1, staff 1 and every session, so Ann's sessions 1 and 2 are
        ' summed.
        Dim text As String = Rows(New GenReports().SessionStaffReports(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 1, 0, cnn))
        Assert.Contains(" 1) P1 Fried Rice 5 0.00 250.00 V ", text)
        Assert.Contains(" 1) P2 Green Tea 1 0.00 30.00 V ", text)
        Assert.Contains(" Cash Only 250.00 ", text)
        ' Initial money is 500 + 500 from Ann's two sessions. Cash only 100 + 150 = 250 makes the
        ' expected cash 1,250, the same as the counted 610 + 640.
        Assert.Contains(" Initial Money 1,000.00 ", text)
        Assert.Contains(" Total Cash For this Session 1,250.00 ", text)
        Assert.Contains(" Cash Count 1,250.00 ", text)
        Assert.Contains(" Credit Money: Paid By Cash 40.00 ", text)
        ' 1,250 plus credit money of 40 gives 1,290.
        Assert.Contains(" Total Amount 1,290.00 ", text)
        Assert.DoesNotContain("120.00", text)   ' Bob's session in shop 2
        ' Session 1 only: bill 1's 2 Fried Rice.
        text = Rows(New GenReports().SessionStaffReports(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 1, 1, cnn))
        Assert.Contains(" 1) P1 Fried Rice 2 0.00 100.00 V ", text)
    End Sub

    <Fact>
    Public Sub SessionReportStaffByProductAddsTheCashInOutOfTheStaff()
        Dim cnn = Sessions()
        CashInOut()
        Dim report As New GenReports, products As DataTable = Nothing, payments As DataTable = Nothing
        ' As with the other ByProduct calls, SessionStaffReports must fill products and payments
        ' first.
        report.SessionStaffReports(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 1, 0, cnn)
        Dim html As String = "", cash As Double
        report.SessionReportStaffByProduct(html, cash, "#eee", "#ccc", 1, 0, Range1, Range2, products, payments, New DataTable, True, 1, 1, cnn)
        Dim text As String = Rows(html)
        Assert.Contains(" Cash In 200.00 ", text)
        ' This report prints the cash out in parentheses, while SessionReportByProduct prints it
        ' as -50.00.
        Assert.Contains(" Cash Out (50.00) ", text)
        Assert.Contains(" Total Cash For this Session 1,400.00 ", text)   ' 250 + 1000 + 200 - 50
        ' Counted 1,250 less expected 1,400 gives -150. The cash argument receives the same 1,400.
        Assert.Contains(" Cash Diff (150.00) ", text)
        Assert.Equal(1400, cash)
        ' Staff 0 is every staff of the shop: Bob's session 4 too, and a service charge of 10 on bill 3.
        Exec("UPDATE OrderTransaction SET ServiceCharge=10 WHERE TransactionID=3")
        ' Staff argument 0 takes every staff of shop 1, which adds Bob's session 4 with its 0
        ' opening and 80 in.
        text = Rows(report.SessionStaffReports(products, payments, "#eee", "#ccc", 1, 0, Range1, Range2, 1, 0, 0, cnn))
        ' 6 items (5 Fried Rice and 1 Green Tea), 280 sales, 0 discount, 10 service charge and 290
        ' in all.
        Assert.Contains(" 6 280.00 0.00 10.00 290.00 ", text)   ' Total Summary
        Assert.Contains(" Cash In 280.00 ", text)   ' 200 + 80
        Assert.Contains(" Total Cash For this Session 1,480.00 ", text)   ' 250 + 1000 + 280 - 50
        Assert.Contains(" Cash Count 1,330.00 ", text)   ' 610 + 640 + 80
    End Sub

    <Fact>
    Public Sub SessionReportByStaffListsThePaymentsOfEachSession()
        Dim cnn = Sessions()
        CashInOut()
        Dim report As New GenReports
        ' This overload takes no cash table. It returns one row per session and pay type, so
        ' session 4, which has no bill, is absent.
        Dim plain As DataTable = report.SessionReportByStaff(Range1, Range2, 1, cnn)
        ' Amounts print with four decimals, as the database returns them.
        Assert.Equal({"1 1 100.0000", "1 2 30.0000", "2 1 150.0000"}, plain.Rows.Cast(Of DataRow).Select(Function(r) $"{r("sessionid")} {r("PayTypeID")} {r("PayAmount")}"))
        Assert.Equal("Ann Lee", CStr(plain.Rows(0)("OpenStaff")))
        Assert.Equal("Front 1", CStr(plain.Rows(0)("registrationnumber")))
        Dim cash As DataTable = Nothing
        ' Empty dates with shop 0 give four rows: session 1 cash and card, session 2 cash and
        ' session 3 cash.
        Assert.Equal(4, report.SessionReportByStaff("", "", 0, cnn).Rows.Count)   ' no dates and shop 0: every session
        ' The overload that also returns cash movements adds a row for session 4 with PayTypeID -1
        ' and no amount, so a session with only cash movement still shows.
        Dim withCash As DataTable = report.SessionReportByStaff(cash, Range1, Range2, 1, cnn)
        Assert.Equal({"1 1 100.0000", "1 2 30.0000", "2 1 150.0000", "4 -1 "}, withCash.Rows.Cast(Of DataRow).Select(Function(r) $"{r("sessionid")} {r("PayTypeID")} {r("PayAmount")}"))
        ' TotalAmount takes the sign of CashMovement: session 1's out is -50 and comes before its
        ' in of 200. Shop 2's -20 is left out.
        Assert.Equal({"1 1 -1 -50.0000", "1 1 1 200.0000", "4 2 1 80.0000"}, cash.Rows.Cast(Of DataRow).Select(Function(r) $"{r("SessionID")} {r("ComputerID")} {r("CashMovement")} {r("TotalAmount")}"))
    End Sub

    <Fact>
    Public Sub ManualQRVoidsAreSummedBySession()
        Dim cnn = Sessions()
        ManualVoids()
        Dim report As New GenReports
        ' 25 by hand plus voided bill 5's 25 gives 50. The 99 not marked by hand is skipped.
        Assert.Equal(50D, report.Session_GetManualVoidQRPayment(cnn, 1, 1))
        Dim detail As DataTable = report.Session_GetManualVoidQRPaymentDetail(cnn, Range1, Range2, 1)
        ' Session 2 has only its by-hand 5, so each session gets its own sum.
        Assert.Equal({"1 1 50.0000", "2 1 5.0000"}, detail.Rows.Cast(Of DataRow).Select(Function(r) $"{r("SessionID")} {r("ComputerID")} {r("VoidQRPaymentAmount")}"))
    End Sub

    <Fact>
    Public Sub CashInOutDetailsListTheMovementsOfASession()
        Dim cnn = Sessions()
        CashInOut()
        ' Session 1, computer 1 and movement -1 leave only the out of 50, with the first name of
        ' its staff joined in.
        Dim rows As DataTable = New GenReports().CashInOutDetails(1, 1, -1, Range1, Range2, cnn)
        Assert.Single(rows.Rows)
        Assert.Equal(50D, CDec(rows.Rows(0)("TotalCashOutPrice")))
        Assert.Equal("Ann", CStr(rows.Rows(0)("StaffFirstName")))
        ' No session, computer or dates: every cash in.
        Assert.Equal({80D, 200D}, New GenReports().CashInOutDetails(0, 0, 1, "", "", cnn).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TotalCashOutPrice"))).OrderBy(Function(x) x))
    End Sub

    ' Sessions, cash in and out, and a deposit (sale mode 4) of 60 paid cash in session 2.
    Private Function SessionsWithDeposit() As MySqlConnection
        Dim cnn = Sessions()
        CashInOut()
        ' Bill 6 is built for 2024-03-02, and the update below moves it into session 2 with
        ' SaleMode 4.
        Shop.Bill(6, 1, "2024-03-02", 2, 2, 30, 1)
        Exec("UPDATE OrderTransaction SET SessionID=2, SaleMode=4 WHERE TransactionID=6")
        Return cnn
    End Function

    Private Function Summary(ByVal rows As DataTable) As IEnumerable(Of String)
        ' A null field prints as nothing, which is where the double spaces in the expected strings
        ' come from.
        Return rows.Rows.Cast(Of DataRow).Select(Function(r) $"{r("SessionID")}/{r("ComputerID")} {r("OpenStaff")} {r("PayType")} {r("PayAmount")} {r("TotalCashInOut")} {r("TotalDeposit")}")
    End Function

    <Fact>
    Public Sub SessionReportSummaryReadsTheOrderTablesWithoutASummaryTable()
        Dim cnn = SessionsWithDeposit()
        Dim report As New GenReports
        For Each range As String() In {New String() {Range1, Range2}, New String() {"", ""}}   ' no dates: every session
            ' The first column counts 3 cash payments (bills 1, 3 and 6) and 1 card payment (bill
            ' 2).
            Dim payTypes As DataTable = report.SessionReport_PayType(range(0), range(1), "1", cnn)
            Assert.Equal({"Cash 3", "Credit Card 1"}, payTypes.Rows.Cast(Of DataRow).Select(Function(r) $"{r("PayType")} {r(0)}"))
            ' Session 1's cash in/out, 200 - 50 = 150, repeats on each of its pay-type rows.
            ' Session 2's cash is 150 + 60 with a deposit of 60, and session 4 shows only its 80.
            Assert.Equal({"1/1 Ann Lee Cash 100.0000 150.0000 ", "1/1 Ann Lee Credit Card 30.0000 150.0000 ", "2/1 Ann Lee Cash 210.0000  60.0000", "4/2 Bob Kim   80.0000 "},
                         Summary(report.SessionReportSummary(range(0), range(1), 1, cnn)))
        Next
    End Sub

    <Fact>
    Public Sub SessionReportPayTypeRefreshesTheSummaryTableThatSessionReportSummaryReads()
        Dim cnn = SessionsWithDeposit()
        ' This table has the columns SessionReportSummary reads once the summary table exists.
        Exec("CREATE TABLE Summary_SessionSummary (ShopID int, SessionID int, ComputerID int, SessionDate date, OpenSessionAmount decimal(18,4), CloseSessionAmount decimal(18,4), " &
             "OpenSessionDateTime datetime, CloseSessionDateTime datetime, OpenStaffID int, OpenStaff varchar(255), CloseStaffID int, CloseStaff varchar(255), ComputerName varchar(255), " &
             "RegistrationNumber varchar(255), PayType varchar(255), IsSale int, PayTypeID int, ConvertPayTypeTo int, PayAmount decimal(18,4), TotalCashInOut decimal(18,4), TotalDeposit decimal(18,4))")
        Try
            ' A stale row of the range, replaced, and one of a later day, kept.
            Exec("INSERT INTO Summary_SessionSummary (ShopID, SessionID, ComputerID, SessionDate, PayTypeID, PayType, PayAmount) VALUES (1,1,1,'2024-03-01',1,'Cash',999),(1,9,1,'2024-03-05',1,'Cash',7)")
            Dim report As New GenReports
            ' Shop "0" takes every shop, so Bob's session 3 joins with its cash of 120 and its out
            ' of -20.
            Dim payTypes As DataTable = report.SessionReport_PayType(Range1, Range2, "0", cnn)
            Assert.Equal({"1 Cash 3", "2 Credit Card 1"}, payTypes.Rows.Cast(Of DataRow).Select(Function(r) $"{r("PayTypeID")} {r("PayType")} {r(0)}"))
            ' The 999 row is gone, replaced by rows rebuilt for the range.
            Assert.Equal({"3/2 Bob Kim Cash 120.0000 -20.0000 ", "1/1 Ann Lee Cash 100.0000 150.0000 ", "1/1 Ann Lee Credit Card 30.0000 150.0000 ", "2/1 Ann Lee Cash 210.0000  60.0000", "4/2 Bob Kim   80.0000 "},
                         Summary(report.SessionReportSummary(Range1, Range2, 0, cnn)))
            ' The row of 2024-03-05 lies outside the range, so its 7 survives the refresh.
            Assert.Equal(7D, CDec(New MySqlCommand("select SUM(PayAmount) from Summary_SessionSummary where SessionDate='2024-03-05'", cnn).ExecuteScalar()))
        Finally
            Exec("DROP TABLE Summary_SessionSummary")
        End Try
    End Sub

    <Fact>
    Public Sub ClockInOutReportAndExportListTheStaffTimes()
        Dim cnn = Sessions()
        ' Ann has days 1 to 3 with no end time on the 3rd, and Bob's day 1 in shop 2 has no end
        ' time.
        Exec("INSERT INTO StaffWorkingSession (StaffID, ProductLevelID, SessionDate, StartTime, EndTime) VALUES " &
             "(1,1,'2024-03-01','2024-03-01 09:00:00','2024-03-01 18:00:00'),(2,2,'2024-03-01','2024-03-01 08:00:00',NULL),(1,1,'2024-03-02','2024-03-02 09:30:00','2024-03-02 17:30:00'),(1,1,'2024-03-03','2024-03-03 09:00:00',NULL)")
        Dim report As New GenReports, result As New DataSet
        ' Across the calls here the account is the fourth argument of ClockInOutReport, and 0
        ' leaves staff unfiltered.
        report.ClockInOutReport(result, Range1, Range2, 0, 0, "", 1, cnn)
        ' The ColumnData table holds the headers in its first row. Its first column and the first
        ' column of each output row are skipped here.
        Assert.Equal("Shop Code|Shop Name|Staff Code|Staff Name|Date|Time In|Time Out", String.Join("|", result.Tables("ColumnData").Rows(0).ItemArray.Skip(1)))
        ' A missing end time prints "-". The row of 2024-03-03 is not listed, though Range2 names
        ' that day.
        Assert.Equal({"S1|Shop One|ST1|Ann Lee|01 March 2024|09:00:00|18:00:00", "S1|Shop One|ST1|Ann Lee|02 March 2024|09:30:00|17:30:00", "S2|Shop Two|ST2|Bob Kim|01 March 2024|08:00:00|-"},
                     result.Tables("DataOutput").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Skip(1))))
        result = New DataSet
        report.ClockInOutReport(result, "", "", 0, 0, "", 1, cnn)   ' no dates: every day
        ' Without dates all four working sessions come back, the open one of 2024-03-03 too.
        Assert.Equal(4, result.Tables("DataOutput").Rows.Count)
        Dim export As DataTable = Nothing
        ' Shop 1 in ClockInOutExport drops Bob, whose session is in shop 2.
        report.ClockInOutExport(export, Range1, Range2, 1, 0, "", cnn)
        Assert.Equal({"ST1 2024-03-01 09:00 18:00", "ST1 2024-03-02 09:30 17:30"}, export.Rows.Cast(Of DataRow).Select(Function(r) $"{r("StaffCode")} {CDate(r("SessionDate")):yyyy-MM-dd} {CDate(r("ClockInTime")):HH:mm} {CDate(r("ClockOutTime")):HH:mm}"))
        ' Account 7 holds Bob only.
        Exec("INSERT INTO StaffExtData (StaffID, AccountID) VALUES (1,8),(2,7)")
        result = New DataSet
        report.ClockInOutReport(result, Range1, Range2, 0, 7, "", 1, cnn)
        ' Account 7 keeps only Bob's open session.
        Assert.Equal({"S2|Shop Two|ST2|Bob Kim|01 March 2024|08:00:00|-"}, result.Tables("DataOutput").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Skip(1))))
        report.ClockInOutExport(export, Range1, Range2, 0, 7, "", cnn)
        ' ClockInOutExport filters by account the same way, giving only ST2.
        Assert.Equal({"ST2"}, export.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("StaffCode"))))
    End Sub

    <Fact>
    Public Sub OrderStaffReportSumsTheProductsEachStaffOrdered()
        Dim cnn = Sessions()
        ' Bills 1 and 3 go to staff 1, and bills 2 and 4 to staff 2.
        Exec("UPDATE OrderDetail SET OrderStaffID=IF(TransactionID IN (1,3),1,2)")
        Dim report As New GenReports
        ' Ann has 2 + 3 Fried Rice for 250. Bob has Green Tea 1 + 4 for 30 + 120 = 150, so shop
        ' 2's bill 4 counts in this call.
        Assert.Equal({"ST1 Ann Lee P1 Fried Rice 5.0000 250.0000", "ST2 Bob Kim P2 Green Tea 5.0000 150.0000"},
                     report.OrderStaffReport(1, 0, "", Range1, Range2, 0, cnn).Rows.Cast(Of DataRow).Select(Function(r) $"{r("StaffCode")} {r("OrderStaffName")} {r("ProductCode")} {r("ProductName")} {r("TotalQty")} {r("TotalSale")}"))
        ' With these arguments, and "G2" as it stands, only Bob's Green Tea of 30 from bill 2
        ' remains.
        Assert.Equal({"ST2 30.0000"}, report.OrderStaffReport(1, 1, "G2", Range1, Range2, 1, cnn).Rows.Cast(Of DataRow).Select(Function(r) $"{r("StaffCode")} {r("TotalSale")}"))
    End Sub
End Class
