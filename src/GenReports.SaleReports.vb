Imports System.Security.Cryptography
Imports BackOfficeClass.Configuration

Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports pRoMiSe.Util
Imports BackOfficeClass
Imports pRoMiSe.ProgramProperty
Imports POSBackOfficeReport.Utilities
Imports Newtonsoft.Json
Imports pRoMiSe.Language
Imports POSBackOfficeReport
Imports PreGenDataSQL


Partial Public Class GenReports


    ''' <summary>
    ''' Builds a sales report string from the request parameters. It turns the shop, transaction,
    ''' date and time parameters into SQL filter fragments and stores intermediate sums in scratch
    ''' tables whose names carry a per-call suffix. It then passes the query results to one of three
    ''' renderers: SaleReportByProduct for product reports, SaleReportDetails for expanded
    ''' single-shop receipts, or SaleReportByDate for every grouped summary. objCnn must be open,
    ''' since every query and scratch table uses it. PayTypeList is filled on every call;
    ''' outputString, grandTotal, VATTotal and GraphData change only on the paths whose renderer
    ''' receives them.
    ''' </summary>
    Function SaleReports(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef additionalColumnName() As String, _
                          ByVal ShowSummary As Boolean, _
                           ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, _
                           ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal LangPath As String, _
                    ByVal objCnn As MySqlConnection) As String

        ' saleDT carries the main report rows on every path. salePaymentDT is the credit-money
        ' payment summary, loaded before the branch and passed to all three renderers.
        ' saleToTalAmountDT and saleAmountJoinPaymentDT are filled only on the grouped summary
        ' path.
        Dim saleDT, salePaymentDT As DataTable, saleToTalAmountDT, saleAmountJoinPaymentDT As DataTable, produceSummary As String
        Dim whereSQL As String = ""
        Dim IsNewPayTypeEnable As Boolean, PrefixShopID As String
        Dim StartTimeIn24 As DateTime, EndTimeIn24 As DateTime
        Dim ShopIn As String
        Dim tmpSQL2 As String
        Dim AddSQL As String, StartTimeIn As String, EndTimeIn As String
        Dim fieldTimeSQL As String = "", DisplayReceipt As Boolean
        Dim GroupName As String, groupByFieldName As String
        Dim CriteriaCol As String, CriteriaColPayment As String, CriteriaColPayment_Group As String
        Dim ValidateStartTimeHour As Integer = -1, ValidateStartTimeMinute As Integer = -1
        Dim ValidateEndTimeHour As Integer = -1, ValidateEndTimeMinute As Integer = -1
        Dim ReportResult As String = ""
        Dim oPref As New CPreferences
        ' Row 0 of this table is read below for ImportDataToCopyTable and EnableNotInRevenue.
        ' PropertyInfo must therefore return at least one row; if it returns none, the first read
        ' below throws before any SQL runs.
        Dim InfoDT As DataTable = oPref.PropertyInfo(1, objCnn)
        Dim DocumentPayList As String, data_List As String, data_PaymentList As String
        Dim AddLeftJoin As String
        Dim UniqueNumber As String, UniqueTransactionKey As String
        Dim outErrorMessage As String

        Dim i As Integer, ShopList As String = ""
        Dim ProductNameField, ProductNameFieldSum As String

        Dim dtLink As DataTable, HourlyTable As DataTable
        Dim dtReportLevel As DataTable
        Dim ReportLevel As String, IsNotInRevenueCond As Boolean = False
        Dim IsChkHour As Boolean
        Dim OpenHour As Integer, CloseHour As Integer, EndHour As Integer, ii As Integer

        ' When ImportDataToCopyTable is 1, ShopIn becomes the shop ID left-padded with zeros to
        ' four characters. It is appended to table names such as OrderTransaction, OrderDetail and
        ' PayDetail, so the queries that use it read per-shop copy tables. Example: ShopID 7 gives
        ' Len("7") = 1, the loop runs three times, and the name becomes OrderTransaction0007. A
        ' shop ID with four or more digits makes the loop run zero times, so no padding is added.
        ' Queries that do not append ShopIn keep the base table names.
        If InfoDT.Rows(0)("ImportDataToCopyTable") = 1 Then
            PrefixShopID = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                PrefixShopID = PrefixShopID & "0"
            Next
            ShopIn = PrefixShopID & ShopID.ToString
        Else
            ShopIn = ""
        End If

        ProductNameFieldSum = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"
        ' ProductNameForReport supplies the product-name column chosen for LangID. The bare column
        ' is kept here so the sale-mode expression below can embed it three times.
        ProductNameField = "p." & ProductNameForReport(LangID, objCnn)
        ' This replaces the simpler alias above. Sale mode 1 shows the plain product name. Any
        ' other sale mode adds that mode's PrefixText: before the name when PositionPrefix is 0,
        ' otherwise after it, with no separator. Example: name "Rice" and prefix "TA" give
        ' "TARice" or "RiceTA". If there is no matching SaleMode row, CONCAT with a NULL yields
        ' NULL.
        ProductNameFieldSum = "IF(b.SaleMode = 1," & ProductNameField & ",IF(sm.PositionPrefix=0,CONCAT(sm.PrefixText," & ProductNameField & "),CONCAT(" & ProductNameField & ",sm.PrefixText))) As ProductName"

        IsNotInRevenueCond = False
        ' If the EnableNotInRevenue column is missing or its value cannot be converted to Boolean,
        ' the flag stays False. In that case no not-in-revenue or used-package columns are added
        ' to the summaries.
        Try
            IsNotInRevenueCond = InfoDT.Rows(0).Item("EnableNotInRevenue")
        Catch ex As Exception
            IsNotInRevenueCond = False
        End Try

        ' Only the first matching row is checked. When its PropertyValue equals 1, every payment
        ' query below links PayType through SmartcardType whenever that value is non-zero, instead
        ' of through PayTypeID. If there is no row, or any other value, the plain PayTypeID link
        ' is used.
        dtLink = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        IsNewPayTypeEnable = False
        If dtLink.Rows.Count > 0 Then
            If dtLink.Rows(0).Item("PropertyValue") = 1 Then
                IsNewPayTypeEnable = True
            End If
        End If

        ' For ShopID 0, ShopList collects every product level returned by GetProductLevel(-999).
        ' Each ID is prefixed with a comma, so the list starts with ",". The leading "0" makes it
        ' a valid IN list: levels 3 and 5 give ",3,5", which becomes "0,3,5". If no levels come
        ' back, ShopList stays empty. With ShopID 0, this list is used only by the ProductLevel
        ' lookup of the not-in-revenue block, because the shop filters below are added only for
        ' ShopID > 0.
        If ShopID = 0 Then
            Dim objCat As New CCategory
            Dim dtProductLevel As DataTable = objCat.GetProductLevel(-999, objCnn) 'Shop
            For i = 0 To dtProductLevel.Rows.Count - 1
                ShopList = ShopList & "," & dtProductLevel.Rows(i)("ProductLevelID").ToString
            Next
            If ShopList <> "" Then ShopList = "0" & ShopList
        Else
            ShopList = ShopID.ToString
        End If

        ' A report for one transaction needs both IDs above zero. Otherwise the filter falls back
        ' to the document-type list, so any single positive ID on its own is ignored.
        If TransactionID > 0 And ComputerID > 0 Then
            whereSQL = whereSQL & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else
            whereSQL = whereSQL & " AND a.DocType IN (4,8)" 'Need improvement to load Document Type ID
        End If
        ' The column check runs once. Every grouped summary branch then selects either
        ' SUM(a.TransactionExemptVAT) or a constant 0 under the same alias, so the column is
        ' present in saleDT whichever branch runs.
        Dim existTransactionExemptVAT As Boolean = IsFieldNameExist(objDB, objCnn, "OrderTransaction", "TransactionExemptVAT")
        Dim PaymentFilter As String = "", PayGroupSQL As String = "", sqlTotalAmount As String = ""
        ' Four filter strings are built in parallel because they target different tables and
        ' aliases. whereSQL applies to OrderTransaction aliased as a. PaymentFilter is unaliased
        ' and uses PayDate for paybycreditmoney. PayGroupSQL is an aliased copy. sqlTotalAmount
        ' applies to Summary_PaymentReport. Shop filters are added only for a positive ShopID;
        ' ShopID 0 leaves every shop included.
        If ShopID > 0 Then
            whereSQL = whereSQL & " AND a.ShopID IN (" & ShopList & ")"
            PaymentFilter = PaymentFilter & " AND ShopID IN (" & ShopList & ")"
            PayGroupSQL = PayGroupSQL & " AND a.ShopID IN (" & ShopList & ")"
            sqlTotalAmount = sqlTotalAmount & " AND a.ShopID IN (" & ShopList & ")"
        End If

        ' The dates are inserted as given, without quotes, so callers must pass ready-made SQL
        ' date expressions. The range is half-open: EndDate itself is excluded. If either date is
        ' empty, there is no date filter at all.
        If (StartDate <> "" And EndDate <> "") Then
            whereSQL = whereSQL & " AND (a.SaleDate >= " + StartDate + " AND " + "a.SaleDate < " + EndDate + ")"
            PaymentFilter = PaymentFilter & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            PayGroupSQL = PayGroupSQL & " AND (a.SaleDate >= " + StartDate + " AND " + "a.SaleDate < " + EndDate + ")"
            sqlTotalAmount = sqlTotalAmount & " AND (a.SaleDate >= " + StartDate + " AND " + "a.SaleDate < " + EndDate + ")"
        End If

        StartTimeIn = ""
        EndTimeIn = ""
        tmpSQL2 = ""
        ' Each time part is parsed separately. Any non-numeric text, including an empty string,
        ' becomes the sentinel -1, and that disables the bound it belongs to.
        If IsNumeric(StartTimeHour) Then
            ValidateStartTimeHour = CInt(StartTimeHour)
        Else
            ValidateStartTimeHour = -1
        End If
        If IsNumeric(StartTimeMinute) Then
            ValidateStartTimeMinute = CInt(StartTimeMinute)
        Else
            ValidateStartTimeMinute = -1
        End If
        If IsNumeric(EndTimeHour) Then
            ValidateEndTimeHour = CInt(EndTimeHour)
        Else
            ValidateEndTimeHour = -1
        End If
        If IsNumeric(EndTimeMinute) Then
            ValidateEndTimeMinute = CInt(EndTimeMinute)
        Else
            ValidateEndTimeMinute = -1
        End If
        tmpSQL2 = ""
        ' A bound exists only when both its hour and its minute parsed. It is placed on today's
        ' date so the two bounds compare as times of day. An hour above 23 or a minute above 59
        ' makes the DateTime constructor throw ArgumentOutOfRangeException. A missing bound is
        ' Nothing, which is DateTime.MinValue, and the comparisons below rely on that.
        If ValidateStartTimeHour <> -1 And ValidateStartTimeMinute <> -1 Then
            StartTimeIn24 = New DateTime(Now.Year, Now.Month, Now.Day, ValidateStartTimeHour, ValidateStartTimeMinute, 0)
        Else
            StartTimeIn24 = Nothing
        End If
        If ValidateEndTimeHour <> -1 And ValidateEndTimeMinute <> -1 Then
            EndTimeIn24 = New DateTime(Now.Year, Now.Month, Now.Day, ValidateEndTimeHour, ValidateEndTimeMinute, 0)
        Else
            EndTimeIn24 = Nothing
        End If

        ' fieldTimeSQL is the time column used both for the time-of-day filter and for the hourly
        ' grouping. For product reports, GroupByParam 2 selects PaidTime. For other reports,
        ' GroupByParam 3 selects PaidTime. Every other value uses OpenTime.
        If ReportByProduct = True Then
            If GroupByParam = 2 Then
                fieldTimeSQL = "a.PaidTime"
            Else
                fieldTimeSQL = "a.OpenTime"
            End If
        Else
            If GroupByParam = 3 Then
                fieldTimeSQL = "a.PaidTime"
            Else
                fieldTimeSQL = "a.OpenTime"
            End If
        End If

        ' If only one bound is set, a one-sided filter is added. If both are set and start is not
        ' after end, a plain window is used. TIME_TO_SEC compares seconds since midnight, so the
        ' date part of the column is ignored.
        If Not (StartTimeIn24 <> Nothing And EndTimeIn24 <> Nothing) Then
            If StartTimeIn24 <> Nothing Then
                ' The hour comes from the parsed integer but the minute comes from the raw text.
                ' Example: hour "09" and minute "05" give "9:05:00", which TIME_TO_SEC still reads
                ' as nine past five.
                StartTimeIn = ValidateStartTimeHour & ":" & StartTimeMinute & ":00"
                tmpSQL2 = tmpSQL2 + " AND (TIME_TO_SEC(" & fieldTimeSQL & ") >= TIME_TO_SEC('" & StartTimeIn & "'))"
            End If
            If ValidateEndTimeHour <> -1 And ValidateEndTimeMinute <> -1 Then
                EndTimeIn = EndTimeHour & ":" & EndTimeMinute & ":00"
                tmpSQL2 = tmpSQL2 + " AND ( TIME_TO_SEC(" & fieldTimeSQL & ") <= TIME_TO_SEC('" & EndTimeIn & "') )"
            End If
        Else
            ' Equal bounds give a window of a single minute, matching only times exactly at that
            ' point.
            If StartTimeIn24 <= EndTimeIn24 Then
                StartTimeIn = ValidateStartTimeHour & ":" & StartTimeMinute & ":00"
                EndTimeIn = EndTimeHour & ":" & EndTimeMinute & ":00"
                tmpSQL2 = tmpSQL2 & " AND (TIME_TO_SEC(" & fieldTimeSQL & ") >= TIME_TO_SEC('" & StartTimeIn & "')) AND (TIME_TO_SEC(" & fieldTimeSQL & ") <= TIME_TO_SEC('" & EndTimeIn & "') )"
            Else
                ' A start later than the end is treated as an overnight window and split into two
                ' ranges joined by OR. Example: 22:30 to 02:00 becomes (from 22:30:00 to 24:00:00)
                ' OR (from 00:00:00 to 2:00:00). The outer parentheses keep the OR from escaping
                ' the other AND conditions in whereSQL.
                StartTimeIn = ValidateStartTimeHour & ":" & StartTimeMinute & ":00"
                EndTimeIn = "24:00:00"
                tmpSQL2 = tmpSQL2 & " AND (((TIME_TO_SEC(" & fieldTimeSQL & ") >= TIME_TO_SEC('" & StartTimeIn & "')) AND (TIME_TO_SEC(" & fieldTimeSQL & ") <= TIME_TO_SEC('" & EndTimeIn & "'))) OR "
                StartTimeIn = "00:00:00"
                EndTimeIn = EndTimeHour & ":" & EndTimeMinute & ":00"
                tmpSQL2 = tmpSQL2 & " ((TIME_TO_SEC(" & fieldTimeSQL & ") >= TIME_TO_SEC('" & StartTimeIn & "')) AND (TIME_TO_SEC(" & fieldTimeSQL & ") <= TIME_TO_SEC('" & EndTimeIn & "')))) "
            End If
        End If
        ' whereSQL now carries shop, date and time filters. tmpSQL2 is also passed on its own to
        ' SaleReportByProduct.
        If tmpSQL2 <> "" Then
            whereSQL = whereSQL & tmpSQL2
        End If

        ' PaymentFilter gains text only from the shop and date filters. When neither applies, it
        ' becomes a false condition, so the credit-money summary returns no rows instead of every
        ' row. PayGroupSQL is blanked the same way.
        If (Trim(PaymentFilter) = "") Then
            PaymentFilter = " AND 0=1"
            PayGroupSQL = " AND 0=1"
        End If

        '---Table Summary
        UniqueTransactionKey = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.CloseComputerID,b.OrderDetailID,d.PayTypeID"
        ' The current date and time parts are joined without padding or separators into a suffix.
        ' Every scratch table created below is named with this suffix, and the drops at each exit
        ' use the same name. DummyPayment is the only scratch table created without it.
        Dim value() As String = {Now.Year.ToString, Now.Month.ToString, Now.Day.ToString, Now.Hour.ToString, Now.Minute.ToString, Now.Second.ToString, Now.Millisecond.ToString}
        UniqueNumber = String.Concat(value)
        ' Sums credit-money payments and their VAT per pay type for status 2. It reads the ShopIn
        ' copy table when one is configured and applies PaymentFilter, whose columns are unaliased
        ' to match this query.
        produceSummary = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & ShopIn & " a" & " left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & PaymentFilter & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        salePaymentDT = objDB.List(produceSummary, objCnn)
        ' This placeholder returns no rows. Every grouped summary branch below replaces it, and
        ' the product and detail paths never use it.
        DocumentPayList = "select * from BankName where 0=1"
        ' PayTypeList is a ByRef output, so the caller receives the pay types for the shop and
        ' date range even on the paths that return early.
        PayTypeList = GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)
        AddLeftJoin = ""
        CriteriaCol = ""

        ' Product reports, and single-shop bill reports with ViewOption 0 and ExpandReceipt, take
        ' this block. Both inner paths return from inside it, so the grouped summary code below
        ' runs only when this condition is false.
        If ReportByProduct = True Or (ReportByBill = True And ShopID > 0 And ViewOption = 0 And ExpandReceipt = True) Then
            ' For each transaction and VAT type, this sums line SalePrice into TotalProductSale.
            ' The detail query later divides by this total to share transaction-level VAT and
            ' discounts out across lines. Only transactions with a ReceiptID above zero are
            ' included, and the ProductSetType exclusions are the same ones used by the other line
            ' queries.
            data_List = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & ShopIn & " a, OrderDetail" & ShopIn & " b, OrderDiscountDetail" & ShopIn & " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & whereSQL & " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"
            ' The table is dropped first so that a leftover table with the same suffix cannot make
            ' the CREATE fail.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport" & UniqueNumber, objCnn)
            objDB.sqlExecute("create table DummySaleReport" & UniqueNumber & " (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummySaleReport" & UniqueNumber & " " & data_List, objCnn)

            ' The product path builds its own aggregate query, calls SaleReportByProduct, and
            ' drops its scratch tables before returning.
            If (ReportByProduct = True) Then
                Dim sortByProductName As String
                sortByProductName = "p.ProductName"

                ' The two ordering tables assign auto-increment numbers to the distinct group
                ' codes and department codes in code order. Example: codes "A", "B" and "C" get 1,
                ' 2 and 3. These numbers then serve as the sort keys g1.GroupOrdering and
                ' d1.DeptOrdering.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & UniqueNumber, objCnn)
                objDB.sqlExecute("create table DummyGroupOrdering_" & UniqueNumber & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyGroupOrdering_" & UniqueNumber & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & UniqueNumber, objCnn)
                objDB.sqlExecute("create table DummyDeptOrdering_" & UniqueNumber & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyDeptOrdering_" & UniqueNumber & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

                Dim ProductSumList As String()
                ' This gives one row for each combination of linked product, product, sale mode,
                ' set type, VAT type and order status, with amounts and discount columns summed.
                ' TotalRetailPrice uses TotalRetailPrice when ProductSetType is 0 or more, uses
                ' SalePrice when it is -4, and otherwise adds 0. HAVING drops combinations whose
                ' quantities net to zero. Only transactions with status 2 are counted. Rows are
                ' sorted by group, then department, then product name.
                ProductSumList = {"SELECT ld.ProductID As ProductIDLink,a.TransactionStatusID,b.OtherFoodName,b.OtherProductGroupID, b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode, ", ProductNameFieldSum, ", pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,g1.GroupOrdering,d1.DeptOrdering,b.SaleMode, sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice, SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount FROM ordertransaction", ShopIn, " a inner join orderdetail", ShopIn, " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID ", " inner join orderdiscountdetail", ShopIn, " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID ", " LEFT OUTER JOIN Products p ON b.ProductID=p.ProductID LEFT OUTER JOIN ProductDept pd ON p.ProductDeptID=pd.ProductDeptID ", " LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID ", " left outer join DummyGroupOrdering_", UniqueNumber, " g1 on pg.ProductGroupCode=g1.ProductGroupCode ", " left outer join DummyDeptOrdering_", UniqueNumber, " d1 ON pd.ProductDeptCode=d1.ProductDeptCode left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID ", " left outer join OrderProductLinkDetail ld ON b.OrderDetailID=ld.OrderDetailID AND b.TransactionID=ld.TransactionID AND b.ComputerID=ld.ComputerID ", " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 ", whereSQL, " GROUP BY ld.ProductID,a.TransactionStatusID,b.OtherFoodName,b.OtherProductGroupID,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,  p.ProductName, pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,b.SaleMode,sm.SaleModeName,  sm.PositionPrefix,sm.PrefixText HAVING Sum(b.Amount) <> 0 ORDER BY g1.GroupOrdering,d1.DeptOrdering,", sortByProductName}
                data_List = String.Concat(ProductSumList)

                ' With the new pay-type setting, a payment whose SmartcardType is non-zero is
                ' reported under that type. Example: PayTypeID 3 with SmartcardType 12 is counted
                ' under TypeID 12, while SmartcardType 0 keeps it under 3. The same choice is
                ' repeated in each payment query below.
                If Not IsNewPayTypeEnable Then
                    CriteriaColPayment = " AND b.PayTypeID=c.TypeID "
                Else
                    CriteriaColPayment = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
                End If
                ' TotalPayDiscount rounds each payment's prepaid discount to two decimals before
                ' summing. Example: an amount of 250 at 4 percent adds 10.00.
                data_PaymentList = "select c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, c.IsSale, c.IsVAT, c.IsOtherReceipt from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid AND a.TransactionStatusID = 2 " & CriteriaColPayment & whereSQL & " group by c.TypeID,c.PayType,IsSale,c.IsVAT, c.IsOtherReceipt  order by PayTypeID"

                saleDT = objDB.List(data_List, objCnn)
                outputString = ""
                ' outputString and grandTotal are reset before the renderer runs. The renderer
                ' receives them ByRef together with VATTotal and GraphData and fills them.
                grandTotal = 0

                ' The payment query runs inline as an argument, so its rows reflect the same
                ' whereSQL as the product rows.
                SaleReportByProduct(GraphData, outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, saleDT, objDB.List(data_PaymentList, objCnn), salePaymentDT, LangID, LangPath, tmpSQL2, objCnn)

                ' These drops run only after the renderer returns normally. The return value is
                ' the outputString that the renderer filled.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & UniqueNumber, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & UniqueNumber, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport" & UniqueNumber, objCnn)
                Return outputString
            End If

            ' The detail query shares transaction-level VAT and discount across lines in
            ' proportion to c.SalePrice / f.TotalProductSale, within each VAT type. Example: a
            ' line of 60 out of 100, with TransactionVAT 10, no excluded VAT or service-charge
            ' VAT, and OtherAmountDiscount 5, for VATType 1, gives ProductVAT 6 and
            ' CompensateOtherDiscount 3. That makes SalePriceBeforeVAT 60 - 6 - 3 = 51. Filtering
            ' dt.LangID in WHERE drops rows that have no matching document type.
            data_List = "SELECT c.OtherPercentDiscount AS OPercentDiscount, d.Amount AS AmountPaid, d.PaymentVAT AS AmountPaidVAT,a.TransactionID AS TID, a.ComputerID AS CID, b.OrderDetailID AS OID,  a.*,b.OrderDetailID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.Amount,b.VATType, b.StaffID AS ServiceStaffID,b.SubRoomID,b.StartTime,b.DurationTime,b.Price,IF(b.ProductSetType=-4,b.Price,b.RetailPrice) As RetailPrice,c.*,d.*,e.PayType,e.PayTypeCode,e.IsSale,e.IsVAT,e.IsOtherReceipt, CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS ReceivedBy, CONCAT(sv.StaffFirstName, ' ', sv.StaffLastName) AS VoidedBy, CONCAT(sd.StaffFirstName, ' ', sd.StaffLastName) AS StaffDiscountName, CONCAT(m.MemberFirstName, ' ', m.MemberLastName) AS MemberName,f.TotalProductSale, a.TransactionVAT-a.TransactionExcludeVAT AS TransactionIncludeVAT, IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale))) AS SalePriceBeforeVAT, IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0)) AS ProductVAT, p.ProductCode," & _
                ProductNameFieldSum & _
                ",bn.BankName AS CCBankName,cct.CreditCardType AS CCTypeName, c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale AS CompensateOtherDiscount,DocumentTypeHeader,CouponDiscountID,CouponDiscountTypeID,MemberDiscountID,StaffDiscountID,MemberPriceGroupID,StaffPriceGroupID,ps.PromotionPriceName AS StaffPromotion,pm.PromotionPriceName AS MemberPromotion,t.TableName,t.TableNumber,t.TableID,obk.*,pt.PayType As CCGroupName FROM ordertransaction" & ShopIn & _
                " a inner join orderdetail" & ShopIn & _
                " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join orderdiscountdetail" & ShopIn & _
                " c ON  b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID  left outer join Staffs s ON a.PaidStaffID=s.StaffID left outer join Members m ON a.MemberDiscountID=m.MemberID left outer join PayDetail" & ShopIn & _
                " d ON a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID left outer join PayType e ON d.PayTypeID=e.TypeID  left outer join DummySaleReport" & UniqueNumber & _
                " f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType left outer join Products p ON b.ProductID=p.ProductID left outer join BankName bn ON d.BankName=bn.BankNameID left outer join CreditCardType cct ON d.CreditCardType=cct.CCTypeID left outer join Staffs sv ON a.VoidStaffID=sv.StaffID left outer join Staffs sd ON a.StaffDiscountID=sd.StaffID left outer join PromotionPriceGroup ps ON a.StaffPriceGroupID=ps.PriceGroupID left outer join PromotionPriceGroup pm ON a.MemberPriceGroupID=pm.PriceGroupID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join TableNo t ON a.TableID=t.TableID left outer join OrderBookRecord obk ON b.OrderDetailID=obk.OrderDetailID AND b.ComputerID=obk.ComputerID AND b.TransactionID=obk.TransactionID left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID left outer join PayType pt ON d.SmartCardType=pt.TypeID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND dt.LangID=" & LangID.ToString & _
                whereSQL & " ORDER BY " & UniqueTransactionKey
            ' PayDetail is joined per transaction, so a line is repeated once for each payment row
            ' of its receipt. Rows come sorted by document type, receipt year, month and number,
            ' closing computer, detail line and pay type, which keeps each receipt's rows
            ' together.
            saleDT = objDB.List(data_List, objCnn)
            ' DummySaleReport is no longer needed once saleDT holds the rows. DummyPayment is
            ' recreated empty here and is left in place when this method returns.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport" & UniqueNumber, objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment", objCnn)
            objDB.sqlExecute("create table DummyPayment (PayTypeID int, PayTypeName varchar(100), PayAmount decimal(18,4), PaymentVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, PrepaidDiscountPercent decimal(5,2), IsOtherReceipt tinyint NOT NULL default '0' )", objCnn)
            ' On this path only the returned string is produced. outputString, grandTotal,
            ' VATTotal and GraphData are left unchanged.
            Return SaleReportDetails(LangID, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, saleDT, salePaymentDT, DisplaySummary, LangPath, objCnn)
        End If

        ' Receipt listing applies only to a plain report that is not by product, not by time, uses
        ' ViewOption 0 and is not expanded. ReportByBill is not part of this test.
        DisplayReceipt = False
        If Not ReportByProduct And Not ReportByTime And ViewOption = 0 And Not ExpandReceipt Then
            DisplayReceipt = True
        End If
        ' Outside receipt listing, the line sums count only transactions with status 2. The
        ' receipt list keeps every status so that each receipt is shown.
        AddSQL = ""
        If DisplayReceipt = False Then
            AddSQL = "  AND a.TransactionStatusID=2"
        End If

        ' DummySaleSummary holds one row per transaction with its line totals. The primary key
        ' guarantees that. Joining OrderTransaction one-to-one with it means transaction-level
        ' columns such as TransactionVAT are summed once per transaction, not once per detail
        ' line. Because whereSQL is applied here, the branches below filter through this join.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary" & UniqueNumber, objCnn)
        objDB.sqlExecute("create table DummySaleSummary" & UniqueNumber & " (TransactionID int, ComputerID int,Amount decimal(18,4),Price decimal(18,4),RetailPrice decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleSummary" & UniqueNumber & " ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        data_List = "select a.TransactionID,a.ComputerID,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS Price,SUM(IF(b.ProductSetType >= 0, c.TotalRetailPrice, IF(b.ProductSetType=-4,c.SalePrice,0))) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from OrderTransaction a, OrderDetail b, OrderDiscountDetail c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & whereSQL & AddSQL & " GROUP BY a.TransactionID,a.ComputerID"
        objDB.sqlExecute("insert into DummySaleSummary" & UniqueNumber & " " & data_List, objCnn)

        ' Three per-transaction tables are built here. Two hold the sale price of lines whose
        ' product type has NotInRevenue 1 or 2. The third holds the commission value of used
        ' packages. Each is grouped by transaction and indexed on the join key, so it adds at most
        ' one row per transaction when left-joined.
        If IsNotInRevenueCond = True Then
            GroupName = "a.TransactionID,a.ComputerID"
            groupByFieldName = "a.TransactionID,a.ComputerID"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue" & UniqueNumber, objCnn)
            objDB.sqlExecute("create table DummyProductRevenue" & UniqueNumber & " (TransactionID int, ComputerID int, TotalNotInRevenue1 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue" & UniqueNumber & " ADD INDEX DummyRevenueIndex (TransactionID,ComputerID)", objCnn)
            data_List = "select " & GroupName & ",SUM(c.SalePrice) AS TotalNotInRevenue1 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=1 " & whereSQL & " group by " & groupByFieldName
            objDB.sqlExecute("insert into DummyProductRevenue" & UniqueNumber & " " & data_List, objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1" & UniqueNumber, objCnn)
            objDB.sqlExecute("create table DummyProductRevenue1" & UniqueNumber & " (TransactionID int, ComputerID int, TotalNotInRevenue2 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue1" & UniqueNumber & " ADD INDEX DummyRevenueIndex1 (TransactionID,ComputerID)", objCnn)
            data_List = "select " & GroupName & ",SUM(c.SalePrice) AS TotalNotInRevenue2 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=2 " & whereSQL & " group by " & groupByFieldName
            objDB.sqlExecute("insert into DummyProductRevenue1" & UniqueNumber & " " & data_List, objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage" & UniqueNumber, objCnn)
            objDB.sqlExecute("create table DummyUsedPackage" & UniqueNumber & " (TransactionID int, ComputerID int, TotalUsedPackage decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyUsedPackage" & UniqueNumber & " ADD INDEX DummyUsedPackageIndex (TransactionID,ComputerID)", objCnn)
            ' ReportLevel starts as "E" and becomes "V" if any selected product level has
            ' DisplayReceiptVATableType 1. Example: with ShopID 0 and two shops, where only one
            ' has the flag, "V" applies to both.
            dtReportLevel = objDB.List("select * from ProductLevel where ProductLevelID IN (" & ShopList & ")", objCnn)
            ReportLevel = "E"
            For i = 0 To dtReportLevel.Rows.Count - 1
                If dtReportLevel.Rows(i)("DisplayReceiptVATableType") = 1 Then
                    ReportLevel = "V"
                End If
            Next
            ' Level "E" sums CommissionPrice alone. Level "V" adds CommissionPriceVAT to each
            ' package row before summing.
            If ReportLevel = "E" Then
                data_List = "select " & GroupName & ",SUM(c.CommissionPrice) AS TotalUsedPackage FROM OrderTransaction a, OrderDetail b, PackageHistory c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & whereSQL & " group by " & groupByFieldName
            Else
                data_List = "select " & GroupName & ",SUM(c.CommissionPrice+c.CommissionPriceVAT) AS TotalUsedPackage FROM OrderTransaction a, OrderDetail b, PackageHistory c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & whereSQL & " group by " & groupByFieldName
            End If
            objDB.sqlExecute("insert into DummyUsedPackage" & UniqueNumber & " " & data_List, objCnn)
            ' The receipt list already has one row per transaction, so the raw values are
            ' selected. The other groupings sum them. Because the joins are left joins, a
            ' transaction with no matching lines gives NULL rather than 0.
            If DisplayReceipt = True Then
                CriteriaCol = CriteriaCol & ",r.TotalNotInRevenue1,r1.TotalNotInRevenue2,TotalUsedPackage"
            Else
                CriteriaCol = CriteriaCol & ",SUM(r.TotalNotInRevenue1) AS TotalNotInRevenue1,SUM(r1.TotalNotInRevenue2) AS TotalNotInRevenue2,SUM(up.TotalUsedPackage) AS TotalUsedPackage"
            End If
            AddLeftJoin = AddLeftJoin & " left outer join DummyProductRevenue" & UniqueNumber & " r ON a.TransactionID=r.TransactionID AND a.ComputerID=r.ComputerID left outer join DummyProductRevenue1" & UniqueNumber & " r1 ON a.TransactionID=r1.TransactionID AND a.ComputerID=r1.ComputerID left outer join DummyUsedPackage" & UniqueNumber & " up ON a.TransactionID=up.TransactionID AND a.ComputerID=up.ComputerID "
        End If

        ' The first matching case wins: all-shop bill report grouped by shop, receipt list, time
        ' grouping, monthly view (ViewOption 4), and otherwise daily. Each case sets data_List for
        ' the main rows and DocumentPayList for payments. In both queries the grouping label is
        ' named SaleDate.
        If ShopID = 0 And ReportByBill = True Then

            If existTransactionExemptVAT = True Then
                CriteriaCol = CriteriaCol & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
            Else
                CriteriaCol = CriteriaCol & ", 0 as TransactionExemptVAT "
            End If
            Dim sqlProductLevelSumList As String()
            ' SaleDate here is "code:name" of the shop's product level. TotalBill counts distinct
            ' transaction and computer pairs. Rows are sorted by ProductLevelOrder, then by level
            ' ID.
            sqlProductLevelSumList = {"select CONCAT(pl.ProductLevelCode,':',pl.ProductLevelName) AS SaleDate,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill, SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT, SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount", CriteriaCol, " FROM (OrderTransaction a, DummySaleSummary", UniqueNumber, " c) ", AddLeftJoin, ",ProductLevel pl where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID AND a.ShopID=pl.ProductLevelID AND a.TransactionStatusID=2 group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder Order By pl.ProductLevelOrder,pl.ProductLevelID"}
            data_List = String.Concat(sqlProductLevelSumList)

            If Not IsNewPayTypeEnable Then
                CriteriaColPayment = " AND b.PayTypeID=c.TypeID "
            Else
                CriteriaColPayment = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
            End If

            ' Payments per shop and pay type, using the same shop label and the same sort as the
            ' sales rows.
            DocumentPayList = "select CONCAT(pl.ProductLevelCode,':',pl.ProductLevelName) AS SaleDate,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,  c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, c.IsSale, c.IsVAT, c.IsOtherReceipt from ordertransaction a, paydetail b, paytype c, ProductLevel pl where a.transactionid=b.transactionid and a.computerid=b.computerid AND a.ShopID=pl.ProductLevelID AND a.TransactionStatusID = 2 " & CriteriaColPayment & whereSQL & " group by c.TypeID,c.PayType,IsSale,c.IsVAT, c.IsOtherReceipt, a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder  order by ProductLevelOrder, ShopID, PayTypeID"
        ElseIf DisplayReceipt = True Then
            ' DummyDocType keeps the DocumentType rows with ID 11 in the report language, per
            ' computer. The receipt query joins them as dt1 to label a linked full tax invoice.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType" & UniqueNumber, objCnn)
            objDB.sqlExecute("create table DummyDocType" & UniqueNumber & " (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
            objDB.sqlExecute("insert into DummyDocType" & UniqueNumber & " select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

            ' The receipt query built next gives one row per receipt, labelled "T=15:C=2" for
            ' transaction 15 on computer 2. It adds the full tax invoice reached through links
            ' with FullTaxStatus 2, and it is sorted by document type, year, month and receipt
            ' number.
            If existTransactionExemptVAT = True Then
                CriteriaCol = CriteriaCol & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
            Else
                CriteriaCol = CriteriaCol & ", 0 as TransactionExemptVAT "
            End If

            '---Query Information
            data_List = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader,SUM(a.TransactionVATable) AS TransactionVATable,  count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT, SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount,a.TableID,t.TableNumber,t.TableName" & _
                CriteriaCol & _
                " FROM OrderTransaction a inner join DummySaleSummary" & UniqueNumber & _
                " c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID  left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join OrderFullTaxInvoiceLink ftl ON a.TransactionID=ftl.TransactionID AND a.ComputerID=ftl.ComputerID AND ftl.FullTaxStatus=2 left outer join OrderTransactionFullTaxInvoice" & ShopIn & _
                " ft ON ftl.FullTaxInvoiceID=ft.FullTaxInvoiceID AND ftl.FullTaxInvoiceComputerID=ft.FullTaxInvoiceComputerID AND ft.FullTaxStatus=2 left outer join DummyDocType" & UniqueNumber & _
                " dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.CloseComputerID=dt1.ComputerID left outer join TableNo t ON a.TableID=t.TableID  " & AddLeftJoin & _
                " where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & _
                " group by a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType Order By a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            '---TotalPay Queries
            DocumentPayList = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType, b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopIn & " a, paydetail" & ShopIn & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & whereSQL & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            If Not IsNewPayTypeEnable Then
                CriteriaColPayment = " AND b.PayTypeID=c.TypeID "
            Else
                CriteriaColPayment = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
            End If
            ' This replaces the payment query built just above. It applies the pay-type link
            ' chosen here and groups payments by transaction and type in the same receipt order.
            ' It has no status filter, which matches the receipt list.
            DocumentPayList = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType, c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, c.IsSale, c.IsVAT from ordertransaction a, paydetail" & ShopIn & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid " & CriteriaColPayment & whereSQL & " group by c.TypeID,c.PayType,c.IsSale,c.IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        ElseIf ReportByTime = True Then
            ' GroupByParam 1 groups by MySQL WEEKDAY, so rows run Monday through Sunday. The label
            ' is DAYNAME, and dates from different weeks fall into the same weekday.
            If GroupByParam = 1 Then
                If existTransactionExemptVAT = True Then
                    CriteriaCol = CriteriaCol & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
                Else
                    CriteriaCol = CriteriaCol & ", 0 as TransactionExemptVAT "
                End If
                Dim sqlDayOfWeekSumList As String()
                sqlDayOfWeekSumList = {"select DAYNAME(a.SaleDate) AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer, SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge, SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount", CriteriaCol, " FROM (OrderTransaction a, DummySaleSummary", UniqueNumber, " c) ", AddLeftJoin, " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by WEEKDAY(a.SaleDate) Order By WEEKDAY(a.SaleDate)"}
                data_List = String.Concat(sqlDayOfWeekSumList)

                If Not IsNewPayTypeEnable Then
                    CriteriaColPayment = " AND b.PayTypeID=c.TypeID "
                Else
                    CriteriaColPayment = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
                End If
                DocumentPayList = "select DAYNAME(a.SaleDate) AS SaleDate, c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,  SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, c.IsSale, c.IsVAT, c.IsOtherReceipt from ordertransaction a, paydetail" & ShopIn & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid AND a.TransactionStatusID = 2 " & _
                CriteriaColPayment & whereSQL & " group by c.TypeID,c.PayType,IsSale,IsVAT,c.IsOtherReceipt,WEEKDAY(a.SaleDate) " & _
                "order by WEEKDAY(a.SaleDate), PayTypeID "

            Else
                'check condition able to display 24 hr
                IsChkHour = False
                ' Any row of property 1049 with a value above 0 turns on plain hourly grouping.
                ' With ShopID 0 a row for any shop is enough; otherwise the row must belong to
                ' that shop.
                If ShopID = 0 Then
                    HourlyTable = objDB.List("select * from programpropertyvalue where ProgramTypeID=1 AND propertyid=1049 AND PropertyValue>0", objCnn)
                Else
                    HourlyTable = objDB.List("select * from programpropertyvalue where ProgramTypeID=1 AND propertyid=1049 AND KeyID=" & ShopID.ToString & " AND PropertyValue>0", objCnn)  'property24Hours
                End If
                If HourlyTable.Rows.Count > 0 Then
                    IsChkHour = True
                End If
                If IsChkHour = True Then
                    If existTransactionExemptVAT = True Then
                        CriteriaCol = CriteriaCol & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
                    Else
                        CriteriaCol = CriteriaCol & ", 0 as TransactionExemptVAT "
                    End If
                    ' This lists only the hours that have sales, sorted by hour of day starting
                    ' from 0.
                    data_List = "select HOUR(" & fieldTimeSQL & ") AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer, SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT, SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                    CriteriaCol & " FROM (OrderTransaction a, DummySaleSummary" & UniqueNumber & " c) " & _
                    AddLeftJoin & _
                    " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by HOUR(" & fieldTimeSQL & ") Order By SaleDate"

                Else
                    ' Without that property, the hour list follows the shop's opening hours.
                    ' ShopID 0 reads product level 1. If a value is missing, it defaults to 0 for
                    ' opening and 23 for closing.
                    Dim ShopIDIn As Integer = ShopID
                    If ShopID = 0 Then
                        ShopIDIn = 1
                    End If
                    HourlyTable = objDB.List("select HOUR(OpenHour) As OpenHour,HOUR(CloseHour) As CloseHour from productlevel where ProductLevelID=" & ShopIDIn.ToString, objCnn)
                    OpenHour = 0 : CloseHour = 23
                    If HourlyTable.Rows.Count > 0 Then
                        If IsDBNull(HourlyTable.Rows(0)("OpenHour")) = False Then OpenHour = HourlyTable.Rows(0)("OpenHour")
                        If IsDBNull(HourlyTable.Rows(0)("CloseHour")) = False Then CloseHour = HourlyTable.Rows(0)("CloseHour")
                    End If
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyHourly" & UniqueNumber, objCnn)
                    objDB.sqlExecute("create table DummyHourly" & UniqueNumber & " (ID int, Hourly int)", objCnn)
                    ' The list is built from OpenHour up to CloseHour, or up to 23 when the day
                    ' wraps. Example: 10 to 22 gives 10 through 22. Example: 22 to 2 gives 22 and
                    ' 23, then 0, 1 and 2, with IDs 1 to 5.
                    i = 1
                    EndHour = CloseHour
                    If OpenHour >= CloseHour Then EndHour = 23
                    For ii = OpenHour To EndHour
                        objDB.sqlExecute("insert into DummyHourly" & UniqueNumber & " (ID,Hourly) values (" & i & "," & ii & ")", objCnn)
                        i = i + 1
                    Next
                    If OpenHour >= CloseHour Then
                        ' Equal hours mean a full day starting at OpenHour. Example: 8 and 8 gives
                        ' 8 through 23, then 0 through 7, which is 24 rows.
                        If OpenHour = CloseHour Then
                            EndHour = CloseHour - 1
                        Else
                            EndHour = CloseHour
                        End If
                        For ii = 0 To EndHour
                            objDB.sqlExecute("insert into DummyHourly" & UniqueNumber & " (ID,Hourly) values (" & i & "," & ii & ")", objCnn)
                            i = i + 1
                        Next
                    End If

                    If existTransactionExemptVAT = True Then
                        CriteriaCol = CriteriaCol & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
                    Else
                        CriteriaCol = CriteriaCol & ", 0 as TransactionExemptVAT "
                    End If
                    ' The hour list is left-joined to the per-hour sums, so hours without sales
                    ' appear as zeros and sales outside the listed hours are left out. Sorting by
                    ' aa.ID keeps overnight hours in sequence. The not-in-revenue columns are
                    ' passed through without a NULL check.
                    data_List = "select aa.Hourly AS SaleDate,IF(bb.TransactionVATable is NULL,0,bb.TransactionVATable) As TransactionVATable,IF(bb.TotalBill is NULL,0,bb.TotalBill) As TotalBill,IF(bb.TotalCustomer is NULL,0,bb.TotalCustomer) As TotalCustomer,IF(bb.OtherAmountDiscount is NULL,0,bb.OtherAmountDiscount) As OtherAmountDiscount,  IF(bb.TransactionVAT is NULL,0,bb.TransactionVAT) As TransactionVAT,IF(bb.TransactionExcludeVAT is NULL,0,bb.TransactionExcludeVAT) As TransactionExcludeVAT,  IF(bb.ServiceCharge is NULL,0,bb.ServiceCharge) As ServiceCharge,IF(bb.ServiceChargeVAT is NULL,0,bb.ServiceChargeVAT) As ServiceChargeVAT, IF(bb.TransactionExemptVAT is NULL,0,bb.TransactionExemptVAT) As TransactionExemptVAT, IF(bb.Amount is NULL,0,bb.Amount) As Amount,IF(bb.Price is NULL,0,bb.Price) As Price,IF(bb.RetailPrice is NULL,0,bb.RetailPrice) As RetailPrice,IF(bb.SalePrice is NULL,0,bb.SalePrice) As SalePrice,IF(bb.MemberDiscount is NULL,0,bb.MemberDiscount) As MemberDiscount,IF(bb.StaffDiscount is NULL,0,bb.StaffDiscount) As StaffDiscount,IF(bb.CouponDiscount is NULL,0,bb.CouponDiscount) As CouponDiscount,IF(bb.VoucherDiscount is NULL,0,bb.VoucherDiscount) As VoucherDiscount,IF(bb.OtherPercentDiscount is NULL,0,bb.OtherPercentDiscount) As OtherPercentDiscount,IF(bb.EachProductOtherDiscount is NULL,0,bb.EachProductOtherDiscount) As EachProductOtherDiscount,IF(bb.PricePromotionDiscount is NULL,0,bb.PricePromotionDiscount) As PricePromotionDiscount" & If(IsNotInRevenueCond, ",bb.TotalNotInRevenue1,bb.TotalNotInRevenue2,bb.TotalUsedPackage", "") & " from DummyHourly" & UniqueNumber & " aa left outer join " & _
                            "(select HOUR(" & fieldTimeSQL & ") As OpenHour,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,  SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,  SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & CriteriaCol & " FROM OrderTransaction a inner join DummySaleSummary" & UniqueNumber & " c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & AddLeftJoin & " where 0=0 group by HOUR(" & fieldTimeSQL & ")) bb ON aa.Hourly=bb.OpenHour Order By aa.ID"

                End If

                If Not IsNewPayTypeEnable Then
                    CriteriaColPayment = " AND b.PayTypeID=c.TypeID "
                Else
                    CriteriaColPayment = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
                End If
                ' Payments per hour of the same time column, sorted by hour and pay type.
                DocumentPayList = "select HOUR(" & fieldTimeSQL & ") AS SaleDate,c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, c.IsSale, c.IsVAT, c.IsOtherReceipt from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid AND a.TransactionStatusID = 2 " & CriteriaColPayment & whereSQL & " group by c.TypeID,c.PayType,c.IsSale,c.IsVAT,c.IsOtherReceipt,HOUR(" & fieldTimeSQL & ") " & " order by SaleDate,PayTypeID "
            End If
        ElseIf ViewOption = 4 Then
            ' ViewOption 4 groups by MONTH, so the same month in different years is merged into
            ' one row labelled with the month name.
            If existTransactionExemptVAT = True Then
                CriteriaCol = CriteriaCol & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
            Else
                CriteriaCol = CriteriaCol & ", 0 as TransactionExemptVAT "
            End If
            Dim sqlMonthlySumList As String()
            sqlMonthlySumList = {"select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer, SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge, SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount", CriteriaCol, " FROM (OrderTransaction a, DummySaleSummary", UniqueNumber, " c) ", AddLeftJoin, " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by MONTH(a.SaleDate) Order By MONTH(a.SaleDate)"}
            data_List = String.Concat(sqlMonthlySumList)

            'table Summary_PaymentReport
            If Not IsNewPayTypeEnable Then
                ' With the new pay-type setting, the Original pay-type columns are selected and
                ' renamed to PayTypeID and PayTypeName. This keeps the column names the same for
                ' SaleReportByDate.
                CriteriaColPayment = "PayTypeID, PayTypeName"
                CriteriaColPayment_Group = "PayTypeID, PayTypeName"
            Else
                CriteriaColPayment = "OriginalPayTypeID as PayTypeID, OriginalPayTypeName as PayTypeName"
                CriteriaColPayment_Group = "OriginalPayTypeID, OriginalPayTypeName"
            End If
            ' Monthly payments come from Summary_PaymentReport, filtered by shop and date through
            ' sqlTotalAmount rather than whereSQL. Only rows with IsOtherReceipt 0 are included.
            DocumentPayList = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate," & _
            CriteriaColPayment & _
                           ",SUM(TotalPay) AS TotalPay,SUM(TotalPayDiscount) AS TotalPayDiscount, sum(TotalVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from Summary_PaymentReport a where 0=0 AND a.IsOtherReceipt = 0 " & _
                           sqlTotalAmount & " group by " & CriteriaColPayment_Group & _
                           ",IsSale,IsVAT,IsOtherReceipt,MONTH(a.SaleDate) order by MONTH(a.SaleDate),PayTypeID"
        Else
            If existTransactionExemptVAT = True Then
                CriteriaCol = CriteriaCol & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
            Else
                CriteriaCol = CriteriaCol & ", 0 as TransactionExemptVAT "
            End If
            Dim sqlDailySumList As String()
            ' The default view gives one row per SaleDate in date order.
            sqlDailySumList = {"select a.SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount", CriteriaCol, " FROM (OrderTransaction a, DummySaleSummary", UniqueNumber, " c) ", AddLeftJoin, " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID Group by a.SaleDate Order By a.SaleDate"}
            data_List = String.Concat(sqlDailySumList)

            If Not IsNewPayTypeEnable Then
                CriteriaColPayment = " AND b.PayTypeID=c.TypeID "
            Else
                CriteriaColPayment = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
            End If
            ' Payments per day and pay type, matching the daily rows by SaleDate.
            DocumentPayList = "select a.SaleDate AS SaleDate,c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, c.IsSale, c.IsVAT, c.IsOtherReceipt from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid AND a.TransactionStatusID = 2 " & CriteriaColPayment & whereSQL & " group by c.TypeID,c.PayType,c.IsSale,c.IsVAT,c.IsOtherReceipt,a.SaleDate  order by a.SaleDate,PayTypeID "
        End If

        'For Total_Summary
        If Not IsNewPayTypeEnable Then
            CriteriaColPayment = " AND b.PayTypeID=c.TypeID "
        Else
            CriteriaColPayment = " AND IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
        End If
        ' These are totals per pay type for the whole filter. ConverToPayTypeID is the lowest
        ' original PayTypeID merged into a type. Example: rows with PayTypeID 3 and 5, both with
        ' SmartcardType 12, give TypeID 12 with ConverToPayTypeID 3. Within the same type, sale
        ' types sort first.
        produceSummary = "select c.TypeID As PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay, SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, c.IsSale, c.IsVAT, c.IsOtherReceipt,  MIN(b.PayTypeID) as ConverToPayTypeID from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid AND a.TransactionStatusID = 2 " & CriteriaColPayment & whereSQL & " group by c.TypeID,c.PayType,c.IsSale,c.IsVAT,c.IsOtherReceipt  order by PayTypeID, PayTypeName, IsSale DESC "
        saleToTalAmountDT = objDB.List(produceSummary, objCnn)
        '---End Payment query

        saleDT = objDB.List(data_List, objCnn)
        ' The SaleDate label in these payment rows is the key that the branch shares with saleDT.
        saleAmountJoinPaymentDT = objDB.List(DocumentPayList, objCnn)

        outErrorMessage = data_List
        outErrorMessage = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(outErrorMessage, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"

        outErrorMessage = "DisplayReceipt = " & DisplayReceipt
        outErrorMessage = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(outErrorMessage, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"

        ' The result is stored before cleanup so that the scratch tables are dropped before the
        ' method returns.
        ReportResult = SaleReportByDate(GraphData, additionalColumnName, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, saleDT, saleToTalAmountDT, salePaymentDT, PayTypeList, saleAmountJoinPaymentDT, DisplayGraph, DisplayReceipt, LangID, LangPath, objCnn)

        ' Each suffixed name is dropped whether or not this call created it; IF EXISTS makes
        ' missing tables harmless. DummyPayment has no suffix and is not dropped here.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyHourly" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage" & UniqueNumber, objCnn)
        'Drop Table Dummy
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & UniqueNumber, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & UniqueNumber, objCnn)
        Return ReportResult
    End Function

End Class
