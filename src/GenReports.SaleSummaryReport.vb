Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Partial Public Class GenReports

#Region "SaleSummary"

    ''' <summary>
    ''' Builds a work table of sales per shop and sale date, then returns it joined to end-of-day
    ''' session figures. It also adds three tables to ResultData: "ColumnData" with one header row,
    ''' "DataOutput", which is the returned table, and "RowData", the shop list. StartDate and
    ''' EndDate are pasted into the SQL unchanged, so callers must pass ready-made SQL date
    ''' literals. The range is half-open: SaleDate &gt;= StartDate and &lt; EndDate. SessionString
    ''' is appended to the work table name so each caller's table has its own name.
    ''' </summary>
    Public Function SaleSummaryReport(ByRef ResultData As DataSet, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopTypeID As Integer, ByVal OrderByString As String, ByVal SessionString As String, ByVal compareWithSummaryFromOrderDetail As Boolean, ByVal objCnn As MySqlConnection) As DataTable
        Dim Qry As String = ""
        Dim curDT As DataTable

        Dim i As Integer
        Dim ColumnGroup As String

        Dim CurCode_ShopType As String = ""
        Dim WhereQry_ShopType As String
        WhereQry_ShopType = ""
        ' Only a positive ShopTypeID filters; zero or negative keeps every shop type. The clause
        ' goes into Qry for the sales query and separately into WhereQry_ShopType for the shop
        ' list, which must not get the date filter.
        If ShopTypeID > 0 Then
            Qry &= " AND pl.ShopTypeID IN (" & ShopTypeID.ToString & ")"
            WhereQry_ShopType = " AND pl.ShopTypeID IN (" & ShopTypeID.ToString & ")"
        End If

        ' The date filter is added only when both bounds are non-empty; if either is empty the
        ' query has no date limit at all.
        If StartDate <> "" And EndDate <> "" Then
            Qry &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        Dim dtSum As DataTable
        Dim strQry As String
        Dim strErrorSQL As String
        ' The default order is shop type ordering, then shop code. A non-blank OrderByString
        ' replaces it completely and is used in both the insert query and the final select, so it
        ' must be valid in both.
        ColumnGroup = " ShopTypeOrdering,ProductLevelCode"
        If Trim(OrderByString) <> "" Then
            ColumnGroup = OrderByString
        End If
        ' The table is dropped before it is created so that a table left by an earlier failed run
        ' with the same SessionString does not make CREATE fail.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReportSummary" & SessionString, objCnn)
        strQry = "CREATE TABLE DummySaleReportSummary" & SessionString & " (ShopTypeOrdering int, ShopTypeID int, ShopTypeCode varchar(50), ShopTypeName varchar(100),ProductLevelID int, ProductLevelCode varchar(50),ProductLevelName varchar(100), SaleDay smallint, SaleMonth smallint, SaleYear smallint,SaleDate datetime, TotalQty decimal(18,4), TotalRetailPrice decimal(18,4), TotalSale decimal(18,4), TotalDiscount decimal(18,4), TotalPay decimal(18,4), TotalBill int, TotalActualSale decimal(18,4))"
        objDB.sqlExecute(strQry, objCnn)
        ' The index matches the ProductLevelID and SaleDate keys used to join SessionEndDayDetail
        ' in the final select.
        strQry = "ALTER TABLE DummySaleReportSummary" & SessionString & " ADD INDEX ShopSaleIndex(ProductLevelID, SaleDate);"
        objDB.sqlExecute(strQry, objCnn)
        ' Both branches produce the same column list. The first reads the pre-summed
        ' Summary_SaleSummaryFromOrderDetail and sums its TotalReceipt into TotalBill; the second
        ' reads ordertransaction and counts distinct (TransactionID, ComputerID) pairs. The totals
        ' include only statuses 2, 5 and 8, while TotalActualSale takes status 2 alone. For
        ' example, a 100 sale with status 2 plus a 40 sale with status 5 give TotalSale 140 and
        ' TotalActualSale 100. TotalBill is not filtered by status.
        If compareWithSummaryFromOrderDetail = True Then
            ' "where 0=0" lets Qry, whose parts all begin with AND, be appended whether it is
            ' empty or not.
            strQry = "select st.ShopTypeOrdering,st.ShopTypeID,st.ShopTypeCode,st.ShopTypeName,pl.ProductLevelID,pl.ProductLevelCode,pl.ProductLevelName," _
            & " DAYOFMONTH(a.SaleDate) As SaleDay,MONTH(a.SaleDate) AS SaleMonth,YEAR(a.SaleDate) AS SaleYear," _
            & " a.SaleDate," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.TotalAmount,0)) AS TotalQty," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.TotalRetailPrice,0)) AS TotalRetailPrice," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.SalePrice,0)) AS TotalSale," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.TotalDiscount,0)) AS TotalDiscount," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.totalPay,0)) As TotalPay, Sum(TotalReceipt) AS TotalBill, SUM(IF(a.TransactionStatusID IN (2),a.SalePrice,0)) AS TotalActualSale " _
            & " from Summary_SaleSummaryFromOrderDetail a " _
            & " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID " _
            & " left outer join ShopType st ON pl.ShopTypeID=st.ShopTypeID " _
            & " where 0=0 " & Qry & " group by st.ShopTypeOrdering,st.ShopTypeID,st.ShopTypeCode,st.ShopTypeName,pl.ProductLevelID,pl.ProductLevelCode,pl.ProductLevelName, " _
            & "   DAYOFMONTH(a.SaleDate),MONTH(a.SaleDate),YEAR(a.SaleDate),a.SaleDate " _
            & " Order By " & ColumnGroup
        Else
            ' This branch has no stored retail total, so TotalRetailPrice is rebuilt as receipt
            ' sale price plus receipt discount. Only rows with ReceiptID > 0 are counted.
            strQry = "select st.ShopTypeOrdering,st.ShopTypeID,st.ShopTypeCode,st.ShopTypeName,pl.ProductLevelID,pl.ProductLevelCode,pl.ProductLevelName," _
            & " DAYOFMONTH(a.SaleDate) As SaleDay,MONTH(a.SaleDate) AS SaleMonth,YEAR(a.SaleDate) AS SaleYear," _
            & " a.SaleDate," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.ReceiptTotalAmount,0)) AS TotalQty," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.ReceiptSalePrice+a.ReceiptDiscount,0)) AS TotalRetailPrice," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.ReceiptSalePrice,0)) AS TotalSale," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.ReceiptDiscount,0)) AS TotalDiscount," _
            & " SUM(IF(a.TransactionStatusID IN (2,5,8),a.ReceiptPayPrice,0)) As TotalPay,count(distinct a.TransactionID,a.ComputerID) AS TotalBill, SUM(IF(a.TransactionStatusID IN (2),a.ReceiptSalePrice,0)) AS TotalActualSale " _
            & " from ordertransaction a " _
            & " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID " _
            & " left outer join ShopType st ON pl.ShopTypeID=st.ShopTypeID " _
            & " where a.ReceiptID>0 " & Qry & " group by st.ShopTypeOrdering,st.ShopTypeID,st.ShopTypeCode,st.ShopTypeName,pl.ProductLevelID,pl.ProductLevelCode,pl.ProductLevelName, " _
            & "   DAYOFMONTH(a.SaleDate),MONTH(a.SaleDate),YEAR(a.SaleDate),a.SaleDate " _
            & " Order By " & ColumnGroup
        End If

        strErrorSQL = strQry
        strErrorSQL = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strErrorSQL, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"

        ' Wrapping the select in INSERT ... SELECT keeps the grouping on the server. The insert
        ' column list must follow the select list order exactly.
        strQry = "insert into DummySaleReportSummary" & SessionString & "(ShopTypeOrdering, ShopTypeID, ShopTypeCode, ShopTypeName, ProductLevelID, ProductLevelCode, ProductLevelName, SaleDay, SaleMonth, SaleYear, SaleDate, TotalQty, TotalRetailPrice, TotalSale, TotalDiscount, TotalPay, TotalBill, TotalActualSale) " & strQry
        objDB.sqlExecute(strQry, objCnn)

        ' The left join keeps days that have no end-day record. On those days the b columns are
        ' NULL, so DiffAmount and DiffBill are NULL and EndDayStatus is -1. Example: TotalPay 500
        ' against TotalPayPrice 480 gives DiffAmount 20.
        strQry = "select *,a.TotalPay-b.TotalPayPrice As DiffAmount,IF(b.IsEndDay is NULL,-1,b.IsEndDay) As EndDayStatus,a.TotalBill-b.TotalReceipt As DiffBill from DummySaleReportSummary" & SessionString & " a left outer join SessionEndDayDetail b ON a.ProductLevelID=b.ProductLevelID AND a.SaleDate=b.SessionDate order by " & ColumnGroup
        strErrorSQL = strQry
        strErrorSQL = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strErrorSQL, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"

        curDT = objDB.List(strQry, objCnn)

        ' The shop list is taken from ProductLevel without any sales data, so shops with no sales
        ' in the range still get a row. Only rows that are not deleted and are flagged as shops
        ' shown in reports are listed.
        dtSum = objDB.List("select ShopTypeCode,ShopTypeName,ProductLevelID,ProductLevelCode,ProductLevelName,ShopTypeOrdering from ProductLevel pl" _
        & " left outer join ShopType st ON pl.ShopTypeID=st.ShopTypeID" _
        & " where pl.Deleted=0 AND pl.IsShop=1 AND pl.ShowInReport=1 " & WhereQry_ShopType _
        & " group by ShopTypeCode,ShopTypeName,ProductLevelID,ProductLevelCode,ProductLevelName,ShopTypeOrdering Order By ShopTypeOrdering,ProductLevelCode", objCnn)

        Dim ColDT As New DataTable
        Dim RowDT As New DataTable
        ColDT.Columns.Clear()
        RowDT.Columns.Clear()

        ' Both tables get an Int32 "Property" column followed by string columns Col1 to Col8.
        ColDT.Columns.Add("Property", Type.GetType("System.Int32"))
        RowDT.Columns.Add("Property", Type.GetType("System.Int32"))

        For i = 1 To 8
            ColDT.Columns.Add("Col" & i.ToString, Type.GetType("System.String"))
            RowDT.Columns.Add("Col" & i.ToString, Type.GetType("System.String"))
        Next

        ' intCol steps from Col1 to Col8 to fill the single header row. Col1 and Col8 stay blank
        ' and Col2 to Col7 hold the header labels; after the last step intCol is 9.
        Dim intCol As Integer = 1

        Dim colDR As DataRow
        colDR = ColDT.NewRow

        colDR("Col" & intCol.ToString) = "" : intCol = intCol + 1
        colDR("Col" & intCol.ToString) = "รหัสแบบ" : intCol = intCol + 1
        colDR("Col" & intCol.ToString) = "ชื่อแบบ" : intCol = intCol + 1
        colDR("Col" & intCol.ToString) = "จำนวน" : intCol = intCol + 1
        colDR("Col" & intCol.ToString) = "ราคารวม" : intCol = intCol + 1
        colDR("Col" & intCol.ToString) = "ส่วนลด" : intCol = intCol + 1
        colDR("Col" & intCol.ToString) = "ราคาสุทธิ" : intCol = intCol + 1
        colDR("Col" & intCol.ToString) = "" : intCol = intCol + 1

        ColDT.Rows.Add(colDR)

        ' Consumers look these tables up by name. DataSet.Tables.Add throws if ResultData already
        ' holds a table with the same name.
        ColDT.TableName = "ColumnData"
        ResultData.Tables.Add(ColDT)
        curDT.TableName = "DataOutput"
        ResultData.Tables.Add(curDT)
        dtSum.TableName = "RowData"
        ResultData.Tables.Add(dtSum)

        ' The work table is dropped only after curDT has been read, so the returned rows are not
        ' affected. If an exception occurs earlier, the table stays until the next call with the
        ' same SessionString drops it at the start.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReportSummary" & SessionString, objCnn)
        Return curDT
    End Function
#End Region

End Class
