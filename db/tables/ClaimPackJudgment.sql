-- A judgment on a claim pack (JudgmentIndex) with its payment; PaymentStatus is one letter.
CREATE TABLE IF NOT EXISTS tblClaimPackJudgment (
  ID INT AUTO_INCREMENT PRIMARY KEY, ClaimPackID INT NOT NULL, JudgmentIndex INT NOT NULL DEFAULT 1, Comments VARCHAR(500) NULL, TypeOfJudgment VARCHAR(100) NULL,
  JudgmentGivenDate DATETIME NULL, JudgmentSealedDate DATETIME NULL, JudgmentSentToClientDate DATETIME NULL, JudgeID VARCHAR(10) NULL, PaymentStatus CHAR(1) NULL,
  PaymentDueDate DATETIME NULL, PaymentDate DATETIME NULL, PaymentClientInformedDate DATETIME NULL, PaymentComments VARCHAR(500) NULL, AppealDeadlineDate DATETIME NULL,
  PayeeID VARCHAR(10) NULL, PayeeRef VARCHAR(50) NULL, PayeeContactID VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  AddedTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, UNIQUE KEY UX_ClaimPackJudgment (ClaimPackID, JudgmentIndex)
);
