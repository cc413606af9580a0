-- VAT returns; a locked return closes its period to edits (uspGetLockedDate).
CREATE TABLE IF NOT EXISTS tblVATReturn (
  ID INT AUTO_INCREMENT PRIMARY KEY, StartDate DATE NOT NULL, EndDate DATE NOT NULL, Locked TINYINT(1) NOT NULL DEFAULT 0,
  LockedTime DATETIME NULL, LockedUser VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL
);
