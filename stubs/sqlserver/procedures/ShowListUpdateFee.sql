-- Plain stand-in for the accounting program's procedure (not the real one): the prices of the given price tier.
CREATE PROCEDURE dbo.ShowListUpdateFee @CodeVizitor nvarchar(50), @fldCodeTasvie bigint
AS
BEGIN
    SELECT fldCodeKala, fldCodeTasvie, fldFee FROM tblFee WHERE fldCodeTasvie = @fldCodeTasvie ORDER BY fldCodeKala
END
