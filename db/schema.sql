-- The tables of the Reports module, in T-SQL. Years are Minguo years (113 = 2024); dates are
-- Western datetimes. A document (actMain) commits money by plan and outlay (actVisa); its level-1
-- parts (actMain1, actVisa1) and awards (actMain2, actVisa2) take money from those lines; payments
-- (actPay, actPayVisa) pay a line, and their settlements and returns (actPay1, actPayVisa1) follow.
-- acmPassMod/acpPassMod is a document's pass state: 1, 2, 3 (commitment, level 1, award) and 6, 7
-- (payment, settlement) once passed; 10, 11, 60, 70 while a commitment or payment waits.

CREATE TABLE basBaseData (sysOrgName nvarchar(100) NULL)
GO
CREATE TABLE codDepartName (dptCode varchar(10) NOT NULL PRIMARY KEY, dptName nvarchar(50) NULL)
GO
CREATE TABLE codAccKindName (accKind varchar(5) NOT NULL PRIMARY KEY, accKindName nvarchar(50) NULL)
GO
CREATE TABLE codBizName (codCodeVer int NOT NULL, BizCode varchar(10) NOT NULL, BizName nvarchar(100) NULL,
  PRIMARY KEY (codCodeVer, BizCode))
GO
CREATE TABLE codCtrlDepBiz (codCodeVer int NOT NULL, dpzBizCode varchar(10) NOT NULL, dpzDepCode varchar(10) NOT NULL,
  PRIMARY KEY (codCodeVer, dpzBizCode, dpzDepCode))
GO
CREATE TABLE codPlanCode (codCodeVer int NOT NULL, plnPlanCode varchar(20) NOT NULL, plnPlanName nvarchar(100) NULL,
  plnLevel int NULL, plnLevelEnd int NULL, plnAliasNo varchar(20) NULL, plnCreateDate datetime NULL,
  plnStopFlag char(1) NULL, plnStopDate datetime NULL, PRIMARY KEY (codCodeVer, plnPlanCode))
GO
CREATE TABLE codOutlayCode (codCodeVer int NOT NULL, oulOutlayCode varchar(20) NOT NULL, oulOutlayName nvarchar(100) NULL,
  oulLevel int NULL, oulLevelEnd int NULL, oulCreateDate datetime NULL, oulStopFlag char(1) NULL, oulStopDate datetime NULL,
  PRIMARY KEY (codCodeVer, oulOutlayCode))
GO
CREATE TABLE bgtBudgetSet (bgsYear int NOT NULL, bgsNo int NOT NULL, bgsDate datetime NULL, bgsMemo nvarchar(200) NULL,
  PRIMARY KEY (bgsYear, bgsNo))
GO
CREATE TABLE bgtBudget (bgtYear int NOT NULL, bgtNo int NOT NULL, bgsNo int NULL, bgtDate datetime NULL,
  bgtDepCode varchar(10) NULL, bgtWorkUnitNo varchar(10) NULL, bgtOutlayYear int NULL, bgtPlanCode varchar(20) NULL,
  bgtOutlayCode varchar(20) NULL, bgtBgtSourceCode varchar(5) NULL, bgtAccKind varchar(5) NULL, bgtBizCode varchar(10) NULL,
  bgtMoney money NULL, bgtMemo nvarchar(200) NULL, bgtKind varchar(2) NULL, bgtTeaCode varchar(10) NULL,
  bgtIndepFlag char(1) NULL, PRIMARY KEY (bgtYear, bgtNo))
GO
CREATE TABLE bgtMonth (bgtYear int NOT NULL, bgtNo int NOT NULL, bgtmMonth int NOT NULL, bgtmMoney money NULL,
  PRIMARY KEY (bgtYear, bgtNo, bgtmMonth))
GO
CREATE TABLE actMain (acmYear int NOT NULL, acmNo int NOT NULL, acmWordNum varchar(30) NULL, acmTopWordNum varchar(30) NULL,
  acmSourWordNum varchar(30) NULL, acmPayName nvarchar(100) NULL, acmMemo nvarchar(200) NULL, acmBgtKind char(1) NULL,
  acmMarkDate datetime NULL, acmSubsidyCode varchar(10) NULL, acmBgtUnitNo varchar(10) NULL, acmWorkUnitNo varchar(10) NULL,
  acmWorkUserNo varchar(20) NULL, acmTeaCode varchar(10) NULL, acmbgtYear int NULL, acmbgtacmNo int NULL,
  acmPassMod int NULL, PRIMARY KEY (acmYear, acmNo))
GO
CREATE TABLE actMain1 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmPayName nvarchar(100) NULL,
  acmMemo nvarchar(200) NULL, acmSubsidyCode varchar(10) NULL, acmBgtUnitNo varchar(10) NULL, acmWorkUnitNo varchar(10) NULL,
  acmWorkUserNo varchar(20) NULL, acmMarkDate datetime NULL, acmPassMod int NULL, PRIMARY KEY (acmYear, acmNo, acmNo1))
GO
CREATE TABLE actMain2 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
  acmMemo nvarchar(200) NULL, acmPayName nvarchar(100) NULL, acmProdCaseVDate datetime NULL, acmProdCaseSDate datetime NULL,
  acmProdCaseEDate datetime NULL, acmBgtUnitNo varchar(10) NULL, acmWorkUnitNo varchar(10) NULL, acmMarkDate datetime NULL,
  acmPassMod int NULL, PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2))
GO
CREATE TABLE actMainProd (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmProdCaseSDate datetime NULL,
  acmProdCaseEDate datetime NULL, PRIMARY KEY (acmYear, acmNo, acmNo1))
GO
CREATE TABLE actExtraDtl (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NULL, acmReason nvarchar(200) NULL)
GO
CREATE TABLE actVisa (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acvOutlayYear int NULL,
  acvPlanCode varchar(20) NULL, acvOutlayCode varchar(20) NULL, acvMoney money NULL, acvBgtSourceCode varchar(5) NULL,
  acvAccKind varchar(5) NULL, acvBizCode varchar(10) NULL, acvMemo nvarchar(200) NULL, PRIMARY KEY (acmYear, acmNo, acvNo))
GO
CREATE TABLE actVisa1 (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL, acvNo1 int NOT NULL,
  acvOutlayYear int NULL, acvPlanCode varchar(20) NULL, acvOutlayCode varchar(20) NULL, acvMoney money NULL,
  acvMemo nvarchar(200) NULL, inspect char(1) NULL, PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1))
GO
-- Award lines (決標) of a document level, under a commitment line (acvNo) or a level-1 line (acvNo1).
CREATE TABLE actVisa2 (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL, acvNo1 int NOT NULL,
  acmNo2 int NOT NULL, acvNo2 int NOT NULL, acvMoney money NULL, acvMemo nvarchar(200) NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2))
GO
CREATE TABLE actPay (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL,
  acpMemo nvarchar(200) NULL, acpMarkDate datetime NULL, acpPrePayFlag char(1) NULL, acpPassMod int NULL, acpIsAudit char(1) NULL,
  PRIMARY KEY (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo))
GO
CREATE TABLE actPay1 (acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acpPayNo1 int NOT NULL,
  acpMemo nvarchar(200) NULL, acpMarkDate datetime NULL, acpPassMod int NULL, PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1))
GO
CREATE TABLE actPayVisa (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL, acvNo1 int NOT NULL,
  acmNo2 int NOT NULL, acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
  acvPlanCode varchar(20) NULL, acvMoney money NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo))
GO
CREATE TABLE actPayVisa1 (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL, acvNo1 int NOT NULL,
  acmNo2 int NOT NULL, acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
  acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL, acvPlanCode varchar(20) NULL, acvMoney money NULL, acvAdjustMoney money NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1))
GO
-- The payments that report 8 lists, marked in Tab_08_S; absent key parts are 0 or -1.
CREATE TABLE RptDtl08 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NULL, acmNo2 int NULL, acvNo int NULL,
  acvNo1 int NULL, acvNo2 int NULL, acpPayYear int NULL, acpPayNo int NULL, acvSubNo int NULL, acpPayNo1 int NULL,
  acvSubNo1 int NULL, inspect int NULL)
GO
-- 應再付未簽證數 of one document: what its commitments (actVisa) marked up to @EDate (and from
-- @SDate) hold that its payments (actPayVisa) made up to @EDate have not paid; @acmNo2 narrows the
-- payments to one award. A NULL argument does not filter.
CREATE FUNCTION dbo.fn_GetEstimateMoneySum1(@acmYear int, @SDate datetime, @EDate datetime, @acmNo int, @acmNo2 int)
RETURNS money AS
BEGIN
  RETURN (SELECT ISNULL((SELECT SUM(V.acvMoney) FROM actVisa V JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo
            WHERE (@acmYear IS NULL OR V.acmYear = @acmYear) AND (@acmNo IS NULL OR V.acmNo = @acmNo)
              AND (@SDate IS NULL OR M.acmMarkDate >= @SDate) AND (@EDate IS NULL OR M.acmMarkDate <= @EDate)), 0)
        - ISNULL((SELECT SUM(PV.acvMoney) FROM actPayVisa PV JOIN actPay P ON P.acmYear = PV.acmYear AND P.acmNo = PV.acmNo
              AND P.acmNo1 = PV.acmNo1 AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo
            WHERE (@acmYear IS NULL OR PV.acmYear = @acmYear) AND (@acmNo IS NULL OR PV.acmNo = @acmNo)
              AND (@acmNo2 IS NULL OR PV.acmNo2 = @acmNo2) AND (@EDate IS NULL OR P.acpMarkDate <= @EDate)), 0))
END
GO
-- 應再付未簽證數 of a budget group: the same sum over the documents whose visas fall in the group
-- (budget source, account kind, budget unit, outlay year, plan and outlay codes as prefixes).
CREATE FUNCTION dbo.fn_GetEstimateMoneySum2(@acmYear int, @SDate datetime, @EDate datetime, @bgtSourceCode varchar(5),
  @accKind varchar(5), @bgtUnitNo varchar(10), @outlayYear int, @planCode varchar(20), @outlayCode varchar(20))
RETURNS money AS
BEGIN
  RETURN (SELECT ISNULL((SELECT SUM(V.acvMoney) FROM actVisa V JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo
            WHERE (@acmYear IS NULL OR V.acmYear = @acmYear) AND (@SDate IS NULL OR M.acmMarkDate >= @SDate)
              AND (@EDate IS NULL OR M.acmMarkDate <= @EDate) AND (@bgtSourceCode IS NULL OR V.acvBgtSourceCode = @bgtSourceCode)
              AND (@accKind IS NULL OR V.acvAccKind = @accKind)
              AND (@bgtUnitNo IS NULL OR ISNULL(NULLIF(M.acmBgtUnitNo, ''), M.acmWorkUnitNo) = @bgtUnitNo)
              AND (@outlayYear IS NULL OR V.acvOutlayYear = @outlayYear) AND (@planCode IS NULL OR V.acvPlanCode LIKE @planCode + '%')
              AND (@outlayCode IS NULL OR V.acvOutlayCode LIKE @outlayCode + '%')), 0)
        - ISNULL((SELECT SUM(PV.acvMoney) FROM actPayVisa PV JOIN actVisa V ON V.acmYear = PV.acmYear AND V.acmNo = PV.acmNo
              AND V.acvNo = PV.acvNo JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo
              JOIN actPay P ON P.acmYear = PV.acmYear AND P.acmNo = PV.acmNo AND P.acmNo1 = PV.acmNo1
              AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo
            WHERE (@acmYear IS NULL OR V.acmYear = @acmYear) AND (@SDate IS NULL OR M.acmMarkDate >= @SDate)
              AND (@EDate IS NULL OR M.acmMarkDate <= @EDate) AND (@EDate IS NULL OR P.acpMarkDate <= @EDate)
              AND (@bgtSourceCode IS NULL OR V.acvBgtSourceCode = @bgtSourceCode) AND (@accKind IS NULL OR V.acvAccKind = @accKind)
              AND (@bgtUnitNo IS NULL OR ISNULL(NULLIF(M.acmBgtUnitNo, ''), M.acmWorkUnitNo) = @bgtUnitNo)
              AND (@outlayYear IS NULL OR V.acvOutlayYear = @outlayYear) AND (@planCode IS NULL OR V.acvPlanCode LIKE @planCode + '%')
              AND (@outlayCode IS NULL OR V.acvOutlayCode LIKE @outlayCode + '%')), 0))
END
GO
CREATE TABLE codTeam (teaCode varchar(10) NOT NULL PRIMARY KEY, teaName nvarchar(50) NULL)
GO
CREATE TABLE codBgtSource (codCodeVer int NOT NULL, orgCode varchar(5) NOT NULL, orgName nvarchar(50) NULL,
  PRIMARY KEY (codCodeVer, orgCode))
GO
CREATE TABLE codSubCat (codCodeVer int NOT NULL, SubCatCode varchar(10) NOT NULL, SubCatName nvarchar(100) NULL,
  SubCatLevel int NULL, PRIMARY KEY (codCodeVer, SubCatCode))
GO
-- The menu entries of the report pages: a page opens as <page>.aspx?MenuID=<PK_MnuNo> and reads
-- its report and options from mnuMode.
CREATE TABLE sysMenu (PK_MnuNo varchar(20) NOT NULL PRIMARY KEY, mnuName nvarchar(50) NULL, mnuUrl varchar(100) NULL,
  mnuMode nvarchar(400) NULL)
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES
('R0101', N'預算控制備查簿', 'FrmPrint01.aspx', N'FieldStr=來門預申承計用&RptFlag=1&PlanLevel=2,3&OulLevel=1,2&DataLevel=1'),
('R0102', N'預算執行彙總表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=2&PlanLevel=2&OulLevel=1'),
('R0103', N'各組室差旅費', 'FrmPrint01.aspx', N'FieldStr=預&RptFlag=3'),
('R0104', N'款項目節流入流出表', 'FrmPrint01.aspx', N'FieldStr=預計&RptFlag=4'),
('R0105', N'支出明細表', 'FrmPrint01.aspx', N'FieldStr=預申&RptFlag=5'),
('R0106', N'特別收支明細表', 'FrmPrint01.aspx', N'FieldStr=預&RptFlag=6'),
('R0107', N'補助計畫明細表', 'FrmPrint01.aspx', N'FieldStr=預&RptFlag=7'),
('R0108', N'繳交表(二)', 'FrmPrint01.aspx', N'FieldStr=預&RptFlag=8'),
('R0109', N'歲出保留申請表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=9'),
('R0110', N'預算控制備查簿(全部單位)', 'FrmPrint01.aspx', N'FieldStr=來門預申承計用&RptFlag=1&mod=2'),
('R0201', N'預算控制備查簿(期間)', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=101&PlanLevel=2&OulLevel=1'),
('R0202', N'預算控制備查簿(期間)', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=102'),
('R0203', N'預算控制備查簿(期間)', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=103'),
('R0211', N'預算執行彙總表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=201'),
('R0212', N'預算執行彙總表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=202'),
('R0215', N'預算執行彙總表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=205'),
('R0218', N'預算執行彙總表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=208'),
('R0219', N'預算執行彙總表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=209'),
('R0220', N'預算執行彙總表', 'FrmPrint01.aspx', N'FieldStr=預計用&RptFlag=210'),
('R0301', N'預算流用明細表', 'FrmPrint02.aspx', N'RptFlag=11'),
('R0302', N'預算流用明細表(全部單位)', 'FrmPrint02.aspx', N'RptFlag=11&mod=2'),
('R0401', N'動支資料明細表', 'FrmPrint04.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=1&PlanLevel=2&OulLevel=1'),
('R0402', N'預算表', 'FrmPrint04.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=2&PlanLevel=2&OulLevel=1'),
('R0403', N'預算表(承辦)', 'FrmPrint04.aspx', N'FieldStr=預&PlanCodeFlag=1&BizField=1&RptFlag=2'),
('R0404', N'預算控制備查簿', 'FrmPrint04.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=100'),
('R0405', N'預算控制備查簿(明細)', 'FrmPrint04.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=101'),
('R0406', N'動支資料明細表(全部單位)', 'FrmPrint04.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=1&mod=2'),
('R0501', N'單位預算月報表', 'FrmPrint05.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=1&PlanLevel=2&OulLevel=1'),
('R0502', N'單位預算執行明細表', 'FrmPrint05.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=2'),
('R0503', N'單位預算執行明細表', 'FrmPrint05.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=60'),
('R0504', N'預算控制備查簿', 'FrmPrint05.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=100'),
('R0505', N'預算控制備查簿(明細)', 'FrmPrint05.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=101'),
('R0506', N'單位預算月報表(全部單位)', 'FrmPrint05.aspx', N'FieldStr=預&PlanCodeFlag=1&OulCodeFlag=1&RptFlag=1&mod=2')
GO
