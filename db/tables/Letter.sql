-- Letter and email templates by Code (004 Letter and 005 Letter); AutoPrint and ShowPrintDialog hold Y/N.
CREATE TABLE IF NOT EXISTS tblLetter (
  Code VARCHAR(50) NOT NULL PRIMARY KEY, Name VARCHAR(100) NULL, Filename VARCHAR(100) NULL, Recipient VARCHAR(100) NULL, ActionDays INT NULL, RemindDays INT NULL,
  LinkedDate VARCHAR(50) NULL, StatusPred VARCHAR(50) NULL, StatusSucc VARCHAR(50) NULL, AutoPrint CHAR(1) NULL, NoOfCopies INT NULL, NoOfUnits INT NULL,
  ShowPrintDialog CHAR(1) NULL, GenerateEvent TINYINT(1) NOT NULL DEFAULT 0, CustomEventText VARCHAR(150) NULL, ExpireOnOpen TINYINT(1) NOT NULL DEFAULT 0,
  BaseFolder VARCHAR(100) NULL, IsLetterTemplate TINYINT(1) NOT NULL DEFAULT 0, IsEmailTemplate TINYINT(1) NOT NULL DEFAULT 0, CaseSubTypeFolder VARCHAR(100) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL
);
