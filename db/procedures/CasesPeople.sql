DELIMITER //
-- New IDs: up to six letters of the name and a four-digit number, unique among organisations / people.
CREATE OR REPLACE PROCEDURE uspGetNewOrgID(IN Name VARCHAR(100), OUT NewID VARCHAR(10))
BEGIN
  DECLARE p VARCHAR(6) DEFAULT UPPER(LEFT(REGEXP_REPLACE(IFNULL(Name, ''), '[^A-Za-z]', ''), 6));
  DECLARE n INT;
  IF p = '' THEN SET p = 'ORG'; END IF;
  SELECT IFNULL(MAX(CAST(SUBSTRING(o.ID, LENGTH(p) + 1) AS UNSIGNED)), 0) + 1 INTO n FROM tblOrganisation o WHERE o.ID REGEXP CONCAT('^', p, '[0-9]{4}$');
  SET NewID = CONCAT(LEFT(p, 10 - GREATEST(4, LENGTH(n))), LPAD(n, GREATEST(4, LENGTH(n)), '0'));
  WHILE EXISTS (SELECT 1 FROM tblOrganisation o WHERE o.ID = NewID) DO
    SET n = n + 1, NewID = CONCAT(LEFT(p, 10 - GREATEST(4, LENGTH(n))), LPAD(n, GREATEST(4, LENGTH(n)), '0'));
  END WHILE;
END //

CREATE OR REPLACE PROCEDURE uspGetNewPersonID(IN Title VARCHAR(10), IN Forename VARCHAR(50), IN Surname VARCHAR(50), OUT NewID VARCHAR(10))
BEGIN
  DECLARE p VARCHAR(6) DEFAULT UPPER(CONCAT(LEFT(REGEXP_REPLACE(IFNULL(Surname, ''), '[^A-Za-z]', ''), 5), LEFT(REGEXP_REPLACE(IFNULL(Forename, ''), '[^A-Za-z]', ''), 1)));
  DECLARE n INT;
  IF p = '' THEN SET p = 'P'; END IF;
  SELECT IFNULL(MAX(CAST(SUBSTRING(t.ID, LENGTH(p) + 1) AS UNSIGNED)), 0) + 1 INTO n FROM tblThirdParty t WHERE t.ID REGEXP CONCAT('^', p, '[0-9]{4}$');
  SET NewID = CONCAT(LEFT(p, 10 - GREATEST(4, LENGTH(n))), LPAD(n, GREATEST(4, LENGTH(n)), '0'));
  WHILE EXISTS (SELECT 1 FROM tblThirdParty t WHERE t.ID = NewID) DO
    SET n = n + 1, NewID = CONCAT(LEFT(p, 10 - GREATEST(4, LENGTH(n))), LPAD(n, GREATEST(4, LENGTH(n)), '0'));
  END WHILE;
END //

-- 005 clients are people (tblThirdParty) of type Client.
CREATE OR REPLACE PROCEDURE uspInsertClient(IN DateOfBirth DATETIME, IN NINumber VARCHAR(9), IN HouseID VARCHAR(35), IN Street1 VARCHAR(35), IN Street2 VARCHAR(35),
  IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35), IN DVLADriverNumber VARCHAR(16), IN EmailAddress VARCHAR(100),
  IN Fax VARCHAR(20), IN Forename VARCHAR(50), IN Gender CHAR(1), IN Suffix VARCHAR(20), IN MaritalStatus CHAR(1), IN HomePhone VARCHAR(20), IN Middlename VARCHAR(25),
  IN Mobile VARCHAR(20), IN Postcode VARCHAR(20), IN Surname VARCHAR(50), IN WorkExtensionNumber VARCHAR(10), IN WorkPhone VARCHAR(20),
  IN PreferredContactMethod CHAR(1), IN PreferredContactTime VARCHAR(25), IN Title VARCHAR(10), IN Notes TEXT, IN ID VARCHAR(10), IN UserID VARCHAR(50),
  IN ClientPassword VARCHAR(50), IN ReasonNoNIN VARCHAR(250), IN PlaceOfBirth VARCHAR(50), IN BirthSurname VARCHAR(25), IN EthnicOrigin VARCHAR(10),
  IN Disability VARCHAR(10), IN Nationality VARCHAR(10), IN SecureID VARCHAR(256), IN VATNo VARCHAR(15), IN PaymentTerms INT,
  IN PreferredContactISOLanguageCode CHAR(3))
BEGIN
  INSERT INTO tblThirdParty (ID, TypeOfPerson, Surname, Status, LastUpdatedTime) VALUES (ID, 'Client', Surname, 'Active', NOW());
  CALL uspUpdateClient(DateOfBirth, NINumber, HouseID, Street1, Street2, District, Town, County, Country, DVLADriverNumber, EmailAddress, Fax, Forename, Gender,
    Suffix, MaritalStatus, HomePhone, Middlename, Mobile, Postcode, Surname, WorkExtensionNumber, WorkPhone, PreferredContactMethod, PreferredContactTime, Title,
    Notes, ID, UserID, ClientPassword, ReasonNoNIN, PlaceOfBirth, BirthSurname, EthnicOrigin, Disability, Nationality, SecureID, VATNo, PaymentTerms,
    PreferredContactISOLanguageCode);
END //

CREATE OR REPLACE PROCEDURE uspUpdateClient(IN DateOfBirth DATETIME, IN NINumber VARCHAR(9), IN HouseID VARCHAR(35), IN Street1 VARCHAR(35), IN Street2 VARCHAR(35),
  IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35), IN DVLADriverNumber VARCHAR(16), IN EmailAddress VARCHAR(100),
  IN Fax VARCHAR(20), IN Forename VARCHAR(50), IN Gender CHAR(1), IN Suffix VARCHAR(20), IN MaritalStatus CHAR(1), IN HomePhone VARCHAR(20), IN Middlename VARCHAR(25),
  IN Mobile VARCHAR(20), IN Postcode VARCHAR(20), IN Surname VARCHAR(50), IN WorkExtensionNumber VARCHAR(10), IN WorkPhone VARCHAR(20),
  IN PreferredContactMethod CHAR(1), IN PreferredContactTime VARCHAR(25), IN Title VARCHAR(10), IN Notes TEXT, IN ID VARCHAR(10), IN UserID VARCHAR(50),
  IN ClientPassword VARCHAR(50), IN ReasonNoNIN VARCHAR(250), IN PlaceOfBirth VARCHAR(50), IN BirthSurname VARCHAR(25), IN EthnicOrigin VARCHAR(10),
  IN Disability VARCHAR(10), IN Nationality VARCHAR(10), IN SecureID VARCHAR(256), IN VATNo VARCHAR(15), IN PaymentTerms INT,
  IN PreferredContactISOLanguageCode CHAR(3))
BEGIN
  UPDATE tblThirdParty t SET t.DateOfBirth = DateOfBirth, t.NINumber = NINumber, t.HouseID = HouseID, t.Street1 = Street1, t.Street2 = Street2,
    t.District = District, t.Town = Town, t.County = County, t.Country = Country, t.DVLADriverNumber = DVLADriverNumber, t.EmailAddress = EmailAddress, t.Fax = Fax,
    t.Forename = Forename, t.Gender = Gender, t.Suffix = Suffix, t.MaritalStatus = MaritalStatus, t.HomePhone = HomePhone, t.MiddleName = Middlename,
    t.Mobile = Mobile, t.Postcode = Postcode, t.Surname = Surname, t.WorkExtensionNumber = WorkExtensionNumber, t.WorkPhone = WorkPhone,
    t.PreferredContactMethod = PreferredContactMethod, t.PreferredContactTime = PreferredContactTime, t.Title = Title, t.Notes = Notes,
    t.Password = ClientPassword, t.ReasonNoNIN = ReasonNoNIN, t.PlaceOfBirth = PlaceOfBirth, t.BirthSurname = BirthSurname, t.EthnicOrigin = EthnicOrigin,
    t.Disability = Disability, t.Nationality = Nationality, t.SecureID = SecureID, t.VATNo = VATNo, t.PaymentTerms = PaymentTerms,
    t.ISOLanguageCode = PreferredContactISOLanguageCode, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID
  WHERE t.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspAppendClientNotes(IN ClientID VARCHAR(10), IN NewNote VARCHAR(255))
BEGIN
  UPDATE tblThirdParty t SET t.Notes = RIGHT(CONCAT_WS('\r\n', NULLIF(t.Notes, ''), NewNote), 2048) WHERE t.ID = ClientID;
END //

-- The client (ClientID, or the case's client when left out), the client's employment on the case, friend, and vehicle registration on the case.
CREATE OR REPLACE PROCEDURE uspGetCaseClientDetails(IN CaseID INT, IN ClientID VARCHAR(10))
BEGIN
  DECLARE vClientID VARCHAR(10) DEFAULT IFNULL(NULLIF(ClientID, ''), (SELECT MIN(c.ClientID) FROM tblCaseClient c WHERE c.CaseID = CaseID));
  SELECT t.ID, t.Surname, t.Forename, t.MiddleName, t.Title, t.Suffix, t.Gender, t.DateOfBirth, t.NINumber, t.MaritalStatus, t.DVLADriverNumber, t.HouseID,
    t.Street1, t.Street2, t.District, t.Town, t.County, t.Country, t.Postcode, t.HomePhone, t.WorkPhone, t.WorkExtensionNumber, t.Mobile, t.Fax, t.EmailAddress,
    t.PreferredContactMethod, t.PreferredContactTime, t.Notes, t.LastUpdatedTime, t.LastUpdatedUser, t.Password, t.ReasonNoNIN, t.PlaceOfBirth, t.BirthSurname,
    t.EthnicOrigin, t.Disability, t.Nationality, t.SecureID, t.VATNo, t.PaymentTerms, t.ISOLanguageCode
  FROM tblThirdParty t WHERE t.ID = vClientID;
  SELECT c.EmploymentStatus, c.Profession, c.PayrollReference, c.PaymentPeriod, c.Salary, c.EmployerID, c.AccountantID, c.StillOffWork, c.AbsentFrom, c.AbsentTo,
    c.EmployerContactID, c.AccountantContactID, c.AccountantRef, c.EmploymentPeriod
  FROM tblCaseClient c WHERE c.CaseID = CaseID AND c.ClientID = vClientID;
  SELECT t.FriendID, t.FriendReason FROM tblThirdParty t WHERE t.ID = vClientID;
  SELECT v.Registration FROM tblCaseVehicle v WHERE v.CaseID = CaseID AND v.PersonID = vClientID AND v.Registration IS NOT NULL;
END //

CREATE OR REPLACE PROCEDURE uspGetClientFriend(IN ClientID VARCHAR(10))
BEGIN
  SELECT t.FriendID, t.FriendReason FROM tblThirdParty t WHERE t.ID = ClientID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateCaseClientEmployement(IN CaseID INT, IN ClientID VARCHAR(10), IN EmploymentStatus CHAR(1), IN Profession VARCHAR(50),
  IN PayrollReference VARCHAR(15), IN PaymentPeriod CHAR(1), IN Salary DOUBLE, IN EmployerID VARCHAR(10), IN AccountantID VARCHAR(10),
  IN AccountantContactID VARCHAR(10), IN AccountantRef VARCHAR(50), IN EmployerContactID VARCHAR(10), IN StillOffWork CHAR(1), IN AbsentFrom DATETIME,
  IN AbsentTo DATETIME, IN EmploymentPeriod VARCHAR(500))
BEGIN
  INSERT INTO tblCaseClient (CaseID, ClientID, EmploymentStatus, Profession, PayrollReference, PaymentPeriod, Salary, EmployerID, AccountantID, StillOffWork,
    AbsentFrom, AbsentTo, EmployerContactID, AccountantContactID, AccountantRef, EmploymentPeriod, LastUpdatedTime)
  VALUES (CaseID, ClientID, EmploymentStatus, Profession, PayrollReference, PaymentPeriod, Salary, EmployerID, AccountantID, StillOffWork,
    AbsentFrom, AbsentTo, EmployerContactID, AccountantContactID, AccountantRef, EmploymentPeriod, NOW())
  ON DUPLICATE KEY UPDATE EmploymentStatus = VALUES(EmploymentStatus), Profession = VALUES(Profession), PayrollReference = VALUES(PayrollReference),
    PaymentPeriod = VALUES(PaymentPeriod), Salary = VALUES(Salary), EmployerID = VALUES(EmployerID), AccountantID = VALUES(AccountantID),
    StillOffWork = VALUES(StillOffWork), AbsentFrom = VALUES(AbsentFrom), AbsentTo = VALUES(AbsentTo), EmployerContactID = VALUES(EmployerContactID),
    AccountantContactID = VALUES(AccountantContactID), AccountantRef = VALUES(AccountantRef), EmploymentPeriod = VALUES(EmploymentPeriod), LastUpdatedTime = NOW();
END //

-- Clients of cases with a billing stage concluded as court duty (LAA outcome code PROD).
CREATE OR REPLACE PROCEDURE uspGetCourtDutyClients()
BEGIN
  SELECT b.CaseID, t.ID AS ClientID, t.Title, t.Forename, t.Surname, t.DateOfBirth, t.Postcode, MAX(b.ConcludedDate) AS ConcludedDate
  FROM LAACaseBillingStage b JOIN tblCaseClient c ON c.CaseID = b.CaseID JOIN tblThirdParty t ON t.ID = c.ClientID
  WHERE b.OutcomeCode = 'PROD'
  GROUP BY b.CaseID, t.ID, t.Title, t.Forename, t.Surname, t.DateOfBirth, t.Postcode ORDER BY t.Surname, t.Forename, b.CaseID;
END //

-- The person and, on case CaseID, the vehicle registration and the defendant's nominated solicitor.
CREATE OR REPLACE PROCEDURE uspRetrieveThirdParty(IN ID VARCHAR(10), IN CaseID INT)
BEGIN
  SELECT t.ID, t.TypeOfPerson, t.Surname, t.Forename, t.MiddleName, t.Title, t.Suffix, t.Gender, t.DateOfBirth, t.HouseID, t.Street1, t.Street2, t.District,
    t.Town, t.County, t.Country, t.Postcode, t.HomePhone, t.WorkPhone, t.WorkExtensionNumber, t.Mobile, t.Fax, t.EmailAddress, t.PreferredContactMethod,
    t.PreferredContactTime, t.Notes, t.Dept, t.LastUpdatedTime, t.LastUpdatedUser, t.Status, t.SecureID,
    (SELECT v.Registration FROM tblCaseVehicle v WHERE v.CaseID = CaseID AND v.PersonID = t.ID ORDER BY v.ID LIMIT 1), d.DNSID, d.DNSContactID, d.DNSRef
  FROM tblThirdParty t LEFT JOIN tblCaseDefendant d ON d.CaseID = CaseID AND d.DefendantID = t.ID
  WHERE t.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateDNS(IN CaseID INT, IN DNSID VARCHAR(10), IN DefendantID VARCHAR(10), IN ContactID VARCHAR(10), IN DNSRef VARCHAR(50))
BEGIN
  INSERT INTO tblCaseDefendant (CaseID, DefendantID, DNSID, DNSContactID, DNSRef, LastUpdatedTime) VALUES (CaseID, DefendantID, DNSID, ContactID, DNSRef, NOW())
  ON DUPLICATE KEY UPDATE DNSID = VALUES(DNSID), DNSContactID = VALUES(DNSContactID), DNSRef = VALUES(DNSRef), LastUpdatedTime = NOW();
END //

CREATE OR REPLACE PROCEDURE uspDeleteDNS(IN CaseID INT, IN DefendantID VARCHAR(10))
BEGIN
  UPDATE tblCaseDefendant d SET d.DNSID = NULL, d.DNSContactID = NULL, d.DNSRef = NULL, d.LastUpdatedTime = NOW() WHERE d.CaseID = CaseID AND d.DefendantID = DefendantID;
END //

-- The organisation in 005's layout (EntityDesc and GroupDescription from the descriptions list, parameter code 0), then its contact IDs.
CREATE OR REPLACE PROCEDURE uspGetOrganisation(IN ID VARCHAR(10), IN CMCPortalUser TINYINT(1), OUT Returncode INT)
BEGIN
  SELECT o.ID, o.TypeOfOrganisation, o.Name, o.HouseID, o.Street1, o.Street2, o.District, o.Town, o.County, o.Country, o.Postcode, o.Phone, o.Fax, o.Homepage,
    o.VATNo, o.Notes, o.LastUpdatedTime, o.LastUpdatedUser, o.AlternativeID, o.SubType, o.AlternativeID2, o.EmailAddress, o.Status, o.GroupCode,
    (SELECT MAX(g.CharValue) FROM tblParameters g WHERE g.Code = 0 AND g.ID = o.GroupCode),
    o.DXNumber, o.DXExchange, o.SecureID, (SELECT MAX(e.CharValue) FROM tblParameters e WHERE e.Code = 0 AND e.ID = o.TypeOfOrganisation), o.FeeCategoryCode
  FROM tblOrganisation o WHERE o.ID = ID;
  SET Returncode = IF(EXISTS (SELECT 1 FROM tblOrganisation o WHERE o.ID = ID), 0, -1);
  SELECT c.ContactID FROM tblOrgContact c LEFT JOIN tblThirdParty t ON t.ID = c.ContactID WHERE c.OrgID = ID ORDER BY t.Surname, t.Forename, c.ContactID;
END //

CREATE OR REPLACE PROCEDURE uspGetOrgDetailsBySecureID(IN SecureID VARCHAR(64))
BEGIN
  SELECT o.TypeOfOrganisation, o.ID, o.Name, o.HouseID, o.Street1, o.Street2, o.District, o.Town, o.County, o.Country, o.Postcode, o.Phone, o.SubType,
    o.AlternativeID, o.AlternativeID2, o.Fax, o.EmailAddress, o.Status
  FROM tblOrganisation o WHERE o.SecureID = SecureID;
END //

CREATE OR REPLACE PROCEDURE uspGetOrgContacts(IN ID VARCHAR(10))
BEGIN
  SELECT c.OrgID, t.ID, t.Surname, t.Forename, t.MiddleName, t.Title, t.WorkPhone, t.Mobile, t.EmailAddress
  FROM tblOrgContact c JOIN tblThirdParty t ON t.ID = c.ContactID WHERE c.OrgID = ID ORDER BY t.Surname, t.Forename, t.ID;
END //

CREATE OR REPLACE PROCEDURE uspAddOrgContact(IN OrgID VARCHAR(10), IN ContactID VARCHAR(10))
BEGIN
  INSERT IGNORE INTO tblOrgContact (OrgID, ContactID) VALUES (OrgID, ContactID);
END //

-- A row comes back when the organisation exists (of the type, for uspCheckOrgExists).
CREATE OR REPLACE PROCEDURE uspOrgExists(IN OrgID VARCHAR(10))
BEGIN
  SELECT o.ID FROM tblOrganisation o WHERE o.ID = OrgID;
END //

CREATE OR REPLACE PROCEDURE uspCheckOrgExists(IN OrgID VARCHAR(10), IN TypeOfOrganisation VARCHAR(50))
BEGIN
  SELECT o.ID FROM tblOrganisation o WHERE o.ID = OrgID AND o.TypeOfOrganisation = TypeOfOrganisation;
END //

-- The organisation of the type with the alternative ID, or (no alternative ID given) with the name.
CREATE OR REPLACE PROCEDURE uspGetOrgIDByAlternativeID(IN AlternativeID VARCHAR(50), IN InsurerName VARCHAR(100), IN TypeOfOrganisation VARCHAR(50))
BEGIN
  SELECT o.ID FROM tblOrganisation o
  WHERE (TypeOfOrganisation IS NULL OR o.TypeOfOrganisation = TypeOfOrganisation)
    AND IF(IFNULL(AlternativeID, '') = '', o.Name = InsurerName, o.AlternativeID = AlternativeID)
  ORDER BY (o.Status <=> 'Active') DESC, o.ID LIMIT 1;
END //

-- Quick-add a hospital (or update it when the ID exists).
CREATE OR REPLACE PROCEDURE uspUpdateRapidHospital(IN ID VARCHAR(10), IN Name VARCHAR(100), IN HouseID VARCHAR(35), IN Street1 VARCHAR(35), IN Street2 VARCHAR(35),
  IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35), IN Postcode VARCHAR(20), IN Phone VARCHAR(20), IN Fax VARCHAR(20),
  IN Homepage VARCHAR(255), IN VATNo VARCHAR(15), IN Notes TEXT, IN AlternativeID VARCHAR(50), IN SubType VARCHAR(50), IN AlternativeID2 VARCHAR(50),
  IN Status VARCHAR(10))
BEGIN
  INSERT INTO tblOrganisation (ID, TypeOfOrganisation, Name, HouseID, Street1, Street2, District, Town, County, Country, Postcode, Phone, Fax, Homepage, VATNo, Notes,
    AlternativeID, SubType, AlternativeID2, Status, LastUpdatedTime)
  VALUES (ID, 'Hospital', Name, HouseID, Street1, Street2, District, Town, County, Country, Postcode, Phone, Fax, Homepage, VATNo, Notes,
    AlternativeID, SubType, AlternativeID2, Status, NOW())
  ON DUPLICATE KEY UPDATE Name = VALUES(Name), HouseID = VALUES(HouseID), Street1 = VALUES(Street1), Street2 = VALUES(Street2), District = VALUES(District),
    Town = VALUES(Town), County = VALUES(County), Country = VALUES(Country), Postcode = VALUES(Postcode), Phone = VALUES(Phone), Fax = VALUES(Fax),
    Homepage = VALUES(Homepage), VATNo = VALUES(VATNo), Notes = VALUES(Notes), AlternativeID = VALUES(AlternativeID), SubType = VALUES(SubType),
    AlternativeID2 = VALUES(AlternativeID2), Status = VALUES(Status), LastUpdatedTime = NOW();
END //

-- Quick-add (or update) an organisation of a type.
CREATE OR REPLACE PROCEDURE uspUpdateRapidOrg(IN ID VARCHAR(10), IN Name VARCHAR(100), IN HouseID VARCHAR(35), IN Street1 VARCHAR(35), IN Street2 VARCHAR(35),
  IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35), IN Postcode VARCHAR(20), IN Phone VARCHAR(20), IN Fax VARCHAR(20),
  IN Homepage VARCHAR(255), IN VATNo VARCHAR(15), IN Notes TEXT, IN AlternativeID VARCHAR(50), IN SubType VARCHAR(50), IN AlternativeID2 VARCHAR(50),
  IN EmailAddress VARCHAR(100), IN Status VARCHAR(10), IN TypeOfOrganisation VARCHAR(50), IN GroupCode VARCHAR(20), IN DXNumber VARCHAR(10), IN DXExchange VARCHAR(50))
BEGIN
  INSERT INTO tblOrganisation (ID, TypeOfOrganisation, Name, HouseID, Street1, Street2, District, Town, County, Country, Postcode, Phone, Fax, Homepage, VATNo, Notes,
    AlternativeID, SubType, AlternativeID2, EmailAddress, Status, GroupCode, DXNumber, DXExchange, LastUpdatedTime)
  VALUES (ID, TypeOfOrganisation, Name, HouseID, Street1, Street2, District, Town, County, Country, Postcode, Phone, Fax, Homepage, VATNo, Notes,
    AlternativeID, SubType, AlternativeID2, EmailAddress, Status, GroupCode, DXNumber, DXExchange, NOW())
  ON DUPLICATE KEY UPDATE TypeOfOrganisation = VALUES(TypeOfOrganisation), Name = VALUES(Name), HouseID = VALUES(HouseID), Street1 = VALUES(Street1),
    Street2 = VALUES(Street2), District = VALUES(District), Town = VALUES(Town), County = VALUES(County), Country = VALUES(Country), Postcode = VALUES(Postcode),
    Phone = VALUES(Phone), Fax = VALUES(Fax), Homepage = VALUES(Homepage), VATNo = VALUES(VATNo), Notes = VALUES(Notes), AlternativeID = VALUES(AlternativeID),
    SubType = VALUES(SubType), AlternativeID2 = VALUES(AlternativeID2), EmailAddress = VALUES(EmailAddress), Status = VALUES(Status),
    GroupCode = VALUES(GroupCode), DXNumber = VALUES(DXNumber), DXExchange = VALUES(DXExchange), LastUpdatedTime = NOW();
END //

-- LAA police stations, courts and CPS offices: as uspUpdateRapidOrg, but an LAA code (AlternativeID) names one organisation of its type.
CREATE OR REPLACE PROCEDURE uspUpdateLAAOrg(IN ID VARCHAR(10), IN Name VARCHAR(100), IN HouseID VARCHAR(35), IN Street1 VARCHAR(35), IN Street2 VARCHAR(35),
  IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35), IN Postcode VARCHAR(20), IN Phone VARCHAR(20), IN Fax VARCHAR(20),
  IN Homepage VARCHAR(255), IN VATNo VARCHAR(15), IN Notes TEXT, IN AlternativeID VARCHAR(50), IN SubType VARCHAR(50), IN AlternativeID2 VARCHAR(50),
  IN EmailAddress VARCHAR(100), IN Status VARCHAR(10), IN TypeOfOrganisation VARCHAR(50), IN GroupCode VARCHAR(20), IN DXNumber VARCHAR(10), IN DXExchange VARCHAR(50))
BEGIN
  IF IFNULL(AlternativeID, '') <> '' AND EXISTS (SELECT 1 FROM tblOrganisation o
      WHERE o.TypeOfOrganisation = TypeOfOrganisation AND o.AlternativeID = AlternativeID AND o.ID <> ID) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'uspUpdateLAAOrg: another organisation of this type has this LAA code';
  END IF;
  CALL uspUpdateRapidOrg(ID, Name, HouseID, Street1, Street2, District, Town, County, Country, Postcode, Phone, Fax, Homepage, VATNo, Notes, AlternativeID, SubType,
    AlternativeID2, EmailAddress, Status, TypeOfOrganisation, GroupCode, DXNumber, DXExchange);
END //

-- Organisations of the type filling the case's dynamic entities.
CREATE OR REPLACE PROCEDURE uspGetCurrentOrgCodes(IN CaseID INT, IN TypeOfOrganisation VARCHAR(50))
BEGIN
  SELECT c.CaseID, o.ID, o.TypeOfOrganisation, o.SubType, o.Status, o.AlternativeID, o.AlternativeID2, o.GroupCode
  FROM tblCaseOrg c JOIN tblOrganisation o ON o.ID = c.OrgID
  WHERE c.CaseID = CaseID AND (TypeOfOrganisation IS NULL OR o.TypeOfOrganisation = TypeOfOrganisation) ORDER BY c.ID;
END //
DELIMITER ;
