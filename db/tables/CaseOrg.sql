-- An organisation (and contact) filling a dynamic entity (tblDynamicEntity, type O) on a case; DetailsIndex numbers repeated entities.
CREATE TABLE IF NOT EXISTS tblCaseOrg (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NULL, EntityID INT NULL, OrgID VARCHAR(10) NULL, OrgContactID VARCHAR(10) NULL, Ref VARCHAR(50) NULL,
  DisplayEntityName VARCHAR(50) NULL, DetailsIndex INT NULL, LastUpdatedTime DATETIME NULL, KEY IX_tblCaseOrg_CaseID (CaseID)
);
