-- Accident details of a case (005 Accident).
CREATE TABLE IF NOT EXISTS tblAccident (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, AccidentDetails TEXT NULL, TimeOfAccident VARCHAR(25) NULL, Location VARCHAR(200) NULL,
  RoadName VARCHAR(50) NULL, RoadType VARCHAR(50) NULL, NearestTown VARCHAR(50) NULL, NoOfLanes SMALLINT NULL, SpeedLimit SMALLINT NULL,
  Visability VARCHAR(50) NULL, Lighting VARCHAR(50) NULL, Weather VARCHAR(50) NULL, SeatBeltsWorn CHAR(1) NULL, Dimensions VARCHAR(200) NULL,
  Construction VARCHAR(200) NULL, SurfaceCondition VARCHAR(50) NULL, HeadingTowards VARCHAR(50) NULL, WalkingRunning CHAR(1) NULL,
  Weather_Sun TINYINT(1) NOT NULL DEFAULT 0, Weather_Rain TINYINT(1) NOT NULL DEFAULT 0, Weather_Snow TINYINT(1) NOT NULL DEFAULT 0,
  Weather_Ice TINYINT(1) NOT NULL DEFAULT 0, Weather_Fog TINYINT(1) NOT NULL DEFAULT 0, Weather_Other VARCHAR(100) NULL,
  Road_Dry TINYINT(1) NOT NULL DEFAULT 0, Road_Wet TINYINT(1) NOT NULL DEFAULT 0, Road_Snow TINYINT(1) NOT NULL DEFAULT 0, Road_Ice TINYINT(1) NOT NULL DEFAULT 0,
  Road_Mud TINYINT(1) NOT NULL DEFAULT 0, Road_Oil TINYINT(1) NOT NULL DEFAULT 0, Road_Other VARCHAR(100) NULL,
  Circumstance_SideRoad TINYINT(1) NOT NULL DEFAULT 0, Circumstance_Rear TINYINT(1) NOT NULL DEFAULT 0, Circumstance_Parked TINYINT(1) NOT NULL DEFAULT 0,
  Circumstance_CarPark TINYINT(1) NOT NULL DEFAULT 0, Circumstance_Roundabout TINYINT(1) NOT NULL DEFAULT 0,
  Circumstance_ChangingLanes TINYINT(1) NOT NULL DEFAULT 0, Circumstance_Concertina TINYINT(1) NOT NULL DEFAULT 0, Circumstance_Other VARCHAR(100) NULL,
  InvolvedBus TINYINT(1) NOT NULL DEFAULT 0, ReportedToPolice TINYINT(1) NOT NULL DEFAULT 0, AccidentReported CHAR(1) NULL, ReportedDateAndWhom VARCHAR(250) NULL,
  WorkingLocation CHAR(1) NULL, WorkingLocationOtherDetails VARCHAR(250) NULL, PeriodOfExposure VARCHAR(500) NULL,
  EvidenceAvailable TINYINT(1) NOT NULL DEFAULT 0, LastUpdatedTime DATETIME NULL, KEY IX_tblAccident_CaseID (CaseID)
);
