-- Schema of the back end's database draravio_almasaccounting: the tables and columns the code uses.

-- Support renewal settings, online purchase of a software level, payment rows and instalments
CREATE TABLE dbo.tblSupportCustomerLevelPercent(ID int IDENTITY(1,1) PRIMARY KEY, fldLevel nvarchar(30), fldPercent decimal(18,2))
GO
CREATE TABLE dbo.tblSupportDiscountPercent(ID int IDENTITY(1,1) PRIMARY KEY, fldDuration nvarchar(50), fldPercent decimal(18,2), fldInstallmentMonths int)
GO
CREATE TABLE dbo.tblCodeNarmafzar(fldCodeNarmafzar nvarchar(50), fldTypeSupport nvarchar(20), fldLevel nvarchar(30), fldShomareFactor bigint NULL)
GO
CREATE TABLE dbo.tblKharidOnlineSatheNarmafzar(fldLevel nvarchar(15), fldCodeHesabdari nvarchar(20), fldName nvarchar(200))
GO
CREATE TABLE dbo.tblKharidOnlineModules(fldModuleCode nvarchar(20), fldModuleName nvarchar(200), fldFormName nvarchar(100))
GO
CREATE TABLE dbo.tblKharidOnlineLevelModules(fldLevel nvarchar(30), fldModuleCode nvarchar(20), fldSort int)
GO
CREATE TABLE dbo.tblKharidOnlinePaymentMap(ID bigint IDENTITY(1,1) PRIMARY KEY, IDFromTableT bigint, fldShomareMoshtari nvarchar(50),
    fldSathFeli nvarchar(30), fldSathHadaf nvarchar(30), fldMablaghKhales decimal(18,0), fldMablaghFactor decimal(18,0), fldVaziat nvarchar(20))
GO
CREATE TABLE dbo.T1(Id int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(200), Mobile nvarchar(50), Price nvarchar(50),
    Link nvarchar(500), IsPay bit NOT NULL DEFAULT(0), RefCode nvarchar(100) NULL, fldLastDateUpdate datetime NOT NULL DEFAULT(GETDATE()))
GO
CREATE TABLE dbo.tblAghsatOnline(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeMoshtari nvarchar(50), fldVam bigint,
    fldGhest int, fldDate int, IDFromTableT bigint)
GO
