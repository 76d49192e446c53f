-- Plain stand-in for the accounting program's procedure (not the real one): the sales invoices in the delivery groups (Havale)
-- of driver @C_Ranadeh (or the driver bound to device @imei), of group @ShomareHavale when given, only the undelivered groups
-- when @flag = 1: one row per invoice with its customer and total.
CREATE PROCEDURE dbo.ShowFactorForooshByHavale @imei nvarchar(50) = '', @C_Ranadeh nvarchar(50) = '', @flag int = 0, @ShomareHavale nvarchar(50) = ''
AS
BEGIN
    DECLARE @r bigint = 0, @h bigint = 0
    IF ISNULL(@C_Ranadeh, '') <> '' SET @r = @C_Ranadeh
    ELSE SELECT @r = FldC_Visitor FROM TblSetting WHERE FldImei = @imei
    IF ISNULL(@ShomareHavale, '') <> '' SET @h = @ShomareHavale
    SELECT h.fldShomareHavale, r.fldShomareFactor, r.fldDate, r.fldCodeTafsili, t.fldSharheTafzili, SUM(r.fldFeeKol) AS fldJameFactor, h.fldVaziat
    FROM cyvirioo_majidfenlera.tblHavaleGroohi h INNER JOIN tblRizeForoosh r ON r.fldShomareFactor = h.fldShomareFactor
        LEFT JOIN tblTafzili t ON t.fldCodeTafzili = r.fldCodeTafsili
    WHERE h.fldCodeRanande = @r AND (@h = 0 OR h.fldShomareHavale = @h) AND (@flag <> 1 OR h.fldVaziat = 0)
    GROUP BY h.fldShomareHavale, r.fldShomareFactor, r.fldDate, r.fldCodeTafsili, t.fldSharheTafzili, h.fldVaziat
    ORDER BY h.fldShomareHavale, r.fldShomareFactor
END
