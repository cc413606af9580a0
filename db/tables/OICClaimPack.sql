-- A case's OIC claim pack per PackType ('' when none).
CREATE TABLE IF NOT EXISTS tblOICClaimPack (
  CaseID INT NOT NULL, PackType CHAR(1) NOT NULL DEFAULT '', ClaimComments VARCHAR(500) NULL, OfferComments VARCHAR(500) NULL, OfferType1 VARCHAR(100) NULL,
  OfferType2 VARCHAR(100) NULL, InterimPaymentAmount DECIMAL(19,4) NULL, InterimPaymentDate DATETIME NULL, InterimPaymentComments VARCHAR(500) NULL,
  CourtOtherClaims TINYINT(1) NULL, CourtProceedings TINYINT(1) NULL, CourtDecisions TINYINT(1) NULL, CourtComments VARCHAR(500) NULL,
  JudgementGivenDate DATETIME NULL, JudgementSealedDate DATETIME NULL, JudgementSentToClientDate DATETIME NULL, PaymentDueDate DATETIME NULL,
  PaymentDate DATETIME NULL, AppealDeadlineDate DATETIME NULL, Payee VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  PRIMARY KEY (CaseID, PackType)
);
