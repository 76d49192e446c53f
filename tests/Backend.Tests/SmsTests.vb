' Through the real SMS proxies against the running SMS stand-in (stubs/sms, served at /sms).
Public Class SmsTests
    ''' <summary>
    ''' Base is used only by the WCF test, which builds the Send.asmx endpoint address from it; the
    ''' other proxies are created with no address given here.
    ''' </summary>
    Const Base = "http://127.0.0.1:8080/sms/", User = "test4", Pass = "sms-pass", Line = "10004000"

    <Fact>
    Public Sub SendSmsIsStoredAndReadBack()
        Dim ws As New Test4.SendSmsService.Send()
        ' The credit is read before sending so the later check can require a drop of at least 25;
        ' ids and st start as Nothing and are read after SendSms, which must fill them.
        Dim credit = ws.GetCredit(User, Pass), ids() As Long = Nothing, st() As Byte = Nothing
        Assert.Equal(1, ws.SendSms(User, Pass, {"09120000001"}, Line, "hello", False, "", ids, st))
        Assert.Equal(1, ws.GetDelivery(ids(0)))
        Assert.True(ws.GetCredit(User, Pass) <= credit - 25)
        ' The arguments 2, 0 and Integer.MaxValue are the same ones SmsCode in TicketTests uses to
        ' read stored messages, so the sent message is found by the id SendSms returned.
        Assert.Contains(ws.getMessages(User, Pass, 2, Line, 0, Integer.MaxValue), Function(m) m.MsgID = ids(0) AndAlso m.Body = "hello")
    End Sub

    <Fact>
    Public Sub WrongPasswordGetsErrorResult()
        Dim ws As New Test4.SendSmsService.Send()
        ' A wrong password yields the single element "-1", while the right one yields an id above
        ' 100, which keeps a real id apart from small error codes.
        Assert.Equal({"-1"}, ws.SendSimpleSMS(User, "wrong", {"09120000001"}, Line, "x", True))
        Assert.True(CLng(ws.SendSimpleSMS(User, Pass, {"09120000001"}, Line, "x", True)(0)) > 100)
    End Sub

    <Fact>
    Public Sub WcfClientSendsAndReadsDelivery()
        Dim c As New Test4.SendSmsServer.SendSoapClient(New ServiceModel.BasicHttpBinding(), New ServiceModel.EndpointAddress(Base & "Send.asmx"))
        Dim ids() As Long = Nothing, st() As Byte = Nothing
        Assert.Equal(1, c.SendSms(User, Pass, {"09120000002"}, Line, "hi", False, "", ids, st))
        ' GetMultiDelivery takes the id as a string and answers status bytes; 1 matches the
        ' GetDelivery status in the first test.
        Assert.Equal(New Byte() {1}, c.GetMultiDelivery(CStr(ids(0))))
    End Sub

    <Fact>
    Public Sub PatternValuesAreStored()
        Dim ws As New Test4.ServiceSms1.smsserver()
        Dim ids = ws.sendPatternSms(Line, {"09120000003"}, User, Pass, "ticket-otp", {New Test4.ServiceSms1.input_data_type With {.key = "password", .value = "4711"}})
        Dim m = New Test4.SendSmsService.Send().getMessages(User, Pass, 2, Line, 0, Integer.MaxValue).Single(Function(x) x.MsgID = ids(0))
        ' The pattern name and each key and value land in the body as "name: key=value", the form
        ' SmsCode in TicketTests cuts the code from.
        Assert.Equal("ticket-otp: password=4711", m.Body)
    End Sub
End Class
