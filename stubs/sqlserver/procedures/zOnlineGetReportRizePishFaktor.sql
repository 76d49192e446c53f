-- Plain stand-in for the accounting program's procedure (not the real one): the rows of pre-invoice @fldShomareFactor sent by
-- visitor @CodeVasete (0 = any) for customer @CTafsili ('' = any), each with its amount (units and cartons at the unit price).
CREATE PROCEDURE dbo.zOnlineGetReportRizePishFaktor @CodeVasete nvarchar(50) = '0', @CTafsili nvarchar(50) = '', @fldShomareFactor nvarchar(50)
AS
BEGIN
    SELECT p.fldShomareFactor, p.fldDate, p.fldCodeTafsili, p.fldCodeKala, p.fldSharhKala, p.fldTedadJoz, p.fldTedadCarton, p.fldFeeJoz,
        (CAST(p.fldTedadJoz AS bigint) + CAST(p.fldTedadCarton AS bigint) * ISNULL(k.fldTedadJoz, 1)) * CAST(p.fldFeeJoz AS bigint) AS fldMablagh
    FROM tblPishPishFaktor p LEFT JOIN tblKala k ON k.fldCodeKala = p.fldCodeKala
    WHERE p.fldShomareFactor = @fldShomareFactor AND (@CodeVasete = '0' OR p.fldCodeVasete = @CodeVasete) AND (ISNULL(@CTafsili, '') = '' OR p.fldCodeTafsili = @CTafsili)
    ORDER BY p.ID
END
