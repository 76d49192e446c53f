-- Schema of the zomorodo_online database: the tables and columns the code uses.

-- Customers and the address of each one's database, 'server]catalog]user]password' (Connection, ConnectionByCodeMoshtari*, GetAllUsers, GetUserBy*)
CREATE TABLE TblMain(FldImei nvarchar(50), fldCodeMoshtari nvarchar(50), fldName nvarchar(200), FldAddress nvarchar(500));
CREATE TABLE TblMainTtac(fldCodeMoshtari nvarchar(50), FldAddress nvarchar(500));
GO
-- App versions and picture FTP accounts (Version, GetPicFTP)
CREATE TABLE TblVersion(FldType nvarchar(20), FldVersion nvarchar(20), FldLink nvarchar(500));
CREATE TABLE tblFtpPic(Id int IDENTITY(1,1) PRIMARY KEY, fldFtpAddress nvarchar(200), fldCodeMoshtari nvarchar(50), fldUsername nvarchar(100), fldPassword nvarchar(100), fldLink nvarchar(500), fldType nvarchar(20));
GO
-- Training videos of the Android app, shown while fldVaziat=1 (GetVideoAmoozesh)
CREATE TABLE TblVideoLink(Id int IDENTITY(1,1) PRIMARY KEY, fldTitle nvarchar(200), fldLink nvarchar(500), fldVaziat int DEFAULT 1);
GO

-- The upload FTP server (GetFTP, ticket attachments)
CREATE TABLE zomorodo_user.TblMainFTP(
    Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fldAddressFtp nvarchar(200),
    fldUser nvarchar(100),
    fldPass nvarchar(100));
GO
