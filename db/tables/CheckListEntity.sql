-- What a checklist belongs to: entity type (C case, O organisation, T person, ...) and type of entity (case type, ...).
CREATE TABLE IF NOT EXISTS tblCheckListEntity (
  ID INT AUTO_INCREMENT PRIMARY KEY, EntityType CHAR(1) NOT NULL, TypeOfEntity VARCHAR(10) NULL, Description VARCHAR(100) NULL
);
