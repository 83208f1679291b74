Imports ReportModule

' Bill-level and audit reports of GenReports: void bills, full tax invoices, reservations, the VAT
' report, deleted items and reprints, search by table and order number, the order history, the
' monthly financial report and the transfer log. Shop.TwoDaysTwoShops gives the bills.
Public Class GenReportsBillTests
    ''' <summary>
    ''' Both bounds are SQL date literals with their quotes, passed to the report methods as they
    ''' stand. The period covers 2024-03-01 to 2024-03-03, so rows dated 2024-03-05 in several cases
    ''' fall outside it. Calls that pass "" for both bounds instead expect rows of any date.
    ''' </summary>
    Private Const Start As String = "'2024-03-01'", Finish As String = "'2024-03-03'"

    ''' <summary>
    ''' Sums one column over the rows that a DataTable.Select filter expression picks. The default
    ''' empty filter selects every row. DBNull cells are skipped so that CDbl never sees them, which
    ''' means a column holding only nulls sums to 0.
    ''' </summary>
    Private Shared Function Total(ByVal dt As DataTable, ByVal column As String, Optional ByVal filter As String = "") As Double
        Dim sum As Double
        For Each row As DataRow In dt.Select(filter)
            If Not IsDBNull(row(column)) Then sum += CDbl(row(column))
        Next
        Return sum
    End Function

    ' Each expected text is "Column:value|value|...", the column's values in row order.
    Private Shared Sub Columns(ByVal dt As DataTable, ByVal ParamArray expected() As String)
        For Each e As String In expected
            ' The column name is the text before the first colon only, because values may hold
            ' colons themselves. For example, "LinkRef:1:1:3:2024|1:2:3:2024" gives the column
            ' LinkRef.
            Dim column As String = e.Substring(0, e.IndexOf(":"c))
            ' The whole "Column:v1|v2" text is rebuilt and compared at once. A wrong value, a
            ' wrong order or an extra or missing row therefore all fail, and the message shows
            ' both complete lists side by side.
            Assert.Equal(e, column & ":" & Texts(dt, column))
        Next
    End Sub

    Private Shared Function Texts(ByVal dt As DataTable, ByVal column As String) As String
        ' DBNull.ToString gives "", so a null cell shows as an empty segment, as in
        ' "TotalBill:1|1|". Decimal values print with the scale the report returns, which is why
        ' expectations read "130.0000".
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r(column).ToString()))
    End Function

    ' Bills 2 (shop 1, 2024-03-01, 30), 3 (shop 1, 2024-03-02, 150) and 4 (shop 2, 120) voided.
    Private Shared Function VoidThree() As MySql.Data.MySqlClient.MySqlConnection
        ' Each caller starts from an emptied database, so the bills below are the only data
        ' present.
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' TransactionStatusID 8 is the value these cases use to mark a bill void. Bill 4 belongs
        ' to shop 2, so single-shop reports of shop 1 must leave it out.
        Exec("UPDATE OrderTransaction SET TransactionStatusID=8, VoidStaffID=1, VoidReason='Wrong' WHERE TransactionID IN (2,3,4)")
        Return cnn
    End Function

    <Fact>
    Public Sub VoidBillsOfOneShopWithStaffReasonAndPayments()
        Dim cnn = VoidThree()
        ' Bill 2 gets two reasons under function 22, and bill 3 gets one under function 5. The
        ' expectations below join bill 2's reasons as "Customer left,Cold" yet leave bill 3's text
        ' null, so the function-5 reason is not shown.
        Exec("INSERT INTO ReasonText (ReasonID, ReasonText) VALUES (1,'Customer left'),(2,'Cold')",
             "INSERT INTO ReasonOrderDetail (TransactionID, ComputerID, ReasonID, FrontFunctionID) VALUES (2,1,1,22),(2,1,2,22),(3,1,1,5)")
        Dim pay As DataTable = Nothing
        ' The pay argument is filled by the call and read afterwards. Shop "1" keeps bills 2 and
        ' 3, which gives 30 + 150 = 180.
        Dim dt = New GenReports().VoidBillReports(1, Start, Finish, "1", 0, 0, 1, False, pay, cnn)
        Assert.Equal("2|3", Texts(dt, "TransactionID"))
        Assert.Equal(180, Total(dt, "ReceiptPayPrice"))
        Assert.Equal("Ann Lee", CStr(dt.Rows(1)("VoidStaffName")))
        Assert.Equal("Customer left,Cold", CStr(dt.Rows(0)("VoidReasonText")))
        Assert.True(IsDBNull(dt.Rows(1)("VoidReasonText")))
        ' The payment rows add up to the same 180 as the bills, so the pay table covers exactly
        ' the listed voids.
        Assert.Equal("Credit Card|Cash", Texts(pay, "PayType"))
        Assert.Equal(180, Total(pay, "Amount"))
        ' The void report of QR payments keeps the voids paid through the EDC, with their reference.
        Exec("UPDATE PayDetail SET IsFromEDC=13 WHERE TransactionID IN (3,4)",
             "INSERT INTO EDC_PaymentInfo (TransactionID, ComputerID, PayDetailID, EDC_ReferenceNo, EDC_CreditCardNo, PaymentAmount) VALUES (3,1,0,'QR3','ACC3',150),(4,1,1,'QR4','ACC4',120)")
        dt = New GenReports().VoidBillReports(1, Start, Finish, "1", 0, 0, 1, True, pay, cnn)
        Assert.Equal("3", Texts(dt, "TransactionID"))
        Assert.Equal("QR3/ACC3", CStr(dt.Rows(0)("EDC_TransID")) & "/" & CStr(dt.Rows(0)("EDC_BankAccount")))
    End Sub

    <Fact>
    Public Sub VoidBillsOfAllShopsAreSummedByShopAndDay()
        Dim cnn = VoidThree()
        Dim report As New GenReports
        ' A list holding 0 counts as every shop. "1,2,10" contains the digit 0 inside 10 yet
        ' returns False, so the check reads whole list items rather than searching the text.
        Assert.True(report.CheckAllShop("2,0", cnn))
        Assert.False(report.CheckAllShop("1,2,10", cnn))
        Call New ReportV6().CheckConfigReport(1, cnn)
        Dim pay As DataTable = Nothing
        ' Shop "0" groups the voids by shop and day instead of listing bills. The view is sorted
        ' here because the assertions need a fixed order: shop 1 on day one (30), shop 1 on day
        ' two (150), then shop 2 (120).
        Dim dt = report.VoidBillReports(1, Start, Finish, "0", 0, 0, 1, False, pay, cnn)
        dt.DefaultView.Sort = "ShopID, DateValue"
        Dim rows = dt.DefaultView.ToTable()
        Columns(rows, "ShopName:Shop One|Shop One|Shop Two", "SalePrice:30.0000|150.0000|120.0000")
        ' In this all-shop form the pay table is returned empty.
        Assert.Equal(0, pay.Rows.Count)
    End Sub

    <Fact>
    Public Sub FullTaxInvoicesOfOneShopIncludeCreditMoneyBills()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Invoice 3 is shop 2 and invoice 4 is dated 2024-03-05, so only invoices 1, 2 and 5 fall
        ' in the period. Invoice 5 refers to document type 33 and bill 10, which PayByCreditMoney
        ' ties to bill 2's receipt 2.
        Exec("INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) VALUES (9,0,1,1,'F'),(33,0,1,1,'CM')",
             "INSERT INTO OrderTransactionFullTaxInvoice (FullTaxInvoiceID, FullTaxInvoiceComputerID, TransactionID, ComputerID, ShopID, DocType, RefDocType, ReceiptID, ReceiptMonth, ReceiptYear, InvoiceName, InvoiceDate, TotalSalePrice, ServiceCharge, TransactionVAT, InvoiceTaxID) VALUES " &
             "(1,1,1,1,1,9,8,1,3,2024,'Acme','2024-03-01',93.46,0,6.54,'T1'),(2,1,3,1,1,9,8,2,3,2024,'Bolt','2024-03-02',140.19,0,9.81,'T2')," &
             "(3,1,4,1,2,9,8,3,3,2024,'Other shop','2024-03-01',120,0,0,'T3'),(4,1,1,1,1,9,8,4,3,2024,'Late','2024-03-05',100,0,0,'T4'),(5,1,10,1,1,9,33,5,3,2024,'Credit','2024-03-02',30,0,0,'T5')",
             "INSERT INTO PayByCreditMoney (TransactionID, ComputerID, ShopID, CMTransactionID, CMComputerID, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (2,1,1,10,1,2,3,2024)")
        Dim report As New GenReports
        Dim dt = report.FullTaxReports(Start, Finish, 1, 1, cnn)
        Assert.Equal("Acme|Bolt|Credit", Texts(dt, "InvoiceName"))
        ' 280 is 100 + 150 + 30. This matches each kept invoice's TotalSalePrice plus
        ' ServiceCharge plus TransactionVAT, for example 93.46 + 0 + 6.54 = 100.
        Assert.Equal(280, Total(dt, "PaymentAmount"))
        Assert.Equal("CM", CStr(dt.Rows(2)("RefDocumentTypeHeader")))
        ' The reference receipt 2 comes from the PayByCreditMoney row of bill 2, the bill paid by
        ' credit money.
        Assert.Equal(2, CInt(dt.Rows(2)("RefReceiptID")))
        Dim dtNew = report.FullTaxReportsNew(Start, Finish, 1, 1, cnn)
        Assert.Equal("T1|T2|T5", Texts(dtNew, "InvoiceTaxID"))
        ' With empty dates and shop 0, all five invoices return, including the other shop's and
        ' the late one.
        Assert.Equal(5, report.FullTaxReports("", "", 0, 1, cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub CancelledReservationsOfOneShop()
        Dim cnn = Db.Fresh()
        Shop.Seed()
        ' Staff 1, Ann Lee, comes from the seed; Bo Kim is added here. Only status-4 rows are
        ' expected: reservation 3 (status 2) is dropped, and reservation 4 has ProductLevelID 2,
        ' the other shop.
        Exec("INSERT INTO Staffs (StaffID, StaffFirstName, StaffLastName) VALUES (2,'Bo','Kim')",
             "INSERT INTO ReserveDetail (ReserveID, ProductLevelID, ReserveDate, ReserveStatusID, ReferenceID, ReferenceMonth, ReferenceYear, ReserveFirstName, ReserveLastName, InsertStaffID, CancelStaffID) VALUES " &
             "(1,1,'2024-03-02',4,2,3,2024,'Tom','Wu',1,2),(2,1,'2024-03-01',4,1,3,2024,'Sue','Ng',2,1),(3,1,'2024-03-01',2,3,3,2024,'Kept','Booking',1,0),(4,2,'2024-03-01',4,4,3,2024,'Other','Shop',1,1)")
        Dim dt = New GenReports().CancelReservationReports(Start, Finish, 1, 1, cnn)
        ' Rows come earliest reservation date first, so Sue Ng (03-01) precedes Tom Wu (03-02),
        ' each with their own insert and cancel staff.
        Columns(dt, "ReserveName:Sue Ng|Tom Wu", "InsertStaffName:Bo Kim|Ann Lee", "CancelStaffName:Ann Lee|Bo Kim")
        ' Without dates or a shop, all three status-4 reservations are listed.
        Assert.Equal(3, New GenReports().CancelReservationReports("", "", 0, 1, cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub SaleVATOfOneShopByDay()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Splits each bill into 7% VAT and the VAT-able rest, so the day totals below can be
        ' checked as fractions of 107.
        Exec("UPDATE OrderTransaction SET TransactionVAT=ReceiptPayPrice*7/107, TransactionVATable=ReceiptPayPrice*100/107")
        Dim dt = New GenReports().SaleVATReports(Start, Finish, 1, 1, 0, cnn)
        ' One row per day: day one spans receipts 1 to 2 (bills 1 and 2), and day two holds
        ' receipt 3 alone. The VAT-able sum of day one is (100 + 30) × 100 / 107.
        Columns(dt, "LinkRef:1:1:3:2024|1:2:3:2024", "ReceiptID:1|3", "MaxReceiptID:2|3")
        Assert.Equal(130 * 100 / 107, CDbl(dt.Rows(0)("TransactionVatable")), 3)
        Assert.Equal(150 * 7 / 107, CDbl(dt.Rows(1)("TransactionVAT")), 3)
        Assert.Equal("R", CStr(dt.Rows(0)("DocumentTypeHeader")))
        ' With shop 0, this six-argument form still returns the same two LinkRef rows as shop 1.
        Assert.Equal("1:1:3:2024|1:2:3:2024", Texts(New GenReports().SaleVATReports(Start, Finish, 0, 1, 0, cnn), "LinkRef"))
    End Sub

    <Fact>
    Public Sub SaleVATOfAllShopsLeavesOutFullTaxBillsAndListsVoids()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Adds bill 5, which the expectation below shows as Shop Two's only counted bill, at 50.
        Shop.Bill(5, 2, "2024-03-02", 1, 1, 50, 1)
        Exec("UPDATE OrderTransaction SET TransactionVATable=ReceiptPayPrice",
             "UPDATE OrderTransaction SET TransactionStatusID=8 WHERE TransactionID=2",
             "INSERT INTO OrderFullTaxInvoiceLink (TransactionID, ComputerID, FullTaxInvoiceID, FullTaxInvoiceComputerID, FullTaxStatus) VALUES (4,1,1,1,2)")
        Dim voids As DataTable = Nothing
        Dim dt = New GenReports().SaleVATReports("'2024-03-01'", Finish, 0, 1, 0, 1, True, True, voids, cnn)
        ' Shop One's 250 is 100 + 150, leaving out void bill 2's 30 while still spanning receipts
        ' 1 to 3. Shop Two drops bill 4, linked to a full tax invoice with status 2, and keeps
        ' bill 5.
        Columns(dt, "ShopName:Shop One|Shop Two", "TransactionVatable:250.0000|50.0000", "ReceiptID:1|5", "MaxReceiptID:3|5")
        ' The voids argument is filled with the void bill's receipt 2.
        Assert.Equal("2", Texts(voids, "ReceiptID"))
        Assert.Equal("R", CStr(voids.Rows(0)("DocumentTypeHeader")))
        ' A header row for LangID 2 only. Calling with language 2 then shows "RE" where language 1
        ' showed "R".
        Exec("INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader) VALUES (8,0,1,2,'Receipt','RE')")
        Call New GenReports().SaleVATReports("'2024-03-01'", Finish, 0, 2, 0, 1, True, True, voids, cnn)
        Assert.Equal("RE", CStr(voids.Rows(0)("DocumentTypeHeader")))
    End Sub

    ' A shop that does not pick its receipts (no property 30) gives every day and every bill's
    ' receipt number, whatever bills were picked.
    <Fact>
    Public Sub SaleVATOfPickedBillsByDay()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Bills 1 and 4 are picked with receipts 11 and 14. With no property 30 for shop 1, the
        ' picks are ignored, so the day totals stay 130 and 150 with their recorded receipts, and
        ' VAT is a tenth of each.
        Exec("UPDATE OrderTransaction SET TransactionVATable=ReceiptPayPrice, TransactionVAT=ReceiptPayPrice/10",
             "INSERT INTO PickTransactionDetail (TransactionID, ComputerID, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (1,1,11,3,2024),(4,1,14,3,2024)")
        Dim dt = New GenReports().SaleVATReports_A(Start, Finish, 1, 1, 0, cnn)
        Columns(dt, "TransactionVatable:130.0000|150.0000", "TransactionVAT:13.0000|15.0000", "ReceiptID:1|3", "MaxReceiptID:2|3")
        ' A shop that picks its receipts (property 30) shows its picked bills with their picked numbers.
        Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,30,1,2)")
        Columns(New GenReports().SaleVATReports_A(Start, Finish, 1, 1, 0, cnn), "TransactionVatable:100.0000", "ReceiptID:11", "MaxReceiptID:11")
    End Sub

    ' With front system type 1 both VAT reports go by day and computer, with its registration; a
    ' shop that picks its receipts (property 30) shows the picked receipt numbers in the second.
    <Fact>
    Public Sub SaleVATOfRegisteredComputersByDay()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' With FrontSystemType 1 the rows carry computer 1's RegistrationNumber. Bills 1 to 3 are
        ' picked as receipts 11 to 13, so the picking form shows day one as 11–12 and day two as
        ' 13.
        Exec("UPDATE Property SET FrontSystemType=1", "UPDATE OrderTransaction SET TransactionVATable=ReceiptPayPrice",
             "INSERT INTO ComputerName (ComputerID, RegistrationNumber) VALUES (1,'REG-1')",
             "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,30,1,2)",
             "INSERT INTO PickTransactionDetail (TransactionID, ComputerID, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (1,1,11,3,2024),(2,1,12,3,2024),(3,1,13,3,2024)")
        Dim report As New GenReports
        ' LinkRef gains a segment here compared with the plain form, because rows now go by day
        ' and computer.
        Columns(report.SaleVATReports(Start, Finish, 1, 1, 0, cnn), "LinkRef:1:1:1:3:2024|1:1:2:3:2024", "RegistrationNumber:REG-1|REG-1", "TransactionVatable:130.0000|150.0000")
        Columns(report.SaleVATReports_A(Start, Finish, 1, 1, 0, cnn), "ReceiptID:11|13", "MaxReceiptID:12|13", "RegistrationNumber:REG-1|REG-1", "TransactionVatable:130.0000|150.0000")
        ' Every shop: each shop's computer with its receipts of the whole period.
        Columns(report.SaleVATReports(Start, Finish, 0, 1, 0, 1, False, cnn), "LinkRef:1:1|2:1", "ReceiptID:1|4", "MaxReceiptID:3|4")
        ' Bills kept in the shop copy tables: shop 2 (no picking) and shop 1 (picks) read them there.
        Try
            ' Each shop's bills move to its own copy table and the main table is emptied, so the
            ' results can only come from the copy tables. Shop 2 shows its recorded receipt 4, and
            ' shop 1 still shows its picked numbers.
            Exec("UPDATE Property SET ImportDataToCopyTable=1", "CREATE TABLE OrderTransaction0001 LIKE OrderTransaction", "CREATE TABLE OrderTransaction0002 LIKE OrderTransaction",
                 "INSERT INTO OrderTransaction0001 SELECT * FROM OrderTransaction WHERE ShopID=1", "INSERT INTO OrderTransaction0002 SELECT * FROM OrderTransaction WHERE ShopID=2", "DELETE FROM OrderTransaction")
            Columns(report.SaleVATReports_A(Start, Finish, 2, 1, 0, cnn), "ReceiptID:4", "MaxReceiptID:4", "TransactionVatable:120.0000")
            Columns(report.SaleVATReports_A(Start, Finish, 1, 1, 0, cnn), "ReceiptID:11|13", "MaxReceiptID:12|13", "TransactionVatable:130.0000|150.0000")
        Finally
            ' Db.Fresh empties tables but creates the schema only once per run. If these tables
            ' were not dropped, they would outlive this case, and the next CREATE TABLE of the
            ' same name would fail.
            Exec("DROP TABLE IF EXISTS OrderTransaction0001, OrderTransaction0002")
        End Try
    End Sub

    <Fact>
    Public Sub DeletedItemsOfOneShop()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Rows 1 and 2 are shop 1's under functions 1 and 7. Row 3 is bill 1 under function 2, and
        ' row 4 is bill 4 of shop 2.
        Exec("INSERT INTO HistoryOfChangeDetailSubmitOrder (HistoryID, TransactionID, ComputerID, TableID, ProductID, ProductName, OrderAmount, ChangeAmount, ProductPrice, StaffID, ChangeDateTime, ChangeComputerID, FrontFunctionID) VALUES " &
             "(1,1,1,0,1,'Fried Rice',3,1,50,1,'2024-03-01 10:20:00',1,1),(2,3,1,0,2,'Green Tea',2,2,30,1,'2024-03-02 10:20:00',1,7),(3,1,1,0,2,'Green Tea',1,1,30,1,'2024-03-01 10:30:00',1,2),(4,4,1,0,2,'Green Tea',5,1,30,1,'2024-03-01 10:20:00',1,1)")
        Dim dt = New GenReports().DelProductReports(1, Start, Finish, 1, 0, 0, 1, cnn)
        Assert.Equal("Fried Rice|Green Tea", Texts(dt, "ProductName"))
        ' A total of 3 can only be Fried Rice's 1 plus bill 3's 2. That means row 3 (function 2)
        ' and shop 2's row are not counted.
        Assert.Equal(3, Total(dt, "ChangeAmount"))
        Assert.Equal("Ann Lee", CStr(dt.Rows(1)("DelStaffName")))
        Assert.Equal("R", CStr(dt.Rows(0)("DocumentTypeHeader")))
        ' Without dates or a shop, three of the four rows are listed.
        Assert.Equal(3, New GenReports().DelProductReports(1, "", "", 0, 0, 0, 1, cnn).Rows.Count)
    End Sub

    ' Bill 1 printed three times, bill 2 once (not a reprint), bill 3 copied once, bill 4 (shop 2) twice.
    Private Shared Function Prints() As MySql.Data.MySqlClient.MySqlConnection
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Bill 1's prints are inserted out of time order (10:50, 10:46, 11:00), which lets
        ' PrintBillDetail's ordering be checked.
        Exec("INSERT INTO HistoryOfPrintBillDetail (TransactionID, ComputerID, PrintStaffID, PrintDateTime, FrontFunctionID) VALUES " &
             "(1,1,1,'2024-03-01 10:50:00',3),(1,1,1,'2024-03-01 10:46:00',3),(1,1,1,'2024-03-01 11:00:00',3),(2,1,1,'2024-03-01 10:50:00',3)," &
             "(3,1,1,'2024-03-02 11:00:00',5),(4,1,1,'2024-03-01 11:00:00',3),(4,1,1,'2024-03-01 11:10:00',3)")
        Return cnn
    End Function

    <Fact>
    Public Sub ReprintedBillsOfOneShopAreCounted()
        Dim cnn = Prints()
        Dim dt = New GenReports().PrintBillReports(1, Start, Finish, 1, 0, 0, 1, cnn)
        ' Bill 2, printed once under function 3, is absent, while bill 3's single print under
        ' function 5 counts. Bill 1's three prints give NumPrint 3.
        Columns(dt, "TransactionID:1|3", "NumPrint:3|1", "FrontFunctionID:3|5")
        Assert.Equal("Ann Lee", CStr(dt.Rows(0)("PrintStaffName")))
        ' Shop 0 adds bill 4 of shop 2, which was printed twice.
        Assert.Equal("1|3|4", Texts(New GenReports().PrintBillReports(1, Start, Finish, 0, 0, 0, 1, cnn), "TransactionID"))
    End Sub

    <Fact>
    Public Sub PrintsOfOneBillInTimeOrder()
        Dim cnn = Prints()
        Dim dt = New GenReports().PrintBillDetail(1, 1, cnn)
        Assert.Equal(3, dt.Rows.Count)
        ' The 10:46 print comes first although it was inserted second, so the detail rows are in
        ' time order.
        Assert.Equal(New DateTime(2024, 3, 1, 10, 46, 0), CDate(dt.Rows(0)("PrintDateTime")))
        Assert.Equal("Ann Lee", CStr(dt.Rows(2)("PrintStaffName")))
    End Sub

    <Fact>
    Public Sub BillsOfOneTableWithTheirOrderNumbers()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        Exec("INSERT INTO TableNo (TableID, TableName) VALUES (1,'T1'),(2,'T2')",
             "UPDATE OrderTransaction SET TableID=IF(TransactionID=2,2,1)",
             "INSERT INTO OrderBookRecord (TransactionID, ComputerID, OrderDetailID, OrderBookNo, OrderNumber) VALUES (1,1,1,'A',5),(1,1,1,NULL,7),(2,1,1,'B',9)")
        Dim report As New GenReports
        ' Only shop 1's table-1 bills, 1 and 3, are found; bill 2 at table 2 is not.
        Dim raw = report.SearchReportByTable("", Start, Finish, 1, 1, 1, cnn)
        Assert.Equal("1|3", Texts(raw, "TransactionID"))
        Dim dt = report.CreateSearchTableReportDataTable(raw, 1, cnn)
        ' The null book number shows as "/7" before "A/5". Bill 3 has no order-book rows, so its
        ' list is empty.
        Columns(dt, "TotalSale:100.00|150.00", "TableName:T1|T1", "OrderNoList:/7, A/5|")
        ' The link text matches header R, 2403 and receipt 3 padded to six digits.
        Assert.Contains(">R2403/000003</a>", dt.Rows(1)("ReceiptNumber").ToString())
        Assert.Equal("Ann Lee", CStr(dt.Rows(0)("OpenBy")))
        ' A void document type stored without a header still lists the bills.
        Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        ' A null header on type 35 still lets both rows through, rather than dropping them.
        Assert.Equal(2, report.CreateSearchTableReportDataTable(raw, 1, cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub OrderLinesFoundByOrderNumber()
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Adds a second line to bill 1: Green Tea at 30, discounted to a sale price of 25. Bill
        ' 1's two lines share book A number 5, while bill 3's line is A/6.
        Exec("INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, RetailPrice) VALUES (2,1,1,2,1,30)",
             "INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, TotalPrice, TotalRetailPrice, SalePrice) VALUES (2,1,1,30,30,25)",
             "UPDATE OrderDetail SET OrderStaffID=1, SubmitOrderDateTime='2024-03-01 10:20:00'",
             "INSERT INTO OrderBookRecord (TransactionID, ComputerID, OrderDetailID, OrderBookNo, OrderNumber) VALUES (1,1,1,'A',5),(1,1,2,'A',5),(3,1,1,'A',6)")
        Dim report As New GenReports
        Dim raw = report.SearchOrderNumberReport("", Start, Finish, 1, "A", "5", 1, cnn)
        Dim dt = report.CreateSearchOrderNumberReportDataTable(raw, 1, cnn)
        ' Searching A/5 returns both lines of bill 1. The discount is 30 − 25 = 5, and Fried
        ' Rice's sale of 100 at 50 each is two units.
        Columns(dt, "ProductName:Fried Rice|Green Tea", "OrderNumber:#A/5|#A/5", "PricePerUnit:50.00|30.00", "DiscountPrice:0.00|5.00", "SalePrice:100.00|25.00", "OrderStaffCode:ST1|ST1")
        ' Empty book and number return all four order lines in the period.
        Assert.Equal(4, report.SearchOrderNumberReport("", Start, Finish, 1, "", "", 1, cnn).Rows.Count)

        ' A line of a set type below 0 has ** after its name.
        Exec("UPDATE OrderDetail SET ProductSetType=-4 WHERE TransactionID=1 AND OrderDetailID=2")
        Columns(report.CreateSearchOrderNumberReportDataTable(report.SearchOrderNumberReport("", Start, Finish, 1, "A", "5", 1, cnn), 1, cnn), "ProductName:Fried Rice|Green Tea**")
        ' A void document type stored without a header still lists the lines.
        Exec("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE DocumentTypeID=35")
        ' Reuses the raw rows found before the header was cleared, so only the formatting step
        ' meets the null header.
        Assert.Equal(2, report.CreateSearchOrderNumberReportDataTable(raw, 1, cnn).Rows.Count)
    End Sub

    ' On 2024-03-01 bill 1 moves from table 1 to table 3 and moves one Fried Rice (of two, 50 each)
    ' to bill 2 on table 2; on 2024-03-02 one of three Fried Rice is deleted from bill 3. Shop 2
    ' deletes one Green Tea from bill 4.
    Private Shared Function History() As MySql.Data.MySqlClient.MySqlConnection
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        ' Move table: bill 1 goes from T1 to T3 at 10:20. Move order: one of two Fried Rice at 50
        ' leaves bill 1 for bill 2 at T2 at 10:30, ordered at 10:16:30. Delete: bill 3, ordered
        ' 10:20, loses one of three Fried Rice at 10:30.
        Exec("INSERT INTO TableNo (TableID, TableName) VALUES (1,'T1'),(2,'T2'),(3,'T3')",
             "UPDATE OrderTransaction SET TableID=IF(TransactionID=2,2,1)",
             "INSERT INTO FrontFunctionDescription (FrontFunctionID, FrontFunctionCode, Description, Description_TH, DisplayInReport) VALUES (1,'DEL','Delete order','Delete TH',1),(8,'MVT','Move table','Move table TH',1),(10,'MVO','Move order','Move order TH',1)",
             "INSERT INTO HistoryOfMoveTable (HistoryID, TransactionID, ComputerID, TableID, ToTransactionID, ToComputerID, ToTableID, MoveStaffID, MoveDateTime, FrontFunctionID) VALUES (1,1,1,1,1,1,3,1,'2024-03-01 10:20:00',8)",
             "INSERT INTO HistoryOfMoveOrderDetail (HistoryID, TransactionID, ComputerID, OrderDetailID, TableID, ProductID, OrderAmount, ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveDateTime, MoveComputerID, FrontFunctionID, ProductPrice, OrderDateTime, ToTransactionOriginalAmount) VALUES " &
             "(1,1,1,1,1,1,2,2,1,2,1,1,'2024-03-01 10:30:00',1,10,50,'2024-03-01 10:16:30',0)",
             "INSERT INTO HistoryOfChangeDetailSubmitOrder (HistoryID, TransactionID, ComputerID, TableID, ProductID, ProductName, OrderAmount, ChangeAmount, ProductPrice, StaffID, ChangeDateTime, ChangeComputerID, FrontFunctionID, OrderDateTime) VALUES " &
             "(1,3,1,1,1,'Fried Rice',3,1,50,1,'2024-03-02 10:30:00',1,1,'2024-03-02 10:20:00'),(2,4,1,1,2,'Green Tea',4,1,30,1,'2024-03-01 10:30:00',1,1,'2024-03-01 10:20:00')")
        Return cnn
    End Function

    <Fact>
    Public Sub HistoryOfOrderListsMovedTablesMovedAndDeletedOrders()
        Dim cnn = History()
        Dim report As New GenReports
        ' Only shop 1's three events are listed: move table, move order and delete. The delete row
        ' has no target table, so ToTableName is empty.
        Dim raw = report.CreateHistoryOfOrderReport(cnn, 1, Start, Finish, 1, 7, True, True, True, 1)
        Columns(raw, "FrontFunctionID:8|10|1", "TableName:T1|T1|T1", "ToTableName:T3|T2|")
        Assert.Equal("Fried Rice", CStr(raw.Rows(1)("ProductName")))
        Assert.Equal(50, CDbl(raw.Rows(1)("ProductPrice")))
        Dim dt = report.CreateHistoryOrderReportDataTable(raw, 1, 1, cnn)
        ' Each day gets a heading row, and the move-table row shows "-". AfterMoveAmount is 2 − 1
        ' and 3 − 1. DiffMinute is 10:30:00 − 10:16:30 = 13:30 for the move and 10:30 − 10:20 = 10
        ' for the delete, the latter shown with no seconds.
        Columns(dt, "ProductName:01 March 2024|-|Fried Rice|02 March 2024|Fried Rice", "TotalMoveAmountPrice:||50.00||50.00", "AfterMoveAmount:||1||2", "DiffMinute:||13:30||10")
        Assert.Contains(">#R/2</a>", dt.Rows(2)("MoveToReference").ToString())
        Assert.Equal("Move order", CStr(dt.Rows(2)("OperationDesp")))

        ' One Fried Rice of bill 3 at T1 moved to bill 5, at no table.
        Shop.Bill(5, 1, "2024-03-02", 2, 1, 30, 1)
        ' A move to bill 5 with ToTableID 0 is still listed. It comes fourth, with target 5, while
        ' the delete row carries target 0.
        Exec("INSERT INTO HistoryOfMoveOrderDetail (HistoryID, TransactionID, ComputerID, OrderDetailID, TableID, ProductID, OrderAmount, ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveDateTime, MoveComputerID, FrontFunctionID, ProductPrice, OrderDateTime, ToTransactionOriginalAmount) VALUES " &
             "(2,3,1,1,1,1,3,5,1,0,1,1,'2024-03-02 10:40:00',1,10,50,'2024-03-02 10:20:00',0)")
        Columns(report.CreateHistoryOfOrderReport(cnn, 1, Start, Finish, 1, 7, True, True, True, 1), "FrontFunctionID:8|10|1|10", "ToTransactionID:1|2|0|5")
    End Sub

    <Fact>
    Public Sub HistoryOfOrderWithChangeCombineDetailAddsPayTypesAndDaySums()
        Dim cnn = History()
        ' Property 127 for shop 1 has the text '1|0', and the first flag reads True from it.
        ' DisplayName becomes "<PayType> pay" so the expected names show they come from that
        ' column.
        Exec("INSERT INTO ProgramProperty (ProgramTypeID, PropertyID) VALUES (1,127)",
             "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (1,127,1,1,'1|0')",
             "UPDATE PayType SET DisplayName=CONCAT(PayType,' pay')")
        Dim report As New GenReports
        Dim flags() As Boolean = Nothing
        Assert.True(report.ShowDetailForChangeCombineInHistoryOfOrderReport(cnn, "1", flags))
        Assert.True(flags(0))
        ' Shop "2" has no property value, so the check returns False.
        Assert.False(report.ShowDetailForChangeCombineInHistoryOfOrderReport(cnn, "2"))
        Dim display As Boolean, types() As Boolean = Nothing
        ' The extra arguments are filled by the call with the display switch and the pay-type
        ' flags, and are then handed to the formatting step.
        Dim raw = report.CreateHistoryOfOrderReport(cnn, 1, Start, Finish, 1, 7, True, True, True, 1, display, types)
        Assert.True(display)
        Assert.True(types(0))
        ' The delete row has no target bill, so its ToPayTypeName is empty.
        Columns(raw, "FrontFunctionID:8|10|1", "ToPayTypeName:Cash pay|Credit Card pay|")
        Dim dt = report.CreateHistoryOrderReportDataTable(raw, display, types, 1, 1, cnn)
        Dim labels = Texts(dt, "ProductName")
        ' In this mode a day's rows end with a sum-label row and the whole table with a
        ' grand-total label. The move-table row is blank instead of "-".
        Assert.Equal("01 March 2024||Fried Rice|รวมจำนวน|02 March 2024|Fried Rice|รวมจำนวน|รวมจำนวนทั้งหมด", labels)
        ' Day one's moved amounts are 0 and 1, summing to 1. Day two's delete is 1, and the grand
        ' total is 2. After-move prices are 1 × 50 on day one and 2 × 50 on day two, so the grand
        ' total is 50 + 100 = 150.
        Columns(dt, "MoveAmount:|0|1|1||1|1|2", "TotalMoveAmountPrice:||50.00|50.00||50.00|50.00|100.00", "TotalAfterMoveAmountPrice:||50.00|50.00||100.00|100.00|150.00")
        Assert.Equal("Cash pay", CStr(dt.Rows(2)("FromPayTypeName")))
        ' Function 2 shows the order amount, 3, first, and the day's sum adds that amount.
        Exec("INSERT INTO FrontFunctionDescription (FrontFunctionID, FrontFunctionCode, Description, DisplayInReport) VALUES (2,'CHG','Change order',1)",
             "UPDATE HistoryOfChangeDetailSubmitOrder SET FrontFunctionID=2 WHERE HistoryID=1")
        raw = report.CreateHistoryOfOrderReport(cnn, 1, Start, Finish, 1, 7, True, True, True, 1, display, types)
        ' Under function 2 the delete row shows its order amount, 3, so day two sums to 3 and the
        ' grand total to 1 + 3 = 4.
        Columns(report.CreateHistoryOrderReportDataTable(raw, display, types, 1, 1, cnn), "MoveAmount:|0|1|1||3|3|4")
    End Sub

    <Fact>
    Public Sub AllHistoryOfOrderCountsEachFunctionPerShop()
        Dim cnn = History()
        Dim report As New GenReports
        Dim shops As DataTable = Nothing, columns As DataTable = Nothing
        ' Fills shops and columns as well: one column per listed function, named by its
        ' description, and one row per shop in the list.
        Dim dt = report.CreateAllHistoryOfOrderReport(cnn, "1,2", Start, Finish, 1, 7, True, True, True, 1, True, shops, columns)
        Assert.Equal("Move table|Move order|Delete order", Texts(columns, "FrontFunctionColumn"))
        Assert.Equal("Shop One|Shop Two", Texts(shops, "ProductLevelName"))
        Dim header As String = ""
        ' The header text is filled by the call, while the rows come back as the returned HTML.
        Dim html = report.GenerateResultAllHistoryOrderDataTable(shops, columns, dt, "#eee", "#ccc", New DataTable, "lang1", header)
        Assert.Contains(">Move table</td>", header)
        Assert.Contains("S1:Shop One</td><td align=""center"" class=""smallText"">1</td><td align=""center"" class=""smallText"">1</td><td align=""center"" class=""smallText"">1</td>", html)
        ' Shop 2 had neither a move table nor a move order, so those cells show "-" rather than 0.
        ' The summary's 2 is the two shops' deletes added together.
        Assert.Contains("S2:Shop Two</td><td align=""center"" class=""smallText"">-</td><td align=""center"" class=""smallText"">-</td><td align=""center"" class=""smallText"">1</td>", html)
        Assert.Contains(">Summary</td><td align=""center"" class=""smallRedText"">1</td><td align=""center"" class=""smallRedText"">1</td><td align=""center"" class=""smallRedText"">2</td>", html)
    End Sub

    <Fact>
    Public Sub HistoryOfOrderWithoutPriceAndOrderTimeColumns()
        Dim cnn = History()
        ' The schema is built once per run, so the Finally block must restore these columns, or
        ' every later case would meet the altered tables.
        Exec("ALTER TABLE HistoryOfMoveOrderDetail DROP COLUMN ProductPrice, DROP COLUMN ToTransactionOriginalAmount, DROP COLUMN OrderDateTime",
             "ALTER TABLE HistoryOfChangeDetailSubmitOrder DROP COLUMN OrderDateTime")
        Try
            Dim report As New GenReports
            Dim display As Boolean
            ' The False argument drops the move-table row, leaving the move order and the delete.
            Dim raw = report.CreateHistoryOfOrderReport(cnn, 1, Start, Finish, 1, 7, False, True, True, 1, display)
            ' With ProductPrice gone, the move-order row reads −99, while the delete row keeps its
            ' own price of 50.
            Columns(raw, "FrontFunctionID:10|1", "ProductPrice:-99.0000|50.0000")
            Dim dt = report.CreateHistoryOrderReportDataTable(raw, False, 1, 1, cnn)
            ' Rows are day one's heading, the move order, day two's heading and the delete. The
            ' −99 price leaves the move order's total blank, and with no order-time columns every
            ' OrderDateTime is empty.
            Columns(dt, "TotalMoveAmountPrice:|||50.00", "OrderDateTime:|||")
        Finally
            Exec("ALTER TABLE HistoryOfMoveOrderDetail ADD COLUMN ProductPrice decimal(18,4) DEFAULT 0, ADD COLUMN ToTransactionOriginalAmount decimal(18,4) DEFAULT 0, ADD COLUMN OrderDateTime datetime",
                 "ALTER TABLE HistoryOfChangeDetailSubmitOrder ADD COLUMN OrderDateTime datetime")
        End Try
    End Sub

    ' The page makes the table of the days of the month; the report drops it.
    Private Shared Function Days() As MySql.Data.MySqlClient.MySqlConnection
        ' Bill 1 gets a discount, a pay price one above its sale price, and VAT 2. Bill 2 is void.
        ' The day table holds days 1 to 3, and the report drops it when done.
        Dim cnn = Db.Fresh()
        Shop.TwoDaysTwoShops()
        Exec("UPDATE OrderTransaction SET ReceiptDiscount=10, ReceiptPayPrice=ReceiptSalePrice+1, TransactionVAT=2 WHERE TransactionID=1",
             "UPDATE OrderTransaction SET TransactionStatusID=8 WHERE TransactionID=2",
             "DROP TABLE IF EXISTS DummyDays1", "CREATE TABLE DummyDays1 (DayData int)", "INSERT INTO DummyDays1 VALUES (1),(2),(3)")
        Return cnn
    End Function

    <Fact>
    Public Sub MonthlyFinancialOfOneShopByDay()
        Dim cnn = Days()
        Dim dt As DataTable = Nothing, pay As DataTable = Nothing, void As DataTable = Nothing
        Assert.Equal("Success", New GenReports().MonthlyFinalcialReport(dt, pay, void, "DummyDays1", Start, Finish, "1", 3, 2024, cnn))
        ' Day one counts only bill 1, since bill 2 is void: pay 101 is one above its sale of 100,
        ' and the discount makes one discounted bill. Day three has no bills, so its cells are
        ' null.
        Columns(dt, "DayData:1|2|3", "TotalBill:1|1|", "TotalPay:101.0000|150.0000|", "TotalDiff:1.0000|0.0000|", "TotalBillDisc:1|0|")
        Assert.Equal("Cash", Texts(pay, "PayTypeName"))
        ' 250 is not 101 + 150, so this pay table's amounts do not follow the ReceiptPayPrice
        ' update.
        Assert.Equal(250, Total(pay, "TotalPay"))
        Assert.Equal("1|30.0000", Texts(void, "TotalBillVoid") & "|" & Texts(void, "TotalVoid"))
        ' The report dropped the day table, so it is recreated with two days before the second
        ' call.
        Assert.Empty(Db_Tables(cnn, "dummydays1").Rows)
        Exec("CREATE TABLE DummyDays1 (DayData int)", "INSERT INTO DummyDays1 VALUES (1),(2)")
        Call New GenReports().MonthlyFinalcialReport(dt, pay, void, "DummyDays1", "", "", "1", 3, 2024, 1, cnn)
        ' With empty dates, both days come back with no bill counts and no payment rows.
        Assert.Equal("|", Texts(dt, "TotalBill"))
        Assert.Equal(0, pay.Rows.Count)
    End Sub

    <Fact>
    Public Sub MonthlyFinancialOfPickedBills()
        Dim cnn = Days()
        ' Bills 2, 3 and 4 are picked; bill 1 is not. The B form reads these picks across shops
        ' "1,2".
        Exec("INSERT INTO PickTransactionDetail (TransactionID, ComputerID, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (2,1,1,3,2024),(3,1,2,3,2024),(4,1,3,3,2024)")
        Dim dt As DataTable = Nothing, pay As DataTable = Nothing, void As DataTable = Nothing
        Assert.Equal("Success", New GenReports().MonthlyFinalcialReportB(dt, pay, void, "DummyDays1", Start, Finish, "1,2", 3, 2024, cnn))
        ' Day one keeps bill 4 (bill 2 is void) and day two bill 3. Pay is 120 + 150 = 270, split
        ' as 150 for shop 1 and 120 for shop 2. Void bill 2's 30 goes to the void table.
        Assert.Equal("1|1|", Texts(dt, "TotalBill"))
        Assert.Equal(270, Total(dt, "TotalPay"))
        Assert.Equal("30.0000", Texts(void, "TotalVoid"))
        Assert.Equal(150, Total(pay, "TotalPay", "ShopID=1"))
        Assert.Equal(120, Total(pay, "TotalPay", "ShopID=2"))
    End Sub

    Private Shared Function Db_Tables(ByVal cnn As MySql.Data.MySqlClient.MySqlConnection, ByVal name As String) As DataTable
        Dim dt As New DataTable
        ' Looks one table name up in the current schema; an empty result means the table does not
        ' exist.
        Call New MySql.Data.MySqlClient.MySqlDataAdapter("select TABLE_NAME from information_schema.TABLES where TABLE_SCHEMA=DATABASE() AND TABLE_NAME='" & name & "'", cnn).Fill(dt)
        Return dt
    End Function

    <Fact>
    Public Sub TransferLogOfOneShopWithItsImportTime()
        Dim cnn = Db.Fresh()
        Shop.Seed()
        ' Log 3 repeats a.zip from shop 1 to shop 2 under group 2 at 9:30. Log 4 goes the other
        ' way, and log 5 is dated after the period.
        Exec("INSERT INTO TransferDataType (DataTypeID, DataTypeName) VALUES (1,'Sale'),(2,'Stock')",
             "INSERT INTO TransferDataLog (FromShopID, DestinationShopID, LogDateTime, FileName, DataType, GroupType) VALUES " &
             "(1,2,'2024-03-01 09:00:00','a.zip',1,1),(1,2,'2024-03-02 09:00:00','b.zip',2,1),(1,2,'2024-03-01 09:30:00','a.zip',1,2),(2,1,'2024-03-01 09:00:00','c.zip',1,1),(1,2,'2024-03-05 09:00:00','d.zip',1,1)")
        Dim report As New GenReports
        Dim dt = report.TransferDataLogDetail("1", "2", Start, Finish, 0, "", 1, cnn)
        Columns(dt, "FileName:a.zip|b.zip", "DataTypeName:Sale|Stock", "ToShopName:Shop Two|Shop Two")
        ' a.zip takes its ImportDateTime from its group-2 log at 9:30. b.zip has no such log, so
        ' its value is null.
        Assert.Equal(New DateTime(2024, 3, 1, 9, 30, 0), CDate(dt.Rows(0)("ImportDateTime")))
        Assert.True(IsDBNull(dt.Rows(1)("ImportDateTime")))
        ' Without dates or a destination, only a.zip and d.zip remain: shop 1's type-1 logs of
        ' group 1. b.zip, of type 2, is not included.
        Assert.Equal("a.zip|d.zip", Texts(report.TransferDataLogDetail("1", "", "", "", 1, "", 1, cnn), "FileName"))
    End Sub
End Class
