DELIMITER //
-- ID 0 adds the stage and gives it the listed time entries (TransactionIDsToUpdate, tblBilling IDs; 0 = none); ActualValue is the work before any cap (costs, travel, waiting).
CREATE OR REPLACE PROCEDURE uspUpdateLAACaseBillingStage(IN ID INT, IN CaseID INT, IN Type VARCHAR(20), IN FeeEarner VARCHAR(20), IN BillingStage VARCHAR(20),
  IN BilledBatchNumber INT, IN BilledDate DATETIME, IN ConcludedDate DATETIME, IN OutcomeCode VARCHAR(10), IN SubmissionMonth DATETIME,
  IN ClaimedValueNET DECIMAL(19,4), IN ClaimedValueVAT DECIMAL(19,4), IN ClaimedValueGross DECIMAL(19,4), IN CostsValueNET DECIMAL(19,4), IN CostsValueVAT DECIMAL(19,4),
  IN CostsValueGross DECIMAL(19,4), IN DisbursementsNet DECIMAL(19,4), IN DisbursementsVAT DECIMAL(19,4), IN DisbursementsGross DECIMAL(19,4),
  IN TravelNet DECIMAL(19,4), IN TravelVAT DECIMAL(19,4), IN TravelGross DECIMAL(19,4), IN WaitingNet DECIMAL(19,4), IN WaitingVAT DECIMAL(19,4), IN WaitingGross DECIMAL(19,4),
  IN ClaimCode VARCHAR(10), IN OffenceCode INT, IN DutySolicitor TINYINT(1), IN YouthCourt TINYINT(1), IN NoOfSuspectsOrDefendants INT, IN StandardFeeCategory VARCHAR(20),
  IN RepresentationOrderDate DATETIME, IN NoOfAttendances INT, IN VATIndicator TINYINT(1), IN UserID VARCHAR(50), IN LockUser VARCHAR(50),
  IN ThresholdNet DECIMAL(19,4), IN ThresholdExceeded TINYINT(1), IN CoreCosts DECIMAL(19,4), OUT Identity INT, IN TransactionIDsToUpdate TEXT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO LAACaseBillingStage (CaseID, DateAdded) VALUES (CaseID, NOW());
    SET Identity = LAST_INSERT_ID();
    UPDATE tblBilling b SET b.BillingStageID = Identity WHERE b.ID <> 0 AND FIND_IN_SET(b.ID, TransactionIDsToUpdate);
  ELSE
    SET Identity = ID;
  END IF;
  UPDATE LAACaseBillingStage s SET s.CaseID = CaseID, s.Type = Type, s.FeeEarner = FeeEarner, s.BillingStage = BillingStage, s.BilledBatchNumber = NULLIF(BilledBatchNumber, 0),
    s.BilledDate = BilledDate, s.ConcludedDate = ConcludedDate, s.OutcomeCode = OutcomeCode, s.SubmissionMonth = SubmissionMonth, s.ClaimedValueNET = ClaimedValueNET,
    s.ClaimedValueVAT = ClaimedValueVAT, s.ClaimedValueGross = ClaimedValueGross, s.CostsValueNET = CostsValueNET, s.CostsValueVAT = CostsValueVAT,
    s.CostsValueGross = CostsValueGross, s.DisbursementsNet = DisbursementsNet, s.DisbursementsVAT = DisbursementsVAT, s.DisbursementsGross = DisbursementsGross,
    s.TravelNet = TravelNet, s.TravelVAT = TravelVAT, s.TravelGross = TravelGross, s.WaitingNet = WaitingNet, s.WaitingVAT = WaitingVAT, s.WaitingGross = WaitingGross,
    s.ClaimCode = ClaimCode, s.OffenceCode = OffenceCode, s.DutySolicitor = DutySolicitor, s.YouthCourt = YouthCourt, s.NoOfSuspectsOrDefendants = NoOfSuspectsOrDefendants,
    s.StandardFeeCategory = StandardFeeCategory, s.RepresentationOrderDate = RepresentationOrderDate, s.NoOfAttendances = NoOfAttendances, s.VATIndicator = VATIndicator,
    s.LastUpdatedTime = NOW(), s.LastUpdatedUser = UserID, s.LockUser = LockUser, s.ThresholdNet = ThresholdNet, s.ThresholdExceeded = ThresholdExceeded, s.CoreCosts = CoreCosts,
    s.ActualValueNet = IFNULL(CostsValueNET, 0) + IFNULL(TravelNet, 0) + IFNULL(WaitingNet, 0),
    s.ActualValueVAT = IFNULL(CostsValueVAT, 0) + IFNULL(TravelVAT, 0) + IFNULL(WaitingVAT, 0),
    s.ActualValueGross = IFNULL(CostsValueGross, 0) + IFNULL(TravelGross, 0) + IFNULL(WaitingGross, 0)
  WHERE s.ID = Identity;
END //

CREATE OR REPLACE PROCEDURE uspReadLAACaseBillingStage(IN ID INT)
BEGIN
  SELECT s.ID, s.CaseID, s.Type, s.DateAdded, s.FeeEarner, s.BillingStage, s.BilledBatchNumber, s.BilledDate, s.ConcludedDate, s.OutcomeCode, s.SubmissionMonth,
    s.ClaimedValueNET, s.ClaimedValueVAT, s.ClaimedValueGross, s.CostsValueNET, s.CostsValueVAT, s.CostsValueGross, s.DisbursementsNet, s.DisbursementsVAT,
    s.DisbursementsGross, s.TravelNet, s.TravelVAT, s.TravelGross, s.WaitingNet, s.WaitingVAT, s.WaitingGross, s.ClaimCode, s.OffenceCode, s.DutySolicitor, s.YouthCourt,
    s.NoOfSuspectsOrDefendants, s.StandardFeeCategory, s.RepresentationOrderDate, s.NoOfAttendances, s.VATIndicator, s.LastUpdatedTime, s.LastUpdatedUser, s.LockUser,
    s.ActualValueNet, s.ActualValueVAT, s.ActualValueGross, s.ThresholdExceeded, s.ThresholdNet, s.CoreCosts
  FROM LAACaseBillingStage s WHERE s.ID = ID;
END //

-- Stages of a case or a batch (NULL: all), unbilled only unless IncludeBilled or a batch is asked for; ClaimCode narrows.
-- The dummy row (ID 0, BillingStage 'Current', case asked for) sums the case's chargeable time entries no stage claims yet, by kind of work.
CREATE OR REPLACE PROCEDURE uspReadLAACaseBillingStages(IN IncludeCurrentDummyRow TINYINT(1), IN IncludeBilled TINYINT(1), IN CaseID INT, IN BilledBatchNumber INT, IN ClaimCode VARCHAR(10))
BEGIN
  SELECT * FROM (
    SELECT 0 AS ID, CaseID AS CaseID, NULL AS Type, NOW() AS DateAdded, NULL AS FeeEarner, 'Current' AS BillingStage, NULL AS BilledBatchNumber, NULL AS BilledDate,
      NULL AS ConcludedDate, NULL AS OutcomeCode, NULL AS SubmissionMonth, NULL AS ClaimedValueNET, NULL AS ClaimedValueVAT, NULL AS ClaimedValueGross,
      CAST(IFNULL(SUM(CASE WHEN w.Kind = 'C' THEN w.Cost END), 0) AS DECIMAL(19,4)) AS CostsValueNET, NULL AS CostsValueVAT, NULL AS CostsValueGross,
      CAST(IFNULL(SUM(CASE WHEN w.Kind = 'D' THEN w.Cost END), 0) AS DECIMAL(19,4)) AS DisbursementsNet, NULL AS DisbursementsVAT, NULL AS DisbursementsGross,
      CAST(IFNULL(SUM(CASE WHEN w.Kind = 'T' THEN w.Cost END), 0) AS DECIMAL(19,4)) AS TravelNet, NULL AS TravelVAT, NULL AS TravelGross,
      CAST(IFNULL(SUM(CASE WHEN w.Kind = 'W' THEN w.Cost END), 0) AS DECIMAL(19,4)) AS WaitingNet, NULL AS WaitingVAT, NULL AS WaitingGross,
      NULL AS ClaimCode, NULL AS OffenceCode, NULL AS DutySolicitor, NULL AS YouthCourt, NULL AS NoOfSuspectsOrDefendants, NULL AS StandardFeeCategory,
      NULL AS RepresentationOrderDate, NULL AS NoOfAttendances, NULL AS VATIndicator, NULL AS LastUpdatedTime, NULL AS LastUpdatedUser, NULL AS LockUser,
      NULL AS ActualValueNet, NULL AS ActualValueVAT, NULL AS ActualValueGross, NULL AS ThresholdExceeded, NULL AS ThresholdNet,
      CAST(IFNULL(SUM(CASE WHEN w.Kind = 'C' THEN w.Cost END), 0) AS DECIMAL(19,4)) AS CoreCosts
    FROM (SELECT b.Cost, CASE WHEN b.TypeOfWork = 'Travel' THEN 'T' WHEN b.TypeOfWork = 'Waiting' THEN 'W'
            WHEN b.TypeOfWork IN ('Travel Disbursement', 'Disbursement', 'Mileage') THEN 'D' ELSE 'C' END AS Kind
          FROM tblBilling b WHERE b.CaseID = CaseID AND b.BillingStageID IS NULL AND IFNULL(b.NonChargeable, 0) = 0) w
    HAVING IFNULL(IncludeCurrentDummyRow, 0) = 1 AND CaseID IS NOT NULL
    UNION ALL
    SELECT s.ID, s.CaseID, s.Type, s.DateAdded, s.FeeEarner, s.BillingStage, s.BilledBatchNumber, s.BilledDate, s.ConcludedDate, s.OutcomeCode, s.SubmissionMonth,
      s.ClaimedValueNET, s.ClaimedValueVAT, s.ClaimedValueGross, s.CostsValueNET, s.CostsValueVAT, s.CostsValueGross, s.DisbursementsNet, s.DisbursementsVAT,
      s.DisbursementsGross, s.TravelNet, s.TravelVAT, s.TravelGross, s.WaitingNet, s.WaitingVAT, s.WaitingGross, s.ClaimCode, s.OffenceCode, s.DutySolicitor, s.YouthCourt,
      s.NoOfSuspectsOrDefendants, s.StandardFeeCategory, s.RepresentationOrderDate, s.NoOfAttendances, s.VATIndicator, s.LastUpdatedTime, s.LastUpdatedUser, s.LockUser,
      s.ActualValueNet, s.ActualValueVAT, s.ActualValueGross, s.ThresholdExceeded, s.ThresholdNet, s.CoreCosts
    FROM LAACaseBillingStage s
    WHERE (CaseID IS NULL OR s.CaseID = CaseID) AND (BilledBatchNumber IS NULL OR s.BilledBatchNumber = BilledBatchNumber) AND (ClaimCode IS NULL OR s.ClaimCode = ClaimCode)
      AND (IFNULL(IncludeBilled, 0) = 1 OR BilledBatchNumber IS NOT NULL OR s.BilledBatchNumber IS NULL)
  ) r ORDER BY r.ID <> 0, r.DateAdded, r.ID;
END //

-- The stage's time entries are freed for another stage; its CRM7 details go with it.
CREATE OR REPLACE PROCEDURE uspDeleteLAACaseBillingStage(IN ID INT)
BEGIN
  UPDATE tblBilling b SET b.BillingStageID = NULL WHERE b.BillingStageID = ID;
  DELETE c FROM tblCRM7Details c WHERE c.CaseBillingStageID = ID;
  DELETE s FROM LAACaseBillingStage s WHERE s.ID = ID;
END //

-- ID 0 adds the batch; the listed stages (BillingStageIDsToUpdate) join it with its billed date and submission period.
CREATE OR REPLACE PROCEDURE uspUpdateLAABatch(IN ID INT, IN Status VARCHAR(10), IN SubmissionPeriod DATETIME, IN AreaOfLaw VARCHAR(50), IN BilledDate DATETIME,
  IN TransactionCount INT, IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN ActualValueNet DECIMAL(19,4),
  IN ActualValueVAT DECIMAL(19,4), IN ActualValueGross DECIMAL(19,4), IN UserID VARCHAR(50), OUT Identity INT, IN BillingStageIDsToUpdate TEXT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblLAABatch (Status) VALUES (Status);
    SET Identity = LAST_INSERT_ID();
  ELSE
    SET Identity = ID;
  END IF;
  UPDATE tblLAABatch b SET b.Status = Status, b.SubmissionPeriod = SubmissionPeriod, b.AreaOfLaw = AreaOfLaw, b.BilledDate = BilledDate, b.TransactionCount = TransactionCount,
    b.ValueNet = ValueNet, b.ValueVAT = ValueVAT, b.ValueGross = ValueGross, b.ActualValueNet = ActualValueNet, b.ActualValueVAT = ActualValueVAT,
    b.ActualValueGross = ActualValueGross, b.LastUpdatedTime = NOW(), b.LastUpdatedUser = UserID
  WHERE b.ID = Identity;
  UPDATE LAACaseBillingStage s SET s.BilledBatchNumber = Identity, s.BilledDate = BilledDate, s.SubmissionMonth = SubmissionPeriod
  WHERE s.ID <> 0 AND FIND_IN_SET(s.ID, BillingStageIDsToUpdate);
END //

CREATE OR REPLACE PROCEDURE uspReadLAABatch(IN ID INT)
BEGIN
  SELECT b.ID, b.Status, b.SubmissionPeriod, b.AreaOfLaw, b.BilledDate, b.TransactionCount, b.ValueNet, b.ValueVAT, b.ValueGross, b.ActualValueNet, b.ActualValueVAT,
    b.ActualValueGross, b.LastUpdatedTime, b.LastUpdatedUser FROM tblLAABatch b WHERE b.ID = ID;
END //

-- Newest first; the dummy row (ID 0, Status 'Current') totals the stages no batch holds yet.
CREATE OR REPLACE PROCEDURE uspReadLAABatches(IN IncludeCurrentDummyRow TINYINT(1))
BEGIN
  SELECT * FROM (
    SELECT 0 AS ID, 'Current' AS Status, NULL AS SubmissionPeriod, NULL AS AreaOfLaw, NULL AS BilledDate, COUNT(*) AS TransactionCount,
      CAST(IFNULL(SUM(s.ClaimedValueNET), 0) AS DECIMAL(19,4)) AS ValueNet, CAST(IFNULL(SUM(s.ClaimedValueVAT), 0) AS DECIMAL(19,4)) AS ValueVAT,
      CAST(IFNULL(SUM(s.ClaimedValueGross), 0) AS DECIMAL(19,4)) AS ValueGross, CAST(IFNULL(SUM(s.ActualValueNet), 0) AS DECIMAL(19,4)) AS ActualValueNet,
      CAST(IFNULL(SUM(s.ActualValueVAT), 0) AS DECIMAL(19,4)) AS ActualValueVAT, CAST(IFNULL(SUM(s.ActualValueGross), 0) AS DECIMAL(19,4)) AS ActualValueGross,
      NULL AS LastUpdatedTime, NULL AS LastUpdatedUser
    FROM LAACaseBillingStage s WHERE s.BilledBatchNumber IS NULL HAVING IFNULL(IncludeCurrentDummyRow, 0) = 1
    UNION ALL
    SELECT b.ID, b.Status, b.SubmissionPeriod, b.AreaOfLaw, b.BilledDate, b.TransactionCount, b.ValueNet, b.ValueVAT, b.ValueGross, b.ActualValueNet, b.ActualValueVAT,
      b.ActualValueGross, b.LastUpdatedTime, b.LastUpdatedUser FROM tblLAABatch b
  ) r ORDER BY r.ID = 0 DESC, r.ID DESC;
END //

-- The batch's stages become unbilled again.
CREATE OR REPLACE PROCEDURE uspDeleteLAABatch(IN ID INT)
BEGIN
  UPDATE LAACaseBillingStage s SET s.BilledBatchNumber = NULL, s.BilledDate = NULL, s.SubmissionMonth = NULL WHERE s.BilledBatchNumber = ID;
  DELETE b FROM tblLAABatch b WHERE b.ID = ID;
END //

-- The RVG fee table of a fee date range at a fee rate: each value step's fee times the rate, to the cent.
CREATE OR REPLACE PROCEDURE uspGetRVGFeesForRate(IN DateRange INT, IN Rate DECIMAL(9,4))
BEGIN
  SELECT f.ID, f.DateRange, f.ValueLimit AS `Limit`, Rate AS Rate, CAST(ROUND(f.Fee * Rate, 2) AS DECIMAL(19,4)) AS Fee
  FROM tblRVGFees f WHERE f.DateRange = DateRange ORDER BY f.ValueLimit;
END //
DELIMITER ;

DELIMITER //
-- ID 0 adds the CRM7 claim of a billing stage; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateCRM7Details(
  IN ID INT, IN CaseID INT, IN CaseBillingStageID INT, IN CounselInstructed_Assigned TINYINT(1), IN CounselInstructed_Unassigned TINYINT(1),
  IN MorethanOneDefendant TINYINT(1), IN IndictableOnlyOffence TINYINT(1), IN DateChargeLaid DATETIME, IN WastedCostOrders TINYINT(1),
  IN Category VARCHAR(5), IN Cat1_GuiltyPlea TINYINT(1), IN Cat1_UncontestedBreach TINYINT(1), IN Cat1_Discontinuance TINYINT(1),
  IN Cat1_BindOver TINYINT(1), IN Cat1_DeferredSentenceHearing TINYINT(1), IN Cat1_ChangeOfSolicitor TINYINT(1), IN Cat1_WarrantOfArrest TINYINT(1),
  IN Cat1_WarrantIssueDate DATETIME, IN Cat2_NotGuiltyPlea TINYINT(1), IN Cat2_CrackedTrial TINYINT(1), IN Cat2_DateGuiltyPleaIndicated DATETIME,
  IN Cat2_ContestedBreach TINYINT(1), IN Cat2_Discontinuance TINYINT(1), IN Cat2_MixedPleas TINYINT(1), IN Cat3_TransferS4 TINYINT(1),
  IN Cat3_TransferS53 TINYINT(1), IN Cat3_S62Committal TINYINT(1), IN Cat3_S61CommittalDiscontinued TINYINT(1), IN Cat3_S61Committal TINYINT(1),
  IN Cat3_Other TINYINT(1), IN Cat3_OtherDetails VARCHAR(100), IN Reason_CoreCostsExceeded TINYINT(1), IN Reason_EnhancedRates TINYINT(1),
  IN Reason_CounselAssigned TINYINT(1), IN Reason_ROWithdrawn TINYINT(1), IN Reason_ROWithdrawnDate DATETIME, IN Reason_Extradaition TINYINT(1),
  IN Reason_S61Committal TINYINT(1), IN Reason_Other TINYINT(1), IN Reason_OtherDetails VARCHAR(100), IN PPECount INT, IN PDSCount INT,
  IN DefenceWitnessCount INT, IN SupplementClaim TINYINT(1), IN PreparationTapedEvidence TINYINT(1), IN TapeRunningTimeMins INT,
  IN RemittedBacktoMC TINYINT(1), IN PreOrderWork TINYINT(1), IN DateApplicationReceived DATETIME, IN DesignatedArea TINYINT(1),
  IN RelevantCaseInfo TEXT, IN LateSubmissionCircumstances TEXT, IN ReviewAssessmentCosts TINYINT(1), IN ReviewAssessmentReason TEXT,
  IN Status VARCHAR(10), IN UpliftPercentage INT, IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblCRM7Details (CaseID, DateCreated) VALUES (CaseID, NOW());
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblCRM7Details c SET
    c.CaseID = CaseID, c.CaseBillingStageID = NULLIF(CaseBillingStageID, 0), c.CounselInstructed_Assigned = CounselInstructed_Assigned,
    c.CounselInstructed_Unassigned = CounselInstructed_Unassigned, c.MorethanOneDefendant = MorethanOneDefendant,
    c.IndictableOnlyOffence = IndictableOnlyOffence, c.DateChargeLaid = DateChargeLaid, c.WastedCostOrders = WastedCostOrders, c.Category = Category,
    c.Cat1_GuiltyPlea = Cat1_GuiltyPlea, c.Cat1_UncontestedBreach = Cat1_UncontestedBreach, c.Cat1_Discontinuance = Cat1_Discontinuance,
    c.Cat1_BindOver = Cat1_BindOver, c.Cat1_DeferredSentenceHearing = Cat1_DeferredSentenceHearing, c.Cat1_ChangeOfSolicitor = Cat1_ChangeOfSolicitor,
    c.Cat1_WarrantOfArrest = Cat1_WarrantOfArrest, c.Cat1_WarrantIssueDate = Cat1_WarrantIssueDate, c.Cat2_NotGuiltyPlea = Cat2_NotGuiltyPlea,
    c.Cat2_CrackedTrial = Cat2_CrackedTrial, c.Cat2_DateGuiltyPleaIndicated = Cat2_DateGuiltyPleaIndicated,
    c.Cat2_ContestedBreach = Cat2_ContestedBreach, c.Cat2_Discontinuance = Cat2_Discontinuance, c.Cat2_MixedPleas = Cat2_MixedPleas,
    c.Cat3_TransferS4 = Cat3_TransferS4, c.Cat3_TransferS53 = Cat3_TransferS53, c.Cat3_S62Committal = Cat3_S62Committal,
    c.Cat3_S61CommittalDiscontinued = Cat3_S61CommittalDiscontinued, c.Cat3_S61Committal = Cat3_S61Committal, c.Cat3_Other = Cat3_Other,
    c.Cat3_OtherDetails = Cat3_OtherDetails, c.Reason_CoreCostsExceeded = Reason_CoreCostsExceeded, c.Reason_EnhancedRates = Reason_EnhancedRates,
    c.Reason_CounselAssigned = Reason_CounselAssigned, c.Reason_ROWithdrawn = Reason_ROWithdrawn, c.Reason_ROWithdrawnDate = Reason_ROWithdrawnDate,
    c.Reason_Extradaition = Reason_Extradaition, c.Reason_S61Committal = Reason_S61Committal, c.Reason_Other = Reason_Other,
    c.Reason_OtherDetails = Reason_OtherDetails, c.PPECount = PPECount, c.PDSCount = PDSCount, c.DefenceWitnessCount = DefenceWitnessCount,
    c.SupplementClaim = SupplementClaim, c.PreparationTapedEvidence = PreparationTapedEvidence, c.TapeRunningTimeMins = TapeRunningTimeMins,
    c.RemittedBacktoMC = RemittedBacktoMC, c.PreOrderWork = PreOrderWork, c.DateApplicationReceived = DateApplicationReceived,
    c.DesignatedArea = DesignatedArea, c.RelevantCaseInfo = RelevantCaseInfo, c.LateSubmissionCircumstances = LateSubmissionCircumstances,
    c.ReviewAssessmentCosts = ReviewAssessmentCosts, c.ReviewAssessmentReason = ReviewAssessmentReason, c.Status = Status,
    c.UpliftPercentage = UpliftPercentage, c.LastUpdatedTime = NOW(), c.LastUpdatedUser = UserID
  WHERE c.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspGetCRM7Details(IN ID INT)
BEGIN
  SELECT
    c.ID, c.CaseID, c.CaseBillingStageID, c.DateCreated, c.CounselInstructed_Assigned, c.CounselInstructed_Unassigned, c.MorethanOneDefendant,
    c.IndictableOnlyOffence, c.DateChargeLaid, c.WastedCostOrders, c.Category, c.Cat1_GuiltyPlea, c.Cat1_UncontestedBreach, c.Cat1_Discontinuance,
    c.Cat1_BindOver, c.Cat1_DeferredSentenceHearing, c.Cat1_ChangeOfSolicitor, c.Cat1_WarrantOfArrest, c.Cat1_WarrantIssueDate, c.Cat2_NotGuiltyPlea,
    c.Cat2_CrackedTrial, c.Cat2_DateGuiltyPleaIndicated, c.Cat2_ContestedBreach, c.Cat2_Discontinuance, c.Cat2_MixedPleas, c.Cat3_TransferS4,
    c.Cat3_TransferS53, c.Cat3_S62Committal, c.Cat3_S61CommittalDiscontinued, c.Cat3_S61Committal, c.Cat3_Other, c.Cat3_OtherDetails,
    c.Reason_CoreCostsExceeded, c.Reason_EnhancedRates, c.Reason_CounselAssigned, c.Reason_ROWithdrawn, c.Reason_ROWithdrawnDate,
    c.Reason_Extradaition, c.Reason_S61Committal, c.Reason_Other, c.Reason_OtherDetails, c.PPECount, c.PDSCount, c.DefenceWitnessCount,
    c.SupplementClaim, c.PreparationTapedEvidence, c.TapeRunningTimeMins, c.RemittedBacktoMC, c.PreOrderWork, c.DateApplicationReceived,
    c.DesignatedArea, c.RelevantCaseInfo, c.LateSubmissionCircumstances, c.ReviewAssessmentCosts, c.ReviewAssessmentReason, c.Status,
    c.UpliftPercentage, c.LastUpdatedTime, c.LastUpdatedUser
  FROM tblCRM7Details c WHERE c.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCRM7Details(IN ID INT)
BEGIN
  DELETE c FROM tblCRM7Details c WHERE c.ID = ID;
END //

-- A case's CRM7 claims with their billing stage.
CREATE OR REPLACE PROCEDURE uspGetCRM7List(IN CaseID INT)
BEGIN
  SELECT c.ID, c.CaseBillingStageID, s.BillingStage, s.ClaimCode, c.DateCreated, c.Category, c.Status, c.UpliftPercentage, c.LastUpdatedTime, c.LastUpdatedUser
  FROM tblCRM7Details c LEFT JOIN LAACaseBillingStage s ON s.ID = c.CaseBillingStageID WHERE c.CaseID = CaseID ORDER BY c.DateCreated, c.ID;
END //
DELIMITER ;
