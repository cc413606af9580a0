-- Photos of a property, optionally of one tenancy, room or inventory item (NULL = no link).
CREATE TABLE IF NOT EXISTS tblPropertyImage (
  ID INT AUTO_INCREMENT PRIMARY KEY, PropertyID INT NOT NULL, TenancyID INT NULL, RoomID INT NULL, InventoryID INT NULL, Type CHAR(1) NULL,
  Title VARCHAR(100) NULL, Description VARCHAR(250) NULL, Filename VARCHAR(250) NULL, Sequence INT NOT NULL DEFAULT 0, DateAdded DATETIME NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  KEY IX_tblPropertyImage_Property (PropertyID, TenancyID, RoomID)
);
