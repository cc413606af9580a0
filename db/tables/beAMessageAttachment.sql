CREATE TABLE IF NOT EXISTS tblbeAMessageAttachment (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, MessageID INT NOT NULL, AttachmentType VARCHAR(50) NULL, AttachmentFileName VARCHAR(250) NULL,
  AttachmentFullFileName VARCHAR(1024) NULL, KEY IX_tblbeAMessageAttachment (MessageID)
);
