DELIMITER //
-- Columns by position: name, main value, secondary string, int, decimal, plain string.
CREATE OR REPLACE PROCEDURE uspGetSettings()
BEGIN
  SELECT s.SettingName, s.SettingValue, s.SecondaryValue, s.IntValue, s.DecimalValue, s.StringValue FROM tblSettings s ORDER BY s.SettingName;
END //
DELIMITER ;
