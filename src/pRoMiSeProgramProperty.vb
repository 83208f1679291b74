' pRoMiSeProgramProperty: the program settings kept in ProgramPropertyValue.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.pRoMiSeProgramProperty

    Public Class ProgramPropertyFunction
        ' The value of one setting, or DefaultValue when it is not set.
        Public Shared Function GetProgramPropertyValueInDB(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal ProgramTypeID As Integer, ByVal KeyID As Integer, ByVal PropertyID As Integer, ByVal DefaultValue As Object) As Object
            Dim dt As DataTable = objDB.List("select PropertyValue from ProgramPropertyValue where ProgramTypeID=@p0 AND KeyID=@p1 AND PropertyID=@p2", cnn, ProgramTypeID, KeyID, PropertyID)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return DefaultValue
            Return dt.Rows(0)(0)
        End Function
    End Class

End Namespace
