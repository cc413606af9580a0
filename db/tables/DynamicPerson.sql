-- A third party filling a dynamic entity for the parent record FKID; EntityID is set when its fields are saved.
CREATE TABLE IF NOT EXISTS tblDynamicPerson (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EntityID INT NULL, FKID INT NULL, ThirdPartyID VARCHAR(10) NULL, Ref VARCHAR(100) NULL,
  LastUpdatedTime DATETIME NULL, KEY IX_tblDynamicPerson_FK (FKID)
);
