-- Plain stand-in for SQL Server (not the real thing): the desktop accounting program's database
-- hesabdari-Parsik-New, only the tables and table types the back end reaches (sales invoices, ledger rows).
CREATE TABLE dbo.tblForoosh(fldShomareFactorForoosh bigint, fldCodeTafsili bigint, fldDate int, fldSharhFactor nvarchar(250), fldMablaghKolFactor decimal(18,0))
GO
CREATE TABLE dbo.tblRizeForoosh(fldShomareFactor bigint, fldCodeTafsili bigint, fldCodeKala bigint, fldSharhKala nvarchar(250), fldFeeKol decimal(18,0))
GO
CREATE TABLE dbo.tblRizeSanad(fldShomareSanad bigint, fldCodeTafzili nvarchar(10), fldSharh nvarchar(250), fldBedehkar decimal(18,0), fldBestankar decimal(18,0))
GO
CREATE TYPE dbo.tpRizeForoosh13 AS TABLE(fldShomareSanad bigint, fldShomareFactor bigint, fldCodeVasete bigint, fldCodeVasete2 bigint,
    fldCodeTafsili bigint, fldCodeUser bigint, fldRadif int, fldCodeAnbar bigint, fldCodeKala bigint, fldSharhKala nvarchar(250),
    fldTedadCarton nvarchar(50), fldTedadJoz decimal(18,3), fldFeeJoz decimal(18,0), fldFeeYekCarton decimal(18,0), fldFeeKol decimal(18,0),
    fldDarsadTakhfif decimal(18,2), fldMablaghTakhfif decimal(18,0), fldFeeVahed1BadAzTakhfif decimal(18,0), fldFeeVahed2BadAzTakhfif decimal(18,0),
    fldArzeshAfzode decimal(18,0), fldDarsadArzeshAfzoode int, fldFeeKolBadAzTakhfif decimal(18,0), fldMablaghKhales decimal(18,0),
    fldType nvarchar(20), fldDate bigint, fldTime nvarchar(10), fldDateEngheza bigint, fldDateSakht bigint, fldBatchNumber nvarchar(50),
    fldEshantion nvarchar(10), fldGhymatMasrafkonande decimal(18,0), fldCodeMasterEshantion nvarchar(50), fldDarsadTakhfifDarGhalam decimal(18,2),
    fldMablaghTakhfifDarGhalam decimal(18,0), fldDarsadTakhfifHajmi decimal(18,2), fldMablaghTakhfifHajmi decimal(18,0),
    fldDarsadTakhfifHajmiGoroohi decimal(18,2), fldMablaghTakhfifHajmiGoroohi decimal(18,0))
GO
CREATE TYPE dbo.tblCheckDaryaftiNewer4 AS TABLE(ID int, fldShomareCheck nvarchar(50), fldSayad nvarchar(50), fldShaba nvarchar(50),
    fldShomareHesab bigint, fldDateSarResid int, fldCodeBank int, fldShobe nvarchar(100), fldSharhedaryaft nvarchar(250),
    fldMablagh decimal(18,0), fldCodeSahebeCheck nvarchar(50))
GO
