-- The PRITAVIK_DB database (SQL Server; the SQLSnapshotDst* settings): the host tables that 006's
-- CWSRFIDRecordLookup reads and CopyHostTableBulk copies into a station's local cache, with the
-- columns of their cache tables and R1XRN. Run it once on an empty database.

-- Production records (runs): warehouse, run and master run number, item number (R1BTPN), sizes, ...;
-- R1XRN is the cross-reference number.
CREATE TABLE RFIDP1L1 (
    R1WH nchar(2) NOT NULL,
    R1RN11 nchar(11) NOT NULL,
    R1MR11 nchar(11) NULL,
    [R1SEQ#] numeric(3,0) NULL,
    [R1RES#] nchar(4) NULL,
    R1ONLL numeric(9,3) NULL,
    R1ONHL numeric(9,3) NULL,
    R1CUST nchar(6) NULL,
    R1COMP nchar(15) NULL,
    R1MODL nchar(15) NULL,
    R1BTPN nchar(15) NOT NULL,
    R1QTY numeric(7,0) NOT NULL,
    R1PNWD numeric(8,5) NOT NULL,
    R1PNLN numeric(8,5) NOT NULL,
    R1PNWA nchar(12) NULL,
    R1PNLA nchar(12) NULL,
    R1DRWD numeric(8,5) NULL,
    R1DRLN numeric(8,5) NULL,
    R1JOB numeric(6,0) NULL,
    R1CRDT numeric(8,0) NULL,
    R1CRTM numeric(6,0) NULL,
    R1PRCD nvarchar(50) NULL,
    R1PRDP numeric(5,3) NULL,
    R1UCDP numeric(5,3) NULL,
    R1UCEL numeric(5,3) NULL,
    LoadTimestamp datetime NULL,
    R1XRN nchar(11) NULL
);

-- Employees (the user lookup): number, name, status, shift.
CREATE TABLE RFIDP4L01 (
    [R4EMP#] numeric(6,0) NOT NULL,
    R4NAME nvarchar(30) NULL,
    R4STS nchar(1) NULL,
    R4SHFT nchar(1) NULL,
    R4KRCD nvarchar(4) NULL,
    R4DATE numeric(8,0) NULL,
    R4TIME numeric(6,0) NULL
);

-- The production control records that the Core's data snapshot appends from its ODBC source
-- (DataSnapshotManager.AppendTable: the source's rows of the last seven days, R1LDDT the load date).
CREATE TABLE proctl (
    R1WH nchar(2) NULL,
    R1RN11 nchar(11) NULL,
    R1MR11 nchar(11) NULL,
    R1SEQNum numeric(3,0) NULL,
    R1RESNum nchar(4) NULL,
    R1ONLL numeric(9,3) NULL,
    R1ONHL numeric(9,3) NULL,
    R1CUST nchar(6) NULL,
    R1COMP nchar(15) NULL,
    R1MODL nchar(15) NULL,
    R1BTPN nchar(15) NULL,
    R1QTY numeric(7,0) NULL,
    R1PNWD numeric(8,5) NULL,
    R1PNLN numeric(8,5) NULL,
    R1PNWA nchar(12) NULL,
    R1PNLA nchar(12) NULL,
    R1DRWD numeric(8,5) NULL,
    R1DRLN numeric(8,5) NULL,
    R1JOB numeric(6,0) NULL,
    R1CRDT numeric(8,0) NULL,
    R1CRTM numeric(6,0) NULL,
    R1LDDT numeric(8,0) NULL,
    R1LDTM numeric(6,0) NULL,
    R1PRCD numeric(3,0) NULL,
    R1PROF nvarchar(50) NULL,
    R1PRDP numeric(5,3) NULL,
    R1UCDP numeric(5,3) NULL,
    R1UCEL numeric(5,3) NULL
);
