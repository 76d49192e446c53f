' Issue 12 over HTTP: the bank SMS relay (J20), webinars (J21) and the shop's users (J22).
Public Class BankWebinarShopTests
    ''' <summary>
    ''' The catalog that holds the relayed bank SMS rows, the bank list and the webinars, read
    ''' directly by the checks below.
    ''' </summary>
    Const Alm = "cyvirioo_almasaccounting"

    ' The text of an ASMX XML answer.
    Shared Function Xml(answer As String) As String
        ' XElement.Value drops the single XML element that wraps a string answer. Answers compared
        ' raw elsewhere in this class come back without that wrapper.
        Return System.Xml.Linq.XElement.Parse(answer).Value
    End Function

    ''' <summary>
    ''' Takes the first column of the first row as an Integer, for COUNT(*) queries. A result with
    ''' no rows would throw on Rows(0).
    ''' </summary>
    Shared Function Rows(catalog As String, text As String) As Integer
        Return CInt(Sql(catalog, text).Rows(0)(0))
    End Function

    <Fact>
    Public Sub BankSmsIsRelayedOnceAndMarkedSent()
        ' f holds the fields shared by every call below. The quotes inside MatnBank are there so
        ' the JSON check can show the text coming back as pay 100, without them.
        Dim c = "td-bank-1", f = {"CodeMoshtari", c, "codeBankAndroid", "12", "CodeBankWindows", "w7", "MatnBank", "pay ""100"""}
        ' The first sendSmsBankToServer3 call stores the row and answers Ok. The identical second
        ' call answers Is Exist, so this variant does not store a duplicate.
        Assert.Equal("Ok", CallMethod("sendSmsBankToServer3", f.Concat({"IdAndroid", "5"}).ToArray()))
        Assert.Equal("Is Exist", CallMethod("sendSmsBankToServer3", f.Concat({"IdAndroid", "5"}).ToArray()))
        ' These answers are not checked; only the total below shows what was stored.
        CallMethod("sendSmsBankToServer2", f.Concat({"IdAndroid", "5"}).ToArray())
        CallMethod("sendSmsBankToServer2", f.Concat({"IdAndroid", "6"}).ToArray())
        CallMethod("sendSmsBankToServer", f)
        ' Four storing calls in all (one accepted by variant 3, two by variant 2, one by the plain
        ' method) leave three rows. So one of these later calls adds nothing, and the test pins
        ' only the total.
        Assert.Equal(3, Rows(Alm, "SELECT COUNT(*) FROM tblRizeSmsBank WHERE fldCodeMoshtari='td-bank-1'"))
        Dim json = Xml(CallMethod("getSmsBankFromServer", "CodeMoshtari", c))
        ' Splitting on the pattern gives n + 1 pieces for n matches, so Length - 1 is the number
        ' of rows handed out with that text.
        Assert.Equal(3, json.Split({"""fldMatn"":""pay 100"""}, StringSplitOptions.None).Length - 1)
        ' The fetch marks every row it handed out as send.
        Assert.Equal(3, Rows(Alm, "SELECT COUNT(*) FROM tblRizeSmsBank WHERE fldCodeMoshtari='td-bank-1' AND fldVaziat='send'"))
        ' A second fetch finds no unsent row, so each SMS is delivered once.
        Assert.Equal("No Result", Xml(CallMethod("getSmsBankFromServer", "CodeMoshtari", c)))
    End Sub

    <Fact>
    Public Sub EncryptedAnswersAreNotThePlainRowsAndDivarTakesBank30Only()
        Dim c = "td-bank-2"
        ' Bank code 30 is the only row getSmsBankFromServerEncriptForDivar picks up; the code-12
        ' row below must stay for the other method.
        CallMethod("sendSmsBankToServer", "CodeMoshtari", c, "codeBankAndroid", "30", "CodeBankWindows", "d", "MatnBank", "divar")
        CallMethod("sendSmsBankToServer", "CodeMoshtari", c, "codeBankAndroid", "12", "CodeBankWindows", "b", "MatnBank", "bank")
        Dim divar = Xml(CallMethod("getSmsBankFromServerEncriptForDivar", "CodeMoshtari", c))
        ' The answer carries neither the plain text nor anything short: it must decode as Base64
        ' to over 32 bytes. The test never decrypts it.
        Assert.DoesNotContain("divar", divar)
        Assert.True(Convert.FromBase64String(divar).Length > 32)
        ' After the first encrypted fetch the code-12 row is still no, so that fetch did not
        ' consume it.
        Assert.Equal("no", Sql(Alm, "SELECT fldVaziat FROM tblRizeSmsBank WHERE fldCodeMoshtari='td-bank-2' AND fldMatn='bank'").Rows(0)(0))
        ' Its own row is now marked, so repeating the call finds nothing.
        Assert.Equal("No Result", Xml(CallMethod("getSmsBankFromServerEncriptForDivar", "CodeMoshtari", c)))
        ' The general encrypted fetch gives a different answer without the plain text. Like the
        ' first, it answers No Result when repeated.
        Dim rest = Xml(CallMethod("getSmsBankFromServerEncript", "CodeMoshtari", c))
        Assert.DoesNotContain("bank", rest)
        Assert.NotEqual(divar, rest)
        Assert.Equal("No Result", Xml(CallMethod("getSmsBankFromServerEncript", "CodeMoshtari", c)))
    End Sub

    <Fact>
    Public Sub BankListAndDeviceSmsRelay()
        ' getListeBankFromServer answers raw JSON, checked for name and SMS number next to each
        ' other in that column order.
        Sql(Alm, "INSERT INTO tblListeBankSms(fldCodeBank, fldNameBank, fldShomareSms) VALUES(31, N'td bank', '3000')")
        Assert.Contains("""fldNameBank"":""td bank"",""fldShomareSms"":""3000""", CallMethod("getListeBankFromServer"))
        ' SendSms runs the device's query on its own SMS database (TblMainSms) and marks those rows sent
        Sql("cyvirioo_online", "INSERT INTO TblMainSms(FldImei, FldAddress) VALUES('td-imei-sms', 'Data Source=127.0.0.1;Initial Catalog=td_smsdevice;User ID=u;Password=p')")
        ' The row is inserted without fldVaziat, yet the query for 'no' returns it, so that table
        ' supplies no when the column is left out.
        Sql("td_smsdevice", "INSERT INTO tblRizeSmsBank(fldCodeMoshtari, fldMatn) VALUES('c', 'sms one')")
        Dim q = "select fldMatn from tblRizeSmsBank where fldVaziat='no'"
        ' SendSms runs the query it is given as is and answers a raw JSON array.
        Assert.Equal("[{""fldMatn"":""sms one""}]", CallMethod("SendSms", "Query", q, "Imei", "td-imei-sms"))
        Assert.Equal("send", Sql("td_smsdevice", "SELECT fldVaziat FROM tblRizeSmsBank").Rows(0)(0))
        ' Once marked, the row is not returned again. An unknown IMEI also answers No Result
        ' rather than an error.
        Assert.Equal("No Result", CallMethod("SendSms", "Query", q, "Imei", "td-imei-sms"))
        Assert.Equal("No Result", CallMethod("SendSms", "Query", q, "Imei", "td-imei-none"))
    End Sub

    <Fact>
    Public Sub WebinarRegistrationIsCountedOnce()
        ' 14000101 lies before the datenow below and 19991231 after it. The list keeps only the
        ' later one, as the next two checks show.
        Sql(Alm, "INSERT INTO tblWebinar(fldOnvan, fldDate, fldLink) VALUES(N'td old', '14000101', 'l0'), (N'td next', '19991231', 'l1')")
        ' The generated ID is read back because the registration and detail calls take it as id.
        Dim id = Sql(Alm, "SELECT ID FROM tblWebinar WHERE fldOnvan='td next'").Rows(0)(0).ToString()
        Dim all = Xml(CallMethod("getWebinarAllData", "CodeMoshtari", "td-web-1", "datenow", "19991201"))
        Assert.Contains("td next", all)
        Assert.DoesNotContain("td old", all)
        Dim reg = {"CodeMoshtari", "td-web-1", "Shomare", "09120000101", "id", id, "flag", "1"}
        Assert.Equal("Ok", Xml(CallMethod("WebinarRes", reg)))
        ' A second registration by the same customer is refused with Exist.
        Assert.Equal("Exist", Xml(CallMethod("WebinarRes", reg)))
        ' fldTedad stays 1 after the refused repeat. fldSabt is 1 because td-web-1 is the caller
        ' who registered.
        Assert.Contains("""fldTedad"":""1"",""fldSabt"":""1""", Xml(CallMethod("getWebinarOneData", "CodeMoshtari", "td-web-1", "id", id)))
        ' For td-web-2 the count is the same, but fldSabt is 0. The count belongs to the webinar,
        ' the fldSabt flag to the caller.
        Assert.Contains("""fldTedad"":""1"",""fldSabt"":""0""", Xml(CallMethod("getWebinarOneData", "CodeMoshtari", "td-web-2", "id", id)))
        ' flag 0 with an empty Shomare cancels the registration and brings fldTedad back to 0.
        Assert.Equal("Ok", Xml(CallMethod("WebinarRes", "CodeMoshtari", "td-web-1", "Shomare", "", "id", id, "flag", "0")))
        Assert.Contains("""fldTedad"":""0""", Xml(CallMethod("getWebinarOneData", "CodeMoshtari", "td-web-1", "id", id)))
        ' An id with no webinar answers No Result from both methods.
        Assert.Equal("No Result", Xml(CallMethod("WebinarRes", "CodeMoshtari", "td-web-1", "Shomare", "", "id", "999999", "flag", "1")))
        Assert.Equal("No Result", Xml(CallMethod("getWebinarOneData", "CodeMoshtari", "td-web-1", "id", "999999")))
        ' GetWebinarInfo (the leftover) lists the payment rows changed after a date
        CallMethod("SavePay", "Name", "td webinar fee", "Mobile", "09120000102", "Price", "1000", "Link", "l")
        ' 2000-01-01 lies before the payment just saved and 2999-01-01 after it, so only the first
        ' date lists it.
        Assert.Contains("td webinar fee", Xml(CallMethod("GetWebinarInfo", "CodeMoshtari", "td-web-1", "StrDate", "2000-01-01")))
        Assert.Equal("No Result", Xml(CallMethod("GetWebinarInfo", "CodeMoshtari", "td-web-1", "StrDate", "2999-01-01")))
    End Sub

    ' Shop td-shop-1 sends through the SMS stand-in's account; td-shop-2 has a wrong password.
    Shared Sub New()
        ' Runs once before the first test in this class. FldAddress packs host, catalog, user and
        ' password separated by ']'.
        Sql("draravio_online", "INSERT INTO TblMainShop(fldCodeShop, fldName, FldAddress) VALUES('td-shop-1', N'td shop', '127.0.0.1]td_shop1]u]p'), ('td-shop-2', N'td shop 2', '127.0.0.1]td_shop2]u]p')")
        ' td-shop-1 gets the same account, password and sender number that the SMS test later
        ' passes to getMessages.
        Sql("td_shop1", "INSERT INTO TblShopSmsServer VALUES('test4', 'sms-pass', '10004000')")
        ' td-shop-2 differs only in the password, which is why its send answers NOT OK.
        Sql("td_shop2", "INSERT INTO TblShopSmsServer VALUES('test4', 'wrong', '10004000')")
        ' The row that GetShopData with TblState must return.
        Sql("td_shop1", "INSERT INTO tblShopState(fldName) VALUES(N'td state')")
    End Sub

    <Fact>
    Public Sub ShopUserSignsUpOnceAndLogsIn()
        Const S = "td-shop-1", M = "09120000201"
        ' ConnectToShop answers raw JSON with only the shop's code and name.
        Assert.Equal("[{""fldCodeShop"":""td-shop-1"",""fldName"":""td shop""}]", CallMethod("ConnectToShop", "CodeShop", S))
        ' New before the sign-up; the same check answers Exist after it.
        Assert.Equal("New", CallMethod("CheckUsernameSignUpShop", "Number", M, "CodeShop", S))
        Assert.Equal("Ok", CallMethod("SignUpShopUser", "ShomareMobile", M, "Name", "Ali", "CodeMeli", "123", "Password", "pw", "DateSignUp", "14050101", "CodeShop", S))
        Assert.Equal("Exist", CallMethod("CheckUsernameSignUpShop", "Number", M, "CodeShop", S))
        ' A right password returns the user's row and a wrong one Not Found. CheckUserShop answers
        ' OK or Not Found by the same rule.
        Assert.Contains("""FldName"":""Ali""", CallMethod("CheckUsernameLoginShop", "NumberOREmail", M, "Password", "pw", "CodeShop", S))
        Assert.Equal("Not Found", CallMethod("CheckUsernameLoginShop", "NumberOREmail", M, "Password", "bad", "CodeShop", S))
        Assert.Equal("OK", CallMethod("CheckUserShop", "NumberOREmail", M, "Password", "pw", "CodeShop", S))
        Assert.Equal("Not Found", CallMethod("CheckUserShop", "NumberOREmail", M, "Password", "bad", "CodeShop", S))
        ' the app's own SQL: an e-mail set, then a login by e-mail
        Assert.Equal("Ok", CallMethod("SaveShopData", "StrQuery", "update tblShopUser set FldEmail='a@td.example' where FldMobile='" & M & "'", "CodeShop", S))
        ' The login succeeds with the e-mail just set through SaveShopData's raw SQL, so
        ' NumberOREmail matches either field.
        Assert.Contains("""FldMobile"":""" & M, CallMethod("CheckUsernameLoginShop", "NumberOREmail", "a@td.example", "Password", "pw", "CodeShop", S))
        ' fldUserId 7 is only a key for the query on the next line to find the row.
        Assert.Equal("Ok", CallMethod("SaveAddressUserShop", "fldUserId", "7", "fldState", "s", "fldCity", "Tabriz", "fldAddress", "a", "fldPelak", "1", "fldVahed", "2", "fldPostalCode", "3", "fldSelect", "1", "CodeShop", S))
        Assert.Equal("[{""fldCity"":""Tabriz""}]", CallMethod("GetAndroidShop", "Query", "select fldCity from tblShopAddressUser where fldUserId='7'", "CodeShop", S))
        ' TblName picks one table from a fixed set: TblUser, TblState and TblGroupKala answer,
        ' while TblNone gets No Result.
        Assert.Contains("""FldMobile"":""" & M, CallMethod("GetShopData", "TblName", "TblUser", "CodeShop", S))
        Assert.Contains("td state", CallMethod("GetShopData", "TblName", "TblState", "CodeShop", S))
        Sql("td_shop1", "INSERT INTO tblGroupKala(fldGroupId, fldGroupName) VALUES(12, N'td tools'), (3, N'td food')")
        ' The expected array keeps insertion order (12 before 3) and gives the numbers as strings.
        Assert.Equal("[{""fldGroupId"":""12"",""fldGroupName"":""td tools""},{""fldGroupId"":""3"",""fldGroupName"":""td food""}]", CallMethod("GetShopData", "TblName", "TblGroupKala", "CodeShop", S))
        Assert.Equal("No Result", CallMethod("GetShopData", "TblName", "TblNone", "CodeShop", S))
        Sql("td_shop1", "INSERT INTO tblKala(fldCodeKala, fldNameKala, fldMojoodi) VALUES('k1', N'td tea', 5), ('k2', N'td none', 0)")
        Dim kala = CallMethod("GetStoredShop", "NameStored", "ListKala", "CodeShop", S)
        Assert.Contains("""fldNameKala"":""td tea""", kala)
        ' ListKala leaves out k2, whose fldMojoodi is 0. Any other NameStored answers No Result.
        Assert.DoesNotContain("td none", kala)
        Assert.Equal("No Result", CallMethod("GetStoredShop", "NameStored", "ListOther", "CodeShop", S))
        ' Each shop method gets an unknown shop code plus every field any of them reads, so all of
        ' them must answer No Result for a missing shop.
        For Each meth In {"ConnectToShop", "CheckUsernameSignUpShop", "CheckUsernameLoginShop", "CheckUserShop", "SignUpShopUser", "GetShopData", "GetStoredShop", "ShopSendSms"}
            Assert.Equal("No Result", CallMethod(meth, "CodeShop", "td-shop-none", "Number", M, "NumberOREmail", M, "Password", "pw", "TblName", "TblUser", "NameStored", "ListKala", "ToNumber", M,
                                                 "ShomareMobile", M, "Name", "", "CodeMeli", "", "DateSignUp", ""))
        Next
    End Sub

    <Fact>
    Public Sub ShopSendsItsCodeBySmsAndSaysNotOkWhenRefused()
        Dim code = CallMethod("ShopSendSms", "ToNumber", "09120000301", "CodeShop", "td-shop-1")
        ' ShopSendSms answers the code it sent: five or six digits.
        Assert.Matches("^\d{5,6}$", code)
        ' Reads the account's messages back with the credentials seeded in the shared constructor.
        Dim sms = New Test4.SendSmsService.Send().getMessages("test4", "sms-pass", 2, "10004000", 0, Integer.MaxValue)
        ' One message must hold both the code and the shop's name.
        Assert.Contains(sms, Function(x) x.Body.Contains(code) AndAlso x.Body.Contains("td shop"))
        ' The wrong password makes the send fail, and the answer is NOT OK instead of a code.
        Assert.Equal("NOT OK", CallMethod("ShopSendSms", "ToNumber", "09120000301", "CodeShop", "td-shop-2"))
    End Sub
End Class
