-- Plain stand-in for the accounting program's procedure (not the real one): the delivery groups (Havale) of driver @C_Ranadeh,
-- names: ShowHavaleGoroohiByRanadeh, ShowHavaleGoroohiByRanadeh2
-- or of the driver bound to device @imei in TblSetting: one row per group with its invoices' count and total; with @flag = 1,
-- only the groups changed after @DateUpdate ('0' = all).
CREATE PROCEDURE dbo.ShowHavaleGoroohi @imei nvarchar(50) = '', @C_Ranadeh nvarchar(50) = '', @flag int = 0, @DateUpdate nvarchar(50) = '0'
AS
BEGIN
    DECLARE @r bigint = 0, @since datetime = '1900-01-01'
    IF ISNULL(@C_Ranadeh, '') <> '' SET @r = @C_Ranadeh
    ELSE SELECT @r = FldC_Visitor FROM TblSetting WHERE FldImei = @imei
    IF @flag = 1 AND ISNULL(@DateUpdate, '0') <> '0' SET @since = @DateUpdate
    SELECT h.fldShomareHavale, h.fldDate, h.fldCodeRanande, COUNT(DISTINCT h.fldShomareFactor) AS fldTedadFactor, SUM(r.fldFeeKol) AS fldJameHavale,
        MAX(h.fldDateUpdate) AS fldDateUpdate
    FROM cyvirioo_majidfenlera.tblHavaleGroohi h LEFT JOIN tblRizeForoosh r ON r.fldShomareFactor = h.fldShomareFactor
    WHERE h.fldCodeRanande = @r AND h.fldDateUpdate > @since
    GROUP BY h.fldShomareHavale, h.fldDate, h.fldCodeRanande
    ORDER BY h.fldShomareHavale
END
