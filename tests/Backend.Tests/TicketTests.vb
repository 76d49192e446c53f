' Support tickets (jobs J1-J3) over HTTP on the running back end. Test data: the customers' support
' mobiles (tblLevelSupport), a support type (tblCodeNarmafzar) and one attachment kept by an earlier
' version; the FTP stand-in registers the upload FTP row itself. The OTP is read from the SMS
' stand-in's store, as the customer reads it.
Public Class TicketTests
    ''' <summary>
    ''' Ca is the first argument of every Sql call here; Admin is the token the admin tests expect
    ''' to be accepted, and WrongAdminTokenIsRefused compares other tokens against it.
    ''' </summary>
    Const Ca = "cyvirioo_almasaccounting", Admin = "local-admin-token"
    ''' <summary>
    ''' Server messages are compared word for word, so any change of wording on the back end must be
    ''' repeated here.
    ''' </summary>
    Const BadOtp = "کد تایید نامعتبر یا منقضی شده است.", NoSession = "نشست کاربری نامعتبر است یا مشتری انتخاب نشده است.", NotFound = "تیکت مورد نظر یافت نشد."

    ' A ScriptService call from the client address ip (X-Forwarded-For): the answer's "d".
    Private Shared Function Js(method As String, args As Object, Optional ip As String = "10.9.0.1") As Object
        ' MaxJsonLength is raised to Integer.MaxValue so answers carrying base64 attachments
        ' deserialize without hitting the serializer's default limit.
        Dim s As New Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Using wc As New Net.WebClient()
            wc.Encoding = Text.Encoding.UTF8
            wc.Headers(Net.HttpRequestHeader.ContentType) = "application/json; charset=utf-8"
            ' Each test passes its own address, so the per-address request limit counts each test
            ' apart; Verify always uses the default address.
            wc.Headers("X-Forwarded-For") = ip
            ' args is serialized as the JSON body, so its property names become the method's
            ' parameter names; the result is taken from the answer's "d" member.
            Return s.Deserialize(Of Dictionary(Of String, Object))(wc.UploadString(Service & method, s.Serialize(args)))("d")
        End Using
    End Function

    ' The rows of an ASMX DataTable answer, each column by name.
    Private Shared Function Rows(xml As String) As List(Of Dictionary(Of String, String))
        ' The diffgram element is found by local name, so namespace prefixes do not matter.
        Dim dg = System.Xml.Linq.XDocument.Parse(xml).Descendants().First(Function(e) e.Name.LocalName = "diffgram")
        ' Children of the diffgram's children are the rows, and each row's child elements become
        ' name-value pairs; a column absent from a row is missing from its dictionary, which is
        ' why the internal-messages check uses ContainsKey, and an empty table gives an empty
        ' list.
        Return dg.Elements().SelectMany(Function(d) d.Elements()).Select(Function(r) r.Elements().ToDictionary(Function(c) c.Name.LocalName, Function(c) c.Value)).ToList()
    End Function

    ' The value of a scalar ASMX answer.
    Private Shared Function V(xml As String) As String
        ' Root.Value joins all text under the root, which for a scalar answer is the one value
        ' such as "1" or "-1".
        Return System.Xml.Linq.XDocument.Parse(xml).Root.Value
    End Function

    Private Shared Sub Customer(code As String, mobile As String, Optional support As String = Nothing)
        ' The row gives the customer code a support mobile, which the OTP request looks it up by;
        ' the quota tests expect bronz even though gold is written here, so the level comes from
        ' the support type instead.
        Sql(Ca, $"INSERT INTO tblLevelSupport(fldCodeMoshtari,fldName,fldSemat,fldLevel,fldMobile) VALUES('{code}',N'Customer {code}',N'manager','gold','{mobile}')")
        ' A support type is written only when given; MonthlyQuotaFollowsSupportLevel passes " VIP"
        ' with a leading space and expects level vip with 30 a month.
        If support IsNot Nothing Then Sql(Ca, $"INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldTypeSupport) VALUES('{code}','{support}')")
    End Sub

    Private Shared Function Req(mobile As String, ip As String) As Object
        ' The client address is passed on because requests are limited per address as well as per
        ' mobile.
        Return Js("TicketAuthRequestOtp", New With {.Mobile = mobile}, ip)
    End Function

    Private Shared Function Verify(mobile As String, code As String) As Object
        ' Verify goes out from the default address of Js; only requests are tied to a test's own
        ' address.
        Return Js("TicketAuthVerifyOtp", New With {.Mobile = mobile, .Code = code})
    End Function

    ' The last code the SMS stand-in holds for the mobile.
    Private Shared Function SmsCode(mobile As String) As String
        ' The mobile's messages are ordered by id and the last taken, so after a resend the newest
        ' code is read; Last throws when the mobile has none.
        Dim m = New Test4.SendSmsService.Send().getMessages("test4", "sms-pass", 2, "10004000", 0, Integer.MaxValue).Where(Function(x) x.Receiver = mobile).OrderBy(Function(x) x.MsgID).Last()
        Assert.StartsWith("ticket-otp: password=", m.Body)
        ' The code is the last six characters of a body such as "ticket-otp: password=123456".
        Return m.Body.Substring(m.Body.Length - 6)
    End Function

    Private Shared Function Login(mobile As String, ip As String) As String
        ' Login chains request, the code from the SMS store and verification, then returns the
        ' token; it suits a mobile with one customer, since a shared mobile needs
        ' TicketAuthSelectCustomer afterwards.
        Assert.True(Req(mobile, ip)("Success"))
        Dim r = Verify(mobile, SmsCode(mobile))
        Assert.True(r("Success"))
        Return r("SessionToken")
    End Function

    Private Shared Function Create(tok As String, subject As String, body As String, Optional attachment As String = "") As Object
        ' Every ticket made here is of kind shekayat; an empty AttachmentToken means no
        ' attachment.
        Return Js("CreateMyTicket", New With {.SessionToken = tok, .Subject = subject, .Body = body, .Kind = "shekayat", .AttachmentToken = attachment})
    End Function

    Private Shared Function Messages(tok As String, id As Long) As Object
        Return Js("GetMyTicketMessages", New With {.SessionToken = tok, .TicketId = id})
    End Function

    Private Shared Function Reply(tok As String, id As Long, body As String) As Object
        Return Js("ReplyMyTicket", New With {.SessionToken = tok, .TicketId = id, .Body = body, .AttachmentToken = ""})
    End Function

    Private Shared Function Download(tok As String, id As Long, msg As Long) As Object
        ' MessageId picks the message whose attachment is wanted; a message without one gets a
        ' refusal message instead of content.
        Return Js("DownloadMyTicketAttachment", New With {.SessionToken = tok, .TicketId = id, .MessageId = msg})
    End Function

    Private Shared Function Upload(tok As String, name As String, bytes As Byte()) As Object
        ' The content travels base64 inside the JSON; the back end keeps only the last segment of
        ' the name, so C:\shots\screen.png comes back as screen.png.
        Return Js("UploadMyTicketAttachment", New With {.SessionToken = tok, .FileName = name, .ContentBase64 = Convert.ToBase64String(bytes)})
    End Function

    Private Shared Function Legacy(method As String, ParamArray fields() As String) As String
        ' fields alternate parameter name and value; used only for methods whose answer is a
        ' single value.
        Return V(CallMethod(method, fields))
    End Function

    ' A ticket by the legacy method; its id.
    Private Shared Function MainTicket(code As String, subject As String) As Long
        ' SaveMainTiket answers "1" on success and "-2" once the monthly quota is used; the new id
        ' is the last row of GetMainTicket, so that list must end with the newest ticket.
        Assert.Equal("1", Legacy("SaveMainTiket", "CodeMoshtari", code, "Onvan", subject, "strVaziat", "new", "User", code, "Noe", "poshtibani"))
        Return CLng(Rows(CallMethod("GetMainTicket", "CodeMoshtari", code)).Last()("id"))
    End Function

    Private Shared Function AdminReply(id As Long, code As String, text As String, path As String) As Long
        ' Noe admin with strVaziat answer makes a staff answer; path is "#" for none or "local:"
        ' plus an attachment row id; like MainTicket, the id is the last row for the ticket.
        Assert.Equal("1", Legacy("SaveRizeTiket", "TicketID", id, "CodeMoshtari", code, "Matn", text, "Path", path, "strVaziat", "answer", "User", "ali", "Noe", "admin"))
        Return CLng(Rows(CallMethod("GetRizeTiket", "CodeMoshtari", code, "TicketId", id)).Last()("id"))
    End Function

    <Fact>
    Public Sub J1_OtpLoginChoosesCustomerAndLogsOut()
        Const m = "09137100001"
        ' Two codes share one mobile, one saved in +98 form, so the lookup must treat both forms
        ' as the same number.
        Customer("tk-j1a", m) : Customer("tk-j1b", "+989137100001")
        ' The request uses spaces and +98, yet the code is read under the local form m, so the
        ' stored receiver is the normalized number.
        Assert.True(Req("+98 913 710 0001", "10.9.1.1")("Success"))
        Dim code = SmsCode(m), r = Verify(m, code)
        ' Both codes match, hence RequiresCustomerSelection with two customers; the session exists
        ' but has no active customer yet.
        Assert.True(r("Success")) : Assert.True(r("RequiresCustomerSelection")) : Assert.Equal(2, CInt(r("Customers").Count))
        Dim tok = r("SessionToken")
        ' tk-j2 is not among this session's customers, so selecting it fails even with a valid
        ' token.
        Assert.False(Js("TicketAuthSelectCustomer", New With {.SessionToken = tok, .CodeMoshtari = "tk-j2"})("Success"))
        Assert.True(Js("TicketAuthSelectCustomer", New With {.SessionToken = tok, .CodeMoshtari = "tk-j1b"})("Success"))
        Dim s = Js("TicketAuthGetSession", New With {.SessionToken = tok})
        ' CStr turns the Boolean results into "True" and "False" so all four fields compare as
        ' strings.
        Assert.Equal({"True", m, "tk-j1b", "False"}, {s("Success"), s("Mobile"), s("ActiveCodeMoshtari"), s("RequiresCustomerSelection")}.Select(Function(x) CStr(x)))
        Assert.True(Js("TicketAuthLogout", New With {.SessionToken = tok})("Success"))
        Assert.False(Js("TicketAuthGetSession", New With {.SessionToken = tok})("Success"))
        ' The code already used is refused again after logout.
        Assert.Equal(BadOtp, Verify(m, code)("Message"))
    End Sub

    <Fact>
    Public Sub WrongOrExpiredOtpAndAttemptLimit()
        Const m = "09137100002", ip = "10.9.2.1"
        Customer("tk-otp", m)
        ' A too-short number and an unregistered number are refused with distinct messages.
        Assert.Equal("شماره موبایل وارد شده معتبر نیست.", Req("0913", ip)("Message"))
        Assert.Equal("این شماره موبایل در سامانه پارسیک حساب ثبت نشده است.", Req("09137100099", ip)("Message"))
        Assert.True(Req(m, ip)("Success"))
        Dim code = SmsCode(m)
        For i = 1 To 5
            ' The guess is chosen to differ from the real code; five wrong tries use up the
            ' attempts.
            Assert.Equal(BadOtp, Verify(m, If(code = "000000", "111111", "000000"))("Message"))
        Next
        ' After five failures even the right code is refused, so the limit locks the code rather
        ' than counting only wrong guesses.
        Assert.Equal("تعداد دفعات تلاش بیش از حد مجاز است. لطفاً کد جدید درخواست کنید.", Verify(m, code)("Message"))
        ' Two minutes later a new code, left unused past its 120 seconds.
        Sql(Ca, $"UPDATE TicketOtpThrottle SET RequestedAt=DATEADD(MINUTE,-2,RequestedAt) WHERE Mobile='{m}'")
        ' This request succeeds only because the throttle row was moved back past the resend wait.
        Assert.True(Req(m, ip)("Success"))
        ' IsUsed=0 confines the change to the new code, and the correct code then fails with the
        ' same message as a wrong one.
        Sql(Ca, $"UPDATE TicketOtpRequest SET ExpiresAt=DATEADD(SECOND,-121,ExpiresAt) WHERE Mobile='{m}' AND IsUsed=0")
        Assert.Equal(BadOtp, Verify(m, SmsCode(m))("Message"))
    End Sub

    <Fact>
    Public Sub ResendThrottlePerMobileAndPerAddress()
        Const m = "09137100003", ip = "10.9.3.1"
        Customer("tk-thr", m)
        Assert.True(Req(m, ip)("Success"))
        Dim r = Req(m, ip)
        ' A second request at once is refused, with the wait left given as 1 to 60 seconds.
        Assert.Equal("لطفاً پیش از درخواست مجدد کمی صبر کنید.", r("Message")) : Assert.InRange(CInt(r("RetryAfterSeconds")), 1, 60)
        ' ChrW(&H200C) is the zero-width non-joiner inside the expected text, needed for an exact
        ' match.
        Dim tooMany = "تعداد درخواست" & ChrW(&H200C) & "های شما بیش از حد مجاز است. لطفاً بعداً تلاش کنید."
        For i = 2 To 6 ' each two minutes after the one before: five an hour per mobile
            ' All rows of the mobile move back two minutes each round, clearing the wait but
            ' staying within the hour: at i = 6 the first request is ten minutes old and five are
            ' counted, so the sixth is refused.
            Sql(Ca, $"UPDATE TicketOtpThrottle SET RequestedAt=DATEADD(MINUTE,-2,RequestedAt) WHERE Mobile='{m}'")
            r = Req(m, ip)
            ' Success maps to "", so one assertion checks both the accepted tries and the message
            ' of the refused one.
            Assert.Equal(If(i < 6, "", tooMany), If(r("Success"), "", r("Message")))
        Next
        For i = 1 To 20 ' twenty an hour per client address, whatever the mobile
            ' The answers are ignored; the 21st request from this address is refused below even
            ' though every mobile differs.
            Req("0913720" & i.ToString("0000"), "10.9.3.2")
        Next
        Assert.Equal(tooMany, Req("09137209999", "10.9.3.2")("Message"))
    End Sub

    <Fact>
    Public Sub J2_CustomerTicketWithAttachment()
        Customer("tk-j2", "09137100004")
        ' png is compared byte for byte after upload, after the service download and after the
        ' HTTP fetch.
        Dim tok = Login("09137100004", "10.9.4.1"), png = New Byte() {&H89, &H50, &H4E, &H47, 13, 10, 26, 10, 1, 2, 3}
        Dim up = Upload(tok, "C:\shots\screen.png", png)
        Assert.True(up("Success")) : Assert.Equal("screen.png", up("FileName"))
        ' The upload's AttachmentToken ties the file to the new ticket's first message.
        Dim c = Create(tok, "Printer", "It stopped", up("AttachmentToken"))
        Assert.True(c("Success"))
        ' The ticket's first message row holds in fldPath the address the upload was stored under.
        Dim id = CLng(c("TicketId")), url = CStr(Sql(Ca, $"SELECT fldPath FROM cyvirioo_almasaccounting.tblRizeTicket WHERE fldTicketID={id}").Rows(0)(0))
        ' The stored name is web- plus 32 hex digits and keeps the original extension.
        Assert.Matches("^http://[^/]+/parsikdesk/web-[0-9a-f]{32}\.png$", url)
        Dim t = Js("GetMyTickets", New With {.SessionToken = tok, .IncludeClosed = False})(0)
        ' id & "" turns the Long into a string to match the CStr of the fields.
        Assert.Equal({id & "", "Printer", "new", "shekayat"}, {t("Id"), t("Subject"), t("Status"), t("Kind")}.Select(Function(x) CStr(x)))
        Assert.True(Reply(tok, id, "Still broken")("Success"))
        Dim ms = Messages(tok, id)
        ' Messages come oldest first: the opening message with its attachment, then the reply.
        Assert.Equal(2, ms.Count) : Assert.True(ms(0)("HasAttachment")) : Assert.Equal("screen.png", ms(0)("AttachmentName")) : Assert.Equal("Still broken", ms(1)("Body"))
        ' The upload comes back byte for byte, through the service and from the HTTP address it was stored under.
        Assert.Equal(url, ms(0)("AttachmentUrl"))
        Assert.Equal(png, Convert.FromBase64String(Download(tok, id, CLng(ms(0)("Id")))("ContentBase64")))
        Using wc As New Net.WebClient()
            Assert.Equal(png, wc.DownloadData(url))
        End Using
        Dim q = Js("GetMyTicketQuota", New With {.SessionToken = tok})
        ' With no support type the level is bronz at five a month; this ticket makes UsedCount 1
        ' and RemainingCount 4, so the reply is not counted.
        Assert.Equal({"bronz", "5", "1", "4", "True"}, {q("SupportLevel"), q("MonthlyLimit"), q("UsedCount"), q("RemainingCount"), q("CanCreate")}.Select(Function(x) CStr(x)))
        Assert.True(Js("CloseMyTicket", New With {.SessionToken = tok, .TicketId = id})("Success"))
        ' A closed ticket has status end and shows only when IncludeClosed is true.
        Assert.Empty(Js("GetMyTickets", New With {.SessionToken = tok, .IncludeClosed = False}))
        Assert.Equal("end", Js("GetMyTickets", New With {.SessionToken = tok, .IncludeClosed = True})(0)("Status"))
    End Sub

    <Fact>
    Public Sub J2_LegacyTicketsByCustomerCode()
        Const code = "tk-leg"
        ' No Customer row is made: the legacy methods work by customer code alone.
        Dim id = MainTicket(code, "Backup fails")
        ' An empty Path and Noe client make a customer message without attachment, numbered
        ' fldRadif 1.
        Assert.Equal("1", Legacy("SaveRizeTiket", "TicketID", id, "CodeMoshtari", code, "Matn", "Details", "Path", "", "strVaziat", "new", "User", code, "Noe", "client"))
        Dim answer = AdminReply(id, code, "Fixed", "#")
        ' Vaziat seen marks every message of the ticket, as both rows read seen below, while the
        ' main ticket is set to answer.
        Assert.Equal("1", Legacy("UpdateVaziatRizeTicket", "CodeMoshtari", code, "TicketId", id, "Vaziat", "seen"))
        Assert.Equal("1", Legacy("UpdateVaziatMainTicket", "CodeMoshtari", code, "TicketId", id, "Vaziat", "answer"))
        Dim rz = Rows(CallMethod("GetRizeTiket", "CodeMoshtari", code, "TicketId", id))
        ' fldRadif numbers the messages 1 and 2 within the ticket, and fldType keeps the Noe
        ' given.
        Assert.Equal({"1|Details|client|seen", "2|Fixed|admin|seen"}, rz.Select(Function(r) r("fldRadif") & "|" & r("fldMatn") & "|" & r("fldType") & "|" & r("fldVaziat")))
        Assert.Equal("answer", Rows(CallMethod("GetMainTicket", "CodeMoshtari", code))(0)("fldVaziat"))
        ' An answered ticket closes once the answer is seven days old.
        Sql(Ca, $"UPDATE cyvirioo_almasaccounting.tblRizeTicket SET CreatedAt=DATEADD(DAY,-8,CreatedAt) WHERE id={answer}")
        ' After the answer is backdated eight days, GetMainTicket itself reports end.
        Assert.Equal("end", Rows(CallMethod("GetMainTicket", "CodeMoshtari", code))(0)("fldVaziat"))
        Assert.Equal("1", Legacy("SaveTiket", "CodeMoshtari", code, "strMatn", "Old form", "PathFile", "#", "Onvan", "Old", "Noe", "poshtibani"))
        ' SaveTiket writes to tblTicket in a schema other than Ca.
        Assert.Equal("Old form", Sql(Ca, $"SELECT fldMatn FROM cyvirioo_majidfenlera.tblTicket WHERE fldCodeMoshtari='{code}'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MonthlyQuotaFollowsSupportLevel()
        Customer("tk-q", "09137100005") ' no support type: bronz, five a month
        For i = 1 To 5
            ' Five legacy tickets use the whole bronz month.
            MainTicket("tk-q", "Question " & i)
        Next
        Assert.Equal("-2", Legacy("SaveMainTiket", "CodeMoshtari", "tk-q", "Onvan", "6", "strVaziat", "new", "User", "tk-q", "Noe", "poshtibani"))
        Dim tok = Login("09137100005", "10.9.5.1")
        ' The JSON method refuses as well, so both paths share one monthly count.
        Assert.Equal("سقف تعداد تیکت‌های این ماه برای سطح پشتیبانی شما به پایان رسیده است.", Create(tok, "Six", "One more")("Message"))
        Dim q = Js("GetMyTicketQuota", New With {.SessionToken = tok})
        Assert.Equal({"5", "0", "False"}, {q("UsedCount"), q("RemainingCount"), q("CanCreate")}.Select(Function(x) CStr(x)))
        Customer("tk-qv", "09137100015", " VIP")
        Dim info = Rows(CallMethod("GetTicketQuotaInfo", "CodeMoshtari", "tk-qv"))(0)
        ' GetTicketQuotaInfo is a DataTable answer, so its boolean reads "true" in lowercase,
        ' unlike CStr of a JSON boolean, which gives "True".
        Assert.Equal({"vip", "30", "0", "30", "true"}, {info("SupportLevel"), info("MonthlyLimit"), info("UsedCount"), info("RemainingCount"), info("CanCreate")})
    End Sub

    <Fact>
    Public Sub UnknownSessionOtherCustomersTicketAndBadInputAreRefused()
        Customer("tk-own", "09137100006")
        ' tk-oth has no support mobile here, so its ticket exists but belongs to no session.
        Dim other = MainTicket("tk-oth", "Not yours"), tok = Login("09137100006", "10.9.6.1")
        ' An unknown token yields an empty list, not an error message.
        Assert.Empty(Js("GetMyTickets", New With {.SessionToken = "nope", .IncludeClosed = True}))
        Assert.Equal(NoSession, Create("nope", "Subject", "Body")("Message"))
        Assert.Equal(NoSession, Js("GetMyTicketQuota", New With {.SessionToken = "nope"})("Message"))
        Assert.Equal("نشست کاربری نامعتبر است یا منقضی شده است.", Js("TicketAuthGetSession", New With {.SessionToken = "nope"})("Message"))
        ' Another customer's ticket reads as empty, and every write or download on it answers not
        ' found; its status is checked unchanged afterwards.
        Assert.Empty(Messages(tok, other))
        Assert.Equal(NotFound, Reply(tok, other, "Mine now")("Message"))
        Assert.Equal(NotFound, Js("CloseMyTicket", New With {.SessionToken = tok, .TicketId = other})("Message"))
        Assert.Equal(NotFound, Download(tok, other, 1)("Message"))
        Assert.Equal("new", Rows(CallMethod("GetMainTicket", "CodeMoshtari", "tk-oth"))(0)("fldVaziat"))
        ' A body of only a space counts as empty.
        Assert.Equal("عنوان و متن تیکت الزامی است.", Create(tok, "Subject", " ")("Message"))
        ' The empty body is refused even on another customer's ticket, so the body is checked
        ' before ownership.
        Assert.Equal("متن پاسخ الزامی است.", Reply(tok, other, "")("Message"))
        Assert.Equal("نوع فایل انتخاب‌شده مجاز نیست.", Upload(tok, "setup.exe", New Byte() {1})("Message"))
        ' VB array bounds are inclusive, so this array holds 30 MiB plus one byte, one over the
        ' limit.
        Assert.Equal("حجم فایل بیش از ۳۰ مگابایت مجاز نیست.", Upload(tok, "big.pdf", New Byte(30 * 1024 * 1024) {})("Message"))
    End Sub

    <Fact>
    Public Sub AttachmentKeptByEarlierVersionIsServed()
        Customer("tk-loc", "09137100007")
        Dim tok = Login("09137100007", "10.9.7.1"), id = CLng(Create(tok, "Noise", "Listen")("TicketId"))
        ' Test data: a file of an earlier version under TicketAttachmentStoragePath, and its row.
        Dim dir = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test binaries to the first folder holding Test4; passing the root
        ' throws on a Nothing parent.
        While Not IO.Directory.Exists(IO.Path.Combine(dir.FullName, "Test4")) : dir = dir.Parent : End While
        Dim store = IO.Path.Combine(dir.FullName, "Test4", "App_Data", "TicketAttachments"), ogg = New Byte() {&H4F, &H67, &H67, &H53, 0, 2}
        IO.Directory.CreateDirectory(store)
        ' The file is stored under a name without extension.
        IO.File.WriteAllBytes(IO.Path.Combine(store, "tk-loc-1"), ogg)
        ' ContentType is NULL, and the admin download below then reports application/octet-stream.
        Sql(Ca, "INSERT INTO TicketAttachment(StoredFileName,OriginalFileName,ContentType,SizeBytes,CodeMoshtari) VALUES('tk-loc-1','voice',NULL,6,'tk-loc')")
        Dim att = Sql(Ca, "SELECT MAX(Id) FROM TicketAttachment WHERE CodeMoshtari='tk-loc'").Rows(0)(0)
        ' "local:" plus the attachment row id links the admin message to the stored file.
        Dim msg = AdminReply(id, "tk-loc", "Hear this", "local:" & att)
        Dim item = Messages(tok, id)(1)
        ' The list shows voice.ogg though the row says voice, and its address goes through
        ' TicketAttachment.ashx with a token.
        Assert.Equal("voice.ogg", item("AttachmentName")) : Assert.Contains("/TicketAttachment.ashx?token=", CStr(item("AttachmentUrl")))
        Dim d = Download(tok, id, msg)
        ' The service download returns the name as stored, voice, without extension.
        Assert.Equal({"True", "voice", Convert.ToBase64String(ogg)}, {d("Success"), d("FileName"), d("ContentBase64")}.Select(Function(x) CStr(x)))
        Using wc As New Net.WebClient()
            Assert.Equal(ogg, wc.DownloadData(CStr(item("AttachmentUrl"))))
        End Using
        ' The first message, the customer's, has no attachment.
        Assert.Equal("این پیام پیوستی ندارد.", Download(tok, id, Messages(tok, id)(0)("Id"))("Message"))
        Dim a = Rows(CallMethod("AdminDownloadTicketAttachment", "AdminToken", Admin, "TicketId", id, "MessageId", msg))(0)
        ' This is a DataTable answer, hence lowercase true.
        Assert.Equal({"true", "voice", "application/octet-stream", Convert.ToBase64String(ogg)}, {a("Success"), a("FileName"), a("ContentType"), a("ContentBase64")})
    End Sub

    <Fact>
    Public Sub J3_AdminDeskAssignsRefersAndAnswers()
        Const code = "tk-j3"
        Dim id = MainTicket(code, "Invoice print"), idS = id.ToString()
        Assert.Contains(idS, Rows(CallMethod("GetAllMainTickets", "AdminToken", Admin)).Select(Function(r) r("id")))
        Assert.Contains(idS, Rows(CallMethod("GetUnassignedMainTickets", "AdminToken", Admin)).Select(Function(r) r("id")))
        Assert.Equal("1", Legacy("AssignMainTicketToMe", "AdminToken", Admin, "TicketId", idS, "UserName", "ali"))
        ' The first claim wins with "1"; a second user gets "0" because the ticket is taken.
        Assert.Equal("0", Legacy("AssignMainTicketToMe", "AdminToken", Admin, "TicketId", idS, "UserName", "reza"))
        Assert.DoesNotContain(idS, Rows(CallMethod("GetUnassignedMainTickets", "AdminToken", Admin)).Select(Function(r) r("id")))
        ' Assigning also moves the customer-facing status to progress.
        Assert.Equal("progress", Rows(CallMethod("GetMainTicket", "CodeMoshtari", code))(0)("fldVaziat"))
        ' Gives OwnerUser|WorkListType for this ticket in a user's work list, or Nothing when it
        ' is absent.
        Dim mine = Function(user As String) Rows(CallMethod("GetMyMainTickets", "AdminToken", Admin, "UserName", user)).Where(Function(r) r("id") = idS).Select(Function(r) r("OwnerUser") & "|" & r("WorkListType")).SingleOrDefault()
        Assert.Equal("ali|mine", mine("ali"))
        ' Only the current owner can refer; a referral from another user gets "-1".
        Assert.Equal("-1", Legacy("ReferMainTicket", "AdminToken", Admin, "TicketId", idS, "FromUser", "reza", "ToUser", "ali"))
        Assert.Equal("1", Legacy("ReferMainTicket", "AdminToken", Admin, "TicketId", idS, "FromUser", "ali", "ToUser", "reza"))
        ' The new owner sees the ticket as mine, and the earlier owner keeps it as referred.
        Assert.Equal("reza|mine", mine("reza")) : Assert.Equal("reza|referred", mine("ali"))
        ' Internal messages answer their new id, above 0.
        Assert.True(CInt(Legacy("SaveTicketInternalMessage", "AdminToken", Admin, "TicketId", idS, "UserName", "ali", "Body", "Please check")) > 0)
        Assert.True(CInt(Legacy("SaveTicketInternalMessageWithAttachment", "AdminToken", Admin, "TicketId", idS, "UserName", "reza", "Body", "", "AttachmentPath", "http://files.example/a.pdf")) > 0)
        ' A user who neither owns nor referred the ticket gets "-1".
        Assert.Equal("-1", Legacy("SaveTicketInternalMessage", "AdminToken", Admin, "TicketId", idS, "UserName", "sara", "Body", "Not mine"))
        Dim im = Rows(CallMethod("GetTicketInternalMessages", "AdminToken", Admin, "TicketId", idS, "UserName", "ali"))
        ' A row without an AttachmentPath entry is read as empty.
        Assert.Equal({"ali|Please check|", "reza||http://files.example/a.pdf"}, im.Select(Function(r) r("SenderUser") & "|" & r("Body") & "|" & If(r.ContainsKey("AttachmentPath"), r("AttachmentPath"), "")))
        Dim answer = AdminReply(id, code, "Done", "#")
        Legacy("SaveRizeTiket", "TicketID", idS, "CodeMoshtari", code, "Matn", "Thanks", "Path", "#", "strVaziat", "new", "User", code, "Noe", "client")
        Dim client = Rows(CallMethod("GetRizeTiket", "CodeMoshtari", code, "TicketId", idS)).Last()("id")
        ' Only admin answers can be edited or deleted; a customer message answers "0".
        Assert.Equal("1", Legacy("UpdateAdminTicketReply", "AdminToken", Admin, "MessageId", answer, "Body", "Done, see settings"))
        Assert.Equal("0", Legacy("UpdateAdminTicketReply", "AdminToken", Admin, "MessageId", client, "Body", "Edited"))
        Assert.Equal("1", Legacy("DeleteAdminTicketReply", "AdminToken", Admin, "MessageId", answer))
        Assert.Equal("0", Legacy("DeleteAdminTicketReply", "AdminToken", Admin, "MessageId", client))
        ' The deleted answer is gone and the customer message remains.
        Assert.Equal({"Thanks"}, Rows(CallMethod("GetRizeTiket", "CodeMoshtari", code, "TicketId", idS)).Select(Function(r) r("fldMatn")))
        ' Quick replies
        Dim q = Legacy("SaveAdminQuickReply", "AdminToken", Admin, "ID", "0", "Title", "tk greeting", "MessageText", "Hello", "Category", "general", "DisplayOrder", "1", "IsActive", "true")
        ' ID 0 creates a reply and answers its id; saving with that id updates the same row and
        ' answers the id again.
        Assert.Equal(q, Legacy("SaveAdminQuickReply", "AdminToken", Admin, "ID", q, "Title", "tk greeting", "MessageText", "Hello there", "Category", "general", "DisplayOrder", "1", "IsActive", "true"))
        Assert.Equal("1", Legacy("UseAdminQuickReply", "AdminToken", Admin, "ID", q))
        ' The search text "there" matches only after the update; the lambda gives Nothing when the
        ' reply is not listed.
        Dim found = Function(all As String) Rows(CallMethod("GetAdminQuickReplies", "AdminToken", Admin, "SearchText", "there", "IncludeInactive", all)).Where(Function(r) r("ID") = q).Select(Function(r) r("MessageText") & "|" & r("UsageCount") & "|" & r("IsActive")).SingleOrDefault()
        ' UsageCount is 1 from the one use.
        Assert.Equal("Hello there|1|true", found("false"))
        Assert.Equal("1", Legacy("DeleteAdminQuickReply", "AdminToken", Admin, "ID", q))
        Assert.Equal("0", Legacy("UseAdminQuickReply", "AdminToken", Admin, "ID", q))
        ' A deleted reply cannot be used and is listed only with inactive ones, now with IsActive
        ' false.
        Assert.Null(found("false")) : Assert.Equal("Hello there|1|false", found("true"))
    End Sub

    <Fact>
    Public Sub WrongAdminTokenIsRefused()
        Dim id = MainTicket("tk-adm", "Locked"), idS = id.ToString(), w = "wrong-token"
        Dim answer = AdminReply(id, "tk-adm", "Answer", "#")
        ' The same call with the right token returns rows, so the empty answers below come from
        ' the token check.
        Assert.NotEmpty(Rows(CallMethod("GetAllMainTickets", "AdminToken", Admin)))
        For Each m In {"GetAllMainTickets", "GetUnassignedMainTickets"}
            Assert.Empty(Rows(CallMethod(m, "AdminToken", w)))
        Next
        Assert.Empty(Rows(CallMethod("GetMyMainTickets", "AdminToken", w, "UserName", "ali")))
        Assert.Empty(Rows(CallMethod("GetTicketInternalMessages", "AdminToken", w, "TicketId", idS, "UserName", "ali")))
        Assert.Equal("-1", Legacy("AssignMainTicketToMe", "AdminToken", w, "TicketId", idS, "UserName", "ali"))
        Assert.Equal("-1", Legacy("ReferMainTicket", "AdminToken", w, "TicketId", idS, "FromUser", "ali", "ToUser", "reza"))
        Assert.Equal("-1", Legacy("SaveTicketInternalMessage", "AdminToken", w, "TicketId", idS, "UserName", "ali", "Body", "x"))
        Assert.Equal("-1", Legacy("SaveTicketInternalMessageWithAttachment", "AdminToken", w, "TicketId", idS, "UserName", "ali", "Body", "x", "AttachmentPath", "y"))
        Assert.Equal("-1", Legacy("UpdateAdminTicketReply", "AdminToken", w, "MessageId", answer, "Body", "Hacked"))
        Assert.Equal("-1", Legacy("DeleteAdminTicketReply", "AdminToken", w, "MessageId", answer))
        Assert.Equal("-1", Legacy("SaveAdminQuickReply", "AdminToken", w, "ID", "0", "Title", "t", "MessageText", "m", "Category", "", "DisplayOrder", "0", "IsActive", "true"))
        Assert.Equal("-1", Legacy("DeleteAdminQuickReply", "AdminToken", w, "ID", "1"))
        Assert.Equal("-1", Legacy("UseAdminQuickReply", "AdminToken", w, "ID", "1"))
        Assert.Empty(Rows(CallMethod("GetAdminQuickReplies", "AdminToken", w, "SearchText", "", "IncludeInactive", "true")))
        ' The refusal comes back as a Message column in a row.
        Assert.Equal("دسترسی غیرمجاز است.", Rows(CallMethod("AdminDownloadTicketAttachment", "AdminToken", w, "TicketId", idS, "MessageId", answer))(0)("Message"))
        ' Nothing changed: the answer is untouched and no one was assigned the ticket.
        Assert.Equal("Answer", Rows(CallMethod("GetRizeTiket", "CodeMoshtari", "tk-adm", "TicketId", idS)).Last()("fldMatn"))
        Assert.Empty(Rows(CallMethod("GetMyMainTickets", "AdminToken", Admin, "UserName", "ali")).Where(Function(r) r("id") = idS))
    End Sub
End Class
