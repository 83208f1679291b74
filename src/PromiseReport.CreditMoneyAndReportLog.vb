Imports POSMySQL
Imports MySql.Data.MySqlClient

Partial Public Class PromiseReport

    ''' <summary>
    ''' Returns the column to show as the product name, from program setting type 2, property 8, key
    ''' 1. Value 1 gives ProductName1 and 2 gives ProductDesp. A missing row, a non-numeric value or
    ''' any other number keeps ProductName.
    ''' </summary>
    Public Function ProductNameForReport(ByVal objCnn As MySqlConnection) As String

        Dim ProductName As String
        Dim dt As DataTable

        ProductName = "ProductName"

        dt = New DataTable
        dt = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=8 AND KeyID=1", objCnn)

        If dt.Rows.Count > 0 Then
            ' The numeric check comes first because comparing a non-numeric value with 1 would
            ' throw an invalid cast.
            If IsNumeric(dt.Rows(0)("PropertyValue")) Then
                If dt.Rows(0)("PropertyValue") = 1 Then
                    ProductName = "ProductName1"
                ElseIf dt.Rows(0)("PropertyValue") = 2 Then
                    ProductName = "ProductDesp"
                End If
            End If
        End If

        Return ProductName

    End Function

    ''' <summary>
    ''' ViewOption 0 lists credit money repayments from PayByCreditMoney, filtered by PayDate. Any
    ''' other value lists paid receipts with their payment rows, filtered by SaleDate. DateFrom and
    ''' DateTo are joined into the SQL as given, so they must already be quoted SQL literals, and
    ''' DateTo is exclusive.
    ''' </summary>
    Public Function CreditMoneyReport(ByVal ViewOption As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopID As Integer, ByVal PayTypeID As Integer, ByVal LangID As Integer, ByVal OrderParam As String, ByVal ZoneID As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim sql As String, WDate As String = ""

        ' Both dates must be non-blank for a date filter; one blank date leaves the period open at
        ' both ends.
        If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
            If ViewOption = 0 Then
                WDate = WDate & " AND c.PayDate >= " & DateFrom & " AND c.PayDate < " & DateTo
            Else
                WDate = WDate & " AND SaleDate >= " & DateFrom & " AND SaleDate < " & DateTo
            End If
        End If

        ' ShopID 0 or less keeps every shop.
        If ShopID > 0 Then
            WDate = WDate & " AND a.ShopID=" & ShopID.ToString
        End If

        ' ZoneID is a comma-joined list placed inside IN (...). When it is given, bills with no
        ' table, or with a table outside those zones, drop out.
        If Trim(ZoneID) <> "" Then
            WDate = WDate & " AND t.ZoneID IN (" & ZoneID & ")"
        End If

        ' A negative PayTypeID keeps every pay type. View 0 filters on the repayment's own pay
        ' type, and the other view filters on the bill's payment rows.
        If PayTypeID >= 0 Then
            If ViewOption = 0 Then
                WDate = WDate & " AND c.PayTypeID=" & PayTypeID.ToString
            Else
                WDate = WDate & " AND b.PayTypeID=" & PayTypeID.ToString
            End If
        End If

        ' OrderParam reaches only the view 0 ORDER BY; the other view always orders by receipt
        ' year, month and number.
        If Trim(OrderParam) = "" Then OrderParam = "PaidByName"

        If ViewOption = 0 Then

            sql = "select a.TransactionID, a.ComputerID, sum(payamount) AS TotalPay from paybycreditmoney a group by a.TransactionID, a.ComputerID"
            ' DummyCreditMoney holds each bill's total repaid over all PayByCreditMoney rows, with
            ' no date or shop filter. TotalPay is therefore the bill's whole repaid amount, while
            ' ThisPeriodPaid sums only the rows that pass the filters. Dropping the table first
            ' lets a second call on the same connection rebuild it.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyCreditMoney", objCnn)
            objDB.sqlExecute("create temporary table DummyCreditMoney (TransactionID int, ComputerID int, TotalPay decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummyCreditMoney " & sql, objCnn)

            sql = "SELECT c.ReceiptYear AS CMReceiptYear,c.ReceiptMonth AS CMReceiptMonth,c.ReceiptID AS CMReceiptID,c.CreditMoneyStatusID,CONCAT(sf1.StaffFirstName, ' ',sf1.StaffLastName) AS PaidStaffName,"
            sql = sql & "CONCAT(sf2.StaffFirstName,' ',sf2.StaffLastName) AS VoidStaffName,a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,"
            sql = sql & "a.ReceiptID,a.SaleDate, e.TotalPay, b.Amount AS TotalCreditMoney, b.PayDetailID,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,c.PayDate AS InsertDate, "
            sql = sql & "SUM(c.PayAmount) AS ThisPeriodPaid,dt.DocumentTypeHeader AS CMDocumentTypeHeader,dt1.DocumentTypeHeader "
            sql = sql & "FROM PayByCreditMoney c "
            sql = sql & "left outer join OrderTransaction a ON c.TransactionID=a.TransactionID AND c.ComputerID=a.ComputerID "
            sql = sql & "left outer join DummyCreditMoney e ON c.TransactionID=e.TransactionID AND c.ComputerID=e.ComputerID "
            sql = sql & "left outer join PayDetail b ON c.TransactionID=b.TransactionID AND c.ComputerID=b.ComputerID "
            sql = sql & "left outer join Members d ON a.MemberDiscountID=d.MemberID "
            sql = sql & "LEFT OUTER JOIN TableNo t ON a.TableID=t.TableID "
            sql = sql & "LEFT OUTER JOIN Staffs sf1 ON c.PaidStaffID=sf1.StaffID LEFT OUTER JOIN Staffs sf2 ON c.VoidStaffID=sf2.StaffID "
            sql = sql & "left outer join DocumentType dt ON c.DocType=dt.DocumentTypeID AND (c.CMComputerID=dt.ComputerID OR c.ShopID=dt.ShopID) "
            sql = sql & "left outer join DocumentType dt1 ON a.DocType=dt1.DocumentTypeID AND (a.CloseComputerID=dt1.ComputerID OR a.ShopID=dt1.ShopID) "
            ' The conditions on b, dt and dt1 in WHERE drop the rows these outer joins leave
            ' empty. A bill appears only with a pay detail of type 5 and document type rows in
            ' LangID.
            sql = sql & "WHERE b.PayTypeID=5 AND a.Deleted=0 AND dt.LangID=" & LangID.ToString & " AND dt1.LangID=" & LangID.ToString & WDate

            sql = sql & " GROUP BY  a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,"
            sql = sql & "a.ReceiptID,a.SaleDate, e.TotalPay, b.Amount, b.PayDetailID,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,c.PayDate,c.ReceiptYear,c.ReceiptMonth,c.ReceiptID,c.CreditMoneyStatusID,"
            sql = sql & "sf1.StaffFirstName,sf1.StaffLastName,sf2.StaffFirstName,sf2.StaffLastName,dt.DocumentTypeHeader,dt1.DocumentTypeHeader Order By " & OrderParam
        Else
            sql = "SELECT a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate,b.PayDetailID,b.PaidByName,b.Amount AS ThisPeriodPaid,b.Paid,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,"
            ' The constant 0 columns give this result the TotalPay, TotalCreditMoney and
            ' InsertDate names that the view 0 result has.
            sql = sql & "0 As TotalPay, 0 As TotalCreditMoney, 0 As InsertDate,dt.DocumentTypeHeader,tz.ZoneName FROM OrderTransaction a "
            sql = sql & "LEFT OUTER JOIN PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) "
            sql = sql & "LEFT OUTER JOIN Members d ON a.MemberDiscountID=d.MemberID "
            sql = sql & "LEFT OUTER JOIN TableNo t ON a.TableID=t.TableID "
            sql = sql & "LEFT OUTER JOIN TableZone tz ON t.ZoneID=tz.ZoneID "
            sql = sql & "WHERE a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.Deleted=0 AND dt.LangID=" & LangID.ToString & WDate
            sql = sql & " Order By a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        End If

        Return objDB.List(sql, objCnn)

    End Function


    Public Function NotInRevenueType(ByVal objCnn As MySqlConnection) As DataTable

        Dim dt As DataTable

        Try
            ' Only types that at least one ProductType row points to are returned. If the query
            ' fails, an empty table with bankname's columns comes back instead, so callers see
            ' zero types.
            dt = objDB.List("select distinct a.* from ProductNotInRevenueType a, ProductType b where a.NotInRevenueID=b.NotInRevenue order by a.NotInRevenueID", objCnn)
        Catch ex As Exception
            dt = objDB.List("select * from bankname where 0=1", objCnn)
        End Try

        Return dt

    End Function

    Public Function ReportLog(ByVal objCnn As MySqlConnection) As DataTable

        ' Every log row is returned, newest first.
        Return objDB.List("select * from ReportLog order by LogDateTime Desc", objCnn)

    End Function


End Class
