Imports POSDBSQLFront

Partial Public Class ReportV6

    ''' <summary>
    ''' Entry point for callers that have a numeric shop ID and no receipt type; it adds neither
    ''' behaviour nor validation and only forwards to the next overload. FinalSaleAmount is ByRef
    ''' along the whole chain, so any value the final overload assigns flows back through both
    ''' wrappers to the original caller.
    ''' </summary>
    Public Function SaleReportSummaryNew(ByVal PromotionData As DataTable, _
                                      ByVal grandTotalSaleAvg As Double, _
                                      ByVal grandTotalRetailPrice As Double, _
                                      ByRef FinalSaleAmount As Double, _
                                      ByVal GrayBGColor As String, _
                                      ByVal AdminBGColor As String, _
                                      ByVal ShopID As Integer, _
                                      ByVal ViewOption As Integer, _
                                      ByVal StartDate As String, _
                                      ByVal EndDate As String, _
                                      ByVal grandTotalVAT As Double, _
                                      ByVal grandTotalAfterVAT As Double, _
                                      ByVal grandTotalVoid As Double, _
                                      ByVal PaymentResult As DataTable, _
                                      ByVal PayByCreditMoney As DataTable, _
                                      ByVal DiscountArray As Double(), _
                                      ByVal ShowStatistics As Boolean, _
                                      ByVal VATDisplay As Boolean, _
                                      ByVal LangID As Integer, _
                                      ByVal LangPath As String, _
                                      ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        ' Supplies 1 as the receipt type and converts the shop ID to text, so shop 12 becomes
        ' "12". All other arguments are passed unchanged and in the same relative order, so a
        ' parameter added or reordered in either signature must be matched here, because
        ' positional Double and String arguments would otherwise land in the wrong slots without a
        ' compile error.
        Return SaleReportSummaryNew(
            1,
            PromotionData,
            grandTotalSaleAvg,
            grandTotalRetailPrice,
            FinalSaleAmount,
            GrayBGColor,
            AdminBGColor,
            CStr(ShopID),
            ViewOption,
            StartDate,
            EndDate,
            grandTotalVAT,
            grandTotalAfterVAT,
            grandTotalVoid,
            PaymentResult,
            PayByCreditMoney,
            DiscountArray,
            ShowStatistics,
            VATDisplay,
            LangID,
            LangPath,
            objCnn)

    End Function


    ''' <summary>
    ''' Middle layer of the chain, taking the receipt type and the shop ID as a string. Callers that
    ''' already hold the ID as text, or need a receipt type other than 1, start here. The method
    ''' returns whatever string the wider overload builds.
    ''' </summary>
    Public Function SaleReportSummaryNew(ByVal receiptSaleNonSaleType As Integer,
                                      ByVal PromotionData As DataTable,
                                      ByVal grandTotalSaleAvg As Double,
                                      ByVal grandTotalRetailPrice As Double,
                                      ByRef FinalSaleAmount As Double,
                                      ByVal GrayBGColor As String,
                                      ByVal AdminBGColor As String,
                                      ByVal ShopID As String,
                                      ByVal ViewOption As Integer,
                                      ByVal StartDate As String,
                                      ByVal EndDate As String,
                                      ByVal grandTotalVAT As Double,
                                      ByVal grandTotalAfterVAT As Double,
                                      ByVal grandTotalVoid As Double,
                                      ByVal PaymentResult As DataTable,
                                      ByVal PayByCreditMoney As DataTable,
                                      ByVal DiscountArray As Double(),
                                      ByVal ShowStatistics As Boolean,
                                      ByVal VATDisplay As Boolean,
                                      ByVal LangID As Integer,
                                      ByVal LangPath As String,
                                      ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        ' Inserts an empty string as the second argument and a newly created, empty DataSet after
        ' PayByCreditMoney, then forwards everything else in order. Because a fresh DataSet is
        ' built on each call, the wider overload receives no tables from this path and nothing it
        ' adds to that DataSet reaches the caller.
        Return SaleReportSummaryNew(receiptSaleNonSaleType, "", PromotionData, grandTotalSaleAvg, grandTotalRetailPrice, FinalSaleAmount, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, grandTotalVAT, grandTotalAfterVAT, grandTotalVoid, PaymentResult, PayByCreditMoney, New DataSet, DiscountArray, ShowStatistics, VATDisplay, LangID, LangPath, objCnn)

    End Function

End Class
