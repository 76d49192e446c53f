-- Plain stand-in for the accounting program's procedure (not the real one): the customers whose balance is not zero.
CREATE PROCEDURE dbo.soorathesab AS BEGIN SELECT fldCodeTafzili, fldSharheTafzili, fldMande FROM tblTafzili WHERE fldMande <> 0 ORDER BY fldCodeTafzili END
