-- A case's (stage 2) settlement pack, one per case.
CREATE TABLE IF NOT EXISTS tblCaseSettlementPack (
  CaseID INT NOT NULL PRIMARY KEY, LossComments VARCHAR(500) NULL, OfferComments VARCHAR(500) NULL, InterimPaymentReceived DECIMAL(19,4) NULL,
  LossesOfferedToDate DECIMAL(19,4) NULL, CRUDeductions DECIMAL(19,4) NULL, NetValueOfferToDate DECIMAL(19,4) NULL, AgreementReached TINYINT(1) NULL,
  DateOfAgreement DATETIME NULL, AgreedGrossAmount DECIMAL(19,4) NULL, AgreedNetAmount DECIMAL(19,4) NULL, DisbursementsAgreedAndPaid TINYINT(1) NULL,
  ClaimantFinalOffer DECIMAL(19,4) NULL, DefendantFinalOffer DECIMAL(19,4) NULL, Stage1CostsPaid TINYINT(1) NULL, Stage2CostsPaid TINYINT(1) NULL,
  S2InterimPaymentAmount DECIMAL(19,4) NULL, CRUBenefitsReceived DECIMAL(19,4) NULL, CRUBenefitsComments VARCHAR(500) NULL, UpToDateCRUCertificate TINYINT(1) NULL,
  CRUCertificateComments VARCHAR(500) NULL, CRUReference VARCHAR(20) NULL, CRUComments VARCHAR(500) NULL, LastUpdatedTime DATETIME NULL
);
