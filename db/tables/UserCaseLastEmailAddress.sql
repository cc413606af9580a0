-- The address a user last emailed on a case.
CREATE TABLE IF NOT EXISTS tblUserCaseLastEmailAddress (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, UserID VARCHAR(50) NOT NULL, CaseID INT NOT NULL, EmailAddress VARCHAR(100) NULL, LastUpdatedTime DATETIME NULL,
  UNIQUE KEY UX_tblUserCaseLastEmailAddress (UserID, CaseID)
);
