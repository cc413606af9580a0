-- Checklist lines; EntityType/TypeOfEntity are copied from the line's tblCheckListEntity. Deleted lines stay for the answers recorded against them.
CREATE TABLE IF NOT EXISTS tblCheckList (
  ID INT AUTO_INCREMENT PRIMARY KEY, CheckListEntityID INT NULL, EntityType CHAR(1) NULL, TypeOfEntity VARCHAR(10) NULL, Title VARCHAR(100) NULL,
  Sequence SMALLINT NOT NULL DEFAULT 0, Deleted TINYINT(1) NOT NULL DEFAULT 0, WarnIfNotComplete TINYINT(1) NOT NULL DEFAULT 0, LastUpdatedTime DATETIME NULL,
  LastUpdatedUser VARCHAR(50) NULL, KEY IX_tblCheckList_Entity (EntityType, TypeOfEntity)
);
