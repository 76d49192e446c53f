-- Plain stand-in for the accounting program's procedure (not the real one): the rows of the sales invoices in the undelivered
-- names: ShowRizFactorForooshByHavale2
-- delivery groups (Havale) of the driver bound to device @imei in TblSetting, with goods and customer names.
CREATE PROCEDURE dbo.ShowRizFactorForooshByHavale @imei nvarchar(50)
AS
BEGIN
    SELECT h.fldShomareHavale, r.fldShomareFactor, r.fldCodeTafsili, t.fldSharheTafzili, r.fldCodeKala, k.fldNameKala, r.fldTedadJoz, r.fldFeeJoz, r.fldFeeKol
    FROM cyvirioo_majidfenlera.tblHavaleGroohi h INNER JOIN tblRizeForoosh r ON r.fldShomareFactor = h.fldShomareFactor
        LEFT JOIN tblTafzili t ON t.fldCodeTafzili = r.fldCodeTafsili LEFT JOIN tblKala k ON k.fldCodeKala = r.fldCodeKala
    WHERE h.fldVaziat = 0 AND h.fldCodeRanande = (SELECT TOP (1) FldC_Visitor FROM TblSetting WHERE FldImei = @imei)
    ORDER BY h.fldShomareHavale, r.fldShomareFactor, r.ID
END
