-- Plain stand-in for the accounting program's procedure (not the real one): the banks a customer's cheque may be drawn on.
CREATE PROCEDURE dbo.ShowBankeMoshtari AS BEGIN SELECT fldCodeBank, fldNameBank FROM tblBank ORDER BY fldCodeBank END
