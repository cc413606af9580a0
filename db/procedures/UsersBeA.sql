DELIMITER //
-- ID 0 adds the message (UserID becomes its owner); OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdatebeaMessage(IN ID INT, IN OutgoingMessage TINYINT(1), IN CaseID INT, IN Status VARCHAR(10), IN StatusMessage VARCHAR(500),
  IN SenderID VARCHAR(100), IN MessageTime DATETIME, IN SendDateTime DATETIME, IN SaveToDrafts TINYINT(1), IN MessageType VARCHAR(50), IN Subject VARCHAR(255),
  IN OurRef VARCHAR(150), IN YourRef VARCHAR(150), IN MessageBody LONGTEXT, IN Urgent TINYINT(1), IN EEBRequired TINYINT(1), IN Is_EEB TINYINT(1),
  IN EEBID VARCHAR(100), IN EEBAccept TINYINT(1), IN EEBRejectCode VARCHAR(10), IN EEBRejectReason VARCHAR(255), IN xj TINYINT(1), IN beAMessageID VARCHAR(20),
  IN DeliveryConfirmation LONGTEXT, IN BillingID INT, IN RetryCount INT, IN LockUser VARCHAR(50), IN UserID VARCHAR(50), IN OriginalID INT, OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblbeAMessage (OutgoingMessage, CaseID, Status, StatusMessage, SenderID, UserID, MessageTime, SendDateTime, SaveToDrafts, MessageType, Subject,
      OurRef, YourRef, MessageBody, Urgent, EEBRequired, Is_EEB, EEBID, EEBAccept, EEBRejectCode, EEBRejectReason, xj, beAMessageID, DeliveryConfirmation,
      BillingID, RetryCount, LockUser, LastUpdatedTime, LastUpdatedUser, OriginalID)
    VALUES (IFNULL(OutgoingMessage, 0), CaseID, Status, StatusMessage, SenderID, UserID, MessageTime, SendDateTime, IFNULL(SaveToDrafts, 0), MessageType, Subject,
      OurRef, YourRef, MessageBody, IFNULL(Urgent, 0), EEBRequired, IFNULL(Is_EEB, 0), EEBID, EEBAccept, EEBRejectCode, EEBRejectReason, IFNULL(xj, 0), beAMessageID,
      DeliveryConfirmation, BillingID, IFNULL(RetryCount, 0), LockUser, NOW(), UserID, OriginalID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblbeAMessage m SET m.OutgoingMessage = IFNULL(OutgoingMessage, 0), m.CaseID = CaseID, m.Status = Status, m.StatusMessage = StatusMessage,
      m.SenderID = SenderID, m.MessageTime = MessageTime, m.SendDateTime = SendDateTime, m.SaveToDrafts = IFNULL(SaveToDrafts, 0), m.MessageType = MessageType,
      m.Subject = Subject, m.OurRef = OurRef, m.YourRef = YourRef, m.MessageBody = MessageBody, m.Urgent = IFNULL(Urgent, 0), m.EEBRequired = EEBRequired,
      m.Is_EEB = IFNULL(Is_EEB, 0), m.EEBID = EEBID, m.EEBAccept = EEBAccept, m.EEBRejectCode = EEBRejectCode, m.EEBRejectReason = EEBRejectReason,
      m.xj = IFNULL(xj, 0), m.beAMessageID = beAMessageID, m.DeliveryConfirmation = DeliveryConfirmation, m.BillingID = BillingID,
      m.RetryCount = IFNULL(RetryCount, 0), m.LockUser = LockUser, m.LastUpdatedTime = NOW(), m.LastUpdatedUser = UserID, m.OriginalID = OriginalID
    WHERE m.ID = ID;
    SET OutID = ID;
  END IF;
END //

-- The message, then its attachments, then its recipients.
CREATE OR REPLACE PROCEDURE uspGetbeaMessage(IN ID INT)
BEGIN
  SELECT m.ID, m.OutgoingMessage, m.CaseID, m.Status, m.StatusMessage, m.SenderID, m.UserID, m.MessageTime, m.SendDateTime, m.SaveToDrafts, m.MessageType,
    m.Subject, m.OurRef, m.YourRef, m.MessageBody, m.Urgent, m.EEBRequired, m.Is_EEB, m.EEBID, m.EEBAccept, m.EEBRejectCode, m.EEBRejectReason, m.xj,
    m.beAMessageID, m.DeliveryConfirmation, m.BillingID, m.RetryCount, m.LockUser, m.LastUpdatedTime, m.LastUpdatedUser, m.OriginalID
  FROM tblbeAMessage m WHERE m.ID = ID;
  CALL uspGetbeaMessageAttachmentForMessage(ID);
  CALL uspGetbeaMessageRecipientForMessage(ID);
END //

-- Messages in this status (every message when NULL), oldest first.
CREATE OR REPLACE PROCEDURE uspGetbeaMessageByStatus(IN Status VARCHAR(10))
BEGIN
  SELECT m.ID, m.OutgoingMessage, m.CaseID, m.Status, m.StatusMessage, m.SenderID, m.UserID, m.MessageTime, m.SendDateTime, m.SaveToDrafts, m.MessageType,
    m.Subject, m.OurRef, m.YourRef, m.MessageBody, m.Urgent, m.EEBRequired, m.Is_EEB, m.EEBID, m.EEBAccept, m.EEBRejectCode, m.EEBRejectReason, m.xj,
    m.beAMessageID, m.DeliveryConfirmation, m.BillingID, m.RetryCount, m.LockUser, m.LastUpdatedTime, m.LastUpdatedUser, m.OriginalID
  FROM tblbeAMessage m WHERE Status IS NULL OR m.Status = Status ORDER BY m.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletebeaMessage(IN ID INT)
BEGIN
  DELETE a FROM tblbeAMessageAttachment a WHERE a.MessageID = ID;
  DELETE r FROM tblbeAMessageRecipient r WHERE r.MessageID = ID;
  DELETE m FROM tblbeAMessage m WHERE m.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspMarkbeaMessageAsSent(IN ID INT, IN UserID VARCHAR(50), IN beAMessageID VARCHAR(20))
BEGIN
  UPDATE tblbeAMessage m SET m.Status = 'Sent', m.StatusMessage = NULL, m.beAMessageID = beAMessageID, m.SendDateTime = NOW(), m.LastUpdatedTime = NOW(),
    m.LastUpdatedUser = UserID
  WHERE m.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspMarkbeaMessageAsConfirmed(IN ID INT, IN DeliveryConfirmation LONGTEXT, IN UserID VARCHAR(50))
BEGIN
  UPDATE tblbeAMessage m SET m.Status = 'Confirmed', m.DeliveryConfirmation = DeliveryConfirmation, m.LastUpdatedTime = NOW(), m.LastUpdatedUser = UserID
  WHERE m.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspMarkbeaMessageAsFailed(IN ID INT, IN StatusMessage VARCHAR(500), IN RetryCount INT, IN UserID VARCHAR(50))
BEGIN
  UPDATE tblbeAMessage m SET m.Status = 'Failed', m.StatusMessage = StatusMessage, m.RetryCount = IFNULL(RetryCount, m.RetryCount), m.LastUpdatedTime = NOW(),
    m.LastUpdatedUser = UserID
  WHERE m.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspMarkbeaMessageStatus(IN ID INT, IN Status VARCHAR(10), IN UserID VARCHAR(50))
BEGIN
  UPDATE tblbeAMessage m SET m.Status = Status, m.LastUpdatedTime = NOW(), m.LastUpdatedUser = UserID WHERE m.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdatebeaMessageWithBillingID(IN ID INT, IN BillingID INT, IN UserID VARCHAR(50))
BEGIN
  UPDATE tblbeAMessage m SET m.BillingID = NULLIF(BillingID, 0), m.LastUpdatedTime = NOW(), m.LastUpdatedUser = UserID WHERE m.ID = ID;
END //

-- Locks the message for UserID. ReturnValue: 0 = locked for this user, -9 = another user holds it (LockUser), -1 = no such message; Status is the message's.
CREATE OR REPLACE PROCEDURE uspLockbeaMessage(IN ID INT, IN UserID VARCHAR(50), OUT LockUser VARCHAR(50), OUT Status VARCHAR(10), OUT ReturnValue INT)
BEGIN
  UPDATE tblbeAMessage m SET m.LockUser = UserID WHERE m.ID = ID AND IFNULL(m.LockUser, '') IN ('', UserID);
  IF NOT EXISTS (SELECT 1 FROM tblbeAMessage m WHERE m.ID = ID) THEN
    SET LockUser = NULL, Status = NULL, ReturnValue = -1;
  ELSE
    SELECT m.LockUser, m.Status INTO LockUser, Status FROM tblbeAMessage m WHERE m.ID = ID;
    SET ReturnValue = IF(LockUser = UserID, 0, -9);
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspUnlockbeAMessage(IN ID INT)
BEGIN
  UPDATE tblbeAMessage m SET m.LockUser = NULL WHERE m.ID = ID;
END //

-- ID 0 adds the attachment to message MessageID; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdatebeAMessageAttachment(IN ID INT, IN MessageID INT, IN AttachmentType VARCHAR(50), IN AttachmentFileName VARCHAR(250),
  IN AttachmentFullFileName VARCHAR(1024), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblbeAMessageAttachment (MessageID, AttachmentType, AttachmentFileName, AttachmentFullFileName)
    VALUES (MessageID, AttachmentType, AttachmentFileName, AttachmentFullFileName);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblbeAMessageAttachment a SET a.MessageID = MessageID, a.AttachmentType = AttachmentType, a.AttachmentFileName = AttachmentFileName,
      a.AttachmentFullFileName = AttachmentFullFileName
    WHERE a.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetbeAMessageAttachment(IN ID INT)
BEGIN
  SELECT a.ID, a.MessageID, a.AttachmentType, a.AttachmentFileName, a.AttachmentFullFileName FROM tblbeAMessageAttachment a WHERE a.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspGetbeaMessageAttachmentForMessage(IN MessageID INT)
BEGIN
  SELECT a.ID, a.MessageID, a.AttachmentType, a.AttachmentFileName, a.AttachmentFullFileName FROM tblbeAMessageAttachment a
  WHERE a.MessageID = MessageID ORDER BY a.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletebeAMessageAttachment(IN ID INT)
BEGIN
  DELETE a FROM tblbeAMessageAttachment a WHERE a.ID = ID;
END //

-- ID 0 adds the recipient to message MessageID; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdatebeAMessageRecipient(IN ID INT, IN MessageID INT, IN RecipientName VARCHAR(255), IN RecipientID VARCHAR(100),
  IN RecipientType VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblbeAMessageRecipient (MessageID, RecipientName, RecipientID, RecipientType) VALUES (MessageID, RecipientName, RecipientID, RecipientType);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblbeAMessageRecipient r SET r.MessageID = MessageID, r.RecipientName = RecipientName, r.RecipientID = RecipientID, r.RecipientType = RecipientType
    WHERE r.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetbeAMessageRecipient(IN ID INT)
BEGIN
  SELECT r.ID, r.MessageID, r.RecipientName, r.RecipientID, r.RecipientType FROM tblbeAMessageRecipient r WHERE r.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspGetbeaMessageRecipientForMessage(IN MessageID INT)
BEGIN
  SELECT r.ID, r.MessageID, r.RecipientName, r.RecipientID, r.RecipientType FROM tblbeAMessageRecipient r WHERE r.MessageID = MessageID ORDER BY r.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletebeAMessageRecipient(IN ID INT)
BEGIN
  DELETE r FROM tblbeAMessageRecipient r WHERE r.ID = ID;
END //
DELIMITER ;
