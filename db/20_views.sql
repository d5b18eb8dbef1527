-- TALVITRAData views: engineering values, limit flags ('TRUE' or '') from each node's LCL/UCL, latest values, status
CREATE VIEW Readings_EngValue AS
SELECT r.Timestamp, r.NodeID, r.Data AS Reading, n.Units,
  CASE WHEN r.Data > n.UCL THEN 'TRUE' ELSE '' END AS "above ucl",
  CASE WHEN r.Data < n.LCL THEN 'TRUE' ELSE '' END AS "below lcl",
  n.Description, n.LCL, n.UCL, n.NodeDetail, coalesce(nd.Part_ID, 0) AS Part_ID, iv.Intsid
FROM Readings r
JOIN NodeSettings n ON n.NodeID = r.NodeID
LEFT JOIN Nodes nd ON nd.Node_ID = r.NodeID
LEFT JOIN Intsvalid iv ON iv.Intsid = r.NodeID;

-- every node, with its latest reading and status (empty when it has none yet)
CREATE VIEW LastReadings AS
SELECT n.NodeID, r.Timestamp, r.Data AS Reading, n.Units,
  CASE WHEN r.Data > n.UCL THEN 'TRUE' ELSE '' END AS "above ucl",
  CASE WHEN r.Data < n.LCL THEN 'TRUE' ELSE '' END AS "below lcl",
  n.Description, n.LCL, n.UCL, n.NodeDetail, n.DeviceDetail, s.BatteryStatus,
  CASE WHEN s.Error1 <> 0 OR s.Error2 <> 0 OR s.Error3 <> 0 THEN 'ERROR' ELSE '' END AS Errors,
  s.Error1 AS Error_val
FROM NodeSettings n
LEFT JOIN LATERAL (SELECT * FROM Readings x WHERE x.NodeID = n.NodeID ORDER BY x.Timestamp DESC LIMIT 1) r ON true
LEFT JOIN LATERAL (SELECT * FROM NodeStatus x WHERE x.NodeID = n.NodeID ORDER BY x.Timestamp DESC LIMIT 1) s ON true;

CREATE VIEW ExcursionDetect AS
SELECT CASE WHEN EXISTS (SELECT 1 FROM LastReadings WHERE DeviceDetail IN ('TALVITRA', 'WTR')
  AND ("above ucl" = 'TRUE' OR "below lcl" = 'TRUE')) THEN 'TRUE' ELSE '' END AS Excursion;

CREATE VIEW Node_Status_and_Health AS
SELECT s.NodeID, s.Timestamp, s.BatteryStatus::int AS BatteryStatus, s.Health1::real AS Temperature,
  s.BatteryStatus AS Expr1, s.Health1 AS Expr2,
  decode(lpad(to_hex(coalesce(s.Error1, 0) & 255), 2, '0') || lpad(to_hex(coalesce(s.Error2, 0) & 255), 2, '0')
    || lpad(to_hex(coalesce(s.Error3, 0) & 255), 2, '0'), 'hex') AS Errors,
  n.Description
FROM NodeStatus s LEFT JOIN NodeSettings n ON n.NodeID = s.NodeID;

CREATE VIEW WTRNode_Status_And_Health AS SELECT * FROM Node_Status_and_Health;
CREATE VIEW WGRWIFINode_status_and_health AS SELECT * FROM Node_Status_and_Health;

-- Reading4 is the door switch text when channel 4 is BINARY-O/C or BINARY-C/O; Reading5 is the
-- temperature channel (NodeID+2) as the freezer code reads it
CREATE VIEW WTRReadings_EngValue AS
SELECT w.NodeID, w.Timestamp, w.Reading1, w.Reading2, w.Reading3,
  CASE WHEN w.Reading4 IS NULL THEN NULL
    WHEN n4.NodeDetail = 'BINARY-O/C' THEN CASE WHEN w.Reading4 <> 0 THEN 'OPEN' ELSE 'CLOSE' END
    WHEN n4.NodeDetail = 'BINARY-C/O' THEN CASE WHEN w.Reading4 <> 0 THEN 'CLOSE' ELSE 'OPEN' END
    ELSE w.Reading4::text END AS Reading4,
  w.Reading3 AS Reading5, n1.Description,
  CASE WHEN w.Reading1 > n1.UCL THEN 'TRUE' ELSE '' END AS Above_UCL1,
  CASE WHEN w.Reading1 < n1.LCL THEN 'TRUE' ELSE '' END AS Below_LCL1,
  CASE WHEN w.Reading2 > n2.UCL THEN 'TRUE' ELSE '' END AS Above_UCL2,
  CASE WHEN w.Reading2 < n2.LCL THEN 'TRUE' ELSE '' END AS Below_LCL2,
  CASE WHEN w.Reading3 > n3.UCL THEN 'TRUE' ELSE '' END AS Above_UCL3,
  CASE WHEN w.Reading3 < n3.LCL THEN 'TRUE' ELSE '' END AS Below_LCL3,
  CASE WHEN w.Reading4 > n4.UCL THEN 'TRUE' ELSE '' END AS Above_UCL4,
  CASE WHEN w.Reading4 < n4.LCL THEN 'TRUE' ELSE '' END AS Below_LCL4,
  CASE WHEN w.Reading3 > n3.UCL THEN 'TRUE' ELSE '' END AS Above_UCL5,
  CASE WHEN w.Reading3 < n3.LCL THEN 'TRUE' ELSE '' END AS Below_LCL5
FROM WTRReadings w
JOIN NodeSettings n1 ON n1.NodeID = w.NodeID
LEFT JOIN NodeSettings n2 ON n2.NodeID = w.NodeID + 1
LEFT JOIN NodeSettings n3 ON n3.NodeID = w.NodeID + 2
LEFT JOIN NodeSettings n4 ON n4.NodeID = w.NodeID + 3;

CREATE VIEW WTRLastReadings AS
SELECT DISTINCT ON (NodeID) * FROM WTRReadings_EngValue ORDER BY NodeID, Timestamp DESC;

-- three-channel WTR: channels NodeID..NodeID+2 as Reading3..Reading5
CREATE VIEW WTR2Readings_EngValue AS
SELECT NodeID, Timestamp, Reading1 AS Reading3, Reading2 AS Reading4, Reading3 AS Reading5, Description,
  Above_UCL1 AS Above_UCL3, Below_LCL1 AS Below_LCL3, Above_UCL2 AS Above_UCL4, Below_LCL2 AS Below_LCL4,
  Above_UCL3 AS Above_UCL5, Below_LCL3 AS Below_LCL5
FROM WTRReadings_EngValue;

CREATE VIEW WTR2LastReadings AS
SELECT DISTINCT ON (NodeID) * FROM WTR2Readings_EngValue ORDER BY NodeID, Timestamp DESC;

CREATE VIEW WTRUPSReadings_EngValue AS
SELECT NodeID, Timestamp, Reading1, Reading2, Reading3, Reading4, Description,
  Above_UCL1, Below_LCL1, Above_UCL2, Below_LCL2, Above_UCL3, Below_LCL3, Above_UCL4, Below_LCL4
FROM WTRReadings_EngValue;

CREATE VIEW WTRUPSLastReadings AS
SELECT DISTINCT ON (NodeID) * FROM WTRUPSReadings_EngValue ORDER BY NodeID, Timestamp DESC;

CREATE VIEW WTRUPSExcursionDetect AS
SELECT NodeID, CASE WHEN 'TRUE' IN (Above_UCL1, Below_LCL1, Above_UCL2, Below_LCL2, Above_UCL3, Below_LCL3)
  THEN 'TRUE' ELSE '' END AS Excursion
FROM WTRUPSLastReadings;

CREATE VIEW WTRUPSCurrent_Readings_EngValue AS
SELECT r.Timestamp, r.NodeID, r.Reading, r.Units, r."above ucl", r."below lcl", r.Description
FROM Readings_EngValue r JOIN NodeSettings n ON n.NodeID = r.NodeID
WHERE n.DeviceDetail = 'WBC';

CREATE VIEW WTRUPSCurrentExcursionDetect AS
SELECT NodeID, CASE WHEN "above ucl" = 'TRUE' OR "below lcl" = 'TRUE' THEN 'TRUE' ELSE '' END AS Excursion
FROM LastReadings WHERE DeviceDetail = 'WBC';

-- steam trap monitor: inlet, outlet and cold junction are channels NodeID..NodeID+2 (NodeID = DeviceID);
-- Condition from the device's alarm profile
CREATE VIEW WSTMReadings_EngValue AS
SELECT w.NodeID, d.DeviceID, w.Timestamp, w.Reading1 AS InletTemp, w.Reading2 AS OutletTemp,
  w.Reading1 - w.Reading2 AS DeltaTemp, w.Reading3 AS ColdJunctionTemp,
  CASE WHEN w.Reading1 <= p.InletMaxOSTemp AND w.Reading2 <= p.OutletMaxOSTemp THEN 'Out of Service'
    WHEN w.Reading1 < p.InletMinGoodTemp THEN 'Cold'
    WHEN w.Reading2 > p.OutletMaxLeakingTemp THEN 'Blow Through'
    WHEN w.Reading2 > p.OutletMaxGoodTemp THEN 'Leaking'
    ELSE 'Good' END AS Condition,
  d.Name, d.Location, ca.Data AS Application, d.Pressure, cm.Data AS Manufacturer, d.ModelNumber AS Model,
  cs.Data AS Size, ct.Data AS Type, s.BatteryStatus AS Battery, g.RSSI0 AS RSSI, g.Sequence,
  s.BatteryStatus AS Expr1, s.Health1 AS Expr2
FROM WTRReadings w
JOIN NodeSettings n ON n.NodeID = w.NodeID AND n.DeviceDetail = 'WSTM'
JOIN DeviceInfo d ON d.DeviceID = n.DeviceID
LEFT JOIN AlarmProfiles p ON p.AlarmProfileID = d.AlarmProfileID
LEFT JOIN CategoryData ca ON ca.ID = d.ApplicationID
LEFT JOIN CategoryData cm ON cm.ID = d.MfrID
LEFT JOIN CategoryData cs ON cs.ID = d.SizeID
LEFT JOIN CategoryData ct ON ct.ID = d.TypeID
LEFT JOIN NodeStatus s ON s.NodeID = w.NodeID AND s.Timestamp = w.Timestamp
LEFT JOIN Diagnostic g ON g.NodeID = w.NodeID AND g.Timestamp = w.Timestamp;

CREATE VIEW WSTMLastReadings AS
SELECT DISTINCT ON (DeviceID) * FROM WSTMReadings_EngValue ORDER BY DeviceID, Timestamp DESC;
