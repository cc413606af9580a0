-- Equipment (EquipmentID) held at a property, optionally in one tenancy or room.
CREATE TABLE IF NOT EXISTS tblPropertyInventory (
  ID INT AUTO_INCREMENT PRIMARY KEY, PropertyID INT NOT NULL, TenancyID INT NULL, RoomID INT NULL, EquipmentID VARCHAR(20) NULL,
  KEY IX_tblPropertyInventory_Property (PropertyID, TenancyID, RoomID)
);
