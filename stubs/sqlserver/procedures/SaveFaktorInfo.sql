-- Plain stand-in for the accounting program's procedure (not the real one): saves the invoice rows of the JSON array into tblPishPishFaktor.
-- names: SaveFaktorInfo2, SaveFaktorInfo3, SaveFaktorInfo4, SaveFaktorInfo5
CREATE PROCEDURE dbo.SaveFaktorInfo @JsonDt nvarchar(max), @Visitor nvarchar(50), @strResult1 varchar(2000) OUTPUT, @strResult2 varchar(2000) OUTPUT
AS
BEGIN
    IF json_valid(@JsonDt) = 0 OR json_array_length(@JsonDt) = 0
    BEGIN
        SET @strResult1 = 'error'
        SET @strResult2 = '0'
        RETURN
    END
    INSERT INTO tblPishPishFaktor (fldRadif, fldCodeAnbar, fldShomareFactor, fldNahveTasvie, fldCodeTafsili, fldCodeKala, fldSharhKala, fldFeeJoz, fldTedadJoz, fldTedadCarton,
        fldDate, fldLat, fldLon, fldCodeVasete, fldTozihat, fldTozihatRecord, fldShomareFactorReal)
    SELECT json_extract(value, '$.FldRadif'), 2, json_extract(value, '$.FldShomareFaktor'), json_extract(value, '$.FldVaziatPardakht'), json_extract(value, '$.FldC_Tafzili'),
        json_extract(value, '$.FldCodeKala'), json_extract(value, '$.FldNamekala'), json_extract(value, '$.FldFeeForoosh'), json_extract(value, '$.FldTedadDarSabadJoz'),
        json_extract(value, '$.FldTedadDarSabadKol'), json_extract(value, '$.FldTarikh'), json_extract(value, '$.FldLat'), json_extract(value, '$.FldLon'), @Visitor,
        json_extract(value, '$.FldTozih'), json_extract(value, '$.FldTozihat'), json_extract(value, '$.FldShomareFactorReal')
    FROM json_each(@JsonDt)
    SET @strResult2 = CAST(@@ROWCOUNT AS varchar(20))
    SET @strResult1 = 'Ok'
END
