-- A person (tblThirdParty) filling a dynamic entity (tblDynamicEntity, type T) on a case; DetailsIndex numbers repeated entities.
CREATE TABLE IF NOT EXISTS tblCasePerson (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NULL, EntityID INT NULL, ThirdPartyID VARCHAR(10) NULL, Ref VARCHAR(50) NULL,
  DisplayEntityName VARCHAR(50) NULL, DetailsIndex INT NULL, LastUpdatedTime DATETIME NULL, KEY IX_tblCasePerson_CaseID (CaseID)
);
