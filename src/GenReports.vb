Imports POSBackOfficeReport
Imports POSMySQL
Imports POSMySQL.GlobalFunctions
Imports CostingClass
Imports Microsoft.VisualBasic
Imports POSMySQL.POSControl

Partial Public Class GenReports
    Dim objDB As New CDBUtil
    Dim getDB As New DBInfo
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText
    Dim getInfo As New BackOfficeClass.Configuration.CCategory
    Dim CostInfo As New pRoMiSeCosting.CostClass
    Dim getProp As New BackOfficeClass.Configuration.CPreferences

    Dim DBUtil As New CDBUtil
    Dim Fm As New UtilityFunction
    Dim FormatObject As New FormatClass

    Public Function MaterialReports(ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal Radio3 As Boolean, ByVal Radio4 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim WhereCls As String = ""
        Dim dt As DataTable
        Dim ExtendQuery As String
        If ShopID > 0 Then
            WhereCls = WhereCls & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        If Radio1 Then
            If selMonth > 0 And IsNumeric(selMonth) Then
                WhereCls = WhereCls & " AND MONTH(a.SaleDate)=" & selMonth.ToString
            End If
            If selYear > 0 And IsNumeric(selYear) Then
                WhereCls = WhereCls & " AND YEAR(a.SaleDate)=" & selYear.ToString
            End If
        ElseIf Radio2 Then
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                WhereCls = WhereCls & " AND a.SaleDate BETWEEN " & DateFrom & " AND " & DateTo
            End If
        End If
        Dim GroupByCls As String = "MaterialCode"
        Dim ExtCol As String = ""
        If Radio4 Then
            ExtCol = ",SaleDate"
            GroupByCls = "SaleDate,MaterialCode"
        End If
        ExtendQuery = "SELECT e.MaterialCode,e.MaterialName,SUM(b.Amount*(d.MaterialAmount-IF(g.MaterialAmount is NULL,0,g.MaterialAmount) )) AS TotalAmount, f.UnitSmallName " & ExtCol & _
        " from ordertransaction a " & _
        "inner join orderdetail b ON a.transactionid=b.transactionid AND a.computerid=b.computerid " & _
        "inner join pcomponentgroup c ON b.ProductID=c.ProductID inner join productcomponent d ON c.PGroupID=d.PGroupID " & _
        "inner join Materials e ON d.MaterialID=e.MaterialID " & _
        "inner join UnitSmall f ON d.UnitSmallID=f.UnitSmallID " & _
        "LEFT OUTER JOIN OrderUnselectComponent g ON b.OrderDetailID=g.OrderDetailID AND b.TransactionID=g.TransactionID AND b.ComputerID=g.ComputerID AND e.MaterialID=g.MaterialID" & _
        " where 0=0 " & _
        "AND ((a.SaleDate >= c.StartDate AND c.EndDate is NULL) OR (a.SaleDate >= c.StartDate AND a.SaleDate <= c.EndDate))" & _
        " AND c.PGroupID=d.PGroupID" & _
        " AND c.ProductID=d.ProductID" & _
        " AND b.ProductSetType IN (0,3,5,-2,-4)" & _
        " AND a.TransactionStatusID=2 " & WhereCls & _
         " GROUP BY e.MaterialCode,e.MaterialName, f.UnitSmallName " & ExtCol & " HAVING TotalAmount>0 " & _
         "UNION ALL " & _
         "SELECT g.MaterialCode, g.MaterialName,SUM(b.Amount*d.MaterialAmount*e.MaterialAmount) As totalAmount, h.UnitSmallName " & ExtCol & _
        " from ordertransaction a, orderdetail b, pcomponentgroup c, productcomponent d, productcomponent e, products f, materials g, unitsmall h" & _
        " where a.transactionid=b.transactionid AND a.computerid=b.computerid" & _
        " AND b.ProductID=c.ProductID" & _
        " AND d.MaterialID=f.ProductID" & _
        " AND f.ProductSet=0" & _
        " AND ((a.SaleDate >= c.StartDate AND c.EndDate is NULL) OR (a.SaleDate >= c.StartDate AND a.SaleDate <= c.EndDate))" & _
        " AND c.PGroupID=d.PGroupID" & _
        " AND c.ProductID=d.ProductID" & _
        " AND b.ProductSetType IN (1)" & _
        " AND d.MaterialID=e.ProductID" & _
        " AND e.MaterialID=g.MaterialID" & _
        " AND e.UnitSmallID=h.UnitSmallID" & _
        " AND a.TransactionStatusID=2 " & WhereCls & _
         " GROUP BY g.MaterialCode,g.MaterialName,h.UnitSmallName" & ExtCol
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyCalMaterial", objCnn)
        If Radio4 = True Then
            objDB.sqlExecute("create temporary table DummyCalMaterial (MaterialCode varchar(50), MaterialName varchar(100), TotalAmount decimal(18,4), UnitSmallName varchar(50), SaleDate date)", objCnn)
        Else
            objDB.sqlExecute("create temporary table DummyCalMaterial (MaterialCode varchar(50), MaterialName varchar(100), TotalAmount decimal(18,4), UnitSmallName varchar(50))", objCnn)
        End If

        objDB.sqlExecute("insert into DummyCalMaterial " & ExtendQuery, objCnn)
        dt = objDB.List("SELECT MaterialCode,MaterialName,SUM(TotalAmount) AS TotalAmount,UnitSmallName" & ExtCol & " FROM DummyCalMaterial GROUP BY MaterialCode,MaterialName,UnitSmallName " & ExtCol & " ORDER BY " & GroupByCls, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyCalMaterial", objCnn)
        Return dt
    End Function

    Public Function RefillSmartCardReports(ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim WhereCls As String = ""
        If Trim(ShopIDList) <> "" Then
            WhereCls = WhereCls & " AND c.InsertProductLevelID IN (" & ShopIDList & ")"
        End If
        If Radio1 Then
            If selMonth > 0 And IsNumeric(selMonth) Then
                WhereCls = WhereCls & " AND MONTH(HistoryDateTime)=" & selMonth.ToString
            End If
            If selYear > 0 And IsNumeric(selYear) Then
                WhereCls = WhereCls & " AND YEAR(HistoryDateTime)=" & selYear.ToString
            End If
        ElseIf Radio2 Then
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                WhereCls = WhereCls & " AND HistoryDateTime >= " & DateFrom & " AND HistoryDateTime < " & DateTo
            End If
        End If
        Dim dt As DataTable
        Dim ExtendQuery As String
        Dim ExtCol As String = ""
        ExtendQuery = "Select pf.CardID, pf.MemberID,CONCAT(MemberFirstName, ' ', MemberLastName) as MemberName, m.MemberTelephone,m.MemberMobile, m.MemberCode, c.Amount AS RefillAmount, c.HistoryDateTime, c.InsertProductLevelID, d.ProductLevelName, CONCAT(StaffFirstName, ' ', StaffLastName) AS StaffName From SmartCardInfo  pf inner join Members m ON pf.MemberID = m.MemberID left outer join SmartCardHistory c on pf.CardID=c.CardID AND pf.ProductLevelID=c.ProductLevelID left outer join ProductLevel d ON c.InsertProductLevelID=d.ProductLevelID left outer join Staffs e ON c.StaffID=e.StaffID Where pf.Deleted = 0 " & WhereCls & " ORDER BY InsertProductLevelID,HistoryDateTime"
        dt = objDB.List(ExtendQuery, objCnn)
        Return dt
    End Function

    Public Function RefillPrepaidReports(ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim WhereCls As String = ""
        If Trim(ShopIDList) <> "" Then
            WhereCls = WhereCls & " AND c.InsertProductLevelID IN (" & ShopIDList & ")"
        End If
        If Radio1 Then
            If selMonth > 0 And IsNumeric(selMonth) Then
                WhereCls = WhereCls & " AND MONTH(HistoryDateTime)=" & selMonth.ToString
            End If
            If selYear > 0 And IsNumeric(selYear) Then
                WhereCls = WhereCls & " AND YEAR(HistoryDateTime)=" & selYear.ToString
            End If
        ElseIf Radio2 Then
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                WhereCls = WhereCls & " AND HistoryDateTime >= " & DateFrom & " AND HistoryDateTime < " & DateTo
            End If
        End If
        Dim dt As DataTable
        Dim ExtendQuery As String
        Dim ExtCol As String = ""
        ExtendQuery = "Select pf.CardID, pf.MemberID,CONCAT(MemberFirstName, ' ', MemberLastName) as MemberName, m.MemberTelephone,m.MemberMobile, m.MemberCode, c.Amount AS RefillAmount, c.HistoryDateTime, c.InsertProductLevelID, d.ProductLevelName, CONCAT(StaffFirstName, ' ', StaffLastName) AS StaffName From PrepaidCardInfo  pf inner join Members m ON pf.MemberID = m.MemberID left outer join PrepaidCardHistory c on pf.CardID=c.CardID AND pf.ProductLevelID=c.ProductLevelID left outer join ProductLevel d ON c.InsertProductLevelID=d.ProductLevelID left outer join Staffs e ON c.StaffID=e.StaffID Where pf.Deleted = 0 " & WhereCls & " ORDER BY InsertProductLevelID,HistoryDateTime"
        dt = objDB.List(ExtendQuery, objCnn)
        Return dt
    End Function

    Public Function SearchSmartCardMember(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, _
    ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal OrderByParam As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim WhereCls As String = ""
        Dim ExtCol As String = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"
        Dim dt As DataTable
        Dim ExtendQuery As String

        If Trim(OrderByParam) = "" Then OrderByParam = "pf.CardID,m.MemberFirstName,m.MemberLastName"
        If Trim(MemberCode) <> "" Then
            WhereCls = WhereCls & " AND m.MemberCode LIKE '%" & Trim(Replace(MemberCode, "'", "''")) & "%'"
        End If
        If Trim(MemberFirstName) <> "" Then
            WhereCls = WhereCls & " AND m.MemberFirstName LIKE '%" & Trim(Replace(MemberFirstName, "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            WhereCls = WhereCls & " AND m.MemberLastName LIKE '%" & Trim(Replace(MemberLastName, "'", "''")) & "%'"
        End If
        If Trim(MemberTelephone) <> "" Then
            WhereCls = WhereCls & " AND m.MemberTelephone LIKE '%" & Trim(Replace(MemberTelephone, "'", "''")) & "%'"
        End If
        If Trim(MemberMobile) <> "" Then
            WhereCls = WhereCls & " AND m.MemberMobile LIKE '%" & Trim(Replace(MemberMobile, "'", "''")) & "%'"
        End If
        If Trim(MemberGroupID) <> "" AndAlso (MemberGroupID <> "-1" And MemberGroupID <> 0) Then
            WhereCls = WhereCls & " AND mg.MemberGroupID=" & MemberGroupID
        End If
        If Trim(WhereCls) = "" And Not MemberGroupID = "-1" Then
            WhereCls = " And 0=1"
        End If

        ExtendQuery = "Select pf.CardID, ROUND(CurrentAmountMoney,2) as CurrentAmountMoney, DATE_FORMAT(ExpireDate,'%d %b %Y') as ExpireDate, pf.MemberID,CONCAT(MemberFirstName, ' ', MemberLastName) as MemberFullName, m.MemberTelephone,m.MemberMobile, m.MemberCode, ROUND(SUM(c.Amount),2) As RemainingAmount, pf.ProductLevelID, pl.ProductLevelName From SmartCardInfo  pf inner join Members m ON pf.MemberID = m.MemberID left outer join SmartCardHistory c on pf.CardID=c.CardID AND pf.ProductLevelID=c.ProductLevelID left outer join MemberGroup mg ON m.MemberGroupID=mg.MemberGroupID left outer join ProductLevel pl ON pf.ProductLevelID=pl.ProductLevelID Where (pf.Deleted = 0 And pf.MemberID <> 0 AND mg.MemberGroupID>1 AND pf.MemberOrStaff=0) " & WhereCls & " Group By pf.CardID, pf.ProductLevelID,pf.MemberID  ORDER BY " & OrderByParam
        dt = objDB.List(ExtendQuery, objCnn)
        Return dt
    End Function

    Public Function SmartCardDetails(ByVal CardID As Integer, ByVal ProductLevelID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim WhereCls As String = ""
        Dim ExtendQuery As String
        Dim dt As DataTable
        If CardID > 0 Then
            WhereCls = WhereCls & " AND a.CardID = " & CardID.ToString
        End If
        If ProductLevelID > 0 Then
            WhereCls = WhereCls & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If
        ExtendQuery = "select a.*,b.SaleDate,c.ProductLevelName AS CreateShop, d.ProductLevelName AS UseShop, e.ProductLevelName AS RefillShop, CONCAT(f.StaffFirstName, ' ', f.StaffLastName) AS StaffName, g.DocumentTypeHeader, b.ReceiptID, b.ReceiptMonth, b.ReceiptYear from smartcardhistory a left outer join ordertransaction b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join ProductLevel c ON a.ProductLevelID=c.ProductLevelID left outer join ProductLevel d ON b.ShopID=d.ProductLevelID left outer join ProductLevel e ON a.InsertProductLevelID=e.ProductLevelID left outer join Staffs f ON a.StaffID=f.StaffID left outer join DocumentType g ON b.CloseComputerID=g.ComputerID AND g.LangID=" & LangID.ToString & " AND g.DocumentTypeID=8 where 0=0 " & WhereCls & " order by a.TransactionID,a.HistoryDateTime"

        dt = objDB.List(ExtendQuery, objCnn)
        Return dt
    End Function

    Public Function SearchPrepaidMember(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, _
    ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal OrderByParam As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim WhereCls As String = ""
        Dim ExtCol As String = " MemberCode"
        Dim dt As DataTable
        Dim ExtendQuery As String

        If Trim(OrderByParam) = "" Then OrderByParam = "pf.CardID,m.MemberFirstName,m.MemberLastName"
        If Trim(MemberCode) <> "" Then
            WhereCls = WhereCls & " AND m.MemberCode LIKE '%" & Trim(Replace(MemberCode, "'", "''")) & "%'"
        End If
        If Trim(MemberFirstName) <> "" Then
            WhereCls = WhereCls & " AND m.MemberFirstName LIKE '%" & Trim(Replace(MemberFirstName, "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            WhereCls = WhereCls & " AND m.MemberLastName LIKE '%" & Trim(Replace(MemberLastName, "'", "''")) & "%'"
        End If
        If Trim(MemberTelephone) <> "" Then
            WhereCls = WhereCls & " AND m.MemberTelephone LIKE '%" & Trim(Replace(MemberTelephone, "'", "''")) & "%'"
        End If
        If Trim(MemberMobile) <> "" Then
            WhereCls = WhereCls & " AND m.MemberMobile LIKE '%" & Trim(Replace(MemberMobile, "'", "''")) & "%'"
        End If
        If Trim(MemberGroupID) <> "" AndAlso (MemberGroupID <> "-1" And MemberGroupID <> 0) Then
            WhereCls = WhereCls & " AND mg.MemberGroupID=" & MemberGroupID
        End If
        If Trim(WhereCls) = "" And Not MemberGroupID = "-1" Then
            WhereCls = " And 0=1"
        End If

        ExtendQuery = "Select pf.CardID, ROUND(CurrentAmountMoney,2) as CurrentAmountMoney, DATE_FORMAT(ExpireDate,'%d %b %Y') as ExpireDate,  pf.MemberID,CONCAT(MemberFirstName, ' ', MemberLastName) as MemberFullName, m.MemberTelephone,m.MemberMobile, m.MemberCode,  ROUND(SUM(c.Amount),2) As RemainingAmount, pf.ProductLevelID, pl.ProductLevelName From PrepaidCardInfo  pf inner join Members m ON pf.MemberID = m.MemberID  left outer join PrepaidCardHistory c on pf.CardID=c.CardID AND pf.ProductLevelID=c.ProductLevelID  left outer join MemberGroup mg ON m.MemberGroupID=mg.MemberGroupID left outer join ProductLevel pl ON pf.ProductLevelID=pl.ProductLevelID  Where (pf.Deleted = 0 And pf.MemberID <> 0 AND mg.MemberGroupID>1 AND pf.MemberOrStaff=0) " & WhereCls & " Group By pf.CardID, pf.ProductLevelID,pf.MemberID  ORDER BY " & OrderByParam
        dt = objDB.List(ExtendQuery, objCnn)
        Return dt
    End Function

    Public Function PrepaidDetails(ByVal CardID As Integer, ByVal ProductLevelID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim WhereCls As String = ""
        Dim ExtendQuery As String
        Dim dt As DataTable
        If CardID > 0 Then
            WhereCls = WhereCls & " AND a.CardID = " & CardID.ToString
        End If
        If ProductLevelID > 0 Then
            WhereCls = WhereCls & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If
        ExtendQuery = "select a.*,b.SaleDate,c.ProductLevelName AS CreateShop, d.ProductLevelName AS UseShop, e.ProductLevelName AS RefillShop, CONCAT(f.StaffFirstName, ' ', f.StaffLastName) AS StaffName, g.DocumentTypeHeader, b.ReceiptID, b.ReceiptMonth, b.ReceiptYear from prepaidcardhistory a left outer join ordertransaction b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join ProductLevel c ON a.ProductLevelID=c.ProductLevelID left outer join ProductLevel d ON b.ShopID=d.ProductLevelID left outer join ProductLevel e ON a.InsertProductLevelID=e.ProductLevelID left outer join Staffs f ON a.StaffID=f.StaffID left outer join DocumentType g ON b.CloseComputerID=g.ComputerID AND g.LangID=" & LangID.ToString & " AND g.DocumentTypeID=8 where a.PayTypeID=9 " & WhereCls & " order by a.TransactionID,a.HistoryDateTime"

        dt = objDB.List(ExtendQuery, objCnn)
        Return dt
    End Function

    Public Function CreditCardReport(ByVal LangID As Integer, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal GroupByOption As Integer, ByVal GroupDate As Boolean, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim OrderBy As String
        OrderBy = " Order By a.ShopID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        Return CreditCardReport(LangID, Radio1, Radio2, selMonth, selYear, DateFrom, DateTo, ShopIDList, GroupByOption, GroupDate, -99, OrderBy, objCnn) '-99=all credit card type

    End Function

    Public Function CreditCardReport(ByVal LangID As Integer, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal GroupByOption As Integer, ByVal GroupDate As Boolean, ByVal CCTypeID As Integer, ByVal OrderBy As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Return CreditCardReport(LangID, Radio1, Radio2, selMonth, selYear, DateFrom, DateTo, ShopIDList, GroupByOption, GroupDate, CCTypeID, 2, OrderBy, objCnn)
    End Function

    Public Function CreditCardReport(ByVal LangID As Integer, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal GroupByOption As Integer, ByVal GroupDate As Boolean, ByVal CCTypeID As Integer, ByVal forOriginalPayTypeID As Integer, ByVal OrderBy As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Return CreditCardReport(LangID, Radio1, Radio2, selMonth, selYear, DateFrom, DateTo, ShopIDList, "", GroupByOption, GroupDate, CCTypeID, forOriginalPayTypeID, OrderBy, objCnn)
    End Function

End Class
