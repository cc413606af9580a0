-- Report layouts saved per report (ReportID); the report's name and kind come from SavedReportType.
CREATE TABLE IF NOT EXISTS SavedReportType (
  ReportID VARCHAR(10) PRIMARY KEY, ReportType VARCHAR(100) NOT NULL,
  IsTemplate TINYINT(1) NOT NULL DEFAULT 0, IsRTF TINYINT(1) NOT NULL DEFAULT 0, IsDashboard TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS SavedReport (
  ID INT AUTO_INCREMENT PRIMARY KEY, ReportID VARCHAR(10) NOT NULL, ReportName VARCHAR(100) NOT NULL, UserGroup VARCHAR(100) NULL,
  UserDescription VARCHAR(1024) NULL, ReportData LONGBLOB NULL, LinkedReportData LONGBLOB NULL, LinkedReport2Data LONGBLOB NULL,
  IsSystemReport TINYINT(1) NOT NULL DEFAULT 0, LastUpdatedUser VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL,
  KEY IX_SavedReport_ReportID (ReportID)
);
