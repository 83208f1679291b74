Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeClass.Configuration.CPreferences
Imports BackOfficeClass.CProduct
Imports pRoMiSeLanguage.CLanguage



Partial Public Class GenReports

    ''' <summary>
    ''' This returns receipt-number ranges and VAT totals for DocType 8 receipts. Rows are per sale
    ''' date, and also per closing computer when FrontSystemType is 1. A temporary table first holds
    ''' the MIN/MAX receipt numbers for each key. A second query joins it back to sum VATable and
    ''' VAT and to add the document header in the LangID language.
    ''' </summary>
    Public Function SaleVATReports_A(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim ShopCode As String
        Dim ShopImportCode As String
        Dim dsTotalReceipt As DataTable
        Dim dt As DataTable

        Dim PReferences As New CPreferences
        Dim dtProperty As DataTable

        '30-10-2020
        Dim tmp As String = ""
        Dim i As Integer

        ' Rows(0) is read without a count check, so property 1 must exist.
        dtProperty = PReferences.PropertyInfo(1, objCnn)

        ' With ImportDataToCopyTable set to 1, the shop ID is left-padded with zeros to four
        ' digits and used as a table-name suffix. ShopID 7 gives "0007" and reads
        ' OrderTransaction0007. A shop ID of four or more digits gets no padding: 12345 stays
        ' "12345".
        If dtProperty.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For i = 1 To 4 - Len(ShopID.ToString)
                tmp = tmp & "0"
            Next
            ShopCode = tmp & ShopID.ToString
        Else
            ShopCode = ""
        End If

        Dim Condition As String = ""
        Dim CriteriaCondition As String = ""
        Dim TempCond As String = ""
        Dim DummyCond As String = ""

        ' ShopID 0 or less adds no shop filter.
        If ShopID > 0 Then
            Condition = Condition & " AND a.ShopID IN (" & ShopID.ToString & ")"
            CriteriaCondition = CriteriaCondition & " AND ShopID IN (" & ShopID.ToString & ")"
            TempCond = TempCond & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Both dates are raw SQL literals. The range includes the start and excludes the end.
        If (StartDate <> "") And (EndDate <> "") Then
            Condition = Condition & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            CriteriaCondition = CriteriaCondition & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            TempCond = TempCond & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' Condition always limits rows to DocType 8, which the queries below also state directly.
        Condition = Condition & " AND a.DocType IN (8)"

        Dim GroupList As String = " a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        Dim GroupType As Integer = 0
        Dim JoinPick As String = ""
        Dim FieldPick As String = ",a.ReceiptID As ReceiptID,a.ReceiptMonth As ReceiptMonth,a.ReceiptYear As ReceiptYear"
        Dim FieldPickB As String = ",a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        Dim FieldPickC As String = ",a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        ' Program property 30 is read per shop. Values 2, 3 and 4 switch receipt numbering to
        ' PickTransactionDetail. Any other value, or no row, keeps the receipt numbers on
        ' OrderTransaction.
        dt = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=1 AND PropertyID=30 AND KeyID=" & ShopID.ToString, objCnn)
        If dt.Rows.Count > 0 Then
            Select Case dt.Rows(0).Item("PropertyValue")
                Case 2, 3, 4  '4-1-2020
                    ' This inner join also limits the summed VAT to transactions that have a pick
                    ' row.
                    JoinPick = " inner join PickTransactionDetail pt ON a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID "
                    FieldPick = ",pt.ReceiptID As ReceiptID,pt.ReceiptMonth As ReceiptMonth,pt.ReceiptYear As ReceiptYear"
                    FieldPickB = ",pt.ReceiptYear,pt.ReceiptMonth,pt.ReceiptID"
                    FieldPickC = ",pt.ReceiptYear,pt.ReceiptMonth,pt.ReceiptID"
                    GroupType = 2


            End Select
        End If

        ' The table is dropped first so that a second call on the same connection can create it
        ' again.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMinMaxTran", objCnn)
        ' A FrontSystemType of 1 splits every row by CloseComputerID. Any other value groups by
        ' sale date only.
        If dtProperty.Rows(0).Item("FrontSystemType") = 1 Then
            objDB.sqlExecute("create temporary table DummyMinMaxTran (SaleDate date,ComputerID int, MinID int, MinMonth int, MinYear int, MaxID int, MaxMonth int, MaxYear int)", objCnn)

            If GroupType = 2 Then
                ' The INSERT fills the columns by position. The SELECT order (date, computer,
                ' three MINs, three MAXs) must match the CREATE, and the aliases are ignored. Each
                ' MIN and MAX is taken per column on its own, so the three Min values need not
                ' come from the same receipt.
                ShopImportCode = "select a.SaleDate,a.CloseComputerID,MIN(pt.ReceiptID) AS ReceiptID,MIN(pt.ReceiptMonth) AS ReceiptMonth,MIN(pt.ReceiptYear) AS ReceiptYear, " &
                "MAX(pt.ReceiptID) AS MaxReceiptID,MAX(pt.ReceiptMonth) AS MaxReceiptMonth,MAX(pt.ReceiptYear) AS MaxReceiptYear " &
                "From OrderTransaction" & ShopCode & " a, PickTransactionDetail pt " &
                "WHERE a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID and a.ReceiptID > 0 AND a.DocType IN (8) " & Condition & " group by a.SaleDate,a.CloseComputerID Order By a.SaleDate,a.CloseComputerID"
            Else
                ShopImportCode = "select a.SaleDate,a.CloseComputerID,MIN(a.ReceiptID) AS ReceiptID,MIN(a.ReceiptMonth) AS ReceiptMonth,MIN(a.ReceiptYear) AS ReceiptYear, " & _
                "MAX(a.ReceiptID) AS MaxReceiptID,MAX(a.ReceiptMonth) AS MaxReceiptMonth,MAX(a.ReceiptYear) AS MaxReceiptYear From OrderTransaction" & ShopCode & " a WHERE a.ReceiptID > 0 AND a.DocType IN (8) " & Condition & " Group by a.SaleDate,a.CloseComputerID Order By a.SaleDate,a.CloseComputerID"
            End If

            objDB.sqlExecute("insert into DummyMinMaxTran " & ShopImportCode, objCnn)


            ' The MIN/MAX ranges include every status with a receipt number, but the VAT sums
            ' count only status 2. DocumentType is outer-joined, yet dt.LangID is tested in WHERE.
            ' Rows with no DocumentType entry for that language and computer therefore drop out.
            ShopImportCode = "select a.SaleDate,a.CloseComputerID AS ComputerID,t.RegistrationNumber,MinID AS ReceiptID,MinMonth AS ReceiptMonth,MinYear AS ReceiptYear, " &
                " MaxID AS MaxReceiptID,MaxMonth AS MaxReceiptMonth,MaxYear AS MaxReceiptYear,DocumentTypeHeader," & _
            "SUM(a.TransactionVatable) AS TransactionVatable," & _
                " SUM(a.TransactionVAT) AS TransactionVAT from ordertransaction" & ShopCode & " a " & JoinPick & " inner join DummyMinMaxTran e ON a.SaleDate=e.SaleDate AND a.CloseComputerID=e.ComputerID " & _
            " inner join ComputerName t ON a.CloseComputerID=t.ComputerID  left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & _
            "where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.DocType IN (8) AND dt.LangID=" & LangID.ToString & Condition & " group by a.SaleDate,a.CloseComputerID,t.RegistrationNumber Order By a.SaleDate,a.CloseComputerID"
        Else
            ' This table has no ComputerID column, so it matches the date-only SELECTs below.
            objDB.sqlExecute("create temporary table DummyMinMaxTran (SaleDate date, MinID int, MinMonth int, MinYear int, MaxID int, MaxMonth int, MaxYear int)", objCnn)


            If GroupType = 2 Then
                ShopImportCode = "select a.SaleDate,MIN(pt.ReceiptID) AS ReceiptID,MIN(pt.ReceiptMonth) AS ReceiptMonth,MIN(pt.ReceiptYear) AS ReceiptYear, " & _
                "MAX(pt.ReceiptID) AS MaxReceiptID,MAX(pt.ReceiptMonth) AS MaxReceiptMonth,MAX(pt.ReceiptYear) AS MaxReceiptYear From OrderTransaction" & ShopCode & " a, PickTransactionDetail pt WHERE a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID and a.ReceiptID > 0 AND a.DocType IN (8) " & Condition & " group by a.SaleDate Order By a.SaleDate"
            Else
                ShopImportCode = "select a.SaleDate,MIN(a.ReceiptID) AS ReceiptID,MIN(a.ReceiptMonth) AS ReceiptMonth,MIN(a.ReceiptYear) AS ReceiptYear, " & _
                "MAX(a.ReceiptID) AS MaxReceiptID,MAX(a.ReceiptMonth) AS MaxReceiptMonth,MAX(a.ReceiptYear) AS MaxReceiptYear From OrderTransaction" & ShopCode & " a WHERE a.ReceiptID > 0 AND a.DocType IN (8) " & Condition & " group by a.SaleDate Order By a.SaleDate"
            End If
            objDB.sqlExecute("insert into DummyMinMaxTran " & ShopImportCode, objCnn)

            ' RegistrationNumber is returned as an empty string so both branches produce the same
            ' column set.
            ShopImportCode = "select a.SaleDate,MinID AS ReceiptID,MinMonth AS ReceiptMonth,MinYear AS ReceiptYear," & _
                "MaxID AS MaxReceiptID,MaxMonth AS MaxReceiptMonth, MaxYear AS MaxReceiptYear,DocumentTypeHeader," &
                "SUM(a.TransactionVatable) AS TransactionVatable," &
                "SUM(a.TransactionVAT) AS TransactionVAT,  '' AS RegistrationNumber  from ordertransaction" & ShopCode & " a " & JoinPick & " inner join DummyMinMaxTran e ON a.SaleDate=e.SaleDate  left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & _
                "where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.DocType IN (8) AND dt.LangID=" & LangID.ToString & Condition & " group by a.SaleDate  Order By a.SaleDate"

        End If

        '30-10-2020
        dsTotalReceipt = objDB.List(ShopImportCode, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        ' The temporary table is dropped after the final query has been read into dsTotalReceipt.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMinMaxTran", objCnn)
        Return dsTotalReceipt
    End Function

    ''' <summary>
    ''' This overload passes receiptSaleNonSaleType 1, which falls into the Case Else status filter.
    ''' </summary>
    Public Function MonthlyFinalcialReport(ByRef dtTable As DataTable, ByRef PaymentData As DataTable, ByRef VoidData As DataTable, ByVal TempTable As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopIDList As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String

        Return MonthlyFinalcialReport(dtTable, PaymentData, VoidData, TempTable, StartDate, EndDate, ShopIDList, SelMonth, SelYear, 1, objCnn)

    End Function

    ''' <summary>
    ''' The ByRef DataTables carry the results: daily rows, per-pay-type payments and per-shop
    ''' voids. The function always returns "Success". TempTable must already exist on this
    ''' connection with a DayData column of day-of-month numbers, and it is dropped before the
    ''' function returns.
    ''' </summary>
    Public Function MonthlyFinalcialReport(ByRef dtTable As DataTable, ByRef PaymentData As DataTable, ByRef VoidData As DataTable, ByVal TempTable As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopIDList As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal receiptSaleNonSaleType As Integer, ByVal objCnn As MySqlConnection) As String

        Dim Condition, StatusCond, VoidStatusCond, TransactionQuery As String

        Dim dt As DataTable
        Dim UseSmartCardType As Boolean

        ' Program property 16 turns on smart-card pay-type mapping only when its value is 1. A
        ' missing row leaves it off.
        dt = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        UseSmartCardType = False
        If dt.Rows.Count > 0 Then
            If dt.Rows(0).Item("PropertyValue") = 1 Then   '1=yes
                UseSmartCardType = True
            End If
        End If

        ' Condition starts as Nothing, which & treats as empty. If either date is blank, "0=1"
        ' makes the transaction queries match nothing, but dtTable still lists every TempTable day
        ' because of the outer join.
        If (Trim(StartDate) <> "") And (Trim(EndDate) <> "") Then
            Condition = Condition & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate
        Else
            Condition = Condition & " AND 0=1"
        End If

        ' ShopIDList is pasted into IN (...) as given, so it must be a comma-separated list of
        ' numeric IDs.
        If (Trim(ShopIDList) <> "") Then
            Condition = Condition & " AND a.ShopID IN (" & ShopIDList & ")"
        End If

        ' Type 2 reports status 11 outside DocTypes 4 and 8, with voids of status 12 and 13. Type
        ' 3 combines both sets. Every other value reports status 2 on DocTypes 4 and 8, with voids
        ' of status 5 and 8.
        Select Case receiptSaleNonSaleType
            Case 2
                StatusCond = " AND a.TransactionStatusID = 11 AND a.DocType NOT IN (4,8) "
                VoidStatusCond = " AND a.TransactionStatusID IN (12,13) "
            Case 3
                StatusCond = " AND a.TransactionStatusID IN (2,11) "
                VoidStatusCond = " AND a.TransactionStatusID IN (5,8,12,13) "
            Case Else
                StatusCond = " AND a.TransactionStatusID = 2 AND a.DocType IN (4,8) "
                VoidStatusCond = " AND a.TransactionStatusID IN (5,8) "
        End Select




        ' Each TempTable day is left-joined to per-shop daily aggregates, so a day with no sales
        ' keeps null totals, and a day with several shops repeats once per shop. TotalDiff is pay
        ' minus sale, and TotalBillRounding counts receipts where they differ. For example, pay
        ' 100 against sale 99.75 gives 0.25 and counts one bill.
        TransactionQuery = "select * from " & TempTable & " aa left outer join (select a.ShopID,DAYOFMONTH(a.SaleDate) As DayVal,count(*) As TotalBill,SUM(NoCustomer) As TotalCustomer," & "SUM(ReceiptTotalAmount) As TotalQty, " & "SUM(ReceiptPayPrice) As TotalPay,SUM(ReceiptSalePrice) As TotalSale, SUM(TransactionVAT) As TotalVAT, " & " SUM(ReceiptDiscount) As TotalDiscount,SUM(ReceiptPayPrice-ReceiptSalePrice) As TotalDiff,SUM(IF(ReceiptDiscount > 0,1,0)) As TotalBillDisc, SUM(IF(ReceiptPayPrice - ReceiptSalePrice <> 0,1,0)) As TotalBillRounding  " & _
                "from OrderTransaction a where a.ReceiptID>0 " & Condition & StatusCond & " group by ShopID,DAYOFMONTH(a.SaleDate) ) bb ON aa.DayData=bb.DayVal order by aa.DayData "
        dtTable = objDB.List(TransactionQuery, objCnn)

        ' Void totals are grouped per shop only and are not split by day.
        TransactionQuery = _
                "select ShopID,count(*) As TotalBillVoid,SUM(ReceiptTotalAmount) As TotalQtyVoid,SUM(ReceiptPayPrice) As TotalVoid " & _
                " from ordertransaction a where ReceiptID>0 " & Condition & VoidStatusCond & " group by ShopID"
        VoidData = objDB.List(TransactionQuery, objCnn)

        ' With mapping on, a non-zero SmartcardType replaces PayTypeID in the match. For example,
        ' PayTypeID 3 with SmartcardType 9 is reported under pay type 9.
        Dim smarcardCdn As String
        If UseSmartCardType = False Then  '1=Yes
            smarcardCdn = " b.PayTypeID=c.TypeID "
        Else
            smarcardCdn = " IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
        End If

        ' The outer joins keep receipts that have no payment line, and these group under a null
        ' type. Counting distinct TransactionID and ComputerID pairs counts a bill once per pay
        ' type, even when it has several payment lines of that type.
        TransactionQuery = "select ShopID,c.TypeID as PayTypeID, c.PayTypeCode As PayTypeCode, c.PayType As PayTypeName, Count(distinct a.TransactionID,a.ComputerID) As TotalBill,SUM(b.Amount) As TotalPay from " & _
                " ordertransaction a left outer join paydetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                " left outer join PayType c ON " & smarcardCdn & " where a.ReceiptID>0 " & Condition & StatusCond & _
                " group by ShopID, c.TypeID,c.PayTypeCode,c.PayType order by PayTypeID,PayTypeName"
        PaymentData = objDB.List(TransactionQuery, objCnn)

        ' TempTable is dropped here, so the caller has to recreate it before every call.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempTable, objCnn)

        Return "Success"
    End Function


    ''' <summary>
    ''' This version reads only transactions that have a PickTransactionDetail row, with the status
    ''' fixed at 2 and DocTypes 4 and 8. Voids are any status other than 2 and are not limited by
    ''' DocType.
    ''' </summary>
    Public Function MonthlyFinalcialReportB(ByRef dtTable As DataTable, ByRef PaymentData As DataTable, ByRef VoidData As DataTable, ByVal TempTable As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopIDList As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String

        Dim Condition, TransactionQuery As String

        Dim dt As DataTable
        Dim UseSmartCardType As Boolean

        dt = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
        UseSmartCardType = False
        If dt.Rows.Count > 0 Then
            If dt.Rows(0).Item("PropertyValue") = 1 Then   '1=yes
                UseSmartCardType = True
            End If
        End If


        ' As in MonthlyFinalcialReport, a blank date turns every transaction query into "0=1".
        If (Trim(StartDate) <> "") And (Trim(EndDate) <> "") Then
            Condition = Condition & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate
        Else
            Condition = Condition & " AND 0=1"
        End If

        If (Trim(ShopIDList) <> "") Then
            Condition = Condition & " AND a.ShopID IN (" & ShopIDList & ")"
        End If

        TransactionQuery = "select * from " & TempTable & " aa left outer join (select a.ShopID,DAYOFMONTH(a.SaleDate) As DayVal,count(*) As TotalBill,SUM(NoCustomer) As TotalCustomer," & "SUM(ReceiptTotalAmount) As TotalQty," & "SUM(ReceiptPayPrice) As TotalPay,SUM(ReceiptSalePrice) As TotalSale, SUM(TransactionVAT) As TotalVAT, " & "SUM(ReceiptDiscount) As TotalDiscount,SUM(ReceiptPayPrice-ReceiptSalePrice) As TotalDiff,SUM(IF(ReceiptDiscount > 0,1,0)) As TotalBillDisc,SUM(IF(ReceiptPayPrice - ReceiptSalePrice <> 0,1,0)) As TotalBillRounding " & _
                "from OrderTransaction a, PickTransactionDetail pt where a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID AND a.ReceiptID>0 AND a.TransactionStatusID=2 AND a.DocType IN (4,8) " _
                 & Condition & " group by ShopID,DAYOFMONTH(a.SaleDate) ) bb ON aa.DayData=bb.DayVal order by aa.DayData"
        dtTable = objDB.List(TransactionQuery, objCnn)

        ' This void query has no DocType filter, unlike the daily and payment queries.
        TransactionQuery = _
                "select ShopID,count(*) As TotalBillVoid,SUM(ReceiptTotalAmount) As TotalQtyVoid,SUM(ReceiptPayPrice) As TotalVoid " & _
                "from ordertransaction a, PickTransactionDetail pt where a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID AND a.TransactionStatusID<>2 AND a.ReceiptID>0 " & Condition & " group by ShopID"
        VoidData = objDB.List(TransactionQuery, objCnn)


        Dim smarcardCdn As String
        If UseSmartCardType = False Then  '1=Yes
            smarcardCdn = " b.PayTypeID=c.TypeID "
        Else
            smarcardCdn = " IF(SmartcardType <> 0,b.SmartcardType,b.PayTypeID)=c.TypeID "
        End If


        ' PaytypeOrdering is part of the GROUP BY so that the ORDER BY can use it. Within the same
        ' ordering, rows are sorted by type ID.
        TransactionQuery = "select ShopID,c.TypeID as PayTypeID, c.PayTypeCode As PayTypeCode, c.PayType As PayTypeName, Count(distinct a.TransactionID,a.ComputerID) As TotalBill,SUM(b.Amount) As TotalPay from " & _
                " ordertransaction a inner join PickTransactionDetail pt ON a.TransactionID=pt.TransactionID AND a.ComputerID=pt.ComputerID " & _
                " left outer join paydetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                " left outer join PayType c ON " & _
                smarcardCdn & _
                "Where a.ReceiptID>0 AND a.TransactionStatusID=2 AND a.DocType IN (4,8) " & Condition & " group by ShopID,c.TypeID,c.PayTypeCode,c.PayType,c.PaytypeOrdering order by PayTypeOrdering,PayTypeID "
        PaymentData = objDB.List(TransactionQuery, objCnn)

        ' The caller-supplied TempTable is dropped on success, as in MonthlyFinalcialReport.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempTable, objCnn)

        Return "Success"
    End Function


    ''' <summary>
    ''' Each filter is added only when its argument is non-empty, or positive for DataType and
    ''' GroupType. The shop lists and dates are pasted in raw. FileName is escaped with
    ''' MySqlHelper.EscapeString and quoted.
    ''' </summary>
    Public Function TransferDataLogDetail(ByVal FromShopID As String, ByVal ToShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal DataType As Integer, ByVal FileName As String, ByVal GroupType As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim Condition As String
        Dim SQLStr As String

        Condition = ""

        If FromShopID <> "" Then
            Condition = Condition & " AND a.FromShopID IN (" & FromShopID & ")"
        End If

        If ToShopID <> "" Then
            Condition = Condition & " AND a.DestinationShopID IN (" & ToShopID & ")"
        End If

        If (StartDate <> "") And (EndDate <> "") Then
            ' LogDateTime uses the same half-open range as the sales reports: the start is
            ' included and the end excluded.
            Condition = Condition & " AND (a.LogDateTime >= " & StartDate & " AND a.LogDateTime < " & EndDate & ")"
        End If

        If FileName <> "" Then
            Condition = Condition & " AND a.FileName='" & MySqlHelper.EscapeString(FileName) & "'"
        End If

        If DataType > 0 Then
            Condition = Condition & " AND a.DataType=" & DataType.ToString
        End If

        If GroupType > 0 Then
            Condition = Condition & " AND a.GroupType=" & GroupType.ToString
        End If

        ' "where 0=0" lets every optional filter begin with AND. The self-join on x takes
        ' ImportDateTime from the GroupType 2 log entry with the same file name and source shop.
        ' If several such entries exist, the source row is repeated once for each.
        SQLStr = "select a.*,t.*,b.ProductLevelCode AS FromShopCode,b.ProductLevelName AS FromShopName,c.ProductLevelCode AS ToShopCode,c.ProductLevelName AS ToShopName," & _
            "t.*,x.LogDateTime AS ImportDateTime " & _
            "from TransferDataLog a left outer join ProductLevel b ON a.FromShopID=b.ProductLevelID left outer join ProductLevel c ON a.DestinationShopID=c.ProductLevelID" & _
            " left outer join TransferDataType t ON a.DataType=t.DataTypeID left outer join TransferDataLog x ON a.FileName=x.FileName AND a.FromShopID=x.FromShopID AND x.GroupType=2" & _
            " where 0=0 " & Condition

        Return objDB.List(SQLStr, objCnn)

    End Function


End Class
