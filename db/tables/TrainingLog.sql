-- Training courses and certificates of a person.
CREATE TABLE IF NOT EXISTS tblTrainingLog (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, ThirdPartyID VARCHAR(10) NOT NULL, Type VARCHAR(20) NULL, TrainingTitle VARCHAR(150) NULL, TrainingDate DATETIME NULL,
  Provider VARCHAR(250) NULL, CertificateNumber VARCHAR(25) NULL, ExpiryDate DATETIME NULL, Cost DECIMAL(19,4) NULL, Filename VARCHAR(250) NULL,
  Notes VARCHAR(2048) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblTrainingLog_Person (ThirdPartyID, TrainingDate)
);
