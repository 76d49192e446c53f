-- Schema of the SampleSalesDb database: the tables and columns the code uses.

-- Push tokens of devices (SaveToken2)
CREATE TABLE TblSetting(FldImei nvarchar(50), fldToken nvarchar(500));
GO
