-- TALVITRAData tables (PostgreSQL dialect of the suite's SQL Server schema; tinyint is 00_compat.sql's domain)
CREATE TABLE NodeSettings (
  NodeID int PRIMARY KEY,
  Description varchar(50) DEFAULT '',
  SampleRateSec real DEFAULT 0,
  Units varchar(50) NOT NULL DEFAULT '',
  MinValue real DEFAULT 0,
  MaxValue real DEFAULT 0,
  LCL real DEFAULT 0,
  UCL real DEFAULT 0,
  SMSAlarm boolean DEFAULT false,
  LCL_Tripped boolean DEFAULT false,
  UCL_Tripped boolean DEFAULT false,
  BATT_Tripped boolean DEFAULT false,
  Excursion_Limit int,
  DeviceID bigint,
  Precision int,
  NodeDetail varchar(100),
  NodeConfigDetail varchar(255),
  DeviceType varchar(20),
  DeviceDetail varchar(20),
  IPAddress varchar(20),
  DEV_EUI varchar(16),
  APMACAddress varchar(20)
);

CREATE TABLE Readings (
  Timestamp timestamp NOT NULL,
  NodeID int NOT NULL,
  Data real,
  PRIMARY KEY (NodeID, Timestamp)
);

-- Reading1..Reading5 hold channels NodeID..NodeID+4 of a multi-channel device (NodeID = its DeviceID)
CREATE TABLE WTRReadings (
  NodeID int NOT NULL,
  Timestamp timestamp NOT NULL,
  Reading1 real,
  Reading2 real,
  Reading3 real,
  Reading4 real,
  Reading5 real,
  PRIMARY KEY (NodeID, Timestamp)
);

CREATE TABLE Diagnostic (
  NodeID int NOT NULL,
  Timestamp timestamp NOT NULL,
  Sequence tinyint,
  RXPercent tinyint,
  RSSI0 smallint, RSSI1 smallint, RSSI2 smallint, RSSI3 smallint, RSSI4 smallint,
  Path0 int, Path1 int, Path2 int, Path3 int, Path4 int,
  PRIMARY KEY (NodeID, Timestamp)
);

CREATE TABLE NodeStatus (
  NodeID int NOT NULL,
  Timestamp timestamp NOT NULL,
  BatteryStatus tinyint,
  Health1 tinyint,
  Error1 tinyint,
  Error2 tinyint,
  Error3 tinyint,
  PRIMARY KEY (NodeID, Timestamp)
);

CREATE TABLE SiteSettings (
  SiteName varchar(50),
  SMTPServer varchar(100),
  SMTPPort int,
  SMTPUserID varchar(100),
  SMTPUserPwd varchar(100),
  SMTPDomain varchar(100),
  Modem_PhoneNum varchar(100),
  COMPort varchar(20),
  MaxNodes int
);

CREATE TABLE SMSRecipients (
  index serial PRIMARY KEY,
  Description varchar(50),
  Email varchar(100),
  Phonenum varchar(30)
);

CREATE TABLE Categories (
  TypeID int PRIMARY KEY,
  Name varchar(50)
);

CREATE TABLE CategoryData (
  ID serial PRIMARY KEY,
  TypeID int,
  Description varchar(50),
  Data varchar(50)
);

CREATE TABLE AlarmProfiles (
  AlarmProfileID int PRIMARY KEY,
  Name varchar(50),
  AlarmEnabled boolean,
  ExcursionLimit int,
  InletMinGoodTemp numeric(10,2),
  InletMaxOSTemp numeric(10,2),
  OutletMaxLeakingTemp numeric(10,2),
  OutletMaxGoodTemp numeric(10,2),
  OutletMaxOSTemp numeric(10,2)
);

CREATE TABLE DeviceInfo (
  DeviceID int PRIMARY KEY,
  Name varchar(50),
  Location varchar(50),
  ModelNumber varchar(50),
  Pressure numeric(10,2),
  AlarmProfileID int,
  ApplicationID int,
  MfrID int,
  SizeID int,
  TypeID int,
  PressureUnitID int
);

CREATE TABLE Nodes (
  Node_ID int PRIMARY KEY,
  Part_ID int NOT NULL,
  Parent_ID int,
  NodeDetail varchar(100),
  NodeID_Hex varchar(20),
  SampleInterval smallint
);

CREATE TABLE Health_Report (
  NodeID int PRIMARY KEY,
  Status int
);

CREATE TABLE Intsvalid (
  Intsid int PRIMARY KEY,
  ServiceMode int,
  IntVal1 int
);
