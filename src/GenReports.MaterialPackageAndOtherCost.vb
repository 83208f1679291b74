' Builds three monthly cost reports for one shop by running SQL through objDB on the caller's
' MySQL connection. Each function turns the selected month and year into a half-open range from
' the first of that month to the first of the next, and splices those dates and the shop id into
' its SQL. MaterialCost stages totals in temporary tables, joins them into the caller's DataTable
' and drops them. OtherProductCost creates DummySaleReport and leaves it in place.
' PackageProductCost inner-joins that table, so it needs OtherProductCost to have run first on the
' same connection.
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions

Partial Public Class GenReports

    ''' <summary>
    ''' The report rows reach the caller only through GetData, which is replaced by the final List
    ''' result.
    ''' </summary>
    Public Function MaterialCost(ByRef GetData As DataTable, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String
        Dim ReturnDesc As String = ""
        Dim objDate As New MyDateTime
        Dim StartDateStr, EndDateStr, sql, Sqltotal As String
        Dim UseMonth, UseYear As Integer
        Dim ToMonth, ToYear As Integer
        ' December rolls the end bound into January of the next year: 12/Y gives 1/12/Y to
        ' 1/1/(Y+1), while 5/Y gives 1/5/Y to 1/6/Y. SelMonth is not range-checked before it
        ' reaches FormatDate.
        Select Case SelMonth
            Case 12
                UseMonth = SelMonth
                ToMonth = 1
                UseYear = SelYear
                ToYear = SelYear + 1
            Case Else
                UseMonth = SelMonth
                ToMonth = SelMonth + 1
                UseYear = SelYear
                ToYear = SelYear
        End Select
        ' These strings are pasted unquoted into the SQL, so FormatDate's output must already be
        ' something MySQL can compare with a date column.
        StartDateStr = objDate.FormatDate(1, UseMonth, UseYear)
        EndDateStr = objDate.FormatDate(1, ToMonth, ToYear)
        ' Totals come from posted documents (status 2) whose type has
        ' calculatestandardprofitloss=1. They are grouped per material and unit, and
        ' MovementInStock's sign weights both price and small-unit quantity. The shop filter is on
        ' productlevelid.
        Sqltotal = "select b.ProductID as MaterialID, b.ProductUnit as UnitSmallID, " & _
             "sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, " & _
             "sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount " & _
             "from document a, docdetail b, documenttype c " & _
             "where a.documentid=b.documentid and a.shopid=b.shopid and " & _
             "a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and " & _
             "c.calculatestandardprofitloss=1 and a.documentstatus=2 and (a.documentdate >= " & StartDateStr & " and " & _
             "a.DocumentDate < " & EndDateStr & ") and a.productlevelid=" & ShopID.ToString & " group by b.ProductID, b.ProductUnit"
        ' Dropping first lets a second call on the same connection create the temporary table
        ' again without an "already exists" error.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialCost", objCnn)
        objDB.sqlExecute("create temporary table DummyMaterialCost (MaterialID int, UnitSmallID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummyMaterialCost " & Sqltotal, objCnn)
        'calculate total amount stand use material
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStdCost", objCnn)
        objDB.sqlExecute("create temporary table DummyMaterialStdCost (MaterialID int, TotalAmountStd decimal(18,4))", objCnn)
        ' Standard use comes from document types 20 and 21. Negating MovementInStock makes
        ' outgoing stock positive: a movement of -1 on a line of 5 small units adds 5.
        Sqltotal = "select b.ProductID as MaterialID, sum(-c.MovementInStock*b.UnitSmallAmount) as TotalAmountStd " & _
                  "from document a, docdetail b, documenttype c " & _
                  "where a.documentid=b.documentid and a.shopid=b.shopid and " & _
                  "a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and " & _
                  "c.documenttypeID IN (20,21) and a.documentstatus=2 and (a.documentdate >= " & StartDateStr & " and " & _
                  "a.DocumentDate < " & EndDateStr & ") and a.productlevelid=" & ShopID.ToString & " group by b.ProductID"
        objDB.sqlExecute("insert into DummyMaterialStdCost " & Sqltotal, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialActualCost", objCnn)
        objDB.sqlExecute("create temporary table DummyMaterialActualCost (MaterialGroupID int, MaterialDeptID int, MaterialGroupName varchar(100), MaterialDeptName varchar(100), MaterialName varchar(100), MaterialCode varchar(50), MaterialID int, UnitSmallID int, TotalUse decimal(18,4), TotalPrice decimal(18,4), TotalAmount decimal(18,4), PricePerUnit float, UnitSmallName varchar(50), Deleted bit)", objCnn)
        ' Actual use comes from document types with calculatenetuse=1. Master-data joins are outer
        ' joins, so materials missing from materials, dept or group tables keep their usage with
        ' NULL names. Subquery g re-sums DummyMaterialCost over all units of a material.
        ' PricePerUnit is the average purchase price: 200 over 40 units gives 5. With no
        ' purchases, or with TotalAmount 0, it comes out NULL.
        Sqltotal = "select f.MaterialGroupID,e.MaterialDeptID,f.MaterialGroupName, e.MaterialDeptName, d.MaterialName, d.MaterialCode, " & _
            "b.ProductID as MaterialID, b.ProductUnit as UnitSmallID, sum(-c.MovementInStock*b.UnitSmallAmount) as TotalUse, " & _
            "g.TotalPrice, g.TotalAmount, g.TotalPrice/g.TotalAmount as PricePerUnit, UnitSmallName, " & _
            "d.Deleted  " & _
            "from document a inner join docdetail b ON a.documentid=b.documentid and a.shopid=b.shopid " & _
            "inner join documenttype c ON a.documenttypeid=c.documenttypeid and a.shopid=c.shopid " & _
            "left outer join materials d on b.ProductID=d.MaterialID " & _
            "left outer join MaterialDept e ON d.MaterialDeptID=e.MaterialDeptID " & _
            "left outer join MaterialGroup f ON e.MaterialGroupID=f.MaterialGroupID " & _
            "left outer join (select MaterialID, sum(TotalPrice) as TotalPrice, sum(TotalAmount) as TotalAmount from DummyMaterialCost group by MaterialID) g ON b.ProductID=g.MaterialID " & _
            "left outer join UnitSmall h on b.ProductUnit=h.UnitSmallID " & _
            "where c.langid=1 and c.calculatenetuse=1 and a.documentstatus=2 and (a.documentdate >= " & StartDateStr & " and " & _
            "a.DocumentDate < " & EndDateStr & ") and a.productlevelid=" & ShopID.ToString & " group by b.ProductID, b.ProductUnit"
        objDB.sqlExecute("insert into DummyMaterialActualCost " & Sqltotal, objCnn)

        ' Each cost prices a quantity at the average purchase price. With TotalPrice 200,
        ' TotalAmount 40, TotalUse 12 and TotalAmountStd 10, this gives SubTotalStd 50,
        ' SubTotalUse 60 and SubTotalDiff 10. Materials with no standard-use row get NULL standard
        ' columns, so their SubTotalStd and SubTotalDiff are NULL.
        sql = "select a.*,b.*,(totalamountstd*totalprice/totalamount) as SubTotalStd,(TotalUse*totalprice/totalamount) as SubTotalUse,((TotalUse-TotalAmountStd)*totalprice/totalamount) as SubTotalDiff " & _
                " from DummyMaterialActualCost a left outer join DummyMaterialStdCost b ON a.MaterialID=b.MaterialID order by MaterialGroupID, MaterialDeptID, MaterialName"

        ' The temporary tables are dropped only after List has read the joined rows.
        GetData = objDB.List(sql, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialCost", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStdCost", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialActualCost", objCnn)
    End Function

    ''' <summary>
    ''' Lists per-product sales for the shop and month, covering only lines whose product type has
    ''' CalculateProfitLoss=0 or whose set type is negative. Set types -1, -3, -6 and -7 are
    ''' excluded. ProductName falls back to OtherFoodName when no Products row matches.
    ''' </summary>
    Public Function PackageProductCost(ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim objDate As New MyDateTime
        Dim StartDateStr, EndDateStr As String
        Dim UseMonth, UseYear As Integer
        Dim ToMonth, ToYear As Integer
        Select Case SelMonth
            Case 12
                UseMonth = SelMonth
                ToMonth = 1
                UseYear = SelYear
                ToYear = SelYear + 1
            Case Else
                UseMonth = SelMonth
                ToMonth = SelMonth + 1
                UseYear = SelYear
                ToYear = SelYear
        End Select
        StartDateStr = objDate.FormatDate(1, UseMonth, UseYear)
        EndDateStr = objDate.FormatDate(1, ToMonth, ToYear)
        ' TotalRetailPrice uses TotalRetailPrice for set types 0 and up, SalePrice for -4, and 0
        ' for other negatives. SalePriceBeforeVAT gives each line a share of transaction-level
        ' amounts in proportion to c.SalePrice over f.TotalProductSale. For example, SalePrice 100
        ' out of 400 with OtherAmountDiscount 40 takes 10 of discount. A zero SalePrice with a
        ' positive CommissionPrice uses the commission instead. VATType 1 also removes its share
        ' of the included VAT. VATType 2 with no TransactionVAT adds its share of
        ' TransactionExcludeVAT. ProductVAT gives the same VAT shares on their own.
        Dim strsql As String = "SELECT b.ProductID,IF(p.ProductName is NULL, b.OtherFoodName,p.ProductName) AS ProductName,b.ProductSetType, " & _
                               "SUM(b.Amount) AS Amount,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice, " & _
                               "SUM(IF(c.SalePrice=0 AND i.CommissionPrice > 0, i.CommissionPrice, " & _
                               "IF(b.VATType=1 , " & _
                               "IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), " & _
                               "IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale))))) AS SalePriceBeforeVAT, " & _
                               "SUM(IF(c.SalePrice=0 AND i.CommissionPrice > 0, 0,IF(b.VATType=1, " & _
                               "IF(a.TransactionVAT = 0, 0, (a.TransactionVAT-a.TransactionExcludeVAT-ServiceChargeVAT)*c.SalePrice/f.TotalProductSale), " & _
                               "IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, a.TransactionExcludeVAT*c.SalePrice/f.TotalProductSale),0)))) AS ProductVAT " & _
                               "FROM ordertransaction a inner join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                               "inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
                               "inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType " & _
                               "left outer join Products p ON b.ProductID=p.ProductID  left outer join PackageHistory i ON b.TransactionID=i.TransactionID AND b.ComputerID=i.ComputerID AND b.OrderDetailID=i.OrderDetailID " & _
                               "left outer join ProductType pt ON b.ProductSetType=pt.ProductTypeID " & _
                               "WHERE a.ReceiptID > 0 AND a.TransactionStatusID=2 AND ((pt.CalculateProfitLoss=0 AND b.ProductSetType >= 0) OR (b.ProductSetType < 0)) AND b.ProductSetType NOT IN (-1,-3,-6,-7)  AND (a.SaleDate >= " & _
                               StartDateStr & " AND a.SaleDate < " & EndDateStr & ") AND a.ShopID=" & ShopID.ToString & _
                               " GROUP BY b.ProductID,p.ProductName,b.OtherFoodName,b.ProductSetType ORDER BY ProductSetType desc, ProductName"

        Return objDB.List(strsql, objCnn)
    End Function

    ''' <summary>
    ''' Fills DummySaleReport with per-transaction, per-VAT-type sale totals, then lists this shop's
    ''' free-text lines (ProductID 0) with exclusive VAT spread onto them.
    ''' </summary>
    Public Function OtherProductCost(ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim objDate As New MyDateTime
        Dim StartDateStr, EndDateStr As String
        Dim UseMonth, UseYear As Integer
        Dim ToMonth, ToYear As Integer
        Select Case SelMonth
            Case 12
                UseMonth = SelMonth
                ToMonth = 1
                UseYear = SelYear
                ToYear = SelYear + 1
            Case Else
                UseMonth = SelMonth
                ToMonth = SelMonth + 1
                UseYear = SelYear
                ToYear = SelYear
        End Select
        StartDateStr = objDate.FormatDate(1, UseMonth, UseYear)
        EndDateStr = objDate.FormatDate(1, ToMonth, ToYear)
        Dim strsql As String
        ' This staging query has no ShopID or TransactionStatusID filter, and it skips set types
        ' -1, -3, 14 and 16. The totals used as denominators can therefore cover more lines than
        ' the rows that later use them.
        strsql = "select a.TransactionID,a.ComputerID,b.VATType,SUM(c.SalePrice) AS TotalExcludePrice " & _
                "FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c " & _
                "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND " & _
                "b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND " & _
                "a.ReceiptID > 0 AND b.VATType IN (1,2) AND b.ProductSetType NOT IN (-1,-3,14,16) AND (a.SaleDate >= " & StartDateStr & " AND " & _
                "a.SaleDate < " & EndDateStr & ") GROUP BY a.TransactionID,a.ComputerID,b.VATType"
        ' DummySaleReport is not dropped here because PackageProductCost joins it. Only VAT types
        ' 1 and 2 get rows, so lines of any other VAT type drop out of both reports through the
        ' inner join.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummySaleReport " & strsql, objCnn)
        ' For VATType 2 each price gains its share of TransactionExcludeVAT: SalePrice 50 out of a
        ' 200 total with 14 exclusive VAT gives 50 + 3.5 = 53.5. Other VAT types keep the stored
        ' prices.
        strsql = "select b.OtherFoodName,b.Amount," & _
                "IF(b.VATType=2,c.TotalRetailPrice+ (a.TransactionExcludeVAT*c.TotalRetailPrice/d.TotalProductSale),c.TotalRetailPrice) AS TotalRetailPrice," & _
                "IF(b.VATType=2,c.SalePrice + (a.TransactionExcludeVAT*c.SalePrice/d.TotalProductSale),c.SalePrice) AS SalePrice " & _
                "from ordertransaction a, orderdetail b, orderdiscountdetail c, dummySaleReport d " & _
                "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND " & _
                "b.OrderDetailID=c.OrderDetailID AND " & _
                "b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND " & _
                "a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID AND b.VATType=d.VATType AND " & _
                "b.ProductID=0 AND a.TransactionStatusID=2 AND (a.SaleDate >= " & StartDateStr & " AND " & _
                "a.SaleDate < " & EndDateStr & ") AND a.ShopID=" & ShopID.ToString
        Return objDB.List(strsql, objCnn)
    End Function

End Class
