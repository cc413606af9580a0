-- Adds (ID 0) or updates one loss row; OutID returns its ID.
DROP PROCEDURE IF EXISTS uspUpdateLossDetails;
DELIMITER //
CREATE PROCEDURE uspUpdateLossDetails(IN ID INT, IN CaseID INT, IN PackID INT, IN Type CHAR(1), IN LossType INT, IN EvidenceFilename VARCHAR(500),
  IN GrossValue DECIMAL(19,4), IN PercContribNegDeductions DECIMAL(9,4), IN GrossValueAfterContrib DECIMAL(19,4), IN Comments TEXT,
  IN InterimPaymentRequestDate DATETIME, IN DocumentStatus VARCHAR(10), IN Agreed TINYINT(1), IN AmountInDispute DECIMAL(19,4),
  IN PercInterestRate DECIMAL(9,4), IN Interest DECIMAL(19,4), IN VATValue DECIMAL(19,4), IN Instructions TEXT, IN LossSubType INT,
  IN TariffType SMALLINT, IN InjuryDuration SMALLINT, IN ExcepCircUplift TINYINT(1), IN ExcepCircUpliftPercent SMALLINT,
  IN ExcepCircUpliftReason VARCHAR(500), IN LossOngoing TINYINT(1), IN EvidenceAvailable CHAR(1), IN ECResult VARCHAR(50), IN RMResult VARCHAR(50),
  IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO LossDetails (CaseID, PackID, Type, LossType, EvidenceFilename, GrossValue, PercContribNegDeductions, GrossValueAfterContrib, Comments,
      InterimPaymentRequestDate, DocumentStatus, Agreed, AmountInDispute, PercInterestRate, Interest, VATValue, Instructions, LossSubType, TariffType,
      InjuryDuration, ExcepCircUplift, ExcepCircUpliftPercent, ExcepCircUpliftReason, LossOngoing, EvidenceAvailable, ECResult, RMResult,
      LastUpdatedUser, LastUpdatedTime)
    VALUES (CaseID, IFNULL(PackID, 0), Type, LossType, EvidenceFilename, GrossValue, PercContribNegDeductions, GrossValueAfterContrib, Comments,
      InterimPaymentRequestDate, DocumentStatus, Agreed, AmountInDispute, PercInterestRate, Interest, VATValue, Instructions, LossSubType, TariffType,
      InjuryDuration, ExcepCircUplift, ExcepCircUpliftPercent, ExcepCircUpliftReason, LossOngoing, EvidenceAvailable, ECResult, RMResult,
      UserID, NOW());
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE LossDetails l SET l.CaseID = CaseID, l.PackID = IFNULL(PackID, 0), l.Type = Type, l.LossType = LossType, l.EvidenceFilename = EvidenceFilename,
      l.GrossValue = GrossValue, l.PercContribNegDeductions = PercContribNegDeductions, l.GrossValueAfterContrib = GrossValueAfterContrib,
      l.Comments = Comments, l.InterimPaymentRequestDate = InterimPaymentRequestDate, l.DocumentStatus = DocumentStatus, l.Agreed = Agreed,
      l.AmountInDispute = AmountInDispute, l.PercInterestRate = PercInterestRate, l.Interest = Interest, l.VATValue = VATValue,
      l.Instructions = Instructions, l.LossSubType = LossSubType, l.TariffType = TariffType, l.InjuryDuration = InjuryDuration,
      l.ExcepCircUplift = ExcepCircUplift, l.ExcepCircUpliftPercent = ExcepCircUpliftPercent, l.ExcepCircUpliftReason = ExcepCircUpliftReason,
      l.LossOngoing = LossOngoing, l.EvidenceAvailable = EvidenceAvailable, l.ECResult = ECResult, l.RMResult = RMResult,
      l.LastUpdatedUser = UserID, l.LastUpdatedTime = NOW()
      WHERE l.ID = ID;
    SET OutID = ID;
  END IF;
END //
DELIMITER ;
