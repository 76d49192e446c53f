-- Plain stand-in for the accounting program's procedure (not the real one): customers with their balance, filtered by name; the -Fast form only those
-- changed after @DateUpdate.
-- names: ListeAshkhasBaMandeNew, ListeAshkhasBaMandeNew-v1, ListeAshkhasBaMande-Fast
CREATE PROCEDURE dbo.ListeAshkhasBaMande @Filter nvarchar(200), @DateUpdate datetime = NULL
AS
BEGIN
    SELECT fldCodeTafzili, fldSharheTafzili, fldCodeGroup, fldMande FROM tblTafzili
    WHERE fldSharheTafzili LIKE N'%' + @Filter + N'%' AND (@DateUpdate IS NULL OR fldDateUpdate > @DateUpdate)
    ORDER BY fldCodeTafzili
END
