-- Schema of the zomorodo_online database: the tables and columns the code uses.

-- Device slots of each customer and the address of its database, 'server]catalog]user]password'; a free slot's
-- FldImei is a number under 15 characters (Connection, ConnectionByCodeMoshtari*, GetAllUsers, GetUserBy*,
-- TokenConnection, SaveTokenConnection, DisableTokenVisitor)
CREATE TABLE TblMain(ID bigint IDENTITY(1,1) PRIMARY KEY, FldImei nvarchar(50), fldCodeMoshtari nvarchar(50), fldName nvarchar(200), FldAddress nvarchar(500));
CREATE TABLE TblMainTtac(fldCodeMoshtari nvarchar(50), FldAddress nvarchar(500));
GO
-- App versions and picture FTP accounts (Version, GetPicFTP)
CREATE TABLE TblVersion(FldType nvarchar(20), FldVersion nvarchar(20), FldLink nvarchar(500));
CREATE TABLE tblFtpPic(Id int IDENTITY(1,1) PRIMARY KEY, fldFtpAddress nvarchar(200), fldCodeMoshtari nvarchar(50), fldUsername nvarchar(100), fldPassword nvarchar(100), fldLink nvarchar(500), fldType nvarchar(20));
GO
-- Training videos of the Android app, shown while fldVaziat=1 (GetVideoAmoozesh)
CREATE TABLE TblVideoLink(Id int IDENTITY(1,1) PRIMARY KEY, fldTitle nvarchar(200), fldLink nvarchar(500), fldVaziat int DEFAULT 1);
GO
-- Android app logs (written on the device check's connection: SaveVersionAndroidInfo, SaveErrorSmsBank, SaveAndroidLog)
CREATE TABLE TblVersionAndroidInfo(fldCodeMoshtari nvarchar(50), fldImei nvarchar(50), fldCodeVisitor nvarchar(50), fldNameVisitor nvarchar(100), fldDateVersion nvarchar(20),
  fldVersion nvarchar(20), fldNumberVersion nvarchar(20), fldDateSetup nvarchar(20), fldLastVersion nvarchar(20), fldTypeVersion nvarchar(20));
CREATE TABLE TblErrorSms(fldShomareMoshtari nvarchar(50), fldImei nvarchar(50), fldName nvarchar(100), fldDate nvarchar(20), fldTime nvarchar(20), fldMessage nvarchar(max),
  fldVersion nvarchar(20), fldVersionNumber nvarchar(20), fldAction nvarchar(100), fldCheck int);
CREATE TABLE draravio_user.TblAndroidLog(fldShomareMoshtari nvarchar(50), fldImei nvarchar(50), fldCodeVisitor nvarchar(50), fldNameVisitor nvarchar(100), fldDate nvarchar(20),
  fldTime nvarchar(20), fldMessage nvarchar(max), fldVersion nvarchar(20), fldVersionNumber nvarchar(20), fldAction nvarchar(100), fldCheck int);
GO

-- The upload FTP server (GetFTP, ticket attachments)
CREATE TABLE zomorodo_user.TblMainFTP(
    Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fldAddressFtp nvarchar(200),
    fldUser nvarchar(100),
    fldPass nvarchar(100));
GO
