DELIMITER //
-- One diary entry by its ID, in the columns of uspGetAppointment.
CREATE OR REPLACE PROCEDURE uspGetAppointmentByID(IN UniqueID INT)
BEGIN
  SELECT a.UniqueID, a.Type, a.StartDate, a.EndDate, a.AllDay, a.Subject, a.Location, a.Description, a.Status, a.Label, a.ResourceID, a.ReminderInfo,
    a.RecurrenceInfo, a.OutLookEntryID, a.Custom_AppointmentType, a.Custom_SubType, a.Custom_LinkedID, a.Custom_BranchID
  FROM tblAppointments a WHERE a.UniqueID = UniqueID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteAppointmentByID(IN UniqueID INT)
BEGIN
  DELETE a FROM tblAppointments a WHERE a.UniqueID = UniqueID;
END //

-- A NULL UniqueID adds the calendar resource; OutUniqueID returns its ID (0 when there is none to update).
CREATE OR REPLACE PROCEDURE uspUpdateResource(IN UniqueID INT, IN ResourceID TEXT, IN ResourceName VARCHAR(50), IN ResourceID2 VARCHAR(1024),
  IN ResourceType VARCHAR(10), OUT OutUniqueID INT)
BEGIN
  IF IFNULL(UniqueID, 0) = 0 THEN
    INSERT INTO tblResource (ResourceID, ResourceName, ResourceID2, ResourceType) VALUES (ResourceID, ResourceName, ResourceID2, ResourceType);
    SET OutUniqueID = LAST_INSERT_ID();
  ELSE
    UPDATE tblResource r SET r.ResourceID = ResourceID, r.ResourceName = ResourceName, r.ResourceID2 = ResourceID2, r.ResourceType = ResourceType
    WHERE r.UniqueID = UniqueID;
    SET OutUniqueID = IF(EXISTS (SELECT 1 FROM tblResource r WHERE r.UniqueID = UniqueID), UniqueID, 0);
  END IF;
END //
DELIMITER ;
