-- Schema of the draravio_online database: the tables and columns the code uses.

-- Shops and the address of each one's database, 'server]catalog]user]password' (ConnectionShop, ConnectToShop)
CREATE TABLE TblMainShop(fldCodeShop nvarchar(50), fldName nvarchar(200), FldAddress nvarchar(500));
GO
