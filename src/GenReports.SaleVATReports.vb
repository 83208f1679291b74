Imports System.Data.SqlClient
Imports POSMySQL.POSControl
Imports POSBackOfficeReport
Imports BackOfficeClass
Imports CostingClass
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json
Imports POSDBSQLFront

Partial Public Class GenReports

    ''' <summary>
    ''' Returns receipt VAT totals together with the first and last receipt number of each group.
    ''' The grouping depends on two things. When FrontSystemType is 1, groups are also split by
    ''' closing computer and carry its RegistrationNumber; otherwise RegistrationNumber is an empty
    ''' string. A positive ShopID gives one row per sale date; otherwise there is one row per shop
    ''' (and computer) for the whole range. dtVoidReceipt is always replaced: it lists the receipts
    ''' with statuses 5 and 8, or is an empty table.
    ''' </summary>
    Function SaleVATReports(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, _
                            ByVal LangID As Integer, ByVal ViewOption As Integer, _
                           ByVal staffRoleID As Integer, ByVal notIncludeTransactionHasFullTax As Boolean, _
                           ByVal isIncludeDisplayVoidReceipt As Boolean, ByRef dtVoidReceipt As DataTable, _
                           ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim tblName = "", zCriteria2 As String
        Dim strSQL As String, strSQLPlusVoid As String = ""
        Dim objConfiguration As New BackOfficeClass.Configuration.CPreferences
        ' The first preferences row controls two choices: whether the queries read a per-shop copy
        ' of OrderTransaction, and which grouping the queries use below.
        Dim dtPref = objConfiguration.PropertyInfo(1, objCnn)
        If dtPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim startTblCode As String = "", i As Integer
            ' The table suffix is the shop ID left-padded with zeros to four characters. For
            ' example, ShopID 7 gives "0007", so the queries read OrderTransaction0007. IDs with
            ' four or more digits get no padding because the loop runs zero times.
            For i = 1 To 4 - Len(ShopID.ToString)
                startTblCode = startTblCode + "0"
            Next
            tblName = startTblCode + ShopID.ToString
        Else
            tblName = ""
        End If
        Dim zCriteria As String
        Dim i3 As Integer, dtProductLevel As DataTable
        Dim zCriteria3 As String, zCriteria4 As String
        zCriteria = "-1" ' Cater for hidden shop (prevent NULL checking)
        ' If the staff role can access no shops, zCriteria stays "-1" and every query filters on
        ' that single value.
        If ShopID > 0 Then
            zCriteria = ShopID.ToString
        Else
            'Get Product Level
            dtProductLevel = getInfo.GetProductLevelAccess(-999, staffRoleID, objCnn)
            ' Builds a comma list of the shops the staff role may access, then Mid removes the
            ' trailing ", ". For example, IDs 3 and 9 give "3, 9, ", which becomes "3, 9".
            If dtProductLevel.Rows.Count > 0 Then
                zCriteria = ""
                For i3 = 0 To dtProductLevel.Rows.Count - 1
                    zCriteria = zCriteria & dtProductLevel.Rows(i3)("ProductLevelID") & ", "
                Next
                zCriteria = Mid(zCriteria, 1, Len(zCriteria) - 2)
            End If
        End If
        ' The shop filter is built in two forms: one for tables aliased a and one for an unaliased
        ' table filtered on PayDate. The queries below append zCriteria2.
        zCriteria2 = " AND a.ShopID IN (" & zCriteria & ")"
        zCriteria3 = " AND ShopID IN (" & zCriteria & ")"
        zCriteria4 = " AND a.ShopID IN (" & zCriteria & ")"

        ' The date filter is added only when both bounds are given. It is half-open and uses the
        ' caller's literals unchanged.
        If (StartDate <> "" And EndDate <> "") Then
            zCriteria2 = zCriteria2 & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            zCriteria3 = zCriteria3 & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            zCriteria4 = zCriteria4 & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' zInClause holds the statuses fetched by the void-receipt queries.
        Dim zInClause As String = "8, 5"
        ' The DocType filter is appended after the shop and date filters, so every query that uses
        ' zCriteria2 carries it, even queries that repeat the test themselves.
        zCriteria2 = zCriteria2 & " AND a.DocType IN (4,8)"

        Dim strOderBy As String = " a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        Dim strSQLVoid As String = ""
        Dim strSQLINNER As String, strSQLWHERE As String
        ' To exclude full-tax transactions, the left join to links with FullTaxStatus 2 plus the
        ' IS NULL test keep only transactions that have no such link. Otherwise both parts are
        ' single spaces, so the SQL around them still has spacing.
        If notIncludeTransactionHasFullTax = False Then
            strSQLINNER = " "
            strSQLWHERE = " "
        Else
            strSQLINNER = " LEFT OUTER JOIN OrderFullTaxInvoiceLink ol ON a.TransactionID = ol.TransactionID AND a.ComputerID = ol.ComputerID AND  ol.FullTaxStatus = 2 "
            strSQLWHERE = " AND ol.FullTaxStatus IS NULL "
        End If



        'Create Dummy Table
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyMinMaxTran", objCnn)
        ' DummyMinMaxTran is a temporary table, so only this connection sees it. For each shop,
        ' sale date and, in this branch, closing computer, it holds the lowest and highest receipt
        ' ID, month and year. Each minimum and maximum is taken on its own column. For example,
        ' receipts (ID 10, month 2) and (ID 3, month 3) give MinID 3 and MinMonth 2.
        If dtPref.Rows(0)("FrontSystemType") = 1 Then
            objDB.sqlExecute("create temporary table DummyMinMaxTran (ShopID int, ShopCode varchar(100), ShopName varchar(200), SaleDate date,ComputerID int, MinID int, MinMonth int, MinYear int, MaxID int, MaxMonth int, MaxYear int)", objCnn)
            strSQL = "select a.ShopID, pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " & _
                            " a.SaleDate,a.CloseComputerID,MIN(a.ReceiptID) AS ReceiptID,MIN(a.ReceiptMonth) AS ReceiptMonth, MIN(a.ReceiptYear) AS ReceiptYear," & _
                            "MAX(a.ReceiptID) AS MaxReceiptID, " & _
                            " MAX(a.ReceiptMonth) AS MaxReceiptMonth,MAX(a.ReceiptYear) AS MaxReceiptYear" & _
                            " From OrderTransaction" & tblName & _
                            " a, ProductLevel pl WHERE a.ReceiptID > 0 AND a.DocType IN (4,8) AND a.ShopID = pl.ProductLevelID " & zCriteria2 & _
                            " group by a.ShopID, pl.ProductLevelCode, pl.ProductLevelName, a.SaleDate,a.CloseComputerID "
            ' The select's column order must match the temporary table's definition;
            ' CloseComputerID fills the ComputerID column.
            objDB.sqlExecute("insert into DummyMinMaxTran " & strSQL, objCnn)


            ' This gives one row per shop, computer and date. LinkRef is
            ' "shop:computer:day:month:year", so shop 5 and computer 2 on day 14 of month 3 give a
            ' key starting "5:2:14:3:". The void query below builds the same key so its rows can
            ' be matched to a summary row. Only status 2 is summed into the VAT columns.
            If ShopID > 0 Then
                strSQL = "select a.ShopID, a.SaleDate, Day(a.SaleDate) as SaleDay, Month(a.SaleDate) as SaleMonth, Year(a.SaleDate) as SaleYear, " & _
                "CAST(Concat(a.ShopID, ':', a.CloseComputerID, ':', Day(a.SaleDate), ':', Month(a.SaleDate), ':', Year(a.SaleDate)) AS CHAR) as LinkRef, a.CloseComputerID AS ComputerID,t.RegistrationNumber,MinID AS ReceiptID,MinMonth AS ReceiptMonth,MinYear AS ReceiptYear," &
                "MaxID AS MaxReceiptID,MaxMonth AS MaxReceiptMonth,MaxYear AS MaxReceiptYear,DocumentTypeHeader, SUM(a.TransactionVatable) AS TransactionVatable,SUM(a.TransactionVAT) AS TransactionVAT" & _
                " from ordertransaction" & tblName & " a" & _
                " inner join DummyMinMaxTran e ON " & _
                " a.SaleDate=e.SaleDate AND a.CloseComputerID=e.ComputerID AND a.ShopID = e.ShopID" & _
                " inner join ComputerName t ON a.CloseComputerID=t.ComputerID" & _
                " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & strSQLINNER & _
                "where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.DocType IN (4,8) AND dt.LangID=" & LangID.ToString & zCriteria2 & strSQLWHERE & _
                " group by a.ShopID, a.SaleDate,a.CloseComputerID,t.RegistrationNumber, Day(a.SaleDate), Month(a.SaleDate), Year(a.SaleDate) " & _
                "Order By a.ShopID, a.CloseComputerID,a.SaleDate, t.RegistrationNumber "

                ' LangID reaches this query through the @p0 parameter, passed as the third
                ' argument of objDB.List. The DocumentType match also requires dt.ShopID = 0.
                strSQLPlusVoid = "Select a.ShopID, a.SaleDate, Day(a.SaleDate) as SaleDay, Month(a.SaleDate) as SaleMonth, Year(a.SaleDate) as SaleYear, " & _
                "CAST(Concat(a.ShopID, ':', a.CloseComputerID, ':', Day(a.SaleDate), ':', Month(a.SaleDate), ':', Year(a.SaleDate)) AS CHAR) as LinkRef, " & _
                " a.CloseComputerID, dt.DocumentTypeHeader, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID" & _
                " From OrderTransaction" & tblName & " a" & _
                " LEFT OUTER JOIN DocumentType dt ON " & _
                " a.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND a.CloseComputerID = dt.ComputerID AND dt.LangID = @p0" & _
                " Where a.TransactionStatusID IN (" & zInClause & ") " & _
                zCriteria2 & _
                " Order By a.ShopID, a.SaleDate, a.CloseComputerID, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID "
            Else
                ' Whole-range rows per shop and computer: MIN and MAX over the per-day values in
                ' DummyMinMaxTran give the overall first and last receipt. LinkRef shrinks to
                ' "shop:computer" so it matches the void query below.
                strSQL = "select e.ShopID, e.ShopCode, e.ShopName, CAST(Concat(e.ShopID, ':', a.CloseComputerID) AS CHAR) as LinkRef, a.CloseComputerID AS ComputerID," &
"t.RegistrationNumber,MIN(MinID) AS ReceiptID,MIN(MinMonth) AS ReceiptMonth,MIN(MinYear) AS ReceiptYear," &
"MAX(MaxID) AS MaxReceiptID,MAX(MaxMonth) AS MaxReceiptMonth,MAX(MaxYear) AS MaxReceiptYear,DocumentTypeHeader, SUM(a.TransactionVatable) AS TransactionVatable,SUM(a.TransactionVAT) AS TransactionVAT" & _
                             " from ordertransaction" & tblName & " a" & _
                             " inner join DummyMinMaxTran e ON " & _
                " a.SaleDate=e.SaleDate AND a.CloseComputerID=e.ComputerID AND a.ShopID = e.ShopID" & _
                " inner join ComputerName t ON a.CloseComputerID=t.ComputerID" & _
                " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & strSQLINNER & _
                "where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.DocType IN (4,8) AND dt.LangID=" & LangID.ToString & zCriteria2 & strSQLWHERE & _
                " group by e.ShopID, e.ShopCode, e.ShopName, a.CloseComputerID,t.RegistrationNumber Order By e.ShopID, e.ShopName, a.CloseComputerID, t.RegistrationNumber "

                strSQLPlusVoid = "Select a.ShopID, CAST(Concat(a.ShopID, ':', a.CloseComputerID) AS CHAR) as LinkRef, a.CloseComputerID, dt.DocumentTypeHeader, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID" & _
                " From OrderTransaction" & tblName & " a" & _
                " LEFT OUTER JOIN DocumentType dt ON " & _
                " a.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND a.CloseComputerID = dt.ComputerID AND dt.LangID = @p0" & _
                " Where a.TransactionStatusID IN (" & zInClause & ") " & _
                zCriteria2 & _
                " Order By a.ShopID, a.CloseComputerID, a.SaleDate, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID "
            End If

        Else
            ' Without FrontSystemType 1 the temporary table has no computer column, so the ranges
            ' are per shop and sale date only.
            objDB.sqlExecute("create temporary table DummyMinMaxTran (ShopID int, ShopCode varchar(100), ShopName varchar(200),  SaleDate date, MinID int, MinMonth int, MinYear int, MaxID int, MaxMonth int, MaxYear int)", objCnn)
            strSQL = "select a.ShopID, pl.ProductLevelCode as Shopcode, pl.ProductLevelName as ShopName, " & _
                            " a.SaleDate,MIN(a.ReceiptID) AS ReceiptID,MIN(a.ReceiptMonth) AS ReceiptMonth,MIN(a.ReceiptYear) AS ReceiptYear," & _
                            " MAX(a.ReceiptID) AS MaxReceiptID," & _
                            "MAX(a.ReceiptMonth) AS MaxReceiptMonth,MAX(a.ReceiptYear) AS MaxReceiptYear" & _
                            " From OrderTransaction" & tblName & _
                            " a, ProductLevel pl WHERE a.ReceiptID > 0 AND a.DocType IN (4,8) AND a.ShopID = pl.ProductLevelID " & zCriteria2 & _
                            " group by a.ShopID, pl.ProductLevelCode, pl.ProductLevelName, a.SaleDate "
            objDB.sqlExecute("insert into DummyMinMaxTran " & strSQL, objCnn)

            If ShopID > 0 Then
                ' RegistrationNumber is selected as an empty string, so callers get the same
                ' column names as in the FrontSystemType 1 results. The join to DummyMinMaxTran
                ' uses only date and shop.
                strSQL = "select a.ShopID, a.SaleDate, Day(a.SaleDate) as SaleDay, Month(a.SaleDate) as SaleMonth, Year(a.SaleDate) as SaleYear, " & _
                "CAST(Concat(a.ShopID, ':', Day(a.SaleDate), ':', Month(a.SaleDate), ':', Year(a.SaleDate)) AS CHAR) as LinkRef, MinID AS ReceiptID,MinMonth AS ReceiptMonth,MinYear AS ReceiptYear," & _
                "MaxID AS MaxReceiptID,MaxMonth AS MaxReceiptMonth, MaxYear AS MaxReceiptYear,DocumentTypeHeader," & _
                            "SUM(a.TransactionVatable) AS TransactionVatable,SUM(a.TransactionVAT) AS TransactionVAT, " & _
                            "'' AS RegistrationNumber" & _
                            " from ordertransaction" & tblName & " a" & _
                            " inner join DummyMinMaxTran e ON a.SaleDate=e.SaleDate AND a.ShopID = e.ShopID " & _
                            " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & strSQLINNER & _
                            "where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.DocType IN (4,8) AND dt.LangID=" & LangID.ToString & zCriteria2 & strSQLWHERE & _
                            " group by a.ShopID, a.SaleDate  Order By a.ShopID, a.SaleDate"

                ' Rows are not split by computer here, so the DocumentType lookup is fixed to
                ' ComputerID 1 and shop 0.
                strSQLPlusVoid = "Select a.ShopID, a.SaleDate, Day(a.SaleDate) as SaleDay, Month(a.SaleDate) as SaleMonth, Year(a.SaleDate) as SaleYear, " & _
                "CAST(Concat(a.ShopID, ':', Day(a.SaleDate), ':', Month(a.SaleDate), ':', Year(a.SaleDate)) AS CHAR) as LinkRef, " & _
                " dt.DocumentTypeHeader, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID" & _
                " From OrderTransaction" & tblName & " a" & _
                " LEFT OUTER JOIN DocumentType dt ON " & _
                " a.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND dt.ComputerID = 1 AND dt.LangID = @p0" & _
                " Where a.TransactionStatusID IN (" & zInClause & ") " & _
                zCriteria2 & _
                " Order By a.ShopID, a.SaleDate, a.CloseComputerID, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID "
            Else
                ' LinkRef is the bare ShopID here, matching the void query below.
                strSQL = "select e.ShopID, e.Shopcode, e.ShopName, a.SaleDate, e.ShopID as LinkRef, MIN(MinID) AS ReceiptID,MIN(MinMonth) AS ReceiptMonth," & _
                            " MIN(MinYear) AS ReceiptYear,MAX(MaxID) AS MaxReceiptID,MAX(MaxMonth) AS MaxReceiptMonth, MAX(MaxYear) AS MaxReceiptYear,DocumentTypeHeader," & _
                            "SUM(a.TransactionVatable) AS TransactionVatable,SUM(a.TransactionVAT) AS TransactionVAT, " & _
                            "'' AS RegistrationNumber" & _
                            " from ordertransaction" & tblName & " a" & _
                            " inner join DummyMinMaxTran e ON a.SaleDate=e.SaleDate AND a.ShopID = e.ShopID " & _
                            " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & strSQLINNER & _
                            "where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.DocType IN (4,8) AND dt.LangID=" & LangID.ToString & zCriteria2 & strSQLWHERE & _
                            " group by e.ShopID, e.ShopCode, e.ShopName  Order By e.ShopID, e.ShopCode, e.ShopName "

                strSQLPlusVoid = "Select a.ShopID, a.ShopID as LinkRef, dt.DocumentTypeHeader, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID" & _
                " From OrderTransaction" & tblName & " a" & _
                " LEFT OUTER JOIN DocumentType dt ON " & _
                " a.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND dt.ComputerID = 1 AND dt.LangID = @p0" & _
                " Where a.TransactionStatusID IN (" & zInClause & ") " & _
                zCriteria2 & _
                " Order By a.ShopID, a.SaleDate, a.ReceiptYear, a.ReceiptMonth, a.ReceiptID "
            End If
        End If
        ' Assigning to the function name sets the return value, and nothing later changes it.
        SaleVATReports = objDB.List(strSQL, objCnn)

        ' Clearing the text makes the next test choose an empty table, so dtVoidReceipt never
        ' keeps the table the caller passed in.
        If isIncludeDisplayVoidReceipt = False Then
            strSQLPlusVoid = ""
        End If
        If strSQLPlusVoid <> "" Then
            dtVoidReceipt = objDB.List(strSQLPlusVoid, objCnn, LangID)
        Else
            dtVoidReceipt = New DataTable
        End If

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        ' The temporary table is dropped explicitly so that the connection, which may be reused,
        ' does not keep it.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMinMaxTran", objCnn)

    End Function
End Class
