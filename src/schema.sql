-- Tables read by MemberHistorySQL, with the columns its queries name.
CREATE TABLE Members (MemberID INT PRIMARY KEY, MemberGroupID INT);
CREATE TABLE PromotionPriceGroup (PriceGroupID INT PRIMARY KEY, PromotionPriceName VARCHAR(100), PromotionDescription VARCHAR(255),
  PriceFromDate DATE, PriceToDate DATE, Activated TINYINT, Deleted TINYINT, GolfPromo TINYINT, TypeID INT);
CREATE TABLE PromotionLink (LinkID INT, PriceGroupID INT);
CREATE TABLE UserDefineDataGroup (UDDGID INT PRIMARY KEY, UDDGName VARCHAR(100), UDDGOrder INT, Deleted TINYINT);
CREATE TABLE UserDefineData (UDDID INT PRIMARY KEY, UDDGID INT, UDDName VARCHAR(100), UDDTypeID INT, UDDPropID INT,
  Deleted TINYINT, DisplayAtFront TINYINT);
CREATE TABLE UserDefineOption (UDDID INT, OptionID INT, OptionName VARCHAR(100));
CREATE TABLE UserDefineValue (UDDID INT, OptionID INT, MemberOrStaff INT, MemberStaffID INT, UDVText VARCHAR(255),
  UDVValue DECIMAL(18,4), UDVDate DATE);
CREATE TABLE Products (ProductID INT PRIMARY KEY, ProductCode VARCHAR(50), ProductName VARCHAR(100), ProductDeptID INT, ProductSet INT);
CREATE TABLE ProductDept (ProductDeptID INT PRIMARY KEY, ProductGroupID INT);
CREATE TABLE ProductGroup (ProductGroupID INT PRIMARY KEY);
CREATE TABLE ProductLevel (ProductLevelID INT PRIMARY KEY, ProductLevelName VARCHAR(100));
CREATE TABLE MemberTopSaleProduct (MemberID INT, ProductCode VARCHAR(50), SaleAmount DECIMAL(18,4));
CREATE TABLE MemberSaleHistory (MemberID INT, SaleDate DATE, VisitTime DATETIME, SalePrice DECIMAL(18,4), ShopName VARCHAR(100));
CREATE TABLE OrderTransaction (TransactionID INT, ComputerID INT, ShopID INT, TransactionStatusID INT, MemberDiscountID INT,
  SaleDate DATE, PaidTime DATETIME, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderDetail (OrderDetailID INT, TransactionID INT, ComputerID INT, ProductID INT, Amount DECIMAL(18,4), OrderStatusID INT,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID));
CREATE TABLE OrderDiscountDetail (OrderDetailID INT, TransactionID INT, ComputerID INT, SalePrice DECIMAL(18,4));
