-- Plain stand-in for the accounting program's procedure (not the real one): the customers of the groups granted to the visitor in tblGroupDastrasi,
-- with their balance; the -Fast form only those changed after @DateUpdate.
-- names: ListeAshkhasBaMandeGroupNew, ListeAshkhasBaMandeGroupNew-v1, ListeAshkhasBaMandeGroup-Fast
CREATE PROCEDURE dbo.ListeAshkhasBaMandeGroup @Filter nvarchar(200), @CodeVizitor nvarchar(50), @DateUpdate datetime = NULL
AS
BEGIN
    SELECT fldCodeTafzili, fldSharheTafzili, fldCodeGroup, fldMande FROM tblTafzili
    WHERE fldCodeGroup IN (SELECT fldCodeGroup FROM tblGroupDastrasi WHERE fldVizitor = @CodeVizitor)
      AND fldSharheTafzili LIKE N'%' + @Filter + N'%' AND (@DateUpdate IS NULL OR fldDateUpdate > @DateUpdate)
    ORDER BY fldCodeTafzili
END
