-- Users of uspReadUsers (Password TDES-encrypted) and uspGetUserDetails (Password an old-style SHA-512 hash); TempPassword is the new-style SHA-512 hash.
CREATE TABLE IF NOT EXISTS Users (
  ID VARCHAR(50) NOT NULL PRIMARY KEY, Surname VARCHAR(50) NULL, Forename VARCHAR(50) NULL, MiddleName VARCHAR(50) NULL, Title VARCHAR(20) NULL,
  ViewAdjustments CHAR(1) NULL, AddAdjustments CHAR(1) NULL, JobTitle VARCHAR(100) NULL, ChargingRate FLOAT NULL, Password VARCHAR(128) NULL,
  AccessLevel VARCHAR(10) NULL, Revoked CHAR(1) NOT NULL DEFAULT 'N', EmailAddress VARCHAR(255) NULL, WorkPhone VARCHAR(50) NULL,
  WorkExtensionNumber VARCHAR(20) NULL, Mobile VARCHAR(50) NULL, Fax VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  OwnBranchID INT NULL, LinkedStaffID VARCHAR(50) NULL, AppVersionNumber INT NULL, LastLoginTime DATETIME NULL, UserType VARCHAR(20) NULL,
  TempPassword VARCHAR(128) NULL, FeeCategoryCode VARCHAR(20) NULL,
  FeeEarner CHAR(1) NULL, Supervisor CHAR(1) NULL, AlternateID VARCHAR(50) NULL, AlternatePassword VARCHAR(128) NULL, DefaultCaseType CHAR(1) NULL,
  Grade VARCHAR(20) NULL, GradeNotes VARCHAR(255) NULL, PendLettersAndEmails TINYINT(1) NOT NULL DEFAULT 0, LastPasswordChangeTime DATETIME NULL,
  ForcePasswordChange TINYINT(1) NOT NULL DEFAULT 0, IsAManager TINYINT(1) NOT NULL DEFAULT 0, SecureID VARCHAR(100) NULL, Certificate LONGBLOB NULL,
  Signature LONGBLOB NULL, AccessToken VARCHAR(500) NULL, RefreshToken VARCHAR(500) NULL, AccessTokenValidUntil DATETIME NULL, RefreshTokenValidUntil DATETIME NULL
);
