' Makes sure the helper tables and reporting views that the sales reports read from exist on the
' MySQL database, creating or rebuilding any that are missing or out of date. It rebuilds two
' small ordering tables when they are older than 30 minutes. It then creates the product, payment,
' promotion, transaction, hourly and sale-mode summary views. A few of those views are dropped and
' recreated when they lack a column the current definition has. Some view bodies are assembled
' from SQL fragments chosen at the start, by testing which ordertransaction columns and which
' optional tables exist. The order of steps matters: the ordering tables must exist before the
' product views that join them are created, Summary_ProductReport before Summary_ProductReportAll,
' and Summary_DummyPromotion before Summary_PromotionDiscountSummary.
Imports MySql.Data.MySqlClient

Partial Public Class ReportV6
    ''' <summary>
    ''' Works entirely through objCnn by schema probes (getProp.CheckTableExist and
    ''' CheckColumnExist) and DDL run through objDB.sqlExecute. Each block is guarded so that
    ''' calling the method again on an up-to-date database does not recreate the views. The ordering
    ''' tables are the exception: they are rebuilt whenever their stamp is more than 30 minutes old.
    ''' </summary>
    Public Function CheckConfigReport(ByVal ReportID As Integer, ByVal objCnn As MySqlConnection) As Object
        Dim strSQL As String
        Dim i As Integer = 0
        Dim dt As DataTable
        Dim rebuildOrdering As Boolean
        Dim objCheck As Object
        Dim updateTime As Date
        Dim currentTime As Date
        ' Supplies the current date-time string that is stamped into the ordering tables when they
        ' are rebuilt.
        Dim datetransaction As POSMySQL.GlobalFunctions.MyDateTime
        Dim productprice As String
        Dim totalretailprice As String
        Dim otherincome As String
        Dim haveTransactionExemptVAT As Boolean

        '=================================================================================================
        '******** 03 Nov 2016
        Dim isExist As Boolean
        ' The two column probes decide which SQL fragments go into the transaction and hourly
        ' views further down, so the views only name columns that this database's ordertransaction
        ' table actually has.
        Dim haveRetailPrice As Boolean = getProp.CheckColumnExist("ordertransaction", "ReceiptProductRetailPrice", objCnn)
        haveTransactionExemptVAT = getProp.CheckColumnExist("ordertransaction", "TransactionExemptVAT", objCnn)
        ' With the retail-price column, the net sale is retail minus receipt discount. For
        ' example, retail 100 and discount 10 give a SalePrice of 90 and a TotalRetailPrice of
        ' 100.
        If haveRetailPrice Then
            productprice = "a.ReceiptProductRetailPrice-a.ReceiptDiscount"
            totalretailprice = "a.ReceiptProductRetailPrice"
        Else
            ' Without that column, the net sale is rebuilt from the receipt sale price by removing
            ' service charge, its VAT and excluded VAT. For example, 120 − 10 − 0.7 − 9.3 gives
            ' 100, and adding a discount of 10 back gives a retail total of 110.
            productprice = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT"
            totalretailprice = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT+a.ReceiptDiscount"
        End If

        ' Stays empty unless the other-income detail table exists. When it does, two extra SUM
        ' columns are appended right after the TotalRetailPrice column of the transaction and
        ' hourly views.
        otherincome = ""
        isExist = getProp.CheckTableExist("ordertransactionotherincomedetail", objCnn)
        If isExist Then otherincome = ",SUM(a.OtherIncome) As OtherIncome,SUM(a.OtherIncomeVAT) As OtherIncomeVAT"
        datetransaction = New POSMySQL.GlobalFunctions.MyDateTime


        '09 Sep 2014
        '**********Delete Dummy Table
        'GroupOrdering
        If getProp.CheckTableExist("DummyGroupOrdering", objCnn) Then
            ' Assumes the existing table is fresh until the stamp check below says otherwise.
            rebuildOrdering = False
            strSQL = "Select Distinct UpdateDate From DummyGroupOrdering"
            ' If reading the stamp fails, an empty table stands in so the row-count test below
            ' still runs, and the ordering table is rebuilt.
            Try
                dt = DBUtil.List(strSQL, objCnn)
            Catch ex As Exception
                dt = New DataTable
                rebuildOrdering = True
            End Try

            ' Every row receives the same stamp at rebuild time, so the first distinct value is
            ' enough to judge the whole table's age.
            If dt.Rows.Count > 0 Then
                currentTime = Now()
                updateTime = CDate(dt.Rows(0)("UpdateDate"))

                ' DateDiff counts whole minutes from the stamp to now. A stamp of 10:00 checked at
                ' 10:45 gives 45 and forces a rebuild, while at 10:20 it gives 20 and the table is
                ' kept.
                If (DateDiff(DateInterval.Minute, updateTime, currentTime) > 30) Then
                    rebuildOrdering = True
                End If
            Else
                ' An empty table is rebuilt, which also covers the failed-read case above.
                rebuildOrdering = True
            End If

        Else
            ' A missing table is always built.
            rebuildOrdering = True
        End If

        ' The table is dropped and recreated, not updated in place. This way the AUTO_INCREMENT
        ' numbering restarts at 1 and follows the current set of product group codes.
        If rebuildOrdering Then
            ' MySQL will not create a view over a table that does not exist. This rebuild must
            ' therefore finish before the product views below are created, because they left-join
            ' DummyGroupOrdering.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering", objCnn)
            objDB.sqlExecute("create table DummyGroupOrdering (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100), UpdateDate datetime)", objCnn)
            Dim str As String = datetransaction.CurrentDateTime
            ' Rows are inserted sorted by code, so the AUTO_INCREMENT key becomes a sort position.
            ' Codes A, B and C receive 1, 2 and 3, and the views expose this as GroupOrdering. The
            ' date-time string is spliced straight into the SELECT list, so it must already be a
            ' valid SQL value expression.
            objDB.sqlExecute("insert into DummyGroupOrdering (ProductGroupCode, UpdateDate) select distinct(ProductGroupCode), " & str & " from ProductGroup order by ProductGroupCode", objCnn)
        End If


        'DeptOrdering
        If getProp.CheckTableExist("DummyDeptOrdering", objCnn) Then
            ' Same freshness check as for group ordering, applied to department ordering with the
            ' same 30-minute limit.
            rebuildOrdering = False
            strSQL = "Select Distinct UpdateDate From DummyDeptOrdering"
            Try
                dt = DBUtil.List(strSQL, objCnn)
            Catch ex As Exception
                dt = New DataTable
                rebuildOrdering = True
            End Try

            If dt.Rows.Count > 0 Then
                currentTime = Now()
                updateTime = CDate(dt.Rows(0)("UpdateDate"))

                If (DateDiff(DateInterval.Minute, updateTime, currentTime) > 30) Then
                    rebuildOrdering = True
                End If
            Else
                rebuildOrdering = True
            End If

        Else
            rebuildOrdering = True
        End If

        ' Rebuilds the department sort table in the same way: it is dropped, recreated, and filled
        ' in ProductDeptCode order, so DeptOrdering numbers follow the code order.
        If rebuildOrdering Then
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering", objCnn)
            objDB.sqlExecute("create table DummyDeptOrdering (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100), UpdateDate datetime)", objCnn)
            Dim str As String = datetransaction.CurrentDateTime
            objDB.sqlExecute("insert into DummyDeptOrdering (ProductDeptCode, UpdateDate) select distinct(ProductDeptCode), " & str & " from ProductDept order by ProductDeptCode", objCnn)
        End If


        '19 Oct 2018 Summary_ProductReport
        isExist = getProp.CheckTableExist("Summary_ProductReport", objCnn)
        ' Created only when missing; an existing Summary_ProductReport is never replaced, whatever
        ' its definition.
        If Not isExist Then
            ' Sums one row per combination of sale date, shop, product, status, set type, VAT
            ' type, document type and sale mode. Only rows with a receipt, TransactionStatusID 2,
            ' and ProductSetType outside -1, -3, 14 and 16 are included. Missing department or
            ' group names fall back to 'Other', and missing codes fall back to empty strings.
            ' TotalRetailPrice takes the detail's retail price when ProductSetType is 0 or more
            ' and its sale price when it is -4. Any other negative type adds 0.
            objDB.sqlExecute("CREATE VIEW Summary_ProductReport AS SELECT a.SaleDate,a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,ld.ProductID As ProductLinkID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, a.DocType, p.ProductID, p.ProductCode, p.ProductName, p.ProductName1, p.ProductDesp, IF(pd.ProductDeptName is NULL,'Other',pd.ProductDeptName) As ProductDeptName,IF(pg.ProductGroupName is NULL,'Other',pg.ProductGroupName) As ProductGroupName,IF(pg.ProductGroupCode is NULL,'',pg.ProductGroupCode) As ProductGroupCode,IF(pd.ProductDeptCode is NULL,'',pd.ProductDeptCode) As ProductDeptCode,g1.GroupOrdering,d1.DeptOrdering,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount FROM ordertransaction  a inner join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join DummyGroupOrdering g1 on pg.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering d1 ON pd.ProductDeptCode=d1.ProductDeptCode left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID left outer join OrderProductLinkDetail ld ON b.OrderDetailID=ld.OrderDetailID AND b.TransactionID=ld.TransactionID AND b.ComputerID=ld.ComputerID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 GROUP BY ld.ProductID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, a.DocType, p.ProductID, p.ProductCode,p.ProductName,p.ProductName1,p.ProductDesp, pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,a.SaleDate,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName", objCnn)
        End If

        '23 Oct 2018 Summary_ProductReportAll
        isExist = getProp.CheckTableExist("Summary_ProductReportAll", objCnn)
        ' Depends on Summary_ProductReport already existing, which the block above guarantees.
        If Not isExist Then
            ' Re-aggregates Summary_ProductReport without ShopID, ShopCode and ShopName, so
            ' figures for the same product, date and other keys are summed across all shops.
            objDB.sqlExecute("CREATE VIEW Summary_ProductReportAll AS select SaleDate,ProductLinkID,TransactionStatusID,OtherFoodName,OrderStatusID,ProductSetType,VATType,DocType,ProductID,ProductCode,ProductName,ProductName1,ProductDesp,ProductDeptName,ProductGroupName,ProductGroupCode,ProductDeptCode,GroupOrdering,DeptOrdering,SaleMode,SaleModeName,PositionPrefix,PrefixText,SUM(Amount) As Amount,SUM(TotalPrice) As TotalPrice,SUM(TotalRetailPrice) As TotalRetailPrice,SUM(SalePrice) AS SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount from Summary_ProductReport group by SaleDate,ProductLinkID,TransactionStatusID,OtherFoodName,OrderStatusID,ProductSetType,VATType,DocType,ProductID,ProductCode,ProductName,ProductName1,ProductDesp,ProductDeptName,ProductGroupName,ProductGroupCode,ProductDeptCode,GroupOrdering,DeptOrdering,SaleMode,SaleModeName,PositionPrefix,PrefixText", objCnn)
        End If

        ' Summary_PaymentReport is recreated when it is missing, or when it exists without a
        ' DocType column. The haveRetailPrice variable is reused here to hold the result of that
        ' DocType probe.
        Dim isCreate As Boolean = False
        isExist = getProp.CheckTableExist("Summary_PaymentReport", objCnn)
        If isExist Then
            haveRetailPrice = getProp.CheckColumnExist("Summary_PaymentReport", "DocType", objCnn)
            If Not haveRetailPrice Then
                isCreate = True
                ' Both a view and a table of that name are dropped, so CREATE VIEW below can
                ' succeed whichever kind held the name.
                objDB.sqlExecute("drop view if exists Summary_PaymentReport", objCnn)
                objDB.sqlExecute("drop table if exists Summary_PaymentReport", objCnn)
            End If
        Else
            isCreate = True
        End If

        ' In this view, statuses 5, 8, 12 and 13 pass the WHERE clause but contribute 0 to every
        ' sum, so their payment types still appear with zero totals. TotalPayDiscount rounds each
        ' payment's share to 2 places, so 200 at 5 percent adds 10.00. TotalBill adds 1 per
        ' payment row. Type d is the card type when SmartcardType is positive and the paid type
        ' otherwise. IsOtherReceipt is forced to 1 for status 11.
        If isCreate Then
            '19 Sep 2014 - Get Original Pay Type
            strSQL = "CREATE VIEW Summary_PaymentReport AS " & _
                     "select a.ShopID,a.SaleDate,c.TypeID as PayTypeID,c.PayType AS PayTypeName, " & _
                            " d.TypeID as OriginalPayTypeID, d.PayType as OriginalPayTypeName, " & _
                            " SUM(IF (a.TransactionStatusID IN (2,11), b.Amount, 0)) AS TotalPay, " & _
                            " SUM(IF (a.TransactionStatusID IN (2,11), Round(b.Amount*b.PrepaidDiscountPercent/100,2), 0)) AS TotalPayDiscount, " & _
                            " SUM(IF (a.TransactionStatusID IN (2,11), paymentVAT, 0)) AS TotalVAT, " & _
                            " SUM(IF (a.TransactionStatusID IN (2,11), 1, 0)) as TotalBill, c.IsSale, c.IsVAT, " & _
                            " IF (a.TransactionStatusID = 11, 1, c.IsOtherReceipt) as IsOtherReceipt, a.DocType from ordertransaction a, paydetail b, paytype c, PayType d" & _
                            " Where a.transactionid=b.transactionid and a.computerid=b.computerid" & _
                            " and b.PayTypeID=c.TypeID and " & _
                            " IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID) = d.TypeID AND a.TransactionStatusID IN (2,11,5,8,12,13) and a.ReceiptID>0" & _
                            " Group by c.TypeID,c.PayType,d.TypeID,d.PayType,c.IsSale, c.IsVAT, IsOtherReceipt,a.ShopID,a.SaleDate, a.DocType "
            ' Runs only on the create path chosen above.
            objDB.sqlExecute(strSQL, objCnn)
        End If

        '=======================================================================
        '******** 07 Oct 2018 *********
        isExist = getProp.CheckTableExist("Summary_PromotionReport", objCnn)
        ' A Summary_PromotionReport that lacks TransactionStatusID counts as present unless it
        ' turns out to be a view.
        If isExist Then
            isExist = getProp.CheckColumnExist("Summary_PromotionReport", "TransactionStatusID", objCnn)
            If Not isExist Then
                isExist = True
                ' SHOW TABLE STATUS reports views with the comment 'VIEW'. Only a view is dropped
                ' and recreated here, so a real table of that name is kept as it is.
                Dim dtTable As DataTable = objDB.List("Show Table Status Where comment='VIEW' AND Name ='Summary_promotionreport'", objCnn)
                If dtTable.Rows.Count > 0 Then
                    objDB.sqlExecute("Drop View Summary_PromotionReport", objCnn)
                    ' Clearing the flag sends control into the CREATE VIEW block below.
                    isExist = False
                End If
            End If
        End If

        ' Sums promotion discounts and price after discount per shop, status, sale date and price
        ' group, for receipts with status 2 or 11. Groups with no matching promotion name are
        ' labelled 'Other Discount'. TotalBill counts distinct transaction and computer pairs, so
        ' a bill with several discounted lines counts once.
        If Not isExist Then
            '******** 19 Sep 2014 - Exclude Void Bill
            '23 Nov 2017 - TransactionStatusID
            objDB.sqlExecute("CREATE VIEW Summary_PromotionReport AS " & _
                             "select a.ShopID,a.TransactionStatusID,a.SaleDate,c.PriceGroupID As PromotionID,IF(d.PromotionPriceName is NULL,'Other Discount',d.PromotionPriceName) As PromotionName,SUM(c.DiscountPrice) As TotalDiscount,SUM(c.PriceAfterDiscount) As PriceAfterDiscount,COUNT(DISTINCT a.TransactionID,a.ComputerID) As TotalBill from ordertransaction a inner join orderdetail b on a.transactionid=b.transactionid and a.computerid=b.computerid inner join orderpromotiondiscountdetail c on b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid left outer join promotionpricegroup d ON c.PriceGroupID=d.PriceGroupID where a.TransactionStatusID IN (2,11) AND a.ReceiptID>0 group by a.ShopID,a.TransactionStatusID,a.SaleDate,c.PriceGroupID,d.PromotionPriceName", objCnn)
        End If
        '=======================================================================

        isExist = getProp.CheckTableExist("Summary_TranReport", objCnn)
        ' The same view-only rebuild rule applies to Summary_TranReport, keyed on the
        ' TransactionExemptVAT column.
        If isExist Then
            isExist = getProp.CheckColumnExist("Summary_TranReport", "TransactionExemptVAT", objCnn)

            '=============================================================
            '******** Improvement 01 Nov 2013
            If Not isExist Then
                isExist = True
                ' A real table that lacks the column leaves isExist True, so it is kept unchanged.
                Dim dtReport As DataTable = objDB.List("Show Table Status Where comment='VIEW' AND Name ='Summary_TranReport'", objCnn)
                If dtReport.Rows.Count > 0 Then
                    objDB.sqlExecute("Drop View Summary_TranReport", objCnn)
                    isExist = False
                End If
            End If
            '=============================================================
        End If

        ' The view always exposes a TransactionExemptVAT column, so reports reading it work on
        ' either schema.
        If Not isExist Then
            '09 Sep 2014
            Dim fieldtransactionreport As String = ""
            ' When ordertransaction has no exempt-VAT column, a constant 0 is selected under the
            ' same name instead of a SUM.
            If Not haveTransactionExemptVAT Then
                fieldtransactionreport = ", 0 as TransactionExemptVAT"
            Else
                fieldtransactionreport = ", SUM(a.TransactionExemptVAT) as TransactionExemptVAT"
            End If

            ' The view is grouped per shop, sale date, document type and status, for receipts
            ' only. The inner join to ProductLevel drops transactions whose ShopID has no matching
            ' level row. SalePrice and TotalRetailPrice use the expressions chosen at the start,
            ' and the other-income columns are appended after them when present.
            objDB.sqlExecute("CREATE VIEW Summary_TranReport AS select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelOrder As ShopOrdering," & _
                             "a.SaleDate, a.DocType, a.TransactionStatusID,count(distinct a.TransactionID,a.ComputerID) AS TotalBill," & _
                             "SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT," & _
                                " SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & _
                                 fieldtransactionreport & _
                                 ",SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(a.ReceiptDiscount) AS TotalDiscount, SUM(" & productprice & ") AS SalePrice,SUM(" & totalretailprice & ") As TotalRetailPrice" & otherincome & _
                                 " FROM OrderTransaction a ,ProductLevel pl where a.ShopID=pl.ProductLevelID AND a.ReceiptID>0 group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,a.SaleDate, a.DocType, a.TransactionStatusID", objCnn)
        End If

        ' The same view-only rebuild rule applies to Summary_HourlyReport.
        isExist = getProp.CheckTableExist("Summary_HourlyReport", objCnn)
        If isExist Then
            isExist = getProp.CheckColumnExist("Summary_HourlyReport", "TransactionExemptVAT", objCnn)

            '=============================================================
            '******** Improvement 01 Nov 2013
            If Not isExist Then
                isExist = True
                Dim dtReport As DataTable = objDB.List("Show Table Status Where comment='VIEW' AND Name ='Summary_HourlyReport'", objCnn)
                If dtReport.Rows.Count > 0 Then
                    objDB.sqlExecute("Drop View Summary_HourlyReport", objCnn)
                    isExist = False
                End If
            End If
            '=============================================================
        End If

        ' The constant-or-SUM choice for exempt VAT is repeated here so this view has the same
        ' column set on either schema.
        If Not isExist Then
            '09 Sep 2014
            Dim fieldtransactionreport As String = ""
            If Not haveTransactionExemptVAT Then
                fieldtransactionreport = ", 0 as TransactionExemptVAT"
            Else
                fieldtransactionreport = ", SUM(a.TransactionExemptVAT) as TransactionExemptVAT"
            End If
            ' Buckets transactions by the hour they were opened. Only status 2 and DocType 8 with
            ' a receipt are counted, and there is no shop join, so shop name columns are absent.
            objDB.sqlExecute("CREATE VIEW Summary_HourlyReport AS select HOUR(a.OpenTime) As Hourly,a.ShopID,a.SaleDate,a.DocType," & _
                             "count(distinct a.TransactionID,a.ComputerID) AS TotalBill," & _
                             "SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & _
                             fieldtransactionreport & _
                             ",SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(a.ReceiptDiscount) AS TotalDiscount, SUM(" & productprice & ") AS SalePrice" & _
                             ",SUM(" & totalretailprice & ") As TotalRetailPrice" & otherincome & _
                             " FROM OrderTransaction a where a.TransactionStatusID=2 AND a.DocType=8 AND a.ReceiptID>0 group by a.ShopID,a.SaleDate,a.DocType,HOUR(a.OpenTime)", objCnn)
        End If

        ' The same view-only rebuild rule applies to the paid-time hourly view.
        isExist = getProp.CheckTableExist("Summary_HourlyReport_PaidTime", objCnn)
        If isExist Then
            isExist = getProp.CheckColumnExist("Summary_HourlyReport_PaidTime", "TransactionExemptVAT", objCnn)

            '=============================================================
            '******** Improvement 01 Nov 2013
            If Not isExist Then
                isExist = True
                Dim dtReport As DataTable = objDB.List("Show Table Status Where comment='VIEW' AND Name ='Summary_HourlyReport_PaidTime'", objCnn)
                If dtReport.Rows.Count > 0 Then
                    objDB.sqlExecute("Drop View Summary_HourlyReport_PaidTime", objCnn)
                    isExist = False
                End If
            End If
            '=============================================================
        End If

        ' The exempt-VAT column is built in the same way as for the other hourly view, a constant
        ' 0 or a SUM.
        If Not isExist Then
            '09 Sep 2014
            Dim fieldtransactionreport As String = ""
            If Not haveTransactionExemptVAT Then
                fieldtransactionreport = ", 0 as TransactionExemptVAT"
            Else
                fieldtransactionreport = ", SUM(a.TransactionExemptVAT) as TransactionExemptVAT"
            End If
            ' Identical to the hourly view above except that it buckets by PaidTime. A bill opened
            ' at 11:50 and paid at 12:10 counts in hour 11 there and in hour 12 here.
            objDB.sqlExecute("CREATE VIEW Summary_HourlyReport_PaidTime AS select HOUR(a.PaidTime) As Hourly,a.ShopID,a.SaleDate,a.DocType," & _
                             "count(distinct a.TransactionID,a.ComputerID) AS TotalBill," & _
                             "SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT" & _
                             fieldtransactionreport & _
                             ",SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(a.ReceiptDiscount) AS TotalDiscount, SUM(" & productprice & ") AS SalePrice" & _
                             ",SUM(" & totalretailprice & ") As TotalRetailPrice" & otherincome & _
                             " FROM OrderTransaction a where a.TransactionStatusID=2 AND a.DocType=8 AND a.ReceiptID>0 group by a.ShopID,a.SaleDate,a.DocType,HOUR(a.PaidTime)", objCnn)
        End If

        '=======================================================================
        '******** 23 Nov 2017 *********
        isExist = getProp.CheckTableExist("Summary_PromotionDiscountSummary", objCnn)
        ' Summary_PromotionDiscountSummary is created only when it is absent. An existing
        ' definition is never checked or replaced.
        If Not isExist Then
            ' Clears any view of this name before creation, whatever the check above reported.
            objDB.sqlExecute("drop view if exists Summary_PromotionDiscountSummary", objCnn)

            ' The discount summary left-joins this helper view, so the helper must exist first.
            ' Each of its rows counts voucher payments per transaction, computer and price group.
            isExist = getProp.CheckTableExist("Summary_DummyPromotion", objCnn)
            If Not isExist Then
                '******** 23 Nov 2017
                strSQL = "CREATE VIEW Summary_DummyPromotion AS " & _
                    "select a.transactionid,a.computerid,PriceGroupID,count(*) As TotalCoupon " & _
                    "From ordertransaction a, paybyvoucher b " & _
                    "Where a.TransactionID=b.TransactionID AND a.computerid=b.computerid " & _
                    "Group By a.TransactionID, a.ComputerID, PriceGroupID "
                ' Runs only when the helper view was reported missing.
                objDB.sqlExecute(strSQL, objCnn)
            End If

            '******** 07 Nov 2017
            strSQL = "CREATE VIEW Summary_PromotionDiscountSummary AS " & _
                    "Select a.ShopID,a.SaleDate,c.PriceGroupID As PromotionID,b.ProductID,p.ProductCode,p.ProductName, " & _
                        " SUM(b.Amount) As Amount, " & _
                        " b.RetailPrice As PricePerUnit,SUM(DiscountPrice) As Discount, " & _
                        " SUM(IF(e.TotalCoupon is NULL,0,e.TotalCoupon))/ Count(*) As TotalCoupon, b.ProductSetType " & _
                    "From ordertransaction a inner join orderdetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                        " inner join orderpromotiondiscountdetail c ON b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid " & _
                         " left outer join promotionpricegroup d ON c.pricegroupid=d.pricegroupid " & _
                         " left outer join Products p ON b.ProductID=p.ProductID " & _
                         " left outer join Summary_DummyPromotion e ON a.TransactionID=e.TransactionID AND a.ComputerID=e.ComputerID AND e.PriceGroupID=c.pricegroupid " & _
                    "Where b.OrderStatusID NOT IN (3,4) AND a.TransactionStatusID=2 AND a.ReceiptID > 0 AND c.DiscountPrice <> 0 " & _
                    "group by a.ShopID,a.SaleDate,c.PriceGroupID,b.ProductID,p.ProductCode,p.ProductName,b.RetailPrice,b.ProductSetType " & _
                " UNION " & _
                    "Select a.ShopID,a.SaleDate,b.PromotionNPriceID As PriceGroupID,b.ProductID,p.ProductCode,p.ProductName,SUM(b.Amount), " & _
                         " b.RetailPrice,SUM(c.TotalRetailPrice-c.SalePrice),0 As TotalCoupon,b.ProductSetType " & _
                    "From ordertransaction a inner join orderdetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                        " inner join orderdiscountdetail c ON b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid " & _
                        " inner join promotionpricegroup d ON b.PromotionNPriceID=d.pricegroupid " & _
                        "inner join Products p ON b.ProductID=p.ProductID " & _
                    "Where b.OrderStatusID=5 AND a.TransactionStatusID=2 AND a.ReceiptID>0 AND b.PromotionNPriceID<>0 " & _
                    "group by a.ShopID,a.SaleDate,b.PromotionNPriceID,b.ProductID,p.ProductCode,p.ProductName,b.RetailPrice,b.ProductSetType "

            ' The first branch sums promotion discounts per product, price group, unit price and
            ' set type. It skips order statuses 3 and 4 and zero discounts. The join to the coupon
            ' helper repeats its count on every detail row, so dividing by COUNT(*) averages it
            ' back: three rows each carrying 2 coupons give 6 / 3 = 2. The second branch adds
            ' price-promotion lines with order status 5, using retail minus sale price as the
            ' discount and 0 coupons. UNION removes rows that are identical in both branches.
            objDB.sqlExecute(strSQL, objCnn)
        End If
        '=======================================================================

        isExist = getProp.CheckTableExist("Summary_SaleHourlyProduct", objCnn)
        ' Created only when missing, after any leftover view of the same name is dropped.
        If Not isExist Then

            objDB.sqlExecute("drop view if exists Summary_SaleHourlyProduct", objCnn)
            ' Uses the same joins and filters as Summary_ProductReport, with the hour the bill was
            ' opened added as a grouping key. It also adds the product barcode and leaves out the
            ' per-type discount columns. Unlike that view, null department and group names are not
            ' replaced with 'Other'.
            objDB.sqlExecute("CREATE VIEW Summary_SaleHourlyProduct AS SELECT HOUR(a.OpenTime) As Hourly,a.SaleDate,a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,ld.ProductID As ProductLinkID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, a.DocType, p.ProductID, p.ProductCode, p.ProductBarCode, p.ProductName, p.ProductName1, p.ProductDesp, pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,g1.GroupOrdering,d1.DeptOrdering,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) As TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) AS SalePrice FROM ordertransaction  a inner join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join DummyGroupOrdering g1 on pg.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering d1 ON pd.ProductDeptCode=d1.ProductDeptCode left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID left outer join OrderProductLinkDetail ld ON b.OrderDetailID=ld.OrderDetailID AND b.TransactionID=ld.TransactionID AND b.ComputerID=ld.ComputerID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 GROUP BY ld.ProductID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, a.DocType, p.ProductID, p.ProductCode,p.ProductName,p.ProductName1,p.ProductDesp, pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,HOUR(a.OpenTime),a.SaleDate", objCnn)
        End If

        '14 Jan 2014
        isExist = getProp.CheckTableExist("Summary_TranSaleModeReport", objCnn)
        ' Created only when missing; an existing view is not compared against this definition.
        If Not isExist Then
            objDB.sqlExecute("drop view if exists Summary_TranSaleModeReport", objCnn)

            ' Groups receipts per shop, date, document type, status and sale mode. Both joins are
            ' outer, so transactions with no matching shop level or sale mode still appear, with
            ' null names. This definition names the retail-price, exempt-VAT and other-income
            ' columns directly rather than using the expressions chosen at the start.
            objDB.sqlExecute("CREATE VIEW Summary_TranSaleModeReport AS select a.SaleMode,s.SaleModeName,a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelOrder As ShopOrdering,a.SaleDate, a.DocType, a.TransactionStatusID,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(a.TransactionExemptVAT) AS TransactionExemptVAT,SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount,SUM(a.ReceiptDiscount) AS TotalDiscount, SUM(a.ReceiptProductRetailPrice-a.ReceiptDiscount) AS SalePrice,SUM(a.ReceiptProductRetailPrice) As TotalRetailPrice,SUM(a.OtherIncome) As OtherIncome,SUM(a.OtherIncomeVAT) As OtherIncomeVAT" & _
                             " FROM OrderTransaction a left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID left outer join SaleMode s ON a.SaleMode=s.SaleModeID where a.ReceiptID>0 group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,a.SaleDate, a.DocType, a.TransactionStatusID, a.SaleMode,s.SaleModeName", objCnn)
        End If

        '=============================================================
        '******** 18 Dec 2018
        '******** Improvement Stock-Only
        isExist = getProp.CheckTableExist("Summary_ProductReport_StockOnly", objCnn)
        ' Created only when missing, and it relies on the ordering tables built at the start, like
        ' the other product views.
        If Not isExist Then
            ' Same definition as Summary_ProductReport except that it selects TransactionStatusID
            ' 11 instead of 2. It therefore gives the same product breakdown for those
            ' transactions, including the per-type discount sums.
            objDB.sqlExecute("CREATE VIEW Summary_ProductReport_StockOnly AS SELECT a.SaleDate,a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,ld.ProductID As ProductLinkID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, a.DocType, p.ProductID, p.ProductCode, p.ProductName, p.ProductName1, p.ProductDesp, pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,g1.GroupOrdering,d1.DeptOrdering,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount FROM ordertransaction  a inner join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join DummyGroupOrdering g1 on pg.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering d1 ON pd.ProductDeptCode=d1.ProductDeptCode left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID left outer join OrderProductLinkDetail ld ON b.OrderDetailID=ld.OrderDetailID AND b.TransactionID=ld.TransactionID AND b.ComputerID=ld.ComputerID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=11 GROUP BY ld.ProductID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, a.DocType, p.ProductID, p.ProductCode,p.ProductName,p.ProductName1,p.ProductDesp, pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,a.SaleDate,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName", objCnn)
        End If
        '=============================================================
        Return objCheck
    End Function

End Class
