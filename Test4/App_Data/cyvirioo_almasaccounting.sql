-- Schema of the back end's database cyvirioo_almasaccounting (also classAlmas's and classFentedor's):
-- the tables and columns the code uses.

-- Payment rows and instalments (InsertPay, SaveAghsatOnline), support renewal, customers' software codes
CREATE TABLE dbo.T1(Id int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(200), Mobile nvarchar(50), Price nvarchar(50),
    Link nvarchar(500), IsPay bit NOT NULL DEFAULT(0), RefCode nvarchar(100) NULL, fldLastDateUpdate datetime NOT NULL DEFAULT(GETDATE()))
GO
CREATE TABLE dbo.tblAghsatOnline(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeMoshtari nvarchar(50), fldVam bigint,
    fldGhest int, fldDate int, IDFromTableT bigint)
GO
CREATE TABLE dbo.tblAutoSupportCalculate(ID bigint IDENTITY(1,1) PRIMARY KEY, fldShomareMoshtari nvarchar(50),
    fldVaziat nvarchar(20), fldJameKol decimal(18,0), fldCodeMoshtariHesabdari bigint NULL)
GO
CREATE TABLE almasaccounting.tblTamdid(fldCodeMoshtari nvarchar(50), fldDateEngheza int)
GO
CREATE TABLE dbo.tblCodeNarmafzar(fldCodeNarmafzar nvarchar(50), fldTypeSupport nvarchar(20), fldLevel nvarchar(30),
    fldShomareFactor bigint NULL, fldParsik nvarchar(10) NULL)
GO

-- Online purchase of modules
CREATE TABLE almasaccounting.tblPishCodeVer7(fldCode nvarchar(20), fldName nvarchar(200), fldCodeHesabdari bigint, fldFormName nvarchar(100))
GO
CREATE TABLE dbo.tblKharidOnlineModules(fldModuleCode nvarchar(20), fldModuleName nvarchar(200), fldFormName nvarchar(100))
GO
CREATE TABLE dbo.tblKharidOnlineLevelModules(fldLevel nvarchar(30), fldModuleCode nvarchar(20), fldSort int)
GO
CREATE TABLE dbo.tblKharidModulePaymentMap(ID bigint IDENTITY(1,1) PRIMARY KEY, IDFromTableT bigint, fldShomareMoshtari nvarchar(50),
    fldCodeNarmafzar nvarchar(50), fldMablaghKhales decimal(18,0), fldMablaghFactor decimal(18,0), fldVaziat nvarchar(20))
GO
CREATE TABLE dbo.tblKharidModuleItems(IDMap bigint, fldModuleCode nvarchar(20), fldCodeHesabdari bigint, fldName nvarchar(200), fldPrice decimal(18,0))
GO

-- Licence activation codes and the desktop program's update check
CREATE TABLE dbo.tblMoshtariha(fldCodeMoshtari nvarchar(50), fldCodeNarmafzar nvarchar(50), fldName nvarchar(200), fldTell nvarchar(50),
    fldNoeFaaliat nvarchar(100), fldDate nvarchar(20), fldAdress nvarchar(200), fldCodeNarmafzar2 nvarchar(50), fldRadif nvarchar(20),
    fldNoeSave nvarchar(20), fldMobile nvarchar(50), fldShomareForooshgah nvarchar(50), fldActiveCode nvarchar(100), fldNameSherkat nvarchar(200),
    fldAshnaei nvarchar(100), fldTozihat nvarchar(200), FldCodeNamayande nvarchar(50), FldNameNamayande nvarchar(100), FldCityNamayande nvarchar(100),
    FldNameLevel nvarchar(50), FldNameKarbar nvarchar(100), fldType nvarchar(20), fldLevel nvarchar(30) NULL, fldTedadClient int NULL)
GO
CREATE TABLE dbo.tblUserSms(fldRadif nvarchar(50), fldEjazeCodeGereftaneOnline int NULL)
GO
CREATE TABLE dbo.tblPoshtibani(FldCodeMoshtari nvarchar(50), FldCodeNarmafzar2 nvarchar(50), FldLevel nvarchar(30), FldTarikhStart bigint, FldTarikhEnd bigint)
GO
CREATE TABLE cyvirioo_majidfenlera.tblLockRegOnline(fldShomareFactor nvarchar(50), fldCodeMoshtari nvarchar(50), fldVaziat nvarchar(10), fldShomareLock nvarchar(50))
GO
CREATE TABLE cyvirioo_majidfenlera.tblLiveCustomer(fldCodeMoshtari nvarchar(50), fldDate bigint)
GO
CREATE TABLE almasaccounting.tblMessageOnline(id int IDENTITY(1,1) PRIMARY KEY, fldMessage nvarchar(1000), fldLinkeDownload nvarchar(500),
    fldVersion nvarchar(50), fldCodeMoshtari nvarchar(50), fldTypeAction nvarchar(50))
GO
CREATE TABLE almasaccounting.tblUpdateOnlineMoshtari(fldCodeMoshtari nvarchar(50), fldDate bigint, fldVersion nvarchar(50))
GO
CREATE TABLE dbo.webtblUserInfo(fldUserName nvarchar(50), fldPassword nvarchar(50), fldActive nvarchar(5))
GO
-- Bank SMS relay (sendSmsBankToServer*, getSmsBankFromServer*, getListeBankFromServer)
CREATE TABLE tblRizeSmsBank(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeMoshtari nvarchar(50), fldCodeBankAndroid int, fldCodeBankWindows nvarchar(50),
  fldMatn nvarchar(max), fldIdAndroid bigint, fldVaziat nvarchar(10) DEFAULT 'no', fldDatetime datetime DEFAULT GETDATE(), fldSharh nvarchar(500));
CREATE TABLE tblListeBankSms(ID int IDENTITY(1,1) PRIMARY KEY, fldCodeBank int, fldNameBank nvarchar(100), fldShomareSms nvarchar(50));
GO
-- Webinars (procedures GetWebinarInfo, WebinarRes)
CREATE TABLE tblWebinar(ID int IDENTITY(1,1) PRIMARY KEY, fldOnvan nvarchar(200), fldDate nvarchar(20), fldLink nvarchar(500));
CREATE TABLE tblWebinarRes(ID int IDENTITY(1,1) PRIMARY KEY, fldWebinarID int, fldCodeMoshtari nvarchar(50), fldShomare nvarchar(20), fldDatetime datetime DEFAULT GETDATE());
GO
-- Server address for the desktop program (GetIP)
CREATE TABLE tblSetting(IP nvarchar(100), fldFrame int, fldPort int, Pass nvarchar(100));
GO
-- Ads of the desktop program (GetTabligh)
CREATE TABLE tblTabligh(ID int IDENTITY(1,1) PRIMARY KEY, fldOnvan nvarchar(200), fldMatn nvarchar(1000), fldLink nvarchar(500));
GO

-- Support tickets (J2, J3)
CREATE TABLE cyvirioo_almasaccounting.tblMainTicket(
    id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fldCodeMoshtari nvarchar(100),
    fldOnvan nvarchar(500),
    fldDate bigint,
    fldTime datetime DEFAULT(GETDATE()),
    fldVaziat nvarchar(20),
    fldNoe nvarchar(20),
    fldKarbar nvarchar(100));
GO
CREATE TABLE cyvirioo_almasaccounting.tblRizeTicket(
    id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fldTicketID bigint,
    fldCodeMoshtari nvarchar(100),
    fldMatn nvarchar(max),
    fldPath nvarchar(500),
    fldDate bigint,
    fldTime datetime DEFAULT(GETDATE()),
    fldVaziat nvarchar(20),
    fldType nvarchar(20),
    fldKarbar nvarchar(100));
GO
CREATE TABLE cyvirioo_majidfenlera.tblTicket(
    fldCodeMoshtari nvarchar(100),
    fldMatn nvarchar(max),
    fldPath nvarchar(500),
    fldOnvan nvarchar(500),
    fldDate bigint,
    fldVaziat nvarchar(20),
    fldKarbar nvarchar(100),
    fldNoe nvarchar(20));
GO
-- Ticket login: the mobiles of a customer's support contacts (J1)
CREATE TABLE dbo.tblLevelSupport(
    fldCodeMoshtari nvarchar(50),
    fldName nvarchar(100),
    fldSemat nvarchar(100),
    fldLevel nvarchar(30),
    fldMobile nvarchar(20));
GO
