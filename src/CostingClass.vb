' CostingClass: the material costs of the stock and costing reports.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.CostingClass.pRoMiSeCosting

    Public Class CostClass
        ' Builds the work table TableName: one row per material with its standard (average) cost
        ' in the month SelMonth/SelYear at shop ShopID (0: every shop). The opening stock is the
        ' month's stock count (document type 10: UnitSmallAmount and ProductNetPrice); the receipts
        ' are the approved documents whose type counts for the standard profit and loss, signed
        ' by MovementInStock. TotalPrice/TotalAmount is the opening stock plus the receipts and
        ' PricePerUnit their quotient, for example 10 units at 50 and 30 bought for 170 give
        ' 220 / 40 = 5.5. The callers read the table right after and drop it.
        Public Sub MaterialStdCost(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal cnn As MySqlConnection)
            Dim objDB As New CDBUtil
            Dim startDate As New Date(SelYear, SelMonth, 1)
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName, cnn)
            objDB.sqlExecute("create table " & TableName & " (MaterialID int, ProductLevelID int, BeginningAmount decimal(18,4), BeginningTotalPrice decimal(18,4), " &
                             "BeginningPricePerUnit decimal(18,6), RecTotalAmount decimal(18,4), RecTotalPrice decimal(18,4), TotalAmount decimal(18,4), " &
                             "TotalPrice decimal(18,4), PricePerUnit decimal(18,6), PRIMARY KEY (MaterialID))", cnn)
            objDB.sqlExecute("insert into " & TableName & " (MaterialID, ProductLevelID, BeginningAmount, BeginningTotalPrice, RecTotalAmount, RecTotalPrice) " &
                             "select b.ProductID, @p2, SUM(IF(a.DocumentTypeID=10, b.UnitSmallAmount, 0)), SUM(IF(a.DocumentTypeID=10, b.ProductNetPrice, 0)), " &
                             "SUM(IF(a.DocumentTypeID=10, 0, dt.MovementInStock*b.UnitSmallAmount)), SUM(IF(a.DocumentTypeID=10, 0, dt.MovementInStock*b.ProductNetPrice)) " &
                             "from Document a inner join DocDetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID " &
                             "inner join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=1 " &
                             "where a.DocumentStatus=2 AND a.DocumentDate >= @p0 AND a.DocumentDate < @p1 AND (@p2=0 OR a.ProductLevelID=@p2) " &
                             "AND (a.DocumentTypeID=10 OR dt.CalculateStandardProfitLoss=1) group by b.ProductID",
                             cnn, startDate, startDate.AddMonths(1), ShopID)
            objDB.sqlExecute("update " & TableName & " set TotalAmount=BeginningAmount+RecTotalAmount, TotalPrice=BeginningTotalPrice+RecTotalPrice, " &
                             "BeginningPricePerUnit=IF(BeginningAmount<>0, BeginningTotalPrice/BeginningAmount, 0)", cnn)
            objDB.sqlExecute("update " & TableName & " set PricePerUnit=IF(TotalAmount<>0, TotalPrice/TotalAmount, 0)", cnn)
        End Sub
    End Class

End Namespace
