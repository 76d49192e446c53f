-- Plain stand-in for the accounting program's procedure (not the real one): saves the distributor's GPS points of the JSON array into TblGpsTozie.
CREATE PROCEDURE dbo.SaveGpsTozie @JsonDt nvarchar(max), @strResult1 varchar(2000) OUTPUT, @strResult2 varchar(2000) OUTPUT
AS
BEGIN
    IF json_valid(@JsonDt) = 0 OR json_array_length(@JsonDt) = 0
    BEGIN
        SET @strResult1 = 'error'
        SET @strResult2 = '0'
        RETURN
    END
    INSERT INTO TblGpsTozie (FldRanande, FldTarikh, FldTime, FldLat, FldLon)
    SELECT json_extract(value, '$.FldRanande'), json_extract(value, '$.FldTarikh'), json_extract(value, '$.FldTime'), json_extract(value, '$.FldLat'), json_extract(value, '$.FldLon')
    FROM json_each(@JsonDt)
    SET @strResult2 = CAST(@@ROWCOUNT AS varchar(20))
    SET @strResult1 = 'Ok'
END
