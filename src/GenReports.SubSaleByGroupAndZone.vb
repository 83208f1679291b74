Imports System.Text
Imports MySql.Data.MySQLClient
Imports System.Globalization
Imports System.Math
Imports BackOfficeClass
Imports POSDBSQLFront
Imports POSBackOfficeReport
Imports POSMySQL


Partial Public Class GenReports

    ''' <summary>
    ''' Builds one grey HTML table row of subtotals, one cell per column, using totals the caller
    ''' has already added up. The cells run in this order: a label, bills, customers, one cell per
    ''' sales group, gross, discount, amount, service charge and sale. After those come vatable and
    ''' VAT, an extra total for type E, the two averages, the payment cells with card cells after ID
    ''' 2, total payment, the difference, and an optional prepaid cell. Each sum array must have at
    ''' least as many entries as rows in its matching list table.
    ''' </summary>
    Public Function GenSubSaleReportByGroup(ByVal HavePrepaidDiscount As Boolean, ByVal DisplayVATType As String, ByVal ColumnData As DataTable, ByVal PayTypeList As DataTable, ByVal SumSubSaleGroup() As Double, ByVal SumSubPayment() As Double, ByVal SumSubPaymentDiscount() As Double, ByVal CCTypeList As DataTable, ByVal SumSubCCType() As Double, ByVal SubTotalBill As Double, ByVal SubTotalCustomer As Double, ByVal SubTotalServiceCharge As Double, ByVal SubTotalServiceChargeVAT As Double, ByVal SubTotalAmount As Double, ByVal SubTotalDiscount As Double, ByVal SubTotalSale As Double, ByVal SubTotalVatable As Double, ByVal SubTotalVAT As Double, ByVal SubPayment As Double, ByVal FormatData As DataTable, ByVal LangData2 As DataTable, ByVal LangText As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        ' Every number in the row is formatted with this culture, so decimal and group separators
        ' follow FormatObject.CultureString rather than the server locale.
        Dim ci As New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim i, j As Integer
        Dim OutputString As New StringBuilder
        Dim CCNumberText As String
        Dim SumSubSale As Double
        ' Running total of payment discounts across all pay types; it feeds only the prepaid
        ' column at the end of the row.
        Dim PercentPaymentDiscount As Double = 0

        ' Only the row is emitted here; the surrounding table and the header cells must be built
        ' by the caller in the same column order.
        OutputString = OutputString.Append("<tr bgColor=" & Chr(34) & "#ebebeb" & Chr(34) & ">")
        ' The label is read from the fixed row index 34 of LangData2, in the column named by
        ' LangText, so that table must hold at least 35 rows.
        OutputString = OutputString.Append(("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">") + LangData2.Rows(34).Item(LangText) + "</td>")
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalBill).ToString(FormatObject.QtyFormat, ci) & "</td>")
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalCustomer).ToString(FormatObject.QtyFormat, ci) & "</td>")

        ' SumSubSaleGroup is matched to ColumnData by position, and a zero sum prints "-" instead
        ' of a formatted zero.
        For i = 0 To ColumnData.Rows.Count - 1
            If SumSubSaleGroup(i) <> 0 Then
                OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SumSubSaleGroup(i)).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
            Else
                OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">-</td>")
            End If
        Next

        ' Gross sale is rebuilt as amount plus discount, e.g. an amount of 900 and a discount of
        ' 100 prints 1000 in the currency format.
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalAmount + SubTotalDiscount).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalDiscount).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalAmount).ToString(FormatObject.CurrencyFormat, ci) & "</td>")

        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalServiceCharge).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalSale).ToString(FormatObject.CurrencyFormat, ci) & "</td>")

        ' Type E prints the vatable base as given. Every other code subtracts VAT first, e.g.
        ' vatable 107 with VAT 7 prints 100.
        If DisplayVATType = "E" Then
            OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalVatable).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        Else 'V and N
            OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalVatable - SubTotalVAT).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        End If

        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalVAT).ToString(FormatObject.CurrencyFormat, ci) & "</td>")

        ' Only type E adds a sale-plus-VAT cell, so the column count of this row depends on
        ' DisplayVATType. SumSubSale is the figure later compared with payments: sale plus VAT for
        ' E, the plain sale otherwise.
        If DisplayVATType = "E" Then
            OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubTotalSale + SubTotalVAT).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
            SumSubSale = SubTotalSale + SubTotalVAT
        Else
            SumSubSale = SubTotalSale
        End If

        ' Both averages divide the sale without added VAT, e.g. a sale of 1200 over 4 bills prints
        ' 300 per bill; a zero count prints "-" and avoids the division.
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & If(SubTotalCustomer <> 0, CDbl(SubTotalSale / SubTotalCustomer).ToString(FormatObject.NumericFormat, ci), "-") & "</td>")
        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & If(SubTotalBill <> 0, CDbl(SubTotalSale / SubTotalBill).ToString(FormatObject.NumericFormat, ci), "-") & "</td>")

        ' SumSubPayment and SumSubPaymentDiscount are indexed by the row position in PayTypeList.
        For i = 0 To PayTypeList.Rows.Count - 1
            ' A positive discount is appended after a slash in the same cell, e.g. "500.00/25.00";
            ' zero or negative discounts add no suffix.
            If SumSubPaymentDiscount(i) > 0 Then
                CCNumberText = "/" & CDbl(SumSubPaymentDiscount(i)).ToString(FormatObject.CurrencyFormat, ci)
            Else
                CCNumberText = ""
            End If
            ' The discount is added whatever its sign, and even when the payment itself is zero.
            PercentPaymentDiscount += SumSubPaymentDiscount(i)
            ' A zero payment prints only "-", so any discount for that pay type is hidden from the
            ' cell but still counted in the prepaid total.
            If SumSubPayment(i) = 0 Then
                OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & "-" & "</td>")
            Else
                OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SumSubPayment(i)).ToString(FormatObject.CurrencyFormat, ci) & CCNumberText & "</td>")
            End If

            ' Right after the cell of the pay type with ID 2, one extra cell per CCTypeList row is
            ' inserted, read from SumSubCCType by the same position. If no pay type has ID 2, no
            ' card cells appear.
            If PayTypeList.Rows(i).Item("PayTypeID") = 2 Then 'credit card
                For j = 0 To CCTypeList.Rows.Count - 1
                    If SumSubCCType(j) = 0 Then
                        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & "-" & "</td>")
                    Else
                        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SumSubCCType(j)).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    End If
                Next
            End If
        Next

        OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubPayment).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        ' Both sides are rounded to two decimals before comparing, so tiny floating differences
        ' show "-". E.g. sale 100.004 and payment 100.001 both round to 100.00. A real gap prints
        ' unrounded as payment minus sale, so overpayment is positive.
        If Math.Round(SumSubSale, 2) - Math.Round(SubPayment, 2) <> 0 Then
            OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubPayment - SumSubSale).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        Else
            OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & "-" & "</td>")
        End If

        ' The prepaid cell shows total payment less all payment discounts, e.g. 1000 paid with 25
        ' discount prints 975.
        If HavePrepaidDiscount = True Then
            OutputString = OutputString.Append("<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "smallText" & Chr(34) & ">" & CDbl(SubPayment - PercentPaymentDiscount).ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        End If

        OutputString = OutputString.Append("</tr>")
        Return OutputString.ToString
    End Function

    ''' <summary>
    ''' Counts credit card payment lines per card type for transactions with status 2 and a receipt.
    ''' Dates are pasted into the SQL as they stand, so they must arrive as ready SQL literals. The
    ''' range includes StartDate and excludes EndDate.
    ''' </summary>
    Public Function GetSaleCCType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim AddSearchString As String = ""
        Dim strSql As String
        Dim myDS As DataTable

        ' ShopID "0" means every shop, and any other non-empty ShopID is used as the list inside
        ' IN. An empty shop or either empty date adds "0=1", which returns the same columns with
        ' no rows.
        If ShopID = "0" And Not (StartDate = "") And Not (EndDate = "") Then
            AddSearchString = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
        ElseIf Not (ShopID = "") And Not (StartDate = "") And Not (EndDate = "") Then
            AddSearchString = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
        Else
            AddSearchString = " AND 0=1"
        End If

        ' The card type join is outer, so lines whose card type has no match are reported under ID
        ' 0 and 'N/A'. The count column is left unnamed, and rows are ordered by CCTypeID.
        strSql = "select count(*),IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType from OrderTransaction a left outer join PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID where b.PayTypeID=2 AND TransactionStatusID=2 AND ReceiptID>0 " & AddSearchString & " group by c.CCTypeID,c.CreditCardType order by c.CCTypeID"
        myDS = objDB.List(strSql, objCnn)
        Return myDS
    End Function

#Region "Sharing Sale Report"

    ''' <summary>
    ''' Sums sales for a date range at one level: groups, departments inside a group, or products
    ''' inside a department. It does this through the shared DummyOutput table filled by
    ''' GroupingByReport. The rows come back through returnData, largest TotalSale first, and
    ''' grandTotal receives their sum.
    ''' </summary>
    Public Function SharingSaleReports(ByRef returnData As DataTable, ByRef grandTotal As Double, ByRef GraphData As DataSet, ByVal StartDate As String, ByVal EndDate As String, ByVal groupOfShopID As String, ByVal GroupID As Integer, ByVal DeptID As Integer, ByVal DisplayGraph As Boolean, ByVal LangID As Integer, ByVal MemberIDList As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim tmpStr As String = "", tmpSQLQuery As String = "", sqlGroupQuery As String, tempDS As DataSet, j, i As Integer, tmpOrderBy As String, tmpNameString As String
        Dim TableName As String, AdditionalSale As String = ""
        Dim TotalSale As Double
        Dim tmpProductName, tmpProductColumn As String

        ' tmpStr collects transaction filters on alias a, and tmpSQLQuery collects product filters
        ' on pg and pd; GroupingByReport appends both to its WHERE clause.
        If groupOfShopID <> "" Then
            tmpStr = tmpStr & " AND a.ShopID IN (" & groupOfShopID & ")"
        End If

        If Trim(MemberIDList) <> "" Then
            tmpStr = tmpStr & " AND a.MemberDiscountID IN (" & MemberIDList & ")"
        End If

        ' A GroupID or DeptID of zero or less adds no filter for that level.
        If GroupID > 0 Then
            tmpSQLQuery = tmpSQLQuery & " AND pg.ProductGroupID IN (" & GroupID.ToString & ")"
        End If

        If DeptID > 0 Then
            tmpSQLQuery = tmpSQLQuery & " AND pd.ProductDeptID IN (" & DeptID.ToString & ")"
        End If

        If Not (StartDate = "") And Not (EndDate = "") Then
            tmpStr = tmpStr & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        tmpOrderBy = " SalePriceBeforeVAT desc, totalAmount desc "
        ' The product name column depends on LangID through ProductNameForReport and is prefixed
        ' with the products alias p.
        tmpProductName = "p." & ProductNameForReport(LangID, objCnn)

        ' GroupID 0 gives one row per product group. A nonzero GroupID with DeptID 0 gives one row
        ' per department. Both nonzero give one row per product. Each branch also picks the
        ' matching GROUP BY and ORDER BY text.
        If GroupID = 0 Then 'Group by Group
            tmpNameString = "pg.ProductGroupName As PName,pg.ProductGroupCode As PCode,pg.ProductGroupID AS PID"
            sqlGroupQuery = "pg.ProductGroupID,pg.ProductGroupName,pg.ProductGroupCode"
            tmpProductColumn = " Order By pg.ProductGroupName"
        ElseIf DeptID = 0 Then 'Group by Dept
            tmpNameString = "pd.ProductDeptName As PName,pd.ProductDeptCode As PCode,pd.ProductDeptID AS PID"
            sqlGroupQuery = "pd.ProductDeptID,pd.ProductDeptName,pd.ProductDeptCode"
            tmpProductColumn = " Order By pd.ProductDeptName"
        Else
            tmpNameString = tmpProductName & " PName,p.ProductCode As PCode,p.ProductID AS PID"
            sqlGroupQuery = "p.ProductID,p.ProductName,p.ProductCode"
            tmpProductColumn = " Order By " & tmpProductName
        End If

        ' TypeID 1 selects the sales branch of GroupingByReport, which fills DummyOutput; the
        ' table it returns is replaced by the next query.
        returnData = GroupingByReport(1, tmpStr, tmpSQLQuery, tmpNameString, sqlGroupQuery, tmpProductColumn, objCnn)

        grandTotal = 0
        TotalSale = 0

        ' DummyOutput is aggregated again by name, code and ID, so duplicate keys merge into one
        ' row, sorted from highest sale down.
        returnData = objDB.List("select PName,PCode,PID,SUM(TotalSale) As TotalSale from DummyOutput group by PName,PCode,PID order by TotalSale Desc", objCnn)

        For i = 0 To returnData.Rows.Count - 1
            grandTotal += returnData.Rows(i).Item("TotalSale")
        Next

        ' Both work tables are dropped with IF EXISTS, so this cleanup works even when
        ' DummyProducts was never created.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOutput", objCnn)

        Return TableName
    End Function


#End Region

    ''' <summary>
    ''' Recreates the DummyOutput table and fills it with one INSERT ... SELECT, so the columns of
    ''' SelectString must come in PName, PCode, PID order to match the table. The other TypeID
    ''' values sum quantity and sale for lines with a receipt, status 2 and a ProductSetType outside
    ''' the excluded list. They group by GroupByString and apply OrderByString.
    ''' </summary>
    Public Function GroupingByReport(ByVal TypeID As Integer, ByVal AdditionalQuery As String, ByVal ExtraQuery As String, ByVal SelectString As String, ByVal GroupByString As String, ByVal OrderByString As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal ParamArray values() As Object) As DataTable
        Dim tmpSQLString As String
        ' TypeID 5 instead lists undeleted products that have no matching sale, with zero quantity
        ' and sale. It outer-joins the sales subquery on ProductID and keeps the unmatched rows,
        ' so here SelectString must expose a column named ProductID.
        If TypeID = 5 Then
            tmpSQLString = "SELECT p.ProductName,p.ProductCode,p.ProductID,0 As TotalQty,0 As TotalSale from Products p LEFT OUTER JOIN ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" &
                           " LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " &
                           " LEFT OUTER JOIN (SELECT " & SelectString & ",SUM(b.Amount) As TotalQty,SUM(SalePrice) As TotalSale " &
                           "      FROM ordertransaction a inner join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" &
                           "        inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" &
                           "        left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" &
                           "        left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " &
                           "    WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 " & AdditionalQuery & ExtraQuery &
                           "  GROUP BY " & GroupByString & ") aa ON p.ProductID=aa.ProductID where p.Deleted=0 And aa.ProductID is NULL " & ExtraQuery
        Else
            tmpSQLString = "SELECT " & SelectString & ",SUM(b.Amount) As TotalQty,SUM(SalePrice) As TotalSale" &
                           " FROM ordertransaction a inner join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" &
                           "   inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" &
                           "   left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" &
                           "   left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " &
                           " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND " &
                           " a.TransactionStatusID=2 " & AdditionalQuery & ExtraQuery &
                           "  GROUP BY " & GroupByString & OrderByString
        End If

        ' The table is dropped first so each call starts empty. TotalQty keeps two decimals and
        ' TotalSale six, so quantities are rounded to two places when stored.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOutput", objCnn)
        objDB.sqlExecute("create table DummyOutput (PName varchar(100), PCode varchar(100), PID int, TotalQty decimal(18,2), TotalSale decimal(18,6))", objCnn)
        ' The optional values array is passed to sqlExecute with the insert statement.
        objDB.sqlExecute("insert into DummyOutput " & tmpSQLString, objCnn, values)
    End Function

    ''' <summary>
    ''' Returns the not-in-revenue types referenced by at least one product type, without
    ''' duplicates.
    ''' </summary>
    Public Function NotInRevenueType(ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim myDS As DataTable
        Dim ex As Exception

        Try
            myDS = objDB.List("select distinct a.* from ProductNotInRevenueType a, ProductType b where a.NotInRevenueID=b.NotInRevenue order by a.NotInRevenueID", objCnn)
        Catch ex
            myDS = objDB.List("select * from bankname where 0=1", objCnn)
        End Try

        Return myDS
    End Function

    ''' <summary>
    ''' Renders a matrix with zones as rows and product groups as columns from the work table that
    ''' SaleReportByZone fills. Header cells go to TableHeaderString and body rows to outputString,
    ''' both by reference. Call SaleReportByZone first with the same TableNameString and its
    ''' ZoneTable and GroupTable; the work table is dropped at the end, so each build can be
    ''' rendered only once.
    ''' </summary>
    Function GenOutputSaleByZone(ByRef outputString As String, ByRef TableHeaderString As String, ByVal TableNameString As String, ByVal ZoneTable As DataTable, ByVal GroupTable As DataTable, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim tmpTable As DataTable
        Dim valueTable As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim ci As New System.Globalization.CultureInfo(Me.FormatObject.CultureString)
        Dim i, j As Integer
        Dim tmpSalePrice As Double
        Dim tmpSumSalePrice As Double
        Dim tmpSumGroupSalePrice() As Double
        Dim SearchString As String

        ' Header order is Zone Name, one column per GroupTable row, then Sub Total, and the body
        ' cells below follow the same order.
        TableHeaderString = TableHeaderString & "<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallTdHeader" & Chr(34) & " bgcolor=" & Chr(34) & AdminBGColor & Chr(34) & ">" & "Zone Name" & "</td>"

        For i = 0 To GroupTable.Rows.Count - 1
            TableHeaderString += ("<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallTdHeader" & Chr(34) & " bgcolor=" & Chr(34) & AdminBGColor & Chr(34) & ">") + GroupTable.Rows(i).Item("ProductGroupName") + "</td>"
        Next

        TableHeaderString = TableHeaderString & "<td align=" & Chr(34) & "center" & Chr(34) & " class=" & Chr(34) & "smallTdHeader" & Chr(34) & " bgcolor=" & Chr(34) & AdminBGColor & Chr(34) & ">" & "Sub Total" & "</td>"

        tmpSumSalePrice = 0
        ' Holds one column total per group; ReDim sets every entry to zero before the zone loop.
        ReDim tmpSumGroupSalePrice(GroupTable.Rows.Count - 1)


        For i = 0 To ZoneTable.Rows.Count - 1
            ' The row subtotal starts from zero for each zone.
            tmpSumSalePrice = 0
            outputString = outputString & "<tr>"
            ' Only a DBNull name prints "-". SaleReportByZone stores missing zone names as an
            ' empty string, so unzoned sales print an empty name cell.
            If Not IsDBNull(ZoneTable.Rows(i).Item("ZoneName")) Then
                outputString = outputString + (("<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & ">") + ZoneTable.Rows(i).Item("ZoneName") + "</td>")
            Else
                outputString = outputString & "<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & ">" & "-" & "</td>"
            End If

            For j = 0 To GroupTable.Rows.Count - 1
                ' Runs one query per zone and group pair, so the number of queries is zones times
                ' groups. Only the first row is used, because the GROUP BY in SaleReportByZone
                ' leaves at most one row per group and zone.
                tmpTable = objDB.List("select * from " & TableNameString & " where ZoneID=" & ZoneTable.Rows(i).Item("ZoneID").ToString & " AND ProductGroupID=" & GroupTable.Rows(j).Item("ProductGroupID").ToString, objCnn)

                If tmpTable.Rows.Count > 0 Then
                    ' Each found sale is shown in the accounting format and added to both the row
                    ' subtotal and the column total; a missing pair prints "-" and adds nothing.
                    outputString = outputString & "<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & ">" & CDbl(tmpTable.Rows(0).Item("SalePrice")).ToString(FormatObject.AccountingFormat, ci) & "</td>"
                    tmpSumSalePrice += tmpTable.Rows(0).Item("SalePrice")
                    tmpSumGroupSalePrice(j) += tmpTable.Rows(0).Item("SalePrice")
                Else
                    outputString = outputString & "<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & ">" & "-" & "</td>"
                End If
            Next
            outputString = outputString & "<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & " bgColor=" & Chr(34) & GrayBGColor & Chr(34) & ">" & CDbl(tmpSumSalePrice).ToString(FormatObject.AccountingFormat, ci) & "</td>"
            outputString &= "</tr>"
        Next

        ' The summary row shows each column total, and its last cell is the sum of those totals,
        ' which equals the sum of the row subtotals.
        outputString = outputString & "<tr bgColor=" & Chr(34) & GrayBGColor & Chr(34) & ">"
        outputString = outputString & "<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & ">" & "Summary" & "</td>"

        tmpSumSalePrice = 0

        For i = 0 To GroupTable.Rows.Count - 1
            outputString = outputString & "<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & ">" & CDbl(tmpSumGroupSalePrice(i)).ToString(FormatObject.AccountingFormat, ci) & "</td>"
            tmpSumSalePrice += tmpSumGroupSalePrice(i)
        Next
        outputString = outputString & "<td class=" & Chr(34) & "smallText" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & ">" & CDbl(tmpSumSalePrice).ToString(FormatObject.AccountingFormat, ci) & "</td>"

        outputString = outputString & "</tr>"
        ' The work table is removed here, after its last read.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString, objCnn)
    End Function

    ''' <summary>
    ''' Returns True as soon as a row of DESCRIBE for the table has a Field value equal to
    ''' ColumnName, and False when no row matches.
    ''' </summary>
    Function CheckTableColumn(ByVal TableName As String, ByVal ColumnName As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim tmpTable As DataTable
        Dim i As Integer
        Dim CheckExistColumn As Boolean

        tmpTable = objDB.List("describe " & TableName, objCnn)
        CheckExistColumn = False
        For i = 0 To tmpTable.Rows.Count - 1
            If tmpTable.Rows(i).Item("Field") = ColumnName Then
                CheckExistColumn = True
                Exit For
            End If
        Next
        Return CheckExistColumn
    End Function


    ''' <summary>
    ''' Fills the work table named TableNameString with sales per product group and table zone, then
    ''' returns the distinct groups and zones through GroupTable and ZoneTable for
    ''' GenOutputSaleByZone to render.
    ''' </summary>
    Function SaleReportByZone(ByRef outputString As String, ByRef ZoneTable As DataTable, ByRef GroupTable As DataTable,
                                ByVal TableNameString As String, ByVal StartDate As String, ByVal EndDate As String,
                                ByVal ShopID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim SearchString As String = ""
        Dim tableSuffix As String
        Dim j As Integer
        Dim tmpTable As DataTable
        Dim strTmp As String = ""
        Dim tmpPreferences As New BackOfficeClass.Configuration.CPreferences
        Dim zeroPadding As String
        Dim sqlCreateTable, sqlGroupSearchString, sqlZoneSearchString As String


        ' When the preference ImportDataToCopyTable is 1, the suffix is ShopID left-padded with
        ' zeros to four digits, e.g. 7 becomes "0007". A five-digit ID such as 12345 runs no loop
        ' and stays "12345".
        tmpTable = tmpPreferences.PropertyInfo(1, objCnn)
        If tmpTable.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            zeroPadding = ""
            For j = 1 To 4 - Len(ShopID.ToString)
                zeroPadding = zeroPadding & "0"
            Next
            tableSuffix = zeroPadding & ShopID.ToString
        Else
            tableSuffix = ""
        End If

        ' A ShopID of zero or less means all shops; dates are added only when both are given, with
        ' EndDate excluded.
        If ShopID > 0 Then
            SearchString = SearchString & " AND a.ShopID IN (" & ShopID.ToString & ")"
            sqlGroupSearchString = sqlGroupSearchString & " AND ShopID IN (" & ShopID.ToString & ")"
            sqlZoneSearchString = sqlZoneSearchString & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        If Not (StartDate = "") And Not (EndDate = "") Then
            SearchString = SearchString & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

        End If

        ' The work table is rebuilt on each call. ZoneID defaults to 0 and cannot be NULL,
        ' matching the 0 used below for sales without a zone.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableNameString, objCnn)
        objDB.sqlExecute("create table " & TableNameString & " (ProductGroupID int, ProductGroupName varchar(200), ProductGroupOrdering int, " &
                         "ZoneID int NOT NULL Default '0', ZoneName varchar(200), SalePrice decimal(18,4))", objCnn)

        ' The first part sums sales for products that have both a department and a group; inner
        ' joins drop lines missing either. Tables with no zone fold into zone 0 with an empty
        ' name. The second part gathers lines with ProductID 0 under group 0, named "-" with
        ' ordering -1.
        sqlCreateTable = "select pg.ProductGroupID,pg.ProductGroupName,pg.ProductGroupOrdering,IF(tz.ZoneID is NULL,0,tz.ZoneID) As ZoneID,IF(tz.ZoneName is NULL,'',tz.ZoneName) As ZoneName, SUM(c.SalePrice) AS SalePrice" &
        " from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" &
        " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" &
        " inner join products p ON b.ProductID=p.ProductID inner join productdept pd ON p.ProductDeptID=pd.ProductDeptID" &
        " inner join productgroup pg ON pd.ProductGroupID=pg.ProductGroupID" &
        " left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID" &
        " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND" &
        " a.TransactionStatusID=2 " & SearchString & " GROUP BY pg.ProductGroupID,pg.ProductGroupName,tz.ZoneID,tz.ZoneName" &
        " UNION select 0 AS ProductGroupID,'-' AS ProductGroupName,-1 AS ProductGroupOrdering,IF(tz.ZoneID is NULL,0,tz.ZoneID) As ZoneID,IF(tz.ZoneName is NULL,'',tz.ZoneName) As ZoneName, SUM(c.SalePrice) AS SalePrice" &
        " from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" &
        " inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" &
        " left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID" &
        " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND" &
        " a.TransactionStatusID=2 AND b.ProductID=0 " & SearchString & " GROUP BY tz.ZoneID,tz.ZoneName"
        objDB.sqlExecute("insert into " & TableNameString & " " & sqlCreateTable, objCnn)

        ' Groups are ordered by ProductGroupOrdering, so the "-" group with -1 sorts ahead of
        ' groups with higher values. Zones are ordered by ID, so zone 0 for unzoned tables comes
        ' before positive IDs.
        GroupTable = objDB.List("select ProductGroupID,ProductGroupName,count(*) from " & TableNameString & " group by ProductGroupID,ProductGroupName order by ProductGroupOrdering", objCnn)
        ZoneTable = objDB.List("select ZoneID,ZoneName,count(*) from " & TableNameString & " group by ZoneID,ZoneName order by ZoneID", objCnn)

    End Function

End Class
