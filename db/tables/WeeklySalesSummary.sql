-- Notes and lock of a branch's weekly sales summary, keyed by the week's end date.
CREATE TABLE IF NOT EXISTS tblWeeklySalesSummary (
  BranchID INT NOT NULL, WeekEndDate DATE NOT NULL, WeekNotes VARCHAR(1024) NULL, WeekLocked TINYINT(1) NOT NULL DEFAULT 0,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, PRIMARY KEY (BranchID, WeekEndDate)
);
