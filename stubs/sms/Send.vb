' Stand-in for the SMS provider: the SendSoap operations (http://tempuri.org/) that the
' Test4.SendSmsServer and Test4.SendSmsService proxies call. A wrong username or password gets -1
' ("-1", {-1} or no messages) instead of an id; an id not in the store has status 0; ids in a
' String are separated by commas.
<WebService([Namespace]:="http://tempuri.org/"), WebServiceBinding(Name:="SendSoap", [Namespace]:="http://tempuri.org/")>
Public Class Send
    Inherits WebService

    <WebMethod>
    Public Function SendSimpleSMS(username As String, password As String, [to]() As String, from As String, text As String, isflash As Boolean) As String()
        If Not Valid(username, password) Then Return {"-1"}
        Return Add(username, from, [to], text).Select(Function(i) CStr(i)).ToArray()
    End Function

    <WebMethod>
    Public Function SendSimpleSMS2(username As String, password As String, [to] As String, from As String, text As String, isflash As Boolean) As String
        Return SendSimpleSMS(username, password, {[to]}, from, text, isflash)(0)
    End Function

    <WebMethod>
    Public Function SendSms(username As String, password As String, [to]() As String, from As String, text As String, isflash As Boolean, udh As String, ByRef recId() As Long, ByRef status() As Byte) As Integer
        If Not Valid(username, password) Then Return -1
        recId = Add(username, from, [to], text)
        status = Statuses(recId.Select(Function(i) CStr(i))).Select(Function(s) CByte(s)).ToArray()
        Return 1
    End Function

    <WebMethod>
    Public Function SendSms2(username As String, password As String, [to]() As String, from As String, text As String, isflash As Boolean, udh As String, ByRef recId() As Long, ByRef status() As Byte, ByRef filterId As Integer) As Integer
        Return SendSms(username, password, [to], from, text, isflash, udh, recId, status)
    End Function

    <WebMethod>
    Public Function SendWithDomain(username As String, password As String, [to] As String, from As String, text As String, isflash As Boolean, domainName As String) As String
        Return SendSimpleSMS2(username, password, [to], from, text, isflash)
    End Function

    ' The base-number sends go out from the account's line with body (template) bodyId.
    <WebMethod>
    Public Function SendByBaseNumber(username As String, password As String, text() As String, [to] As String, bodyId As Integer) As String
        If Not Valid(username, password) Then Return "-1"
        Return CStr(Add(username, Setting("SmsNumber"), {[to]}, Inputs(text.Select(Function(t, i) CStr(i)), text), CStr(bodyId))(0))
    End Function

    <WebMethod>
    Public Function SendByBaseNumber2(username As String, password As String, text As String, [to] As String, bodyId As Integer) As String
        Return SendByBaseNumber(username, password, text.Split(";"c), [to], bodyId)
    End Function

    <WebMethod>
    Public Function SendByBaseNumber3(username As String, password As String, text As String, [to] As String) As String
        Return SendSimpleSMS2(username, password, [to], Setting("SmsNumber"), text, False)
    End Function

    <WebMethod>
    Public Function GetSmsPrice(username As String, password As String, irancellCount As Integer, mtnCount As Integer, from As String, text As String) As Double
        If Not Valid(username, password) Then Return -1
        Return (irancellCount + mtnCount) * Price()
    End Function

    <WebMethod>
    Public Function GetCredit(username As String, password As String) As Double
        If Not Valid(username, password) Then Return -1
        Return Double.Parse(Setting("SmsStartCredit"), Globalization.CultureInfo.InvariantCulture) - Sent(username) * Price()
    End Function

    <WebMethod>
    Public Function GetDelivery(recId As Long) As Integer
        Return Statuses({CStr(recId)})(0)
    End Function

    <WebMethod>
    Public Function GetDelivery2(recId As String) As Integer
        Return Statuses({recId})(0)
    End Function

    <WebMethod>
    Public Function GetDeliveries2(recId As String) As Integer
        Return Statuses({recId})(0)
    End Function

    <WebMethod>
    Public Function GetMultiDelivery(recId As String) As Byte()
        Return Statuses(recId.Split(","c)).Select(Function(s) CByte(s)).ToArray()
    End Function

    <WebMethod>
    Public Function GetMultiDelivery2(recId As String) As String()
        Return Statuses(recId.Split(","c)).Select(Function(s) CStr(s)).ToArray()
    End Function

    <WebMethod>
    Public Function GetDeliveries(recIds() As Long, username As String, password As String) As Integer()
        Return GetDeliveries3(recIds.Select(Function(i) CStr(i)).ToArray(), username, password)
    End Function

    <WebMethod>
    Public Function GetDeliveries3(recId() As String, username As String, password As String) As Integer()
        If Not Valid(username, password) Then Return {-1}
        Return Statuses(recId)
    End Function

    <WebMethod>
    Public Function GetInboxCount(username As String, password As String, isRead As Boolean) As Integer
        If Not Valid(username, password) Then Return -1
        Return Use(Function(root) root.<m>.Count(Function(m) m.@to = Setting("SmsNumber") AndAlso CBool(m.@read) = isRead))
    End Function

    ' location 1 = inbox, any other = sent; from (when given) picks the sender number.
    <WebMethod>
    Public Function getMessages(username As String, password As String, location As Integer, from As String, index As Integer, count As Integer) As MessagesBL()
        If Not Valid(username, password) Then Return {}
        Return Messages(username, location = 1, from, index, count)
    End Function
End Class
