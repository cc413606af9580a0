-- The judgment's outcome for one claimed item (ClaimPackDetailsID).
CREATE TABLE IF NOT EXISTS tblClaimPackJudgmentDetail (
  ID INT AUTO_INCREMENT PRIMARY KEY, ClaimPackJudgmentID INT NOT NULL, ClaimPackDetailsID INT NULL, Outcome VARCHAR(100) NULL, Comments VARCHAR(500) NULL,
  GrossValue DECIMAL(19,4) NULL, VATValue DECIMAL(19,4) NULL, NetValue DECIMAL(19,4) NULL, ECResult VARCHAR(50) NULL, RMResult VARCHAR(50) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, AddedTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, KEY IX_ClaimPackJudgmentDetail (ClaimPackJudgmentID)
);
