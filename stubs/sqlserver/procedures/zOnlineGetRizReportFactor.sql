-- Plain stand-in for the accounting program's report procedures (not the real ones): the rows of the sales invoices of visitor
-- names: zOnlineGetRizReportFactor2, zOnlineGetRizReportFactor3, zOnlineGetRizReportFactor4, zOnlineGetRizReportFactor5, zOnlineGetRizReportFactor6, zOnlineGetRizReportFactor7, zOnlineGetRizReportFactor8, zOnlineGetRizReportFactor9, zOnlineGetRizeFactorForoosh
-- @CodeVasete (0 = every visitor), of invoice @ShomareFactor or @ShomareForoosh and of day @Date when given; with @count > 0,
-- page @page (from 1) of @count rows.
CREATE PROCEDURE dbo.zOnlineGetRizReportFactor @CodeVasete bigint = 0, @ShomareFactor nvarchar(50) = '', @ShomareForoosh nvarchar(50) = '', @Date nvarchar(20) = '',
    @page bigint = 0, @count bigint = 0
AS
BEGIN
    DECLARE @f bigint = 0, @d bigint = 0, @skip bigint = 0, @take bigint = 2147483647
    IF ISNULL(@ShomareFactor, '') <> '' SET @f = @ShomareFactor
    IF ISNULL(@ShomareForoosh, '') <> '' SET @f = @ShomareForoosh
    IF ISNULL(@Date, '') <> '' SET @d = @Date
    IF @count > 0
    BEGIN
        SET @skip = (@page - 1) * @count
        SET @take = @count
    END
    SELECT r.fldShomareFactor, r.fldDate, r.fldCodeTafsili, t.fldSharheTafzili, r.fldCodeVasete, r.fldCodeKala, k.fldNameKala, r.fldTedadJoz, r.fldFeeJoz, r.fldFeeKol
    FROM tblRizeForoosh r LEFT JOIN tblTafzili t ON t.fldCodeTafzili = r.fldCodeTafsili LEFT JOIN tblKala k ON k.fldCodeKala = r.fldCodeKala
    WHERE (@CodeVasete = 0 OR r.fldCodeVasete = @CodeVasete) AND (@f = 0 OR r.fldShomareFactor = @f) AND (@d = 0 OR r.fldDate = @d)
    ORDER BY r.fldShomareFactor, r.ID
    OFFSET @skip ROWS FETCH NEXT @take ROWS ONLY
END
