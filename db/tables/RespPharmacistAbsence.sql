-- Absences of the responsible pharmacist during a sign-in (RPRecordID = tblRespPharmacist.ID).
CREATE TABLE IF NOT EXISTS tblRespPharmacistAbsence (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, RPRecordID INT NOT NULL, AbsenceStart DATETIME NULL, AbsenceEnd DATETIME NULL, Reason VARCHAR(100) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblRespPharmacistAbsence_RP (RPRecordID)
);
