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
  CalculateCostType int DEFAULT 0,
  ProductLevelID int NOT NULL PRIMARY KEY,
  ProductLevelCode varchar(50),
  ProductLevelName varchar(255),
  ProductLevelOrder int DEFAULT 0,
  ShopTypeID int DEFAULT 0,
  IsShop int DEFAULT 1,
  ShopType int DEFAULT 0,
  ShowInReport int DEFAULT 1,
  DisplayReceiptVATableType int DEFAULT 0,
  Deleted int DEFAULT 0,
  OpenHour time,
  MasterShopLink int DEFAULT 0,
  MasterShop int DEFAULT 0,
  CloseHour datetime
);

CREATE TABLE StaffRoleProductLevelAccess (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
);

CREATE TABLE DocumentType (
  MovementInStock int DEFAULT 0,
  CalculateStandardProfitLoss int DEFAULT 0,
  CalculateNetUse int DEFAULT 0,
  CalculateInProfitLoss int DEFAULT 0,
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
  ProductLevelID int DEFAULT 0,
  IsComment int DEFAULT 0,
  Deleted int DEFAULT 0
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
  Deleted int DEFAULT 0,
  CriticalTime int DEFAULT 0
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
  Deleted int DEFAULT 0,
  ConvertPayTypeTo int DEFAULT 0,
  DisplayName varchar(255),
  EDCType int DEFAULT 0
);

CREATE TABLE PayTypeGroup (
  PayTypeGroupID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  PayTypeGroupName varchar(255),
  PRIMARY KEY (PayTypeGroupID, LangID)
);

CREATE TABLE PaymentTypeMaterialDocument (
  PayTypeID int NOT NULL PRIMARY KEY,
  SaleDocumentTypeID int DEFAULT 0
);

CREATE TABLE Staffs (
  StaffID int NOT NULL PRIMARY KEY,
  StaffCode varchar(50),
  StaffFirstName varchar(255),
  StaffLastName varchar(255),
  StaffIDNumber varchar(50)
);

CREATE TABLE OrderTransaction (
  OtherAmountDiscount decimal(18,4) DEFAULT 0,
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
  Deleted int DEFAULT 0,
  CouponDiscountID int DEFAULT 0,
  CouponDiscountTypeID int DEFAULT 0,
  MemberPriceGroupID int DEFAULT 0,
  StaffPriceGroupID int DEFAULT 0,
  CloseTime datetime,
  StaffDiscountID int DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE OrderDetail (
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
  PromotionPriceID int DEFAULT 0,
  Price decimal(18,4) DEFAULT 0,
  StartTime datetime,
  DurationTime int DEFAULT 0,
  OrderStaffID int DEFAULT 0,
  HasServiceCharge int DEFAULT 0,
  SubmitOrderDateTime datetime,
  VoidStaffID int DEFAULT 0,
  OrderComputerID int DEFAULT 0,
  OtherProductGroupID int DEFAULT 0,
  StaffID int DEFAULT 0,
  SubRoomID int DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE OrderCommentDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  CommentID int,
  Amount decimal(18,4) DEFAULT 0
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
  FoodID int,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE OrderProductLinkDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int,
  OrderLinkID int DEFAULT 0
);

CREATE TABLE PayDetail (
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
  PaidByName varchar(255) DEFAULT '',
  Paid int DEFAULT 0,
  BankName int DEFAULT 0,
  ExpireMonth int DEFAULT 0,
  ExpireYear int DEFAULT 0,
  CardHolderName varchar(255),
  SmartCardID int DEFAULT 0,
  ChequeNumber varchar(50),
  ChequeDate date,
  IsFromEDC int DEFAULT 0,
  PRIMARY KEY (PayDetailID, TransactionID, ComputerID)
);

CREATE TABLE PayByVoucher (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PriceGroupID int,
  VoucherNo varchar(100),
  TypeID int DEFAULT 0,
  VoucherID int,
  VoucherTypeID int DEFAULT 0,
  AuthorizeStaffID int DEFAULT 0,
  OriginalAmount decimal(18,4) DEFAULT 0,
  UsedAmount decimal(18,4) DEFAULT 0,
  ReuseCoupon int DEFAULT 0,
  CouponVoucherNo varchar(255),
  ReferenceNo varchar(255)
);

CREATE TABLE OrderPromotionDiscountDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PriceGroupID int NOT NULL,
  DiscountPrice decimal(18,4) DEFAULT 0,
  PriceAfterDiscount decimal(18,4) DEFAULT 0,
  OtherPercentDiscount decimal(18,4) DEFAULT 0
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
  CreditMoneyStatusID int DEFAULT 2,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0,
  DocType int DEFAULT 0,
  CMComputerID int DEFAULT 1,
  PaidStaffID int DEFAULT 0,
  VoidStaffID int DEFAULT 0,
  SessionID int DEFAULT 0,
  CloseComputerID int DEFAULT 1,
  CMTransactionID int DEFAULT 0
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
  DocType int,
  CloseComputerID int DEFAULT 1,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0,
  FullTaxStatus int DEFAULT 2,
  RefDocType int DEFAULT 8,
  InvoiceName varchar(255),
  InvoiceNote varchar(255),
  InvoiceDate date,
  TotalSalePrice decimal(18,4) DEFAULT 0,
  ServiceCharge decimal(18,4) DEFAULT 0,
  TransactionVAT decimal(18,4) DEFAULT 0,
  InvoiceTaxID varchar(50),
  InvoiceCompanyType int DEFAULT 0,
  InvoiceCompanyBranchNo varchar(50),
  ShopID int,
  PRIMARY KEY (FullTaxInvoiceID, FullTaxInvoiceComputerID)
);

CREATE TABLE TableNo (
  TableID int NOT NULL PRIMARY KEY,
  TableNumber varchar(50),
  TableName varchar(255),
  ZoneID int DEFAULT 0,
  Capacity int DEFAULT 0,
  Deleted int DEFAULT 0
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
  IncomeName varchar(255),
  DisplayName varchar(255)
);

CREATE TABLE Document (
  DocumentID int NOT NULL,
  ShopID int NOT NULL,
  DocumentTypeID int,
  ProductLevelID int,
  DocumentStatus int DEFAULT 2,
  DocumentDate date,
  DocumentMonth int DEFAULT 0,
  DocumentYear int DEFAULT 0,
  DocumentNumber int DEFAULT 0,
  Remark varchar(255),
  ToInvID int DEFAULT 0,
  VendorID int DEFAULT 0,
  VendorGroupID int DEFAULT 0,
  VendorShopID int DEFAULT 0,
  ApproveBy int DEFAULT 0,
  InputBy int DEFAULT 0,
  DocumentIDRef int DEFAULT 0,
  DocIDRefShopID int DEFAULT 0,
  FromTemplateID int DEFAULT 0,
  FromTemplateShopID int DEFAULT 0,
  PRIMARY KEY (DocumentID, ShopID)
);

CREATE TABLE DocDetail (
  DocDetailID int NOT NULL,
  DocumentID int NOT NULL,
  ShopID int NOT NULL,
  ProductID int,
  ProductUnit int DEFAULT 0,
  UnitID int DEFAULT 0,
  UnitName varchar(50),
  ProductAmount decimal(18,4) DEFAULT 0,
  ProductPricePerUnit decimal(18,4) DEFAULT 0,
  ProductNetPrice decimal(18,4) DEFAULT 0,
  UnitSmallAmount decimal(18,4) DEFAULT 0,
  PRIMARY KEY (DocDetailID, DocumentID, ShopID)
);

CREATE TABLE DocumentTypeGroup (
  DocumentTypeGroupID int NOT NULL PRIMARY KEY,
  GroupHeader varchar(50),
  Ordering int DEFAULT 0
);

CREATE TABLE DocumentTypeGroupValue (
  DocumentTypeGroupID int NOT NULL,
  DocumentTypeID int NOT NULL,
  PRIMARY KEY (DocumentTypeGroupID, DocumentTypeID)
);

CREATE TABLE DocumentTemplate (
  TemplateID int NOT NULL,
  TemplateShopID int NOT NULL,
  TemplateCode varchar(50),
  PRIMARY KEY (TemplateID, TemplateShopID)
);

CREATE TABLE Vendors (
  VendorID int NOT NULL,
  VendorGroupID int DEFAULT 0,
  ShopID int DEFAULT 0,
  VendorName varchar(255),
  PRIMARY KEY (VendorID)
);

CREATE TABLE MaterialGroup (
  MaterialGroupID int NOT NULL PRIMARY KEY,
  MaterialGroupCode varchar(100),
  MaterialGroupName varchar(255)
);

CREATE TABLE MaterialDept (
  MaterialDeptID int NOT NULL PRIMARY KEY,
  MaterialGroupID int,
  MaterialDeptCode varchar(100),
  MaterialDeptName varchar(255)
);

CREATE TABLE Materials (
  MaterialID int NOT NULL PRIMARY KEY,
  MaterialDeptID int,
  MaterialCode varchar(100),
  MaterialName varchar(255),
  UnitSmallID int,
  MaterialAccountID int DEFAULT 0,
  Deleted int DEFAULT 0
);

CREATE TABLE MaterialAccountData (
  MaterialAccountID int NOT NULL PRIMARY KEY,
  MaterialAccountCode varchar(100),
  MaterialAccountName varchar(255)
);

CREATE TABLE UnitSmall (
  UnitSmallID int NOT NULL PRIMARY KEY,
  UnitSmallName varchar(50)
);

CREATE TABLE UnitLarge (
  UnitLargeID int NOT NULL PRIMARY KEY,
  UnitLargeName varchar(50)
);

CREATE TABLE UnitRatio (
  UnitLargeID int NOT NULL,
  UnitSmallID int NOT NULL,
  UnitSmallRatio decimal(18,4) DEFAULT 1,
  PRIMARY KEY (UnitLargeID, UnitSmallID)
);

CREATE TABLE MaterialDocumentTypeUnitSetting (
  MaterialID int NOT NULL,
  DocumentTypeID int NOT NULL,
  SelectUnitLargeID int,
  UnitSmallID int,
  IsDefault int DEFAULT 0
);

CREATE TABLE PComponentGroup (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  StartDate date,
  EndDate date,
  PRIMARY KEY (PGroupID, ProductID)
);

CREATE TABLE ProductComponent (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  MaterialID int NOT NULL,
  MaterialAmount decimal(18,4) DEFAULT 0,
  UnitSmallID int,
  PRIMARY KEY (PGroupID, ProductID, MaterialID)
);

CREATE TABLE OrderUnselectComponent (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  MaterialID int NOT NULL,
  MaterialAmount decimal(18,4) DEFAULT 0
);

CREATE TABLE OrderSpaProductSetLinkDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  OrderLinkID int NOT NULL,
  ProductID int
);

CREATE TABLE ProductType (
  ProductTypeID int NOT NULL PRIMARY KEY,
  CalculateProfitLoss int DEFAULT 0,
  ProductTypeName varchar(255),
  NotInRevenue int DEFAULT 0
);

CREATE TABLE PackageHistory (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  OrderDetailID int NOT NULL,
  CommissionPrice decimal(18,4) DEFAULT 0,
  PackageHistoryID int NOT NULL,
  PackageID int NOT NULL,
  ProductLevelID int NOT NULL,
  PackageStatus int DEFAULT 0,
  CommissionPriceVAT decimal(18,4) DEFAULT 0
);

CREATE TABLE TableZone (
  ZoneID int NOT NULL PRIMARY KEY,
  ZoneName varchar(255),
  ActualZone int DEFAULT 1,
  Deleted int DEFAULT 0,
  ShopID int
);

CREATE TABLE OrderTransactionFront (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int,
  SaleDate date,
  TableID int DEFAULT 0,
  NoCustomer int DEFAULT 1,
  TransactionStatusID int DEFAULT 1,
  ReferenceNo varchar(50),
  OpenTime datetime,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE OrderDetailFront (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int,
  Amount decimal(18,4) DEFAULT 0,
  OrderStatusID int DEFAULT 1,
  ProductSetType int DEFAULT 0,
  ProcessID int DEFAULT 0,
  SubmitOrderDateTime datetime,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE OrderDetailPriceCalculateTemp (
  OrderID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  CalculatePrice decimal(18,4) DEFAULT 0
);

CREATE TABLE OrderProcessDetailFront (
  ProcessID int NOT NULL,
  OrderDetailID int DEFAULT 0,
  ProductLevelID int NOT NULL,
  OrderDate date,
  TableID int DEFAULT 0,
  ProductID int,
  ProductName varchar(255),
  ProductAmount decimal(18,4) DEFAULT 0,
  ProcessStatus int DEFAULT 0,
  SubmitOrderDateTime datetime,
  SubmitOrderStaffID int DEFAULT 0,
  FinishDateTime datetime,
  PRIMARY KEY (ProcessID, ProductLevelID)
);

CREATE TABLE OrderProcessDetail (
  ProcessID int NOT NULL,
  ProductLevelID int NOT NULL,
  OrderDate date,
  ProductID int,
  ProductAmount decimal(18,4) DEFAULT 0,
  ProcessStatus int DEFAULT 0,
  SubmitOrderDateTime datetime,
  FinishDateTime datetime,
  PRIMARY KEY (ProcessID, ProductLevelID)
);

CREATE TABLE QueueCustomerStatus (
  QueueStatusID int NOT NULL PRIMARY KEY,
  QueueStatus varchar(255)
);

CREATE TABLE QueueCustomerFront (
  QueueID int NOT NULL,
  ShopID int NOT NULL,
  QueueDate date,
  QueueStatusID int DEFAULT 1,
  InsertDateTime datetime,
  CheckInDateTime datetime,
  PRIMARY KEY (QueueID, ShopID)
);

CREATE TABLE ProductTargetShop (
  ProductLevelID int NOT NULL,
  TargetDate date NOT NULL,
  Target decimal(18,4) DEFAULT 0,
  PRIMARY KEY (ProductLevelID, TargetDate)
);

CREATE TABLE RecordOrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  FrontFunctionID int NOT NULL,
  ShopID int,
  SaleDate date,
  TotalProductAmount decimal(18,4) DEFAULT 0,
  TotalPayAmount decimal(18,4) DEFAULT 0
);

CREATE TABLE DummyTran (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  OrderDetailID int NOT NULL,
  ShopID int,
  SaleDate date,
  OpenTime datetime,
  TransactionStatusID int DEFAULT 2,
  DocType int DEFAULT 8,
  CloseComputerID int DEFAULT 1,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0,
  TableName varchar(255),
  TransactionVATable decimal(18,4) DEFAULT 0,
  TransactionVAT decimal(18,4) DEFAULT 0,
  TransactionExcludeVAT decimal(18,4) DEFAULT 0,
  OtherAmountDiscount decimal(18,4) DEFAULT 0,
  ServiceCharge decimal(18,4) DEFAULT 0,
  ServiceChargeVAT decimal(18,4) DEFAULT 0,
  ProductID int,
  OtherFoodName varchar(255) DEFAULT '',
  OrderStatusID int DEFAULT 1,
  ProductSetType int DEFAULT 0,
  VATType int DEFAULT 1,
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
  NoCustomer int DEFAULT 1
);

CREATE TABLE DummyTranPayment (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int,
  SaleDate date,
  OpenTime datetime,
  TransactionStatusID int DEFAULT 2,
  DocType int DEFAULT 8,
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

CREATE TABLE Members (
  MemberID int NOT NULL PRIMARY KEY,
  MemberFirstName varchar(255),
  MemberLastName varchar(255),
  MemberCode varchar(100),
  MemberTelephone varchar(50),
  MemberMobile varchar(50),
  MemberGroupID int DEFAULT 0,
  Deleted int DEFAULT 0
);

CREATE TABLE ProductNotInRevenueType (
  NotInRevenueID int NOT NULL PRIMARY KEY,
  NotInRevenueName varchar(255)
);

CREATE TABLE ReportLog (
  LogID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LogDateTime datetime,
  LogDetail text
);

CREATE TABLE MemberGroup (
  MemberGroupID int NOT NULL PRIMARY KEY,
  MemberGroupName varchar(255)
);

CREATE TABLE SmartCardInfo (
  CardID int NOT NULL,
  ProductLevelID int NOT NULL,
  MemberID int DEFAULT 0,
  MemberOrStaff int DEFAULT 0,
  CurrentAmountMoney decimal(18,4) DEFAULT 0,
  ExpireDate date,
  Deleted int DEFAULT 0,
  PRIMARY KEY (CardID, ProductLevelID)
);

CREATE TABLE SmartCardHistory (
  CardID int NOT NULL,
  ProductLevelID int NOT NULL,
  TransactionID int DEFAULT 0,
  ComputerID int DEFAULT 0,
  Amount decimal(18,4) DEFAULT 0,
  HistoryDateTime datetime,
  InsertProductLevelID int,
  StaffID int
);

CREATE TABLE PrepaidCardInfo (
  CardID int NOT NULL,
  ProductLevelID int NOT NULL,
  MemberID int DEFAULT 0,
  MemberOrStaff int DEFAULT 0,
  CurrentAmountMoney decimal(18,4) DEFAULT 0,
  ExpireDate date,
  Deleted int DEFAULT 0,
  PRIMARY KEY (CardID, ProductLevelID)
);

CREATE TABLE PrepaidCardHistory (
  CardID int NOT NULL,
  ProductLevelID int NOT NULL,
  TransactionID int DEFAULT 0,
  ComputerID int DEFAULT 0,
  PayTypeID int DEFAULT 0,
  Amount decimal(18,4) DEFAULT 0,
  HistoryDateTime datetime,
  InsertProductLevelID int,
  StaffID int
);

CREATE TABLE CreditCardType (
  CCTypeID int NOT NULL PRIMARY KEY,
  CreditCardType varchar(255)
);

CREATE TABLE EDC_PaymentInfo (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PayDetailID int DEFAULT 0,
  EDC_TerminalID varchar(50),
  EDC_MerchantNo varchar(50),
  EDC_PayCreditCardAmount decimal(18,4) DEFAULT 0,
  EDC_UseRedeemAmount decimal(18,4) DEFAULT 0,
  BlueCardNumber varchar(50),
  EDC_CardIssueName varchar(255),
  PaymentAmount decimal(18,4) DEFAULT 0,
  IsManualVoid int DEFAULT 0,
  VoidSessionID int DEFAULT 0,
  VoidSessionComputerID int DEFAULT 0,
  EDC_ReferenceNo varchar(50),
  EDC_CreditCardNo varchar(50)
);

CREATE TABLE PackageDetail (
  PackageID int NOT NULL,
  ProductLevelID int NOT NULL,
  ProductCode varchar(100),
  PackageNumber varchar(50),
  ExpireDate date,
  TransactionID int DEFAULT 0,
  ComputerID int DEFAULT 0,
  OrderDetailID int DEFAULT 0,
  MemberID int DEFAULT 0,
  PackageFirstName varchar(255),
  PackageLastName varchar(255),
  VATType int DEFAULT 0,
  Deleted int DEFAULT 0,
  PRIMARY KEY (PackageID, ProductLevelID)
);

CREATE TABLE PackageHistoryRecord (
  PackageID int NOT NULL,
  ProductLevelID int NOT NULL,
  HistoryStatus int DEFAULT 0
);

CREATE TABLE OrderStaffDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  StaffID int
);

CREATE TABLE VoucherDetail (
  VoucherTypeID int NOT NULL PRIMARY KEY,
  TypeID int DEFAULT 0,
  VoucherHeader varchar(50)
);

CREATE TABLE Vouchers (
  VoucherTypeID int NOT NULL,
  VoucherID int NOT NULL,
  ComputerID int NOT NULL DEFAULT 1
);

CREATE TABLE UserDefineOption (
  UDDID int NOT NULL,
  OptionID int NOT NULL,
  OptionName varchar(255),
  PRIMARY KEY (UDDID, OptionID)
);

CREATE TABLE UserDefineValue (
  UDDID int NOT NULL,
  OptionID int NOT NULL,
  MemberStaffID int NOT NULL,
  MemberOrStaff int DEFAULT 1
);

CREATE TABLE RewardPointGroup (
  PointTypeGroupID int NOT NULL PRIMARY KEY,
  PointTypeGroupName varchar(255)
);

CREATE TABLE RewardPointType (
  PointTypeID int NOT NULL PRIMARY KEY,
  PointTypeGroup int,
  PointTypeName varchar(255)
);

CREATE TABLE RewardPointHistory (
  ShopID int,
  MemberID int,
  StaffID int,
  PointType int,
  TotalPoint decimal(18,4) DEFAULT 0,
  PointDate date,
  HistoryDateTime datetime
);

CREATE TABLE Session (
  SessionID int NOT NULL,
  ComputerID int NOT NULL,
  OpenStaffID int DEFAULT 0,
  CloseStaffID int DEFAULT 0,
  OpenSessionDateTime datetime,
  CloseSessionDateTime datetime,
  ProductLevelID int,
  SessionDate date,
  OpenSessionAmount decimal(18,4) DEFAULT 0,
  CloseSessionAmount decimal(18,4) DEFAULT 0,
  PRIMARY KEY (SessionID, ComputerID)
);

CREATE TABLE ComputerName (
  ComputerID int NOT NULL PRIMARY KEY,
  RegistrationNumber varchar(50),
  ComputerName varchar(255)
);

CREATE TABLE PickTransactionDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ReceiptID int DEFAULT 0,
  ReceiptMonth int DEFAULT 0,
  ReceiptYear int DEFAULT 0
);

CREATE TABLE SessionEndDayDetail (
  SessionDate date NOT NULL,
  ProductLevelID int NOT NULL,
  EndDayStaffID int DEFAULT 0,
  IsEndDay int DEFAULT 0,
  TotalPayPrice decimal(18,4) DEFAULT 0,
  TotalReceipt int DEFAULT 0
);

CREATE TABLE CashOutOrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int,
  SessionID int DEFAULT 0,
  CashOutDate date,
  CashMovement int DEFAULT 1,
  TransactionStatusID int DEFAULT 2,
  TotalCashOutPrice decimal(18,4) DEFAULT 0,
  CashOutStaffID int DEFAULT 0,
  ReferenceTransactionID int DEFAULT 0,
  ReferenceComputerID int DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE CashOutOrderDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  CashOutType int DEFAULT 0,
  CashOutPrice decimal(18,4) DEFAULT 0
);

CREATE TABLE StaffWorkingSession (
  StaffID int NOT NULL,
  ProductLevelID int,
  SessionDate date,
  StartTime datetime,
  EndTime datetime
);

CREATE TABLE StaffExtData (
  StaffID int NOT NULL,
  AccountID int
);

CREATE TABLE ProductGroupMapping (
  ProductGroupCode varchar(100),
  NewProductGroupCode varchar(100),
  ProductGroupName varchar(255),
  ProductGroupOrdering int DEFAULT 0
);

CREATE TABLE ProductNewGroup (
  ProductNewGroupID int NOT NULL PRIMARY KEY,
  ProductNewGroupCode varchar(100),
  ProductNewGroupName varchar(255),
  ProductNewGroupType int DEFAULT 0,
  ProductNewGroupOrdering int DEFAULT 0
);

CREATE TABLE ProductNewGroupMapping (
  ProductDeptCode varchar(100),
  ProductNewGroupID int
);

CREATE TABLE ReasonText (
  ReasonID int NOT NULL PRIMARY KEY,
  ReasonText varchar(255)
);

CREATE TABLE ReasonOrderDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ReasonID int NOT NULL,
  FrontFunctionID int DEFAULT 0
);

CREATE TABLE ReserveDetail (
  ReserveID int NOT NULL PRIMARY KEY,
  ProductLevelID int,
  ReserveDate date,
  ReserveStatusID int DEFAULT 1,
  ReferenceID int DEFAULT 0,
  ReferenceMonth int DEFAULT 0,
  ReferenceYear int DEFAULT 0,
  ReserveFirstName varchar(255),
  ReserveLastName varchar(255),
  InsertStaffID int DEFAULT 0,
  CancelStaffID int DEFAULT 0
);

CREATE TABLE HistoryOfChangeDetailSubmitOrder (
  HistoryID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  TableID int DEFAULT 0,
  ProductID int DEFAULT 0,
  ProductName varchar(255),
  OrderAmount decimal(18,4) DEFAULT 0,
  ChangeAmount decimal(18,4) DEFAULT 0,
  ProductPrice decimal(18,4) DEFAULT 0,
  StaffID int DEFAULT 0,
  ChangeDateTime datetime,
  ChangeComputerID int DEFAULT 0,
  FrontFunctionID int DEFAULT 0,
  HistoryNote varchar(255),
  OrderDateTime datetime
);

CREATE TABLE HistoryOfPrintBillDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PrintStaffID int DEFAULT 0,
  PrintDateTime datetime,
  FrontFunctionID int DEFAULT 0,
  RequestPrintBillStaffID int DEFAULT 0
);

CREATE TABLE OrderBookRecord (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  OrderDetailID int NOT NULL,
  OrderBookNo varchar(50),
  OrderNumber int DEFAULT 0
);

CREATE TABLE HistoryOfMoveTable (
  HistoryID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  TableID int DEFAULT 0,
  ToTransactionID int DEFAULT 0,
  ToComputerID int DEFAULT 0,
  ToTableID int DEFAULT 0,
  MoveStaffID int DEFAULT 0,
  MoveDateTime datetime,
  FrontFunctionID int DEFAULT 0,
  HistoryNote varchar(255)
);

CREATE TABLE HistoryOfMoveOrderDetail (
  HistoryID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  OrderDetailID int DEFAULT 0,
  TableID int DEFAULT 0,
  ProductID int DEFAULT 0,
  OtherProductName varchar(255),
  OrderAmount decimal(18,4) DEFAULT 0,
  ToTransactionID int DEFAULT 0,
  ToComputerID int DEFAULT 0,
  ToTableID int DEFAULT 0,
  MoveAmount decimal(18,4) DEFAULT 0,
  MoveStaffID int DEFAULT 0,
  MoveDateTime datetime,
  MoveComputerID int DEFAULT 0,
  FrontFunctionID int DEFAULT 0,
  HistoryNote varchar(255),
  ProductPrice decimal(18,4) DEFAULT 0,
  ToTransactionOriginalAmount decimal(18,4) DEFAULT 0,
  OrderDateTime datetime
);

CREATE TABLE FrontFunctionDescription (
  FrontFunctionID int NOT NULL PRIMARY KEY,
  FrontFunctionGroupID int DEFAULT 0,
  FrontFunctionCode varchar(10),
  Description varchar(255),
  Description_TH varchar(255),
  DisplayInReport int DEFAULT 1
);

CREATE TABLE ProgramProperty (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  PRIMARY KEY (ProgramTypeID, PropertyID)
);

CREATE TABLE TransferDataType (
  DataTypeID int NOT NULL PRIMARY KEY,
  DataTypeName varchar(255)
);

CREATE TABLE TransferDataLog (
  LogID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FromShopID int,
  DestinationShopID int,
  LogDateTime datetime,
  FileName varchar(255),
  DataType int DEFAULT 0,
  GroupType int DEFAULT 0
);

CREATE TABLE PromotionLevels (
  PriceGroupID int NOT NULL,
  SubPriceGroupID int NOT NULL
);

CREATE TABLE TELRETRO_PaymentInfo (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL
);

CREATE TABLE ShopType (
  ShopTypeID int NOT NULL PRIMARY KEY,
  ShopTypeCode varchar(50),
  ShopTypeName varchar(255),
  ShopTypeOrdering int DEFAULT 0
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
