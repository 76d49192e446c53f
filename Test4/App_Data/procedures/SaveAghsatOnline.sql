-- The back end's own procedure: stores one instalment of a payment plan and returns its ID.
CREATE PROCEDURE dbo.SaveAghsatOnline @fldCodeMoshtari nvarchar(50), @fldVam bigint, @fldGhest int, @fldDate int, @IDFromTableT bigint,
    @flagSabt int OUTPUT, @IDOutPut int OUTPUT
AS
BEGIN
    INSERT INTO dbo.tblAghsatOnline(fldCodeMoshtari, fldVam, fldGhest, fldDate, IDFromTableT) VALUES(@fldCodeMoshtari, @fldVam, @fldGhest, @fldDate, @IDFromTableT);
    SET @IDOutPut = SCOPE_IDENTITY();
    SET @flagSabt = 1;
END
