-- Time recorded on a case (units of work); BillingStageID is the LAA billing stage that claims the entry.
CREATE TABLE IF NOT EXISTS tblBilling (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, FeeEarnerID VARCHAR(50) NULL, TimeStamp DATETIME NULL, NoOfUnits INT NULL, StartTime DATETIME NULL,
  EndTime DATETIME NULL, Narrative VARCHAR(500) NULL, TypeOfEntry CHAR(1) NULL, Cost DECIMAL(19,4) NULL, FileName VARCHAR(250) NULL, BranchID INT NULL,
  Quantity DECIMAL(18,4) NULL, UnitCost DECIMAL(19,4) NULL, CaseStatusAtTime VARCHAR(50) NULL, SubFolder VARCHAR(50) NULL, ActiveTimeSeconds INT NULL,
  ElapsedTimeSeconds INT NULL, FixedFeeEntry TINYINT(1) NULL, TypeOfWork VARCHAR(50) NULL, Category1 VARCHAR(250) NULL, Category2 VARCHAR(250) NULL,
  beAMail TINYINT(1) NULL, BillingStageID INT NULL, NonChargeable TINYINT(1) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  KEY IX_Billing_Case (CaseID, TimeStamp), KEY IX_Billing_Stage (BillingStageID)
);
