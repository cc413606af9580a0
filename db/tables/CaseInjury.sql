CREATE TABLE IF NOT EXISTS tblCaseInjury (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  CaseID INT NOT NULL,
  InjuryType CHAR(2) NOT NULL,
  Whiplash TINYINT(1) NOT NULL DEFAULT 0,
  Fracture TINYINT(1) NOT NULL DEFAULT 0,
  InjurySubType CHAR(2) NULL,
  InjuryDescription VARCHAR(500) NULL,
  LastUpdatedTime DATETIME NULL,
  LastUpdatedUser VARCHAR(50) NULL,
  KEY IX_tblCaseInjury_CaseID (CaseID)
);
