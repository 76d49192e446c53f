' Head of the SendSoap service reference: the contract, its messages and data types, and the
' event args of the first nine operations (Reference.vb holds the rest).

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute([Namespace]:="http://tempuri.org/", ConfigurationName:="SendSmsServer.SendSoap")>  _
Public Interface SendSoap
    
    ''' <summary>
    ''' Action is the SOAP action WCF sends for this call, and it must equal the action the service
    ''' dispatches on. ReplyAction "*" means a reply with any action value is accepted. The
    ''' XmlSerializer format with SupportFaults puts both the message body and SOAP faults through
    ''' the XmlSerializer instead of the data contract serializer. Here the recipients go out as a
    ''' String array and the reply comes back as a String array.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendSimpleSMS", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendSimpleSMS(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean) As String()
    
    ''' <summary>
    ''' AsyncPattern makes this Begin method and EndSendSimpleSMS the asynchronous form of the
    ''' SendSimpleSMS operation. WCF pairs them through the Begin/End name prefix, and the Action
    ''' must stay the same as the synchronous one so that both map to one operation. callback runs
    ''' when the call finishes, and asyncState comes back through the returned IAsyncResult.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendSimpleSMS", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendSimpleSMS(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    ''' <summary>
    ''' The End half carries no attribute because it is matched to its Begin method by name. It must
    ''' get the IAsyncResult that BeginSendSimpleSMS returned, and it is where the reply array, or
    ''' an exception for a fault, reaches the caller.
    ''' </summary>
    Function EndSendSimpleSMS(ByVal result As System.IAsyncResult) As String()
    
    ''' <summary>
    ''' The parameters are those of SendSimpleSMS, except that [to] is a single String and the reply
    ''' is a single String, so one recipient needs no array.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendSimpleSMS2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendSimpleSMS2(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean) As String
    
    ''' <summary>
    ''' This is the async pair of SendSimpleSMS2, with the same Action and the same parameter order,
    ''' followed by callback and asyncState.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendSimpleSMS2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendSimpleSMS2(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndSendSimpleSMS2(ByVal result As System.IAsyncResult) As String
    
    ''' <summary>
    ''' SendSms exchanges whole message contract objects instead of separate parameters. The reply
    ''' carries the integer result together with the recId and status arrays, so the caller builds a
    ''' SendSmsRequest and reads all three values from SendSmsResponse.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendSms", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendSms(ByVal request As SendSmsRequest) As SendSmsResponse
    
    ''' <summary>
    ''' Async callers also fill a SendSmsRequest, and they get the same SendSmsResponse back from
    ''' EndSendSms.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendSms", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendSms(ByVal request As SendSmsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndSendSms(ByVal result As System.IAsyncResult) As SendSmsResponse
    
    ''' <summary>
    ''' domainName is added after isflash. Parameter order here is the order of the elements in the
    ''' wrapped request, so inserting or moving a parameter changes the message the service
    ''' receives.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendWithDomain", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendWithDomain(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String) As String
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendWithDomain", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendWithDomain(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndSendWithDomain(ByVal result As System.IAsyncResult) As String
    
    ''' <summary>
    ''' Instead of a recipient list, this sends two Integer counts with the from and text values and
    ''' receives a Double. No numbers are sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetSmsPrice", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetSmsPrice(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String) As Double
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetSmsPrice", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetSmsPrice(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetSmsPrice(ByVal result As System.IAsyncResult) As Double
    
    ''' <summary>
    ''' Only the credentials go out, and a Double comes back.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCredit", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetCredit(ByVal username As String, ByVal password As String) As Double
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetCredit", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetCredit(ByVal username As String, ByVal password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetCredit(ByVal result As System.IAsyncResult) As Double
    
    ''' <summary>
    ''' GetDelivery sends no credentials, only one Long recId, and gets one Integer back.
    ''' GetDelivery2 below takes its identifier as a String.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDelivery", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetDelivery(ByVal recId As Long) As Integer
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetDelivery", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetDelivery(ByVal recId As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetDelivery(ByVal result As System.IAsyncResult) As Integer
    
    ''' <summary>
    ''' This is the String-keyed counterpart of GetDelivery. The two must not be swapped when an
    ''' identifier has been kept as text.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDelivery2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetDelivery2(ByVal recId As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetDelivery2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetDelivery2(ByVal recId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetDelivery2(ByVal result As System.IAsyncResult) As Integer
    
    ''' <summary>
    ''' GetMultiDelivery goes through message contracts. The request wraps one String recId, and the
    ''' reply wraps one base64Binary byte array. GetMultiDelivery2 below takes the same String but
    ''' returns a String array.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetMultiDelivery", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetMultiDelivery(ByVal request As GetMultiDeliveryRequest) As GetMultiDeliveryResponse
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetMultiDelivery", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetMultiDelivery(ByVal request As GetMultiDeliveryRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetMultiDelivery(ByVal result As System.IAsyncResult) As GetMultiDeliveryResponse
    
    ''' <summary>
    ''' Same input as GetMultiDelivery, but the reply is a String array instead of bytes, so callers
    ''' get text without decoding.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetMultiDelivery2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetMultiDelivery2(ByVal recId As String) As String()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetMultiDelivery2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetMultiDelivery2(ByVal recId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetMultiDelivery2(ByVal result As System.IAsyncResult) As String()
    
    ''' <summary>
    ''' Sends a Long array of ids together with credentials and gets an Integer array back.
    ''' GetDeliveries3 does the same with String ids. GetDeliveries2 takes one String id, with no
    ''' credentials, and returns one Integer.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDeliveries", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetDeliveries(ByVal recIds() As Long, ByVal username As String, ByVal password As String) As Integer()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetDeliveries", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetDeliveries(ByVal recIds() As Long, ByVal username As String, ByVal password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetDeliveries(ByVal result As System.IAsyncResult) As Integer()
    
    ''' <summary>
    ''' This is the only GetDeliveries variant that sends no credentials and returns a single
    ''' Integer instead of an array.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDeliveries2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetDeliveries2(ByVal recId As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetDeliveries2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetDeliveries2(ByVal recId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetDeliveries2(ByVal result As System.IAsyncResult) As Integer
    
    ''' <summary>
    ''' The ids go first and the credentials after them, the reverse of most other operations here,
    ''' so positional calls must keep that order.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDeliveries3", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetDeliveries3(ByVal recId() As String, ByVal username As String, ByVal password As String) As Integer()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetDeliveries3", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetDeliveries3(ByVal recId() As String, ByVal username As String, ByVal password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetDeliveries3(ByVal result As System.IAsyncResult) As Integer()
    
    ''' <summary>
    ''' The credentials and the Boolean isRead go out, and one Integer comes back.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetInboxCount", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function GetInboxCount(ByVal username As String, ByVal password As String, ByVal isRead As Boolean) As Integer
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetInboxCount", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginGetInboxCount(ByVal username As String, ByVal password As String, ByVal isRead As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndGetInboxCount(ByVal result As System.IAsyncResult) As Integer
    
    ''' <summary>
    ''' The operation name starts in lower case, so its async pair is named BegingetMessages and
    ''' EndgetMessages. Renaming any one of the three would break the pairing. The reply is an array
    ''' of MessagesBL that the XmlSerializer fills from their public fields.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/getMessages", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function getMessages(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer) As MessagesBL()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/getMessages", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BegingetMessages(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndgetMessages(ByVal result As System.IAsyncResult) As MessagesBL()
    
    ''' <summary>
    ''' The three SendByBaseNumber operations differ only in shape. This one takes text as a String
    ''' array plus a bodyId. SendByBaseNumber2 takes one text String plus a bodyId.
    ''' SendByBaseNumber3 drops bodyId. All three return one String.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendByBaseNumber", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendByBaseNumber(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer) As String
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendByBaseNumber", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendByBaseNumber(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndSendByBaseNumber(ByVal result As System.IAsyncResult) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendByBaseNumber2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendByBaseNumber2(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer) As String
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendByBaseNumber2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendByBaseNumber2(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndSendByBaseNumber2(ByVal result As System.IAsyncResult) As String
    
    ''' <summary>
    ''' This is the only SendByBaseNumber form without bodyId, so it sends four values: the
    ''' credentials, text and [to].
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendByBaseNumber3", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendByBaseNumber3(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String) As String
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendByBaseNumber3", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendByBaseNumber3(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndSendByBaseNumber3(ByVal result As System.IAsyncResult) As String
    
    ''' <summary>
    ''' SendSms2 mirrors SendSms through its own message contracts, with filterId added to both the
    ''' request and the response.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendSms2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function SendSms2(ByVal request As SendSms2Request) As SendSms2Response
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendSms2", ReplyAction:="*"),  _
     System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
    Function BeginSendSms2(ByVal request As SendSms2Request, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    ''' <summary>
    ''' As with the other End methods, this must get the IAsyncResult from BeginSendSms2. It returns
    ''' the whole response object, not just the Integer result.
    ''' </summary>
    Function EndSendSms2(ByVal result As System.IAsyncResult) As SendSms2Response
End Interface

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="SendSms", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
Public Class SendSmsRequest
    
    ''' <summary>
    ''' IsWrapped with WrapperName SendSms places these fields inside a single SendSms element in
    ''' the given namespace. Order 0 to 8 fixes their sequence inside that element, and it must
    ''' match what the service expects, so renumbering or reordering members changes the message
    ''' even when the names stay the same.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
    Public username As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
    Public password As String
    
    ''' <summary>
    ''' The brackets are needed because To is a Visual Basic keyword. The element on the wire is
    ''' still named to.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
    Public [to]() As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
    Public from As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=4)>  _
    Public text As String
    
    ''' <summary>
    ''' isflash is a value type, so it is always written, as false when it has not been set.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=5)>  _
    Public isflash As Boolean
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=6)>  _
    Public udh As String
    
    ''' <summary>
    ''' The request also carries recId and status. SendSmsResponse returns fields with the same
    ''' names and types at Order 1 and 2.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=7)>  _
    Public recId() As Long
    
    ''' <summary>
    ''' DataType base64Binary makes the XmlSerializer write the whole array as one base64 text
    ''' element. A three-byte status, for example, becomes four base64 characters inside a single
    ''' element.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=8), System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
    Public status() As Byte
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="SendSmsResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
Public Class SendSmsResponse
    
    ''' <summary>
    ''' The field with the Result suffix holds the operation's return value. At Order 0 it comes
    ''' before recId and status in the SendSmsResponse element.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
    Public SendSmsResult As Integer
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
    Public recId() As Long
    
    ''' <summary>
    ''' status comes back as one base64 element, decoded into the byte array.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2), System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
    Public status() As Byte
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="GetMultiDelivery", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
Public Class GetMultiDeliveryRequest
    
    ''' <summary>
    ''' The wrapper holds only this one String element, so the request body is a GetMultiDelivery
    ''' element with a single recId inside it.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
    Public recId As String
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="GetMultiDeliveryResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
Public Class GetMultiDeliveryResponse
    
    ''' <summary>
    ''' The whole result is raw bytes carried as base64. The contract gives them no further
    ''' structure, so callers receive a plain byte array.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0), System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
    Public GetMultiDeliveryResult() As Byte
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="SendSms2", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
Public Class SendSms2Request
    
    ''' <summary>
    ''' SendSms2Request repeats SendSmsRequest member for member from Order 0 to 8 and adds filterId
    ''' at Order 9, inside a SendSms2 wrapper element.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
    Public username As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
    Public password As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
    Public [to]() As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
    Public from As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=4)>  _
    Public text As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=5)>  _
    Public isflash As Boolean
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=6)>  _
    Public udh As String
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=7)>  _
    Public recId() As Long
    
    ''' <summary>
    ''' As in SendSmsRequest, status is sent as a single base64 element.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=8), System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
    Public status() As Byte
    
    ''' <summary>
    ''' filterId is an Integer value type, so it is always sent, as 0 when it has not been set.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=9)>  _
    Public filterId As Integer
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="SendSms2Response", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
Public Class SendSms2Response
    
    ''' <summary>
    ''' Order 0 again holds the return value, followed by recId, status and filterId.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
    Public SendSms2Result As Integer
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
    Public recId() As Long
    
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2), System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
    Public status() As Byte
    
    ''' <summary>
    ''' filterId also comes back in the response, after status.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
    Public filterId As Integer
End Class

'''<remarks/>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
Public Class BaseBL
End Class

'''<remarks/>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
Public Class MessagesBL
    Inherits BaseBL
    
    ''' <summary>
    ''' There are no Order attributes here, so the XmlSerializer reads and writes these public
    ''' fields as elements in declaration order, starting with MsgID, in the namespace set on the
    ''' type. The inherited BaseBL adds no members.
    ''' </summary>
    Public MsgID As Long
    
    ''' <summary>
    ''' Sender, Receiver and Body are Strings that stay Nothing when their element is missing from a
    ''' reply.
    ''' </summary>
    Public Sender As String
    
    Public Receiver As String
    
    Public Body As String
    
    ''' <summary>
    ''' IsRead is a Boolean value type, so it reads as False when its element is absent.
    ''' </summary>
    Public IsRead As Boolean
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class SendSimpleSMSCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the values unpacked from the reply, by position. Result reads one fixed slot.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' exception, cancelled and userState go to AsyncCompletedEventArgs, which exposes them as
    ''' Error, Cancelled and UserState and checks them in RaiseExceptionIfNecessary.
    ''' </summary>
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' This stores the caller's array itself, so a later change to its elements shows up
        ' through Result.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String()
        Get
            ' Throws InvalidOperationException if the call was cancelled, and
            ' TargetInvocationException wrapping Error if it failed. Result is therefore only
            ' returned after a successful call.
            Me.RaiseExceptionIfNecessary
            ' Slot 0 holds the String array reply. CType gives Nothing for a Nothing slot and
            ' throws InvalidCastException if the slot holds a different type.
            Return CType(Me.results(0),String())
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class SendSimpleSMS2CompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Here slot 0 holds a single String instead of an array.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class SendSmsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The slots for this call are, in order, recId, status and Result.
    ''' </summary>
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property recId() As Long()
        Get
            Me.RaiseExceptionIfNecessary
            ' Slot 0 is the Long array. With results {ids, bytes, 1}, recId returns ids, status
            ' returns bytes and Result returns 1.
            Return CType(Me.results(0),Long())
        End Get
    End Property
    
    '''<remarks/>
    Public ReadOnly Property status() As Byte()
        Get
            Me.RaiseExceptionIfNecessary
            ' status reads slot 1, the byte array decoded from base64.
            Return CType(Me.results(1),Byte())
        End Get
    End Property
    
    '''<remarks/>
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary
            ' Result reads the last of the three slots. CType of a Nothing slot to Integer gives 0
            ' instead of throwing, so a missing value reads as 0. An array shorter than three
            ' elements makes this getter throw IndexOutOfRangeException.
            Return CType(Me.results(2),Integer)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class SendWithDomainCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Same single String slot as SendSimpleSMS2CompletedEventArgs.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class GetSmsPriceCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Double
        Get
            Me.RaiseExceptionIfNecessary
            ' Slot 0 holds the Double price. A Nothing slot converts to 0.0.
            Return CType(Me.results(0),Double)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class GetCreditCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Double
        Get
            Me.RaiseExceptionIfNecessary
            ' Same single Double slot as the price call, here for the credit value.
            Return CType(Me.results(0),Double)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class GetDeliveryCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary
            ' Slot 0 is the Integer from GetDelivery. A Nothing slot reads as 0.
            Return CType(Me.results(0),Integer)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class GetDelivery2CompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary
            ' Same as GetDeliveryCompletedEventArgs, for the String-keyed call.
            Return CType(Me.results(0),Integer)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class GetMultiDeliveryCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Byte()
        Get
            Me.RaiseExceptionIfNecessary
            ' Slot 0 is the byte array from GetMultiDeliveryResult. A Nothing slot gives Nothing,
            ' not an empty array.
            Return CType(Me.results(0),Byte())
        End Get
    End Property
End Class
