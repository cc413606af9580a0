-- Fields of a dynamic entity.
CREATE TABLE IF NOT EXISTS tblDynamicField (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EntityID INT NOT NULL, FieldType VARCHAR(20) NULL, FieldName VARCHAR(50) NOT NULL, FieldLabel VARCHAR(100) NULL,
  FieldMinValue VARCHAR(50) NULL, FieldMaxValue VARCHAR(50) NULL, FieldDisplayWidth INT NULL, FieldDisplayHeight INT NULL, FieldParmCodeListID INT NULL,
  FieldDisplayControlType VARCHAR(20) NULL, FieldEditMask VARCHAR(100) NULL, FieldMaskType VARCHAR(20) NULL, FieldMaxLength INT NULL,
  FieldMandatory TINYINT(1) NOT NULL DEFAULT 0, FieldMandatoryMessage VARCHAR(255) NULL, FieldKeyField TINYINT(1) NOT NULL DEFAULT 0, Sequence INT NOT NULL DEFAULT 0,
  KEY IX_tblDynamicField_Entity (EntityID),
  FieldURLString VARCHAR(500) NULL, FieldCalculation VARCHAR(500) NULL, FieldMandatoryCaseTypes VARCHAR(100) NULL, HiddenField TINYINT(1) NOT NULL DEFAULT 0,
  FieldReadOnly TINYINT(1) NOT NULL DEFAULT 0
);
