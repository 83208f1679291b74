Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl

Partial Public Class ReportV6
#Region "Report Calculation Class"
#End Region

#Region "Product Report"


    ''' <summary>
    ''' Fills dtTable by reference with type-10, status-2 document lines dated in the month after
    ''' the selected one. Each line is priced from a standard cost table that is built for the
    ''' selected month and dropped afterwards.
    ''' </summary>
    Public Function EndingStockReport(ByRef dtTable As DataTable, ByVal TableNameString As String, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal OrderingIndex As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim strSQL As String
        Dim PeriodTitle As String

        Dim oldfromdate, fromdate As String
        Dim oldFromMonth, FromMonth As Integer
        Dim oldFromYear, FromYear As Integer
        Dim FieldName As String, TableName As String
        Dim WhereX As String = ""

        ' Moves to the following month. For example, SelMonth 12 of year Y gives FromMonth 1 of
        ' Y+1, and SelMonth 5 gives 6 of the same year. The old values always keep the selected
        ' month and year.
        If SelMonth = 12 Then
            oldFromMonth = SelMonth
            FromMonth = 1

            oldFromYear = SelYear
            FromYear = SelYear + 1
        Else
            oldFromMonth = SelMonth
            FromMonth = SelMonth + 1

            oldFromYear = SelYear
            FromYear = SelYear
        End If

        oldfromdate = DateTimeUtil.FormatDate(1, oldFromMonth, oldFromYear)
        fromdate = DateTimeUtil.FormatDate(1, FromMonth, FromYear)

        ' By default the grouping columns are material groups. An OrderingIndex above 1 swaps in
        ' material account columns aliased to the same names and adds their join, so the output
        ' columns keep identical names.
        FieldName = "mg.MaterialGroupID,mg.MaterialGroupCode,mg.MaterialGroupName"
        TableName = ""
        If OrderingIndex > 1 Then
            FieldName = "m.MaterialAccountID As MaterialGroupID,MaterialAccountCode As MaterialGroupCode,MaterialAccountName As MaterialGroupName"
            TableName = " left outer join MaterialAccountData ac ON m.MaterialAccountID=ac.MaterialAccountID"
        End If

        ' A ShopID of 0 or less adds no product-level filter.
        If ShopID > 0 Then
            WhereX = WhereX & " AND a.ProductLevelID=" & ShopID.ToString
        End If

        'Create Cost for Document
        Dim objcostTable As String = TableNameString & "_Std"

        ' The cost table must be filled before the query below joins it as std, since every price
        ' comes from its TotalPrice/TotalAmount.
        CostInfo.MaterialStdCost(objcostTable, SelMonth, SelYear, ShopID, objCnn)

        Dim headertitle As String = ""
        headertitle = headertitle & "<br>" & DateTimeUtil.CurrentDateTime
        ' The default unit setting for document type 7 (aaa) overrides the line's own UnitRatio.
        ' For example, TotalPrice 500 and TotalAmount 100 with ratio 12 give CalPricePerUnit 60,
        ' and UnitSmallAmount 30 gives ProductNetPrice 150. OrderParam is appended verbatim.
        strSQL = " select " & FieldName & ",IF(aaa.UnitSmallRatio is not NULL,(aaa.UnitSmallRatio*std.TotalPrice)/std.TotalAmount,(c.UnitSmallRatio*std.TotalPrice)/std.TotalAmount) As CalPricePerUnit, b.ProductPricePerUnit,IF(aaa.UnitLargeName is not NULL, aaa.UnitLargeName, UnitName) As UnitName,ProductAmount,MaterialCode,MaterialName,IF(aaa.UnitSmallRatio is not NULL,(b.UnitSmallAmount*std.TotalPrice/std.TotalAmount),(b.UnitSmallAmount*std.TotalPrice/std.TotalAmount)) As ProductNetPrice,b.UnitSmallAmount,IF(aaa.UnitSmallRatio is not NULL,aaa.UnitSmallRatio,c.UnitSmallRatio) As UnitSmallRatio FROM Document a left outer join DocDetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID left outer join documenttype dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ProductLevelID=dt.ShopID left outer join materials m ON b.ProductID=m.MaterialID left outer join ProductLevel pl ON a.ProductLevelID=pl.ProductLevelID left outer join MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID left outer join " & objcostTable & " std ON m.MaterialID=std.MaterialID left outer join UnitRatio c ON b.UnitID=c.UnitLargeID and b.ProductUnit=c.UnitSmallID left outer join (select MaterialID,ur.UnitLargeID,mu.UnitSmallID,UnitSmallRatio,ul.UnitLargeName from materialdocumenttypeunitsetting mu, UnitRatio ur, UnitLarge ul where mu.SelectUnitLargeID=ur.UnitLargeID AND mu.UnitSmallID=ur.UnitSmallID AND ur.UnitLargeID=ul.UnitLargeID AND mu.DocumentTypeID=7 AND IsDefault=1) aaa ON m.MaterialID=aaa.MaterialID  " & TableName & " where a.DocumentStatus=2 AND dt.LangID=1 AND a.DocumentTypeID=10 AND b.UnitSmallAmount<>0 AND MONTH(a.DocumentDate)=" & FromMonth.ToString & " AND YEAR(a.DocumentDate)=" & FromYear.ToString & WhereX & " order by " & OrderParam
        dtTable = objDB.List(strSQL, objCnn)


        ' Removes the per-run cost table so a later call using the same name rebuilds it.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & objcostTable, objCnn)
        Return PeriodTitle

    End Function
#End Region

    ''' <summary>
    ''' Masks every character except the last four with x, putting a dash after each group of four.
    ''' A 16-character number gives "xxxx-xxxx-xxxx-" followed by its last four characters. Inputs
    ''' of four characters or fewer come back unchanged.
    ''' </summary>
    Public Shared Function DisplayCreditCardNumberInReport(ByVal CCNumber As String) As String
        Const CharPerGroup As Integer = 4
        Dim CCLength As Integer
        Dim CCResponse As String

        Dim i As Integer

        CCResponse = CCNumber
        CCLength = Len(CCResponse)
        If CCLength <= CharPerGroup Then Return CCNumber

        CCResponse = ""

        ' Runs CCLength-4 times, one x per masked character. For example, a 5-character input
        ' gives "x-" plus its last four.
        For i = 0 To CCLength - 5
            If (i Mod 4 = 0) And (i <> 0) Then CCResponse = CCResponse & "-"
            CCResponse = CCResponse & "x"
        Next

        CCResponse = CCResponse & "-" & Mid(CCNumber, CCLength - 3)

        Return CCResponse
    End Function

    Private Enum SaleReportProcessType
        NormalSaleReport
        GreyHound_SaleByProduct
    End Enum


End Class
