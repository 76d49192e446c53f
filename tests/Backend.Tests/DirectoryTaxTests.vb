' Issue 13 over HTTP: connection strings and the customer directory (J23), FTP, backup links and
' sharing desk (J24), tax records (J25).
Public Class DirectoryTaxTests
    ''' <summary>
    ''' Zo holds the customer directory and its connection rows. Co holds the per-device SMS
    ''' strings, backup links and desk logs.
    ''' </summary>
    Const Zo = "zomorodo_online", Co = "cyvirioo_online"

    ' The text of an ASMX XML answer.
    Shared Function Xml(answer As String) As String
        ' Removes the one XML element that wraps a string answer. Raw answers in this class skip
        ' it.
        Return System.Xml.Linq.XElement.Parse(answer).Value
    End Function

    ' Customer td-cm-1 whose database is td_cust1.
    Shared Sub New()
        ' Customer td-cm-1's FldAddress packs host, catalog, user and password separated by ']'.
        ' The connection methods answer it only encrypted.
        Sql(Zo, "INSERT INTO TblMain(FldImei, fldCodeMoshtari, fldName, FldAddress) VALUES('td-imei-1', 'td-cm-1', N'td Company', '127.0.0.1]td_cust1]u1]p1')")
        ' The tax-side address that ConnectionByCodeMoshtariForTtac answers.
        Sql(Zo, "INSERT INTO TblMainTtac(fldCodeMoshtari, FldAddress) VALUES('td-cm-1', '127.0.0.1]td_ttac1]u2]p2')")
    End Sub

    <Fact>
    Public Sub ConnectionStringsComeBackEncrypted()
        ' Only ConnectionByCodeMoshtari2 answers without the XML wrapper, so the other two go
        ' through Xml before the same checks.
        For Each answer In {CallMethod("ConnectionByCodeMoshtari2", "CodeMoshtari", "td-cm-1"), Xml(CallMethod("ConnectionByCodeMoshtari3", "CodeMoshtari", "td-cm-1")),
                            Xml(CallMethod("ConnectionByCodeMoshtariForTtac", "CodeMoshtari", "td-cm-1"))}
            Assert.DoesNotContain("td_", answer)
            Assert.DoesNotContain("Data Source", answer)
            ' At least 96 bytes of Base64 with neither catalog name nor keyword shows the answer
            ' is encrypted. The test never decrypts it.
            Assert.True(Convert.FromBase64String(answer).Length >= 96)
        Next
        Assert.Equal("No Result", CallMethod("ConnectionByCodeMoshtari2", "CodeMoshtari", "td-cm-none"))
        For Each m In {"ConnectionByCodeMoshtari3", "ConnectionByCodeMoshtariForTtac"}
            Assert.Equal("No Result", Xml(CallMethod(m, "CodeMoshtari", "td-cm-none")))
            ' A single space finds no customer either.
            Assert.Equal("No Result", Xml(CallMethod(m, "CodeMoshtari", " ")))
        Next
        ' the per-device SMS database's string is answered whole, in plain text
        Sql(Co, "INSERT INTO TblMainSms(FldImei, FldAddress) VALUES('td-imei-cs', 'Data Source=127.0.0.1;Initial Catalog=td_sms2')")
        ' The found string comes wrapped in XML, while the miss below answers a raw No Result.
        Assert.Equal("Data Source=127.0.0.1;Initial Catalog=td_sms2", Xml(CallMethod("GetConnectionString", "imei", "td-imei-cs")))
        Assert.Equal("No Result", CallMethod("GetConnectionString", "imei", "td-imei-none"))
    End Sub

    <Fact>
    Public Sub DirectoryListsAndFindsCustomers()
        Dim one = "[{""fldName"":""td Company"",""fldCodeMoshtari"":""td-cm-1""}]"
        ' GetAllUsers may list other customers too, so only this object, without the array
        ' brackets, has to appear.
        Assert.Contains(one.Trim("["c, "]"c), CallMethod("GetAllUsers"))
        Assert.Equal(one, CallMethod("GetUserByShomareMoshtari", "shomareMoshtari", "td-cm-1"))
        ' A partial name, td Comp, is enough to find td Company.
        Assert.Equal(one, CallMethod("GetUserByName", "name", "td Comp"))
        Assert.Equal("No Result", CallMethod("GetUserByShomareMoshtari", "shomareMoshtari", "td-cm-none"))
        Assert.Equal("No Result", CallMethod("GetUserByName", "name", "td no such"))
        Sql(Zo, "INSERT INTO TblVersion(FldType, FldVersion, FldLink) VALUES('td-app', '7.5', 'http://dl.example/a.apk')")
        ' The version row is picked by Type. The Imei stays the same in both calls.
        Assert.Contains("""FldVersion"":""7.5""", CallMethod("Version", "Imei", "td-imei-1", "Type", "td-app"))
        Assert.Equal("No Result", CallMethod("Version", "Imei", "td-imei-1", "Type", "td-none"))
        Sql("cyvirioo_almasaccounting", "INSERT INTO tblSetting(IP, fldFrame, fldPort, Pass) VALUES('198.51.100.7', 3, 8090, 'td-pass')")
        ' GetIP answers a serialized DataTable, and its dt element's children hold IP, frame and
        ' port in column order.
        Dim ip = System.Xml.Linq.XElement.Parse(CallMethod("GetIP", "Pass", "td-pass")).Descendants().Where(Function(e) e.Name.LocalName = "dt").ToList()
        Assert.Equal("198.51.100.7|3|8090", String.Join("|", ip.Single().Elements().Select(Function(e) e.Value)))
        ' A wrong Pass must not reveal the IP.
        Assert.DoesNotContain("198.51.100.7", CallMethod("GetIP", "Pass", "td-wrong"))
    End Sub

    <Fact>
    Public Sub BackupLinkIsSavedAndListedForItsCustomerOnly()
        Assert.Equal("Insert OK", Xml(CallMethod("SaveLinkeBackupUser", "ShomareMoshtari", "td-bk-1", "Link", "http://dl.example/b1")))
        ' The first save for td-bk-1 inserts, and later saves by either method update that row, so
        ' COUNT stays 1.
        Assert.Equal("Update OK", Xml(CallMethod("SaveLinkeBackupUser", "ShomareMoshtari", "td-bk-1", "Link", "http://dl.example/b2")))
        Assert.Equal("Update OK", Xml(CallMethod("SaveLinkeBackupUser2", "ShomareMoshtari", "td-bk-1", "Link", "http://dl.example/b3", "Sharh", "nightly")))
        Assert.Equal("Insert OK", Xml(CallMethod("SaveLinkeBackupUser2", "ShomareMoshtari", "td-bk-2", "Link", "http://dl.example/other", "Sharh", "x")))
        Assert.Equal(1, Sql(Co, "SELECT COUNT(*) FROM tblLinkeBackupUser WHERE fldShomareMoshtari='td-bk-1'").Rows(0)(0))
        ' Only td-bk-1's row comes back, with the last link and description.
        Dim mine = CallMethod("GetLinkeBackupUser", "ShomareMoshtari", "td-bk-1")
        Assert.Contains("<fldLink>http://dl.example/b3</fldLink>", mine)
        Assert.Contains("<fldSharh>nightly</fldSharh>", mine)
        Assert.DoesNotContain("other", mine)
        ' An unknown customer gets no fldLink element at all.
        Assert.DoesNotContain("<fldLink>", CallMethod("GetLinkeBackupUser", "ShomareMoshtari", "td-bk-none"))
    End Sub

    <Fact>
    Public Sub FtpAccountsDeskLogsAndSharingDesk()
        Sql(Zo, "INSERT INTO tblFtpPic(fldFtpAddress, fldCodeMoshtari, fldUsername, fldPassword, fldLink, fldType) VALUES('ftp://127.0.0.1:2121', 'td-cm-1', 'ftpuser', 'ftppass', 'http://dl.example/p', 'kala')")
        Sql(Co, "INSERT INTO tblFtpPic(fldFtpAddress, fldCodeMoshtari, fldUsername, fldPassword, fldLink, fldType) VALUES('ftp://127.0.0.1:2121', 'td-cm-1', 'ftpuser', 'ftppass', 'http://dl.example/a', 'android')")
        ' GetPicFTP finds only the Zo row by Type, so android answers No Result.
        ' GetPicFTPForAndroid finds the Co row.
        Assert.Contains("""fldLink"":""http://dl.example/p""", Xml(CallMethod("GetPicFTP", "CodeMoshtari", "td-cm-1", "Type", "kala")))
        Assert.Equal("No Result", Xml(CallMethod("GetPicFTP", "CodeMoshtari", "td-cm-1", "Type", "android")))
        Assert.Contains("""fldLink"":""http://dl.example/a""", CallMethod("GetPicFTPForAndroid", "CodeMoshtari", "td-cm-1", "Type", "android"))
        Assert.Equal("No Result", CallMethod("GetPicFTPForAndroid", "CodeMoshtari", "td-cm-none", "Type", "android"))
        ' the upload FTP server's row, which the FTP stand-in registers when the back end starts
        Assert.Contains($"<fldAddressFtp>{Sql(Zo, "SELECT fldAddressFtp FROM zomorodo_user.TblMainFTP").Rows(0)(0)}</fldAddressFtp>", CallMethod("GetFTP"))
        ' Each call inserts one log row, counted right after.
        Assert.Equal("Insert OK", Xml(CallMethod("SaveLogBelnenoDesk", "fldCodeMoshtari", "td-desk-1")))
        Assert.Equal(1, Sql(Co, "SELECT COUNT(*) FROM tblLogBelnenoDesk WHERE fldCodeMoshtari='td-desk-1'").Rows(0)(0))
        Assert.Equal("Insert OK", Xml(CallMethod("SaveSharingDesk", "fldHostID", "td-host-77")))
        Assert.Contains("<fldHostID>td-host-77</fldHostID>", CallMethod("GetSharingDesk"))
    End Sub

    <Fact>
    Public Sub TaxRecordIsSavedOnceAndItsIdReadBack()
        ' SaveTax answers the record's id. A second save for the same customer keeps that id and
        ' replaces key and memory, giving COUNT 1 and k2.
        Dim id = CLng(Xml(CallMethod("SaveTax", "CodeMoshtari", "td-tax-1", "privateKey", "k1", "memory", "m1")))
        Assert.True(id > 0)
        Assert.Equal(id, CLng(Xml(CallMethod("SaveTax", "CodeMoshtari", "td-tax-1", "privateKey", "k2", "memory", "m2"))))
        Dim row = Sql("draravio_moadian", "SELECT COUNT(*), MAX(privateKey) FROM draravio_moadian.tblTax WHERE CodeMoshtari='td-tax-1'").Rows(0)
        Assert.Equal("1|k2", row(0).ToString() & "|" & row(1).ToString())
        ' GetTidTax answers 0 until SaveTidTax is called. After that, both answer the record id,
        ' and an unknown customer gets 0 from both.
        Assert.Equal("0", Xml(CallMethod("GetTidTax", "CodeMoshtari", "td-tax-1")))
        Assert.Equal(id, CLng(Xml(CallMethod("SaveTidTax", "CodeMoshtari", "td-tax-1"))))
        Assert.Equal(id, CLng(Xml(CallMethod("GetTidTax", "CodeMoshtari", "td-tax-1"))))
        Assert.Equal("0", Xml(CallMethod("SaveTidTax", "CodeMoshtari", "td-tax-none")))
        Assert.Equal("0", Xml(CallMethod("GetTidTax", "CodeMoshtari", "td-tax-none")))
    End Sub
End Class
