Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeClass
Imports pRoMiSeLanguage
Imports PreGenDataSQL

Partial Public Class ReportV6

    ''' <summary>
    ''' Overload without a sale-mode filter: forwards an empty filterSaleModeID, so the sale-mode
    ''' condition below is never added and the FENMENIX/LANLAVEL report types read the table chosen
    ''' for the unfiltered case.
    ''' </summary>
    Public Function PromotionDiscountReport(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As MySqlConnection) As String
        Return PromotionDiscountReport(SummaryPromotion, ReportType, dtTable, PromotionData, StartDate, EndDate, ShopID, "", LangID, PromotionID, objCnn)
    End Function


    ''' <summary>
    ''' Converts a single numeric PromotionID into the comma-list form used by the group method.
    ''' Zero or negative IDs become an empty string, which means no promotion filter at all, so
    ''' every promotion in the date and shop range is reported.
    ''' </summary>
    Public Function PromotionDiscountReport(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, filterSaleModeID As String, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim strPromo As String
        If PromotionID <= 0 Then
            strPromo = ""
        Else
            strPromo = CStr(PromotionID)
        End If
        Return PromotionDiscountReport_SelectGroupOfPromoID(SummaryPromotion, ReportType, dtTable, PromotionData, StartDate, EndDate, ShopID, filterSaleModeID, LangID, strPromo, objCnn)

    End Function

    ''' <summary>
    ''' Same as the overload below with an empty filterSaleModeID; groupOfPromotionID is a
    ''' comma-separated list of price group IDs, or empty for all promotions.
    ''' </summary>
    Public Function PromotionDiscountReport_SelectGroupOfPromoID(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal LangID As Integer, ByVal groupOfPromotionID As String, ByVal objCnn As MySqlConnection) As String
        Return PromotionDiscountReport_SelectGroupOfPromoID(SummaryPromotion, ReportType, dtTable, PromotionData, StartDate, EndDate, ShopID, "", LangID, groupOfPromotionID, objCnn)
    End Function

    ''' <summary>
    ''' Builds one shared WHERE fragment (Condtion), prepares the summary data, then runs
    ''' report-type-specific queries. Results come back through the ByRef tables: PromotionData
    ''' always, SummaryPromotion only for types 1 and 99, and dtTable only when a promotion list is
    ''' given. All list and date arguments are concatenated straight into SQL text.
    ''' </summary>
    Public Function PromotionDiscountReport_SelectGroupOfPromoID(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, filterSaleModeID As String, ByVal LangID As Integer, ByVal groupOfPromotionID As String, ByVal objCnn As MySqlConnection) As String
        Dim SQLStr As String
        Dim strSQL As String
        Dim pref As New BackOfficeClass.Configuration.CPreferences
        Dim dtPref As DataTable
        Dim i As Integer
        dtPref = pref.PropertyInfo(1, objCnn)
        Dim ShopIDPostFix As String
        Dim j As String
        ' Only the first preferences row is read. When ImportDataToCopyTable is 1, ShopID is
        ' left-padded with zeros to four characters, e.g. "7" loops three times to give "0007"; an
        ' ID already four or more characters long gets no padding.
        If dtPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            '1 = Use Copy Table
            For i = 1 To 4 - Len(ShopID.ToString)
                j = j & "0"
            Next
            ShopIDPostFix = j & ShopID.ToString
        Else
            ShopIDPostFix = ""
        End If

        Dim strF As String


        Dim tbName As String
        Dim DateFrom As String
        Dim Condtion As String
        Condtion = ""
        ' "0" is the "all shops" choice, so it is cleared here. The cleared value is what reaches
        ' PrepareSummaryDataForCreateSaleReport below as well as the shop condition.
        If ShopID = "0" Then
            ShopID = ""
        End If
        ' ShopID may hold several IDs separated by commas, since it goes inside IN ( ).
        If ShopID <> "" Then
            Condtion = Condtion & " AND a.ShopID IN (" & ShopID & ") "
        End If

        ' Both dates must be non-empty and already valid SQL expressions, because they are pasted
        ' in unquoted. The range is half-open: rows on StartDate are included and rows on EndDate
        ' are not.
        If StartDate <> "" And EndDate <> "" Then
            Condtion = Condtion & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' select sub promoID with groupOfPromtionId

        If groupOfPromotionID <> "" Then
            ' Expands each requested price group with its sub-promotions from PromotionLevels. For
            ' example "5", with two level rows whose SubPriceGroupID values are 8 and 9, becomes
            ' "5, 8, 9". The lookup result also replaces the caller's dtTable.
            strSQL = "Select * From PromotionLevels Where PriceGroupID IN (" & groupOfPromotionID & ") "
            dtTable = objDB.List(strSQL, objCnn)
            If (dtTable.Rows.Count > 0) Then
                For i = 0 To dtTable.Rows.Count - 1
                    groupOfPromotionID = groupOfPromotionID & (", " & dtTable.Rows(i)("SubPriceGroupID"))
                Next
            End If
            Condtion = Condtion & " AND a.PromotionID IN (" & groupOfPromotionID & ") "
        End If
        ' The sale-mode filter applies only to the two per-company report types; every other
        ' ReportType ignores filterSaleModeID.
        If filterSaleModeID <> "" Then
            Select Case ReportType
                Case FORCOMPANY_FENMENIX, FORCOMPANY_LANLAVEL
                    Condtion = Condtion & " AND a.SaleMode IN (" & filterSaleModeID & ") "
                Case Else

            End Select
        End If

        ' tbName first holds the code handed to the summary preparation call. It depends on
        ' ReportType and on whether a sale-mode filter is present. The same variable is reused
        ' later for a table name.
        Select Case ReportType
            Case FORCOMPANY_FENMENIX, FORCOMPANY_LANLAVEL
                If filterSaleModeID = "" Then
                    tbName = "4"
                Else
                    tbName = "18"
                End If

            Case Else
                tbName = "6"
        End Select

        ' Runs before any of the queries below, which read the Summary_ tables for this shop and
        ' date range.
        PreGenSQL.PrepareSummaryDataForCreateSaleReport(objDB, objCnn, 1, tbName, ShopID, StartDate, EndDate)
        strF = ""
        DateFrom = DateTimeUtil.CurrentDateTime

        DateFrom = DateFrom & "<br>" & DateTimeUtil.CurrentDateTime
        DateFrom = DateFrom & "<br>" & DateTimeUtil.CurrentDateTime
        ' Type 1 runs two queries. SQLStr gives per-shop, per-product detail for PromotionData.
        ' strSQL gives totals across all shops per promotion and product, split by ProductSetType,
        ' for SummaryPromotion. Rows with no matching PromotionPriceGroup are named 'Other
        ' Discount (Manual)'.
        If ReportType = 1 Then
            SQLStr = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from Summary_PromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID  left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where 0=0 " & Condtion & " group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,a.PromotionID,a.ProductName"

            strSQL = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode, a.ProductName,a.ProductSetType,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from Summary_PromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID where 0=0 " & Condtion & " group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ProductSetType order by a.PromotionID,a.ProductName"

            SummaryPromotion = objDB.List(strSQL, objCnn)

        ElseIf ReportType = 99 Then
            ' Type 99 uses the same two queries but keeps only groups whose total price minus
            ' discount is exactly zero. For example, 2 units at 50 with a discount of 100 gives
            ' 100 - 100 = 0 and is kept, while a discount of 90 leaves 10 and drops the group.
            SQLStr = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from Summary_PromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID  left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID  where 0=0 " & Condtion & " group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName  having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.ShopID,a.PromotionID,a.ProductName"

            strSQL = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode, a.ProductName,a.ProductSetType,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from Summary_PromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID where 0=0 " & Condtion & " Group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ProductSetType  having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 Order by a.PromotionID,a.ProductName"

            SummaryPromotion = objDB.List(strSQL, objCnn)

        ElseIf ReportType = FORCOMPANY_FENMENIX Then
            ' Per-promotion totals with the largest total discount first. The sale-mode table is
            ' needed because the a.SaleMode condition added above refers to it. SummaryPromotion
            ' is not touched for this type.
            If filterSaleModeID = "" Then
                tbName = "Summary_PromotionReport"
            Else
                tbName = "Summary_PromotionReportBySaleMode"
            End If

            SQLStr = "Select PromotionID, PromotionName, SUM(TotalDiscount) As TotalDiscount, SUM(TotalBill) As TotalBill, Sum(PriceAfterDiscount) as PriceAfterDiscount From " & tbName & " a Where 0=0 " & Condtion & " Group by PromotionID,PromotionName Order by TotalDiscount DESC "
        ElseIf ReportType = FORCOMPANY_LANLAVEL Then
            If filterSaleModeID = "" Then
                tbName = "Summary_PromotionReport"
            Else
                tbName = "Summary_PromotionReportBySaleMode"
            End If

            ' Like FENMENIX but grouped per shop as well. Rows are sorted by shop code, then by
            ' descending total discount within each shop.
            SQLStr = "Select a.ShopID,pl.ProductLevelCode,pl.ProductLevelName As ShopName, PromotionID, PromotionName, SUM(TotalDiscount) As TotalDiscount,  SUM(TotalBill) As TotalBill, Sum(PriceAfterDiscount) as PriceAfterDiscount From " & tbName & " a Left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID Where 0=0 " & Condtion & " Group by a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,PromotionID,PromotionName Order by pl.ProductLevelCode ASC, TotalDiscount DESC "
        Else
            ' Any earlier DummyPromotionCoupon on this connection is dropped first, because CREATE
            ' fails if the table already exists. MySQL temporary tables are per-connection, so the
            ' later query must run on the same objCnn.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionCoupon", objCnn)
            objDB.sqlExecute("create temporary table DummyPromotionCoupon (TransactionID int, ComputerID int, PriceGroupID int, TotalCoupon int)", objCnn)

            ' Counts voucher payments per transaction and price group, for transactions with
            ' status 2 and a receipt ID above zero. The Replace points the promotion filter at the
            ' voucher's PriceGroupID. The shop and date conditions still apply to ordertransaction
            ' through alias a.
            strSQL = "insert into DummyPromotionCoupon (TransactionID,ComputerID,PriceGroupID,TotalCoupon) select a.transactionid,a.computerid,PriceGroupID,count(*) As TotalCoupon from ordertransaction a, paybyvoucher b where a.TransactionID=b.TransactionID AND a.computerid=b.computerid AND a.TransactionStatusID=2 AND a.ReceiptID>0 " & Replace(Condtion, "a.PromotionID", "b.PriceGroupID") & " group by a.transactionid,a.computerid,PriceGroupID"
            objDB.sqlExecute(strSQL, objCnn)

            ' Totals are grouped by promotion and product group, reached through Products,
            ' ProductDept and ProductGroup. Products without a group show '-' and 'No Group'.
            ' TotalQty is the coupon count summed per price group, so the same number repeats on
            ' every product-group row of that promotion.
            SQLStr = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName, IF(pg.ProductGroupCode is NULL,'-',pg.ProductGroupCode) As ProductGroupCode,IF(pg.ProductGroupName is NULL,'No Group',pg.ProductGroupName) As ProductGroupName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount,aa.TotalNoCoupon As TotalQty from Summary_PromotionDiscountSummary a left outer join Products p ON a.ProductID=p.ProductID  left outer join  ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID  left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID  left outer join (select sum(TotalCoupon) As TotalNoCoupon,PriceGroupID from DummyPromotionCoupon group by PriceGroupID) aa ON  a.PromotionID=aa.PriceGroupID where 0=0 " & Condtion & " group by a.PromotionID,pg.ProductGroupCode,pg.ProductGroupName,b.PromotionPriceName  order by pg.ProductGroupCode,a.PromotionID"
        End If

        DateFrom = DateFrom & "<br>" & DateTimeUtil.CurrentDateTime
        ' Every branch has set SQLStr by this point, so PromotionData is always replaced.
        PromotionData = objDB.List(SQLStr, objCnn)


        DateFrom = DateFrom & "<br>" & DateTimeUtil.CurrentDateTime
        ' IF EXISTS makes this cleanup harmless for report types that never created the temporary
        ' table.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionCoupon", objCnn)
        ' The result is always the fixed text "Success"; the report data is passed back only
        ' through the ByRef tables.
        Return "Success"
    End Function

    Public Function ShopListReport(ByRef ShopData As DataTable, ByRef ShopIDList As String, ByVal SelIDList As String, ByVal StaffRoleID As Integer, ByVal StaffID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String
        ' The -999 and StaffRoleID arguments decide which shops appear; every returned row becomes
        ' one checkbox.
        ShopData = getInfo.GetProductLevelAccess(-999, StaffRoleID, objCnn)
        Dim strSearch As String
        Dim i As Integer

        Dim outputString As Text.StringBuilder = New System.Text.StringBuilder

        ' Wrapping the list in commas lets IndexOf match whole IDs only. For example "1,12"
        ' becomes ",1,12,", which contains ",12," but not ",2,".
        SelIDList = "," & SelIDList & ","
        Dim idstring As String
        strSearch = ""


        ' A selected ID of 0 pre-checks the "All Shops" box.
        If SelIDList.IndexOf(",0,") <> -1 Then
            strSearch = " checked"
        End If
        ' The "All Shops" option is shown only when the staff member can reach more than one shop.
        If ShopData.Rows.Count > 1 Then
            outputString = outputString.Append("<tr><td><input id=""chkListGroup_0"" type=""checkbox"" value=""0"" name=""ShopID""" & strSearch & "/><label for=""chkListGroup_0"">All Shops</label></td></tr>")
        End If
        For i = 0 To ShopData.Rows.Count - 1

            ' ShopIDList returns every accessible shop ID joined by commas, whatever was selected.
            ' If ShopData is empty, the loop never runs and the caller's value is left unchanged.
            If i = 0 Then
                ShopIDList = ShopData.Rows(i)("ProductLevelID").ToString()
            Else
                ShopIDList = ShopIDList & "," & ShopData.Rows(i)("ProductLevelID").ToString()
            End If

            idstring = "," & ShopData.Rows(i)("ProductLevelID").ToString & ","

            strSearch = ""

            If SelIDList.IndexOf(idstring) <> -1 Then
                strSearch = " checked"
            ElseIf ShopData.Rows.Count = 1 Then
                strSearch = " checked"
            End If
            ' Checkbox IDs start at 1 because chkListGroup_0 is the "All Shops" box. All boxes
            ' share the name ShopID, so the checked values post together as one list.
            outputString = outputString.Append("<tr><td><input id=""chkListGroup_" + (i + 1).ToString + """ type=""checkbox"" value=""" + ShopData.Rows(i)("ProductLevelID").ToString() + """ name=""ShopID""" + strSearch + "/><label for=""chkListGroup_" + (i + 1).ToString + """>" + ShopData.Rows(i)("ProductLevelName") + "</label></td></tr>")
        Next
        Dim strOut As String
        ' The list is wrapped in a fixed-size scrolling panel, so a long shop list scrolls instead
        ' of growing the page.
        strOut = "<div id=""panelShop"" style=""border-width:1px;border-style:solid;height:120px;width:250px;overflow:auto;"">"
        strOut = strOut & "<table>" & outputString.ToString & "</table></div>"
        Return strOut

    End Function

    ''' <summary>
    ''' Overload that fixes receiptSaleNonSaleType at 1 and otherwise forwards every argument
    ''' unchanged.
    ''' </summary>
    Public Function SaleReportByGroup(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByRef CCTypeList As DataTable, ByRef CCTypeData As DataTable, ByRef VoidData As DataTable, ByRef IncomeType As DataTable, ByRef IncomeData As DataTable, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal AllShopID As String, ByVal ReportOption As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return SaleReportByGroup(ColumnData, PayTypeList, PayTypeData, CCTypeList, CCTypeData, VoidData, IncomeType, IncomeData, ViewOption, 1, StartDate, EndDate, ShopID, AllShopID, ReportOption, TransactionID, ComputerID, LangID, objCnn)
    End Function

    Public Function SaleReportByGroup(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByRef CCTypeList As DataTable, ByRef CCTypeData As DataTable, ByRef VoidData As DataTable, ByRef IncomeType As DataTable, ByRef IncomeData As DataTable, ByVal ViewOption As Integer, ByVal receiptSaleNonSaleType As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal AllShopID As String, ByVal ReportOption As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' The group report passes False and 0 in the two positions that the zone overload below
        ' fills with True and zoneID.
        Return SaleReportByGroupOrZone(ColumnData, PayTypeList, PayTypeData, CCTypeList, CCTypeData, VoidData, IncomeType, IncomeData, ViewOption, receiptSaleNonSaleType, StartDate, EndDate, ShopID, AllShopID, ReportOption, TransactionID, ComputerID, False, 0, LangID, objCnn)
    End Function

    Public Function SaleReportByGroupZone(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByRef CCTypeList As DataTable, ByRef CCTypeData As DataTable, ByRef VoidData As DataTable, ByRef IncomeType As DataTable, ByRef IncomeData As DataTable, ByVal ViewOption As Integer, ByVal receiptSaleNonSaleType As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal zoneID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' The zone variant takes no AllShopID, report option, transaction or computer. It forwards
        ' "", 1, 0 and 0 for these, then True and the zoneID.
        Return SaleReportByGroupOrZone(ColumnData, PayTypeList, PayTypeData, CCTypeList, CCTypeData, VoidData, IncomeType, IncomeData, ViewOption, receiptSaleNonSaleType, StartDate, EndDate, ShopID, "", 1, 0, 0, True, zoneID, LangID, objCnn)
    End Function

End Class
