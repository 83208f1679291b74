' Builds the table behind the history order movement report. CreateHistoryOrderDataTableStructure
' defines a 24-column schema in which the IDs are integers and every display value, including
' times, amounts and prices, is a preformatted string. InsertDataIntoHistoryOrderDataTable appends
' one movement row to such a table. StringForOrderDiffMinute turns a raw history row's order and
' move times into elapsed-minute text. The public CreateHistoryOrderReportDataTable overloads fill
' in defaults and chain down to an overload that also takes a Boolean array.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports BackOfficeClass
Imports POSMySQL
Imports POSBackOfficeReport
Imports pRoMiSeUtil
Imports pRoMiSeLanguage

Partial Public Class GenReports

#Region "History Order Movement Report"

    ''' <summary>
    ''' Returns a new, empty table with this schema. The column names must match the names that
    ''' InsertDataIntoHistoryOrderDataTable writes, or its assignments throw.
    ''' </summary>
    Private Function CreateHistoryOrderDataTableStructure() As DataTable
        Dim dtHistory As New DataTable
        dtHistory.Columns.Clear()
        dtHistory.Columns.Add("FromTransactionID", GetType(System.Int32))
        dtHistory.Columns.Add("FromComputerID", GetType(System.Int32))
        dtHistory.Columns.Add("ToTransactionID", GetType(System.Int32))
        dtHistory.Columns.Add("ToComputerID", GetType(System.Int32))
        dtHistory.Columns.Add("FromTableName", GetType(System.String))
        dtHistory.Columns.Add("ToTableName", GetType(System.String))
        dtHistory.Columns.Add("FrontFunctionID", GetType(System.Int16))
        dtHistory.Columns.Add("OperationCode", GetType(System.String))
        dtHistory.Columns.Add("OperationDesp", GetType(System.String))
        dtHistory.Columns.Add("MoveStaff", GetType(System.String))
        dtHistory.Columns.Add("MoveDateTime", GetType(System.String))
        dtHistory.Columns.Add("OrderDateTime", GetType(System.String))
        dtHistory.Columns.Add("DiffMinute", GetType(System.String))
        dtHistory.Columns.Add("ProductName", GetType(System.String))
        dtHistory.Columns.Add("PricePerUnit", GetType(System.String))
        dtHistory.Columns.Add("MoveAmount", GetType(System.String))
        dtHistory.Columns.Add("TotalMoveAmountPrice", GetType(System.String))
        dtHistory.Columns.Add("AfterMoveAmount", GetType(System.String))
        dtHistory.Columns.Add("TotalAfterMoveAmountPrice", GetType(System.String))
        dtHistory.Columns.Add("MoveFromReference", GetType(System.String))
        dtHistory.Columns.Add("MoveToReference", GetType(System.String))
        dtHistory.Columns.Add("FromPayTypeName", GetType(System.String))
        dtHistory.Columns.Add("ToPayTypeName", GetType(System.String))
        dtHistory.Columns.Add("HistoryNote", GetType(System.String))
        Return dtHistory
    End Function

    ''' <summary>
    ''' Maps each argument to one column and appends exactly one row per call to the caller's table.
    ''' frontFunctionID arrives as Int32 but its column is Int16, so the value must lie within
    ''' -32768 to 32767 or the assignment fails.
    ''' </summary>
    Private Sub InsertDataIntoHistoryOrderDataTable(ByVal dtHistory As DataTable, ByVal fromTransID As Int32, ByVal fromComID As Int32, _
                                  ByVal toTransID As Int32, ByVal toComID As Int32, ByVal fromTableName As String, _
                                  ByVal toTableName As String, ByVal frontFunctionID As Int32, _
                                  ByVal optCode As String, ByVal optDesp As String, ByVal moveStaff As String, _
                                  ByVal moveDateTime As String, ByVal orderDateTime As String, _
                                  ByVal diffMinute As String, ByVal productName As String, _
                                  ByVal pricePerUnit As String, ByVal moveAmount As String, ByVal moveAmountPrice As String, _
                                  ByVal afterMoveAmount As String, ByVal afterMoveAmountPrice As String, _
                                  ByVal moveFromRef As String, ByVal moveToRef As String, _
                                  ByVal fromPayTypeName As String, ByVal toPayTypeName As String, _
                                  ByVal historyNote As String)

        Dim row As DataRow

        ' NewRow gives a detached row with the table's schema; it becomes part of the table only
        ' when Rows.Add runs at the end.
        row = dtHistory.NewRow()
        row("OperationCode") = optCode
        row("OperationDesp") = optDesp
        row("FromTableName") = fromTableName
        row("ToTableName") = toTableName
        row("PricePerUnit") = pricePerUnit
        row("ProductName") = productName
        row("MoveAmount") = moveAmount
        row("TotalMoveAmountPrice") = moveAmountPrice
        row("AfterMoveAmount") = afterMoveAmount
        ' DataTable column lookup by name falls back to a case-insensitive match, so the lowercase
        ' first letter still resolves to the "TotalAfterMoveAmountPrice" column.
        row("totalAfterMoveAmountPrice") = afterMoveAmountPrice
        row("MoveStaff") = moveStaff
        row("MoveDateTime") = moveDateTime
        row("OrderDateTime") = orderDateTime
        row("DiffMinute") = diffMinute
        row("MoveFromReference") = moveFromRef
        row("MoveToReference") = moveToRef
        row("FromPayTypeName") = fromPayTypeName
        row("ToPayTypeName") = toPayTypeName


        ' The ID columns are typed integers, unlike the string columns above, so these values must
        ' convert to their column types.
        row("FromTransactionID") = fromTransID
        row("FromComputerID") = fromComID
        row("ToTransactionID") = toTransID
        row("ToComputerID") = toComID
        row("FrontFunctionID") = frontFunctionID
        row("HistoryNote") = historyNote

        dtHistory.Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Gives the time from order to move as whole minutes, adding ":seconds" only when seconds
    ''' remain, with no zero padding. Example: order 10:00:00 and move 10:02:05 give 125 seconds, so
    ''' the result is "2:5"; a 120-second gap gives "2". A null order time gives "".
    ''' </summary>
    Private Function StringForOrderDiffMinute(ByVal rHistory As DataRow) As String
        Dim secondDiff As Integer
        Dim minuteDiff As String
        Dim restSec As Integer
        Dim sResult As String
        Dim moveDateTime As DateTime
        Dim orderDateTime As DateTime

        ' The move time is read before the order time is checked. A DBNull MoveDateTime therefore
        ' fails the conversion to DateTime even when the order time is null.
        moveDateTime = rHistory("MoveDateTime")
        If IsDBNull(rHistory("OrderDateTime")) = True Then
            Return ""
        End If

        orderDateTime = rHistory("OrderDateTime")
        ' DateDiff with DateInterval.Second counts the second boundaries crossed between the two
        ' times. The result is negative when the move time precedes the order time.
        secondDiff = DateDiff(DateInterval.Second, orderDateTime, moveDateTime)
        ' Integer division truncates toward zero. The Integer quotient is implicitly converted to
        ' text when it is stored in the String variable.
        minuteDiff = secondDiff \ 60
        restSec = secondDiff Mod 60

        If restSec = 0 Then
            sResult = ""
            Return minuteDiff
        Else
            sResult = restSec
            Return minuteDiff & ":" & sResult
        End If

    End Function


    ''' <summary>
    ''' Uses False for displayDetailForChangeCombineTable and forwards everything else unchanged to
    ''' the five-argument overload.
    ''' </summary>
    Public Function CreateHistoryOrderReportDataTable(ByVal dtHistRawData As DataTable, _
                                                ByVal ShopID As Integer, _
                                                ByVal LangID As Integer, _
                                                ByVal objCnn As MySqlConnection) As DataTable
        Return CreateHistoryOrderReportDataTable(dtHistRawData, _
                                                 False, _
                                                 ShopID, _
                                                 LangID, _
                                                 objCnn)
    End Function


    Public Function CreateHistoryOrderReportDataTable(ByVal dtHistRawData As DataTable, _
                                                ByVal displayDetailForChangeCombineTable As Boolean, _
                                                ByVal ShopID As Integer, _
                                                ByVal LangID As Integer, _
                                                ByVal objCnn As MySqlConnection) As DataTable
        ' A zero-length array, not Nothing, is handed to the next overload, so it always receives
        ' an array object to work with.
        Dim ignoreThisRow() As Boolean = {}
        Return CreateHistoryOrderReportDataTable(dtHistRawData, _
                                                 displayDetailForChangeCombineTable, _
                                                 ignoreThisRow, _
                                                 ShopID, _
                                                 LangID, _
                                                 objCnn)
    End Function

#End Region

End Class
