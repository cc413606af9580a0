-- Product lines of an expense (stock received on a purchase invoice).
CREATE TABLE IF NOT EXISTS tblExpenseProduct (
  ID INT AUTO_INCREMENT PRIMARY KEY, ExpenseID INT NULL, ProductCode VARCHAR(20) NULL, UnitPrice DECIMAL(19,4) NOT NULL DEFAULT 0,
  Quantity DECIMAL(18,4) NOT NULL DEFAULT 0, ValueNET DECIMAL(19,4) NOT NULL DEFAULT 0, ValueVAT DECIMAL(19,4) NOT NULL DEFAULT 0,
  ValueGross DECIMAL(19,4) NOT NULL DEFAULT 0, TaxIncludedInSellingPrice TINYINT(1) NULL, Comments VARCHAR(254) NULL, Location VARCHAR(100) NULL,
  VATRate DECIMAL(9,4) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, ProductSupplierID INT NULL,
  KEY IX_tblExpenseProduct_Expense (ExpenseID)
);
