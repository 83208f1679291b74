' PreGenDataSQL: makes ready the Summary_* data a sale report reads.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.PreGenDataSQL

    Public Class PreGenSQL
        ' ReportTypes lists the summaries the caller reads next; ShopIDList and the dates bound the
        ' data it needs. The Summary_* views read the order tables directly, so readying them means
        ' making sure every one of them is there.
        Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal StaffRoleID As Integer, ByVal ReportTypes As String, ByVal ShopIDList As String, ByVal StartDate As String, ByVal EndDate As String)
            Call New ReportModule.ReportV6().CheckConfigReport(0, cnn)
            PrepareSaleModeSummary(objDB, cnn, ReportTypes)
        End Sub

        ' Codes 11 and 18 ask for the payments and the promotions split by the bill's sale mode:
        ' Summary_PaymentReport and Summary_PromotionReport with a SaleMode column, which the
        ' reports filtered to some sale modes read instead.
        Private Shared Sub PrepareSaleModeSummary(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal ReportTypes As String)
            Dim codes As New List(Of String)
            For Each code As String In Split(ReportTypes, ",")
                codes.Add(Trim(code))
            Next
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
                    "group by a.ShopID,a.SaleDate,a.SaleMode,c.PriceGroupID,d.PromotionPriceName", cnn)
            End If
        End Sub
    End Class

End Namespace
