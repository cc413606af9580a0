DELIMITER //
-- Deletes the parameter record with exactly this Code, ID and SubID (a NULL SubID is the record without one).
CREATE OR REPLACE PROCEDURE uspDeleteParameter(IN Code INT, IN ID VARCHAR(50), IN SubID VARCHAR(50))
BEGIN
  DELETE p FROM tblParameters p WHERE p.Code = Code AND p.ID <=> ID AND p.SubID <=> SubID;
END //

-- A code's records as a lookup list (columns of uspRetrieveParameters), in display order: IntValue, then CharValue.
CREATE OR REPLACE PROCEDURE uspGetDynamicLookupList(IN ParameterCode INT)
BEGIN
  SELECT p.Code, p.ID, p.SubID, p.CharValue, p.IntValue, p.RealValue, p.LastUpdatedTime, p.LastUpdatedUser, p.TextValue, p.DateRange
  FROM tblParameters p WHERE p.Code = ParameterCode ORDER BY p.IntValue, p.CharValue, p.ID, p.SubID;
END //
DELIMITER ;
