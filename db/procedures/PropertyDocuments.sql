DELIMITER //
-- Letter templates, portal documents, checklist answers and history lines.
CREATE OR REPLACE PROCEDURE uspRetrieveLetter(IN Code VARCHAR(10))
BEGIN
  SELECT l.Code, l.Name, l.FileName, l.Recipient, l.ActionDays, l.RemindDays, l.LinkedDate, l.StatusPred, l.StatusSucc, l.AutoPrint, l.NoOfCopies,
    l.NoOfUnits, l.ShowPrintDialog, l.GenerateEvent, l.CustomEventText, l.ExpireOnOpen, l.BaseFolder, l.IsLetterTemplate, l.IsEmailTemplate, l.CaseSubTypeFolder
  FROM tblLetter l WHERE l.Code = Code;
END //

-- A code already in use is refused.
CREATE OR REPLACE PROCEDURE uspInsertLetter(IN Code VARCHAR(10), IN Name VARCHAR(50), IN FileName VARCHAR(50), IN Recipient VARCHAR(30),
  IN ActionDays INT, IN RemindDays INT, IN LinkedDate VARCHAR(20))
BEGIN
  IF EXISTS (SELECT 1 FROM tblLetter l WHERE l.Code = Code) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A letter with this code already exists';
  END IF;
  INSERT INTO tblLetter (Code, Name, FileName, Recipient, ActionDays, RemindDays, LinkedDate, AutoPrint, NoOfCopies, NoOfUnits, ShowPrintDialog,
    LastUpdatedTime)
  VALUES (Code, Name, FileName, Recipient, ActionDays, RemindDays, LinkedDate, 'N', 1, 0, 'N', NOW());
END //

-- An unknown code is an error.
CREATE OR REPLACE PROCEDURE uspUpdateLetter(IN Code VARCHAR(10), IN Name VARCHAR(50), IN FileName VARCHAR(50), IN Recipient VARCHAR(30),
  IN ActionDays INT, IN RemindDays INT, IN LinkedDate VARCHAR(20))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM tblLetter l WHERE l.Code = Code) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'No letter has this code';
  END IF;
  UPDATE tblLetter l SET l.Name = Name, l.FileName = FileName, l.Recipient = Recipient, l.ActionDays = ActionDays, l.RemindDays = RemindDays,
    l.LinkedDate = LinkedDate, l.LastUpdatedTime = NOW()
  WHERE l.Code = Code;
END //

CREATE OR REPLACE PROCEDURE uspUpdatePortalDocument(IN ID INT, IN Status VARCHAR(10), IN UserID VARCHAR(50))
BEGIN
  UPDATE tblPortalDocument d SET d.Status = Status, d.LastUpdatedTime = NOW(), d.LastUpdatedUser = UserID WHERE d.ID = ID;
END //

-- The checklist lines for this entity type and kind of entity (lines without a kind serve every kind), each with the entity's answer if any.
CREATE OR REPLACE PROCEDURE uspGetChecklistData(IN EntityID VARCHAR(10), IN EntityType CHAR(1), IN TypeOFEntity VARCHAR(10))
BEGIN
  SELECT c.ID, c.Title, c.WarnIfNotComplete, d.ID, d.EntityID, d.Date, d.Notes, d.OtherData1, d.LastUpdatedTime, d.LastUpdatedUser
  FROM tblCheckList c LEFT JOIN tblCheckListData d ON d.CheckListID = c.ID AND d.EntityID = EntityID
  WHERE c.Deleted = 0 AND c.EntityType = EntityType AND (c.TypeOfEntity IS NULL OR c.TypeOfEntity = '' OR c.TypeOfEntity = TypeOFEntity)
  ORDER BY c.Sequence, c.ID;
END //

-- Saves the entity's answer to a checklist line (ID 0 finds it by line and entity); OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateChecklistData(IN ID INT, IN EntityID VARCHAR(10), IN Date DATETIME, IN Notes VARCHAR(1024),
  IN OtherData1 VARCHAR(50), IN User VARCHAR(50), IN ChecklistID INT, OUT OutID INT)
BEGIN
  SELECT d.ID INTO OutID FROM tblCheckListData d WHERE d.ID = ID OR (d.CheckListID = ChecklistID AND d.EntityID = EntityID)
  ORDER BY d.ID = ID DESC LIMIT 1;
  IF OutID IS NULL THEN
    INSERT INTO tblCheckListData (CheckListID, EntityID, Date, Notes, OtherData1, LastUpdatedTime, LastUpdatedUser)
    VALUES (ChecklistID, EntityID, Date, Notes, OtherData1, NOW(), User);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblCheckListData d SET d.Date = Date, d.Notes = Notes, d.OtherData1 = OtherData1, d.LastUpdatedTime = NOW(), d.LastUpdatedUser = User
    WHERE d.ID = OutID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspAddHistoryEvent(IN OrgID VARCHAR(50), IN ThirdPartyID VARCHAR(50), IN JobID INT, IN HistoryUserID VARCHAR(50),
  IN Narrative TEXT, IN TypeofEntry CHAR(1), IN FileName VARCHAR(500), IN UserID VARCHAR(50))
BEGIN
  INSERT INTO tblHistory (OrgID, ThirdPartyID, JobID, HistoryUserID, Narrative, TypeofEntry, FileName, EventTime, LastUpdatedUser)
  VALUES (OrgID, ThirdPartyID, NULLIF(JobID, 0), IFNULL(HistoryUserID, UserID), Narrative, TypeofEntry, FileName, NOW(), UserID);
END //
DELIMITER ;
