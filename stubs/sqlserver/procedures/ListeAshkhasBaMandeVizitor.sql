-- Plain stand-in for the accounting program's procedure (not the real one): the visitor's own customers with their balance; the -Fast form only those
-- changed after @DateUpdate.
-- names: ListeAshkhasBaMandeVizitorNew, ListeAshkhasBaMandeVizitorNew-v1, ListeAshkhasBaMandeVizitor-Fast
CREATE PROCEDURE dbo.ListeAshkhasBaMandeVizitor @Filter nvarchar(200), @CodeVizitor nvarchar(50), @DateUpdate datetime = NULL
AS
BEGIN
    SELECT fldCodeTafzili, fldSharheTafzili, fldCodeGroup, fldMande FROM tblTafzili
    WHERE fldCodeVisitor = @CodeVizitor AND fldSharheTafzili LIKE N'%' + @Filter + N'%' AND (@DateUpdate IS NULL OR fldDateUpdate > @DateUpdate)
    ORDER BY fldCodeTafzili
END
