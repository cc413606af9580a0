-- Stock held of a product at a branch location; LocationPriority orders the locations stock is taken from.
CREATE TABLE IF NOT EXISTS tblProductStockLevel (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, BranchID INT NOT NULL, ProductCode VARCHAR(20) NOT NULL, LocationPriority INT NOT NULL DEFAULT 0,
  Location VARCHAR(100) NULL, StockLevel DECIMAL(18,4) NOT NULL DEFAULT 0, LastUpdatedUser VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL,
  KEY IX_tblProductStockLevel (ProductCode, BranchID, LocationPriority)
);
