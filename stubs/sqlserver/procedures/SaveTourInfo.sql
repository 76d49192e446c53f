-- Plain stand-in for the accounting program's procedure (not the real one): saves the visit tour rows of the JSON array into tblTourVisitor, marked with
-- the sender's type ('' from the desktop program, ANDROID from the app).
CREATE PROCEDURE dbo.SaveTourInfo @JsonDt nvarchar(max), @Type nvarchar(20), @strResult1 varchar(2000) OUTPUT, @strResult2 varchar(2000) OUTPUT
AS
BEGIN
    IF json_valid(@JsonDt) = 0 OR json_array_length(@JsonDt) = 0
    BEGIN
        SET @strResult1 = 'error'
        SET @strResult2 = '0'
        RETURN
    END
    INSERT INTO tblTourVisitor (fldCodeVisitor, fldCodeTafzili, fldDay, fldDateVisit, fldType)
    SELECT json_extract(value, '$.fldCodeVisitor'), json_extract(value, '$.fldCodeTafzili'), json_extract(value, '$.fldDay'), json_extract(value, '$.fldDateVisit'), @Type
    FROM json_each(@JsonDt)
    SET @strResult2 = CAST(@@ROWCOUNT AS varchar(20))
    SET @strResult1 = 'Ok'
END
