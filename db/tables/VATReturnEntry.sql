-- The income and expense entries a VAT return was generated from (RecordType Income/Expense), for the VAT audit.
CREATE TABLE IF NOT EXISTS tblVATReturnEntry (
  VATReturnID INT NOT NULL, RecordType VARCHAR(10) NOT NULL, RecordID INT NOT NULL, ValueNet DECIMAL(19,4) NOT NULL DEFAULT 0,
  ValueVAT DECIMAL(19,4) NOT NULL DEFAULT 0, PRIMARY KEY (VATReturnID, RecordType, RecordID)
);
