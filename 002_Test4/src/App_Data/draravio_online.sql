-- Schema of the draravio_online database: the tables and columns the code uses.

-- Shops and the address of each one's database, 'server]catalog]user]password' (ConnectionShop, ConnectToShop)
CREATE TABLE TblMainShop(fldCodeShop nvarchar(50), fldName nvarchar(200), FldAddress nvarchar(500));
GO
-- Device slots of each customer and the address of its database (TokenConnection, SaveTokenConnection, the Android logs' device check)
CREATE TABLE TblMain(ID bigint IDENTITY(1,1) PRIMARY KEY, fldImei nvarchar(50), fldCodeMoshtari nvarchar(50), FldAddress nvarchar(500));
GO
-- Android app logs (SaveVersionAndroidInfo, SaveErrorSmsBank, SaveAndroidLog)
CREATE TABLE TblVersionAndroidInfo(fldCodeMoshtari nvarchar(50), fldImei nvarchar(50), fldCodeVisitor nvarchar(50), fldNameVisitor nvarchar(100), fldDateVersion nvarchar(20),
  fldVersion nvarchar(20), fldNumberVersion nvarchar(20), fldDateSetup nvarchar(20), fldLastVersion nvarchar(20), fldTypeVersion nvarchar(20));
CREATE TABLE TblErrorSms(fldShomareMoshtari nvarchar(50), fldImei nvarchar(50), fldName nvarchar(100), fldDate nvarchar(20), fldTime nvarchar(20), fldMessage nvarchar(max),
  fldVersion nvarchar(20), fldVersionNumber nvarchar(20), fldAction nvarchar(100), fldCheck int);
CREATE TABLE draravio_user.TblAndroidLog(fldShomareMoshtari nvarchar(50), fldImei nvarchar(50), fldCodeVisitor nvarchar(50), fldNameVisitor nvarchar(100), fldDate nvarchar(20),
  fldTime nvarchar(20), fldMessage nvarchar(max), fldVersion nvarchar(20), fldVersionNumber nvarchar(20), fldAction nvarchar(100), fldCheck int);
GO
