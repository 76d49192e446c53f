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
-- Distribution devices and the address of each one's database (ConnectionTozie, TozieTokenConnection*, GetTozieTokenData)
CREATE TABLE TblMainTozie(ID bigint IDENTITY(1,1) PRIMARY KEY, fldImei nvarchar(50), fldCodeMoshtari nvarchar(50), FldAddress nvarchar(500));
GO
-- Ads for the visitors' app (GetNotification2)
CREATE TABLE TblTablighVisitor(Id bigint IDENTITY(1,1) PRIMARY KEY, FldTitle nvarchar(200), FldMessage nvarchar(1000), FldDate nvarchar(20), FldTime nvarchar(20),
  FldVaziat int DEFAULT 0, FldDateEnd nvarchar(20), FldTimeEnd nvarchar(20), FldLink nvarchar(500), FldType int);
GO
