-- Plain stand-in for the accounting program's procedure (not the real one): goods in stock with their price in the given price tier; the -Fast forms
-- only goods changed after @DateUpdate.
-- names: ShowListMojoodieAnbarForForooshAlvilor-New, ShowListMojoodieAnbarForForooshAlvilor-New2, ShowListMojoodieAnbarForForooshAlvilor-New3, ShowListMojoodieAnbarForForooshAlvilor-New4, ShowListMojoodieAnbarForForooshAlvilor-New5, ShowListMojoodieAnbarForForooshAlvilor-Fast
CREATE PROCEDURE dbo.ShowListMojoodieAnbarForForooshAlvilor @CodeVizitor nvarchar(50) = NULL, @fldCodeTasvie bigint = NULL, @DateUpdate datetime = NULL
AS
BEGIN
    SELECT k.fldCodeKala, k.fldNameKala, k.fldTedadJoz, k.fldCodeGroup, k.fldMojoodi, f.fldFee
    FROM tblKala k LEFT JOIN tblFee f ON f.fldCodeKala = k.fldCodeKala AND f.fldCodeTasvie = @fldCodeTasvie
    WHERE k.fldMojoodi > 0 AND (@DateUpdate IS NULL OR k.fldDateUpdate > @DateUpdate)
    ORDER BY k.fldCodeKala
END
