-- The TALVITRAData database: what the site reads, updates and deletes. The collector that talks to
-- the devices fills the tables; the views derive what the pages show.

-- One row per node (a channel of a device). DeviceDetail: TALVITRA, WTR, WFM, WSTM, UPS.
-- A WFM device's first channel has NodeID = DeviceID; its channels NodeID+1..+3 share the DeviceID.
-- SampleRate is the node's sample interval in seconds (0 = unknown); Precision -1 = not set.
CREATE TABLE [dbo].[NodeSettings] (
    [NodeID] int NOT NULL PRIMARY KEY,
    [DeviceID] int NULL,
    [DeviceDetail] nvarchar(20) NULL,
    [DeviceType] nvarchar(20) NULL,
    [description] nvarchar(100) NULL,
    [Units] nvarchar(20) NULL,
    [MinValue] decimal(18, 4) NULL,
    [MaxValue] decimal(18, 4) NULL,
    [LCL] decimal(18, 4) NULL,
    [UCL] decimal(18, 4) NULL,
    [LCL_Tripped] int NOT NULL DEFAULT 0,
    [UCL_Tripped] int NOT NULL DEFAULT 0,
    [BATT_Tripped] int NOT NULL DEFAULT 0,
    [SMSAlarm] int NOT NULL DEFAULT 0,
    [Excursion_Limit] int NOT NULL DEFAULT 0,
    [Precision] int NOT NULL DEFAULT -1,
    [NodeDetail] nvarchar(50) NULL,
    [NodeConfigDetail] nvarchar(200) NOT NULL DEFAULT '',
    [SampleRate] int NOT NULL DEFAULT 0
);

CREATE TABLE [dbo].[DeviceInfo] (
    [DeviceID] int NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NULL,
    [Location] nvarchar(100) NULL,
    [Application] nvarchar(100) NULL,
    [Pressure] nvarchar(50) NULL,
    [Manufacturer] nvarchar(100) NULL,
    [Model] nvarchar(100) NULL,
    [Size] nvarchar(50) NULL,
    [Type] nvarchar(50) NULL
);

-- One row. Modem_PhoneNum holds the device types Admin stores (";WFM;WBM").
CREATE TABLE [dbo].[SiteSettings] (
    [Sitename] nvarchar(100) NULL,
    [Modem_PhoneNum] nvarchar(100) NULL
);
INSERT INTO [dbo].[SiteSettings] ([Sitename], [Modem_PhoneNum]) VALUES ('TALVITRA', 'TALVITRA/WTR');

-- TALVITRA/WTR readings, one value per node and time.
CREATE TABLE [dbo].[Readings] (
    [NodeID] int NOT NULL,
    [Timestamp] datetime NOT NULL,
    [Reading] decimal(18, 4) NULL,
    [Errors] nvarchar(20) NOT NULL DEFAULT '',
    [Error_val] nvarchar(50) NULL
);

CREATE TABLE [dbo].[Node_Status_and_Health] (
    [NodeID] int NOT NULL,
    [Timestamp] datetime NOT NULL,
    [BatteryStatus] int NULL
);

-- Radio diagnostics of each packet: its sequence number and signal strength.
CREATE TABLE [dbo].[Diagnostic] (
    [NodeID] int NOT NULL,
    [Timestamp] datetime NOT NULL,
    [Sequence] int NULL,
    [RSSI0] int NULL
);

-- Multi-channel packets (WFM, WSTM, UPS battery and bank current), by the device's first NodeID.
-- WFM: Reading1/2 low/high-stage current, Reading4 door switch, Reading5 temperature.
-- WSTM: Reading1 cold junction, Reading3/4/5 inlet, outlet and delta temperature.
-- UPS: Reading1 voltage (mV) or bank current (A), Reading2 temperature, Reading3 resistance.
CREATE TABLE [dbo].[WTRReadings] (
    [NodeID] int NOT NULL,
    [Timestamp] datetime NOT NULL,
    [Reading1] decimal(18, 4) NULL,
    [Reading2] decimal(18, 4) NULL,
    [Reading3] decimal(18, 4) NULL,
    [Reading4] decimal(18, 4) NULL,
    [Reading5] decimal(18, 4) NULL,
    [BatteryStatus] int NULL,
    [RSSI] int NULL,
    [Condition] nvarchar(30) NULL
);
GO

CREATE VIEW [dbo].[NodeStatus] AS
SELECT NodeID, Timestamp, BatteryStatus FROM dbo.Node_Status_and_Health;
GO

CREATE VIEW [dbo].[Readings_EngValue] AS
SELECT r.Timestamp, r.NodeID, r.Reading,
    CASE WHEN r.Reading > ns.UCL THEN 'TRUE' ELSE 'FALSE' END AS [Above UCL],
    CASE WHEN r.Reading < ns.LCL THEN 'TRUE' ELSE 'FALSE' END AS [Below LCL]
FROM dbo.Readings r JOIN dbo.NodeSettings ns ON ns.NodeID = r.NodeID;
GO

-- The latest reading and battery state of each node.
CREATE VIEW [dbo].[LastReadings] AS
SELECT ns.NodeID, r.Timestamp, r.Reading, h.BatteryStatus, r.Errors, r.Error_val,
    CASE WHEN r.Reading < ns.LCL THEN 'TRUE' ELSE 'FALSE' END AS Below_LCL,
    CASE WHEN r.Reading > ns.UCL THEN 'TRUE' ELSE 'FALSE' END AS Above_UCL
FROM dbo.NodeSettings ns
JOIN dbo.Readings r ON r.NodeID = ns.NodeID
    AND r.Timestamp = (SELECT MAX(Timestamp) FROM dbo.Readings WHERE NodeID = ns.NodeID)
LEFT JOIN dbo.Node_Status_and_Health h ON h.NodeID = ns.NodeID
    AND h.Timestamp = (SELECT MAX(Timestamp) FROM dbo.Node_Status_and_Health WHERE NodeID = ns.NodeID);
GO

-- 'TRUE' while a TALVITRA/WTR node has a tripped limit.
CREATE VIEW [dbo].[ExcursionDetect] AS
SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.NodeSettings WHERE DeviceDetail IN ('TALVITRA', 'WTR')
    AND (LCL_Tripped <> 0 OR UCL_Tripped <> 0)) THEN 'TRUE' ELSE 'FALSE' END AS Excursion;
GO

CREATE VIEW [dbo].[WTRExcursionDetect] AS
SELECT NodeID, CASE WHEN LCL_Tripped <> 0 OR UCL_Tripped <> 0 THEN 'TRUE' ELSE 'FALSE' END AS Excursion
FROM dbo.NodeSettings WHERE DeviceDetail = 'WFM';
GO

CREATE VIEW [dbo].[WSTMExcursionDetect] AS
SELECT DeviceID, NodeID, CASE WHEN LCL_Tripped <> 0 OR UCL_Tripped <> 0 THEN 'TRUE' ELSE 'FALSE' END AS Excursion
FROM dbo.NodeSettings WHERE DeviceDetail = 'WSTM';
GO

CREATE VIEW [dbo].[WTRReadings_EngValue] AS
SELECT r.NodeID, r.Timestamp, r.Reading1, r.Reading2, r.Reading3, r.Reading4, r.Reading5, r.BatteryStatus
FROM dbo.WTRReadings r JOIN dbo.NodeSettings ns ON ns.NodeID = r.NodeID
WHERE ns.DeviceDetail = 'WFM';
GO

-- The latest packet of each WFM device; channel limits come from nodes +2 (Reading5) and +3 (Reading4).
CREATE VIEW [dbo].[WTRLastReadings] AS
SELECT r.NodeID, r.Timestamp, r.Reading1, r.Reading2, r.Reading3, r.Reading4, r.Reading5, r.BatteryStatus,
    CASE WHEN r.Reading4 > n4.UCL THEN 'TRUE' ELSE 'FALSE' END AS Above_UCL4,
    CASE WHEN r.Reading5 < n5.LCL THEN 'TRUE' ELSE 'FALSE' END AS Below_LCL5,
    CASE WHEN r.Reading5 > n5.UCL THEN 'TRUE' ELSE 'FALSE' END AS Above_UCL5
FROM dbo.WTRReadings r
JOIN dbo.NodeSettings ns ON ns.NodeID = r.NodeID AND ns.DeviceDetail = 'WFM'
LEFT JOIN dbo.NodeSettings n4 ON n4.NodeID = r.NodeID + 3
LEFT JOIN dbo.NodeSettings n5 ON n5.NodeID = r.NodeID + 2
WHERE r.Timestamp = (SELECT MAX(Timestamp) FROM dbo.WTRReadings WHERE NodeID = r.NodeID);
GO

CREATE VIEW [dbo].[WTRUPSReadings_EngValue] AS
SELECT r.NodeID, r.Timestamp, r.Reading1, r.Reading2, r.Reading3, ns.description
FROM dbo.WTRReadings r JOIN dbo.NodeSettings ns ON ns.NodeID = r.NodeID
WHERE ns.DeviceDetail = 'UPS' AND ns.Units = 'mV';
GO

CREATE VIEW [dbo].[WTRUPSCurrent_Readings_EngValue] AS
SELECT r.NodeID, r.Timestamp AS TimeStamp, r.Reading1 AS Reading, ns.description AS Description,
    CASE WHEN r.Reading1 > ns.UCL THEN 'TRUE' ELSE 'FALSE' END AS Above_UCL1,
    CASE WHEN r.Reading1 < ns.LCL THEN 'TRUE' ELSE 'FALSE' END AS Below_LCL1
FROM dbo.WTRReadings r JOIN dbo.NodeSettings ns ON ns.NodeID = r.NodeID
WHERE ns.DeviceType = 'UPS' AND ns.Units = 'A';
GO

CREATE VIEW [dbo].[WSTMReadings_EngValue] AS
SELECT ns.DeviceID, r.Timestamp AS TimeStamp, r.Reading3 AS InletTemp, r.Reading4 AS OutletTemp,
    r.Reading5 AS DeltaTemp, r.Reading1 AS ColdJunctionTemp, di.Name, di.Location, di.Application,
    di.Pressure, di.Manufacturer, di.Model, di.Size, r.BatteryStatus AS Battery, r.RSSI, r.Condition, di.Type
FROM dbo.WTRReadings r
JOIN dbo.NodeSettings ns ON ns.NodeID = r.NodeID AND ns.DeviceDetail = 'WSTM'
JOIN dbo.DeviceInfo di ON di.DeviceID = ns.DeviceID;
GO

-- The latest reading of every WSTM device (lowest WSTM NodeID of each), with its offline, range,
-- battery and signal state; a device without readings has Condition 'No Data'.
CREATE PROCEDURE [dbo].[sp_WSTM_Readings]
    @batteryThreshold int = 50,
    @RSSIFairThreshold int = 18,
    @RSSIPoorThreshold int = 9,
    @OfflineInterval int = 4,
    @MAXTempLimit decimal(9, 2) = 1371.44,
    @MINTempLimit decimal(9, 2) = -199.93
AS
SELECT w.TimeStamp, di.DeviceID, di.Name, di.Manufacturer, di.Size, w.InletTemp, w.OutletTemp,
    CASE WHEN w.Battery IS NULL THEN NULL WHEN w.Battery <= @batteryThreshold THEN 'Low' ELSE 'Good' END AS Battery,
    ISNULL(w.Condition, 'No Data') AS Condition,
    di.Location, di.Type, di.Application, di.Pressure, di.Model, w.DeltaTemp,
    CASE WHEN w.RSSI IS NULL THEN NULL WHEN w.RSSI < @RSSIPoorThreshold THEN 'Poor'
        WHEN w.RSSI < @RSSIFairThreshold THEN 'Fair' ELSE 'Good' END AS RSSI,
    w.ColdJunctionTemp,
    CASE WHEN w.TimeStamp IS NOT NULL AND ns.SampleRate > 0
        AND DATEDIFF(second, w.TimeStamp, GETDATE()) > ns.SampleRate * @OfflineInterval THEN 'Offline' ELSE 'Online' END AS OfflineStatus,
    CASE WHEN w.InletTemp > @MAXTempLimit OR w.OutletTemp > @MAXTempLimit OR w.ColdJunctionTemp > @MAXTempLimit
        OR w.InletTemp < @MINTempLimit OR w.OutletTemp < @MINTempLimit OR w.ColdJunctionTemp < @MINTempLimit
        THEN 'Out' ELSE 'In' END AS RangeStatus,
    ns.Precision
FROM (SELECT MIN(NodeID) AS NodeID, DeviceID FROM dbo.NodeSettings WHERE DeviceDetail = 'WSTM' GROUP BY DeviceID) firstNode
JOIN dbo.NodeSettings ns ON ns.NodeID = firstNode.NodeID
JOIN dbo.DeviceInfo di ON di.DeviceID = ns.DeviceID
LEFT JOIN dbo.WSTMReadings_EngValue w ON w.DeviceID = di.DeviceID
    AND w.TimeStamp = (SELECT MAX(TimeStamp) FROM dbo.WSTMReadings_EngValue WHERE DeviceID = di.DeviceID)
ORDER BY di.DeviceID;
GO
