-- Deletes one loss row.
DROP PROCEDURE IF EXISTS uspDeleteLossDetails;
DELIMITER //
CREATE PROCEDURE uspDeleteLossDetails(IN ID INT)
BEGIN
  DELETE FROM LossDetails WHERE LossDetails.ID = ID;
END //
DELIMITER ;
