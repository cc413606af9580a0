-- Disbursements of a case's settlement pack; DisbursementID is the line number.
CREATE TABLE IF NOT EXISTS tblCaseDisbursement (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, DisbursementID VARCHAR(50) NULL, Disbursement VARCHAR(100) NULL, AmountClaimed DECIMAL(19,4) NULL,
  AmountPaid DECIMAL(19,4) NULL, ReasonNotPaid VARCHAR(250) NULL, Notes VARCHAR(500) NULL, KEY IX_CaseDisbursement (CaseID)
);
