-- The tables that StReports and its helper classes read. The server runs with lower_case_table_names=1.

CREATE TABLE OrderTransaction (TransactionID int, ComputerID int, CloseComputerID int, SessionID int, ShopID int, DocType int, SaleDate date, TransactionStatusID int, ReceiptID int, ReceiptMonth int, ReceiptYear int, PaidStaffID int, PaidTime datetime, NoCustomer smallint NOT NULL DEFAULT 0, ServiceCharge decimal(18,4) NOT NULL DEFAULT 0, ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT 0, TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE OrderDetail (TransactionID int, ComputerID int, OrderDetailID int, ProductID int, OtherFoodName varchar(100), ProductSetType int, OrderStatusID int, Amount decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE OrderDiscountDetail (TransactionID int, ComputerID int, OrderDetailID int, TotalRetailPrice decimal(18,4) NOT NULL DEFAULT 0, SalePrice decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE Products (ProductID int, ProductCode varchar(50), ProductName varchar(100), ProductDeptID int);
CREATE TABLE ProductDept (ProductDeptID int, ProductGroupID int, ProductDeptCode varchar(50), ProductDeptName varchar(100));
CREATE TABLE ProductGroup (ProductGroupID int, ProductGroupCode varchar(50), ProductGroupName varchar(100));
CREATE TABLE PayDetail (TransactionID int, ComputerID int, PayTypeID int, CreditCardType int, CreditCardNo varchar(50), ExpireMonth int, ExpireYear int, Amount decimal(18,4) NOT NULL DEFAULT 0, PrepaidDiscountPercent decimal(18,4) NOT NULL DEFAULT 0, PaymentVAT decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE PayType (TypeID int, PayType varchar(50), IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint);
CREATE TABLE CreditCardType (CCTypeID int, CreditCardType varchar(50));
CREATE TABLE PayByCreditMoney (ShopID int, PayTypeID int, PayDate date, CreditMoneyStatusID int, PayAmount decimal(18,4) NOT NULL DEFAULT 0, PaymentVAT decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE Staffs (StaffID int, StaffCode varchar(50), StaffFirstName varchar(50), StaffLastName varchar(50));
CREATE TABLE Property (PropertyID int, FrontSystemType int);
CREATE TABLE ProductLevel (ProductLevelID int, DisplayReceiptVATableType int);
CREATE TABLE ProgramPropertyValue (ProgramTypeID int, PropertyID int, KeyID int, PropertyValue int);

CREATE TABLE DocumentType (DocumentTypeID int, ShopID int, ComputerID int, LangID int, DocumentTypeName varchar(100), DocumentTypeHeader varchar(20), MovementInStock int NOT NULL DEFAULT 0, CalculateStandardProfitLoss tinyint);
CREATE TABLE DocumentTypeGroup (DocumentTypeGroupID int, GroupHeader varchar(50), Ordering int, ActualCost tinyint, UseAvgCost tinyint);
CREATE TABLE DocumentTypeGroupValue (DocumentTypeGroupID int, DocumentTypeID int);
CREATE TABLE Document (DocumentID int, ShopID int, ProductLevelID int, DocumentTypeID int, DocumentStatus int, DocumentDate date, DocumentMonth int, DocumentYear int, DocumentNumber int, InvoiceRef varchar(50), VendorID int, VendorGroupID int, VendorShopID int, InputBy int, ApproveBy int, InsertDate datetime, ApproveDate datetime, FromTemplateID int, FromTemplateShopID int);
CREATE TABLE DocDetail (DocumentID int, ShopID int, ProductID int, ProductUnit int, UnitSmallAmount decimal(18,4) NOT NULL DEFAULT 0, ProductNetPrice decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE DocumentTemplate (TemplateID int, TemplateShopID int, TemplateCode varchar(50));
CREATE TABLE Vendors (VendorID int, VendorGroupID int, ShopID int, VendorName varchar(100));
CREATE TABLE Materials (MaterialID int, MaterialCode varchar(50), MaterialName varchar(100), MaterialDeptID int, UnitSmallID int);
CREATE TABLE MaterialDept (MaterialDeptID int, MaterialGroupID int, MaterialDeptCode varchar(50));
CREATE TABLE MaterialGroup (MaterialGroupID int, MaterialGroupCode varchar(50), MaterialGroupName varchar(100));
CREATE TABLE UnitSmall (UnitSmallID int, UnitSmallName varchar(50));
