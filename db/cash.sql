-- Database of the cash module (SQL Server). Loaded at start by stubs/SqlServer.
-- Cash tables, the payment-module tables lib reads, people, units, menus and the
-- accounting-system voucher tables. Only the module's own menu rows are seeded.

-- ===== cash module =====

-- Cash-in (transfer-in) records; csmYear/csmNo = the return batch (cashMain1), 0/0 for an opening allotment.
CREATE TABLE cashIn (
  cinYear smallint NOT NULL,
  cinNo int NOT NULL,
  csmYear smallint NOT NULL DEFAULT 0,
  csmNo int NOT NULL DEFAULT 0,
  cinDate datetime NULL,
  cinMoney money NOT NULL DEFAULT 0,
  cinMemo nvarchar(200) NULL,
  csCode varchar(10) NULL,
  cinCreateUser nvarchar(50) NULL,
  cinCreateDate datetime NULL,
  cinUpdateUser nvarchar(50) NULL,
  cinUpdateDate datetime NULL,
  PRIMARY KEY (cinYear, cinNo)
);

-- Draw records (FrmCashReceive).
CREATE TABLE cashMain (
  csmYear smallint NOT NULL,
  csmNo int NOT NULL,
  csmKind varchar(2) NULL,
  csmSDate datetime NULL,
  csmEDate datetime NULL,
  csmMemo nvarchar(200) NULL,
  csmCnt int NOT NULL DEFAULT 0,
  csmMoney money NOT NULL DEFAULT 0,
  csCode varchar(10) NULL,
  crCode varchar(10) NULL,
  csmPassFlag char(1) NULL DEFAULT '0',
  csmCreateUser nvarchar(50) NULL,
  csmCreateDate datetime NULL,
  csmUpdateUser nvarchar(50) NULL,
  csmUpdateDate datetime NULL,
  PRIMARY KEY (csmYear, csmNo)
);

-- Lines of a draw: one payment line (actPayVisa key) each.
CREATE TABLE cashDtl (
  csmYear smallint NOT NULL,
  csmNo int NOT NULL,
  acmYear smallint NOT NULL,
  acmNo int NOT NULL,
  acvNo int NOT NULL,
  acmNo1 int NOT NULL DEFAULT 0,
  acvNo1 int NOT NULL DEFAULT 0,
  acmNo2 int NOT NULL DEFAULT 0,
  acvNo2 int NOT NULL DEFAULT 0,
  acpPayYear smallint NOT NULL,
  acpPayNo int NOT NULL,
  acvSubNo int NOT NULL DEFAULT 0,
  acmNoPrv int NOT NULL DEFAULT 0,
  PRIMARY KEY (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
);

-- Return (reimbursement) batches (FrmCashReturn, FrmCashVerifyList, FrmCashIn).
CREATE TABLE cashMain1 (
  csmYear smallint NOT NULL,
  csmNo int NOT NULL,
  csmKind varchar(2) NULL,
  csmSDate datetime NULL,
  csmEDate datetime NULL,
  csmADate datetime NULL,
  csmBatchNo varchar(20) NULL,
  csmMemo nvarchar(200) NULL,
  csmCnt int NOT NULL DEFAULT 0,
  csmMoney money NOT NULL DEFAULT 0,
  csmPassCnt int NOT NULL DEFAULT 0,
  csmPassMoney money NOT NULL DEFAULT 0,
  csCode varchar(10) NULL,
  crCode varchar(10) NULL,
  csmPassFlag char(1) NULL DEFAULT '0',
  csmPassDate datetime NULL,
  csmPassTime datetime NULL,
  csmPassUser nvarchar(50) NULL,
  csmUnitPassFlag char(1) NULL DEFAULT '0',
  csmUnitPassDate datetime NULL,
  csmUnitPassTime datetime NULL,
  csmUnitPassUser nvarchar(50) NULL,
  csmVisaNo varchar(20) NULL,
  csmCreateUser nvarchar(50) NULL,
  csmCreateDate datetime NULL,
  csmUpdateUser nvarchar(50) NULL,
  csmUpdateDate datetime NULL,
  PRIMARY KEY (csmYear, csmNo)
);

-- Lines of a return batch; csmOrderFlag holds the line's detail number (FK_DetailNo).
CREATE TABLE cashDtl1 (
  csmYear smallint NOT NULL,
  csmNo int NOT NULL,
  acmYear smallint NOT NULL,
  acmNo int NOT NULL,
  acvNo int NOT NULL,
  acmNo1 int NOT NULL DEFAULT 0,
  acvNo1 int NOT NULL DEFAULT 0,
  acmNo2 int NOT NULL DEFAULT 0,
  acvNo2 int NOT NULL DEFAULT 0,
  acpPayYear smallint NOT NULL,
  acpPayNo int NOT NULL,
  acvSubNo int NOT NULL DEFAULT 0,
  acpPayNo1 int NOT NULL DEFAULT 0,
  acvSubNo1 int NOT NULL DEFAULT 0,
  acmNoPrv int NOT NULL DEFAULT 0,
  csmOrderFlag int NULL,
  csmPassFlag char(1) NULL DEFAULT '0',
  csmPassDate datetime NULL,
  csmUnitPassFlag char(1) NULL DEFAULT '0',
  csmUnitPassDate datetime NULL,
  csmReturnFlag char(1) NULL DEFAULT '0',
  csmRejectCause nvarchar(200) NULL,
  csmVisaNo varchar(20) NULL,
  csmUnitVisaNo varchar(20) NULL,
  PRIMARY KEY (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
);

-- Categories (cash sorts); csKind NULL = used by every kind.
CREATE TABLE cashSort (
  csCode varchar(10) NOT NULL,
  csName nvarchar(50) NOT NULL,
  csKind varchar(2) NULL,
  PRIMARY KEY (csCode)
);

-- Rosters (accounts).
CREATE TABLE cashRoster (
  crCode varchar(10) NOT NULL,
  crName nvarchar(50) NOT NULL,
  PRIMARY KEY (crCode)
);

-- Kind users: who (user name) keeps which categories and rosters of a kind (a user may have several rows).
CREATE TABLE cashKindUser (
  cskKind varchar(2) NOT NULL,
  cskUser nvarchar(50) NOT NULL,
  csCode varchar(10) NOT NULL DEFAULT '',
  crCode varchar(10) NOT NULL DEFAULT '',
  cskStatus char(1) NULL DEFAULT '0',
  cskUnitPassFlag char(1) NULL DEFAULT '0',
  PRIMARY KEY (cskKind, cskUser, csCode, crCode)
);

-- Units a kind user may see (csuUnit = dptCode).
CREATE TABLE cashKindUnit (
  cskKind varchar(2) NOT NULL,
  csuUser nvarchar(50) NOT NULL,
  csuUnit varchar(10) NOT NULL,
  PRIMARY KEY (cskKind, csuUser, csuUnit)
);

-- Users (cupPassUser) who may pass the batches of a kind user (cskUser).
CREATE TABLE cashKindUserPass (
  cskKind varchar(2) NOT NULL,
  cskUser nvarchar(50) NOT NULL,
  cupPassUser nvarchar(50) NOT NULL,
  PRIMARY KEY (cskKind, cskUser, cupPassUser)
);

-- Order (document) numbers; cnPhase 0 draw, 1 return batch, 2 cash-in; cnNo = csmNo/cinNo.
CREATE TABLE cashOrderNo (
  cnYear smallint NOT NULL,
  cnPhase char(1) NOT NULL,
  cnKind varchar(2) NOT NULL,
  csCode varchar(10) NOT NULL DEFAULT '',
  cnNo int NOT NULL,
  cnOrderNo int NOT NULL DEFAULT 0,
  cnOrderTxt varchar(10) NULL,
  PRIMARY KEY (cnYear, cnPhase, cnKind, csCode, cnNo)
);

-- ===== payment module (read by lib; filled by that module, by tests here) =====

-- Payment vouchers; acmWordNum = the voucher number shown and scanned.
CREATE TABLE actMain (
  acmYear smallint NOT NULL,
  acmNo int NOT NULL,
  acmWordNum varchar(20) NULL,
  acmWorkUserNo nvarchar(20) NULL,
  acmDate datetime NULL,
  PRIMARY KEY (acmYear, acmNo)
);

-- Voucher lines.
CREATE TABLE actVoucher (
  acmYear smallint NOT NULL,
  acmNo int NOT NULL,
  acvNo int NOT NULL,
  acvMemo nvarchar(200) NULL,
  acvMoney money NOT NULL DEFAULT 0,
  plnPlanCode varchar(20) NULL,
  oulOutlayCode varchar(20) NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo)
);

-- Payments; acmNo is the line's acmNoPrv when that is set; acpGroupNo = return batch number.
CREATE TABLE actPay (
  acmYear smallint NOT NULL,
  acmNo int NOT NULL,
  acpPayYear smallint NOT NULL,
  acpPayNo int NOT NULL,
  acpGroupNo varchar(20) NULL,
  acpBgtUnitNo varchar(10) NULL,
  acpMoney money NOT NULL DEFAULT 0,
  acpPayDate datetime NULL,
  PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo)
);

-- Paid lines (one row per line a draw/return can hold) with their accounting voucher links.
CREATE TABLE actPayVisa (
  acmYear smallint NOT NULL,
  acmNo int NOT NULL,
  acvNo int NOT NULL,
  acmNo1 int NOT NULL DEFAULT 0,
  acvNo1 int NOT NULL DEFAULT 0,
  acmNo2 int NOT NULL DEFAULT 0,
  acvNo2 int NOT NULL DEFAULT 0,
  acpPayYear smallint NOT NULL,
  acpPayNo int NOT NULL,
  acvSubNo int NOT NULL DEFAULT 0,
  acmNoPrv int NOT NULL DEFAULT 0,
  acpPayNo1 int NOT NULL DEFAULT 0,
  acvSubNo1 int NOT NULL DEFAULT 0,
  acvPassMoney money NOT NULL DEFAULT 0,
  FK_VisaNo int NULL,
  FK_DetailNo int NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
);

-- Plan codes.
CREATE TABLE actPlan (
  plnPlanCode varchar(20) NOT NULL,
  plnPlanName nvarchar(100) NOT NULL,
  PRIMARY KEY (plnPlanCode)
);

-- Outlay (use category) codes.
CREATE TABLE actOutlay (
  oulOutlayCode varchar(20) NOT NULL,
  oulOutlayName nvarchar(100) NOT NULL,
  PRIMARY KEY (oulOutlayCode)
);

-- Non-outlay codes per year, plan and unit (ActAccCode.GetNonOutlayCodeDT).
CREATE TABLE actNonOutlay (
  nolYear smallint NOT NULL,
  plnPlanCode varchar(20) NOT NULL,
  nolUnitNo varchar(10) NOT NULL,
  nolCode varchar(20) NOT NULL,
  nolName nvarchar(100) NULL,
  PRIMARY KEY (nolYear, plnPlanCode, nolUnitNo, nolCode)
);

-- ===== basic data =====

-- Units (departments).
CREATE TABLE basDept (
  dptCode varchar(10) NOT NULL,
  dptName nvarchar(50) NOT NULL,
  dptStopDate datetime NULL,
  PRIMARY KEY (dptCode)
);

-- People; dptCode = unit.
CREATE TABLE basUser (
  usrNo varchar(20) NOT NULL,
  usrName nvarchar(50) NOT NULL,
  dptCode varchar(10) NULL,
  usrRankNo varchar(10) NULL,
  usrTeamNo varchar(10) NULL,
  usrTeamName nvarchar(50) NULL,
  usrStopDate datetime NULL,
  PRIMARY KEY (usrNo)
);

-- Menu entries; pages get PK_MnuNo as ?MenuID= and parse mnuMode.
CREATE TABLE sysMenu (
  PK_MnuNo varchar(10) NOT NULL,
  mnuName nvarchar(50) NOT NULL,
  mnuPage varchar(100) NOT NULL,
  mnuMode varchar(200) NULL,
  PRIMARY KEY (PK_MnuNo)
);

-- ===== accounting system (used when AppSettings SentVisaDataToAccSys=1) =====
-- Per ROC year: Visa1Tbl<yyy> vouchers, Visa2Tbl<yyy> voucher lines. Created for 113-115 only;
-- another year has none, so its use gives error 208 (invalid object name) as on the real system.

CREATE TABLE Visa1Tbl113 (
  hfv_VisaNo int NOT NULL,
  hfv_VisaDate datetime NULL,
  hfv_PassDate datetime NULL,
  hfv_ExchNo varchar(20) NULL,
  hfv_Money money NOT NULL DEFAULT 0,
  PRIMARY KEY (hfv_VisaNo)
);
CREATE TABLE Visa2Tbl113 (
  hfp_VisaNo int NOT NULL,
  hfp_DetailNo int NOT NULL,
  hfp_CsmYear smallint NOT NULL,
  hfp_CsmNo int NOT NULL,
  hfp_AcpGroupNo varchar(20) NULL,
  hfp_Money money NOT NULL DEFAULT 0,
  PRIMARY KEY (hfp_VisaNo, hfp_DetailNo)
);
CREATE TABLE Visa1Tbl114 (
  hfv_VisaNo int NOT NULL,
  hfv_VisaDate datetime NULL,
  hfv_PassDate datetime NULL,
  hfv_ExchNo varchar(20) NULL,
  hfv_Money money NOT NULL DEFAULT 0,
  PRIMARY KEY (hfv_VisaNo)
);
CREATE TABLE Visa2Tbl114 (
  hfp_VisaNo int NOT NULL,
  hfp_DetailNo int NOT NULL,
  hfp_CsmYear smallint NOT NULL,
  hfp_CsmNo int NOT NULL,
  hfp_AcpGroupNo varchar(20) NULL,
  hfp_Money money NOT NULL DEFAULT 0,
  PRIMARY KEY (hfp_VisaNo, hfp_DetailNo)
);
CREATE TABLE Visa1Tbl115 (
  hfv_VisaNo int NOT NULL,
  hfv_VisaDate datetime NULL,
  hfv_PassDate datetime NULL,
  hfv_ExchNo varchar(20) NULL,
  hfv_Money money NOT NULL DEFAULT 0,
  PRIMARY KEY (hfv_VisaNo)
);
CREATE TABLE Visa2Tbl115 (
  hfp_VisaNo int NOT NULL,
  hfp_DetailNo int NOT NULL,
  hfp_CsmYear smallint NOT NULL,
  hfp_CsmNo int NOT NULL,
  hfp_AcpGroupNo varchar(20) NULL,
  hfp_Money money NOT NULL DEFAULT 0,
  PRIMARY KEY (hfp_VisaNo, hfp_DetailNo)
);

-- ===== the module's menu rows =====
-- mnuMode keys: mod 4 maker / 2 accounting review / 5 unit review; csmKind 0 petty cash,
-- 1 e-payment, 2 vendor payment; AutoPass, UnitFilter (a column of the line query), point, myself, Reject.
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH01', '撥入', 'FrmCashIn.aspx', 'mod=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH11', '零用金領用', 'FrmCashReceive.aspx', 'mod=1&csmKind=0');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH12', '電子支付領用', 'FrmCashReceive.aspx', 'mod=1&csmKind=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH13', '支付廠商領用', 'FrmCashReceive.aspx', 'mod=1&csmKind=2');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH14', '零用金領用(單位)', 'FrmCashReceive.aspx', 'mod=1&csmKind=0&UnitFilter=acpBgtUnitNo');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH21', '零用金撥還', 'FrmCashReturn.aspx', 'mod=4&csmKind=0');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH22', '電子支付撥還', 'FrmCashReturn.aspx', 'mod=4&csmKind=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH23', '支付廠商撥還', 'FrmCashReturn.aspx', 'mod=4&csmKind=2');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH24', '零用金撥還(領用明細)', 'FrmCashReturn.aspx', 'mod=4&csmKind=0&point=1&UnitFilter=acpBgtUnitNo');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH25', '零用金撥還(本人)', 'FrmCashReturn.aspx', 'mod=4&csmKind=0&myself=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH31', '零用金撥還會計審核', 'FrmCashReturn.aspx', 'mod=2&csmKind=0');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH32', '零用金撥還會計審核(自動通過)', 'FrmCashReturn.aspx', 'mod=2&csmKind=0&AutoPass=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH33', '電子支付撥還會計審核', 'FrmCashReturn.aspx', 'mod=2&csmKind=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH34', '支付廠商撥還會計審核', 'FrmCashReturn.aspx', 'mod=2&csmKind=2');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH41', '零用金撥還單位審核', 'FrmCashReturn.aspx', 'mod=5&csmKind=0&point=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH42', '電子支付撥還單位審核', 'FrmCashReturn.aspx', 'mod=5&csmKind=1&point=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH51', '會計批次審核', 'FrmCashVerifyList.aspx', 'mod=2&csmKind=0&Reject=0');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH52', '會計批次退回', 'FrmCashVerifyList.aspx', 'mod=2&csmKind=0&Reject=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH53', '單位批次審核', 'FrmCashVerifyList.aspx', 'mod=5&csmKind=0&Reject=0');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH54', '單位批次退回', 'FrmCashVerifyList.aspx', 'mod=5&csmKind=0&Reject=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH55', '會計批次審核(自動通過)', 'FrmCashVerifyList.aspx', 'mod=2&csmKind=0&AutoPass=1&Reject=0');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH60', '保管人員設定', 'FrmSetKind.aspx', '');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH61', '零用金保管人員設定', 'FrmSetKind.aspx', 'csmKind=0');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH62', '電子支付保管人員設定', 'FrmSetKind.aspx', 'csmKind=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuPage, mnuMode) VALUES ('CASH63', '支付廠商保管人員設定', 'FrmSetKind.aspx', 'csmKind=2');
