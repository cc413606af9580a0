DELIMITER //
-- ID 0 adds the pack; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateClaimPack(IN ID INT, IN PackType CHAR(1), IN ClaimIndex INT, IN CaseID INT, IN Comments VARCHAR(500), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblClaimPack (PackType, CaseID, ClaimIndex, Comments, LastUpdatedTime, LastUpdatedUser, AddedTime, AddedUser)
    VALUES (PackType, CaseID, IFNULL(ClaimIndex, 1), Comments, NOW(), UserID, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblClaimPack p SET p.PackType = PackType, p.CaseID = CaseID, p.ClaimIndex = IFNULL(ClaimIndex, 1), p.Comments = Comments,
      p.LastUpdatedTime = NOW(), p.LastUpdatedUser = UserID WHERE p.ID = ID;
    SET OutID = ID;
  END IF;
END //

-- The pack goes with its details, judgments and their details.
CREATE OR REPLACE PROCEDURE uspDeleteClaimPack(IN ID INT, IN UserID VARCHAR(50))
BEGIN
  DELETE d FROM tblClaimPackJudgmentDetail d JOIN tblClaimPackJudgment j ON j.ID = d.ClaimPackJudgmentID WHERE j.ClaimPackID = ID;
  DELETE j FROM tblClaimPackJudgment j WHERE j.ClaimPackID = ID;
  DELETE d FROM tblClaimPackDetail d WHERE d.ClaimPackID = ID;
  DELETE p FROM tblClaimPack p WHERE p.ID = ID;
END //

-- By ID, or (ID 0) by case, pack type and claim index.
CREATE OR REPLACE PROCEDURE uspReadClaimPack(IN ID INT, IN ClaimIndex INT, IN PackType CHAR(1), IN CaseID INT)
BEGIN
  SELECT p.ID, p.PackType, p.CaseID, p.ClaimIndex, p.Comments, p.LastUpdatedTime, p.LastUpdatedUser, p.AddedTime FROM tblClaimPack p
  WHERE (IFNULL(ID, 0) <> 0 AND p.ID = ID) OR (IFNULL(ID, 0) = 0 AND p.CaseID = CaseID AND p.PackType <=> PackType AND p.ClaimIndex = IFNULL(ClaimIndex, 1));
END //

CREATE OR REPLACE PROCEDURE uspUpdateClaimPackDetail(IN ID INT, IN ClaimPackID INT, IN ClaimType INT, IN ClaimSubType INT, IN GroundsForDefence VARCHAR(100),
  IN EvidenceFileName VARCHAR(100), IN Comments VARCHAR(500), IN GrossValue DECIMAL(19,4), IN VATValue DECIMAL(19,4), IN NetValue DECIMAL(19,4), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblClaimPackDetail (ClaimPackID, ClaimType, ClaimSubType, GroundsForDefence, EvidenceFileName, Comments, GrossValue, VATValue, NetValue, LastUpdatedTime, LastUpdatedUser)
    VALUES (ClaimPackID, ClaimType, ClaimSubType, GroundsForDefence, EvidenceFileName, Comments, GrossValue, VATValue, NetValue, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblClaimPackDetail d SET d.ClaimPackID = ClaimPackID, d.ClaimType = ClaimType, d.ClaimSubType = ClaimSubType, d.GroundsForDefence = GroundsForDefence,
      d.EvidenceFileName = EvidenceFileName, d.Comments = Comments, d.GrossValue = GrossValue, d.VATValue = VATValue, d.NetValue = NetValue,
      d.LastUpdatedTime = NOW(), d.LastUpdatedUser = UserID WHERE d.ID = ID;
    SET OutID = ID;
  END IF;
END //

-- A claimed item goes with the judgments' outcomes for it.
CREATE OR REPLACE PROCEDURE uspDeleteClaimPackDetail(IN ID INT)
BEGIN
  DELETE j FROM tblClaimPackJudgmentDetail j WHERE j.ClaimPackDetailsID = ID;
  DELETE d FROM tblClaimPackDetail d WHERE d.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspReadClaimPackDetails(IN ClaimPackID INT)
BEGIN
  SELECT d.ID, d.ClaimPackID, d.ClaimType, d.ClaimSubType, d.GroundsForDefence, d.EvidenceFileName, d.Comments, d.GrossValue, d.VATValue, d.NetValue,
    d.LastUpdatedTime, d.LastUpdatedUser, d.AddedTime FROM tblClaimPackDetail d WHERE d.ClaimPackID = ClaimPackID ORDER BY d.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetClaimPackJudgmentsForClaim(IN ClaimPackID INT)
BEGIN
  SELECT j.ID, j.JudgmentIndex, j.PaymentStatus FROM tblClaimPackJudgment j WHERE j.ClaimPackID = ClaimPackID ORDER BY j.JudgmentIndex;
END //

CREATE OR REPLACE PROCEDURE uspUpdateClaimPackJudgment(IN ID INT, IN ClaimPackID INT, IN JudgmentIndex INT, IN Comments VARCHAR(500), IN TypeOfJudgment VARCHAR(100),
  IN JudgmentGivenDate DATETIME, IN JudgmentSealedDate DATETIME, IN JudgmentSentToClientDate DATETIME, IN JudgeID VARCHAR(10), IN PaymentStatus CHAR(1),
  IN PaymentDueDate DATETIME, IN PaymentDate DATETIME, IN PaymentClientInformedDate DATETIME, IN PaymentComments VARCHAR(500), IN AppealDeadlineDate DATETIME,
  IN PayeeID VARCHAR(10), IN PayeeRef VARCHAR(50), IN PayeeContactID VARCHAR(10), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblClaimPackJudgment (ClaimPackID, JudgmentIndex) VALUES (ClaimPackID, IFNULL(JudgmentIndex, 1));
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblClaimPackJudgment j SET j.ClaimPackID = ClaimPackID, j.JudgmentIndex = IFNULL(JudgmentIndex, 1), j.Comments = Comments, j.TypeOfJudgment = TypeOfJudgment,
    j.JudgmentGivenDate = JudgmentGivenDate, j.JudgmentSealedDate = JudgmentSealedDate, j.JudgmentSentToClientDate = JudgmentSentToClientDate, j.JudgeID = JudgeID,
    j.PaymentStatus = PaymentStatus, j.PaymentDueDate = PaymentDueDate, j.PaymentDate = PaymentDate, j.PaymentClientInformedDate = PaymentClientInformedDate,
    j.PaymentComments = PaymentComments, j.AppealDeadlineDate = AppealDeadlineDate, j.PayeeID = PayeeID, j.PayeeRef = PayeeRef, j.PayeeContactID = PayeeContactID,
    j.LastUpdatedTime = NOW(), j.LastUpdatedUser = UserID
  WHERE j.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteClaimPackJudgment(IN ID INT, IN UserID VARCHAR(50))
BEGIN
  DELETE d FROM tblClaimPackJudgmentDetail d WHERE d.ClaimPackJudgmentID = ID;
  DELETE j FROM tblClaimPackJudgment j WHERE j.ID = ID;
END //

-- By ID, or (ID 0) by claim pack and judgment index.
CREATE OR REPLACE PROCEDURE uspReadClaimPackJudgment(IN ID INT, IN ClaimPackID INT, IN JudgmentIndex INT)
BEGIN
  SELECT j.ID, j.ClaimPackID, j.JudgmentIndex, j.Comments, j.TypeOfJudgment, j.JudgmentGivenDate, j.JudgmentSealedDate, j.JudgmentSentToClientDate, j.JudgeID,
    j.PaymentStatus, j.PaymentDueDate, j.PaymentDate, j.PaymentClientInformedDate, j.PaymentComments, j.AppealDeadlineDate, j.PayeeID, j.PayeeRef, j.PayeeContactID,
    j.LastUpdatedTime, j.LastUpdatedUser, j.AddedTime FROM tblClaimPackJudgment j
  WHERE (IFNULL(ID, 0) <> 0 AND j.ID = ID) OR (IFNULL(ID, 0) = 0 AND j.ClaimPackID = ClaimPackID AND j.JudgmentIndex = IFNULL(JudgmentIndex, 1));
END //

CREATE OR REPLACE PROCEDURE uspUpdateClaimPackJudgmentDetail(IN ID INT, IN ClaimPackJudgmentID INT, IN ClaimPackDetailsID INT, IN Outcome VARCHAR(100), IN Comments VARCHAR(500),
  IN GrossValue DECIMAL(19,4), IN VATValue DECIMAL(19,4), IN NetValue DECIMAL(19,4), IN ECResult VARCHAR(50), IN RMResult VARCHAR(50), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblClaimPackJudgmentDetail (ClaimPackJudgmentID) VALUES (ClaimPackJudgmentID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblClaimPackJudgmentDetail d SET d.ClaimPackJudgmentID = ClaimPackJudgmentID, d.ClaimPackDetailsID = NULLIF(ClaimPackDetailsID, 0), d.Outcome = Outcome,
    d.Comments = Comments, d.GrossValue = GrossValue, d.VATValue = VATValue, d.NetValue = NetValue, d.ECResult = ECResult, d.RMResult = RMResult,
    d.LastUpdatedTime = NOW(), d.LastUpdatedUser = UserID
  WHERE d.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteClaimPackJudgmentDetail(IN ID INT)
BEGIN
  DELETE d FROM tblClaimPackJudgmentDetail d WHERE d.ID = ID;
END //

-- The judgment's outcomes with what was claimed (Source 'J'), then each claimed item of its pack without an outcome yet (Source 'C', no ID).
CREATE OR REPLACE PROCEDURE uspReadClaimPackJudgmentDetails(IN ClaimPackJudgmentID INT)
BEGIN
  SELECT d.ID, d.ClaimPackJudgmentID, d.ClaimPackDetailsID, d.Outcome, d.Comments, d.GrossValue, d.VATValue, d.NetValue, d.ECResult, d.RMResult,
    d.LastUpdatedTime, d.LastUpdatedUser, c.ClaimType, c.ClaimSubType, c.GrossValue AS ClaimedGrossValue, c.VATValue AS ClaimedVATValue, c.NetValue AS ClaimedNetValue,
    d.AddedTime, 'J' AS Source
  FROM tblClaimPackJudgmentDetail d LEFT JOIN tblClaimPackDetail c ON c.ID = d.ClaimPackDetailsID WHERE d.ClaimPackJudgmentID = ClaimPackJudgmentID
  UNION ALL
  SELECT NULL, j.ID, c.ID, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, c.ClaimType, c.ClaimSubType, c.GrossValue, c.VATValue, c.NetValue, NULL, 'C'
  FROM tblClaimPackJudgment j JOIN tblClaimPackDetail c ON c.ClaimPackID = j.ClaimPackID
  WHERE j.ID = ClaimPackJudgmentID AND NOT EXISTS (SELECT 1 FROM tblClaimPackJudgmentDetail x WHERE x.ClaimPackJudgmentID = j.ID AND x.ClaimPackDetailsID = c.ID)
  ORDER BY ClaimPackDetailsID, ID;
END //

-- One pack per case: adds or replaces it.
CREATE OR REPLACE PROCEDURE uspAddCaseSettlementPack(IN CaseID INT, IN LossComments VARCHAR(500), IN OfferComments VARCHAR(500), IN InterimPaymentReceived DECIMAL(19,4),
  IN LossesOfferedToDate DECIMAL(19,4), IN CRUDeductions DECIMAL(19,4), IN NetValueOfferToDate DECIMAL(19,4), IN AgreementReached TINYINT(1), IN DateOfAgreement DATETIME,
  IN AgreedGrossAmount DECIMAL(19,4), IN AgreedNetAmount DECIMAL(19,4), IN DisbursementsAgreedAndPaid TINYINT(1), IN ClaimantFinalOffer DECIMAL(19,4),
  IN DefendantFinalOffer DECIMAL(19,4), IN Stage1CostsPaid TINYINT(1), IN Stage2CostsPaid TINYINT(1), IN S2InterimPaymentAmount DECIMAL(19,4),
  IN CRUBenefitsReceived DECIMAL(19,4), IN CRUBenefitsComments VARCHAR(500), IN UpToDateCRUCertificate TINYINT(1), IN CRUCertificateComments VARCHAR(500),
  IN CRUReference VARCHAR(20), IN CRUComments VARCHAR(500))
BEGIN
  REPLACE INTO tblCaseSettlementPack (CaseID, LossComments, OfferComments, InterimPaymentReceived, LossesOfferedToDate, CRUDeductions, NetValueOfferToDate,
    AgreementReached, DateOfAgreement, AgreedGrossAmount, AgreedNetAmount, DisbursementsAgreedAndPaid, ClaimantFinalOffer, DefendantFinalOffer, Stage1CostsPaid,
    Stage2CostsPaid, S2InterimPaymentAmount, CRUBenefitsReceived, CRUBenefitsComments, UpToDateCRUCertificate, CRUCertificateComments, CRUReference, CRUComments, LastUpdatedTime)
  VALUES (CaseID, LossComments, OfferComments, InterimPaymentReceived, LossesOfferedToDate, CRUDeductions, NetValueOfferToDate, AgreementReached, DateOfAgreement,
    AgreedGrossAmount, AgreedNetAmount, DisbursementsAgreedAndPaid, ClaimantFinalOffer, DefendantFinalOffer, Stage1CostsPaid, Stage2CostsPaid, S2InterimPaymentAmount,
    CRUBenefitsReceived, CRUBenefitsComments, UpToDateCRUCertificate, CRUCertificateComments, CRUReference, CRUComments, NOW());
END //

-- Column 4 is the stage 2 losses claimed to date (the case's loss rows of type 'C' after contribution).
CREATE OR REPLACE PROCEDURE uspRetrieveSettlementPack(IN CaseID INT)
BEGIN
  SELECT s.CaseID, s.LossComments, s.OfferComments, s.InterimPaymentReceived,
    (SELECT CAST(IFNULL(SUM(l.GrossValueAfterContrib), 0) AS DECIMAL(19,4)) FROM LossDetails l WHERE l.CaseID = s.CaseID AND l.PackID = 0 AND l.Type = 'C') AS LossesClaimedToDate,
    s.LossesOfferedToDate, s.CRUDeductions, s.NetValueOfferToDate, s.AgreementReached, s.DateOfAgreement, s.AgreedGrossAmount, s.AgreedNetAmount,
    s.DisbursementsAgreedAndPaid, s.ClaimantFinalOffer, s.DefendantFinalOffer, s.Stage1CostsPaid, s.Stage2CostsPaid, s.S2InterimPaymentAmount, s.CRUBenefitsReceived,
    s.CRUBenefitsComments, s.UpToDateCRUCertificate, s.CRUCertificateComments, s.CRUReference, s.CRUComments
  FROM tblCaseSettlementPack s WHERE s.CaseID = CaseID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCaseDisbursements(IN CaseID INT)
BEGIN
  DELETE d FROM tblCaseDisbursement d WHERE d.CaseID = CaseID;
END //

CREATE OR REPLACE PROCEDURE uspInsertCaseDisbursement(IN CaseID INT, IN DisbursementID VARCHAR(50), IN Disbursement VARCHAR(100), IN AmountClaimed DECIMAL(19,4),
  IN AmountPaid DECIMAL(19,4), IN ReasonNotPaid VARCHAR(250), IN Notes VARCHAR(500))
BEGIN
  INSERT INTO tblCaseDisbursement (CaseID, DisbursementID, Disbursement, AmountClaimed, AmountPaid, ReasonNotPaid, Notes)
  VALUES (CaseID, DisbursementID, Disbursement, AmountClaimed, AmountPaid, ReasonNotPaid, Notes);
END //

CREATE OR REPLACE PROCEDURE uspRetrieveCaseDisbursements(IN CaseID INT)
BEGIN
  SELECT d.ID, d.DisbursementID, d.Disbursement, d.AmountClaimed, d.AmountPaid, d.ReasonNotPaid, d.Notes FROM tblCaseDisbursement d WHERE d.CaseID = CaseID ORDER BY d.ID;
END //

-- Adds or replaces the case's pack PackID.
CREATE OR REPLACE PROCEDURE uspAddCaseInterimSettlementPack(IN CaseID INT, IN PackID INT, IN ReasonsForInterimPaymentRequest VARCHAR(500),
  IN ResponseToInterimPaymentRequest VARCHAR(500), IN DateOfRequest DATETIME, IN ValueOfInterimRequest DECIMAL(19,4), IN PaymentDecision VARCHAR(10), IN DateOfResponse DATETIME,
  IN ValueOfInterimPaymentAgreed DECIMAL(19,4), IN CRUDeductions DECIMAL(19,4), IN LossesOfferedToDate DECIMAL(19,4), IN NetValueOfOfferToDate DECIMAL(19,4),
  IN TotalHeadsOfNetDamages DECIMAL(19,4), IN CRUReference VARCHAR(20), IN CRUComments VARCHAR(500))
BEGIN
  REPLACE INTO tblCaseInterimSettlementPack (CaseID, PackID, ReasonsForInterimPaymentRequest, ResponseToInterimPaymentRequest, DateOfRequest, ValueOfInterimRequest,
    PaymentDecision, DateOfResponse, ValueOfInterimPaymentAgreed, CRUDeductions, LossesOfferedToDate, NetValueOfOfferToDate, TotalHeadsOfNetDamages, CRUReference, CRUComments, LastUpdatedTime)
  VALUES (CaseID, IFNULL(PackID, 0), ReasonsForInterimPaymentRequest, ResponseToInterimPaymentRequest, DateOfRequest, ValueOfInterimRequest, PaymentDecision, DateOfResponse,
    ValueOfInterimPaymentAgreed, CRUDeductions, LossesOfferedToDate, NetValueOfOfferToDate, TotalHeadsOfNetDamages, CRUReference, CRUComments, NOW());
END //

-- The pack goes with its interim losses ('I') and offers ('F').
CREATE OR REPLACE PROCEDURE uspDeleteCaseInterimSettlementPack(IN CaseID INT, IN PackID INT)
BEGIN
  DELETE l FROM LossDetails l WHERE l.CaseID = CaseID AND l.PackID = PackID AND l.Type IN ('I', 'F');
  DELETE p FROM tblCaseInterimSettlementPack p WHERE p.CaseID = CaseID AND p.PackID = PackID;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveInterimSettlementPack(IN CaseID INT, IN PackID INT)
BEGIN
  SELECT p.CaseID, p.PackID, p.ReasonsForInterimPaymentRequest, p.ResponseToInterimPaymentRequest, p.DateOfRequest, p.ValueOfInterimRequest, p.PaymentDecision,
    p.DateOfResponse, p.ValueOfInterimPaymentAgreed, p.CRUDeductions, p.LossesOfferedToDate, p.NetValueOfOfferToDate, p.TotalHeadsOfNetDamages, p.CRUReference, p.CRUComments
  FROM tblCaseInterimSettlementPack p WHERE p.CaseID = CaseID AND p.PackID = PackID;
END //

-- Adds or replaces the case's OIC pack of PackType (NULL kept as '').
CREATE OR REPLACE PROCEDURE uspAddOICClaimPack(IN PackType CHAR(1), IN CaseID INT, IN ClaimComments VARCHAR(500), IN OfferComments VARCHAR(500), IN OfferType1 VARCHAR(100),
  IN OfferType2 VARCHAR(100), IN InterimPaymentAmount DECIMAL(19,4), IN InterimPaymentDate DATETIME, IN InterimPaymentComments VARCHAR(500), IN UserID VARCHAR(50),
  IN CourtOtherClaims TINYINT(1), IN CourtProceedings TINYINT(1), IN CourtDecisions TINYINT(1), IN CourtComments VARCHAR(500), IN JudgementGivenDate DATETIME,
  IN JudgementSealedDate DATETIME, IN JudgementSentToClientDate DATETIME, IN PaymentDueDate DATETIME, IN PaymentDate DATETIME, IN AppealDeadlineDate DATETIME, IN Payee VARCHAR(50))
BEGIN
  REPLACE INTO tblOICClaimPack (CaseID, PackType, ClaimComments, OfferComments, OfferType1, OfferType2, InterimPaymentAmount, InterimPaymentDate, InterimPaymentComments,
    CourtOtherClaims, CourtProceedings, CourtDecisions, CourtComments, JudgementGivenDate, JudgementSealedDate, JudgementSentToClientDate, PaymentDueDate, PaymentDate,
    AppealDeadlineDate, Payee, LastUpdatedTime, LastUpdatedUser)
  VALUES (CaseID, IFNULL(PackType, ''), ClaimComments, OfferComments, OfferType1, OfferType2, InterimPaymentAmount, InterimPaymentDate, InterimPaymentComments,
    CourtOtherClaims, CourtProceedings, CourtDecisions, CourtComments, JudgementGivenDate, JudgementSealedDate, JudgementSentToClientDate, PaymentDueDate, PaymentDate,
    AppealDeadlineDate, Payee, NOW(), UserID);
END //

CREATE OR REPLACE PROCEDURE uspRetrieveOICClaimPack(IN PackType CHAR(1), IN CaseID INT)
BEGIN
  SELECT p.CaseID, NULLIF(p.PackType, '') AS PackType, p.ClaimComments, p.OfferComments, p.OfferType1, p.OfferType2, p.InterimPaymentAmount, p.InterimPaymentDate,
    p.InterimPaymentComments, p.CourtOtherClaims, p.CourtProceedings, p.CourtDecisions, p.CourtComments, p.JudgementGivenDate, p.JudgementSealedDate,
    p.JudgementSentToClientDate, p.PaymentDueDate, p.PaymentDate, p.AppealDeadlineDate, p.Payee
  FROM tblOICClaimPack p WHERE p.CaseID = CaseID AND p.PackType = IFNULL(PackType, '');
END //
DELIMITER ;
