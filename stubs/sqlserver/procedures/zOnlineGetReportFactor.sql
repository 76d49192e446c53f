-- Plain stand-in for the accounting program's report procedures (not the real ones): the sales invoices of visitor @CodeVasete
-- names: zOnlineGetReportFactor2, zOnlineGetReportFactor3, zOnlineGetReportFactorForoosh, zOnlineGetReportMoshtari, zOnlineGetReportMoshtari2, zOnlineGetReportMoshtari3, zOnlineGetReportVisitor
-- (0 = every visitor) dated @DateAz..@DateTa (yyyymmdd, '' = open), of customer @CTafsili or @CodeTafzili when given: one row per invoice with its total.
CREATE PROCEDURE dbo.zOnlineGetReportFactor @CodeVasete bigint = 0, @CTafsili nvarchar(50) = '', @CodeTafzili nvarchar(50) = '', @CodeSuperVisor nvarchar(50) = '',
    @DateAz nvarchar(20) = '', @DateTa nvarchar(20) = ''
AS
BEGIN
    DECLARE @az bigint = 0, @ta bigint = 99999999, @c bigint = 0
    IF ISNULL(@DateAz, '') <> '' SET @az = @DateAz
    IF ISNULL(@DateTa, '') <> '' SET @ta = @DateTa
    IF ISNULL(@CTafsili, '') <> '' SET @c = @CTafsili
    IF ISNULL(@CodeTafzili, '') <> '' SET @c = @CodeTafzili
    SELECT r.fldShomareFactor, r.fldDate, r.fldCodeTafsili, t.fldSharheTafzili, r.fldCodeVasete, COUNT(*) AS fldTedadRadif, SUM(r.fldFeeKol) AS fldJameFactor
    FROM tblRizeForoosh r LEFT JOIN tblTafzili t ON t.fldCodeTafzili = r.fldCodeTafsili
    WHERE (@CodeVasete = 0 OR r.fldCodeVasete = @CodeVasete) AND (@c = 0 OR r.fldCodeTafsili = @c) AND r.fldDate BETWEEN @az AND @ta
    GROUP BY r.fldShomareFactor, r.fldDate, r.fldCodeTafsili, t.fldSharheTafzili, r.fldCodeVasete
    ORDER BY r.fldDate, r.fldShomareFactor
END
