Imports System.Data.SqlClient
Imports System.Math
Imports System.Globalization
Imports System.Collections.Generic

Imports POSMySQL
Imports pRoMiSeUtil
Imports POSBackOfficeReport
Imports CostingClass
Imports MySql.Data.MySqlClient


Partial Public Class GenReports

    ''' <summary>
    ''' Builds the DataTables behind the product costing, payment and void-bill reports by composing
    ''' MySQL query text and running it through objDB on the caller's connection. Several methods
    ''' stage intermediate results in MySQL temporary tables. Each table is dropped first, filled
    ''' with INSERT ... SELECT, read, then dropped again. This only works because every statement
    ''' uses the same objCnn, since a temporary table is visible only to the connection that created
    ''' it. Month-based methods turn a month and year into a half-open window from day 1 of that
    ''' month to day 1 of the next. Comma-separated shop lists pass through ShopIDListSQL so that
    ''' only integers reach an IN clause, and session IDs go through MySqlHelper.EscapeString before
    ''' being quoted.
    ''' </summary>
    Private Function ShopIDListSQL(ByVal ShopIDList As String) As String
        Dim ids As New List(Of String)
        ' A Nothing list is treated as empty, so Split yields a single empty part, which fails to
        ' parse and is dropped.
        For Each part As String In If(ShopIDList, "").Split(","c)
            Dim id As Integer
            ' Each part is trimmed and parsed with the invariant culture. For example, "3, x,7"
            ' keeps 3 and 7, and the non-numeric "x" is silently skipped.
            If Integer.TryParse(part.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, id) Then
                ' The parsed value is re-rendered rather than copied from the input, so text such
                ' as " 007" becomes "7" in the SQL.
                ids.Add(id.ToString(CultureInfo.InvariantCulture))
            End If
        Next
        ' With no valid IDs the caller's IN clause becomes IN (NULL), which matches no rows
        ' instead of producing a syntax error from an empty IN ().
        If ids.Count = 0 Then
            Return "NULL"
        End If
        ' For example, input "3, x,7" returns "3,7".
        Return String.Join(",", ids)
    End Function

#Region " Product Costing Reports "

    ''' <summary>
    ''' Returns, for each product row in the session's flexible-product data, the material amount
    ''' per unit sold, joined to that material's purchase cost over the selected month for one shop
    ''' level.
    ''' </summary>
    Public Function ProductFlexibleUnitCost(ByVal ShopID As Integer, ByVal ProductID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, _
                                            ByVal SessionID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim cultureInfo As System.Globalization.CultureInfo = CultureInfo.InvariantCulture
        Dim myDate As New POSMySQL.GlobalFunctions.MyDateTime
        Dim ProductSQL As String = ""
        ' A ProductID of zero or below means every product in the session is included.
        If ProductID > 0 And IsNumeric(ProductID) Then
            ProductSQL = ProductSQL & " AND a.ProductID=" & ProductID.ToString
        End If
        Dim StrSQL As String
        Dim StartDate, EndDate As String
        Dim iMonth As Integer
        Dim iYear As Integer

        Dim iMonth1 As Integer
        Dim iYear1 As Integer

        ' December rolls the end bound into January of the next year. For example, SelMonth 12 of
        ' year Y gives day 1 of month 12 of Y to day 1 of month 1 of Y+1, while SelMonth 5 gives
        ' day 1 of month 5 to day 1 of month 6 of the same year.
        If SelMonth = 12 Then
            iMonth = SelMonth
            iMonth1 = 1
            iYear = SelYear
            iYear1 = SelYear + 1
        Else
            iMonth = SelMonth
            iMonth1 = SelMonth + 1
            iYear = SelYear
            iYear1 = SelYear
        End If

        ' The FormatDate results are concatenated into the SQL without quotes, so they must
        ' already be valid SQL date literals.
        StartDate = myDate.FormatDate(1, iMonth, iYear)
        EndDate = myDate.FormatDate(1, iMonth1, iYear1)
        ' MaterialAmount is the session's total material amount divided by AmountSold. For
        ' example, 12 units of a material over 4 sold gives 3 per product, and the undivided total
        ' is kept as TotalMaterialAmount.
        StrSQL = "select " & _
                                "a.ProductID,a.ProductDeptID,a.ProductCode,a.ProductName,a.ProductSet,b.MaterialID,b.MaterialAmount/c.AmountSold AS MaterialAmount," & _
                                "b.UnitSmallID,a.Deleted,b.MaterialAmount AS TotalMaterialAmount,c.AmountSold " & _
                            "from Products a left outer join DummyFlexibleProducts_1 b ON a.ProductID=b.ProductID left outer join DummyFlexibleProducts_2 c " & _
                                "on b.ProductID=c.ProductID AND b.SessionID=c.SessionID where c.SessionID='" & MySqlHelper.EscapeString(If(SessionID, "")) & "'" & ProductSQL
        ' Dropping first clears a DummyProducts left on this connection by an earlier call that
        ' did not reach its final drop.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        ' The column order here must match the SELECT list in StrSQL, since the insert below lists
        ' no target columns.
        objDB.sqlExecute("create temporary table DummyProducts (ProductID int, ProductDeptID int, ProductCode varchar(50), ProductName varchar(100), ProductSet tinyint, " & _
                            "MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit, TotalMaterialAmount decimal(18,4), TotalSold int)", objCnn)

        objDB.sqlExecute("insert into DummyProducts " & StrSQL, objCnn)

        ' Material cost for the month is summed from posted documents (status 2) whose type is
        ' marked calculatestandardprofitloss. Quantities and prices are multiplied by
        ' MovementInStock, so document types can add to or subtract from the totals.
        StrSQL = "select b.ProductID as MaterialID, b.ProductUnit as UnitSmallID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, " & _
                    "sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount from document a, docdetail b, documenttype c where a.documentid=b.documentid " & _
                    "and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and " & _
                    "c.calculatestandardprofitloss=1 and a.documentstatus=2 and (a.documentdate >= " & StartDate & " AND a.documentdate < " & EndDate & _
                    ") and a.productlevelid=" & ShopID.ToString & " group by b.ProductID, b.ProductUnit"

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialCost", objCnn)
        objDB.sqlExecute("create temporary table DummyMaterialCost (MaterialID int, UnitSmallID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummyMaterialCost " & StrSQL, objCnn)

        ' Materials without cost documents in the month still appear, with NULL cost columns,
        ' because every join is an outer join.
        StrSQL = "SELECT a.*,b.*,c.MaterialName,c.MaterialCode,d.UnitSmallName FROM DummyProducts a " & _
                    "LEFT OUTER JOIN DummyMaterialCost b ON a.MaterialID=b.MaterialID LEFT OUTER JOIN Materials c ON a.MaterialID=c.MaterialID " & _
                    "LEFT OUTER JOIN UnitSmall d ON a.UnitSmallID=d.UnitSmallID ORDER BY a.MaterialID"

        ' The temporary tables are dropped only after List has read the result. If List throws,
        ' both tables stay until the connection closes, and the next call's leading drops clear
        ' them.
        Dim dt As DataTable = objDB.List(StrSQL, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialCost", objCnn)
        Return dt

    End Function

    ''' <summary>
    ''' Reads one session's precomputed costing rows from the *_Costing_Temp tables and assembles
    ''' usage, actual cost, standard cost and sales figures per product and material.
    ''' </summary>
    Public Function ProductCosting(ByVal ProductID As Integer, ByVal SessionID As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim ProductSQL As String = ""
        If ProductID > 0 Then
            ProductSQL = ProductSQL & " AND a.ProductID = " & ProductID.ToString
        End If

        Dim StrSQL As String
        ' Every IF(x is NULL,0,x) turns a missing join row into 0. A per-unit price whose
        ' TotalAmount is 0 also becomes 0, because MySQL division by zero gives NULL.
        StrSQL = "select a.MaterialID,a.Deleted,a.ProductID,a.ProductCode,a.ProductName," & _
                    "f.ProductPrice,f.ProductVAT,f.TotalProductAmount AS TotalProductSale ," & _
                    "m.MaterialName,m.MaterialCode,IF(e.TotalUse is NULL,0,e.TotalUse) AS TotalMaterialUse, " & _
                    "IF(e.TotalNotUse is NULL,0,e.TotalNotUse) AS TotalMaterialNotUse,IF(a.MaterialAmount is NULL,0,a.MaterialAmount) AS MaterialAmount," & _
                    "IF(d.TotalPrice is NULL,0,d.TotalPrice) AS MaterialCost, IF(d.TotalAmount is NULL,0,d.TotalAmount) AS MaterialCostAmount, " & _
                    "IF(d.TotalPrice/d.TotalAmount is NULL,0,d.TotalPrice/d.TotalAmount) AS MaterialPricePerUnit," & _
                    "IF(g.TotalPrice is NULL,0,g.TotalPrice) AS MaterialStdCost, IF(g.TotalAmount is NULL,0,g.TotalAmount) AS MaterialStdCostAmount, " & _
                    "IF(g.TotalPrice/g.TotalAmount is NULL,0,g.TotalPrice/g.TotalAmount) AS MaterialStdPricePerUnit," & _
                    "IF(i.TotalUse is NULL,0,i.TotalUse) AS MaterialNetUse,j.NetFormularUse, " & _
                    "e.TotalAmount " & _
                  "from DummyProducts_Costing_Temp a " & _
                    "left outer join DummyMaterialCost_Costing_Temp d ON a.MaterialID=d.MaterialID AND a.SessionID=d.SessionID " & _
                    "left outer join DummyMaterialUse_Costing_Temp e ON a.MaterialID=e.MaterialID AND a.ProductID=e.ProductID AND a.SessionID=e.SessionID " & _
                    "left outer join DummyMaterialPrice_Costing_Temp f ON a.ProductID=f.ProductID AND a.SessionID=f.SessionID " & _
                    "left outer join DummyMaterialStandardCost_Costing_Temp g ON a.MaterialID=g.MaterialID AND a.SessionID=g.SessionID " & _
                    "left outer join DummyMaterialRealUse_Costing_Temp i ON a.MaterialID=i.MaterialID AND a.SessionID=i.SessionID " & _
                    "left outer join DummyMaterialFormularUse_Costing_Temp j ON a.MaterialID=j.MaterialID AND a.SessionID=j.SessionID " & _
                    "left outer join Materials m ON a.MaterialID=m.MaterialID " & _
                  "where (f.ProductPrice is not NULL Or f.TotalProductAmount is not NULL) AND a.SessionID='" & MySqlHelper.EscapeString(If(SessionID, "")) & "'" & ProductSQL


        Dim dt As DataTable = objDB.List(StrSQL, objCnn)
        Return dt

    End Function

    ''' <summary>
    ''' Lists one session's material-use rows with product and material names, ordered by product
    ''' name. A MaterialID of 0 or below returns every material.
    ''' </summary>
    Public Function MaterialFormularUse(ByVal ProductLevelID As Integer, ByVal MaterialID As Integer, ByVal SessionID As String, ByVal objCnn As MySqlConnection) As DataTable
        ' MaterialSQL starts as Nothing, which VB concatenation treats as an empty string.
        Dim MaterialSQL As String

        If MaterialID > 0 And IsNumeric(MaterialID) Then
            MaterialSQL = MaterialSQL & " AND a.MaterialID=" & MaterialID.ToString
        End If

        ' A blank SessionID adds no session filter, so rows from every session are returned.
        If Trim(SessionID) <> "" Then
            MaterialSQL = MaterialSQL & " AND a.SessionID='" & MySqlHelper.EscapeString(SessionID) & "'"
        End If

        ' "where 0=0" lets each optional filter be appended uniformly as " AND ...".
        Dim StrSQL As String = "select a.*,p.ProductCode,p.ProductName,p.ProductSet,m.MaterialName from DummyMaterialUse_Costing_Temp a left outer join products p on a.ProductID=p.ProductID left outer join materials m on a.materialid=m.materialid where 0=0 " & MaterialSQL & " order by p.ProductName"
        Return objDB.List(StrSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists the posted document lines in the selected month whose document type is marked
    ''' calculatenetuse, with material, unit and vendor names, as the raw movements behind a
    ''' material's net use.
    ''' </summary>
    Public Function MaterialNetUse(ByVal ProductLevelID As Integer, ByVal MaterialID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim MaterialSQL As String
        Dim myDate As New POSMySQL.GlobalFunctions.MyDateTime
        Dim StartDate, EndDate As String
        Dim StrSQL As String
        Dim iMonth As Integer
        Dim iYear As Integer

        Dim iMonth1 As Integer
        Dim iYear1 As Integer

        ' Same month rollover as ProductFlexibleUnitCost: December ends at day 1 of January of the
        ' next year.
        If SelMonth = 12 Then
            iMonth = SelMonth
            iMonth1 = 1
            iYear = SelYear
            iYear1 = SelYear + 1
        Else
            iMonth = SelMonth
            iMonth1 = SelMonth + 1
            iYear = SelYear
            iYear1 = SelYear
        End If

        StartDate = myDate.FormatDate(1, iMonth, iYear)
        EndDate = myDate.FormatDate(1, iMonth1, iYear1)

        ' In docdetail the ProductID column holds the material ID, as the materials join on
        ' c.ProductID shows, so the material filter is applied there.
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            MaterialSQL = MaterialSQL & " AND c.ProductID=" & MaterialID.ToString
        End If

        ' ProductLevelID of 0 or below covers every shop level.
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            MaterialSQL = MaterialSQL & " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If

        ' LangID filters documenttype rows. Passing 0 removes the filter, so a document may appear
        ' once per language row of its type.
        If LangID > 0 And IsNumeric(LangID) Then
            MaterialSQL = MaterialSQL & " AND a.LangID=" & LangID.ToString
        End If

        StrSQL = "select a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber," & _
                    "a.MovementInStock, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialName,d.UnitSmallName," & _
                    "b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName from documenttype a inner join document b " & _
                    "ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID inner join docdetail c ON b.DocumentID=c.DocumentID " & _
                    "AND b.ShopID=c.ShopID left outer join materials m ON c.ProductID=m.MaterialID left outer join UnitSmall d " & _
                    "ON c.ProductUnit=d.UnitSmallID left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID " & _
                    "AND b.VendorShopID=v.ShopID where a.calculatenetuse=1 " & _
                    "AND b.DocumentStatus=2 AND b.DocumentDate >= " & StartDate & " " & _
                    "AND b.DocumentDate < " & EndDate & MaterialSQL

        Return objDB.List(StrSQL, objCnn)

    End Function

#End Region

#Region " Paymnet Reports "

    ''' <summary>
    ''' Lists completed receipts paid with one payment type in the date window, with one row per
    ''' matching PayDetail line.
    ''' </summary>
    Public Function PayTypeDetail(ByVal PayTypeID As Integer, ByVal LangID As Integer, ByVal ViewOption As Integer, _
                                  ByVal StartDate As String, ByVal EndDate As String, _
                                  ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim ShopSQL As String = ""
        Dim ShopCode As String
        Dim mds As DataTable
        Dim preferences As New BackOfficeClass.Configuration.CPreferences
        Dim propertyTable As DataTable
        Dim prefix As String = ""
        Dim i As Integer
        Dim StrSQL As String

        ' PropertyInfo must return at least one row, otherwise Rows(0) throws before any query
        ' runs.
        propertyTable = preferences.PropertyInfo(1, objCnn)

        If propertyTable.Rows(0)("ImportDataToCopyTable") = 1 Then
            ' Zero-pads the shop ID to four characters. For example, 7 gives "0007". An ID of four
            ' or more digits gets no prefix because the loop range is empty.
            For i = 1 To 4 - Len(ShopID.ToString)
                prefix = prefix & "0"
            Next
            ShopCode = prefix & ShopID.ToString
        Else
            ShopCode = ""
        End If

        ' ShopID 0 or below means all shops.
        If ShopID > 0 Then
            ShopSQL = ShopSQL & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Either date missing forces "AND 0=1", so the report is empty rather than unbounded.
        If StartDate <> "" And EndDate <> "" Then
            ShopSQL = ShopSQL & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        Else
            ShopSQL = ShopSQL & " AND 0=1"
        End If

        ' Status 2 with ReceiptID above 0 restricts rows to completed receipts. GroupName comes
        ' from looking up the payment's SmartcardType as a PayType.
        StrSQL = "select 0 AS VTypeID,a.TransactionID,a.ComputerID,a.SaleDate,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,c.Amount AS TotalPayment,c.PaidByName AS CashCouponNumber,c.PayTypeID," & _
                    "f.PayType,f.PayTypeCode, e.DocumentTypeHeader,pt.PayType As GroupName " & _
                    "from OrderTransaction a inner join PayDetail c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID left outer join DocumentType e " & _
                    "ON a.CloseComputerID=e.ComputerID AND e.LangID=1 AND e.DocumentTypeID=8 AND e.ShopID=0 " & _
                    "LEFT OUTER JOIN PayType f ON c.PayTypeID=f.TypeID left outer join PayType pt ON c.SmartcardType=pt.TypeID " & _
                    "WHERE a.TransactionStatusID=2 AND a.ReceiptID>0 AND c.PayTypeID=" & PayTypeID.ToString & ShopSQL

        mds = objDB.List(StrSQL, objCnn)
        Return mds

    End Function

    ''' <summary>
    ''' Lists coupon discounts (ViewOption 4), voucher discounts (ViewOption 5), or non-sale
    ''' payments with their voucher details (any other option). Per-transaction totals are first
    ''' staged in DummyDiscount and then joined to payment and voucher data.
    ''' </summary>
    Public Function CouponVoucher(ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, _
                                  ByVal EndDate As String, ByVal ShopID As String, _
                                  ByVal objCnn As MySqlConnection) As DataTable

        Dim ShopSQL As String = ""

        ' ShopID is text here. Its entries are reduced to integers by ShopIDListSQL before they
        ' reach the IN list.
        If ShopID > 0 Then
            ShopSQL = ShopSQL & " AND a.ShopID IN (" & ShopIDListSQL(ShopID) & ")"
        End If

        ' Without both dates the "AND 0=1" guard makes every query below return nothing.
        If StartDate <> "" And EndDate <> "" Then
            ShopSQL = ShopSQL & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        Else
            ShopSQL = ShopSQL & " AND 0=1"
        End If

        Dim StrTemp As String

        ' Coupon mode sums discount lines per transaction and keeps only transactions whose coupon
        ' total is non-zero.
        If ViewOption = 4 Then
            StrTemp = "select a.TransactionID,a.ComputerID,sum(b.CouponDiscount) AS CouponDiscount,sum(b.VoucherDiscount) AS VoucherDiscount, " & _
                    "0 As totalPayment " & _
                    "from OrderTransaction a, OrderDiscountDetail b " & _
                    "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID>0 " & ShopSQL & " Group By a.TransactionID,a.ComputerID HAVING sum(b.CouponDiscount)<>0"
        ElseIf ViewOption = 5 Then
            ' Voucher mode uses the same grouping but keeps transactions whose voucher total is
            ' non-zero.
            StrTemp = "select a.TransactionID,a.ComputerID,sum(b.CouponDiscount) AS CouponDiscount,sum(b.VoucherDiscount) AS VoucherDiscount, " & _
                    "0 As totalPayment " & _
                    "from OrderTransaction a, OrderDiscountDetail b " & _
                    "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID>0 " & ShopSQL & " Group By a.TransactionID,a.ComputerID HAVING sum(b.VoucherDiscount)<>0"
        Else
            ' Other modes take one row per payment whose pay type has IsSale=0, with the discount
            ' columns fixed at 0. Rows are not grouped, so a transaction can appear several times.
            StrTemp = "select a.TransactionID,a.ComputerID,0 AS CouponDiscount,0 AS VoucherDiscount, " & _
                    "b.Amount As totalPayment " & _
                    "from OrderTransaction a, PayDetail b, PayType c  WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                    " AND b.PayTypeID=c.TypeID AND c.IsSale=0 " & ShopSQL
        End If

        ' DummyDiscount lives on this connection only, so the inserts and the final read below
        ' must all use objCnn.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDiscount", objCnn)
        objDB.sqlExecute("create temporary table DummyDiscount (TransactionID int, ComputerID int, CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4)," & _
                         " TotalPayment decimal(18,4))", objCnn)

        'now add from discount
        objDB.sqlExecute("insert into DummyDiscount " & StrTemp, objCnn)

        Dim StrSQL As String
        'if couponviewoption show coupon only and -1 as nothing have voucher
        If ViewOption = 4 Then
            ' VoucherDetail type 4 selects coupons, 5 selects vouchers, and NULL selects payments
            ' not linked to any voucher type.
            ShopSQL = ShopSQL & " AND i.TypeID=4"
        ElseIf ViewOption = 5 Then
            ShopSQL = ShopSQL & " AND i.TypeID=5"
        Else
            ShopSQL = ShopSQL & " AND i.TypeID is NULL"
        End If
        ' StrSQL is reused here to hold only the ORDER BY clause that is appended to the voucher
        ' query.
        StrSQL = " Order By i.TypeID,a.SaleDate,g.VoucherID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        If ViewOption = 4 Then
            ' The coupon query starts from DummyDiscount and does not append ShopSQL. Its shop and
            ' date limits come from the staged rows, and the coupon ID is reported as VoucherID.
            StrTemp = "select a.TransactionID,a.ComputerID,a.SaleDate,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear," & _
                    "a.TransactionStatusID,b.Amount,b.PayTypeID, " & _
                    " f.PayType,f.PayTypeCode, e.DocumentTypeHeader, e.ShopID, e.LangID, " & _
                    "b.CreditCardNo,b.ExpireMonth,b.ExpireYear,b.SmartCardID,b.ChequeNumber, b.ChequeDate," & _
                    "Trim(b.PaidByName) AS CashCouponNumber, " & _
                    "IF(i.TypeID is NULL, 0, i.TypeID) AS VTypeID, a.CouponDiscountID AS VoucherID, i.VoucherHeader, " & _
                    "0 AS OriginalAmount, 0 AS UsedAmount, " & _
                    "j.CouponDiscount, j.VoucherDiscount, j.TotalPayment " & _
                    "from DummyDiscount j " & _
                        "LEFT OUTER JOIN ordertransaction a ON j.TransactionID=a.TransactionID AND j.ComputerID=a.ComputerID " & _
                        "LEFT OUTER JOIN paydetail b " & _
                        " ON a.transactionid=b.transactionid AND a.computerid=b.computerid " & _
                        "left outer join DocumentType e ON a.CloseComputerID=e.ComputerID  " & _
                        "AND e.LangID=1 AND e.DocumentTypeID=8 AND e.ShopID=0 " & _
                        "LEFT OUTER JOIN PayType f ON b.PayTypeID=f.TypeID " & _
                        "left outer join VoucherDetail i ON a.CouponDiscountTypeID=i.VoucherTypeID " & _
                    " Order By a.SaleDate,a.CouponDiscountID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        Else
            ' Used for voucher and non-sale modes. It starts from completed bills (status 2) and
            ' keeps payments that either link to a PayByVoucher row or use PayTypeID 7.
            StrTemp = "select a.TransactionID,a.ComputerID,a.SaleDate,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear," & _
                    "a.TransactionStatusID,b.Amount,b.PayTypeID, " & _
                    "f.PayType,f.PayTypeCode, e.DocumentTypeHeader, " & _
                    "b.CreditCardNo,b.ExpireMonth,b.ExpireYear,b.SmartCardID,b.ChequeNumber,b.ChequeDate, " & _
                    "Trim(b.PaidByName) AS CashCouponNumber, " & _
                    " IF(i.TypeID is NULL, 0, i.TypeID)  AS VTypeID, g.VoucherID, i.VoucherHeader, " & _
                    "g.OriginalAmount, g.UsedAmount, j.CouponDiscount, j.VoucherDiscount, j.TotalPayment " & _
                    "from ordertransaction a inner join paydetail b " & _
                        "ON a.transactionid=b.transactionid AND a.computerid=b.computerid " & _
                        "left outer join DocumentType e ON a.CloseComputerID=e.ComputerID " & _
                        "AND e.LangID=1 AND e.DocumentTypeID=8 AND e.ShopID=0 " & _
                        "LEFT OUTER JOIN PayType f ON b.PayTypeID=f.TypeID " & _
                        "left outer join PayByVoucher g ON a.TransactionID=g.TransactionID AND  " & _
                        "a.ComputerID=g.ComputerID " & _
                        "LEFT OUTER JOIN Vouchers h ON g.VoucherTypeID=h.VoucherTypeID AND g.VoucherID=h.VoucherID " & _
                        "AND h.ComputerID=a.CloseComputerID " & _
                        "left outer join VoucherDetail i ON h.VoucherTypeID=i.VoucherTypeID " & _
                        "left outer join DummyDiscount j ON a.TransactionID=j.TransactionID AND  " & _
                        "a.ComputerID=j.ComputerID " & _
                    "where a.TransactionStatusID=2 " & _
                    "AND (g.VoucherID is not NULL OR b.PayTypeID=7) " & ShopSQL & StrSQL
            'case payment type is voucher
            'need to read voucher from payment voucher temp table not discount temp
        End If

        ' The staged table is dropped after the read. If List throws, it remains until the
        ' connection closes, and the next call's leading drop clears it.
        Dim mds As DataTable = objDB.List(StrTemp, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDiscount", objCnn)

        Return mds
    End Function

#End Region

#Region " Void Bill Reports "

    ''' <summary>
    ''' Returns True when the comma-separated list contains the entry 0, which callers treat as all
    ''' shops. objCnn is not touched.
    ''' </summary>
    Public Function CheckAllShop(ByVal ShopIDList As String, ByVal objCnn As MySqlConnection) As Boolean

        Dim temp As String
        ' Wrapping the list in commas makes ",0," match only a whole entry. For example, "5,0"
        ' becomes ",5,0," and matches, while "10,20" does not. A space, as in "5, 0", prevents the
        ' match.
        temp = "," & ShopIDList & ","
        CheckAllShop = False
        If temp.IndexOf(",0,") <> -1 Then
            CheckAllShop = True
        End If

    End Function

    ''' <summary>
    ''' Lists voided bills with staff, member, sale mode, void reasons and any linked full tax
    ''' invoice, and returns their payment lines through dtPayDetail. When ShopID is "0" it returns
    ''' per-shop daily void totals from summary_tranreport instead.
    ''' </summary>
    Public Function VoidBillReports(ByVal ViewOption As Integer, ByVal StartDate As String, _
                                  ByVal EndDate As String, ByVal ShopID As String, ByVal TransactionID As Integer, _
                                  ByVal ComputerID As Integer, ByVal LangID As Integer, _
                                  ByVal isForVoidPTTQRPaymentReport As Boolean, _
                                  ByRef dtPayDetail As DataTable, _
                                  ByVal objCnn As MySqlConnection) As DataTable

        Dim ShopSQL As String = ""
        Dim ShopCode As String
        Dim OrderBy As String
        Dim sSQL As String = ""
        Dim QRJoinSQL As String
        Dim QRFieldSQL As String
        Dim preferences As New BackOfficeClass.Configuration.CPreferences
        Dim propertyTable As DataTable
        Dim prefix As String = ""
        Dim i As Integer
        propertyTable = preferences.PropertyInfo(1, objCnn)

        ' Same four-character zero padding as PayTypeDetail, applied to the length of the ShopID
        ' text.
        If propertyTable.Rows(0)("ImportDataToCopyTable") = 1 Then
            prefix = ""
            For i = 1 To 4 - Len(ShopID.ToString)
                prefix = prefix & "0"
            Next
            ShopCode = prefix & ShopID.ToString
        Else
            ShopCode = ""
        End If

        ' A specific bill is selected only when both TransactionID and ComputerID are positive. If
        ' either is zero, the bill filter is not applied.
        If TransactionID > 0 And ComputerID > 0 Then
            ShopSQL = ShopSQL & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        ' "0" skips the shop filter entirely. Any other text is reduced to integers, and a list
        ' with no valid integers yields IN (NULL) and no rows.
        If ShopID <> "0" Then
            ShopSQL = ShopSQL & " AND a.ShopID IN (" & ShopIDListSQL(ShopID) & ")"
        End If

        ' Unlike the payment reports, missing dates leave the period unbounded instead of
        ' returning nothing.
        If StartDate <> "" And EndDate <> "" Then
            ShopSQL = ShopSQL & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' The QR staging table must exist before the detail query, which inner-joins it and so
        ' keeps only bills that have a matching QR payment record.
        If isForVoidPTTQRPaymentReport Then
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyQRPaymentInfo", objCnn)
            sSQL = "create temporary table DummyQRPaymentInfo (TransactionID int, ComputerID int, " & _
                                                    "EDC_ReferenceNo varchar(50) NULL, " & _
                                                    "EDC_TransID varchar(50) NULL, " & _
                                                    "EDC_BankAccount varchar(50) NULL, " & _
                                                    "PayAmount decimal(18,4))"
            objDB.sqlExecute(sSQL, objCnn)

            ' An EDC row with PayDetailID 0 matches every payment line of its transaction flagged
            ' IsFromEDC 13, so one EDC record can be staged more than once.
            sSQL = "insert into DummyQRPaymentInfo(TransactionID, ComputerID, EDC_ReferenceNo, EDC_TransID, EDC_BankAccount, PayAmount) " & _
                                    "Select ep.TransactionID, ep.ComputerID, ep.EDC_ReferenceNo, ep.EDC_ReferenceNo, ep.EDC_CreditCardNo, ep.PaymentAmount " & _
                                    "From OrderTransaction a, PayDetail pd, EDC_PaymentInfo ep " & _
                                    "Where a.TransactionID = pd.TransactionID AND a.ComputerID = pd.ComputerID AND pd.IsFromEDC = " & 13 & _
                                    " AND  " & _
                                    "pd.TransactionID = ep.TransactionID " & _
                                    "AND pd.ComputerID = ep.ComputerID " & _
                                    "AND  (ep.PayDetailID = 0 OR ep.PayDetailID = pd.PayDetailID) " & _
                                    "AND a.TransactionStatusID  IN (5,8,13) " & ShopSQL & "  "

            objDB.sqlExecute(sSQL, objCnn)
        End If

        ' The default order is by sale date and receipt number. ShopID 0 groups by shop code
        ' first.
        OrderBy = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        If ShopID = 0 Then
            OrderBy = " pl.ProductLevelCode,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        End If

        ' ViewOption 2 groups rows by the voiding staff member before date and receipt.
        If ViewOption = 2 Then
            OrderBy = " s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            If ShopID = 0 Then
                OrderBy = " pl.ProductLevelCode,s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            End If
        End If

        Dim StrSQL As String
        Dim mds As DataTable
        If ShopID = "0" Then
            ' The summary path leaves dtPayDetail as an empty table, so callers receive no payment
            ' lines for it.
            dtPayDetail = New DataTable()
            ' SalePrice here is the sum of sale price, excluded VAT, service charge and service
            ' charge VAT, totalled per shop and day for DocType 8 bills with status 5 or 8.
            sSQL = "select ShopID,ShopCode,ShopName,SaleDate,DATE_FORMAT(SaleDate,'%Y%m%d') As DateValue,SUM(SalePrice+TransactionExcludeVAT+ServiceCharge+ServiceChargeVAT) As SalePrice from summary_tranreport a where a.TransactionStatusID IN (5,8) AND a.DocType=8 " & ShopSQL & " group by ShopID,ShopCode,ShopName,SaleDate"
            mds = objDB.List(sSQL, objCnn)
        Else
            ' DummyDocType holds document type 11 headers in the requested language and is used to
            ' label the linked full tax invoice.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
            objDB.sqlExecute("create temporary table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
            objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11" _
                                   & " AND langid=" & LangID.ToString, objCnn)

            ' Payment lines include status 13 as well as 5 and 8, and are ordered by transaction,
            ' computer and line so callers can match them to the bill rows.
            sSQL = "Select pd.*, pt.PayType, pt.PayTypeCode From OrderTransaction a, PayDetail pd, PayType pt Where a.ComputerID = pd.ComputerID AND a.TransactionID = pd.TransactionID " & _
                        "AND pd.PayTypeID = pt.TypeID  AND a.ReceiptID > 0 AND a.TransactionStatusID IN (5,8,13) " & ShopSQL & " Order By pd.TransactionID, pd.ComputerID, pd.PayDetailID "
            dtPayDetail = objDB.List(sSQL, objCnn)

            If isForVoidPTTQRPaymentReport Then
                QRJoinSQL = " INNER JOIN DummyQRPaymentInfo q ON a.TransactionID = q.TransactionID AND a.ComputerID = q.ComputerID "
                QRFieldSQL = ", q.EDC_ReferenceNo, q.EDC_TransID, q.EDC_BankAccount "
            Else
                QRJoinSQL = " "
                QRFieldSQL = " "
            End If

            ' The dt.LangID condition in WHERE applies to an outer-joined table, so bills without
            ' a DocumentType row in that language are dropped.
            StrSQL = "select a.*,sm.SaleModeName,pl.ProductLevelCode,pl.ProductLevelName,a.VoidReason,aaa.VoidReasonText,dt.DocumentTypeHeader, " & _
                        "ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader, " & _
                        " CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS VoidStaffName, " & _
                        "CONCAT(m.MemberFirstName,' ',m.MemberLastName) AS MemberName " & QRFieldSQL & _
                        "from ordertransaction a " & QRJoinSQL & _
                        " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID " & _
                        " left outer join Staffs s ON a.VoidStaffID=s.StaffID" & _
                        " left outer join Members m ON a.MemberDiscountID=m.MemberID " & _
                        " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & _
                        " left outer join OrderFullTaxInvoiceLink ofl ON a.TransactionID = ofl.TransactionID AND a.ComputerID = ofl.ComputerID " & _
                        " left outer join OrderTransactionFullTaxInvoice ft ON ofl.FullTaxInvoiceID = ft.FullTaxInvoiceID AND ofl.FullTaxInvoiceComputerID = ft.FullTaxInvoiceComputerID " & _
                        " left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND dt1.ComputerID=ft.ComputerID" & _
                        " left outer join " & _
                        " (select TransactionID,ComputerID,group_concat(ReasonText) As VoidReasonText from reasonorderdetail aa left outer join reasontext bb   " & _
                        " ON aa.ReasonID=bb.ReasonID where FrontFunctionID=22 group by TransactionID,ComputerID) aaa ON  a.TransactionID=aaa.TransactionID AND a.ComputerID=aaa.ComputerID" & _
                        " left outer join SaleMode sm ON a.SaleMode=sm.SaleModeID " & _
                        " where a.ReceiptID > 0 AND a.TransactionStatusID IN (5,8) AND a.DocType IN (4,8) AND dt.LangID=" & LangID.ToString _
                               & ShopSQL & " Order By " & OrderBy

            mds = objDB.List(StrSQL, objCnn)
            ' DummyDocType is dropped only after List has read the rows that join it.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)

            If isForVoidPTTQRPaymentReport Then
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyQRPaymentInfo", objCnn)
            End If
        End If

        Return mds
    End Function

#End Region


End Class
