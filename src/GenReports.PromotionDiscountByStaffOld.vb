Imports BackOfficeClass
Imports CostingClass
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Partial Public Class GenReports

    Public Function PromotionDiscountByStaffReport_Old(ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strSqlT = ""
        Dim TableDate As String
        Dim i As Integer
        Dim RecCount As Double
        Dim strSql As String
        Dim strTemp As String

        Dim PricePerUnit As Double
        Dim SumTotalPrice As Double
        Dim AddedDiscount As Double

        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim tblPref As DataTable
        Dim strFoodMenuID As String
        Dim Discount As Double
        Dim OrderSum As Double

        tblPref = objPref.PropertyInfo(1, objCnn)

        ' When the preference is 1, ShopID is left-padded with zeros to four digits: ShopID 7
        ' gives "0007". A ShopID of five or more digits makes the loop run zero times and is used
        ' as-is.
        If tblPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            strTemp = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                strTemp = strTemp & "0"
            Next
            TableDate = strTemp & ShopID.ToString
        Else
            TableDate = ""
        End If

        ' Same shop and date rules as the filter built for the order queries, but aliased to
        ' ordertransaction as a.
        If ShopID > 0 Then
            strSqlT = strSqlT & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        If StartDate <> "" And EndDate <> "" Then
            strSqlT = strSqlT & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        strFoodMenuID = ""
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        objDB.sqlExecute("create temporary table DummyPromotionDiscount (OrderStatusID int,OrderDetailID int, TransactionID int, ComputerID int, MemberDiscount decimal(18,4),StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),VoucherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4),SalePrice decimal(18,4),TotalRetailPrice decimal(18,4),TotalPrice decimal(18,4),Amount decimal(18,4), MemberPriceGroupID int,StaffPriceGroupID int,CouponPriceGroupID int,PromotionPriceID int, PromotionNPriceID int, ProductID int, ProductName varchar(255), ProductCode varchar(255), SessionID int, CloseComputerID int )", objCnn)

        ' Reads completed transactions with a receipt. A line is included when any discount column
        ' is non-zero, or when it is an N-price promotion line with status 5, or a price-promotion
        ' line whose retail total exceeds its price. CouponPriceGroupID is 0 when the transaction
        ' has no PayByVoucher row. A transaction with several voucher rows repeats its lines once
        ' per voucher.
        strSql = "select d.OrderStatusID,b.OrderDetailID,b.TransactionID,b.ComputerID,b.MemberDiscount,b.StaffDiscount,b.CouponDiscount,b.OtherPercentDiscount,b.EachProductOtherDiscount,b.VoucherDiscount,b.PricePromotionDiscount,b.SalePrice,b.TotalRetailPrice,b.TotalPrice,d.Amount,a.MemberPriceGroupID,a.StaffPriceGroupID,IF(c.PriceGroupID is NULL,0,c.PriceGroupID) AS CouponPriceGroupID,d.PromotionPriceID,d.PromotionNPriceID,p.ProductID,p.ProductName,p.ProductCode,a.SessionID,a.CloseComputerID from ordertransaction a inner join orderdiscountdetail b ON a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID inner join products p ON b.FoodID=p.ProductID inner join orderdetail d ON b.TransactionID=d.TransactionID AND b.OrderDetailID=d.OrderDetailID AND b.ComputerID=d.ComputerID left outer join PayByVoucher c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID where a.TransactionStatusID=2 AND a.ReceiptID>0  AND (b.MemberDiscount<>0 OR b.StaffDiscount<>0 OR b.CouponDiscount<>0 OR b.OtherPercentDiscount<>0 OR b.EachProductOtherDiscount<>0 OR b.VoucherDiscount<>0 OR b.PricePromotionDiscount<>0 OR (d.PromotionNpriceID>0 AND d.OrderStatusID=5) OR (d.PromotionPriceID > 0 AND (b.TotalRetailPrice-b.TotalPrice) > 0))" & strSqlT
        objDB.sqlExecute("insert into DummyPromotionDiscount " & strSql, objCnn)

        ' Grouping on the order-detail key collapses the repeats from the voucher join to one row
        ' per line; count(*) records how many there were.
        dtTable = objDB.List("select count(*),OrderStatusID,OrderDetailID,TransactionID,ComputerID,MemberDiscount,StaffDiscount,CouponDiscount,OtherPercentDiscount,EachProductOtherDiscount,VoucherDiscount,PricePromotionDiscount,SalePrice,TotalRetailPrice,TotalPrice,Amount,MemberPriceGroupID,StaffPriceGroupID,CouponPriceGroupID,PromotionPriceID,PromotionNPriceID,ProductID,ProductName,ProductCode,SessionID,CloseComputerID from DummyPromotionDiscount group by OrderDetailID,TransactionID,ComputerID", objCnn)


        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        ' One row per discount source of a line. PromotionID is the source's price group, or 0 for
        ' other and unattributed discount.
        objDB.sqlExecute("create temporary table DummyPromotionDiscountSummary (PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4), SessionID int, CloseComputerID int )", objCnn)

        strFoodMenuID = "8"
        OrderSum = 0
        PricePerUnit = 0
        AddedDiscount = 0
        For i = 0 To dtTable.Rows.Count - 1
            ' The unit gross is stored so the final query can rebuild the gross as
            ' Amount*PricePerUnit. For example, TotalRetailPrice 120 and Amount 3 give 40, and
            ' 3*40 = 120.
            PricePerUnit = dtTable.Rows(i)("TotalRetailPrice") / dtTable.Rows(i)("Amount")
            ' Discount sums what this line has attributed to named price groups, for comparison at
            ' the end of the row.
            Discount = 0
            If dtTable.Rows(i)("MemberPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(i)("MemberPriceGroupID").ToString & "," & dtTable.Rows(i)("ProductID").ToString & ",'" & Replace(dtTable.Rows(i)("ProductCode").ToString, "'", "''") & "','" & Replace(dtTable.Rows(i)("ProductName").ToString, "'", "''") & "'," & dtTable.Rows(i)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(i)("MemberDiscount").ToString & "," & dtTable.Rows(i)("SessionID").ToString & "," & dtTable.Rows(i)("CloseComputerID").ToString & ")", objCnn)
                Discount = Discount + dtTable.Rows(i)("MemberDiscount")
            End If
            If dtTable.Rows(i)("StaffPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(i)("StaffPriceGroupID").ToString & "," & dtTable.Rows(i)("ProductID").ToString & ",'" & Replace(dtTable.Rows(i)("ProductCode").ToString, "'", "''") & "','" & Replace(dtTable.Rows(i)("ProductName").ToString, "'", "''") & "'," & dtTable.Rows(i)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(i)("StaffDiscount").ToString & "," & dtTable.Rows(i)("SessionID").ToString & "," & dtTable.Rows(i)("CloseComputerID").ToString & ")", objCnn)
                Discount = Discount + dtTable.Rows(i)("StaffDiscount")
            End If
            ' Coupon and voucher discounts are reported together under the voucher's price group.
            If dtTable.Rows(i)("CouponPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(i)("CouponPriceGroupID").ToString & "," & dtTable.Rows(i)("ProductID").ToString & ",'" & Replace(dtTable.Rows(i)("ProductCode").ToString, "'", "''") & "','" & Replace(dtTable.Rows(i)("ProductName").ToString, "'", "''") & "'," & dtTable.Rows(i)("Amount").ToString & "," & PricePerUnit.ToString & "," & (dtTable.Rows(i)("CouponDiscount") + dtTable.Rows(i)("VoucherDiscount")).ToString & "," & dtTable.Rows(i)("SessionID").ToString & "," & dtTable.Rows(i)("CloseComputerID").ToString & ")", objCnn)
                Discount = Discount + (dtTable.Rows(i)("CouponDiscount") + dtTable.Rows(i)("VoucherDiscount"))
            End If
            If dtTable.Rows(i)("PromotionPriceID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(i)("PromotionPriceID").ToString & "," & dtTable.Rows(i)("ProductID").ToString & ",'" & Replace(dtTable.Rows(i)("ProductCode").ToString, "'", "''") & "','" & Replace(dtTable.Rows(i)("ProductName").ToString, "'", "''") & "'," & dtTable.Rows(i)("Amount").ToString & "," & PricePerUnit.ToString & "," & (dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")).ToString & "," & dtTable.Rows(i)("SessionID").ToString & "," & dtTable.Rows(i)("CloseComputerID").ToString & ")", objCnn)
                Discount = Discount + (dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice"))
            End If
            ' An N-price promotion uses PricePromotionDiscount when it is non-zero, otherwise the
            ' retail-minus-price difference.
            If dtTable.Rows(i)("PromotionNPriceID") <> 0 Then
                If dtTable.Rows(i)("PricePromotionDiscount") <> 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(i)("PromotionNPriceID").ToString & "," & dtTable.Rows(i)("ProductID").ToString & ",'" & Replace(dtTable.Rows(i)("ProductCode").ToString, "'", "''") & "','" & Replace(dtTable.Rows(i)("ProductName").ToString, "'", "''") & "'," & dtTable.Rows(i)("Amount").ToString & "," & PricePerUnit.ToString & "," & dtTable.Rows(i)("PricePromotionDiscount").ToString & "," & dtTable.Rows(i)("SessionID").ToString & "," & dtTable.Rows(i)("CloseComputerID").ToString & ")", objCnn)
                    Discount = Discount + dtTable.Rows(i)("PricePromotionDiscount")
                Else
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(i)("PromotionNPriceID").ToString & "," & dtTable.Rows(i)("ProductID").ToString & ",'" & Replace(dtTable.Rows(i)("ProductCode").ToString, "'", "''") & "','" & Replace(dtTable.Rows(i)("ProductName").ToString, "'", "''") & "'," & dtTable.Rows(i)("Amount").ToString & "," & PricePerUnit.ToString & "," & (dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice")).ToString & "," & dtTable.Rows(i)("SessionID").ToString & "," & dtTable.Rows(i)("CloseComputerID").ToString & ")", objCnn)
                    Discount = Discount + (dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice"))
                End If
            End If
            ' Despite its name, SumTotalPrice is the line's total of member, staff, coupon,
            ' voucher, price-promotion and retail-minus-price discounts. Amount and PricePerUnit
            ' are repeated on each row written for a line, so its gross counts once per source.
            SumTotalPrice = dtTable.Rows(i)("MemberDiscount") + dtTable.Rows(i)("StaffDiscount") + dtTable.Rows(i)("CouponDiscount") + dtTable.Rows(i)("VoucherDiscount") + dtTable.Rows(i)("TotalRetailPrice") - dtTable.Rows(i)("TotalPrice") + dtTable.Rows(i)("PricePromotionDiscount")
            ' The gap is the discount whose group ID was 0. For example, MemberDiscount 5 with
            ' MemberPriceGroupID 0 and StaffDiscount 3 under group 4 give a total of 8 and
            ' attributed 3, so AddedDiscount is 5.
            If SumTotalPrice <> Discount Then
                AddedDiscount = SumTotalPrice - Discount
            Else
                AddedDiscount = 0
            End If
            ' Other-percent and per-product other discounts, plus any unattributed gap, go into
            ' one PromotionID 0 row, written only when the total is non-zero.
            OrderSum = dtTable.Rows(i)("OtherPercentDiscount") + dtTable.Rows(i)("EachProductOtherDiscount")
            If AddedDiscount <> 0 Then
                OrderSum = OrderSum + AddedDiscount
            End If
            If OrderSum <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(0," & dtTable.Rows(i)("ProductID").ToString & ",'" & Replace(dtTable.Rows(i)("ProductCode").ToString, "'", "''") & "','" & Replace(dtTable.Rows(i)("ProductName").ToString, "'", "''") & "'," & dtTable.Rows(i)("Amount").ToString & "," & PricePerUnit.ToString & "," & OrderSum.ToString & "," & dtTable.Rows(i)("SessionID").ToString & "," & dtTable.Rows(i)("CloseComputerID").ToString & ")", objCnn)
            End If
        Next

        ' Inner joins to Products, ProductDept and ProductGroup drop summary rows whose product
        ' has no department or group. Naming, SessionKey and the @p0 filter follow the same
        ' pattern as the report query. TotalPrice is rebuilt from Amount*PricePerUnit.
        strSql = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,pg.ProductGroupID,pg.ProductGroupName,CONCAT(CAST(a.SessionID AS CHAR),':',CAST(a.CloseComputerID AS CHAR)) AS SessionKey,ss.OpenStaffID,ss.CloseStaffID,CONCAT(os.StaffFirstName,' ',os.StaffLastName) AS OpenStaffName,CONCAT(cs.StaffFirstName,' ',cs.StaffLastName) AS CloseStaffName,t.RegistrationNumber,ss.OpenSessionDateTime,ss.CloseSessionDateTime,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a inner join Products p ON a.ProductID=p.ProductID inner join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID inner join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join staffs os ON ss.OpenStaffID=os.StaffID left outer join staffs cs ON ss.CloseStaffID=cs.StaffID left outer join ComputerName t ON a.CloseComputerID=t.ComputerID where 0=0" & If(PromotionID > 0, " AND a.PromotionID = @p0", "") & " group by a.PromotionID,pg.ProductGroupID,pg.ProductGroupName,b.PromotionPriceName,a.SessionID,a.CloseComputerID,ss.OpenStaffID,ss.CloseStaffID,ss.OpenSessionDateTime,ss.CloseSessionDateTime,t.RegistrationNumber order by a.SessionID,a.CloseComputerID,pg.ProductGroupID,a.PromotionID,a.ProductName"
        PromotionData = objDB.List(strSql, objCnn, PromotionID)

        ' The temporary tables are dropped once PromotionData has been read. dtTable still holds
        ' the grouped line rows for the caller.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        Return "Success"
    End Function

End Class
