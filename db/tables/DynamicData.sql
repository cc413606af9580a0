-- Values of dynamic fields, held against a dynamic org/person, a parent record (FKID) or a case (005: CaseOrgID, CasePersonID, DetailsCaseID, DetailsIndex).
CREATE TABLE IF NOT EXISTS tblDynamicData (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EntityID INT NOT NULL, FieldID INT NOT NULL, FieldValue TEXT NULL, DynamicOrgID INT NULL, DynamicPersonID INT NULL,
  FKID INT NULL, CaseOrgID INT NULL, CasePersonID INT NULL, DetailsCaseID INT NULL, DetailsIndex INT NULL, LastUpdatedTime DATETIME NULL,
  KEY IX_tblDynamicData_Field (FieldID), KEY IX_tblDynamicData_Org (DynamicOrgID), KEY IX_tblDynamicData_Person (DynamicPersonID)
);
