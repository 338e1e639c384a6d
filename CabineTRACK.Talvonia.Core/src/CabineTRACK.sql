-- The CabineTRACK database of the Talvonia Core (SQL Server; SQLCabineTRACK* settings, catalog
-- CabineTRACK): the stations, the tag observations they send and their run verifications, with the
-- columns that the SQL texts of My.Resources.SQL read and write. Run it once on an empty database.

-- A station is known by its IP address: the service looks the caller's address up here.
CREATE TABLE Stations (
    IPAddress varchar(50) NOT NULL PRIMARY KEY,
    StationId int NOT NULL,
    Name varchar(50) NOT NULL,
    Description varchar(255) NULL,
    StationAlias varchar(50) NULL
);

-- What a station sent (ObsType is TagObservation.ObservationType, TagData the EPC hex, RsnCode the
-- reason code), and what the RFID export keeps on it: PostCode (0 new, n tries, -1 posted, 10 given
-- up) and ProcessedTime (NULL until posted).
CREATE TABLE TagObservations (
    RecordId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RecordTime datetime NOT NULL,
    ObsType int NOT NULL,
    TagData varchar(60) NULL,
    StationName varchar(50) NULL,
    ReaderId int NOT NULL,
    Antenna int NOT NULL,
    RsnCode char(1) NULL,
    RunNumber varchar(11) NULL,
    Warehouse varchar(10) NULL,
    UserId varchar(10) NULL,
    PostCode int NOT NULL,
    ProcessedTime datetime NULL
);

CREATE TABLE RunVerifications (
    RecordId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Created datetime NOT NULL,
    Warehouse varchar(10) NULL,
    RunNumber varchar(11) NULL,
    RunQty int NOT NULL,
    NumberGood int NOT NULL,
    NumberBad int NOT NULL,
    CreateUser int NOT NULL,
    ProcessedTime datetime NULL
);
