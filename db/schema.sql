-- Schema of the budget-execution report module (T-SQL for SQL Server).
-- Tables and columns are those the SQL in src/ and lib/ names; no business data ships here,
-- only the menu entries the pages check (sysMenu) and basBaseData's single row.
-- Years are ROC years (Gregorian - 1911). Key parts that a row does not use hold 0, not NULL.
-- Loading the file again changes nothing: each object is created only when missing.

-- Document header (動支/簽證 main record)
IF OBJECT_ID('actMain') IS NULL
CREATE TABLE actMain (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmWordNum varchar(10) NULL,
    acmTopWordNum varchar(10) NULL,
    acmSourWordNum varchar(10) NULL,
    acmMonth smallint NULL,
    acmDay smallint NULL,
    acmMarkDate datetime NULL,
    acmPayName nvarchar(200) NULL,
    acmMemo nvarchar(1000) NULL,
    acmBgtUnitNo varchar(10) NULL,
    acmWorkUnitNo varchar(10) NULL,
    acmWorkUserNo varchar(20) NULL,
    acmBgtYear smallint NULL,
    acmBgtKind varchar(1) NULL,
    acmSubsidyCode varchar(10) NULL,
    acmKidNum varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo)
)
GO

-- Re-sign layer
IF OBJECT_ID('actMain1') IS NULL
CREATE TABLE actMain1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 smallint NOT NULL,
    acmMonth smallint NULL,
    acmDay smallint NULL,
    acmMarkDate datetime NULL,
    acmPayName nvarchar(200) NULL,
    acmMemo nvarchar(1000) NULL,
    acmBgtUnitNo varchar(10) NULL,
    acmWorkUnitNo varchar(10) NULL,
    acmWorkUserNo varchar(20) NULL,
    acmSubsidyCode varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
)
GO

-- Award layer
IF OBJECT_ID('actMain2') IS NULL
CREATE TABLE actMain2 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acmPayName nvarchar(200) NULL,
    acmMemo nvarchar(1000) NULL,
    acmProdCaseVDate datetime NULL,
    acmProdCaseEDate datetime NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2)
)
GO

-- Procurement kind
IF OBJECT_ID('actMainProd') IS NULL
CREATE TABLE actMainProd (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 smallint NOT NULL,
    acmProdCaseKind varchar(1) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
)
GO

-- Pay header
IF OBJECT_ID('actPay') IS NULL
CREATE TABLE actPay (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acmNo1 smallint NULL,
    acpPayMonth smallint NULL,
    acpPayDay smallint NULL,
    acpPayName nvarchar(200) NULL,
    acpMemo nvarchar(1000) NULL,
    acpMarkDate datetime NULL,
    acpPassDate datetime NULL,
    acmDate datetime NULL,
    acpPassFlag varchar(1) NULL,
    acpBgtUnitNo varchar(10) NULL,
    acpMarkUnitNo varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo)
)
GO

-- Secondary pay header
IF OBJECT_ID('actPay1') IS NULL
CREATE TABLE actPay1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acpPayNo1 smallint NOT NULL,
    acpPayYear1 smallint NULL,
    acpPayMonth smallint NULL,
    acpPayDay smallint NULL,
    acpMemo nvarchar(1000) NULL,
    acpMarkDate datetime NULL,
    acpPassDate datetime NULL,
    acmDate datetime NULL,
    acpPassFlag varchar(1) NULL,
    acpMarkUnitNo varchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1)
)
GO

-- Visa lines
IF OBJECT_ID('actVisa') IS NULL
CREATE TABLE actVisa (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNoPrv int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(10) NULL,
    acvBizCode varchar(10) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvMemo nvarchar(1000) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo)
)
GO

IF OBJECT_ID('actVisa1') IS NULL
CREATE TABLE actVisa1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNoPrv int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(10) NULL,
    acvBizCode varchar(10) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvMemo nvarchar(1000) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1)
)
GO

-- acmNo1 = 0 and acvNo1 = 0 mark a row that hangs directly off actVisa
IF OBJECT_ID('actVisa2') IS NULL
CREATE TABLE actVisa2 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acvNo2 smallint NOT NULL,
    acmNoPrv int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(10) NULL,
    acvBizCode varchar(10) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvMemo nvarchar(1000) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2)
)
GO

-- Pay lines
IF OBJECT_ID('actPayVisa') IS NULL
CREATE TABLE actPayVisa (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acvNo2 smallint NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acvSubNo smallint NOT NULL,
    acmNoPrv int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(10) NULL,
    acvBizCode varchar(10) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvPassMoney money NULL,
    acvMemo nvarchar(1000) NULL,
    acvExchNo varchar(20) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
)
GO

-- Secondary pay lines
IF OBJECT_ID('actPayVisa1') IS NULL
CREATE TABLE actPayVisa1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acvNo2 smallint NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acvSubNo smallint NOT NULL,
    acpPayNo1 smallint NOT NULL,
    acvSubNo1 smallint NOT NULL,
    acmNoPrv int NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvOutlayCode varchar(20) NULL,
    acvBgtSourceCode varchar(10) NULL,
    acvAccKind varchar(10) NULL,
    acvBizCode varchar(10) NULL,
    acvPrePayFlag varchar(1) NULL,
    acvMoney money NULL,
    acvAdjustMoney money NULL,
    acvPassMoney money NULL,
    acvMemo nvarchar(1000) NULL,
    acvExchNo varchar(20) NULL,
    acvExchNo1 varchar(20) NULL,
    acvRePayNo varchar(20) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
)
GO

-- GBA copy of the pay lines
IF OBJECT_ID('actPayVisaGBA') IS NULL
CREATE TABLE actPayVisaGBA (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acvNo2 smallint NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acvSubNo smallint NOT NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvOutlayCode varchar(20) NULL,
    acvPrePayFlag varchar(1) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
)
GO

-- Plan codes, one tree per code version (ROC year)
IF OBJECT_ID('codPlanCode') IS NULL
CREATE TABLE codPlanCode (
    codCodeVer smallint NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    plnPlanName nvarchar(100) NULL,
    plnLevel smallint NULL,
    plnLevelEnd smallint NULL,
    plnAliasNo1 nvarchar(20) NULL,
    plnCreateDate datetime NULL,
    plnStopDate datetime NULL,
    plnStopFlag varchar(1) NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode)
)
GO

-- Outlay codes, one tree per code version
IF OBJECT_ID('codOutlayCode') IS NULL
CREATE TABLE codOutlayCode (
    codCodeVer smallint NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName nvarchar(100) NULL,
    oulLevel smallint NULL,
    oulCreateDate datetime NULL,
    oulStopDate datetime NULL,
    oulStopFlag varchar(1) NULL,
    PRIMARY KEY (codCodeVer, oulOutlayCode)
)
GO

-- Departments
IF OBJECT_ID('codDepartName') IS NULL
CREATE TABLE codDepartName (
    dptCode varchar(10) NOT NULL,
    dptName nvarchar(100) NULL,
    PRIMARY KEY (dptCode)
)
GO

-- Account kinds
IF OBJECT_ID('codAccKindName') IS NULL
CREATE TABLE codAccKindName (
    accKind varchar(10) NOT NULL,
    accKindName nvarchar(100) NULL,
    PRIMARY KEY (accKind)
)
GO

-- Budget sources
IF OBJECT_ID('codBgtOrigin') IS NULL
CREATE TABLE codBgtOrigin (
    orgCode varchar(10) NOT NULL,
    orgName nvarchar(100) NULL,
    PRIMARY KEY (orgCode)
)
GO

-- Businesses, per code version
IF OBJECT_ID('codBizName') IS NULL
CREATE TABLE codBizName (
    codCodeVer smallint NOT NULL,
    BizCode varchar(10) NOT NULL,
    BizName nvarchar(100) NULL,
    PRIMARY KEY (codCodeVer, BizCode)
)
GO

-- Businesses a department controls, per code version (GetCtrlDepBizDT)
IF OBJECT_ID('codDepBiz') IS NULL
CREATE TABLE codDepBiz (
    codCodeVer smallint NOT NULL,
    dpzDptCode varchar(10) NOT NULL,
    dpzBizCode varchar(10) NOT NULL,
    PRIMARY KEY (codCodeVer, dpzDptCode, dpzBizCode)
)
GO

-- Budget amounts (ReportFun.GetBudgetVal sums bgtMoney); several rows may share a combination
IF OBJECT_ID('actBudget') IS NULL
CREATE TABLE actBudget (
    bgtYear smallint NOT NULL,
    bgtOutlayYear smallint NULL,
    bgtPlanCode varchar(20) NULL,
    bgtOutlayCode varchar(20) NULL,
    bgtBgtSourceCode varchar(10) NULL,
    bgtAccKind varchar(10) NULL,
    bgtBgtUnitNo varchar(10) NULL,
    bgtWorkUnitNo varchar(10) NULL,
    bgtBizCode varchar(10) NULL,
    bgtDate datetime NULL,
    bgtMoney money NULL
)
GO

-- Subsidy categories
IF OBJECT_ID('codSubsidyCatName') IS NULL
CREATE TABLE codSubsidyCatName (
    codCodeVer smallint NOT NULL,
    SubCatCode varchar(10) NOT NULL,
    SubCatName nvarchar(100) NULL,
    SubCatLevel smallint NULL,
    PRIMARY KEY (codCodeVer, SubCatCode)
)
GO

-- Subsidy category -> outlay code
IF OBJECT_ID('codSubsidyOutlay') IS NULL
CREATE TABLE codSubsidyOutlay (
    codCodeVer smallint NOT NULL,
    SubCatCode varchar(10) NOT NULL,
    OutlayCode varchar(20) NOT NULL,
    PRIMARY KEY (codCodeVer, SubCatCode, OutlayCode)
)
GO

-- Report foot memo per year and report ('06', '07')
IF OBJECT_ID('codReportMemo') IS NULL
CREATE TABLE codReportMemo (
    RptYear smallint NOT NULL,
    RptCode varchar(2) NOT NULL,
    RptMemo nvarchar(2000) NULL,
    PRIMARY KEY (RptYear, RptCode)
)
GO

-- Group word numbers. FrmListRptDtl and WebForm1 create this table on first use, but the
-- Report06/Report07 queries (FrmPrint1) join it too, so it is created here with the same shape.
IF OBJECT_ID('RptGroupWordNum') IS NULL
CREATE TABLE RptGroupWordNum (
    acmYear smallint NOT NULL,
    grpWordNum varchar(10) NOT NULL,
    acmWordNum varchar(10) NOT NULL,
    PRIMARY KEY (acmYear, grpWordNum, acmWordNum)
)
GO

-- Report 6 annotations: 12-part key, unused parts hold 0
IF OBJECT_ID('Report6') IS NULL
CREATE TABLE Report6 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acvNo2 smallint NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acvSubNo smallint NOT NULL,
    acpPayNo1 smallint NOT NULL,
    acvSubNo1 smallint NOT NULL,
    acmNoPrv int NULL,
    PayName nvarchar(200) NULL,
    acmMemo nvarchar(1000) NULL,
    V2Money money NULL,
    ContractDate datetime NULL,
    ContractBDate datetime NULL,
    ContractEDate varchar(20) NULL,
    PlanName nvarchar(100) NULL,
    AcpPayMoney money NULL,
    VisaMoney money NULL,
    ReserveMoney money NULL,
    TotalMoney money NULL,
    gov_y nvarchar(100) NULL,
    gov_n nvarchar(100) NULL,
    auth_a nvarchar(100) NULL,
    auth_s nvarchar(100) NULL,
    auth_o nvarchar(100) NULL,
    report_y nvarchar(100) NULL,
    report_n nvarchar(100) NULL,
    judge_y nvarchar(100) NULL,
    judge_n nvarchar(100) NULL,
    proc_s nvarchar(100) NULL,
    proc_p nvarchar(100) NULL,
    proc_o nvarchar(100) NULL,
    check_y nvarchar(100) NULL,
    check_n nvarchar(100) NULL,
    memo1 nvarchar(200) NULL,
    CreateUser varchar(20) NULL,
    LoginUser varchar(20) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
)
GO

-- Report 7 annotations: same key as Report6
IF OBJECT_ID('Report7') IS NULL
CREATE TABLE Report7 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acvNo2 smallint NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acvSubNo smallint NOT NULL,
    acpPayNo1 smallint NOT NULL,
    acvSubNo1 smallint NOT NULL,
    acmNoPrv int NULL,
    OulName nvarchar(100) NULL,
    acmMemo nvarchar(1000) NULL,
    PlanName nvarchar(100) NULL,
    subsidy_y nvarchar(100) NULL,
    subsidy_n nvarchar(100) NULL,
    PayMoney money NULL,
    KeepMoney money NULL,
    TotalMoney money NULL,
    finish_y nvarchar(100) NULL,
    finish_n nvarchar(100) NULL,
    bgt_y nvarchar(100) NULL,
    bgt_n nvarchar(100) NULL,
    unfinishmemo nvarchar(200) NULL,
    ReturnMoney money NULL,
    markdate datetime NULL,
    check_y nvarchar(100) NULL,
    check_n nvarchar(100) NULL,
    Memo1 nvarchar(200) NULL,
    subsidykind varchar(1) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
)
GO

-- System settings: a single row, updated without a WHERE clause
IF OBJECT_ID('basBaseData') IS NULL
CREATE TABLE basBaseData (
    sysCloseDate datetime NULL
)
GO

IF NOT EXISTS (SELECT * FROM basBaseData)
INSERT INTO basBaseData (sysCloseDate) VALUES (NULL)
GO

-- Menu: ?MenuID= is PK_MnuNo; mnuMode is a key=value&... list read by the page
IF OBJECT_ID('sysMenu') IS NULL
CREATE TABLE sysMenu (
    PK_MnuNo int NOT NULL PRIMARY KEY,
    mnuName nvarchar(50) NULL,
    mnuUrl varchar(100) NULL,
    mnuMode varchar(200) NULL
)
GO

-- Menu entries the pages check. (一) pages use this module's report code (FrmPrint02),
-- (二) pages the shared library's (FrmNoExchNo).
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 101)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (101, N'電子政府付款實付及暫付數月報表(GBC)(一)', 'FrmPrint02.aspx', 'rptflag=Report31-1')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 102)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (102, N'電子政府付款實付及暫付數月報表(GBA)(一)', 'FrmPrint02.aspx', 'rptflag=Report31-2')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 103)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (103, N'未開傳票明細表(一)', 'FrmPrint02.aspx', 'rptflag=Report32')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 104)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (104, N'明細帳(一)', 'FrmPrint02.aspx', 'rptflag=Report33')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 105)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (105, N'簽證餘額表(一)', 'FrmPrint02.aspx', 'rptflag=Report34')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 111)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (111, N'電子政府付款實付及暫付數月報表(GBC)(二)', 'FrmNoExchNo.aspx', 'rptflag=Report31-1')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 112)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (112, N'電子政府付款實付及暫付數月報表(GBA)(二)', 'FrmNoExchNo.aspx', 'rptflag=Report31-2')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 113)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (113, N'未開傳票明細表(二)', 'FrmNoExchNo.aspx', 'rptflag=Report32')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 114)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (114, N'明細帳(二)', 'FrmNoExchNo.aspx', 'rptflag=Report33')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 115)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (115, N'簽證餘額表(二)', 'FrmNoExchNo.aspx', 'rptflag=Report34')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 121)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (121, N'委託辦理計畫（事項）經費報告表', 'FrmPrint1.aspx', 'RptFlag=6')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 122)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (122, N'補、捐（獎）助其他政府機關或團體私人經費報告表', 'FrmPrint1.aspx', 'RptFlag=7')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 131)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (131, N'經費報告表明細及併號', 'FrmListRptDtl.aspx', '')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 132)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (132, N'經費報告表明細及併號(舊版)', 'WebForm1.aspx', '')
GO
-- Pages that read no MenuID, listed so that the start page links to them.
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 141)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (141, N'資料鎖定日期', 'FrmLockData.aspx', '')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 142)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (142, N'報表附註說明維護', 'FrmRptMemo.aspx', '')
GO
IF NOT EXISTS (SELECT * FROM sysMenu WHERE PK_MnuNo = 143)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES (143, N'獎補助類別與用途別設定', 'FrmSubOul.aspx', '')
GO
