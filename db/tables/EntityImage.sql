-- Images of an entity (Type says which kind, EntityID its key), in Sequence order.
CREATE TABLE IF NOT EXISTS tblEntityImage (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EntityID INT NOT NULL, Type CHAR(1) NOT NULL, Title VARCHAR(100) NULL, Description VARCHAR(250) NULL,
  Filename VARCHAR(250) NULL, Sequence INT NOT NULL DEFAULT 0, DateAdded DATETIME NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblEntityImage_Entity (Type, EntityID)
);
