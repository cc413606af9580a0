DELIMITER //
-- ID 0 adds the case's header (one per case), otherwise updates it; OutID returns the header's ID.
CREATE OR REPLACE PROCEDURE uspUpdateClaimValuesHeader(IN ID INT, IN CaseID INT, IN TransactionDate DATETIME, IN Type VARCHAR(250),
  IN UserID VARCHAR(50), IN ClaimValueUsedForCalcs DECIMAL(19,4), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblClaimValuesHeader (CaseID, TransactionDate, Type, ClaimValueUsedForCalcs, LastUpdatedTime, LastUpdatedUser, AddedTime, AddedUser)
    VALUES (CaseID, TransactionDate, Type, ClaimValueUsedForCalcs, NOW(), UserID, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblClaimValuesHeader h SET h.CaseID = CaseID, h.TransactionDate = TransactionDate, h.Type = Type,
      h.ClaimValueUsedForCalcs = ClaimValueUsedForCalcs, h.LastUpdatedTime = NOW(), h.LastUpdatedUser = UserID
    WHERE h.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetClaimValuesHeader(IN CaseID INT)
BEGIN
  SELECT h.ID, h.CaseID, h.TransactionDate, h.Type, h.LastUpdatedTime, h.LastUpdatedUser, h.ClaimValueUsedForCalcs, h.AddedTime
  FROM tblClaimValuesHeader h WHERE h.CaseID = CaseID;
END //

CREATE OR REPLACE PROCEDURE uspGetClaimValuesTransactions(IN HeaderID INT)
BEGIN
  SELECT t.ID, t.HeaderID, t.FeeID, t.Description, t.Section, t.Rate, t.Fee, t.Quantity, t.Total
  FROM tblClaimValuesTransactions t WHERE t.HeaderID = HeaderID ORDER BY t.Section, t.ID;
END //

-- The header's transactions go with it (ON DELETE CASCADE).
CREATE OR REPLACE PROCEDURE uspDeleteClaimValuesHeader(IN CaseID INT)
BEGIN
  DELETE h FROM tblClaimValuesHeader h WHERE h.CaseID = CaseID;
END //
DELIMITER ;
