Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Math
Imports POSMySQL.POSControl
Imports POSMySQL.POSControl.CDBUtil
Imports PreGenDataSQL.PreGenDataSQL
Imports pRoMiSeUtil.CConversion
Imports BackOfficeClass
Imports BackOfficeClass.Configuration
Imports BackOfficeClass.Reports.CReports
Imports POSBackOfficeReport.POSBackOfficeReport


Imports pRoMiSeUtil
Imports pRoMiSeLanguage
Imports pRoMiSeLanguage.Language
Imports pRoMiSeProgramProperty
Imports ReportModule.Report
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class PromiseReport

#Region "Sale Report"
    ''' <summary>
    ''' Builds the sale report in four stages. It composes filter fragments, fills per-call work
    ''' tables, and picks one detail query and one payment query from the report flags. It then
    ''' shapes the header table and the data table. The header row goes into ResultData as
    ''' "ColumnData", and the rows filled by SaleReportByProductDataTable or
    ''' SaleReportByDateDataTable go in as "DataOutput". The function's own return value is set to
    ''' Nothing and never reassigned, so callers read the ByRef datasets instead.
    ''' </summary>
    Public Function SaleReports(ByRef ResultData As DataSet, ByRef SummaryData As DataSet, ByRef GraphData As DataSet, ByVal ReportType As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal ExpandReceipt As Boolean, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal SaleYear As Integer, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim sqlCmd As String
        Dim PayTypeSqlCmd As String
        Dim dtPayment As DataTable
        Dim PaymentCriteria As String

        SaleReports = Nothing

        Dim strWhere As String = ""
        Dim dtResult As DataTable
        Dim dtSaleData As DataTable
        Dim strTime As String = ""

        Dim i As Integer
        Dim PosPrefer As New CPreferences
        Dim dtPos As DataTable
        ' Row 0 of this preference table supplies the EnableNotInRevenue and
        ' SummaryPrepaidInSaleReport flags that are read further down.
        dtPos = PosPrefer.PropertyInfo(1, objCnn)

        Dim EnableNotInRevenue As Boolean = False

        ' The Try turns a missing column, an empty table or a value that cannot convert to Boolean
        ' into False.
        Try
            EnableNotInRevenue = dtPos.Rows(0).Item("EnableNotInRevenue")
        Catch ex As Exception
            EnableNotInRevenue = False
        End Try

        ' The returned text is spliced into SQL as a column expression. It is used bare in the
        ' ReportType 1 product ordering tables and prefixed with "p." in the other product query,
        ' so it has to be valid SQL in both places.
        Dim ProductName As String = ProductNameForReport(objCnn)

        Dim ShopIDStr As String = ""

        ' ShopID 0 means all shops, and ShopIDStr becomes a comma list that starts with 0: levels
        ' 3 and 5 give ",3,5" and then "0,3,5". A nonzero ShopID gives just that ID. The shop
        ' filters below use the list only when ShopID > 0, but the ProductLevel lookup in the
        ' not-in-revenue branch uses it in every case.
        If ShopID = 0 Then
            Dim Level As New CCategory

            Dim dtShop As DataTable = Level.GetProductLevel(-999, objCnn)
            ' Each returned level's ProductLevelID is appended with a leading comma, which is why
            ' the 0 is prepended afterwards rather than a comma being trimmed.
            For i = 0 To dtShop.Rows.Count - 1
                ShopIDStr = ShopIDStr + "," + dtShop.Rows(i).Item("ProductLevelID").ToString
            Next

            ' The 0 is prepended only after at least one level was found, so an empty level table
            ' leaves ShopIDStr as "".
            If ShopIDStr <> "" Then
                ShopIDStr = "0" + ShopIDStr
            End If

        Else
            ShopIDStr = ShopID.ToString
        End If

        ' A single bill is selected only when both IDs are positive; otherwise every bill whose
        ' DocType is 4 or 8 is included. Because this step always appends something, strWhere
        ' always starts with " AND " and is placed after an existing condition in every query
        ' below, always with the alias a.
        If TransactionID > 0 And ComputerID > 0 Then
            strWhere = strWhere & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else
            strWhere = strWhere & " AND a.DocType IN (4,8)"
        End If

        Dim UsedPackageWhere As String

        ' The shop filter goes into strWhere for the DummyTran, payment and order queries, and
        ' into PaymentCriteria for the credit-money query. PaymentCriteria starts as Nothing,
        ' which VB concatenates as an empty string.
        If ShopID > 0 Then
            strWhere = strWhere & " AND a.ShopID IN (" & ShopIDStr & ")"
            PaymentCriteria = PaymentCriteria & " AND ShopID IN (" & ShopIDStr & ")"

            UsedPackageWhere = UsedPackageWhere & " AND a.ShopID IN (" & ShopIDStr & ")"

        End If

        ' StartDate and EndDate are inserted as raw SQL text, so the caller must pass ready SQL
        ' date literals. The range is half-open: rows dated EndDate itself are excluded, so a
        ' one-day report passes the following day as EndDate.
        If StartDate <> "" And EndDate <> "" Then
            strWhere = strWhere & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            PaymentCriteria = PaymentCriteria & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"

            UsedPackageWhere = UsedPackageWhere & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

        End If

        Dim TimeStartCriteria As String = ""
        Dim TimeEndCriteria As String = ""

        ' Each time bound is applied on its own, and only when both its hour and minute are
        ' numeric. Hour "9" and minute "30" give '9:30:0', which TIME_TO_SEC turns into 34200.
        ' Both bounds are inclusive and compare the bill's OpenTime, not its SaleDate. Only
        ' strWhere gets the time filter, so the credit-money totals ignore it.
        If IsNumeric(StartTimeHour) And IsNumeric(StartTimeMinute) Then
            TimeStartCriteria = StartTimeHour & ":" & StartTimeMinute & ":0"
            strWhere = strWhere & " AND ( TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & TimeStartCriteria & "') )"
        End If

        If IsNumeric(EndTimeHour) And IsNumeric(EndTimeMinute) Then
            TimeEndCriteria = EndTimeHour & ":" & EndTimeMinute & ":0"
            strWhere = strWhere & " AND ( TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & TimeEndCriteria & "') )"
        End If

        ' With ShopID 0 and no date range, PaymentCriteria is still empty. " AND 0=1" then makes
        ' the credit-money query return no rows instead of every paid credit-money record.
        If Trim(PaymentCriteria) = "" Then
            PaymentCriteria = " AND 0=1"
            UsedPackageWhere = " AND 0=1"
        End If

        Dim strGroupBy As String
        ' Used only as the ORDER BY of the expanded-receipt query, so rows come out per receipt,
        ' then per order line, then per pay type.
        strGroupBy = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        Dim x As String
        ' The parts of the current time are joined without padding into a suffix. Every suffixed
        ' work table of this call (DummyPayType_, DummyGroupOrdering_ and the others) carries it,
        ' and the same value is used again when they are dropped at the end.
        x = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString


        ' Remark collects a timestamp after each main query step, separated by "<br>".
        Dim Remark As String
        Remark = DateTimeUtil.CurrentDateTime
        Dim dtBankName As DataTable
        Dim BankSQLCmd As String

        ' Sums paid credit-money payments (CreditMoneyStatusID 2) per pay type within
        ' PaymentCriteria. The result goes to the row builder as dtPayment.
        sqlCmd = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & PaymentCriteria & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

        dtPayment = objDB.List(sqlCmd, objCnn)

        ' Default payment-detail query: it returns the BankName columns with no rows. Only the
        ' summary, by-time and by-date branches replace it, so the product and expanded-receipt
        ' paths receive an empty dtBankName.
        BankSQLCmd = "select * from BankName where 0=1"

        Dim JoinGroupBy As String = ""
        Dim AddField As String = ""
        Dim AddOuterField As String = ""

        Remark = Remark & "<br>" & DateTimeUtil.CurrentDateTime

        ' The table is dropped first so that a leftover table with the same name cannot make the
        ' CREATE fail.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & x, objCnn)
        ' The INSERT below has no column list, so its select must keep exactly this column order:
        ' PayTypeID, name, three totals, then IsSale, IsVAT and IsOtherReceipt.
        objDB.sqlExecute("create table DummyPayType_" & x & " (PayTypeID int NOT NULL , PayTypeName varchar(100), TotalPay decimal(18,4), TotalPayDiscount decimal(18,4), TotalVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint)", objCnn)

        ' Totals payments per pay type and flag set from DummyTranPayment, for completed bills
        ' (TransactionStatusID 2) under the full strWhere, time window included. TotalPayDiscount
        ' rounds each payment's discount before summing: PaidAmount 250 at PrepaidDiscountPercent
        ' 10 adds 25.00.
        PayTypeSqlCmd = "select PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from DummyTranPayment a where a.TransactionStatusID=2 " & strWhere & " group by PayTypeID,PayTypeName,IsSale,IsVAT, IsOtherReceipt order by PayTypeID,PayTypeName,IsSale DESC "
        objDB.sqlExecute("insert into DummyPayType_" & x & " " & PayTypeSqlCmd, objCnn)
        ' Reduces the work table to one row per pay type, taking name, discount percent and flags
        ' from PayType rather than from the payment rows. dtResult therefore lists exactly the pay
        ' types that had payments, and each of its rows becomes a PayType_<id> column further
        ' down.
        PayTypeSqlCmd = "select count(*),PayTypeID,c.PayType As PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt from DummyPayType_" & x & " a, PayType c  where a.PayTypeID=c.TypeID group by PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID"
        dtResult = objDB.List(PayTypeSqlCmd, objCnn)

        Remark = Remark & "<br>" & DateTimeUtil.CurrentDateTime

        Dim IsSummary As Boolean = False


        ' Summary mode is the plain receipt list: not by product or by time, ViewOption 0, and
        ' receipts not expanded. ReportByBill is not part of this test.
        If ReportByProduct = False And ReportByTime = False And ViewOption = 0 And ExpandReceipt = False Then
            IsSummary = True
        End If

        ' Product reports and expanded receipt lists take this branch. Every other combination
        ' falls to the aggregated bill queries in the Else part.
        If ReportByProduct = True Or (ReportByProduct = False And ViewOption = 0 And ExpandReceipt = True) Then
            If ReportByProduct = True Then
                ' ReportType 1 merges products whose codes differ only by a "TW:" prefix. Group,
                ' department and product codes are ranked in work tables whose AUTO_INCREMENT keys
                ' become sort positions. Sale rows are then summed per code with the prefix
                ' removed, so "TW:A01" and "A01" land in one row.
                If ReportType = 1 Then
                    Dim CodeWhere As String = ""
                    ' This level filter applies to ProductGroup, so only groups of the chosen shop
                    ' are ranked; with ShopID 0 every group is.
                    If ShopID > 0 Then
                        CodeWhere = " AND ProductLevelID=" & ShopID.ToString
                    End If

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & x, objCnn)
                    ' Rows are inserted in code order, so GroupOrdering numbers the groups 1, 2, 3
                    ' in ascending ProductGroupCode. Department and product rankings below work
                    ' the same way.
                    objDB.sqlExecute("create table DummyGroupOrdering_" & x & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyGroupOrdering_" & x & " (NumCount,ProductGroupCode,ProductGroupName) select count(*),ProductGroupCode,ProductGroupName from ProductGroup where ProductGroupCode NOT LIKE '%TW:%'" & CodeWhere & " group by ProductGroupCode order by ProductGroupCode", objCnn)

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & x, objCnn)
                    objDB.sqlExecute("create table DummyDeptOrdering_" & x & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyDeptOrdering_" & x & " (NumCount,ProductDeptCode,ProductDeptName) select count(*),pd.ProductDeptCode,pd.ProductDeptName from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pd.ProductDeptCode NOT LIKE '%TW:%'" & CodeWhere & " group by pd.ProductDeptCode  order by ProductDeptCode", objCnn)

                    ' Active products (Deleted=0) and deleted ones (Deleted=1) get separate
                    ' ranking tables. The final select takes code and name from the active table
                    ' and falls back to the deleted one, so sales of a product that was deleted
                    ' later still show a name.
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & x, objCnn)
                    objDB.sqlExecute("create table DummyProductOrdering_" & x & " (ProductOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductCode varchar(100), ProductName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyProductOrdering_" & x & " (NumCount,ProductCode,ProductName) select count(*),ProductCode," & ProductName & " from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND  ProductCode NOT LIKE '%TW:%'" & CodeWhere & " group by p.ProductCode  order by p.Deleted,ProductCode", objCnn)

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering2_" & x, objCnn)
                    objDB.sqlExecute("create table DummyProductOrdering2_" & x & " (ProductOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductCode varchar(100), ProductName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyProductOrdering2_" & x & " (NumCount,ProductCode,ProductName) select count(*),ProductCode," & ProductName & " from Products p, ProductDept pd, ProductGroup pg where p.Deleted=1 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND  ProductCode NOT LIKE '%TW:%'" & CodeWhere & " group by p.ProductCode  order by p.Deleted,ProductCode", objCnn)

                    ' Only rows with ProductSetType >= 0 are summed here, so the
                    ' IF(ProductSetType=-4, SalePrice) arm of TotalRetailPrice never applies in
                    ' this branch. The ordering tables are joined on the stripped codes. A code
                    ' missing from them gets a NULL position, which MySQL sorts first in ascending
                    ' order.
                    sqlCmd = "select aa.*,g1.*,d1.*,IF(p1.ProductCode is NULL,p2.ProductCode,p1.ProductCode) As ProductCode,IF(p1.ProductName is NULL,p2.ProductName,p1.ProductName) As ProductName from " _
                             & "(SELECT OtherFoodName,OrderStatusID,ProductSetType,a.VATType, REPLACE(p.ProductCode,'TW:','') AS ProductCode, REPLACE(pd.ProductDeptCode,'TW:','') As ProductDeptCode,REPLACE(pg.ProductGroupCode,'TW:','') As ProductGroupCode,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount" _
                             & " FROM DummyTran a left outer join Products p ON a.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" _
                             & " WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 " & strWhere & " group by OtherFoodName,OrderStatusID,ProductSetType,a.VATType, REPLACE(p.ProductCode,'TW:',''), REPLACE(pd.ProductDeptCode,'TW:',''),REPLACE(pg.ProductGroupCode,'TW:','')) aa " _
                             & "left outer join DummyGroupOrdering_" & x & " g1 on aa.ProductGroupCode=g1.ProductGroupCode " _
                             & "left outer join DummyDeptOrdering_" & x & " d1 ON aa.ProductDeptCode=d1.ProductDeptCode " _
                             & "left outer join DummyProductOrdering_" & x & " p1 ON aa.ProductCode=p1.ProductCode " _
                             & "left outer join DummyProductOrdering2_" & x & " p2 ON aa.ProductCode=p2.ProductCode " _
                             & "order by g1.GroupOrdering,d1.DeptOrdering,p1.ProductName"
                Else
                    ' Other report types rank the raw group and department codes with DISTINCT and
                    ' no "TW:" filter. These rankings are used only for sorting.
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & x, objCnn)
                    objDB.sqlExecute("create table DummyGroupOrdering_" & x & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
                    objDB.sqlExecute("insert into DummyGroupOrdering_" & x & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & x, objCnn)
                    objDB.sqlExecute("create table DummyDeptOrdering_" & x & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
                    objDB.sqlExecute("insert into DummyDeptOrdering_" & x & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

                    ' Rows are grouped by the real product code and names. ProductSetType -4 rows
                    ' are included here, and their SalePrice counts toward TotalRetailPrice. Only
                    ' set types -1 and -3 are excluded, and only completed bills that have a
                    ' receipt number are read.
                    sqlCmd = "SELECT OtherFoodName,OrderStatusID,ProductSetType,a.VATType, p.ProductCode,p." & ProductName & " As ProductName, pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount" _
                                & " FROM DummyTran a left outer join Products p ON a.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " _
                                & " left outer join DummyGroupOrdering_" & x & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " _
                                & "left outer join DummyDeptOrdering_" & x & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode" _
                                & " WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " group by OtherFoodName,OrderStatusID,ProductSetType,a.VATType, p.ProductCode,p.ProductName, pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName order by g1.GroupOrdering,d1.DeptOrdering,p.ProductName"
                End If
                dtSaleData = objDB.List(sqlCmd, objCnn)
                Remark = Remark & "<br>" & DateTimeUtil.CurrentDateTime

                Remark = Remark & "<br>" & DateTimeUtil.CurrentDateTime
            Else
                ' Expanded receipts read the live order tables instead of DummyTran, giving one
                ' row per order line per payment line: a bill paid with two pay types repeats each
                ' line twice. TotalProductSale is per bill and VAT type, and each line's share
                ' c.SalePrice/TotalProductSale spreads bill VAT and OtherAmountDiscount over the
                ' lines. Example, VATType 1: SalePrice 100, TotalProductSale 400, and
                ' TransactionVAT-TransactionExcludeVAT-ServiceChargeVAT = 28 give ProductVAT 7.
                ' OtherAmountDiscount 20 gives CompensateOtherDiscount 5, so SalePriceBeforeVAT is
                ' 88. The dt.LangID test drops bills with no document type row in that language.
                sqlCmd = "SELECT c.OtherPercentDiscount AS OPercentDiscount, d.Amount AS AmountPaid, d.PaymentVAT AS AmountPaidVAT," _
                & "a.TransactionID AS TID, a.ComputerID AS CID, b.OrderDetailID AS OID, a.*," _
                & "b.OrderDetailID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.Amount,b.VATType,b.StaffID AS ServiceStaffID,b.SubRoomID,b.StartTime,b.DurationTime," _
                & "b.Price,IF(b.ProductSetType=-4,b.Price,b.RetailPrice) As RetailPrice,c.*,d.*,e.PayType,e.PayTypeCode,e.IsSale,e.IsVAT,e.IsOtherReceipt, CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS ReceivedBy, CONCAT(sv.StaffFirstName, ' ', sv.StaffLastName) AS VoidedBy, CONCAT(sd.StaffFirstName, ' ', sd.StaffLastName) AS StaffDiscountName, CONCAT(m.MemberFirstName, ' ', m.MemberLastName) AS MemberName,f.TotalProductSale, " _
                & "a.TransactionVAT-a.TransactionExcludeVAT AS TransactionIncludeVAT, " _
                & "IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale))) AS SalePriceBeforeVAT, " _
                & "IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0)) AS ProductVAT, " _
                & "p.ProductCode,p.ProductName,bn.BankName AS CCBankName,cct.CreditCardType AS CCTypeName, c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale AS CompensateOtherDiscount,DocumentTypeHeader,CouponDiscountID,CouponDiscountTypeID,MemberDiscountID,StaffDiscountID,MemberPriceGroupID,StaffPriceGroupID,ps.PromotionPriceName AS StaffPromotion,pm.PromotionPriceName AS MemberPromotion,t.TableName,t.TableNumber,t.TableID,obk.* " _
                & "FROM ordertransaction a, orderdetail b left outer join orderdiscountdetail c ON  b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Staffs s ON a.PaidStaffID=s.StaffID left outer join Members m ON a.MemberDiscountID=m.MemberID left outer join PayDetail d ON a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID left outer join PayType e ON d.PayTypeID=e.TypeID left outer join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType left outer join Products p ON b.ProductID=p.ProductID left outer join BankName bn ON d.BankName=bn.BankNameID left outer join CreditCardType cct ON d.CreditCardType=cct.CCTypeID left outer join Staffs sv ON a.VoidStaffID=sv.StaffID left outer join Staffs sd ON a.StaffDiscountID=sd.StaffID left outer join PromotionPriceGroup ps ON a.StaffPriceGroupID=ps.PriceGroupID left outer join PromotionPriceGroup pm ON a.MemberPriceGroupID=pm.PriceGroupID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join TableNo t ON a.TableID=t.TableID left outer join OrderBookRecord obk ON b.OrderDetailID=obk.OrderDetailID AND b.ComputerID=obk.ComputerID AND b.TransactionID=obk.TransactionID WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND dt.LangID=" & LangID.ToString & strWhere & " ORDER BY " & strGroupBy

            End If
        Else
            Dim StatusString As String = ""
            If IsSummary = False Then
                StatusString = "  AND a.TransactionStatusID=2"
            End If
            ' When not-in-revenue is enabled, three per-bill totals are prepared in MySQL
            ' temporary tables, which exist only on this connection. They hold sales of product
            ' types marked NotInRevenue 1, sales of those marked 2, and used-package commission.
            ' Each table is keyed and indexed on TransactionID and ComputerID and later
            ' left-joined onto the per-bill rows through JoinGroupBy.
            If (EnableNotInRevenue = True) Then

                Dim TransactionPart As String
                Dim TransactionPart2 As String

                ' The same key list serves as both the selected columns and the GROUP BY. That
                ' gives exactly one row per bill in each temporary table, so the left joins add at
                ' most one row per bill.
                TransactionPart2 = "a.TransactionID,a.ComputerID"
                TransactionPart = "a.TransactionID,a.ComputerID"

                objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyProductRevenue", objCnn)
                objDB.sqlExecute("create temporary table DummyProductRevenue " _
                    & "(TransactionID int, ComputerID int, TotalNotInRevenue1 decimal(18,4))", objCnn)
                objDB.sqlExecute("ALTER TABLE DummyProductRevenue ADD INDEX DummyRevenueIndex (TransactionID,ComputerID)", objCnn)

                ' Only completed bills with a receipt number count. ProductSetType is matched to
                ' ProductType.ProductTypeID to find each line's NotInRevenue flag.
                sqlCmd = "select " & TransactionPart2 & ",SUM(c.SalePrice) AS TotalNotInRevenue1 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID " _
                        & "AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " _
                        & "AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=1 " & strWhere & " group by " & TransactionPart

                objDB.sqlExecute("insert into DummyProductRevenue " & sqlCmd, objCnn)

                'For not in Revenue type 2
                objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyProductRevenue1", objCnn)
                objDB.sqlExecute("create temporary table DummyProductRevenue1 " _
                    & "(TransactionID int, ComputerID int, TotalNotInRevenue2 decimal(18,4))", objCnn)
                objDB.sqlExecute("ALTER TABLE DummyProductRevenue1 ADD INDEX DummyRevenueIndex1 (TransactionID,ComputerID)", objCnn)

                sqlCmd = "select " & TransactionPart2 & ",SUM(c.SalePrice) AS TotalNotInRevenue2 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID " _
                        & "AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " _
                        & "AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=2 " & strWhere & " group by " & TransactionPart

                objDB.sqlExecute("insert into DummyProductRevenue1 " & sqlCmd, objCnn)

                objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyUsedPackage", objCnn)
                objDB.sqlExecute("create temporary table DummyUsedPackage " _
                    & "(TransactionID int, ComputerID int, TotalUsedPackage decimal(18,4))", objCnn)
                objDB.sqlExecute("ALTER TABLE DummyUsedPackage ADD INDEX DummyUsedPackageIndex (TransactionID,ComputerID)", objCnn)

                Dim dtPLevel As DataTable
                Dim RateVATable As String

                ' The used-package amount includes VAT ("V") as soon as any selected level has
                ' DisplayReceiptVATableType 1; otherwise ("E") it is commission only. A package
                ' line with CommissionPrice 100 and CommissionPriceVAT 7 adds 107 under "V" and
                ' 100 under "E".
                dtPLevel = objDB.List("select * from ProductLevel where ProductLevelID IN (" & ShopIDStr & ")", objCnn)

                RateVATable = "E"
                For i = 0 To dtPLevel.Rows.Count - 1
                    If dtPLevel.Rows(i).Item("DisplayReceiptVATableType") = 1 Then
                        RateVATable = "V"
                    End If
                Next

                ' Only package history rows with PackageStatus 1 are counted.
                If RateVATable = "E" Then
                    sqlCmd = "select " & TransactionPart2 & ",SUM(c.CommissionPrice) AS TotalUsedPackage FROM OrderTransaction a, OrderDetail b, PackageHistory c where a.TransactionID=b.TransactionID " _
                        & "AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " _
                        & "AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & strWhere & " group by " & TransactionPart
                Else
                    sqlCmd = "select " & TransactionPart2 & ",SUM(c.CommissionPrice+c.CommissionPriceVAT) AS TotalUsedPackage FROM OrderTransaction a, OrderDetail b, PackageHistory c where a.TransactionID=b.TransactionID " _
                        & "AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " _
                        & "AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & strWhere & " group by " & TransactionPart
                End If

                objDB.sqlExecute("insert into DummyUsedPackage " & sqlCmd, objCnn)

                ' In summary mode the outer query groups by bill, so each joined total is already
                ' a single value per group and is taken as is. The time and date views put many
                ' bills in one group and must sum these totals.
                If IsSummary = True Then
                    AddField = AddField & ",r.TotalNotInRevenue1,r1.TotalNotInRevenue2,TotalUsedPackage"
                Else
                    AddField = AddField & ",SUM(r.TotalNotInRevenue1) AS TotalNotInRevenue1,SUM(r1.TotalNotInRevenue2) AS TotalNotInRevenue2,SUM(up.TotalUsedPackage) AS TotalUsedPackage"
                End If
                ' AddOuterField carries the three totals from the aa subquery into the final
                ' column list. It and AddField stay empty when the feature is off, so the queries
                ' below read correctly either way.
                AddOuterField = ",aa.TotalNotInRevenue1,aa.TotalNotInRevenue2,aa.TotalUsedPackage"
                ' The joins sit between the one-row-per-bill subquery and its GROUP BY. That
                ' attaches them to single bill rows, so the totals are not multiplied by product
                ' lines.
                JoinGroupBy = JoinGroupBy & " left outer join DummyProductRevenue r ON a.TransactionID=r.TransactionID AND a.ComputerID=r.ComputerID" _
                    & " left outer join DummyProductRevenue1 r1 ON a.TransactionID=r1.TransactionID AND a.ComputerID=r1.ComputerID left outer join DummyUsedPackage up ON a.TransactionID=up.TransactionID AND a.ComputerID=up.ComputerID "
            End If

            If IsSummary = True Then
                ' Copies the document-type 11 headers for the requested language. They are joined
                ' to the bill's full tax invoice, so DocTypeHeader shows that invoice's header
                ' next to FReceiptID, FReceiptMonth and FReceiptYear.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & x, objCnn)
                objDB.sqlExecute("create table DummyDocType_" & x & " (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
                objDB.sqlExecute("insert into DummyDocType_" & x & " select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

                ' Returns one row per bill, with SaleDate replaced by the key
                ' "T=<TransactionID>:C=<ComputerID>", e.g. "T=15:C=2", matching the payment query
                ' below. The inner subquery collapses DummyTran lines to one row per bill before
                ' bill amounts such as TransactionVAT are summed; bb sums the line amounts per
                ' bill, and the two are joined on the bill keys. Unlike the other views, this
                ' query has no TransactionStatusID filter, so bills of every status appear along
                ' with their status.
                sqlCmd = "select CAST(CONCAT('T=',aa.TransactionID,':C=',aa.ComputerID) AS CHAR) AS SaleDate,aa.TableName,aa.TransactionID,aa.ComputerID,aa.TransactionStatusID,aa.ReceiptID,aa.ReceiptMonth,aa.ReceiptYear,aa.DocType,aa.DocumentTypeHeader,aa.FReceiptID,aa.FReceiptMonth ,aa.FReceiptYear,aa.DocTypeHeader,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" & AddOuterField & " from (select a.TransactionID,a.ComputerID,TableName,TransactionStatusID,ReceiptID,ReceiptMonth,ReceiptYear,DocType,DocumentTypeHeader,FReceiptID,FReceiptMonth,FReceiptYear,DocTypeHeader,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & AddField & " from ( select count(*),SaleDate,a.TransactionID,a.ComputerID,a.TableName,TransactionVatable,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT,a.OtherAmountDiscount,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader" _
                           & " from DummyTran a left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join OrderTransactionFullTaxInvoice ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID left outer join DummyDocType_" & x & " dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID where dt.LangID=" & LangID.ToString & " AND a.ReceiptID > 0 AND a.ProductSetType NOT IN (-1,-3) " & strWhere & " group by SaleDate,a.TransactionID,a.ComputerID,a.TableName,a.TransactionVatable,a.TransactionVAT) a" & JoinGroupBy & " group by a.TransactionID,a.ComputerID,TransactionStatusID,ReceiptID,ReceiptMonth,ReceiptYear,DocType,DocumentTypeHeader,FReceiptID,FReceiptMonth,FReceiptYear,DocTypeHeader ) aa, " _
                           & " (select TransactionID,ComputerID,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran  a where ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " GROUP BY TransactionID,ComputerID) bb where aa.TransactionID=bb.TransactionID AND aa.ComputerID=bb.ComputerID  Order By aa.DocType,aa.ReceiptYear,aa.ReceiptMonth,aa.ReceiptID"

                ' Payment totals per bill and pay type, with the same "T=..:C=.." key and order as
                ' the bill rows. "where 0=0" lets strWhere, which starts with " AND ", be
                ' appended. No status filter applies here either.
                BankSQLCmd = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where 0=0 " & strWhere & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            Else
                ' The time views keep the same two-part shape. aa sums bill amounts after
                ' collapsing lines to one row per bill, bb sums line amounts, and the two are
                ' joined on DespValue, the grouping key. DespString is the label returned as
                ' SaleDate.
                If ReportByTime = True Then
                    ' GroupByParam 1 groups by weekday. DAYNAME gives the label, and WEEKDAY (0
                    ' for Monday through 6 for Sunday in MySQL) gives the grouping and the order,
                    ' so rows run Monday to Sunday.
                    If GroupByParam = 1 Then
                        sqlCmd = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" & AddOuterField & " from (select DAYNAME(SaleDate) As DespString,WEEKDAY(SaleDate) As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & AddField & " from ( select count(*),SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " group by SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a" & JoinGroupBy & " group by WEEKDAY(SaleDate) ) aa, " _
                                                                & " (select DAYNAME(SaleDate) As DespString,WEEKDAY(SaleDate) As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran  a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " GROUP BY WEEKDAY(SaleDate)) bb where aa.DespValue=bb.DespValue  Order By aa.DespValue"

                        BankSQLCmd = "select DAYNAME(a.SaleDate) AS SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where a.TransactionStatusID=2 " & strWhere & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate),a.PayTypeID"
                    Else
                        ' Any other GroupByParam groups by the hour of OpenTime, 0 to 23, for both
                        ' label and key; a bill opened at 14:35 falls in group 14. The payment
                        ' query groups by the same hour, so its rows line up with these.
                        sqlCmd = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" & AddOuterField & " from (select HOUR(OpenTime) As DespString,HOUR(OpenTime) As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & AddField & " from ( select count(*),OpenTime,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " group by OpenTime,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a" & JoinGroupBy & " group by HOUR(OpenTime) ) aa, " _
                                                             & " (select HOUR(OpenTime) As DespString,HOUR(OpenTime) As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " GROUP BY HOUR(OpenTime)) bb where aa.DespValue=bb.DespValue  Order By aa.DespValue"

                        BankSQLCmd = "select HOUR(a.OpenTime) AS SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where a.TransactionStatusID=2 " & strWhere & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,HOUR(a.OpenTime) order by HOUR(a.OpenTime),a.PayTypeID"
                    End If
                Else
                    ' ViewOption 4 groups by calendar month, with MONTH as the key and the
                    ' DATE_FORMAT '%M' month name as the label. Only the month is grouped, so
                    ' sales in month 3 of two different years share one row.
                    If ViewOption = 4 Then
                        sqlCmd = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" & AddOuterField & " from (select DATE_FORMAT(a.SaleDate,'%M') As DespString,MONTH(SaleDate) As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & AddField & " from ( select count(*),SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " group by SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a" & JoinGroupBy & " group by MONTH(SaleDate) ) aa, " _
                                                                & " (select DATE_FORMAT(a.SaleDate,'%M') As DespString,MONTH(SaleDate) As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran  a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " GROUP BY MONTH(SaleDate)) bb where aa.DespValue=bb.DespValue  Order By aa.DespValue"

                        BankSQLCmd = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where a.TransactionStatusID=2 " & strWhere & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,MONTH(a.SaleDate) order by MONTH(a.SaleDate),a.PayTypeID"
                    Else
                        ' Every other view groups by SaleDate, one row per sale day, and the
                        ' payment query is grouped the same way.
                        sqlCmd = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" & AddOuterField & " from (select SaleDate As DespString,SaleDate As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & AddField & " from ( select count(*),SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " group by SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a" & JoinGroupBy & " group by SaleDate ) aa, " _
                                                               & " (select SaleDate As DespString,SaleDate As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran  a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strWhere & " GROUP BY SaleDate) bb where aa.DespValue=bb.DespValue  Order By aa.DespValue"

                        BankSQLCmd = "select SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where a.TransactionStatusID=2 " & strWhere & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,a.SaleDate order by SaleDate,a.PayTypeID"
                    End If
                End If
            End If
        End If

        Dim dtSummary As DataTable
        Dim dtData As DataTable
        Dim MyRow As DataRow
        Dim AllSumData As DataSet

        ' dtSummary holds the single header row, one label per column, and dtData gets the same
        ' schema for the row builder to fill. Every column added to one is added to the other in
        ' the same order. The header-row code further down must test the same conditions, because
        ' setting an item for a column that was never added throws.
        dtSummary = New DataTable
        dtData = New DataTable
        dtSummary.Columns.Clear()
        dtData.Columns.Clear()

        ' The product layout is fixed: code, name, unit price, quantity, subtotal and total with
        ' percentage columns, plus discount and VAT.
        If ReportByProduct = True Then
            dtSummary.Columns.Add("Property", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            dtSummary.Columns.Add("Header", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("ProductCode", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("ProductName", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("UnitPrice", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("Qty", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("QtyPercent", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("SubTotal", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("SubTotalPercent", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("Discount", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("Total", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("TotalPercent", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("VAT", System.Type.GetType("System.String"))

            MyRow = dtSummary.NewRow
            MyRow.Item("Property") = ""
            MyRow.Item("ColSpan") = 0
            MyRow.Item("Header") = ""
            MyRow.Item("ProductCode") = "Code"
            MyRow.Item("ProductName") = "Product Name"
            MyRow.Item("UnitPrice") = "Unit Price"
            MyRow.Item("Qty") = "Qty"
            MyRow.Item("QtyPercent") = "%"
            MyRow.Item("SubTotal") = "Sub Total"
            MyRow.Item("SubTotalPercent") = "%"
            MyRow.Item("Discount") = "Discount"
            MyRow.Item("Total") = "Total"
            MyRow.Item("TotalPercent") = "%"
            MyRow.Item("VAT") = ""
            dtSummary.Rows.Add(MyRow)

            dtData.Columns.Add("Property", System.Type.GetType("System.String"))
            dtData.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            dtData.Columns.Add("Header", System.Type.GetType("System.String"))
            dtData.Columns.Add("ProductCode", System.Type.GetType("System.String"))
            dtData.Columns.Add("ProductName", System.Type.GetType("System.String"))
            dtData.Columns.Add("UnitPrice", System.Type.GetType("System.String"))
            dtData.Columns.Add("Qty", System.Type.GetType("System.String"))
            dtData.Columns.Add("QtyPercent", System.Type.GetType("System.String"))
            dtData.Columns.Add("SubTotal", System.Type.GetType("System.String"))
            dtData.Columns.Add("SubTotalPercent", System.Type.GetType("System.String"))
            dtData.Columns.Add("Discount", System.Type.GetType("System.String"))
            dtData.Columns.Add("Total", System.Type.GetType("System.String"))
            dtData.Columns.Add("TotalPercent", System.Type.GetType("System.String"))
            dtData.Columns.Add("VAT", System.Type.GetType("System.String"))
        Else
            Dim RateVATable As String
            Dim RowIndex As Integer

            ' This RateVATable defaults to "V" and becomes "E" only when the single chosen shop
            ' has DisplayReceiptVATableType 2. "E" adds the ProductVAT and TotalSaleIncludeVAT
            ' columns, while all-shop reports stay "V". It is separate from the variable of the
            ' same name used for package totals.
            RateVATable = "V"
            If ShopID > 0 Then
                Dim dtPLevel As DataTable
                dtPLevel = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
                ' ShopID must match a ProductLevel row, because Rows(0) on an empty result throws.
                If dtPLevel.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                    RateVATable = "E"
                End If
            End If

            Dim hasPrepaid As Boolean = False
            Dim hasReceiptVat As Boolean = False

            dtSummary.Columns.Add("Property", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            dtSummary.Columns.Add("Header", System.Type.GetType("System.String"))
            dtData.Columns.Add("Property", System.Type.GetType("System.String"))
            dtData.Columns.Add("ColSpan", System.Type.GetType("System.Int32"))
            dtData.Columns.Add("Header", System.Type.GetType("System.String"))

            Dim dtShop As DataTable

            ' dtShop supplies ShopType, which is read only for the receipt-list view of a single
            ' shop.
            dtShop = getInfo.GetProductLevel(ShopID, objCnn)

            'Receipt #
            If ReportByBill = True And ViewOption = 0 And ExpandReceipt = False And ShopID > 0 Then
                If dtShop.Rows(0).Item("ShopType") = 1 Then
                    dtSummary.Columns.Add("Table", System.Type.GetType("System.String"))
                    dtData.Columns.Add("Table", System.Type.GetType("System.String"))
                End If
            Else
                dtSummary.Columns.Add("Bill", System.Type.GetType("System.String"))
                dtData.Columns.Add("Bill", System.Type.GetType("System.String"))
            End If

            dtSummary.Columns.Add("TotalPrice", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("Discount", System.Type.GetType("System.String"))
            dtData.Columns.Add("TotalPrice", System.Type.GetType("System.String"))
            dtData.Columns.Add("Discount", System.Type.GetType("System.String"))

            ' SubTotal appears only for a single shop, and the Blank column only for all shops.
            If ShopID > 0 Then
                dtSummary.Columns.Add("SubTotal", System.Type.GetType("System.String"))
                dtData.Columns.Add("SubTotal", System.Type.GetType("System.String"))
            End If

            dtSummary.Columns.Add("ServiceCharge", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("TotalSale", System.Type.GetType("System.String"))

            dtData.Columns.Add("ServiceCharge", System.Type.GetType("System.String"))
            dtData.Columns.Add("TotalSale", System.Type.GetType("System.String"))

            If ShopID <> 0 Then
                If RateVATable = "E" Then
                    dtSummary.Columns.Add("ProductVAT", System.Type.GetType("System.String"))
                    dtSummary.Columns.Add("TotalSaleIncludeVAT", System.Type.GetType("System.String"))

                    dtData.Columns.Add("ProductVAT", System.Type.GetType("System.String"))
                    dtData.Columns.Add("TotalSaleIncludeVAT", System.Type.GetType("System.String"))
                End If
            End If

            If ShopID = 0 Then
                dtSummary.Columns.Add("Blank", System.Type.GetType("System.String"))
                dtData.Columns.Add("Blank", System.Type.GetType("System.String"))
            End If

            dtSummary.Columns.Add("Vatable", System.Type.GetType("System.String"))
            dtSummary.Columns.Add("TotalVAT", System.Type.GetType("System.String"))

            dtData.Columns.Add("Vatable", System.Type.GetType("System.String"))
            dtData.Columns.Add("TotalVAT", System.Type.GetType("System.String"))

            Dim PayHeader As String


            ' In VB, And binds tighter than Or, so this reads: (by bill with ViewOption 1, 2 or 4)
            ' or by time or (by bill, ViewOption 0, not expanded). Only these views get one
            ' PayType_<id> column per dtResult row, such as PayType_3, followed by TotalPayment
            ' and Diff.
            If ReportByBill = True And (ViewOption = 1 Or ViewOption = 2 Or ViewOption = 4) Or ReportByTime = True Or (ReportByBill = True And ViewOption = 0 And ExpandReceipt = False) Then
                hasPrepaid = False
                hasReceiptVat = False
                For RowIndex = 0 To dtResult.Rows.Count - 1
                    PayHeader = ""

                    ' A pay type with PrepaidDiscountPercent above zero sets hasReceiptVat, which
                    ' adds the TotalRevenue1 column. Its header later gets "<br>Total/Disc".
                    If dtResult.Rows(RowIndex).Item("PrepaidDiscountPercent") > 0 Then
                        hasReceiptVat = True
                        PayHeader = "<br>Total/Disc"
                    End If
                    dtSummary.Columns.Add("PayType_" & dtResult.Rows(RowIndex).Item("PayTypeID").ToString, System.Type.GetType("System.String"))
                    dtData.Columns.Add("PayType_" & dtResult.Rows(RowIndex).Item("PayTypeID").ToString, System.Type.GetType("System.String"))

                    ' A non-sale pay type (IsSale 0) adds the Prepaid and TotalRevenue2 columns
                    ' only when the SummaryPrepaidInSaleReport preference is 1.
                    If dtResult.Rows(RowIndex).Item("IsSale") = 0 Then
                        If dtPos.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then
                            hasPrepaid = True
                        End If
                    End If

                Next
                dtSummary.Columns.Add("TotalPayment", System.Type.GetType("System.String"))
                dtSummary.Columns.Add("Diff", System.Type.GetType("System.String"))

                dtData.Columns.Add("TotalPayment", System.Type.GetType("System.String"))
                dtData.Columns.Add("Diff", System.Type.GetType("System.String"))

                ' The flag is re-read with the same fallback, so a failed read leaves the
                ' not-in-revenue columns out.
                Try
                    EnableNotInRevenue = dtPos.Rows(0).Item("EnableNotInRevenue")
                Catch ex As Exception
                    EnableNotInRevenue = False
                End Try

                Try
                    ' Adds one NotInRevenue_<id> column per type from NotInRevenueType, plus
                    ' Package. Enabling the feature also forces TotalRevenue1. An exception while
                    ' reading the types sets the flag to False.
                    If (EnableNotInRevenue = True) Then

                        Dim dtNotInRevenue As DataTable

                        dtNotInRevenue = NotInRevenueType(objCnn)
                        For RowIndex = 0 To dtNotInRevenue.Rows.Count - 1
                            dtSummary.Columns.Add("NotInRevenue_" & dtNotInRevenue.Rows(RowIndex).Item("NotInRevenueID").ToString, System.Type.GetType("System.String"))
                            dtData.Columns.Add("NotInRevenue_" & dtNotInRevenue.Rows(RowIndex).Item("NotInRevenueID").ToString, System.Type.GetType("System.String"))
                        Next

                        dtSummary.Columns.Add("Package", System.Type.GetType("System.String"))
                        dtData.Columns.Add("Package", System.Type.GetType("System.String"))
                        hasReceiptVat = True


                    End If
                Catch ex As Exception
                    EnableNotInRevenue = False
                End Try

                If hasReceiptVat = True Then
                    dtSummary.Columns.Add("TotalRevenue1", System.Type.GetType("System.String"))
                    dtData.Columns.Add("TotalRevenue1", System.Type.GetType("System.String"))
                End If

                If hasPrepaid = True Then
                    dtSummary.Columns.Add("Prepaid", System.Type.GetType("System.String"))
                    dtSummary.Columns.Add("TotalRevenue2", System.Type.GetType("System.String"))

                    dtData.Columns.Add("Prepaid", System.Type.GetType("System.String"))
                    dtData.Columns.Add("TotalRevenue2", System.Type.GetType("System.String"))

                End If

            End If


            ' Fills the header row. Each condition here mirrors the one that added the column
            ' above, and the loops recompute hasPrepaid and hasReceiptVat the same way, so
            ' TotalRevenue1, Prepaid and TotalRevenue2 get labels exactly when those columns
            ' exist.
            MyRow = dtSummary.NewRow

            If ReportByBill = True And ViewOption = 0 And ExpandReceipt = False And ShopID > 0 Then
                MyRow.Item("Header") = "Receipt #"
                If dtShop.Rows(0).Item("ShopType") = 1 Then
                    MyRow.Item("Table") = "Table"
                End If

            Else
                If ReportByTime = True Then
                    If GroupByParam = 1 Then
                        MyRow.Item("Header") = "Day of Week"
                    Else
                        MyRow.Item("Header") = "Time Range"
                    End If
                ElseIf ViewOption = 4 Then
                    MyRow.Item("Header") = "Month"
                Else
                    ' The plain view over all shops is labelled by shop name; for one shop it is
                    ' labelled by date.
                    If ShopID = 0 Then
                        MyRow.Item("Header") = "Shop Name"
                    Else
                        MyRow.Item("Header") = "Date"
                    End If
                End If

                MyRow.Item("Bill") = "# Bills"
            End If
            MyRow.Item("TotalPrice") = "Total Price"
            MyRow.Item("Discount") = "Disc"

            If ShopID > 0 Then
                MyRow.Item("SubTotal") = "Sub Total"
            End If

            MyRow.Item("ServiceCharge") = "SC"
            MyRow.Item("TotalSale") = "Total Sale"

            If ShopID <> 0 Then
                If RateVATable = "E" Then
                    ' The labels contain "<br>", so the header text is meant to be rendered as
                    ' HTML.
                    MyRow.Item("ProductVAT") = "Product &<br>Service VAT"
                    MyRow.Item("TotalSaleIncludeVAT") = "Total Sale<br>Include VAT"
                End If
            End If
            If ShopID = 0 Then
                MyRow.Item("Blank") = ""
            End If
            MyRow.Item("Vatable") = "Vatable"
            MyRow.Item("TotalVAT") = "Total VAT"

            If ReportByBill = True And (ViewOption = 1 Or ViewOption = 2 Or ViewOption = 4) Or ReportByTime = True Or (ReportByBill = True And ViewOption = 0 And ExpandReceipt = False) Then
                hasPrepaid = False

                hasReceiptVat = False
                For RowIndex = 0 To dtResult.Rows.Count - 1
                    PayHeader = ""
                    If dtResult.Rows(RowIndex).Item("PrepaidDiscountPercent") > 0 Then
                        hasReceiptVat = True
                        PayHeader = "<br>Total/Disc"
                    End If
                    ' The label is the pay type name, with "<br>Total/Disc" added for pay types
                    ' that carry a prepaid discount.
                    MyRow.Item("PayType_" & dtResult.Rows(RowIndex).Item("PayTypeID").ToString) = dtResult.Rows(RowIndex).Item("PayTypeName") + PayHeader

                    If dtResult.Rows(RowIndex).Item("IsSale") = 0 Then

                        If dtPos.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then
                            hasPrepaid = True
                        End If
                    End If

                Next

                MyRow.Item("TotalPayment") = "Total Payment"
                MyRow.Item("Diff") = "Diff"

                Try
                    EnableNotInRevenue = dtPos.Rows(0).Item("EnableNotInRevenue")
                Catch ex As Exception
                    EnableNotInRevenue = False
                End Try

                Try
                    If (EnableNotInRevenue = True) Then

                        Dim dtNotInRevenue As DataTable

                        dtNotInRevenue = NotInRevenueType(objCnn)
                        For RowIndex = 0 To dtNotInRevenue.Rows.Count - 1
                            MyRow.Item("NotInRevenue_" & dtNotInRevenue.Rows(RowIndex).Item("NotInRevenueID").ToString) = dtNotInRevenue.Rows(RowIndex).Item("NotInRevenueName")
                        Next

                        MyRow.Item("Package") = "Used Package"

                        hasReceiptVat = True
                    End If
                Catch ex As Exception
                    EnableNotInRevenue = False
                End Try


                If hasReceiptVat = True Then
                    MyRow.Item("TotalRevenue1") = "Total Revenue"
                End If

                If hasPrepaid = True Then
                    MyRow.Item("Prepaid") = "Total<br>Credit&Prepaid"
                    MyRow.Item("TotalRevenue2") = "Total Revenue"
                End If

            End If
            dtSummary.Rows.Add(MyRow)
        End If

        ' ResultData must be an existing DataSet. Adding a second table named ColumnData would
        ' throw, so each call needs a set that does not already hold one.
        dtSummary.TableName = "ColumnData"
        ResultData.Tables.Add(dtSummary)

        ' Reads the payment work table back with sale pay types (IsSale 1) ahead of non-sale ones
        ' within each pay type. Only the date path uses this command.
        PayTypeSqlCmd = "select * from DummyPayType_" & x & " order by PayTypeID,PayTypeName,IsSale DESC"

        ' Runs whichever detail query the branches above chose, then the payment-detail query,
        ' which may still be the empty BankName default.
        dtSaleData = objDB.List(sqlCmd, objCnn)
        Remark = Remark & "<br>" & DateTimeUtil.CurrentDateTime
        dtBankName = objDB.List(BankSQLCmd, objCnn)
        Remark = Remark & "<br>" & DateTimeUtil.CurrentDateTime

        ' Both builders receive dtData to fill, plus AllSumData and GraphData. The product builder
        ' also gets the time bounds. The date builder gets dtResult for the pay-type columns,
        ' dtBankName and IsSummary.
        If ReportByProduct = True Then
            SaleReportByProductDataTable(dtData, AllSumData, GraphData, ShopID, ViewOption, StartDate, EndDate, dtSaleData, objDB.List("select * from DummyPayType_" & x & " order by PayTypeID,PayTypeName,IsSale DESC", objCnn), dtPayment, TimeStartCriteria, TimeEndCriteria, LangID, objCnn)
        Else
            SaleReportByDateDataTable(dtData, AllSumData, GraphData, ShopID, ViewOption, StartDate, EndDate, dtSaleData, objDB.List(PayTypeSqlCmd, objCnn), dtPayment, dtResult, dtBankName, IsSummary, LangID, objCnn)
        End If

        dtData.TableName = "DataOutput"
        ResultData.Tables.Add(dtData)

        Remark = Remark & "<br>" & DateTimeUtil.CurrentDateTime

        ' AllSumData is never created in this method, so SummaryData holds only what the builder
        ' call left in it.
        SummaryData = AllSumData

        ' The work tables are dropped only after the builders have run, because the product path
        ' reads DummyPayType_ during its call. The suffixed tables are ordinary tables and stay in
        ' the database until these drops.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & x, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)

        ' Dropping the temporary tables here frees their names on this connection for the next
        ' report run on it.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyProductRevenue", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyProductRevenue1", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyUsedPackage", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & x, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & x, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & x, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & x, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering2_" & x, objCnn)
    End Function
#End Region
End Class
