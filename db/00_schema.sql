-- Tables and views of the data layers (DBCommon, DBBase), in SQL Server's words.
-- Loaded by the SQL Server stand-in (stubs/SqlServer) with every db/*.sql, in name order;
-- statements end with ; (or stand between GO lines).

-- Key generator: next value per site and key column (IDGenerator, AppDB.DoWithTIDF).
CREATE TABLE TIDF (
    IDF_SITE varchar(10) NOT NULL,
    IDF_COL varchar(50) NOT NULL,
    IDF_TABLE varchar(50) NULL,
    IDF_PREFIX varchar(10) NULL,
    IDF_SUFFIX varchar(10) NULL,
    IDF_LENGTH int NOT NULL DEFAULT 4,
    IDF_VALUE int NOT NULL DEFAULT 0,
    IDF_STEP int NOT NULL DEFAULT 1,
    CONSTRAINT PK_TIDF PRIMARY KEY (IDF_SITE, IDF_COL)
);

-- Data dictionary: keys, business keys, special columns and references per table (DalBase).
-- DM_COL_TYPE: S string, I/N/B number, D date. DM_ESPECIAL_COL: AC active flag, CU creator,
-- LU last updater, LD last update date, OD.. read-only date, HS accounting system.
CREATE TABLE TDM (
    DM_TABLE varchar(50) NOT NULL,
    DM_COL varchar(50) NOT NULL,
    DM_COL_NAME nvarchar(100) NULL,
    DM_COL_TYPE varchar(2) NULL,
    DM_KEY int NOT NULL DEFAULT 0,
    DM_BUSINESS_KEY int NOT NULL DEFAULT 0,
    DM_ESPECIAL_COL varchar(10) NULL,
    DM_CITATION_TABLE varchar(50) NULL,
    DM_CITATION_COL varchar(50) NULL,
    DM_DATATIME datetime NULL,
    CONSTRAINT PK_TDM PRIMARY KEY (DM_TABLE, DM_COL)
);

-- Audit log of adds, updates and deletes (DBBase DalBase.WriteSysLog).
CREATE TABLE TSYS_LOG (
    SYS_LOG_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SYS_LOG_SITE varchar(10) NULL,
    SYS_LOG_TABLE varchar(50) NULL,
    SYS_LOG_USER varchar(20) NULL,
    SYS_LOG_ACTION varchar(20) NULL,
    SYS_LOG_CONTENT ntext NULL,
    SYS_LOG_DATE datetime NULL DEFAULT (getdate())
);

-- Log-on and log-off log (DBBase DalBase.WriteSysLog_LogOnOff).
CREATE TABLE TSYS_LOG_ONOFF (
    SYSL_ONOFF_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SYSL_ONOFF_SITE varchar(10) NULL,
    SYSL_ONOFF_USER varchar(20) NULL,
    SYSL_ONOFF_ACTION varchar(20) NULL,
    SYSL_ONOFF_DATE datetime NULL DEFAULT (getdate())
);

-- Accounting (HS) systems a user may see.
CREATE TABLE TUSER_HSS (
    USER_ID varchar(20) NOT NULL,
    HSS_ID varchar(20) NOT NULL,
    CONSTRAINT PK_TUSER_HSS PRIMARY KEY (USER_ID, HSS_ID)
);

CREATE VIEW VUSER_HSS AS
SELECT USER_ID, HSS_ID FROM TUSER_HSS;

-- Screen texts per language (DalBase.getUIFieldTable).
CREATE TABLE TUI_LANG (
    UIL_SID varchar(50) NOT NULL,
    UIL_LANG varchar(10) NOT NULL,
    UIL_DESC nvarchar(200) NULL,
    CONSTRAINT PK_TUI_LANG PRIMARY KEY (UIL_SID, UIL_LANG)
);
