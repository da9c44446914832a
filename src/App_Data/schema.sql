-- The tables and columns that FrmGBA2Voucher's SQL uses; plain types that read the same on SQL Server and PostgreSQL.
-- Dates acmMarkDate, acpMarkDate and acpPassDate are western text yyyy/MM/dd; the make/pass dates hold the text the user enters.
CREATE TABLE ActMain (acmYear int NOT NULL, acmNo int NOT NULL, acmWordNum varchar(20), acmTopWordNum varchar(20), acmSourWordNum varchar(20),
  acmWorkUnitNo varchar(10), acmWorkUserNo varchar(10), acmBgtUnitNo varchar(10), acmBgtKind varchar(1), acmPayName varchar(50),
  acmMarkDate varchar(10), acmMemo varchar(200), PRIMARY KEY (acmYear, acmNo));
CREATE TABLE actMain1 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmWorkUnitNo varchar(10), acmWorkUserNo varchar(10),
  acmBgtUnitNo varchar(10), acmPayName varchar(50), acmMarkDate varchar(10), acmMemo varchar(200), PRIMARY KEY (acmYear, acmNo, acmNo1));
CREATE TABLE actMain2 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL, acmPayName varchar(50),
  acmProdCaseNum varchar(20), PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2));
CREATE TABLE ActPay (acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acpPayMonth int, acpPayDay int,
  acpGroupNo varchar(20), acpMemo varchar(200), acpPayCnt int, acpProdVisaKind varchar(1), acpMarkDate varchar(10), acpPassDate varchar(10),
  PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo));
CREATE TABLE ActPay1 (acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acpPayNo1 int NOT NULL,
  acpPayYear1 int, acpPayMonth int, acpPayDay int, acpGroupNo varchar(20), acpMemo varchar(200), acpMarkDate varchar(10), acpPassDate varchar(10),
  PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1));
CREATE TABLE ActPayVisa (acmYear int NOT NULL, acmNo int NOT NULL, acmNoPrv int, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
  acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
  acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10), acvPlanCode varchar(20), acvOutlayCode varchar(20),
  acvBgtKindSet varchar(1), acvBizCode varchar(10), acvMemo varchar(200), acvMoney decimal(15,2), acvTranBNo varchar(20),
  acvTranID varchar(20), acvExchNo varchar(20), acvExchMakeDate varchar(10), acvExchPassDate varchar(10),
  acvWTranID varchar(20), acvWExchNo varchar(20), acvWExchMakeDate varchar(10), acvWExchPassDate varchar(10),
  PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo));
CREATE TABLE ActPayVisa1 (acmYear int NOT NULL, acmNo int NOT NULL, acmNoPrv int, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
  acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
  acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL,
  acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10), acvPlanCode varchar(20), acvOutlayCode varchar(20),
  acvBizCode varchar(10), acvMemo varchar(200), acvMoney decimal(15,2), acvAdjustMoney decimal(15,2), acvTranBNo varchar(20),
  acvTranID varchar(20), acvTranID1 varchar(20), acvExchNo varchar(20), acvExchNo1 varchar(20),
  acvExchMakeDate varchar(10), acvExchPassDate varchar(10), acvExchMakeDate1 varchar(10), acvExchPassDate1 varchar(10),
  acvWTranID varchar(20), acvWTranID1 varchar(20), acvWExchNo varchar(20), acvWExchNo1 varchar(20),
  acvWExchMakeDate varchar(10), acvWExchPassDate varchar(10), acvWExchMakeDate1 varchar(10), acvWExchPassDate1 varchar(10),
  PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1));
CREATE TABLE ActPayVisaGBA (acmYear int NOT NULL, acmNo int NOT NULL, acmNoPrv int, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
  acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
  acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10), acvPlanCode varchar(20), acvOutlayCode varchar(20));
CREATE TABLE ActPayVisa1GBA (acmYear int NOT NULL, acmNo int NOT NULL, acmNoPrv int, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
  acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
  acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL,
  acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10), acvPlanCode varchar(20), acvOutlayCode varchar(20));
CREATE TABLE GBA2_ActTran (trnYear int NOT NULL, trnPlanCode varchar(20), trnBgtKind varchar(1), trnBgtKindSet varchar(1), trnProdVisaKind varchar(1),
  trnExchKind varchar(1), trnNegative varchar(1), trnAccountType varchar(10), trnEntryNo varchar(10), trnDcId varchar(1), trnTranKind varchar(10));
CREATE TABLE codPlanCode (codCodeVer int NOT NULL, plnPlanCode varchar(20) NOT NULL, plnPlanName varchar(100), PRIMARY KEY (codCodeVer, plnPlanCode));
CREATE TABLE codOutlayCode (codCodeVer int NOT NULL, oulOutlayCode varchar(20) NOT NULL, oulOutlayName varchar(100), PRIMARY KEY (codCodeVer, oulOutlayCode));
CREATE TABLE codDepartName (dptCode varchar(10) NOT NULL PRIMARY KEY, dptName varchar(50));
