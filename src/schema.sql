-- The tables and columns that StReports and the POSMySQL stand-in read, in their plainest form.
-- A shop's copy tables (ordertransaction0001 ...) are made LIKE these by whoever imports them.
CREATE TABLE Property (PropertyID int NOT NULL PRIMARY KEY, ImportDataToCopyTable tinyint NOT NULL DEFAULT 0, EnableNotInRevenue tinyint NOT NULL DEFAULT 0, FrontSystemType tinyint NOT NULL DEFAULT 0, SummaryPrepaidInSaleReport tinyint NOT NULL DEFAULT 0);
CREATE TABLE ProductLevel (ProductLevelID int NOT NULL PRIMARY KEY, DisplayReceiptVATableType tinyint NOT NULL DEFAULT 1, ShopType tinyint NOT NULL DEFAULT 0, IsShop tinyint NOT NULL DEFAULT 1, Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE ComputerName (ComputerID int NOT NULL PRIMARY KEY, RegistrationNumber varchar(50));
CREATE TABLE DocumentType (DocumentTypeID int NOT NULL, ShopID int NOT NULL DEFAULT 0, ComputerID int NOT NULL DEFAULT 0, LangID int NOT NULL DEFAULT 1, DocumentTypeHeader varchar(50));
CREATE TABLE OrderTransaction (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int NOT NULL, CloseComputerID int NOT NULL DEFAULT 0, SaleDate date NOT NULL, OpenTime datetime, PaidTime datetime, DocType int NOT NULL DEFAULT 8, ReceiptID int NOT NULL DEFAULT 0, ReceiptMonth int, ReceiptYear int, TransactionStatusID int NOT NULL DEFAULT 2, TransactionName varchar(100), NoCustomer int NOT NULL DEFAULT 1, TableID int NOT NULL DEFAULT 0,
  TransactionVATable decimal(18,4) NOT NULL DEFAULT 0, TransactionVAT decimal(18,4) NOT NULL DEFAULT 0, TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT 0, ServiceCharge decimal(18,4) NOT NULL DEFAULT 0, ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT 0, OtherAmountDiscount decimal(18,4) NOT NULL DEFAULT 0,
  PaidStaffID int NOT NULL DEFAULT 0, VoidStaffID int NOT NULL DEFAULT 0, MemberDiscountID int NOT NULL DEFAULT 0, StaffDiscountID int NOT NULL DEFAULT 0, CouponDiscountID int NOT NULL DEFAULT 0, CouponDiscountTypeID int NOT NULL DEFAULT 0, MemberPriceGroupID int NOT NULL DEFAULT 0, StaffPriceGroupID int NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE PickTransactionDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, CloseComputerID int NOT NULL DEFAULT 0, SaleDate date NOT NULL, DocType int NOT NULL DEFAULT 8, ReceiptID int NOT NULL DEFAULT 0, ReceiptMonth int, ReceiptYear int, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderTransactionFullTaxInvoice (TransactionID int NOT NULL, ComputerID int NOT NULL, DocType int NOT NULL DEFAULT 11, ReceiptID int NOT NULL, ReceiptMonth int NOT NULL, ReceiptYear int NOT NULL, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, ProductID int NOT NULL DEFAULT 0, OtherFoodName varchar(100), OrderStatusID int NOT NULL DEFAULT 1, ProductSetType int NOT NULL DEFAULT 0, VATType tinyint NOT NULL DEFAULT 1, Amount decimal(18,4) NOT NULL DEFAULT 1, Price decimal(18,4) NOT NULL DEFAULT 0, RetailPrice decimal(18,4) NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0, SubRoomID int NOT NULL DEFAULT 0, StartTime datetime, DurationTime int NOT NULL DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE OrderDiscountDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, TotalPrice decimal(18,4) NOT NULL DEFAULT 0, TotalRetailPrice decimal(18,4) NOT NULL DEFAULT 0, SalePrice decimal(18,4) NOT NULL DEFAULT 0,
  PricePromotionDiscount decimal(18,4) NOT NULL DEFAULT 0, MemberDiscount decimal(18,4) NOT NULL DEFAULT 0, StaffDiscount decimal(18,4) NOT NULL DEFAULT 0, CouponDiscount decimal(18,4) NOT NULL DEFAULT 0, VoucherDiscount decimal(18,4) NOT NULL DEFAULT 0, OtherPercentDiscount decimal(18,4) NOT NULL DEFAULT 0, EachProductOtherDiscount decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE OrderBookRecord (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE PayType (TypeID int NOT NULL PRIMARY KEY, PayType varchar(100) NOT NULL, PayTypeCode varchar(20), IsSale tinyint NOT NULL DEFAULT 1, IsVAT tinyint NOT NULL DEFAULT 1, IsOtherReceipt tinyint NOT NULL DEFAULT 0, PrepaidDiscountPercent decimal(5,2) NOT NULL DEFAULT 0);
CREATE TABLE PayDetail (PayDetailID int NOT NULL, TransactionID int NOT NULL, ComputerID int NOT NULL, PayTypeID int NOT NULL, Amount decimal(18,4) NOT NULL DEFAULT 0, PaymentVAT decimal(18,4) NOT NULL DEFAULT 0, PrepaidDiscountPercent decimal(5,2) NOT NULL DEFAULT 0,
  CreditCardNo varchar(30), ExpireMonth int NOT NULL DEFAULT 0, ExpireYear int NOT NULL DEFAULT 0, BankName int NOT NULL DEFAULT 0, CreditCardType int NOT NULL DEFAULT 0, PaidByName varchar(100), PRIMARY KEY (TransactionID, ComputerID, PayDetailID));
CREATE TABLE PayByCreditMoney (ShopID int NOT NULL, PayDate date NOT NULL, PayTypeID int NOT NULL, PayAmount decimal(18,4) NOT NULL DEFAULT 0, PaymentVAT decimal(18,4) NOT NULL DEFAULT 0, CreditMoneyStatusID int NOT NULL DEFAULT 2);
CREATE TABLE PayByVoucher (TransactionID int NOT NULL, ComputerID int NOT NULL, VoucherTypeID int NOT NULL, VoucherID int NOT NULL, PriceGroupID int NOT NULL);
CREATE TABLE VoucherDetail (VoucherTypeID int NOT NULL PRIMARY KEY, TypeID int NOT NULL, VoucherHeader varchar(20) NOT NULL);
CREATE TABLE PromotionPriceGroup (PriceGroupID int NOT NULL PRIMARY KEY, PromotionPriceName varchar(100));
CREATE TABLE BankName (BankNameID int NOT NULL PRIMARY KEY, BankName varchar(100));
CREATE TABLE CreditCardType (CCTypeID int NOT NULL PRIMARY KEY, CreditCardType varchar(50));
CREATE TABLE Staffs (StaffID int NOT NULL PRIMARY KEY, StaffFirstName varchar(50), StaffLastName varchar(50));
CREATE TABLE Members (MemberID int NOT NULL PRIMARY KEY, MemberFirstName varchar(50), MemberLastName varchar(50));
CREATE TABLE TableNo (TableID int NOT NULL PRIMARY KEY, TableNumber varchar(20), TableName varchar(50));
CREATE TABLE ProductGroup (ProductGroupID int NOT NULL PRIMARY KEY, ProductGroupName varchar(100));
CREATE TABLE ProductDept (ProductDeptID int NOT NULL PRIMARY KEY, ProductGroupID int NOT NULL, ProductDeptName varchar(100));
CREATE TABLE Products (ProductID int NOT NULL PRIMARY KEY, ProductDeptID int NOT NULL, ProductCode varchar(30), ProductName varchar(100));
CREATE TABLE ProductType (ProductTypeID int NOT NULL PRIMARY KEY, NotInRevenue tinyint NOT NULL DEFAULT 0);
CREATE TABLE ProductNotInRevenueType (NotInRevenueID int NOT NULL PRIMARY KEY);
CREATE TABLE PackageHistory (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, PackageStatus int NOT NULL DEFAULT 1, CommissionPrice decimal(18,4) NOT NULL DEFAULT 0, CommissionPriceVAT decimal(18,4) NOT NULL DEFAULT 0);
