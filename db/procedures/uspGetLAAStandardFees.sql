-- Magistrates' court standard fee schedule for a fee date range, LAA area and standard fee category; an area's own row before the all-areas row (AreaCode NULL).
DROP PROCEDURE IF EXISTS uspGetLAAStandardFees;
DELIMITER //
CREATE PROCEDURE uspGetLAAStandardFees(IN DateRange INT, IN AreaCode VARCHAR(10), IN StandardFeeCategory VARCHAR(20))
BEGIN
  SELECT f.LowerStandardFee, f.LowerStandardFeeLimit, f.HigherStandardFee, f.HigherStandardFeeLimit, f.UpliftPercent, f.TravelWaitingLimit
    FROM LAAStandardFees f
    WHERE f.DateRange = DateRange AND f.StandardFeeCategory = StandardFeeCategory AND (f.AreaCode = AreaCode OR f.AreaCode IS NULL)
    ORDER BY f.AreaCode IS NULL
    LIMIT 1;
END //
DELIMITER ;
