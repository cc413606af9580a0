-- Letters and emails waiting for review/authorisation before they are sent (Status).
CREATE TABLE IF NOT EXISTS tblCorrespondancePendingReview (
  ID INT AUTO_INCREMENT PRIMARY KEY, Status CHAR(1) NULL, CaseID INT NULL, RecipientReference VARCHAR(50) NULL, Filename VARCHAR(250) NULL,
  LetterCode VARCHAR(150) NULL, Email TINYINT(1) NOT NULL DEFAULT 0, EmailFrom VARCHAR(250) NULL, EmailFromDisplayName VARCHAR(250) NULL, EmailTo VARCHAR(250) NULL,
  EmailBCC VARCHAR(250) NULL, EmailSubject VARCHAR(100) NULL, EmailAttachmentFilenames TEXT NULL, CreatedBy VARCHAR(10) NULL, CreatedTime DATETIME NULL,
  Authoriser VARCHAR(50) NULL, AuthorisedTime DATETIME NULL, BillingID INT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  RecipientDetailsIndex INT NOT NULL DEFAULT 0, KEY IX_tblCorrespondancePendingReview_Status (Status, Authoriser)
);
