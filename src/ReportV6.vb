' Creates a set of helper objects with each ReportV6 instance and exposes fixed integer codes for
' three companies.
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports POSBackOfficeReport
Imports BackOfficeClass.Configuration

Imports Newtonsoft.Json
Imports BackOfficeClass.Catalog
Imports CostingClass.pRoMiSeCosting
Imports System.Math


Imports pRoMiSeLanguage
Imports pRoMiSeProgramProperty
Imports POSDBSQLFront

Imports PreGenDataSQL
Imports BackOfficeClass
Imports pRoMiSeUtil

Partial Public Class ReportV6

    ''' <summary>
    ''' objDB and DBUtil are separate CDBUtil objects, and each instance of the class gets its own
    ''' pair.
    ''' </summary>
    Private objDB As New CDBUtil
    Private getDB As New DBInfo
    Private DateTimeUtil As New MyDateTime
    Private FormatDocNumber As New FormatText
    Private getInfo As New CCategory
    Private CostInfo As New CostClass
    Private getProp As New CPreferences
    Private DBUtil As New CDBUtil
    Private Fm As New UtilityFunction
    Private FormatObject As New FormatClass
    Private getReport As New GenReports

    ''' <summary>
    ''' These public constants are fixed at compile time and shared by all instances, and their
    ''' values 90, 91 and 92 are distinct.
    ''' </summary>
    Public Const FORCOMPANY_FENMENIX As Integer = 90
    Public Const FORCOMPANY_LANLAVEL As Integer = 91
    Public Const FORCOMPANY_GREYHOUND As Integer = 92

End Class
