-- The scheduler's database (C:\ZoneDial\DB\ZoneDial.mdb), as SQLite for the ADODB stand-in.
-- Dates and times are DATETIME text 'yyyy-MM-dd HH:mm:ss': a time alone falls on 1899-12-30 and a
-- date alone at 00:00:00, as Jet keeps them. Yes/no fields are INTEGER NOT NULL DEFAULT 0.
CREATE TABLE tbl_Zone (
    fPK TEXT PRIMARY KEY,
    fName TEXT,
    fZoneNumber INTEGER,
    fBACnet INTEGER NOT NULL DEFAULT 0,
    fBACnetDeviceCode INTEGER,
    fOPCTagName TEXT,
    fDeviceAddress INTEGER,
    fInstanceNumber INTEGER,
    fObjectCode TEXT,
    fAttribute TEXT
);

CREATE TABLE tbl_Executed_Overrides (
    fPK TEXT PRIMARY KEY,
    rZone TEXT REFERENCES tbl_Zone (fPK),
    rRequestingUser TEXT REFERENCES tbl_USER (fPK),
    rCurtailedRequest TEXT REFERENCES tbl_Executed_Overrides (fPK),
    fType INTEGER NOT NULL DEFAULT 0,
    fStartDate DATETIME,
    fStartTime DATETIME,
    fEndDate DATETIME,
    fEndTime DATETIME,
    fTimeDuration INTEGER,
    fDurationMinutes INTEGER,
    fCallConfirmedDate DATETIME,
    fCallConfirmedTime DATETIME,
    fCancelled INTEGER NOT NULL DEFAULT 0,
    fExecuted INTEGER NOT NULL DEFAULT 0,
    fExecuteTryCount INTEGER,
    fSchedulerExecuteDate DATETIME,
    fSchedulerExecuteTime DATETIME,
    fDeactivatedTime DATETIME,
    fDeactivateTryCount INTEGER
);

CREATE TABLE tbl_USER (
    fPK TEXT PRIMARY KEY,
    fFirstName TEXT,
    fLastName TEXT,
    fEmail TEXT,
    rTenant TEXT
);

CREATE TABLE tbl_Notifications (
    fPK TEXT PRIMARY KEY,
    fEmail TEXT,
    fUser TEXT,
    fStartTime DATETIME,
    fEndTime DATETIME,
    fZone TEXT,
    fAction TEXT,
    fType INTEGER,
    fZoneNumber INTEGER,
    fSent INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE tbl_Status (
    fPK TEXT PRIMARY KEY,
    fSchedulerLastDate DATETIME,
    fSchedulerLastTime DATETIME
);

INSERT INTO tbl_Status (fPK) VALUES ('18000000000000000000');
