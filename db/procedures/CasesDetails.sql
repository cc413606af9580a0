DELIMITER //
-- Accident of a case: the new ID comes back in Identity.
CREATE OR REPLACE PROCEDURE uspInsertAccident(IN CaseID INT, IN AccidentDetails TEXT, IN TimeOfAccident VARCHAR(25), IN Location VARCHAR(200),
  IN RoadName VARCHAR(50), IN RoadType VARCHAR(50), IN NearestTown VARCHAR(50), IN NoOfLanes SMALLINT, IN SpeedLimit SMALLINT, IN Visability VARCHAR(50),
  IN Lighting VARCHAR(50), IN Weather VARCHAR(50), IN Dimensions VARCHAR(200), IN Construction VARCHAR(200), IN SurfaceCondition VARCHAR(50),
  IN HeadingTowards VARCHAR(50), IN WalkingRunning CHAR(1), IN SeatBeltsWorn CHAR(1), IN Weather_Sun TINYINT(1), IN Weather_Rain TINYINT(1),
  IN Weather_Snow TINYINT(1), IN Weather_Ice TINYINT(1), IN Weather_Fog TINYINT(1), IN Weather_Other VARCHAR(100), IN Road_Dry TINYINT(1), IN Road_Wet TINYINT(1),
  IN Road_Snow TINYINT(1), IN Road_Ice TINYINT(1), IN Road_Mud TINYINT(1), IN Road_Oil TINYINT(1), IN Road_Other VARCHAR(100), IN Circumstance_SideRoad TINYINT(1),
  IN Circumstance_Rear TINYINT(1), IN Circumstance_Parked TINYINT(1), IN Circumstance_Carpark TINYINT(1), IN Circumstance_Roundabout TINYINT(1),
  IN Circumstance_ChangingLanes TINYINT(1), IN Circumstance_Concertina TINYINT(1), IN Circumstance_Other VARCHAR(100), IN InvolvedBus TINYINT(1),
  IN ReportedToPolice TINYINT(1), IN AccidentReported CHAR(1), IN ReportedDateAndWhom VARCHAR(250), IN WorkingLocation CHAR(1),
  IN WorkingLocationOtherDetails VARCHAR(250), IN PeriodOfExposure VARCHAR(500), IN EvidenceAvailable TINYINT(1), OUT Identity INT)
BEGIN
  INSERT INTO tblAccident (CaseID, LastUpdatedTime) VALUES (CaseID, NOW());
  SET Identity = LAST_INSERT_ID();
  CALL uspUpdateAccident(Identity, CaseID, AccidentDetails, TimeOfAccident, Location, RoadName, RoadType, NearestTown, NoOfLanes, SpeedLimit, Visability, Lighting,
    Weather, Dimensions, Construction, SurfaceCondition, HeadingTowards, WalkingRunning, SeatBeltsWorn, Weather_Sun, Weather_Rain, Weather_Snow, Weather_Ice,
    Weather_Fog, Weather_Other, Road_Dry, Road_Wet, Road_Snow, Road_Ice, Road_Mud, Road_Oil, Road_Other, Circumstance_SideRoad, Circumstance_Rear,
    Circumstance_Parked, Circumstance_Carpark, Circumstance_Roundabout, Circumstance_ChangingLanes, Circumstance_Concertina, Circumstance_Other, InvolvedBus,
    ReportedToPolice, AccidentReported, ReportedDateAndWhom, WorkingLocation, WorkingLocationOtherDetails, PeriodOfExposure, EvidenceAvailable);
END //

CREATE OR REPLACE PROCEDURE uspUpdateAccident(IN AccID INT, IN CaseID INT, IN AccidentDetails TEXT, IN TimeOfAccident VARCHAR(25), IN Location VARCHAR(200),
  IN RoadName VARCHAR(50), IN RoadType VARCHAR(50), IN NearestTown VARCHAR(50), IN NoOfLanes SMALLINT, IN SpeedLimit SMALLINT, IN Visability VARCHAR(50),
  IN Lighting VARCHAR(50), IN Weather VARCHAR(50), IN Dimensions VARCHAR(200), IN Construction VARCHAR(200), IN SurfaceCondition VARCHAR(50),
  IN HeadingTowards VARCHAR(50), IN WalkingRunning CHAR(1), IN SeatBeltsWorn CHAR(1), IN Weather_Sun TINYINT(1), IN Weather_Rain TINYINT(1),
  IN Weather_Snow TINYINT(1), IN Weather_Ice TINYINT(1), IN Weather_Fog TINYINT(1), IN Weather_Other VARCHAR(100), IN Road_Dry TINYINT(1), IN Road_Wet TINYINT(1),
  IN Road_Snow TINYINT(1), IN Road_Ice TINYINT(1), IN Road_Mud TINYINT(1), IN Road_Oil TINYINT(1), IN Road_Other VARCHAR(100), IN Circumstance_SideRoad TINYINT(1),
  IN Circumstance_Rear TINYINT(1), IN Circumstance_Parked TINYINT(1), IN Circumstance_Carpark TINYINT(1), IN Circumstance_Roundabout TINYINT(1),
  IN Circumstance_ChangingLanes TINYINT(1), IN Circumstance_Concertina TINYINT(1), IN Circumstance_Other VARCHAR(100), IN InvolvedBus TINYINT(1),
  IN ReportedToPolice TINYINT(1), IN AccidentReported CHAR(1), IN ReportedDateAndWhom VARCHAR(250), IN WorkingLocation CHAR(1),
  IN WorkingLocationOtherDetails VARCHAR(250), IN PeriodOfExposure VARCHAR(500), IN EvidenceAvailable TINYINT(1))
BEGIN
  UPDATE tblAccident a SET a.CaseID = CaseID, a.AccidentDetails = AccidentDetails, a.TimeOfAccident = TimeOfAccident, a.Location = Location,
    a.RoadName = RoadName, a.RoadType = RoadType, a.NearestTown = NearestTown, a.NoOfLanes = NoOfLanes, a.SpeedLimit = SpeedLimit, a.Visability = Visability,
    a.Lighting = Lighting, a.Weather = Weather, a.SeatBeltsWorn = SeatBeltsWorn, a.Dimensions = Dimensions, a.Construction = Construction,
    a.SurfaceCondition = SurfaceCondition, a.HeadingTowards = HeadingTowards, a.WalkingRunning = WalkingRunning, a.Weather_Sun = IFNULL(Weather_Sun, 0),
    a.Weather_Rain = IFNULL(Weather_Rain, 0), a.Weather_Snow = IFNULL(Weather_Snow, 0), a.Weather_Ice = IFNULL(Weather_Ice, 0),
    a.Weather_Fog = IFNULL(Weather_Fog, 0), a.Weather_Other = Weather_Other, a.Road_Dry = IFNULL(Road_Dry, 0), a.Road_Wet = IFNULL(Road_Wet, 0),
    a.Road_Snow = IFNULL(Road_Snow, 0), a.Road_Ice = IFNULL(Road_Ice, 0), a.Road_Mud = IFNULL(Road_Mud, 0), a.Road_Oil = IFNULL(Road_Oil, 0),
    a.Road_Other = Road_Other, a.Circumstance_SideRoad = IFNULL(Circumstance_SideRoad, 0), a.Circumstance_Rear = IFNULL(Circumstance_Rear, 0),
    a.Circumstance_Parked = IFNULL(Circumstance_Parked, 0), a.Circumstance_CarPark = IFNULL(Circumstance_Carpark, 0),
    a.Circumstance_Roundabout = IFNULL(Circumstance_Roundabout, 0), a.Circumstance_ChangingLanes = IFNULL(Circumstance_ChangingLanes, 0),
    a.Circumstance_Concertina = IFNULL(Circumstance_Concertina, 0), a.Circumstance_Other = Circumstance_Other, a.InvolvedBus = IFNULL(InvolvedBus, 0),
    a.ReportedToPolice = IFNULL(ReportedToPolice, 0), a.AccidentReported = AccidentReported, a.ReportedDateAndWhom = ReportedDateAndWhom,
    a.WorkingLocation = WorkingLocation, a.WorkingLocationOtherDetails = WorkingLocationOtherDetails, a.PeriodOfExposure = PeriodOfExposure,
    a.EvidenceAvailable = IFNULL(EvidenceAvailable, 0), a.LastUpdatedTime = NOW()
  WHERE a.ID = AccID;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveAccident(IN CaseID INT)
BEGIN
  SELECT a.ID, a.CaseID, a.AccidentDetails, a.TimeOfAccident, a.Location, a.RoadName, a.RoadType, a.NearestTown, a.NoOfLanes, a.SpeedLimit, a.Visability,
    a.Lighting, a.Weather, a.SeatBeltsWorn, a.Dimensions, a.Construction, a.SurfaceCondition, a.HeadingTowards, a.WalkingRunning, a.Weather_Sun, a.Weather_Rain,
    a.Weather_Snow, a.Weather_Ice, a.Weather_Fog, a.Weather_Other, a.Road_Dry, a.Road_Wet, a.Road_Snow, a.Road_Ice, a.Road_Mud, a.Road_Oil, a.Road_Other,
    a.Circumstance_SideRoad, a.Circumstance_Rear, a.Circumstance_Parked, a.Circumstance_CarPark, a.Circumstance_Roundabout, a.Circumstance_ChangingLanes,
    a.Circumstance_Concertina, a.Circumstance_Other, a.InvolvedBus, a.ReportedToPolice, a.AccidentReported, a.ReportedDateAndWhom, a.WorkingLocation,
    a.WorkingLocationOtherDetails, a.PeriodOfExposure, a.EvidenceAvailable
  FROM tblAccident a WHERE a.CaseID = CaseID ORDER BY a.ID;
END //

-- The case's alternative vehicle, added or replaced as a whole (AltVeh.Remove clears it this way).
CREATE OR REPLACE PROCEDURE uspAddCaseAltVeh(IN CaseID INT, IN AltVehRequired CHAR(1), IN AltVehProvided CHAR(1), IN HireOngoing CHAR(1), IN ProviderID VARCHAR(10),
  IN ProviderContactID VARCHAR(10), IN ProviderRef VARCHAR(50), IN StartDate DATETIME, IN EndDate DATETIME, IN VRN VARCHAR(10), IN Make VARCHAR(50),
  IN Model VARCHAR(50), IN Colour VARCHAR(50), IN EngineSize INT, IN DefInsProvideAltVeh CHAR(1), IN VehicleType VARCHAR(50), IN ContactName VARCHAR(50),
  IN ContactPhone VARCHAR(50), IN VehicleRepairWanted TINYINT(1), IN NoRepairWantedReason CHAR(1), IN NoHireCarReason CHAR(1), IN NoHireCarOtherComments VARCHAR(500))
BEGIN
  REPLACE INTO tblCaseAltVeh (CaseID, AltVehRequired, AltVehProvided, HireOngoing, ProviderID, ProviderContactID, ProviderRef, StartDate, EndDate, VRN, Make, Model,
    Colour, EngineSize, DefInsProvideAltVeh, VehicleType, ContactName, ContactPhone, VehicleRepairWanted, NoRepairWantedReason, NoHireCarReason,
    NoHireCarOtherComments, LastUpdatedTime)
  VALUES (CaseID, AltVehRequired, AltVehProvided, HireOngoing, ProviderID, ProviderContactID, ProviderRef, StartDate, EndDate, VRN, Make, Model,
    Colour, EngineSize, DefInsProvideAltVeh, VehicleType, ContactName, ContactPhone, VehicleRepairWanted, NoRepairWantedReason, NoHireCarReason,
    NoHireCarOtherComments, NOW());
END //

CREATE OR REPLACE PROCEDURE uspRetrieveAltVeh(IN CaseID INT)
BEGIN
  SELECT v.CaseID, v.AltVehRequired, v.AltVehProvided, v.HireOngoing, v.ProviderID, v.ProviderRef, v.StartDate, v.EndDate, v.VRN, v.Make, v.Model, v.Colour,
    v.EngineSize, v.DefInsProvideAltVeh, v.VehicleType, v.ContactName, v.ContactPhone, v.ProviderContactID, v.VehicleRepairWanted, v.NoRepairWantedReason,
    v.NoHireCarReason, v.NoHireCarOtherComments
  FROM tblCaseAltVeh v WHERE v.CaseID = CaseID;
END //

CREATE OR REPLACE PROCEDURE uspAddCaseBus(IN CaseID INT, IN DriverName VARCHAR(100), IN DriverID VARCHAR(20), IN DriverDesc TEXT, IN VehicleDesc TEXT,
  IN NumPassengers INT, IN EvidenceAvailable CHAR(1), IN EvidenceWhyNot TEXT)
BEGIN
  REPLACE INTO tblCaseBus (CaseID, DriverName, DriverID, DriverDesc, VehicleDesc, NumPassengers, EvidenceAvailable, EvidenceWhyNot, LastUpdatedTime)
  VALUES (CaseID, DriverName, DriverID, DriverDesc, VehicleDesc, NumPassengers, EvidenceAvailable, EvidenceWhyNot, NOW());
END //

CREATE OR REPLACE PROCEDURE uspGetCaseBus(IN CaseID INT)
BEGIN
  SELECT b.CaseID, b.DriverName, b.DriverID, b.DriverDesc, b.VehicleDesc, b.NumPassengers, b.EvidenceAvailable, b.EvidenceWhyNot FROM tblCaseBus b WHERE b.CaseID = CaseID;
END //

CREATE OR REPLACE PROCEDURE uspAddCaseFunding(IN CaseID INT, IN FundingUndertaken CHAR(1), IN CFA CHAR(1), IN CFADate DATETIME, IN InsurancePolicyTaken CHAR(1),
  IN InsuranceID INT, IN PreimiumsStaged CHAR(1), IN IncreasingPoint VARCHAR(255), IN MembershipOrganisationAgreement CHAR(1),
  IN MembershipOrganisationInsuranceID INT, IN OtherFunding CHAR(1), IN OtherFundingDetails VARCHAR(255), IN ConsideredFreeLegalExpIns CHAR(1), IN BillingType CHAR(1))
BEGIN
  REPLACE INTO tblCaseFunding (CaseID, FundingUndertaken, CFA, CFADate, InsurancePolicyTaken, InsuranceID, PreimiumsStaged, IncreasingPoint,
    MembershipOrganisationAgreement, MembershipOrganisationInsuranceID, OtherFunding, OtherFundingDetails, ConsideredFreeLegalExpIns, BillingType, LastUpdatedTime)
  VALUES (CaseID, FundingUndertaken, CFA, CFADate, InsurancePolicyTaken, InsuranceID, PreimiumsStaged, IncreasingPoint,
    MembershipOrganisationAgreement, MembershipOrganisationInsuranceID, OtherFunding, OtherFundingDetails, ConsideredFreeLegalExpIns, BillingType, NOW());
END //

CREATE OR REPLACE PROCEDURE uspGetCaseFunding(IN CaseID INT)
BEGIN
  SELECT f.CaseID, f.FundingUndertaken, f.CFA, f.CFADate, f.InsurancePolicyTaken, f.InsuranceID, f.PreimiumsStaged, f.IncreasingPoint,
    f.MembershipOrganisationAgreement, f.MembershipOrganisationInsuranceID, f.OtherFunding, f.OtherFundingDetails, f.ConsideredFreeLegalExpIns, f.BillingType
  FROM tblCaseFunding f WHERE f.CaseID = CaseID;
END //

-- A person's vehicle on the case (one per case and person), added or updated.
CREATE OR REPLACE PROCEDURE uspUpdateCaseVehicle(IN CaseID INT, IN PersonID VARCHAR(10), IN Registration VARCHAR(10), IN Make VARCHAR(50), IN Model VARCHAR(50),
  IN Colour VARCHAR(50), IN Year INT, IN MOTExpireDate DATETIME, IN TaxExpireDate DATETIME, IN Value FLOAT, IN Damage TEXT, IN Notes TEXT, IN UserID VARCHAR(50),
  IN NoOfOccupants INT, IN TotalLoss CHAR(1), IN RepairStatus VARCHAR(50), IN RepairCost FLOAT, IN ClientClaimingDamage CHAR(1), IN ClaimThruClientInsurer CHAR(1),
  IN ClaimThruClientAltCompany CHAR(1), IN AltVehEntitled CHAR(1), IN DefInsurerInspectRepair CHAR(1), IN VehicleLocation TEXT,
  IN VehicleLocationContactDetails TEXT, IN OwnInsurerProvidedVehicle CHAR(1))
BEGIN
  DECLARE vID INT;
  SELECT MIN(v.ID) INTO vID FROM tblCaseVehicle v WHERE v.CaseID = CaseID AND v.PersonID <=> PersonID;
  IF vID IS NULL THEN
    INSERT INTO tblCaseVehicle (CaseID, PersonID) VALUES (CaseID, PersonID);
    SET vID = LAST_INSERT_ID();
  END IF;
  UPDATE tblCaseVehicle v SET v.Registration = Registration, v.Make = Make, v.Model = Model, v.Colour = Colour, v.Year = Year, v.MOTExpireDate = MOTExpireDate,
    v.TaxExpireDate = TaxExpireDate, v.Value = Value, v.Damage = Damage, v.Notes = Notes, v.NoOfOccupants = NoOfOccupants, v.TotalLoss = TotalLoss,
    v.RepairStatus = RepairStatus, v.RepairCost = RepairCost, v.ClientClaimingDamage = ClientClaimingDamage, v.ClaimThruClientInsurer = ClaimThruClientInsurer,
    v.ClaimThruClientAltCompany = ClaimThruClientAltCompany, v.AltVehEntitled = AltVehEntitled, v.DefInsurerInspectRepair = DefInsurerInspectRepair,
    v.VehicleLocation = VehicleLocation, v.VehicleLocationContactDetails = VehicleLocationContactDetails, v.OwnInsurerProvidedVehicle = OwnInsurerProvidedVehicle,
    v.LastUpdatedTime = NOW(), v.LastUpdatedUser = UserID
  WHERE v.ID = vID;
END //

-- The case's vehicle of a person, or with a registration (either may be left out).
CREATE OR REPLACE PROCEDURE uspRetrieveCaseVehicle(IN CaseID INT, IN PersonID VARCHAR(10), IN Registration VARCHAR(10))
BEGIN
  SELECT v.CaseID, v.PersonID, v.Registration, v.Make, v.Model, v.Colour, v.Year, v.MOTExpireDate, v.TaxExpireDate, v.Value, v.Damage, v.Notes,
    v.LastUpdatedTime, v.LastUpdatedUser, v.RepairCost, v.RegKeeperID, v.NoOfOccupants, v.DriverID, v.TotalLoss, v.RepairStatus, v.ClientClaimingDamage,
    v.ClaimThruClientInsurer, v.ClaimThruClientAltCompany, v.AltVehEntitled, v.DefInsurerInspectRepair, v.VehicleLocation, v.VehicleLocationContactDetails,
    v.OwnInsurerProvidedVehicle
  FROM tblCaseVehicle v
  WHERE v.CaseID = CaseID AND (IFNULL(PersonID, '') = '' OR v.PersonID = PersonID) AND (IFNULL(Registration, '') = '' OR v.Registration = Registration)
  ORDER BY v.ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateCaseVehicleKeeper(IN CaseID INT, IN Registration VARCHAR(10), IN RegKeeperID VARCHAR(10))
BEGIN
  UPDATE tblCaseVehicle v SET v.RegKeeperID = RegKeeperID, v.LastUpdatedTime = NOW() WHERE v.CaseID = CaseID AND v.Registration = Registration;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCaseVehicleKeeper(IN CaseID INT, IN Registration VARCHAR(10))
BEGIN
  UPDATE tblCaseVehicle v SET v.RegKeeperID = NULL WHERE v.CaseID = CaseID AND v.Registration <=> Registration;
END //

CREATE OR REPLACE PROCEDURE uspUpdateCaseDriver(IN CaseID INT, IN Registration VARCHAR(10), IN DriverID VARCHAR(10))
BEGIN
  UPDATE tblCaseVehicle v SET v.DriverID = DriverID, v.LastUpdatedTime = NOW() WHERE v.CaseID = CaseID AND v.Registration = Registration;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCaseDriver(IN CaseID INT, IN Registration VARCHAR(10))
BEGIN
  UPDATE tblCaseVehicle v SET v.DriverID = NULL WHERE v.CaseID = CaseID AND v.Registration <=> Registration;
END //

-- Sets the registration of a person's vehicle on the case (adds the vehicle when the person has none).
CREATE OR REPLACE PROCEDURE CasesSetVehicleRegistration(IN pCaseID INT, IN pPersonID VARCHAR(10), IN pRegistration VARCHAR(10))
BEGIN
  IF EXISTS (SELECT 1 FROM tblCaseVehicle v WHERE v.CaseID = pCaseID AND v.PersonID = pPersonID) THEN
    UPDATE tblCaseVehicle v SET v.Registration = pRegistration, v.LastUpdatedTime = NOW() WHERE v.CaseID = pCaseID AND v.PersonID = pPersonID;
  ELSE
    INSERT INTO tblCaseVehicle (CaseID, PersonID, Registration, LastUpdatedTime) VALUES (pCaseID, pPersonID, pRegistration, NOW());
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspUpdateCaseClientVehicle(IN CaseID INT, IN ClientID VARCHAR(10), IN Registration VARCHAR(10))
BEGIN
  INSERT IGNORE INTO tblCaseClient (CaseID, ClientID, LastUpdatedTime) VALUES (CaseID, ClientID, NOW());
  CALL CasesSetVehicleRegistration(CaseID, ClientID, Registration);
END //

CREATE OR REPLACE PROCEDURE uspUpdateCaseDefendantVehicle(IN CaseID INT, IN DefendantID VARCHAR(10), IN Registration VARCHAR(10))
BEGIN
  INSERT IGNORE INTO tblCaseDefendant (CaseID, DefendantID, LastUpdatedTime) VALUES (CaseID, DefendantID, NOW());
  CALL CasesSetVehicleRegistration(CaseID, DefendantID, Registration);
END //

-- Insurance policies; LegalExpenses holds Y/N. The new ID comes back in Identity.
CREATE OR REPLACE PROCEDURE uspInsertInsurance(IN InsuranceCompanyID VARCHAR(10), IN PolicyNumber VARCHAR(20), IN PolicyType CHAR(1), IN PolicyExcess FLOAT,
  IN PolicyStartDate DATETIME, IN PolicyEndDate DATETIME, IN ClaimRefNo VARCHAR(50), IN ClaimHandler VARCHAR(10), IN LegalExpenses CHAR(1), IN Cover CHAR(1),
  IN LevelOfCover FLOAT, IN User VARCHAR(50), OUT Identity INT)
BEGIN
  INSERT INTO tblInsurance (InsuranceCompanyID, PolicyNumber, PolicyType, PolicyExcess, PolicyStartDate, PolicyEndDate, ClaimRefNo, ClaimHandler, LegalExpenses,
    Cover, LevelOfCover, LastUpdatedTime, LastUpdatedUser)
  VALUES (InsuranceCompanyID, PolicyNumber, PolicyType, PolicyExcess, PolicyStartDate, PolicyEndDate, ClaimRefNo, ClaimHandler, LegalExpenses,
    Cover, LevelOfCover, NOW(), User);
  SET Identity = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateInsurance(IN ID INT, IN InsuranceCompanyID VARCHAR(10), IN PolicyNumber VARCHAR(20), IN PolicyType CHAR(1), IN PolicyExcess FLOAT,
  IN PolicyStartDate DATETIME, IN PolicyEndDate DATETIME, IN ClaimRefNo VARCHAR(50), IN ClaimHandler VARCHAR(10), IN LegalExpenses CHAR(1), IN Cover CHAR(1),
  IN LevelofCover FLOAT, IN User VARCHAR(50))
BEGIN
  UPDATE tblInsurance i SET i.InsuranceCompanyID = InsuranceCompanyID, i.PolicyNumber = PolicyNumber, i.PolicyType = PolicyType, i.PolicyExcess = PolicyExcess,
    i.PolicyStartDate = PolicyStartDate, i.PolicyEndDate = PolicyEndDate, i.ClaimRefNo = ClaimRefNo, i.ClaimHandler = ClaimHandler,
    i.LegalExpenses = LegalExpenses, i.Cover = Cover, i.LevelOfCover = LevelofCover, i.LastUpdatedTime = NOW(), i.LastUpdatedUser = User
  WHERE i.ID = ID;
END //

-- Removes the policy and every case link to it (funding references are cleared).
CREATE OR REPLACE PROCEDURE uspDeleteInsurance(IN ID INT)
BEGIN
  DELETE c FROM tblCaseInsurance c WHERE c.InsuranceID = ID;
  UPDATE tblCaseFunding f SET f.InsuranceID = NULL WHERE f.InsuranceID = ID;
  UPDATE tblCaseFunding f SET f.MembershipOrganisationInsuranceID = NULL WHERE f.MembershipOrganisationInsuranceID = ID;
  DELETE i FROM tblInsurance i WHERE i.ID = ID;
END //

-- Makes policy ID the case's insurance of the client (ClientID) or of another person (PersonID), replacing the one held before.
CREATE OR REPLACE PROCEDURE uspUpdateClientInsurance(IN ID INT, IN CaseID INT, IN ClientID VARCHAR(10), IN PersonID VARCHAR(10))
BEGIN
  DELETE c FROM tblCaseInsurance c WHERE c.CaseID = CaseID AND c.ClientID <=> ClientID AND c.PersonID <=> PersonID;
  IF ClientID IS NOT NULL THEN
    INSERT IGNORE INTO tblCaseClient (CaseID, ClientID, LastUpdatedTime) VALUES (CaseID, ClientID, NOW());
  END IF;
  INSERT INTO tblCaseInsurance (CaseID, InsuranceID, ClientID, PersonID) VALUES (CaseID, ID, ClientID, PersonID);
END //

CREATE OR REPLACE PROCEDURE uspUpdateCaseDefInsurance(IN CaseID INT, IN ID INT, IN DefendantID VARCHAR(10))
BEGIN
  INSERT IGNORE INTO tblCaseDefendant (CaseID, DefendantID, LastUpdatedTime) VALUES (CaseID, DefendantID, NOW());
  CALL uspUpdateClientInsurance(ID, CaseID, NULL, DefendantID);
END //

-- Insurance rows: the 14 policy columns, then the client and the person the policy covers on the case.
CREATE OR REPLACE PROCEDURE uspRetrievePersonIns(IN CaseID INT, IN PersonID VARCHAR(10))
BEGIN
  SELECT i.ID, i.InsuranceCompanyID, i.PolicyNumber, i.PolicyType, i.PolicyExcess, i.PolicyStartDate, i.PolicyEndDate, i.ClaimRefNo, i.ClaimHandler,
    i.LegalExpenses, i.Cover, i.LastUpdatedTime, i.LastUpdatedUser, i.LevelOfCover, c.ClientID, c.PersonID
  FROM tblCaseInsurance c JOIN tblInsurance i ON i.ID = c.InsuranceID WHERE c.CaseID = CaseID AND c.PersonID = PersonID ORDER BY c.ID;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveClientCaseIns(IN CaseID INT)
BEGIN
  SELECT i.ID, i.InsuranceCompanyID, i.PolicyNumber, i.PolicyType, i.PolicyExcess, i.PolicyStartDate, i.PolicyEndDate, i.ClaimRefNo, i.ClaimHandler,
    i.LegalExpenses, i.Cover, i.LastUpdatedTime, i.LastUpdatedUser, i.LevelOfCover, c.ClientID, c.PersonID
  FROM tblCaseInsurance c JOIN tblInsurance i ON i.ID = c.InsuranceID WHERE c.CaseID = CaseID AND c.ClientID IS NOT NULL ORDER BY c.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetCaseFundingInsurance(IN CaseID INT)
BEGIN
  SELECT i.ID, i.InsuranceCompanyID, i.PolicyNumber, i.PolicyType, i.PolicyExcess, i.PolicyStartDate, i.PolicyEndDate, i.ClaimRefNo, i.ClaimHandler,
    i.LegalExpenses, i.Cover, i.LastUpdatedTime, i.LastUpdatedUser, i.LevelOfCover
  FROM tblCaseFunding f JOIN tblInsurance i ON i.ID = f.InsuranceID WHERE f.CaseID = CaseID;
END //

CREATE OR REPLACE PROCEDURE uspGetCaseFundingMemberOrg(IN CaseID INT)
BEGIN
  SELECT i.ID, i.InsuranceCompanyID, i.PolicyNumber, i.PolicyType, i.PolicyExcess, i.PolicyStartDate, i.PolicyEndDate, i.ClaimRefNo, i.ClaimHandler,
    i.LegalExpenses, i.Cover, i.LastUpdatedTime, i.LastUpdatedUser, i.LevelOfCover
  FROM tblCaseFunding f JOIN tblInsurance i ON i.ID = f.MembershipOrganisationInsuranceID WHERE f.CaseID = CaseID;
END //

-- ID 0 adds the tag to the case (a tag it has already keeps its ID); the ID comes back in OutID.
CREATE OR REPLACE PROCEDURE uspUpdateCaseTag(IN ID INT, IN CaseID INT, IN Tag VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblCaseTag (CaseID, Tag, LastUpdatedTime) VALUES (CaseID, Tag, NOW()) ON DUPLICATE KEY UPDATE LastUpdatedTime = NOW();
    SELECT t.ID INTO OutID FROM tblCaseTag t WHERE t.CaseID = CaseID AND t.Tag = Tag;
  ELSE
    UPDATE tblCaseTag t SET t.Tag = Tag, t.LastUpdatedTime = NOW() WHERE t.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetCaseTags(IN CaseID INT)
BEGIN
  SELECT t.ID, t.Tag FROM tblCaseTag t WHERE t.CaseID = CaseID ORDER BY t.Tag;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCaseTag(IN ID INT)
BEGIN
  DELETE t FROM tblCaseTag t WHERE t.ID = ID;
END //
DELIMITER ;
