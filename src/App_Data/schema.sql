-- Tables and columns that this project's SQL reads and writes (SQL Server DDL).
-- Inspect flags are integers: the code writes '1' and '0'.
-- Date columns are datetime: compare them with datetime values or parameters, not with IsNull(col, '').

CREATE TABLE basBaseData (
    sysOrgName nvarchar(100) NOT NULL
);

CREATE TABLE codDepartName (
    dptCode varchar(10) NOT NULL PRIMARY KEY,
    dptName nvarchar(50) NULL
);

CREATE TABLE codTeam (
    teamNo varchar(10) NOT NULL PRIMARY KEY,
    teamName nvarchar(50) NULL
);

CREATE TABLE codAccKindName (
    accKind varchar(2) NOT NULL PRIMARY KEY,
    accKindName nvarchar(50) NULL
);

CREATE TABLE codPlanCode (
    codCodeVer int NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    plnPlanName nvarchar(100) NULL,
    plnLevel int NULL,
    plnCreateDate datetime NULL,
    plnStopFlag varchar(1) NULL,
    plnStopDate datetime NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode)
);

CREATE TABLE codOutlayCode (
    codCodeVer int NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName nvarchar(100) NULL,
    oulLevel int NULL,
    oulCreateDate datetime NULL,
    oulStopFlag varchar(1) NULL,
    oulStopDate datetime NULL,
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);

CREATE TABLE sysMenu (
    PK_MnuNo varchar(20) NOT NULL PRIMARY KEY,
    mnuName nvarchar(100) NULL,
    mnuUrl nvarchar(200) NULL,
    mnuMode nvarchar(200) NULL
);

CREATE TABLE actMain (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmWordNum varchar(20) NULL,
    acmTopWordNum varchar(20) NULL,
    acmSourWordNum varchar(20) NULL,
    acmMarkDate datetime NULL,
    acmMonth int NULL,
    acmDay int NULL,
    acmMoney money NULL,
    acmPayName nvarchar(100) NULL,
    acmMemo nvarchar(500) NULL,
    acmWorkUserNo varchar(10) NULL,
    acmWorkUnitNo varchar(10) NULL,
    acmBgtUnitNo varchar(10) NULL,
    acmKidNum int NULL,
    acmBgtKind varchar(1) NULL,
    PRIMARY KEY (acmYear, acmNo)
);

CREATE TABLE actMain1 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmMarkDate datetime NULL,
    acmMonth int NULL,
    acmDay int NULL,
    acmMoney money NULL,
    acmPayName nvarchar(100) NULL,
    acmMemo nvarchar(500) NULL,
    acmWorkUserNo varchar(10) NULL,
    acmWorkUnitNo varchar(10) NULL,
    acmBgtUnitNo varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);

CREATE TABLE actMain2 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acmMonth int NULL,
    acmDay int NULL,
    acmPayName nvarchar(100) NULL,
    acmMemo nvarchar(500) NULL,
    acmMarkUnitNo varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2)
);

CREATE TABLE actVisa (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acvOutlayYear int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(2) NULL,
    acvBizCode varchar(20) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvMemo nvarchar(500) NULL,
    inspect int NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo)
);

CREATE TABLE actVisa1 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNoPrv int NULL,
    acvOutlayYear int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(2) NULL,
    acvBizCode varchar(20) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvMemo nvarchar(500) NULL,
    inspect int NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1)
);

CREATE TABLE actVisa2 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acmNoPrv int NULL,
    acvOutlayYear int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(2) NULL,
    acvBizCode varchar(20) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvMemo nvarchar(500) NULL,
    inspect int NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2)
);

CREATE TABLE actPay (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acmNo1 int NULL,
    acpPayMonth int NULL,
    acpPayDay int NULL,
    acpPayName nvarchar(100) NULL,
    acpMemo nvarchar(500) NULL,
    acpBgtUnitNo varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo)
);

CREATE TABLE actPay1 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acpPayNo1 int NOT NULL,
    acpPayYear1 int NULL,
    acpPayMonth int NULL,
    acpPayDay int NULL,
    acpMarkDate datetime NULL,
    acpMemo nvarchar(500) NULL,
    acpMarkUnitNo varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1)
);

CREATE TABLE actPayVisa (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acvSubNo int NOT NULL,
    acmNoPrv int NULL,
    acvOutlayYear int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(2) NULL,
    acvBizCode varchar(20) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvMemo nvarchar(500) NULL,
    acvExchNo varchar(20) NULL,
    inspect int NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
);

CREATE TABLE actPayVisa1 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acvSubNo int NOT NULL,
    acpPayNo1 int NOT NULL,
    acvSubNo1 int NOT NULL,
    acmNoPrv int NULL,
    acvOutlayYear int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(2) NULL,
    acvBizCode varchar(20) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvMemo nvarchar(500) NULL,
    acvExchNo varchar(20) NULL,
    inspect int NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
);

CREATE TABLE RptDtl08 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acvSubNo int NOT NULL,
    acpPayNo1 int NOT NULL,
    acvSubNo1 int NOT NULL,
    inspect int NULL
);

CREATE TABLE Report8 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acvSubNo int NOT NULL,
    acpPayNo1 int NOT NULL,
    acvSubNo1 int NOT NULL,
    acmNoPrv int NULL,
    acmMemo nvarchar(1000) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);
