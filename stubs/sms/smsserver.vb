' Stand-in for the SMS provider: the pattern-SMS operation that the ServiceSms1 proxy calls.
' Returns one id per number, or {-1} for a wrong username or password.
<WebService([Namespace]:="http://tempuri.org/")>
Public Class smsserver
    Inherits WebService

    <WebMethod>
    Public Function sendPatternSms(from As String, [to]() As String, username As String, password As String, patternCode As String, inputs() As input_data_type) As Long()
        If Not Valid(username, password) Then Return {-1L}
        Return Add(username, from, [to], Store.Inputs(inputs.Select(Function(i) i.key), inputs.Select(Function(i) i.value)), patternCode)
    End Function
End Class

Public Class input_data_type
    Public key As String
    Public value As String
End Class
