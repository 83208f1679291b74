' BackOfficeClass: the shop's settings, document types and shops, as the back office keeps them.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.BackOfficeClass.Configuration

    Public Class CCategory
        Private objDB As New CDBUtil

        ' The document type rows of one computer, shop, type and language.
        Public Function GetDocType(ByVal ComputerID As Integer, ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal cnn As MySqlConnection) As DataTable
            Return objDB.List("select * from DocumentType where ComputerID=@p0 AND ShopID=@p1 AND DocumentTypeID=@p2 AND LangID=@p3", cnn, ComputerID, ShopID, DocumentTypeID, LangID)
        End Function

        ' One shop, or every shop for -999.
        Public Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal cnn As MySqlConnection) As DataTable
            Return objDB.List("select * from ProductLevel where (ProductLevelID=@p0 OR @p0=-999) order by ProductLevelOrder, ProductLevelID", cnn, ProductLevelID)
        End Function

        ' The shops a staff role may see: one shop, or all of them for -999.
        Public Function GetProductLevelAccess(ByVal ProductLevelID As Integer, ByVal StaffRoleID As Integer, ByVal cnn As MySqlConnection) As DataTable
            Return objDB.List("select pl.* from ProductLevel pl inner join StaffRoleProductLevelAccess a ON pl.ProductLevelID=a.ProductLevelID where a.StaffRoleID=@p1 AND (pl.ProductLevelID=@p0 OR @p0=-999) order by pl.ProductLevelOrder, pl.ProductLevelID", cnn, ProductLevelID, StaffRoleID)
        End Function

        Public Function GenerateGUID() As String
            Return Guid.NewGuid().ToString()
        End Function
    End Class

    Public Class CPreferences
        Private objDB As New CDBUtil

        ' The groups of settings rows held in the Property table.
        Public Enum group
            Shop = 1
        End Enum

        ' The settings row of one property group.
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal cnn As MySqlConnection) As DataTable
            Return objDB.List("select * from Property where PropertyID=@p0", cnn, PropertyID)
        End Function

        Public Function PropertyValue(ByVal ProgramTypeID As Integer, ByVal PropertyID As Integer, ByVal KeyID As Integer, ByVal cnn As MySqlConnection) As DataTable
            Return objDB.List("select * from ProgramPropertyValue where ProgramTypeID=@p0 AND PropertyID=@p1 AND KeyID=@p2", cnn, ProgramTypeID, PropertyID, KeyID)
        End Function

        ' True when a table or view of that name is in the current database.
        Public Function CheckTableExist(ByVal TableName As String, ByVal cnn As MySqlConnection) As Boolean
            Return objDB.List("select 1 from information_schema.TABLES where TABLE_SCHEMA=DATABASE() AND TABLE_NAME=LOWER(@p0)", cnn, TableName).Rows.Count > 0
        End Function

        Public Function CheckColumnExist(ByVal TableName As String, ByVal ColumnName As String, ByVal cnn As MySqlConnection) As Boolean
            Return objDB.List("select 1 from information_schema.COLUMNS where TABLE_SCHEMA=DATABASE() AND TABLE_NAME=LOWER(@p0) AND COLUMN_NAME=@p1", cnn, TableName, ColumnName).Rows.Count > 0
        End Function
    End Class

    Public Class CTax
    End Class

    Public Class CProductDept
    End Class

End Namespace
