-- CRM7 (non-standard fee claim) details of an LAA billing stage.
CREATE TABLE IF NOT EXISTS tblCRM7Details (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, CaseBillingStageID INT NULL, DateCreated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CounselInstructed_Assigned TINYINT(1) NULL, CounselInstructed_Unassigned TINYINT(1) NULL, MorethanOneDefendant TINYINT(1) NULL, IndictableOnlyOffence TINYINT(1) NULL,
  DateChargeLaid DATETIME NULL, WastedCostOrders TINYINT(1) NULL, Category VARCHAR(5) NULL, Cat1_GuiltyPlea TINYINT(1) NULL, Cat1_UncontestedBreach TINYINT(1) NULL,
  Cat1_Discontinuance TINYINT(1) NULL, Cat1_BindOver TINYINT(1) NULL, Cat1_DeferredSentenceHearing TINYINT(1) NULL, Cat1_ChangeOfSolicitor TINYINT(1) NULL,
  Cat1_WarrantOfArrest TINYINT(1) NULL, Cat1_WarrantIssueDate DATETIME NULL, Cat2_NotGuiltyPlea TINYINT(1) NULL, Cat2_CrackedTrial TINYINT(1) NULL,
  Cat2_DateGuiltyPleaIndicated DATETIME NULL, Cat2_ContestedBreach TINYINT(1) NULL, Cat2_Discontinuance TINYINT(1) NULL, Cat2_MixedPleas TINYINT(1) NULL,
  Cat3_TransferS4 TINYINT(1) NULL, Cat3_TransferS53 TINYINT(1) NULL, Cat3_S62Committal TINYINT(1) NULL, Cat3_S61CommittalDiscontinued TINYINT(1) NULL,
  Cat3_S61Committal TINYINT(1) NULL, Cat3_Other TINYINT(1) NULL, Cat3_OtherDetails VARCHAR(100) NULL, Reason_CoreCostsExceeded TINYINT(1) NULL,
  Reason_EnhancedRates TINYINT(1) NULL, Reason_CounselAssigned TINYINT(1) NULL, Reason_ROWithdrawn TINYINT(1) NULL, Reason_ROWithdrawnDate DATETIME NULL,
  Reason_Extradaition TINYINT(1) NULL, Reason_S61Committal TINYINT(1) NULL, Reason_Other TINYINT(1) NULL, Reason_OtherDetails VARCHAR(100) NULL,
  PPECount INT NULL, PDSCount INT NULL, DefenceWitnessCount INT NULL, SupplementClaim TINYINT(1) NULL, PreparationTapedEvidence TINYINT(1) NULL,
  TapeRunningTimeMins INT NULL, RemittedBacktoMC TINYINT(1) NULL, PreOrderWork TINYINT(1) NULL, DateApplicationReceived DATETIME NULL, DesignatedArea TINYINT(1) NULL,
  RelevantCaseInfo TEXT NULL, LateSubmissionCircumstances TEXT NULL, ReviewAssessmentCosts TINYINT(1) NULL, ReviewAssessmentReason TEXT NULL,
  Status VARCHAR(10) NULL, UpliftPercentage INT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, KEY IX_CRM7Details (CaseID)
);
