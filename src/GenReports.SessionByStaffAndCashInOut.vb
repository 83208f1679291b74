Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data.MySqlClient

Partial Public Class GenReports

    Public Function SessionReportByStaff(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strCondition As String = ""
        If StartDate <> "" And EndDate <> "" Then
            ' The date filter is added only when both bounds are given, and it is half-open. A
            ' session whose SessionDate equals EndDate is left out, while one equal to StartDate
            ' is kept. Both values are pasted into the SQL as they stand, so they must already be
            ' valid SQL literals or expressions.
            strCondition &= " AND (c.SessionDate >= " & StartDate & " AND c.SessionDate < " & EndDate & ")"
        End If

        ' A ShopID of zero or less adds no shop filter, so sessions from every shop are returned.
        If ShopID > 0 Then
            strCondition &= " AND a.ShopID=" & ShopID.ToString
        End If
        Dim strSQL As String, strType As String = "text"
        ' Every join to transactions, pay details, sessions, pay types and computers is an inner
        ' join. A session with no completed receipt therefore produces no row. Only the two staff
        ' joins are outer joins, so a missing staff record gives a NULL name instead of dropping
        ' the row. Each result row is one session, computer and pay type, with PayAmount summed
        ' over its pay details.
        strSQL = "select c.sessionid,c.sessiondate,c.OpenSessionAmount,c.CloseSessionAmount" _
            & ",a.CloseComputerID AS ComputerID,e.computername,e.registrationnumber" _
            & ",c.OpenSessionDateTime,c.CloseSessionDateTime,d.PayType,d.IsSale,d.TypeID As PayTypeID" _
            & ",c.OpenStaffID,CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff,c.CloseStaffID,CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff" _
            & ",sum(b.Amount) as PayAmount" _
            & " from ordertransaction a" _
            & " inner join paydetail b on a.transactionid=b.transactionid and a.computerid=b.computerid" _
            & " inner join session c on a.CloseComputerID=c.computerid and a.sessionid=c.sessionid" _
            & " inner join paytype d on b.PayTypeID=d.TypeID" _
            & " inner join computername e on a.CloseComputerID=e.computerid" _
            & " left outer join staffs os ON c.OpenStaffID=os.StaffID" _
            & " left outer join staffs cs ON c.CloseStaffID=cs.StaffID" _
            & " where a.TransactionStatusID=2 AND a.ReceiptID>0 " & strCondition _
            & " group by c.sessionid,c.sessiondate,c.OpenSessionAmount,a.computerid" _
            & ",c.OpenSessionDateTime,c.CloseSessionDateTime,d.PayType,d.IsSale,d.TypeID" _
            & ",c.OpenStaffID,c.CloseStaffID,e.computername,e.registrationnumber" _
            & ",CONCAT(os.StaffFirstName, ' ',os.StaffLastName),CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName)" _
            & " order by c.OpenStaffID,a.CloseComputerID,c.OpenSessionDateTime,d.TypeID,c.sessiondate"
        ' objDB.List runs the built query on the caller's open connection and returns the rows as
        ' a DataTable.
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' This overload does more than the first one. It also hands back per-session cash in/out
    ''' totals through the ByRef CashInOutDB. Its main query starts from Session, so sessions with
    ''' no sales can still appear.
    ''' </summary>
    Public Function SessionReportByStaff(ByRef CashInOutDB As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strCondition As String = ""

        ' Setting ProgramTypeID 2 / PropertyID 16 / KeyID 1 decides how a payment is matched to
        ' its pay type. A value of 1 makes the smartcard type take precedence.
        Dim PropertyValueDB As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        Dim flagSessionReportBySmartcardType As Boolean = False
        ' AndAlso keeps Rows(0) from being read when the setting row is missing. In that case the
        ' flag stays False.
        If PropertyValueDB.Rows.Count > 0 AndAlso PropertyValueDB.Rows(0).Item("PropertyValue") = 1 Then
            flagSessionReportBySmartcardType = True
        End If

        If StartDate <> "" And EndDate <> "" Then
            strCondition &= " AND (c.SessionDate >= " & StartDate & " AND c.SessionDate < " & EndDate & ")"
        End If

        If ShopID > 0 Then
            ' Unlike the first overload, the shop filter here is on the session's ProductLevelID.
            ' The cash query below also uses alias c for Session, so the same condition string
            ' works for both queries.
            strCondition &= " AND c.ProductLevelID=" & ShopID.ToString
        End If

        'Get cash out and cash in order to show the payment type
        Dim strCashInOutSQL As String, strRefundStatus As String
        Dim CashOutFieldName As String
        ' Detail lines with CashOutType 6 are left out of the cash totals.
        strRefundStatus = "6"

        ' The formula depends on the schema. When CashOutDetail has a CashOutAmount column, each
        ' line counts price times amount; otherwise only the price counts. For example,
        ' CashMovement 1, price 50, amount 3 gives 150 in the first case and 50 in the second. The
        ' sign of CashMovement carries into the sum.
        If IsFieldNameExist(objDB, objCnn, "CashOutOrderDetail", "CashOutAmount") Then
            CashOutFieldName = "Sum(a.CashMovement * b.CashOutPrice * b.CashOutAmount) "
        Else
            CashOutFieldName = "Sum(a.CashMovement * b.CashOutPrice) "
        End If
        ' Rows are grouped by session, computer and CashMovement, so each result row is one
        ' movement value's total for one session.
        strCashInOutSQL = "Select a.SessionID,a.ComputerID,a.CashMovement, " & CashOutFieldName & " AS TotalAmount" _
                & " From CashOutOrderTransaction a, CashOutOrderDetail b, Session c" _
                & " where a.SessionID=c.SessionID AND a.ComputerID=c.ComputerID AND " _
                & " a.TransactionStatusID = 2 AND a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID AND " _
                & " b.CashOutType NOT IN (" & strRefundStatus & ") " _
                & strCondition _
                & " group by a.SessionID,a.ComputerID,a.CashMovement"
        ' The cash table is written to the ByRef parameter. The caller gets it back, and the
        ' cleanup loop below also reads it.
        CashInOutDB = objDB.List(strCashInOutSQL, objCnn)

        'Get Transactions 
        Dim strSQL As String
        Dim strJoinPaytypeCon As String

        If Not flagSessionReportBySmartcardType Then
            strJoinPaytypeCon = " b.PayTypeID=d.TypeID "
        Else
            ' When the flag is on, a nonzero SmartcardType on the pay detail is used as the pay
            ' type ID; otherwise PayTypeID is used.
            strJoinPaytypeCon = " IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=d.TypeID "
        End If

        ' Session drives this query and everything else is left-joined. The completed-receipt
        ' conditions sit in the ON clause rather than WHERE, so a session with no qualifying sale
        ' still returns one row with NULL pay columns.
        strSQL = "Select c.sessionid,c.sessiondate,c.OpenSessionAmount,c.CloseSessionAmount,c.ComputerID AS ComputerID,e.computername,e.registrationnumber, " _
                & " c.OpenSessionDateTime,c.CloseSessionDateTime,d.PayType,d.IsSale,d.TypeID As PayTypeID," _
                & "c.OpenStaffID, CONCAT(s1.StaffFirstName, ' ',s1.StaffLastName) AS OpenStaff, " _
                & " c.CloseStaffID,CONCAT(s2.StaffFirstName, ' ',s2.StaffLastName) AS CloseStaff,sum(b.Amount) as PayAmount, d.ConvertPayTypeTo " _
                & " from Session c INNER JOIN ComputerName e ON c.ComputerID = e.ComputerID " _
                & " LEFT OUTER JOIN Staffs s1 ON c.OpenStaffID = s1.StaffID LEFT OUTER JOIN Staffs s2 ON c.CloseStaffID = s2.StaffID " _
                & " LEFT OUTER JOIN Ordertransaction a ON c.ComputerID = a.CloseComputerID AND c.SessionID = a.SessionID AND " _
                & " a.TransactionStatusID=2 AND a.ReceiptID > 0 " _
                & " LEFT OUTER JOIN Paydetail b on a.transactionid=b.transactionid and a.computerid=b.computerid " _
                & " LEFT OUTER JOIN paytype d on " & strJoinPaytypeCon _
                & " where 1=1 " & strCondition _
                & " group by c.sessionid,c.sessiondate,c.OpenSessionAmount,a.CloseComputerID,c.OpenSessionDateTime,c.CloseSessionDateTime," _
                & " d.PayType,d.IsSale,d.TypeID,c.OpenStaffID,c.CloseStaffID,e.computername,e.registrationnumber" _
                & ",CONCAT(s1.StaffFirstName, ' ',s1.StaffLastName), " _
                & " CONCAT(s2.StaffFirstName, ' ',s2.StaffLastName), d.ConvertPayTypeTo " _
                & " order by c.OpenStaffID,c.ComputerID,c.OpenSessionDateTime,d.TypeID,c.sessiondate"
        Dim dt As DataTable = objDB.List(strSQL, objCnn)

        'Remove Paytypeid=Null in Transaction but exist in cash in out 
        'Must remember that in session , there may be cash out, but there could be no transaction associated with 
        'Therefore, the paytypeid=null 
        Dim DR As DataRow()
        For I As Integer = 0 To dt.Rows.Count - 1
            If I = dt.Rows.Count Then
                Exit For
            End If
            If (IsDBNull(dt.Rows(I).Item("PayTypeID"))) Then
                ' The filter text is built from the row's own SessionID and ComputerID. It finds
                ' any cash totals recorded for that session on that computer.
                DR = CashInOutDB.Select("SessionID = " & dt.Rows(I).Item("SessionID") & " AND ComputerID = " & dt.Rows(I).Item("ComputerID"))
                If DR.Length = 0 Then
                    dt.Rows.RemoveAt(I)
                    I -= 1
                Else
                    ' A PayTypeID of -1 marks a session row that exists only because of cash
                    ' in/out, with no sales behind it.
                    dt.Rows(I).Item("PayTypeID") = -1
                End If
            End If
        Next

        Return dt
    End Function

    ''' <summary>
    ''' The result adds two sources. The first is manual voids in EDC_PaymentInfo recorded against
    ''' this session. The second is PayDetail amounts on the session's transactions with status 5 or
    ''' 8, SmartCardID 13 and CreditCardType 2. UNION ALL keeps both rows even when their sums are
    ''' equal.
    ''' </summary>
    Public Function Session_GetManualVoidQRPayment(ByVal objCnn As MySqlConnection, ByVal sessionID As Integer, ByVal sessionComputerID As Integer) As Decimal
        Dim sqlStr As String = "Select Sum(PaymentAmount) as VoidQRPaymentAmount " _
                                & "From EDC_PaymentInfo Where IsManualVoid = 1 AND " _
                                & "VoidSessionID = " & sessionID & " AND  VoidSessionComputerID = " & sessionComputerID _
                                & "  UNION ALL " _
                                & "Select SUM(pd.Amount) as VoidQRPaymentAmount " _
                                & "From OrderTransaction ot, PayDetail pd " _
                                & "Where ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID AND  " _
                                & "ot.SessionID = " & sessionID & " AND ot.CloseComputerID = " & sessionComputerID _
                                & " AND ot.TransactionStatusID IN (5,8) AND  pd.SmartCardID = 13 AND pd.CreditCardType = 2 "
        Dim dt As DataTable
        Try
            ' A failing query is swallowed and replaced by an empty table, so the function then
            ' returns 0.
            dt = objDB.List(sqlStr, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try

        ' Each SUM row is NULL when its source has no matches and is counted as 0. For example,
        ' sums of 120 and NULL return 120.
        Session_GetManualVoidQRPayment = 0
        For i As Integer = 0 To dt.Rows.Count - 1
            If IsDBNull(dt.Rows(i).Item("VoidQRPaymentAmount")) Then
                dt.Rows(i).Item("VoidQRPaymentAmount") = 0
            End If
            Session_GetManualVoidQRPayment += dt.Rows(i).Item("VoidQRPaymentAmount")
        Next
    End Function

    ''' <summary>
    ''' This gives the same two-source void total per session, over a shop and date range. Each
    ''' inner select is grouped by session, and the outer select groups again to merge the two
    ''' sources into one row per session. ShopID, StartDate and EndDate are always applied, so an
    ''' empty date or a zero shop does not widen the search.
    ''' </summary>
    Public Function Session_GetManualVoidQRPaymentDetail(ByVal objCnn As MySqlConnection, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer) As DataTable
        Dim sqlStr As String = "Select  ot.SessionID, ot.ComputerID, ot.SessionDate, " _
                                    & "Sum(VoidQRPaymentAmount) as VoidQRPaymentAmount " _
                                & "From (" _
                                & "Select  s.SessionID, s.ComputerID, s.SessionDate, " _
                                    & "Sum(PaymentAmount) as VoidQRPaymentAmount " _
                                  & "   From Session s, EDC_PaymentInfo e " _
                                  & "   Where s.ProductLevelID = " & ShopID & " AND s.SessionDate >= " & StartDate _
                                        & " AND s.SessionDate < " & EndDate _
                                        & " AND " _
                                        & "       s.SessionID = e.VoidSessionID AND s.ComputerID = e.VoidSessionComputerID AND e.IsManualVoid = 1 " _
                                    & "   Group By s.SessionID, s.ComputerID, s.SessionDate " _
                                & "   UNION ALL " _
                                & "   Select  s.SessionID, s.ComputerID, s.SessionDate, " _
                                    & "Sum(pd.Amount) as VoidQRPaymentAmount " _
                                & "   From Session s, OrderTransaction ot, PayDetail pd " _
                                & "  Where s.ProductLevelID = " & ShopID & " AND s.SessionDate >= " & StartDate _
                                & " AND s.SessionDate < " & EndDate _
                                & " AND " _
                                  & "    ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID AND " _
                                & "    ot.SessionID = s.SessionID AND ot.CloseComputerID = s.ComputerID AND " _
                                & "ot.TransactionStatusID IN (5,8) AND " _
                                & "    pd.SmartCardID = 13 AND pd.CreditCardType = 2 " _
                                & "   Group By s.SessionID, s.ComputerID, s.SessionDate " _
                                & ") ot Group By SessionID, ComputerID, SessionDate Order By SessionDate, ComputerID, SessionID "
        Dim dt As DataTable
        Try
            ' On error the returned table has no columns at all, so callers reading
            ' VoidQRPaymentAmount must allow for that.
            dt = objDB.List(sqlStr, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' This lists completed cash in/out transactions with their detail lines and staff. Each filter
    ''' is added only when its argument is set.
    ''' </summary>
    Public Function CashInOutDetails(ByVal SessionID As Integer, ByVal ComputerID As Integer, ByVal CashMovement As Integer _
                                     , ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strCondition As String = ""
        If SessionID > 0 Then
            strCondition &= " AND a.SessionID=" & SessionID.ToString
        End If

        If ComputerID > 0 Then
            strCondition &= " AND a.ComputerID=" & ComputerID.ToString
        End If

        ' CashMovement is an Integer, so this test holds for every value. The movement filter is
        ' therefore added on every call.
        If IsNumeric(CashMovement) Then
            strCondition &= " AND a.CashMovement=" & CashMovement.ToString
        End If

        Dim strSQL As String
        ' The date range here is on the cash-out date of the transaction, not on the session date.
        ' It is half-open, like the session queries above.
        If StartDate <> "" And EndDate <> "" Then
            strCondition &= " AND (a.CashOutDate >= " & StartDate & " AND a.CashOutDate < " & EndDate & ")"
        End If

        ' The left join to CashOutOrderDetail keeps transactions that have no detail lines. Rows
        ' come out in session, computer, movement and transaction order.
        strSQL = "select * from CashOutOrderTransaction a left outer join CashOutOrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" _
            & " left outer join Staffs s ON a.CashOutStaffID=s.StaffID" _
            & " where a.TransactionStatusID=2 " & strCondition _
            & " order by a.SessionID,a.ComputerID,a.CashMovement,a.TransactionID"

        Return objDB.List(strSQL, objCnn)
    End Function

End Class
