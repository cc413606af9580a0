-- VAT returns; a locked return closes its period to edits (uspGetLockedDate).
CREATE TABLE IF NOT EXISTS tblVATReturn (
  ID INT AUTO_INCREMENT PRIMARY KEY, StartDate DATE NOT NULL, EndDate DATE NOT NULL, Locked TINYINT(1) NOT NULL DEFAULT 0,
  LockedTime DATETIME NULL, LockedUser VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  BranchID INT NULL, VATScheme VARCHAR(50) NULL, VATDueSales DECIMAL(19,4) NULL, VATDueAcquisitions DECIMAL(19,4) NULL, TotalVATDue DECIMAL(19,4) NULL,
  VATReclaimedCurrPeriod DECIMAL(19,4) NULL, NetVATDue DECIMAL(19,4) NULL, TotalValueSalesExVAT DECIMAL(19,4) NULL,
  TotalValuePurchasesExVAT DECIMAL(19,4) NULL, TotalValueGoodsSuppliedExVAT DECIMAL(19,4) NULL, TotalAcquisitionsExVAT DECIMAL(19,4) NULL,
  PaidDate DATETIME NULL, DueDate DATE NULL, OnlineStatus CHAR(1) NULL, PeriodKey CHAR(4) NULL, ReceivedDate DATETIME NULL,
  ReceiptID VARCHAR(36) NULL, ReceiptTimestamp VARCHAR(20) NULL, Notes VARCHAR(2000) NULL
);
