-- The plant's RFID export database that the Core's RFIDExportDBManager writes over ODBC (DSN of the
-- ODBCRFIDExport* settings, PRITAVIK_DB by default), in its plainest form for PostgreSQL: the
-- columns that its inserts and run-verification queries name. Unquoted names fold to lower case.
-- Run it once, as the database's owner, on an empty database.

-- Tag observations (STATUSTYPE the observation letter, RFIDMASKCODE the reason code, Location the
-- run number).
CREATE TABLE RFIDEXPORT (
    ITEMNUMBER varchar(20) NULL,
    RFIDSN varchar(60) NULL,
    TRANSACTIONDATETIME timestamp NULL,
    STATUSTYPE char(1) NULL,
    RFIDMASKCODE char(1) NULL,
    Location varchar(20) NULL,
    WAREHOUSE varchar(20) NULL
);

-- Pallet item scans (SOURCETYPE the station number, SOURCEID the user).
CREATE TABLE RFIDPT_PALLETITEM (
    WAREHOUSE varchar(20) NULL,
    ITEMNUMBER varchar(20) NULL,
    RFIDSN varchar(60) NULL,
    TRANSACTIONDATETIME timestamp NULL,
    SOURCETYPE varchar(20) NULL,
    SOURCEID varchar(20) NULL,
    STATUSTYPE char(1) NULL
);

-- Run verifications, one row per warehouse and run (LineNumber tells that the row exists).
CREATE SCHEMA ORDTRACK_DB;
CREATE TABLE ORDTRACK_DB.ORDTRACK_RUNVERIFICATIONS (
    LineNumber serial PRIMARY KEY,
    WAREHOUSE varchar(20) NULL,
    RUNNUMBER varchar(20) NULL,
    CREATEDATE timestamp NULL,
    CREATEDATETIME varchar(30) NULL,
    QTY int NULL,
    QTYGOOD int NULL,
    QTYBAD int NULL,
    CREATEUSER int NULL
);
