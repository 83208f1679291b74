Imports System.text
Imports Microsoft.VisualBasic
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports Newtonsoft.Json
Imports BackOfficeClass.BackOfficeWeb
Imports CostingClass.pRoMiSeCosting
Imports POSMySQL
Imports POSMySQL.POSControl


Partial Public Class GenReports
#Region "AllHistoryOrder"
#Region "Shared"

    ' **************************************************************
    ' สร้าง Column ใน Datatable
    ' **************************************************************
    Private Function CreateDataTableForAllSummaryHistoryOrder(ByVal dtFrontFunctionColumn As DataTable) As DataTable
        ' Builds an empty result schema: three fixed shop columns, then one String column per
        ' front-function row, named "FrontFunction_" plus its FrontFunctionID. For example, IDs 3
        ' and 7 give FrontFunction_3 and FrontFunction_7. The cells are String because they later
        ' hold already-formatted quantities. A repeated FrontFunctionID would make Columns.Add
        ' throw, since column names must be unique.
        Dim dtHistoryResult As New DataTable

        dtHistoryResult.Columns.Add("ProductLevelID", System.Type.GetType("System.Int32"))
        dtHistoryResult.Columns.Add("ProductLevelCode", System.Type.GetType("System.String"))
        dtHistoryResult.Columns.Add("ProductLevelName", System.Type.GetType("System.String"))

        For intColumn As Integer = 0 To dtFrontFunctionColumn.Rows.Count - 1
            dtHistoryResult.Columns.Add("FrontFunction_" & dtFrontFunctionColumn.Rows(intColumn)("FrontFunctionID"), System.Type.GetType("System.String"))
        Next
        Return dtHistoryResult
    End Function

    ' **************************************************************
    ' สร้าง DataRow สำหรับขึ้นบรรทัดใหม่ใน Datatable
    ' **************************************************************
    Private Function DataRowForAllSummaryHistoryOrderDataTable(ByVal shopID As Integer, ByVal shopCode As String, ByVal shopName As String, ByVal dtFrontFunctionColumn As DataTable, ByVal dtHistoryResult As DataTable) As DataRow
        ' The row is created from the result table's schema but is not added to it; the caller
        ' decides when to call Rows.Add, which sets the row's display order.
        Dim drNewRow As DataRow
        drNewRow = dtHistoryResult.NewRow()
        drNewRow("ProductLevelID") = shopID
        drNewRow("ProductLevelCode") = shopCode
        drNewRow("ProductLevelName") = shopName
        ' Every front-function cell starts as "" rather than DBNull. The render loop treats "" as
        ' "no data" and shows "-", and the summary logic treats "" as 0 because IsNumeric("") is
        ' False.
        For intColumn As Integer = 0 To dtFrontFunctionColumn.Rows.Count - 1
            drNewRow.Item("FrontFunction_" & dtFrontFunctionColumn.Rows(intColumn)("FrontFunctionID")) = ""
        Next
        Return drNewRow
    End Function

    ' **************************************************************
    ' Result of AllHistoryOrder
    ' **************************************************************
    Public Function GenerateResultAllHistoryOrderDataTable(ByVal dtShopData As DataTable, ByVal dtFrontFunctionColumn As DataTable, _
                                                            ByVal dtHistoryData As DataTable, ByVal grayBGColor As String, _
                                                            ByVal adminBGColor As String, ByVal dtLangDefault As DataTable, _
                                                            ByVal langText As String, ByRef headerColumn As String) As String
        ' Fills dtHistoryResult with one row per shop plus a final summary row, then renders it as
        ' HTML table rows into strBuilder. The header cells go back separately through
        ' headerColumn.
        Dim strBuilder As New StringBuilder
        Dim dtHistoryResult As DataTable = CreateDataTableForAllSummaryHistoryOrder(dtFrontFunctionColumn)
        ' With no history rows the result table stays empty, so the body is only the closing tag,
        ' while headerColumn is still built below.
        If dtHistoryData.Rows.Count > 0 Then
            ' ID -1 marks the summary row for the render loop. The row is added only after all
            ' shop rows, so it always renders last.
            Dim drNewSummaryRow As DataRow = DataRowForAllSummaryHistoryOrderDataTable(-1, "", "Summary", dtFrontFunctionColumn, dtHistoryResult)
            For intShopID As Integer = 0 To dtShopData.Rows.Count - 1
                ' Null codes and names are replaced in the caller's dtShopData itself, so the CStr
                ' calls below never see DBNull; the input table is changed as a side effect.
                If IsDBNull(dtShopData.Rows(intShopID).Item("ProductLevelCode")) Then
                    dtShopData.Rows(intShopID).Item("ProductLevelCode") = ""
                End If
                If IsDBNull(dtShopData.Rows(intShopID).Item("ProductLevelName")) Then
                    dtShopData.Rows(intShopID).Item("ProductLevelName") = ""
                End If
                Dim newHistoryRow As DataRow = DataRowForAllSummaryHistoryOrderDataTable(CInt(dtShopData.Rows(intShopID).Item("ProductLevelID")), CStr(dtShopData.Rows(intShopID).Item("ProductLevelCode")), CStr(dtShopData.Rows(intShopID).Item("ProductLevelName")), dtFrontFunctionColumn, dtHistoryResult)
                dtHistoryResult.Rows.Add(newHistoryRow)

                ' The filter is built by concatenating the shop's ProductLevelID, so dtHistoryData
                ' must have a ShopID column holding the same IDs. A shop with no matching rows
                ' keeps all its cells at "" and shows "-".
                Dim dtrHistoryTempData As DataRow() = dtHistoryData.Select("ShopID = " & dtShopData.Rows(intShopID).Item("ProductLevelID"))

                Dim numberFrontFunction As Integer
                For intcountrHistoryTempData As Integer = 0 To dtrHistoryTempData.Length - 1
                    ' A null count is written back as 0 into dtHistoryData itself, so both the
                    ' Format call and the addition below receive a number.
                    If IsDBNull(dtrHistoryTempData(intcountrHistoryTempData)("NumberFrontFunction")) Then
                        dtrHistoryTempData(intcountrHistoryTempData)("NumberFrontFunction") = 0
                    End If
                    ' The shop cell is overwritten for each matching row. If one shop had two rows
                    ' for the same FrontFunctionID, only the last would show in the shop row,
                    ' while the summary adds both.
                    newHistoryRow.Item("FrontFunction_" & dtrHistoryTempData(intcountrHistoryTempData)("FrontFunctionID")) = Microsoft.VisualBasic.Format(dtrHistoryTempData(intcountrHistoryTempData)("NumberFrontFunction"), FormatObject.QtyFormat)
                    ' The summary cell holds the text produced by the previous Format call, so it
                    ' is read back as a number before adding. For example, shop A with 5 and then
                    ' shop B with 12 gives "" → 0 + 5 = "5", then 5 + 12 = "17".
                    If IsDBNull(drNewSummaryRow.Item("FrontFunction_" & dtrHistoryTempData(intcountrHistoryTempData)("FrontFunctionID"))) Then
                        numberFrontFunction = 0
                    ElseIf IsNumeric(drNewSummaryRow.Item("FrontFunction_" & dtrHistoryTempData(intcountrHistoryTempData)("FrontFunctionID"))) = False Then
                        numberFrontFunction = 0
                    Else
                        numberFrontFunction = CInt(drNewSummaryRow.Item("FrontFunction_" & dtrHistoryTempData(intcountrHistoryTempData)("FrontFunctionID")))
                    End If
                    numberFrontFunction = numberFrontFunction + dtrHistoryTempData(intcountrHistoryTempData)("NumberFrontFunction")
                    drNewSummaryRow.Item("FrontFunction_" & dtrHistoryTempData(intcountrHistoryTempData)("FrontFunctionID")) = Microsoft.VisualBasic.Format(numberFrontFunction, FormatObject.QtyFormat)
                Next
            Next
            dtHistoryResult.Rows.Add(drNewSummaryRow)
        End If

        ' headerColumn is ByRef, so it is reset and then rebuilt on every call instead of
        ' appending to whatever the caller passed in.
        headerColumn = ""
        Dim shopLang As String
        ' Row 20 of the language table holds the shop-column caption and row 21 the summary label.
        ' The Count checks make sure those indexes exist; otherwise the English fallback text is
        ' used.
        If dtLangDefault.Rows.Count > 20 Then
            shopLang = dtLangDefault.Rows(20)(langText)
        Else
            shopLang = "Shop Name"
        End If
        headerColumn &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & adminBGColor & """>" & shopLang & "</td>"
        For intColumn As Integer = 0 To dtFrontFunctionColumn.Rows.Count - 1
            headerColumn &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & adminBGColor & """>" & dtFrontFunctionColumn.Rows(intColumn)("FrontFunctionColumn") & "</td>"
        Next

        Dim tdClass As String
        Dim rowValue As String
        ' Each result row becomes one tr. The summary row (ID -1) gets a grey background, the red
        ' class and a centred language label. Shop rows show "Code:Name" left-aligned.
        For intShopID As Integer = 0 To dtHistoryResult.Rows.Count - 1
            If dtHistoryResult.Rows(intShopID)("ProductLevelID") = -1 Then
                strBuilder = strBuilder.Append("<tr bgColor=""#ebebeb"">")
                tdClass = "smallRedText"
                If dtLangDefault.Rows.Count > 21 Then
                    rowValue = dtLangDefault.Rows(21).Item(langText)
                Else
                    rowValue = "Summary"
                End If
                strBuilder = strBuilder.Append("<td align=""center"" class=""" & tdClass & """>" & rowValue & "</td>")
            Else
                strBuilder = strBuilder.Append("<tr>")
                tdClass = "smallText"
                rowValue = dtHistoryResult.Rows(intShopID)("ProductLevelCode") & ":" & dtHistoryResult.Rows(intShopID)("ProductLevelName")
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & tdClass & """>" & rowValue & "</td>")
            End If

            ' Cells are written in dtFrontFunctionColumn order, the same order as the header cells
            ' built above, so each value lines up with its caption.
            For intColumn2 As Integer = 0 To dtFrontFunctionColumn.Rows.Count - 1
                If dtHistoryResult.Rows(intShopID).Item("FrontFunction_" & dtFrontFunctionColumn.Rows(intColumn2)("FrontFunctionID")) = "" Then
                    rowValue = "-"
                Else
                    rowValue = dtHistoryResult.Rows(intShopID).Item("FrontFunction_" & dtFrontFunctionColumn.Rows(intColumn2)("FrontFunctionID"))
                End If
                strBuilder = strBuilder.Append("<td align=""center"" class=""" & tdClass & """>" & rowValue & "</td>")
            Next
            strBuilder = strBuilder.Append("</tr>")
        Next
        ' The returned string closes the table but never opens it; the opening table tag and the
        ' headerColumn row are placed by the caller.
        strBuilder = strBuilder.Append("</table>")
        Return strBuilder.ToString
    End Function

#End Region
#End Region

    ''' <summary>
    ''' Fills two connection-scoped temporary tables, then runs report queries against them. Results
    ''' come back through the ByRef PromotionData, and also through SummaryPromotion for ReportType
    ''' 1 or 99. The return value is the text "Success".
    ''' </summary>
    Public Function PromotionDiscountReport(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim whereString As String = ""
        Dim preferences As New BackOfficeClass.Configuration.CPreferences
        Dim dtProperty As DataTable = preferences.PropertyInfo(1, objCnn)

        Dim tableSuffix As String
        Dim i As Integer, strDateTime As String
        Dim DateString As String
        Dim dblPP As Double
        Dim dblVQTY As Double
        Dim dblVP As Double
        Dim zeroString As String

        ' When the ImportDataToCopyTable property is 1, the shop ID is left-padded to four digits,
        ' for example 27 → "0027". For IDs of four or more digits the loop runs zero times and no
        ' padding is added.
        If dtProperty.Rows(0)("ImportDataToCopyTable") = 1 Then
            zeroString = ""
            For i = 1 To (4 - Len(ShopID.ToString))
                zeroString = zeroString & "0"
            Next
            tableSuffix = zeroString & ShopID.ToString
        Else
            tableSuffix = ""
        End If

        ' A ShopID of 0 or less adds no shop filter, so every shop is included.
        If ShopID > 0 Then
            whereString &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        ' The dates are pasted into SQL unchanged, so each must already be a complete SQL date
        ' literal. The range is half-open: start inclusive, end exclusive. If only one date is
        ' given, no date filter is added.
        If StartDate <> "" And EndDate <> "" Then
            whereString &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' whereString refers to alias a throughout, so every query that appends it must alias
        ' ordertransaction as a. Only transactions with status 2 and a positive ReceiptID are
        ' counted.
        whereString &= " AND a.TransactionStatusID=2 AND a.ReceiptID>0"

        Dim strResult As String = ""
        strDateTime = DateTimeUtil.CurrentDateTime

        ' Temporary tables exist only on the session that created them, so every step here must
        ' use the same objCnn. Dropping first lets a repeated call on the same connection start
        ' from empty tables.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        objDB.sqlExecute("create temporary table DummyPromotionDiscountSummary (ShopID int, PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4),TotalCoupon int, ProductSetType int)", objCnn)

        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPromotionCoupon", objCnn)
        objDB.sqlExecute("create temporary table DummyPromotionCoupon (TransactionID int, ComputerID int, PriceGroupID int, TotalCoupon int)", objCnn)

        ' Counts paybyvoucher rows per transaction, computer and price group. For example, a
        ' transaction paid with three voucher rows under price group 5 gives one row with
        ' TotalCoupon 3.
        objDB.sqlExecute("insert into DummyPromotionCoupon (TransactionID,ComputerID,PriceGroupID,TotalCoupon) select a.transactionid,a.computerid,PriceGroupID,count(*) As TotalCoupon from ordertransaction a, paybyvoucher b where a.TransactionID=b.TransactionID AND a.computerid=b.computerid " & whereString & " group by a.transactionid,a.computerid,PriceGroupID", objCnn)
        strDateTime &= "<br>" & DateTimeUtil.CurrentDateTime

        DateString = "8"
        dblPP = 0
        dblVP = 0
        dblVQTY = 0
        ' Adds one row per order-detail line that has a promotion-discount detail, excluding order
        ' statuses 3 and 4. The inner join to promotionpricegroup drops discount lines whose group
        ' is not in that table. The left join to the coupon table supplies 0 when a transaction
        ' has no vouchers for that group. The PromotionID filter is bound as @p0 only when
        ' PromotionID is positive.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount,TotalCoupon,ProductSetType) select a.ShopID,c.PriceGroupID,b.ProductID,p.ProductCode,p.ProductName,b.Amount,b.RetailPrice,DiscountPrice,IF(e.TotalCoupon is NULL,0,e.TotalCoupon),b.ProductSetType from ordertransaction a inner join orderdetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid inner join orderpromotiondiscountdetail c ON b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid inner join promotionpricegroup d ON c.pricegroupid=d.pricegroupid inner join Products p ON b.ProductID=p.ProductID left outer join DummyPromotionCoupon e ON a.TransactionID=e.TransactionID AND a.ComputerID=e.ComputerID AND e.PriceGroupID=c.pricegroupid where b.OrderStatusID NOT IN (3,4) " & whereString & If(PromotionID > 0, " AND c.PriceGroupID = @p0", ""), objCnn, PromotionID)
        strDateTime &= "<br>" & DateTimeUtil.CurrentDateTime

        Dim strCom As String
        ' ReportType 1 gives per-shop, per-promotion, per-product rows, and SummaryPromotion gets
        ' the same totals merged across shops. ReportType 99 applies the same grouping but keeps
        ' only groups whose total price minus discount is exactly 0; for example, 2 units at 50
        ' with 100 discount is kept. Any other type groups by product group and leaves
        ' SummaryPromotion untouched.
        If ReportType = 1 Then
            strCom = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)', b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice,  SUM(Discount) AS Discount From DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID  left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID Group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName Order by a.ShopID,a.PromotionID,a.ProductName"

            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,a.ProductSetType,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ProductSetType order by a.PromotionID,a.ProductName", objCnn)
        ElseIf ReportType = 99 Then
            strCom = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.ShopID,a.PromotionID,a.ProductName"

            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,a.ProductSetType,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ProductSetType having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.PromotionID,a.ProductName", objCnn)
        Else
            ' The aa subquery sums coupons per price group across the whole coupon table, not per
            ' product group. Every product-group row of the same promotion therefore shows the
            ' same TotalQty. Products with no group are labelled "-" / "No Group".
            strCom = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,IF(pg.ProductGroupCode is NULL,'-',pg.ProductGroupCode) As ProductGroupCode,IF(pg.ProductGroupName is NULL,'No Group',pg.ProductGroupName) As ProductGroupName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount,aa.TotalNoCoupon As TotalQty from DummyPromotionDiscountSummary a left outer join Products p ON a.ProductID=p.ProductID left outer join  ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join (select sum(TotalCoupon) As TotalNoCoupon,PriceGroupID from DummyPromotionCoupon group by PriceGroupID) aa ON a.PromotionID=aa.PriceGroupID group by a.PromotionID,pg.ProductGroupCode,pg.ProductGroupName,b.PromotionPriceName order by pg.ProductGroupCode,a.PromotionID"

        End If
        strDateTime &= "<br>" & DateTimeUtil.CurrentDateTime

        ' PromotionData takes whichever query strCom was set to. Each branch above assigns strCom,
        ' so it is never empty here.
        PromotionData = objDB.List(strCom, objCnn)
        strDateTime &= "<br>" & DateTimeUtil.CurrentDateTime

        ' Only the coupon table is dropped here. DummyPromotionDiscountSummary stays on the
        ' connection until the next call drops it or the session ends.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPromotionCoupon", objCnn)
        PromotionDiscountReport = "Success"
    End Function

    ''' <summary>
    ''' Rebuilds a real table named TableNameString, filled with document totals grouped by document
    ''' and material group. The same query, ordered, is returned as a DataTable.
    ''' CostInfo.MaterialStdCost is called first with the "_Std" name, which the main query later
    ''' left-joins as std for unit costs.
    ''' </summary>
    Public Function DocumentByGroupReport(ByVal TableNameString As String, ByVal ShopID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strCom, whereString As String, dtTable As DataTable
        Dim strDetailName As String = TableNameString & "_Std"

        CostInfo.MaterialStdCost(strDetailName, SelMonth, SelYear, ShopID, objCnn)

        ' IsNumeric is always True for an Integer, so only LangID > 0 decides whether the language
        ' filter is added.
        If LangID > 0 And IsNumeric(LangID) Then
            whereString &= " AND a.LangID=" & LangID.ToString
        End If
        If ShopID > 0 Then
            whereString &= " AND b.ProductLevelID=" & ShopID.ToString
        End If

        ' A positive group ID limits the report to that group's document types. -999 heads the IN
        ' list so the SQL stays valid when the group has no types. For example, types 1 and 5 give
        ' "IN (-999,1,5)". A group ID of 0 means type 10 only, and a negative ID adds no type
        ' filter.
        If DocumentTypeGroupID > 0 Then
            Dim docGroupID As DataTable
            Dim docType As String
            Dim i As Integer
            docGroupID = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocumentTypeGroupID.ToString, objCnn)
            docType = ""
            For i = 0 To docGroupID.Rows.Count - 1
                docType &= "," & docGroupID.Rows(i).Item("DocumentTypeID").ToString
            Next
            If docType <> "" Then
                whereString &= " AND a.DocumentTypeID IN (-999" & docType & ")"
            Else
                whereString &= " AND a.DocumentTypeID IN (-999)"
            End If
        ElseIf DocumentTypeGroupID = 0 Then
            whereString &= " AND a.DocumentTypeID IN (10)"
        End If

        ' The default order sorts by shop order, then document type, date and number, then
        ' material group; any non-empty OrderByString from the caller replaces it completely.
        If OrderByString = "" Then
            OrderByString = " Order By pl.ProductLevelOrder,pl.ProductLevelID,a.DocumentTypeID,b.DocumentDate,DocumentYear,DocumentMonth,DocumentNumber,mg.MaterialGroupID"
        End If
        ' TotalDocPrice values each movement at the standard average unit cost (std.TotalPrice /
        ' std.TotalAmount) times the small-unit amount. Lines with no std row give NULL, which SUM
        ' skips. StartDate and EndDate are pasted in as SQL literals, with the end date exclusive.
        strCom = " select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff, a.DocumentTypeName,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,  dp.TemplateCode, b.DocumentID,b.ShopID, b.Remark,b.ProductLevelID,b.ToInvID,pl2.ProductLevelName AS ToProductLevelName,fp.ProductLevelID AS FromProductLevelID, fp.ProductLevelName AS FromProductLevelName,pl.ProductLevelName,pl.ProductLevelOrder,mg.MaterialGroupID,mg.MaterialGroupName,b.VendorID, IF (v.VendorGroupID IS NULL, 0, v.VendorGroupID) as VendorGroupID , IF (v.ShopID IS NULL, 0, v.ShopID) as VendorShopID,  v.VendorName,SUM(a.MovementInStock*c.UnitSmallAmount*std.TotalPrice/std.TotalAmount) AS TotalDocPrice, SUM(a.MovementInStock*c.ProductNetPrice) AS TotalNetPrice from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID  inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID  left outer join materials m ON c.ProductID=m.MaterialID  left outer join " & strDetailName & " std ON c.ProductID=std.MaterialID  left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID  left outer join Vendors v ON b.VendorID=v.VendorID  left outer join Staffs s ON b.ApproveBy=s.StaffID  left outer join Staffs s1 ON b.InputBy=s1.StaffID  left outer join ProductLevel pl ON b.ProductLevelID=pl.ProductLevelID  left outer join MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID  left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID  left outer join ProductLevel pl2 ON b.ToInvID=pl2.ProductLevelID  left outer join Document aa ON b.DocumentIDRef=aa.DocumentID AND b.DocIDRefShopID=aa.ShopID  left outer join ProductLevel fp ON aa.ProductLevelID=fp.ProductLevelID  LEFT OUTER JOIN DocumentTemplate dp ON b.FromTemplateID = dp.TemplateID AND b.FromTemplateShopID = dp.TemplateShopID where b.DocumentStatus=2 AND b.DocumentDate >= " & StartDate & " AND b.DocumentDate < " & EndDate & whereString & " group by a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID,b.ProductLevelID,  b.ToInvID,pl2.ProductLevelName,pl.ProductLevelName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,  mg.MaterialGroupID,mg.MaterialGroupName "

        ' Unlike the temporary tables in the promotion report, this is a permanent table and is
        ' dropped and recreated on every call. Calls that use the same TableNameString therefore
        ' overwrite each other's data.
        objDB.sqlExecute("Drop Table If Exists " & TableNameString, objCnn)
        Dim Cmd As String = "Create table if not exists " & TableNameString & " (ApproveStaff varchar(200), InputStaff varchar(200), DocumentTypeName varchar(200), DocumentTypeID int, DocumentDate datetime, DocumentMonth smallint, DocumentYear smallint, DocumentNumber int, TemplateCode varchar(50) NULL, DocumentID int, ShopID int, Remark varchar(255), ProductLevelID int, ToInvID int, ToProductLevelName varchar(200), FromProductLevelID int, FromProductLevelName varchar(200), ProductLevelName varchar(200), ProductLevelOrder int, MaterialGroupID int, MaterialGroupName varchar(200), VendorID int, VendorGroupID int, VendorShopID int, VendorName varchar(200), TotalDocPrice decimal(18,4), TotalNetPrice decimal(18,4))"
        objDB.sqlExecute(Cmd, objCnn)

        ' The insert has no column list, so the column order in the CREATE statement must match
        ' the SELECT list in strCom exactly.
        objDB.sqlExecute("insert into " & TableNameString & strCom, objCnn)
        ' The query runs a second time for the returned DataTable, with the ordering appended; the
        ' stored table gets the same rows but in no guaranteed order.
        dtTable = objDB.List(strCom & OrderByString, objCnn)

        DocumentByGroupReport = dtTable
    End Function

End Class
