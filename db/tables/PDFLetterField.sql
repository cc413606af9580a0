-- Which entity field fills each form field of a PDF letter (one per letter and form field).
CREATE TABLE IF NOT EXISTS tblPDFLetterField (
  ID INT AUTO_INCREMENT PRIMARY KEY, LetterCode VARCHAR(50) NOT NULL, PDFFormField VARCHAR(500) NOT NULL, Entity VARCHAR(100) NULL, FieldName VARCHAR(100) NULL,
  UNIQUE KEY UX_tblPDFLetterField (LetterCode, PDFFormField(250))
);
