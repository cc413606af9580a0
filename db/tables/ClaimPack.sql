-- A case's claim pack (PackType) per claim index; its details, judgments and judgment details hang off it.
CREATE TABLE IF NOT EXISTS tblClaimPack (
  ID INT AUTO_INCREMENT PRIMARY KEY, PackType CHAR(1) NULL, CaseID INT NOT NULL, ClaimIndex INT NOT NULL DEFAULT 1, Comments VARCHAR(500) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, AddedTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, AddedUser VARCHAR(50) NULL,
  UNIQUE KEY UX_ClaimPack (CaseID, PackType, ClaimIndex)
);
