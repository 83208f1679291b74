Imports MySql.Data.MySqlClient
Imports System.Math
Imports BackOfficeClass
Imports POSBackOfficeReport
Imports pRoMiSeUtil.DateUtil
Imports pRoMiSeLanguage
Partial Public Class GenReports

    ''' <summary>
    ''' Builds a sales report as a string along one of three paths: a product summary through
    ''' SaleReportByProduct, a receipt detail listing through SaleReportDetails, or a summary
    ''' grouped by receipt, weekday, hour, month or day through SaleReportByDate_B. PayTypeList is
    ''' always filled from GetSalePayType. The outputString and grandTotal parameters are reset only
    ''' on the product path. Shared SQL filter strings are built first, and every query after that
    ''' reuses them.
    ''' </summary>
    Function SaleReports_A(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTimeHour As String, ByVal StartTimeMinute As String, ByVal EndTimeHour As String, ByVal EndTimeMinute As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String
        Dim Criteria As String = ""
        Dim ShopTableStr, StartTimeStr, EndTimeStr, ValueStr, ZeroStr As String
        Dim sqlStr, NoVAT_Str, PaySqlStr As String
        Dim PayDateStr, DepositPayStr As String
        Dim SaleTable, SaleTable1, CreditCardTypeTable, PropertyTable As DataTable
        Dim objCP As BackOfficeClass.Configuration.CPreferences
        Dim i As Integer
        Dim EnableNotInRevenue As Boolean
        Dim PaymentTypeStr As String
        Dim PlainProductNameField, CategoryField, ProductNameField As String
        Dim ReturnStr As String
        Dim ShopStr As String = ""

        ReturnStr = ""
        objCP = New BackOfficeClass.Configuration.CPreferences
        ' Only row 0 of the property table is read here and for EnableNotInRevenue, so
        ' PropertyInfo must return at least one row or the indexing throws.
        PropertyTable = objCP.PropertyInfo(1, objCnn)
        ' When data is imported into per-shop copy tables, the table suffix is the shop ID
        ' left-padded with zeros to four digits. For example, ShopID 7 gives "0007", so queries
        ' read OrderTransaction0007. An ID of four or more digits gets no padding because the loop
        ' range is empty. Otherwise the suffix is empty and the base tables are used.
        If PropertyTable.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            ZeroStr = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                ZeroStr &= "0"
            Next
            ShopTableStr = ZeroStr & ShopID.ToString
        Else
            ShopTableStr = ""
        End If

        ' ProductNameForReport supplies the language-specific product column name. It is reused in
        ' three places: as a plain name, as the bare column, and inside the sale-mode expression.
        PlainProductNameField = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"
        CategoryField = "p." & ProductNameForReport(LangID, objCnn)
        ' Sale mode 1 shows the bare product name. Other modes add the sale mode's PrefixText in
        ' front when PositionPrefix is 0 and at the end otherwise. For example, PrefixText "T-" on
        ' "Tea" gives "T-Tea" or "TeaT-".
        ProductNameField = "IF(b.SaleMode = 1," & CategoryField & ",IF(sm.PositionPrefix=0,CONCAT(sm.PrefixText," & CategoryField & "),CONCAT(" & CategoryField & ",sm.PrefixText))) As ProductName"

        EnableNotInRevenue = False
        ' A missing column, DBNull or any non-convertible value falls back to False, which skips
        ' the not-in-revenue temp tables further down.
        Try
            EnableNotInRevenue = CBool(PropertyTable.Rows(0).Item("EnableNotInRevenue"))
        Catch ex As Exception
            EnableNotInRevenue = False
        End Try

        ' With ShopID 0 the shop list becomes "0" followed by every product level ID. For example,
        ' levels 3 and 5 give "0,3,5". If there are no levels it stays empty. It is only used in
        ' the ShopID filter, which is skipped for 0, and in the ProductLevel lookup for package
        ' commission.
        If ShopID = 0 Then
            Dim objCat As New BackOfficeClass.Configuration.CCategory
            Dim ProductLevelList As DataTable
            ProductLevelList = objCat.GetProductLevel(-999, objCnn)
            For i = 0 To ProductLevelList.Rows.Count - 1
                ShopStr &= "," & ProductLevelList.Rows(i).Item("ProductLevelID").ToString
            Next
            If ShopStr <> "" Then
                ShopStr = "0" & ShopStr
            End If
        Else
            ShopStr = ShopID.ToString
        End If

        ' A positive TransactionID and ComputerID together narrow every query to that single bill.
        ' Otherwise only the document type in the IN list is selected.
        If TransactionID > 0 And ComputerID > 0 Then
            Criteria &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else
            Criteria &= " AND a.DocType IN (8)"
        End If
        ' The same shop filter is added to three strings because each is spliced into queries with
        ' different aliases. PayDateStr and DepositPayStr start unassigned, and VB treats that as
        ' an empty string when concatenating.
        If ShopID > 0 Then
            Criteria &= " AND a.ShopID IN (" & ShopStr & ")"
            PayDateStr &= " AND ShopID IN (" & ShopStr & ")"
            DepositPayStr &= " AND a.ShopID IN (" & ShopStr & ")"
        End If

        ' StartDate and EndDate are inserted verbatim, so callers must pass complete SQL date
        ' expressions. The range includes the start and excludes the end. The filter is applied
        ' only when both are non-empty.
        If StartDate <> "" And EndDate <> "" Then
            Criteria &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            PayDateStr &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            DepositPayStr &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        StartTimeStr = ""
        EndTimeStr = ""

        ' The hour and minute are joined into an H:M:0 text and compared as seconds since midnight
        ' against the bill's OpenTime. For example, "9" and "30" give '9:30:0', which is 34200
        ' seconds. Both bounds are inclusive, and each is added only when both of its parts are
        ' numeric.
        If IsNumeric(StartTimeHour) And IsNumeric(StartTimeMinute) Then
            StartTimeStr = StartTimeHour & ":" & StartTimeMinute & ":0"
            Criteria &= " AND ( TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & StartTimeStr & "') )"
        End If
        If IsNumeric(EndTimeHour) And IsNumeric(EndTimeMinute) Then
            EndTimeStr = EndTimeHour & ":" & EndTimeMinute & ":0"
            Criteria &= " AND ( TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & EndTimeStr & "') )"
        End If
        ' With neither a shop nor a date filter, the credit-money query would cover all history. "
        ' AND 0=1" is added instead, so that query returns no rows.
        If Trim(PayDateStr) = "" Then
            PayDateStr = " AND 0=1"
            DepositPayStr = " AND 0=1"
        End If
        ' This is the sort order for detail rows: by receipt, then order line, then pay type. It
        ' keeps every line and payment of one receipt together.
        PaymentTypeStr = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        ' The suffix is built from the current time's parts without padding. It names the real
        ' (non-temporary) ordering tables, so concurrent calls tend to use different table names.
        ValueStr = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString
        ' Sums payments and their VAT from credit-money records with status 2, one row per pay
        ' type, under the shop and pay-date filter. The result is passed to the product, detail
        ' and summary renderers.
        sqlStr = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & ShopTableStr & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & PayDateStr & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

        CreditCardTypeTable = objDB.List(sqlStr, objCnn)

        PaySqlStr = "select * from BankName where 0=1"
        ' Fills the ByRef pay type list for the caller before any branch runs, so every path
        ' returns it.
        PayTypeList = GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)

        Dim TableStr As String = ""
        Dim SummarySaleTableStr As String = ""
        ' The product report, and a daily view with expanded receipts, both need line-level data.
        ' They take this branch and return from it. Every other combination falls through to the
        ' summary path below.
        If ReportByProduct = True Or (ReportByProduct = False And ViewOption = 0 And ExpandReceipt = True) Then
            ' Totals each bill's line sale prices per VAT type, leaving out the excluded product
            ' set types. This total becomes TotalProductSale, the denominator used to share
            ' bill-level VAT and discounts across lines.
            sqlStr = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & ShopTableStr & " a, OrderDetail" & ShopTableStr & " b, OrderDiscountDetail" & ShopTableStr & " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & Criteria & " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"
            ' Dropping first lets a repeated call on the same connection recreate the temporary
            ' table without a name clash.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummySaleReport " & sqlStr, objCnn)
            If ReportByProduct = True Then
                ' When StartTimeHour is not blank, its text replaces p.ProductName as the last
                ' ORDER BY term. A numeric value there is read by MySQL as a column position in
                ' the select list.
                Dim GroupBy As String = "p.ProductName"
                If Trim(StartTimeHour) <> "" Then
                    GroupBy = StartTimeHour
                End If

                ' The auto-increment key numbers the distinct group codes in ascending order. For
                ' example, codes A, B and C get 1, 2 and 3. Joining on the code then gives each
                ' product its group's rank for sorting.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & ValueStr, objCnn)
                objDB.sqlExecute("create table DummyGroupOrdering_" & ValueStr & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyGroupOrdering_" & ValueStr & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

                ' Department codes are ranked the same way, giving a second sort level under the
                ' group rank.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & ValueStr, objCnn)
                objDB.sqlExecute("create table DummyDeptOrdering_" & ValueStr & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyDeptOrdering_" & ValueStr & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

                ' Produces one row per product, sale mode, VAT type and line status for completed
                ' bills (TransactionStatusID 2). The discount columns are summed in each group.
                ' Retail price uses TotalRetailPrice for non-negative set types, the sale price
                ' for -4, and 0 for the rest. The link-detail product ID is part of the key, so
                ' linked lines stay in separate rows.
                sqlStr = "SELECT ld.ProductID As ProductIDLink,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode," & ProductNameField & ", pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,g1.GroupOrdering,d1.DeptOrdering,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) AS SalePrice, " & _
                    "SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount " & _
                    "FROM ordertransaction" & ShopTableStr & " a inner join orderdetail" & ShopTableStr & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" & ShopTableStr & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                    "left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join DummyGroupOrdering_" & ValueStr & " g1 on pg.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering_" & ValueStr & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode " & _
                    "left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID left outer join OrderProductLinkDetail ld ON b.OrderDetailID=ld.OrderDetailID AND b.TransactionID=ld.TransactionID AND b.ComputerID=ld.ComputerID " & _
                    "WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 " & Criteria & "  GROUP BY ld.ProductID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText " & _
                    "ORDER BY g1.GroupOrdering,d1.DeptOrdering," & GroupBy

                ' Totals payments per pay type and its sale, VAT and other-receipt flags, for
                ' completed bills under the shared filter. TotalPayDiscount is each payment times
                ' its prepaid discount percent, rounded to 2 places, then summed. For example, 250
                ' at 10% adds 25.00.
                NoVAT_Str = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" & ShopTableStr & " a, paydetail" & ShopTableStr & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

                SaleTable = objDB.List(sqlStr, objCnn)
                ' Output parameters are reset before SaleReportByProduct writes into them, so
                ' nothing carries over from the caller.
                outputString = ""
                grandTotal = 0

                Call SaleReportByProduct(GraphData, outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, SaleTable, objDB.List(NoVAT_Str, objCnn), CreditCardTypeTable, LangID, LangPath, objCnn)
                ' The suffixed ordering tables are real tables, so they are dropped right after
                ' rendering. The method then returns before the common cleanup.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & ValueStr, objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & ValueStr, objCnn)

                Return outputString
            End If
            ' SalePriceBeforeVAT shares bill amounts over the line's share of f.TotalProductSale.
            ' For example, take SalePrice 100, total 200, TransactionVAT 21, ExcludeVAT 0,
            ' ServiceChargeVAT 1 and OtherAmountDiscount 10 on VAT type 1. Included VAT is 20, the
            ' line's VAT share is 10 and its discount share is 5. That gives 85, with ProductVAT
            ' 10. Type 2 uses the ExcludeVAT share as ProductVAT, and other types get ProductVAT
            ' 0. When TransactionVAT is 0, type 2 adds the ExcludeVAT share to SalePriceBeforeVAT
            ' and type 1 removes only the discount share.
            sqlStr = "SELECT c.OtherPercentDiscount AS OPercentDiscount, d.Amount AS AmountPaid, d.PaymentVAT AS AmountPaidVAT,a.TransactionID AS TID, a.ComputerID AS CID, b.OrderDetailID AS OID, a.*,b.OrderDetailID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.Amount,b.VATType,b.StaffID AS ServiceStaffID,b.SubRoomID,b.StartTime,b.DurationTime,b.Price,IF(b.ProductSetType=-4,b.Price,b.RetailPrice) As RetailPrice,c.*,d.*,e.PayType,e.PayTypeCode,e.IsSale,e.IsVAT,e.IsOtherReceipt, CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS ReceivedBy, CONCAT(sv.StaffFirstName, ' ', sv.StaffLastName) AS VoidedBy, CONCAT(sd.StaffFirstName, ' ', sd.StaffLastName) AS StaffDiscountName, CONCAT(m.MemberFirstName, ' ', m.MemberLastName) AS MemberName,f.TotalProductSale, a.TransactionVAT-a.TransactionExcludeVAT AS TransactionIncludeVAT, " & _
            "IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), " & _
            "IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale))) AS SalePriceBeforeVAT, " & _
            "IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0)) AS ProductVAT, p.ProductCode," & ProductNameField & ",bn.BankName AS CCBankName,cct.CreditCardType AS CCTypeName, c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale AS CompensateOtherDiscount,DocumentTypeHeader" & _
            ",CouponDiscountID,CouponDiscountTypeID,MemberDiscountID,StaffDiscountID,MemberPriceGroupID,StaffPriceGroupID,ps.PromotionPriceName AS StaffPromotion,pm.PromotionPriceName AS MemberPromotion,t.TableName,t.TableNumber,t.TableID,obk.*,pt.PayType As CCGroupName " & _
            "FROM ordertransaction" & ShopTableStr & " a inner join orderdetail" & ShopTableStr & " b " & _
            "ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
            "left outer join orderdiscountdetail" & ShopTableStr & " c ON  b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Staffs s ON a.PaidStaffID=s.StaffID left outer join Members m ON a.MemberDiscountID=m.MemberID left outer join PayDetail" & ShopTableStr & " d ON a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID left outer join PayType e ON d.PayTypeID=e.TypeID left outer join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType " & _
            "left outer join Products p ON b.ProductID=p.ProductID left outer join BankName bn ON d.BankName=bn.BankNameID left outer join CreditCardType cct ON d.CreditCardType=cct.CCTypeID " & _
            "left outer join Staffs sv ON a.VoidStaffID=sv.StaffID " & _
            "left outer join Staffs sd ON a.StaffDiscountID=sd.StaffID " & _
            "left outer join PromotionPriceGroup ps ON a.StaffPriceGroupID=ps.PriceGroupID " & _
            "left outer join PromotionPriceGroup pm ON a.MemberPriceGroupID=pm.PriceGroupID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join TableNo t ON a.TableID=t.TableID left outer join OrderBookRecord obk ON b.OrderDetailID=obk.OrderDetailID AND b.ComputerID=obk.ComputerID AND b.TransactionID=obk.TransactionID " & _
            "left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID " & _
            "left outer join PayType pt ON d.SmartCardType=pt.TypeID " & _
            "WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND dt.LangID=" & LangID.ToString & Criteria & " " & _
            "ORDER BY " & PaymentTypeStr
            ' PayDetail is joined on the bill alone, so each order line repeats once per payment
            ' of its bill. The dt.LangID condition in WHERE also drops lines whose document type
            ' has no header row for that language.
            SaleTable = objDB.List(sqlStr, objCnn)
            ' DummyPayment is recreated empty, as a real table, on every detail call before
            ' SaleReportDetails runs. This method neither fills nor drops it.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment", objCnn)
            objDB.sqlExecute("create table DummyPayment (PayTypeID int, PayTypeName varchar(100), PayAmount decimal(18,4), PaymentVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, PrepaidDiscountPercent decimal(5,2), IsOtherReceipt tinyint NOT NULL default '0' )", objCnn)
            ' The detail path returns the renderer's string directly. outputString and grandTotal
            ' are left unchanged on this path.
            Return SaleReportDetails(LangID, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, SaleTable, CreditCardTypeTable, DisplaySummary, LangPath, objCnn)
        End If
        Dim ShowInvoiceOnly As Boolean = False
        ' Invoice-only mode means one row per receipt. It applies only to the daily view with
        ' neither product, time nor receipt expansion requested.
        If ReportByProduct = False And ReportByTime = False And ViewOption = 0 And ExpandReceipt = False Then
            ShowInvoiceOnly = True
        End If
        Dim PickCriteria As String = ""
        ' Summary modes count only completed bills (status 2). Invoice-only mode keeps every
        ' status so each receipt can be listed with its own status.
        If ShowInvoiceOnly = False Then
            PickCriteria = "  AND a.TransactionStatusID=2"
        End If
        Dim PickJoin As String = ""
        Dim PickFieldS As String = ",a.ReceiptID As ReceiptID,a.ReceiptMonth As ReceiptMonth,a.ReceiptYear As ReceiptYear"
        Dim PickFieldG As String = ",a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        Dim PickFieldO As String = ",a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        ' Shop property 30 set to 2, 3 or 4 switches receipt numbering to PickTransactionDetail.
        ' The inner join then keeps only bills that have a pick record. Any other value, or no row
        ' at all, keeps the bill's own receipt fields.
        Dim dt As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=1 AND PropertyID=30 AND KeyID=" & ShopID.ToString, objCnn)
        If dt.Rows.Count > 0 Then
            Select Case dt.Rows(0)("PropertyValue")
                Case 2, 3, 4
                    PickJoin = " inner join PickTransactionDetail pt ON a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID "
                    PickFieldS = ",pt.ReceiptID As ReceiptID,pt.ReceiptMonth As ReceiptMonth,pt.ReceiptYear As ReceiptYear"
                    PickFieldG = ",pt.ReceiptYear,pt.ReceiptMonth,pt.ReceiptID"
                    PickFieldO = ",pt.ReceiptYear,pt.ReceiptMonth,pt.ReceiptID"
            End Select
        End If
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleSummary", objCnn)
        ' The primary key on TransactionID and ComputerID matches the GROUP BY of the insert, so
        ' each bill has exactly one summary row for the later joins.
        objDB.sqlExecute("create temporary table DummySaleSummary (TransactionID int, ComputerID int,Amount decimal(18,4),Price decimal(18,4),RetailPrice decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleSummary ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        ' Collapses each bill's lines into one row of quantities, prices and discount totals. It
        ' reads the unsuffixed OrderTransaction, OrderDetail and OrderDiscountDetail tables. Every
        ' summary query below joins this table instead of the order lines.
        sqlStr = "select a.TransactionID,a.ComputerID,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS Price,SUM(IF(b.ProductSetType >= 0, c.TotalRetailPrice, IF(b.ProductSetType=-4,c.SalePrice,0))) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & PickJoin & " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & Criteria & PickCriteria & " GROUP BY a.TransactionID,a.ComputerID"
        objDB.sqlExecute("insert into DummySaleSummary " & sqlStr, objCnn)

        ' Builds three per-bill side tables: sale price of types flagged NotInRevenue 1, of types
        ' flagged NotInRevenue 2, and used-package commission. They are left-joined later, so
        ' bills with none of these get NULL.
        If EnableNotInRevenue Then
            Dim GroupBy1, GroupBy2 As String
            GroupBy1 = "a.TransactionID,a.ComputerID"
            GroupBy2 = "a.TransactionID,a.ComputerID"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
            objDB.sqlExecute("create temporary table DummyProductRevenue (TransactionID int, ComputerID int, TotalNotInRevenue1 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue ADD INDEX DummyRevenueIndex (TransactionID,ComputerID)", objCnn)

            ' Both revenue tables use the same query and differ only in the NotInRevenue flag, 1
            ' here and 2 in the next.
            sqlStr = "select " & GroupBy1 & ",SUM(c.SalePrice) AS TotalNotInRevenue1 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=1 " & Criteria & " group by " & GroupBy2
            objDB.sqlExecute("insert into DummyProductRevenue " & sqlStr, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
            objDB.sqlExecute("create temporary table DummyProductRevenue1 (TransactionID int, ComputerID int, TotalNotInRevenue2 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue1 ADD INDEX DummyRevenueIndex1 (TransactionID,ComputerID)", objCnn)

            sqlStr = "select " & GroupBy1 & ",SUM(c.SalePrice) AS TotalNotInRevenue2 FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=2 " & Criteria & " group by " & GroupBy2
            objDB.sqlExecute("insert into DummyProductRevenue1 " & sqlStr, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)
            objDB.sqlExecute("create temporary table DummyUsedPackage (TransactionID int, ComputerID int, TotalUsedPackage decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyUsedPackage ADD INDEX DummyUsedPackageIndex (TransactionID,ComputerID)", objCnn)
            ' Commission includes its VAT as soon as any product level in the shop list has
            ' DisplayReceiptVATableType 1. For example, levels with values 0 and 1 give "V". If
            ' none do, it stays "E" and only CommissionPrice is summed.
            Dim DummyTable As DataTable = objDB.List("select * from ProductLevel where ProductLevelID IN (" & ShopStr & ")", objCnn)
            Dim CommNoVAT As String = "E"
            For i = 0 To DummyTable.Rows.Count - 1
                If DummyTable.Rows(i)("DisplayReceiptVATableType") = 1 Then
                    CommNoVAT = "V"
                End If
            Next
            If CommNoVAT = "E" Then
                ' Only package history rows with PackageStatus 1 on completed bills count toward
                ' used package value.
                sqlStr = "select " & GroupBy1 & ",SUM(c.CommissionPrice) AS TotalUsedPackage FROM OrderTransaction a, OrderDetail b, PackageHistory c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & Criteria & " group by " & GroupBy2
            Else
                sqlStr = "select " & GroupBy1 & ",SUM(c.CommissionPrice+c.CommissionPriceVAT) AS TotalUsedPackage FROM OrderTransaction a, OrderDetail b, PackageHistory c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & Criteria & " group by " & GroupBy2
            End If
            objDB.sqlExecute("insert into DummyUsedPackage " & sqlStr, objCnn)
            ' Invoice-only rows are grouped per bill, so the side-table values are taken as they
            ' are. The other modes group many bills per row, so the values are summed.
            If ShowInvoiceOnly = True Then
                SummarySaleTableStr &= ",r.TotalNotInRevenue1,r1.TotalNotInRevenue2,TotalUsedPackage"
            Else
                SummarySaleTableStr &= ",SUM(r.TotalNotInRevenue1) AS TotalNotInRevenue1,SUM(r1.TotalNotInRevenue2) AS TotalNotInRevenue2,SUM(up.TotalUsedPackage) AS TotalUsedPackage"
            End If
            ' These joins are added to every summary query, and they appear only when
            ' EnableNotInRevenue has created the side tables they read.
            TableStr &= " left outer join DummyProductRevenue r ON a.TransactionID=r.TransactionID AND a.ComputerID=r.ComputerID left outer join DummyProductRevenue1 r1 ON a.TransactionID=r1.TransactionID AND a.ComputerID=r1.ComputerID left outer join DummyUsedPackage up ON a.TransactionID=up.TransactionID AND a.ComputerID=up.ComputerID "
        End If

        If ShowInvoiceOnly Then
            ' Holds only document type 11 headers for the chosen language. The full-tax-invoice
            ' join below uses it to label any invoice issued for a receipt.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
            objDB.sqlExecute("create temporary table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
            objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

            ' Produces one row per bill. SaleDate carries a key such as 'T=15:C=2' for bill 15 on
            ' computer 2 instead of a date. The full-tax invoice join keeps only invoices with
            ' FullTaxStatus 2. TotalBill is 1 for each row here.
            sqlStr = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID" & PickFieldS & ",a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear, dt1.DocumentTypeHeader AS DocTypeHeader,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill, SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT, SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT, SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount,a.TableID,t.TableNumber,t.TableName" & SummarySaleTableStr & " FROM OrderTransaction a inner join DummySaleSummary c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID  left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID)  left outer join OrderTransactionFullTaxInvoice" & ShopTableStr & " ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID AND  ft.FullTaxStatus=2 left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID left outer join TableNo t ON a.TableID=t.TableID  " & _
                                            PickJoin & TableStr & " where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & " group by a.TransactionID,a.ComputerID,a.TransactionStatusID" & PickFieldG & ",a.DocType Order By a.DocType" & PickFieldO
            ' Payments carry the same T=/C= key as the sale rows. They are limited to bills
            ' present in DummySaleSummary and not filtered by status, which matches the
            ' invoice-only summary.
            PaySqlStr = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction a inner join paydetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid inner join paytype c ON b.PayTypeID=c.TypeID inner join DummySaleSummary d on a.TransactionID=d.TransactionID and a.ComputerID=d.ComputerID where  0=0  " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID "
        ElseIf ReportByTime = True Then
            ' GroupByParam 1 groups by weekday. Any other value groups by the hour of OpenTime.
            If GroupByParam = 1 Then
                ' WEEKDAY numbers Monday as 0, so rows run Monday to Sunday. DAYNAME supplies the
                ' label, and the same day from different weeks merges into one row.
                sqlStr = "select DAYNAME(a.SaleDate) AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & SummarySaleTableStr & " FROM (OrderTransaction a, DummySaleSummary c) " & TableStr & " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by WEEKDAY(a.SaleDate) Order By WEEKDAY(a.SaleDate)"
                ' Payments are grouped by the same weekday so each payment row lines up with a
                ' sale row of the same label.
                PaySqlStr = "select DAYNAME(a.SaleDate) AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopTableStr & " a, paydetail" & ShopTableStr & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate),b.PayTypeID"
            Else
                ' Each row is an hour of day, 0 to 23, taken from the bill's OpenTime rather than
                ' its sale date. For example, a bill opened at 14:05 falls in 14.
                sqlStr = "select HOUR(a.OpenTime) AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(Round(a.TransactionVAT,20)) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & SummarySaleTableStr & " FROM (OrderTransaction a, DummySaleSummary c) " & TableStr & " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by HOUR(a.OpenTime) Order By HOUR(a.OpenTime)"
                ' Payments use the same OpenTime hour so their rows line up with the hourly sale
                ' rows.
                PaySqlStr = "select HOUR(a.OpenTime) AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopTableStr & " a, paydetail" & ShopTableStr & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,HOUR(a.OpenTime) order by HOUR(a.OpenTime),b.PayTypeID"
            End If
        ElseIf ViewOption = 4 Then
            ' Grouping is by month number only, so the same month in different years falls into
            ' one row. DATE_FORMAT '%M' gives the month name as the label.
            sqlStr = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & SummarySaleTableStr & " FROM (OrderTransaction a, DummySaleSummary c) " & TableStr & " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by MONTH(a.SaleDate) Order By MONTH(a.SaleDate)"
            PaySqlStr = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopTableStr & " a, paydetail" & ShopTableStr & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,MONTH(a.SaleDate) order by MONTH(a.SaleDate),b.PayTypeID"
        Else
            ' The default summary has one row per sale date, in date order.
            sqlStr = "select a.SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & SummarySaleTableStr & " FROM (OrderTransaction a, DummySaleSummary c) " & TableStr & " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID Group by a.SaleDate Order By a.SaleDate"
            ' Unlike the weekday, hour and month payment queries, this one also joins
            ' DummySaleSummary. It keeps only payments of bills that passed the pick join and line
            ' filters.
            PaySqlStr = "select a.SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopTableStr & " a, paydetail" & ShopTableStr & " b, paytype c, DummySaleSummary d where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionID=d.TransactionID and a.ComputerID=d.ComputerID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.SaleDate order by a.SaleDate,b.PayTypeID"
        End If

        ' Pay type totals over the whole filtered range, used for the report's overall payment
        ' breakdown whatever the grouping.
        NoVAT_Str = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" & ShopTableStr & " a, paydetail" & ShopTableStr & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

        SaleTable = objDB.List(sqlStr, objCnn)

        ' The grouped payment rows are passed separately from the overall totals, so the renderer
        ' gets both per-row and whole-range payment figures.
        SaleTable1 = objDB.List(PaySqlStr, objCnn)
        ' ShowInvoiceOnly tells the renderer that SaleDate holds a bill key rather than a date
        ' label.
        ReturnStr = SaleReportByDate_B(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, SaleTable, objDB.List(NoVAT_Str, objCnn), CreditCardTypeTable, PayTypeList, SaleTable1, DisplayGraph, ShowInvoiceOnly, LangID, LangPath, objCnn)

        ' Temporary tables would otherwise live until the connection closes. Dropping them lets
        ' the next report on a pooled connection start clean.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)

        ' The suffixed ordering tables are created only on the product path, which has already
        ' returned. IF EXISTS makes these drops harmless here.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & ValueStr, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & ValueStr, objCnn)

        ' Returns the summary renderer's output. outputString and grandTotal are not set on this
        ' path.
        Return ReturnStr
    End Function

End Class
