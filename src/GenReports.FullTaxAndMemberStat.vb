Imports pRoMiSeLanguage
Imports pRoMiSeProgramProperty
Imports pRoMiSeUtil
Imports POSMySQL.POSControl
Imports BackOfficeClass


Partial Public Class GenReports

    Public Function FullTaxReports(ByVal StartDate As String _
                                   , ByVal EndDate As String _
                                   , ByVal ShopID As Integer _
                                   , ByVal LangID As Integer _
                                   , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strCond As String = ""
        Dim ToCopyDB As String
        Dim rs As DataTable
        Dim objConfig As New BackOfficeClass.Configuration.CPreferences
        Dim tProperty As DataTable = objConfig.PropertyInfo(1, objCnn)
        Dim sqlStr As String

        Dim j As Integer
        Dim tmpStr As String = ""

        ' When ImportDataToCopyTable is 1, the table names get a suffix made from ShopID padded
        ' with leading zeros to four digits. For example, ShopID 12 runs the loop twice and gives
        ' "0012", so the query reads OrderTransactionFullTaxInvoice0012. A ShopID of five or more
        ' digits skips the loop and is used as is.
        If tProperty.Rows(0)("ImportDataToCopyTable") = 1 Then
            For j = 1 To 4 - Len(ShopID.ToString)
                tmpStr &= "0"
            Next
            ToCopyDB = tmpStr & ShopID.ToString
        Else
            ToCopyDB = ""
        End If

        ' A ShopID of zero or less adds no shop filter. strCond is appended to both halves of the
        ' UNION below, so every filter applies to both kinds of invoice.
        If ShopID > 0 Then
            strCond += " AND ot.ShopID IN (" + ShopID.ToString + ")"
        End If

        ' Both dates are pasted into the SQL text unchanged, so the caller must pass them already
        ' written as SQL date expressions. The range is half-open: it includes StartDate and
        ' excludes EndDate. If either date is empty, no date filter is applied.
        If StartDate <> "" And EndDate <> "" Then
            strCond += " AND (a.InvoiceDate >= " & StartDate & " AND a.InvoiceDate < " & EndDate & ")"
        End If

        ' The UNION joins two sets. The first set holds invoices with RefDocType 4 or 8, linked
        ' directly to their OrderTransaction row. The second set holds RefDocType 33, reached
        ' through PayByCreditMoney, and takes its reference receipt from b rather than ot.
        ' PaymentAmount adds sale, service charge and VAT, so 100 + 10 + 7 gives 117. Result
        ' column names come from the first SELECT, which is why the second half's TransactionVAT
        ' lands in PaymentVAT.
        sqlStr = "SELECT a.FullTaxInvoiceID,a.FullTaxInvoiceComputerID,a.ShopID,a.DocType,c.DocumentTypeHeader,a.RefDocType,d.DocumentTypeHeader AS RefDocumentTypeHeader,a.TransactionID" _
                & ",a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear" _
                & ",InvoiceName,InvoiceNote,InvoiceDate,(a.TotalSalePrice+a.ServiceCharge+a.TransactionVAT) AS PaymentAmount,a.TransactionVAT AS PaymentVAT" _
                & ",ot.ReceiptID AS RefReceiptID,ot.ReceiptMonth AS RefReceiptMonth,ot.ReceiptYear AS RefReceiptYear,ot.TransactionStatusID,a.FullTaxStatus" _
                & " FROM OrderTransactionFullTaxInvoice" & ToCopyDB & " a inner join OrderTransaction" & ToCopyDB & " ot ON a.TransactionID=ot.TransactionID" _
                & " AND a.ComputerID=ot.ComputerID" _
                & " LEFT OUTER JOIN DocumentType c ON a.DocType=c.DocumentTypeID AND a.CloseComputerID=c.ComputerID" _
                & " LEFT OUTER JOIN DocumentType d ON a.RefDocType=d.DocumentTypeID AND ot.CloseComputerID=d.ComputerID" _
                & " WHERE a.RefDocType IN (4,8) AND (c.LangID=" & LangID.ToString & " OR c.LangID is NULL)" _
                & " AND (d.LangID=" & LangID.ToString & " OR d.LangID is NULL) " & strCond _
                & " UNION SELECT a.FullTaxInvoiceID,a.FullTaxInvoiceComputerID,a.ShopID,a.DocType,c.DocumentTypeHeader,a.RefDocType,d.DocumentTypeHeader AS RefDocumentTypeHeader" _
                & ",a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear" _
                & ",InvoiceName,InvoiceNote,InvoiceDate,(a.TotalSalePrice+a.ServiceCharge+a.TransactionVAT) As PaymentAmount,a.TransactionVAT" _
                & ",b.ReceiptID AS RefReceiptID,b.ReceiptMonth AS RefReceiptMonth,b.ReceiptYear AS RefReceiptYear,ot.TransactionStatusID,a.FullTaxStatus FROM OrderTransactionFullTaxInvoice" & ToCopyDB & " a" _
                & " inner join PayByCreditMoney" & ToCopyDB & " b ON a.TransactionID=b.CMTransactionID AND a.ComputerID=b.CMComputerID" _
                & " inner join OrderTransaction" & ToCopyDB & " ot ON b.TransactionID=ot.TransactionID AND b.ComputerID=ot.ComputerID" _
                & " LEFT OUTER JOIN DocumentType c ON a.DocType=c.DocumentTypeID AND a.CloseComputerID=c.ComputerID" _
                & " LEFT OUTER JOIN DocumentType d ON a.RefDocType=d.DocumentTypeID AND a.CloseComputerID=d.ComputerID" _
                & " WHERE a.RefDocType=33 AND (c.LangID=" & LangID.ToString & " OR c.LangID is NULL)" _
                & " AND (d.LangID=" & LangID.ToString & " OR d.LangID is NULL) " & strCond _
                & " ORDER BY FullTaxInvoiceComputerID,InvoiceDate,ReceiptYear,ReceiptMonth,ReceiptID"

        ' The query result is handed back without further processing.
        rs = objDB.List(sqlStr, objCnn)
        Return rs
    End Function

    ''' <summary>
    ''' Builds the same query as FullTaxReports and adds the invoice tax ID, company type and branch
    ''' number columns.
    ''' </summary>
    Public Function FullTaxReportsNew(ByVal StartDate As String _
                                   , ByVal EndDate As String _
                                   , ByVal ShopID As Integer _
                                   , ByVal LangID As Integer _
                                   , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strCond As String = ""
        Dim ToCopyDB As String
        Dim rs As DataTable
        Dim objConfig As New BackOfficeClass.Configuration.CPreferences
        Dim tProperty As DataTable = objConfig.PropertyInfo(1, objCnn)
        Dim sqlStr As String

        Dim j As Integer
        Dim tmpStr As String

        If tProperty.Rows(0)("ImportDataToCopyTable") = 1 Then
            tmpStr = ""
            For j = 1 To 4 - Len(ShopID.ToString)
                tmpStr &= "0"
            Next
            ToCopyDB = tmpStr & ShopID.ToString
        Else
            ToCopyDB = ""
        End If

        If ShopID > 0 Then
            strCond += " AND ot.ShopID IN (" + ShopID.ToString + ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            strCond += " AND (a.InvoiceDate >= " & StartDate & " AND a.InvoiceDate < " & EndDate & ")"
        End If

        ' The three extra invoice columns are added at the same position in both SELECTs, so the
        ' UNION's column counts and order still line up.
        sqlStr = "SELECT a.FullTaxInvoiceID,a.FullTaxInvoiceComputerID,a.ShopID,a.DocType,c.DocumentTypeHeader,a.RefDocType,d.DocumentTypeHeader AS RefDocumentTypeHeader,a.TransactionID" _
                & ",a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear" _
                & ",InvoiceName,InvoiceNote,InvoiceDate,(a.TotalSalePrice+a.ServiceCharge+a.TransactionVAT) AS PaymentAmount,a.TransactionVAT AS PaymentVAT" _
                & ",ot.ReceiptID AS RefReceiptID,ot.ReceiptMonth AS RefReceiptMonth,ot.ReceiptYear AS RefReceiptYear,ot.TransactionStatusID,a.FullTaxStatus" _
                & ",a.InvoiceTaxID,a.InvoiceCompanyType,a.InvoiceCompanyBranchNo" _
                & " FROM OrderTransactionFullTaxInvoice" & ToCopyDB & " a inner join OrderTransaction" & ToCopyDB & " ot ON a.TransactionID=ot.TransactionID" _
                & " AND a.ComputerID=ot.ComputerID" _
                & " LEFT OUTER JOIN DocumentType c ON a.DocType=c.DocumentTypeID AND a.CloseComputerID=c.ComputerID" _
                & " LEFT OUTER JOIN DocumentType d ON a.RefDocType=d.DocumentTypeID AND ot.CloseComputerID=d.ComputerID" _
                & " WHERE a.RefDocType IN (4,8) AND (c.LangID=" & LangID.ToString & " OR c.LangID is NULL)" _
                & " AND (d.LangID=" & LangID.ToString & " OR d.LangID is NULL) " & strCond _
                & " UNION SELECT a.FullTaxInvoiceID,a.FullTaxInvoiceComputerID,a.ShopID,a.DocType,c.DocumentTypeHeader,a.RefDocType,d.DocumentTypeHeader AS RefDocumentTypeHeader" _
                & ",a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear" _
                & ",InvoiceName,InvoiceNote,InvoiceDate,(a.TotalSalePrice+a.ServiceCharge+a.TransactionVAT) As PaymentAmount,a.TransactionVAT" _
                & ",b.ReceiptID AS RefReceiptID,b.ReceiptMonth AS RefReceiptMonth,b.ReceiptYear AS RefReceiptYear,ot.TransactionStatusID,a.FullTaxStatus" _
                & ",a.InvoiceTaxID,a.InvoiceCompanyType,a.InvoiceCompanyBranchNo" _
                & " FROM OrderTransactionFullTaxInvoice" & ToCopyDB & " a" _
                & " inner join PayByCreditMoney" & ToCopyDB & " b ON a.TransactionID=b.CMTransactionID AND a.ComputerID=b.CMComputerID" _
                & " inner join OrderTransaction" & ToCopyDB & " ot ON b.TransactionID=ot.TransactionID AND b.ComputerID=ot.ComputerID" _
                & " LEFT OUTER JOIN DocumentType c ON a.DocType=c.DocumentTypeID AND a.CloseComputerID=c.ComputerID" _
                & " LEFT OUTER JOIN DocumentType d ON a.RefDocType=d.DocumentTypeID AND a.CloseComputerID=d.ComputerID" _
                & " WHERE a.RefDocType=33 AND (c.LangID=" & LangID.ToString & " OR c.LangID is NULL)" _
                & " AND (d.LangID=" & LangID.ToString & " OR d.LangID is NULL) " & strCond _
                & " ORDER BY FullTaxInvoiceComputerID,InvoiceDate,ReceiptYear,ReceiptMonth,ReceiptID"

        rs = objDB.List(sqlStr, objCnn)
        Return rs
    End Function

    ''' <summary>
    ''' Counts, for each month and each option of the user-defined field UDDID, how members with
    ''' that option appear in OrderTransaction rows with status 2. The result is then padded to a
    ''' full twelve-month grid per option.
    ''' </summary>
    Public Function MemberStat(ByVal ShopID As Integer _
                                , ByVal UDDID As Integer _
                                , ByVal SelYear As String _
                                , ByVal DisplayOption As Boolean _
                                , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strCond As String = ""
        Dim ToCopyDB As String
        Dim rs As DataTable
        Dim objConfig As New BackOfficeClass.Configuration.CPreferences
        Dim tProperty As DataTable = objConfig.PropertyInfo(1, objCnn)
        Dim sqlStr As String

        Dim j As Integer
        Dim tmpStr As String
        Dim i As Integer

        If tProperty.Rows(0)("ImportDataToCopyTable") = 1 Then
            tmpStr = ""
            For j = 1 To 4 - Len(ShopID.ToString)
                tmpStr &= "0"
            Next
            ToCopyDB = tmpStr & ShopID.ToString
        Else
            ToCopyDB = ""
        End If

        ' UDDID is an Integer, so its trimmed text is never empty and this filter is always added.
        ' The final join at the end relies on this to keep only that field's data.
        If Trim(UDDID) <> "" Then
            strCond += " AND ud.UDDID=" & UDDID.ToString
        End If

        ' An empty SelYear means no year filter. Otherwise the text is compared to
        ' YEAR(a.SaleDate) unchanged.
        If Trim(SelYear) <> "" Then
            strCond += " AND YEAR(a.SaleDate)=" & SelYear
        End If

        ' As with UDDID, this test is always true for an Integer. A ShopID of 0 therefore filters
        ' on a.ShopID=0.
        If Trim(ShopID) <> "" Then
            strCond += " AND a.ShopID=" & ShopID.ToString
        End If

        ' With DisplayOption False, count(*) counts transactions. With it True, rows are first
        ' grouped per member and then counted, which gives distinct members. For example, one
        ' member with three March sales adds 3 in the first mode and 1 in the second.
        If DisplayOption = False Then
            sqlStr = "select MONTH(a.SaleDate) AS MonthValue,ud.UDDID,uo.OptionID,uo.OptionName,count(*) FROM OrderTransaction" & ToCopyDB & " a,Members m, UserDefineValue ud, userdefineoption uo" _
                    & " where a.MemberDiscountID=m.MemberID AND m.MemberID=ud.MemberStaffID" _
                    & " AND ud.UDDID=uo.UDDID AND ud.OptionID=uo.OptionID AND ud.MemberOrStaff=1" _
                    & " AND a.TransactionStatusID=2 " & strCond _
                    & " group by MONTH(a.SaleDate),ud.UDDID,uo.OptionID,uo.OptionName"
        Else
            sqlStr = "select MONTH(a.SaleDate) AS MonthValue,ud.UDDID,uo.OptionID,uo.OptionName,m.MemberID,count(*) FROM OrderTransaction" & ToCopyDB & " a,Members m, UserDefineValue ud, userdefineoption uo" _
                    & " where a.MemberDiscountID=m.MemberID AND m.MemberID=ud.MemberStaffID" _
                    & " AND ud.UDDID=uo.UDDID AND ud.OptionID=uo.OptionID AND ud.MemberOrStaff=1" _
                    & " AND a.TransactionStatusID=2 " & strCond _
                    & " group by MONTH(a.SaleDate),ud.UDDID,uo.OptionID,uo.OptionName,m.MemberID"

            ' Temporary tables belong to the MySQL connection. Dropping first clears any copy left
            ' by an earlier call on the same objCnn, and every later step must use that same
            ' connection.
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyMemberStat1", objCnn)
            objDB.sqlExecute("create temporary table DummyMemberStat1 (MonthValue int, UDDID int, OptionID int, OptionName varchar(200), MemberID Integer, Count Integer)", objCnn)
            ' INSERT ... SELECT fills columns by position, so the SELECT's column order must match
            ' the table's definition.
            objDB.sqlExecute("insert into DummyMemberStat1 " & sqlStr, objCnn)

            ' Each row of DummyMemberStat1 is one member within a month and option, so count(*)
            ' here gives the number of members.
            sqlStr = "select MonthValue,UDDID,OptionID,OptionName,count(*) AS TotalNum From DummyMemberStat1 Group By MonthValue,UDDID,OptionID,OptionName"
        End If

        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyMemberStat", objCnn)
        objDB.sqlExecute("create temporary table DummyMemberStat (MonthValue int, UDDID int, OptionID int, OptionName varchar(200), TotalNum Integer)", objCnn)
        ' Either query yields five columns in the order this table declares, which lets one INSERT
        ' serve both modes.
        objDB.sqlExecute("insert into DummyMemberStat " & sqlStr, objCnn)

        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyOption", objCnn)
        ' DummyOption lists every option of UDDID once per month. For example, 3 options give 36
        ' rows, so months without sales still appear.
        objDB.sqlExecute("create temporary table DummyOption (Month int, OptionID int, OptionName varchar(200))", objCnn)
        For i = 1 To 12
            objDB.sqlExecute("insert into DummyOption select " & i.ToString & ",OptionID,OptionName from UserDefineOption WHERE UDDID=" & UDDID.ToString, objCnn)
        Next i

        ' The left join leaves TotalNum NULL for months with no data, and the IF turns that into
        ' 0. The join needs no UDDID condition because the statistics were already limited to that
        ' UDDID.
        sqlStr = "select a.*,IF(b.TotalNum > 0, b.TotalNum, 0) AS TotalNum" _
                & " from dummyoption a left outer join dummymemberstat b" _
                & " on a.Month=b.MonthValue AND a.OptionID=b.OptionID" _
                & " Order by a.OptionName,a.Month"
        rs = objDB.List(sqlStr, objCnn)

        ' The temporary tables are dropped after the result is read, so a later call on this
        ' connection starts clean. IF EXISTS covers DummyMemberStat1 when it was never created.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyMemberStat", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyMemberStat1", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyOption", objCnn)
        Return rs

    End Function

    ''' <summary>
    ''' Lists reservations with ReserveStatusID 4 and adds the full names of the inserting staff and
    ''' the cancelling staff.
    ''' </summary>
    Public Function CancelReservationReports(ByVal StartDate As String _
                                   , ByVal EndDate As String _
                                   , ByVal ShopID As Integer _
                                   , ByVal LangID As Integer _
                                   , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strCond As String = ""
        Dim rs As DataTable
        Dim sqlStr As String

        ' Here ShopID filters on a.ProductLevelID, and zero or less means all.
        If ShopID > 0 Then
            strCond += " AND a.ProductLevelID IN (" + ShopID.ToString + ")"
        End If

        ' This is a half-open ReserveDate range using the caller's SQL date text, applied only
        ' when both dates are given.
        If StartDate <> "" And EndDate <> "" Then
            strCond += " AND (a.ReserveDate >= " & StartDate & " AND a.ReserveDate < " & EndDate & ")"
        End If

        ' The staff tables are left-joined, so a reservation without an inserting or cancelling
        ' staff member is still listed. MySQL's CONCAT then returns NULL for that name.
        sqlStr = "SELECT a.*,CONCAT(ReserveFirstName, ' ', ReserveLastName) AS ReserveName,CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS InsertStaffName," _
                & " CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) AS CancelStaffName" _
                & " FROM ReserveDetail a left outer join Staffs s ON a.InsertStaffID=s.StaffID" _
                & " LEFT OUTER JOIN Staffs s1 ON a.CancelStaffID=s1.StaffID" _
                & " WHERE ReserveStatusID=4 " & strCond _
                & " ORDER BY a.ReferenceYear,a.ReferenceMonth,a.ReferenceID"

        rs = objDB.List(sqlStr, objCnn)
        Return rs
    End Function

    ''' <summary>
    ''' Short overload that maps ShopID to a valid shop before delegating.
    ''' </summary>
    Public Function SaleVATReports(ByVal StartDate As String _
                                   , ByVal EndDate As String _
                                   , ByVal ShopID As Integer _
                                   , ByVal LangID As Integer _
                                   , ByVal ViewOption As Integer _
                                   , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim reportShopID As Integer ' the shop to report on, 1 when ShopID is 0 or less
        If ShopID <= 0 Then
            reportShopID = 1
        Else
            reportShopID = ShopID
        End If

        ' This forwards with staffRoleID 1 and False for notIncludeTransactionHasFullTax.
        Return SaleVATReports(StartDate, EndDate, reportShopID, LangID, ViewOption, 1, False, objCnn)
    End Function

    ''' <summary>
    ''' Overload that fills in the last two options before calling the ten-argument version.
    ''' </summary>
    Public Function SaleVATReports(ByVal StartDate As String _
                                   , ByVal EndDate As String _
                                   , ByVal ShopID As Integer _
                                   , ByVal LangID As Integer _
                                   , ByVal ViewOption As Integer _
                                   , ByVal staffRoleID As Integer _
                                   , ByVal notIncludeTransactionHasFullTax As Boolean _
                                   , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' A new DataTable is created on each call, so the rebuilt table is never shared between
        ' report runs.
        Dim rebuiltTable As New DataTable
        ' This passes False for the eighth argument, together with the fresh rebuiltTable.
        Return SaleVATReports(StartDate _
                              , EndDate _
                              , ShopID _
                              , LangID _
                              , ViewOption _
                              , staffRoleID _
                              , notIncludeTransactionHasFullTax _
                              , False _
                              , rebuiltTable _
                              , objCnn)
    End Function
End Class
