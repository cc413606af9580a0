DELIMITER //
-- A NULL key matches every value; columns 6 and 7 are the last update, 8 the text and 9 the date range.
CREATE OR REPLACE PROCEDURE uspRetrieveParameters(IN ParameterCode INT, IN ParameterID VARCHAR(50), IN ParameterSubID VARCHAR(50))
BEGIN
  SELECT p.Code, p.ID, p.SubID, p.CharValue, p.IntValue, p.RealValue, p.LastUpdatedTime, p.LastUpdatedUser, p.TextValue, p.DateRange
  FROM tblParameters p
  WHERE (ParameterCode IS NULL OR p.Code = ParameterCode) AND (ParameterID IS NULL OR p.ID = ParameterID)
    AND (ParameterSubID IS NULL OR p.SubID = ParameterSubID)
  ORDER BY p.Code, p.ID, p.SubID;
END //

-- Updates the record with this Code, ID and SubID or adds it; without an ID the next number within the code is used. OutID returns the ID.
CREATE OR REPLACE PROCEDURE uspUpdateParameter(IN Code INT, IN ID VARCHAR(50), IN SubID VARCHAR(50), IN `Char` VARCHAR(255), IN `Int` INT,
  IN `Real` FLOAT, IN `Text` TEXT, IN DateRange INT, IN UserID VARCHAR(50), OUT OutID VARCHAR(50))
BEGIN
  SET Code = IFNULL(Code, 0);
  IF ID IS NULL THEN
    SELECT CAST(IFNULL(MAX(CAST(p.ID AS UNSIGNED)), 0) + 1 AS CHAR) INTO ID FROM tblParameters p WHERE p.Code = Code AND p.ID REGEXP '^[0-9]+$';
  END IF;
  IF EXISTS (SELECT 1 FROM tblParameters p WHERE p.Code = Code AND p.ID = ID AND p.SubID <=> SubID) THEN
    UPDATE tblParameters p SET p.CharValue = `Char`, p.IntValue = `Int`, p.RealValue = `Real`, p.TextValue = `Text`, p.DateRange = DateRange,
      p.LastUpdatedTime = NOW(), p.LastUpdatedUser = UserID
    WHERE p.Code = Code AND p.ID = ID AND p.SubID <=> SubID;
  ELSE
    INSERT INTO tblParameters (Code, ID, SubID, CharValue, IntValue, RealValue, TextValue, DateRange, LastUpdatedTime, LastUpdatedUser)
    VALUES (Code, ID, SubID, `Char`, `Int`, `Real`, `Text`, DateRange, NOW(), UserID);
  END IF;
  SET OutID = ID;
END //
DELIMITER ;
