DELIMITER //
-- Adds a case document or updates the one with this DocumentID (ByDocumentID) / Filename (ByFilename) on the case; the lock stays as it is.
CREATE OR REPLACE PROCEDURE CasesSaveDocument(IN pByFilename TINYINT(1), IN pCaseID INT, IN pDocumentID VARCHAR(255), IN pType VARCHAR(10), IN pSubType VARCHAR(50),
  IN pTitle VARCHAR(255), IN pDescription VARCHAR(500), IN pFilename VARCHAR(500), IN pStatus VARCHAR(10), IN pLastUpdatedUser VARCHAR(50), IN pSelected TINYINT(1),
  IN pLockUser VARCHAR(50), IN pReceiptRequired TINYINT(1), IN pUrgent TINYINT(1), IN pSenderID VARCHAR(150), IN pSender VARCHAR(250), IN pRecipientID VARCHAR(150),
  IN pRecipient VARCHAR(250), IN pOurRef VARCHAR(150), IN pYourRef VARCHAR(150), IN pFeeEarnerID VARCHAR(50), IN pTimestamp DATETIME)
BEGIN
  DECLARE vID INT;
  SELECT MIN(d.ID) INTO vID FROM CaseDocument d
  WHERE d.CaseID <=> pCaseID AND IF(pByFilename, d.Filename = pFilename, d.DocumentID = pDocumentID);
  IF vID IS NULL THEN
    INSERT INTO CaseDocument (CaseID, DocumentID, Filename, LockUser, Timestamp) VALUES (pCaseID, pDocumentID, pFilename, NULLIF(pLockUser, ''), IFNULL(pTimestamp, NOW()));
    SET vID = LAST_INSERT_ID();
  END IF;
  UPDATE CaseDocument d SET d.DocumentID = pDocumentID, d.Type = pType, d.SubType = pSubType, d.Title = pTitle, d.Description = pDescription,
    d.Filename = pFilename, d.Status = pStatus, d.Timestamp = IFNULL(pTimestamp, d.Timestamp), d.LastUpdatedUser = pLastUpdatedUser, d.LastUpdatedTime = NOW(),
    d.Selected = IFNULL(pSelected, 0), d.ReceiptRequired = IFNULL(pReceiptRequired, 0), d.Urgent = IFNULL(pUrgent, 0), d.SenderID = pSenderID, d.Sender = pSender,
    d.RecipientID = pRecipientID, d.Recipient = pRecipient, d.OurRef = pOurRef, d.YourRef = pYourRef, d.FeeEarnerID = pFeeEarnerID
  WHERE d.ID = vID;
END //

CREATE OR REPLACE PROCEDURE uspAddCaseDocumentByDocumentID(IN CaseID INT, IN DocumentID VARCHAR(255), IN Type VARCHAR(10), IN SubType VARCHAR(50),
  IN Title VARCHAR(255), IN Description VARCHAR(500), IN Filename VARCHAR(500), IN Status VARCHAR(10), IN LastUpdatedUser VARCHAR(50), IN Selected TINYINT(1),
  IN LockUser VARCHAR(50), IN ReceiptRequired TINYINT(1), IN Urgent TINYINT(1), IN SenderID VARCHAR(150), IN Sender VARCHAR(250), IN RecipientID VARCHAR(150),
  IN Recipient VARCHAR(250), IN OurRef VARCHAR(150), IN YourRef VARCHAR(150), IN FeeEarnerID VARCHAR(50), IN Timestamp DATETIME)
BEGIN
  CALL CasesSaveDocument(0, CaseID, DocumentID, Type, SubType, Title, Description, Filename, Status, LastUpdatedUser, Selected, LockUser, ReceiptRequired, Urgent,
    SenderID, Sender, RecipientID, Recipient, OurRef, YourRef, FeeEarnerID, Timestamp);
END //

CREATE OR REPLACE PROCEDURE uspAddCaseDocumentByFilename(IN CaseID INT, IN DocumentID VARCHAR(255), IN Type VARCHAR(10), IN SubType VARCHAR(50),
  IN Title VARCHAR(255), IN Description VARCHAR(500), IN Filename VARCHAR(500), IN Status VARCHAR(10), IN LastUpdatedUser VARCHAR(50), IN Selected TINYINT(1),
  IN LockUser VARCHAR(50), IN ReceiptRequired TINYINT(1), IN Urgent TINYINT(1), IN SenderID VARCHAR(150), IN Sender VARCHAR(250), IN RecipientID VARCHAR(150),
  IN Recipient VARCHAR(250), IN OurRef VARCHAR(150), IN YourRef VARCHAR(150), IN FeeEarnerID VARCHAR(50), IN Timestamp DATETIME)
BEGIN
  CALL CasesSaveDocument(1, CaseID, DocumentID, Type, SubType, Title, Description, Filename, Status, LastUpdatedUser, Selected, LockUser, ReceiptRequired, Urgent,
    SenderID, Sender, RecipientID, Recipient, OurRef, YourRef, FeeEarnerID, Timestamp);
END //

CREATE OR REPLACE PROCEDURE uspDeleteCaseDocument(IN ID INT)
BEGIN
  DELETE d FROM CaseDocument d WHERE d.ID = ID;
END //

-- Letter/email template by code (added when new); the print flags are Y/N.
CREATE OR REPLACE PROCEDURE uspUpdateLetters(IN Code VARCHAR(50), IN Name VARCHAR(100), IN Filename VARCHAR(100), IN Recipient VARCHAR(100), IN ActionDays INT,
  IN RemindDays INT, IN LinkedDate VARCHAR(50), IN StatusPred VARCHAR(50), IN StatusSucc VARCHAR(50), IN AutoPrint CHAR(1), IN NoOfCopies INT, IN NoOfUnits INT,
  IN ShowPrintDialog CHAR(1), IN GenerateEvent TINYINT(1), IN CustomEventText VARCHAR(150), IN ExpireOnOpen TINYINT(1), IN BaseFolder VARCHAR(100),
  IN IsLetterTemplate TINYINT(1), IN IsEmailTemplate TINYINT(1), IN CaseSubTypeFolder VARCHAR(100))
BEGIN
  INSERT INTO tblLetter (Code, Name, Filename, Recipient, ActionDays, RemindDays, LinkedDate, StatusPred, StatusSucc, AutoPrint, NoOfCopies, NoOfUnits,
    ShowPrintDialog, GenerateEvent, CustomEventText, ExpireOnOpen, BaseFolder, IsLetterTemplate, IsEmailTemplate, CaseSubTypeFolder, LastUpdatedTime)
  VALUES (Code, Name, Filename, Recipient, ActionDays, RemindDays, LinkedDate, StatusPred, StatusSucc, AutoPrint,
    NoOfCopies, NoOfUnits, ShowPrintDialog, IFNULL(GenerateEvent, 0), CustomEventText, IFNULL(ExpireOnOpen, 0),
    BaseFolder, IFNULL(IsLetterTemplate, 0), IFNULL(IsEmailTemplate, 0), CaseSubTypeFolder, NOW())
  ON DUPLICATE KEY UPDATE Name = VALUES(Name), Filename = VALUES(Filename), Recipient = VALUES(Recipient), ActionDays = VALUES(ActionDays),
    RemindDays = VALUES(RemindDays), LinkedDate = VALUES(LinkedDate), StatusPred = VALUES(StatusPred), StatusSucc = VALUES(StatusSucc),
    AutoPrint = VALUES(AutoPrint), NoOfCopies = VALUES(NoOfCopies), NoOfUnits = VALUES(NoOfUnits), ShowPrintDialog = VALUES(ShowPrintDialog),
    GenerateEvent = VALUES(GenerateEvent), CustomEventText = VALUES(CustomEventText), ExpireOnOpen = VALUES(ExpireOnOpen), BaseFolder = VALUES(BaseFolder),
    IsLetterTemplate = VALUES(IsLetterTemplate), IsEmailTemplate = VALUES(IsEmailTemplate), CaseSubTypeFolder = VALUES(CaseSubTypeFolder), LastUpdatedTime = NOW();
END //

-- A letter's form field maps to one entity field: ID 0 adds it or updates the letter's mapping of that form field. OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdatePDFLetterField(IN ID INT, IN LetterCode VARCHAR(50), IN PDFFormField VARCHAR(500), IN Entity VARCHAR(100),
  IN FieldName VARCHAR(100), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    SELECT MIN(f.ID) INTO OutID FROM tblPDFLetterField f WHERE f.LetterCode = LetterCode AND f.PDFFormField = PDFFormField;
  ELSE
    SET OutID = ID;
  END IF;
  IF OutID IS NULL THEN
    INSERT INTO tblPDFLetterField (LetterCode, PDFFormField, Entity, FieldName) VALUES (LetterCode, PDFFormField, Entity, FieldName);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblPDFLetterField f SET f.LetterCode = LetterCode, f.PDFFormField = PDFFormField, f.Entity = Entity, f.FieldName = FieldName WHERE f.ID = OutID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteAllPDFLetterFields(IN LetterCode VARCHAR(50))
BEGIN
  DELETE f FROM tblPDFLetterField f WHERE f.LetterCode = LetterCode;
END //

-- ID 0 adds a checklist line; its entity type and type of entity come from CheckListEntityID (kept when that is not given). OutID returns the ID.
CREATE OR REPLACE PROCEDURE uspUpdateCheckList(IN ID INT, IN Title VARCHAR(100), IN Sequence SMALLINT, IN Deleted TINYINT(1), IN UserID VARCHAR(50),
  IN WarnIfNotComplete TINYINT(1), IN CheckListEntityID INT, OUT OutID INT)
BEGIN
  IF CheckListEntityID IS NOT NULL AND NOT EXISTS (SELECT 1 FROM tblCheckListEntity e WHERE e.ID = CheckListEntityID) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'uspUpdateCheckList: no such checklist entity';
  END IF;
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblCheckList (CheckListEntityID) VALUES (CheckListEntityID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblCheckList c LEFT JOIN tblCheckListEntity e ON e.ID = IFNULL(CheckListEntityID, c.CheckListEntityID)
  SET c.CheckListEntityID = e.ID, c.EntityType = e.EntityType, c.TypeOfEntity = e.TypeOfEntity, c.Title = Title, c.Sequence = IFNULL(Sequence, 0),
    c.Deleted = IFNULL(Deleted, 0), c.WarnIfNotComplete = IFNULL(WarnIfNotComplete, 0), c.LastUpdatedTime = NOW(), c.LastUpdatedUser = UserID
  WHERE c.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspGetCheckList(IN ID INT)
BEGIN
  SELECT c.ID, c.EntityType, c.TypeOfEntity, c.Title, c.Sequence, c.Deleted, c.LastUpdatedTime, c.LastUpdatedUser, c.WarnIfNotComplete, c.CheckListEntityID
  FROM tblCheckList c WHERE c.ID = ID;
END //

-- Marks the line deleted (answers recorded against it are kept).
CREATE OR REPLACE PROCEDURE uspDeleteCheckList(IN ID INT)
BEGIN
  UPDATE tblCheckList c SET c.Deleted = 1, c.LastUpdatedTime = NOW() WHERE c.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspAddAlert(IN CaseID INT, IN UserID VARCHAR(50), IN Caption VARCHAR(50), IN Text VARCHAR(250), IN ImageIndex INT)
BEGIN
  INSERT INTO tblAlert (CaseID, UserID, TimeAdded, Caption, Text, ImageIndex) VALUES (CaseID, UserID, NOW(), Caption, Text, IFNULL(ImageIndex, 0));
END //

-- Notification for portal user ThirdPartyID added by UserID; the new ID comes back in ID.
CREATE OR REPLACE PROCEDURE uspAddNotification(IN Type CHAR(1), IN ForceConfirmation TINYINT(1), IN ThirdPartyID VARCHAR(10), IN UserID VARCHAR(10),
  IN Subject VARCHAR(50), IN Message VARCHAR(1000), IN PortalFilename VARCHAR(500), IN LinkedOrgID VARCHAR(10), OUT ID INT)
BEGIN
  INSERT INTO tblNotification (Type, ThirdPartyID, Subject, Message, AddedUserID, AddedTime, ForceConfirmation, PortalFilename, LinkedOrgID, LastUpdatedTime,
    LastUpdatedUser)
  VALUES (Type, ThirdPartyID, Subject, Message, UserID, NOW(), IFNULL(ForceConfirmation, 0), PortalFilename, LinkedOrgID, NOW(), UserID);
  SET ID = LAST_INSERT_ID();
END //

-- The notification unless deleted (IncludedDeleted shows those too) or of another Type.
CREATE OR REPLACE PROCEDURE uspGetNotificationByID(IN ID INT, IN IncludedDeleted TINYINT(1), IN Type CHAR(1))
BEGIN
  SELECT n.ID, n.Type, n.ThirdPartyID, n.Subject, n.Message, n.ExpiryTime, n.DeletedTime, n.DeletedUserID, n.AddedUserID, n.AddedTime, n.Deleted,
    n.LastUpdatedTime, n.LastUpdatedUser, n.NotificationRead, n.ForceConfirmation, n.PortalFilename
  FROM tblNotification n WHERE n.ID = ID AND (IFNULL(IncludedDeleted, 0) = 1 OR n.Deleted = 0) AND (IFNULL(Type, '') = '' OR n.Type = Type);
END //

-- Marks the notification deleted; ReturnCode 0, or -1 when there is none.
CREATE OR REPLACE PROCEDURE uspDeleteNotification(IN ID INT, OUT ReturnCode INT)
BEGIN
  UPDATE tblNotification n SET n.Deleted = 1, n.DeletedTime = IFNULL(n.DeletedTime, NOW()), n.LastUpdatedTime = NOW() WHERE n.ID = ID;
  SET ReturnCode = IF(EXISTS (SELECT 1 FROM tblNotification n WHERE n.ID = ID), 0, -1);
END //

-- ID 0 adds the item (created now by UserID unless given); OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateCorrespondancePendingReview(IN ID INT, IN Status CHAR(1), IN CaseID INT, IN RecipientReference VARCHAR(50),
  IN RecipientDetailsIndex INT, IN Filename VARCHAR(250), IN LetterCode VARCHAR(150), IN Email TINYINT(1), IN EmailFrom VARCHAR(250),
  IN EmailFromDisplayname VARCHAR(250), IN EmailTo VARCHAR(250), IN EmailBCC VARCHAR(250), IN EmailSubject VARCHAR(100), IN EmailAttachmentFilenames TEXT,
  IN CreatedBy VARCHAR(10), IN CreatedTime DATETIME, IN Authoriser VARCHAR(50), IN AuthorisedTime DATETIME, IN BillingID INT, IN UserID VARCHAR(10), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblCorrespondancePendingReview (CreatedBy, CreatedTime) VALUES (IFNULL(CreatedBy, UserID), IFNULL(CreatedTime, NOW()));
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblCorrespondancePendingReview c SET c.Status = Status, c.CaseID = CaseID, c.RecipientReference = RecipientReference,
    c.RecipientDetailsIndex = IFNULL(RecipientDetailsIndex, 0), c.Filename = Filename, c.LetterCode = LetterCode, c.Email = IFNULL(Email, 0),
    c.EmailFrom = EmailFrom, c.EmailFromDisplayName = EmailFromDisplayname, c.EmailTo = EmailTo, c.EmailBCC = EmailBCC, c.EmailSubject = EmailSubject,
    c.EmailAttachmentFilenames = EmailAttachmentFilenames, c.CreatedBy = IFNULL(CreatedBy, c.CreatedBy), c.CreatedTime = IFNULL(CreatedTime, c.CreatedTime),
    c.Authoriser = Authoriser, c.AuthorisedTime = AuthorisedTime, c.BillingID = BillingID, c.LastUpdatedTime = NOW(), c.LastUpdatedUser = UserID
  WHERE c.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspGetCorrespondancePendingReview(IN ID INT)
BEGIN
  SELECT c.ID, c.Status, c.CaseID, c.RecipientReference, c.Filename, c.LetterCode, c.Email, c.EmailFrom, c.EmailFromDisplayName, c.EmailTo, c.EmailBCC,
    c.EmailSubject, c.EmailAttachmentFilenames, c.CreatedBy, c.CreatedTime, c.Authoriser, c.AuthorisedTime, c.BillingID, c.LastUpdatedTime, c.LastUpdatedUser,
    c.RecipientDetailsIndex
  FROM tblCorrespondancePendingReview c WHERE c.ID = ID;
END //

-- Items with the status, for one authoriser or (NULL) for all, oldest first.
CREATE OR REPLACE PROCEDURE uspGetCorresspondanceByStatus(IN Status CHAR(1), IN Authoriser VARCHAR(50))
BEGIN
  SELECT c.ID, c.Status, c.CaseID, c.RecipientReference, c.Filename, c.LetterCode, c.Email, c.EmailFrom, c.EmailFromDisplayName, c.EmailTo, c.EmailBCC,
    c.EmailSubject, c.EmailAttachmentFilenames, c.CreatedBy, c.CreatedTime, c.Authoriser, c.AuthorisedTime, c.BillingID, c.LastUpdatedTime, c.LastUpdatedUser,
    c.RecipientDetailsIndex
  FROM tblCorrespondancePendingReview c WHERE c.Status = Status AND (Authoriser IS NULL OR c.Authoriser = Authoriser) ORDER BY c.CreatedTime, c.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCorrespondancePendingReview(IN ID INT)
BEGIN
  DELETE c FROM tblCorrespondancePendingReview c WHERE c.ID = ID;
END //
DELIMITER ;
