-- Plain stand-in for the accounting program's procedure (not the real one): saves the receipts of one JSON array into tblTempDaryaft and their cheques
-- of the other into tblTempCheckDaryafti.
CREATE PROCEDURE dbo.SaveDaryaftInfo2 @JsonDaryaftDt nvarchar(max), @JsonCheckDaryaftDt nvarchar(max), @DateUpdate datetime, @strResult1 varchar(2000) OUTPUT, @strResult2 varchar(2000) OUTPUT
AS
BEGIN
    IF json_valid(@JsonDaryaftDt) = 0 OR json_array_length(@JsonDaryaftDt) = 0 OR json_valid(ISNULL(NULLIF(@JsonCheckDaryaftDt, ''), '[]')) = 0
    BEGIN
        SET @strResult1 = 'error'
        SET @strResult2 = '0'
        RETURN
    END
    INSERT INTO tblTempDaryaft (fldShomareDaryaft, fldMablaghDaryafti, FldMablaghTakhfif, FldSharhTakhfif, fldShomareSanad, fldCodeTafzili, fldSharh, fldCodeVaste, fldCodeSandoogh,
        fldCodeBank, fldDateDaryaft, fldType, fldShomareCheck)
    SELECT json_extract(value, '$.fldShomareDaryaft'), json_extract(value, '$.fldMablaghDaryafti'), json_extract(value, '$.FldMablaghTakhfif'), json_extract(value, '$.FldSharhKol'), 0,
        json_extract(value, '$.fldCodeTafzili'), json_extract(value, '$.fldSharh'), json_extract(value, '$.fldCodeVaste'), json_extract(value, '$.fldCodeSandogh'),
        json_extract(value, '$.fldCodeBank'), json_extract(value, '$.FldDateDaryaft'), json_extract(value, '$.fldType'), json_extract(value, '$.FldShomareCheck')
    FROM json_each(@JsonDaryaftDt)
    SET @strResult2 = CAST(@@ROWCOUNT AS varchar(20))
    INSERT INTO tblTempCheckDaryafti (fldShomareCheck, fldShomareHesab, fldDateSarResid, fldCodeBank, fldShobe, fldMablagh, fldCodesahebecheck, fldShomareDaryafti, fldSharhDaryaft, fldCodeVaste)
    SELECT json_extract(value, '$.fldShomareCheck'), json_extract(value, '$.fldShomareHesab'), json_extract(value, '$.fldDateSarResid'), json_extract(value, '$.fldCodeBank'),
        json_extract(value, '$.fldShobe'), json_extract(value, '$.fldMablaghDaryafti'), json_extract(value, '$.fldCodeTafzili'), json_extract(value, '$.fldShomareDaryaft'),
        json_extract(value, '$.fldSharh'), json_extract(value, '$.fldCodeVaste')
    FROM json_each(ISNULL(NULLIF(@JsonCheckDaryaftDt, ''), '[]'))
    SET @strResult1 = 'Ok'
END
