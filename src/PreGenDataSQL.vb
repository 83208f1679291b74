' PreGenDataSQL: makes ready the Summary_* data a sale report reads.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.PreGenDataSQL

    Public Class PreGenSQL
        ' ReportTypes lists the summaries the caller reads next, as codes joined by commas; ShopIDList
        ' (shop IDs joined by commas, "0" for every shop) and the dates bound the data it needs.
        ' Code 8 is the table Summary_SessionSummary, refreshed here. The Summary_* views of the other
        ' codes read the order tables directly, so readying them means making sure every one is there.
        Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal StaffRoleID As Integer, ByVal ReportTypes As String, ByVal ShopIDList As String, ByVal StartDate As String, ByVal EndDate As String)
            Dim codes As New List(Of String)(Split(Replace(ReportTypes, " ", ""), ","))
            If codes.Remove("8") Then RefreshSessionSummary(objDB, cnn, Replace(ShopIDList, " ", ""), StartDate.Trim("'"c), EndDate.Trim("'"c))
            If codes.Count > 0 Then Call New ReportModule.ReportV6().CheckConfigReport(0, cnn)
        End Sub

        ' Summary_SessionSummary holds a row for each session and pay type of a shop (ShopID is the
        ' session's shop), with the session's money, staff and computer, the amount paid by that
        ' type, the net cash in and out and the deposits of the session (all of them on each of its
        ' rows). A session with neither payments, cash movements nor deposits has no row. The rows of
        ' the shops and session dates asked for are made again from the order and cash tables.
        Private Shared Sub RefreshSessionSummary(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal ShopIDList As String, ByVal StartDate As String, ByVal EndDate As String)
            Dim payTypeJoin As String = " b.PayTypeID = d.TypeID "
            If CInt(pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(objDB, cnn, 2, 1, 16, 0)) <> 0 Then
                payTypeJoin = " IF (b.SmartcardType > 0, b.SmartCardType, b.PayTypeID) = d.TypeID "
            End If
            Dim cashAmount As String = "SUM(a.CashMovement * b.CashOutPrice)"
            If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(objDB, cnn, "CashOutOrderDetail", "CashOutAmount") Then
                cashAmount = "SUM(a.CashMovement * b.CashOutPrice * b.CashOutAmount)"
            End If
            Const sessions As String = " s.SessionDate >= @p0 AND s.SessionDate < @p1 AND (@p2 = '0' OR FIND_IN_SET(s.ProductLevelID, @p2) > 0) "

            objDB.sqlExecute("delete from Summary_SessionSummary where SessionDate >= @p0 AND SessionDate < @p1 AND (@p2 = '0' OR FIND_IN_SET(ShopID, @p2) > 0)", cnn, StartDate, EndDate, ShopIDList)
            objDB.sqlExecute("insert into Summary_SessionSummary (ShopID, SessionID, ComputerID, SessionDate, OpenSessionAmount, CloseSessionAmount, OpenSessionDateTime, CloseSessionDateTime," &
                " OpenStaffID, OpenStaff, CloseStaffID, CloseStaff, ComputerName, RegistrationNumber, PayType, IsSale, PayTypeID, ConvertPayTypeTo, PayAmount, TotalCashInOut, TotalDeposit)" &
                " select s.ProductLevelID, s.SessionID, s.ComputerID, s.SessionDate, s.OpenSessionAmount, s.CloseSessionAmount, s.OpenSessionDateTime, s.CloseSessionDateTime," &
                " s.OpenStaffID, CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName), s.CloseStaffID, CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName), c.ComputerName, c.RegistrationNumber," &
                " aa.PayType, aa.IsSale, aa.PayTypeID, aa.ConvertPayTypeTo, aa.PayAmount, bb.TotalCashInOut, cc.TotalDeposit" &
                " from Session s INNER JOIN ComputerName c ON s.ComputerID = c.ComputerID" &
                " LEFT OUTER JOIN Staffs s1 ON s.OpenStaffID = s1.StaffID LEFT OUTER JOIN Staffs s2 ON s.CloseStaffID = s2.StaffID" &
                " LEFT OUTER JOIN (select a.SessionID, a.CloseComputerID AS ComputerID, d.PayType, d.IsSale, d.TypeID AS PayTypeID, d.ConvertPayTypeTo, SUM(b.Amount) AS PayAmount" &
                "   from Session s INNER JOIN OrderTransaction a ON a.CloseComputerID = s.ComputerID AND a.SessionID = s.SessionID" &
                "   INNER JOIN PayDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID INNER JOIN PayType d ON " & payTypeJoin &
                "   where a.TransactionStatusID = 2 AND a.ReceiptID > 0 AND " & sessions &
                "   group by a.SessionID, a.CloseComputerID, d.PayType, d.IsSale, d.TypeID, d.ConvertPayTypeTo) aa ON s.SessionID = aa.SessionID AND s.ComputerID = aa.ComputerID" &
                " LEFT OUTER JOIN (select a.SessionID, a.ComputerID, " & cashAmount & " AS TotalCashInOut" &
                "   from Session s INNER JOIN CashOutOrderTransaction a ON a.SessionID = s.SessionID AND a.ComputerID = s.ComputerID" &
                "   INNER JOIN CashOutOrderDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID" &
                "   where a.TransactionStatusID = 2 AND b.CashOutType NOT IN (6) AND " & sessions &
                "   group by a.SessionID, a.ComputerID) bb ON s.SessionID = bb.SessionID AND s.ComputerID = bb.ComputerID" &
                " LEFT OUTER JOIN (select a.SessionID, a.CloseComputerID AS ComputerID, SUM(b.Amount) AS TotalDeposit" &
                "   from Session s INNER JOIN OrderTransaction a ON a.SessionID = s.SessionID AND a.CloseComputerID = s.ComputerID" &
                "   INNER JOIN PayDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID" &
                "   where a.TransactionStatusID = 2 AND a.SaleMode = 4 AND " & sessions &
                "   group by a.SessionID, a.CloseComputerID) cc ON s.SessionID = cc.SessionID AND s.ComputerID = cc.ComputerID" &
                " where " & sessions & " AND NOT (aa.PayAmount IS NULL AND bb.TotalCashInOut IS NULL AND cc.TotalDeposit IS NULL)", cnn, StartDate, EndDate, ShopIDList)
        End Sub
    End Class

End Namespace
