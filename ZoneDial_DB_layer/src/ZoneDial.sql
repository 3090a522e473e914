-- The site database (ZoneDial.mdb, an Access database on the real site) as SQLite holds it for the
-- OleDb stand-in under stubs/OleDb. Yes/No columns are BOOLEAN (-1 true, 0 false, No by default);
-- Date/Time columns are DATETIME.
CREATE TABLE tbl_Configuration (fPK TEXT PRIMARY KEY, rMasterTenant TEXT, rManagementCompanyAddress TEXT,
    fMAXRequestHours INT, fMAXRequestMinutes INT, fMINRequestHours INT, fMINRequestMinutes INT,
    fInt1 INT, fDouble1 DOUBLE, fRightFooterIconAdjustment INT, fInvoiceSummaryText TEXT, fSiteFooterText TEXT,
    fManagementPhone TEXT, fManagementEmail TEXT, fAccessPhoneNumber TEXT, fWebURL TEXT,
    fUseNewInvoiceCalculator BOOLEAN, fInvoiceShowsZoneNumber BOOLEAN, fInvoiceForMinRequestLength BOOLEAN,
    fShowLeftFooterImage BOOLEAN, fShowRightFooterImage BOOLEAN, fUseDefaultWebsite BOOLEAN, fShowInvoiceNumber BOOLEAN,
    fShowInvoiceFooterSection BOOLEAN, fTenantsCanInvoice BOOLEAN, fTenantsCanEditUsers BOOLEAN,
    fShowRateControlType BOOLEAN, fUseNetBilling BOOLEAN, fShowMatterNumber BOOLEAN);
CREATE TABLE tbl_Address (fPK TEXT PRIMARY KEY, fStreet TEXT, fStreet2 TEXT, fCity TEXT, rState_Province TEXT,
    fZip_PostalCode TEXT, fZipMinor TEXT);
CREATE TABLE tbl_State_Province_Country (fPK TEXT PRIMARY KEY, fStateCode2 TEXT, fCountryCode3 TEXT, fCountryName TEXT);
CREATE TABLE tbl_Schedule (fPK TEXT PRIMARY KEY, fName TEXT);
CREATE TABLE tbl_Schedule_Segments (rSchedule TEXT, fStartHour INT, fStartMinute INT, rScheduleState TEXT);
CREATE TABLE tbl_Tenant (fPK TEXT PRIMARY KEY, fName TEXT, rBillingAddress TEXT, rSchedule TEXT,
    fDeleted BOOLEAN DEFAULT 0, fSupervisorTenant BOOLEAN DEFAULT 0);
CREATE TABLE tbl_User (fPK TEXT PRIMARY KEY, rTenant TEXT, rRootUser TEXT, fFirstName TEXT, fLastName TEXT,
    fFullName TEXT, fLogin TEXT, fPassword TEXT, fPhoneNumber TEXT, fEmail TEXT,
    fAccountAdministrator BOOLEAN DEFAULT 0, fIndirectLogin BOOLEAN DEFAULT 0, fDeleted BOOLEAN DEFAULT 0);
CREATE TABLE tbl_ControlType (fPK TEXT PRIMARY KEY, fName TEXT);
CREATE TABLE tbl_BillingRate (fPK TEXT PRIMARY KEY, fName TEXT, fRate DOUBLE, rControlType TEXT);
CREATE TABLE tbl_Zone (fPK TEXT PRIMARY KEY, fName TEXT, fZoneNumber INT, rRate TEXT, fObjectCode INT,
    fOPCTagName TEXT, fDeviceAddress TEXT, fInstanceNumber INT, fAttribute TEXT);
CREATE TABLE rel_Tenants_to_Zones (rTenant TEXT, rZone TEXT);
CREATE TABLE rel_Users_to_Zones (rUser TEXT, rZone TEXT);
CREATE TABLE rel_User_AlternateID (rUser TEXT, rAlternate TEXT);
CREATE TABLE rel_Zone_NetBilling (rLightsOnlyZone TEXT, rCombinedZone TEXT);
CREATE TABLE tbl_Holidays (fPK TEXT PRIMARY KEY, fHoliday DATETIME, fDescription TEXT);
CREATE TABLE tbl_WebSessions (fPK TEXT PRIMARY KEY, rUser TEXT, fCreatedDate DATETIME, fCreatedTime DATETIME,
    fLastActiveDate DATETIME, fLastActiveTime DATETIME);
CREATE TABLE tbl_Activity_Audit (fPK TEXT PRIMARY KEY, rUser TEXT, rZone TEXT, rSession TEXT,
    fCallStartTime DATETIME, fCallStartDate DATETIME, fCallEndTime DATETIME, fCallEndDate DATETIME, fCallingNumber TEXT,
    fStartTimeRequested DATETIME, fStartDateRequested DATETIME, fDurationRequested INT, fDurationMinutes INT);
CREATE TABLE tbl_Executed_Overrides (fPK TEXT PRIMARY KEY, rActivity TEXT, rZone TEXT, rRequestingUser TEXT,
    fStartTime DATETIME, fStartDate DATETIME, fEndTime DATETIME, fEndDate DATETIME, fTimeDuration INT, fDurationMinutes INT,
    fType INT, fExecuted INT, fCancelled INT, fCurtailed INT, fExecuteTryCount INT,
    fCallConfirmedDate DATETIME, fCallConfirmedTime DATETIME, fSchedulerExecuteDate DATETIME, fSchedulerExecuteTime DATETIME,
    fCurtailedDate DATETIME, fCurtailedTime DATETIME);
CREATE TABLE tbl_PasswordReset (fLogin TEXT, fSeconds INTEGER, fUsed BOOLEAN DEFAULT 0);
