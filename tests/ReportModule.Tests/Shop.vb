' The rows most sale reports read: two shops, two products in two groups, two pay types, and
' bills on two days. Bill(...) adds one paid bill with one product line and one payment.
Public Module Shop
    Public Sub Seed()
        Exec("INSERT INTO Property (PropertyID) VALUES (1)",
             "INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, ProductLevelOrder) VALUES (1,'S1','Shop One',1),(2,'S2','Shop Two',2)",
             "INSERT INTO StaffRoleProductLevelAccess (StaffRoleID, ProductLevelID) VALUES (1,1),(1,2)",
             "INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader) VALUES (8,0,1,1,'Receipt','R'),(35,0,1,1,'Void','V')",
             "INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName) VALUES (1,'G1','Food'),(2,'G2','Drink')",
             "INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName) VALUES (1,1,'D1','Rice'),(2,2,'D2','Tea')",
             "INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductName1) VALUES (1,1,'P1','Fried Rice','Fried Rice 1'),(2,2,'P2','Green Tea','Green Tea 1')",
             "INSERT INTO SaleMode (SaleModeID, SaleModeName) VALUES (1,'Dine In'),(2,'Take Away')",
             "INSERT INTO PayType (TypeID, PayType, PayTypeCode) VALUES (1,'Cash','CA'),(2,'Credit Card','CC')",
             "INSERT INTO Staffs (StaffID, StaffCode, StaffFirstName, StaffLastName) VALUES (1,'ST1','Ann','Lee')")
    End Sub

    ' A paid bill: Qty of ProductID at Price each, paid in full with PayTypeID.
    Public Sub Bill(ByVal TransactionID As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal ProductID As Integer, ByVal Qty As Integer, ByVal Price As Double, ByVal PayTypeID As Integer)
        Dim total As String = (Qty * Price).ToString(Globalization.CultureInfo.InvariantCulture)
        Exec($"INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, SessionID, ReceiptID, ReceiptMonth, ReceiptYear, OpenTime, PaidTime, OpenStaffID, PaidStaffID, ReceiptTotalAmount, ReceiptSalePrice, ReceiptPayPrice, ReceiptProductRetailPrice, TransactionVATable) VALUES ({TransactionID},1,{ShopID},'{SaleDate}',1,{TransactionID},3,2024,'{SaleDate} 10:15:00','{SaleDate} 10:45:00',1,1,{Qty},{total},{total},{total},{total})",
             $"INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, RetailPrice) VALUES (1,{TransactionID},1,{ProductID},{Qty},{Price.ToString(Globalization.CultureInfo.InvariantCulture)})",
             $"INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, TotalPrice, TotalRetailPrice, SalePrice) VALUES (1,{TransactionID},1,{total},{total},{total})",
             $"INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount) VALUES (1,{TransactionID},1,{PayTypeID},{total})")
    End Sub

    ' Shop 1: 2024-03-01 two bills (2 x 50 cash, 1 x 30 card), 2024-03-02 one bill (3 x 50 cash);
    ' shop 2: 2024-03-01 one bill (4 x 30 cash).
    Public Sub TwoDaysTwoShops()
        Seed()
        Bill(1, 1, "2024-03-01", 1, 2, 50, 1)
        Bill(2, 1, "2024-03-01", 2, 1, 30, 2)
        Bill(3, 1, "2024-03-02", 1, 3, 50, 1)
        Bill(4, 2, "2024-03-01", 2, 4, 30, 1)
    End Sub
End Module
