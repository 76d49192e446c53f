-- Plain stand-in for the accounting program's procedure (not the real one): saves the new customers of the JSON array into TblAshkhasNew under the app's
-- temporary code (fldCodeTafziliMovaghat), skipping a code already saved; the desktop program gives the real FldCodeTafzili later.
CREATE PROCEDURE dbo.SaveAshkhasNewInfo @JsonDt nvarchar(max), @strResult1 varchar(2000) OUTPUT, @strResult2 varchar(2000) OUTPUT
AS
BEGIN
    IF json_valid(@JsonDt) = 0 OR json_array_length(@JsonDt) = 0
    BEGIN
        SET @strResult1 = 'error'
        SET @strResult2 = '0'
        RETURN
    END
    INSERT INTO TblAshkhasNew (fldCodeTafziliMovaghat, FldSharheTafzili, FldVisitor, FldTell, FldMobile, FldAddress, FldCodeGroup, FldCodeMeli, fldCodePosti, FldShomareHesab, FldLat, FldLon)
    SELECT json_extract(value, '$.FldCodeTafzili'), json_extract(value, '$.FldSharheTafzili'), json_extract(value, '$.FldVisitor'), json_extract(value, '$.FldTell'),
        json_extract(value, '$.FldMobile'), json_extract(value, '$.FldAddress'), json_extract(value, '$.FldCodeGroup'), json_extract(value, '$.FldC_Meli'),
        json_extract(value, '$.FldC_Posti'), json_extract(value, '$.FldShomarehesab'), json_extract(value, '$.FldLat'), json_extract(value, '$.FldLon')
    FROM json_each(@JsonDt)
    WHERE NOT EXISTS (SELECT 1 FROM TblAshkhasNew a WHERE a.fldCodeTafziliMovaghat = json_extract(value, '$.FldCodeTafzili'))
    SET @strResult2 = CAST(@@ROWCOUNT AS varchar(20))
    SET @strResult1 = 'Ok'
END
