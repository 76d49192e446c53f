-- Schema of the back end's database cyvirioo_online: the tables and columns the code uses.

-- Tablet server of a customer (support renewal switches it on)
CREATE TABLE dbo.TblMain(FldImei nvarchar(50), fldCodeMoshtari nvarchar(50))
GO
