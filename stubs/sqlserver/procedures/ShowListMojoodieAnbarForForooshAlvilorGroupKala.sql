-- Plain stand-in for the accounting program's procedure (not the real one): goods in stock of the groups granted to the visitor in
-- tblGroupDastrasiKala; the -Fast form only goods changed after @DateUpdate.
-- names: ShowListMojoodieAnbarForForooshAlvilorGroupKala-New, ShowListMojoodieAnbarForForooshAlvilorGroupKala-New2, ShowListMojoodieAnbarForForooshAlvilorGroupKala-New3, ShowListMojoodieAnbarForForooshAlvilorGroupKala-New4, ShowListMojoodieAnbarForForooshAlvilorGroupKala-New5, ShowListMojoodieAnbarForForooshAlvilorGroupKala-Fast
CREATE PROCEDURE dbo.ShowListMojoodieAnbarForForooshAlvilorGroupKala @CodeVizitor nvarchar(50), @DateUpdate datetime = NULL
AS
BEGIN
    SELECT fldCodeKala, fldNameKala, fldTedadJoz, fldCodeGroup, fldMojoodi FROM tblKala
    WHERE fldMojoodi > 0 AND fldCodeGroup IN (SELECT fldCodeGroup FROM tblGroupDastrasiKala WHERE fldVizitor = @CodeVizitor)
      AND (@DateUpdate IS NULL OR fldDateUpdate > @DateUpdate)
    ORDER BY fldCodeKala
END
