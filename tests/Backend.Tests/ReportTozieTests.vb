' Reports (J17), notifications, ads and videos (J18), distribution and drivers (J19), over HTTP on the running back end.
Public Class ReportTozieTests
    Shared ReadOnly Js As New Web.Script.Serialization.JavaScriptSerializer()

    Shared Function Rows(json As String) As Object()
        ' Each JSON object becomes a Dictionary(Of String, Object), so rows are indexed by field
        ' name. Values sent as JSON strings stay strings, which is why the tests compare with
        ' "350" and similar.
        Return Js.Deserialize(Of Object())(json)
    End Function

    ' Test data: a device Imei mapped in zomorodo_online to customer catalog cat, bound in its TblSetting to visitor code.
    Shared Sub Device(cat As String, code As String, imei As String, visitor As String)
        ' The catalog name sits in the second ]-separated field of FldAddress, next to the address
        ' and credentials parts. That field ties the device to the catalog cat used below.
        Sql("zomorodo_online", $"INSERT INTO TblMain(FldImei, fldCodeMoshtari, fldName, FldAddress) VALUES ('{imei}', '{code}', N'te', '127.0.0.1]{cat}]u]p')")
        Sql(cat, $"INSERT INTO TblSetting(FldImei, FldC_Visitor, FldN_Visitor) VALUES ('{imei}', '{visitor}', N'v{visitor}')")
    End Sub

    ' Sales invoices (no web method writes tblRizeForoosh): two of visitor 7 on two days, one of visitor 8.
    Shared Sub Sales(cat As String)
        ' Invoice 1001 has two lines, 200 + 150 = 350, for shop 501 by visitor 7. Invoice 1002 is
        ' 100 for shop 502, also by visitor 7. Invoice 1003 is 200 by visitor 8.
        Sql(cat, "INSERT INTO tblKala(fldCodeKala, fldNameKala, fldTedadJoz) VALUES ('11', N'Tea', 12), ('12', N'Rice', 10);
            INSERT INTO tblTafzili(fldCodeTafzili, fldSharheTafzili) VALUES ('501', N'Shop A'), ('502', N'Shop B');
            INSERT INTO tblRizeForoosh(fldShomareFactor, fldDate, fldCodeTafsili, fldCodeVasete, fldCodeKala, fldSharhKala, fldTedadJoz, fldFeeJoz, fldFeeKol) VALUES
            (1001, 14030105, 501, 7, 11, N'Tea', 2, 100, 200), (1001, 14030105, 501, 7, 12, N'Rice', 3, 50, 150),
            (1002, 14030210, 502, 7, 11, N'Tea', 1, 100, 100), (1003, 14030210, 501, 8, 12, N'Rice', 4, 50, 200)")
    End Sub

    <Fact>
    Public Sub ReportsSelectTheVisitorsRows()
        Device("te_rep", "te-c1", "te-imei-rep", "7")
        Sales("te_rep")
        ' Empty shop and date fields apply no filter. Visitor 7 therefore gets 1001 and 1002 but
        ' not visitor 8's 1003.
        Dim f = Rows(CallMethod("GetReportFactor", "Imei", "te-imei-rep", "CodeVisitor", "7", "CodeTafsili", "", "DateAz", "", "DateTa", ""))
        Assert.Equal({"1001", "1002"}, f.Select(Function(r) CStr(r("fldShomareFactor"))))
        Assert.Equal("350", f(0)("fldJameFactor"))
        Assert.Equal("Shop A", f(0)("fldSharheTafzili"))
        Dim riz = Rows(CallMethod("GetRizReportFactor2", "Imei", "te-imei-rep", "ShomareFactor", "1001", "CodeVisitor", "7"))
        ' The lines come back in the order they were inserted.
        Assert.Equal({"Tea", "Rice"}, riz.Select(Function(r) CStr(r("fldNameKala"))))
        ' This lookup goes by customer code and has no visitor filter, so visitor 8's invoice 1003
        ' is returned.
        Assert.Contains("""fldNameKala"":""Rice""", CallMethod("GetFactorForoosh", "CodeMoshtari", "te-c1", "ShomareFactor", "1003"))

        ' Row 1 is dated before the report range; rows 2 and 3 fall inside it.
        Sql("te_rep", "INSERT INTO tblRizeSanad(fldShomareSanad, fldDate, fldCodeTafzili, fldCodeVasete, fldSharh, fldBedehkar, fldBestankar) VALUES
            (1, 14021201, '501', 7, N'old', 500, 0), (2, 14030105, '501', 7, N'invoice', 350, 0), (3, 14030106, '501', 7, N'cash', 0, 300)")
        Dim s = Rows(CallMethod("ShowSooratHesabNew", "Imei", "te-imei-rep", "CodeTafzili", "501", "DateAz", "14030101", "DateTa", "14031229"))
        ' Row 1's debit of 500, before the range, carries in as the opening balance. Adding 350
        ' gives 850 and subtracting 300 gives 550, one balance per row inside the range.
        Assert.Equal({"850", "550"}, s.Select(Function(r) CStr(r("fldMande"))))
    End Sub

    <Fact>
    Public Sub DateRangePagingAndUnknownImei()
        Device("te_rng", "te-c2", "te-imei-rng", "7")
        Sales("te_rng")
        Dim inRange = CallMethod("GetReportFactor2", "Imei", "te-imei-rng", "CodeVisitor", "7", "DateAz", "14030101", "DateTa", "14030131")
        ' Only 1001, dated 14030105, falls in 14030101-14030131. 1002 is dated in the second
        ' month.
        Assert.Equal({"1001"}, Rows(inRange).Select(Function(r) CStr(r("fldShomareFactor"))))
        Assert.Equal("No Result", CallMethod("GetReportMoshtari", "Imei", "te-imei-rng", "CodeVisitor", "7", "CodeTafsili", "501", "DateAz", "14030301", "DateTa", "14030331"))

        ' Pages of two rows over visitor 7's three invoice lines: two for 1001 and one for 1002.
        Dim page = Function(p As String) CallMethod("GetAllData", "Imei", "te-imei-rng", "CodeVisitor", "7", "page", p, "count", "2", "NameMethod", "GetRizReportFactor8")
        Assert.Equal({"1001", "1001"}, Rows(page("1")).Select(Function(r) CStr(r("fldShomareFactor"))))
        Assert.Equal({"1002"}, Rows(page("2")).Select(Function(r) CStr(r("fldShomareFactor"))))
        ' A page past the last row answers No Result.
        Assert.Equal("No Result", page("3"))
        ' The count covers the same three lines.
        Assert.Equal("3", CallMethod("GetDataCount", "Imei", "te-imei-rng", "CodeVisitor", "7", "NameMethod", "GetRizReportFactor9"))

        ' A device unknown to zomorodo_online gives No Result from every method.
        Assert.Equal("No Result", CallMethod("GetReportFactor", "Imei", "te-no-such", "CodeVisitor", "7", "CodeTafsili", "", "DateAz", "", "DateTa", ""))
        Assert.Equal("No Result", CallMethod("GetVideoAmoozesh", "imei", "te-no-such"))
        Assert.Equal("No Result", CallMethod("ShowHavaleGoroohiByRanadeh", "Imei", "te-no-such", "flag", "0", "DateUpdate", ""))
        Assert.Equal("No Result", CallMethod("GetVaziatTozie", "Imei", "te-no-such"))
    End Sub

    <Fact>
    Public Sub PreInvoicesFromTheAppAreReported()
        Device("te_pish", "te-c3", "te-imei-pish", "9")
        Sql("te_pish", "INSERT INTO tblKala(fldCodeKala, fldNameKala, fldTedadJoz) VALUES ('11', N'Tea', 12)")
        ' One pre-invoice line has 2 single units and 1 carton. With 12 units per carton from
        ' tblKala that is 1 x 12 + 2 = 14 units, and 14 x 100 = 1400.
        Dim json = "[{""FldRadif"":""1"",""FldShomareFaktor"":""77"",""FldVaziatPardakht"":""1"",""FldC_Tafzili"":""501"",""FldCodeKala"":""11"",""FldNamekala"":""Tea"",""FldFeeForoosh"":""100"",""FldTedadDarSabadJoz"":""2"",""FldTedadDarSabadKol"":""1"",""FldTarikh"":""14030105"",""FldLat"":""0"",""FldLon"":""0"",""FldTozih"":"""",""FldTozihat"":"""",""FldShomareFactorReal"":""0""}]"
        Assert.Equal("Ok", CallMethod("SaveFaktor", "JsonDt", json, "Visitor", "9", "Imei", "te-imei-pish"))
        Assert.Equal("14", Rows(CallMethod("GetReportVisitor", "Imei", "te-imei-pish", "CodeVisitor", "9", "DateAz", "14030101", "DateTa", "14030131"))(0)("fldTedadKol"))
        Assert.Equal("1400", Rows(CallMethod("GetKarkard", "C_Visitor", "9", "Imei", "te-imei-pish", "DateAz", "14030101", "DateTa", "14030131"))(0)("FldSumKarkard"))
        ' A range with no pre-invoices answers "0" rather than No Result.
        Assert.Equal("0", CallMethod("GetKarkard", "C_Visitor", "9", "Imei", "te-imei-pish", "DateAz", "14030201", "DateTa", "14030231"))
        Assert.Equal("1400", Rows(CallMethod("GetReportRizePishFactor", "Imei", "te-imei-pish", "CodeVisitor", "9", "CodeTafsili", "501", "fldShomarehFactor", "77"))(0)("fldMablagh"))
    End Sub

    <Fact>
    Public Sub NotificationIsMarkedReadAndNotSentTwice()
        Device("te_not", "te-c4", "te-imei-not", "7")
        ' One notification for visitor 7, one for everyone (code 0) and one for visitor 8, all
        ' still unread.
        Sql("te_not", "INSERT INTO tblSendNotification(fldCodeVasete, fldImei, fldTitle, fldMatn, fldVaziat) VALUES (7, '', N'to 7', N'a', 0), (0, '', N'to all', N'b', 0), (8, '', N'to 8', N'c', 0)")
        Dim first = Rows(CallMethod("GetNotification", "Imei", "te-imei-not", "CodeVisitor", "7"))
        Assert.Equal({"to 7", "to all"}, first.Select(Function(r) CStr(r("fldTitle"))))
        ' The first call marked what it sent, so the second finds nothing.
        Assert.Equal("No Result", CallMethod("GetNotification", "Imei", "te-imei-not", "CodeVisitor", "7"))
        Assert.Equal("1", CStr(Sql("te_not", "SELECT fldVaziat FROM tblSendNotification WHERE fldCodeVasete = 0").Rows(0)(0)))
        ' The full list still includes both notifications after they are read.
        Assert.Equal(2, Rows(CallMethod("GetAllNotification", "Imei", "te-imei-not", "CodeVisitor", "7")).Length)
        Dim to8 = Function() CStr(Sql("te_not", "SELECT fldVaziat FROM tblSendNotification WHERE fldCodeVasete = 8").Rows(0)(0))
        ' Reading as visitor 7 leaves visitor 8's notification unread.
        Assert.Equal("0", to8())

        ' This notification targets the device by IMEI rather than by visitor code.
        Sql("te_not", "INSERT INTO tblSendNotification(fldCodeVasete, fldImei, fldTitle, fldMatn, fldVaziat) VALUES (0, 'te-imei-not', N'device', N'd', 0)")
        Assert.Equal("device", Rows(CallMethod("GetNotification3", "Imei", "te-imei-not"))(0)("fldTitle"))
        Assert.Equal("No Result", CallMethod("GetNotification3", "Imei", "te-imei-not"))
        ' Device-targeted reads also leave visitor 8's notification unread.
        Assert.Equal("0", to8())
    End Sub

    <Fact>
    Public Sub AdsAndVideos()
        Device("te_ads", "te-c5", "te-imei-ads", "7")
        ' Only ads with FldVaziat 1 are sent.
        Sql("cyvirioo_online", "INSERT INTO TblTablighVisitor(FldTitle, FldMessage, FldVaziat, FldType) VALUES (N'te ad', N'm', 1, 1), (N'te hidden', N'm', 0, 1)")
        Dim ads = CallMethod("GetNotification2", "Imei", "te-imei-ads")
        Assert.Contains("te ad", ads)
        Assert.DoesNotContain("te hidden", ads)
        ' Desktop ads come from the almasaccounting catalog and need no device.
        Sql("cyvirioo_almasaccounting", "INSERT INTO tblTabligh(fldOnvan, fldMatn, fldLink) VALUES (N'te desk ad', N'm', N'http://x')")
        Assert.Contains("te desk ad", CallMethod("GetTabligh"))
        ' Videos with fldVaziat 0 are left out.
        Sql("zomorodo_online", "INSERT INTO TblVideoLink(fldTitle, fldLink, fldVaziat) VALUES (N'te video', N'http://v', 1), (N'te old', N'http://o', 0)")
        Dim v = CallMethod("GetVideoAmoozesh", "imei", "te-imei-ads")
        Assert.Contains("te video", v)
        Assert.DoesNotContain("te old", v)
    End Sub

    <Fact>
    Public Sub DriverRegistersOnceAndSendsReceipts()
        ' The customer's distribution row and one empty driver slot, both with blank IMEIs.
        Sql("cyvirioo_online", "INSERT INTO TblMainTozie(fldImei, fldCodeMoshtari, FldAddress) VALUES ('', 'te-c6', '127.0.0.1]te_toz]u]p')")
        Sql("te_toz", "INSERT INTO tblSettingTozie(FldImei, FldN_Ranandeh) VALUES ('', '')")
        ' An unknown customer code gives No Result.
        Assert.Equal("No Result", CallMethod("TozieSave", "fldImei", "te-driver-token-1", "fldNameRanande", "Ali", "fldCodeMoshtari", "te-no-such", "Token", "push1"))
        Assert.Equal("Ok", CallMethod("TozieSave", "fldImei", "te-driver-token-1", "fldNameRanande", "Ali", "fldCodeMoshtari", "te-c6", "Token", "push1"))
        ' Registering the same token again answers "Is Exist".
        Assert.Equal("Is Exist", CallMethod("TozieSave", "fldImei", "te-driver-token-1", "fldNameRanande", "Ali", "fldCodeMoshtari", "te-c6", "Token", "push1"))
        ' Registration alone does not yet give the driver a status.
        Assert.Equal("No Result", CallMethod("GetVaziatTozie", "Imei", "te-driver-token-1"))

        ' After this call the driver has status 1 and the empty slot holds the token id, the
        ' driver name and the push token.
        Assert.Contains(">OK<", CallMethod("GetTozieTokenData", "CodeMoshtari", "te-c6", "NameRanande", "Ali", "TokenId", "te-driver-token-1", "TokenPush", "push1"))
        Dim st = Rows(CallMethod("GetVaziatTozie", "Imei", "te-driver-token-1"))
        Assert.Equal("1", st.Single()("fldVaziat"))
        Dim slot = Sql("te_toz", "SELECT FldImei, FldN_Ranandeh, fldToken FROM tblSettingTozie").Rows(0)
        Assert.Equal({"te-driver-token-1", "Ali", "push1"}, slot.ItemArray.Select(Function(x) CStr(x)))
        ' With the one seeded slot taken, a second token is refused.
        Assert.Contains(">No Result<", CallMethod("GetTozieTokenData", "CodeMoshtari", "te-c6", "NameRanande", "Ali", "TokenId", "te-driver-token-2", "TokenPush", "push2"))

        Device("te_toz", "te-c6", "te-imei-toz", "7")
        Dim receipt = "[{""fldShomareDaryaft"":""5"",""fldMablaghDaryafti"":""900"",""FldMablaghTakhfif"":""0"",""FldSharhKol"":"""",""fldCodeTafzili"":""501"",""fldSharh"":""cash"",""fldCodeVaste"":""7"",""fldCodeSandogh"":""1"",""fldCodeBank"":"""",""FldShomareCheck"":""0"",""FldDateDaryaft"":""14030105"",""fldType"":""naghd""}]"
        ' The driver's token id serves as the IMEI, and the receipt is written into the te_toz
        ' catalog.
        Assert.Equal("Ok", CallMethod("SaveDaryaft1", "JsonDt", receipt, "Imei", "te-driver-token-1"))
        Dim d = Rows(CallMethod("GetDaryaft", "Imei", "te-imei-toz", "type", "Daryaft")).Single()
        ' The empty bank code is read back as 0.
        Assert.Equal({"900", "0"}, {d("fldMablaghDaryafti"), d("fldCodeBank")})
        Assert.Equal("No Result", CallMethod("SaveDaryaft1", "JsonDt", receipt, "Imei", "te-no-such"))
        ' A receipt with none of the fields is refused.
        Assert.Equal("No Result", CallMethod("SaveDaryaft1", "JsonDt", "[{}]", "Imei", "te-driver-token-1"))
    End Sub

    <Fact>
    Public Sub DriverSeesTheInvoicesOfItsHavale()
        ' The driver device's visitor code 900 is the fldCodeRanande of the delivery orders below.
        Device("te_hav", "te-c7", "te-imei-drv", "900")
        Device("te_hav", "te-c7", "te-imei-vis", "7")
        Sales("te_hav")
        ' Order 61 covers invoices 1001 and 1002; order 62 covers 1003 and has a later update
        ' time. The phone book maps code 900 to the driver's name.
        Sql("te_hav", "INSERT INTO cyvirioo_majidfenlera.tblHavaleGroohi(fldShomareHavale, fldShomareFactor, fldCodeRanande, fldDate, fldVaziat, fldDateUpdate) VALUES
            (61, 1001, 900, 14030105, 0, '2025-01-01 10:00:00'), (61, 1002, 900, 14030105, 0, '2025-01-01 10:00:00'), (62, 1003, 900, 14030210, 1, '2025-03-01 10:00:00');
            INSERT INTO tblDaftarcheTell(fldIdDaftarche, fldCodeTafzili, fldName, fldShomare) VALUES (1, '900', N'Driver Reza', '0912')")
        Dim h = Rows(CallMethod("ShowHavaleGoroohiByRanadeh", "Imei", "te-imei-drv", "flag", "0", "DateUpdate", ""))
        ' Order 61 has 2 invoices, 350 + 100 = 450. Order 62 has 1 invoice of 200.
        Assert.Equal({"61:2:450", "62:1:200"}, h.Select(Function(r) $"{r("fldShomareHavale")}:{r("fldTedadFactor")}:{r("fldJameHavale")}"))
        Dim since = Rows(CallMethod("ShowHavaleGoroohiByRanadehNew", "Imei", "te-imei-drv", "flag", "1", "version", "2", "DateUpdate", "2025-02-01 00:00:00"))
        ' An update time between the two orders' update times keeps only order 62.
        Assert.Equal({"62"}, since.Select(Function(r) CStr(r("fldShomareHavale"))))
        Assert.Equal(2, Rows(CallMethod("GetStoredTozieFast", "NameStored", "GetHavale", "Imei", "te-imei-drv", "flag", "0", "LastDateUpdate", "")).Length)

        Dim f = Rows(CallMethod("ShowFactorForooshByHavale", "Imei", "te-imei-drv", "flag", "0", "ShomareHavale", "61"))
        Assert.Equal({"1001:350", "1002:100"}, f.Select(Function(r) $"{r("fldShomareFactor")}:{r("fldJameFactor")}"))
        Dim riz = Rows(CallMethod("ShowRizFactorForooshByHavaleNew", "Imei", "te-imei-drv", "Version", "2"))
        ' Three lines: 1001's two and 1002's one, all of order 61. Invoice 1003 of order 62 is not
        ' counted.
        Assert.Equal(3, riz.Length)
        Assert.Equal(riz.Length, Rows(CallMethod("ShowRizFactorForooshByHavale", "Imei", "te-imei-drv")).Length)
        Dim info = Rows(CallMethod("GetRanandeInfo", "Imei", "te-imei-vis"))
        ' The visitor device sees its own invoices 1001 and 1002, each with the driver name found
        ' through code 900.
        Assert.Equal({"1001:Driver Reza", "1002:Driver Reza"}, info.Select(Function(r) $"{r("fldShomareFactor")}:{r("fldName")}"))
    End Sub
End Class
