-- Products (stock and service items); CategoryID/SubCategoryID are parameter codes 10036/10037.
CREATE TABLE IF NOT EXISTS tblProduct (
  ProductCode VARCHAR(20) NOT NULL PRIMARY KEY, Size VARCHAR(20) NULL, ShortDescription VARCHAR(30) NULL, LongDescription VARCHAR(254) NULL,
  Thumbnail LONGBLOB NULL, Image LONGBLOB NULL, CategoryID VARCHAR(10) NULL, SubCategoryID VARCHAR(10) NULL, Status VARCHAR(10) NULL,
  Manufacturer VARCHAR(25) NULL, ReOrderLevel DECIMAL(18,4) NULL, VATRateType VARCHAR(10) NULL, Chargeable TINYINT(1) NULL,
  LastUpdatedUser VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL, StockItem TINYINT(1) NULL, WeightInGrams DECIMAL(7,2) NULL,
  DimensionWidthInMM DECIMAL(7,2) NULL, DimensionHeightInMM DECIMAL(7,2) NULL, DimensionDepthInMM DECIMAL(7,2) NULL, BarcodeNumber VARCHAR(40) NULL,
  Notes VARCHAR(2048) NULL, AlternativeID VARCHAR(20) NULL,
  KEY IX_tblProduct_Category (CategoryID, SubCategoryID)
);
