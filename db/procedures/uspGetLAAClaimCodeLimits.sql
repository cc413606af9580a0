-- Claim code limits of an LAA area (all areas when AreaCode is NULL) in a fee-limits date range: ClaimCodeRule, Area, DateRange, Type, Limit.
DROP PROCEDURE IF EXISTS uspGetLAAClaimCodeLimits;
DELIMITER //
CREATE PROCEDURE uspGetLAAClaimCodeLimits(IN AreaCode VARCHAR(10), IN DateRange INT)
BEGIN
  SELECT l.ClaimCodeRule, l.Area, l.DateRange, l.Type, l.ClaimLimit
    FROM LAAClaimCodeLimits l
    WHERE l.DateRange = DateRange AND (AreaCode IS NULL OR l.Area = AreaCode)
    ORDER BY l.ClaimCodeRule, l.Area;
END //
DELIMITER ;
