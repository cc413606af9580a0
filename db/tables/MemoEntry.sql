-- Memo entries: a branch's daily or weekly figures by type (till takings, payouts, dispensing counts, P&L and balance sheet manual entries).
CREATE TABLE IF NOT EXISTS tblMemoEntry (
  ID INT AUTO_INCREMENT PRIMARY KEY, BranchID INT NOT NULL, TypeOfEntry VARCHAR(10) NOT NULL, EntryDate DATE NOT NULL,
  NetAmount DECIMAL(19,4) NOT NULL DEFAULT 0, VATAmount DECIMAL(19,4) NOT NULL DEFAULT 0, GrossAmount DECIMAL(19,4) NOT NULL DEFAULT 0,
  Description VARCHAR(255) NULL, LastUpdated DATETIME NULL, UserID VARCHAR(10) NULL, ISOCurrencyCode CHAR(3) NULL, BaseISOCurrencyCode CHAR(3) NULL,
  BaseCurrencyNetAmount DECIMAL(19,4) NULL, BaseCurrencyVATAmount DECIMAL(19,4) NULL, BaseCurrencyGrossAmount DECIMAL(19,4) NULL,
  OrgID VARCHAR(10) NULL, DebitTransaction TINYINT(1) NOT NULL DEFAULT 0,
  UNIQUE KEY UX_tblMemoEntry (BranchID, TypeOfEntry, EntryDate)
);
