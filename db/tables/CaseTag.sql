-- Tags of a case (a tag at most once per case).
CREATE TABLE IF NOT EXISTS tblCaseTag (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, Tag VARCHAR(50) NOT NULL, LastUpdatedTime DATETIME NULL, UNIQUE KEY UX_tblCaseTag (CaseID, Tag)
);
