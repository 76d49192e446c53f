-- Schema of the back end's database cyvirioo_online: the tables and columns the code uses.

-- Tablet server of a customer (support renewal switches it on)
CREATE TABLE dbo.TblMain(FldImei nvarchar(50), fldCodeMoshtari nvarchar(50))
GO
-- Per-device SMS database, its connection string whole (GetConnectionString, SendSms)
CREATE TABLE TblMainSms(FldImei nvarchar(50), FldAddress nvarchar(500));
GO
-- Picture FTP accounts, backup links and the remote desk logs (GetPicFTPForAndroid, *LinkeBackupUser*, SaveLogBelnenoDesk, *SharingDesk)
CREATE TABLE tblFtpPic(Id int IDENTITY(1,1) PRIMARY KEY, fldFtpAddress nvarchar(200), fldCodeMoshtari nvarchar(50), fldUsername nvarchar(100), fldPassword nvarchar(100), fldLink nvarchar(500), fldType nvarchar(20));
CREATE TABLE tblLinkeBackupUser(ID int IDENTITY(1,1) PRIMARY KEY, fldShomareMoshtari nvarchar(50), fldLink nvarchar(1000), fldDate datetime DEFAULT GETDATE(), fldSharh nvarchar(500));
CREATE TABLE tblLogBelnenoDesk(fldCodeMoshtari nvarchar(50));
CREATE TABLE tblSharingDesk(Id bigint IDENTITY(1,1) PRIMARY KEY, fldHostID nvarchar(100), flddatetime datetime DEFAULT GETDATE());
GO
