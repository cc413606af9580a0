CREATE TABLE IF NOT EXISTS tblbeAMessageRecipient (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, MessageID INT NOT NULL, RecipientName VARCHAR(255) NULL, RecipientID VARCHAR(100) NULL, RecipientType VARCHAR(50) NULL,
  KEY IX_tblbeAMessageRecipient (MessageID)
);
