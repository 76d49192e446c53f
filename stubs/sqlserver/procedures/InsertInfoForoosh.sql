-- Plain stand-in for SQL Server (not the real thing): the accounting program's procedure that saves a sales
-- invoice: its header in tblForoosh, its rows from @dtForoosh in tblRizeForoosh, and the customer's ledger row.
CREATE PROCEDURE dbo.InsertInfoForoosh @typeNetwork nvarchar(10), @flagForoosh nvarchar(10), @MultiFee bigint, @fldCodeTafsili bigint,
    @fldCodeVasete nvarchar(20), @fldCodeVasete2 nvarchar(20), @lngMablaghPorsant bigint, @fldCodeSuperVizor nvarchar(20),
    @lngMablaghPorsantSuperVizor bigint, @fldShomareFactor bigint, @fldShomareSanad bigint, @fldDate int, @fldSharhFactor nvarchar(250),
    @dtForoosh dbo.tpRizeForoosh13 READONLY, @dtCheckDaryafti dbo.tblCheckDaryaftiNewer4 READONLY,
    @lngHazineHamlVaNaghl bigint, @lngArzeshAfzode bigint, @lngMablaghKolFactor decimal(18,0), @lngMablaghKolCheckHa decimal(18,0),
    @intHasRowCheckDaryafti int, @lngMablaghNaghdDaryaft decimal(18,0), @lngMablaghBankDaryaft decimal(18,0), @lngMablaghBankDaryaft2 decimal(18,0),
    @lngMablaghBankDaryaft3 decimal(18,0), @lngMablaghTakhfifDaryaft decimal(18,0), @lngCodeSandoghDaryaft bigint, @lngCodeBankDaryaft bigint,
    @lngCodeBankDaryaft2 bigint, @lngCodeBankDaryaft3 bigint, @ShomarePeigiri nvarchar(50), @ShomarePeigiri2 nvarchar(50),
    @ShomarePeigiri3 nvarchar(50), @strSharhNaghd nvarchar(250), @strSharhBank nvarchar(250), @strSharhBank2 nvarchar(250),
    @strSharhBank3 nvarchar(250), @strSharhCheck nvarchar(250), @strSharhTakhfif nvarchar(250), @strSharhKoli nvarchar(250),
    @ShomarepishFactor bigint, @strResult nvarchar(50) OUTPUT, @strResult2 nvarchar(50) OUTPUT, @flagInsert nvarchar(10)
AS
BEGIN
    INSERT INTO dbo.tblForoosh(fldShomareFactorForoosh, fldCodeTafsili, fldDate, fldSharhFactor, fldMablaghKolFactor)
    VALUES(@fldShomareFactor, @fldCodeTafsili, @fldDate, @fldSharhFactor, @lngMablaghKolFactor);
    INSERT INTO dbo.tblRizeForoosh(fldShomareFactor, fldCodeTafsili, fldCodeKala, fldSharhKala, fldFeeKol)
    SELECT @fldShomareFactor, fldCodeTafsili, fldCodeKala, fldSharhKala, fldFeeKol FROM @dtForoosh;
    INSERT INTO dbo.tblRizeSanad(fldShomareSanad, fldCodeTafzili, fldSharh, fldBedehkar, fldBestankar)
    VALUES(@fldShomareSanad, CAST(@fldCodeTafsili AS nvarchar(10)), @fldSharhFactor, @lngMablaghKolFactor,
        @lngMablaghNaghdDaryaft + @lngMablaghBankDaryaft + @lngMablaghBankDaryaft2 + @lngMablaghBankDaryaft3 + @lngMablaghKolCheckHa + @lngMablaghTakhfifDaryaft);
    SET @strResult = N'ok';
    SET @strResult2 = CAST(@fldShomareFactor AS nvarchar(50));
END
