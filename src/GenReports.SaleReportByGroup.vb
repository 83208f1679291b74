Imports POSMySQL.POSControl
Imports System.Data
Imports System.Data.SqlClient
Imports BackOfficeClass.Configuration
Imports BackOfficeClass.Deposit
Imports BackOfficeClass.Issue
Imports BackOfficeClass.Inventory
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Member
Imports BackOfficeClass.Council
Imports BackOfficeClass.Txn
Imports BackOfficeClass.Programming_Tools
Imports System.Math
Imports BackOfficeClass.Security
Imports PreGenDataSQL.GenDataSQL
Imports POSDBSQLFront
Imports Newtonsoft.Json.Linq

Partial Public Class GenReports

    ''' <summary>
    ''' Builds a product-group sales report from MySQL and returns its main table, and fills the
    ''' ByRef tables with the group columns and the payment, card-type and void breakdowns. A WHERE
    ''' fragment on alias a, built from the transaction, shop and date arguments, is appended to
    ''' most of the queries, and the ShopCode suffix selects copy tables for the payment and card
    ''' queries. Line-level group totals per transaction are first stored in a GUID-suffixed work
    ''' table, and ColumnData and every view are derived from it, so that table must be filled
    ''' before any branch runs. ShopID 0 gives a per-shop view; otherwise ViewOption 1 gives
    ''' per-transaction rows and any other value gives per-date rows. All work tables are dropped at
    ''' the end.
    ''' </summary>
    Public Function SaleReportByGroup(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable,
                                    ByRef PayTypeData As DataTable,
                         ByRef CCTypeList As DataTable,
                         ByRef CCTypeData As DataTable, ByRef VoidData As DataTable,
                         ByVal ViewOption As Integer,
                         ByVal StartDate As String,
                         ByVal EndDate As String,
                         ByVal ShopID As Integer,
                         ByVal TransactionID As Integer,
                         ByVal ComputerID As Integer,
                         ByVal LangID As Integer,
                         ByVal objCnn As MySqlConnection) As DataTable

        ' Accumulates the WHERE fragment shared by the summary and breakdown queries. Each clause
        ' refers to alias a, so every query that appends it must alias OrderTransaction, or its
        ' copy table, as a.
        Dim strStaffConstrain As String = ""
        Dim ColName As String = ""

        Dim PropList As DataTable
        Dim objPref As New BackOfficeClass.Configuration.CPreferences

        ' Only row 0 is read. Its ImportDataToCopyTable flag decides whether the payment and card
        ' queries read the plain tables or shop-suffixed copies.
        PropList = objPref.PropertyInfo(1, objCnn)


        Dim ShopCode As String

        ' Left-pads ShopID with zeros to four characters. ShopID 7 has length 1, so the loop runs
        ' 1 To 3 and gives "0007". ShopID 12345 gives an upper bound of -1, so the loop is skipped
        ' and the code is "12345". ShopCode is appended to the ordertransaction, paydetail and
        ' OrderTransactionFullTaxInvoice table names.
        If PropList.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim ShopCodeExtra As String = ""

            For a = 1 To 4 - Len(ShopID.ToString)
                ShopCodeExtra += "0"
            Next

            ShopCode = ShopCodeExtra & ShopID.ToString
        Else
            ' An empty suffix makes the same queries read the unsuffixed tables.
            ShopCode = ""
        End If

        Dim ProductGroupMappingDT As DataTable
        Dim objDT As DataTable
        Dim VATType As String

        ' A single transaction is selected only when both IDs are positive. That filter then
        ' replaces the DocType filter, so the chosen transaction is reported whatever its DocType.
        If TransactionID > 0 And ComputerID > 0 Then
            strStaffConstrain += " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else
            strStaffConstrain += " AND a.DocType IN (4,8)"
        End If

        ' ShopID 0 adds no shop filter and covers every shop.
        If ShopID > 0 Then
            strStaffConstrain += " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' The dates are inserted verbatim, so callers must pass ready SQL literals such as quoted
        ' date strings. The range includes StartDate and excludes EndDate. If either value is
        ' empty, no date filter applies at all.
        If StartDate <> "" And EndDate <> "" Then
            strStaffConstrain += " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        Dim OrderFormat As String = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        If ViewOption = 2 Then
            OrderFormat = " s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        End If

        ' These calls receive only the shop and dates, not TransactionID or ComputerID.
        PayTypeList = GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)
        CCTypeList = GetSaleCCType(ShopID.ToString, StartDate, EndDate, objCnn)

        Dim ProductLevel As DataTable
        ' Assumes a ProductLevel row exists for a nonzero ShopID, because Rows(0) of this table is
        ' read below whenever ShopID is not 0.
        ProductLevel = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)

        Dim PriceTable As DataTable

        'For All Shop Check if the system to show Excl VAT

        VATType = "V"

        ' VATType becomes "E" in two cases: ShopID is 0 and at least one non-deleted shop has
        ' DisplayReceiptVATableType 2, or the chosen shop has that value. Otherwise it stays "V".
        If ShopID = 0 Then
            PriceTable = objDB.List("select count(*) As TotalRecord from ProductLevel where DisplayReceiptVATableType=2 AND Deleted=0", objCnn)
            If PriceTable.Rows(0)("TotalRecord") > 0 Then
                VATType = "E"
            End If
        Else
            If ProductLevel.Rows(0)("DisplayReceiptVATableType") = 2 Then
                VATType = "E"
            End If
        End If


        ' Removes every hyphen from a GUID (a count of -1 means no limit) to make a per-call
        ' suffix, so the work tables of concurrent report runs on the same database do not clash.
        Dim strRandom As String = Replace(getInfo.GenerateGUID, "-", "", 1, -1, CompareMethod.Binary)

        ' Dropping first clears any table already holding this name before the create.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary_" & strRandom, objCnn)
        ' The insert that fills this table has no column list, so these columns must match the
        ' order of the SELECT columns exactly. Adding a column means changing both in step.
        objDB.sqlExecute("create table DummySaleGroupSummary_" & strRandom & " (ShopVATType smallint, ShopID int, TransactionID int, ComputerID int, TransactionStatusID int, SaleDate datetime,ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)

        ' The mapping is used only when the table exists and holds at least one row. Otherwise
        ' groups come straight from ProductGroup.
        objDT = objDB.List("show tables like 'ProductGroupMapping'", objCnn)

        Dim bTableExists As Boolean = False
        Dim bRecordExists As Boolean = False

        If objDT.Rows.Count > 0 Then
            bTableExists = True

            ProductGroupMappingDT = objDB.List("select * from ProductGroupMapping", objCnn)

            If ProductGroupMappingDT.Rows.Count > 0 Then
                bRecordExists = True
            End If
        End If

        Dim strSQL As String
        Dim strPayTypeSQL As String
        Dim strCCTypeSQL As String
        Dim strVoidSQL As String


        If bTableExists And bRecordExists Then
            ' Produces one row per display VAT type, shop, transaction, computer and mapped group;
            ' unmapped groups fall into code '', name '-' and ordering -1. Price sums TotalPrice
            ' for ProductSetType >= 0 or -4 whatever the VATType. VATAmount extracts the tax for
            ' VATType 1 (107 at 7% gives 107*7/107 = 7), adds tax on top for other nonzero types
            ' (100 at 7% gives 7), and is 0 for VATType 0. With display type 2 and VATType 1,
            ' RetailPrice becomes (90 + 10*1.07)*100/107 = 94.11 for SalePrice 90,
            ' TotalRetailPrice 100 and 7%.
            strSQL = "select pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.SaleDate,IF(pgm.NewProductGroupCode is NULL,'',pgm.NewProductGroupCode),IF(pgm.ProductGroupName is NULL,'-',pgm.ProductGroupName),IF(pgm.ProductGroupOrdering is NULL,-1,pgm.ProductGroupOrdering),SUM(b.Amount) AS Amount,Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),2) AS Price,SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice,Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,(c.SalePrice + (c.TotalRetailPrice-c.SalePrice) * (100+a.VATPercent) / 100) * 100 / (100+a.VATPercent),c.TotalRetailPrice) ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,c.SalePrice * 100 / (100+a.VATPercent), c.SalePrice),c.SalePrice),0))),2) AS RetailPrice, Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),2) AS VATAmount, Round(SUM(c.SalePrice),2) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Products p ON  b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID left outer join ProductGroupMapping pgm ON pg.ProductGroupCode=pgm.ProductGroupCode left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & strStaffConstrain & " GROUP BY pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,pgm.NewProductGroupCode,pgm.ProductGroupName,pgm.ProductGroupOrdering"

        Else
            ' Produces the same columns and totals as the mapped query, but groups on
            ' ProductGroup's own code, name and ordering. Null groups again become '', '-' and -1.
            strSQL = "select pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.SaleDate,IF(pg.ProductGroupCode is NULL,'',pg.ProductGroupCode),IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName),IF(pg.ProductGroupOrdering is NULL,-1,pg.ProductGroupOrdering),SUM(b.Amount) AS Amount,Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),2) AS Price,SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice,Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,(c.SalePrice + (c.TotalRetailPrice-c.SalePrice) * (100+a.VATPercent) / 100) * 100 / (100+a.VATPercent),c.TotalRetailPrice) ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,c.SalePrice * 100 / (100+a.VATPercent), c.SalePrice),c.SalePrice),0))),2) AS RetailPrice, Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),2) AS VATAmount, Round(SUM(c.SalePrice),2) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Products p ON  b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & strStaffConstrain & " GROUP BY pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,pg.ProductGroupCode,pg.ProductGroupName,pg.ProductGroupOrdering"

        End If

        ' Fills the work table once. Every view below reads from it, so this insert has to come
        ' before the branch.
        objDB.sqlExecute("insert into DummySaleGroupSummary_" & strRandom & " " & strSQL, objCnn)

        ' Counts rows of every transaction status. A group appears only when both its total Amount
        ' and its total SalePrice are nonzero. Ordering -1 places ungrouped items before groups
        ' with a non-negative ordering.
        strSQL = "select sum(Amount),ProductGroupCode,ProductGroupName from DummySaleGroupSummary_" & strRandom & " group by ProductGroupCode,ProductGroupName having sum(Amount)<>0 AND sum(SalePrice)<>0 order by ProductGroupOrdering,ProductGroupName"
        ColumnData = objDB.List(strSQL, objCnn)

        ' Holds the DocumentType rows with ID 11 in the requested language. The per-transaction
        ' view joins this table on the full tax invoice's DocType and ComputerID to fetch that
        ' header.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & strRandom, objCnn)
        objDB.sqlExecute("create table DummyDocType_" & strRandom & " (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
        objDB.sqlExecute("insert into DummyDocType_" & strRandom & " select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

        ' ShopID 0 takes precedence over ViewOption, so an all-shop request always yields one
        ' block per shop.
        If ShopID = 0 Then
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByShop_" & strRandom, objCnn)
            objDB.sqlExecute("create table DummySaleGroupSummaryByShop_" & strRandom & " (ShopVATType smallint,ShopID int, ShopCode varchar(50), ShopName varchar(200),ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)

            ' Keeps only status 2 transactions and collapses them by shop and group. The comma
            ' join to ProductLevel drops rows whose shop has no ProductLevel entry.
            strSQL = "select a.ShopVATType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,ProductGroupCode,ProductGroupName,ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) from DummySaleGroupSummary_" & strRandom & " a, ProductLevel pl where a.ShopID=pl.ProductLevelID AND TransactionStatusID=2 group by a.ShopVATType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,ProductGroupCode,ProductGroupName,ProductGroupOrdering"
            objDB.sqlExecute("insert into DummySaleGroupSummaryByShop_" & strRandom & " " & strSQL, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByShop_" & strRandom, objCnn)
            objDB.sqlExecute("create table DummyOrderTransactionByShop_" & strRandom & " (ShopVATType smallint, ShopID int, ShopCode varchar(50), ShopName varchar(200),TotalBill int,NoCustomer int,TransactionVATable decimal(18,4),TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4))", objCnn)

            ' Counts each (TransactionID, ComputerID) pair once as a bill, and sums the
            ' transaction-level customer, VAT and service charge figures per shop.
            strSQL = "select pl.DisplayReceiptVATableType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(NoCustomer),SUM(TransactionVATable),SUM(TransactionVAT),SUM(TransactionExcludeVAT),SUM(a.ServiceCharge),SUM(ServiceChargeVAT) from OrderTransaction a, ProductLevel pl where a.ShopID=pl.ProductLevelID AND TransactionStatusID=2 AND ReceiptID>0 " + strStaffConstrain + " group by pl.DisplayReceiptVATableType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName"

            objDB.sqlExecute("insert into DummyOrderTransactionByShop_" & strRandom & " " & strSQL, objCnn)

            ' Each shop has one totals row and several group rows, so every group row of a shop
            ' carries that shop's full bill, customer and VAT totals; summing those across groups
            ' counts them once per group. TotalDiscount adds the seven discount columns plus
            ' TotalRetailPrice minus Price. For example, a member discount of 5 with retail 100
            ' and price 95 gives 10. TransactionKey is the shop code, the same key used by this
            ' branch's pay, card and void queries.
            strSQL = "select a.ShopVATType,a.ShopID,a.ShopCode,a.ShopName,a.ShopCode As TransactionKey,2 As TransactionStatusID,c.ProductGroupCode,c.ProductGroupName,SUM(a.TransactionVATable) As TransactionVATable,SUM(a.TotalBill) As TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVAT) As TransactionVAT,SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT,SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice,SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount FROM DummyOrderTransactionByShop_" & strRandom & " a, DummySaleGroupSummaryByShop_" & strRandom & " c where a.ShopID=c.ShopID GROUP BY a.ShopID,a.ShopCode,a.ShopName,c.ProductGroupCode,c.ProductGroupName Order By a.ShopCode"

            ' TotalPayDiscount rounds each payment's prepaid discount to two places before
            ' summing; 250 at 10 percent adds 25.00. Rows are grouped per shop, pay type, and the
            ' IsSale and IsVAT flags.
            strPayTypeSQL = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopCode & " a, paydetail" & ShopCode & " b, paytype c, ProductLevel pl where a.transactionid=b.transactionid and a.computerid=b.computerid and a.ShopID=pl.ProductLevelID and a.TransactionStatusID=2 and b.PayTypeID=c.TypeID " & strStaffConstrain & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName order by pl.ProductLevelCode"

            ' Only PayTypeID 2 rows pass the WHERE, which also removes transactions that have no
            ' payment rows despite the outer join. A payment whose card type has no CreditCardType
            ' match is reported as 0 and 'N/A'.
            strCCTypeSQL = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from ordertransaction" & ShopCode & " a left outer join paydetail" & ShopCode & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where a.ReceiptID>0 AND a.TransactionStatusID=2 AND b.PayTypeID=2 " & strStaffConstrain & " group by c.CCTypeID,c.CreditCardType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName order by pl.ProductLevelCode"

            ' For each shop, counts the transactions whose status is not 2 and sums their payment
            ' amounts as VoidAmount.
            strVoidSQL = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey,count(distinct a.TransactionID,a.ComputerID) As NoVoid,SUM(b.Amount) As VoidAmount from OrderTransaction a, PayDetail b, ProductLevel pl where a.ShopID=pl.ProductLevelID AND a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.ReceiptID>0 AND a.TransactionStatusID<>2 " & strStaffConstrain & " group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName"
        ElseIf ViewOption = 1 Then
            ' Produces one row per transaction and group from the work table, which holds every
            ' status, so rows of all statuses appear and each carries its TransactionStatusID. The
            ' WHERE test on dt.LangID drops transactions whose DocType has no DocumentType row in
            ' that language for the closing computer or the shop. SessionKey and TransactionKey
            ' are text keys of the form S=…:C=… and T=…:C=…. Rows are ordered by session, closing
            ' computer and receipt number.
            strSQL = "select c.ShopVATType,a.ShopID,CAST(CONCAT('S=',a.SessionID,':C=',a.CloseComputerID) AS CHAR(200)) AS SessionKey,CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,c.ProductGroupCode,c.ProductGroupName,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader,a.TransactionVATable As TransactionVATable,1 As TotalBill,a.NoCustomer AS TotalCustomer,a.TransactionVAT As TransactionVAT,a.TransactionExcludeVAT As TransactionExcludeVAT,a.ServiceCharge As ServiceCharge,a.ServiceChargeVAT As ServiceChargeVAT,c.Amount AS Amount,c.Price,c.RetailPrice,c.VATAmount, c.SalePrice,(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount,CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff,CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff,ss.*,t.RegistrationNumber FROM OrderTransaction a inner join DummySaleGroupSummary_" & strRandom & " c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join OrderTransactionFullTaxInvoice" & ShopCode & " ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID left outer join DummyDocType_" & strRandom & " dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join ComputerName t on a.CloseComputerID=t.ComputerID left outer join staffs os ON ss.OpenStaffID=os.StaffID left outer join staffs cs ON ss.CloseStaffID=cs.StaffID where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & " Order By a.SessionID,a.CloseComputerID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            ' Groups payments per transaction and pay type with no status filter, keyed by the
            ' same T=…:C=… text as the main rows.
            strPayTypeSQL = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopCode & " a, paydetail" & ShopCode & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & strStaffConstrain & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            ' Reads only PayTypeID 2 payments, grouped per transaction and card type. A card type
            ' with no CreditCardType match becomes 0 and 'N/A'.
            strCCTypeSQL = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from ordertransaction" & ShopCode & " a left outer join paydetail" & ShopCode & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID where b.PayTypeID=2 " & strStaffConstrain & " group by c.CCTypeID,c.CreditCardType,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            ' This view returns a single constant void row with an empty key and zero totals.
            strVoidSQL = "select '' As TransactionKey,0 As NoVoid, 0 As VoidAmount"
        Else
            ' The per-date view rebuilds totals by shop, date and group from the status 2 rows of
            ' the work table.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate_" & strRandom, objCnn)
            objDB.sqlExecute("create table DummySaleGroupSummaryByDate_" & strRandom & " (ShopVATType smallint,ShopID int,SaleDate datetime,ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)

            strSQL = "select ShopVATType,ShopID,SaleDate,ProductGroupCode,ProductGroupName,ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) from DummySaleGroupSummary_" & strRandom & " where TransactionStatusID=2 group by ShopVATType,ShopID,SaleDate,ProductGroupCode,ProductGroupName,ProductGroupOrdering"
            objDB.sqlExecute("insert into DummySaleGroupSummaryByDate_" & strRandom & " " & strSQL, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & strRandom, objCnn)
            ' Keyed only by SaleDate, so this table holds one row per day across all shops that
            ' pass the filter.
            objDB.sqlExecute("create table DummyOrderTransactionByDate_" & strRandom & " (SaleDate datetime,TotalBill int,NoCustomer int,TransactionVATable decimal(18,4),TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4))", objCnn)

            ' Counts bills and sums the transaction figures per SaleDate. VAT is rounded after
            ' summing, while the service charge is rounded per transaction before summing.
            strSQL = "select SaleDate,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(NoCustomer),SUM(TransactionVATable),Round(SUM(TransactionVAT),2),SUM(TransactionExcludeVAT),SUM(Round(ServiceCharge,2)),SUM(ServiceChargeVAT) from OrderTransaction a where TransactionStatusID=2 AND ReceiptID>0 " + strStaffConstrain + " group by SaleDate"
            objDB.sqlExecute("insert into DummyOrderTransactionByDate_" & strRandom & " " & strSQL, objCnn)


            ' Transaction totals have one row per date while group rows are per shop and date, so
            ' each group row carries the whole day's bill, customer and VAT totals. TransactionKey
            ' formats the date as day, month and four-digit year with no separators, matching the
            ' pay, card and void queries below.
            strSQL = "select c.ShopVATType,c.ShopID,a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') As TransactionKey,2 As TransactionStatusID,c.ProductGroupCode,c.ProductGroupName,SUM(a.TransactionVATable) As TransactionVATable,SUM(a.TotalBill) As TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVAT) As TransactionVAT,SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT,SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice,SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount FROM DummyOrderTransactionByDate_" & strRandom & " a, DummySaleGroupSummaryByDate_" & strRandom & " c where a.SaleDate=c.SaleDate GROUP BY c.ShopVATType,c.ShopID,a.SaleDate,c.ProductGroupCode,c.ProductGroupName Order By a.SaleDate"

            ' Applies the same per-payment discount rounding as the shop view, grouped per date,
            ' pay type, and the IsSale and IsVAT flags.
            strPayTypeSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopCode & " a, paydetail" & ShopCode & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and a.TransactionStatusID=2 and b.PayTypeID=c.TypeID " & strStaffConstrain & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.SaleDate order by a.SaleDate"

            ' Groups PayTypeID 2 payments per date and card type, using the same 0 and 'N/A'
            ' fallback for unmatched card types.
            strCCTypeSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from ordertransaction" & ShopCode & " a left outer join paydetail" & ShopCode & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID where a.ReceiptID>0 AND a.TransactionStatusID=2 AND b.PayTypeID=2 " & strStaffConstrain & " group by c.CCTypeID,c.CreditCardType,a.SaleDate order by a.SaleDate"

            ' For each date, counts the transactions whose status is not 2 and sums their payment
            ' amounts.
            strVoidSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,count(distinct a.TransactionID,a.ComputerID) As NoVoid,SUM(b.Amount) As VoidAmount from OrderTransaction a, PayDetail b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.ReceiptID>0 AND a.TransactionStatusID<>2 " & strStaffConstrain & " group by a.SaleDate"

        End If

        ' The breakdowns and the main table are read while the work tables still exist, so the
        ' drops below must stay after these calls.
        PayTypeData = objDB.List(strPayTypeSQL, objCnn)
        CCTypeData = objDB.List(strCCTypeSQL, objCnn)
        VoidData = objDB.List(strVoidSQL, objCnn)
        SaleReportByGroup = objDB.List(strSQL, objCnn)

        ' Drops every possible work table name whichever branch ran; IF EXISTS turns the drops of
        ' tables that were never created into no-ops.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & strRandom, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary_" & strRandom, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate_" & strRandom, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & strRandom, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByShop_" & strRandom, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByShop_" & strRandom, objCnn)
    End Function

End Class
