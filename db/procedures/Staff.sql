DELIMITER //
-- Next person number (IDs are numeric text), given as the return value as ThirdParty.GetNewId reads it.
CREATE OR REPLACE PROCEDURE GetNewPersonID(IN Surname VARCHAR(50), IN AddressLine1 VARCHAR(35), OUT ReturnValue INT)
BEGIN
  SET ReturnValue = (SELECT IFNULL(MAX(CAST(t.ID AS UNSIGNED)), 0) + 1 FROM tblThirdParty t WHERE t.ID REGEXP '^[0-9]+$');
END //

-- Takes the parameters of both callers: InsightCommon's ThirdParty (staff, clients, contacts) and SOLMELIN's (case parties: HouseID .. SecureID).
CREATE OR REPLACE PROCEDURE uspInsertThirdParty(IN ID VARCHAR(10), IN TypeOfPerson VARCHAR(50), IN Surname VARCHAR(50), IN Forename VARCHAR(50), IN Middlename VARCHAR(25),
  IN Title VARCHAR(10), IN Suffix VARCHAR(20), IN Gender CHAR(1), IN DateOfBirth DATETIME, IN AddressLine1 VARCHAR(30), IN AddressLine2 VARCHAR(30),
  IN AddressLine3 VARCHAR(30), IN AddressLine4 VARCHAR(30), IN AddressLine5 VARCHAR(30), IN Postcode VARCHAR(20), IN HomePhone VARCHAR(30), IN WorkPhone VARCHAR(30),
  IN WorkExtensionNumber VARCHAR(10), IN Mobile VARCHAR(30), IN Fax VARCHAR(30), IN EmailAddress VARCHAR(250), IN PreferredContactMethod CHAR(1),
  IN PreferredContactTime VARCHAR(25), IN Notes TEXT, IN Dept VARCHAR(50), IN Status VARCHAR(10), IN UserID VARCHAR(50), IN JobTitle VARCHAR(50), IN ID2 VARCHAR(20),
  IN SubType VARCHAR(25), IN NINumber CHAR(9), IN BranchID INT, IN PaymentTerms INT, IN SalesPerson VARCHAR(10), IN ISOCountryCode CHAR(3), IN ISOCurrencyCode CHAR(3),
  IN ISOLanguageCode CHAR(3), IN MultipleJobsPerInvoice TINYINT(1), IN TemplateType CHAR(1), IN PaymentTermsRecurrenceInfo TEXT, IN HolidayEntitlement DECIMAL(9,2),
  IN MaritalStatus CHAR(1), IN DateStarted DATETIME, IN DateFinished DATETIME, IN Department VARCHAR(50), IN LineManager VARCHAR(10), IN Password VARCHAR(50),
  IN RegistrationNumber VARCHAR(50), IN Apprentice TINYINT(1), IN AllowProductRequests TINYINT(1), IN EthnicOrigin VARCHAR(10), IN CriminalConviction TINYINT(1),
  IN CriminalConvictionDetails VARCHAR(2048), IN ReasonForLeaving VARCHAR(100), IN ReEmploy TINYINT(1), IN Nationality VARCHAR(10), IN HouseID VARCHAR(35),
  IN Street1 VARCHAR(35), IN Street2 VARCHAR(35), IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35), IN SecureID VARCHAR(256))
BEGIN
  INSERT INTO tblThirdParty (ID, TypeOfPerson, Surname, Forename, MiddleName, Title, Suffix, Gender, DateOfBirth, AddressLine1, AddressLine2, AddressLine3,
    AddressLine4, AddressLine5, Postcode, HomePhone, WorkPhone, WorkExtensionNumber, Mobile, Fax, EmailAddress, PreferredContactMethod, PreferredContactTime,
    Notes, Dept, Status, LastUpdatedTime, LastUpdatedUser, JobTitle, ID2, SubType, NINumber, BranchID, PaymentTerms, SalesPerson, ISOCountryCode, ISOCurrencyCode,
    ISOLanguageCode, MultipleJobsPerInvoice, TemplateType, PaymentTermsRecurrenceInfo, HolidayEntitlement, MaritalStatus, DateStarted, DateFinished, Department,
    LineManager, Password, RegistrationNumber, Apprentice, AllowProductRequests, EthnicOrigin, CriminalConviction, CriminalConvictionDetails, ReasonForLeaving,
    ReEmploy, Nationality, HouseID, Street1, Street2, District, Town, County, Country, SecureID)
  VALUES (ID, TypeOfPerson, Surname, Forename, Middlename, Title, Suffix, Gender, DateOfBirth, AddressLine1, AddressLine2, AddressLine3,
    AddressLine4, AddressLine5, Postcode, HomePhone, WorkPhone, WorkExtensionNumber, Mobile, Fax, EmailAddress, PreferredContactMethod, PreferredContactTime,
    Notes, Dept, Status, NOW(), UserID, JobTitle, ID2, SubType, NINumber, BranchID, PaymentTerms, SalesPerson, ISOCountryCode, ISOCurrencyCode,
    ISOLanguageCode, IFNULL(MultipleJobsPerInvoice, 0), TemplateType, PaymentTermsRecurrenceInfo, HolidayEntitlement, MaritalStatus, DateStarted, DateFinished, Department,
    LineManager, Password, RegistrationNumber, IFNULL(Apprentice, 0), IFNULL(AllowProductRequests, 0), EthnicOrigin, IFNULL(CriminalConviction, 0),
    CriminalConvictionDetails, ReasonForLeaving, IFNULL(ReEmploy, 0), Nationality, HouseID, Street1, Street2, District, Town, County, Country, SecureID);
END //

-- SOLMELIN's caller sends no BranchID: it updates the shared and case-party columns, InsightCommon's the shared and staff/client ones.
CREATE OR REPLACE PROCEDURE uspUpdateThirdParty(IN ID VARCHAR(10), IN TypeOfPerson VARCHAR(50), IN Surname VARCHAR(50), IN Forename VARCHAR(50), IN Middlename VARCHAR(25),
  IN Title VARCHAR(10), IN Suffix VARCHAR(20), IN Gender CHAR(1), IN DateOfBirth DATETIME, IN AddressLine1 VARCHAR(30), IN AddressLine2 VARCHAR(30),
  IN AddressLine3 VARCHAR(30), IN AddressLine4 VARCHAR(30), IN AddressLine5 VARCHAR(30), IN Postcode VARCHAR(20), IN HomePhone VARCHAR(30), IN WorkPhone VARCHAR(30),
  IN WorkExtensionNumber VARCHAR(10), IN Mobile VARCHAR(30), IN Fax VARCHAR(30), IN EmailAddress VARCHAR(250), IN PreferredContactMethod CHAR(1),
  IN PreferredContactTime VARCHAR(25), IN Notes TEXT, IN Dept VARCHAR(50), IN Status VARCHAR(10), IN UserID VARCHAR(50), IN JobTitle VARCHAR(50), IN ID2 VARCHAR(20),
  IN SubType VARCHAR(25), IN NINumber CHAR(9), IN BranchID INT, IN PaymentTerms INT, IN SalesPerson VARCHAR(10), IN ISOCountryCode CHAR(3), IN ISOCurrencyCode CHAR(3),
  IN ISOLanguageCode CHAR(3), IN MultipleJobsPerInvoice TINYINT(1), IN TemplateType CHAR(1), IN PaymentTermsRecurrenceInfo TEXT, IN HolidayEntitlement DECIMAL(9,2),
  IN MaritalStatus CHAR(1), IN DateStarted DATETIME, IN DateFinished DATETIME, IN Department VARCHAR(50), IN LineManager VARCHAR(10), IN Password VARCHAR(50),
  IN RegistrationNumber VARCHAR(50), IN Apprentice TINYINT(1), IN AllowProductRequests TINYINT(1), IN EthnicOrigin VARCHAR(10), IN CriminalConviction TINYINT(1),
  IN CriminalConvictionDetails VARCHAR(2048), IN ReasonForLeaving VARCHAR(100), IN ReEmploy TINYINT(1), IN Nationality VARCHAR(10), IN HouseID VARCHAR(35),
  IN Street1 VARCHAR(35), IN Street2 VARCHAR(35), IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35), IN SecureID VARCHAR(256))
BEGIN
  IF BranchID IS NULL THEN
    UPDATE tblThirdParty t SET t.TypeOfPerson = TypeOfPerson, t.Surname = Surname, t.Forename = Forename, t.MiddleName = Middlename, t.Title = Title, t.Suffix = Suffix,
      t.Gender = Gender, t.DateOfBirth = DateOfBirth, t.Postcode = Postcode, t.HomePhone = HomePhone, t.WorkPhone = WorkPhone, t.WorkExtensionNumber = WorkExtensionNumber,
      t.Mobile = Mobile, t.Fax = Fax, t.EmailAddress = EmailAddress, t.PreferredContactMethod = PreferredContactMethod, t.PreferredContactTime = PreferredContactTime,
      t.Notes = Notes, t.Dept = Dept, t.Status = Status, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID, t.HouseID = HouseID, t.Street1 = Street1,
      t.Street2 = Street2, t.District = District, t.Town = Town, t.County = County, t.Country = Country, t.SecureID = SecureID
    WHERE t.ID = ID;
  ELSE
    UPDATE tblThirdParty t SET t.TypeOfPerson = TypeOfPerson, t.Surname = Surname, t.Forename = Forename, t.MiddleName = Middlename, t.Title = Title, t.Suffix = Suffix,
      t.Gender = Gender, t.DateOfBirth = DateOfBirth, t.Postcode = Postcode, t.HomePhone = HomePhone, t.WorkPhone = WorkPhone, t.WorkExtensionNumber = WorkExtensionNumber,
      t.Mobile = Mobile, t.Fax = Fax, t.EmailAddress = EmailAddress, t.PreferredContactMethod = PreferredContactMethod, t.PreferredContactTime = PreferredContactTime,
      t.Notes = Notes, t.Dept = Dept, t.Status = Status, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID, t.AddressLine1 = AddressLine1,
      t.AddressLine2 = AddressLine2, t.AddressLine3 = AddressLine3, t.AddressLine4 = AddressLine4, t.AddressLine5 = AddressLine5, t.JobTitle = JobTitle, t.ID2 = ID2,
      t.SubType = SubType, t.NINumber = NINumber, t.BranchID = BranchID, t.PaymentTerms = PaymentTerms, t.SalesPerson = SalesPerson, t.ISOCountryCode = ISOCountryCode,
      t.ISOCurrencyCode = ISOCurrencyCode, t.ISOLanguageCode = ISOLanguageCode, t.MultipleJobsPerInvoice = IFNULL(MultipleJobsPerInvoice, 0),
      t.TemplateType = TemplateType, t.PaymentTermsRecurrenceInfo = PaymentTermsRecurrenceInfo, t.HolidayEntitlement = HolidayEntitlement,
      t.MaritalStatus = MaritalStatus, t.DateStarted = DateStarted, t.DateFinished = DateFinished, t.Department = Department, t.LineManager = LineManager,
      t.Password = Password, t.RegistrationNumber = RegistrationNumber, t.Apprentice = IFNULL(Apprentice, 0), t.AllowProductRequests = IFNULL(AllowProductRequests, 0),
      t.EthnicOrigin = EthnicOrigin, t.CriminalConviction = IFNULL(CriminalConviction, 0), t.CriminalConvictionDetails = CriminalConvictionDetails,
      t.ReasonForLeaving = ReasonForLeaving, t.ReEmploy = IFNULL(ReEmploy, 0), t.Nationality = Nationality
    WHERE t.ID = ID;
  END IF;
END //

-- The person (57 columns as ThirdParty.GetDetails reads them), the client sections they own, their next of kin.
CREATE OR REPLACE PROCEDURE uspReadThirdParty(IN ID VARCHAR(10))
BEGIN
  SELECT t.ID, t.TypeOfPerson, t.Surname, t.Forename, t.MiddleName, t.Title, t.Suffix, t.Gender, t.DateOfBirth, t.AddressLine1, t.AddressLine2, t.AddressLine3,
    t.AddressLine4, t.AddressLine5, t.Postcode, t.HomePhone, t.WorkPhone, t.WorkExtensionNumber, t.Mobile, t.Fax, t.EmailAddress, t.PreferredContactMethod,
    t.PreferredContactTime, t.Notes, t.Dept, t.Status, t.LastUpdatedTime, t.LastUpdatedUser, t.JobTitle, t.ID2, t.SubType, t.NINumber, t.BranchID, t.PaymentTerms,
    t.SalesPerson, t.ISOCountryCode, t.ISOCurrencyCode, t.ISOLanguageCode, t.MultipleJobsPerInvoice, t.TemplateType, t.PaymentTermsRecurrenceInfo,
    t.HolidayEntitlement, t.MaritalStatus, t.DateStarted, t.DateFinished, t.Department, t.LineManager, t.Password, t.RegistrationNumber, t.Apprentice,
    t.AllowProductRequests, t.EthnicOrigin, t.CriminalConviction, t.CriminalConvictionDetails, t.ReasonForLeaving, t.ReEmploy, t.Nationality
  FROM tblThirdParty t WHERE t.ID = ID;
  SELECT s.ID FROM tblClientSection s WHERE s.PersonID = ID ORDER BY s.ID;
  CALL uspGetEmployeeNextOfKins(ID);
END //

-- Refused, as SQL Server's reference-constraint error, while records of the person's work or pay remain; own next-of-kin links, PAYE details and devices go.
CREATE OR REPLACE PROCEDURE uspDeleteThirdParty(IN ID VARCHAR(10))
BEGIN
  DECLARE tbl VARCHAR(64) DEFAULT CASE
    WHEN EXISTS (SELECT 1 FROM tblTimesheet x WHERE x.EmployeeID = ID) THEN 'tblTimesheet'
    WHEN EXISTS (SELECT 1 FROM tblEmployeeAbsence x WHERE x.EmployeeID = ID) THEN 'tblEmployeeAbsence'
    WHEN EXISTS (SELECT 1 FROM tblEmployeePayslip x WHERE x.EmployeeID = ID) THEN 'tblEmployeePayslip'
    WHEN EXISTS (SELECT 1 FROM tblEmployeePayRate x WHERE x.EmployeeID = ID) THEN 'tblEmployeePayRate'
    WHEN EXISTS (SELECT 1 FROM tblWagesImport x WHERE x.EmployeeID = ID) THEN 'tblWagesImport'
    WHEN EXISTS (SELECT 1 FROM tblTrainingLog x WHERE x.ThirdPartyID = ID) THEN 'tblTrainingLog'
    WHEN EXISTS (SELECT 1 FROM tblOrgContact x WHERE x.ContactID = ID) THEN 'tblOrgContact'
    WHEN EXISTS (SELECT 1 FROM tblEmployeeNextOfKin x WHERE x.NextOfKinID = ID) THEN 'tblEmployeeNextOfKin' END;
  DECLARE msg VARCHAR(255);
  IF tbl IS NOT NULL THEN
    SET msg = CONCAT('The DELETE statement conflicted with the REFERENCE constraint "FK_', tbl, '_tblThirdParty". The conflict occurred in table "', tbl, '".');
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = msg;
  END IF;
  DELETE k FROM tblEmployeeNextOfKin k WHERE k.EmployeeID = ID;
  DELETE p FROM tblEmployeePAYEDetails p WHERE p.EmployeeID = ID;
  DELETE d FROM tblEmployeeDevice d WHERE d.EmployeeID = ID;
  DELETE t FROM tblThirdParty t WHERE t.ID = ID;
END //

-- Adds the note on a new line after the existing notes (the oldest text gives way when the column is full).
CREATE OR REPLACE PROCEDURE uspAppendThirdPartyNotes(IN ID VARCHAR(10), IN NewNote VARCHAR(255))
BEGIN
  UPDATE tblThirdParty t SET t.Notes = RIGHT(CONCAT_WS('\r\n', NULLIF(t.Notes, ''), NewNote), 2048) WHERE t.ID = ID;
END //

-- A copy of the person under NewThirdPartyID as NewTypeOfPerson (an applicant taken on as staff), unlocked.
CREATE OR REPLACE PROCEDURE uspCopyThirdPartyAs(IN OriginalThirdPartyID VARCHAR(10), IN NewThirdPartyID VARCHAR(10), IN NewTypeOfPerson VARCHAR(10))
BEGIN
  DROP TEMPORARY TABLE IF EXISTS tmpThirdPartyCopy;
  CREATE TEMPORARY TABLE tmpThirdPartyCopy SELECT * FROM tblThirdParty t WHERE t.ID = OriginalThirdPartyID;
  UPDATE tmpThirdPartyCopy c SET c.ID = NewThirdPartyID, c.TypeOfPerson = NewTypeOfPerson, c.LockUser = NULL, c.LastUpdatedTime = NOW();
  INSERT INTO tblThirdParty SELECT * FROM tmpThirdPartyCopy;
  DROP TEMPORARY TABLE tmpThirdPartyCopy;
END //

-- A new portal password (six characters) for the person of that type; ReturnCode 0 done, 1 no such person (Password NULL).
CREATE OR REPLACE PROCEDURE uspResetPortalUserPassword(IN ID VARCHAR(10), IN TypeOfPerson VARCHAR(10), OUT ReturnCode INT, OUT Password VARCHAR(50),
  OUT EmailAddress VARCHAR(255))
BEGIN
  SELECT UPPER(LEFT(MD5(CONCAT(UUID(), RAND())), 6)) INTO Password;
  UPDATE tblThirdParty t SET t.Password = Password, t.LastUpdatedTime = NOW() WHERE t.ID = ID AND t.TypeOfPerson = TypeOfPerson;
  IF ROW_COUNT() = 0 THEN
    SELECT NULL, 1 INTO Password, ReturnCode;
  ELSE
    SET EmailAddress = (SELECT t.EmailAddress FROM tblThirdParty t WHERE t.ID = ID), ReturnCode = 0;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetEmployeeNextOfKins(IN EmployeeID VARCHAR(10))
BEGIN
  SELECT k.NextOfKinID, k.Relationship, TRIM(CONCAT_WS(' ', TRIM(t.Forename), t.Surname)) AS Name, t.Mobile, t.HomePhone, t.EmailAddress
  FROM tblEmployeeNextOfKin k LEFT JOIN tblThirdParty t ON t.ID = k.NextOfKinID WHERE k.EmployeeID = EmployeeID ORDER BY t.Surname, t.Forename, k.NextOfKinID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateEmployeeNextofKin(IN EmployeeID VARCHAR(10), IN NextOfKinID VARCHAR(10), IN Relationship VARCHAR(100), IN UserID VARCHAR(10))
BEGIN
  INSERT INTO tblEmployeeNextOfKin (EmployeeID, NextOfKinID, Relationship, LastUpdatedTime, LastUpdatedUser) VALUES (EmployeeID, NextOfKinID, Relationship, NOW(), UserID)
  ON DUPLICATE KEY UPDATE Relationship = VALUES(Relationship), LastUpdatedTime = NOW(), LastUpdatedUser = VALUES(LastUpdatedUser);
END //

-- The employee's active device: employee, device ID, when activated.
CREATE OR REPLACE PROCEDURE uspGetEmployeeDevice(IN EmployeeID VARCHAR(10))
BEGIN
  SELECT d.EmployeeID, d.DeviceID, d.ActivatedTime FROM tblEmployeeDevice d WHERE d.EmployeeID = EmployeeID AND d.Active = 1 ORDER BY d.ActivatedTime DESC LIMIT 1;
END //

-- Deactivates the employee's active device and gives its ID; ReturnCode 0 done, 1 none active (DeviceID NULL).
CREATE OR REPLACE PROCEDURE uspDeactivateDevice(IN EmployeeID VARCHAR(10), IN UserID VARCHAR(10), OUT ReturnCode INT, OUT DeviceID CHAR(36))
BEGIN
  SET DeviceID = (SELECT d.DeviceID FROM tblEmployeeDevice d WHERE d.EmployeeID = EmployeeID AND d.Active = 1 ORDER BY d.ActivatedTime DESC LIMIT 1);
  UPDATE tblEmployeeDevice d SET d.Active = 0, d.DeactivatedTime = NOW(), d.DeactivatedUser = UserID WHERE d.EmployeeID = EmployeeID AND d.Active = 1;
  SET ReturnCode = IF(DeviceID IS NULL, 1, 0);
END //
DELIMITER ;
