CREATE TABLE IF NOT EXISTS LAACaseBillingStage (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, Type VARCHAR(20) NULL, DateAdded DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  FeeEarner VARCHAR(20) NULL, BillingStage VARCHAR(20) NULL, BilledBatchNumber INT NULL, BilledDate DATETIME NULL, ConcludedDate DATETIME NULL,
  OutcomeCode VARCHAR(10) NULL, SubmissionMonth DATETIME NULL,
  ClaimedValueNET DECIMAL(19,4) NULL, ClaimedValueVAT DECIMAL(19,4) NULL, ClaimedValueGross DECIMAL(19,4) NULL,
  CostsValueNET DECIMAL(19,4) NULL, CostsValueVAT DECIMAL(19,4) NULL, CostsValueGross DECIMAL(19,4) NULL,
  DisbursementsNet DECIMAL(19,4) NULL, DisbursementsVAT DECIMAL(19,4) NULL, DisbursementsGross DECIMAL(19,4) NULL,
  TravelNet DECIMAL(19,4) NULL, TravelVAT DECIMAL(19,4) NULL, TravelGross DECIMAL(19,4) NULL,
  WaitingNet DECIMAL(19,4) NULL, WaitingVAT DECIMAL(19,4) NULL, WaitingGross DECIMAL(19,4) NULL,
  ClaimCode VARCHAR(10) NULL, OffenceCode INT NULL, DutySolicitor TINYINT(1) NULL, YouthCourt TINYINT(1) NULL, NoOfSuspectsOrDefendants INT NULL,
  StandardFeeCategory VARCHAR(20) NULL, RepresentationOrderDate DATETIME NULL, NoOfAttendances INT NULL, VATIndicator TINYINT(1) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, LockUser VARCHAR(50) NULL,
  ActualValueNet DECIMAL(19,4) NULL, ActualValueVAT DECIMAL(19,4) NULL, ActualValueGross DECIMAL(19,4) NULL,
  ThresholdExceeded TINYINT(1) NULL, ThresholdNet DECIMAL(19,4) NULL, CoreCosts DECIMAL(19,4) NULL,
  KEY IX_LAACaseBillingStage_CaseID (CaseID)
);

-- Limit on the claimed net value per claim code rule, LAA area and fee-limits date range; Type is FixedFee, ActualCosts, PSFees or MagCourtFees.
CREATE TABLE IF NOT EXISTS LAAClaimCodeLimits (
  ID INT AUTO_INCREMENT PRIMARY KEY, ClaimCodeRule VARCHAR(20) NOT NULL, Area VARCHAR(10) NOT NULL, DateRange INT NOT NULL,
  Type VARCHAR(20) NOT NULL, ClaimLimit DECIMAL(19,4) NOT NULL DEFAULT 0,
  UNIQUE KEY UX_LAAClaimCodeLimits (ClaimCodeRule, Area, DateRange)
);

-- Magistrates' court standard fees per fee date range, standard fee category and LAA area (AreaCode NULL: every area without its own row).
CREATE TABLE IF NOT EXISTS LAAStandardFees (
  ID INT AUTO_INCREMENT PRIMARY KEY, DateRange INT NOT NULL, AreaCode VARCHAR(10) NULL, StandardFeeCategory VARCHAR(20) NOT NULL,
  LowerStandardFee DECIMAL(19,4) NOT NULL, LowerStandardFeeLimit DECIMAL(19,4) NOT NULL,
  HigherStandardFee DECIMAL(19,4) NOT NULL, HigherStandardFeeLimit DECIMAL(19,4) NOT NULL,
  UpliftPercent DECIMAL(9,4) NOT NULL DEFAULT 0, TravelWaitingLimit DECIMAL(19,4) NOT NULL DEFAULT 0,
  KEY IX_LAAStandardFees (DateRange, StandardFeeCategory)
);
