DELIMITER //
-- ID 0 adds a layout, otherwise updates (renames) it; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateSavedReport(IN ID INT, IN ReportID VARCHAR(10), IN ReportName VARCHAR(100), IN UserGroup VARCHAR(100),
  IN UserDescription VARCHAR(1024), IN ReportData LONGBLOB, IN LinkedReportData LONGBLOB, IN LinkedReport2Data LONGBLOB, IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO SavedReport (ReportID, ReportName, UserGroup, UserDescription, ReportData, LinkedReportData, LinkedReport2Data, LastUpdatedUser, LastUpdatedTime)
    VALUES (ReportID, ReportName, UserGroup, UserDescription, ReportData, LinkedReportData, LinkedReport2Data, UserID, NOW());
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE SavedReport s SET s.ReportID = ReportID, s.ReportName = ReportName, s.UserGroup = UserGroup, s.UserDescription = UserDescription,
      s.ReportData = ReportData, s.LinkedReportData = LinkedReportData, s.LinkedReport2Data = LinkedReport2Data, s.LastUpdatedUser = UserID, s.LastUpdatedTime = NOW()
    WHERE s.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetSavedReport(IN ID INT)
BEGIN
  SELECT s.ID, s.ReportID, t.ReportType, s.ReportName, s.UserGroup, s.UserDescription, s.ReportData, s.LinkedReportData, s.LinkedReport2Data,
    s.LastUpdatedTime, s.LastUpdatedUser, s.IsSystemReport, t.IsTemplate, t.IsRTF, t.IsDashboard
  FROM SavedReport s LEFT JOIN SavedReportType t ON t.ReportID = s.ReportID WHERE s.ID = ID;
END //

-- A report's layouts (every report's when ReportID is NULL); system layouts only when asked; narrowed to templates, RTF or dashboards.
CREATE OR REPLACE PROCEDURE uspGetSavedReports(IN ReportID VARCHAR(10), IN IncludeSystemReports TINYINT(1), IN TemplatesOnly TINYINT(1),
  IN RTFOnly TINYINT(1), IN DashboardsOnly TINYINT(1))
BEGIN
  SELECT s.ID, s.ReportID, t.ReportType, s.ReportName, s.UserGroup, s.UserDescription, s.ReportData, s.LinkedReportData, s.LinkedReport2Data,
    s.LastUpdatedTime, s.LastUpdatedUser, s.IsSystemReport, t.IsTemplate, t.IsRTF, t.IsDashboard
  FROM SavedReport s LEFT JOIN SavedReportType t ON t.ReportID = s.ReportID
  WHERE (ReportID IS NULL OR s.ReportID = ReportID) AND (IncludeSystemReports OR NOT s.IsSystemReport)
    AND (NOT TemplatesOnly OR t.IsTemplate) AND (NOT RTFOnly OR t.IsRTF) AND (NOT DashboardsOnly OR t.IsDashboard)
  ORDER BY t.ReportType, s.UserGroup DESC, s.ReportName;
END //

CREATE OR REPLACE PROCEDURE uspDeleteSavedReport(IN ID INT)
BEGIN
  DELETE s FROM SavedReport s WHERE s.ID = ID;
END //
DELIMITER ;
