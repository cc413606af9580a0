DELIMITER //
-- Adds (ID 0) or updates a recurring payment; OutID is its ID.
CREATE OR REPLACE PROCEDURE uspUpdateRecurringPayment(IN ID INT, IN RecurrenceInfo TEXT, IN Type VARCHAR(10), IN BranchID INT, IN OrgID VARCHAR(10),
  IN PropertyID INT, IN PaymentType VARCHAR(50), IN Department VARCHAR(50), IN Ref VARCHAR(1024), IN Notes VARCHAR(2048), IN VATNumber VARCHAR(15),
  IN VATRate DECIMAL(9,4), IN NonVAT VARCHAR(1), IN ECSupply VARCHAR(1), IN ISOCurrencyCode CHAR(3), IN ValueNET DECIMAL(19,4), IN ValueVAT DECIMAL(19,4),
  IN ValueGross DECIMAL(19,4), IN BaseISOCurrencyCode CHAR(3), IN BaseCurrencyValueNET DECIMAL(19,4), IN BaseCurrencyValueVAT DECIMAL(19,4),
  IN BaseCurrencyValueGross DECIMAL(19,4), IN PaymentStatus VARCHAR(1), IN PaymentMethod VARCHAR(1), IN PaymentRef VARCHAR(50),
  IN AdjustmentType VARCHAR(1), IN Flag VARCHAR(1), IN LockUser VARCHAR(10), IN LastPaymentRecordDate DATETIME, IN UserID VARCHAR(10),
  IN BankAccountID INT, OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblRecurringPayment (Type) VALUES (Type);
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblRecurringPayment r SET r.RecurrenceInfo = RecurrenceInfo, r.Type = Type, r.BranchID = BranchID, r.OrgID = NULLIF(OrgID, ''),
    r.PropertyID = NULLIF(PropertyID, 0), r.PaymentType = PaymentType, r.Department = Department, r.Ref = Ref, r.Notes = Notes, r.VATNumber = VATNumber,
    r.VATRate = VATRate, r.NonVAT = NonVAT, r.ECSupply = ECSupply, r.ISOCurrencyCode = ISOCurrencyCode, r.ValueNET = IFNULL(ValueNET, 0),
    r.ValueVAT = IFNULL(ValueVAT, 0), r.ValueGross = IFNULL(ValueGross, 0), r.BaseISOCurrencyCode = BaseISOCurrencyCode,
    r.BaseCurrencyValueNET = BaseCurrencyValueNET, r.BaseCurrencyValueVAT = BaseCurrencyValueVAT, r.BaseCurrencyValueGross = BaseCurrencyValueGross,
    r.PaymentStatus = PaymentStatus, r.PaymentMethod = PaymentMethod, r.PaymentRef = PaymentRef, r.AdjustmentType = AdjustmentType, r.Flag = Flag,
    r.LockUser = LockUser, r.LastPaymentRecordDate = LastPaymentRecordDate, r.BankAccountID = BankAccountID, r.LastUpdatedTime = NOW(),
    r.LastUpdatedUser = UserID
  WHERE r.ID = OutID;
END //

-- The payment in RecurringPayment.Read's column positions, then its child payments.
CREATE OR REPLACE PROCEDURE uspGetRecurringPayment(IN ID INT)
BEGIN
  SELECT r.ID, r.RecurrenceInfo, r.Type, r.BranchID, r.OrgID, r.PropertyID, r.PaymentType, r.Department, r.Ref, r.Notes, r.VATNumber, r.VATRate,
    r.NonVAT, r.ECSupply, r.ISOCurrencyCode, r.ValueNET, r.ValueVAT, r.ValueGross, r.BaseISOCurrencyCode, r.BaseCurrencyValueNET,
    r.BaseCurrencyValueVAT, r.BaseCurrencyValueGross, r.PaymentStatus, r.PaymentMethod, r.PaymentRef, r.Flag, r.AdjustmentType, r.LockUser,
    r.LastPaymentRecordDate, r.LastUpdatedTime, r.LastUpdatedUser, r.ParentID, LedgerPartyName(r.OrgID) AS OrgName, LedgerPropertyName(r.PropertyID) AS PropertyName,
    r.BankAccountID
  FROM tblRecurringPayment r WHERE r.ID = ID;
  SELECT c.ID, c.PaymentType, c.Department, c.ValueNET, c.ValueVAT, c.ValueGross, c.Ref FROM tblRecurringPayment c WHERE c.ParentID = ID ORDER BY c.ID;
END //

-- A branch's recurring payments, of one type by its first letter (S sales, P purchases) or all when Type is NULL.
CREATE OR REPLACE PROCEDURE uspGetRecurringPayments(IN BranchID INT, IN Type VARCHAR(1))
BEGIN
  SELECT r.ID, r.Type, r.BranchID, r.PaymentType, r.OrgID, LedgerPartyName(r.OrgID) AS OrgName, r.PropertyID, LedgerPropertyName(r.PropertyID) AS PropertyName,
    r.Ref, r.Department, r.ISOCurrencyCode, r.ValueNET, r.ValueVAT, r.ValueGross, r.PaymentStatus, r.PaymentMethod, r.LastPaymentRecordDate,
    r.ParentID, r.LockUser, r.RecurrenceInfo
  FROM tblRecurringPayment r
  WHERE (IFNULL(BranchID, 0) = 0 OR r.BranchID = BranchID) AND (IFNULL(Type, '') = '' OR LEFT(r.Type, 1) = Type)
  ORDER BY r.ID;
END //

-- Deletes the payment; its child payments stay as payments of their own.
CREATE OR REPLACE PROCEDURE uspDeleteRecurringPayment(IN ID INT)
BEGIN
  UPDATE tblRecurringPayment r SET r.ParentID = NULL WHERE r.ParentID = ID;
  DELETE FROM tblRecurringPayment WHERE tblRecurringPayment.ID = ID;
END //

-- Makes recurring payment ID a child of ParentID.
CREATE OR REPLACE PROCEDURE uspUpdateRecurringChildPayment(IN ID INT, IN ParentID INT)
BEGIN
  IF ID = ParentID THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A recurring payment can not be its own child';
  END IF;
  UPDATE tblRecurringPayment r SET r.ParentID = ParentID WHERE r.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspGetRecurringChildPayment(IN ID INT)
BEGIN
  SELECT r.ID, r.ParentID FROM tblRecurringPayment r WHERE r.ID = ID AND r.ParentID IS NOT NULL;
END //

-- Unlinks child payment ID from its parent.
CREATE OR REPLACE PROCEDURE uspDeleteRecurringChildPayment(IN ID INT)
BEGIN
  UPDATE tblRecurringPayment r SET r.ParentID = NULL WHERE r.ID = ID;
END //
DELIMITER ;
