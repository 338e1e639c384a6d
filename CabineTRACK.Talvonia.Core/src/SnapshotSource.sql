-- The host database that the Core's data snapshot copies from over ODBC (DSN of the
-- ODBCSnapshotSrc* settings), in its plainest form for PostgreSQL: the snapshot table RFIDP1L1
-- (SnapshotTableName; all its columns are copied into PRITAVIK_DB's RFIDP1L1, LoadTimestamp before
-- 1900 as NULL, and R1CRDT, the date yyyyMMdd, tells which copied rows have expired) and proctl
-- (the columns DataSnapshotManager.AppendTable reads; its rows of the last seven days by R1CRDT
-- are appended). Unquoted names fold to lower case. Run it once, as the database's owner, on an
-- empty database.

CREATE TABLE RFIDP1L1 (
    R1WH char(2) NOT NULL,
    R1RN11 char(11) NOT NULL,
    R1MR11 char(11) NULL,
    "r1seq#" numeric(3,0) NULL,
    "r1res#" char(4) NULL,
    R1ONLL numeric(9,3) NULL,
    R1ONHL numeric(9,3) NULL,
    R1CUST char(6) NULL,
    R1COMP char(15) NULL,
    R1MODL char(15) NULL,
    R1BTPN char(15) NOT NULL,
    R1QTY numeric(7,0) NOT NULL,
    R1PNWD numeric(8,5) NOT NULL,
    R1PNLN numeric(8,5) NOT NULL,
    R1PNWA char(12) NULL,
    R1PNLA char(12) NULL,
    R1DRWD numeric(8,5) NULL,
    R1DRLN numeric(8,5) NULL,
    R1JOB numeric(6,0) NULL,
    R1CRDT numeric(8,0) NULL,
    R1CRTM numeric(6,0) NULL,
    R1PRCD varchar(50) NULL,
    R1PRDP numeric(5,3) NULL,
    R1UCDP numeric(5,3) NULL,
    R1UCEL numeric(5,3) NULL,
    LoadTimestamp timestamp NULL,
    R1XRN char(11) NULL
);

CREATE TABLE proctl (
    R1WH char(2) NULL,
    R1RN11 char(11) NULL,
    R1MR11 char(11) NULL,
    R1SEQNum numeric(3,0) NULL,
    R1RESNum char(4) NULL,
    R1ONLL numeric(9,3) NULL,
    R1ONHL numeric(9,3) NULL,
    R1CUST char(6) NULL,
    R1COMP char(15) NULL,
    R1MODL char(15) NULL,
    R1BTPN char(15) NULL,
    R1QTY numeric(7,0) NULL,
    R1PNWD numeric(8,5) NULL,
    R1PNLN numeric(8,5) NULL,
    R1PNWA char(12) NULL,
    R1PNLA char(12) NULL,
    R1DRWD numeric(8,5) NULL,
    R1DRLN numeric(8,5) NULL,
    R1JOB numeric(6,0) NULL,
    R1CRDT numeric(8,0) NULL,
    R1CRTM numeric(6,0) NULL,
    R1LDDT numeric(8,0) NULL,
    R1LDTM numeric(6,0) NULL,
    R1PRCD numeric(3,0) NULL,
    R1PROF varchar(50) NULL,
    R1PRDP numeric(5,3) NULL,
    R1UCDP numeric(5,3) NULL,
    R1UCEL numeric(5,3) NULL
);
