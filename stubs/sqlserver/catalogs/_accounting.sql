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

-- Android visitor app (J10-J16): device slots and settings, tokens, goods, customers, prices, groups, gifts, lists, uploads
CREATE TABLE TblSetting(FldId bigint IDENTITY(1,1) PRIMARY KEY, FldImei nvarchar(50), FldC_Visitor nvarchar(50), FldN_Visitor nvarchar(100), fldToken nvarchar(500),
  FldDastrasiAshkhas int, FldDastrasiKala int);
CREATE TABLE tblTafzili(fldCodeTafzili nvarchar(50), fldSharheTafzili nvarchar(200), fldCodeGroup nvarchar(50), fldCodeVisitor nvarchar(50), fldMande bigint DEFAULT 0, fldDateUpdate datetime DEFAULT GETDATE());
CREATE TABLE tblKala(fldCodeKala nvarchar(50), fldNameKala nvarchar(200), fldTedadJoz int DEFAULT 1, fldCodeGroup nvarchar(50), fldMojoodi bigint DEFAULT 0, fldDateUpdate datetime DEFAULT GETDATE());
CREATE TABLE tblDaftarcheTell(fldIdDaftarche bigint, fldCodeTafzili nvarchar(50), fldName nvarchar(100), fldShomare nvarchar(50));
CREATE TABLE tblPishPishFaktor(ID bigint IDENTITY(1,1) PRIMARY KEY, fldRadif nvarchar(20), fldCodeAnbar nvarchar(20), fldShomareFactor nvarchar(50), fldNahveTasvie nvarchar(20),
  fldCodeTafsili nvarchar(50), fldCodeKala nvarchar(50), fldSharhKala nvarchar(200), fldFeeJoz nvarchar(20), fldTedadJoz nvarchar(20), fldTedadCarton nvarchar(20), fldDate nvarchar(20),
  fldLat nvarchar(30), fldLon nvarchar(30), fldCodeVasete nvarchar(50), fldTozihat nvarchar(500), fldTozihatRecord nvarchar(500), fldShomareFactorReal nvarchar(50));
CREATE TABLE tblTempDaryaft(ID bigint IDENTITY(1,1) PRIMARY KEY, fldShomareDaryaft int, fldMablaghDaryafti nvarchar(30), FldMablaghTakhfif nvarchar(30), FldSharhTakhfif nvarchar(500),
  fldShomareSanad int, fldCodeTafzili nvarchar(50), fldSharh nvarchar(500), fldCodeVaste nvarchar(50), fldCodeSandoogh nvarchar(20), fldCodeBank nvarchar(20), fldDateDaryaft nvarchar(20),
  fldType nvarchar(20), fldShomareDaryaftReal nvarchar(50), fldShomareCheck int);
CREATE TABLE tblTempCheckDaryafti(ID bigint IDENTITY(1,1) PRIMARY KEY, fldShomareCheck nvarchar(50), fldShomareHesab nvarchar(50), fldDateSarResid nvarchar(20), fldCodeBank nvarchar(20),
  fldShobe nvarchar(100), fldMablagh nvarchar(30), fldCodesahebecheck nvarchar(50), fldShomareDaryafti nvarchar(50), fldSharhDaryaft nvarchar(500), fldCodeVaste nvarchar(50));
CREATE TABLE zomorodo_majidfenlera.tblSettingMovaghat(Id bigint IDENTITY(1,1) PRIMARY KEY, fldTokenId nvarchar(50), fldNameVisitor nvarchar(100), fldVaziat int,
  fldSharh nvarchar(200), fldVersion nvarchar(20), fldVersionNumber nvarchar(20), fldDate nvarchar(20));
CREATE TABLE tblControlPanel(fldVersionAndroid int);
CREATE TABLE tblFee(fldCodeKala nvarchar(50), fldCodeTasvie bigint, fldFee bigint);
CREATE TABLE tblTasvie(fldCode bigint, fldName nvarchar(100));
CREATE TABLE tblGroupAshkhas(fldGroupId bigint, fldGroupName nvarchar(100));
CREATE TABLE tblGroupKala(fldGroupId bigint, fldGroupName nvarchar(100));
CREATE TABLE tblGroupDastrasi(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeGroup bigint, fldVizitor nvarchar(50));
CREATE TABLE tblGroupDastrasiKala(fldCodeGroup bigint, fldVizitor nvarchar(50));
CREATE TABLE tblEshantionVisitori(fldCodeKala nvarchar(50), fldTedadEshantion int, fldCountForoosh int, fldVaziat int, fldCodeVisitor nvarchar(50), fldDateUpdate datetime DEFAULT GETDATE());
CREATE TABLE tblEshantionTabaghati(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeKalaForoosh nvarchar(50), fldShomareTabaghe int, fldTedadForoosh int, fldCodeKalaEshantion nvarchar(50), fldTedadEshantion int);
CREATE TABLE tblEshantionGroupTabaghati2(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeGroupKala bigint, fldShomareTabaghe int, fldTedadForoosh int, fldCodeGroupKalaEshantion bigint, fldTedadEshantion int);
CREATE TABLE tblDeleteList(fldType nvarchar(50), fldCode nvarchar(50), fldDateUpdate datetime DEFAULT GETDATE());
CREATE TABLE tblSendPics(fldCodeKala nvarchar(50), fldLink nvarchar(500));
CREATE TABLE tblGalleryPic(fldCodeKala nvarchar(50), fldLink nvarchar(500));
CREATE TABLE tblTanzimatAndroid(fldName nvarchar(100), fldValue nvarchar(200));
CREATE TABLE tblSandoogh(fldCodeSandoogh bigint, fldNameSandoogh nvarchar(100));
CREATE TABLE tblBank(fldCodeBank bigint, fldNameBank nvarchar(100));
CREATE TABLE tblBankeMa(fldCodeHesab bigint, fldNameBank nvarchar(100), fldShomareHesab nvarchar(50));
CREATE TABLE TblAshkhasNew(ID bigint IDENTITY(1,1) PRIMARY KEY, FldCodeTafzili nvarchar(50), fldCodeTafziliMovaghat nvarchar(50), FldSharheTafzili nvarchar(200), FldVisitor nvarchar(50),
  FldTell nvarchar(50), FldMobile nvarchar(50), FldAddress nvarchar(500), FldCodeGroup nvarchar(50), FldCodeMeli nvarchar(20), fldCodePosti nvarchar(20), FldShomareHesab nvarchar(50),
  FldLat nvarchar(30), FldLon nvarchar(30));
CREATE TABLE tblTourVisitor(ID bigint IDENTITY(1,1) PRIMARY KEY, fldCodeVisitor nvarchar(50), fldCodeTafzili nvarchar(50), fldDay nvarchar(20), fldDateVisit nvarchar(20), fldType nvarchar(20));
CREATE TABLE TblGpsVisitor(FldId bigint IDENTITY(1,1) PRIMARY KEY, FldVisitor bigint, FldTarikh bigint, FldTime bigint, FldLat nvarchar(30), FldLon nvarchar(30));
CREATE TABLE TblGpsTozie(FldId bigint IDENTITY(1,1) PRIMARY KEY, FldRanande nvarchar(50), FldTarikh nvarchar(20), FldTime nvarchar(20), FldLat nvarchar(30), FldLon nvarchar(30));
CREATE TABLE TblLocation(FldC_Tafzili nvarchar(50), FldLat nvarchar(30), FldLon nvarchar(30));
GO
-- Reports, notifications and distribution (J17-J19): sales invoice rows, ledger rows, notifications to visitors,
-- delivery groups (Havale) of invoices per driver, driver device slots and pending driver registrations
CREATE TABLE tblRizeForoosh(ID bigint IDENTITY(1,1) PRIMARY KEY, fldShomareFactor bigint, fldDate bigint, fldCodeTafsili bigint, fldCodeVasete bigint, fldCodeKala bigint,
  fldSharhKala nvarchar(250), fldTedadJoz decimal(18,3), fldFeeJoz decimal(18,0), fldFeeKol decimal(18,0));
CREATE TABLE tblRizeSanad(ID bigint IDENTITY(1,1) PRIMARY KEY, fldShomareSanad bigint, fldDate bigint, fldCodeTafzili nvarchar(50), fldCodeVasete bigint, fldSharh nvarchar(250),
  fldBedehkar decimal(18,0), fldBestankar decimal(18,0));
CREATE TABLE tblSendNotification(Id bigint IDENTITY(1,1) PRIMARY KEY, fldCodeVasete bigint, fldImei nvarchar(50), fldTitle nvarchar(200), fldMatn nvarchar(1000), fldVaziat int DEFAULT 0);
CREATE TABLE cyvirioo_majidfenlera.tblHavaleGroohi(ID bigint IDENTITY(1,1) PRIMARY KEY, fldShomareHavale bigint, fldShomareFactor bigint, fldCodeRanande bigint, fldDate bigint,
  fldVaziat int DEFAULT 0, fldDateUpdate datetime DEFAULT GETDATE());
CREATE TABLE tblSettingTozie(FldId bigint IDENTITY(1,1) PRIMARY KEY, FldImei nvarchar(50), FldN_Ranandeh nvarchar(100), fldToken nvarchar(500));
CREATE TABLE cyvirioo_majidfenlera.tblSettingMovaghatTozie(ID bigint IDENTITY(1,1) PRIMARY KEY, fldTokenId nvarchar(50), fldNameRanande nvarchar(100), fldVaziat int,
  fldSharh nvarchar(200), fldTokenPush nvarchar(500));
GO
