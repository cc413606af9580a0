-- Credit notes of an organisation; Status 'O' outstanding, 'P' part redeemed, 'F' fully redeemed.
CREATE TABLE IF NOT EXISTS tblCreditNote (
  ID INT NOT NULL PRIMARY KEY, OrgID VARCHAR(10) NOT NULL, Status VARCHAR(1) NOT NULL DEFAULT 'O', JobID INT NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblCreditNote_Org (OrgID)
);
