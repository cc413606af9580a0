DELIMITER //
-- Next organisation number (IDs are numeric text); given as the return value, as the caller reads it.
CREATE OR REPLACE PROCEDURE GetNewOrgID(IN Name VARCHAR(50), OUT ReturnValue INT)
BEGIN
  SELECT IFNULL(MAX(CAST(o.ID AS UNSIGNED)), 0) + 1 INTO ReturnValue FROM tblOrganisation o WHERE o.ID REGEXP '^[0-9]+$';
END //

CREATE OR REPLACE PROCEDURE uspInsertOrg(IN ID VARCHAR(10), IN TypeOfOrganisation VARCHAR(10), IN Name VARCHAR(1000), IN AddressLine1 VARCHAR(30),
  IN AddressLine2 VARCHAR(30), IN AddressLine3 VARCHAR(30), IN AddressLine4 VARCHAR(30), IN AddressLine5 VARCHAR(30), IN Postcode VARCHAR(8), IN Phone VARCHAR(40),
  IN Fax VARCHAR(40), IN Homepage VARCHAR(255), IN VATRegistered TINYINT(1), IN VATNo VARCHAR(15), IN Notes VARCHAR(2048), IN Status VARCHAR(10), IN Sector VARCHAR(50),
  IN SubSector VARCHAR(50), IN Source VARCHAR(20), IN AlternativeRef VARCHAR(25), IN OurAccountNo VARCHAR(25), IN BillingContactID VARCHAR(10), IN PaymentTerms INT,
  IN SalesPerson VARCHAR(10), IN ISOCountryCode CHAR(3), IN ISOCurrencyCode CHAR(3), IN ISOLanguageCode CHAR(3), IN MultipleJobsPerInvoice TINYINT(1),
  IN TemplateType CHAR(1), IN PaymentTermsRecurrenceInfo TEXT, IN EmailAddress VARCHAR(255), IN GroupCode VARCHAR(20), IN DiscountGroup CHAR(1),
  IN UserField1 VARCHAR(255), IN UserField2 VARCHAR(255), IN UserField3 VARCHAR(255), IN UserField4 VARCHAR(255), IN UserField5 VARCHAR(255),
  IN TelOptIn TINYINT(1), IN SMSOptIn TINYINT(1), IN EmailOptIn TINYINT(1),
  IN HouseID VARCHAR(35), IN Street1 VARCHAR(35), IN Street2 VARCHAR(35), IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35),
  IN AlternativeID VARCHAR(50), IN SubType VARCHAR(50), IN AlternativeID2 VARCHAR(50), IN DXNumber VARCHAR(10), IN DXExchange VARCHAR(50), IN SecureID VARCHAR(64),
  IN FeeCategoryCode VARCHAR(10))
BEGIN
  INSERT INTO tblOrganisation (ID, TypeOfOrganisation, Name, AddressLine1, AddressLine2, AddressLine3, AddressLine4, AddressLine5, Postcode, Phone, Fax, Homepage,
    VATRegistered, VATNo, Notes, Status, Sector, SubSector, Source, AlternativeRef, OurAccountNo, BillingContactID, PaymentTerms, SalesPerson, ISOCountryCode,
    ISOCurrencyCode, ISOLanguageCode, MultipleJobsPerInvoice, TemplateType, PaymentTermsRecurrenceInfo, EmailAddress, GroupCode, DiscountGroup,
    UserField1, UserField2, UserField3, UserField4, UserField5, TelOptIn, SMSOptIn, EmailOptIn, LastUpdatedTime,
    HouseID, Street1, Street2, District, Town, County, Country, AlternativeID, SubType, AlternativeID2, DXNumber, DXExchange, SecureID, FeeCategoryCode)
  VALUES (ID, TypeOfOrganisation, Name, AddressLine1, AddressLine2, AddressLine3, AddressLine4, AddressLine5, Postcode, Phone, Fax, Homepage,
    IFNULL(VATRegistered, 0), VATNo, Notes, Status, Sector, SubSector, Source, AlternativeRef, OurAccountNo, BillingContactID, PaymentTerms, SalesPerson, ISOCountryCode,
    ISOCurrencyCode, ISOLanguageCode, IFNULL(MultipleJobsPerInvoice, 0), TemplateType, PaymentTermsRecurrenceInfo, EmailAddress, GroupCode, DiscountGroup,
    UserField1, UserField2, UserField3, UserField4, UserField5, IFNULL(TelOptIn, 0), IFNULL(SMSOptIn, 0), IFNULL(EmailOptIn, 0), NOW(),
    HouseID, Street1, Street2, District, Town, County, Country, AlternativeID, SubType, AlternativeID2, DXNumber, DXExchange, SecureID, FeeCategoryCode);
END //

CREATE OR REPLACE PROCEDURE uspUpdateOrg(IN ID VARCHAR(10), IN Name VARCHAR(1000), IN AddressLine1 VARCHAR(30),
  IN AddressLine2 VARCHAR(30), IN AddressLine3 VARCHAR(30), IN AddressLine4 VARCHAR(30), IN AddressLine5 VARCHAR(30), IN Postcode VARCHAR(8), IN Phone VARCHAR(40),
  IN Fax VARCHAR(40), IN Homepage VARCHAR(255), IN VATRegistered TINYINT(1), IN VATNo VARCHAR(15), IN Status VARCHAR(10), IN Sector VARCHAR(50),
  IN SubSector VARCHAR(50), IN Source VARCHAR(20), IN AlternativeRef VARCHAR(25), IN OurAccountNo VARCHAR(25), IN BillingContactID VARCHAR(10), IN PaymentTerms INT,
  IN SalesPerson VARCHAR(10), IN ISOCountryCode CHAR(3), IN ISOCurrencyCode CHAR(3), IN ISOLanguageCode CHAR(3), IN MultipleJobsPerInvoice TINYINT(1),
  IN TemplateType CHAR(1), IN PaymentTermsRecurrenceInfo TEXT, IN EmailAddress VARCHAR(255), IN GroupCode VARCHAR(20), IN DiscountGroup CHAR(1),
  IN UserField1 VARCHAR(255), IN UserField2 VARCHAR(255), IN UserField3 VARCHAR(255), IN UserField4 VARCHAR(255), IN UserField5 VARCHAR(255),
  IN TelOptIn TINYINT(1), IN SMSOptIn TINYINT(1), IN EmailOptIn TINYINT(1),
  IN HouseID VARCHAR(35), IN Street1 VARCHAR(35), IN Street2 VARCHAR(35), IN District VARCHAR(35), IN Town VARCHAR(35), IN County VARCHAR(35), IN Country VARCHAR(35),
  IN AlternativeID VARCHAR(50), IN SubType VARCHAR(50), IN AlternativeID2 VARCHAR(50), IN DXNumber VARCHAR(10), IN DXExchange VARCHAR(50), IN SecureID VARCHAR(64),
  IN FeeCategoryCode VARCHAR(10), IN Notes TEXT)
BEGIN
  UPDATE tblOrganisation o SET o.Name = Name, o.AddressLine1 = AddressLine1, o.AddressLine2 = AddressLine2, o.AddressLine3 = AddressLine3,
    o.AddressLine4 = AddressLine4, o.AddressLine5 = AddressLine5, o.Postcode = Postcode, o.Phone = Phone, o.Fax = Fax, o.Homepage = Homepage,
    o.VATRegistered = IFNULL(VATRegistered, 0), o.VATNo = VATNo, o.Status = Status, o.Sector = Sector, o.SubSector = SubSector, o.Source = Source,
    o.AlternativeRef = AlternativeRef, o.OurAccountNo = OurAccountNo, o.BillingContactID = BillingContactID, o.PaymentTerms = PaymentTerms,
    o.SalesPerson = SalesPerson, o.ISOCountryCode = ISOCountryCode, o.ISOCurrencyCode = ISOCurrencyCode, o.ISOLanguageCode = ISOLanguageCode,
    o.MultipleJobsPerInvoice = IFNULL(MultipleJobsPerInvoice, 0), o.TemplateType = TemplateType, o.PaymentTermsRecurrenceInfo = PaymentTermsRecurrenceInfo,
    o.EmailAddress = EmailAddress, o.GroupCode = GroupCode, o.DiscountGroup = DiscountGroup, o.UserField1 = UserField1, o.UserField2 = UserField2,
    o.UserField3 = UserField3, o.UserField4 = UserField4, o.UserField5 = UserField5, o.TelOptIn = IFNULL(TelOptIn, 0), o.SMSOptIn = IFNULL(SMSOptIn, 0),
    o.EmailOptIn = IFNULL(EmailOptIn, 0), o.LastUpdatedTime = NOW(), o.Notes = IFNULL(Notes, o.Notes), o.HouseID = IFNULL(HouseID, o.HouseID),
    o.Street1 = IFNULL(Street1, o.Street1), o.Street2 = IFNULL(Street2, o.Street2), o.District = IFNULL(District, o.District), o.Town = IFNULL(Town, o.Town),
    o.County = IFNULL(County, o.County), o.Country = IFNULL(Country, o.Country), o.AlternativeID = IFNULL(AlternativeID, o.AlternativeID),
    o.SubType = IFNULL(SubType, o.SubType), o.AlternativeID2 = IFNULL(AlternativeID2, o.AlternativeID2), o.DXNumber = IFNULL(DXNumber, o.DXNumber),
    o.DXExchange = IFNULL(DXExchange, o.DXExchange), o.SecureID = IFNULL(SecureID, o.SecureID), o.FeeCategoryCode = IFNULL(FeeCategoryCode, o.FeeCategoryCode)
  WHERE o.ID = ID;
END //

-- The organisation (43 columns as Org.Read reads them), its contact links, its client sections (under ParentID when given).
CREATE OR REPLACE PROCEDURE uspRetrieveOrg(IN ID VARCHAR(10), IN ParentID INT)
BEGIN
  SELECT o.ID, o.TypeOfOrganisation, o.Name, o.AddressLine1, o.AddressLine2, o.AddressLine3, o.AddressLine4, o.AddressLine5, o.Postcode, o.Phone, o.Fax,
    o.Homepage, o.VATRegistered, o.VATNo, o.Notes, o.Status, o.Sector, o.SubSector, o.LastUpdatedTime, o.LastUpdatedUser, o.Source, o.AlternativeRef,
    o.OurAccountNo, o.BillingContactID, o.PaymentTerms, o.SalesPerson, o.ISOCountryCode, o.ISOCurrencyCode, o.ISOLanguageCode, o.MultipleJobsPerInvoice,
    o.TemplateType, o.PaymentTermsRecurrenceInfo, o.EmailAddress, o.GroupCode, o.DiscountGroup, o.UserField1, o.UserField2, o.UserField3, o.UserField4,
    o.UserField5, o.TelOptIn, o.SMSOptIn, o.EmailOptIn
  FROM tblOrganisation o WHERE o.ID = ID;
  SELECT c.OrgID, c.ContactID FROM tblOrgContact c LEFT JOIN tblThirdParty t ON t.ID = c.ContactID
  WHERE c.OrgID = ID ORDER BY t.Surname, t.Forename, c.ContactID;
  SELECT s.ID FROM tblClientSection s WHERE s.OrgID = ID AND (ParentID IS NULL OR s.ParentID = ParentID) ORDER BY s.ID;
END //

-- Short organisation details; with ReturnContactDetails its contacts as a second result. 005 (Org.GetOrgDetails) passes no
-- ReturnContactDetails and reads its own 18 columns.
CREATE OR REPLACE PROCEDURE uspGetOrgDetails(IN ID VARCHAR(10), IN ReturnContactDetails TINYINT(1))
BEGIN
  IF ReturnContactDetails IS NULL THEN
    SELECT o.TypeOfOrganisation, o.ID, o.Name, o.HouseID, o.Street1, o.Street2, o.District, o.Town, o.County, o.Country, o.Postcode, o.Phone, o.SubType,
      o.AlternativeID, o.AlternativeID2, o.Fax, o.EmailAddress, o.Status
    FROM tblOrganisation o WHERE o.ID = ID;
  ELSE
  SELECT o.TypeOfOrganisation, o.ID, o.Name, o.AddressLine1, o.AddressLine2, o.AddressLine3, o.AddressLine4, o.AddressLine5, o.Postcode, o.Phone, o.Source,
    o.VATRegistered, o.VATNo, o.ISOCurrencyCode, o.ISOLanguageCode, o.OurAccountNo, o.TemplateType, o.PaymentTerms, o.PaymentTermsRecurrenceInfo, o.Status,
    o.EmailAddress, o.DiscountGroup, o.UserField1, o.UserField2, o.UserField3, o.UserField4, o.UserField5, o.AlternativeRef
  FROM tblOrganisation o WHERE o.ID = ID;
  IF ReturnContactDetails THEN
    SELECT t.TypeOfPerson, t.ID, t.Surname, t.Forename, t.MiddleName, t.Title, t.Suffix, t.WorkPhone, t.Fax, t.EmailAddress
    FROM tblOrgContact c JOIN tblThirdParty t ON t.ID = c.ContactID WHERE c.OrgID = ID ORDER BY t.Surname, t.Forename;
  END IF;
  END IF;
END //

-- Only when no other record uses the organisation; a job refers to it as SQL Server's reference-constraint error says.
CREATE OR REPLACE PROCEDURE uspDeleteOrg(IN ID VARCHAR(10))
BEGIN
  IF EXISTS (SELECT 1 FROM tblJobHeader j WHERE j.ClientID = ID) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The DELETE statement conflicted with the REFERENCE constraint "FK_tblJobHeader_tblOrganisation". The conflict occurred in table "tblJobHeader".';
  END IF;
  DELETE c FROM tblOrgContact c WHERE c.OrgID = ID;
  DELETE l FROM tblOrgLastEntry l WHERE l.OrgID = ID;
  DELETE o FROM tblOrganisation o WHERE o.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspInsertOrgContact(IN OrgID VARCHAR(10), IN ContactID VARCHAR(10))
BEGIN
  INSERT IGNORE INTO tblOrgContact (OrgID, ContactID) VALUES (OrgID, ContactID);
END //

CREATE OR REPLACE PROCEDURE uspDeleteOrgContact(IN OrgID VARCHAR(10), IN ContactID VARCHAR(10))
BEGIN
  DELETE c FROM tblOrgContact c WHERE c.OrgID = OrgID AND c.ContactID = ContactID;
END //

-- Adds the note on a new line after the existing notes (the oldest text gives way when the column is full).
CREATE OR REPLACE PROCEDURE uspAppendOrgNotes(IN OrgID VARCHAR(10), IN NewNote VARCHAR(255))
BEGIN
  UPDATE tblOrganisation o SET o.Notes = RIGHT(CONCAT_WS('\r\n', NULLIF(o.Notes, ''), NewNote), 2048) WHERE o.ID = OrgID;
END //

CREATE OR REPLACE PROCEDURE uspGetOrgLastEntry(IN OrgType CHAR(1), IN OrgID VARCHAR(10))
BEGIN
  SELECT l.LastVATRate, l.LastNonVat, l.LastECSupply, l.LastType, l.LastDepartment, l.LastISOCurrencyCode, l.LastTypeOfDocument, l.LastSubjectMatter, l.LastPropertyID
  FROM tblOrgLastEntry l WHERE l.OrgType = OrgType AND l.OrgID = OrgID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateOrgEntry(IN OrgID VARCHAR(10), IN OrgType CHAR(1), IN LastVATRate DECIMAL(9,4), IN LastNonVat CHAR(1), IN LastECSupply CHAR(1),
  IN LastType VARCHAR(50), IN LastDepartment VARCHAR(50), IN LastISOCurrencyCode CHAR(3), IN LastTypeOfDocument VARCHAR(100), IN LastSubjectMatter VARCHAR(100),
  IN LastPropertyID INT)
BEGIN
  INSERT INTO tblOrgLastEntry (OrgType, OrgID, LastVATRate, LastNonVat, LastECSupply, LastType, LastDepartment, LastISOCurrencyCode, LastTypeOfDocument,
    LastSubjectMatter, LastPropertyID)
  VALUES (OrgType, OrgID, LastVATRate, LastNonVat, LastECSupply, LastType, LastDepartment, LastISOCurrencyCode, LastTypeOfDocument, LastSubjectMatter, LastPropertyID)
  ON DUPLICATE KEY UPDATE LastVATRate = VALUES(LastVATRate), LastNonVat = VALUES(LastNonVat), LastECSupply = VALUES(LastECSupply), LastType = VALUES(LastType),
    LastDepartment = VALUES(LastDepartment), LastISOCurrencyCode = VALUES(LastISOCurrencyCode), LastTypeOfDocument = VALUES(LastTypeOfDocument),
    LastSubjectMatter = VALUES(LastSubjectMatter), LastPropertyID = VALUES(LastPropertyID);
END //

-- People by ID or ID2 (exact), surname/forename/postcode (starting with), address (in any line), type; Status NULL or 'All' = any.
CREATE OR REPLACE PROCEDURE uspGetExistingPeople(IN ID VARCHAR(10), IN ID2 VARCHAR(20), IN Surname VARCHAR(25), IN Forename VARCHAR(25), IN Address VARCHAR(30),
  IN Postcode VARCHAR(8), IN TypeOfPerson VARCHAR(10), IN Status VARCHAR(10))
BEGIN
  SELECT t.TypeOfPerson, t.ID, t.Title, t.Forename, t.Surname, t.Suffix, t.DateOfBirth, t.AddressLine1, t.AddressLine2, t.AddressLine3, t.AddressLine4,
    t.AddressLine5, t.Postcode, t.HomePhone, t.WorkPhone, t.Mobile, t.MiddleName, t.EmailAddress, t.Fax, t.ISOCurrencyCode, t.ISOLanguageCode, t.TemplateType
  FROM tblThirdParty t
  WHERE (ID IS NULL OR t.ID = ID) AND (ID2 IS NULL OR t.ID2 = ID2) AND (Surname IS NULL OR t.Surname LIKE CONCAT(Surname, '%'))
    AND (Forename IS NULL OR t.Forename LIKE CONCAT(Forename, '%'))
    AND (Address IS NULL OR CONCAT_WS(' ', t.AddressLine1, t.AddressLine2, t.AddressLine3, t.AddressLine4, t.AddressLine5) LIKE CONCAT('%', Address, '%'))
    AND (Postcode IS NULL OR REPLACE(t.Postcode, ' ', '') LIKE CONCAT(REPLACE(Postcode, ' ', ''), '%'))
    AND (TypeOfPerson IS NULL OR t.TypeOfPerson = TypeOfPerson) AND (Status IS NULL OR Status = 'All' OR t.Status = Status)
  ORDER BY t.Surname, t.Forename, t.ID;
END //
DELIMITER ;
