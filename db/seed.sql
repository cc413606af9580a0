INSERT INTO tblDatabaseVersion (Version) VALUES ('5.12');

INSERT INTO tblVATRates (EffectiveDate, StandardRate, ReducedRate) VALUES
  ('2008-12-01', 15.00, 5.00),
  ('2010-01-01', 17.50, 5.00),
  ('2011-01-04', 20.00, 5.00);

-- Settings the batch and the program read at start. Credentials are TDES.EncryptString values (project key): SMTPServer 127.0.0.1,
-- EmailUserName/EmailPassword the test credentials insight/insight, FromGeneralEmailAddress office@acme.example.
INSERT INTO tblSettings (SettingName, SettingValue, SecondaryValue, IntValue, DecimalValue, StringValue) VALUES
  ('CompanyName', 'Acme Trading Ltd', NULL, NULL, NULL, NULL),
  ('UserName', 'Accounts', NULL, NULL, NULL, NULL),
  ('SerialNumber', 'INS-0001', NULL, NULL, NULL, NULL),
  ('SystemType', 'Standard', NULL, NULL, NULL, NULL),
  ('UserIDForBatch', 'SYSTEM', NULL, NULL, NULL, NULL),
  ('UseUNCForBatch', 'FALSE', NULL, NULL, NULL, NULL),
  ('PathCurrent', '/tmp/insight/Jobs', NULL, NULL, NULL, NULL),
  ('PathArchived', '/tmp/insight/Archived', NULL, NULL, NULL, NULL),
  ('PathSystem', '/tmp/insight/System', NULL, NULL, NULL, NULL),
  ('PathMail', '/tmp/insight/Mail', NULL, NULL, NULL, NULL),
  ('PathReceipts', '/tmp/insight/Receipts', NULL, NULL, NULL, NULL),
  ('PathCompanyDocuments', '/tmp/insight/CompanyDocuments', NULL, NULL, NULL, NULL),
  ('PathLetterTemplates', '/tmp/insight/Templates', NULL, NULL, NULL, NULL),
  ('SMTPServer', 'cJzdbAOCXtRfVfAv73Dhsg==', NULL, NULL, NULL, NULL),
  ('SMTPServerPort', NULL, NULL, 2525, NULL, NULL),
  ('SMTPServerUseSSL', 'FALSE', NULL, NULL, NULL, NULL),
  ('SMTPLoggingEnabled', 'FALSE', NULL, NULL, NULL, NULL),
  ('EmailUserName', '3j6mewEdpFp6aOFLw19O9g==', NULL, NULL, NULL, NULL),
  ('EmailPassword', '3j6mewEdpFp6aOFLw19O9g==', NULL, NULL, NULL, NULL),
  ('FromGeneralEmailAddress', 't1PxdQelXC3/JzCc2chglEvrP1i1DSzN', NULL, NULL, NULL, NULL),
  ('NotificationsGeneralEmailAddressList', 'office@acme.example', NULL, NULL, NULL, NULL),
  ('SMSProvider', '', NULL, NULL, NULL, NULL),
  ('EnableVATReturns', 'TRUE', NULL, NULL, NULL, NULL),
  ('EnablePropertyManagement', 'FALSE', NULL, NULL, NULL, NULL),
  ('EnableVehicleManagement', 'FALSE', NULL, NULL, NULL, NULL),
  ('AutoImportEPOSData', 'FALSE', NULL, NULL, NULL, NULL),
  ('ImportTillData', 'FALSE', NULL, NULL, NULL, NULL),
  ('CreateInvoiceDueTasks', 'TRUE', NULL, NULL, NULL, NULL),
  ('CreateInspectionDueTasks', 'TRUE', NULL, NULL, NULL, NULL),
  ('CreateInvoicesForRentDue', 'FALSE', NULL, NULL, NULL, NULL),
  ('WeekStartDay', NULL, NULL, 2, NULL, NULL),
  ('VATPrecision', NULL, NULL, 2, NULL, NULL),
  ('DefaultQuotationValidDays', NULL, NULL, 30, NULL, NULL);

-- Parameters: two branches (code 50), default bank account, job type, country, currency (and the currencies in use), language,
-- your company, the VAT scheme with the HMRC VRN::user||password (TDES, test credentials insight/insight), the MTD base URL and client (TDES).
INSERT INTO tblParameters (Code, ID, SubID, CharValue, IntValue, TextValue, LastUpdatedTime, LastUpdatedUser) VALUES
  (50, '1', NULL, 'Head Office', NULL, NULL, NOW(), 'SYSTEM'),
  (50, '2', NULL, 'High Street', NULL, NULL, NOW(), 'SYSTEM'),
  (10084, '1', 'DEFAULT', 'Current Account', NULL, NULL, NOW(), 'SYSTEM'),
  (10021, 'P', 'DEFAULT', 'Professional Services', NULL, NULL, NOW(), 'SYSTEM'),
  (10046, 'GBR', 'DEFAULT', 'United Kingdom', NULL, NULL, NOW(), 'SYSTEM'),
  (10047, 'GBP', 'DEFAULT', 'Pound Sterling', NULL, NULL, NOW(), 'SYSTEM'),
  (10047, 'EUR', NULL, 'Euro', NULL, NULL, NOW(), 'SYSTEM'),
  (10047, 'USD', NULL, 'US Dollar', NULL, NULL, NOW(), 'SYSTEM'),
  (10048, 'ENG', 'DEFAULT', 'English', NULL, NULL, NOW(), 'SYSTEM'),
  (10020, 'YOURCOMP', NULL, 'ACME01', NULL, NULL, NOW(), 'SYSTEM'),
  (28, '1', NULL, 'Cash', NULL, '123456789::3j6mewEdpFp6aOFLw19O9g==||3j6mewEdpFp6aOFLw19O9g==', NOW(), 'SYSTEM'),
  (10081, 'URL', NULL, 'http://127.0.0.1:8089/', NULL, 'urn:ietf:wg:oauth:2.0:oob', NOW(), 'SYSTEM'),
  (10081, 'CLIENT', NULL, '3j6mewEdpFoxFEN4Acy3/8K+7RysDgkZ', NULL, '3j6mewEdpFp6aOFLw19O9g==', NOW(), 'SYSTEM');

-- The batch user (UserIDForBatch); its address is the sender of the batch's emails.
INSERT INTO Users (ID, Surname, Forename, Title, ViewAdjustments, AddAdjustments, JobTitle, AccessLevel, Revoked, EmailAddress, OwnBranchID, UserType, LastUpdatedTime, LastUpdatedUser)
VALUES ('SYSTEM', 'Batch', 'System', NULL, 'N', 'N', 'Overnight batch', 'A', 'N', 'insight@acme.example', 1, 'System', NOW(), 'SYSTEM');

INSERT INTO tblOrganisation (ID, TypeOfOrganisation, Name, AddressLine1, AddressLine2, Postcode, Phone, EmailAddress, VATRegistered, VATNo, Status, ISOCountryCode, ISOCurrencyCode, ISOLanguageCode, LastUpdatedTime, LastUpdatedUser)
VALUES ('ACME01', 'Own', 'Acme Trading Ltd', '1 High Street', 'Leeds', 'LS1 1AA', '0113 000 0000', 'office@acme.example', 1, '123456789', 'Active', 'GBR', 'GBP', 'ENG', NOW(), 'SYSTEM');

-- Financial years (1 April to 31 March) for last year and the one containing the day the database is created.
INSERT INTO tblFinancialDates (YearName, YearStart, YearEnd, Q1Start, Q2Start, Q3Start, Q4Start, LastUpdatedTime, LastUpdatedUser)
SELECT CONCAT(YEAR(s), '/', YEAR(s) + 1), s, s + INTERVAL 1 YEAR - INTERVAL 1 DAY, s, s + INTERVAL 3 MONTH, s + INTERVAL 6 MONTH, s + INTERVAL 9 MONTH, NOW(), 'SYSTEM'
FROM (SELECT MAKEDATE(YEAR(CURDATE()) - (MONTH(CURDATE()) < 4) - n, 1) + INTERVAL 3 MONTH AS s FROM (SELECT 0 AS n UNION ALL SELECT 1) y) f;
