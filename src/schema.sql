-- The point-of-sale database that StReports reads: every table and column that its SQL and
-- the configuration classes name, and no other. Run the server with lower_case_table_names=1:
-- the SQL writes some table names in more than one case.

CREATE TABLE PropertyInfo (
  PropertyID INT NOT NULL PRIMARY KEY,
  ImportDataToCopyTable TINYINT NOT NULL DEFAULT 0,
  EnableNotInRevenue TINYINT NOT NULL DEFAULT 0,
  FrontSystemType TINYINT NOT NULL DEFAULT 0,
  SummaryPrepaidInSaleReport TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE CompanyProfile (
  CompanyID INT NOT NULL PRIMARY KEY,
  CompanyVAT DECIMAL(5,2)
);

CREATE TABLE ProductLevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  IsShop TINYINT NOT NULL DEFAULT 1,
  Deleted TINYINT NOT NULL DEFAULT 0,
  ShopType TINYINT NOT NULL DEFAULT 0,
  DisplayReceiptVATableType TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE DocumentType (
  DocumentTypeID INT NOT NULL,
  ComputerID INT NOT NULL,
  ShopID INT NOT NULL,
  LangID INT NOT NULL,
  DocumentTypeHeader VARCHAR(50),
  PRIMARY KEY (DocumentTypeID, ComputerID, LangID)
);

CREATE TABLE Staffs (
  StaffID INT NOT NULL PRIMARY KEY,
  StaffFirstName VARCHAR(50),
  StaffLastName VARCHAR(50)
);

CREATE TABLE Members (
  MemberID INT NOT NULL PRIMARY KEY,
  MemberFirstName VARCHAR(50),
  MemberLastName VARCHAR(50)
);

CREATE TABLE PromotionPriceGroup (
  PriceGroupID INT NOT NULL PRIMARY KEY,
  PromotionPriceName VARCHAR(100)
);

CREATE TABLE TableZone (
  ZoneID INT NOT NULL PRIMARY KEY,
  ZoneName VARCHAR(50)
);

CREATE TABLE TableNo (
  TableID INT NOT NULL PRIMARY KEY,
  ZoneID INT,
  TableNumber VARCHAR(20),
  TableName VARCHAR(50)
);

CREATE TABLE Session (
  SessionID INT NOT NULL,
  ComputerID INT NOT NULL,
  SessionDate DATE,
  OpenSessionDateTime DATETIME,
  CloseSessionDateTime DATETIME,
  PRIMARY KEY (SessionID, ComputerID)
);

CREATE TABLE ProductGroup (
  ProductGroupID INT NOT NULL PRIMARY KEY,
  ProductGroupName VARCHAR(100)
);

CREATE TABLE ProductDept (
  ProductDeptID INT NOT NULL PRIMARY KEY,
  ProductGroupID INT,
  ProductDeptName VARCHAR(100)
);

CREATE TABLE Products (
  ProductID INT NOT NULL PRIMARY KEY,
  ProductCode VARCHAR(30),
  ProductName VARCHAR(100),
  ProductDeptID INT
);

CREATE TABLE ProductNotInRevenueType (
  NotInRevenueID INT NOT NULL PRIMARY KEY
);

CREATE TABLE ProductType (
  ProductTypeID INT NOT NULL PRIMARY KEY,
  NotInRevenue INT NOT NULL DEFAULT 0
);

CREATE TABLE OrderTransaction (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  ShopID INT NOT NULL,
  CloseComputerID INT,
  SessionID INT,
  TableID INT,
  DocType INT NOT NULL DEFAULT 8,
  ReceiptID INT NOT NULL DEFAULT 0,
  ReceiptYear INT,
  ReceiptMonth INT,
  SaleDate DATE,
  OpenTime DATETIME,
  PaidTime DATETIME,
  TransactionStatusID INT NOT NULL,
  TransactionName VARCHAR(100),
  NoCustomer INT NOT NULL DEFAULT 1,
  TransactionVATable DECIMAL(18,4) NOT NULL DEFAULT 0,
  TransactionVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  TransactionExcludeVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  ServiceCharge DECIMAL(18,4) NOT NULL DEFAULT 0,
  ServiceChargeVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  OtherAmountDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PaidStaffID INT,
  VoidStaffID INT,
  StaffDiscountID INT,
  MemberDiscountID INT,
  StaffPriceGroupID INT,
  MemberPriceGroupID INT,
  CouponDiscountID INT,
  CouponDiscountTypeID INT,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE OrderDetail (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  OrderDetailID INT NOT NULL,
  ProductID INT,
  OtherFoodName VARCHAR(100),
  OrderStatusID INT NOT NULL DEFAULT 1,
  ProductSetType INT NOT NULL DEFAULT 0,
  VATType TINYINT NOT NULL DEFAULT 1,
  Amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  Price DECIMAL(18,4),
  RetailPrice DECIMAL(18,4),
  StaffID INT,
  SubRoomID INT,
  StartTime DATETIME,
  DurationTime INT,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);

CREATE TABLE OrderDiscountDetail (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  OrderDetailID INT NOT NULL,
  TotalRetailPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  TotalPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  SalePrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  MemberDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  StaffDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  CouponDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  VoucherDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  OtherPercentDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  EachProductOtherDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PricePromotionDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);

CREATE TABLE OrderBookRecord (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  OrderDetailID INT NOT NULL,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);

CREATE TABLE OrderTransactionFullTaxInvoice (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  DocType INT NOT NULL DEFAULT 11,
  ReceiptID INT,
  ReceiptYear INT,
  ReceiptMonth INT,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE PackageHistory (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  OrderDetailID INT NOT NULL,
  PackageStatus TINYINT NOT NULL DEFAULT 1,
  CommissionPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  CommissionPriceVAT DECIMAL(18,4) NOT NULL DEFAULT 0
);

CREATE TABLE PayType (
  TypeID INT NOT NULL PRIMARY KEY,
  PayType VARCHAR(50),
  PayTypeCode VARCHAR(10),
  IsSale TINYINT NOT NULL DEFAULT 1,
  IsVAT TINYINT NOT NULL DEFAULT 0,
  IsOtherReceipt TINYINT NOT NULL DEFAULT 0,
  PrepaidDiscountPercent DECIMAL(5,2) NOT NULL DEFAULT 0
);

CREATE TABLE BankName (
  BankNameID INT NOT NULL PRIMARY KEY,
  BankName VARCHAR(100)
);

CREATE TABLE CreditCardType (
  CCTypeID INT NOT NULL PRIMARY KEY,
  CreditCardType VARCHAR(50)
);

CREATE TABLE PayDetail (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  PayDetailID INT NOT NULL,
  PayTypeID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PaymentVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  PrepaidDiscountPercent DECIMAL(5,2) NOT NULL DEFAULT 0,
  CreditCardNo VARCHAR(30),
  ExpireMonth INT NOT NULL DEFAULT 0,
  ExpireYear INT NOT NULL DEFAULT 0,
  BankName INT,
  CreditCardType INT,
  PaidByName VARCHAR(100),
  PRIMARY KEY (TransactionID, ComputerID, PayDetailID)
);

CREATE TABLE PayByVoucher (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  VoucherID INT NOT NULL,
  VoucherTypeID INT NOT NULL,
  PriceGroupID INT
);

CREATE TABLE VoucherDetail (
  VoucherTypeID INT NOT NULL PRIMARY KEY,
  VoucherHeader VARCHAR(20),
  TypeID INT NOT NULL DEFAULT 1
);

CREATE TABLE PayByCreditMoney (
  ShopID INT NOT NULL,
  PayDate DATE,
  PayTypeID INT,
  PayAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PaymentVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  CreditMoneyStatusID INT NOT NULL DEFAULT 2
);
