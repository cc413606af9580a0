DELIMITER //
CREATE OR REPLACE PROCEDURE uspRetrieveCaseInjury(IN CaseID INT)
BEGIN
  SELECT i.ID, i.CaseID, i.InjuryType, i.Whiplash, i.Fracture, i.InjurySubType, i.InjuryDescription, i.LastUpdatedTime, i.LastUpdatedUser
  FROM tblCaseInjury i WHERE i.CaseID = CaseID ORDER BY i.ID;
END //

-- ID 0 adds an injury to the case, otherwise updates it.
CREATE OR REPLACE PROCEDURE uspUpdateCaseInjury(IN ID INT, IN CaseID INT, IN InjuryType CHAR(2), IN Whiplash TINYINT(1), IN Fracture TINYINT(1),
  IN InjurySubType CHAR(2), IN InjuryDescription VARCHAR(500), IN UserID VARCHAR(50))
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblCaseInjury (CaseID, InjuryType, Whiplash, Fracture, InjurySubType, InjuryDescription, LastUpdatedTime, LastUpdatedUser)
    VALUES (CaseID, InjuryType, Whiplash, Fracture, InjurySubType, InjuryDescription, NOW(), UserID);
  ELSE
    UPDATE tblCaseInjury i SET i.InjuryType = InjuryType, i.Whiplash = Whiplash, i.Fracture = Fracture, i.InjurySubType = InjurySubType,
      i.InjuryDescription = InjuryDescription, i.LastUpdatedTime = NOW(), i.LastUpdatedUser = UserID
    WHERE i.ID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCaseInjury(IN ID INT)
BEGIN
  DELETE i FROM tblCaseInjury i WHERE i.ID = ID;
END //
DELIMITER ;
