Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Text

Partial Public Class GenReports

    Public Function PromotionDiscountByStaffReport(ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable,
                               ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer,
                               ByVal objCnn As MySqlConnection) As String

        Dim strWhnSQL As String = ""
        Dim strSQL As String
        Dim bln As Boolean
        Dim decAmt As Decimal
        Dim decDisc As Decimal
        Dim dtExport As DataTable
        Dim i As Integer
        Dim sb As StringBuilder

        ' ShopID 0 or below means all shops; the same filter text is appended to both order
        ' queries below, so both read the same set of transactions.
        If ShopID > 0 Then
            strWhnSQL &= " AND ot.ShopID IN (" & ShopID.ToString & ")"
        End If
        ' Both dates must be non-empty for any date filter to apply. They are spliced in without
        ' quotes, so each must already be a valid SQL value expression. The end date is exclusive.
        If StartDate <> "" And EndDate <> "" Then
            strWhnSQL &= " AND (ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & ")"
        End If

        ' Temporary tables belong to this connection, so dropping first means a second call on the
        ' same connection starts from an empty table instead of adding to rows left by the last
        ' run.
        strSQL = "DROP TABLE IF EXISTS DummyPromotionOrder"
        objDB.sqlExecute(strSQL, objCnn)

        ' Holds one row per discount share of an order detail. PromotionID is filled from the
        ' promotion price group, or 0 for the unattributed remainder. TotalPrice is the line's
        ' gross value and Discount is that share's discount.
        strSQL = "CREATE TEMPORARY TABLE DummyPromotionOrder " & _
        "(TransactionID int, ComputerID int, OrderDetailID int, OrderStatusID int, PromotionID int, " & _
        " ProductID int, Amount decimal(18,4), TotalPrice decimal(18,4), ProductSetType int, " & _
        " Discount decimal(18,4), SessionID int, CloseComputerID int) "
        objDB.sqlExecute(strSQL, objCnn)

        ' Index on the order-detail key, which the grouping into DummyPromotionOrderSummary works
        ' on.
        strSQL = "ALTER TABLE DummyPromotionOrder ADD Index TransactionIndex(TransactionID, " & _
            "ComputerID, OrderDetailID)"
        objDB.sqlExecute(strSQL, objCnn)

        ' Yields one row per promotion discount applied to a line, so a line with two promotions
        ' gives two rows. Only transactions with status 2 and lines with status 1, 2 or 5 are
        ' read.
        strSQL = "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.OrderStatusID, " & _
            "op.PriceGroupID, od.ProductID, od.Amount, " & _
            " od.Price, od.RetailPrice, od.ProductSetType, op.DiscountPrice, ot.SessionID, ot.CloseComputerID " & _
            " From OrderTransaction ot, OrderDetail od , OrderPromotionDiscountDetail op " & _
            "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
            "od.TransactionID = op.TransactionID AND " & _
            " od.ComputerID = op.ComputerID AND " & _
            "od.OrderDetailID = op.OrderDetailID AND " & _
            "ot.TransactionStatusID = 2 AND " & _
            " od.OrderStatusID IN (1,2,5) " & _
            strWhnSQL
        dtExport = DBUtil.List(strSQL, objCnn)

        sb = New StringBuilder
        ' Runs one pass past the last row (i = Rows.Count) so the final partial batch is flushed
        ' before Exit For, without reading a row. With 12000 rows, inserts run at i = 5000, 10000
        ' and 12000. With no rows, the i = 0 branch wins, nothing is flushed and the loop exits.
        For i = 0 To dtExport.Rows.Count
            If i = 0 Then
                bln = False
            ElseIf i Mod 5000 = 0 Then
                bln = True
            ElseIf i = dtExport.Rows.Count Then
                bln = True
            Else
                bln = False
            End If
            If bln = True Then
                strSQL = sb.ToString
                If strSQL <> "" Then
                    ' Mid drops the trailing ", " left by the last appended tuple, so the
                    ' multi-row VALUES list is well formed.
                    strSQL = "INSERT INTO DummyPromotionOrder(TransactionID, ComputerID, " & _
                    "OrderDetailID, OrderStatusID, PromotionID, ProductID, Amount, " & _
                    " TotalPrice, ProductSetType, Discount, SessionID, CloseComputerID) VALUES" & Mid(strSQL, 1, Len(strSQL) - 2)
                    DBUtil.sqlExecute(strSQL, objCnn)
                End If
                ' A fresh builder after each flush keeps every INSERT to at most 5000 tuples.
                sb = New StringBuilder
            End If
            If i = dtExport.Rows.Count Then
                Exit For
            End If

            ' Lines with a negative ProductSetType take Price as the unit value, others
            ' RetailPrice. For example, Amount 2 and RetailPrice 50 give a gross of 100, written
            ' as TotalPrice.
            If dtExport.Rows(i).Item("ProductSetType") < 0 Then
                decDisc = dtExport.Rows(i).Item("Amount") * dtExport.Rows(i).Item("Price")
            Else
                decDisc = dtExport.Rows(i).Item("Amount") * dtExport.Rows(i).Item("RetailPrice")
            End If
            ' Values are concatenated as text, so every column read here must be non-null for the
            ' tuple to stay valid SQL.
            strSQL = "(" & dtExport.Rows(i).Item("TransactionID") & ", " & _
                dtExport.Rows(i).Item("ComputerID") & ", " & _
                dtExport.Rows(i).Item("OrderDetailID") & ", " & _
                dtExport.Rows(i).Item("OrderStatusID") & ", " & _
                dtExport.Rows(i).Item("PriceGroupID") & ", " & _
                dtExport.Rows(i).Item("ProductID") & ", " & _
                dtExport.Rows(i).Item("Amount") & ", " & _
                decDisc & ", " & _
                dtExport.Rows(i).Item("ProductSetType") & ", " & _
                dtExport.Rows(i).Item("DiscountPrice") & ", " & _
                dtExport.Rows(i).Item("SessionID") & ", " & _
                dtExport.Rows(i).Item("CloseComputerID") & "), "
            sb.Append(strSQL)
        Next

        ' Collapses the per-promotion rows to one total promotion discount per order detail, used
        ' below to find what the promotions do not explain.
        strSQL = "DROP TABLE IF EXISTS DummyPromotionOrderSummary"
        objDB.sqlExecute(strSQL, objCnn)

        strSQL = "CREATE TEMPORARY TABLE DummyPromotionOrderSummary " & _
        "(TransactionID int, ComputerID int, OrderDetailID int, " & _
        "Discount decimal(18,4)) "
        objDB.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE DummyPromotionOrderSummary ADD Index TransactionIndex(TransactionID, " & _
             "ComputerID, OrderDetailID)"
        objDB.sqlExecute(strSQL, objCnn)

        strSQL = "INSERT INTO DummyPromotionOrderSummary(TransactionID, ComputerID, OrderDetailID, Discount) " & _
            "Select TransactionID, ComputerID, OrderDetailID, Sum(Discount) From DummyPromotionOrder " & _
            "Group By TransactionID, ComputerID, OrderDetailID "
        DBUtil.sqlExecute(strSQL, objCnn)

        ' Reads every qualifying line that has discount details. The LEFT JOIN leaves Discount
        ' NULL for lines with no promotion row.
        strSQL = "Select od.TransactionID, od.ComputerID, od.OrderDetailID, " &
            "od.OrderStatusID, od.ProductID, od.Amount, od.ProductSetType, " &
            " od.Price, od.RetailPrice, " &
            "odd.TotalRetailPrice, odd.TotalPrice, odd.SalePrice, " &
            "op.Discount, ot.SessionID, ot.CloseComputerID " &
             " From OrderTransaction ot INNER JOIN OrderDetail od ON " &
             "ot.TransactionID = od.TransactionID AND " &
             "ot.ComputerID = od.ComputerID " &
             " INNER JOIN OrderDiscountDetail odd ON " &
             "od.TransactionID = odd.TransactionID AND " &
             "od.ComputerID = odd.ComputerID AND " &
             "od.OrderDetailID = odd.OrderDetailID " &
             " LEFT OUTER JOIN DummyPromotionOrderSummary op ON " &
             "od.TransactionID = op.TransactionID AND " &
             "od.ComputerID = op.ComputerID AND " &
             " od.OrderDetailID = op.OrderDetailID " &
             "Where ot.TransactionStatusID = 2 AND " &
             "od.OrderStatusID IN (1,2,5) " &
             strWhnSQL
        dtExport = DBUtil.List(strSQL, objCnn)

        For i = 0 To dtExport.Rows.Count - 1
            ' decAmt is the line's whole discount, gross minus SalePrice. decDisc is reused here
            ' to hold the gross, chosen by ProductSetType as in the first pass.
            If dtExport.Rows(i).Item("ProductSetType") < 0 Then
                decAmt = dtExport.Rows(i).Item("TotalPrice") - dtExport.Rows(i).Item("SalePrice")
                decDisc = dtExport.Rows(i).Item("TotalPrice")
            Else
                decAmt = dtExport.Rows(i).Item("TotalRetailPrice") - dtExport.Rows(i).Item("SalePrice")
                decDisc = dtExport.Rows(i).Item("TotalRetailPrice")
            End If
            If IsDBNull(dtExport.Rows(i).Item("Discount")) = True Then
                ' Only the in-memory row is changed, so the comparison and subtraction below treat
                ' "no promotion" as a zero promotion discount.
                dtExport.Rows(i).Item("Discount") = 0
            End If
            ' Any discount not covered by promotions is added as a row under PromotionID 0. For
            ' example, TotalRetailPrice 100 and SalePrice 70 give 30; promotions total 20, so a
            ' row with Discount 10 is inserted. If promotions exceed the line's discount, the
            ' remainder is negative. A line with no discount and no promotion adds nothing.
            If decAmt <> dtExport.Rows(i).Item("Discount") Then
                decAmt = decAmt - dtExport.Rows(i).Item("Discount")
                strSQL = "INSERT INTO DummyPromotionOrder(TransactionID, ComputerID, " & _
                    "OrderDetailID, OrderStatusID, PromotionID, ProductID, Amount, " & _
                    " TotalPrice, ProductSetType, Discount, SessionID, CloseComputerID) " & _
                    "VALUES(" & _
                dtExport.Rows(i).Item("TransactionID") & ", " & _
                dtExport.Rows(i).Item("ComputerID") & ", " & _
                dtExport.Rows(i).Item("OrderDetailID") & ", " & _
                dtExport.Rows(i).Item("OrderStatusID") & ", 0, " & _
                dtExport.Rows(i).Item("ProductID") & ", " & _
                dtExport.Rows(i).Item("Amount") & ", " & _
                decDisc & ", " & _
                dtExport.Rows(i).Item("ProductSetType") & ", " & _
                decAmt & ", " & _
                dtExport.Rows(i).Item("SessionID") & ", " & _
                dtExport.Rows(i).Item("CloseComputerID") & ")"
                DBUtil.sqlExecute(strSQL, objCnn)
            End If
        Next

        strSQL = "DROP TABLE IF EXISTS DummyPromotionDiscountSummary"
        objDB.sqlExecute(strSQL, objCnn)

        ' One row per promotion, product, session and closing computer. The line gross is counted
        ' once per row a line has in DummyPromotionOrder, so it appears under each promotion the
        ' line falls under.
        strSQL = "CREATE TEMPORARY TABLE DummyPromotionDiscountSummary " & _
        "(PromotionID int, ProductID int, Amount decimal(18,4), TotalPrice decimal(18,4), " & _
        " Discount decimal(18,4), SessionID int, CloseComputerID int) "
        objDB.sqlExecute(strSQL, objCnn)

        strSQL = "Insert INTO DummyPromotionDiscountSummary(PromotionID, ProductID, " & _
            "Amount, TotalPrice, Discount, SessionID, CloseComputerID) " & _
            "Select PromotionID, ProductID, Sum(Amount) as Amount, " & _
            "Sum(TotalPrice) as TotalPrice, Sum(Discount) as Discount, " & _
            " SessionID, CloseComputerID From DummyPromotionOrder " & _
            "Group By PromotionID, ProductID, SessionID, CloseComputerID "
        objDB.sqlExecute(strSQL, objCnn)

        ' PromotionID 0, or an ID with no name, shows as 'Other Discount (Manual)'. Products
        ' without a group fall under group 0, 'Other'. SessionKey is "SessionID:CloseComputerID".
        ' Products are merged by product group, so each output row is per session, group and
        ' promotion. The @p0 filter is added only when PromotionID > 0, with PromotionID passed to
        ' the list call.
        strSQL = "Select a.PromotionID," & _
            "IF(b.PromotionPriceName is NULL," & _
            "'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName, " & _
            " IF(pg.ProductGroupID IS NULL, 0, pg.ProductGroupID) as ProductGroupID, IF(pg.ProductGroupName IS NULL, 'Other', pg.ProductGroupName) as ProductGroupName, " & _
            " CONCAT(CAST(a.SessionID AS CHAR),':',CAST(a.CloseComputerID AS CHAR)) AS SessionKey," & _
            "ss.OpenStaffID, ss.CloseStaffID, " & _
            " CONCAT(os.StaffFirstName,' ',os.StaffLastName) AS OpenStaffName, " & _
            "CONCAT(cs.StaffFirstName,' ',cs.StaffLastName) AS CloseStaffName, " & _
            "t.RegistrationNumber, " & _
            " ss.OpenSessionDateTime, ss.CloseSessionDateTime, SUM(Amount) AS Amount, " & _
            "SUM(TotalPrice) AS TotalPrice, SUM(Discount) AS Discount " & _
            "From DummyPromotionDiscountSummary a LEFT OUTER JOIN Products p ON " & _
            "a.ProductID = p.ProductID " & _
            "LEFT OUTER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID  " & _
            "LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID " & _
            " LEFT OUTER JOIN PromotionPriceGroup b on a.PromotionID = b.PriceGroupID " & _
            " LEFT OUTER JOIN Session ss ON a.SessionID = ss.SessionID AND a.CloseComputerID = ss.ComputerID " & _
            " LEFT OUTER JOIN staffs os ON ss.OpenStaffID = os.StaffID " & _
            " LEFT OUTER JOIN staffs cs ON ss.CloseStaffID = cs.StaffID" & _
            " LEFT OUTER JOIN ComputerName t ON a.CloseComputerID = t.ComputerID " & _
            "Where 0=0 " & If(PromotionID > 0, " AND a.PromotionID = @p0 ", "") & _
            "Group By a.PromotionID, pg.ProductGroupID, pg.ProductGroupName, b.PromotionPriceName, a.SessionID," & _
            "a.CloseComputerID, ss.OpenStaffID, " & _
            " ss.CloseStaffID, ss.OpenSessionDateTime, ss.CloseSessionDateTime," & _
            " t.RegistrationNumber" & _
            " Order By a.SessionID, a.CloseComputerID, pg.ProductGroupID, a.PromotionID, ProductGroupName "
        PromotionData = objDB.List(strSQL, objCnn, PromotionID)

        ' dtTable is handed back empty; the report rows come back through PromotionData.
        dtTable = New DataTable

        ' The temporary tables are dropped only after PromotionData has been read from them.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionOrder", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionOrderSummary", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)

        Return "Success"

    End Function

End Class
