' CostingClass: the material costs of the stock and costing reports.
Imports MySql.Data.MySqlClient

Namespace Global.CostingClass.pRoMiSeCosting

    Public Class CostClass
        Public Sub MaterialStdCost(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal cnn As MySqlConnection)
        End Sub
    End Class

End Namespace
