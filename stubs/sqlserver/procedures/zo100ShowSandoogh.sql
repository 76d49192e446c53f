-- Plain stand-in for the accounting program's procedure (not the real one): the cash boxes.
CREATE PROCEDURE dbo.zo100ShowSandoogh AS BEGIN SELECT fldCodeSandoogh, fldNameSandoogh FROM tblSandoogh ORDER BY fldCodeSandoogh END
