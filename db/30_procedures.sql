-- TALVITRAData stored procedures as functions (parameters as the T-SQL ones; OUTPUT = INOUT, RETURN = OUT return_value)

-- Stores one reading of node NodeID+DataChannel: Readings, Diagnostic when AddDiagnostic, NodeStatus when
-- BatteryStatus is given, and the device's WTRReadings row for a multi-channel node; Inserted = false
-- when the node is unknown. Parameters are used as $n because their names are also column names.
CREATE FUNCTION sp_InsertDataExtended("timestamp" timestamp, NodeID int, Data double precision, DataChannel int,
  BatteryStatus int, Health1 int, Error1 int, Error2 int, Error3 int,
  AddDiagnostic boolean, Sequence int, RSSI int, RXPercent int,
  INOUT Inserted boolean DEFAULT NULL, OUT return_value int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n int := $2 + coalesce($4, 0); dev bigint; det varchar;
BEGIN
  return_value := 0;
  SELECT s.DeviceID, s.DeviceDetail INTO dev, det FROM NodeSettings s WHERE s.NodeID = n;
  IF NOT FOUND THEN Inserted := false; RETURN; END IF;
  INSERT INTO Readings VALUES ($1, n, $3) ON CONFLICT DO NOTHING;
  IF $10 THEN
    INSERT INTO Diagnostic (NodeID, Timestamp, Sequence, RXPercent, RSSI0) VALUES (n, $1, $11, $13, $12) ON CONFLICT DO NOTHING;
  END IF;
  IF $5 IS NOT NULL THEN
    INSERT INTO NodeStatus VALUES (n, $1, $5, $6, $7, $8, $9) ON CONFLICT DO NOTHING;
  END IF;
  IF det IN ('WFM', 'WSTM', 'UPS', 'WTR') AND n - dev BETWEEN 0 AND 4 THEN
    INSERT INTO WTRReadings (NodeID, Timestamp) VALUES (dev, $1) ON CONFLICT DO NOTHING;
    EXECUTE format('UPDATE WTRReadings SET Reading%s = $1 WHERE NodeID = $2 AND Timestamp = $3', n - dev + 1) USING $3, dev, $1;
  END IF;
  Inserted := true;
END $$;

CREATE FUNCTION sp_InsertData("timestamp" timestamp, NodeID int, Data double precision, DataChannel int,
  AddDiagnostic boolean, Sequence int, RSSI int, RXPercent int,
  INOUT Inserted boolean DEFAULT NULL, OUT return_value int) LANGUAGE sql AS $$
SELECT * FROM sp_InsertDataExtended($1, $2, $3, $4, NULL, NULL, NULL, NULL, NULL, $5, $6, $7, $8) $$;

CREATE FUNCTION sp_InsertTALVITRAData("timestamp" timestamp, NodeID int, Data double precision,
  AddDiagnostic boolean, Sequence int, RSSI int, RXPercent int,
  INOUT Inserted boolean DEFAULT NULL, OUT return_value int) LANGUAGE sql AS $$
SELECT * FROM sp_InsertDataExtended($1, $2, $3, NULL, NULL, NULL, NULL, NULL, NULL, $4, $5, $6, $7) $$;

CREATE FUNCTION sp_InsertTALVITRAData_ENG("timestamp" timestamp, NodeID int, Data double precision,
  AddDiagnostic boolean, Sequence int, RSSI int, RXPercent int, UnitStr varchar,
  INOUT Inserted boolean DEFAULT NULL, OUT return_value int) LANGUAGE sql AS $$
SELECT * FROM sp_InsertDataExtended($1, $2, $3, NULL, NULL, NULL, NULL, NULL, NULL, $4, $5, $6, $7) $$;

CREATE FUNCTION sp_InsertTALVITRADataExtended("timestamp" timestamp, NodeID int, Data double precision,
  BatteryStatus int, Health1 int, Error1 int, Error2 int, Error3 int,
  AddDiagnostic boolean, Sequence int, RSSI int, RXPercent int,
  INOUT Inserted boolean DEFAULT NULL, OUT return_value int) LANGUAGE sql AS $$
SELECT * FROM sp_InsertDataExtended($1, $2, $3, NULL, $4, $5, $6, $7, $8, $9, $10, $11, $12) $$;

CREATE FUNCTION sp_InsertTALVITRADataExtended_ENG("timestamp" timestamp, NodeID int, Data double precision,
  BatteryStatus int, Health1 int, Error1 int, Error2 int, Error3 int,
  AddDiagnostic boolean, Sequence int, RSSI int, RXPercent int, UnitStr varchar,
  INOUT Inserted boolean DEFAULT NULL, OUT return_value int) LANGUAGE sql AS $$
SELECT * FROM sp_InsertDataExtended($1, $2, $3, NULL, $4, $5, $6, $7, $8, $9, $10, $11, $12) $$;

-- latest reading newer than RefTime of the node linked to DeviceID
CREATE FUNCTION sp_GetBackChannelData(DeviceID int, RefTime timestamp)
RETURNS TABLE (DeviceID int, Reading real, IPAddress varchar, DEV_EUI varchar, Units varchar, "precision" int)
LANGUAGE sql AS $$
SELECT n.DeviceID::int, r.Data, n.IPAddress, n.DEV_EUI, n.Units, n.Precision
FROM NodeSettings n JOIN Readings r ON r.NodeID = n.NodeID
WHERE n.DeviceID = $1 AND r.Timestamp > $2
ORDER BY r.Timestamp DESC LIMIT 1 $$;

-- node configuration of a device family ('' = all; TALVITRA includes WTR), one row per WSTM device;
-- callers read columns 0, 10, 12 and 14 by position
CREATE FUNCTION sp_GetNodeConfiguration(DeviceType varchar DEFAULT '')
RETURNS TABLE (NodeID int, Description varchar, SampleRateSec real, Units varchar, MinValue real, MaxValue real,
  LCL real, UCL real, SMSAlarm boolean, Excursion_Limit int, DeviceID bigint, "precision" int, NodeDetail varchar,
  NodeConfigDetail varchar, DeviceDetail varchar, DeviceType varchar, Manufacturer varchar, Type varchar,
  Pressure numeric, Location varchar)
LANGUAGE sql AS $$
SELECT n.NodeID, CASE WHEN n.DeviceDetail = 'WSTM' THEN coalesce(d.Name, n.Description) ELSE n.Description END,
  n.SampleRateSec, n.Units, n.MinValue, n.MaxValue, n.LCL, n.UCL, n.SMSAlarm, n.Excursion_Limit, n.DeviceID,
  n.Precision, n.NodeDetail, n.NodeConfigDetail, n.DeviceDetail, n.DeviceType, cm.Data, ct.Data, d.Pressure, d.Location
FROM NodeSettings n
LEFT JOIN DeviceInfo d ON d.DeviceID = n.DeviceID
LEFT JOIN CategoryData cm ON cm.ID = d.MfrID
LEFT JOIN CategoryData ct ON ct.ID = d.TypeID
WHERE (coalesce($1, '') = '' OR n.DeviceDetail = $1 OR n.DeviceType = $1 OR ($1 = 'TALVITRA' AND n.DeviceDetail = 'WTR'))
  AND (n.DeviceDetail IS DISTINCT FROM 'WSTM' OR n.NodeID = n.DeviceID)
ORDER BY n.NodeID $$;

-- creates or updates a steam trap monitor: its alarm profile, DeviceInfo row and the NodeSettings rows
-- of its inlet, outlet and cold junction channels (NodeIDs DeviceID..DeviceID+2)
CREATE FUNCTION sp_WSTM_SetDeviceCfg(DeviceID int, Name varchar, SampleRateSec double precision, TempUnit varchar,
  NodeDetail varchar, NodeConfigDetail1 varchar, NodeConfigDetail2 varchar, NodeConfigDetail3 varchar,
  "precision" int, DeviceType varchar, DeviceDetail varchar, Location varchar, ModelNumber varchar,
  AppName varchar, TypeName varchar, MfrName varchar, SizeStr varchar, Pressure double precision, PUnitName varchar,
  ProfileID int, ProfileName varchar, AlarmEnabled boolean, ExcursionLimit int, InletMinGoodTemp double precision,
  InletMaxOSTemp double precision, OutletMaxLeakingTemp double precision, OutletMaxGoodTemp double precision, OutletMaxOSTemp double precision,
  newDeviceFlag boolean, newProfileFlag boolean, OUT return_value int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE prof int := coalesce($20, (SELECT coalesce(max(AlarmProfileID), 0) + 1 FROM AlarmProfiles));
  cfg varchar[] := ARRAY[$6, $7, $8];
BEGIN
  INSERT INTO AlarmProfiles VALUES (prof, $21, $22, $23, $24, $25, $26, $27, $28)
  ON CONFLICT (AlarmProfileID) DO UPDATE SET Name = excluded.Name, AlarmEnabled = excluded.AlarmEnabled,
    ExcursionLimit = excluded.ExcursionLimit, InletMinGoodTemp = excluded.InletMinGoodTemp,
    InletMaxOSTemp = excluded.InletMaxOSTemp, OutletMaxLeakingTemp = excluded.OutletMaxLeakingTemp,
    OutletMaxGoodTemp = excluded.OutletMaxGoodTemp, OutletMaxOSTemp = excluded.OutletMaxOSTemp;
  INSERT INTO DeviceInfo VALUES ($1, $2, $12, $13, $18, prof,
    (SELECT min(ID) FROM CategoryData WHERE TypeID = 1 AND Data = $14),
    (SELECT min(ID) FROM CategoryData WHERE TypeID = 3 AND Data = $16),
    (SELECT min(ID) FROM CategoryData WHERE TypeID = 4 AND Data = $17),
    (SELECT min(ID) FROM CategoryData WHERE TypeID = 2 AND Data = $15),
    (SELECT min(ID) FROM CategoryData WHERE TypeID = 5 AND Data = $19))
  ON CONFLICT (DeviceID) DO UPDATE SET Name = excluded.Name, Location = excluded.Location,
    ModelNumber = excluded.ModelNumber, Pressure = excluded.Pressure, AlarmProfileID = excluded.AlarmProfileID,
    ApplicationID = excluded.ApplicationID, MfrID = excluded.MfrID, SizeID = excluded.SizeID,
    TypeID = excluded.TypeID, PressureUnitID = excluded.PressureUnitID;
  FOR i IN 0..2 LOOP
    INSERT INTO NodeSettings (NodeID, Description, SampleRateSec, Units, SMSAlarm, Excursion_Limit, DeviceID,
      Precision, NodeDetail, NodeConfigDetail, DeviceType, DeviceDetail)
    VALUES ($1 + i, $2, $3, coalesce($4, ''), $22, $23, $1, $9, $5, cfg[i + 1], $10, $11)
    ON CONFLICT (NodeID) DO UPDATE SET Description = excluded.Description, SampleRateSec = excluded.SampleRateSec,
      Units = excluded.Units, SMSAlarm = excluded.SMSAlarm, Excursion_Limit = excluded.Excursion_Limit,
      DeviceID = excluded.DeviceID, Precision = excluded.Precision, NodeDetail = excluded.NodeDetail,
      NodeConfigDetail = excluded.NodeConfigDetail, DeviceType = excluded.DeviceType, DeviceDetail = excluded.DeviceDetail;
  END LOOP;
  return_value := 0;
END $$;

-- removes a steam trap monitor: its readings, channels and DeviceInfo row (the alarm profile stays)
CREATE FUNCTION sp_WSTM_DeleteDevice(DeviceID int) RETURNS void LANGUAGE sql AS $$
DELETE FROM Readings WHERE NodeID IN (SELECT NodeID FROM NodeSettings WHERE DeviceID = $1);
DELETE FROM Diagnostic WHERE NodeID IN (SELECT NodeID FROM NodeSettings WHERE DeviceID = $1);
DELETE FROM NodeStatus WHERE NodeID IN (SELECT NodeID FROM NodeSettings WHERE DeviceID = $1);
DELETE FROM WTRReadings WHERE NodeID = $1;
DELETE FROM NodeSettings WHERE DeviceID = $1;
DELETE FROM DeviceInfo WHERE DeviceID = $1 $$;
