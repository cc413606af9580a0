-- A client site's timesheet exception on a day (e.g. a scheduled day with no timesheet), once reconciled with a narrative.
CREATE TABLE IF NOT EXISTS tblTimesheetClientException (
  ClientSectionID INT NOT NULL, Date DATE NOT NULL, Reconciled TINYINT(1) NOT NULL DEFAULT 0, Narrative VARCHAR(255) NULL, LastUpdatedTime DATETIME NULL,
  LastUpdatedUser VARCHAR(10) NULL, PRIMARY KEY (ClientSectionID, Date)
);
