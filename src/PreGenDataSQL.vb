' PreGenDataSQL: makes ready the Summary_* data a sale report reads.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.PreGenDataSQL

    Public Class PreGenSQL
        ' ReportTypes lists the summaries the caller reads next, as codes joined by commas; ShopIDList
        ' (shop IDs joined by commas, "0" for every shop) and the dates bound the data it needs.
        ' Code 8 is the table Summary_SessionSummary, refreshed here. The Summary_* views of the other
        ' codes read the order tables directly, so readying them means making sure every one is there.
        Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal StaffRoleID As Integer, ByVal ReportTypes As String, ByVal ShopIDList As String, ByVal StartDate As String, ByVal EndDate As String)
            Dim codes As New List(Of String)(Split(Replace(ReportTypes, " ", ""), ","))
            If codes.Remove("8") Then RefreshSessionSummary(objDB, cnn, Replace(ShopIDList, " ", ""), StartDate.Trim("'"c), EndDate.Trim("'"c))
            If codes.Count > 0 Then
                Call New ReportModule.ReportV6().CheckConfigReport(0, cnn)
                PrepareSaleModeSummary(objDB, cnn, codes)
            End If
        End Sub

        ' Summary_SessionSummary holds a row for each session and pay type of a shop (ShopID is the
        ' session's shop), with the session's money, staff and computer, the amount paid by that
        ' type, the net cash in and out and the deposits of the session (all of them on each of its
        ' rows). A session with neither payments, cash movements nor deposits has no row. The rows of
        ' the shops and session dates asked for are made again from the order and cash tables.
        Private Shared Sub RefreshSessionSummary(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal ShopIDList As String, ByVal StartDate As String, ByVal EndDate As String)
            Dim payTypeJoin As String = " b.PayTypeID = d.TypeID "
            If CInt(pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(objDB, cnn, 2, 1, 16, 0)) <> 0 Then
                payTypeJoin = " IF (b.SmartcardType > 0, b.SmartCardType, b.PayTypeID) = d.TypeID "
            End If
            Dim cashAmount As String = "SUM(a.CashMovement * b.CashOutPrice)"
            If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(objDB, cnn, "CashOutOrderDetail", "CashOutAmount") Then
                cashAmount = "SUM(a.CashMovement * b.CashOutPrice * b.CashOutAmount)"
            End If
            Const sessions As String = " s.SessionDate >= @p0 AND s.SessionDate < @p1 AND (@p2 = '0' OR FIND_IN_SET(s.ProductLevelID, @p2) > 0) "

            objDB.sqlExecute("delete from Summary_SessionSummary where SessionDate >= @p0 AND SessionDate < @p1 AND (@p2 = '0' OR FIND_IN_SET(ShopID, @p2) > 0)", cnn, StartDate, EndDate, ShopIDList)
            objDB.sqlExecute("insert into Summary_SessionSummary (ShopID, SessionID, ComputerID, SessionDate, OpenSessionAmount, CloseSessionAmount, OpenSessionDateTime, CloseSessionDateTime," &
                " OpenStaffID, OpenStaff, CloseStaffID, CloseStaff, ComputerName, RegistrationNumber, PayType, IsSale, PayTypeID, ConvertPayTypeTo, PayAmount, TotalCashInOut, TotalDeposit)" &
                " select s.ProductLevelID, s.SessionID, s.ComputerID, s.SessionDate, s.OpenSessionAmount, s.CloseSessionAmount, s.OpenSessionDateTime, s.CloseSessionDateTime," &
                " s.OpenStaffID, CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName), s.CloseStaffID, CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName), c.ComputerName, c.RegistrationNumber," &
                " aa.PayType, aa.IsSale, aa.PayTypeID, aa.ConvertPayTypeTo, aa.PayAmount, bb.TotalCashInOut, cc.TotalDeposit" &
                " from Session s INNER JOIN ComputerName c ON s.ComputerID = c.ComputerID" &
                " LEFT OUTER JOIN Staffs s1 ON s.OpenStaffID = s1.StaffID LEFT OUTER JOIN Staffs s2 ON s.CloseStaffID = s2.StaffID" &
                " LEFT OUTER JOIN (select a.SessionID, a.CloseComputerID AS ComputerID, d.PayType, d.IsSale, d.TypeID AS PayTypeID, d.ConvertPayTypeTo, SUM(b.Amount) AS PayAmount" &
                "   from Session s INNER JOIN OrderTransaction a ON a.CloseComputerID = s.ComputerID AND a.SessionID = s.SessionID" &
                "   INNER JOIN PayDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID INNER JOIN PayType d ON " & payTypeJoin &
                "   where a.TransactionStatusID = 2 AND a.ReceiptID > 0 AND " & sessions &
                "   group by a.SessionID, a.CloseComputerID, d.PayType, d.IsSale, d.TypeID, d.ConvertPayTypeTo) aa ON s.SessionID = aa.SessionID AND s.ComputerID = aa.ComputerID" &
                " LEFT OUTER JOIN (select a.SessionID, a.ComputerID, " & cashAmount & " AS TotalCashInOut" &
                "   from Session s INNER JOIN CashOutOrderTransaction a ON a.SessionID = s.SessionID AND a.ComputerID = s.ComputerID" &
                "   INNER JOIN CashOutOrderDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID" &
                "   where a.TransactionStatusID = 2 AND b.CashOutType NOT IN (6) AND " & sessions &
                "   group by a.SessionID, a.ComputerID) bb ON s.SessionID = bb.SessionID AND s.ComputerID = bb.ComputerID" &
                " LEFT OUTER JOIN (select a.SessionID, a.CloseComputerID AS ComputerID, SUM(b.Amount) AS TotalDeposit" &
                "   from Session s INNER JOIN OrderTransaction a ON a.SessionID = s.SessionID AND a.CloseComputerID = s.ComputerID" &
                "   INNER JOIN PayDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID" &
                "   where a.TransactionStatusID = 2 AND a.SaleMode = 4 AND " & sessions &
                "   group by a.SessionID, a.CloseComputerID) cc ON s.SessionID = cc.SessionID AND s.ComputerID = cc.ComputerID" &
                " where " & sessions & " AND NOT (aa.PayAmount IS NULL AND bb.TotalCashInOut IS NULL AND cc.TotalDeposit IS NULL)", cnn, StartDate, EndDate, ShopIDList)
        End Sub

        ' Codes 11 and 18 ask for the payments and the promotions split by the bill's sale mode:
        ' Summary_PaymentReport and Summary_PromotionReport with a SaleMode column, which the
        ' reports filtered to some sale modes read instead.
        Private Shared Sub PrepareSaleModeSummary(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal codes As List(Of String))
            Dim prefs As New BackOfficeClass.Configuration.CPreferences
            If codes.Contains("11") AndAlso Not prefs.CheckTableExist("Summary_PaymentReportBySaleMode", cnn) Then
                objDB.sqlExecute("CREATE VIEW Summary_PaymentReportBySaleMode AS " &
                    "select a.ShopID,a.SaleDate,a.SaleMode,c.TypeID as PayTypeID,c.PayType AS PayTypeName, d.TypeID as OriginalPayTypeID, d.PayType as OriginalPayTypeName, " &
                    " SUM(IF (a.TransactionStatusID IN (2,11), b.Amount, 0)) AS TotalPay, " &
                    " SUM(IF (a.TransactionStatusID IN (2,11), Round(b.Amount*b.PrepaidDiscountPercent/100,2), 0)) AS TotalPayDiscount, " &
                    " SUM(IF (a.TransactionStatusID IN (2,11), paymentVAT, 0)) AS TotalVAT, " &
                    " SUM(IF (a.TransactionStatusID IN (2,11), 1, 0)) as TotalBill, c.IsSale, c.IsVAT, " &
                    " IF (a.TransactionStatusID = 11, 1, c.IsOtherReceipt) as IsOtherReceipt, a.DocType from ordertransaction a, paydetail b, paytype c, PayType d" &
                    " Where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and " &
                    " IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID) = d.TypeID AND a.TransactionStatusID IN (2,11,5,8,12,13) and a.ReceiptID>0" &
                    " Group by c.TypeID,c.PayType,d.TypeID,d.PayType,c.IsSale, c.IsVAT, IsOtherReceipt,a.ShopID,a.SaleDate,a.SaleMode, a.DocType ", cnn)
            End If
            If codes.Contains("18") AndAlso Not prefs.CheckTableExist("Summary_PromotionReportBySaleMode", cnn) Then
                objDB.sqlExecute("CREATE VIEW Summary_PromotionReportBySaleMode AS " &
                    "select a.ShopID,a.TransactionStatusID,a.SaleDate,a.SaleMode,c.PriceGroupID As PromotionID,IF(d.PromotionPriceName is NULL,'Other Discount',d.PromotionPriceName) As PromotionName," &
                    "SUM(c.DiscountPrice) As TotalDiscount,SUM(c.PriceAfterDiscount) As PriceAfterDiscount,COUNT(DISTINCT a.TransactionID,a.ComputerID) As TotalBill " &
                    "from ordertransaction a inner join orderdetail b on a.transactionid=b.transactionid and a.computerid=b.computerid " &
                    "inner join orderpromotiondiscountdetail c on b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid " &
                    "left outer join promotionpricegroup d ON c.PriceGroupID=d.PriceGroupID where a.TransactionStatusID IN (2,11) AND a.ReceiptID>0 " &
                    "group by a.ShopID,a.TransactionStatusID,a.SaleDate,a.SaleMode,c.PriceGroupID,d.PromotionPriceName", cnn)
            End If
        End Sub
    End Class

End Namespace
