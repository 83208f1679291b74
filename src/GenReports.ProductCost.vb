' Builds a monthly per-product cost report for one shop by staging intermediate results in shared
' MySQL work tables and joining them at the end. Each stage creates its table if needed, deletes
' the rows tagged with this SessionID, then fills it with INSERT ... SELECT, so concurrent
' sessions share the tables but keep separate rows. Later stages read tables filled earlier, so
' the order of the stages is required. Recipe and sales data give the amount of each material a
' product should use, and stock documents give material unit costs and real use. Sales lines give
' net price and VAT per product, and the final query combines all of these into one row per
' product.
Partial Public Class GenReports
	
	Public Function ProductCost(ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal SessionID As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim filterText As String = ""
        Dim strSQL As String
        Dim transactionName As String
        Dim objDt As New POSMySQL.GlobalFunctions.MyDateTime
        Dim result As DataTable

        Dim sqlString, stringSQL As String
        Dim StartMonth, StartYear As Integer
        Dim EndMonth, EndYear As Integer
        Dim dtResult As DataTable

        ' The escaped value is embedded inside single-quoted SQL literals in every query below and
        ' is also written into each work table's SessionID column. A Nothing value skips escaping.
        If SessionID IsNot Nothing Then
            SessionID = MySql.Data.MySqlClient.MySqlHelper.EscapeString(SessionID)
        End If

        Dim objPre As New BackOfficeClass.Configuration.CPreferences
        Dim i As Integer
        Dim dt As DataTable
        ' Row 0 of the returned table must exist, otherwise Rows(0) throws before any SQL runs.
        dt = objPre.PropertyInfo(1, objCnn)

        ' When the flag is 1, the shop number is left-padded with zeros to four characters and
        ' appended to every order table name below. For example, ShopID 7 has length 1, so the
        ' loop adds three zeros and gives "0007". ShopID 12345 has length 5, so the loop range 1
        ' To -1 is empty and the suffix is "12345".
        If dt.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim asql As String = ""
            For i = 1 To (4 - Len(ShopID.ToString))
                asql = asql + "0"
            Next
            transactionName = asql + ShopID.ToString
        Else
            transactionName = ""
        End If

        ' The end boundary is the month after the selected one, rolling the year over for
        ' December. For example, SelMonth 12 gives start month 12 of SelYear and end month 1 of
        ' SelYear + 1, while SelMonth 5 gives end month 6 of the same year.
        If SelMonth = 12 Then
            StartMonth = SelMonth
            StartYear = SelYear
            EndMonth = 1
            EndYear = SelYear + 1
        Else
            StartMonth = SelMonth
            StartYear = SelYear
            EndMonth = SelMonth + 1
            EndYear = SelYear
        End If

        ' These two values bound a half-open range (>= start, < end) in every sale-date and
        ' document-date filter below, so rows on the end boundary belong to the next period.
        sqlString = objDt.FormatDate(1, StartMonth, StartYear)
        stringSQL = objDt.FormatDate(1, EndMonth, EndYear)

        'Calculate Material Use In Product
        strSQL = "SELECT od.ProductID,c.MaterialID,c.MaterialAmount, c.UnitSmallID,'" & SessionID & "'" & _
                 " FROM OrderTransaction" & transactionName & " a inner join `orderspaproductsetlinkdetail" & transactionName & "` z ON a.computerid=z.computerid and a.transactionid=z.transactionid" & _
                " inner join OrderDetail" & transactionName & " od ON z.OrderLinkID=od.OrderDetailID and z.ComputerID=od.ComputerID and z.TransactionID=od.TransactionID" & _
                 " left outer join pcomponentgroup b on z.productid=b.productid" & _
                 " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" & _
                 " where b.EndDate is NULL and c.materialid is not NULL" & _
                 " AND a.TransactionStatusID=2 AND (a.SaleDate >= " & sqlString & " AND a.SaleDate < " & stringSQL & ")" & _
                 " AND a.ShopID=" & ShopID.ToString

        ' The work tables are filled by INSERT ... SELECT without a column list, so values land by
        ' position. Each SELECT must keep its columns in the same order as the CREATE TABLE, and
        ' the literal SessionID goes last.
        objDB.sqlExecute(" create table if not exists DummyFlexibleProducts" & _
                         " (ProductID int, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int," & _
                         " SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyFlexibleProducts WHERE SessionID='" & SessionID & "'", objCnn)

        ' Stores one row per component of each product reached through the set-link rows of
        ' completed sales in the period. The same product and material can repeat once per sold
        ' link.
        objDB.sqlExecute("insert into DummyFlexibleProducts " & strSQL, objCnn)

        ' Collapses those repeats into one row per product, material and unit by summing
        ' MaterialAmount. This gives the total material consumed by each flexible product over the
        ' month.
        strSQL = "select ProductID,MaterialID,SUM(MaterialAmount) AS MaterialAmount,UnitSmallID,SessionID from DummyFlexibleProducts where SessionID='" & SessionID & "' group by ProductID,MaterialID,UnitSmallID,SessionID"
        objDB.sqlExecute(" create table if not exists DummyFlexibleProducts_1" & _
                         " (ProductID int, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int," & _
                         " SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyFlexibleProducts_1 WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyFlexibleProducts_1 " & strSQL, objCnn)

        ' Totals the quantity sold per product for set types 6 and 7. This becomes the divisor
        ' that turns total flexible material use into use per unit in the recipe query below.
        strSQL = "select b.ProductID,SUM(b.Amount) AS TotalAmount,'" & SessionID & "'" & _
                 " from ordertransaction" & transactionName & " a, OrderDetail" & transactionName & " b" & _
                 " where a.computerid=b.computerid and a.transactionid=b.transactionid" & _
                 " AND ProductSetType IN (6,7) AND a.TransactionStatusID=2 " & _
                 " AND a.ShopID=" & ShopID.ToString & _
                 " AND (a.SaleDate >= " & sqlString & " AND a.SaleDate < " & stringSQL & ") Group By b.ProductID"

        ' AmountSold is declared int, so the summed Amount is stored as an integer in this table.
        objDB.sqlExecute(" create table if not exists DummyFlexibleProducts_2" & _
                         " (ProductID int, AmountSold int," & _
                         " SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyFlexibleProducts_2 WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyFlexibleProducts_2 " & strSQL, objCnn)

        ' Set types 0, 3 and 5 take their direct components. Set type 1 goes one level down and
        ' multiplies the amounts, so 2 of a sub-recipe that uses 0.5 of a material gives 1.0. Set
        ' types 6 and 7 use total material over units sold, so 30 used across 12 sold gives 2.5
        ' per unit. UNION ALL keeps equal rows, so each counts in the SUM that follows.
        strSQL = "select a.ProductID,ProductDeptID,ProductCode,ProductName,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted,'" & SessionID & "'" & _
               " from Products a" & _
               " left outer join pcomponentgroup b on a.productid=b.productid" & _
               " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" & _
               " where b.EndDate is NULL and a.deleted=0 and ProductSet IN (0,3,5)" & _
               " UNION ALL" & _
               " select a.ProductID,a.ProductDeptID,a.ProductCode,a.ProductName,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted, '" & SessionID & "'" & _
               " from Products a" & _
               " left outer join pcomponentgroup b on a.productid=b.productid" & _
               " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" & _
               " left outer join pcomponentgroup d ON c.materialid=d.productid" & _
               " left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID" & _
               " where b.EndDate is NULL and a.deleted=0 and a.ProductSet IN (1)" & _
               " UNION ALL" & _
               " select a.ProductID,a.ProductDeptID,a.ProductCode,a.ProductName,a.ProductSet,b.MaterialID,b.MaterialAmount/c.AmountSold AS MaterialAmount,b.UnitSmallID,a.Deleted,c.SessionID" & _
               " from Products a" & _
               " left outer join DummyFlexibleProducts_1 b ON a.ProductID=b.ProductID" & _
               " left outer join DummyFlexibleProducts_2 c on b.ProductID=c.ProductID AND b.SessionID=c.SessionID" & _
               " where a.ProductSet IN (6,7) AND c.SessionID='" & SessionID & "'"

        ' Holds the unmerged recipe rows from the three UNION ALL branches. The next step groups
        ' them, so duplicate product/material rows here are expected.
        objDB.sqlExecute("create table IF NOT EXISTS DummyProducts1_Costing_Temp" & _
                          " (ProductID int, ProductDeptID int, ProductCode varchar(50)," & _
                          " ProductName varchar(100), ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4)," & _
                          " UnitSmallID int, Deleted bit, SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyProducts1_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyProducts1_Costing_Temp " & strSQL, objCnn)

        ' Sums MaterialAmount per product and material to merge the UNION ALL rows. The left join
        ' to Materials adds the material name, which stays NULL when there is no match.
        strSQL = "select ProductID,ProductDeptID,ProductCode,ProductName,ProductSet,a.MaterialID,MaterialName,SUM(MaterialAmount) AS MaterialAmount,a.UnitSmallID,a.Deleted,'" & SessionID & "'" & _
                 " from DummyProducts1_Costing_Temp a left outer join Materials m ON a.MaterialID=m.MaterialID WHERE a.SessionID='" & SessionID & "'" & _
                 " group by ProductID,ProductDeptID,ProductCode,ProductName,ProductSet,MaterialID,MaterialName,UnitSmallID,Deleted"

        objDB.sqlExecute("create table if not exists DummyProducts_Costing_Temp" & _
                         " (ProductID int, ProductDeptID int, ProductCode varchar(50)," & _
                         " ProductName varchar(100), ProductSet tinyint, MaterialID int, MaterialName varchar(200), MaterialAmount decimal(18,4)," & _
                         " UnitSmallID int, Deleted bit, SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyProducts_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        ' DummyProducts_Costing_Temp is the driving table of the final report, so a product
        ' appears in the result only if it has a row here for this session.
        objDB.sqlExecute("insert into DummyProducts_Costing_Temp " & strSQL, objCnn)

        'Calculate Material Cost in Stock
        strSQL = "select b.ProductID as MaterialID, b.ProductUnit as UnitSmallID," & _
                 " sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount,'" & SessionID & "'" & _
                 " from document a, docdetail b, documenttype c" & _
                 " where a.documentid=b.documentid and a.shopid=b.shopid" & _
                 " and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid" & _
                 " and c.langid=1 and c.calculateinprofitloss=1 and a.documentstatus=2" & _
                 " and (a.documentdate >= " & sqlString & " AND a.documentdate < " & stringSQL & ")" & _
                 " and a.productlevelid=" & ShopID.ToString & _
                 " group by b.ProductID, b.ProductUnit"

        objDB.sqlExecute("create table if not exists DummyMaterialCost_Costing_Temp" & _
                         " (MaterialID int, UnitSmallID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4)," & _
                         " SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialCost_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialCost_Costing_Temp " & strSQL, objCnn)

        ' This query is the same as the previous one except that it selects document types flagged
        ' calculatestandardprofitloss. It feeds the standard-cost and real-price columns instead
        ' of the plain cost.
        strSQL = "select b.ProductID as MaterialID, b.ProductUnit as UnitSmallID," & _
                 " sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount,'" & SessionID & "'" & _
                 " from document a, docdetail b, documenttype c" & _
                 " where a.documentid=b.documentid and a.shopid=b.shopid" & _
                 " and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid" & _
                 " and c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2" & _
                 " and (a.documentdate >= " & sqlString & " AND a.documentdate < " & stringSQL & ")" & _
                 " and a.productlevelid=" & ShopID.ToString & _
                 " group by b.ProductID, b.ProductUnit"

        objDB.sqlExecute("create table if not exists DummyMaterialStandardCost_Costing_Temp" & _
                         " (MaterialID int, UnitSmallID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4)," & _
                         " SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialStandardCost_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialStandardCost_Costing_Temp " & strSQL, objCnn)
        'Calcaulate Material Use
        strSQL = "select b.ProductID,f.MaterialID, SUM(b.Amount) AS totalAmount," & _
                 " IF(SUM(b.Amount)*f.MaterialAmount>0,SUM(b.Amount)*f.MaterialAmount,0) AS TotalUse," & _
                 " IF(sum(g.MaterialAmount)>0, sum(g.MaterialAmount),0) AS totalNotUse,'" & SessionID & "'" & _
                 " from ordertransaction" & transactionName & " a" & _
                 " inner join orderdetail" & transactionName & " b" & _
                 " ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                 " inner join orderdiscountdetail" & transactionName & " c" & _
                 " ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                 " left outer join ProductType d ON b.ProductSetType=d.ProductTypeID" & _
                 " left outer join pcomponentgroup e on b.productid=e.productid" & _
                 " left outer join productcomponent f on e.pgroupid=f.pgroupid and b.productid=f.productid" & _
                 " left outer join OrderUnselectComponent" & transactionName & " g ON b.OrderDetailID=g.OrderDetailID AND b.TransactionID=g.TransactionID AND b.ComputerID=g.ComputerID AND f.MaterialID=g.MaterialID" & _
                 " where a.TransactionStatusID=2 AND e.EndDate is NULL" & _
                 " AND d.CalculateProfitLoss=1 AND b.ProductSetType NOT IN (1,6,7) AND (a.SaleDate >= " & sqlString & " AND a.SaleDate < " & stringSQL & ")" & _
                 " AND a.ShopID=" & ShopID.ToString & _
                 " group by f.MaterialID,b.ProductID" & _
                 " order by b.ProductID,f.MaterialID"

        objDB.sqlExecute("create table if not exists DummyMaterialUse1_Costing_Temp" & _
                         " (ProductID int, MaterialID int, TotalAmount decimal(18,4), TotalUse decimal(18,4)," & _
                         " TotalNotUse decimal(18,4), SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialUse1_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialUse1_Costing_Temp " & strSQL, objCnn)

        ' For set type 1 lines that have link rows, b is the parent line, z links it to the chosen
        ' child line y, and the child's recipe supplies the materials. Use is parent amount x
        ' child amount x component amount, for example 2 sets x 3 children x 0.5 = 3.0. The
        ' results are grouped per link group, meaning OrderLinkID, TransactionID and ComputerID.
        strSQL = "select z.OrderLinkID,z.TransactionID,z.ComputerID,b.ProductID, f.MaterialID,IF(SUM(b.Amount*y.Amount*f.MaterialAmount)>0,SUM(b.Amount*y.Amount*f.MaterialAmount),0) AS totalUse," & _
                 " IF(sum(g.MaterialAmount)>0, sum(g.MaterialAmount),0) AS totalNotUse,'" & SessionID & "'" & _
                 " from ordertransaction" & transactionName & " a inner join orderdetail" & transactionName & " b" & _
                 " ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" & transactionName & " c ON b.TransactionID=c.TransactionID AND" & _
                 " b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                 " left outer join ProductType d ON b.ProductSetType=d.ProductTypeID" & _
                 " left outer join orderspaproductsetlinkdetail" & transactionName & " z ON b.OrderDetailID=z.OrderLinkID AND b.TransactionID=z.TransactionID AND b.ComputerID=z.ComputerID" & _
                 " left outer join orderdetail" & transactionName & " y ON z.OrderDetailID=y.OrderDetailID and a.TransactionID=y.TransactionID and a.ComputerID=y.ComputerID" & _
                 " left outer join pcomponentgroup e on y.productid=e.productid" & _
                 " left outer join productcomponent f on e.pgroupid=f.pgroupid and y.productid=f.productid" & _
                 " left outer join OrderUnselectComponent" & transactionName & " g ON z.OrderDetailID=g.OrderDetailID AND b.TransactionID=g.TransactionID AND b.ComputerID=g.ComputerID AND f.MaterialID=g.MaterialID " & _
                 " where  a.TransactionStatusID=2 " & _
                 " AND d.ProductTypeID IN (1) AND z.orderlinkid is not NULL AND (a.SaleDate >= " & sqlString & " AND a.SaleDate < " & stringSQL & ")" & _
                 " AND a.ShopID=" & ShopID.ToString & _
                 " group by z.OrderLinkID,z.TransactionID,z.ComputerID,b.ProductID,f.MaterialID"

        objDB.sqlExecute("create table if not exists DummyMaterialUse2_Costing_Temp" & _
                         " (OrderDetailID int, TransactionID int, ComputerID int," & _
                         " ProductID int, MaterialID int, TotalUse decimal(18,4), TotalNotUse decimal(18,4)," & _
                         "SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialUse2_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialUse2_Costing_Temp " & strSQL, objCnn)

        ' count(*) counts the link groups per product and material and stores that count as
        ' TotalAmount. This is the number of set lines, not a summed quantity.
        strSQL = "select ProductID,MaterialID,count(*) AS TotalAmount, SUM(TotalUse) AS TotalUse, SUM(TotalNotUse) AS TotalNotUse, SessionID" & _
                 " from DummyMaterialUse2_Costing_Temp where SessionID=@p0 group by ProductID,MaterialID,SessionID"

        ' These rows are appended to DummyMaterialUse1_Costing_Temp, which already holds the
        ' ordinary-item rows. This step runs without a DELETE because that table was cleared for
        ' this session before its first insert.
        objDB.sqlExecute("insert into DummyMaterialUse1_Costing_Temp " & strSQL, objCnn, SessionID)

        'Material Use From Flexible Product
        strSQL = "select b.OrderDetailID,b.TransactionID,b.ComputerID,b.ProductID AS ProductSetID,b.Amount AS ProductSetAmount,'" & SessionID & "'" & _
                " from ordertransaction" & transactionName & " a inner join orderdetail" & transactionName & " b" & _
                " ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" & transactionName & " c ON b.TransactionID=c.TransactionID AND" & _
                " b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                " left outer join ProductType d ON b.ProductSetType=d.ProductTypeID" & _
                " left outer join orderspaproductsetlinkdetail" & transactionName & " z ON b.OrderDetailID=z.OrderLinkID AND b.TransactionID=z.TransactionID AND b.ComputerID=z.ComputerID" & _
                " where  a.TransactionStatusID=2 " & _
                " AND d.ProductTypeID IN (1) AND (a.SaleDate >= " & sqlString & " AND a.SaleDate < " & stringSQL & ")" & _
                " AND a.ShopID=" & ShopID.ToString & _
                " AND z.OrderLinkID is NULL"

        objDB.sqlExecute("create table if not exists DummyMaterialUse3_Costing_Temp" & _
                         " (OrderDetailID int, TransactionID int, ComputerID int, ProductSetID int," & _
                         " ProductSetAmount decimal(18,4), SessionID varchar(30))", objCnn)

        objDB.sqlExecute("DELETE FROM DummyMaterialUse3_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialUse3_Costing_Temp " & strSQL, objCnn)

        ' Expands each unlinked set through its recipe and then its components' recipes. For
        ' example, 2 sets x 1.5 of a sub-recipe x 0.4 of a material gives 1.2. TotalNotUse is
        ' fixed at 0 because no unselected-component rows are joined here.
        strSQL = "select a.ProductSetID AS ProductID, f.MaterialID, SUM(ProductSetAmount) AS TotalAmount," & _
                    " SUM(ProductSetAmount*c.MaterialAmount*f.MaterialAmount) AS TotalUse, 0 As TotalNotUse, SessionID" & _
                    " from dummymaterialuse3_Costing_Temp a left outer join pcomponentgroup b on a.productsetid=b.productid" & _
                    " left outer join productcomponent c on b.pgroupid=c.pgroupid and a.productsetid=c.productid" & _
                    " left outer join pcomponentgroup e on c.materialid=e.productid" & _
                    " left outer join productcomponent f on e.pgroupid=f.pgroupid and c.materialid=f.productid" & _
                    " where b.EndDate is NULL and e.EndDate is NULL and a.SessionID='" & SessionID & "'" & _
                    " group by a.ProductSetID,f.MaterialID"

        objDB.sqlExecute("insert into DummyMaterialUse1_Costing_Temp " & strSQL, objCnn)

        ' Adds flexible products using their total monthly material use, with units sold as
        ' TotalAmount. The WHERE on c.SessionID discards rows with no matching sold row, so only
        ' products sold in the period are kept.
        strSQL = "select b.ProductID,b.MaterialID,c.AmountSold AS TotalAmount,b.MaterialAmount AS TotalUse, 0 As TotalNotUse, c.SessionID" & _
                     " from DummyFlexibleProducts_1 b" & _
                     " left outer join DummyFlexibleProducts_2 c on b.ProductID=c.ProductID AND b.SessionID=c.SessionID" & _
                     " where c.SessionID='" & SessionID & "'"

        objDB.sqlExecute("insert into DummyMaterialUse1_Costing_Temp " & strSQL, objCnn)

        ' Merges the four sources appended to DummyMaterialUse1_Costing_Temp into one row per
        ' product and material. Amounts, uses and not-used quantities are each summed, so a
        ' product reached by two paths has both contributions added.
        strSQL = "select ProductID, MaterialID, sum(TotalAmount) AS TotalAmount, sum(TotalUse) AS TotalUse," & _
                  " sum(TotalNotUse) AS TotalNotUse, SessionID" & _
                  " from DummyMaterialUse1_Costing_Temp where SessionID='" & SessionID & "' group by ProductID,MaterialID,SessionID"

        objDB.sqlExecute("create table if not exists DummyMaterialUse_Costing_Temp" & _
                         " (ProductID int, MaterialID int, TotalAmount decimal(18,4), TotalUse decimal(18,4)," & _
                         " TotalNotUse decimal(18,4),SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialUse_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialUse_Costing_Temp " & strSQL, objCnn)

        'Calculate Price
        strSQL = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice,'" & SessionID & "'" & _
                    " FROM OrderTransaction" & transactionName & " a, OrderDetail" & transactionName & " b," & _
                    " OrderDiscountDetail" & transactionName & " c WHERE a.TransactionID=b.TransactionID AND" & _
                    " a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID" & _
                    " AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) " & filterText & _
                    " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

        objDB.sqlExecute("create table if not exists DummySaleReport_Costing_Temp" & _
                         " (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4)," & _
                         " SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummySaleReport_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummySaleReport_Costing_Temp " & strSQL, objCnn)

        ' Gives each sale line its share of transaction-level VAT and of OtherAmountDiscount, in
        ' proportion to its SalePrice over the total for its VAT type. For example, a VATType 1
        ' line of 50 in a total of 200, with a VAT portion of 14 and a discount of 20, gives 50 -
        ' 14*50/200 - 20*50/200 = 41.5 before VAT and 3.5 of VAT. A line with zero SalePrice and a
        ' positive commission price takes the commission price and no VAT.
        strSQL = "SELECT b.ProductID, SUM(b.Amount) AS Amount," & _
                 "SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice" & _
                 ", SUM(IF(c.SalePrice=0 AND i.CommissionPrice > 0, i.CommissionPrice, IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)," & _
                 "(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), " & _
                 "IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)" & _
                 ",c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale))))) AS SalePriceBeforeVAT, " & _
                 "SUM(IF(c.SalePrice=0 AND i.CommissionPrice > 0, 0,IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), " & _
                 "IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0)))) AS ProductVAT" & _
                 ",'" & SessionID & "'" & _
                 " FROM ordertransaction" & transactionName & " a inner join orderdetail" & transactionName & " b" & _
                 " ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join" & _
                 " orderdiscountdetail" & transactionName & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID" & _
                 " AND b.OrderDetailID=c.OrderDetailID inner" & _
                 " join DummySaleReport_Costing_Temp f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType" & _
                 " left outer join Products p ON b.ProductID=p.ProductID " & _
                 " left outer join PackageHistory i ON b.TransactionID=i.TransactionID AND b.ComputerID=i.ComputerID AND b.OrderDetailID=i.OrderDetailID" & _
                 " left outer join ProductType pt ON b.ProductSetType=pt.ProductTypeID WHERE a.ReceiptID > 0" & _
                 " AND a.TransactionStatusID=2 AND b.ProductID > 0 AND pt.CalculateProfitLoss=1" & _
                 " AND a.ShopID=" & ShopID.ToString & " AND f.SessionID='" & SessionID & "'" & _
                 " AND (a.SaleDate >= " & sqlString & " AND a.SaleDate < " & stringSQL & ") GROUP BY b.ProductID"

        objDB.sqlExecute("create table if not exists DummyMaterialPrice_Costing_Temp" & _
                         " (ProductID int, TotalProductAmount decimal(18,4), ProductRetailPrice decimal(18,4)," & _
                         " ProductPrice decimal(18,4), ProductVAT decimal(18,4), SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialPrice_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        ' The four computed columns land by position in TotalProductAmount, ProductRetailPrice,
        ' ProductPrice and ProductVAT, which the final query reads under those names.
        objDB.sqlExecute("insert into DummyMaterialPrice_Costing_Temp " & strSQL, objCnn)
        'Calculate Material Real Use
        strSQL = "select b.ProductID as MaterialID, sum(-c.MovementInStock*b.UnitSmallAmount) as TotalUse,'" & SessionID & "' " & _
                 " from document a, docdetail b, documenttype c" & _
                 " where a.documentid=b.documentid and a.shopid=b.shopid" & _
                 " and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid" & _
                 " and c.langid=1 and c.calculatenetuse=1 and a.documentstatus=2" & _
                 " and (a.documentdate >= " & sqlString & " and a.DocumentDate < " & stringSQL & ")" & _
                 " and a.productlevelid=" & ShopID.ToString & _
                 " group by b.ProductID"

        objDB.sqlExecute("create table if not exists DummyMaterialRealUse_Costing_Temp" & _
                         " (MaterialID int, TotalUse decimal(18,4), SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialRealUse_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialRealUse_Costing_Temp " & strSQL, objCnn)

        ' Sums net formula use (use minus not-used) per material across all products. The result
        ' is stored by position in NetFormularUse, which is the divisor for the real-to-formula
        ' ratio in the final query.
        strSQL = "select a.MaterialID,SUM(a.TotalUse-a.TotalNotUse) as TotalFormularUse,a.SessionID" & _
              " from DummyMaterialUse_Costing_Temp a" & _
              " where a.SessionID='" & SessionID & "'" & _
              " group by a.MaterialID"

        objDB.sqlExecute("create table if not exists DummyMaterialFormularUse_Costing_Temp" & _
                         " (MaterialID int, NetFormularUse decimal(18,4), SessionID varchar(30))", objCnn)
        objDB.sqlExecute("DELETE FROM DummyMaterialFormularUse_Costing_Temp WHERE SessionID='" & SessionID & "'", objCnn)

        objDB.sqlExecute("insert into DummyMaterialFormularUse_Costing_Temp " & strSQL, objCnn)

        'Total
        Dim sSQL As String = "select a.Deleted,a.ProductID,a.ProductSet," & _
                              "a.ProductDeptID,x.ProductDeptName,x.ProductGroupID,y.ProductGroupName," & _
                              "a.ProductCode,a.ProductName,f.TotalProductAmount AS totalUse," & _
                              "SUM((e.TotalUse-e.TotalNotUse)*(d.TotalPrice*a.MaterialAmount)/d.TotalAmount) AS TotalProductCost," & _
                              "(f.ProductPrice)/f.TotalProductAmount AS ProductPrice," & _
                              " SUM((e.TotalUse-e.TotalNotUse)*(g.TotalPrice)/g.TotalAmount)/e.TotalAmount AS ProductStandardCost," & _
                              " SUM((e.TotalUse-e.TotalNotUse)*(d.TotalPrice)/d.TotalAmount)/e.TotalAmount AS ProductCost," & _
                              " (f.ProductRetailPrice-f.ProductVAT)/f.TotalProductAmount AS RegPrice," & _
                              " SUM(((e.TotalUse-e.TotalNotUse)*i.TotalUse/j.NetFormularUse)*(g.TotalPrice)/g.TotalAmount)/e.TotalAmount AS RealPrice" & _
                              " from DummyProducts_Costing_Temp a" & _
                              " left outer join DummyMaterialCost_Costing_Temp d ON a.MaterialID=d.MaterialID AND a.SessionID=d.SessionID" & _
                              " left outer join DummyMaterialUse_Costing_Temp e ON a.MaterialID=e.MaterialID AND a.ProductID=e.ProductID AND a.SessionID=e.SessionID" & _
                              " left outer join DummyMaterialPrice_Costing_Temp f ON a.ProductID=f.ProductID AND a.SessionID=f.SessionID" & _
                              " left outer join DummyMaterialStandardCost_Costing_Temp g ON a.MaterialID=g.MaterialID AND a.SessionID=g.SessionID" & _
                              " left outer join DummyMaterialRealUse_Costing_Temp i ON a.MaterialID=i.MaterialID AND a.SessionID=i.SessionID" & _
                              " left outer join DummyMaterialFormularUse_Costing_Temp j ON a.MaterialID=j.MaterialID AND a.SessionID=j.SessionID" & _
                              " left outer join ProductDept x ON a.ProductDeptID=x.ProductDeptID" & _
                              " left outer join ProductGroup y ON x.ProductGroupID=y.ProductGroupID" & _
                              " where (f.ProductPrice is not NULL Or f.TotalProductAmount is not NULL) AND a.SessionID='" & SessionID & "'" & _
                              " group by a.ProductDeptID,a.ProductID,x.ProductDeptName,x.ProductGroupID,y.ProductGroupName" & _
                              " order by x.ProductGroupID,a.ProductDeptID,a.ProductName"

        ' The result of this last query is what the function returns. All work-table rows for this
        ' session are left in place until the same SessionID runs the report again and its DELETE
        ' steps clear them.
        dtResult = objDB.List(sSQL, objCnn)

        result = New DataTable

        Return dtResult
    End Function
End Class
