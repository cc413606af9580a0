DELIMITER //
-- Tasks. AutoReminder arrives as 'Y'/'N'.
-- Column 15 describes LinkedReference: the property for type P, else the organisation.
CREATE OR REPLACE PROCEDURE uspRetrieveTask(IN ID INT)
BEGIN
  SELECT t.ID, t.Status, t.Type, t.UserID, t.LinkedReference, t.Task, t.Priority, t.StartDate, t.DueDate, t.CompletedDate, t.Overdue,
    t.AutoReminder, t.ReminderDate, t.UpdateTime, t.UpdateUser,
    IF(t.Type = 'P', (SELECT IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) FROM tblProperty p WHERE CAST(p.ID AS CHAR) = t.LinkedReference),
      (SELECT o.Name FROM tblOrganisation o WHERE o.ID = t.LinkedReference)) AS LinkedDescription,
    t.CompletedUser, t.ExpireOnOpen, t.AppointmentID
  FROM tblTask t WHERE t.ID = ID;
END //

-- Tasks by linked reference, type and user (NULL = any), the earliest due first.
CREATE OR REPLACE PROCEDURE uspRetrieveTasks(IN LinkedReference VARCHAR(20), IN TaskType CHAR(1), IN UserID VARCHAR(50))
BEGIN
  SELECT t.ID, t.Status, t.Type, t.UserID, t.LinkedReference, t.Task, t.Priority, t.StartDate, t.DueDate, t.CompletedDate, t.Overdue,
    t.AutoReminder, t.ReminderDate, t.UpdateTime, t.UpdateUser,
    IF(t.Type = 'P', (SELECT IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) FROM tblProperty p WHERE CAST(p.ID AS CHAR) = t.LinkedReference),
      (SELECT o.Name FROM tblOrganisation o WHERE o.ID = t.LinkedReference)) AS LinkedDescription,
    t.CompletedUser, t.ExpireOnOpen, t.AppointmentID
  FROM tblTask t
  WHERE (LinkedReference IS NULL OR t.LinkedReference = LinkedReference) AND (TaskType IS NULL OR t.Type = TaskType)
    AND (UserID IS NULL OR t.UserID = UserID)
  ORDER BY t.DueDate IS NULL, t.DueDate, t.ID;
END //

CREATE OR REPLACE PROCEDURE uspInsertTask(IN Type CHAR(1), IN Status CHAR(1), IN UserID VARCHAR(50), IN LinkedReference VARCHAR(20),
  IN Task VARCHAR(1000), IN Priority CHAR(1), IN DueDate DATETIME, IN Overdue CHAR(1), IN StartDate DATETIME, IN CompletedDate DATETIME,
  IN AutoReminder CHAR(1), IN ReminderDate DATETIME, IN UpdateTime DATETIME, IN UpdateUser VARCHAR(50), IN ExpireOnOpen TINYINT(1),
  IN AppointmentID INT, OUT `Identity` INT)
BEGIN
  INSERT INTO tblTask (Status, Type, UserID, LinkedReference, Task, Priority, StartDate, DueDate, CompletedDate, Overdue, AutoReminder,
    ReminderDate, UpdateTime, UpdateUser, ExpireOnOpen, AppointmentID)
  VALUES (Status, Type, UserID, LinkedReference, Task, Priority, StartDate, DueDate, CompletedDate, IFNULL(Overdue, 'N'),
    IFNULL(AutoReminder, 'N'), ReminderDate, IFNULL(UpdateTime, NOW()), UpdateUser, IFNULL(ExpireOnOpen, 0), AppointmentID);
  SET `Identity` = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateTask(IN ID INT, IN Type CHAR(1), IN Status CHAR(1), IN UserID VARCHAR(50), IN LinkedReference VARCHAR(20),
  IN Task VARCHAR(1000), IN Priority CHAR(1), IN DueDate DATETIME, IN Overdue CHAR(1), IN CompletedDate DATETIME, IN StartDate DATETIME,
  IN AutoReminder CHAR(1), IN ReminderDate DATETIME, IN UpdateTime DATETIME, IN UpdateUser VARCHAR(50), IN ExpireOnOpen TINYINT(1),
  IN AppointmentID INT)
BEGIN
  UPDATE tblTask t SET t.Type = Type, t.Status = Status, t.UserID = UserID, t.LinkedReference = LinkedReference, t.Task = Task,
    t.Priority = Priority, t.DueDate = DueDate, t.Overdue = IFNULL(Overdue, 'N'), t.CompletedDate = CompletedDate, t.StartDate = StartDate,
    t.AutoReminder = IFNULL(AutoReminder, 'N'), t.ReminderDate = ReminderDate, t.UpdateTime = IFNULL(UpdateTime, NOW()),
    t.UpdateUser = UpdateUser, t.ExpireOnOpen = IFNULL(ExpireOnOpen, 0), t.AppointmentID = AppointmentID,
    t.CompletedUser = IF(Status = 'C', IFNULL(t.CompletedUser, UpdateUser), NULL)
  WHERE t.ID = ID;
END //

-- Updates the task of this type linked to LinkedReference (the given ID first), adding it when there is none.
CREATE OR REPLACE PROCEDURE uspUpdateTaskByLinkedReferenceTask(IN ID INT, IN Type CHAR(1), IN Status CHAR(1), IN LinkedReference VARCHAR(20),
  IN Task VARCHAR(1000), IN Priority CHAR(1), IN DueDate DATETIME, IN Overdue CHAR(1), IN CompletedDate DATETIME, IN StartDate DATETIME,
  IN AutoReminder CHAR(1), IN ReminderDate DATETIME, IN UpdateTime DATETIME, IN UpdateUser VARCHAR(50))
BEGIN
  DECLARE tid INT;
  SELECT t.ID INTO tid FROM tblTask t WHERE (t.ID = ID OR (t.LinkedReference = LinkedReference AND t.Type = Type AND t.Task = Task))
  ORDER BY t.ID = ID DESC, t.ID DESC LIMIT 1;
  IF tid IS NULL THEN
    INSERT INTO tblTask (Status, Type, UserID, LinkedReference, Task, Priority, StartDate, DueDate, CompletedDate, Overdue, AutoReminder,
      ReminderDate, UpdateTime, UpdateUser)
    VALUES (Status, Type, UpdateUser, LinkedReference, Task, Priority, StartDate, DueDate, CompletedDate, IFNULL(Overdue, 'N'),
      IFNULL(AutoReminder, 'N'), ReminderDate, IFNULL(UpdateTime, NOW()), UpdateUser);
  ELSE
    UPDATE tblTask t SET t.Type = Type, t.Status = Status, t.LinkedReference = LinkedReference, t.Task = Task, t.Priority = Priority,
      t.DueDate = DueDate, t.Overdue = IFNULL(Overdue, 'N'), t.CompletedDate = CompletedDate, t.StartDate = StartDate,
      t.AutoReminder = IFNULL(AutoReminder, 'N'), t.ReminderDate = ReminderDate, t.UpdateTime = IFNULL(UpdateTime, NOW()),
      t.UpdateUser = UpdateUser
    WHERE t.ID = tid;
  END IF;
END //

-- The tasks linked to LinkedReference, only those with this text when given.
CREATE OR REPLACE PROCEDURE uspDeleteTaskByLinkedReferenceTask(IN LinkedReference VARCHAR(20), IN Task VARCHAR(1000))
BEGIN
  DELETE t FROM tblTask t WHERE t.LinkedReference = LinkedReference AND (Task IS NULL OR t.Task = Task);
END //

CREATE OR REPLACE PROCEDURE uspCompleteTask(IN ID INT, IN UserID VARCHAR(50))
BEGIN
  UPDATE tblTask t SET t.Status = 'C', t.CompletedDate = CURDATE(), t.CompletedUser = UserID, t.Overdue = 'N', t.UpdateTime = NOW(),
    t.UpdateUser = UserID
  WHERE t.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteTask(IN ID INT)
BEGIN
  DELETE t FROM tblTask t WHERE t.ID = ID;
END //

-- All tasks of a type with this status (NULL = any status).
CREATE OR REPLACE PROCEDURE uspDeleteTasks(IN Type CHAR(1), IN Status CHAR(1))
BEGIN
  DELETE t FROM tblTask t WHERE t.Type = Type AND (Status IS NULL OR t.Status = Status);
END //
DELIMITER ;
