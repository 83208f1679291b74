Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonConvert

Imports BackOfficeClass
Imports BackOfficeClass.Configuration
Imports pRoMiSeUtil.CommonUtil
Imports pRoMiSeLanguage.pLanguage
Imports pRoMiSeProgramProperty.CProgramPropertySQL
Imports POSMySQL.POSStaticMySQL
Imports PreGenDataSQL.PreGenSQL
Imports POSDBSQLFront.POSUtilSQL
Imports POSBackOfficeReport
Imports POSBackOfficeReport.ReportClass
Imports POSBackOfficeReport.ReportSQL


Partial Public Class ReportV6

#Region "Variable"

#End Region

#Region "Sale Report"

    ''' <summary>
    ''' Builds the sale-by-product-group report data. It returns the main rows, and through the
    ''' ByRef tables it hands back the product-group columns, the payment-type list and rows, the
    ''' credit-card list and rows, the void rows, and the income types and rows. The inputs choose
    ''' the grouping level: per shop when the shop list holds "0", otherwise per transaction or per
    ''' sale date. When isGroupByTableZone is set, the rows are per transaction, month or day within
    ''' table zones. Intermediate sums go into temporary tables whose names carry a per-call suffix,
    ''' and each of them is dropped before returning.
    ''' </summary>
    Private Function SaleReportByGroupOrZone(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByRef CCTypeList As DataTable, ByRef CCTypeData As DataTable, ByRef VoidData As DataTable, ByRef IncomeType As DataTable, ByRef IncomeData As DataTable, ByVal ViewOption As Integer, ByVal receiptSaleNonSaleType As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal AllShopID As String, ByVal ReportOption As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal isGroupByTableZone As Boolean, ByVal zoneID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Sql gathers the shared WHERE fragments that every later query appends: the single-bill
        ' or status/doc-type filter, the shop list, the date range and the sale mode. Sql2, Sql3
        ' and Sql4 finally hold the credit-card, void and income queries. Before that, Sql2 also
        ' carries CREATE TABLE text or extra GROUP BY items in some branches.
        Dim Sql As String = ""
        Dim Sql2 As String = ""
        Dim Sql3 As String = ""
        Dim Sql4 As String = ""
        ' DBNamePrefix is appended to the ordertransaction, paydetail and
        ' OrderTransactionFullTaxInvoice table names in the payment and invoice joins. When it is
        ' empty, the base tables are read.
        Dim DBNamePrefix As String = ""

        ' SelectSQL is reused several times: as the detail query that fills the summary table,
        ' then the column query, then the intermediate inserts, and last as the main report query
        ' run near the end. SelectSQL1 holds the transaction-status filter for counted bills, and
        ' CondVoidSQL holds the status filter for voided bills.
        Dim SelectSQL As String = ""
        Dim SelectSQL1 As String = ""
        Dim CondVoidSQL As String = ""
        Dim RetailVATPostFix As String = ""
        Dim PayTypeField As String = ""
        Dim PayTypeSplitsGroupMode As Boolean = False
        Dim PaymentJoinCondition As String = ""
        Dim PayTypeSQL As String = ""
        Dim ExemptVATSQL As String = ""
        Dim SaleModeSQL As String = ""


        ' Split mode is on only when program property 16 of program type 2 (key 1) exists and its
        ' PropertyValue is 1. A missing row leaves it off.
        PayTypeSplitsGroupMode = False
        Dim tmpDt As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        If tmpDt.Rows.Count > 0 Then
            If tmpDt.Rows(0)("PropertyValue") = 1 Then
                PayTypeSplitsGroupMode = True
            End If
        End If

        ' In normal mode, a payment joins paytype by its own PayTypeID. In split mode, a payment
        ' whose SmartcardType is above 0 joins paytype by that smartcard type instead, and
        ' ConvertToPayTypeID reports the smallest original PayTypeID within each group. Example: a
        ' lone payment with PayTypeID 5 and SmartcardType 3 is listed under paytype 3 with
        ' ConvertToPayTypeID 5. PayTypeField ends with a space and no comma because each query
        ' follows it directly with "from".
        If PayTypeSplitsGroupMode = False Then
            PaymentJoinCondition = "AND b.PayTypeID = c.TypeID "
            PayTypeField = "c.TypeID as ConvertToPayTypeID "
        Else
            PaymentJoinCondition = "AND IF(b.SmartcardType > 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
            PayTypeField = "Min(b.PayTypeID) as ConvertToPayTypeID "
        End If

        ' This needs PropertyInfo(1) to return at least one row. When ImportDataToCopyTable is 1,
        ' the prefix is the shop text left-padded with zeros to four characters: "12" becomes
        ' "0012", and text of four or more characters gets no padding. It uses ShopID as passed
        ' in, before any "0" entry is swapped for AllShopID below.
        Dim objPref As New CPreferences
        Dim objBackPref As DataTable = objPref.PropertyInfo(1, objCnn)
        If objBackPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            For i As Integer = 1 To 4 - Len(ShopID.ToString)
                DBNamePrefix &= "0"
            Next
            DBNamePrefix &= ShopID.ToString
        Else
            DBNamePrefix = ""
        End If


        ' Any entry equal to "0" in the comma-separated ShopID marks an all-shops request. ShopID
        ' is then replaced by AllShopID, and the loop stops at the first match. Example: "3,0"
        ' becomes AllShopID and sets multipleShop, while "3,5" stays as it is and sends the
        ' request down the non-shop paths.
        Dim multipleShop As Boolean = False
        Dim tmpShArr() As String = ShopID.Split(",")
        For i As Integer = 0 To tmpShArr.Length - 1
            If tmpShArr(i) = "0" Then
                multipleShop = True
                ShopID = AllShopID
                Exit For
            End If
        Next

        ' When both TransactionID and ComputerID are positive, every query is narrowed to that
        ' single bill. Both status filters are set to a blank, so the bill is shown whatever its
        ' status or document type.
        If TransactionID > 0 And ComputerID > 0 Then
            Sql = Sql & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
            SelectSQL1 = " "
            CondVoidSQL = " "
        Else
            ' Case 2 keeps document types other than 4 and 8 with status 11, and treats statuses
            ' 12 and 13 as voids. Case 3 keeps any document type with status 2 or 11, and treats
            ' 5, 8, 12 and 13 as voids. Any other value, including the 1 the shorter overloads
            ' pass, keeps document types 4 and 8 with status 2, and treats 5 and 8 as voids.
            Select Case receiptSaleNonSaleType
                Case 2 'Non-Sale
                    Sql = Sql & " AND a.DocType NOT IN (4,8)"
                    SelectSQL1 = " AND a.TransactionStatusID = 11 "
                    CondVoidSQL = " AND a.TransactionStatusID IN (12,13) "

                Case 3 'All Transaction
                    Sql = Sql & " "
                    SelectSQL1 = " AND a.TransactionStatusID IN (2,11) "
                    CondVoidSQL = " AND a.TransactionStatusID IN (5,8,12,13) "

                Case Else
                    Sql = Sql & " AND a.DocType IN (4,8)"
                    SelectSQL1 = " AND a.TransactionStatusID = 2 "
                    CondVoidSQL = " AND a.TransactionStatusID IN (5,8) "
            End Select
        End If


        ' The shop text is spliced in as it is, so it must be a comma-separated list of numeric
        ' IDs. An empty ShopID adds no shop filter.
        If ShopID <> "" Then
            Sql = Sql & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If


        ' Both dates are inserted verbatim, so each must already be a complete SQL date
        ' expression. The range is half-open: sales at the start are kept and sales at the end are
        ' not. If either date is empty, no date filter is added at all.
        If StartDate <> "" And EndDate <> "" Then
            Sql = Sql & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' ReportOption values above 3 filter a single sale mode, numbered from 4 upward; for
        ' example, ReportOption 5 gives SaleMode=2. ReportOption also decides below whether
        ' sale-mode columns are added: 1 leaves them out, and any other value includes them.
        Dim SaleModeID As Integer = 0
        If ReportOption > 3 Then
            SaleModeID = ReportOption - 3
            Sql = Sql & " AND a.SaleMode=" & SaleModeID.ToString
        End If

        Dim GroupOrderField As String = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        If ViewOption = 2 Then
            GroupOrderField = " s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        End If

        ' Both lists are read with the resolved shop list, so an all-shops request is already
        ' expanded to AllShopID by this point.
        PayTypeList = GetSalePayType(ShopID.ToString, StartDate, EndDate, ReportOption, receiptSaleNonSaleType, objCnn)
        CCTypeList = GetSaleCCType(ShopID.ToString, StartDate, EndDate, ReportOption, objCnn)

        Dim CheckColumnExist As Boolean = False

        ' The presence of a TransactionExemptVAT column in OrderTransaction decides each
        ' ExemptVATSQL fragment below. With the column, exempt VAT is read and subtracted in
        ' DiffForPaymentNotCalVAT. Without it, 0.00 is returned and nothing is subtracted.
        CheckColumnExist = POSDBSQLFront.POSUtilSQL.IsFieldNameExist(objDB, objCnn, "OrderTransaction", "TransactionExemptVAT")

        Dim CheckIncomeTableExist As Boolean
        CheckIncomeTableExist = objPref.CheckTableExist("ordertransactionotherincomedetail", objCnn)

        Dim SortbyOption As String = ""
        ' This lists each active other-income type (IncomeStatus=1) that matching bills used,
        ' ordered by IncomeTypeID, under the same shop, date and status filters as the report.
        ' When the income detail table is absent, a "where 0=1" select returns a table with no
        ' rows, so IncomeType is never Nothing.
        If CheckIncomeTableExist Then
            IncomeType = objDB.List("select count(*),b.IncomeTypeID,c.IncomeCode As IncomeName from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.IncomeTypeID=c.IncomeTypeID AND b.IncomeStatus=1 " & Sql & SelectSQL1 & " group by b.IncomeTypeID,c.IncomeCode order by b.IncomeTypeID", objCnn)
        Else
            IncomeType = objDB.List("select * from BankName where 0=1", objCnn)
        End If

        Dim ProductLevelData As DataTable = objDB.List("select * from ProductLevel where ProductLevelID IN (" & ShopID.ToString & ")", objCnn)

        Dim ReceiptVATableType As String = "V"
        If multipleShop = True Then
            Dim VATTypeForEachShopDT As DataTable = objDB.List("select count(*) As TotalRecord from ProductLevel where DisplayReceiptVATableType=2 AND Deleted=0", objCnn)
            If VATTypeForEachShopDT.Rows(0)("TotalRecord") > 0 Then
                ReceiptVATableType = "E"
            End If
        Else
            If ProductLevelData.Rows(0)("DisplayReceiptVATableType") = 2 Then
                ReceiptVATableType = "E"
            End If
        End If


        ' A GUID with its dashes removed gives a 32-character suffix for every temporary table
        ' name. This keeps report runs against the same database from touching each other's
        ' tables. The DROP before CREATE clears any table already under that name.
        Dim tmpTableComputerID As String
        tmpTableComputerID = Replace(getInfo.GenerateGUID(), "-", "", 1, -1, CompareMethod.Binary)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary_" & tmpTableComputerID, objCnn)

        ' The summary table holds one row per transaction, table, sale mode, shop VAT type and
        ' product group, with item quantity, prices, VAT and each discount kind summed. The INSERT
        ' that fills it lists no columns, so the SELECT's column order must match this order
        ' exactly. Adding a column means changing both in the same way.
        objDB.sqlExecute("create table DummySaleGroupSummary_" & tmpTableComputerID & " (SaleMode tinyint, SaleModeName varchar(100), PrefixText varchar(30),ShopVATType smallint, ShopID int, TransactionID int, ComputerID int, TableID int,TransactionStatusID int, SaleDate datetime,ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int, Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4), EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)

        ' Mapping is used only when the ProductGroupMapping table exists and holds at least one
        ' row. An existing but empty table falls back to the plain ProductGroup columns.
        Dim checkMappingTable As DataTable = objDB.List("show tables like 'ProductGroupMapping'", objCnn)
        Dim checkProductGroupMappingExists As Boolean = False
        Dim checkMappingTableWithData As DataTable
        Dim IsProductGroupMapping As Boolean = False

        IsProductGroupMapping = False
        If checkMappingTable.Rows.Count > 0 Then
            checkProductGroupMappingExists = True
            checkMappingTableWithData = objDB.List("select * from ProductGroupMapping", objCnn)
            If checkMappingTableWithData.Rows.Count > 0 Then
                IsProductGroupMapping = True
            End If
        End If


        ' Both variants produce the same columns and differ only in where group code, name and
        ' ordering come from. A product with no group, or with no mapping row in the mapped
        ' variant, gets code '', name '-' and ordering -1, so such items gather in one column.
        ' Only receipted bills (ReceiptID > 0) are read, and item rows with ProductSetType -1, -3,
        ' 14 or 16 are skipped.
        If checkProductGroupMappingExists = True And IsProductGroupMapping = True Then
            ' VATAmount depends on VATType. Type 1 treats the price as VAT-inclusive and extracts
            ' the VAT, type 0 gives none, and any other type adds VAT on top. At 7 percent, a
            ' TotalRetailPrice of 107 gives 7 under type 1, and 100 gives 7 under any other
            ' non-zero type. ProductSetType 0 and above use TotalRetailPrice, -4 uses SalePrice,
            ' and any other set type counts as 0. Price sums TotalPrice for set types 0 and above
            ' or -4.
            SelectSQL = "select b.SaleMode,sm.SaleModeName,sm.PrefixText,pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TableID," & _
               "a.TransactionStatusID,a.SaleDate," & _
               "IF(pgm.NewProductGroupCode is NULL,'',pgm.NewProductGroupCode)," & _
               "IF(pgm.ProductGroupName is NULL,'-',pgm.ProductGroupName)," & _
               "IF(pgm.ProductGroupOrdering is NULL,-1,pgm.ProductGroupOrdering)," & _
               "SUM(b.Amount) AS Amount," & _
               "Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),4) AS Price," & _
               "SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice," & _
               "Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,(c.SalePrice + (c.TotalRetailPrice-c.SalePrice) * (100+a.VATPercent) / 100) * 100 / (100+a.VATPercent),c.TotalRetailPrice) ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,c.SalePrice * 100 / (100+a.VATPercent), c.SalePrice),c.SalePrice),0))),4) AS RetailPrice, " & _
               "Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),4) AS VATAmount, " & _
               "Round(SUM(c.SalePrice),4) AS SalePrice," & _
               "SUM(c.MemberDiscount) AS MemberDiscount," & _
               "SUM(c.StaffDiscount) AS StaffDiscount," & _
               "SUM(c.CouponDiscount) AS CouponDiscount," & _
               "SUM(c.VoucherDiscount) AS VoucherDiscount," & _
               "SUM(c.OtherPercentDiscount) AS OtherPercentDiscount," & _
               "SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount," & _
               "SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
               " from " & _
               "OrderTransaction a" & _
               " inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
               " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
               " left outer join Products p ON  b.ProductID=p.ProductID" & _
               " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
               " left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID" & _
               " left outer join ProductGroupMapping pgm ON pg.ProductGroupCode=pgm.ProductGroupCode" & _
               " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID " & _
               " left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID " & _
               " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & Sql & " GROUP BY b.SaleMode,sm.SaleModeName,sm.PrefixText,pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TableID,pgm.NewProductGroupCode,pgm.ProductGroupName,pgm.ProductGroupOrdering"
        Else
            ' This is how RetailPrice is worked out in both variants. For a VAT-inclusive item in
            ' a shop whose DisplayReceiptVATableType is 2, the gap TotalRetailPrice minus
            ' SalePrice is grossed up by VAT, and the sum is then made VAT-exclusive. At 7 percent
            ' with SalePrice 100 and TotalRetailPrice 110: (100 + 10 × 107/100) × 100/107 = 110.7
            ' × 100/107 ≈ 103.4579. In other cases it is TotalRetailPrice, or SalePrice for set
            ' type -4, where the same shop setting turns 107 into 100.
            SelectSQL = "select b.SaleMode,sm.SaleModeName,sm.PrefixText,pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TableID," & _
                "a.TransactionStatusID,a.SaleDate," & _
                "IF(pg.ProductGroupCode is NULL,'',pg.ProductGroupCode)," & _
                "IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName)," & _
                "IF(pg.ProductGroupOrdering is NULL,-1,pg.ProductGroupOrdering)," & _
                "SUM(b.Amount) AS Amount," & _
                "Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),4) AS Price," & _
                "SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice," & _
                "Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,(c.SalePrice + (c.TotalRetailPrice-c.SalePrice) * (100+a.VATPercent) / 100) * 100 / (100+a.VATPercent),c.TotalRetailPrice) ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, IF(pl.DisplayReceiptVATableType = 2,c.SalePrice * 100 / (100+a.VATPercent), c.SalePrice),c.SalePrice),0))),4) AS RetailPrice, " & _
                "Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),4) AS VATAmount, " & _
                "Round(SUM(c.SalePrice),4) AS SalePrice," & _
                "SUM(c.MemberDiscount) AS MemberDiscount," & _
                "SUM(c.StaffDiscount) AS StaffDiscount," & _
                "SUM(c.CouponDiscount) AS CouponDiscount," & _
                "SUM(c.VoucherDiscount) AS VoucherDiscount," & _
                "SUM(c.OtherPercentDiscount) AS OtherPercentDiscount," & _
                "SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount," & _
                "SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                " from " & _
                "OrderTransaction a" & _
                " inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                " left outer join Products p ON  b.ProductID=p.ProductID" & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                " left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID" & _
                " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID" & _
                " left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID " & _
                " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & Sql & " GROUP BY b.SaleMode,sm.SaleModeName,sm.PrefixText,pl.DisplayReceiptVATableType,a.ShopID,a.TransactionID,a.ComputerID,a.TableID,pg.ProductGroupCode,pg.ProductGroupName,pg.ProductGroupOrdering"
        End If

        ' This fills the per-transaction summary. Every later product-group aggregation reads this
        ' table instead of the order tables, so it must be filled before any branch below runs.
        objDB.sqlExecute("insert into DummySaleGroupSummary_" & tmpTableComputerID & " " & SelectSQL, objCnn)

        ' These rows become the report's product-group columns. There is one row per group code
        ' and name, kept only when both the summed quantity and the summed RetailPrice are
        ' non-zero, ordered by the group's ordering value and then by name. Groups that only
        ' appear in rows cancelling to zero get no column.
        SelectSQL = "select sum(Amount),ProductGroupCode,ProductGroupName from DummySaleGroupSummary_" & tmpTableComputerID & " group by ProductGroupCode,ProductGroupName having sum(Amount)<>0 AND sum(RetailPrice)<>0 order by ProductGroupOrdering,ProductGroupName"
        ColumnData = objDB.List(SelectSQL, objCnn)

        ' This copies the rows of document type 11 for the requested language into a temporary
        ' table. The per-transaction queries join it as dt1 on the full-tax invoice's DocType and
        ' close computer to obtain DocTypeHeader.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & tmpTableComputerID, objCnn)
        objDB.sqlExecute("create table DummyDocType_" & tmpTableComputerID & " (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
        objDB.sqlExecute("insert into DummyDocType_" & tmpTableComputerID & " select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

        ' Per-shop path. Product-group sums and bill totals are each rolled up per shop into their
        ' own temporary tables and then joined on ShopID. The shop code doubles as TransactionKey
        ' in the main, payment, card, void and income rows, and that shared key is what lets the
        ' caller line them up.
        If multipleShop = True Then
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByShop_" & tmpTableComputerID, objCnn)
            ' With ReportOption 1, the shop rows carry no sale mode. Otherwise SaleMode,
            ' SaleModeName and PrefixText are kept as extra grouping keys. Each CREATE and its
            ' SELECT must keep the same column order, because the INSERT lists no columns.
            ' SelectSQL1 applies here because the summary table keeps TransactionStatusID.
            If ReportOption = 1 Then
                Sql2 = "create table DummySaleGroupSummaryByShop_" & tmpTableComputerID & "(ShopVATType smallint,ShopID int, ShopCode varchar(50), ShopName varchar(200), " & _
                            " ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int," & _
                            "Amount decimal(18,4),Price decimal(18,4), " & _
                            " TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), " & _
                            "MemberDiscount decimal(18,4),  StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4)," & _
                            "OtherPercentDiscount decimal(18,4),  EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))"
                objDB.sqlExecute(Sql2, objCnn)
                SelectSQL = "select a.ShopVATType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,ProductGroupCode,ProductGroupName,ProductGroupOrdering, " & _
                              " SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice), SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount), " & _
                              " SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) From " & _
                                "DummySaleGroupSummary_" & tmpTableComputerID & " a, ProductLevel pl Where a.ShopID=pl.ProductLevelID " & SelectSQL1 & _
                                " group by a.ShopVATType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,ProductGroupCode,ProductGroupName,ProductGroupOrdering "
            Else
                Sql2 = "create table DummySaleGroupSummaryByShop_" & tmpTableComputerID & " (ShopVATType smallint,ShopID int, ShopCode varchar(50), ShopName varchar(200), " & _
                            " SaleMode tinyint, SaleModeName varchar(100), PrefixText varchar(30), " & _
                            "ProductGroupCode varchar(50),ProductGroupName varchar(200), " & _
                            " ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), " & _
                            "TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4), " & _
                            " VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4), " & _
                            " VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))"
                objDB.sqlExecute(Sql2, objCnn)

                SelectSQL = "select a.ShopVATType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,SaleMode,SaleModeName,PrefixText,ProductGroupCode, " & _
                                " ProductGroupName,ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice), " & _
                                " SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount), SUM(PricePromotionDiscount) from " & _
                                "DummySaleGroupSummary_" & tmpTableComputerID & " a, ProductLevel pl where a.ShopID=pl.ProductLevelID " & SelectSQL1 & " group by a.ShopVATType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,SaleMode,SaleModeName,PrefixText,ProductGroupCode,ProductGroupName, " & _
                                " ProductGroupOrdering"
            End If

            ' This fills the per-shop group table from the summary, joined to ProductLevel for
            ' shop code and name, so a shop with no ProductLevel row drops out.
            objDB.sqlExecute("insert into DummySaleGroupSummaryByShop_" & tmpTableComputerID & " " & SelectSQL, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByShop_" & tmpTableComputerID, objCnn)
            ' The totals table holds one row per shop, grouped together with its
            ' DisplayReceiptVATableType, code and name. It stores the bill count as distinct
            ' TransactionID/ComputerID pairs, the customer count, and the receipt-level money and
            ' VAT totals. ProductLevelOrder is carried only to sort the final rows.
            objDB.sqlExecute("create table DummyOrderTransactionByShop_" & tmpTableComputerID & " (ProductLevelOrder int,ShopVATType smallint, ShopID int, " & _
                                "ShopCode varchar(50), ShopName varchar(200)," & _
                                "TotalBill int,NoCustomer int, TransactionVATable decimal(18,4), ReceiptSalePrice decimal(18,4), ReceiptPayPrice decimal(18,4), TransactionVAT decimal(18,4)," & _
                                "TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), TransactionExemptVAT decimal(18,4)," & _
                                " DiffForPaymentNotCalVAT decimal(18,4)) ", objCnn)

            ' Worked example of DiffForPaymentNotCalVAT with the column present:
            ' TransactionExcludeVAT 100, ServiceChargeVAT 7, OtherIncomeVAT 0,
            ' TransactionExemptVAT 10 and TransactionVAT 90 give (100 + 7 + 0 − 10) − 90 = 7.
            ' Without the column, the exempt term is left out and the same bill gives 17.
            ExemptVATSQL = ""
            If CheckColumnExist Then
                ExemptVATSQL &= ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT, "
                ExemptVATSQL &= " Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT - a.TransactionExemptVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                Sql2 &= ", a.TransactionExemptVAT "
            Else
                ExemptVATSQL &= ", 0.00 as TransactionExemptVAT, Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                Sql2 &= " "
            End If

            ' This INSERT names its target columns, so the SELECT must follow that list rather
            ' than the CREATE order. The ExemptVATSQL fragment supplies the last two values.
            SelectSQL = "insert into DummyOrderTransactionByShop_" & tmpTableComputerID & "(ProductLevelOrder, ShopVATType, ShopID, ShopCode, ShopName, TotalBill, NoCustomer, " & _
                            " TransactionVATAble, ReceiptSalePrice, ReceiptPayPrice, TransactionVAT, TransactionExcludeVAT, Servicecharge, ServiceChargeVAT, " & _
                            " TransactionExemptVAT, DiffForPaymentNotCalVAT) Select pl.ProductLevelOrder, pl.DisplayReceiptVATableType, a.ShopID, pl.ProductLevelCode,pl.ProductLevelName, " & _
                            " Count(distinct a.TransactionID,a.ComputerID) AS TotalBill, SUM(NoCustomer) as NoCustomer, SUM(TransactionVATable), " & _
                            " Sum(a.ReceiptSalePrice), Sum(a.ReceiptPayPrice), SUM(TransactionVAT),SUM(TransactionExcludeVAT), " & _
                            " SUM(a.ServiceCharge),SUM(ServiceChargeVAT) " & _
                            ExemptVATSQL & " From OrderTransaction a, ProductLevel pl " & _
                            "where a.ShopID=pl.ProductLevelID " & _
                            "AND ReceiptID>0 " & _
                            Sql & SelectSQL1 & " Group by pl.DisplayReceiptVATableType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName"

            objDB.sqlExecute(SelectSQL, objCnn)

            ' Here SaleModeSQL starts with a comma because it is spliced after other select and
            ' GROUP BY items. In the date and zone branches it ends with a comma instead, because
            ' it is placed before c.ProductGroupCode. The two forms are not interchangeable.
            If ReportOption = 1 Then
                SaleModeSQL = ""
            Else
                SaleModeSQL = ",c.SaleMode,c.SaleModeName,c.PrefixText"
            End If

            ' Each shop's totals row is joined with that shop's product-group rows and grouped per
            ' shop and group. As a result, the same shop-level figures (bills, customers, receipt
            ' prices, VAT) come back on each of the shop's group rows, while the item sums differ
            ' per group. TransactionStatusID is fixed at 2. TotalDiscount adds every discount kind
            ' plus TotalRetailPrice minus Price; for example, member discount 5 with
            ' TotalRetailPrice 100 and Price 90 gives 15.
            SelectSQL = "select a.ShopVATType,a.ShopID,a.ShopCode,a.ShopName,a.ShopCode As TransactionKey,2 As TransactionStatusID" & _
                            SaleModeSQL & _
                            ",c.ProductGroupCode,c.ProductGroupName, Sum(a.ReceiptSalePrice) as ReceiptSalePrice, Sum(a.ReceiptPayPrice) as ReceiptPayPrice, " & _
                            " SUM(a.TransactionVATable) As TransactionVATable,SUM(a.TotalBill) As TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVAT) As TransactionVAT,SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT,SUM(a.ServiceCharge) As ServiceCharge, " & _
                            "SUM(a.ServiceChargeVAT) As ServiceChargeVAT,SUM(a.TransactionExemptVAT) as TransactionExemptVAT, " & _
                            "SUM(a.DiffForPaymentNotCalVAT) as DiffForPaymentNotCalVAT, " & _
                            "SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice," & _
                            "SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount FROM" & _
                            " DummyOrderTransactionByShop_" & tmpTableComputerID & " a, " & _
                            "DummySaleGroupSummaryByShop_" & tmpTableComputerID & " c where " & _
                            "a.ShopID=c.ShopID GROUP BY a.ShopID,a.ShopCode,a.ShopName" & _
                            SaleModeSQL & _
                            ",c.ProductGroupCode,c.ProductGroupName Order By a.ProductLevelOrder,a.ShopName"

            ' Payments per shop and pay type. TotalPayDiscount is each payment's prepaid-discount
            ' percent of its amount, rounded to 2 places per payment before summing; for example,
            ' 150 at 10 percent adds 15. IsSale and IsVAT are passed through as grouping columns,
            ' so one pay type can yield more than one row.
            PayTypeSQL = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey, c.TypeID as PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                    " sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, " & PayTypeField & _
                    "from ordertransaction" & DBNamePrefix & " a, paydetail" & DBNamePrefix & " b, paytype c, ProductLevel pl " & _
                    "where a.transactionid=b.transactionid and a.computerid=b.computerid and a.ShopID=pl.ProductLevelID " & _
                    PaymentJoinCondition & _
                    Sql & SelectSQL1 & _
                    " group by c.TypeID,c.PayType,IsSale,IsVAT,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName order by pl.ProductLevelCode"

            ' Credit-card payments (PayTypeID 2) per shop and card type. A payment whose card type
            ' has no CreditCardType row falls into CCTypeID 0, named 'N/A'.
            Sql2 = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from " & _
                    "ordertransaction" & DBNamePrefix & " a left outer join paydetail" & DBNamePrefix & " b ON a.transactionid=b.transactionid " & _
                    "and a.computerid=b.computerid " & _
                    " left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID" & _
                    " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID" & _
                    " where a.ReceiptID>0 " & _
                    "AND b.PayTypeID=2 " & _
                    Sql & SelectSQL1 & " group by c.CCTypeID,c.CreditCardType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName order by pl.ProductLevelCode"

            ' Voids per shop use CondVoidSQL instead of SelectSQL1. NoVoid counts distinct voided
            ' bills and VoidAmount sums their payment rows, so a voided bill without any payment
            ' row is not counted.
            Sql3 = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey, " & _
                    " count(distinct a.TransactionID,a.ComputerID) As NoVoid,SUM(b.Amount) As VoidAmount from " & _
                    "OrderTransaction a, PayDetail b, ProductLevel pl where a.ShopID=pl.ProductLevelID AND " & _
                    "a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.ReceiptID>0 " & _
                    Sql & CondVoidSQL & _
                    " group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName"

            ' Active other income and its VAT per shop and income type, keyed by shop code like
            ' the other per-shop rows.
            Sql4 = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from " & _
                                "ordertransaction a, ordertransactionotherincomedetail b, otherincometype c, ProductLevel pl where " & _
                                "a.transactionid=b.transactionid and a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ShopID=pl.ProductLevelID AND a.ReceiptID>0 AND " & _
                                " b.IncomeStatus=1 " & _
                                Sql & SelectSQL1 & _
                                " group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,b.IncomeTypeID,c.IncomeCode"

        Else

            ' Non-zone path for a single shop or a list without "0". ViewOption 1 gives one row
            ' per transaction and product group. Any other ViewOption value gives one row per sale
            ' date and product group.
            If isGroupByTableZone = False Then
                If ViewOption = 1 Then
                    If ReportOption = 1 Then
                        SaleModeSQL = ""
                    Else
                        ' The per-transaction sale-mode columns omit PrefixText. The same fragment
                        ' is reused in the GROUP BY, so any column added here must remain valid
                        ' there too.
                        SaleModeSQL = ",c.SaleMode,c.SaleModeName"
                    End If

                    ' In this per-transaction query, the exempt-VAT figures are plain columns, not
                    ' sums. When the column exists, it is therefore also appended to the GROUP BY
                    ' through Sql2. Without the column, the constant needs no grouping and Sql2
                    ' stays a blank.
                    ExemptVATSQL = ""
                    Sql2 = ""
                    If CheckColumnExist Then
                        ExemptVATSQL &= ", a.TransactionExemptVAT as TransactionExemptVAT, "
                        ExemptVATSQL &= " (a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT - a.TransactionExemptVAT) - a.TransactionVAT as DiffForPaymentNotCalVAT "
                        Sql2 &= ", a.TransactionExemptVAT "
                    Else
                        ExemptVATSQL &= ", 0.00 as TransactionExemptVAT, (a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT) - a.TransactionVAT as DiffForPaymentNotCalVAT "
                        Sql2 &= " "
                    End If

                    ' One row per transaction and product group. The inner join to the summary
                    ' table means only bills with at least one summarized item appear. SessionKey
                    ' is 'S=' session ':C=' close computer, and TransactionKey is 'T=' transaction
                    ' ':C=' computer; for transaction 15 on computer 2 the key is "T=15:C=2", the
                    ' same text the payment, card and income queries build. The dt.LangID test
                    ' keeps only rows whose document type has a header in the requested language,
                    ' and full-tax invoice numbers come only from links with FullTaxStatus 2.
                    SelectSQL = "select c.ShopVATType,a.ShopID,CAST(CONCAT('S=',a.SessionID,':C=',a.CloseComputerID) AS CHAR(200)) AS SessionKey, CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,c.ProductGroupCode,c.ProductGroupName,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth," & _
                            "ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader,a.TransactionVATable As TransactionVATable,1 As TotalBill,a.NoCustomer AS TotalCustomer,a.ReceiptSalePrice, a.ReceiptPayPrice, a.TransactionVAT As TransactionVAT,a.TransactionExcludeVAT As TransactionExcludeVAT," & _
                            " a.ServiceCharge As ServiceCharge, a.ServiceChargeVAT As ServiceChargeVAT" & ExemptVATSQL & _
                            ",CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff," & _
                            "CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff, ss.OpenSessionDateTime,ss.CloseSessionDateTime,t.RegistrationNumber" & _
                            SaleModeSQL & _
                            ",SUM(c.Amount) AS Amount,SUM(c.Price) As Price, SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) As VATAmount, SUM(c.SalePrice) As SalePrice," & _
                            "  SUM((c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price))) AS TotalDiscount, " & _
                            " a.TransactionName, a.QueueName, a.OpenTime, a.PaidTime, a.PaidStaffID, ps.StaffCode as PaidStaffCode, " & _
                            " ps.StaffFirstName as PaidStaffFirstName, ps.StaffLastName as PaidStaffLastName " & _
                            " FROM OrderTransaction a" & _
                            " inner join DummySaleGroupSummary_" & tmpTableComputerID & " c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & _
                            " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID)" & _
                            " left outer join OrderFullTaxInvoiceLink ofl ON a.TransactionID=ofl.TransactionID AND a.ComputerID=ofl.ComputerID AND ofl.FullTaxStatus=2" & _
                            " left outer join OrderTransactionFullTaxInvoice" & DBNamePrefix & " ft ON ofl.FullTaxInvoiceID=ft.FullTaxInvoiceID AND ofl.FullTaxInvoiceComputerID=ft.FullTaxInvoiceComputerID AND ft.FullTaxStatus=2" & _
                            " left outer join DummyDocType_" & tmpTableComputerID & " dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.CloseComputerID=dt1.ComputerID" & _
                            " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID" & _
                            " left outer join ComputerName t on a.CloseComputerID=t.ComputerID" & _
                            " left outer join staffs os ON ss.OpenStaffID=os.StaffID" & _
                            " left outer join staffs cs ON ss.CloseStaffID=cs.StaffID" & _
                            " left outer join staffs ps ON a.PaidStaffID = ps.StaffID" & _
                            " where a.ReceiptID > 0 " & _
                            "AND dt.LangID=" & LangID.ToString & _
                            " Group By c.ShopVATType,a.ShopID,a.SessionID,a.CloseComputerID,a.TransactionID,a.ComputerID,c.ProductGroupCode,c.ProductGroupName," & _
                            "  a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID,ft.ReceiptMonth,ft.ReceiptYear, " & _
                            " dt1.DocumentTypeHeader,a.TransactionVATable,a.NoCustomer,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT, " & _
                            " a.TransactionName, a.QueueName, " & _
                            " os.StaffFirstName,os.StaffLastName,cs.StaffFirstName,cs.StaffLastName,ss.OpenSessionDateTime,ss.CloseSessionDateTime,t.RegistrationNumber, " & _
                            " a.OpenTime, a.PaidTime, a.PaidStaffID, ps.StaffCode, ps.StaffFirstName, ps.StaffLastName " & _
                            SaleModeSQL & Sql2 & _
                            " Order By a.SessionID,a.CloseComputerID,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

                    ' Payments per transaction and pay type under the same "T=…:C=…" key. They are
                    ' ordered like the main rows, by document type and then receipt year, month
                    ' and number.
                    PayTypeSQL = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,c.TypeID as PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                            "sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, " & PayTypeField & _
                            "from ordertransaction" & DBNamePrefix & " a, paydetail" & DBNamePrefix & " b, paytype c " & _
                            "where a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                            PaymentJoinCondition & _
                            Sql & _
                            " group by c.TypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

                    ' Credit-card payments (PayTypeID 2) per transaction and card type under the
                    ' same key. A card type with no CreditCardType row shows as 0 and 'N/A'.
                    Sql2 = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from " & _
                            "ordertransaction" & DBNamePrefix & " a left outer join paydetail" & DBNamePrefix & " b ON a.transactionid=b.transactionid " & _
                            "and a.computerid=b.computerid " & _
                            " left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID" & _
                            " where b.PayTypeID=2 " & _
                            Sql & " group by c.CCTypeID,c.CreditCardType,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

                    ' The per-transaction view has no void section. Instead of a void query, this
                    ' returns one placeholder row with an empty key and zero counts, so VoidData
                    ' is always a table.
                    Sql3 = "select '' As TransactionKey,0 As NoVoid, 0 As VoidAmount"

                    ' Active other income per transaction and income type, keyed "T=…:C=…" so it
                    ' joins to the main rows.
                    Sql4 = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from " & _
                                "ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where " & _
                                "a.transactionid=b.transactionid and a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND b.IncomeStatus=1 " & _
                                 Sql & SelectSQL1 & _
                                " group by b.IncomeTypeID,c.IncomeCode,a.TransactionID,a.ComputerID"
                Else
                    ' Per-date path. Item sums and bill totals are each rolled up to one row per
                    ' SaleDate, and per sale mode when ReportOption is not 1, into temporary
                    ' tables that are then joined on SaleDate. The column-less INSERT relies on
                    ' each SELECT matching its CREATE order.
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate_" & tmpTableComputerID, objCnn)
                    If ReportOption = 1 Then
                        objDB.sqlExecute("create table DummySaleGroupSummaryByDate_" & tmpTableComputerID & " (SaleDate datetime,ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int," & _
                                        "Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), " & _
                                        "MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4)," & _
                                        "EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)

                        SelectSQL = "select SaleDate,ProductGroupCode,ProductGroupName,ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice)," & _
                            "SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) " & _
                            "from DummySaleGroupSummary_" & tmpTableComputerID & " a where 0=0 " & _
                            SelectSQL1 & _
                            " group by SaleDate,ProductGroupCode,ProductGroupName,ProductGroupOrdering"

                    Else
                        objDB.sqlExecute("create table DummySaleGroupSummaryByDate_" & tmpTableComputerID & " (SaleDate datetime,SaleMode tinyint, SaleModeName varchar(100), PrefixText varchar(30)," & _
                                        "ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4)," & _
                                        "SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4)," & _
                                        "EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
                        SelectSQL = "select SaleDate,SaleMode,SaleModeName,PrefixText,ProductGroupCode,ProductGroupName,ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice)," & _
                            "SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) " & _
                            "from DummySaleGroupSummary_" & tmpTableComputerID & " a where 0=0 " & _
                            SelectSQL1 & _
                            " group by SaleDate,SaleMode,SaleModeName,PrefixText,ProductGroupCode,ProductGroupName,ProductGroupOrdering"
                    End If
                    ' The per-date group rows read only the summary table, filtered by SelectSQL1
                    ' on its stored status. The shop, date and sale-mode filters were already
                    ' applied when the summary was filled.
                    objDB.sqlExecute("insert into DummySaleGroupSummaryByDate_" & tmpTableComputerID & " " & SelectSQL, objCnn)


                    ' Here the exempt VAT is summed per date, so nothing is added to any GROUP BY.
                    ExemptVATSQL = ""
                    If CheckColumnExist Then
                        ExemptVATSQL &= ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT, "
                        ExemptVATSQL &= " Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT - a.TransactionExemptVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                    Else
                        ExemptVATSQL &= ", 0.00 as TransactionExemptVAT, Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                    End If

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & tmpTableComputerID, objCnn)
                    ' This holds one row per SaleDate with the bill count (as distinct
                    ' TransactionID/ComputerID pairs), customers and receipt-level totals. The
                    ' INSERT below names its columns, and that list decides where each selected
                    ' value lands.
                    objDB.sqlExecute("create table DummyOrderTransactionByDate_" & tmpTableComputerID & " (SaleDate datetime,TotalBill int,NoCustomer int," & _
                                    "TransactionVATable decimal(18,4), ReceiptSalePrice decimal(18,4), ReceiptPayPrice decimal(18,4), TransactionVAT decimal(18,4)," & _
                                    "TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), TransactionExemptVAT decimal(18,4)," & _
                                    " DiffForPaymentNotCalVAT decimal(18,4))", objCnn)
                    SelectSQL = "select SaleDate,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(NoCustomer),SUM(TransactionVATable), SUM(ReceiptSalePrice), SUM(ReceiptPayPrice), SUM(TransactionVAT),SUM(TransactionExcludeVAT),SUM(ServiceCharge),SUM(ServiceChargeVAT) " & _
                            ExemptVATSQL & _
                            " from OrderTransaction a where ReceiptID>0 " & _
                            Sql & SelectSQL1 & _
                            " group by SaleDate"

                    objDB.sqlExecute("insert into DummyOrderTransactionByDate_" & tmpTableComputerID & "(SaleDate, TotalBill, NoCustomer, TransactionVATAble, ReceiptSalePrice, ReceiptPayPrice, TransactionVAT, TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT," & _
                                     " TransactionExemptVAT, DiffForPaymentNotCalVAT) " & _
                                     SelectSQL, objCnn)
                    If ReportOption = 1 Then
                        SaleModeSQL = ""
                    Else
                        SaleModeSQL = "c.SaleMode,c.SaleModeName,c.PrefixText,"
                    End If

                    ' For a date, TransactionKey is DATE_FORMAT '%d%m%Y': day 5 of month 3 gives
                    ' "0503" followed by the four-digit year. The payment, card, void and income
                    ' queries below build the key the same way, so their rows match on it. The
                    ' date's totals repeat on each of its product-group rows.
                    SelectSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') As TransactionKey,2 As TransactionStatusID," & _
                            SaleModeSQL & _
                            "c.ProductGroupCode,c.ProductGroupName, Sum(a.ReceiptSalePrice) as ReceiptSalePrice, Sum(a.ReceiptPayPrice) as ReceiptPayPrice, SUM(a.TransactionVATable) As TransactionVATable,SUM(a.TotalBill) As TotalBill, SUM(a.NoCustomer) AS TotalCustomer," & _
                            "SUM(a.TransactionVAT) As TransactionVAT,SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT,SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT, SUM(a.TransactionExemptVAT) as TransactionExemptVAT, " & _
                            "SUM(DiffForPaymentNotCalVAT) as DiffForPaymentNotCalVAT, " & _
                            "SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice, " & _
                            "SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice,SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount FROM " & _
                            "DummyOrderTransactionByDate_" & tmpTableComputerID & " a, " & _
                            "DummySaleGroupSummaryByDate_" & tmpTableComputerID & " c where " & _
                            "a.SaleDate=c.SaleDate GROUP BY a.SaleDate," & _
                            SaleModeSQL & _
                            "c.ProductGroupCode,c.ProductGroupName Order By a.SaleDate"

                    ' Payments per sale date and pay type, keyed by the same '%d%m%Y' text. It
                    ' uses the same prepaid-discount rounding and split-mode join as the per-shop
                    ' query.
                    PayTypeSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,c.TypeID as PayTypeID,c.PayType AS PayTypeName, " & _
                            "SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, " & _
                            " IsSale, IsVAT, " & PayTypeField & _
                            "from ordertransaction" & DBNamePrefix & " a, paydetail" & DBNamePrefix & " b, paytype c " & _
                            "where a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                            PaymentJoinCondition & _
                            Sql & SelectSQL1 & _
                            " group by c.TypeID,c.PayType,IsSale,IsVAT,a.SaleDate order by a.SaleDate"

                    ' Credit-card payments per sale date and card type. A missing card type
                    ' becomes 0 and 'N/A'.
                    Sql2 = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from " & _
                            "ordertransaction" & DBNamePrefix & " a left outer join paydetail" & DBNamePrefix & " b ON a.transactionid=b.transactionid " & _
                            "and a.computerid=b.computerid " & _
                            " left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID" & _
                            " where a.ReceiptID>0 AND b.PayTypeID=2 " & _
                            Sql & SelectSQL1 & " group by c.CCTypeID,c.CreditCardType,a.SaleDate order by a.SaleDate"

                    ' Voids per sale date use CondVoidSQL. They count distinct voided bills and
                    ' sum their payment rows, so dates without voids produce no row.
                    Sql3 = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey," & _
                            "count(distinct a.TransactionID,a.ComputerID) As NoVoid,SUM(b.Amount) As VoidAmount from " & _
                            "OrderTransaction a, PayDetail b where " & _
                            "a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.ReceiptID>0 " & _
                            Sql & CondVoidSQL & _
                            " group by a.SaleDate"

                    ' Active other income per sale date and income type, ordered by date and then
                    ' by type.
                    Sql4 = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from " & _
                                "ordertransaction a, ordertransactionotherincomedetail b, otherincometype c where " & _
                                "a.transactionid=b.transactionid and a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                "b.IncomeStatus=1 " & _
                                Sql & SelectSQL1 & _
                                " group by b.IncomeTypeID,c.IncomeCode,a.SaleDate order by a.SaleDate,b.IncomeTypeID"
                End If

            Else
                ' Zone path. A zoneID of 0 takes every zone whose ShopID equals the shop text, and
                ' any other value takes that one zone. Where the condition follows an INNER JOIN …
                ' ON, it extends the ON clause; in the comma joins it extends the WHERE. In both
                ' cases it must begin with AND. Only bills whose TableID maps through TableNo to a
                ' TableZone appear in this path.
                Dim ZoneCondition As String
                If zoneID = 0 Then
                    ZoneCondition = " AND tz.ShopID = " & ShopID & " "
                Else
                    ZoneCondition = " AND tz.ZoneID = " & zoneID & " "
                End If

                ' ViewOption 1 gives rows per transaction and zone, 3 gives rows per month and
                ' zone, and any other value gives rows per day and zone.
                Select Case ViewOption
                    Case 1
                        If ReportOption = 1 Then
                            SaleModeSQL = ""
                        Else
                            SaleModeSQL = ",c.SaleMode,c.SaleModeName"
                        End If

                        ' As in the non-zone per-transaction query, the exempt-VAT figures are
                        ' plain columns. When the column exists, Sql2 adds it to the GROUP BY.
                        ExemptVATSQL = ""
                        Sql2 = ""
                        If CheckColumnExist Then
                            ExemptVATSQL &= ", a.TransactionExemptVAT as TransactionExemptVAT, "
                            ExemptVATSQL &= " (a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT - a.TransactionExemptVAT) - a.TransactionVAT as DiffForPaymentNotCalVAT "
                            Sql2 &= ", a.TransactionExemptVAT "
                        Else
                            ExemptVATSQL &= ", 0.00 as TransactionExemptVAT, (a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT) - a.TransactionVAT as DiffForPaymentNotCalVAT "
                            Sql2 &= " "
                        End If

                        ' This mirrors the non-zone per-transaction query with the zone added. The
                        ' keys gain ':Z=' and the zone ID, so transaction 15 on computer 2 in zone
                        ' 4 is "T=15:C=2:Z=4", which matches the zone payment, card and income
                        ' keys. Rows are sorted by zone first.
                        SelectSQL = "select c.ShopVATType,a.ShopID,CAST(CONCAT('S=',a.SessionID,':C=',a.CloseComputerID,':Z=',tz.ZoneID) AS CHAR(200)) AS SessionKey, CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,tz.ZoneID, tz.ZoneName, c.ProductGroupCode,c.ProductGroupName,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth," & _
                            "ft.ReceiptYear AS FReceiptYear, " & _
                            " dt1.DocumentTypeHeader AS DocTypeHeader,a.TransactionVATable As TransactionVATable,1 As TotalBill,a.NoCustomer AS TotalCustomer,a.ReceiptSalePrice, a.ReceiptPayPrice, a.TransactionVAT As TransactionVAT,a.TransactionExcludeVAT As TransactionExcludeVAT," & _
                            " a.ServiceCharge As ServiceCharge,a.ServiceChargeVAT As ServiceChargeVAT" & _
                            ExemptVATSQL & _
                            ",CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff," & _
                            "CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff, ss.OpenSessionDateTime,ss.CloseSessionDateTime,t.RegistrationNumber" & _
                            SaleModeSQL & _
                            ",SUM(c.Amount) AS Amount,SUM(c.Price) As Price, SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) As VATAmount, SUM(c.SalePrice) As SalePrice," & _
                            "SUM((c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price))) AS TotalDiscount " & _
                            "FROM OrderTransaction a" & _
                            " inner join DummySaleGroupSummary_" & tmpTableComputerID & " c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & _
                            " INNER JOIN TableNo tn On a.TableID = tn.TableID INNER JOIN TableZone tz On tn.ZoneID = tz.ZoneID " & _
                            ZoneCondition & _
                            "  left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID)" & _
                            " left outer join OrderFullTaxInvoiceLink ofl ON a.TransactionID=ofl.TransactionID AND a.ComputerID=ofl.ComputerID AND ofl.FullTaxStatus=2" & _
                            " left outer join OrderTransactionFullTaxInvoice" & DBNamePrefix & " ft ON ofl.FullTaxInvoiceID=ft.FullTaxInvoiceID AND ofl.FullTaxInvoiceComputerID=ft.FullTaxInvoiceComputerID AND ft.FullTaxStatus=2" & _
                            " left outer join DummyDocType_" & tmpTableComputerID & " dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.CloseComputerID=dt1.ComputerID" & _
                            " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID" & _
                            " left outer join ComputerName t on a.CloseComputerID=t.ComputerID" & _
                            " left outer join staffs os ON ss.OpenStaffID=os.StaffID" & _
                            " left outer join staffs cs ON ss.CloseStaffID=cs.StaffID" & _
                            " where a.ReceiptID > 0 " & _
                            "AND dt.LangID=" & LangID.ToString & _
                            " group by c.ShopVATType,a.ShopID,a.SessionID,a.CloseComputerID,a.TransactionID,a.ComputerID,c.ProductGroupCode,c.ProductGroupName," & _
                            "  a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID,ft.ReceiptMonth,ft.ReceiptYear, " & _
                            " dt1.DocumentTypeHeader,a.TransactionVATable,a.NoCustomer,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT, " & _
                            " tz.ZoneID, tz.ZoneName, os.StaffFirstName,os.StaffLastName,cs.StaffFirstName,cs.StaffLastName, " & _
                            "ss.OpenSessionDateTime,ss.CloseSessionDateTime,t.RegistrationNumber" & _
                            Sql2 & _
                            SaleModeSQL & _
                            " Order By tz.ZoneID,a.SessionID,a.CloseComputerID,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

                        ' Payments per transaction, pay type and zone, reached through TableNo and
                        ' TableZone under the zone condition, keyed "T=…:C=…:Z=…".
                        PayTypeSQL = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,tz.ZoneID,a.TransactionStatusID,a.DocType,c.TypeID as PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                                "sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, " & PayTypeField & _
                                "from ordertransaction" & DBNamePrefix & " a, TableNo t, TableZone tz, paydetail" & DBNamePrefix & " b, paytype c " & _
                                "where a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                                "AND a.TableID = t.TableID AND  t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & _
                                PaymentJoinCondition & _
                                Sql & _
                                " group by c.TypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by tz.ZoneID, a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,tz.ZoneID"

                        ' Credit-card payments per transaction and zone. The zone joins are inner,
                        ' so a bill whose table has no zone is left out, while a card type with no
                        ' CreditCardType row becomes 0 and 'N/A'.
                        Sql2 = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey, " & _
                            " a.TransactionID,a.ComputerID,tz.ZoneID, a.TransactionStatusID,a.DocType,b.PayTypeID, " & _
                            "IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from " & _
                            "ordertransaction" & DBNamePrefix & " a INNER JOIN TableNo t ON a.TableID = t.TableID " & _
                            " INNER JOIN TableZone tz On t.ZoneID = tz.ZoneID " & _
                            ZoneCondition & _
                            "  left outer join paydetail" & DBNamePrefix & " b ON a.transactionid=b.transactionid " & _
                            "and a.computerid=b.computerid " & _
                            " left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID" & _
                            " where b.PayTypeID=2 " & _
                            Sql & " group by c.CCTypeID,c.CreditCardType,a.TransactionID,a.ComputerID,tz.ZoneID,a.DocType,a.TransactionStatusID order by tz.ZoneID, a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

                        ' This is the same placeholder void row as the non-zone per-transaction
                        ' view: an empty key and zero counts.
                        Sql3 = "select '' As TransactionKey,0 As NoVoid, 0 As VoidAmount"

                        ' Active other income per transaction, type and zone, under the zone
                        ' condition and keyed "T=…:C=…:Z=…".
                        Sql4 = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey, " & _
                            " a.TransactionID,a.ComputerID,tz.ZoneID,b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from " & _
                                "ordertransaction a, ordertransactionotherincomedetail b, otherincometype c, TableNo t, TableZone tz where " & _
                                "a.transactionid=b.transactionid and a.computerid=b.computerid and b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                " b.IncomeStatus=1 AND a.TableID = t.TableID AND t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & _
                                Sql & SelectSQL1 & _
                                " group by b.IncomeTypeID,c.IncomeCode,a.TransactionID,a.ComputerID"

                    ' Monthly per zone. Item sums are regrouped by the year and month of SaleDate
                    ' and by zone, and the summary row's TableID links it to its zone through
                    ' TableNo. The year and month columns are filled by position from Year() and
                    ' Month().
                    Case 3
                        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate_" & tmpTableComputerID, objCnn)
                        If ReportOption = 1 Then
                            objDB.sqlExecute("create table DummySaleGroupSummaryByDate_" & tmpTableComputerID & " (SaleYear int, SaleMonth int, ZoneID int,ZoneName varchar(100), ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int," & _
                                            "Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), " & _
                                            "MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4)," & _
                                            "EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
                            SelectSQL = "select Year(SaleDate), Month(SaleDate),tz.ZoneID, tz.ZoneName,ProductGroupCode,ProductGroupName,ProductGroupOrdering, " & _
                                "SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount)," & _
                                "SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) from " & _
                                "DummySaleGroupSummary_" & tmpTableComputerID & " a, TableNo t, TableZone tz Where a.TableID = t.TableID AND t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & _
                                SelectSQL1 & _
                                " Group by tz.ZoneID, tz.ZoneName,Year(SaleDate),Month(SaleDate),ProductGroupCode,ProductGroupName,ProductGroupOrdering"
                        Else
                            objDB.sqlExecute("create table DummySaleGroupSummaryByDate_" & tmpTableComputerID & " (SaleYear int, SaleMonth int, ZoneID int, ZoneName varchar(100), SaleMode tinyint, SaleModeName varchar(100), PrefixText varchar(30),ProductGroupCode varchar(50),ProductGroupName varchar(200)," & _
                                 "ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), " & _
                                "MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
                            SelectSQL = "select Year(SaleDate),Month(SaleDate),tz.ZoneID, tz.ZoneName,SaleMode,SaleModeName,PrefixText,ProductGroupCode,ProductGroupName, " & _
                                "ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) " & _
                                 "from DummySaleGroupSummary_" & tmpTableComputerID & " a, TableNo t, TableZone tz Where a.TableID = t.TableID AND t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & _
                                SelectSQL1 & _
                                 " Group by tz.ZoneID, tz.ZoneName, Year(SaleDate),Month(SaleDate),SaleMode,SaleModeName,PrefixText,ProductGroupCode,ProductGroupName,ProductGroupOrdering"
                        End If
                        ' This fills the monthly group table. Summary rows whose TableID has no
                        ' zone under the zone condition drop out here.
                        objDB.sqlExecute("insert into DummySaleGroupSummaryByDate_" & tmpTableComputerID & " " & SelectSQL, objCnn)

                        ExemptVATSQL = ""
                        If CheckColumnExist Then
                            ExemptVATSQL &= ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT, "
                            ExemptVATSQL &= " Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT - a.TransactionExemptVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                        Else
                            ExemptVATSQL &= ", 0.00 as TransactionExemptVAT, Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                        End If

                        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & tmpTableComputerID, objCnn)

                        ' This holds one row per year, month and zone with the bill count,
                        ' customers and receipt totals. The INSERT below names its columns in a
                        ' different order from the CREATE, and the SELECT follows that named
                        ' order.
                        objDB.sqlExecute("create table DummyOrderTransactionByDate_" & tmpTableComputerID & " (SaleYear int, SaleMonth int, ZoneID int, ZoneName varchar(100), TotalBill int,NoCustomer int, " & _
                                     "ReceiptSalePrice decimal(18,4), ReceiptPayPrice decimal(18,4), TransactionVATable decimal(18,4),TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), " & _
                                     "ServiceChargeVAT decimal(18,4), TransactionExemptVAT decimal(18,4), DiffForPaymentNotCalVAT decimal(18,4))", objCnn)

                        SelectSQL = "select Year(SaleDate),Month(SaleDate),tz.ZoneID,tz.ZoneName,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(NoCustomer), SUM(ReceiptSalePrice) as ReceiptSalePrice, SUM(ReceiptPayPrice) as ReceiptPayPrice, SUM(TransactionVATable),SUM(TransactionVAT),SUM(TransactionExcludeVAT),SUM(ServiceCharge),SUM(ServiceChargeVAT) " & _
                                ExemptVATSQL & _
                                "from OrderTransaction a, TableNo t, TableZone tz Where ReceiptID>0 AND a.TableID = t.TableID AND t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & Sql & SelectSQL1 & _
                                " Group by Year(SaleDate),Month(SaleDate), tz.ZoneID,tz.ZoneName "

                        objDB.sqlExecute("insert into DummyOrderTransactionByDate_" & tmpTableComputerID & "(SaleYear, SaleMonth, ZoneID, ZoneName, TotalBill, NoCustomer, ReceiptSalePrice, ReceiptPayPrice, TransactionVATAble, TransactionVAT, TransactionExcludeVAT," & _
                                         " ServiceCharge, ServiceChargeVAT, TransactionExemptVAT, DiffForPaymentNotCalVAT) " & _
                                         SelectSQL, objCnn)

                        If ReportOption = 1 Then
                            SaleModeSQL = ""
                        Else
                            SaleModeSQL = "c.SaleMode,c.SaleModeName,c.PrefixText,"
                        End If

                        ' For a month, TransactionKey is the month padded to 2 digits and the year
                        ' padded to 4, then ':Z=' and the zone: month 3 in zone 4 gives "03", the
                        ' year, then ":Z=4". The payment, card, void and income queries produce
                        ' the same text through DATE_FORMAT '%m%Y', so the keys line up. The rows
                        ' are joined on year, month and zone.
                        SelectSQL = "select a.SaleYear,a.SaleMonth,a.ZoneID,a.ZoneName, " & _
                                                " Cast(Concat(LPAD(a.SaleMonth,2,'0'),LPAD(a.SaleYear,4,'0'),':Z=',a.ZoneID) as CHAR) As TransactionKey, 2 As TransactionStatusID," & _
                                                SaleModeSQL & _
                                                "c.ProductGroupCode,c.ProductGroupName,SUM(a.TransactionVATable) As TransactionVATable," & _
                                                "SUM(a.TotalBill) As TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVAT) As TransactionVAT," & _
                                                "SUM(a.ReceiptSalePrice) as ReceiptSalePrice, SUM(a.ReceiptPayPrice) as ReceiptPayPrice, SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT," & _
                                                "SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT, SUM(a.TransactionExemptVAT) as TransactionExemptVAT, SUM(DiffForPaymentNotCalVAT) as DiffForPaymentNotCalVAT, " & _
                                               "SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice," & _
                                "SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice,SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount FROM " & _
                        "DummyOrderTransactionByDate_" & tmpTableComputerID & " a, " & _
                        "DummySaleGroupSummaryByDate_" & tmpTableComputerID & " c " & _
                        "Where a.SaleYear=c.SaleYear AND a.SaleMonth=c.SaleMonth AND a.ZoneID = c.ZoneID " & _
                        "GROUP BY a.SaleYear, a.SaleMonth,a.ZoneID,a.ZoneName," & _
                            SaleModeSQL & _
                        "c.ProductGroupCode,c.ProductGroupName Order By a.ZoneID, SaleYear, SaleMonth"

                        ' Payments per month, zone and pay type, keyed '%m%Y:Z=zone'. The result
                        ' is sorted by zone, then year and month.
                        PayTypeSQL = "select Year(a.SaleDate) as SaleYear, Month(a.SaleDate) as SaleMonth,tz.ZoneID, " & _
                        " CAST(Concat(DATE_FORMAT(a.SaleDate,'%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, c.TypeID as PayTypeID,c.PayType AS PayTypeName, SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                           "sum(paymentVAT) AS TotalVAT, " & _
                            " IsSale, IsVAT, " & PayTypeField & _
                            "from ordertransaction" & DBNamePrefix & " a, TableNo t, TableZone tz, paydetail" & DBNamePrefix & " b, paytype c " & _
                            "where a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                            "AND a.TableID = t.TableID AND  t.ZoneID = tz.ZoneID " & _
                            ZoneCondition & _
                            PaymentJoinCondition & _
                            Sql & SelectSQL1 & _
                            " group by c.TypeID,c.PayType,IsSale,IsVAT,tz.ZoneID,Year(a.SaleDate),Month(a.SaleDate) " & _
                            " Order by tz.ZoneID,SaleYear, saleMonth "

                        ' Credit-card payments per month and zone, with the zone joins as inner
                        ' joins and a missing card type becoming 0 and 'N/A'.
                        Sql2 = "select Year(a.SaleDate) as SaleYear, Month(a.SaleDate) as SaleMonth,tz.ZoneID, " & _
                        " CAST(Concat(DATE_FORMAT(a.SaleDate,'%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, " & _
                        " IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from " & _
                        "ordertransaction" & DBNamePrefix & " a INNER JOIN TableNo t ON a.TableID = t.TableID " & _
                        " INNER JOIN TableZone tz On t.ZoneID = tz.ZoneID " & _
                        ZoneCondition & _
                        "  left outer join paydetail" & DBNamePrefix & " b ON a.transactionid=b.transactionid " & _
                        "and a.computerid=b.computerid " & _
                        " left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID" & _
                        " where a.ReceiptID>0 AND b.PayTypeID=2 " & _
                        Sql & SelectSQL1 & " group by c.CCTypeID,c.CreditCardType,tz.ZoneID,Year(a.SaleDate),Month(a.SaleDate) " & _
                        " Order by tz.ZoneID,SaleYear, SaleMonth"

                        ' Voids per month and zone use CondVoidSQL, counting distinct voided bills
                        ' and summing their payment rows.
                        Sql3 = "select Year(a.SaleDate) as SaleYear, Month(a.SaleDate) as SaleMonth,tz.ZoneID, " & _
                            " CAST(Concat(DATE_FORMAT(a.SaleDate,'%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, " & _
                            " count(distinct a.TransactionID,a.ComputerID) As NoVoid,SUM(b.Amount) As VoidAmount from " & _
                            "OrderTransaction a, PayDetail b, TableNo t, TableZone tz where " & _
                            "a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TableID = t.TableID AND " & _
                            " t.ZoneID = tz.ZoneID AND a.ReceiptID>0 " & _
                            ZoneCondition & _
                            Sql & CondVoidSQL & " group by Year(a.SaleDate),Month(a.SaleDate), tz.ZoneID "

                        ' Active other income per month, zone and income type, ordered by year,
                        ' month, zone and type.
                        Sql4 = "select Year(a.SaleDate) as SaleYear, Month(a.SaleDate) as SaleMonth,tz.ZoneID, " & _
                            " CAST(ConCat(DATE_FORMAT(a.SaleDate,'%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, " & _
                             " b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from " & _
                                "ordertransaction a, ordertransactionotherincomedetail b, otherincometype c, TableNo t, TableZone tz where " & _
                                "a.transactionid=b.transactionid and a.computerid=b.computerid and a.TableID = t.TableID AND " & _
                                " t.ZoneID = tz.ZoneID AND b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                "b.IncomeStatus=1 " & _
                                ZoneCondition & _
                                Sql & SelectSQL1 & _
                                " group by b.IncomeTypeID,c.IncomeCode,Year(a.SaleDate),Month(a.SaleDate),tz.ZoneID " & _
                                " order by SaleYear,SaleMonth,tz.ZoneID,b.IncomeTypeID"
                    ' Daily per zone. This has the same structure as the monthly case, but groups
                    ' and joins on SaleDate in place of year and month.
                    Case Else
                        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate_" & tmpTableComputerID, objCnn)
                        If ReportOption = 1 Then
                            objDB.sqlExecute("create table DummySaleGroupSummaryByDate_" & tmpTableComputerID & " (SaleDate datetime, ZoneID int,ZoneName varchar(100), " & _
                                "ProductGroupCode varchar(50),ProductGroupName varchar(200),ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), " & _
                                "TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), " & _
                                "MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4)," & _
                                "OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)

                            SelectSQL = "select SaleDate,tz.ZoneID, tz.ZoneName,ProductGroupCode,ProductGroupName,ProductGroupOrdering, " & _
                                "SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount)," & _
                                "SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) from " & _
                           "DummySaleGroupSummary_" & tmpTableComputerID & " a, TableNo t, TableZone tz Where a.TableID = t.TableID AND t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & _
                                SelectSQL1 & _
                                " Group by tz.ZoneID, tz.ZoneName,SaleDate,ProductGroupCode,ProductGroupName,ProductGroupOrdering"

                        Else
                            objDB.sqlExecute("create table DummySaleGroupSummaryByDate_" & tmpTableComputerID & " (SaleDate datetime, ZoneID int, ZoneName varchar(100), SaleMode tinyint, SaleModeName varchar(100), PrefixText varchar(30)," & _
                                "ProductGroupCode varchar(50),ProductGroupName varchar(200)," & _
                                 "ProductGroupOrdering int,Amount decimal(18,4),Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), " & _
                                "MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4)," & _
                                "EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)

                            SelectSQL = "select SaleDate,tz.ZoneID, tz.ZoneName,SaleMode,SaleModeName,PrefixText,ProductGroupCode,ProductGroupName, " & _
                                "ProductGroupOrdering,SUM(Amount),SUM(Price),SUM(TotalRetailPrice),SUM(RetailPrice),SUM(VATAmount),SUM(SalePrice),SUM(MemberDiscount),SUM(StaffDiscount),SUM(CouponDiscount),SUM(VoucherDiscount),SUM(OtherPercentDiscount),SUM(EachProductOtherDiscount),SUM(PricePromotionDiscount) " & _
                                "from DummySaleGroupSummary_" & tmpTableComputerID & " a, TableNo t, TableZone tz Where a.TableID = t.TableID AND t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & _
                                SelectSQL1 & _
                                " Group by tz.ZoneID, tz.ZoneName, " & _
                                "SaleDate,SaleMode,SaleModeName,PrefixText,ProductGroupCode,ProductGroupName,ProductGroupOrdering"
                        End If
                        ' This fills the daily zone group table from the summary, under the zone
                        ' condition and SelectSQL1.
                        objDB.sqlExecute("insert into DummySaleGroupSummaryByDate_" & tmpTableComputerID & " " & SelectSQL, objCnn)

                        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & tmpTableComputerID, objCnn)
                        objDB.sqlExecute("create table DummyOrderTransactionByDate_" & tmpTableComputerID & " (SaleDate datetime, ZoneID int, ZoneName varchar(100), TotalBill int,NoCustomer int, ReceiptSalePrice decimal(18,4), ReceiptPayPrice decimal(18,4), " & _
                                            "TransactionVATable decimal(18,4), TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), " & _
                                        "TransactionExemptVAT decimal(18,4), DiffForPaymentNotCalVAT decimal(18,4))", objCnn)
                        ExemptVATSQL = ""
                        If CheckColumnExist Then
                            ExemptVATSQL &= ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT, "
                            ExemptVATSQL &= " Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT - a.TransactionExemptVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                            Sql2 &= ", a.TransactionExemptVAT "
                        Else
                            ExemptVATSQL &= ", 0.00 as TransactionExemptVAT, Sum((a.TransactionExcludeVAT + a.ServiceChargeVAT + a.OtherIncomeVAT) - a.TransactionVAT) as DiffForPaymentNotCalVAT "
                            Sql2 &= " "
                        End If

                        ' One row per SaleDate and zone with the bill count as distinct
                        ' TransactionID/ComputerID pairs. The INSERT below names the target
                        ' columns in this select's order.
                        SelectSQL = "select SaleDate,tz.ZoneID,tz.ZoneName,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(NoCustomer), SUM(ReceiptSalePrice), SUM(ReceiptPayPrice), SUM(TransactionVATable),SUM(TransactionVAT),SUM(TransactionExcludeVAT), SUM(ServiceCharge),SUM(ServiceChargeVAT) " & _
                                ExemptVATSQL & _
                                "from OrderTransaction a, TableNo t, TableZone tz Where ReceiptID>0 AND a.TableID = t.TableID AND t.ZoneID = tz.ZoneID " & _
                                ZoneCondition & Sql & SelectSQL1 & _
                                " Group by SaleDate, tz.ZoneID,tz.ZoneName "

                        objDB.sqlExecute("insert into DummyOrderTransactionByDate_" & tmpTableComputerID & "(SaleDate, ZoneID, ZoneName, TotalBill, NoCustomer, ReceiptSalePrice, ReceiptPayPrice, TransactionVATAble, " & _
                                         "TransactionVAT, TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, TransactionExemptVAT, DiffForPaymentNotCalVAT) " & _
                                         SelectSQL, objCnn)
                        If ReportOption = 1 Then
                            SaleModeSQL = ""
                        Else
                            SaleModeSQL = "c.SaleMode,c.SaleModeName,c.PrefixText,"
                        End If

                        ' For a day and zone, TransactionKey is '%d%m%Y' followed by ':Z=' and the
                        ' zone ID, which matches the daily zone payment, card, void and income
                        ' keys. The rows are joined on SaleDate and zone, and sorted by zone and
                        ' date.
                        SelectSQL = "select a.SaleDate,a.ZoneID,a.ZoneName, Cast(Concat(DATE_FORMAT(a.SaleDate,'%d%m%Y'),':Z=',a.ZoneID) as CHAR) As TransactionKey, 2 As TransactionStatusID," & _
                            SaleModeSQL & _
                            "c.ProductGroupCode,c.ProductGroupName,SUM(a.TransactionVATable) As TransactionVATable, " & _
                            "SUM(a.TotalBill) As TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVAT) As TransactionVAT,SUM(a.ReceiptSalePrice) as ReceiptSalePrice, SUM(a.ReceiptPayPrice) as ReceiptPayPrice, SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT," & _
                            "SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT,SUM(a.TransactionExemptVAT) as TransactionExemptVAT, SUM(a.DiffForPaymentNotCalVAT) as DiffForPaymentNotCalVAT, " & _
                            "SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice," & _
                            "SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice,SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount FROM " & _
                            "DummyOrderTransactionByDate_" & tmpTableComputerID & " a, " & _
                            "DummySaleGroupSummaryByDate_" & tmpTableComputerID & " c " & _
                            "Where a.SaleDate=c.SaleDate AND a.ZoneID = c.ZoneID " & _
                            "GROUP BY a.SaleDate,a.ZoneID,a.ZoneName," & _
                            SaleModeSQL & _
                            "c.ProductGroupCode,c.ProductGroupName Order By a.ZoneID, a.SaleDate"

                        ' Payments per day, zone and pay type under the same key, with the
                        ' split-mode join and the prepaid-discount rounding.
                        PayTypeSQL = "select a.SaleDate,tz.ZoneID," & _
                        "CAST(Concat(DATE_FORMAT(a.SaleDate,'%d%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, c.TypeID as PayTypeID,c.PayType AS PayTypeName, SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                        "sum(paymentVAT) AS TotalVAT, " & _
                        " IsSale, IsVAT, " & PayTypeField & _
                        "from ordertransaction" & DBNamePrefix & " a, TableNo t, TableZone tz, paydetail" & DBNamePrefix & " b, paytype c " & _
                        "where a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                        "AND a.TableID = t.TableID AND  t.ZoneID = tz.ZoneID " & _
                        ZoneCondition & _
                        PaymentJoinCondition & _
                        Sql & SelectSQL1 & _
                        " group by c.TypeID,c.PayType,IsSale,IsVAT,tz.ZoneID,a.SaleDate " & _
                        " Order by tz.ZoneID,a.SaleDate "

                        ' Credit-card payments per day and zone. A missing card type becomes 0 and
                        ' 'N/A'.
                        Sql2 = "select a.SaleDate,tz.ZoneID,CAST(Concat(DATE_FORMAT(a.SaleDate,'%d%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, " & _
                        " IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType,SUM(b.Amount) AS TotalPay from " & _
                        "ordertransaction" & DBNamePrefix & " a INNER JOIN TableNo t ON a.TableID = t.TableID " & _
                        " INNER JOIN TableZone tz On t.ZoneID = tz.ZoneID " & _
                        ZoneCondition & _
                        "  left outer join paydetail" & DBNamePrefix & " b ON a.transactionid=b.transactionid " & _
                        "and a.computerid=b.computerid " & _
                        " left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID" & _
                        " where a.ReceiptID>0 AND b.PayTypeID=2 " & _
                        Sql & SelectSQL1 & " group by c.CCTypeID,c.CreditCardType,tz.ZoneID,a.SaleDate " & _
                        " Order by tz.ZoneID,a.SaleDate"

                        ' Voids per day and zone use CondVoidSQL, counting distinct voided bills
                        ' and summing their payment rows.
                        Sql3 = "select a.SaleDate,tz.ZoneID,CAST(Concat(DATE_FORMAT(a.SaleDate,'%d%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, " & _
                            " count(distinct a.TransactionID,a.ComputerID) As NoVoid,SUM(b.Amount) As VoidAmount from " & _
                            "OrderTransaction a, PayDetail b, TableNo t, TableZone tz where " & _
                            "a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TableID = t.TableID AND " & _
                            " t.ZoneID = tz.ZoneID AND a.ReceiptID>0 " & _
                            ZoneCondition & _
                            Sql & CondVoidSQL & " group by a.SaleDate, tz.ZoneID "

                        ' Active other income per day, zone and income type, ordered by date, zone
                        ' and type.
                        Sql4 = "select a.SaleDate,tz.ZoneID, CAST(ConCat(DATE_FORMAT(a.SaleDate,'%d%m%Y'),':Z=',tz.ZoneID) as CHAR) AS TransactionKey, " & _
                            " b.IncomeTypeID,c.IncomeCode AS IncomeName,SUM(b.Income) AS Income,SUM(b.IncomeVAT) AS IncomeVAT from " & _
                                "ordertransaction a, ordertransactionotherincomedetail b, otherincometype c, TableNo t, TableZone tz where " & _
                                "a.transactionid=b.transactionid and a.computerid=b.computerid and a.TableID = t.TableID AND " & _
                                " t.ZoneID = tz.ZoneID AND b.IncomeTypeID=c.IncomeTypeID AND a.ReceiptID>0 AND " & _
                                "b.IncomeStatus=1 " & _
                                ZoneCondition & _
                                Sql & SelectSQL1 & _
                                " group by b.IncomeTypeID,c.IncomeCode,a.SaleDate,tz.ZoneID " & _
                                " order by a.SaleDate,tz.ZoneID,b.IncomeTypeID"
                End Select
            End If
        End If

        ' Every path above sets PayTypeSQL, Sql2, Sql3 and Sql4, so each query here has text. The
        ' main query reads the temporary tables, so it must run before the drops below.
        PayTypeData = objDB.List(PayTypeSQL, objCnn)
        CCTypeData = objDB.List(Sql2, objCnn)
        VoidData = objDB.List(Sql3, objCnn)
        Dim rtnDt As DataTable
        rtnDt = objDB.List(SelectSQL, objCnn)

        ' IncomeData gets the same empty-table fallback as IncomeType when the income detail table
        ' is absent, so the caller always receives a table.
        If CheckIncomeTableExist Then
            IncomeData = objDB.List(Sql4, objCnn)
        Else
            IncomeData = objDB.List("select * from BankName where 0=1", objCnn)
        End If


        Dim strDebug As String = SelectSQL
        strDebug = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strDebug, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"

        ' Every temporary table name is dropped with IF EXISTS, whichever path ran, because each
        ' path creates a different subset. The per-call suffix confines these drops to this run's
        ' tables.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & tmpTableComputerID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary_" & tmpTableComputerID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByDate_" & tmpTableComputerID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByDate_" & tmpTableComputerID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummaryByShop_" & tmpTableComputerID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOrderTransactionByShop_" & tmpTableComputerID, objCnn)


        ' The column set of the returned rows depends on the path taken (shop, transaction, date,
        ' zone transaction, month or day), so callers must read it according to the options they
        ' passed. The ByRef tables share the same TransactionKey text for matching.
        Return rtnDt
    End Function

#End Region

End Class
