-- Schema of the tax (Moadian) database, classMoadian's: the tables and columns the code uses.

-- One tax record a customer (SaveTax, SaveTidTax, GetTidTax)
CREATE TABLE draravio_moadian.tblTax(ID int IDENTITY(1,1) PRIMARY KEY, CodeMoshtari nvarchar(50), privateKey nvarchar(max), memory nvarchar(max), fldShenaseOK bigint);
GO
