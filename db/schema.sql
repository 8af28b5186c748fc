-- The tables that StockReports reads, in their plainest working form.
CREATE TABLE Report_Product_List (ListID int PRIMARY KEY, ListName varchar(100), Ordering int);
CREATE TABLE ProductLevel (ProductLevelID int PRIMARY KEY, ProductLevelName varchar(100), CalculateCostType int NOT NULL DEFAULT 0);
CREATE TABLE DocumentType (DocumentTypeID int, ShopID int, LangID int, DocumentTypeName varchar(100),
  MovementInStock int, CalculateStandardProfitLoss tinyint, PRIMARY KEY (DocumentTypeID, ShopID, LangID));
CREATE TABLE DocumentTypeGroup (DocumentTypeGroupID int PRIMARY KEY, GroupHeader varchar(50), GroupName varchar(100),
  GroupProperty smallint, ActualCost tinyint, Ordering smallint);
CREATE TABLE DocumentTypeGroupValue (DocumentTypeGroupID int, DocumentTypeID int, PRIMARY KEY (DocumentTypeGroupID, DocumentTypeID));
CREATE TABLE Document (DocumentID int, ShopID int, DocumentTypeID int, ProductLevelID int, DocumentStatus int,
  DocumentDate date, DocumentMonth int, DocumentYear int, DocumentNumber int, VendorID int, VendorGroupID int,
  VendorShopID int, FromInvID int, InputBy int, ApproveBy int, PRIMARY KEY (DocumentID, ShopID));
CREATE TABLE DocDetail (DocumentID int, ShopID int, ProductID int, ProductUnit int, UnitSmallAmount decimal(18,4),
  ProductNetPrice decimal(18,4), KEY (DocumentID, ShopID));
CREATE TABLE Materials (MaterialID int PRIMARY KEY, MaterialCode varchar(20), MaterialName varchar(100),
  MaterialDeptID int, UnitSmallID int, Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE MaterialDept (MaterialDeptID int PRIMARY KEY, MaterialDeptCode varchar(20), MaterialGroupID int);
CREATE TABLE MaterialGroup (MaterialGroupID int PRIMARY KEY, MaterialGroupCode varchar(20));
CREATE TABLE UnitSmall (UnitSmallID int PRIMARY KEY, UnitSmallName varchar(50));
CREATE TABLE Vendors (VendorID int, VendorGroupID int, ShopID int, VendorName varchar(100), PRIMARY KEY (VendorID, VendorGroupID, ShopID));
CREATE TABLE Staffs (StaffID int PRIMARY KEY, StaffFirstName varchar(50), StaffLastName varchar(50));
CREATE TABLE Report_Material_Grouping (GroupingID int, SubGroupingID int, GroupingName varchar(100), MaterialDeptCode varchar(20),
  PRIMARY KEY (GroupingID, MaterialDeptCode));
CREATE TABLE HistoryGenData (GenDataID int, GenDataName varchar(50), GenMonth int, GenYear int, GenDateTime datetime, StartGenDateTime datetime);
