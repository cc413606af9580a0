DELIMITER //
-- Entity definitions for the case type/subtype, each with its instances on case CaseID (O: tblCaseOrg, T: tblCasePerson, D: data sets by
-- DetailsIndex); an entity without instances gives one row of its definition. CMCPortalUser and ProfileID 0 restrict nothing.
CREATE OR REPLACE PROCEDURE uspGetDynamicEntitiesv2(IN CaseType CHAR(1), IN CaseSubType VARCHAR(2), IN CaseID INT, IN CMCPortalUser TINYINT(1), IN ProfileID INT)
BEGIN
  SELECT e.ID, e.EntityType, e.EntityName, e.EntityLabel, e.Parent, e.MultiplePerCase, co.ID, co.OrgID, co.OrgContactID, cp.ID, cp.ThirdPartyID, e.Type,
    e.SubType, e.Sequence, e.LetterFolder, e.SelectFromList, e.NameOnlyMandatory, e.OpenByDefault, COALESCE(co.DetailsIndex, cp.DetailsIndex, dd.DetailsIndex),
    COALESCE(co.DisplayEntityName, cp.DisplayEntityName), COALESCE(co.CaseID, cp.CaseID, dd.CaseID), COALESCE(co.Ref, cp.Ref), e.Closeable, e.ParentImageIndex
  FROM tblDynamicEntity e
  LEFT JOIN tblCaseOrg co ON e.EntityType = 'O' AND co.EntityID = e.ID AND co.CaseID = CaseID
  LEFT JOIN tblCasePerson cp ON e.EntityType = 'T' AND cp.EntityID = e.ID AND cp.CaseID = CaseID
  LEFT JOIN (SELECT DISTINCT d.EntityID, d.DetailsIndex, d.DetailsCaseID AS CaseID FROM tblDynamicData d WHERE d.DetailsCaseID = CaseID) dd
    ON e.EntityType = 'D' AND dd.EntityID = e.ID
  WHERE (CaseType IS NULL OR e.Type IS NULL OR e.Type = CaseType) AND (CaseSubType IS NULL OR e.SubType IS NULL OR e.SubType = CaseSubType)
  ORDER BY e.Sequence, e.ID, COALESCE(co.DetailsIndex, cp.DetailsIndex, dd.DetailsIndex), co.ID, cp.ID;
END //

-- Fields of an entity (by ID, or by name when ID is 0) with their values on the case: of the organisation OrgID (O), the person PersonID (T)
-- or the data set DetailsIndex (D).
CREATE OR REPLACE PROCEDURE uspGetDynamicEntityFieldsv2(IN CaseType CHAR(1), IN CaseSubType VARCHAR(2), IN EntityID INT, IN EntityName VARCHAR(50), IN CaseID INT,
  IN OrgID VARCHAR(10), IN PersonID VARCHAR(10), IN DetailsIndex INT)
BEGIN
  SELECT f.ID, f.FieldType, f.FieldName, f.FieldLabel, f.FieldMinValue, f.FieldMaxValue, f.FieldDisplayWidth, f.FieldDisplayHeight, f.FieldParmCodeListID,
    f.FieldDisplayControlType, f.FieldEditMask, f.FieldMaskType, f.FieldMaxLength, d.FieldValue, d.ID, f.FieldMandatoryMessage, f.FieldKeyField, f.FieldURLString,
    d.DetailsIndex, f.FieldCalculation, f.FieldMandatoryCaseTypes, f.HiddenField, f.FieldReadOnly
  FROM tblDynamicField f JOIN tblDynamicEntity e ON e.ID = f.EntityID
  LEFT JOIN tblDynamicData d ON d.ID = (SELECT MAX(x.ID) FROM tblDynamicData x WHERE x.FieldID = f.ID AND CASE e.EntityType
      WHEN 'O' THEN x.CaseOrgID IN (SELECT co.ID FROM tblCaseOrg co WHERE co.CaseID = CaseID AND co.OrgID = OrgID)
      WHEN 'T' THEN x.CasePersonID IN (SELECT cp.ID FROM tblCasePerson cp WHERE cp.CaseID = CaseID AND cp.ThirdPartyID = PersonID)
      ELSE x.DetailsCaseID = CaseID AND x.DetailsIndex <=> NULLIF(DetailsIndex, 0) END)
  WHERE IF(IFNULL(EntityID, 0) = 0, e.EntityName = EntityName, e.ID = EntityID)
    AND (CaseType IS NULL OR e.Type IS NULL OR e.Type = CaseType) AND (CaseSubType IS NULL OR e.SubType IS NULL OR e.SubType = CaseSubType)
  ORDER BY f.Sequence, f.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetDynamicEntityFieldsByEntityName(IN EntityName VARCHAR(50))
BEGIN
  SELECT f.ID, f.FieldType, f.FieldName, f.FieldLabel, f.FieldMinValue, f.FieldMaxValue, f.FieldDisplayWidth, f.FieldDisplayHeight, f.FieldParmCodeListID,
    f.FieldDisplayControlType, f.FieldEditMask, f.FieldMaskType, f.FieldMaxLength, f.FieldURLString, f.FieldCalculation, f.FieldReadOnly
  FROM tblDynamicField f JOIN tblDynamicEntity e ON e.ID = f.EntityID WHERE e.EntityName = EntityName ORDER BY f.Sequence, f.ID;
END //

-- Entity of a new case org/person: the one of that type whose name the display name starts with (its fields' values set it otherwise).
CREATE OR REPLACE FUNCTION CasesEntityByName(pEntityType CHAR(1), pDisplayEntityName VARCHAR(50)) RETURNS INT
  RETURN (SELECT e.ID FROM tblDynamicEntity e WHERE e.EntityType = pEntityType AND pDisplayEntityName LIKE CONCAT(e.EntityName, '%')
    ORDER BY LENGTH(e.EntityName) DESC, e.ID LIMIT 1) //

-- NULL CaseOrgID adds the organisation to the case; the ID comes back in NewCaseOrgID.
CREATE OR REPLACE PROCEDURE uspUpdateCaseOrg(IN CaseID INT, IN Ref VARCHAR(50), IN DisplayEntityName VARCHAR(50), IN DetailsIndex INT, IN CaseOrgID INT,
  IN OrgID VARCHAR(10), IN OrgContactID VARCHAR(10), OUT NewCaseOrgID INT)
BEGIN
  IF CaseOrgID IS NULL THEN
    INSERT INTO tblCaseOrg (CaseID, EntityID) VALUES (CaseID, CasesEntityByName('O', DisplayEntityName));
    SET NewCaseOrgID = LAST_INSERT_ID();
  ELSE
    SET NewCaseOrgID = CaseOrgID;
  END IF;
  UPDATE tblCaseOrg o SET o.CaseID = CaseID, o.Ref = Ref, o.DisplayEntityName = DisplayEntityName, o.DetailsIndex = DetailsIndex, o.OrgID = OrgID,
    o.OrgContactID = OrgContactID, o.LastUpdatedTime = NOW()
  WHERE o.ID = NewCaseOrgID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateCasePerson(IN CaseID INT, IN Ref VARCHAR(50), IN DisplayEntityName VARCHAR(50), IN DetailsIndex INT, IN CasePersonID INT,
  IN ThirdPartyID VARCHAR(10), OUT NewCasePersonID INT)
BEGIN
  IF CasePersonID IS NULL THEN
    INSERT INTO tblCasePerson (CaseID, EntityID) VALUES (CaseID, CasesEntityByName('T', DisplayEntityName));
    SET NewCasePersonID = LAST_INSERT_ID();
  ELSE
    SET NewCasePersonID = CasePersonID;
  END IF;
  UPDATE tblCasePerson p SET p.CaseID = CaseID, p.Ref = Ref, p.DisplayEntityName = DisplayEntityName, p.DetailsIndex = DetailsIndex, p.ThirdPartyID = ThirdPartyID,
    p.LastUpdatedTime = NOW()
  WHERE p.ID = NewCasePersonID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCaseOrg(IN CaseID INT, IN CaseOrgID INT)
BEGIN
  DELETE d FROM tblDynamicData d JOIN tblCaseOrg o ON o.ID = d.CaseOrgID WHERE o.ID = CaseOrgID AND o.CaseID <=> CaseID;
  DELETE o FROM tblCaseOrg o WHERE o.ID = CaseOrgID AND o.CaseID <=> CaseID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCasePerson(IN CaseID INT, IN CasePersonID INT)
BEGIN
  DELETE d FROM tblDynamicData d JOIN tblCasePerson p ON p.ID = d.CasePersonID WHERE p.ID = CasePersonID AND p.CaseID <=> CaseID;
  DELETE p FROM tblCasePerson p WHERE p.ID = CasePersonID AND p.CaseID <=> CaseID;
END //

-- Removes one data set (DetailsIndex, 0 = the unnumbered one) of a data entity on the case.
CREATE OR REPLACE PROCEDURE uspDeleteCaseDynamicDataDetails(IN CaseID INT, IN EntityID INT, IN DetailsIndex INT)
BEGIN
  DELETE d FROM tblDynamicData d WHERE d.DetailsCaseID = CaseID AND d.EntityID = EntityID AND d.DetailsIndex <=> NULLIF(DetailsIndex, 0);
END //

-- One more than the highest DetailsIndex of the entity's instances on the case.
CREATE OR REPLACE PROCEDURE uspGetNextDynamicDataDetailsIndex(IN CaseID INT, IN EntityID INT, IN EntityType CHAR(1), OUT NextDetailsIndex INT)
BEGIN
  SET NextDetailsIndex = 1 + IFNULL(CASE EntityType
    WHEN 'O' THEN (SELECT MAX(o.DetailsIndex) FROM tblCaseOrg o WHERE o.CaseID = CaseID AND o.EntityID = EntityID)
    WHEN 'T' THEN (SELECT MAX(p.DetailsIndex) FROM tblCasePerson p WHERE p.CaseID = CaseID AND p.EntityID = EntityID)
    ELSE (SELECT MAX(d.DetailsIndex) FROM tblDynamicData d WHERE d.DetailsCaseID = CaseID AND d.EntityID = EntityID) END, 0);
END //
DELIMITER ;
