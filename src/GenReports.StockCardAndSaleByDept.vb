Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports CostingClass.pRoMiSeCosting
Imports POSMySQL.POSControl

Partial Public Class GenReports

    ''' <summary>
    ''' Builds the stock card for one shop and month. First, a work table is filled with beginning
    ''' balances and movement sums per document type group. Next, standard costs go into a second
    ''' table. Then Materials is pivoted with one join per group. The method fills GetData, fills
    ''' groupData with the groups whose Ordering is above 0, and fills GroupDataL with those whose
    ''' Ordering is below 0. It returns only timestamps taken between the stages.
    ''' </summary>
    Public Function StockCardReport(ByVal GroupCode As String, ByVal DeptCode As String, ByRef GetData As DataTable, ByRef groupData As DataTable, ByRef GroupDataL As DataTable, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As String
        Dim Param, iTotalRecord, txt, Rstr, sqlStmt, fPart, LPart As String, e, Count, pageIndex, i As Integer
        Dim StartBilldate, EndBilldate, FullStartBill, FullEndBill As String
        Dim StartMonth, StartYear, EndMonth, EndYear As Integer

        Param = ""
        ' GroupCode and DeptCode are placed inside IN (...) verbatim, so each must already be a
        ' comma-separated list of SQL literals.
        If Trim(GroupCode) <> "" Then
            Param += " AND mg.MaterialGroupCode IN (" & GroupCode & ")"
        End If
        If Trim(DeptCode) <> "" Then
            Param += " AND md.MaterialDeptCode IN (" & DeptCode & ")"
        End If
        ' The window runs from the 1st of the selected month up to, but not including, the 1st of
        ' the next month. December rolls into January of the following year: month 12 of year Y
        ' ends at month 1 of Y+1, while month 5 ends at month 6 of the same year.
        If (SelMonth = 12) Then
            StartMonth = SelMonth
            EndMonth = 1
            StartYear = SelYear
            EndYear = SelYear + 1
        Else
            StartMonth = SelMonth
            EndMonth = SelMonth + 1
            StartYear = SelYear
            EndYear = SelYear
        End If
        ' The formatted dates are used directly as SQL literals in the half-open DocumentDate
        ' range.
        FullStartBill = DateTimeUtil.FormatDate("1", StartMonth.ToString, StartYear.ToString)
        FullEndBill = DateTimeUtil.FormatDate("1", EndMonth.ToString, EndYear.ToString)
        ' This is a three-part UNION, and each part keeps only documents with status 2 at this
        ' ProductLevelID. The first part takes DocumentTypeID 10 lines unsummed as Ordering 0 and
        ' group 0, which become the beginning columns. The second part sums lines per group with
        ' positive Ordering, and the third sums lines per group with negative Ordering. In both of
        ' those, the quantity is signed by MovementInStock.
        sqlStmt = "(select 0 AS Ordering, " &
                "0 AS DocumentTypeGroupID," &
                "'Beginning' AS GroupHeader," &
                "ProductID As MaterialID," &
                "UnitSmallAmount As NetSmallAmount," &
                "UnitSmallAmount AS TotalAmount," &
                "ProductNetPrice, " &
                "dt.CalculateStandardProfitLoss " &
                "FROM document aa, docdetail bb, documenttype dt where " &
                "aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentTypeID=10  AND aa.DocumentStatus=2 " &
                "AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString &
                " AND aa.DocumentDate >= " & FullStartBill & " AND aa.DocumentDate < " & FullEndBill &
         " ) UNION ( select d.Ordering, " &
                        "d.DocumentTypeGroupID," &
                        "d.GroupHeader, " &
                        "ProductID As MaterialID ," &
              "sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, " &
              "sum(b.UnitSmallAmount) AS TotalAmount, " &
              "sum(ProductNetPrice) As ProductNetPrice," &
              "e.CalculateStandardProfitLoss " &
              "from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where " &
              "a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID  " &
              " AND c.DocumentTypeGroupID = d.DocumentTypeGroupID " &
               " AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID " &
              " AND d.Ordering > 0 " &
         "AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1 " &
         " AND a.DocumentDate >= " & FullStartBill & " AND a.DocumentDate < " & FullEndBill &
         " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, " &
                            "ProductID order by d.Ordering ) UNION " &
         "( select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, " &
                "ProductID As MaterialID ," &
                            "sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, " &
                            "sum(b.UnitSmallAmount) AS TotalAmount, " &
                            "sum(ProductNetPrice) As ProductNetPrice," &
                            "e.CalculateStandardProfitLoss " &
                            "from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where " &
         "a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID  " &
         " AND c.DocumentTypeGroupID = d.DocumentTypeGroupID " &
                         " AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID " &
         " AND d.Ordering < 0 " &
        "AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1 " &
        " AND a.DocumentDate >= " & FullStartBill & " AND a.DocumentDate < " & FullEndBill &
        " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, " &
                "ProductID ,CalculateStandardProfitLoss order by d.Ordering )"
        ' txt only gathers timestamps, taken before and after each stage, and it is the method's
        ' return value.
        txt += "<br>" & DateTimeUtil.CurrentDateTime()
        ' Both work table names end in the connection's ServerThread, so separate connections get
        ' separate names. These are ordinary tables, not temporary ones, which is why they are
        ' dropped explicitly at the end.
        Dim tStockCard As String = "DummyStockCard_" & objCnn.ServerThread.ToString
        Dim tStdCost As String = "DummyMaterialStandardCost_For_Stock_" & objCnn.ServerThread.ToString
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tStockCard, objCnn)
        objDB.sqlExecute("create table " & tStockCard & " (Ordering int, DocumentTypeGroupID int, GroupHeader varchar(50), MaterialID int, NetSmallAmount decimal(18,4),TotalAmount decimal(18,4), ProductNetPrice decimal(18,4), CalculateStandardProfitLoss int)", objCnn)
        objDB.sqlExecute("insert into " & tStockCard & " " & sqlStmt, objCnn)
        ' The two indexes match the pivot joins: alias b joins on Ordering 0 and MaterialID, and
        ' each group alias joins on DocumentTypeGroupID and MaterialID.
        objDB.sqlExecute("ALTER TABLE " & tStockCard & " ADD INDEX OrderingIndex (Ordering,MaterialID);", objCnn)
        objDB.sqlExecute("ALTER TABLE " & tStockCard & " ADD INDEX GroupMaterialIndex (DocumentTypeGroupID,MaterialID);", objCnn)
        txt += "<br>" & DateTimeUtil.CurrentDateTime()
        ' The pivot query reads TotalPrice, TotalAmount, BeginningPricePerUnit, RecTotalPrice and
        ' RecTotalAmount from the table named tStdCost. That table must be filled before the pivot
        ' query runs.
        CostInfo.MaterialStdCost(tStdCost, SelMonth, SelYear, ShopID, objCnn)
        txt += "<br>" & DateTimeUtil.CurrentDateTime()

        groupData = objDB.List("select * from DocumentTypeGroup where Ordering > 0 order by Ordering", objCnn)
        ' The beginning row's columns get the suffix 0. Each group's columns below get the group's
        ' DocumentTypeGroupID as their suffix.
        Rstr = "u.UnitSmallName,a.UnitSmallID,a.MaterialID,a.MaterialName,a.MaterialCode,std.TotalPrice,std.TotalAmount,std.BeginningPricePerUnit,std.RecTotalPrice,std.RecTotalAmount,b.CalculateStandardProfitLoss AS CalculateStandardProfitLoss0,b.NetSmallAmount AS NetSmallAmount0,b.TotalAmount AS TotalAmount0,b.ProductNetPrice AS ProductNetPrice0"
        LPart = " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID" &
                " left outer join " & tStdCost & " std ON a.MaterialID=std.MaterialID" &
                " left outer join " & tStockCard & " b on a.MaterialID=b.MaterialID AND b.Ordering=0 "
        ' Each positive-Ordering group adds its own alias of the stock-card table, joined on that
        ' group's ID, plus four columns named after the ID. For example, group ID 3 adds alias b3
        ' and columns NetSmallAmount3, TotalAmount3, ProductNetPrice3 and
        ' CalculateStandardProfitLoss3. Callers find a group's values by appending its ID from
        ' groupData to these names.
        For e = 0 To groupData.Rows.Count - 1
            Rstr += ",b" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString &
            ",b" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString &
            ",b" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString &
            ",b" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString
            LPart += " left outer join " & tStockCard & " b" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString & ".MaterialID AND b" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & groupData.Rows(e).Item("DocumentTypeGroupID").ToString
        Next
        ' The negative-Ordering groups are added the same way and are returned to the caller in
        ' GroupDataL.
        GroupDataL = objDB.List("select * from DocumentTypeGroup where Ordering < 0 order by Ordering", objCnn)
        For e = 0 To GroupDataL.Rows.Count - 1
            Rstr += ",b" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString &
            ",b" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString &
                    ",b" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString &
                    ",b" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString
            LPart += " left outer join " & tStockCard & " b" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString & ".MaterialID AND b" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & GroupDataL.Rows(e).Item("DocumentTypeGroupID").ToString
        Next

        ' All joins are left outer joins, so every non-deleted material in the selected groups and
        ' departments appears, even with no movement. Its group columns are then NULL. OrderParam
        ' is pasted in as the ORDER BY clause.
        sqlStmt = "select " & Rstr & " from Materials a left outer join MaterialDept md ON a.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID " & LPart & " where a.deleted=0 " & Param & " order by " & OrderParam
        GetData = objDB.List(sqlStmt, objCnn)
        txt += "<br>" & DateTimeUtil.CurrentDateTime()
        ' The work tables are dropped only after GetData has been read, because the pivot query
        ' depends on both of them.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tStockCard, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tStdCost, objCnn)
        Return txt
    End Function

    ''' <summary>
    ''' Returns change-history rows with FrontFunctionID 1 or 7, joined to their transaction and
    ''' staff. The bill, shop and change-time filters are each optional.
    ''' </summary>
    Public Function DelProductReports(ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, TransactionID As Integer, ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Param, sqlStmt, iCurrentTable, Selection As String
        Dim i As Integer
        Dim DelProductData As DataTable
        Dim BillingData As DataTable

        Param = ""
        Dim txt As String = ""
        Dim objPre As New BackOfficeClass.Configuration.CPreferences()
        Dim PrefData As DataTable
        PrefData = objPre.PropertyInfo(1, objCnn)
        If PrefData.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim sp As String = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                sp &= "0"
            Next
            iCurrentTable = sp & ShopID.ToString
        Else
            iCurrentTable = ""
        End If

        ' A bill filter applies only when both TransactionID and ComputerID are positive. If
        ' either is zero or less, no bill filter is used.
        If TransactionID > 0 And ComputerID > 0 Then
            Param &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        If ShopID > 0 Then
            Param &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        Dim pdStartDate As Date
        Dim pdToDate As Date

        ' The range is half-open on ChangeDateTime, and the dates must be SQL literals. If either
        ' date is empty, there is no date filter.
        If StartDate <> "" And EndDate <> "" Then
            Param &= " AND (b.ChangeDateTime >= " & StartDate & " AND b.ChangeDateTime < " & EndDate & ")"
        End If
        Dim Selection2 As String = " s.StaffID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.ComputerID,a.TransactionID,b.ChangeDateTime"
        ' The inner join to staffs drops history rows whose StaffID has no staff record.
        ' DocumentTypeHeader comes from DocumentType 8 of the closing computer in LangID 1, and it
        ' is NULL when there is no match. Results are ordered by staff, then receipt, then change
        ' time.
        sqlStmt = "select a.receiptid,a.receiptmonth,a.receiptyear,b.*,e.DocumentTypeHeader,CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS DelStaffName from HistoryOfChangeDetailSubmitOrder b inner join ordertransaction a ON b.transactionid=a.transactionid and b.computerid=a.computerid inner join staffs s ON b.StaffID=s.StaffID left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=1 AND e.DocumentTypeID=8 where FrontFunctionID IN (1,7) " & Param & " Order By " & Selection2
        BillingData = objDB.List(sqlStmt, objCnn)
        Return BillingData
    End Function

    ''' <summary>
    ''' Returns the print history rows with FrontFunctionID 3 or 5, in print-time order. Without
    ''' both IDs positive, the history of every bill is returned.
    ''' </summary>
    Public Function PrintBillDetail(ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Param, sqlStmt, iCurrentTable, Selection As String
        Dim i As Integer
        Dim DelProductData As DataTable
        Dim BillingData As DataTable

        Param = ""
        If TransactionID > 0 And ComputerID > 0 Then
            Param &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        sqlStmt = "select a.*,CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS PrintStaffName" & " from HistoryOfPrintBillDetail a, staffs s where a.PrintStaffID=s.StaffID and FrontFunctionID IN (3,5) " & Param & " Order By PrintDateTime"
        BillingData = objDB.List(sqlStmt, objCnn)

        Return BillingData
    End Function

    ''' <summary>
    ''' Counts bill prints per shop, transaction, computer and FrontFunctionID, skipping
    ''' TransactionStatusID 7. Shop, bill and PrintDateTime filters are optional, as in
    ''' DelProductReports.
    ''' </summary>
    Public Function PrintBillReports(ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, TransactionID As Integer, ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Param, sqlStmt, iCurrentTable, Selection As String
        Dim i As Integer
        Dim DelProductData As DataTable
        Dim BillingData As DataTable

        Param = ""
        Dim txt As String = ""
        Dim objPre As New BackOfficeClass.Configuration.CPreferences()
        Dim PrefData As DataTable
        PrefData = objPre.PropertyInfo(1, objCnn)
        If PrefData.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim sp As String = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                sp &= "0"
            Next
            iCurrentTable = sp & ShopID.ToString
        Else
            iCurrentTable = ""
        End If

        If TransactionID > 0 And ComputerID > 0 Then
            Param &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        If ShopID > 0 Then
            Param &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        Dim pdStartDate As Date
        Dim pdToDate As Date

        If StartDate <> "" And EndDate <> "" Then
            Param &= " AND (b.PrintDateTime >= " & StartDate & " AND b.PrintDateTime < " & EndDate & ")"
        End If

        Dim OrderByS As String = ""

        ' A receipted bill is listed when function 3 printed it more than once, or when function 5
        ' printed it at all. Bills with ReceiptID 0 are always listed. For example, a receipted
        ' bill printed twice by function 3 appears with NumPrint 2, while one printed once by
        ' function 3 does not appear.
        sqlStmt = "select count(*) AS NumPrint,a.ShopID,b.FrontFunctionID,a.receiptid,a.receiptmonth,a.receiptyear,a.OpenTime,b.*,e.DocumentTypeHeader,CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS PrintStaffName" & " from HistoryOfPrintBillDetail b inner join ordertransaction a ON b.transactionid=a.transactionid and b.computerid=a.computerid inner join staffs s ON b.PrintStaffID=s.StaffID left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=1 AND e.DocumentTypeID=8 where FrontFunctionID IN (3,5)" & _
            " AND a.TransactionStatusID<>7 " & Param & _
             " group by a.ShopID,b.TransactionID,b.ComputerID,b.FrontFunctionID having ( ((NumPrint > 1 AND FrontFunctionID=3) OR (NumPrint > 0 AND FrontFunctionID=5) ) AND a.ReceiptID > 0) OR (a.ReceiptID = 0)" & _
            " order by a.ShopID,a.OpenTime"
        BillingData = objDB.List(sqlStmt, objCnn)
        Return BillingData
    End Function

    ''' <summary>
    ''' Forwards with receiptSaleNonSaleType 1, which reaches the Case Else branch: DocType 4 or 8
    ''' with TransactionStatusID 2.
    ''' </summary>
    Public Function SaleReportByDept(ByVal ShowGroup As Boolean, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, TransactionID As Integer, ComputerID As Integer, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As DataTable
        Return SaleReportByDept(1, ShowGroup, outputString, grandTotal, VATTotal, GraphData, PaymentResult, PayByCreditMoney, StartDate, EndDate, ShopID, TransactionID, ComputerID, LangID, LangPath, objCnn)
    End Function

    ''' <summary>
    ''' Sums sales per product department, or per product group when ShowGroup is set, sorted by
    ''' code-order ranks from two work tables. The method also fills PayByCreditMoney and
    ''' PaymentResult. It then clears outputString and grandTotal. VATTotal and GraphData are left
    ''' unchanged.
    ''' </summary>
    Public Function SaleReportByDept(ByVal receiptSaleNonSaleType As Integer, ByVal ShowGroup As Boolean, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, TransactionID As Integer, ComputerID As Integer, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strParam, iCurrentTable, outputString2, PayParam, OrdParam, ReportFile, sqlStmt, iItem, numRecords, PayStmt As String
        Dim TVal, iNoOfRec, chkInt, PageIndex, e, textStartPos, textEndPos, iCount, g, i, iColPos, linepos, iStartpos, iLoop, iRecCtr As Integer
        Dim iAmount, iTotPrice, iTotalPrice, iTotalRetailPrice, iMember, iStaff, iCoupon, iVoucher, iOther, iOtherDiscountPercent, iOtherDiscountEach, iPromotion, TopTotal As Double
        Dim AddBill, AddNon, AddChange, AddCouponReceive, AddVoucherReceive, AddDepositDeduct As Double
        Dim Action As Boolean
        Dim iSubCat, pSubCat, ArrVal As String
        Dim PayData As DataTable
        Dim saleData As DataTable
        Dim OrdByData As DataTable
        Dim FullStartBill, FullEndBill, iFullStartBill, iFullEndBill, pCrStartBill, pCrEndBill As String
        Dim TextRegion As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(10, 2, -1, LangPath)
        Dim lang As String = "lang" & LangID.ToString
        Dim formatTable As DataTable = Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim Sel2Product As String

        strParam = ""

        Dim txt As String = ""
        Dim objPre As New BackOfficeClass.Configuration.CPreferences()
        Dim PrefData As DataTable
        PrefData = objPre.PropertyInfo(1, objCnn)

        If PrefData.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim sp As String = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                sp &= "0"
            Next
            iCurrentTable = sp & ShopID.ToString
        Else
            iCurrentTable = ""
        End If

        ' For a single bill, outputString2, which holds an SQL fragment, is a blank space, so no
        ' status or DocType filter applies. Otherwise, type 2 selects status 11 with DocType other
        ' than 4 and 8, and type 3 selects status 2 or 11 with any DocType.
        If TransactionID > 0 And ComputerID > 0 Then
            strParam &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
            outputString2 = " "
        Else
            Select Case receiptSaleNonSaleType
                Case 2
                    strParam &= " AND a.DocType NOT IN (4,8)"
                    outputString2 = " AND a.TransactionStatusID = 11 "
                Case 3
                    strParam &= " "
                    outputString2 = " AND a.TransactionStatusID IN (2,11) "
                Case Else
                    strParam &= " AND a.DocType IN (4,8)"
                    outputString2 = " AND a.TransactionStatusID = 2 "
            End Select
        End If

        ' PayStmt and Sel2Product start as Nothing, and &= turns them into these fragments.
        ' PayStmt uses an unaliased ShopID because it is applied to paybycreditmoney.
        If ShopID > 0 Then
            strParam &= " AND a.ShopID IN (" & ShopID.ToString & ")"
            PayStmt &= " AND ShopID IN (" & ShopID.ToString & ")"
            Sel2Product &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        Dim pdStartDate As Date
        Dim pdToDate As Date
        Dim iIdx As Integer

        If StartDate <> "" And EndDate <> "" Then
            strParam &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            PayStmt &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            Sel2Product &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' With no shop and no dates, PayStmt becomes "AND 0=1", so PayByCreditMoney returns no
        ' rows. strParam gets no such guard, so the sale and payment queries then cover every
        ' matching transaction.
        If Trim(PayStmt) = "" Then
            PayStmt = " AND 0=1"
            Sel2Product = " AND 0=1"
        End If

        Dim Selection As String = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        ' The suffix joins the current clock parts without padding, so each call names its own
        ' pair of ordering tables.
        Dim pCurrentDateTH As String = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & pCurrentDateTH, objCnn)
        ' AUTO_INCREMENT numbers the codes 1, 2, 3 in the insert's ORDER BY order. For example,
        ' group codes A, B and C get GroupOrdering 1, 2 and 3, and these ranks drive the report's
        ' sort.
        objDB.sqlExecute("create table DummyGroupOrdering_" & pCurrentDateTH & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyGroupOrdering_" & pCurrentDateTH & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & pCurrentDateTH, objCnn)
        objDB.sqlExecute("create table DummyDeptOrdering_" & pCurrentDateTH & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDeptOrdering_" & pCurrentDateTH & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

        ' When ShowGroup is false, there is one row per department, ordered by group rank and then
        ' department rank. When it is true, each group fills the department columns, under the
        ' constant code '000' and a label from TextRegion row 12 in the caller's language. Quotes
        ' in that label are doubled for the SQL literal.
        If ShowGroup = False Then
            sqlStmt = "SELECT pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,g1.GroupOrdering,d1.DeptOrdering,SUM(Amount) AS Amount, SUM(TotalPrice) AS TotalPrice," &
                      "SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount," &
                      " SUM(VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount" &
                      " FROM ordertransaction a left outer join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " &
                      " left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID" &
                      " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " &
                      " left outer join Products p ON b.ProductID=p.ProductID" &
                      " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " &
                      " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " &
                      " left outer join DummyGroupOrdering_" & pCurrentDateTH & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " &
                      " left outer join DummyDeptOrdering_" & pCurrentDateTH & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode " &
                      " WHERE OrderStatusID IN (1,2,5) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3,14,16) " & strParam & outputString2 &
                      " group by pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,g1.GroupOrdering,d1.DeptOrdering " &
                      " order by g1.GroupOrdering,d1.DeptOrdering"
        Else
            sqlStmt = "SELECT '000' AS ProductGroupCode,'" & Replace(TextRegion.Rows(12).Item(lang), "'", "''") & "' AS ProductGroupName, pg.ProductGroupName AS ProductDeptName, pg.ProductGroupCode As ProductDeptCode,g1.GroupOrdering,d1.DeptOrdering,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice, " &
                      "SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount," &
                      " SUM(VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount" &
                      " FROM ordertransaction a left outer join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " &
                      " left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID" &
                      " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " &
                      " left outer join Products p ON b.ProductID=p.ProductID" &
                      " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " &
                      " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " &
                      " left outer join DummyGroupOrdering_" & pCurrentDateTH & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " &
                      " left outer join DummyDeptOrdering_" & pCurrentDateTH & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode" &
                      " WHERE OrderStatusID IN (1,2,5) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3,14,16) " & strParam & outputString2 &
                      " group by pg.ProductGroupCode,pg.ProductGroupName,g1.GroupOrdering" &
                      " order by g1.GroupOrdering"
        End If
        ' Only credit-money rows with CreditMoneyStatusID 2 are counted, filtered by PayStmt.
        PayByCreditMoney = objDB.List("select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & PayStmt & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType", objCnn)
        ' Uses the same strParam and status filter as the sale query. TotalPayDiscount rounds each
        ' payment's Amount*PrepaidDiscountPercent/100 to two places before summing: 250 at 4
        ' percent adds 10.00.
        PaymentResult = objDB.List("select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & strParam & outputString2 & " group by b.PayTypeID,c.PayType,IsSale, IsVAT order by b.PayTypeID,c.PayType,IsSale DESC", objCnn)
        saleData = objDB.List(sqlStmt, objCnn)

        ' The ordering tables are dropped only after saleData has been read, because the sale
        ' query joins them.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & pCurrentDateTH, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & pCurrentDateTH, objCnn)

        outputString = ""
        grandTotal = 0.0
        Return saleData
    End Function

    ''' <summary>
    ''' Forwards to the other overload, passing 1 after ComputerID.
    ''' </summary>
    Public Function SaleReportBySaleMode(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal shopID As Integer, TransactionID As Integer, ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return SaleReportBySaleMode(outputString, grandTotal, VATTotal, GraphData, PaymentResult, PayByCreditMoney, StartDate, EndDate, shopID, TransactionID, ComputerID, 1, objCnn)
    End Function

End Class
