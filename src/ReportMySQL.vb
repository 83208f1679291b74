Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Public Class ReportMySQL

    ''' <summary>
    ''' Returns the PropertyValue of the first ProgramPropertyValue row with program type 2 and
    ''' property 15, converted implicitly to Integer, or 0 when no such row exists.
    ''' </summary>
    Public Shared Function ReportTypeForCompany(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim ss As String = "Select * From ProgramPropertyValue Where ProgramTypeID = 2 AND PropertyID = 15 "
        Dim dt As DataTable = dbUtil.List(ss, objCnn)
        If dt.Rows.Count = 0 Then Return 0
        Return dt.Rows(0)("PropertyValue")
    End Function

    ''' <summary>
    ''' True when at least one non-deleted EDC_TypeName row has type 21 or 22; a failing query is
    ''' replaced by an empty table, so errors give False.
    ''' </summary>
    Public Shared Function IsDisplayRefundCashInSaleReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim EDCTypes As String = "21, 22"

        Dim ss As String = "Select * From EDC_TypeName Where Deleted = 0 AND EDCTypeID IN (" & EDCTypes & ") "
        Dim dt As DataTable
        Try
            dt = dbUtil.List(ss, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try
        
        If dt.Rows.Count = 0 Then Return False
        Return True
    End Function
End Class
