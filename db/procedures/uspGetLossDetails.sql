-- One loss list (Type) of a case and pack, in LossDetails' field order.
DROP PROCEDURE IF EXISTS uspGetLossDetails;
DELIMITER //
CREATE PROCEDURE uspGetLossDetails(IN CaseID INT, IN PackID INT, IN Type CHAR(1))
BEGIN
  SELECT l.ID, l.Type, l.LossType, l.EvidenceFilename, l.GrossValue, l.PercContribNegDeductions, l.GrossValueAfterContrib, l.Comments,
         l.InterimPaymentRequestDate, l.DocumentStatus, l.Agreed, l.AmountInDispute, l.PercInterestRate, l.Interest, l.VATValue, l.Instructions,
         l.LossSubType, l.TariffType, l.InjuryDuration, l.ExcepCircUplift, l.ExcepCircUpliftPercent, l.ExcepCircUpliftReason, l.LossOngoing,
         l.EvidenceAvailable, l.ECResult, l.RMResult
    FROM LossDetails l
    WHERE l.CaseID = CaseID AND l.PackID = PackID AND l.Type = Type
    ORDER BY l.ID;
END //
DELIMITER ;
