-- Rota of a client site from EffectiveFrom: the hours an employee works each day (1 Monday .. 7 Sunday) of odd (O) and even (E) ISO weeks.
CREATE TABLE IF NOT EXISTS tblRota (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, ClientSectionID INT NOT NULL, EffectiveFrom DATE NOT NULL, EmployeeID VARCHAR(10) NOT NULL, WeekType CHAR(1) NOT NULL,
  DayOfWeek TINYINT NOT NULL, Hours TIME NOT NULL, Rate CHAR(3) NULL, Narrative VARCHAR(255) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblRota_Section (ClientSectionID, EffectiveFrom), KEY IX_tblRota_Employee (EmployeeID)
);
