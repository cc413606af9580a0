DELIMITER //
-- ID 0 adds a subscription; ReturnCode 0 = saved, -1 = no subscription with this ID.
CREATE OR REPLACE PROCEDURE uspUpdateSMSSubscription(IN ID INT, IN Status VARCHAR(10), IN EventDate DATETIME, IN VRN VARCHAR(10), IN Make VARCHAR(50),
  IN Model VARCHAR(50), IN Type VARCHAR(15), IN Mobile VARCHAR(20), IN Name VARCHAR(50), IN LinkedJobID INT, IN LinkedClientID VARCHAR(10),
  IN LastSentDate DATETIME, IN UserID VARCHAR(10), OUT ReturnCode INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblSMSSubscription (Status, EventDate, VRN, Make, Model, Type, Mobile, Name, LinkedJobID, LinkedClientID, LastSentDate, LastUpdatedTime, LastUpdatedUser)
    VALUES (IFNULL(Status, 'Active'), EventDate, VRN, Make, Model, Type, Mobile, Name, LinkedJobID, LinkedClientID, LastSentDate, NOW(), UserID);
    SET ReturnCode = 0;
  ELSE
    UPDATE tblSMSSubscription s SET s.Status = IFNULL(Status, s.Status), s.EventDate = EventDate, s.VRN = VRN, s.Make = Make, s.Model = Model,
      s.Type = IFNULL(Type, s.Type), s.Mobile = Mobile, s.Name = Name, s.LinkedJobID = LinkedJobID, s.LinkedClientID = LinkedClientID,
      s.LastSentDate = LastSentDate, s.LastUpdatedTime = NOW(), s.LastUpdatedUser = UserID
    WHERE s.ID = ID;
    SET ReturnCode = IF(EXISTS (SELECT 1 FROM tblSMSSubscription s WHERE s.ID = ID), 0, -1);
  END IF;
END //

-- Active reminders of this type whose reminder is due today: the first from IntValue days (default 30) before the event date, the second
-- from RealValue days (default 7) before it, both of parameter 10082 with the type as ID; FirstReminder says which one.
CREATE OR REPLACE PROCEDURE uspGetDueSMSMessages(IN Type VARCHAR(15))
BEGIN
  DECLARE d1 INT;
  DECLARE d2 INT;
  SELECT IFNULL(MAX(p.IntValue), 30), IFNULL(MAX(CAST(p.RealValue AS INT)), 7) INTO d1, d2 FROM tblParameters p WHERE p.Code = 10082 AND p.ID = Type;
  SELECT s.ID, s.Status, s.EventDate, s.VRN, s.Make, s.Model, s.Type, s.Mobile, s.Name, s.LinkedJobID, s.LinkedClientID, s.LastSentDate,
    IF(s.LastSentDate >= s.FirstReminderDate, 'Second', 'First') AS FirstReminder, s.FirstReminderDate, s.SecondReminderDate
  FROM (SELECT x.*, CAST(DATE(x.EventDate) - INTERVAL d1 DAY AS DATETIME) AS FirstReminderDate,
      CAST(DATE(x.EventDate) - INTERVAL d2 DAY AS DATETIME) AS SecondReminderDate
    FROM tblSMSSubscription x WHERE x.Type = Type AND x.Status = 'Active' AND DATE(x.EventDate) >= CURDATE()) s
  WHERE (CURDATE() >= s.FirstReminderDate AND (s.LastSentDate IS NULL OR s.LastSentDate < s.FirstReminderDate))
    OR (CURDATE() >= s.SecondReminderDate AND s.LastSentDate >= s.FirstReminderDate AND s.LastSentDate < s.SecondReminderDate)
  ORDER BY s.EventDate, s.ID;
END //

-- Reminders of this type whose event date has passed and that were neither converted to a job nor archived.
CREATE OR REPLACE PROCEDURE uspGetExpiredAndUncovertedMOTReminders(IN Type VARCHAR(15))
BEGIN
  SELECT s.ID, s.Status, s.EventDate, s.VRN, s.Make, s.Model, s.Type, s.Mobile, s.Name, s.LinkedJobID, s.LinkedClientID, s.LastSentDate
  FROM tblSMSSubscription s WHERE s.Type = Type AND s.Status IN ('Active', 'Expired') AND DATE(s.EventDate) < CURDATE() ORDER BY s.EventDate, s.ID;
END //

CREATE OR REPLACE PROCEDURE uspAddSMSAudit(IN SMSSubscriptionID INT, IN Action VARCHAR(250), IN UserID VARCHAR(10))
BEGIN
  INSERT INTO tblSMSAudit (SMSSubscriptionID, Action, EventDate, LastUpdatedUser) VALUES (SMSSubscriptionID, Action, NOW(), UserID);
END //
DELIMITER ;
