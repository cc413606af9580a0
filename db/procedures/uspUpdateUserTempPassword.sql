-- Stores a user's new-style (SHA-512) password hash.
DROP PROCEDURE IF EXISTS uspUpdateUserTempPassword;
DELIMITER //
CREATE PROCEDURE uspUpdateUserTempPassword(IN UserID VARCHAR(50), IN TempPassword VARCHAR(128))
BEGIN
  UPDATE Users u SET u.TempPassword = TempPassword WHERE u.ID = UserID;
END //
DELIMITER ;
