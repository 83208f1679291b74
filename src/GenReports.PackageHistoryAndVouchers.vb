Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class GenReports


    ''' <summary>
    ''' Builds two temporary tables on objCnn. DummyChangePackage counts change records per package,
    ''' and DummyPackage1 counts history rows and uses per package. It then joins both to package,
    ''' product, member and order data, and drops the tables before returning.
    ''' </summary>
    Public Function GetPackageHistory(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal ShopList As String, ByVal OrderBy As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strExtQry As String = ""
        Dim strShopQry As String = ""
        Dim ShopListTemp As String
        Dim dtTemp As DataTable
        Dim preferences As New BackOfficeClass.Configuration.CPreferences
        Dim dtConfig As DataTable
        ' Reduces ShopList to numeric IDs, so it can go straight into IN lists.
        ShopList = ToIdList(ShopList)
        dtConfig = preferences.PropertyInfo(1, objCnn)
        ' For example, ShopList "3,12" gives ShopListTemp "0003,0012", the suffixes of each shop's
        ' copy tables.
        If dtConfig.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim zeroPadding As String
            ShopListTemp = ""
            ' Each shop has its own copy tables, so several shops give a comma list of codes.
            For Each CopyShopID As String In ShopList.Split(","c)
                zeroPadding = ""
                For i As Integer = 1 To 4 - Len(CopyShopID)
                    zeroPadding = zeroPadding & "0"
                Next
                ShopListTemp = ShopListTemp & "," & zeroPadding & CopyShopID
            Next
            ' Removes the leading comma left by the loop.
            ShopListTemp = Mid(ShopListTemp, 2)
        Else
            ShopListTemp = ""
        End If

        Dim strOrderBy As String = " Order By c.ProductName, h.MemberFirstName, h.MemberLastName"
        If OrderBy = 1 Then strOrderBy = " Order By h.MemberFirstName, h.MemberLastName, a.PackageFirstName, a.PackageLastName, c.ProductName"
        ' A shop filter limits both the main query and the change-record grouping to those product
        ' levels.
        If Trim(ShopList) <> "" Then
            strExtQry = strExtQry & " AND a.ProductLevelID IN (" & ShopList & ")"
            strShopQry = " AND ProductLevelID IN (" & ShopList & ")"
        End If
        'Member Code
        If Trim(MemberCode) <> "" Then
            strExtQry = strExtQry & " AND h.MemberCode LIKE '%" & Trim(Replace(Replace(MemberCode, "\", "\\"), "'", "''")) & "%'"
        End If
        'Name
        If Trim(MemberFirstName) <> "" Then
            strExtQry = strExtQry & " AND h.MemberFirstName LIKE '%" & Trim(Replace(Replace(MemberFirstName, "\", "\\"), "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            strExtQry = strExtQry & " AND h.MemberLastName LIKE '%" & Trim(Replace(Replace(MemberLastName, "\", "\\"), "'", "''")) & "%'"
        End If
        If Trim(MemberGroupID) <> "" Then
            ' "-1" and 0 both mean any member group.
            If MemberGroupID <> "-1" And CDbl(MemberGroupID) <> 0 Then
                strExtQry = strExtQry & " AND h.MemberGroupID=" & MemberGroupID
            End If
        End If
        ' With no filter at all, the result is empty unless MemberGroupID is "-1", which asks for
        ' every package. A shop list alone counts as a filter.
        If Trim(strExtQry) = "" And MemberGroupID <> "-1" Then
            strExtQry = " And 0=1"
        End If

        Dim strCriteria As String
        ' sum(HistoryStatus/-2) turns each record with HistoryStatus -2 into 1 and each 0 into 0.
        ' This is what TotalDelRecord counts.
        strCriteria = "select PackageID,ProductLevelID,count(*) AS TotalChangeRecord, sum(HistoryStatus/-2) AS TotalDelRecord " & _
                                "from packagehistoryrecord " & _
                                "where 0=0" & strShopQry & " group by PackageID,ProductLevelID"
        ' Temporary tables belong to the connection, so one left over from an earlier call on the
        ' same connection is dropped before CREATE runs again.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyChangePackage", objCnn)
        objDB.sqlExecute("create temporary table DummyChangePackage (PackageID int, ProductLevelID int, TotalChangeRecord int, TotalDelRecord int)", objCnn)
        objDB.sqlExecute("insert into DummyChangePackage " + strCriteria, objCnn)

        ' Counts history rows (TotalNum) and sums PackageStatus (TotalUsed), but only for packages
        ' that already appear in DummyChangePackage.
        strCriteria = "select a.PackageID,a.ProductLevelID,count(*) AS TotalNum, sum(b.PackageStatus) AS TotalUsed" & _
                            " from DummyChangePackage a, PackageHistory b" & _
                            " where a.PackageID=b.PackageID AND a.ProductLevelID=b.ProductLevelID group by a.PackageID,a.ProductLevelID"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPackage1", objCnn)
        objDB.sqlExecute("create temporary table DummyPackage1 (PackageID int, ProductLevelID int, TotalNum int, TotalUsed int)", objCnn)
        objDB.sqlExecute("insert into DummyPackage1 " + strCriteria, objCnn)

        ' The inner join to dummychangepackage keeps only packages with at least one change
        ' record. The Replace builds a union of copy tables. With "0003,0012", the join reads
        ' "select * from OrderDiscountDetail0003 UNION ALL select * from OrderDiscountDetail0012".
        ' With an empty ShopListTemp, it reads the plain table.
        strCriteria = "select a.*,b.*,CONCAT(h.MemberFirstName,' ',h.MemberLastName) AS MemberFullName,ot.ReceiptID,ot.ReceiptMonth,ot.ReceiptYear" & _
                            ",DocumentTypeHeader,g.SalePrice,c.ProductName,dp.TotalNum,dp.TotalUsed" & _
                        " from packagedetail a inner join dummychangepackage b ON a.packageid=b.packageid and a.productlevelid=b.productlevelid" & _
                            " inner join Products c ON a.ProductCode=c.ProductCode" & _
                            " inner join ProductDept d ON c.ProductDeptID=d.ProductDeptID" & _
                            " inner join ProductGroup e ON d.ProductGroupID=e.ProductGroupID" & _
                            " inner join ProductLevel f ON a.ProductLevelID=f.ProductLevelID" & _
                            " inner join DummyPackage1 dp ON a.packageid=dp.packageid and a.productlevelid=dp.productlevelid" & _
                            " left outer join members h on a.MemberID=h.MemberID" & _
                            " left outer join (select * from OrderDiscountDetail" & Replace(ShopListTemp, ",", " UNION ALL select * from OrderDiscountDetail") & ") g ON a.OrderDetailID=g.OrderDetailID AND a.TransactionID=g.TransactionID AND a.ComputerID=g.ComputerID" & _
                            " left outer join (select * from OrderTransaction" & Replace(ShopListTemp, ",", " UNION ALL select * from OrderTransaction") & ") ot ON a.TransactionID=ot.TransactionID AND a.ComputerID=ot.ComputerID" & _
                            " left outer join DocumentType z ON ot.CloseComputerID=z.ComputerID AND z.LangID=1 AND z.DocumentTypeID=8" & _
                        " where a.deleted=0 " & strExtQry & " " & strOrderBy

        ' The list is read before the temporary tables are dropped, because the query depends on
        ' them.
        dtTemp = objDB.List(strCriteria, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPackage1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyChangePackage", objCnn)
        Return dtTemp
    End Function

    'Voucher Reports
    Public Function VoucherReports(ByVal LangID As Integer, ByVal viewByMonthly As Boolean, ByVal viewByDateRange As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopID As Integer, ByVal VoucherHeader As String, ByVal VoucherNumber As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' Converts the single shop ID to text and hands off to the list-based overload.
        Dim stringShopID As String = ShopID
        Return VoucherReports(LangID, viewByMonthly, viewByDateRange, selMonth, selYear, DateFrom, DateTo, stringShopID, VoucherHeader, VoucherNumber, objCnn)
    End Function
    ''' <summary>
    ''' Lists completed, receipted transactions paid by voucher, one row per voucher. It can filter
    ''' by shop list, voucher header, voucher IDs and a month or date range.
    ''' </summary>
    Public Function VoucherReports(ByVal LangID As Integer, ByVal viewByMonthly As Boolean, ByVal viewByDateRange As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal groupOfShopID As String, ByVal VoucherHeader As String, ByVal VoucherNumber As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strExtQry As String = ""
        Dim dt As DataTable

        ' Non-numeric entries are removed. An empty list adds no shop filter.
        groupOfShopID = ToIdList(groupOfShopID)
        If groupOfShopID <> "" Then
            strExtQry = strExtQry & " AND a.ShopID IN (" & groupOfShopID & ")"
        End If

        If Trim(VoucherHeader) <> "" Then
            ' The header must match exactly, unlike the contains-matches used for names.
            strExtQry = strExtQry & " AND i.VoucherHeader='" & Replace(Replace(VoucherHeader, "\", "\\"), "'", "''") & "'"
        End If


        Dim arrayVoucher() As String
        Dim arrayVoucherStr As String = VoucherNumber
        ' Keeps only numeric entries. For example, "10,x,12" gives "10,12". If none are numeric,
        ' no voucher filter is added.
        arrayVoucher = arrayVoucherStr.Split(",")
        Dim VoucherNumberStr As String = ""
        Dim locateChar As Integer
        For locateChar = 0 To arrayVoucher.Length - 1
            If IsNumeric(arrayVoucher(locateChar)) Then
                If VoucherNumberStr = "" Then
                    VoucherNumberStr = VoucherNumberStr & arrayVoucher(locateChar)
                Else
                    VoucherNumberStr = VoucherNumberStr & "," & arrayVoucher(locateChar)
                End If
            End If
        Next
        If Trim(VoucherNumberStr) <> "" Then
            strExtQry = strExtQry & " AND g.VoucherID IN (" & VoucherNumberStr & ")"
        End If


        If viewByMonthly Then
            Dim beginDate As Date
            Dim endDate As Date
            ' selMonth 0 starts the range in January and spans 12 months. For example, month 3
            ' covers the first of March up to, but not including, the first of April.
            beginDate = New Date(selYear, Math.Max(selMonth, 1), 1)
            endDate = beginDate.AddMonths(If(selMonth > 0, 1, 12))
            If selMonth > 0 And IsNumeric(selMonth) Then
                strExtQry &= " AND MONTH(a.SaleDate)=" & selMonth.ToString
            End If
            If selYear > 0 And IsNumeric(selYear) Then
                strExtQry &= " AND YEAR(a.SaleDate)=" & selYear.ToString
            End If
            ' The SaleDate bounds are formatted for MySQL here, unlike the raw DateFrom and DateTo
            ' in the range branch.
            strExtQry = strExtQry & " AND a.SaleDate >= " & FormatDateForMySQL(beginDate) & _
                                    " AND a.SaleDate < " & FormatDateForMySQL(endDate)
        ElseIf viewByDateRange Then
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                strExtQry = strExtQry & " AND a.SaleDate >= " & DateFrom & _
                                        " AND a.SaleDate < " & DateTo
            End If
        End If

        Dim orderByStr As String = " Order By g.TypeID,pl.ProductLevelOrder,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,g.VoucherID"

        Dim strCriteria As String

        ' PayByVoucher is an outer join, but g.VoucherID IS NOT NULL in WHERE keeps only
        ' transactions with voucher payments. VTypeID turns a missing type into 0.
        strCriteria = "select pl.ProductLevelName,pl.ProductLevelCode,a.ShopID,a.TransactionID,a.ComputerID,a.ReceiptSalePrice,a.ReceiptPayPrice," & _
                            "a.SaleDate,  a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.TransactionStatusID, e.DocumentTypeHeader, IF(g.TypeID is NULL, 0, g.TypeID) AS VTypeID, g.*" & _
                            ",CONCAT(s.StaffFirstName,' ',s.StaffLastName) As AuthorizeStaff" & _
                        " from ordertransaction a" & _
                            " left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=1 AND e.DocumentTypeID=8 " & _
                            " left outer join PayByVoucher g ON a.TransactionID=g.TransactionID AND a.ComputerID=g.ComputerID " & _
                            " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID" & _
                            " left outer join VoucherDetail i ON g.VoucherTypeID=i.VoucherTypeID " & _
                            " left outer join Staffs s ON g.AuthorizeStaffID=s.StaffID" & _
                        " Where a.TransactionStatusID=2 AND g.VoucherID is not NULL AND a.ReceiptID<> 0 " & _
                        strExtQry & orderByStr

        dt = objDB.List(strCriteria, objCnn)
        Return dt
    End Function

    ''' <summary>
    ''' Returns its rows through dtTable and always returns an empty string.
    ''' </summary>
    Public Function CouponRemarkReport(ByRef dtTable As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim ExtQuery As String = ""
        Dim query As String

        ' ShopID 0 means all shops. Without both dates, " AND 0=1" returns no rows.
        If ShopID = 0 And StartDate <> "" And EndDate <> "" Then
            ExtQuery = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
        ElseIf StartDate <> "" And EndDate <> "" Then
            ExtQuery = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND b.ShopID IN (" & ShopID.ToString & ")"
        Else
            ExtQuery = " AND 0=1"

        End If

        ' The document type may match either the closing computer or the shop. The dt.LangID test
        ' in WHERE drops rows that have no match in that language. Only DocType 4 and 8 are
        ' included.
        query = "select a.*,b.*,CONCAT(m.MemberFirstName,' ',m.MemberLastName) As MemberFullName,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,dt.DocumentTypeHeader" & _
                " from paybyvoucher a" & _
                      " inner join ordertransaction b ON a.TransactionID=b.TransactionID and a.ComputerID=b.ComputerID" & _
                      " left outer join members m ON b.MemberDiscountID=m.MemberID" & _
                      " left outer join DocumentType dt ON b.DocType=dt.DocumentTypeID AND (b.CloseComputerID=dt.ComputerID OR b.ShopID=dt.ShopID)" & _
                      " left outer join ProductLevel pl ON b.ShopID=pl.ProductLevelID" & _
                " where b.ReceiptID>0 AND b.TransactionStatusID=2 AND b.DocType IN (4,8) AND dt.LangID=" & LangID.ToString & ExtQuery & _
                " order by pl.ProductLevelOrder,b.ShopID,b.ReceiptYear,b.ReceiptMonth,b.ReceiptID"


        dtTable = objDB.List(query, objCnn)
        Return ""

    End Function

    ''' <summary>
    ''' Trims each comma-separated part, keeps the ones that parse as Long and rejoins them. For
    ''' example, " 3, a,007" gives "3,7". Null or empty input is returned unchanged.
    ''' </summary>
    Private Shared Function ToIdList(ByVal idList As String) As String
        If String.IsNullOrEmpty(idList) Then Return idList
        Dim ids As New System.Collections.Generic.List(Of String)
        For Each item As String In idList.Split(","c)
            Dim id As Long
            If Long.TryParse(item.Trim(), id) Then ids.Add(id.ToString())
        Next
        Return String.Join(",", ids)
    End Function

    ''' <summary>
    ''' Picks the product-name column from a property value. 1 gives ProductName1 and 2 gives
    ''' ProductDesp. 99 gives ProductName1 for LangID 1 and ProductName otherwise, and 98 is the
    ''' reverse. A missing, non-numeric or other value keeps "ProductName".
    ''' </summary>
    Public Function ProductNameForReport(ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim dtTemp As DataTable
        Dim ProductName As String

        ProductName = "ProductName"
        dtTemp = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=8 AND KeyID=1", objCnn)
        If dtTemp.Rows.Count > 0 Then
            If IsNumeric(dtTemp.Rows(0)("PropertyValue")) Then
                If dtTemp.Rows(0)("PropertyValue") = 1 Then
                    ProductName = "ProductName1"
                ElseIf dtTemp.Rows(0)("PropertyValue") = 2 Then
                    ProductName = "ProductDesp"
                ElseIf dtTemp.Rows(0)("PropertyValue") = 99 Then
                    'Traditional
                    If LangID = 1 Then
                        ProductName = "ProductName1"
                    Else
                        ProductName = "ProductName"
                    End If
                ElseIf dtTemp.Rows(0)("PropertyValue") = 98 Then
                    'Traditional
                    If LangID = 1 Then
                        ProductName = "ProductName"
                    Else
                        ProductName = "ProductName1"
                    End If
                End If
            End If
        End If

        Return ProductName
    End Function

    Public Function SaleReports(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, _
                                    ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, _
                                    ByVal StartTimeHour As String, ByVal StartTimeMinute As String, ByVal EndTimeHour As String, ByVal EndTimeMinute As String, _
                                    ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        ' (-1) declares a zero-length array, so this overload passes no shop list to the full
        ' version.
        Dim ShopIDList(-1) As String
        Return SaleReports(PayTypeList, outputString, grandTotal, VATTotal, GraphData, ShopIDList, ShowSummary, GrayBGColor, AdminBGColor, LangID, ViewOption, _
                            ReportByBill, ReportByProduct, ReportByTime, GroupByParam, StartDate, EndDate, _
                            StartTimeHour, StartTimeMinute, EndTimeHour, EndTimeMinute, _
                            ShopID, TransactionID, ComputerID, DisplaySummary, ExpandReceipt, DisplayGraph, LangPath, objCnn)
    End Function

End Class
