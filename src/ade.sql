-- The ade schema on MariaDB, which stands in for SQL Server. Loadable again and again.
-- In a procedure a parameter hides a column of the same name, so conditions qualify columns.
CREATE DATABASE IF NOT EXISTS ade;
USE ade;

CREATE TABLE IF NOT EXISTS LogSource (
    SourceId INT AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(200) NOT NULL,
    Type INT NOT NULL,
    Comment VARCHAR(1000) NULL,
    Guid CHAR(36) NOT NULL UNIQUE
);

CREATE TABLE IF NOT EXISTS Units (
    id INT PRIMARY KEY,
    unit VARCHAR(20) NOT NULL,
    unit_long VARCHAR(100) NOT NULL,
    ValueFormat VARCHAR(50) NULL,
    Scale DECIMAL(18, 6) NULL
);
INSERT IGNORE INTO Units VALUES
    (1, '°C', 'Grad Celsius', 'N1', NULL),
    (2, '%', 'Prozent', 'N0', NULL),
    (3, 'bar', 'Bar', 'N2', 0.1),
    (4, 'V', 'Volt', 'N2', NULL);

CREATE TABLE IF NOT EXISTS Nodes (
    SourceId INT NOT NULL,
    NodeId INT AUTO_INCREMENT PRIMARY KEY,
    ParentNodeId INT NULL,
    Name VARCHAR(200) NOT NULL,
    DisplayName VARCHAR(200) NULL,
    Description VARCHAR(1000) NULL,
    NodeType INT NOT NULL,
    ValueType INT NOT NULL,
    ValueInt INT NULL,
    ValueFloat FLOAT NULL,
    ValueString VARCHAR(1000) NULL,
    ValueTime DATETIME(3) NOT NULL,
    UnitId INT NULL
);

-- Columns in the order of DataInterface.BulkCreateTable.
CREATE TABLE IF NOT EXISTS LogValues (
    SourceId INT NOT NULL,
    NodeId INT NOT NULL,
    Sequence INT NOT NULL,
    ValueType INT NOT NULL,
    ValueInt INT NULL,
    ValueFloat FLOAT NULL,
    ValueBool BOOLEAN NULL,
    ValueString VARCHAR(1000) NULL,
    LogTime DATETIME(3) NOT NULL,
    PRIMARY KEY (SourceId, NodeId, Sequence)
);

CREATE TABLE IF NOT EXISTS NodeHIDAssigns (
    SourceId INT NOT NULL,
    NodeId INT NOT NULL,
    HID VARCHAR(100) NOT NULL,
    ASSIGN_TYPE VARCHAR(50) NOT NULL
);

-- Keyed by the values of NodeStates.
CREATE TABLE IF NOT EXISTS NodeStateTexts (
    State INT PRIMARY KEY,
    Text VARCHAR(100) NOT NULL
);
INSERT IGNORE INTO NodeStateTexts VALUES
    (0, 'Normal'), (100000, 'Alarm'), (100001, 'Voralarm'), (200000, 'Störung'),
    (300000, 'Abschaltung'), (400000, 'Ausgelöst'), (500000, 'Wartung');

CREATE TABLE IF NOT EXISTS StateProperties (
    State INT PRIMARY KEY,
    Color VARCHAR(20) NOT NULL,
    Priority INT NOT NULL
);
INSERT IGNORE INTO StateProperties VALUES
    (0, 'Green', 0), (100000, 'Red', 5), (100001, 'Orange', 4), (200000, 'Yellow', 3),
    (300000, 'Gray', 2), (400000, 'Red', 6), (500000, 'Blue', 1);

-- A node with its unit and one of its assigned HIDs.
CREATE OR REPLACE VIEW NodeInfo AS
    SELECT n.*, u.unit AS Unit, u.unit_long AS Unit_Long, u.ValueFormat, u.Scale,
        (SELECT MIN(a.HID) FROM NodeHIDAssigns a WHERE a.SourceId = n.SourceId AND a.NodeId = n.NodeId) AS HID
    FROM Nodes n LEFT JOIN Units u ON u.id = n.UnitId;

DELIMITER //

CREATE OR REPLACE PROCEDURE spGetSourceId(sourceguid CHAR(36))
    SELECT s.SourceId FROM LogSource s WHERE s.Guid = sourceguid//

CREATE OR REPLACE PROCEDURE spCreateLogSource(name VARCHAR(200), type INT, comment VARCHAR(1000), guid CHAR(36))
BEGIN
    INSERT INTO LogSource (Name, Type, Comment, Guid) VALUES (name, type, comment, guid);
    SELECT LAST_INSERT_ID();
END//

CREATE OR REPLACE PROCEDURE spCreateSubNode(sourceId INT, parentid INT, name VARCHAR(200), displayname VARCHAR(200),
    description VARCHAR(1000), valuetype INT, nodetype INT)
BEGIN
    INSERT INTO Nodes (SourceId, ParentNodeId, Name, DisplayName, Description, ValueType, NodeType, ValueTime)
        VALUES (sourceId, parentid, name, displayname, description, valuetype, nodetype, NOW(3));
    SELECT LAST_INSERT_ID();
END//

CREATE OR REPLACE PROCEDURE spCreateNode(sourceId INT, name VARCHAR(200), displayname VARCHAR(200),
    description VARCHAR(1000), valuetype INT, nodetype INT)
    CALL spCreateSubNode(sourceId, NULL, name, displayname, description, valuetype, nodetype)//

CREATE OR REPLACE PROCEDURE spGetNodeId(sourceid INT, nodename VARCHAR(200))
    SELECT n.NodeId FROM Nodes n WHERE n.SourceId = sourceid AND n.Name = nodename//

CREATE OR REPLACE PROCEDURE spSetNodeInfo(sourceId INT, nodeid INT, name VARCHAR(200), displayname VARCHAR(200),
    description VARCHAR(1000), valuetype INT, nodetype INT)
    UPDATE Nodes n SET n.Name = name, n.DisplayName = displayname, n.Description = description,
        n.ValueType = valuetype, n.NodeType = nodetype
    WHERE n.SourceId = sourceId AND n.NodeId = nodeid//

CREATE OR REPLACE PROCEDURE spSetNodeUnit(sourceId INT, nodeid INT, UnitId INT)
    UPDATE Nodes n SET n.UnitId = UnitId WHERE n.SourceId = sourceId AND n.NodeId = nodeid//

CREATE OR REPLACE PROCEDURE spDeleteNode(sourceId INT, nodeid INT)
BEGIN
    DELETE FROM LogValues WHERE LogValues.SourceId = sourceId AND LogValues.NodeId = nodeid;
    DELETE FROM NodeHIDAssigns WHERE NodeHIDAssigns.SourceId = sourceId AND NodeHIDAssigns.NodeId = nodeid;
    DELETE FROM Nodes WHERE Nodes.SourceId = sourceId AND Nodes.NodeId = nodeid;
END//

CREATE OR REPLACE PROCEDURE spGetNodeInfo(sourceid INT, nodeid INT)
    SELECT * FROM NodeInfo i WHERE i.SourceId = sourceid AND i.NodeId = nodeid//

CREATE OR REPLACE PROCEDURE spGetNodesInfo(sourceid INT)
    SELECT * FROM NodeInfo i WHERE i.SourceId = sourceid ORDER BY i.NodeId//

CREATE OR REPLACE PROCEDURE spGetSubNodes(sourceId INT, parentid INT)
    SELECT * FROM Nodes n WHERE n.SourceId = sourceId AND n.ParentNodeId = parentid ORDER BY n.NodeId//

CREATE OR REPLACE PROCEDURE spSetNodeValue(sourceId INT, nodeid INT, valuetype INT, valint INT, valfloat FLOAT,
    valstr VARCHAR(1000), valtime DATETIME(3))
BEGIN
    DECLARE logtime DATETIME(3) DEFAULT IFNULL(valtime, NOW(3));
    INSERT INTO LogValues (SourceId, NodeId, Sequence, ValueType, ValueInt, ValueFloat, ValueString, LogTime)
        SELECT sourceId, nodeid, IFNULL(MAX(l.Sequence), 0) + 1, valuetype, valint, valfloat, valstr, logtime
        FROM LogValues l WHERE l.SourceId = sourceId AND l.NodeId = nodeid;
    UPDATE Nodes n SET n.ValueType = valuetype, n.ValueInt = valint, n.ValueFloat = valfloat, n.ValueString = valstr,
        n.ValueTime = logtime
    WHERE n.SourceId = sourceId AND n.NodeId = nodeid;
END//

CREATE OR REPLACE PROCEDURE spGetNodeValue(sourceId INT, nodeid INT)
BEGIN
    DECLARE t INT;
    DECLARE i INT;
    DECLARE f FLOAT;
    DECLARE s VARCHAR(1000);
    SELECT n.ValueType, n.ValueInt, n.ValueFloat, n.ValueString INTO t, i, f, s
        FROM Nodes n WHERE n.SourceId = sourceId AND n.NodeId = nodeid;
    IF t = 1 THEN SELECT i; ELSEIF t = 2 THEN SELECT f; ELSE SELECT s; END IF;
END//

CREATE OR REPLACE PROCEDURE spGetNodeValueTime(sourceId INT, nodeid INT)
    SELECT n.ValueTime FROM Nodes n WHERE n.SourceId = sourceId AND n.NodeId = nodeid//

CREATE OR REPLACE PROCEDURE spGetNewestLogValue(sourceId INT, nodeid INT)
BEGIN
    DECLARE t INT;
    DECLARE i INT;
    DECLARE f FLOAT;
    DECLARE s VARCHAR(1000);
    SELECT l.ValueType, l.ValueInt, l.ValueFloat, l.ValueString INTO t, i, f, s
        FROM LogValues l WHERE l.SourceId = sourceId AND l.NodeId = nodeid ORDER BY l.Sequence DESC LIMIT 1;
    IF t = 1 THEN SELECT i; ELSEIF t = 2 THEN SELECT f; ELSE SELECT s; END IF;
END//

CREATE OR REPLACE PROCEDURE spGetNodeHistory(sourceId INT, nodeid INT, startsequence INT, startlogtime DATETIME(3),
    endlogtime DATETIME(3))
    SELECT * FROM LogValues l
    WHERE l.SourceId = sourceId AND l.NodeId = nodeid AND (startsequence IS NULL OR l.Sequence >= startsequence)
        AND (startlogtime IS NULL OR l.LogTime >= startlogtime) AND (endlogtime IS NULL OR l.LogTime <= endlogtime)
    ORDER BY l.LogTime, l.Sequence//

CREATE OR REPLACE PROCEDURE spGetSourceHistory(sourceId INT, startlogtime DATETIME(3))
    SELECT * FROM LogValues l WHERE l.SourceId = sourceId AND l.LogTime >= startlogtime
    ORDER BY l.LogTime, l.NodeId, l.Sequence//

CREATE OR REPLACE PROCEDURE spGetHistory(startlogtime DATETIME(3))
    SELECT * FROM LogValues l WHERE l.LogTime >= startlogtime ORDER BY l.LogTime, l.SourceId, l.NodeId, l.Sequence//

CREATE OR REPLACE PROCEDURE spGetLogValue(sourceId INT, nodeid INT, logtime DATETIME(3))
    SELECT * FROM LogValues l WHERE l.SourceId = sourceId AND l.NodeId = nodeid AND l.LogTime = logtime
    ORDER BY l.Sequence//

CREATE OR REPLACE PROCEDURE spCreateTempLogValuesTable()
BEGIN
    DROP TABLE IF EXISTS TempLogValues;
    CREATE TABLE TempLogValues LIKE LogValues;
END//

CREATE OR REPLACE PROCEDURE spFinishImport()
BEGIN
    INSERT INTO LogValues SELECT * FROM TempLogValues;
    UPDATE Nodes n JOIN TempLogValues t ON t.SourceId = n.SourceId AND t.NodeId = n.NodeId
    SET n.ValueType = t.ValueType, n.ValueInt = t.ValueInt, n.ValueFloat = t.ValueFloat, n.ValueString = t.ValueString,
        n.ValueTime = t.LogTime
    WHERE t.Sequence = (SELECT MAX(m.Sequence) FROM TempLogValues m WHERE m.SourceId = t.SourceId AND m.NodeId = t.NodeId);
    DELETE FROM TempLogValues;
END//

CREATE OR REPLACE PROCEDURE spGetNodeStateText(state INT)
    SELECT t.Text FROM NodeStateTexts t WHERE t.State = state//

CREATE OR REPLACE PROCEDURE spGetStateProperties(state INT)
    SELECT * FROM StateProperties p WHERE p.State = state//

CREATE OR REPLACE PROCEDURE spAssignNodeToHID(sourceId INT, nodeid INT, hid VARCHAR(100), ASSIGN_TYPE VARCHAR(50))
    INSERT INTO NodeHIDAssigns (SourceId, NodeId, HID, ASSIGN_TYPE) VALUES (sourceId, nodeid, hid, IFNULL(ASSIGN_TYPE, ''))//

CREATE OR REPLACE PROCEDURE spGetAssignedNodes(hid VARCHAR(100))
    SELECT * FROM NodeHIDAssigns a WHERE a.HID = hid//

CREATE OR REPLACE PROCEDURE spGetAssignedHIDs(sourceid INT, nodeid INT)
    SELECT * FROM NodeHIDAssigns a WHERE a.SourceId = sourceid AND a.NodeId = nodeid ORDER BY a.HID//

CREATE OR REPLACE PROCEDURE spDeleteNodeToHIDAssign(sourceId INT, nodeid INT, hid VARCHAR(100))
    DELETE FROM NodeHIDAssigns
    WHERE NodeHIDAssigns.SourceId = sourceId AND NodeHIDAssigns.NodeId = nodeid AND NodeHIDAssigns.HID = hid//

CREATE OR REPLACE PROCEDURE spDeleteNodeToHIDAssigns(sourceId INT, nodeid INT)
    DELETE FROM NodeHIDAssigns WHERE NodeHIDAssigns.SourceId = sourceId AND NodeHIDAssigns.NodeId = nodeid//

DELIMITER ;
