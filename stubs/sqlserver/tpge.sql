-- Stand-in for the SQL Server source catalog TPGE: the objects that ReportingExportData (004) and
-- CreateMasterDetailsTables (005) read, written from their queries, for a local PostgreSQL server.
CREATE SCHEMA dbo;
ALTER DATABASE "TPGE" SET search_path = dbo, public;
SET search_path = dbo, public;

CREATE TABLE dbo.MessageClass (
    ClassID int PRIMARY KEY,
    ClassName varchar(100),
    ClassTypeId int
);

CREATE TABLE dbo.MethodCoding (
    CodingID int PRIMARY KEY,
    CodingName varchar(50)
);

CREATE TABLE dbo.MessageClassFields (
    FieldID serial PRIMARY KEY,
    ClassID int REFERENCES dbo.MessageClass,
    Name varchar(100),
    StartBit int,
    MaxBits int,
    Format varchar(10),
    LSB float,
    Unit varchar(10),
    Note varchar(200),
    Low float,
    High float,
    Precision int,
    CodingID int REFERENCES dbo.MethodCoding
);

-- mask and pattern are 14 bytes (112 bits); length is the message length in bits.
CREATE TABLE dbo.binMask (
    maskId int PRIMARY KEY,
    type int,
    mask bytea,
    pattern bytea,
    strength int,
    length int,
    ClassId int REFERENCES dbo.MessageClass,
    MaskName varchar(100),
    defaulttplffs int DEFAULT 0,
    registernumber int
);

-- Received messages; Data is the message in hexadecimal.
CREATE TABLE dbo.Squitter (
    SquitterID int PRIMARY KEY,
    maskId int REFERENCES dbo.binMask,
    typeName varchar(50),
    AA varchar(50),
    Ant varchar(50),
    Data varchar(1500),
    timeStamp varchar(50),
    bckgrd int,
    size int
);

CREATE TABLE dbo.sessionVariables (
    varID int PRIMARY KEY,
    varName varchar(100),
    floatValue float,
    intValue bigint,
    strValue varchar(100),
    binValue bytea,
    dateTimeValue timestamp
);

CREATE TABLE dbo.UAT_EngRprtTbl (
    pk int PRIMARY KEY,
    MaskId int,
    startBit int,
    maxBits int,
    codingId int,
    FORMAT varchar(100),
    name varchar(100),
    ColumnNum int
);

CREATE TABLE dbo.UAT_RptColumns (
    ColumnNum int PRIMARY KEY,
    Header varchar(100),
    Show int
);

CREATE VIEW dbo.receiverView AS
SELECT s.SquitterID, s.typeName, b.MaskName, s.AA, s.Ant, s.Data, s.timeStamp, s.bckgrd, s.size, c.ClassTypeId
FROM dbo.Squitter s
INNER JOIN dbo.binMask b ON s.maskId = b.maskId
INNER JOIN dbo.MessageClass c ON b.ClassId = c.ClassID;

-- The first length/4 hexadecimal digits of varbin, in upper case.
CREATE FUNCTION dbo.util_varbinToHexstr(varbin bytea, length int) RETURNS text
LANGUAGE sql IMMUTABLE AS
$$ SELECT upper(substring(encode(varbin, 'hex') FROM 1 FOR length / 4)) $$;

-- Page lastId (0, 1, 2 ...) of the master rows, 5000 to a page in SquitterID order; no rows past
-- the end.
CREATE FUNCTION dbo.retrieveUfDfReport(lastId int)
RETURNS TABLE (SquitterID int, typeName varchar, MaskName varchar, AA varchar, Ant varchar, Data varchar,
               "timestamp" varchar, bckgrd int, size int, ClassTypeId int, defaulttplffs int, ClassId int)
LANGUAGE sql STABLE AS
$$ SELECT s.SquitterID, s.typeName, b.MaskName, s.AA, s.Ant, s.Data, s.timeStamp, s.bckgrd, s.size,
          c.ClassTypeId, b.defaulttplffs, b.ClassId
   FROM dbo.Squitter s
   INNER JOIN dbo.binMask b ON s.maskId = b.maskId
   INNER JOIN dbo.MessageClass c ON b.ClassId = c.ClassID
   ORDER BY s.SquitterID
   OFFSET lastId * 5000 LIMIT 5000 $$;
