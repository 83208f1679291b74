' Convenience overloads of the order-history report that fill in default arguments and forward to
' a fuller overload of CreateAllHistoryOfOrderReport, which builds the DataTable. The single-shop
' overloads always pass False for the summary flag and fresh DataTables. The 14-argument overload
' chains through the 15-argument one rather than calling the final overload directly.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports POSSQL
Imports ClassLanguage

Partial Public Class GenReports

#Region "Report"


    ''' <summary>
    ''' The shop and column DataTables are created here and no reference to them is kept, so the
    ''' caller gets no shop or front-function-column data back. An empty Boolean array is passed as
    ''' the display-type setting.
    ''' </summary>
    Public Function CreateHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal startSaleDate As String, ByVal endSaleDate As String, ByVal fSystemType As Integer, ByVal posComID As Integer, ByVal viewMoveTable As Boolean, ByVal viewMoveOrder As Boolean, ByVal viewDeleteOrder As Boolean, ByVal LangID As Integer, ByRef displayDetailForChangeCombineTable As Boolean) As DataTable
        Return CreateAllHistoryOfOrderReport(objCnn, shopID, startSaleDate, endSaleDate, fSystemType, posComID, viewMoveTable, viewMoveOrder, viewDeleteOrder, LangID, False, New DataTable, New DataTable, displayDetailForChangeCombineTable, New Boolean() {})
    End Function

    ''' <summary>
    ''' Like the previous overload, but it forwards the caller's own displayDataType array, so the
    ''' caller's choice of display types reaches the report builder.
    ''' </summary>
    Public Function CreateHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal startSaleDate As String, ByVal endSaleDate As String, ByVal fSystemType As Integer, ByVal posComID As Integer, ByVal viewMoveTable As Boolean, ByVal viewMoveOrder As Boolean, ByVal viewDeleteOrder As Boolean, ByVal LangID As Integer, ByRef displayDetailForChangeCombineTable As Boolean, ByRef displayDataType As Boolean()) As DataTable
        Return CreateAllHistoryOfOrderReport(objCnn, shopID, startSaleDate, endSaleDate, fSystemType, posComID, viewMoveTable, viewMoveOrder, viewDeleteOrder, LangID, False, New DataTable, New DataTable, displayDetailForChangeCombineTable, displayDataType)
    End Function

    ''' <summary>
    ''' False is passed as a literal to the ByRef combine-table flag of the next overload, so
    ''' whatever that call writes to the flag is discarded and never reaches this caller.
    ''' </summary>
    Public Function CreateAllHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal groupOfShopID As String, ByVal startSaleDate As String, ByVal endSaleDate As String, ByVal fSystemType As Integer, ByVal posComID As Integer, ByVal viewMoveTable As Boolean, ByVal viewMoveOrder As Boolean, ByVal viewDeleteOrder As Boolean, ByVal LangID As Integer, ByVal isForSummaryData As Boolean, ByRef dtShopData As DataTable, ByRef dtFrontFunctionColumn As DataTable) As DataTable
        Return CreateAllHistoryOfOrderReport(objCnn, groupOfShopID, startSaleDate, endSaleDate, fSystemType, posComID, viewMoveTable, viewMoveOrder, viewDeleteOrder, LangID, isForSummaryData, dtShopData, dtFrontFunctionColumn, False)
    End Function

    ''' <summary>
    ''' The caller's ByRef tables and combine-table flag are passed straight through, with an empty
    ''' Boolean array as the display-type setting.
    ''' </summary>
    Public Function CreateAllHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal groupOfShopID As String, ByVal startSaleDate As String, ByVal endSaleDate As String, ByVal fSystemType As Integer, ByVal posComID As Integer, ByVal viewMoveTable As Boolean, ByVal viewMoveOrder As Boolean, ByVal viewDeleteOrder As Boolean, ByVal LangID As Integer, ByVal isForSummaryData As Boolean, ByRef dtShopData As DataTable, ByRef dtFrontFunctionColumn As DataTable, ByRef displayDetailForChangeCombineTable As Boolean) As DataTable
        Return CreateAllHistoryOfOrderReport(objCnn, groupOfShopID, startSaleDate, endSaleDate, fSystemType, posComID, viewMoveTable, viewMoveOrder, viewDeleteOrder, LangID, isForSummaryData, dtShopData, dtFrontFunctionColumn, displayDetailForChangeCombineTable, New Boolean() {})
    End Function


#End Region


End Class
