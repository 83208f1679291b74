-- The shop database the reports read: every base table the code reads, with the columns it reads.
-- The Summary_* views and the Dummy*, *Temp and ordering work tables are made by the code itself.

CREATE TABLE Property (
  PropertyID int NOT NULL PRIMARY KEY,
  ImportDataToCopyTable int DEFAULT 0,
  FrontSystemType int DEFAULT 0,
  EnableNotInRevenue int DEFAULT 0,
  SummaryPrepaidInSaleReport int DEFAULT 0,
  CurrencyFormat varchar(50),
  QtyFormat varchar(50),
  PercentFormat varchar(50),
  NumericFormat varchar(50),
  AccountingFormat varchar(50),
  TimeFormat varchar(50),
  ShortDateTime varchar(50),
  CultureString varchar(20)
);

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyID int NOT NULL,
  PropertyValue int DEFAULT 0,
  PropertyTextValue varchar(255),
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
);

CREATE TABLE ErrorLog (
  ErrorID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ErrorTime datetime,
  ErrorMessage text
);

CREATE TABLE ProductLevel (
  OpenHour datetime,
  CloseHour datetime,
  ProductLevelID int NOT NULL PRIMARY KEY,
  ProductLevelCode varchar(50),
  ProductLevelName varchar(255),
  ProductLevelOrder int DEFAULT 0,
  ShopTypeID int DEFAULT 0,
  IsShop int DEFAULT 1,
  ShopType int DEFAULT 0,
  ShowInReport int DEFAULT 1,
  DisplayReceiptVATableType int DEFAULT 0,
  Deleted int DEFAULT 0
);

CREATE TABLE StaffRoleProductLevelAccess (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
);

CREATE TABLE DocumentType (
  DocumentTypeID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 1,
  LangID int NOT NULL DEFAULT 1,
  DocumentTypeName varchar(255),
  DocumentTypeHeader varchar(50),
  PRIMARY KEY (DocumentTypeID, ShopID, ComputerID, LangID)
);

CREATE TABLE ProductGroup (
  ProductGroupID int NOT NULL PRIMARY KEY,
  ProductGroupCode varchar(100),
  ProductGroupName varchar(255),
  ProductGroupOrdering int DEFAULT 0,
  ProductLevelID int DEFAULT 0
);

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL PRIMARY KEY,
  ProductGroupID int,
  ProductDeptCode varchar(100),
  ProductDeptName varchar(255)
);

CREATE TABLE Products (
  ProductID int NOT NULL PRIMARY KEY,
  ProductDeptID int,
  ProductCode varchar(100),
  ProductBarCode varchar(100),
  ProductName varchar(255),
  ProductName1 varchar(255),
  ProductDesp varchar(255),
  ProductSet int DEFAULT 0,
  Deleted int DEFAULT 0
);

CREATE TABLE SaleMode (
  SaleModeID int NOT NULL PRIMARY KEY,
  SaleModeName varchar(255),
  PositionPrefix int DEFAULT 0,
  PrefixText varchar(50) DEFAULT ''
);

CREATE TABLE PayType (
  TypeID int NOT NULL PRIMARY KEY,
  PayType varchar(255),
  PayTypeCode varchar(50),
  PaytypeOrdering int DEFAULT 0,
  IsSale int DEFAULT 1,
  IsVAT int DEFAULT 1,
  IsOtherReceipt int DEFAULT 0,
  PrepaidDiscountPercent decimal(18,4) DEFAULT 0,
  PayTypeGroupID int DEFAULT 1,
  Deleted int DEFAULT 0
);

CREATE TABLE PayTypeGroup (
  PayTypeGroupID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  PayTypeGroupName varchar(255),
  PRIMARY KEY (PayTypeGroupID, LangID)
);

CREATE TABLE PaymentTypeMaterialDocument (
  PayTypeID int NOT NULL PRIMARY KEY
);

CREATE TABLE Staffs (
  StaffID int NOT NULL PRIMARY KEY,
  StaffCode varchar(50),
  StaffFirstName varchar(255),
  StaffLastName varchar(255)
);

CREATE TABLE OrderTransaction (
  OtherAmountDiscount decimal(18,4) DEFAULT 0,
  StaffDiscountID int DEFAULT 0,
  CouponDiscountID int DEFAULT 0,
  CouponDiscountTypeID int DEFAULT 0,
  MemberPriceGroupID int DEFAULT 0,
  StaffPriceGroupID int DEFAULT 0,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int,
  SaleDate date,
  SessionID int DEFAULT 0,
  TransactionStatusID int DEFAULT 2,
  DocType int DEFAULT 8,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0,
  CloseComputerID int DEFAULT 1,
  SaleMode int DEFAULT 1,
  TableID int DEFAULT 0,
  NoCustomer int DEFAULT 1,
  OpenTime datetime,
  PaidTime datetime,
  OpenStaffID int DEFAULT 0,
  PaidStaffID int DEFAULT 0,
  VoidStaffID int DEFAULT 0,
  VoidTime datetime,
  VoidReason varchar(255),
  MemberDiscountID int DEFAULT 0,
  ReceiptTotalAmount decimal(18,4) DEFAULT 0,
  ReceiptDiscount decimal(18,4) DEFAULT 0,
  ReceiptSalePrice decimal(18,4) DEFAULT 0,
  ReceiptPayPrice decimal(18,4) DEFAULT 0,
  ReceiptProductRetailPrice decimal(18,4) DEFAULT 0,
  TransactionVATable decimal(18,4) DEFAULT 0,
  TransactionVAT decimal(18,4) DEFAULT 0,
  TransactionExcludeVAT decimal(18,4) DEFAULT 0,
  TransactionExemptVAT decimal(18,4) DEFAULT 0,
  ServiceCharge decimal(18,4) DEFAULT 0,
  ServiceChargeVAT decimal(18,4) DEFAULT 0,
  OtherIncome decimal(18,4) DEFAULT 0,
  OtherIncomeVAT decimal(18,4) DEFAULT 0,
  VATPercent decimal(18,4) DEFAULT 0,
  TransactionName varchar(255),
  QueueName varchar(255),
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE OrderDetail (
  OtherProductGroupID int DEFAULT 0,
  StaffID int DEFAULT 0,
  SubRoomID int DEFAULT 0,
  StartTime datetime,
  DurationTime int DEFAULT 0,
  Price decimal(18,4) DEFAULT 0,
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int,
  Amount decimal(18,4) DEFAULT 0,
  RetailPrice decimal(18,4) DEFAULT 0,
  OrderStatusID int DEFAULT 1,
  ProductSetType int DEFAULT 0,
  VATType int DEFAULT 1,
  SaleMode int DEFAULT 1,
  OtherFoodName varchar(255) DEFAULT '',
  PromotionNPriceID int DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE OrderDiscountDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  TotalPrice decimal(18,4) DEFAULT 0,
  TotalRetailPrice decimal(18,4) DEFAULT 0,
  SalePrice decimal(18,4) DEFAULT 0,
  MemberDiscount decimal(18,4) DEFAULT 0,
  StaffDiscount decimal(18,4) DEFAULT 0,
  CouponDiscount decimal(18,4) DEFAULT 0,
  VoucherDiscount decimal(18,4) DEFAULT 0,
  OtherPercentDiscount decimal(18,4) DEFAULT 0,
  EachProductOtherDiscount decimal(18,4) DEFAULT 0,
  PricePromotionDiscount decimal(18,4) DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE OrderProductLinkDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int
);

CREATE TABLE PayDetail (
  PaidByName varchar(255),
  ExpireMonth int DEFAULT 0,
  ExpireYear int DEFAULT 0,
  BankName int DEFAULT 0,
  PayDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PayTypeID int,
  Amount decimal(18,4) DEFAULT 0,
  PaymentVAT decimal(18,4) DEFAULT 0,
  PrepaidDiscountPercent decimal(18,4) DEFAULT 0,
  SmartcardType int DEFAULT 0,
  CreditCardType int DEFAULT 0,
  CreditCardNo varchar(50),
  PRIMARY KEY (PayDetailID, TransactionID, ComputerID)
);

CREATE TABLE PayByVoucher (
  VoucherTypeID int DEFAULT 0,
  VoucherID int,
  ReferenceNo varchar(255),
  CouponVoucherNo varchar(100),
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PriceGroupID int,
  VoucherNo varchar(100)
);

CREATE TABLE OrderPromotionDiscountDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PriceGroupID int NOT NULL,
  DiscountPrice decimal(18,4) DEFAULT 0,
  PriceAfterDiscount decimal(18,4) DEFAULT 0
);

CREATE TABLE PromotionPriceGroup (
  PriceGroupID int NOT NULL PRIMARY KEY,
  PromotionPriceName varchar(255)
);

CREATE TABLE PayByCreditMoney (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int,
  PayDate date,
  PayTypeID int,
  PayAmount decimal(18,4) DEFAULT 0,
  PaymentVAT decimal(18,4) DEFAULT 0,
  CreditMoneyStatusID int DEFAULT 2
);

CREATE TABLE EDC_TypeName (
  EDCTypeID int NOT NULL PRIMARY KEY,
  EDCTypeName varchar(255),
  Deleted int DEFAULT 0
);

CREATE TABLE BankName (
  BankNameID int NOT NULL PRIMARY KEY,
  BankName varchar(255)
);

CREATE TABLE OrderFullTaxInvoiceLink (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  FullTaxInvoiceID int NOT NULL,
  FullTaxInvoiceComputerID int NOT NULL,
  FullTaxStatus int DEFAULT 2
);

CREATE TABLE OrderTransactionFullTaxInvoice (
  FullTaxInvoiceID int NOT NULL,
  FullTaxInvoiceComputerID int NOT NULL,
  TransactionID int,
  ComputerID int,
  ShopID int,
  SaleDate date,
  DocType int,
  CloseComputerID int DEFAULT 1,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0,
  FullTaxStatus int DEFAULT 2,
  PRIMARY KEY (FullTaxInvoiceID, FullTaxInvoiceComputerID)
);

CREATE TABLE TableNo (
  TableID int NOT NULL PRIMARY KEY,
  TableNumber varchar(50),
  TableName varchar(255),
  ZoneID int DEFAULT 0
);

CREATE TABLE CompanyProfile (
  CompanyID int NOT NULL PRIMARY KEY,
  CompanyName varchar(255),
  CompanyVAT decimal(18,4) DEFAULT 7
);

CREATE TABLE OrderTransactionOtherIncomeDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  IncomeTypeID int NOT NULL,
  Income decimal(18,4) DEFAULT 0,
  IncomeVAT decimal(18,4) DEFAULT 0,
  IncomeStatus int DEFAULT 1
);

CREATE TABLE OtherIncomeType (
  IncomeTypeID int NOT NULL PRIMARY KEY,
  IncomeCode varchar(50),
  IncomeName varchar(255)
);

CREATE TABLE Members (
  MemberID int NOT NULL PRIMARY KEY,
  MemberCode varchar(50),
  MemberFirstName varchar(255),
  MemberLastName varchar(255)
);

CREATE TABLE CreditCardType (
  CCTypeID int NOT NULL PRIMARY KEY,
  CreditCardType varchar(255)
);

CREATE TABLE OrderBookRecord (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL
);

CREATE TABLE VoucherDetail (
  VoucherTypeID int NOT NULL PRIMARY KEY,
  VoucherHeader varchar(50),
  TypeID int DEFAULT 0
);

CREATE TABLE DummyTran (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int,
  SaleDate date,
  OpenTime datetime,
  DocType int DEFAULT 8,
  TransactionStatusID int DEFAULT 2,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0,
  CloseComputerID int DEFAULT 1,
  TableName varchar(255),
  NoCustomer int DEFAULT 1,
  ProductID int,
  ProductSetType int DEFAULT 0,
  OrderStatusID int DEFAULT 1,
  Amount decimal(18,4) DEFAULT 0,
  TotalPrice decimal(18,4) DEFAULT 0,
  TotalRetailPrice decimal(18,4) DEFAULT 0,
  SalePrice decimal(18,4) DEFAULT 0,
  MemberDiscount decimal(18,4) DEFAULT 0,
  StaffDiscount decimal(18,4) DEFAULT 0,
  CouponDiscount decimal(18,4) DEFAULT 0,
  VoucherDiscount decimal(18,4) DEFAULT 0,
  OtherPercentDiscount decimal(18,4) DEFAULT 0,
  EachProductOtherDiscount decimal(18,4) DEFAULT 0,
  PricePromotionDiscount decimal(18,4) DEFAULT 0,
  OtherAmountDiscount decimal(18,4) DEFAULT 0,
  TransactionVATable decimal(18,4) DEFAULT 0,
  TransactionVAT decimal(18,4) DEFAULT 0,
  TransactionExcludeVAT decimal(18,4) DEFAULT 0,
  ServiceCharge decimal(18,4) DEFAULT 0,
  ServiceChargeVAT decimal(18,4) DEFAULT 0
);

CREATE TABLE DummyTranPayment (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int,
  SaleDate date,
  OpenTime datetime,
  DocType int DEFAULT 8,
  TransactionStatusID int DEFAULT 2,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0,
  PayTypeID int,
  PayTypeName varchar(255),
  PaidAmount decimal(18,4) DEFAULT 0,
  PrepaidDiscountPercent decimal(18,4) DEFAULT 0,
  PaymentVAT decimal(18,4) DEFAULT 0,
  IsSale int DEFAULT 1,
  IsVAT int DEFAULT 1,
  IsOtherReceipt int DEFAULT 0
);

CREATE TABLE ShopType (
  ShopTypeID int NOT NULL PRIMARY KEY,
  ShopTypeCode varchar(50),
  ShopTypeName varchar(255),
  ShopTypeOrdering int DEFAULT 0
);

CREATE TABLE SessionEndDayDetail (
  ProductLevelID int NOT NULL,
  SessionDate date NOT NULL,
  IsEndDay int DEFAULT 0,
  TotalPayPrice decimal(18,4) DEFAULT 0,
  TotalReceipt int DEFAULT 0
);

CREATE TABLE Summary_SaleSummaryFromOrderDetail (
  ShopID int,
  SaleDate date,
  TransactionStatusID int DEFAULT 2,
  TotalAmount decimal(18,4) DEFAULT 0,
  TotalRetailPrice decimal(18,4) DEFAULT 0,
  SalePrice decimal(18,4) DEFAULT 0,
  TotalDiscount decimal(18,4) DEFAULT 0,
  TotalPay decimal(18,4) DEFAULT 0,
  TotalReceipt int DEFAULT 0
);
