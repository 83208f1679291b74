Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL
Imports System.Math
Imports pRoMiSeUtil.CUtil
Imports BackOfficeClass
Imports CostingClass

Imports POSDBSQLFront

Imports PreGenDataSQL

Partial Public Class GenReports
    
    
    ''' <summary>
    ''' Builds one SELECT over order, package-history, package and lookup tables, gathers filters in
    ''' SQLAdd1, and returns the rows from objDB.List. Radio1 filters by month and year and Radio2
    ''' by date range. Radio3 has no branch here, so it adds no date filter.
    ''' </summary>
    Function ServicePackageReports(ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal Radio1 As Boolean _
                                    , ByVal Radio2 As Boolean, ByVal Radio3 As Boolean, ByVal Radio4 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopID As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim SQLAdd1 As String = ""
        Dim CheckImportTable As String
        Dim preferences As New BackOfficeClass.Configuration.CPreferences
        Dim i As Integer
        Dim sortBy, MetaTable As String
        ' Only the first row of the preference table is read. When its ImportDataToCopyTable flag
        ' is 1, every order table name gets a zero-padded shop suffix instead of the shared
        ' tables.
        Dim propertyTable As DataTable = preferences.PropertyInfo(1, objCnn)
        Dim zeroPadding As String = ""
        Dim k As Integer
        ' Pads ShopID to four characters. For example, ShopID "7" makes the loop run 1 to 3 and
        ' gives "0007", so the query reads ordertransaction0007, orderdetail0007 and
        ' orderdiscountdetail0007. A ShopID of four or more characters skips the loop and is used
        ' as is.
        If propertyTable.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For k = 1 To 4 - Len(ShopID.ToString)
                zeroPadding = zeroPadding + "0"
            Next
            CheckImportTable = zeroPadding + ShopID.ToString
        Else
            CheckImportTable = ""
        End If
        ' ShopID is a String compared with a number, so VB converts it. "0" leaves all shops in
        ' the result.
        If ShopID > 0 Then
            SQLAdd1 &= " AND a.ShopID IN (" + ShopID + ")"
        End If

        ' Backslashes are doubled and single quotes are doubled so the name stays inside the MySQL
        ' string literal. The surrounding % signs make it a contains-match, so "Ann" also matches
        ' "Joanne".
        If Trim(MemberFirstName) <> "" Then
            SQLAdd1 &= " AND e.MemberFirstName LIKE '%" & MemberFirstName.Replace("\", "\\").Replace("'", "''") & "%'"
        End If

        If Trim(MemberLastName) <> "" Then
            SQLAdd1 &= " AND e.MemberLastName LIKE '%" & MemberLastName.Replace("\", "\\").Replace("'", "''") & "%'"
        End If

        '------------------------Only Service Staff----------------------------
        SQLAdd1 &= " AND c.StaffID is not NULL"
        '-----------------------------------------------------------------------------------------

        If Radio1 = True Then 'select Month

            ' With selMonth 0 and a positive selYear, only the year filter is added and the whole
            ' year is returned.
            If selMonth > 0 And IsNumeric(selMonth) Then
                SQLAdd1 &= " AND MONTH(a.SaleDate)=" & selMonth.ToString
            End If
            If selYear > 0 And IsNumeric(selYear) Then
                SQLAdd1 &= " AND YEAR(a.SaleDate)=" & selYear.ToString
            End If

        ElseIf Radio2 = True Then ''Select Date

            ' DateFrom and DateTo are pasted in unchanged, so callers must pass ready-made SQL
            ' date literals, quotes included. The range is half-open: From is included and To is
            ' excluded.
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                SQLAdd1 &= " AND (a.SaleDate >= " & DateFrom & " AND SaleDate < " & DateTo & ")"
            End If
        End If
        ' sortBy comes after a.SaleDate in the ORDER BY. Rows are therefore sorted by sale date
        ' first, and receipts within the same date are sorted newest first.
        sortBy = " a.ReceiptYear desc,a.ReceiptMonth desc,a.ReceiptID desc"
        If Radio4 = True Then
            sortBy = " a.ReceiptYear desc,a.ReceiptMonth desc,a.ReceiptID desc"
        End If
        ' PrimaryKey joins the PackageHistoryID, OrderDetailID, TransactionID and ComputerID with
        ' colons and uses 0 for nulls, for example "15:3:120:2". A missing product shows "**" plus
        ' OtherFoodName. A transaction with MemberDiscountID 0 shows "**" plus TransactionName.
        ' CommissionPrice adds its VAT part when VATType is 1. Because the dt.LangID test and the
        ' appended c.StaffID test sit in WHERE, rows with no matching document type or staff are
        ' dropped even though those joins are outer.
        MetaTable = "select CONCAT(ph.PackageHistoryID,':',IF(b.OrderDetailID is NULL,'0',b.OrderDetailID),':',IF(b.TransactionID is NULL,'0',b.TransactionID),':',IF(b.ComputerID is NULL,'0',b.ComputerID)) AS PrimaryKey,a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,DocumentTypeHeader,a.SaleDate,f.SalePrice,c.StaffID,c.StaffFirstName,c.StaffLastName,b.ProductID, " _
        & "IF(d.ProductName is NULL, CONCAT(""**"",b.OtherFoodName),d.ProductName) AS ProductName,b.Amount,b.StartTime,b.DurationTime,b.OrderStatusID, IF(a.MemberDiscountID = 0, CONCAT(""**"",a.TransactionName), CONCAT( e.MemberFirstName, "" "", e.MemberLastName)) AS MemberFullName, a.MemberDiscountID,IF(x.VATType=1,ph.CommissionPrice+ph.CommissionPriceVAT,ph.CommissionPrice) AS CommissionPrice," _
        & "p.ProductName AS PackageName,x.PackageID,x.ProductLevelID,x.PackageNumber from ordertransaction" & CheckImportTable & " a inner join orderdetail" & CheckImportTable & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" _
        & " inner join orderdiscountdetail" & CheckImportTable & " f ON b.TransactionID=f.TransactionID AND b.ComputerID=f.ComputerID AND b.OrderDetailID=f.OrderDetailID" _
        & " inner join PackageHistory ph ON b.OrderDetailID=ph.OrderDetailID AND b.TransactionID=ph.TransactionID AND b.ComputerID=ph.ComputerID" _
        & " inner join PackageDetail x ON ph.PackageID=x.PackageID AND ph.ProductLevelID=x.ProductLevelID" _
        & " inner join Products p ON x.ProductCode=p.ProductCode" _
        & " inner join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" _
        & " inner join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID AND x.ProductLevelID=pg.ProductLevelID" _
        & " left outer join OrderStaffDetail sd ON b.OrderDetailID=sd.OrderDetailID AND b.TransactionID=sd.TransactionID AND b.ComputerID=sd.ComputerID" _
        & " left outer join staffs c on sd.StaffID=c.StaffID" _
        & " left outer join products d ON b.ProductID = d.ProductID" _
        & " left outer join Members e ON a.MemberDiscountID=e.MemberID" _
        & " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID where a.TransactionStatusID=2 AND b.OrderStatusID IN (1,3,5) AND ph.PackageStatus=1 AND dt.LangID=" + LangID.ToString + SQLAdd1 + " order by a.SaleDate," + sortBy

        ' The ORDER BY is part of MetaTable, so the rows come back already sorted.
        Return objDB.List(MetaTable, objCnn)

    End Function

    ''' <summary>
    ''' Lists the pay types used in sessions, with a count per type. It reads the
    ''' Summary_SessionSummary table when one exists, and otherwise aggregates live order, payment
    ''' and session tables.
    ''' </summary>
    Function SessionReport_PayType(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim SQLAdd1 As String = ""
        Dim MetaTable As String
        Dim TempTable As DataTable
        Dim i As Integer
        ' COMMENT <> 'VIEW' keeps only a real table named summary_sessionsummary. A view with that
        ' name sends the call down the live-query path.
        Dim SQLCommand As String = "SHOW TABLE STATUS WHERE NAME='summary_sessionsummary' AND COMMENT <> 'VIEW'"
        TempTable = DBUtil.List(SQLCommand, objCnn)
        If TempTable.Rows.Count > 0 Then
            Dim PreGenData As String = 8
            ' Fills the summary data for this shop and date range before it is queried, so the
            ' counts below reflect the requested period.
            PreGenSQL.PrepareSummaryDataForCreateSaleReport(objDB, objCnn, 1, PreGenData, ShopID, StartDate, EndDate)
            ' ShopID "0" means all shops, and any other non-empty value becomes an IN list. If
            ' either date is empty, " AND 0=1" returns no rows but keeps the column layout.
            If ShopID = "0" And StartDate <> "" And EndDate <> "" Then
                SQLAdd1 = " AND (SessionDate >= " & StartDate & " and SessionDate < " & EndDate & ")"
            ElseIf ShopID <> "" And StartDate <> "" And EndDate <> "" Then
                SQLAdd1 = " AND (SessionDate >= " & StartDate & " and SessionDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
            Else
                SQLAdd1 = " AND 0=1"
            End If
            ' Each row counts summary records per pay type and carries that pay type's flags from
            ' PayType.
            MetaTable = "select count(*),c.TypeID As PayTypeID,c.PayType,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt from Summary_SessionSummary a, PayType c Where a.PayTypeID=c.TypeID  " & SQLAdd1 & " group by a.PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by c.TypeID"
            Return DBUtil.List(MetaTable, objCnn)
        Else

            ' Both the session date and the sale date must fall in the range, so a sale is counted
            ' only when it and its session lie inside the period.
            If StartDate <> "" And EndDate <> "" Then
                SQLAdd1 &= " AND (c.SessionDate >= " & StartDate & " AND c.SessionDate < " & EndDate & ")"
                SQLAdd1 &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            End If

            If ShopID > 0 Then
                SQLAdd1 &= " AND a.ShopID IN (" & ShopID.ToString & ")"
            End If

            ' Reads the property that decides how smart-card payments are grouped. If the row is
            ' missing, 0 is used.
            TempTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
            Dim UsedSmartCardInAllPayType As Integer = 0
            If TempTable.Rows.Count > 0 Then
                UsedSmartCardInAllPayType = TempTable.Rows(0).Item("PropertyValue")
            End If

            ' With 0, payments are grouped by PayTypeID. Otherwise a positive SmartcardType takes
            ' its place. For example, a payment with PayTypeID 1 and SmartcardType 5 is counted
            ' under type 5.
            If UsedSmartCardInAllPayType = 0 Then
                MetaTable = "select count(*),d.PayType,d.IsSale,d.TypeID As PayTypeID from ordertransaction a inner join paydetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                            " inner join paytype d ON b.PayTypeID=d.TypeID inner join session c ON a.CloseComputerID=c.computerid and a.sessionid=c.sessionid where a.TransactionStatusID=2 AND a.ReceiptID>0 " & SQLAdd1 + " group by d.PayType,d.IsSale,d.TypeID "
            Else
                MetaTable = "select count(*),d.PayType,d.IsSale,d.TypeID As PayTypeID from ordertransaction a inner join paydetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                    " inner join paytype d ON IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID)=d.TypeID inner join session c ON a.CloseComputerID=c.computerid and a.sessionid=c.sessionid where a.TransactionStatusID=2 AND a.ReceiptID>0 " & SQLAdd1 & " group by d.PayType,d.IsSale,d.TypeID "
            End If

            Return objDB.List(MetaTable, objCnn)
        End If


    End Function

    ''' <summary>
    ''' Returns one row per session and pay type, with payment totals, cash in/out and deposits. It
    ''' reads Summary_SessionSummary when that table exists, and otherwise builds the result from
    ''' three grouped subqueries joined to Session.
    ''' </summary>
    Function SessionReportSummary(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim SQLAdd1 As String = ""
        Dim CashMovementSql As String
        Dim PaySql As String
        Dim PaySmartCardNull As String = ""
        Dim SaleDateSql As String = ""
        Dim DepositSql As String
        Dim TempTable As DataTable
        Dim SQLStr As String
        Dim i As Integer
        Dim EqualStr As String

        ' Three filters are built from one date range. SQLAdd1 uses the session alias c and serves
        ' every live subquery. PaySmartCardNull has no alias and is used only on the summary
        ' table. SaleDateSql restricts the payment subquery alone.
        If StartDate <> "" And EndDate <> "" Then
            SQLAdd1 &= " AND (c.SessionDate >= " & StartDate & " AND c.SessionDate < " & EndDate & ")"
            PaySmartCardNull &= " AND (SessionDate >= " & StartDate & " AND SessionDate < " & EndDate & ")"
            SaleDateSql = " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If


        If ShopID > 0 Then
            SQLAdd1 &= " AND a.ShopID=" & ShopID.ToString
            PaySmartCardNull &= " AND ShopID=" & ShopID.ToString
        End If

        ' The summary table is used whenever it exists. The live queries below run only when it is
        ' absent.
        Dim HasSummaryTable As Boolean = getProp.CheckTableExist("Summary_SessionSummary", objCnn)
        If HasSummaryTable = False Then
            TempTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
            Dim UsedSmartCardInAllPayType As Integer = 0
            If TempTable.Rows.Count > 0 Then
                UsedSmartCardInAllPayType = TempTable.Rows(0).Item("PropertyValue")
            End If

            If UsedSmartCardInAllPayType = 0 Then
                EqualStr = " b.PayTypeID = d.TypeID "
            Else
                EqualStr = " IF (b.SmartcardType > 0, b.SmartCardType, b.PayTypeID) = d.TypeID "
            End If
            ' Payments are tied to the session through CloseComputerID, so a sale counts in the
            ' session of the computer that closed it. Results are grouped per session, computer
            ' and pay type.
            PaySql = "select a.sessionid, a.CloseComputerID as ComputerID, d.PayType,d.IsSale,d.TypeID As PayTypeID, d.ConvertPayTypeTo,  sum(b.Amount) as PayAmount" & _
            " from OrderTransaction a INNER JOIN PayDetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
            " inner join Session c ON a.CloseComputerID=c.computerid and a.sessionid=c.sessionid " & _
            " inner join paytype d ON " & EqualStr & " " & _
            " where a.TransactionStatusID=2 AND a.ReceiptID>0 " & SQLAdd1 & SaleDateSql & _
            " group by a.sessionid,a.CloseComputerID,d.PayType,d.IsSale,d.TypeID, d.ConvertPayTypeTo "

            ' The cash-out type held in CashOutTypeInDeposit is excluded from cash in/out.
            Dim CashOutTypeInDeposit As String = 6
            ' When the CashOutAmount column exists, the quantity is multiplied in. For example,
            ' CashMovement 1, CashOutPrice 100 and CashOutAmount 2 give 200. Without that column
            ' the result would be 100.
            If POSUtilSQL.IsFieldNameExist(objDB, objCnn, "CashOutOrderDetail", "CashOutAmount") Then
                CashMovementSql = "Sum(a.CashMovement * b.CashOutPrice * b.CashOutAmount) "
            Else
                CashMovementSql = "Sum(a.CashMovement * b.CashOutPrice) "
            End If
            SQLStr = "Select " & _
           "a.SessionID,a.ComputerID, " & _
           CashMovementSql & _
           " AS TotalCashInOut " & _
           "From CashOutOrderTransaction a, CashOutOrderDetail b, Session c " & _
           "where a.SessionID=c.SessionID AND a.ComputerID=c.ComputerID AND  " & _
           "a.TransactionStatusID = 2 AND " & _
           "a.TransactionID = b.TransactionID AND " & _
           "a.ComputerID = b.ComputerID AND " & _
           " b.CashOutType NOT IN (" + CashOutTypeInDeposit + ") " & SQLAdd1 & _
           " group by a.SessionID,a.ComputerID "
            ' From here CashMovementSql holds the whole cash subquery, not just the sum
            ' expression.
            CashMovementSql = SQLStr

            ' Sums the payments of completed transactions with SaleMode 4 per session and closing
            ' computer.
            DepositSql = "select a.SessionID,a.CloseComputerID As ComputerID,SUM(b.Amount) AS TotalDeposit" & _
            " from OrderTransaction a, Session c, PayDetail b" & _
            " where a.SessionID=c.SessionID AND a.CloseComputerID=c.ComputerID AND  a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TransactionStatusID=2 AND a.SaleMode=4 " & _
            SQLAdd1 & " group by a.SessionID,a.CloseComputerID"

            ' Starts from Session and outer-joins the three subqueries, so each session has one
            ' row per pay type. TotalCashInOut and TotalDeposit repeat on every pay-type row of
            ' that session. Sessions where all three values are null are left out.
            SQLStr = "select s.SessionID, s.ComputerID, s.SessionDate, s.OpenSessionAmount, s.CloseSessionAmount, s.OpenSessionDateTime, s.CloseSessionDateTime, " & _
                    " s.OpenStaffID, CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) as OpenStaff, " & _
                    " s.CloseStaffID, CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName) as CloseStaff," & _
                    " c.ComputerName, c.RegistrationNumber, " & _
                    " aa.PayType, aa.IsSale, aa.PayTypeID, aa.ConvertPayTypeTo, aa.PayAmount, bb.TotalCashInOut, cc.TotalDeposit" & _
                    " From Session s INNER JOIN ComputerName c ON s.ComputerID = c.ComputerID " & _
                    " LEFT OUTER JOIN Staffs s1 ON s.OpenStaffID = s1.StaffID" & _
                    " LEFT OUTER JOIN Staffs s2 ON s.CloseStaffID = s2.StaffID " & _
                    " LEFT OUTER JOIN (" & PaySql & ") aa" & _
                    " ON s.SessionID = aa.SessionID AND s.ComputerID = aa.ComputerID " & _
                    " left outer join (" & CashMovementSql & ") bb" & _
                    " ON s.SessionID=bb.SessionID AND s.ComputerID=bb.ComputerID " & _
                    " left outer join (" & DepositSql & ") cc" & _
                    " ON s.SessionID=cc.SessionID AND s.ComputerID=cc.ComputerID" & _
                    " Where NOT (aa.PayAmount IS NULL AND bb.TotalCashInOut IS NULL AND cc.TotalDeposit IS NULL)" & _
                    " Order By Sessiondate,OpenSessionDateTime,PayTypeID "

        Else
            ' "where 0=0" lets the filter strings, which all begin with AND, be appended as they
            ' are.
            SQLStr = "select * from Summary_SessionSummary where 0=0 " & PaySmartCardNull & " order by sessiondate,OpenSessionDateTime,PayTypeID"

        End If


        Return objDB.List(SQLStr, objCnn)
    End Function


End Class
