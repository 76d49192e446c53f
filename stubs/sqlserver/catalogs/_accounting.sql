-- Plain stand-in for SQL Server (not the real thing): schema of a customer's accounting database
-- (the desktop accounting program's per-customer catalog). Applied to any catalog that has no schema file of its own.

-- Bank SMS received on the customer's device, fetched by the back end's SendSms (updateVaziat marks them sent)
CREATE TABLE tblRizeSmsBank(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeMoshtari nvarchar(50), fldMatn nvarchar(max), fldVaziat nvarchar(10) DEFAULT 'no');
GO
-- Online shop (ConnectionShop's catalog): users, addresses, display tables, the shop's SMS account
CREATE TABLE tblShopUser(Id int IDENTITY(1,1) PRIMARY KEY, FldMobile nvarchar(20), FldName nvarchar(100), FldCodeMeli nvarchar(20), FldPassword nvarchar(100),
  FldDateSignUp nvarchar(20), FldPersonelPic nvarchar(500), FldActive int, FldEmail nvarchar(100), FldTell nvarchar(20), FldState nvarchar(50), FldCity nvarchar(50), FldToken nvarchar(500));
CREATE TABLE tblShopAddressUser(fldUserId nvarchar(20), fldState nvarchar(50), fldCity nvarchar(50), fldAddress nvarchar(500), fldPelak nvarchar(20),
  fldVahed nvarchar(20), fldPostalCode nvarchar(20), fldSelect nvarchar(5));
CREATE TABLE TblShopSlider(ID int IDENTITY(1,1) PRIMARY KEY, fldPic nvarchar(500), fldLink nvarchar(500));
CREATE TABLE TblShopColor(ID int IDENTITY(1,1) PRIMARY KEY, fldName nvarchar(50), fldCode nvarchar(20));
CREATE TABLE tblShopKhasise(ID int IDENTITY(1,1) PRIMARY KEY, fldName nvarchar(100));
CREATE TABLE tblShopKhasiseKala(ID int IDENTITY(1,1) PRIMARY KEY, fldCodeKala bigint, fldIdKhasise int, fldMeghdar nvarchar(200));
CREATE TABLE tblShopPicKala(ID int IDENTITY(1,1) PRIMARY KEY, fldCodeKala bigint, fldPic nvarchar(500));
CREATE TABLE tblShopState(ID int IDENTITY(1,1) PRIMARY KEY, fldName nvarchar(50));
CREATE TABLE tblShopCity(ID int IDENTITY(1,1) PRIMARY KEY, fldStateId int, fldName nvarchar(50));
CREATE TABLE TblShopSmsServer(fldUsername nvarchar(50), fldPassword nvarchar(50), fldNumberSender nvarchar(20));
GO
