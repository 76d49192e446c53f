-- Plain stand-in for the accounting program's procedure (not the real one): the account statement of detail account @CodeTafzili
-- names: zOnlineShowSooratHesabNew2
-- from its ledger rows dated @bigDateMin..@bigDateMax (of visitor @visitor when given), with the running balance (carrying the earlier
-- balance when @flagMande = 1), oldest first when @intOrder = 1; @SumBedGhabl and @SumBesGhabl are the debits and credits before @bigDateMin.
CREATE PROCEDURE dbo.zOnlineShowSooratHesabNew @CodeTafzili nvarchar(50), @bigDateMin nvarchar(20) = '', @bigDateMax nvarchar(20) = '', @flagMande int = 1, @intOrder int = 1,
    @SumBedGhabl bigint OUTPUT, @SumBesGhabl bigint OUTPUT, @visitor nvarchar(50) = ''
AS
BEGIN
    DECLARE @az bigint = 0, @ta bigint = 99999999, @v bigint = 0, @ghabl bigint = 0
    IF ISNULL(@bigDateMin, '') <> '' SET @az = @bigDateMin
    IF ISNULL(@bigDateMax, '') <> '' SET @ta = @bigDateMax
    IF ISNULL(@visitor, '') <> '' SET @v = @visitor
    SELECT @SumBedGhabl = ISNULL(SUM(fldBedehkar), 0), @SumBesGhabl = ISNULL(SUM(fldBestankar), 0) FROM tblRizeSanad
    WHERE fldCodeTafzili = @CodeTafzili AND fldDate < @az AND (@v = 0 OR fldCodeVasete = @v)
    IF @flagMande = 1 SET @ghabl = @SumBedGhabl - @SumBesGhabl
    SELECT fldShomareSanad, fldDate, fldSharh, fldBedehkar, fldBestankar, @ghabl + SUM(fldBedehkar - fldBestankar) OVER (ORDER BY fldDate, ID) AS fldMande
    FROM tblRizeSanad
    WHERE fldCodeTafzili = @CodeTafzili AND fldDate BETWEEN @az AND @ta AND (@v = 0 OR fldCodeVasete = @v)
    ORDER BY CASE WHEN @intOrder = 1 THEN fldDate ELSE -fldDate END, ID
END
