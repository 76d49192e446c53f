-- Plain stand-in for the accounting program's procedure (not the real one): the firm's own bank accounts.
CREATE PROCEDURE dbo.ShowBankeMa AS BEGIN SELECT fldCodeHesab, fldNameBank, fldShomareHesab FROM tblBankeMa ORDER BY fldCodeHesab END
