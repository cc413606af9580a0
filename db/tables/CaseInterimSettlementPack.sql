-- A case's interim settlement (payment request) packs, numbered by PackID.
CREATE TABLE IF NOT EXISTS tblCaseInterimSettlementPack (
  CaseID INT NOT NULL, PackID INT NOT NULL, ReasonsForInterimPaymentRequest VARCHAR(500) NULL, ResponseToInterimPaymentRequest VARCHAR(500) NULL,
  DateOfRequest DATETIME NULL, ValueOfInterimRequest DECIMAL(19,4) NULL, PaymentDecision VARCHAR(10) NULL, DateOfResponse DATETIME NULL,
  ValueOfInterimPaymentAgreed DECIMAL(19,4) NULL, CRUDeductions DECIMAL(19,4) NULL, LossesOfferedToDate DECIMAL(19,4) NULL, NetValueOfOfferToDate DECIMAL(19,4) NULL,
  TotalHeadsOfNetDamages DECIMAL(19,4) NULL, CRUReference VARCHAR(20) NULL, CRUComments VARCHAR(500) NULL, LastUpdatedTime DATETIME NULL, PRIMARY KEY (CaseID, PackID)
);
