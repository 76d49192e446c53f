-- Plain stand-in for SQL Server (not the real thing): the accounting program's procedure that gives the balance
-- (debit less credit) of a detail account over the ledger rows up to document @Sanad.
CREATE PROCEDURE dbo.MandeTafzili @CodeTafzili nvarchar(10), @Sanad bigint, @Mande bigint OUTPUT
AS
BEGIN
    SELECT @Mande = ISNULL(SUM(fldBedehkar - fldBestankar), 0) FROM dbo.tblRizeSanad
    WHERE fldCodeTafzili = @CodeTafzili AND fldShomareSanad <= @Sanad;
END
