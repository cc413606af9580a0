-- One entity's answer to a checklist line.
CREATE TABLE IF NOT EXISTS tblCheckListData (
  ID INT AUTO_INCREMENT PRIMARY KEY, CheckListID INT NOT NULL, EntityID VARCHAR(10) NOT NULL, Date DATETIME NULL, Notes VARCHAR(1024) NULL,
  OtherData1 VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  UNIQUE KEY UX_tblCheckListData (CheckListID, EntityID)
);
