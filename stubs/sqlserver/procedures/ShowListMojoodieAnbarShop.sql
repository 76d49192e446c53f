-- Plain stand-in for the accounting program's procedure (not the real one): the goods in stock, for the online shop.
CREATE PROCEDURE dbo.ShowListMojoodieAnbarShop AS
BEGIN
    SELECT fldCodeKala, fldNameKala, fldTedadJoz, fldCodeGroup, fldMojoodi FROM tblKala WHERE fldMojoodi > 0 ORDER BY fldCodeKala
END
