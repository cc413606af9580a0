-- Stock movements of a product (receipts, allocations, returns, adjustments) with their values.
CREATE TABLE IF NOT EXISTS tblProductAudit (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductCode VARCHAR(20) NOT NULL, BranchID INT NULL, MovementType VARCHAR(10) NULL,
  StockLevelAdjustment DECIMAL(18,4) NULL, OldStockLevel DECIMAL(18,4) NULL, NewStockLevel DECIMAL(18,4) NULL, Comments VARCHAR(254) NULL,
  ValueNET DECIMAL(19,4) NULL, ValueVAT DECIMAL(19,4) NULL, ValueGross DECIMAL(19,4) NULL, Quantity DECIMAL(18,4) NULL, Location VARCHAR(100) NULL,
  JobID INT NULL, ExpenseID INT NULL, UnitPrice DECIMAL(19,4) NULL, VATRate DECIMAL(9,4) NULL, ReturnNotReStocked TINYINT(1) NOT NULL DEFAULT 0,
  UserID VARCHAR(10) NULL, TimeStamp DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY IX_tblProductAudit_Product (ProductCode, BranchID), KEY IX_tblProductAudit_Job (JobID), KEY IX_tblProductAudit_Expense (ExpenseID)
);
