Imports System.Data
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports BackOfficeClass

Partial Public Class GenReports
    '+++++ Promotion Discounts +++++
    Function PromotionDiscountReport(ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As MySqlConnection) As String
        ' PromotionDiscountReport works in three stages on one connection. It copies each
        ' discounted, completed order line into the temporary table DummyPromotionDiscount. It
        ' then splits each line's discount into one row per discount source in
        ' DummyPromotionDiscountSummary. Finally it totals those rows into PromotionData in the
        ' shape chosen by ReportType. The grouped order lines reach the caller through dtTable,
        ' and the returned string is the fixed text at the end.
        Dim strCond As String = ""
        Dim sSQL1 As String
        Dim ShopBranchCode, strFoodID As String
        Dim ProductCodeDisc, DiscountAmounts As Double
        Dim StaffPriceGID As String
        Dim VoucherData As DataTable
        Dim PReason As Double

        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim dtPropertyTable As DataTable
        Dim i, j As Integer
        Dim strProductName As String
        Dim ProductCodeDiscount As Double
        Dim DiscountReason As Double
        Dim strProductX As String
        Dim PricePerUnit As Double
        Dim MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, PNPriceDiscount As Double
        Dim DummyValue As Double
        Dim OtherDiscount, DiscountDiff As Double
        Dim strShopCount As String
        Dim k, ShopCount As Integer

        '*************** Property Info ***************
        dtPropertyTable = objPref.PropertyInfo(1, objCnn)

        'Copy Data
        strShopCount = ""
        ' When ImportDataToCopyTable is 1, the shop ID is left-padded with zeros to four
        ' characters, so ShopID 7 gives 0007. An ID of four or more digits makes ShopCount zero or
        ' negative, so the loop does not run and the ID is used as it is.
        If dtPropertyTable.Rows(0)("ImportDataToCopyTable") = 1 Then
            ShopCount = 4 - Len(ShopID.ToString)
            For i = 1 To ShopCount
                strShopCount = strShopCount & "0"
            Next
            ShopBranchCode = strShopCount & ShopID.ToString
        Else
            ShopBranchCode = ""
        End If

        ' A ShopID of zero or less adds no shop filter, so every shop is included.
        If ShopID > 0 Then
            strCond = strCond & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Both dates are spliced into the SQL text unchanged, so each must already be a complete
        ' SQL date expression. The range includes StartDate and excludes EndDate, and when either
        ' date is empty no date filter is applied.
        If StartDate <> "" And EndDate <> "" Then
            strCond = strCond & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        strFoodID = ""

        ' The table is dropped first so that a DummyPromotionDiscount left on this connection by
        ' an earlier call does not make the create fail. A MySQL temporary table is seen only by
        ' the connection that made it.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        objDB.sqlExecute("create temporary table DummyPromotionDiscount (OrderStatusID int, OrderDetailID int, TransactionID int, ComputerID int, MemberDiscount decimal(18,4),StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),VoucherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4),SalePrice decimal(18,4),TotalRetailPrice decimal(18,4),TotalPrice decimal(18,4),Amount decimal(18,4), MemberPriceGroupID int,StaffPriceGroupID int,PromotionPriceID int, PromotionNPriceID int, ProductID int, ProductName varchar(255), ProductName1 varchar(255), ProductCode varchar(255), ShopID int )", objCnn)

        ' The column order here must match the DummyPromotionDiscount definition, because the
        ' insert below fills that table by position.
        sSQL1 = "select d.OrderStatusID,b.OrderDetailID,b.TransactionID,b.ComputerID,b.MemberDiscount,b.StaffDiscount,b.CouponDiscount,b.OtherPercentDiscount,b.EachProductOtherDiscount,b.VoucherDiscount,b.PricePromotionDiscount,b.SalePrice,b.TotalRetailPrice,b.TotalPrice,d.Amount,a.MemberPriceGroupID,a.StaffPriceGroupID,d.PromotionPriceID,d.PromotionNPriceID,p.ProductID,p.ProductName,p.ProductName1,p.ProductCode,a.ShopID "
        ' Only transactions with status 2 and a receipt number are read. Each discount detail row
        ' is tied to its order detail and product through TransactionID, ComputerID and
        ' OrderDetailID.
        sSQL1 = sSQL1 & "from ordertransaction a, orderdiscountdetail b, products p, orderdetail d where a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID AND b.FoodID=p.ProductID AND b.TransactionID=d.TransactionID AND b.OrderDetailID=d.OrderDetailID AND b.ComputerID=d.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID>0 "
        ' A line qualifies when any stored discount column is nonzero, when it carries an N-price
        ' promotion with order status 5, or when it carries a price promotion whose retail total
        ' is above the charged total.
        sSQL1 = sSQL1 & " AND (b.MemberDiscount<>0 OR b.StaffDiscount<>0 OR b.CouponDiscount<>0 OR b.OtherPercentDiscount<>0 OR b.EachProductOtherDiscount<>0 OR b.VoucherDiscount<>0 OR b.PricePromotionDiscount<>0 OR (d.PromotionNpriceID>0 AND d.OrderStatusID=5) OR (d.PromotionPriceID > 0 AND (b.TotalRetailPrice-b.TotalPrice) > 0))" & strCond
        objDB.sqlExecute("insert into DummyPromotionDiscount " & sSQL1, objCnn)

        ' Grouping by OrderDetailID, TransactionID and ComputerID folds rows repeated by the joins
        ' into one row per order line, and count(*) gives how many were folded. The ungrouped
        ' columns come from one row of each group, which MySQL accepts only when
        ' ONLY_FULL_GROUP_BY is off.
        sSQL1 = "select count(*),OrderStatusID,OrderDetailID,TransactionID,ComputerID,MemberDiscount,StaffDiscount,CouponDiscount,OtherPercentDiscount,EachProductOtherDiscount,VoucherDiscount,PricePromotionDiscount,SalePrice,TotalRetailPrice,TotalPrice,Amount,MemberPriceGroupID,StaffPriceGroupID,PromotionPriceID,PromotionNPriceID,ProductID,ProductName,ProductName1,ProductCode,ShopID from DummyPromotionDiscount group by OrderDetailID,TransactionID,ComputerID"
        dtTable = objDB.List(sSQL1, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        ' Each row here is one share of one line's discount. PromotionID holds the price group the
        ' share is credited to, or 0 for discount that no group claims.
        objDB.sqlExecute("create temporary table DummyPromotionDiscountSummary (ShopID int, PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4) )", objCnn)

        StaffPriceGID = "8"
        DummyValue = 0
        PricePerUnit = 0
        OtherDiscount = 0

        ' The returned value is used as a column name of dtTable, choosing which product name
        ' column to read for LangID.
        strProductName = ProductNameForReport(LangID, objCnn)
        For j = 0 To dtTable.Rows.Count - 1
            ' Unit price is the undiscounted line total divided by the quantity, for example 150 /
            ' 3 = 50. The final queries multiply it back by Amount to rebuild the retail value.
            PricePerUnit = dtTable.Rows(j)("TotalRetailPrice") / dtTable.Rows(j)("Amount")
            ' ProductCodeDiscount collects only the discount written to a named group below, so it
            ' can be compared afterwards with the line's whole discount.
            ProductCodeDiscount = 0

            ' A member price group adds a row even when MemberDiscount is zero, because only the
            ' group ID is tested. The staff group below behaves the same way.
            If dtTable.Rows(j)("MemberPriceGroupID") <> 0 Then
                ' Single quotes in the code and name are doubled so the text stays inside its SQL
                ' string literal.
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & "," & dtTable.Rows(j)("MemberPriceGroupID").ToString & "," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(j)("MemberDiscount").ToString & ")", objCnn)
                ProductCodeDiscount = ProductCodeDiscount + dtTable.Rows(j)("MemberDiscount")
            End If

            If dtTable.Rows(j)("StaffPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & "," & dtTable.Rows(j)("StaffPriceGroupID").ToString & "," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(j)("StaffDiscount").ToString & ")", objCnn)
                ProductCodeDiscount = ProductCodeDiscount + dtTable.Rows(j)("StaffDiscount")
            End If

            ' A coupon discount is credited to the PriceGroupID of the first PayByVoucher row of
            ' type 4 for the transaction. With no such row nothing is written and the amount stays
            ' out of ProductCodeDiscount, so it reaches the other-discount row through
            ' DiscountDiff.
            If dtTable.Rows(j)("CouponDiscount") <> 0 Then
                'Check Receipt Discount
                sSQL1 = "select * from PayByVoucher where TransactionID=" & dtTable.Rows(j)("TransactionID").ToString & " AND ComputerID=" & dtTable.Rows(j)("ComputerID").ToString & " AND TypeID=4"
                VoucherData = objDB.List(sSQL1, objCnn)
                If VoucherData.Rows.Count > 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & "," & VoucherData.Rows(0)("PriceGroupID").ToString & "," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(j)("CouponDiscount").ToString & ")", objCnn)
                    ProductCodeDiscount = ProductCodeDiscount + dtTable.Rows(j)("CouponDiscount")
                End If

            End If

            ' Voucher discounts follow the same path as coupons but look up PayByVoucher rows of
            ' type 5.
            If dtTable.Rows(j)("VoucherDiscount") <> 0 Then
                'Check Receipt Discount
                sSQL1 = "select * from PayByVoucher where TransactionID=" & dtTable.Rows(j)("TransactionID").ToString & " AND ComputerID=" & dtTable.Rows(j)("ComputerID").ToString & " AND TypeID=5"
                VoucherData = objDB.List(sSQL1, objCnn)
                If VoucherData.Rows.Count > 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & "," & VoucherData.Rows(0)("PriceGroupID").ToString & "," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(j)("VoucherDiscount").ToString & ")", objCnn)
                    ProductCodeDiscount = ProductCodeDiscount + dtTable.Rows(j)("VoucherDiscount")
                End If

            End If

            ' A price promotion's discount is the gap between the retail and charged totals, for
            ' example 150 - 120 = 30.
            If dtTable.Rows(j)("PromotionPriceID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & "," & dtTable.Rows(j)("PromotionPriceID").ToString & "," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & (dtTable.Rows(j)("TotalRetailPrice") - dtTable.Rows(j)("TotalPrice")).ToString & ")", objCnn)
                ProductCodeDiscount = ProductCodeDiscount + (dtTable.Rows(j)("TotalRetailPrice") - dtTable.Rows(j)("TotalPrice"))
            End If

            ' For an N-price promotion, a stored PricePromotionDiscount takes precedence. Only
            ' when it is zero and the order status is 5 is the retail-minus-charged gap used
            ' instead; otherwise the line adds nothing here.
            If dtTable.Rows(j)("PromotionNPriceID") <> 0 Then
                If dtTable.Rows(j)("PricePromotionDiscount") <> 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & "," & dtTable.Rows(j)("PromotionNPriceID").ToString & "," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(j)("PricePromotionDiscount").ToString & ")", objCnn)
                    ProductCodeDiscount = ProductCodeDiscount + dtTable.Rows(j)("PricePromotionDiscount")
                ElseIf dtTable.Rows(j)("OrderStatusID") = 5 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & "," & dtTable.Rows(j)("PromotionNPriceID").ToString & "," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & (dtTable.Rows(j)("TotalRetailPrice") - dtTable.Rows(j)("TotalPrice")).ToString & ")", objCnn)
                    ProductCodeDiscount = ProductCodeDiscount + (dtTable.Rows(j)("TotalRetailPrice") - dtTable.Rows(j)("TotalPrice"))
                End If
            End If

            ' The expected total is member, staff, coupon and voucher discount, plus the
            ' retail-minus-charged gap, plus PricePromotionDiscount. The two other-discount
            ' columns are left out so they can be added separately below.
            DiscountAmounts = dtTable.Rows(j)("MemberDiscount") + dtTable.Rows(j)("StaffDiscount") + dtTable.Rows(j)("CouponDiscount") + dtTable.Rows(j)("VoucherDiscount") + dtTable.Rows(j)("TotalRetailPrice") - dtTable.Rows(j)("TotalPrice") + dtTable.Rows(j)("PricePromotionDiscount")

            ' DiscountDiff is the part of that total not credited to any group. For example,
            ' member 10 and an unmatched coupon 5 on a line with no price gap give DiscountAmounts
            ' 15 and ProductCodeDiscount 10, so DiscountDiff is 5. It is negative when more was
            ' credited than the total holds.
            If DiscountAmounts <> ProductCodeDiscount Then
                DiscountDiff = DiscountAmounts - ProductCodeDiscount
            Else
                DiscountDiff = 0
            End If

            ' Manual percent and per-product discounts, plus the uncredited difference, form a
            ' single row under PromotionID 0.
            OtherDiscount = dtTable.Rows(j)("OtherPercentDiscount") + dtTable.Rows(j)("EachProductOtherDiscount")
            If DiscountDiff <> 0 Then
                OtherDiscount = OtherDiscount + DiscountDiff
            End If

            ' When no PromotionPriceGroup row matches PromotionID 0, the final queries label this
            ' row 'Other Discount (Manual)'.
            If OtherDiscount <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(j)("ShopID").ToString & ",0," & dtTable.Rows(j)("ProductID").ToString & ",'" & Replace(dtTable.Rows(j)("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(j)(strProductName), "'", "''").ToString & "'," & dtTable.Rows(j)("Amount").ToString & "," & PricePerUnit.ToString & "," & OtherDiscount.ToString & ")", objCnn)
            End If

        Next j

        ' ReportType 1 totals by promotion and product. Type 99 totals by shop, promotion and
        ' product, and keeps only groups whose discount equals their whole retail value. Any other
        ' value totals by promotion and product group. A PromotionID above zero limits each shape
        ' to that one group through the @p0 parameter.
        If ReportType = 1 Then  '12/08/2010
            sSQL1 = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,  a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID " & If(PromotionID > 0, " where a.PromotionID = @p0", "") & " group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName Order by a.PromotionID,a.ProductName"
        ElseIf ReportType = 99 Then  '20090907
            sSQL1 = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID" & If(PromotionID > 0, " where a.PromotionID = @p0", "") & " group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.ShopID,a.PromotionID,a.ProductName"
        Else
            ' The where 0=0 lets the optional promotion filter start with AND. The joins to
            ' Products, ProductDept and ProductGroup are inner joins, so summary rows whose
            ' product lacks a department or group are left out.
            sSQL1 = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,pg.ProductGroupID,pg.ProductGroupName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a inner join Products p ON a.ProductID=p.ProductID inner join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID inner join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID where 0=0" & If(PromotionID > 0, " AND a.PromotionID = @p0", "") & " group by a.PromotionID,pg.ProductGroupID,pg.ProductGroupName,b.PromotionPriceName order by pg.ProductGroupID,a.PromotionID,a.ProductName"
        End If


        ' PromotionID is passed as the @p0 value even when the chosen query has no placeholder.
        PromotionData = objDB.List(sSQL1, objCnn, PromotionID)
            ' Both temporary tables are dropped once the result has been read into PromotionData.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)

        Return "Success"
    End Function
End Class
