-- Credit note amounts and their redemption against an invoice (RedeemAmount is negative).
CREATE TABLE IF NOT EXISTS tblCreditNoteDetail (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CreditNoteID INT NOT NULL, TranDate DATETIME NULL, TransAmount DECIMAL(19,4) NULL, TransReason VARCHAR(255) NULL,
  RedeemInvoiceNumber INT NULL, RedeemAmount DECIMAL(19,4) NULL, RedeemDate DATETIME NULL, KEY IX_tblCreditNoteDetail_Note (CreditNoteID)
);
