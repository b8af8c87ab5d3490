-- The tables that the pages and their library members read. RptGroupWordNum is left out: the
-- pages create it when it is missing.
CREATE TABLE sysMenu (PK_MnuNo int NOT NULL PRIMARY KEY, mnuName nvarchar(50) NULL, mnuMode varchar(200) NULL);
CREATE TABLE codDepartment (depNo varchar(10) NOT NULL PRIMARY KEY, depName nvarchar(50) NOT NULL);
CREATE TABLE codPlanCode (codCodeVer smallint NOT NULL, plnPlanCode varchar(20) NOT NULL, plnPlanName nvarchar(100) NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode));
CREATE TABLE codOutlayCode (codCodeVer smallint NOT NULL, plnPlanCode varchar(20) NOT NULL, oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName nvarchar(100) NULL, PRIMARY KEY (codCodeVer, plnPlanCode, oulOutlayCode));
CREATE TABLE actMain (acmYear smallint NOT NULL, acmNo int NOT NULL, acmWordNum varchar(10) NULL, acmTopWordNum varchar(10) NULL,
    acmSourWordNum varchar(10) NULL, acmKidNum varchar(10) NULL, acmBgtUnitNo varchar(10) NULL, acmWorkUnitNo varchar(10) NULL,
    acmMemo nvarchar(255) NULL, PRIMARY KEY (acmYear, acmNo));
CREATE TABLE actMain1 (acmYear smallint NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmBgtUnitNo varchar(10) NULL,
    acmWorkUnitNo varchar(10) NULL, acmMemo nvarchar(255) NULL, PRIMARY KEY (acmYear, acmNo, acmNo1));
CREATE TABLE actPay (acmYear smallint NOT NULL, acmNo int NOT NULL, acmNo1 int NULL, acpPayYear smallint NULL, acpPayNo int NOT NULL,
    acpPayName nvarchar(100) NULL, acpBgtUnitNo varchar(10) NULL, acpMemo nvarchar(255) NULL,
    UNIQUE (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo));
CREATE TABLE actPay1 (acmYear smallint NOT NULL, acmNo int NOT NULL, acpPayNo int NOT NULL, acpPayNo1 int NOT NULL,
    acpMemo nvarchar(255) NULL, PRIMARY KEY (acmYear, acmNo, acpPayNo, acpPayNo1));
CREATE TABLE actPayVisa (acmYear smallint NOT NULL, acmNo int NOT NULL, acmNoPrv int NULL, acvNo int NOT NULL, acmNo1 int NOT NULL,
    acvNo1 int NOT NULL, acmNo2 int NOT NULL, acvNo2 int NOT NULL, acpPayYear smallint NOT NULL, acpPayNo int NOT NULL,
    acvSubNo int NOT NULL, acvOutlayYear smallint NULL, acvPlanCode varchar(20) NULL, acvOutlayCode varchar(20) NULL,
    acvMoney money NULL, acvAdjustMoney money NULL, acvExchNo varchar(20) NULL, acvDate datetime NULL, acvMemo nvarchar(255) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo));
CREATE TABLE actPayVisa1 (acmYear smallint NOT NULL, acmNo int NOT NULL, acmNoPrv int NULL, acvNo int NOT NULL, acmNo1 int NOT NULL,
    acvNo1 int NOT NULL, acmNo2 int NOT NULL, acvNo2 int NOT NULL, acpPayYear smallint NOT NULL, acpPayNo int NOT NULL,
    acvSubNo int NOT NULL, acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL, acvOutlayYear smallint NULL, acvPlanCode varchar(20) NULL,
    acvOutlayCode varchar(20) NULL, acvMoney money NULL, acvAdjustMoney money NULL, acvExchNo varchar(20) NULL,
    acvMemo nvarchar(255) NULL, PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo,
    acpPayNo1, acvSubNo1));
CREATE TABLE Report6 (acmYear smallint NOT NULL, acmNo int NOT NULL, acmNoPrv int NULL, acvNo int NOT NULL, acmNo1 int NOT NULL,
    acvNo1 int NOT NULL, acmNo2 int NOT NULL, acvNo2 int NOT NULL, acpPayYear smallint NOT NULL, acpPayNo int NOT NULL,
    acvSubNo int NOT NULL, acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL, gov_y varchar(1) NULL, gov_n varchar(1) NULL,
    report_y varchar(1) NULL, report_n varchar(1) NULL, proc_s varchar(1) NULL, proc_p varchar(1) NULL, proc_o varchar(1) NULL,
    check_y varchar(1) NULL, check_n varchar(1) NULL, acmMemo nvarchar(255) NULL);
CREATE TABLE Report7 (acmYear smallint NOT NULL, acmNo int NOT NULL, acmNoPrv int NULL, acvNo int NOT NULL, acmNo1 int NOT NULL,
    acvNo1 int NOT NULL, acmNo2 int NOT NULL, acvNo2 int NOT NULL, acpPayYear smallint NOT NULL, acpPayNo int NOT NULL,
    acvSubNo int NOT NULL, acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL, subsidy_y varchar(1) NULL, subsidy_n varchar(1) NULL,
    finish_y varchar(1) NULL, finish_n varchar(1) NULL, bgt_y varchar(1) NULL, bgt_n varchar(1) NULL, check_y varchar(1) NULL,
    check_n varchar(1) NULL, acmMemo nvarchar(255) NULL);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (1801, N'報表六、七明細清單', ''), (1802, N'報表六、七明細維護', '');
