Imports ReportModule

''' <summary>
''' Tests of PromiseDashBoard. Each test starts from Db.Fresh and passes the connection to the
''' report. The Boolean reports fill the text argument, and the assertions show that text as their
''' failure message.
''' </summary>
Public Class PromiseDashBoardTests
    Private ReadOnly board As New PromiseDashBoard
    ''' <summary>
    ''' The day is written as a quoted SQL literal, the same form every dashboard call here
    ''' receives. Only MonthlyFinancialReport is also given an empty start date.
    ''' </summary>
    Private Const Day As String = "'2024-03-01'"

    ' Two tables in one zone; kitchen orders submitted long ago (critical) and just now.
    Private Sub Kitchen()
        ' Seed comes before the inserts because they update Products and refer to product IDs 1
        ' and 2 without creating them.
        Shop.Seed()
        ' CriticalTime 10 makes the 30- and 20-minute pending orders (ProcessStatus 0, no
        ' FinishDateTime) critical, while the one sent at NOW() is not. Process 4 is already
        ' finished. The history table holds two finished orders of 12 and 9 minutes covering 2 + 1
        ' pieces. Reference A1 sits at T1 with 3 customers and line prices 100 and 50, and A2 sits
        ' at T2 with 2 customers and 30.
        Exec("UPDATE Products SET CriticalTime=10",
             "INSERT INTO TableZone (ZoneID, ZoneName) VALUES (1,'Hall')",
             "INSERT INTO TableNo (TableID, TableName, ZoneID, Capacity) VALUES (1,'T1',1,4),(2,'T2',1,6)",
             "INSERT INTO OrderProcessDetailFront (ProcessID, ProductLevelID, OrderDate, TableID, ProductID, ProductName, ProductAmount, ProcessStatus, SubmitOrderDateTime, SubmitOrderStaffID, FinishDateTime) VALUES " &
             "(1,1,'2024-03-01',1,1,'Fried Rice',2,0,NOW() - INTERVAL 30 MINUTE,1,NULL),(2,1,'2024-03-01',2,2,'Green Tea',1,0,NOW() - INTERVAL 20 MINUTE,1,NULL),(3,1,'2024-03-01',2,2,'Green Tea',1,0,NOW(),1,NULL),(4,1,'2024-03-01',1,1,'Fried Rice',1,1,NOW() - INTERVAL 40 MINUTE,1,NOW() - INTERVAL 28 MINUTE)",
             "INSERT INTO OrderProcessDetail (ProcessID, ProductLevelID, OrderDate, ProductID, ProductAmount, ProcessStatus, SubmitOrderDateTime, FinishDateTime) VALUES (1,1,'2024-03-01',1,2,1,'2024-03-01 10:00:00','2024-03-01 10:12:00'),(2,1,'2024-03-01',1,1,1,'2024-03-01 11:00:00','2024-03-01 11:09:00')",
             "INSERT INTO OrderTransactionFront (TransactionID, ComputerID, ShopID, SaleDate, TableID, NoCustomer, ReferenceNo) VALUES (1,1,1,'2024-03-01',1,3,'A1'),(2,1,1,'2024-03-01',2,2,'A2')",
             "INSERT INTO OrderDetailFront (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, ProcessID, SubmitOrderDateTime) VALUES (1,1,1,1,2,1,NOW() - INTERVAL 30 MINUTE),(2,1,1,1,1,4,NOW() - INTERVAL 40 MINUTE),(1,2,1,2,1,2,NOW() - INTERVAL 20 MINUTE)",
             "INSERT INTO OrderDetailPriceCalculateTemp (OrderID, TransactionID, ComputerID, CalculatePrice) VALUES (1,1,1,100),(2,1,1,50),(1,2,1,30)")
    End Sub

    <Fact>
    Public Sub WaitingTimeListsCriticalOrdersPerTableOrPerProduct()
        Dim cnn = Db.Fresh() : Kitchen()
        Dim text As String = "", byTable As New DataSet, byProduct As New DataSet
        ' With option 0, DataOutput holds one row per table that has a critical order. Option 1,
        ' at the second call, lists products instead.
        Assert.True(board.WaitingTimeReport(text, byTable, 0, 1, Day, cnn), text)
        Dim tables As DataTable = byTable.Tables("DataOutput")
        Assert.Equal(2, tables.Rows.Count)
        Assert.Equal("T1", CStr(tables.Rows(0)("TableName")))   ' waiting longest first
        ' T1's only open order is process 1 with 2 pieces. The finished process 4 at the same
        ' table does not add to it.
        Assert.Equal(2D, CDec(tables.Rows(0)("TotalWait")))
        Dim avg As DataTable = byTable.Tables("AvgTimeOutput")
        ' The average comes from the finished history rows, not from the pending front rows.
        Assert.Equal(7D, CDec(avg.Rows(0)("AvgTime")))   ' (12 + 9) minutes / 3 pieces
        Assert.True(board.WaitingTimeReport(text, byProduct, 1, 1, Day, cnn), text)
        ' Only product rows with a critical order appear. Green Tea is included through its
        ' 20-minute order, while its NOW() order is not critical.
        Assert.Equal(New String() {"Fried Rice", "Green Tea"}, byProduct.Tables("DataOutput").AsEnumerable().Select(Function(r) CStr(r("ProductName"))).ToArray())
    End Sub

    <Fact>
    Public Sub CapacityCountsTablesSeatsAndTheOnesInUse()
        Dim cnn = Db.Fresh() : Kitchen()
        Dim text As String = "", data As New DataSet
        ' Two tables give 2 and 4 + 6 = 10 seats. Both tables have a front transaction, so both
        ' are in use. Seats in use are the customer counts 3 + 2 = 5, not the tables' capacities.
        Assert.True(board.CapacityReport(text, data, 0, 1, Day, cnn), text)
        Dim row As DataRow = data.Tables("CapacityData").Rows(0)
        Assert.Equal({2, 10, 2, 5}, {row("TotalTable"), row("TotalSeat"), row("UseTable"), row("UseSeat")})
    End Sub

    <Fact>
    Public Sub QueueCountsPerStatusAndWaitOfCheckedIn()
        Dim cnn = Db.Fresh()
        ' Two queues are checked in, after waits of 10:00→11:15 and 10:05→10:25. The third queue
        ' is still waiting with no check-in time, so it is left out of the wait figures: (75 + 20)
        ' / 2 = 47.5.
        Exec("INSERT INTO QueueCustomerStatus VALUES (1,'Waiting'),(2,'Checked In')",
             "INSERT INTO QueueCustomerFront (QueueID, ShopID, QueueDate, QueueStatusID, InsertDateTime, CheckInDateTime) VALUES (1,1,'2024-03-01',2,'2024-03-01 10:00:00','2024-03-01 11:15:00'),(2,1,'2024-03-01',2,'2024-03-01 10:05:00','2024-03-01 10:25:00'),(3,1,'2024-03-01',1,'2024-03-01 10:30:00',NULL)")
        Dim text As String = "", data As New DataSet
        Assert.True(board.QueueReport(text, data, 0, 1, Day, cnn), text)
        ' One row per status with its count, status 1 before status 2.
        Assert.Equal({"Waiting:1", "Checked In:2"}, data.Tables("QueueData").AsEnumerable().Select(Function(r) r("QueueStatus") & ":" & r("TotalQueue")).ToArray())
        Assert.Equal(75, CInt(data.Tables("QueueStat").Rows(0)("MaxWaitQueue")))   ' 75 and 20 minutes
        Assert.Equal(47.5D, CDec(data.Tables("QueueStat").Rows(0)("AvgQueueTime")))
    End Sub

    <Fact>
    Public Sub SaleAddsPaidBillsAndOpenTablesPerGroup()
        Dim cnn = Db.Fresh() : Kitchen()
        ' Every product group is put under level 1, the same 1 passed to SaleReport, so the groups
        ' are listed for it.
        Exec("UPDATE ProductGroup SET ProductLevelID=1")
        ' Bill 1 is 2 × 50 = 100 on the report day. Bill 2 is dated the next day and is left out,
        ' so Drink gets only the open front order.
        Shop.Bill(1, 1, "2024-03-01", 1, 2, 50, 1)
        Shop.Bill(2, 1, "2024-03-02", 2, 1, 30, 1)
        Dim text As String = "", data As New DataSet
        Assert.True(board.SaleReport(text, data, 0, 1, Day, cnn), text)
        Dim groups As DataTable = data.Tables("SaleData")
        Assert.Equal(250D, CDec(groups.Rows(0)("GrandTotalSale")))   ' Food: 100 paid + 150 open
        Assert.Equal(30D, CDec(groups.Rows(1)("GrandTotalSale")))    ' Drink: open only
        Dim stat As DataRow = data.Tables("SaleStatData").Rows(0)
        ' 280 = 100 paid + 150 and 30 open. Bills 3 = the paid bill plus open A1 and A2. Customers
        ' 6 = the front's 3 + 2 plus what the paid bill adds.
        Assert.Equal({280.0, 3, 6}, {stat("TotalSale"), stat("TotalBill"), stat("TotalCustomer")})
    End Sub

    <Fact>
    Public Sub TargetComparesMonthToDateSaleWithTheTargetOfTheDays()
        Dim cnn = Db.Fresh() : Shop.Seed()
        Shop.Bill(1, 1, "2024-03-01", 1, 2, 50, 1)
        Shop.Bill(2, 1, "2024-03-02", 2, 1, 30, 1)
        ' The monthly target is stored under the month's first day, while the report is asked for
        ' its second day. Transaction 9 is an open front order worth 30 on that second day.
        Exec("INSERT INTO ProductTargetShop VALUES (1,'2024-03-01',3100)",
             "INSERT INTO OrderTransactionFront (TransactionID, ComputerID, ShopID, SaleDate) VALUES (9,1,1,'2024-03-02')",
             "INSERT INTO OrderDetailFront (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES (1,9,1,2,1)",
             "INSERT INTO OrderDetailPriceCalculateTemp (OrderID, TransactionID, ComputerID, CalculatePrice) VALUES (1,9,1,30)")
        Dim text As String = "", data As New DataSet
        ' 200 is the daily share of 3100 over March's 31 days times the 2 days elapsed. The
        ' variance is 160 − 200 = −40.
        Assert.True(board.TargetReport(text, data, 0, 1, "'2024-03-02'", cnn), text)
        Dim row As DataRow = data.Tables("TargetData").Rows(0)
        Assert.Equal(200D, Math.Round(CDec(row("TodayTarget")), 2))   ' 3100 / 31 days * 2
        Assert.Equal(160D, CDec(row("TodaySale")))   ' 100 + 30 paid + 30 open, the day's two equal totals
        Assert.Equal(-40D, Math.Round(CDec(row("Variance")), 2))
    End Sub

    <Fact>
    Public Sub DiffCountsChangedAndVoidBills()
        Dim cnn = Db.Fresh() : Shop.Seed()
        Shop.Bill(1, 1, "2024-03-01", 1, 2, 50, 1)
        Shop.Bill(2, 1, "2024-03-01", 2, 1, 30, 1)
        ' Bill 2 is marked void with status 4. Bill 1 has two records, 2 pieces at 100 and then 3
        ' at 150. Bill 3's two records are equal.
        Exec("UPDATE OrderTransaction SET TransactionStatusID=4 WHERE TransactionID=2",
             "INSERT INTO RecordOrderTransaction VALUES (1,1,3,1,'2024-03-01',2,100),(1,1,4,1,'2024-03-01',3,150),(3,1,3,1,'2024-03-01',1,30),(3,1,4,1,'2024-03-01',1,30)")
        Dim text As String = "", data As New DataSet
        Assert.True(board.DiffReport(text, data, 0, 1, Day, cnn), text)
        Dim rows As DataTable = data.Tables("DiffData")
        ' Changed bills: bill 1 alone, 3 − 2 = 1 piece and 150 − 100 = 50. The next row holds
        ' voided bill 2 with 1 piece worth 30.
        Assert.Equal({1, 1, 50.0}, {rows.Rows(0)("TotalBill"), rows.Rows(0)("Qty"), rows.Rows(0)("Amount")})
        Assert.Equal({1, 1, 30.0}, {rows.Rows(1)("TotalBill"), rows.Rows(1)("Qty"), rows.Rows(1)("Amount")})
    End Sub

    <Fact>
    Public Sub HourlySpreadsGroupSalesOverTheOpenHours()
        Dim cnn = Db.Fresh() : Shop.Seed()
        ' OpenHour 09:00 gives the first hour column, 9. Product 1 sells 100 at 10:15 and 50 at
        ' 10:05, so Food has 150 in Col10. Drink's 30 at 11:30 lands in Col11, which is also the
        ' last hour.
        Exec("UPDATE ProductGroup SET ProductLevelID=1", "UPDATE ProductLevel SET OpenHour='09:00:00'",
             "INSERT INTO DummyTran (TransactionID, ComputerID, OrderDetailID, ShopID, SaleDate, OpenTime, ReceiptID, ProductID, Amount, SalePrice) VALUES (1,1,1,1,'2024-03-01','2024-03-01 10:15:00',1,1,2,100),(2,1,1,1,'2024-03-02','2024-03-02 11:30:00',2,2,1,30),(3,1,1,1,'2024-03-02','2024-03-02 10:05:00',3,1,1,50)")
        Dim text As String = "", data As New DataSet
        Assert.True(board.HourlyReport(text, data, 0, 1, "'2024-03-01'", "'2024-03-02'", cnn), text)
        Dim hours As DataTable = data.Tables("HourlyData")
        Assert.Equal({"Food", 0.0, 150.0, 0.0}, {hours.Rows(0)("Description"), hours.Rows(0)("Col9"), hours.Rows(0)("Col10"), hours.Rows(0)("Col11")})
        Assert.Equal(30.0, hours.Rows(1)("Col11"))
        Assert.Equal({9, 11}, {data.Tables("Hourly").Rows(0)("MinHour"), data.Tables("Hourly").Rows(0)("MaxHour")})
        Dim none As New DataSet
        ' A range with no sales returns no group rows, yet MinHour still comes from the opening
        ' hour.
        Assert.True(board.HourlyReport(text, none, 0, 1, "'2024-04-01'", "'2024-04-02'", cnn), text)
        Assert.Equal(0, none.Tables("HourlyData").Rows.Count)
        Assert.Equal(9, none.Tables("Hourly").Rows(0)("MinHour"))
    End Sub

    <Fact>
    Public Sub TableInfoListsTheOrdersOfOneReferenceOrSaysNoData()
        Dim cnn = Db.Fresh() : Kitchen()
        Dim text As String = "", data As New DataSet
        ' Reference A1 selects transaction 1, whose two order lines are priced 100 and 50 in the
        ' price temp table.
        Assert.True(board.TableInfoReport(text, data, 0, 1, Day, "A1", cnn), text)
        Dim rows As DataTable = data.Tables("TableInfo")
        Assert.Equal({100D, 50D}, rows.AsEnumerable().Select(Function(r) CDec(r("SalePrice"))).ToArray())
        ' An unknown reference makes the call return False and leaves "No Data Found" in text.
        Assert.False(board.TableInfoReport(text, New DataSet, 0, 1, Day, "B9", cnn))
        Assert.Equal("No Data Found", text)
    End Sub

    <Fact>
    Public Sub WaitingTimeFrontListsAllPendingOrOnlyCriticalOrders()
        Dim cnn = Db.Fresh() : Kitchen()
        Dim text As String = "", all As New DataSet, critical As New DataSet, everything As New DataSet
        ' Mode 1 lists pending orders that have an order-detail row. Processes 1 and 2 qualify;
        ' process 3 has only a process row.
        Assert.True(board.WaitingTimeFrontReport(text, all, 1, 0, 1, Day, "", cnn), text)
        Assert.Equal(2, all.Tables("WaitTimeInfo").Rows.Count)
        ' Both the process row and the detail row of process 2 are moved to now, so it is no
        ' longer critical.
        Exec("UPDATE OrderProcessDetailFront SET SubmitOrderDateTime=NOW() WHERE ProcessID=2", "UPDATE OrderDetailFront SET SubmitOrderDateTime=NOW() WHERE ProcessID=2")
        Assert.True(board.WaitingTimeFrontReport(text, critical, 2, 0, 1, Day, "", cnn), text)
        Assert.Equal({"T1"}, critical.Tables("WaitTimeInfo").AsEnumerable().Select(Function(r) CStr(r("TableName"))).ToArray())
        ' With WaitingTime given as the sort, the result holds finished process 4 (28 − 40 gives
        ' 12 minutes, with WaitingTime null) followed by process 1, still waiting after 30.
        Assert.True(board.WaitingTimeFrontReport(text, everything, 0, 1, 1, Day, "WaitingTime", cnn), text)
        Assert.Equal({12, 30}, everything.Tables("WaitTimeInfo").AsEnumerable().Select(Function(r) If(IsDBNull(r("WaitingTime")), CInt(r("FinishTime")), CInt(r("WaitingTime")))).ToArray())
    End Sub

    <Fact>
    Public Sub MonthlyFinancialTotalsTheDaysOfTheMonth()
        Dim cnn = Db.Fresh() : Shop.Seed()
        Shop.Bill(1, 1, "2024-03-01", 1, 2, 50, 1)
        Shop.Bill(2, 1, "2024-03-01", 2, 1, 30, 2)
        Shop.Bill(3, 1, "2024-03-02", 1, 3, 50, 1)
        ' PaytypeOrdering set to TypeID lists Cash (1) before Credit Card (2).
        Exec("UPDATE PayType SET PaytypeOrdering=TypeID")
        Dim text As String = "", data As New DataSet
        ' This report returns a status string, "Success", rather than a Boolean.
        Assert.Equal("Success", board.MonthlyFinancialReport(text, data, "'2024-03-01'", "'2024-03-31'", 1, 3, 2024, 1, cnn))
        Dim days As DataTable = data.Tables("MonthlySaleData")
        Assert.Equal(31, days.Rows.Count)
        ' The first day has bill 1 (100) and bill 2 (30), so 2 bills and 130. Cash over the month
        ' is 100 + 150.
        Assert.Equal({2L, 130D}, {days.Rows(0)("TotalBill"), days.Rows(0)("TotalPay")})
        Assert.Equal({"Cash:250", "Credit Card:30"}, data.Tables("PaymentData").AsEnumerable().Select(Function(r) r("PayTypeName") & ":" & CDec(r("TotalPay")).ToString("0")).ToArray())
        Dim noStart As New DataSet
        ' With no start date, the month and year arguments (2, 2024) choose the days listed.
        Assert.Equal("Success", board.MonthlyFinancialReport(text, noStart, "", "'2024-03-31'", 1, 2, 2024, 1, cnn))
        days = noStart.Tables("MonthlySaleData")
        Assert.Equal(29, days.Rows.Count)   ' February 2024, without figures
        Assert.True(IsDBNull(days.Rows(0)("TotalBill")))
        Assert.Equal("0/", CStr(noStart.Tables("SummarySaleData").Select("Description='Total'")(0)("Qty")))   ' no bill, so no average
    End Sub
End Class
