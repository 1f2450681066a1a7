-- Schema of the basic-data module: the tables and columns that the pages and the DB functions
-- (lib/DB) name, and the menu rows that the pages opened from the menu read.
--
-- Menu rows (sysMenu.PK_MnuNo = the pages' MenuID):
--   1  FrmAccCode.aspx     mod=2                       every department's account codes
--   2  FrmAccCode.aspx     mod=1                       the user's department only
--   3  FrmDepBiz.aspx      strTableName=codDepBiz
--   4  FrmDepBiz.aspx      strTableName=codCtrlDepBiz
--   5  FrmOutlayCode.aspx  TableName=codOutlayCode
--   6  FrmPlanCode.aspx    TableName=codPlanCode
--
-- Dates are written as the text 'yyyy/MM/dd' (2024/01/05); years (codCodeVer, ...) are ROC years.

-- Departments (FrmDepCode).
CREATE TABLE codDepartName (
    dptCode         varchar(20)   NOT NULL,
    dptName         nvarchar(100) NULL,
    dptLevel        int           NULL,
    dptAliasNo      varchar(20)   NULL,
    dptAliasName    nvarchar(100) NULL,
    dptBgtFlag      varchar(1)    NULL,
    dptWorkFlag     varchar(1)    NULL,
    depCtrlAllFlag  varchar(1)    NULL,
    dptTeamFlag     varchar(1)    NULL,
    teaCode         varchar(20)   NULL,
    dptCreateDate   datetime      NULL,
    dptStopFlag     varchar(1)    NULL,
    dptStopDate     datetime      NULL,
    PRIMARY KEY (dptCode)
);

-- Teams (the team list of FrmDepCode; codDepartName.teaCode, basPhrase.teaCode).
CREATE TABLE codTeamName (
    teaCode         varchar(20)   NOT NULL,
    teaName         nvarchar(100) NULL,
    teaCreateDate   datetime      NULL,
    teaStopDate     datetime      NULL,
    PRIMARY KEY (teaCode)
);

-- Business units per year (FrmBizName).
CREATE TABLE codBizName (
    codCodeVer      int           NOT NULL,
    bizCode         varchar(20)   NOT NULL,
    bizName         nvarchar(100) NULL,
    bizAliasNo      varchar(20)   NULL,
    bizAliasName    nvarchar(100) NULL,
    bizCreateDate   datetime      NULL,
    bizStopFlag     varchar(1)    NULL,
    bizStopDate     datetime      NULL,
    PRIMARY KEY (codCodeVer, bizCode)
);

-- Department-business unit links per year (FrmDepBiz, strTableName=codDepBiz).
CREATE TABLE codDepBiz (
    codCodeVer      int           NOT NULL,
    dpzDepCode      varchar(20)   NOT NULL,
    dpzBizCode      varchar(20)   NOT NULL,
    dpzCreateDate   datetime      NULL,
    dpzStopFlag     varchar(1)    NULL,
    dpzStopDate     datetime      NULL,
    PRIMARY KEY (codCodeVer, dpzDepCode, dpzBizCode)
);

-- Controlled department-business unit links per year (FrmDepBiz, strTableName=codCtrlDepBiz).
CREATE TABLE codCtrlDepBiz (
    codCodeVer      int           NOT NULL,
    dpzDepCode      varchar(20)   NOT NULL,
    dpzBizCode      varchar(20)   NOT NULL,
    dpzCreateDate   datetime      NULL,
    dpzStopFlag     varchar(1)    NULL,
    dpzStopDate     datetime      NULL,
    PRIMARY KEY (codCodeVer, dpzDepCode, dpzBizCode)
);

-- Plan codes per year (FrmPlanCode).
CREATE TABLE codPlanCode (
    codCodeVer      int           NOT NULL,
    plnPlanCode     varchar(20)   NOT NULL,
    plnPlanName     nvarchar(200) NULL,
    plnLevel        int           NULL,
    plnLevelEnd     int           NULL,
    plnChildCnt     int           NULL,
    plnAliasNo      varchar(20)   NULL,
    plnAliasName    nvarchar(200) NULL,
    plnAliasNo1     varchar(20)   NULL,
    plnAliasNo2     varchar(20)   NULL,
    plnCodeSide     varchar(1)    NULL,
    plnAccKind      varchar(1)    NULL,
    plnCodeKind     varchar(1)    NULL,
    plnCodeType     varchar(1)    NULL,
    plnCodeFinal    varchar(1)    NULL,
    plnCheckNo      varchar(20)   NULL,
    plnAbateKind    varchar(1)    NULL,
    plnAbatedKind   varchar(1)    NULL,
    plnCategory     varchar(20)   NULL,
    plnCreateDate   datetime      NULL,
    plnStopFlag     varchar(1)    NULL,
    plnStopDate     datetime      NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode)
);

-- Outlay codes per year (FrmOutlayCode).
CREATE TABLE codOutlayCode (
    codCodeVer      int           NOT NULL,
    oulOutlayCode   varchar(20)   NOT NULL,
    oulOutlayName   nvarchar(200) NULL,
    oulLevel        int           NULL,
    oulLevelEnd     int           NULL,
    oulChildCnt     int           NULL,
    oulAliasNo      varchar(20)   NULL,
    oulAliasName    nvarchar(200) NULL,
    oulAccKind      varchar(1)    NULL,
    oulCodeKind     varchar(1)    NULL,
    oulCodeFinal    varchar(1)    NULL,
    oulMapPlanCode  varchar(1)    NULL,
    oulCheckNo      varchar(20)   NULL,
    oulCategory     varchar(20)   NULL,
    oulCreateDate   datetime      NULL,
    oulStopFlag     varchar(1)    NULL,
    oulStopDate     datetime      NULL,
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);

-- Plan categories (the category lists of FrmPlanCode and FrmOutlayCode).
CREATE TABLE codPlanCategory (
    plnCateCode     varchar(20)   NOT NULL,
    plnCateName     nvarchar(100) NULL,
    plnLevel        int           NULL,
    PRIMARY KEY (plnCateCode)
);

-- Account codes: the outlay codes of a department and plan, per year (FrmAccCode). One row per
-- outlay code; accOutlayCode '' is the row for "all", '-' the row for "no outlay code".
CREATE TABLE actAccCode (
    accCodeVer      int           NOT NULL,
    accDepCode      varchar(20)   NOT NULL,
    accPlanCode     varchar(20)   NOT NULL,
    accOutlayCode   varchar(20)   NOT NULL,
    accTeaCode      varchar(20)   NULL,
    accCreateDate   datetime      NULL,
    accStopFlag     varchar(1)    NULL,
    accStopDate     datetime      NULL,
    PRIMARY KEY (accCodeVer, accDepCode, accPlanCode, accOutlayCode)
);

-- Personal phrases (FrmPhraseList). Kinds: 0 the user, 1 the team, 2 everyone, 3 the department.
CREATE TABLE basPhrase (
    teaCode         varchar(20)   NOT NULL,
    usrNo           varchar(20)   NOT NULL,
    phaCode         varchar(20)   NOT NULL,
    phaData         nvarchar(1000) NULL,
    phaShareKind    varchar(1)    NULL,
    phaEditKind     varchar(1)    NULL,
    phaDelKind      varchar(1)    NULL,
    phaCreateDTime  datetime      NULL,
    phaCreateUser   nvarchar(50)  NULL,
    phaModifyDTime  datetime      NULL,
    phaModifyUser   nvarchar(50)  NULL,
    depCode         varchar(20)   NULL,
    PRIMARY KEY (teaCode, usrNo, phaCode)
);

-- Menu: each row carries the settings of a page opened from the menu (mnuMode, key=value pairs
-- joined by '&').
CREATE TABLE sysMenu (
    PK_MnuNo        int           NOT NULL,
    mnuUrl          varchar(100)  NULL,
    mnuMode         varchar(200)  NULL,
    PRIMARY KEY (PK_MnuNo)
);

-- Tables of other systems that the pages' delete checks read: a code is in use when a row names
-- it. The checks take the first column of a matching row as the sign of use, so that column is
-- never null.
CREATE TABLE bgtBudget (
    bgtOutlayYear   int           NOT NULL,
    bgtDepCode      varchar(20)   NULL,
    bgtPlanCode     varchar(20)   NULL,
    bgtOutlayCode   varchar(20)   NULL
);

CREATE TABLE actMain (
    acmMarkUnitNo   varchar(20)   NOT NULL,
    acmBgtUnitNo    varchar(20)   NULL,
    acmWorkUnitNo   varchar(20)   NULL
);

CREATE TABLE actPay (
    acpMarkUnitNo   varchar(20)   NOT NULL,
    acpBgtUnitNo    varchar(20)   NULL
);

CREATE TABLE actVisa (
    acvOutlayYear   int           NOT NULL,
    acvOutlayCode   varchar(20)   NULL
);

CREATE TABLE actPayVisa (
    acvOutlayYear   int           NOT NULL,
    acvPlanCode     varchar(20)   NULL,
    acvOutlayCode   varchar(20)   NULL
);

INSERT INTO sysMenu (PK_MnuNo, mnuUrl, mnuMode) VALUES (1, 'FrmAccCode.aspx', 'mod=2');
INSERT INTO sysMenu (PK_MnuNo, mnuUrl, mnuMode) VALUES (2, 'FrmAccCode.aspx', 'mod=1');
INSERT INTO sysMenu (PK_MnuNo, mnuUrl, mnuMode) VALUES (3, 'FrmDepBiz.aspx', 'strTableName=codDepBiz');
INSERT INTO sysMenu (PK_MnuNo, mnuUrl, mnuMode) VALUES (4, 'FrmDepBiz.aspx', 'strTableName=codCtrlDepBiz');
INSERT INTO sysMenu (PK_MnuNo, mnuUrl, mnuMode) VALUES (5, 'FrmOutlayCode.aspx', 'TableName=codOutlayCode');
INSERT INTO sysMenu (PK_MnuNo, mnuUrl, mnuMode) VALUES (6, 'FrmPlanCode.aspx', 'TableName=codPlanCode');
