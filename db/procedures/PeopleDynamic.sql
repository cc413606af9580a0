DELIMITER //
-- Entity definitions of a type/subtype, each with the org or person filling it for parent record FKID (one row per instance; none yet gives NULLs).
CREATE OR REPLACE PROCEDURE uspGetDynamicEntities(IN Type CHAR(1), IN SubType VARCHAR(2), IN FKID INT)
BEGIN
  SELECT e.ID, e.EntityType, e.EntityName, e.EntityLabel, e.Parent, e.MultiplePerCase, o.ID, o.FKID, o.OrgID, o.OrgContactID, o.Ref,
    p.ID, p.FKID, p.ThirdPartyID, p.Ref, e.Type, e.SubType, e.Sequence, e.LetterFolder
  FROM tblDynamicEntity e
  LEFT JOIN tblDynamicOrg o ON e.EntityType = 'O' AND o.EntityID = e.ID AND o.FKID <=> FKID
  LEFT JOIN tblDynamicPerson p ON e.EntityType = 'T' AND p.EntityID = e.ID AND p.FKID <=> FKID
  WHERE (Type IS NULL OR e.Type = Type) AND (SubType IS NULL OR e.SubType IS NULL OR e.SubType = SubType)
  ORDER BY e.Sequence, e.ID, o.ID, p.ID;
END //

-- Fields of an entity (by ID, or by name when ID is 0) with their values: 13-14 for the organisation OrgID, 15-16 for the person PersonID,
-- 17-18 for the parent record FKID.
CREATE OR REPLACE PROCEDURE uspGetDynamicEntityFields(IN Type CHAR(1), IN SubType VARCHAR(2), IN EntityID INT, IN EntityName VARCHAR(50), IN FKID INT,
  IN OrgID VARCHAR(10), IN PersonID VARCHAR(10))
BEGIN
  SELECT f.ID, f.FieldType, f.FieldName, f.FieldLabel, f.FieldMinValue, f.FieldMaxValue, f.FieldDisplayWidth, f.FieldDisplayHeight, f.FieldParmCodeListID,
    f.FieldDisplayControlType, f.FieldEditMask, f.FieldMaskType, f.FieldMaxLength,
    (SELECT d.FieldValue FROM tblDynamicData d JOIN tblDynamicOrg o ON o.ID = d.DynamicOrgID
      WHERE d.FieldID = f.ID AND o.OrgID = OrgID AND (FKID IS NULL OR o.FKID = FKID) ORDER BY d.ID DESC LIMIT 1),
    (SELECT d.ID FROM tblDynamicData d JOIN tblDynamicOrg o ON o.ID = d.DynamicOrgID
      WHERE d.FieldID = f.ID AND o.OrgID = OrgID AND (FKID IS NULL OR o.FKID = FKID) ORDER BY d.ID DESC LIMIT 1),
    (SELECT d.FieldValue FROM tblDynamicData d JOIN tblDynamicPerson p ON p.ID = d.DynamicPersonID
      WHERE d.FieldID = f.ID AND p.ThirdPartyID = PersonID AND (FKID IS NULL OR p.FKID = FKID) ORDER BY d.ID DESC LIMIT 1),
    (SELECT d.ID FROM tblDynamicData d JOIN tblDynamicPerson p ON p.ID = d.DynamicPersonID
      WHERE d.FieldID = f.ID AND p.ThirdPartyID = PersonID AND (FKID IS NULL OR p.FKID = FKID) ORDER BY d.ID DESC LIMIT 1),
    (SELECT d.FieldValue FROM tblDynamicData d WHERE d.FieldID = f.ID AND d.FKID = FKID AND d.DynamicOrgID IS NULL AND d.DynamicPersonID IS NULL LIMIT 1),
    (SELECT d.ID FROM tblDynamicData d WHERE d.FieldID = f.ID AND d.FKID = FKID AND d.DynamicOrgID IS NULL AND d.DynamicPersonID IS NULL LIMIT 1),
    f.FieldMandatory, f.FieldMandatoryMessage, f.FieldKeyField
  FROM tblDynamicField f JOIN tblDynamicEntity e ON e.ID = f.EntityID
  WHERE IF(IFNULL(EntityID, 0) = 0, e.EntityName = EntityName, e.ID = EntityID)
    AND (Type IS NULL OR e.Type IS NULL OR e.Type = Type) AND (SubType IS NULL OR e.SubType IS NULL OR e.SubType = SubType)
  ORDER BY f.Sequence, f.ID;
END //

-- NULL DynamicOrgID adds the org instance; the ID (new or given) comes back in NewDynamicOrgID.
CREATE OR REPLACE PROCEDURE uspUpdateDynamicOrg(IN DynamicOrgID INT, IN FKID INT, IN OrgID VARCHAR(10), IN OrgContactID VARCHAR(10), IN Ref VARCHAR(100),
  OUT NewDynamicOrgID INT)
BEGIN
  IF DynamicOrgID IS NULL THEN
    INSERT INTO tblDynamicOrg (FKID, OrgID, OrgContactID, Ref, LastUpdatedTime) VALUES (FKID, OrgID, OrgContactID, Ref, NOW());
    SET NewDynamicOrgID = LAST_INSERT_ID();
  ELSE
    UPDATE tblDynamicOrg o SET o.FKID = FKID, o.OrgID = OrgID, o.OrgContactID = OrgContactID, o.Ref = Ref, o.LastUpdatedTime = NOW() WHERE o.ID = DynamicOrgID;
    SET NewDynamicOrgID = DynamicOrgID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspUpdateDynamicPerson(IN DynamicPersonID INT, IN FKID INT, IN ThirdPartyID VARCHAR(10), IN Ref VARCHAR(100), OUT NewDynamicPersonID INT)
BEGIN
  IF DynamicPersonID IS NULL THEN
    INSERT INTO tblDynamicPerson (FKID, ThirdPartyID, Ref, LastUpdatedTime) VALUES (FKID, ThirdPartyID, Ref, NOW());
    SET NewDynamicPersonID = LAST_INSERT_ID();
  ELSE
    UPDATE tblDynamicPerson p SET p.FKID = FKID, p.ThirdPartyID = ThirdPartyID, p.Ref = Ref, p.LastUpdatedTime = NOW() WHERE p.ID = DynamicPersonID;
    SET NewDynamicPersonID = DynamicPersonID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteDynamicOrg(IN DynamicOrgID INT)
BEGIN
  DELETE d FROM tblDynamicData d WHERE d.DynamicOrgID = DynamicOrgID;
  DELETE o FROM tblDynamicOrg o WHERE o.ID = DynamicOrgID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteDynamicPerson(IN DynamicPersonID INT)
BEGIN
  DELETE d FROM tblDynamicData d WHERE d.DynamicPersonID = DynamicPersonID;
  DELETE p FROM tblDynamicPerson p WHERE p.ID = DynamicPersonID;
END //

-- Sets a field's value for its owner (004: dynamic org/person, parent FKID; 005: case org/person, details case and index); ID is not used,
-- the owner keys find the row. The org/person instance takes the entity whose field it holds.
CREATE OR REPLACE PROCEDURE uspUpdateDynamicData(IN ID INT, IN DynamicOrgID INT, IN DynamicPersonID INT, IN FKID INT, IN CaseOrgID INT, IN CasePersonID INT,
  IN DetailsCaseID INT, IN DetailsIndex INT, IN FieldID INT, IN FieldValue TEXT, IN EntityID INT)
BEGIN
  DECLARE vID INT;
  SELECT MAX(d.ID) INTO vID FROM tblDynamicData d WHERE d.FieldID = FieldID AND d.DynamicOrgID <=> DynamicOrgID AND d.DynamicPersonID <=> DynamicPersonID
    AND d.FKID <=> FKID AND d.CaseOrgID <=> CaseOrgID AND d.CasePersonID <=> CasePersonID AND d.DetailsCaseID <=> DetailsCaseID AND d.DetailsIndex <=> DetailsIndex;
  UPDATE tblDynamicOrg o SET o.EntityID = EntityID WHERE o.ID = DynamicOrgID AND o.EntityID IS NULL;
  UPDATE tblDynamicPerson p SET p.EntityID = EntityID WHERE p.ID = DynamicPersonID AND p.EntityID IS NULL;
  UPDATE tblCaseOrg o SET o.EntityID = EntityID WHERE o.ID = CaseOrgID AND o.EntityID IS NULL;
  UPDATE tblCasePerson p SET p.EntityID = EntityID WHERE p.ID = CasePersonID AND p.EntityID IS NULL;
  IF vID IS NULL THEN
    INSERT INTO tblDynamicData (EntityID, FieldID, FieldValue, DynamicOrgID, DynamicPersonID, FKID, CaseOrgID, CasePersonID, DetailsCaseID, DetailsIndex, LastUpdatedTime)
    VALUES (EntityID, FieldID, FieldValue, DynamicOrgID, DynamicPersonID, FKID, CaseOrgID, CasePersonID, DetailsCaseID, DetailsIndex, NOW());
  ELSE
    UPDATE tblDynamicData d SET d.FieldValue = FieldValue, d.EntityID = EntityID, d.LastUpdatedTime = NOW() WHERE d.ID = vID;
  END IF;
END //
DELIMITER ;
