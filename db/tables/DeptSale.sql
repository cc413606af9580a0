-- Department sales of a branch per day (EPOS or weekly summary); Adjustment is the manual correction to the net value.
CREATE TABLE IF NOT EXISTS tblDeptSale (
  ID INT AUTO_INCREMENT PRIMARY KEY, BranchID INT NOT NULL, SaleDate DATE NOT NULL, DeptName VARCHAR(50) NOT NULL DEFAULT '',
  ValueNet DECIMAL(19,4) NOT NULL DEFAULT 0, ValueVAT DECIMAL(19,4) NOT NULL DEFAULT 0, ValueGross DECIMAL(19,4) NOT NULL DEFAULT 0,
  Adjustment DECIMAL(19,4) NOT NULL DEFAULT 0, ISOCurrencyCode CHAR(3) NULL, LastUpdatedTime DATETIME NULL,
  UNIQUE KEY UX_tblDeptSale (BranchID, SaleDate, DeptName)
);
