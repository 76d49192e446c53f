' The Android visitor app's jobs (J10-J12): device binding and tokens, its logs, its downloads.
' Each test has its own customer code, Imeis and customer catalog (cust_tcNN, the accounting stand-in).
Public Class AndroidTests
    Private Shared Function Addr(cat As String) As String
        Return "127.0.0.1]" & cat & "]u]p"
    End Function

    ''' <summary>A device the central directory maps to a customer catalog, with its TblSetting row there.</summary>
    Friend Shared Sub Device(imei As String, code As String, cat As String, Optional visitor As String = "5", Optional ashkhas As Integer = 1, Optional kala As Integer = 1)
        ' The arguments are interpolated straight into the SQL text, so none may contain a single
        ' quote. The central row ties the Imei to the customer code and, through Addr, to the
        ' catalog cat.
        Sql("zomorodo_online", $"INSERT INTO TblMain(FldImei, fldCodeMoshtari, fldName, FldAddress) VALUES('{imei}', '{code}', N'x', '{Addr(cat)}')")
        ' FldN_Visitor becomes "V" plus the visitor code, so the default "5" gives V5, which the
        ' download test expects from GetVisitor. ashkhas and kala go in unquoted as numbers; they
        ' are the access flags that AccessFlagsChooseTheProcedure varies.
        Sql(cat, $"INSERT INTO TblSetting(FldImei, FldC_Visitor, FldN_Visitor, FldDastrasiAshkhas, FldDastrasiKala) VALUES('{imei}', '{visitor}', N'V{visitor}', {ashkhas}, {kala})")
    End Sub

    ''' <summary>
    ''' Reads the first cell of the first row as text, so the query must return at least one row.
    ''' </summary>
    Friend Shared Function One(cat As String, query As String) As String
        Return Sql(cat, query).Rows(0)(0).ToString()
    End Function

    ''' <summary>Which of the names appear as JSON values in the answer, in the order given.</summary>
    Friend Shared Function Names(json As String, ParamArray all() As String) As String
        ' Each name is searched for with its double quotes, so it matches only a whole JSON
        ' string. The result follows the order of all, not of the answer, so these checks test
        ' which rows came back but not their order. An answer holding "Bahram" and "Cyrus" with
        ' all = {"Arash", "Bahram", "Cyrus"} gives "Bahram,Cyrus"; no match gives an empty string.
        Return String.Join(",", all.Where(Function(n) json.Contains("""" & n & """")))
    End Function

    ''' <summary>
    ''' The customer's only TblSetting row has the numeric Imei '1', which no token has taken.
    ''' TokenSave only records a request, and the device becomes active only after GetTokenData
    ''' binds it into that slot.
    ''' </summary>
    <Fact>
    Public Sub FreeSlotIsClaimedOnceAndActivatesTheToken()
        Sql("zomorodo_online", $"INSERT INTO TblMain(FldImei, fldCodeMoshtari, FldAddress) VALUES('1', 'tc10', '{Addr("cust_tc10")}')")
        Sql("cust_tc10", "INSERT INTO TblSetting(FldImei) VALUES('1')")
        Assert.Equal("Ok", CallMethod("TokenSave", "fldTokenId", "tc10-device-aaaa", "fldNameVisitor", "Reza", "fldCodeMoshtari", "tc10"))
        ' The same token for the same customer is refused with Is Exist, and an unknown customer
        ' code gives No Result.
        Assert.Equal("Is Exist", CallMethod("TokenSave", "fldTokenId", "tc10-device-aaaa", "fldNameVisitor", "Reza", "fldCodeMoshtari", "tc10"))
        Assert.Equal("No Result", CallMethod("TokenSave", "fldTokenId", "tc10-device-aaaa", "fldNameVisitor", "Reza", "fldCodeMoshtari", "tc-none"))
        Assert.Equal("No Active", CallMethod("GetVaziat", "fldTokenId", "tc10-device-aaaa"))

        ' Binding rewrites the slot row: its FldImei becomes the token id, and the visitor name
        ' and push token are stored beside it. Only then does GetVaziat answer fldVaziat 1.
        Assert.Contains(">OK<", CallMethod("GetTokenData", "CodeMoshtari", "tc10", "NameVisitor", "Reza", "TokenId", "tc10-device-aaaa", "TokenPush", "push-a"))
        Dim s = Sql("cust_tc10", "SELECT FldImei, FldN_Visitor, fldToken FROM TblSetting").Rows(0)
        Assert.Equal({"tc10-device-aaaa", "Reza", "push-a"}, s.ItemArray.Select(Function(v) v.ToString()))
        Assert.Contains("""fldVaziat"":""1""", CallMethod("GetVaziat", "fldTokenId", "tc10-device-aaaa"))
        Assert.Equal("tc10", CallMethod("GetCodeMoshtari", "imei", "tc10-device-aaaa"))

        ' The only slot is taken: a second device is refused until the first is disabled, then binds into the freed slot.
        Assert.Equal("Ok", CallMethod("TokenSave", "fldTokenId", "tc10-device-bbbb", "fldNameVisitor", "Sara", "fldCodeMoshtari", "tc10"))
        ' The slot's FldImei now holds the first token rather than a number, so no slot is free
        ' and binding answers No Result.
        Assert.Contains(">No Result<", CallMethod("GetTokenData", "CodeMoshtari", "tc10", "NameVisitor", "Sara", "TokenId", "tc10-device-bbbb", "TokenPush", "push-b"))
        Assert.Equal("No Active", CallMethod("GetVaziat", "fldTokenId", "tc10-device-bbbb"))
        Assert.Contains(">true<", CallMethod("DisbaleVisitor", "CodeMoshtari", "tc10", "TokenId", "tc10-device-aaaa"))
        ' Disabling the first token freed its slot, so the same call now succeeds, and the first
        ' token no longer maps to any customer.
        Assert.Contains(">OK<", CallMethod("GetTokenData", "CodeMoshtari", "tc10", "NameVisitor", "Sara", "TokenId", "tc10-device-bbbb", "TokenPush", "push-b"))
        Assert.Contains("""fldVaziat"":""1""", CallMethod("GetVaziat", "fldTokenId", "tc10-device-bbbb"))
        Assert.Equal("tc10", CallMethod("GetCodeMoshtari", "imei", "tc10-device-bbbb"))
        Assert.Equal("No Result", CallMethod("GetCodeMoshtari", "imei", "tc10-device-aaaa"))
    End Sub

    <Fact>
    Public Sub VisitorIsBoundWithItsCodeThenDisabled()
        Sql("zomorodo_online", $"INSERT INTO TblMain(FldImei, fldCodeMoshtari, FldAddress) VALUES('2', 'tc11', '{Addr("cust_tc11")}')")
        Sql("cust_tc11", "INSERT INTO TblSetting(FldImei) VALUES('2')")
        ' GetTokenData2 binds like GetTokenData but also writes the given visitor code into
        ' FldC_Visitor.
        Assert.Contains(">OK<", CallMethod("GetTokenData2", "CodeMoshtari", "tc11", "NameVisitor", "Nima", "TokenId", "tc11-device-aaaa", "CodeVisitor", "7"))
        Assert.Equal("7", One("cust_tc11", "SELECT FldC_Visitor FROM TblSetting WHERE FldImei = 'tc11-device-aaaa'"))
        Assert.Equal("tc11", CallMethod("GetCodeMoshtari", "imei", "tc11-device-aaaa"))

        Assert.Contains(">true<", CallMethod("DisbaleVisitor", "CodeMoshtari", "tc11", "TokenId", "tc11-device-aaaa"))
        ' After disabling, the central row for tc11 holds a numeric FldImei, and the setting row
        ' with that Imei is named with the prefix ویزیتور followed by the number, so 2 would give
        ' ویزیتور2.
        Dim cd = One("zomorodo_online", "SELECT FldImei FROM TblMain WHERE fldCodeMoshtari = 'tc11'")
        Assert.True(IsNumeric(cd))
        Assert.Equal("ویزیتور" & cd, One("cust_tc11", $"SELECT FldN_Visitor FROM TblSetting WHERE FldImei = '{cd}'"))
        Assert.Equal("No Result", CallMethod("GetCodeMoshtari", "imei", "tc11-device-aaaa"))
        ' The token is no longer bound, so a second disable answers false.
        Assert.Contains(">false<", CallMethod("DisbaleVisitor", "CodeMoshtari", "tc11", "TokenId", "tc11-device-aaaa"))
    End Sub

    <Fact>
    Public Sub TokensAreSavedThenUpdated()
        Device("tcimei12", "tc12", "cust_tc12")
        ' SaveToken finds the customer catalog through the Imei's TblMain row and writes fldToken
        ' there.
        Assert.Equal("Ok", CallMethod("SaveToken", "Token", "push-12", "Imei", "tcimei12"))
        Assert.Equal("push-12", One("cust_tc12", "SELECT fldToken FROM TblSetting"))
        Assert.Equal("No Result", CallMethod("SaveToken", "Token", "push-12", "Imei", "tc-none"))

        ' SaveToken2 writes to SampleSalesDb instead, and after two calls the Imei's row is
        ' expected to hold the later token, t2.
        Assert.Equal("Ok", CallMethod("SaveToken2", "Token", "t1", "Imei", "tcimei12"))
        Assert.Equal("Ok", CallMethod("SaveToken2", "Token", "t2", "Imei", "tcimei12"))
        Assert.Equal("t2", One("SampleSalesDb", "SELECT fldToken FROM TblSetting WHERE FldImei = 'tcimei12'"))

        ' The array alternates parameter names and values. Index 7 is the fldVersion value, so the
        ' change below alters only the version for the second call.
        Dim args = {"fldTokenId", "tc12-device-aaaa", "fldNameVisitor", "Ali", "fldCodeMoshtari", "tc12", "fldVersion", "3.1", "fldVersionNumber", "31", "fldDate", "14030510"}
        Assert.Equal("Ok", CallMethod("TokenSave2", args))
        args(7) = "3.2"
        ' Resending the same token id answers Is Exist but still updates the stored version to
        ' 3.2, while fldVaziat stays 0 in the customer catalog's tblSettingMovaghat.
        Assert.Equal("Is Exist", CallMethod("TokenSave2", args))
        Assert.Equal("3.2|0", One("cust_tc12", "SELECT fldVersion + '|' + CAST(fldVaziat AS nvarchar) FROM zomorodo_majidfenlera.tblSettingMovaghat WHERE fldTokenId = 'tc12-device-aaaa'"))
        ' TokenSave3 names the desktop program's edition from the licence catalog.
        Sql("cyvirioo_almasaccounting", "INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar, fldParsik) VALUES('tc12', 'ok')")
        ' Because tblCodeNarmafzar has a row for tc12 with fldParsik set, the usual Ok or Is Exist
        ' answer comes back with the prefix "Parsik-".
        Assert.Equal("Parsik-Ok", CallMethod("TokenSave3", "fldTokenId", "tc12-device-bbbb", "fldNameVisitor", "Ali", "fldCodeMoshtari", "tc12"))
        Assert.Equal("Parsik-Is Exist", CallMethod("TokenSave3", "fldTokenId", "tc12-device-bbbb", "fldNameVisitor", "Ali", "fldCodeMoshtari", "tc12"))
    End Sub

    <Fact>
    Public Sub AndroidLogsAreSavedForAKnownDevice()
        ' The Imei is known only through TblMain; the log calls need no TblSetting row.
        Sql("zomorodo_online", $"INSERT INTO TblMain(FldImei, fldCodeMoshtari, FldAddress) VALUES('tcimei13', 'tc13', '{Addr("cust_tc13")}')")
        ' Each array alternates parameter names and values, and all three keep the Imei value at
        ' index 1.
        Dim info = {"Imei", "tcimei13", "CodeVisitor", "5", "NameVisitor", "Ali", "ShomareMoshtari", "tc13", "DateVersion", "14030101",
                    "DateSetup", "14030202", "Version", "3.1", "VersionNumber", "31", "LastVersion", "3.0", "TypeVersion", "full"}
        Dim log = {"Imei", "tcimei13", "CodeVisitor", "5", "NameVisitor", "Ali", "ShomareMoshtari", "tc13", "Date1", "14030303",
                   "Time1", "10:20", "Message", "crash", "action", "sync", "Version", "3.1", "VersionNumber", "31"}
        Dim sms = {"Imei", "tcimei13", "Name", "Ali", "ShomareMoshtari", "tc13", "Date1", "14030404", "Time1", "11:30", "Message", "bad sms", "action", "parse", "Version", "3.1", "VersionNumber", "31"}
        Assert.Equal("Ok", CallMethod("SaveVersionAndroidInfo", info))
        Assert.Equal("Ok", CallMethod("SaveAndroidLog", log))
        Assert.Equal("Ok", CallMethod("SaveErrorSmsBank", sms))
        Assert.Equal("3.0|full", One("zomorodo_online", "SELECT fldLastVersion + '|' + fldTypeVersion FROM TblVersionAndroidInfo WHERE fldImei = 'tcimei13'"))
        ' A new Android log row starts with fldCheck 0.
        Assert.Equal("crash|sync|0", One("zomorodo_online", "SELECT fldMessage + '|' + fldAction + '|' + CAST(fldCheck AS nvarchar) FROM draravio_user.TblAndroidLog WHERE fldImei = 'tcimei13'"))
        Assert.Equal("bad sms|parse", One("zomorodo_online", "SELECT fldMessage + '|' + fldAction FROM TblErrorSms WHERE fldImei = 'tcimei13'"))
        ' a refers to each array itself, so writing a(1) changes the Imei in info, log and sms,
        ' and the calls below send the unknown Imei tc-none.
        For Each a In {info, log, sms}
            a(1) = "tc-none"
        Next
        Assert.Equal("No Result", CallMethod("SaveVersionAndroidInfo", info))
        Assert.Equal("No Result", CallMethod("SaveAndroidLog", log))
        Assert.Equal("No Result", CallMethod("SaveErrorSmsBank", sms))
    End Sub
    <Fact>
    Public Sub DownloadsReadTheCustomerTables()
        ' Device's default visitor code is 5, the code that GetEshantion, GetGroupDastrasiAshkhas
        ' and GetVisitor are checked with below.
        Device("tcimei20", "tc20", "cust_tc20")
        ' One row goes into each table the downloads read. The INSERTs without a column list
        ' depend on each table's column order.
        Sql("cust_tc20", "INSERT INTO tblTasvie VALUES(1, N'Naghd'); INSERT INTO tblFee VALUES('k1', 1, 1250); INSERT INTO tblDaftarcheTell VALUES(1, 'c1', N'Hosein', '0912555');" &
            "INSERT INTO tblTanzimatAndroid VALUES('showMande', 'yes'); INSERT INTO tblSendPics VALUES('k1', 'p/k1.jpg'); INSERT INTO tblGalleryPic VALUES('k1', 'g/k1.jpg');" &
            "INSERT INTO tblEshantionVisitori(fldCodeKala, fldTedadEshantion, fldCountForoosh, fldVaziat, fldCodeVisitor) VALUES('k9', 1, 12, 1, '5');" &
            "INSERT INTO tblEshantionTabaghati(fldCodeKalaForoosh, fldShomareTabaghe, fldTedadForoosh, fldCodeKalaEshantion, fldTedadEshantion) VALUES('k1', 1, 24, 'k8', 2);" &
            "INSERT INTO tblEshantionGroupTabaghati2(fldCodeGroupKala, fldShomareTabaghe, fldTedadForoosh, fldCodeGroupKalaEshantion, fldTedadEshantion) VALUES(10, 1, 48, 77, 3);" &
            "INSERT INTO tblGroupDastrasi(fldCodeGroup, fldVizitor) VALUES(3, '5')")
        ' Each entry is a method name and a fragment of its answer joined by '|'. Because no
        ' fragment contains '|', the split gives exactly the method and the fragment. Each method
        ' must include its fragment for the known Imei and answer exactly No Result for tc-none.
        For Each m In {"GetSetting|""FldImei"":""tcimei20""", "GetListTasvie|Naghd", "GetListFee|1250", "GetDaftarchTell|0912555", "GetTanzimatAndroid|showMande",
                       "GetPics|p/k1.jpg", "GetGalleryKala|g/k1.jpg", "GetEshantion2|""fldCodeKalaEshantion"":""k8""", "GetEshantionGroup|""fldCodeGroupKalaEshantion"":""77""",
                       "GetVisitor|""FldN_Visitor"":""V5"""}
            Dim p = m.Split("|"c)
            Assert.Contains(p(1), CallMethod(p(0), "Imei", "tcimei20"))
            Assert.Equal("No Result", CallMethod(p(0), "Imei", "tc-none"))
        Next
        ' GetEshantion filters by visitor code. Visitor 5 gets the seeded row, while visitor 6 has
        ' none and gets No Result instead of an empty list.
        Assert.Contains("""fldCountForoosh"":""12""", CallMethod("GetEshantion", "Imei", "tcimei20", "CodeVisitor", "5"))
        Assert.Equal("No Result", CallMethod("GetEshantion", "Imei", "tcimei20", "CodeVisitor", "6"))
        Assert.Contains("""fldCodeGroup"":""3""", CallMethod("GetGroupDastrasiAshkhas", "Imei", "tcimei20", "CodeVisitor", "5"))
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", CallMethod("GetCurrentDate"))

        ' Raw access: the app's own SQL, read and write.
        Assert.Equal("Ok", CallMethod("UpdateQuery", "Query", "UPDATE tblTasvie SET fldName = N'Check' WHERE fldCode = 1", "Imei", "tcimei20"))
        ' GetAndroid runs the app's SELECT in the customer catalog and answers a JSON array of row
        ' objects, here showing the preceding UPDATE. A query with no rows, an unknown Imei and a
        ' statement that fails all answer No Result.
        Assert.Equal("[{""fldName"":""Check""}]", CallMethod("GetAndroid", "Query", "SELECT fldName FROM tblTasvie", "Imei", "tcimei20"))
        Assert.Equal("No Result", CallMethod("GetAndroid", "Query", "SELECT fldName FROM tblTasvie WHERE fldCode = 2", "Imei", "tcimei20"))
        Assert.Equal("No Result", CallMethod("UpdateQuery", "Query", "UPDATE tblTasvie SET fldName = N'x'", "Imei", "tc-none"))
        Assert.Equal("No Result", CallMethod("UpdateQuery", "Query", "UPDATE tblNoSuchTable SET fldName = N'x'", "Imei", "tcimei20"))
    End Sub

    <Fact>
    Public Sub AccessFlagsChooseTheProcedure()
        ' The three devices share cust_tc21 and differ in visitor and flags: visitor 5 has people
        ' flag 1 and goods flag 1, visitor 6 has 2 and 2, and visitor 7 has 3 and 1.
        Device("tcimei21-a", "tc21", "cust_tc21", "5", 1, 1)
        Device("tcimei21-b", "tc21", "cust_tc21", "6", 2, 2)
        Device("tcimei21-c", "tc21", "cust_tc21", "7", 3, 1)
        Sql("cust_tc21", "INSERT INTO tblTafzili(fldCodeTafzili, fldSharheTafzili, fldCodeGroup, fldCodeVisitor, fldMande) VALUES('c1', N'Arash', '3', '5', 100), ('c2', N'Bahram', '4', '6', 200), ('c3', N'Cyrus', '3', '6', 0);" &
            "INSERT INTO tblGroupDastrasi(fldCodeGroup, fldVizitor) VALUES(3, '7'); INSERT INTO tblGroupAshkhas VALUES(3, N'North'), (4, N'South');" &
            "INSERT INTO tblKala(fldCodeKala, fldNameKala, fldCodeGroup, fldMojoodi) VALUES('k1', N'Tea', '10', 5), ('k2', N'Rice', '11', 8), ('k3', N'Salt', '10', 0);" &
            "INSERT INTO tblGroupKala VALUES(10, N'Drinks'), (11, N'Food'); INSERT INTO tblGroupDastrasiKala VALUES(11, '6');" &
            "INSERT INTO tblFee VALUES('k1', 1, 1000), ('k2', 1, 2000), ('k1', 2, 1500); INSERT INTO tblSandoogh VALUES(1, N'Main box')")
        ' Arash is in group 3 with visitor 5, Bahram in group 4 with visitor 6, and Cyrus in group
        ' 3 with visitor 6; group 3 is granted to visitor 7. Flag 1 lists everyone, flag 2 only
        ' the visitor's own rows (6: Bahram, Cyrus), and flag 3 the rows of granted groups (7:
        ' Arash, Cyrus).
        Dim kh = {"Arash", "Bahram", "Cyrus"}
        Assert.Equal("Arash,Bahram,Cyrus", Names(CallMethod("GetStored", "NameStored", "ListAshkhas", "Imei", "tcimei21-a"), kh))
        Assert.Equal("Bahram,Cyrus", Names(CallMethod("GetStored", "NameStored", "ListAshkhas", "Imei", "tcimei21-b"), kh))
        Assert.Equal("Arash,Cyrus", Names(CallMethod("GetStored", "NameStored", "ListAshkhas", "Imei", "tcimei21-c"), kh))
        Assert.Equal("Bahram,Cyrus", Names(CallMethod("GetListAshkhas", "Imei", "tcimei21-b", "Version", "1"), kh))
        Assert.Equal("Arash,Cyrus", Names(CallMethod("GetStoredNew2", "NameStored", "ListAshkhas", "fldFeeTasvie", "1", "Imei", "tcimei21-c"), kh))
        Dim ka = {"Tea", "Rice", "Salt"}
        ' For goods, flag 1 leaves out Salt, whose fldMojoodi is 0. Flag 2 keeps only the groups
        ' granted in tblGroupDastrasiKala, so visitor 6, granted group 11, gets Rice.
        Assert.Equal("Tea,Rice", Names(CallMethod("GetStored", "NameStored", "ListKala", "Imei", "tcimei21-a"), ka))
        Assert.Equal("Rice", Names(CallMethod("GetStored", "NameStored", "ListKala", "Imei", "tcimei21-b"), ka))
        ' fldFeeTasvie chooses the tblFee price list: list 2 gives 1500 for k1, and list 1 gives
        ' 2000 for k2. UpdateFee answers exactly the rows of the chosen list.
        Assert.Contains("""fldFee"":""1500""", CallMethod("GetStoredNew", "NameStored", "ListKala", "fldFeeTasvie", "2", "Imei", "tcimei21-a"))
        Assert.Contains("""fldFee"":""2000""", CallMethod("GetListKala", "fldFeeTasvie", "1", "Imei", "tcimei21-a", "Version", "4"))
        Assert.Equal("Rice", Names(CallMethod("GetListKala", "fldFeeTasvie", "1", "Imei", "tcimei21-b", "Version", "2"), ka))
        Assert.Equal("[{""fldCodeKala"":""k1"",""fldCodeTasvie"":""2"",""fldFee"":""1500""}]", CallMethod("GetStoredNew", "NameStored", "UpdateFee", "fldFeeTasvie", "2", "Imei", "tcimei21-a"))
        Assert.Contains("Main box", CallMethod("GetStored", "NameStored", "ShowListSandoogh", "Imei", "tcimei21-a"))
        Assert.Equal("No Result", CallMethod("GetStored", "NameStored", "NoSuchList", "Imei", "tcimei21-a"))
        Assert.Equal("No Result", CallMethod("GetStored", "NameStored", "ListKala", "Imei", "tc-none"))
        ' ListKala2 answers the first cell of the stock list; an empty stock list is No Result.
        Assert.Equal("k1", CallMethod("GetStored", "NameStored", "ListKala2", "Imei", "tcimei21-a"))
        ' This catalog has no goods, so its stock list is empty.
        Device("tcimei21-d", "tc21d", "cust_tc21d")
        Assert.Equal("No Result", CallMethod("GetStored", "NameStored", "ListKala2", "Imei", "tcimei21-d"))

        Dim gr = {"North", "South"}, gk = {"Drinks", "Food"}
        Assert.Equal("North,South", Names(CallMethod("GetListGroupAshkhas", "Imei", "tcimei21-a", "CodeVisitor", "5"), gr))
        ' Visitor 7 sees only North, group 3, the one group granted to it in tblGroupDastrasi.
        ' Visitor 6 sees only Food, the group 11 granted to it in tblGroupDastrasiKala.
        Assert.Equal("North", Names(CallMethod("GetListGroupAshkhas2", "Imei", "tcimei21-c", "CodeVisitor", "7"), gr))
        Assert.Equal("Drinks,Food", Names(CallMethod("GetListGroupKala", "Imei", "tcimei21-a", "CodeVisitor", "5"), gk))
        Assert.Equal("Food", Names(CallMethod("GetListGroupKala2", "Imei", "tcimei21-b", "CodeVisitor", "6"), gk))
    End Sub

    <Fact>
    Public Sub FastFormsReadOnlyRowsChangedAfterDateUpdate()
        Device("tcimei22", "tc22", "cust_tc22")
        ' tblControlPanel gets one row holding 1, and the later UPDATE sets its fldVersionAndroid
        ' to 0. Every other table gets one row dated before Since and one after.
        Sql("cust_tc22", "INSERT INTO tblControlPanel VALUES(1);" &
            "INSERT INTO tblTafzili(fldCodeTafzili, fldSharheTafzili, fldDateUpdate) VALUES('c1', N'Old', '2024-01-01 08:00:00'), ('c2', N'New', '2026-06-01 08:00:00');" &
            "INSERT INTO tblKala(fldCodeKala, fldNameKala, fldMojoodi, fldDateUpdate) VALUES('k1', N'Old', 1, '2024-01-01 08:00:00'), ('k2', N'New', 1, '2026-06-01 08:00:00');" &
            "INSERT INTO tblDeleteList VALUES('kala', 'k7', '2024-01-01 08:00:00'), ('kala', 'k8', '2026-06-01 08:00:00');" &
            "INSERT INTO tblEshantionVisitori VALUES('k1', 1, 10, 1, '5', '2024-01-01 08:00:00'), ('k2', 1, 10, 1, '5', '2026-06-01 08:00:00')")
        ' Names and codes share one list because goods rows carry both a name and a code, so k2
        ' and its name New both appear.
        Dim all = {"Old", "New", "k7", "k8", "k1", "k2"}
        Const Since = "2025-01-01 00:00:00"
        ' With Since in 2025, only the rows dated 2026 come back: New for people, and New with k2
        ' for goods.
        Assert.Equal("New", Names(CallMethod("GetStoredFast", "NameStored", "ListAshkhas", "Imei", "tcimei22", "fldFeeTasvie", "1", "DateUpdate", Since), all))
        Assert.Equal("New,k2", Names(CallMethod("GetStoredFast", "NameStored", "ListKala", "Imei", "tcimei22", "fldFeeTasvie", "1", "DateUpdate", Since), all))
        Assert.Equal("New,k2", Names(CallMethod("GetAndroidFast", "TblName", "tblKala", "Imei", "tcimei22", "DateUpdate", Since), all))
        ' An empty StrType still finds the kala deletion k8, dated after Since, and leaves out k7
        ' from 2024.
        Assert.Equal("k8", Names(CallMethod("GetListDeleted", "Imei", "tcimei22", "StrType", "", "DateUpdate", Since), all))
        Assert.Equal("k2", Names(CallMethod("GetEshantionfast", "Imei", "tcimei22", "CodeVisitor", "5", "DateUpdate", Since), all))
        ' A date later than every row gives No Result, and so does a table name that carries a
        ' second statement.
        Assert.Equal("No Result", CallMethod("GetAndroidFast", "TblName", "tblKala", "Imei", "tcimei22", "DateUpdate", "2027-01-01 00:00:00"))
        Assert.Equal("No Result", CallMethod("GetAndroidFast", "TblName", "tblKala; DROP TABLE tblKala", "Imei", "tcimei22", "DateUpdate", Since))
        ' The desktop program's Android version 0 keeps the full lists.
        Sql("cust_tc22", "UPDATE tblControlPanel SET fldVersionAndroid = 0")
        ' Old comes back here even though its date is before Since.
        Assert.Equal("Old,New", Names(CallMethod("GetStoredFast", "NameStored", "ListAshkhas", "Imei", "tcimei22", "fldFeeTasvie", "1", "DateUpdate", Since), all))
    End Sub
End Class
