-- Tables read and written by InvClass, CCategory and CostClass.
CREATE TABLE Document (DocumentID int, ShopID int, DocumentTypeID int, DocumentYear int, DocumentMonth int,
  DocumentNumber int, DocumentDate datetime, InputBy int, UpdateBy int, ApproveBy int, DocumentStatus int,
  DocumentIDRef int, DocIDRefShopID int, ProductLevelID int, Remark varchar(255), InsertDate datetime,
  UpdateDate datetime, PRIMARY KEY (DocumentID, ShopID));
CREATE TABLE DocDetail (DocDetailID int, DocumentID int, ShopID int, ProductID int, ProductUnit int,
  ProductAmount decimal(18,4), ProductDiscount decimal(18,4), ProductTax decimal(18,4),
  ProductPricePerUnit decimal(18,4), ProductTaxType int, ProductTaxIn int, ProductDiscountAmount decimal(18,4),
  UnitName varchar(100), UnitSmallAmount decimal(18,4), UnitID int, ProductNetPrice decimal(18,4),
  PRIMARY KEY (DocDetailID, DocumentID, ShopID));
CREATE TABLE DocDetailTemp LIKE DocDetail;
CREATE TABLE DocumentType (DocumentTypeID int, ShopID int, LangID int, MovementInStock int,
  CalculateStandardProfitLoss int DEFAULT 0, PRIMARY KEY (DocumentTypeID, ShopID, LangID));
CREATE TABLE UnitSmall (UnitSmallID int PRIMARY KEY, UnitSmallName varchar(100));
CREATE TABLE UnitLarge (UnitLargeID int PRIMARY KEY, UnitLargeName varchar(100));
CREATE TABLE UnitRatio (UnitLargeID int, UnitSmallID int, UnitSmallRatio decimal(18,4),
  PRIMARY KEY (UnitLargeID, UnitSmallID));
CREATE TABLE MaterialGroup (MaterialGroupID int PRIMARY KEY, MaterialGroupCode varchar(50),
  MaterialGroupName varchar(100), Deleted int DEFAULT 0);
CREATE TABLE MaterialDept (MaterialDeptID int PRIMARY KEY, MaterialGroupID int, MaterialDeptCode varchar(50),
  MaterialDeptName varchar(100), Deleted int DEFAULT 0);
CREATE TABLE Materials (MaterialID int PRIMARY KEY, MaterialDeptID int, MaterialCode varchar(50),
  MaterialName varchar(100), UnitSmallID int, Deleted int DEFAULT 0);
CREATE TABLE MonthlyStockMaterial (MaterialID int, ShopID int, ProductLevelID int,
  PRIMARY KEY (MaterialID, ProductLevelID));
CREATE TABLE MaterialDocumentTypeUnitSetting (MaterialID int, DocumentTypeID int, UnitSmallID int,
  SelectUnitLargeID int, IsDefault int DEFAULT 0, PRIMARY KEY (MaterialID, DocumentTypeID, SelectUnitLargeID));
CREATE TABLE ProductLevel (ProductLevelID int PRIMARY KEY, ListMaterialSetByMonthlyStock int DEFAULT 0);
CREATE TABLE Property (HeadOrBranch int);
CREATE TABLE MaxDocumentID (ShopID int, IsDocumentOrBatch int, MaxDocumentID int,
  PRIMARY KEY (ShopID, IsDocumentOrBatch));
CREATE TABLE ErrorLog (ErrorTime datetime, ErrorMessage text);
