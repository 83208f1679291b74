Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Configuration
Imports POSMySQL
Imports CostingClass
Imports BackOfficeClass
Imports POSBackOfficeReport
Imports pRoMiSeUtil

Partial Public Class ReportV6
    ''' <summary>
    ''' Builds a sales breakdown of order lines grouped under the product each line is linked to,
    ''' and returns it either per transaction (ViewOption 1) or per sale date. The list of product
    ''' names to break down by is handed back through breakDownColumnData. StartDate and EndDate are
    ''' pasted into the SQL unchanged, so they must arrive as ready SQL literals. ShopID is a
    ''' comma-separated list of IDs. All work goes through scratch tables named with a per-call key,
    ''' and those tables are dropped before returning.
    ''' </summary>
    Public Function SaleReportByProductBreakDownByFlexibleProduct(ByRef breakDownColumnData As DataTable, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal AllShopID As String, _
        ByVal ReportOption As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim WhereClause As String = ""
        Dim ShopVATType As DataTable
        Dim sqlStr As String
        Dim lsShopList As String = ""
        Dim ShopIDArray() As String
        Dim ShopVATTypeSQL As String
        Dim GroupBy As String
        Dim blnIsAllShop As Boolean
        Dim blnUseVATableData As Boolean
        Dim TableName As String
        Dim DisplayReceiptVATableType As DataTable
        Dim i As Integer
        Dim ResultData As DataTable
        Dim UniqueKey As String
        Dim CashierVATableSQL As String
        Dim CashierVATSummarySQL As String
        Dim FromClause As String
        Dim ShopVATableType As String
        Dim SaleModeName As String

        lsShopList = ShopID
        ShopIDArray = lsShopList.Split(","c)
        blnIsAllShop = False
        ' The result of this column check is used later to decide whether TransactionExemptVAT is
        ' read from the table or returned as a constant 0.
        blnUseVATableData = getProp.CheckColumnExist("ordertransaction", "TransactionExemptVAT", objCnn)
        ' A "0" anywhere in the list means all shops, and AllShopID replaces the whole list. For
        ' example, "3,0" becomes AllShopID. Any other IDs in the list are ignored.
        For i = 0 To ShopIDArray.Length - 1
            '--> All Shop
            If ShopIDArray(i) = "0" Then
                blnIsAllShop = True
                ShopID = AllShopID
                Exit For
            End If
        Next

        ' Both IDs must be positive to narrow the report to a single transaction. In that mode the
        ' DocType and status filters are not applied, and FromClause is left blank.
        If TransactionID > 0 And ComputerID > 0 Then
            WhereClause = WhereClause & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
            FromClause = " "
            ShopVATTypeSQL = " "
        Else
            WhereClause = WhereClause & " AND a.DocType IN (4,8)"
            ' FromClause is later appended to queries on both OrderTransaction and the scratch
            ' table, each aliased "a", so it can only name columns that exist in both.
            FromClause = " AND a.TransactionStatusID = 2 "
            ShopVATTypeSQL = " AND a.TransactionStatusID IN (5,8) "
        End If

        If ShopID <> "" Then
            WhereClause = WhereClause & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            WhereClause = WhereClause & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        Dim SaleModeID As Integer = 0
        ' Values above 3 select one sale mode by offset. For example, ReportOption 5 gives
        ' SaleModeID 2. Values up to 3 add no sale mode filter.
        If ReportOption > 3 Then
            SaleModeID = ReportOption - 3
            WhereClause = WhereClause & " AND a.SaleMode=" & SaleModeID.ToString
        End If

        ' When ViewOption is 2, StaffID is added in front of the default grouping.
        GroupBy = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        If ViewOption = 2 Then
            GroupBy = " s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        End If

        ' When the list holds several shops, only the first returned row is read below, so that
        ' row decides the VAT display type. At least one matching row must exist.
        ShopVATType = objDB.List("select * from ProductLevel where ProductLevelID IN (" & ShopID.ToString & ")", objCnn)
        ShopVATableType = "V"
        If blnIsAllShop Then
            ' For all shops, a single non-deleted shop with display type 2 is enough to switch the
            ' whole report to "E".
            DisplayReceiptVATableType = objDB.List("select count(*) As TotalRecord from ProductLevel where DisplayReceiptVATableType=2 AND Deleted=0", objCnn)
            If DisplayReceiptVATableType.Rows(0)("TotalRecord") > 0 Then
                ShopVATableType = "E"
            End If
        Else
            If ShopVATType.Rows(0)("DisplayReceiptVATableType") = 2 Then
                ShopVATableType = "E"
            End If
        End If

        ' The hyphens are removed from the GUID so it can form part of a table name. The key makes
        ' every scratch table private to this call, so reports running at the same time on the
        ' same database do not collide.
        UniqueKey = Replace(getInfo.GenerateGUID(), "-", "")

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleBreakDonwSummary_" & UniqueKey, objCnn)
        objDB.sqlExecute("create table DummyFlexibleBreakDonwSummary_" & UniqueKey & " (SaleMode tinyint, SaleModeName varchar(100), PrefixText varchar(30)," & _
                         "ShopVATType smallint, ShopID int, TransactionID int, ComputerID int, TableID int,TransactionStatusID int, SaleDate datetime, FlexibleProductCode varchar(30), " & _
                         "FlexibleProductName varchar(200), ProductGroupCode varchar(50),ProductGroupName varchar(200), ProductDeptCode varchar(50),ProductDeptName varchar(200), " & _
                         "ProductCode varchar(50), ProductName varchar(200), Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4)," & _
                         "VATAmount decimal(18,4),SalePrice decimal(18,4))", objCnn)
        ' The inner joins through OrderProductLinkDetail to a second OrderDetail row keep only
        ' lines that are linked to another line. That other line's product (p2) becomes the
        ' flexible product. Unlinked lines never reach the scratch table. ReceiptID must be above
        ' 0, and ProductSetType values -1, -3, 14 and 16 are left out.
        sqlStr = "INSERT INTO DummyFlexibleBreakDonwSummary_" & UniqueKey & "(SaleMode, SaleModeName, PrefixText, ShopVATType, ShopID, TransactionID, ComputerID, TableID, " & _
                         " TransactionStatusID, SaleDate, FlexibleProductCode, FlexibleProductName, ProductGroupCode, ProductGroupName, " & _
                         " ProductDeptCode, ProductDeptName, ProductCode, ProductName, Amount, Price, TotalRetailPrice, RetailPrice, VATAmount, " & _
                         " SalePrice) select b.SaleMode,sm.SaleModeName,sm.PrefixText,pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TableID," & _
                         "a.TransactionStatusID,a.SaleDate, IF(p2.ProductCode is NULL,'',p2.ProductCode) as FlexibleProductCode, " & _
                         " IF(p2.ProductName is NULL,'-',p2.ProductName) as FlexibleProductName, " & _
                         " IF(pg.ProductGroupCode is NULL,'',pg.ProductGroupCode) as ProductGroupCode, " & _
                         " IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName) as ProductGroupName, IF(pd.ProductDeptCode is NULL,'',pd.ProductDeptCode) as ProductDeptCode, " & _
                         " IF(pd.ProductDeptName is NULL,'-',pd.ProductDeptName) as ProductDeptName, IF(p.ProductCode is NULL,'',p.ProductCode) as ProductCode, " & _
                         " IF(p.ProductName is NULL,'-',p.ProductName) as ProductName, " & _
                         " SUM(b.Amount) AS Amount," & _
                         " Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),4) AS Price," & _
                         "SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice," & _
                         " Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,(c.SalePrice + (c.TotalRetailPrice-c.SalePrice) * (100+a.VATPercent) / 100) * 100 / (100+a.VATPercent),c.TotalRetailPrice) ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,c.SalePrice * 100 / (100+a.VATPercent), c.SalePrice),c.SalePrice),0))),4) AS RetailPrice, " & _
                         " Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),4) AS VATAmount, " & _
                         " Round(SUM(c.SalePrice),4) AS SalePrice from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                         " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                         " INNER JOIN OrderProductLinkDetail ol ON b.TransactionID = ol.TransactionID AND b.ComputerID = ol.ComputerID AND b.OrderDetailID = ol.OrderDetailID " & _
                         " INNER JOIN OrderDetail od2 ON od2.TransactionID = ol.TransactionID AND od2.ComputerID = ol.ComputerID AND od2.OrderDetailID = ol.OrderLinkID " & _
                         " INNER JOIN Products p2 ON od2.ProductID = p2.ProductID " & _
                         " left outer join Products p ON  b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
                         " left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID " & _
                         " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID " & _
                         " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & WhereClause
        ' The grouping is per transaction, sale mode, shop and product/flexible-product pair, so
        ' each scratch row totals one product under one flexible product within one transaction.
        sqlStr = sqlStr & _
                         " GROUP BY b.SaleMode,sm.SaleModeName,sm.PrefixText,pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TableID, " & _
                         " pg.ProductGroupCode,pg.ProductGroupName,pd.ProductDeptCode, pd.ProductDeptName, p.ProductCode, p.ProductName, p2.ProductCode, p2.ProductName "
        objDB.sqlExecute(sqlStr, objCnn)

        ' Products whose net quantity or net retail price sums to zero are left out of the column
        ' list. The list is sorted by name.
        sqlStr = "select ProductName, Sum(Amount) from DummyFlexibleBreakDonwSummary_" & UniqueKey & " Group by ProductName having sum(Amount)<>0 AND sum(RetailPrice)<>0 order by ProductName"
        breakDownColumnData = objDB.List(sqlStr, objCnn)

        '--------------- summary data ------------------
        If ViewOption = 1 Then ' By Transaction
            ' Copies document type 11 headers for the chosen language. The copy is joined as dt1
            ' to label the linked full tax invoice.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" + UniqueKey, objCnn)
            objDB.sqlExecute("create table DummyDocType_" + UniqueKey + " (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
            objDB.sqlExecute("insert into DummyDocType_" + UniqueKey + " select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType " + "where DocumentTypeID=11 AND langid=" + LangID.ToString, objCnn)

            ' ReportOption 1 leaves out the sale mode columns. Any other value adds them to both
            ' the select list and the GROUP BY, which is why the same string is appended in both
            ' places.
            If ReportOption = 1 Then
                SaleModeName = ""
            Else
                SaleModeName = ",c.SaleMode,c.SaleModeName"
            End If

            CashierVATableSQL = "" : CashierVATSummarySQL = ""
            ' Whichever branch runs, a TransactionExemptVAT column is present, so the result has
            ' the same shape whether or not the database has that column.
            If blnUseVATableData Then
                CashierVATableSQL = CashierVATableSQL & ", a.TransactionExemptVAT as TransactionExemptVAT "
                CashierVATSummarySQL = CashierVATSummarySQL & ", a.TransactionExemptVAT "
            Else
                CashierVATableSQL = CashierVATableSQL & ", 0 as TransactionExemptVAT "
                CashierVATSummarySQL = CashierVATSummarySQL & " "
            End If

            ' The keys have the form "T=15:C=2" for transaction 15 on computer 2, which matches
            ' the TransactionKey built by GetRefundCashFromVoidQRPayment in view 1.
            ' FlexibleProductName is taken with Max because grouping is by ProductName only. If
            ' one product sits under several flexible products in a transaction, a single name is
            ' shown.
            sqlStr = "select c.ShopVATType,a.ShopID,CAST(CONCAT('S=',a.SessionID,':C=',a.CloseComputerID) AS CHAR(200)) AS SessionKey, CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID, Max(c.FlexibleProductName) as FlexibleProductName, c.ProductName,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader,a.TransactionVATable As TransactionVATable,1 As TotalBill,a.NoCustomer AS TotalCustomer,a.TransactionVAT As TransactionVAT,a.TransactionExcludeVAT As TransactionExcludeVAT,a.ServiceCharge As ServiceCharge, a.ServiceChargeVAT As ServiceChargeVAT"
            sqlStr = sqlStr & CashierVATableSQL
            ' The filter on dt.LangID in the WHERE clause drops any transaction that has no
            ' document type header in LangID, even though dt is an outer join.
            sqlStr = sqlStr & _
                         ",CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff,CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff, ss.OpenSessionDateTime,ss.CloseSessionDateTime,t.RegistrationNumber" & SaleModeName & _
                         ",SUM(c.Amount) AS Amount,SUM(c.Price) As Price, SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) As VATAmount, SUM(c.SalePrice) As SalePrice " & _
                         "FROM OrderTransaction a inner join DummyFlexibleBreakDonwSummary_" & UniqueKey & " c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & _
                         " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID)" & _
                         " left outer join OrderFullTaxInvoiceLink ofl ON a.TransactionID=ofl.TransactionID AND a.ComputerID=ofl.ComputerID AND ofl.FullTaxStatus=2" & _
                         " left outer join OrderTransactionFullTaxInvoice ft ON ofl.FullTaxInvoiceID=ft.FullTaxInvoiceID AND ofl.FullTaxInvoiceComputerID=ft.FullTaxInvoiceComputerID AND " & _
                         "ft.FullTaxStatus=2" & _
                         " left outer join DummyDocType_" & UniqueKey & " dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID " & _
                         "left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join ComputerName t on a.CloseComputerID=t.ComputerID left outer join staffs os ON ss.OpenStaffID=os.StaffID left outer join staffs cs ON ss.CloseStaffID=cs.StaffID " & _
                         "where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & " group by c.ShopVATType,a.ShopID,a.SessionID,a.CloseComputerID,a.TransactionID,a.ComputerID, c.ProductName, " & _
                         " a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID,ft.ReceiptMonth,ft.ReceiptYear, " & _
                         " dt1.DocumentTypeHeader,a.TransactionVATable,a.NoCustomer,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT, " & _
                         " os.StaffFirstName,os.StaffLastName,cs.StaffFirstName,cs.StaffLastName,ss.OpenSessionDateTime,ss.CloseSessionDateTime,t.RegistrationNumber" & SaleModeName & CashierVATSummarySQL & _
                         " Order By a.SessionID,a.CloseComputerID,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID, ProductName"
        Else
            ' Date view. Scratch rows are rolled up per sale date and product, plus sale mode when
            ' ReportOption is not 1. In single-transaction mode FromClause is blank, so no status
            ' filter applies.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexBreakSummaryByDate_" & UniqueKey, objCnn)

            If ReportOption = 1 Then
                objDB.sqlExecute("create table DummyFlexBreakSummaryByDate_" & UniqueKey & " (SaleDate datetime, ProductName varchar(200), Amount decimal(18,4), " & _
                    "Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4), " & _
                    " VATAmount decimal(18,4),SalePrice decimal(18,4))", objCnn)
                sqlStr = "select SaleDate,ProductName, SUM(Amount),SUM(Price), SUM(TotalRetailPrice), SUM(RetailPrice), SUM(VATAmount), SUM(SalePrice) " & _
                        "from DummyFlexibleBreakDonwSummary_" & UniqueKey & " a where 0=0 " & FromClause & " group by SaleDate,ProductName "
            Else
                objDB.sqlExecute("create table DummyFlexBreakSummaryByDate_" & UniqueKey & " (SaleDate datetime,SaleMode tinyint, SaleModeName varchar(100), " & _
                    " PrefixText varchar(30),ProductName varchar(200),Amount decimal(18,4), " & _
                    " Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4)," & _
                    "VATAmount decimal(18,4),SalePrice decimal(18,4)) ", objCnn)
                sqlStr = "select SaleDate,SaleMode,SaleModeName,PrefixText,ProductName,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice), " & _
                            " SUM(VATAmount),SUM(SalePrice) from DummyFlexibleBreakDonwSummary_" & UniqueKey & " a where 0=0 " & FromClause & " group by SaleDate,SaleMode,SaleModeName,PrefixText,ProductName"
            End If
            ' The INSERT has no column list, so the select order must match the CREATE TABLE order
            ' of the branch above.
            objDB.sqlExecute("insert into DummyFlexBreakSummaryByDate_" & UniqueKey & " " & sqlStr, objCnn)

            ' Here the exempt VAT is summed per date rather than read per transaction.
            CashierVATableSQL = ""
            If blnUseVATableData Then
                CashierVATableSQL = CashierVATableSQL & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
            Else
                CashierVATableSQL = CashierVATableSQL & ", 0 as TransactionExemptVAT "
            End If

            '-------- Summary of Bill Amount ------------
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & UniqueKey, objCnn)
            ' Bill totals are read straight from OrderTransaction with the same filters. Every
            ' receipt of the day is counted, including receipts that have no linked lines in the
            ' breakdown.
            objDB.sqlExecute("create table DummyOrderTransactionByDate_" & UniqueKey & " (SaleDate datetime,TotalBill int,NoCustomer int,TransactionVATable decimal(18,4), " & _
                "TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4), " & _
                "ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), TransactionExemptVAT decimal(18,4))", objCnn)
            ' Counting distinct TransactionID/ComputerID pairs stops the same transaction number
            ' on two computers from being counted as one bill.
            sqlStr = "select SaleDate,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(NoCustomer),SUM(TransactionVATable),SUM(TransactionVAT),SUM(TransactionExcludeVAT)" & _
                     ",SUM(ServiceCharge),SUM(ServiceChargeVAT) " & CashierVATableSQL & " from OrderTransaction a where ReceiptID>0 " & WhereClause & FromClause & _
                     " group by SaleDate"
            objDB.sqlExecute("insert into DummyOrderTransactionByDate_" & UniqueKey & "(SaleDate, TotalBill, NoCustomer, TransactionVATAble, TransactionVAT, " & _
                            "TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, TransactionExemptVAT) " & sqlStr, objCnn)

            ' This SaleModeName is reused in both the select list and the GROUP BY, so its
            ' trailing comma is part of the string.
            If ReportOption = 1 Then
                SaleModeName = ""
            Else
                SaleModeName = "c.SaleMode,c.SaleModeName,c.PrefixText,"
            End If

            ' Each date has exactly one bill-totals row. Joining on SaleDate therefore repeats
            ' that day's bill figures on every product row of the day. Callers must not add them
            ' up across products. TransactionKey is the day, month and year as digits with no
            ' separators, the same form used in the date view of GetRefundCashFromVoidQRPayment.
            sqlStr = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') As TransactionKey,2 As TransactionStatusID," & SaleModeName & "c.ProductName," & _
                         "SUM(a.TransactionVATable) As TransactionVATable,SUM(a.TotalBill) As TotalBill, SUM(a.NoCustomer) AS TotalCustomer," & _
                         "SUM(a.TransactionVAT) As TransactionVAT,SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT,SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT, " & _
                         "SUM(a.TransactionExemptVAT) as TransactionExemptVAT, " & _
                         "SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice " & _
                         "FROM DummyOrderTransactionByDate_" & UniqueKey & " a, DummyFlexBreakSummaryByDate_" & UniqueKey & " c where a.SaleDate=c.SaleDate " & _
                         "GROUP BY a.SaleDate," & SaleModeName & "c.ProductName " & _
                         "Order By a.SaleDate, ProductName "
        End If

        Dim ErrMessage As String = sqlStr
        ErrMessage = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(ErrMessage, "'", "''") & "', {ts '" & Now.Year & Format(Now(), "-MM-dd HH:mm:ss") & "'})"

        ' sqlStr now holds whichever summary query the view option built, and it reads the scratch
        ' tables that must still exist at this point.
        ResultData = objDB.List(sqlStr, objCnn)

        ' Each table is dropped with IF EXISTS because the two views create different sets of
        ' scratch tables.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexBreakSummaryByDate_" & UniqueKey, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleBreakDonwSummary_" & UniqueKey, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & UniqueKey, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & UniqueKey, objCnn)

        Return ResultData
    End Function

    ''' <summary>
    ''' Matches each payment info row to its transaction on ComputerID and TransactionID. The date
    ''' range includes both StartDate and EndDate, unlike the breakdown, which stops before EndDate.
    ''' </summary>
    Public Function GetTELRETRO_CocaPaymentInfo(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlStr As String
        sqlStr = "Select ot.SaleDate, rp.* From OrderTransaction ot, TELRETRO_PaymentInfo rp" + _
                    " Where ot.ComputerID = rp.ComputerID AND ot.TransactionID = rp.TransactionID AND " + _
                    " ot.SaleDate >= " & StartDate & " AND ot.SaleDate <= " & EndDate & _
                    " AND ot.ShopID IN (" & ShopID & ") Order By ot.SaleDate, ot.TransactionID, ot.ComputerID "

        Return objDB.List(sqlStr, objCnn)
    End Function


    ''' <summary>
    ''' Sums CashOutPrice times CashMovement over cash-out lines of type 6 in status-2 cash-out
    ''' transactions, filtered by CashOutDate with both ends included. viewOption 1 groups by the
    ''' referenced sale transaction and returns "T=..:C=.." keys. Any other value groups by shop and
    ''' cash-out date and returns date keys, matching the two views of the breakdown.
    ''' </summary>
    Public Function GetRefundCashFromVoidQRPayment(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal viewOption As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlStr As String
        If viewOption = 1 Then
            sqlStr = "Select ot.ReferenceTransactionID as TransactionID, ot.ReferenceComputerID as ComputerID, ot.ShopID, ot.CashOutDate as SaleDate, CAST(CONCAT('T=',ot.ReferenceTransactionID,':C=',ot.ReferenceComputerID) AS CHAR(200)) AS TransactionKey," + _
                       " Sum(od.CashOutPrice * ot.CashMovement) AS RefundCash from CashOutOrderTransaction ot, CashOutOrderDetail od" + _
                       " where ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " + _
                       " od.CashOutType = 6 AND ot.CashOutDate >= " & StartDate + _
                       " AND ot.CashOutDate <= " & EndDate + " AND " + _
                       " ot.ShopID IN (" & ShopID & ") Group By ot.ReferenceTransactionID, ot.ReferenceComputerID, ot.ShopID, ot.CashOutDate " + _
                       "Order By SaleDate, ComputerID,TransactionID "
        Else
            sqlStr = "Select ot.ShopID, ot.CashOutDate as SaleDate, DATE_FORMAT(ot.CashOutDate,'%d%m%Y') As TransactionKey," + _
                       " Sum(od.CashOutPrice * ot.CashMovement) AS RefundCash from CashOutOrderTransaction ot, CashOutOrderDetail od" + _
                       " where ot.TransactionStatusID = 2 AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " + _
                       " od.CashOutType = 6 AND ot.CashOutDate >= " & StartDate + _
                       " AND ot.CashOutDate <= " & EndDate + " AND " + _
                       " ot.ShopID IN (" & ShopID & ") Group By ot.ShopID, ot.CashOutDate Order By SaleDate "
        End If

        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Returns the bill print history rows with FrontFunctionID 3 for the period, each with the
    ''' code and name of the staff member who asked for the print. Within each transaction the most
    ''' recent print comes first. A failure of any kind returns an empty DataTable, so callers see
    ''' no rows rather than an exception.
    ''' </summary>
    Public Function GetRequestBillStaffInfo(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim dt As DataTable
        Dim sqlStr As String
        Try
            sqlStr = "Select ot.SaleDate, hb.*, s.StaffCode as RequestStaffCode, s.StaffFirstName as RequestStaffFirstName, " + _
                " s.StaffLastName as RequestStaffLastName From OrderTransaction ot, HistoryOfPrintBillDetail hb, Staffs s" + _
                " Where ot.ComputerID = hb.ComputerID AND ot.TransactionID = hb.TransactionID AND hb.RequestPrintBillStaffID = s.StaffID AND " + _
                " ot.SaleDate >= " & StartDate & " AND ot.SaleDate <= " & EndDate + _
                " AND ot.ShopID IN (" & ShopID & ") AND " + _
                " hb.FrontFunctionID = 3" & _
                " Order By ot.SaleDate, ot.TransactionID, ot.ComputerID, PrintDateTime DESC "
            dt = objDB.List(sqlStr, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try
        Return dt
    End Function
End Class
