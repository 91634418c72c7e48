-- Schema of the budget execution data that FrmReport41 reads, in SQL Server's dialect.
-- Dates compared as text are varchar "yyyy/MM/dd"; dates compared with @parEDate are datetime.
CREATE TABLE codDepartName (
    dptCode varchar(10) NOT NULL PRIMARY KEY,
    dptName nvarchar(50) NULL)
GO
CREATE TABLE codPlanCode (
    codCodeVer smallint NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    plnPlanName nvarchar(100) NULL,
    plnLevel int NOT NULL,
    plnCreateDate varchar(10) NULL,
    plnStopFlag char(1) NULL,
    plnStopDate varchar(10) NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode))
GO
CREATE TABLE codOutlayCode (
    codCodeVer smallint NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName nvarchar(100) NULL,
    oulLevel int NOT NULL,
    PRIMARY KEY (codCodeVer, oulOutlayCode))
GO
CREATE TABLE sysMenu (
    PK_MnuNo varchar(10) NOT NULL PRIMARY KEY,
    mnuName nvarchar(50) NULL,
    mnuMode varchar(100) NULL)
GO
-- Budget per year, unit, plan code version, plan, outlay, accKind ('1' 經常門, '2' 資本門) and
-- budget kind ('0' this year, '1' earlier years), with its two adjustment amounts.
CREATE TABLE actBudget (
    acmYear smallint NOT NULL,
    acvBgtDepCode varchar(10) NOT NULL,
    acvOutlayYear smallint NOT NULL,
    acvPlanCode varchar(20) NOT NULL,
    acvOutlayCode varchar(20) NOT NULL,
    acvAccKind char(1) NOT NULL,
    acmBgtKind char(1) NOT NULL,
    abgMoney decimal(18,2) NOT NULL DEFAULT 0,
    abgAdjustMoney1 decimal(18,2) NOT NULL DEFAULT 0,
    abgAdjustMoney2 decimal(18,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (acmYear, acvBgtDepCode, acvOutlayYear, acvPlanCode, acvOutlayCode, acvAccKind, acmBgtKind))
GO
CREATE TABLE actMain (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmWordNum nvarchar(50) NULL,
    acmTopWordNum nvarchar(50) NULL,
    acmSourWordNum nvarchar(50) NULL,
    acmBgtUnitNo varchar(10) NULL,
    acmWorkUnitNo varchar(10) NULL,
    acmWorkUserNo nvarchar(20) NULL,
    acmBgtKind char(1) NULL,
    acmPassFlag char(1) NULL,
    acmPassDate datetime NULL,
    acmDate datetime NULL,
    acmMonth int NULL,
    acmDay int NULL,
    acmMarkDate datetime NULL,
    acmMemo nvarchar(200) NULL,
    PRIMARY KEY (acmYear, acmNo))
GO
CREATE TABLE actVisa (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNoPrv int NULL,
    acvOutlayYear smallint NOT NULL,
    acvBgtDepCode varchar(10) NULL,
    acvPlanCode varchar(20) NOT NULL,
    acvOutlayCode varchar(20) NOT NULL,
    acvAccKind char(1) NULL,
    acvMoney decimal(18,2) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo))
GO
CREATE TABLE actMain1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmDate datetime NULL,
    acmMonth int NULL,
    acmDay int NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1))
GO
CREATE TABLE actVisa1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNoPrv int NULL,
    acvAccKind char(1) NULL,
    acvAdjustMoney decimal(18,2) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1))
GO
CREATE TABLE actMain2 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acmDate datetime NULL,
    acmMonth int NULL,
    acmDay int NULL,
    acmPayName nvarchar(100) NULL,
    acmProdCaseName nvarchar(200) NULL,
    acmProdCaseNum nvarchar(50) NULL,
    acmProdCaseVDate datetime NULL,
    acmMemo nvarchar(200) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2))
GO
CREATE TABLE actVisa2 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acmNoPrv int NULL,
    acvAccKind char(1) NULL,
    acvMoney decimal(18,2) NULL,
    acvAdjustMoney decimal(18,2) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2))
GO
CREATE TABLE actMainProd (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmProdCaseName nvarchar(200) NULL,
    acmProdCaseNum nvarchar(50) NULL,
    acmProdCaseVDate datetime NULL,
    PRIMARY KEY (acmYear, acmNo))
GO
CREATE TABLE actPay (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo int NOT NULL,
    acpPassFlag char(1) NULL,
    acpPassDate datetime NULL,
    acmDate datetime NULL,
    acpPayMonth int NULL,
    acpPayDay int NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo))
GO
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
    acmNoPrv int NULL,
    acvOutlayYear smallint NULL,
    acvPlanCode varchar(20) NULL,
    acvOutlayCode varchar(20) NULL,
    acvAccKind char(1) NULL,
    acvPrePayFlag char(1) NULL,
    acvMoney decimal(18,2) NULL,
    acvAdjustMoney decimal(18,2) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo))
GO
CREATE TABLE actPay1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo int NOT NULL,
    acpPayNo1 int NOT NULL,
    acpPassFlag char(1) NULL,
    acpPassDate datetime NULL,
    acmDate datetime NULL,
    acpPayMonth int NULL,
    acpPayDay int NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1))
GO
CREATE TABLE actPayVisa1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL DEFAULT 0,
    acvNo1 int NOT NULL DEFAULT 0,
    acmNo2 int NOT NULL DEFAULT 0,
    acvNo2 int NOT NULL DEFAULT 0,
    acpPayYear smallint NOT NULL,
    acpPayNo int NOT NULL,
    acpPayNo1 int NOT NULL,
    acvSubNo int NOT NULL DEFAULT 0,
    acmNoPrv int NULL,
    acvAccKind char(1) NULL,
    acvMoney decimal(18,2) NULL,
    acvAdjustMoney decimal(18,2) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acpPayNo1, acvSubNo))
GO
-- Plan and outlay names of one case, for the report's 預算科目, 決標科目 and 核銷科目 columns: per plan
-- code its name, then each outlay's name after a full-width space, lines joined by line feeds.
-- Visa lines of that accKind.
CREATE FUNCTION dbo.GetPlanOulName_V(@parAcmYear int, @parAcmNo int, @parAcvAccKind varchar(1))
RETURNS nvarchar(4000)
AS
BEGIN
    RETURN (SELECT ISNULL(STRING_AGG(L.txt, CHAR(10)) WITHIN GROUP (ORDER BY L.acvPlanCode), '')
        FROM (SELECT N.acvPlanCode, MAX(ISNULL(N.plnPlanName, '')) + CHAR(10) + STRING_AGG('　' + ISNULL(N.oulOutlayName, ''), CHAR(10)) WITHIN GROUP (ORDER BY N.acvOutlayCode) AS txt
            FROM (SELECT DISTINCT V.acvPlanCode, V.acvOutlayCode, P.plnPlanName, O.oulOutlayName
                FROM actVisa V
                LEFT JOIN codPlanCode P ON P.codCodeVer=V.acvOutlayYear AND P.plnPlanCode=V.acvPlanCode
                LEFT JOIN codOutlayCode O ON O.codCodeVer=V.acvOutlayYear AND O.oulOutlayCode=V.acvOutlayCode
                WHERE V.acmYear=@parAcmYear AND ISNULL(V.acmNoPrv, V.acmNo)=@parAcmNo
                    AND ISNULL(V.acvAccKind, '')=@parAcvAccKind) N
            GROUP BY N.acvPlanCode) L)
END
GO
-- Contract lines of that accKind up to the cut-off (NULL: no date limit).
CREATE FUNCTION dbo.GetPlanOulName_V2(@parAcmYear int, @parAcmNo int, @parAcvAccKind varchar(1), @parEDate datetime)
RETURNS nvarchar(4000)
AS
BEGIN
    RETURN (SELECT ISNULL(STRING_AGG(L.txt, CHAR(10)) WITHIN GROUP (ORDER BY L.acvPlanCode), '')
        FROM (SELECT N.acvPlanCode, MAX(ISNULL(N.plnPlanName, '')) + CHAR(10) + STRING_AGG('　' + ISNULL(N.oulOutlayName, ''), CHAR(10)) WITHIN GROUP (ORDER BY N.acvOutlayCode) AS txt
            FROM (SELECT DISTINCT V.acvPlanCode, V.acvOutlayCode, P.plnPlanName, O.oulOutlayName
                FROM actVisa2 V2
                JOIN actMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=ISNULL(V2.acmNoPrv, V2.acmNo) AND M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2
                    AND (@parEDate IS NULL OR M2.acmDate<=@parEDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(ISNULL(M2.acmDay,1)),2))<=@parEDate))
                JOIN actVisa V ON V.acmYear=V2.acmYear AND V.acmNo=V2.acmNo AND V.acvNo=V2.acvNo
                LEFT JOIN actVisa1 V1 ON V1.acmYear=V2.acmYear AND V1.acmNo=V2.acmNo AND V1.acvNo=V2.acvNo AND V1.acmNo1=V2.acmNo1 AND V1.acvNo1=V2.acvNo1
                LEFT JOIN codPlanCode P ON P.codCodeVer=V.acvOutlayYear AND P.plnPlanCode=V.acvPlanCode
                LEFT JOIN codOutlayCode O ON O.codCodeVer=V.acvOutlayYear AND O.oulOutlayCode=V.acvOutlayCode
                WHERE V2.acmYear=@parAcmYear AND ISNULL(V2.acmNoPrv, V2.acmNo)=@parAcmNo
                    AND ISNULL(ISNULL(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)=@parAcvAccKind) N
            GROUP BY N.acvPlanCode) L)
END
GO
-- Payment lines of that accKind up to the cut-off; with pay pass flag '1' only approved payments,
-- up to their approval date.
CREATE FUNCTION dbo.GetPlanOulName_PV(@parAcmYear int, @parAcmNo int, @parAcvAccKind varchar(1), @parEDate datetime, @parPassFlag varchar(1))
RETURNS nvarchar(4000)
AS
BEGIN
    RETURN (SELECT ISNULL(STRING_AGG(L.txt, CHAR(10)) WITHIN GROUP (ORDER BY L.acvPlanCode), '')
        FROM (SELECT N.acvPlanCode, MAX(ISNULL(N.plnPlanName, '')) + CHAR(10) + STRING_AGG('　' + ISNULL(N.oulOutlayName, ''), CHAR(10)) WITHIN GROUP (ORDER BY N.acvOutlayCode) AS txt
            FROM (SELECT DISTINCT PV.acvPlanCode, PV.acvOutlayCode, P.plnPlanName, O.oulOutlayName
                FROM actPayVisa PV
                JOIN actPay PY ON PY.acmYear=PV.acmYear AND PY.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo) AND PY.acpPayYear=PV.acpPayYear AND PY.acpPayNo=PV.acpPayNo
                    AND ((@parPassFlag='1' AND ISNULL(PY.acpPassFlag,'0')='1' AND (@parEDate IS NULL OR PY.acpPassDate<=@parEDate))
                        OR (ISNULL(@parPassFlag,'')<>'1' AND (@parEDate IS NULL OR PY.acmDate<=@parEDate OR (PY.acmDate IS NULL AND (LTRIM(PY.acmYear+1911)+'/'+RIGHT('0'+LTRIM(PY.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(ISNULL(PY.acpPayDay,1)),2))<=@parEDate))))
                LEFT JOIN codPlanCode P ON P.codCodeVer=PV.acvOutlayYear AND P.plnPlanCode=PV.acvPlanCode
                LEFT JOIN codOutlayCode O ON O.codCodeVer=PV.acvOutlayYear AND O.oulOutlayCode=PV.acvOutlayCode
                WHERE PV.acmYear=@parAcmYear AND ISNULL(PV.acmNoPrv, PV.acmNo)=@parAcmNo
                    AND ISNULL(PV.acvAccKind, '')=@parAcvAccKind) N
            GROUP BY N.acvPlanCode) L)
END
GO
-- The report page's menu entries: unit mode and bureau mode.
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES ('4101', N'預算執行明細表(單位)', 'RptFlag=41&Mod=1')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES ('4102', N'預算執行明細表(署)', 'RptFlag=41&Mod=2')
GO
