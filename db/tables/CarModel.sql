-- Car makes and their models for the vehicle lists.
CREATE TABLE IF NOT EXISTS tblCarModel (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Make VARCHAR(50) NOT NULL, Model VARCHAR(50) NOT NULL, UNIQUE KEY UX_tblCarModel (Make, Model)
);
