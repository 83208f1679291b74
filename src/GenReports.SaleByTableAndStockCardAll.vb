Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.GlobalFunctions
Imports pRoMiSeUtil.SQLListFront
Imports pRoMiSeUtil.pRoMiSeIcon
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports POSMySQL.CXMLPOSCommand
Imports CostingClass.pRoMiSeCosting
Imports POSMySQL.POSDBUtil
Imports POSDBSQLFront
Imports pRoMiSeProgramProperty
Imports POSMySQL.POSControl
Imports System.Text
Imports POSBackOfficeReport.GlobalFunctions

Partial Public Class GenReports

    ''' <summary>
    ''' GetListOfTableNo turns a from/to pair of table names into a comma-separated list of quoted,
    ''' escaped names for an SQL IN clause. A shared text prefix followed by a number is expanded
    ''' into every name in the numeric range.
    ''' </summary>
    Private Function GetListOfTableNo(ByVal objCnn As MySqlConnection, ByVal startTableName As String, ByVal endTableName As String) As String
        Dim i As Integer
        Dim startTableNumber As Integer
        Dim endTableNumber As Integer
        Dim startNonNumberText As String
        Dim endNonNumberText As String
        Dim tmpString As String
        Dim tmpResultString As String
        ' With one name blank, the result is just the other name, quoted. With both blank it is
        ' the empty string, which the caller treats as no table filter.
        If Trim(startTableName) = "" Or Trim(endTableName) = "" Then
            tmpResultString = ""
            If Trim(startTableName) <> "" Then
                tmpResultString = "'" & MySqlHelper.EscapeString(Trim(startTableName)) & "'"
            End If
            If Trim(endTableName) <> "" Then
                tmpResultString = "'" & MySqlHelper.EscapeString(Trim(endTableName)) & "'"
            End If
            Return tmpResultString
        Else
            ' The prefix is every character before the first digit, so A12 gives A, and a name
            ' made only of digits gives an empty prefix.
            startNonNumberText = ""
            For i = 0 To Len(startTableName) - 1
                If IsNumeric(startTableName(i)) Then Exit For
                startNonNumberText = startNonNumberText & startTableName(i)
            Next
            endNonNumberText = ""
            For i = 0 To Len(endTableName) - 1
                If IsNumeric(endTableName(i)) Then Exit For
                endNonNumberText = endNonNumberText & endTableName(i)
            Next
            ' The rest after the prefix must parse as a whole integer. A name such as A12B, or one
            ' with no digits, fails, and then only the two given names are returned, quoted.
            tmpString = Mid(startTableName, Len(startNonNumberText) + 1)
            If Not Integer.TryParse(tmpString, startTableNumber) Then Return "'" & MySqlHelper.EscapeString(Trim(startTableName)) & "', '" & MySqlHelper.EscapeString(Trim(endTableName)) & "'"
            tmpString = Mid(endTableName, Len(endNonNumberText) + 1)
            If Not Integer.TryParse(tmpString, endTableNumber) Then Return "'" & MySqlHelper.EscapeString(Trim(startTableName)) & "', '" & MySqlHelper.EscapeString(Trim(endTableName)) & "'"
            ' The bounds are swapped so that A10 to A3 runs from 3 to 10.
            If startTableNumber > endTableNumber Then
                i = startTableNumber
                startTableNumber = endTableNumber
                endTableNumber = i
            End If
            tmpResultString = ""
            ' Every number in the range is emitted with the start prefix, and again with the end
            ' prefix when the prefixes differ, so A1 to B3 yields 'A1', 'A2', 'A3', 'B1', 'B2',
            ' 'B3'.
            For i = startTableNumber To endTableNumber
                tmpResultString = tmpResultString & "'" & MySqlHelper.EscapeString(startNonNumberText) & CStr(i) & "', "
            Next
            If startNonNumberText <> endNonNumberText Then
                For i = startTableNumber To endTableNumber
                    tmpResultString = tmpResultString & "'" & MySqlHelper.EscapeString(endNonNumberText) & CStr(i) & "', "
                Next
            End If
            ' Dropping the last two characters removes the trailing comma and space left by the
            ' loops.
            If tmpResultString <> "" Then
                tmpResultString = Mid(tmpResultString, 1, Len(tmpResultString) - 2)
            Else
                tmpResultString = "-1"
            End If
            Return tmpResultString
        End If

    End Function

    ''' <summary>
    ''' SaleReportByTable fills a table named TableNameString with sales summed per product group
    ''' and per dining table. It returns the distinct tables, which become the report rows, through
    ''' ZoneTable, and the distinct product groups, which become its columns, through GroupTable.
    ''' GenOutputSaleByTable must be called afterwards with the same TableNameString, since it reads
    ''' that table and then drops it.
    ''' </summary>
    Public Function SaleReportByTable(ByRef outputString As String, ByRef ZoneTable As DataTable, ByRef GroupTable As DataTable, ByVal TableNameString As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal FromTableName As String, ByVal ToTableName As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim ExtraCriteria As String
        Dim StringTempSellDate As String
        Dim fieldSQL As String
        Dim objPropertyConfig As BackOfficeClass.Configuration.CPreferences
        Dim PropertyDatas As DataTable
        Dim StartTableNumber As String
        objPropertyConfig = New BackOfficeClass.Configuration.CPreferences
        PropertyDatas = objPropertyConfig.PropertyInfo(1, objCnn)
        Dim SQLString As String
        Dim LeftOnlySQLString As String
        Dim count As Integer
        ExtraCriteria = ""
        Dim StringTableNumber As String
        StringTempSellDate = ""
        SQLString = ""
        ' As in the promotion report, the shop ID is padded with zeros to four characters when
        ' ImportDataToCopyTable is 1.
        If PropertyDatas.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            StringTableNumber = ""
            For count = 1 To (4 - Len(ShopID.ToString))
                StringTableNumber = StringTableNumber & "0"
            Next
            StartTableNumber = StringTableNumber & ShopID.ToString
        Else
            StartTableNumber = ""
        End If
        ' The shop filter is kept in ExtraCriteria, which each sales query below appends. A ShopID
        ' of zero or less means all shops.
        If ShopID > 0 Then
            ExtraCriteria = ExtraCriteria & " AND a.ShopID IN (" & ShopID.ToString & ")"
            StringTempSellDate = StringTempSellDate & " AND ShopID IN (" & ShopID.ToString & ")"
            SQLString = SQLString & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        If StartDate <> "" And EndDate <> "" Then
            ExtraCriteria = ExtraCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' When both bounds are numeric, the filter is a numeric BETWEEN on TableNo. Otherwise,
        ' including when one bound is blank, the bounds go through GetListOfTableNo and filter on
        ' TableName, and an empty list adds no filter.
        If Trim(FromTableName) <> "" Or Trim(ToTableName) <> "" Then
            If IsNumeric(FromTableName) And IsNumeric(ToTableName) Then
                ExtraCriteria = ExtraCriteria & " AND (tb.TableNo BETWEEN " & FromTableName.ToString & " AND " & ToTableName.ToString & ")"
            Else
                StringTableNumber = GetListOfTableNo(objCnn, FromTableName, ToTableName)
                If StringTableNumber <> "" Then
                    ExtraCriteria = ExtraCriteria & " AND (tb.TableName IN (" & StringTableNumber & ")) "
                End If
            End If
        End If
        ' A copy of TableNo is built so that its text TableNumber can be compared as a number. The
        ' insert fills the copy by position, so TableNumber is cast into TableNo and its raw value
        ' lands in TableOrdering, which later sets the row order.
        Dim DummyTableName As String = TableNameString & "_TableNo"
        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyTableName, objCnn)
        ' TableID is the primary key of the copy, so a TableID repeated in TableNo would make the
        ' insert fail.
        objDB.sqlExecute("create table " & DummyTableName & " (TableID int, TableNo int, TableName varchar(200), ZoneID int, TableOrdering int NOT NULL Default '0', PRIMARY KEY  (`TableID`))", objCnn)
        LeftOnlySQLString = "SELECT TableID,CAST(TableNumber AS UNSIGNED INTEGER) AS TableNo,TableName,ZoneID,TableNumber FROM TableNo"
        objDB.sqlExecute("insert into " & DummyTableName & " " & LeftOnlySQLString, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString, objCnn)
        ' The report table is a regular table, not a temporary one, so it remains after this call
        ' and is visible to other connections until GenOutputSaleByTable drops it.
        objDB.sqlExecute("create table " & TableNameString & " (ProductGroupID int, ProductGroupName varchar(200), ProductGroupOrdering int, TableID int, TableNo int NOT NULL Default '0', TableName varchar(200), TableOrdering int, ZoneID int, ZoneName varchar(200), SalePrice decimal(18,4))", objCnn)
        ' The first part sums SalePrice from the discount detail per product group and table, for
        ' lines of completed, receipted transactions, skipping product set types -1, -3, 14 and
        ' 16. The left joins let sales with no matching table fall under TableID 0 with an empty
        ' name.
        fieldSQL = "select pg.ProductGroupID,pg.ProductGroupName,pg.ProductGroupOrdering,If(tb.TableID is NULL,0,tb.TableID) AS TableID, If (tb.TableNo is NULL,0,tb.TableNo) as TableNo,If (tb.TableName IS NULL,'',tb.TableName) as TableName ,tb.TableOrdering,tz.ZoneID,tz.ZoneName,  SUM(c.SalePrice) AS SalePrice from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID  inner join products p ON b.ProductID=p.ProductID inner join productdept pd ON p.ProductDeptID=pd.ProductDeptID  inner join productgroup pg ON pd.ProductGroupID=pg.ProductGroupID  left outer join " & DummyTableName & " tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID Where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 "
        SQLString = fieldSQL & ExtraCriteria & " GROUP BY pg.ProductGroupID,pg.ProductGroupName,tz.ZoneID,tz.ZoneName,tb.TableID,tb.TableNo,tb.TableName,tb.TableOrdering "
        ' The second part gathers lines with ProductID 0 under a pseudo group 0 named '-' with
        ' ordering -1, so that it sorts as the first column. UNION drops rows repeated exactly
        ' across the two parts.
        SQLString = SQLString & " UNION select 0 AS ProductGroupID,'-' AS ProductGroupName,-1 AS ProductGroupOrdering,If(tb.TableID is NULL,0,tb.TableID) AS TableID,  IF (tb.TableNo IS NULL,0,tb.TableNo) as TableNo, IF (tb.TableName IS NULL, '', tb.TableName) as TableName,  tb.TableOrdering,tz.ZoneID,tz.ZoneName, SUM(c.SalePrice) AS SalePrice from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID  left outer join " & DummyTableName & " tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID Where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 AND b.ProductID=0 "
        SQLString = SQLString & ExtraCriteria & " GROUP BY tz.ZoneID,tz.ZoneName,tb.TableID,tb.TableNo,tb.TableName,tb.TableOrdering"
        objDB.sqlExecute("insert into " & TableNameString & " " & SQLString, objCnn)
        ' GroupTable is ordered by ProductGroupOrdering and fixes the column order; ZoneTable is
        ' ordered by TableOrdering and fixes the row order. The count(*) columns only give group
        ' sizes.
        GroupTable = objDB.List("select ProductGroupID,ProductGroupName,count(*) from " & TableNameString & " group by ProductGroupID,ProductGroupName order by ProductGroupOrdering", objCnn)
        ZoneTable = objDB.List("select TableID,TableNo,TableName,TableOrdering,ZoneID,ZoneName,count(*) from " & TableNameString & " group by TableID,TableNo,TableName,TableOrdering,ZoneID,ZoneName order by TableOrdering", objCnn)
        ' Only the table copy is dropped here; TableNameString is kept for GenOutputSaleByTable.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyTableName, objCnn)
    End Function

    ''' <summary>
    ''' GenOutputSaleByTable appends HTML header cells to TableHeaderString and rows to
    ''' outputString. It writes one row per ZoneTable entry and one amount column per GroupTable
    ''' entry, each row with its own subtotal, then a closing summary row of column totals.
    ''' </summary>
    Public Function GenOutputSaleByTable(ByRef outputString As String, ByRef TableHeaderString As String, ByVal TableNameString As String, ByVal ZoneTable As DataTable, ByVal GroupTable As DataTable, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim FormatDataObject As DataTable
        Dim dtData As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim SubTotal As Double
        Dim ArrayOfSummary() As Double
        ' The culture and accounting format read from FormatObject are used to format each amount
        ' below.
        FormatDataObject = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim dicNFI As New System.Globalization.CultureInfo(FormatObject.CultureString)
        TableHeaderString = TableHeaderString & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>Table Name</td>"
        TableHeaderString = TableHeaderString & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>Zone Name</td>"
        ' Header columns are emitted in GroupTable order, and the data loop below follows the same
        ' order so that values line up under their headers.
        For i = 0 To GroupTable.Rows.Count - 1
            TableHeaderString = TableHeaderString + "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GroupTable.Rows(i).Item("ProductGroupName") & "</td>"
        Next
        TableHeaderString = TableHeaderString + "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>Sub Total</td>"

        'Fill Data
        SubTotal = 0
        ' ArrayOfSummary holds one running column total per product group, indexed the same way as
        ' GroupTable. With no groups it is an empty array.
        ReDim ArrayOfSummary(0 To GroupTable.Rows.Count - 1)
        ' SubTotal is reset for each table row so that it holds only that row's total.
        For i = 0 To ZoneTable.Rows.Count - 1
            SubTotal = 0
            outputString = outputString & "<tr>"
            If Not IsDBNull(ZoneTable.Rows(i).Item("TableName")) Then
                outputString = outputString & "<td class=""smallText"" align=""left"">" & ZoneTable.Rows(i).Item("TableName") & "</td>"
            Else
                outputString = outputString & "<td class=""smallText"" align=""left"">-</td>"
            End If
            If Not IsDBNull(ZoneTable.Rows(i).Item("ZoneName")) Then
                outputString = outputString & "<td class=""smallText"" align=""left"">" & ZoneTable.Rows(i).Item("ZoneName") & "</td>"
            Else
                outputString = outputString & "<td class=""smallText"" align=""left"">-</td>"
            End If
            For j = 0 To GroupTable.Rows.Count - 1
                ' One query per cell looks up the sum for this table and group, and the first
                ' matching row is used. The number of queries is the table count times the group
                ' count.
                dtData = objDB.List("select * from " & TableNameString & " where TableID=" & ZoneTable.Rows(i).Item("TableID").ToString & " AND ProductGroupID=" & GroupTable.Rows(j).Item("ProductGroupID").ToString, objCnn)
                If dtData.Rows.Count > 0 Then
                    outputString = outputString & "<td class=""smallText"" align=""right"">" & CDbl(dtData.Rows(0).Item("SalePrice")).ToString(FormatObject.AccountingFormat, dicNFI) & "</td>"
                    ' The amount is added to both the row subtotal and the column total; for
                    ' example, 120 and 80 in one row give a subtotal of 200.
                    SubTotal = SubTotal + dtData.Rows(0).Item("SalePrice")

                    ArrayOfSummary(j) = ArrayOfSummary(j) + dtData.Rows(0).Item("SalePrice")
                Else
                    ' A table with no sales in a group shows a dash and adds nothing to either
                    ' total.
                    outputString = outputString & "<td class=""smallText"" align=""right"">-</td>"
                End If
            Next
            outputString = outputString + "<td class=""smallText"" align=""right"" bgColor=""" & GrayBGColor & """>" & CDbl(SubTotal).ToString(FormatObject.AccountingFormat, dicNFI) & "</td>"
            outputString = outputString & "</tr>"
        Next
        'Sumary the column
        outputString = outputString & "<tr bgColor=""" & GrayBGColor & """>"
        ' The summary label spans the table name and zone name columns.
        outputString = outputString & "<td class=""smallText"" align=""right"" colspan=""2"">Summary</td>"
        ' The grand total is rebuilt by adding up the column totals, so it equals the sum of all
        ' row subtotals.
        SubTotal = 0
        For i = 0 To GroupTable.Rows.Count - 1
            outputString = outputString & "<td class=""smallText"" align=""right"">" & CDbl(ArrayOfSummary(i)).ToString(FormatObject.AccountingFormat, dicNFI) & "</td>"
            SubTotal = SubTotal + ArrayOfSummary(i)
        Next
        outputString = outputString + "<td class=""smallText"" align=""right"">" & CDbl(SubTotal).ToString(FormatObject.AccountingFormat, dicNFI) & "</td>"
        outputString = outputString & "</tr>"

        ' The report table built by SaleReportByTable is dropped here, so each build can be
        ' rendered only once.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString, objCnn)
    End Function

    ''' <summary>
    ''' This overload applies no material group filter, because it passes an empty group list.
    ''' </summary>
    Public Function StockCardAllReport(ByRef dtTable As DataTable, ByVal TableNameString As String, ByVal ShopData As DataTable, _
                                       ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, _
                                       ByVal objCnn As MySqlConnection) As String
        Return StockCardAllReport(dtTable, TableNameString, ShopData, SelMonth, SelYear, "", OrderParam, objCnn)

    End Function

    ''' <summary>
    ''' StockCardAllReport builds, for one month, a table with a row per material and one quantity
    ''' column per shop, filled from stock documents, and returns it through dtTable. It works
    ''' through three regular tables named from TableNameString: _Std holds standard cost, the base
    ''' name holds per-shop movement totals, and _Dummy holds the final layout.
    ''' </summary>
    Public Function StockCardAllReport(ByRef dtTable As DataTable, ByVal TableNameString As String, ByVal ShopData As DataTable, _
                                       ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal selMaterialGroupID As String, _
                                       ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As String

        Dim dtMaterialQty As DataTable
        Dim i As Integer
        Dim DateQuery As String
        Dim DataOfShopInTable As DataTable
        Dim Month1 As Integer
        Dim Month2 As Integer
        Dim Year1 As Integer
        Dim Year2 As Integer
        Dim CurentDate1 As String


        ' Month2 and Year2 name the month after the selected one; month 12 rolls over to month 1
        ' of the next year.
        If SelMonth = 12 Then
            Month1 = SelMonth
            Month2 = 1
            Year1 = SelYear
            Year2 = SelYear + 1
        Else
            Month1 = SelMonth
            Month2 = SelMonth + 1
            Year1 = SelYear
            Year2 = SelYear
        End If
        CurentDate1 = DateTimeUtil.FormatDate("1", CStr(Month1), CStr(Year1))
        DateQuery = DateTimeUtil.FormatDate("1", CStr(Month2), CStr(Year2))
        DataOfShopInTable = objDB.List("select * from Property", objCnn)

        Dim SQLString As String
        Dim TmpTableStd As String = TableNameString & "_Std"

        Dim StrTime As String
        Dim ProcessName As String = "StockCardAllReport Start"
        ProcessName = ""
        ' ProcessName records the current step so that the error log shows where a failure
        ' happened.
        Try
            ProcessName = "Create Material Standard Cost"
            ' Standard cost for the month is built into the _Std table using the first ShopData
            ' row's ProductLevelID, so ShopData must hold at least one row.
            CostInfo.MaterialStdCost(TmpTableStd, SelMonth, SelYear, ShopData.Rows(0).Item("ProductLevelID"), objCnn)
            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime
            Dim tbPLVL As New DataTable
            Dim strCalCostType As Integer = 0
            tbPLVL = objDB.List("select CalculateCostType,count(*) from ProductLevel where Deleted=0 group by CalculateCostType", objCnn)
            For RowIndex As Integer = 0 To tbPLVL.Rows.Count - 1
                strCalCostType = tbPLVL.Rows(RowIndex).Item("CalculateCostType")
            Next

            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime

            ' selMaterialGroupID is spliced into an IN list, so it must be either empty or a
            ' comma-separated list of group IDs.
            Dim strCriteria As String
            If selMaterialGroupID = "" Then
                strCriteria = " "
            Else
                strCriteria = " AND mg.MaterialGroupID IN (" & selMaterialGroupID & ") "
            End If

            Dim tbTmpMVL As String = ""
            ' Quantity is summed per shop and material for documents with status 2 dated in the
            ' selected month; each detail row adds MovementInStock times UnitSmallAmount, so a
            ' movement of -1 with 12 small units contributes -12. DocCount counts the detail rows
            ' summed. PricePerUnit is NULL when the material has no _Std row.
            tbTmpMVL = " select sum(dt.MovementInStock*b.UnitSmallAmount) AS Qty, " & _
                        "Count(*) as DocCount, " & _
                        "a.ProductLevelID,m.MaterialID,std.PricePerUnit " & _
                        " FROM Document a inner join DocDetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID " & _
                        " inner join documenttype dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ProductLevelID=dt.ShopID " & _
                        " inner join materials m ON b.ProductID=m.MaterialID " & _
                        " inner join MaterialDept md ON m.MaterialDeptID = md.MaterialDeptID " & _
                        " inner join MaterialGroup mg ON md.MaterialGroupID = mg.MaterialGroupID " & _
                        " left outer join " & TmpTableStd & " std ON m.MaterialID=std.MaterialID " & _
                        " where a.DocumentStatus=2 AND dt.LangID=1 AND dt.MovementInStock <> 0 AND b.UnitSmallAmount <> 0 AND " & _
                        " MONTH(a.DocumentDate)=" & SelMonth.ToString & " AND YEAR(a.DocumentDate)=" & SelYear.ToString & _
                         strCriteria & _
                        " group by a.ProductLevelID,m.MaterialID, std.PricePerUnit"
            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime
            ProcessName = "Create Temp Table " & TableNameString
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString, objCnn)
            ' This table and the _Dummy table are regular tables, so concurrent reports need
            ' different TableNameString values.
            objDB.sqlExecute("create table " & TableNameString & " (Qty decimal(18,4), DocCount int, ProductLevelID int, MaterialID int, PricePerUnit decimal(18,6))", objCnn)
            ' tbTmpMVL starts with a space, which separates the table name from its select.
            objDB.sqlExecute("insert into " & TableNameString & tbTmpMVL, objCnn)
            ' The index covers ProductLevelID and MaterialID, the columns that the read below
            ' filters and sorts on.
            objDB.sqlExecute("ALTER TABLE " & TableNameString & " ADD INDEX OrderingIndex (ProductLevelID,MaterialID);", objCnn)

            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime

            Dim strSelect As String = "a.MaterialID,a.MaterialCode,a.MaterialName"
            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime
            ' One Qty column is added per shop, named after its ProductLevelID, so shops 1 and 3
            ' give Qty1 and Qty3. The same IDs build a list for the IN filter below, closed with a
            ' 0 so that it never ends with a comma.
            Dim strCreateDummyTatble As String = "MaterialID int, MaterialCode varchar(100), MaterialName varchar(200), MaterialGroupID int, MaterialGroupCode varchar(100), MaterialGroupName varchar(200), PricePerUnit decimal(18,6), UnitSmallID int, UnitSmallName varchar(50)"
            Dim strProductLevelIDFromPOS As String = ""
            For i = 0 To ShopData.Rows.Count - 1
                strCreateDummyTatble = strCreateDummyTatble & ",Qty" & ShopData.Rows(i).Item("ProductLevelID").ToString & " decimal(18,4)"
                strProductLevelIDFromPOS = strProductLevelIDFromPOS & ShopData.Rows(i).Item("ProductLevelID") & ", "
            Next
            strProductLevelIDFromPOS = strProductLevelIDFromPOS & "0"
            strCreateDummyTatble = strCreateDummyTatble & ", DocCount int "
            ProcessName = "Create Temp Table " & TableNameString & "_Dummy"
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString & "_Dummy", objCnn)
            SQLString = "create table " & TableNameString & "_Dummy (" & strCreateDummyTatble & ")"
            objDB.sqlExecute(SQLString, objCnn)

            If selMaterialGroupID = "" Then
                strCriteria = " "
            Else
                strCriteria = " AND mg.MaterialGroupID IN (" & selMaterialGroupID & ") "
            End If

            ' Every material in the selected groups gets one row. Unit cost is TotalPrice over
            ' TotalAmount from _Std, such as 500 / 20 = 25. It is 0 when TotalAmount is 0 or the
            ' material has no _Std row, since the NULL comparison then takes the else branch. Qty
            ' and DocCount stay NULL until the updates below.
            SQLString = "insert into " & TableNameString & "_Dummy " & _
                        "(MaterialID,MaterialCode,MaterialName,MaterialGroupID,MaterialGroupCode,MaterialGroupName,PricePerUnit,UnitSmallID,UnitSmallName) " & _
                        " select m.MaterialID,m.MaterialCode,m.MaterialName,mg.MaterialGroupID," & _
                        "mg.MaterialGroupCode,mg.MaterialGroupName, " & _
                        " IF(std.TotalAmount<>0,std.TotalPrice/std.TotalAmount,0) As PricePerUnit," & _
                        "m.UnitSmallID,b.UnitSmallName from Materials m left outer join " & TmpTableStd & " std ON m.MaterialID=std.MaterialID " & _
                        "left outer join  MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID " & _
                        " left outer join UnitSmall b ON m.UnitSmallID=b.UnitSmallID Where 0=0 " & strCriteria
            objDB.sqlExecute(SQLString, objCnn)
            ' Only movement rows of the listed shops are read, sorted by material. AlreadyProcess
            ' starts at 0 on each row so the loop can mark the rows it has handled.
            SQLString = "Select t.*, 0 as AlreadyProcess From " & TableNameString & " t Where t.ProductLevelID IN (" & strProductLevelIDFromPOS & ") " & _
                         " Order By MaterialID, ProductLevelID "
            dtMaterialQty = objDB.List(SQLString, objCnn)
            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime
            ' With autocommit off, the per-material updates run as one transaction, which MySQL
            ' commits when autocommit is switched back on.
            objDB.sqlExecute("SET AUTOCOMMIT=0", objCnn)
            Dim intDocCount As Integer
            Dim arrRows() As DataRow
            Dim strUpdString As String
            Dim xString As String
            For ResultIndex As Integer = 0 To dtMaterialQty.Rows.Count - 1
                ' The first unhandled row of a material triggers a single update covering all of
                ' that material's shops. All of its rows are marked handled, so later rows of the
                ' same material are skipped.
                If dtMaterialQty.Rows(ResultIndex).Item("AlreadyProcess") = 0 Then
                    intDocCount = 0
                    arrRows = dtMaterialQty.Select("MaterialID = " & dtMaterialQty.Rows(ResultIndex).Item("MaterialID"))
                    Dim strAppendQty As New System.Text.StringBuilder
                    For i = 0 To arrRows.Length - 1
                        strUpdString = ", Qty" & arrRows(i).Item("ProductLevelID") & " = " & arrRows(i).Item("Qty")
                        strAppendQty.Append(strUpdString)
                        intDocCount += arrRows(i).Item("DocCount")
                        arrRows(i).Item("AlreadyProcess") = 1
                    Next
                    xString = strAppendQty.ToString
                    ' For material 7 with shop 1 quantity 10 from 2 lines and shop 3 quantity -4
                    ' from 1 line, the statement sets DocCount = 3, Qty1 = 10, Qty3 = -4 where
                    ' MaterialID is 7.
                    SQLString = "Update " & TableNameString & "_Dummy " & _
                                "SET DocCount = " & CStr(intDocCount) & xString & _
                                " Where MaterialID =" & dtMaterialQty.Rows(ResultIndex).Item("MaterialID")
                    objDB.sqlExecute(SQLString, objCnn)
                End If
            Next
            objDB.sqlExecute("SET AUTOCOMMIT=1", objCnn)
            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime
            ' Materials without a group are dropped here. OrderParam is used as the ORDER BY text,
            ' so it must be a valid column list of the _Dummy table.
            SQLString = " select * from " & TableNameString & "_Dummy a where MaterialGroupID is not NULL Order By " & OrderParam
            dtTable = objDB.List(SQLString, objCnn)
            StrTime = StrTime & "<br>" & DateTimeUtil.CurrentDateTime
            ProcessName = SQLString
            'Delete Temp Table
            ProcessName = "Drop All Temp Table "
            ' The work tables are dropped only after the result has been read into dtTable.
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString, objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString & "_Dummy", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString & "_Std", objCnn)
        Catch ex As Exception
            ' On failure, the step and the exception are logged and autocommit is restored, which
            ' also commits any updates already made. The exception is then rethrown to the caller.
            ProcessName = "StockCardAllReport Failed : " & ProcessName & " : " & ex.ToString
            POSUtilSQL.InsertErrorDetail(objDB, objCnn, ProcessName)
            objDB.sqlExecute("SET AUTOCOMMIT=1", objCnn)
            Throw ex
        End Try

        ProcessName = "StockCardAllReport Finish"
        ' An empty string is returned on success; the data reaches the caller through dtTable.
        Return ""

    End Function

End Class
