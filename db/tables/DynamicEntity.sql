-- Definitions of dynamic entities: O organisation, T third party (person), D data; Type/SubType select them (NULL SubType = every subtype).
CREATE TABLE IF NOT EXISTS tblDynamicEntity (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EntityType CHAR(1) NOT NULL, EntityName VARCHAR(50) NOT NULL, EntityLabel VARCHAR(100) NULL, Parent VARCHAR(50) NULL,
  MultiplePerCase TINYINT(1) NOT NULL DEFAULT 0, LetterFolder VARCHAR(255) NULL, Type CHAR(1) NULL, SubType VARCHAR(2) NULL, Sequence INT NOT NULL DEFAULT 0,
  SelectFromList TINYINT(1) NOT NULL DEFAULT 0, NameOnlyMandatory TINYINT(1) NOT NULL DEFAULT 0, OpenByDefault TINYINT(1) NOT NULL DEFAULT 0,
  Closeable TINYINT(1) NOT NULL DEFAULT 0, ParentImageIndex SMALLINT NULL
);
