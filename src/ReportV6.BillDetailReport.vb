Imports System.Data
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Drawing.Text


Imports MySql.Data.MySqlClient


Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports BackOfficeClass.BackOffice

Partial Public Class ReportV6

#Region "IncomeOutcome"
#Region "BillDetailReport"
    ''' <summary>
    ''' Collects the data for a bill-by-bill detail report and returns the report text that
    ''' BillDetailData writes into a local string. It first builds one shared SQL filter from the
    ''' shop access list, a single bill or a sale/non-sale document-type choice, a date range and
    ''' optional sale modes. The main query, the promotion, voucher, spa link, payment and full tax
    ''' invoice queries all append that filter, so every filter must be complete before any query is
    ''' built. Schema checks decide whether optional tables and columns are queried. The seven
    ''' resulting DataTables go to BillDetailData together with the language tables.
    ''' </summary>
    Function BillDetailReport(ByRef outputString As String, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShowSubmitOrderDetail As Boolean, ByVal LangID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As String, ByVal filterOnlySaleModeID As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal receiptSaleNonSaleType As Integer, ByVal LangPath As String, ByVal LangDefault As DataTable, ByVal LangData As DataTable, ByVal OrderBy As String, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim wSQLString As String = ""
        Dim wSQLString1 As String
        Dim wSQLString2 As String
        Dim wSQLString3 As String
        '=============================== Get Order Detail =====================================
        '-------------- Get Order ---------------
        Dim wOrderDt As DataTable
        Dim wCheckColumnExist As Boolean
        Dim wCheckTableExist As Boolean
        Dim wTransactionDt As DataTable
        Dim wOrderSQL As String
        Dim wTransactionSQL As String
        Dim wIncomeSQL As String
        Dim wIncomeDT As DataTable
        '
        Dim wTaxInvoiceDt As DataTable
        Dim wTaxInvoiceSQL As String
        '
        Dim wFulltaxinvoiceDt As DataTable
        Dim wFulltaxinvoiceSQL As String

        Dim wOtherPromotionDt As DataTable
        Dim wOtherPromotionSQL As String

        '----- Pay Detail ----
        Dim wPaydetailDt As DataTable
        Dim wPayDetailSQL As String

        ' One preferences object serves both for reading shop properties and for the table and
        ' column existence checks made before the income and voucher queries.
        Dim pCheckColumnExist As New BackOfficeClass.Configuration.CPreferences

        Dim wfieldProductName As String
        Dim wfieldSaleModeProductName As String

        Dim wPropertyDt As DataTable
        Dim wEnableNotInRevenue As Boolean

        Dim ProductLevelDt As DataTable

        Dim wProductLevelID As String
        Dim i As Integer
        Dim wCurrentDT As String
        Dim currentDate As String
        Dim wReportString As String = ""

        '------------------------New Report----------------------------------

        If LangData.Rows.Count = 0 Then
            ' Language rows are loaded from LangPath only when the caller passes an empty language
            ' table.
            LangData = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(6, 2, -1, LangPath)
        End If
        wPropertyDt = pCheckColumnExist.PropertyInfo(1, objCnn)

        wfieldProductName = "p." & getReport.ProductNameForReport(LangID, objCnn) & " As ProductName"
        wfieldSaleModeProductName = "IF(b.ProductID = 0, b.OtherFoodName,p." & getReport.ProductNameForReport(LangID, objCnn) & ")"


        ' Builds a single SQL expression for the display name: sale mode 1 keeps the plain name,
        ' and any other mode adds the mode's PrefixText before the name when PositionPrefix is 0
        ' or after it otherwise. Items with ProductID 0 use OtherFoodName instead of the product
        ' column picked for LangID.
        wfieldSaleModeProductName = "IF(b.SaleMode = 1," & wfieldSaleModeProductName &
                                    ",IF(sm.PositionPrefix=0,CONCAT(sm.PrefixText," & wfieldSaleModeProductName &
                                    "),CONCAT(" & wfieldSaleModeProductName & ",sm.PrefixText))) As SaleModeProductName"

        wEnableNotInRevenue = False
        Try
            ' A missing property row, a missing column or a value that CBool cannot convert all
            ' fall back to False.
            wEnableNotInRevenue = CBool(wPropertyDt.Rows(0)("EnableNotInRevenue"))
        Catch ex As Exception
            wEnableNotInRevenue = False
        End Try

        wProductLevelID = ""
        ' ShopID "0" means every shop level the staff role may access. For levels 3 and 5 the loop
        ' builds ",3,5", which becomes "0,3,5". A role with no access gets "-1", which no shop is
        ' expected to match, so the report is empty instead of unfiltered.
        If ShopID = "0" Then
            Dim wProductLevel As New BackOfficeClass.Configuration.CCategory
            ProductLevelDt = wProductLevel.GetProductLevelAccess(-999, StaffRoleID, objCnn)
            For i = 0 To ProductLevelDt.Rows.Count - 1
                wProductLevelID &= "," & ProductLevelDt.Rows(i)("ProductLevelID")
            Next
            If wProductLevelID <> "" Then
                wProductLevelID = "0" & wProductLevelID
            Else
                wProductLevelID = "-1"
            End If
        Else
            wProductLevelID = ShopID
        End If


        ' A specific bill needs both IDs above zero. It then replaces the document-type filter, so
        ' a non-sale bill can still be shown by ID, while the shop and date filters below still
        ' apply.
        If TransactionID > 0 And ComputerID > 0 Then
            wSQLString &= " AND ( " &
                                "a.TransactionID = " & TransactionID.ToString &
                                " AND a.ComputerID = " & ComputerID.ToString &
                               ")"
        Else

            ' The case labels treat doc types 4 and 8 as sale. Value 2 keeps everything else, 3
            ' adds no condition, and any other value, including 0, keeps only 4 and 8.
            Select Case receiptSaleNonSaleType
                Case 2 ' be non-sale
                    wSQLString &= " AND a.DocType NOT IN (4,8)"
                Case 3 'Both Sale and Non Sale
                    wSQLString &= " "
                Case Else 'be sale
                    wSQLString &= " AND a.DocType IN (4,8)"
            End Select

        End If

        ' The same shop list goes into each filter string. wSQLString1 compares an unqualified
        ' ShopID, while the others use the ordertransaction alias a.
        If wProductLevelID <> "" Then
            wSQLString &= " AND a.ShopID IN (" & wProductLevelID & ")"
            wSQLString1 &= " AND ShopID IN (" & wProductLevelID & ")"
            wSQLString2 &= " AND a.ShopID IN (" & wProductLevelID & ")"
            wSQLString3 &= " AND a.ShopID IN (" & wProductLevelID & ")"

        End If
        ' The dates are pasted into the SQL as they are, so the caller must pass ready SQL date
        ' literals. The range includes the start and excludes the end. The filter is skipped
        ' unless both dates are given.
        If StartDate <> "" And EndDate <> "" Then
            wSQLString &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            wSQLString1 &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            wSQLString2 &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            wSQLString3 &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        If filterOnlySaleModeID <> "" Then
            wSQLString &= " AND a.SaleMode IN (" & filterOnlySaleModeID & ") "
        End If

        ' When neither a shop nor a date filter was added, wSQLString1 and wSQLString2 become a
        ' condition that matches no rows.
        If Trim(wSQLString1) = "" Then
            wSQLString1 = " AND 0=1"
            wSQLString2 = " AND 0=1"
        End If
        wCurrentDT = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString

        wCheckColumnExist = pCheckColumnExist.CheckColumnExist("ordertransactionotherincomedetail", "IncomeAmount", objCnn)
        wCheckTableExist = pCheckColumnExist.CheckTableExist("ordertransactionotherincomedetail", objCnn)

        Dim wIncomeDateSQL As String = ""

        ' Other income is queried only when its detail table exists. The IncomeAmount sum is added
        ' only when that column also exists, so older schemas still get Income and IncomeVAT.
        If wCheckTableExist = True Then

            Dim wIncomeStatusSQL As String
            If filterOnlySaleModeID = "" Then
                wIncomeStatusSQL = ""
            Else
                wIncomeStatusSQL = " AND a.SaleMode IN (" & filterOnlySaleModeID & ") "
            End If

            Dim wOtherIncomeFieldSQL As String = ""
            If wCheckColumnExist = True Then
                wOtherIncomeFieldSQL = ",SUM(b.IncomeAmount) As IncomeAmount"
            End If

            ' Income is totalled per bill and income type, counting only rows with IncomeStatus 1.
            ' It uses wSQLString3, which holds only the shop and date filters, with the sale-mode
            ' filter added separately, so the single-bill and document-type conditions do not
            ' narrow this table.
            wIncomeSQL = "select a.TransactionID,a.ComputerID,b.IncomeTypeID,c.IncomeCode,c.IncomeName,c.DisplayName" &
                        ",SUM(b.Income) AS Income" &
                        ", SUM(b.IncomeVAT) As IncomeVAT" & wOtherIncomeFieldSQL &
                        " from ordertransaction a, ordertransactionotherincomedetail b, otherincometype c " &
                        "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.IncomeTypeID=c.IncomeTypeID AND  b.IncomeStatus=1 " & wIncomeStatusSQL & wSQLString3 &
                        " group by a.TransactionID,a.ComputerID,b.IncomeTypeID,c.IncomeCode,c.IncomeName,c.DisplayName " &
                        " order by b.IncomeTypeID"
            wIncomeDT = objDB.List(wIncomeSQL, objCnn)
        Else
            ' Without the income table, an always-false query on BankName still yields a DataTable
            ' with no rows, so BillDetailData receives a table rather than Nothing.
            wIncomeDT = objDB.List("select * from BankName where 0=1", objCnn)
        End If

        Dim wPayTransactionSQL As String = ""
        Dim wCashierFieldDate As String = ""


        currentDate = DateTimeUtil.CurrentDateTime
        ' One row per order line, with its discount, staff, member, product, table, document type
        ' and computer names joined in. Bills with ReceiptID 0 are excluded. Because the WHERE
        ' clause tests b.ProductSetType and dt.LangID, bills without detail lines, lines whose
        ' ProductSetType is -1, -3, 14 or 16, and bills with no DocumentType row in LangID are
        ' left out despite the outer joins. The sort keeps each bill's lines together in receipt
        ' order.
        wOrderSQL = "select a.*,b.*,c.*" &
                    ",p.ProductCode,p.ProductName,p.ProductName1,p.ProductBarCode,dt.*,t.*" &
                    ",CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) As CashierName" &
                    ",CONCAT(s2.StaffFirstName,' ',s2.StaffLastName) As VoidBillStaffName" &
                    ",CONCAT(s3.StaffFirstName,' ',s3.StaffLastName) As OrderStaffName" &
                    ", CONCAT(s4.StaffFirstName,' ',s4.StaffLastName) As VoidItemStaffName" &
                    ",IF(m.MemberFirstName is NULL AND m.MemberLastName is NULL,'',CONCAT(m.MemberFirstName,' ',m.MemberLastName)) As MemberName," &
                    wfieldSaleModeProductName &
                    ",smt.SaleModeName As TransactionSaleModeName" &
                    ",com.ComputerName As OrderComputerName " &
                    " from ordertransaction a " &
                    "left outer join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " &
                    " left outer join orderdiscountdetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " &
                    " left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID" &
                    " left outer join SaleMode smt ON a.SaleMode=smt.SaleModeID " &
                    " left outer join Staffs s1 ON a.PaidStaffID=s1.StaffID" &
                    " left outer join Staffs s2 ON a.VoidStaffID=s2.StaffID " &
                    " left outer join Staffs s3 ON b.OrderStaffID=s3.StaffID" &
                    " left outer join Staffs s4 ON b.VoidStaffID=s4.StaffID " &
                    " left outer join Members m ON a.MemberDiscountID=m.MemberID" &
                    " left outer join Products p ON b.ProductID=p.ProductID " &
                    " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) " &
                    " left outer join TableNo t ON a.TableID=t.TableID" &
                    " left outer join OrderBookRecord obk ON b.OrderDetailID=obk.OrderDetailID AND " &
                    " b.ComputerID=obk.ComputerID AND b.TransactionID=obk.TransactionID" &
                    " left outer join ComputerName com ON b.OrderComputerID=com.ComputerID " &
                     " where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16)" &
                     " AND dt.LangID=" & LangID.ToString & wSQLString &
                    " order by a.DocType, a.CloseComputerID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID"

        wOrderDt = objDB.List(wOrderSQL, objCnn)

        '----- Get Other Disp Promotion --------
        wOtherPromotionSQL = "select a.TransactionID,a.ComputerID,b.PriceGroupID" &
                               ",IF(c.PromotionPriceName is NULL,'Other Discount',c.PromotionPriceName) As PromotionName," &
                               " b.OtherPercentDiscount,SUM(b.DiscountPrice) As TotalDiscount" &
                               " from ordertransaction a" &
                               " inner join orderpromotiondiscountdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " &
                               " left outer join promotionpricegroup c ON b.PriceGroupID=c.PriceGroupID " &
                               " where 0=0 " & wSQLString &
                               " group by a.TransactionID,a.ComputerID,b.PriceGroupID,c.PromotionPriceName,b.OtherPercentDiscount" &
                               " order by b.PriceGroupID"
        ' Promotion discounts are summed per bill, price group and percent. Groups without a
        ' promotion name are labelled 'Other Discount'.
        wOtherPromotionDt = objDB.List(wOtherPromotionSQL, objCnn)
        '=========================== Create SQL for Transaction==================
        wCheckColumnExist = pCheckColumnExist.CheckColumnExist("PayByVoucher", "AuthorizeStaffID", objCnn)

        ' The column check decides whether the voucher query can join the authorizing staff name.
        ' In both forms, a voucher flagged ReuseCoupon = 1 gets an empty CouponNumber.
        If wCheckColumnExist = True Then
            wTransactionSQL = "select b.*,IF(b.ReuseCoupon=1,'',b.CouponVoucherNo) As CouponNumber,CONCAT(s.StaffFirstName,' ',s.StaffLastName) As AuthorizeStaff from ordertransaction a inner join PayByVoucher b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join Staffs s ON b.AuthorizeStaffID=s.StaffID where 0=0 " & wSQLString
        Else
            wTransactionSQL = "select b.*,IF(b.ReuseCoupon=1,'',b.CouponVoucherNo) As CouponNumber from ordertransaction a, PayByVoucher b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & wSQLString
        End If

        ' Every voucher row of every matching bill is returned, unaggregated, for BillDetailData
        ' to match by TransactionID and ComputerID.
        wTransactionDt = objDB.List(wTransactionSQL, objCnn)

        '---------------- Get Tax Invoice -----------------
        wTaxInvoiceSQL = "select * from ordertransaction a, OrderSpaProductSetLinkDetail b " &
                            "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & wSQLString & " Order By a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID"

        ' Spa product set link rows are fetched in the same receipt and detail order as the main
        ' query.
        wTaxInvoiceDt = objDB.List(wTaxInvoiceSQL, objCnn)

        '---------------------- Get Pay Detail --------------------
        wPayDetailSQL = "select *,cct.CreditCardType As CreditCardTypeName," &
                        "bn.BankName As CreditCardBankName, " &
                        " pt.PayType As PreviousTypeName" &
                        " from ordertransaction a " &
                        "inner join PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" &
                        " inner join PayType c ON b.PayTypeID=c.TypeID" &
                        " left outer join CreditCardType cct ON b.CreditCardType=cct.CCTypeID" &
                        " left outer join BankName bn ON b.BankName=bn.BankNameID" &
                        " left outer join PayType pt ON b.SmartCardType=pt.TypeID" &
                        " Where 0=0 " & wSQLString &
                        " Order By a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.PayDetailID"

        ' The inner join to PayType drops payment rows whose PayTypeID has no type. SmartCardType
        ' is looked up in PayType a second time and exposed as PreviousTypeName, with card type
        ' and bank names added by outer joins.
        wPaydetailDt = objDB.List(wPayDetailSQL, objCnn)

        ' Only full tax invoices with FullTaxStatus 2 are read. Their document header comes from
        ' DocumentType rows with ShopID 0 on the invoice's closing computer. The link's
        ' TransactionID and ComputerID are returned as LinkTransactionID and LinkComputerID, so an
        ' invoice can be tied back to the bill it covers, since otf.* may carry its own columns of
        ' those names.
        wFulltaxinvoiceSQL = "Select otf.*, dt.DocumentTypeHeader, ofl.TransactionID as LinkTransactionID, ofl.ComputerID as LinkComputerID " &
                        "From OrderTransaction a " &
                        "INNER JOIN OrderFullTaxInvoiceLink ofl ON a.TransactionID = ofl.TransactionID AND a.ComputerID = ofl.ComputerID " &
                        " INNER JOIN OrderTransactionFullTaxInvoice otf ON  ofl.FullTaxInvoiceID = otf.FullTaxInvoiceID " &
                        "AND ofl.FullTaxInvoiceComputerID = otf.FullTaxInvoiceComputerID " &
                        " LEFT OUTER JOIN DocumentType dt ON " &
                        " otf.CloseComputerID = dt.ComputerID AND dt.ShopID = 0 AND " &
                        " otf.DocType = dt.DocumentTypeID AND dt.LangID = " & LangID &
                        " Where otf.FullTaxStatus = 2 " & wSQLString

        ' This is the last query. All seven tables are complete here and are passed, together with
        ' the language tables, to BillDetailData, which fills wReportString.
        wFulltaxinvoiceDt = objDB.List(wFulltaxinvoiceSQL, objCnn)

        '--------- See return --------
        Call BillDetailData(wReportString, wOrderDt, wFulltaxinvoiceDt, wOtherPromotionDt, wPaydetailDt, wTaxInvoiceDt, wIncomeDT, wTransactionDt, LangDefault, LangData, LangID, ShopID, ShowSubmitOrderDetail, objCnn)
        '==================================================================================================

        Return wReportString
    End Function

#End Region

#End Region

End Class
