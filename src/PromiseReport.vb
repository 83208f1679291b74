' Creates one instance of each of six helper classes as private fields whenever a PromiseReport
' object is constructed.
Partial Public Class PromiseReport


    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    Dim FormatDocNumber As New POSMySQL.GlobalFunctions.FormatText
    Dim getInfo As New BackOfficeClass.Configuration.CCategory
    Dim Fm As New POSMySQL.POSControl.UtilityFunction
    Dim FormatObject As New POSMySQL.POSControl.FormatClass

End Class
