Imports System.IO.StreamWriter
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports Newtonsoft.Json
Imports BackOffice
Imports POSBackOfficeReport
Imports ReportModule.ShareDataTable

Partial Public Class GenReports

    Function MelvilorSaleByGroup(ByRef ResultDataSet As DataSet, ByRef ColumnData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim strWhere As String = ""
        Dim strJoin As String
        Dim dtProductGroup As DataTable
        Dim objConfig As New BackOfficeClass.Configuration.CPreferences
        Dim strSQL, strOrderBy As String
        Dim dtPayType, dtPayDetail, dtInfo As DataTable
        Dim strSort As String = ""

        ' When ShopID is zero or negative no shop filter is added and every shop's sales are
        ' summarised, but the ProductLevel lookups below still use that ShopID and so find no row.
        If ShopID > 0 Then
            strWhere = strWhere & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Both dates must be non-empty or the report covers all dates. They are pasted into the
        ' SQL unchanged, so each must already be a valid MySQL date literal. The range is
        ' half-open: StartDate is included and EndDate is excluded.
        If Not StartDate = "" And Not EndDate = "" Then
            strWhere = strWhere & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        strOrderBy = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        ' dtPayType is not changed here; it is passed straight to MelvilorByGroupOutput at the
        ' end.
        dtPayType = GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)

        Dim dtShop As DataTable
        Dim VatEditType As String
        Dim strPaySQL As String
        ' The shop's DisplayReceiptVATableType picks the RetailPrice formula. Only the value 2
        ' selects "E". Any other value, or a ShopID with no ProductLevel row, keeps "V".
        dtShop = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        VatEditType = "V"
        If dtShop.Rows.Count > 0 AndAlso dtShop.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
            VatEditType = "E"
        End If

        dtInfo = objDB.List("select ProductLevelCode As OutletNo, ProductLevelName As OutletName from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)


        '********** ProductGroup **********
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary", objCnn)
        ' These are MySQL temporary tables, which belong to a single connection. Every later step
        ' must therefore use the same objCnn, or the tables will not be visible.
        objDB.sqlExecute("create temporary table DummySaleGroupSummary (TransactionID int, ComputerID int, TransactionStatusID int, SaleDate datetime,ProductGroupID int,ProductGroupName varchar(200),ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        ' The key matches the per-transaction GROUP BY. Lines whose product has no group all fall
        ' into ProductGroupID 0. If one transaction and group came out as two rows, the insert
        ' would fail on the duplicate key.
        objDB.sqlExecute("ALTER TABLE DummySaleGroupSummary ADD PRIMARY KEY (TransactionID,ComputerID,ProductGroupID)", objCnn)
        ' The two SELECTs differ only in RetailPrice. In "E" mode, VAT is taken out of VATType 1
        ' lines. Example with SalePrice 107, TotalRetailPrice 107 and VATPercent 7: (107 +
        ' 0*107/100)*100/107 = 100. A ProductSetType -4 line gives SalePrice*100/(100+VATPercent).
        If VatEditType = "E" Then
            ' Lines of ProductSetType -1, -3, 14 and 16 are skipped. Price counts only set types
            ' >= 0 or -4. Products missing a dept or group are reported as group 0, named '-',
            ' with ordering -1. For VAT, VATType 1 treats the price as VAT-inclusive (107*7/107 =
            ' 7), VATType 0 adds none, and any other type adds VAT on top (100*7/100 = 7).
            strSQL = "select a.TransactionID,a.ComputerID,a.TransactionStatusID,a.SaleDate," & _
                "IF(pg.ProductGroupID is NULL,0,pg.ProductGroupID),IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName),IF(pg.ProductGroupOrdering is NULL,-1,pg.ProductGroupOrdering)," & _
                "SUM(b.Amount) AS Amount," & _
                "Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),2) AS Price," & _
                "SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice," & _
                "Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, (c.SalePrice + (c.TotalRetailPrice-c.SalePrice) * (100+a.VATPercent) / 100) * 100 / (100+a.VATPercent) ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice * 100 / (100+a.VATPercent),c.SalePrice),0))),2) AS RetailPrice, " & _
                "Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),2) AS VATAmount, " & _
                "Round(SUM(c.SalePrice),2) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                " from OrderTransaction a" & _
                " inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                " left outer join Products p ON  b.ProductID=p.ProductID" & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                " left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID" & _
                " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & strWhere & _
                " GROUP BY a.TransactionID,a.ComputerID,pg.ProductGroupID,pg.ProductGroupName"
        Else
            ' In "V" mode RetailPrice is just TotalRetailPrice, or SalePrice for set type -4, with
            ' no VAT removed.
            strSQL = "select a.TransactionID,a.ComputerID,a.TransactionStatusID,a.SaleDate," & _
                "IF(pg.ProductGroupID is NULL,0,pg.ProductGroupID),IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName),IF(pg.ProductGroupOrdering is NULL,-1,pg.ProductGroupOrdering)," & _
                "SUM(b.Amount) AS Amount," & _
                "Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),2) AS Price," & _
                "SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice," & _
                "Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))),2) AS RetailPrice, " & _
                "Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),2) AS VATAmount, " & _
                "Round(SUM(c.SalePrice),2) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                " from OrderTransaction a" & _
                " inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                " left outer join Products p ON  b.ProductID=p.ProductID" & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                " left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID" & _
                " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & strWhere & _
                " GROUP BY a.TransactionID,a.ComputerID,pg.ProductGroupID,pg.ProductGroupName"

        End If
        ' The insert fills the columns by position, so the SELECT must list them in the same order
        ' as the CREATE. Every transaction status is kept here and filtered later.
        objDB.sqlExecute("insert into DummySaleGroupSummary " & strSQL, objCnn)
        ' The column list is built from every status in DummySaleGroupSummary, not only status 2.
        ' A group whose summed quantity is exactly zero is left out. The list is ordered by
        ' ProductGroupOrdering and then name, so ungrouped items (ordering -1) come first.
        strSQL = "select sum(Amount),ProductGroupID,ProductGroupName from DummySaleGroupSummary group by ProductGroupID,ProductGroupName having sum(Amount)<>0 order by ProductGroupOrdering,ProductGroupName"

        ColumnData = objDB.List(strSQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("create temporary table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
        objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=1", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate", objCnn)
        ' This table holds one row per sale date and product group, summed only from rows with
        ' TransactionStatusID 2.
        objDB.sqlExecute("create temporary table DummySaleGroupSummaryByDate (SaleDate datetime,ProductGroupID int,ProductGroupName varchar(200),ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        strSQL = "select SaleDate,ProductGroupID,ProductGroupName,ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) from DummySaleGroupSummary where TransactionStatusID=2 group by SaleDate,ProductGroupID,ProductGroupName,ProductGroupOrdering"
        objDB.sqlExecute("insert into DummySaleGroupSummaryByDate " & strSQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate", objCnn)
        objDB.sqlExecute("create temporary table DummyOrderTransactionByDate (SaleDate datetime,NoCustomer int,TransactionVATable decimal(18,4),TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4))", objCnn)
        ' This gives per-day receipt totals under the same shop and date filters, again only
        ' status 2 with a receipt number. ServiceCharge is rounded to 2 places on each receipt
        ' before summing.
        strSQL = "select SaleDate,SUM(NoCustomer),SUM(TransactionVATable),SUM(TransactionVAT),SUM(TransactionExcludeVAT),SUM(Round(ServiceCharge,2)),SUM(ServiceChargeVAT) from OrderTransaction a where TransactionStatusID=2 AND ReceiptID>0 " & strWhere & " group by SaleDate"
        objDB.sqlExecute("insert into DummyOrderTransactionByDate " & strSQL, objCnn)

        ' Each day row is joined to every group row of that day. The transaction-level sums
        ' (VATable, customers, VAT, service charge) therefore repeat the whole day's figure on
        ' every group row and are not split between groups. TransactionKey is the sale date
        ' written as day, month and year digits with no separators. TotalDiscount adds all
        ' discount columns plus TotalRetailPrice minus Price; for example, retail 120, price 100
        ' and member discount 5 give 25.
        strSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') As TransactionKey,2 As TransactionStatusID,c.ProductGroupID,c.ProductGroupName,SUM(a.TransactionVATable) As TransactionVATable,SUM(a.NoCustomer) AS TotalCustomer," & _
                "SUM(a.TransactionVAT) As TransactionVAT,SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT,SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) AS VATAmount, " & _
                "SUM(c.SalePrice) As SalePrice,SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount" & _
                " FROM DummyOrderTransactionByDate a, DummySaleGroupSummaryByDate c where a.SaleDate=c.SaleDate" & _
                " GROUP BY a.SaleDate,c.ProductGroupID,c.ProductGroupName" & _
                " Order By a.SaleDate"

        '********** Pay Detail ********
        strPaySQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT" & _
            " from ordertransaction" & strJoin & " a, paydetail" & strJoin & " b, paytype c" & _
            " where a.transactionid=b.transactionid and a.computerid=b.computerid and a.TransactionStatusID=2 and b.PayTypeID=c.TypeID " & strWhere & _
            " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.SaleDate" & _
            " order by a.SaleDate"
        ' This returns payments per day and pay type for status 2 transactions. The prepaid
        ' discount is rounded to 2 places on each payment line before summing.
        dtPayDetail = objDB.List(strPaySQL, objCnn)

        ' The group query must run before the DROPs below, because it reads two of the temporary
        ' tables.
        dtProductGroup = objDB.List(strSQL, objCnn)
        '********** End Product Group **************

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        ' The DROPs come after every read, and the output step needs only the DataTables already
        ' fetched.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate", objCnn)
        ' MelvilorByGroupOutput fills ResultDataSet from the group columns, the per-day group rows
        ' and the payment tables. The function itself always returns True.
        MelvilorByGroupOutput(ResultDataSet, ShopID, StartDate, EndDate, ColumnData, dtProductGroup, dtPayType, dtPayDetail, LangID, objCnn)

        Return True

    End Function

End Class
