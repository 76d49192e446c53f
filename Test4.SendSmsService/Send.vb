' Wraps a SOAP web service for sending text messages and for querying credit, prices, delivery
' states and received messages, as a client proxy built on SoapHttpClientProtocol. Every remote
' operation appears three ways: a blocking function that calls Invoke and casts the returned
' object array, an Async overload that forwards Nothing as user state, and an Async overload that
' calls InvokeAsync with a lazily cached callback, which then raises the matching Completed event.
' The shadowed Url and UseDefaultCredentials properties share the
' useDefaultCredentialsSetExplicitly flag. Through it, default credentials that were switched on
' automatically for a localhost endpoint on a high port are switched off again when the endpoint
' moves elsewhere, unless the caller made the choice.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The binding attribute names the SOAP binding these methods belong to. Every operation below uses
''' document/literal wrapped messages, so the parameter names and their order become the XML element
''' names the server expects, and renaming a parameter changes the request. XmlInclude registers
''' BaseBL with the XmlSerializer so that objects of that type can be read where a base type is
''' declared. DebuggerStepThrough makes the debugger step over these members, so stopping inside
''' them needs a breakpoint.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="SendSoap", [Namespace]:="http://tempuri.org/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseBL))>  _
Public Class Send
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion callback for SendSimpleSMSAsync. This field and each sibling field below stay
    ''' Nothing until the first async call of their operation creates the delegate, and later calls
    ''' on the same instance reuse it.
    ''' </summary>
    Private SendSimpleSMSOperationCompleted As System.Threading.SendOrPostCallback
    
    Private SendSimpleSMS2OperationCompleted As System.Threading.SendOrPostCallback
    
    Private SendSmsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private SendWithDomainOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetSmsPriceOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetCreditOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetDeliveryOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetDelivery2OperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetMultiDeliveryOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetMultiDelivery2OperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetDeliveriesOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetDeliveries2OperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetDeliveries3OperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetInboxCountOperationCompleted As System.Threading.SendOrPostCallback
    
    Private getMessagesOperationCompleted As System.Threading.SendOrPostCallback
    
    Private SendByBaseNumberOperationCompleted As System.Threading.SendOrPostCallback
    
    Private SendByBaseNumber2OperationCompleted As System.Threading.SendOrPostCallback
    
    Private SendByBaseNumber3OperationCompleted As System.Threading.SendOrPostCallback
    
    Private SendSms2OperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' False only while UseDefaultCredentials holds the value the constructor chose by itself for a
    ''' local endpoint. It becomes true once a caller assigns UseDefaultCredentials, and it is also
    ''' true from construction whenever the initial URL is not local. The Url setter reverts the
    ''' automatic credential choice only while this is false.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    '''<remarks/>
    Public Sub New()
        ' The base constructor runs first, so the protocol is initialized before the
        ' settings-driven URL and credential rules below are applied.
        MyBase.New
        ' The endpoint comes from the application settings, and the assignment goes through the
        ' shadowing Url setter. No endpoint has been set on the base yet, so the setter's reset
        ' branch does not apply during construction; to point elsewhere, change the setting or
        ' assign Url afterwards.
        Me.Url = My.MySettings.Default.Test4_SendSmsService_Send
        ' A localhost endpoint on port 1024 or above turns on the credentials of the current
        ' security context. For example, a setting naming localhost on port 8080 takes this
        ' branch, while localhost on port 80 takes the Else branch.
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            ' This assignment goes through the shadowing property, which sets the explicit flag to
            ' true. The next line must therefore run after it to mark the choice as automatic
            ' again.
            Me.UseDefaultCredentials = true
            ' Marks the credential choice as automatic, which is the only state in which the Url
            ' setter will later switch it off.
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            ' A non-local starting URL marks the flag as set. As a result, later Url changes never
            ' reset UseDefaultCredentials on such an instance.
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    ''' <summary>
    ''' Shadows hides the base Url, so this logic runs only when the proxy is used through a
    ''' Send-typed reference. Code that holds it as SoapHttpClientProtocol sets the base property
    ''' directly and skips the credential reset.
    ''' </summary>
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' A reset needs all three conditions: the current endpoint is local, the credential
            ' choice was automatic, and the new endpoint is not local. Example: the constructor
            ' set localhost port 8080 and turned credentials on; assigning a remote host makes all
            ' three true and credentials go off, while assigning localhost port 9000 keeps them
            ' on. Because AndAlso short-circuits, a malformed new value is parsed, and throws
            ' here, only when the first two conditions hold.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' Written to MyBase rather than Me so the flag stays false. Going through the
                ' shadowing property would record this automatic reset as a caller's choice.
                MyBase.UseDefaultCredentials = false
            End If
            ' Stored only after the check, because the check must read the old endpoint from
            ' MyBase.Url.
            MyBase.Url = value
        End Set
    End Property
    
    ''' <summary>
    ''' Shadowed so that any assignment by a caller, even one that repeats the current value,
    ''' records an explicit choice that later Url changes respect.
    ''' </summary>
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            ' Set after the base assignment. Nothing in this class sets the flag back to false
            ' outside the constructor, so a caller's choice lasts for the life of the instance.
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    '''<remarks/>
    Public Event SendSimpleSMSCompleted As SendSimpleSMSCompletedEventHandler
    
    '''<remarks/>
    Public Event SendSimpleSMS2Completed As SendSimpleSMS2CompletedEventHandler
    
    '''<remarks/>
    Public Event SendSmsCompleted As SendSmsCompletedEventHandler
    
    '''<remarks/>
    Public Event SendWithDomainCompleted As SendWithDomainCompletedEventHandler
    
    '''<remarks/>
    Public Event GetSmsPriceCompleted As GetSmsPriceCompletedEventHandler
    
    '''<remarks/>
    Public Event GetCreditCompleted As GetCreditCompletedEventHandler
    
    '''<remarks/>
    Public Event GetDeliveryCompleted As GetDeliveryCompletedEventHandler
    
    '''<remarks/>
    Public Event GetDelivery2Completed As GetDelivery2CompletedEventHandler
    
    '''<remarks/>
    Public Event GetMultiDeliveryCompleted As GetMultiDeliveryCompletedEventHandler
    
    '''<remarks/>
    Public Event GetMultiDelivery2Completed As GetMultiDelivery2CompletedEventHandler
    
    '''<remarks/>
    Public Event GetDeliveriesCompleted As GetDeliveriesCompletedEventHandler
    
    '''<remarks/>
    Public Event GetDeliveries2Completed As GetDeliveries2CompletedEventHandler
    
    '''<remarks/>
    Public Event GetDeliveries3Completed As GetDeliveries3CompletedEventHandler
    
    '''<remarks/>
    Public Event GetInboxCountCompleted As GetInboxCountCompletedEventHandler
    
    '''<remarks/>
    Public Event getMessagesCompleted As getMessagesCompletedEventHandler
    
    '''<remarks/>
    Public Event SendByBaseNumberCompleted As SendByBaseNumberCompletedEventHandler
    
    '''<remarks/>
    Public Event SendByBaseNumber2Completed As SendByBaseNumber2CompletedEventHandler
    
    '''<remarks/>
    Public Event SendByBaseNumber3Completed As SendByBaseNumber3CompletedEventHandler
    
    '''<remarks/>
    Public Event SendSms2Completed As SendSms2CompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendSimpleSMS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendSimpleSMS(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean) As String()
        ' Invoke sends the six values as child elements in exactly this order and blocks until the
        ' response arrives. A SOAP fault surfaces as a SoapException and a transport failure as a
        ' WebException. Element 0 of the returned array holds the operation's return value.
        Dim results() As Object = Me.Invoke("SendSimpleSMS", New Object() {username, password, [to], from, text, isflash})
        ' CType throws InvalidCastException if the deserialized value is not a String array.
        Return CType(results(0),String())
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendSimpleSMSAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean)
        ' Forwards Nothing as userState. The completion event then reports Nothing as its
        ' UserState, so a handler cannot tell apart concurrent calls made through this overload.
        Me.SendSimpleSMSAsync(username, password, [to], from, text, isflash, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendSimpleSMSAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal userState As Object)
        ' The delegate is built once per instance and kept in the field, so repeated async calls
        ' share it instead of each creating a new one.
        If (Me.SendSimpleSMSOperationCompleted Is Nothing) Then
            Me.SendSimpleSMSOperationCompleted = AddressOf Me.OnSendSimpleSMSOperationCompleted
        End If
        ' InvokeAsync returns at once. When the exchange ends, whether by success, fault or
        ' cancellation, the base class calls the cached callback with an InvokeCompletedEventArgs
        ' through the synchronization context captured at this call; on a UI thread, that means
        ' the handler runs on that thread.
        Me.InvokeAsync("SendSimpleSMS", New Object() {username, password, [to], from, text, isflash}, Me.SendSimpleSMSOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Turns the base class's untyped completion into the typed SendSimpleSMSCompleted event. With
    ''' no subscribers, the outcome, including any error, is dropped without notice.
    ''' </summary>
    Private Sub OnSendSimpleSMSOperationCompleted(ByVal arg As Object)
        ' SendSimpleSMSCompletedEvent is the backing delegate field Visual Basic creates for the
        ' event, and testing it for Nothing tells whether any handler is attached.
        If (Not (Me.SendSimpleSMSCompletedEvent) Is Nothing) Then
            ' The cast relies on the argument being the InvokeCompletedEventArgs that the base
            ' class passes to this callback.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState are handed on unchanged, so a handler should
            ' test Error and Cancelled before reading the results.
            RaiseEvent SendSimpleSMSCompleted(Me, New SendSimpleSMSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendSimpleSMS2", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendSimpleSMS2(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean) As String
        ' Same exchange as SendSimpleSMS, except the recipient is a single string and a single
        ' string comes back rather than an array.
        Dim results() As Object = Me.Invoke("SendSimpleSMS2", New Object() {username, password, [to], from, text, isflash})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendSimpleSMS2Async(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean)
        Me.SendSimpleSMS2Async(username, password, [to], from, text, isflash, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendSimpleSMS2Async(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal userState As Object)
        If (Me.SendSimpleSMS2OperationCompleted Is Nothing) Then
            Me.SendSimpleSMS2OperationCompleted = AddressOf Me.OnSendSimpleSMS2OperationCompleted
        End If
        ' Uses its own callback field and handler, so SendSimpleSMS2 completions never reach the
        ' SendSimpleSMS event, even on the same instance.
        Me.InvokeAsync("SendSimpleSMS2", New Object() {username, password, [to], from, text, isflash}, Me.SendSimpleSMS2OperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises SendSimpleSMS2Completed only when a handler is attached, wrapping the same four
    ''' values as the other completion handlers.
    ''' </summary>
    Private Sub OnSendSimpleSMS2OperationCompleted(ByVal arg As Object)
        If (Not (Me.SendSimpleSMS2CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendSimpleSMS2Completed(Me, New SendSimpleSMS2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendSms", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendSms(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByRef recId() As Long, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByRef status() As Byte) As Integer
        ' recId and status are also placed in the request, because a ByRef parameter is both input
        ' and output in the wrapped message. The response carries the return value first, then
        ' recId and status in parameter order, and the next lines unpack them.
        Dim results() As Object = Me.Invoke("SendSms", New Object() {username, password, [to], from, text, isflash, udh, recId, status})
        ' Replaces the caller's recId array with the one from the response. Indexes 1 and 2 must
        ' follow the order of the ByRef parameters in the signature.
        recId = CType(results(1),Long())
        ' status travels as base64 text, as its XmlElement attribute declares, and the serializer
        ' hands it over here as raw bytes.
        status = CType(results(2),Byte())
        ' The Integer return value comes from element 0, ahead of the ByRef outputs.
        Return CType(results(0),Integer)
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendSmsAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte)
        ' Forwards Nothing as user state; recId and status are only sent, because this overload
        ' takes them by value.
        Me.SendSmsAsync(username, password, [to], from, text, isflash, udh, recId, status, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendSmsAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal userState As Object)
        If (Me.SendSmsOperationCompleted Is Nothing) Then
            Me.SendSmsOperationCompleted = AddressOf Me.OnSendSmsOperationCompleted
        End If
        ' Unlike the blocking SendSms, this path does not write the service's recId and status
        ' values back into the caller's variables. Those values reach the caller only inside the
        ' SendSmsCompleted event arguments.
        Me.InvokeAsync("SendSms", New Object() {username, password, [to], from, text, isflash, udh, recId, status}, Me.SendSmsOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' For SendSms, the wrapped Results array holds the return value at index 0, followed by the
    ''' returned recId and status at indexes 1 and 2.
    ''' </summary>
    Private Sub OnSendSmsOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendSmsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendSmsCompleted(Me, New SendSmsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendWithDomain", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendWithDomain(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String) As String
        ' Adds domainName as a seventh element after isflash; otherwise the request and the single
        ' string result match SendSimpleSMS2.
        Dim results() As Object = Me.Invoke("SendWithDomain", New Object() {username, password, [to], from, text, isflash, domainName})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendWithDomainAsync(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String)
        Me.SendWithDomainAsync(username, password, [to], from, text, isflash, domainName, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendWithDomainAsync(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String, ByVal userState As Object)
        If (Me.SendWithDomainOperationCompleted Is Nothing) Then
            Me.SendWithDomainOperationCompleted = AddressOf Me.OnSendWithDomainOperationCompleted
        End If
        Me.InvokeAsync("SendWithDomain", New Object() {username, password, [to], from, text, isflash, domainName}, Me.SendWithDomainOperationCompleted, userState)
    End Sub
    
    Private Sub OnSendWithDomainOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendWithDomainCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendWithDomainCompleted(Me, New SendWithDomainCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetSmsPrice", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetSmsPrice(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String) As Double
        ' Sends the two integer count parameters together with the sender and text, and reads back
        ' a Double. The number comes from the service as it is; nothing is computed or rounded
        ' locally.
        Dim results() As Object = Me.Invoke("GetSmsPrice", New Object() {username, password, irancellCount, mtnCount, from, text})
        Return CType(results(0),Double)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetSmsPriceAsync(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String)
        Me.GetSmsPriceAsync(username, password, irancellCount, mtnCount, from, text, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetSmsPriceAsync(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String, ByVal userState As Object)
        If (Me.GetSmsPriceOperationCompleted Is Nothing) Then
            Me.GetSmsPriceOperationCompleted = AddressOf Me.OnGetSmsPriceOperationCompleted
        End If
        Me.InvokeAsync("GetSmsPrice", New Object() {username, password, irancellCount, mtnCount, from, text}, Me.GetSmsPriceOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetSmsPriceOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetSmsPriceCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetSmsPriceCompleted(Me, New GetSmsPriceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCredit", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetCredit(ByVal username As String, ByVal password As String) As Double
        ' Only the credentials are sent, and element 0 is returned as a Double without any local
        ' checks.
        Dim results() As Object = Me.Invoke("GetCredit", New Object() {username, password})
        Return CType(results(0),Double)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetCreditAsync(ByVal username As String, ByVal password As String)
        Me.GetCreditAsync(username, password, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetCreditAsync(ByVal username As String, ByVal password As String, ByVal userState As Object)
        If (Me.GetCreditOperationCompleted Is Nothing) Then
            Me.GetCreditOperationCompleted = AddressOf Me.OnGetCreditOperationCompleted
        End If
        Me.InvokeAsync("GetCredit", New Object() {username, password}, Me.GetCreditOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetCreditOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetCreditCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetCreditCompleted(Me, New GetCreditCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDelivery", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDelivery(ByVal recId As Long) As Integer
        ' Takes a Long identifier and sends no credentials. GetDelivery2 makes the same kind of
        ' request with the identifier as a string.
        Dim results() As Object = Me.Invoke("GetDelivery", New Object() {recId})
        Return CType(results(0),Integer)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetDeliveryAsync(ByVal recId As Long)
        Me.GetDeliveryAsync(recId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetDeliveryAsync(ByVal recId As Long, ByVal userState As Object)
        If (Me.GetDeliveryOperationCompleted Is Nothing) Then
            Me.GetDeliveryOperationCompleted = AddressOf Me.OnGetDeliveryOperationCompleted
        End If
        ' The async path likewise needs only the identifier and the caller's state, with no
        ' credentials.
        Me.InvokeAsync("GetDelivery", New Object() {recId}, Me.GetDeliveryOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetDeliveryOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetDeliveryCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDeliveryCompleted(Me, New GetDeliveryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDelivery2", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDelivery2(ByVal recId As String) As Integer
        ' The identifier is sent as text, so the caller's value is passed through without any
        ' numeric parsing on this side.
        Dim results() As Object = Me.Invoke("GetDelivery2", New Object() {recId})
        Return CType(results(0),Integer)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetDelivery2Async(ByVal recId As String)
        Me.GetDelivery2Async(recId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetDelivery2Async(ByVal recId As String, ByVal userState As Object)
        If (Me.GetDelivery2OperationCompleted Is Nothing) Then
            Me.GetDelivery2OperationCompleted = AddressOf Me.OnGetDelivery2OperationCompleted
        End If
        Me.InvokeAsync("GetDelivery2", New Object() {recId}, Me.GetDelivery2OperationCompleted, userState)
    End Sub
    
    Private Sub OnGetDelivery2OperationCompleted(ByVal arg As Object)
        If (Not (Me.GetDelivery2CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDelivery2Completed(Me, New GetDelivery2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetMultiDelivery", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetMultiDelivery(ByVal recId As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        ' The return value is declared base64Binary, so the serializer decodes the base64 text
        ' into bytes. Interpreting the individual bytes is left to the caller.
        Dim results() As Object = Me.Invoke("GetMultiDelivery", New Object() {recId})
        Return CType(results(0),Byte())
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetMultiDeliveryAsync(ByVal recId As String)
        Me.GetMultiDeliveryAsync(recId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetMultiDeliveryAsync(ByVal recId As String, ByVal userState As Object)
        If (Me.GetMultiDeliveryOperationCompleted Is Nothing) Then
            Me.GetMultiDeliveryOperationCompleted = AddressOf Me.OnGetMultiDeliveryOperationCompleted
        End If
        Me.InvokeAsync("GetMultiDelivery", New Object() {recId}, Me.GetMultiDeliveryOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetMultiDeliveryOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetMultiDeliveryCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetMultiDeliveryCompleted(Me, New GetMultiDeliveryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetMultiDelivery2", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetMultiDelivery2(ByVal recId As String) As String()
        ' Sends the same request shape as GetMultiDelivery, but the response is read as a String
        ' array instead of bytes.
        Dim results() As Object = Me.Invoke("GetMultiDelivery2", New Object() {recId})
        Return CType(results(0),String())
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetMultiDelivery2Async(ByVal recId As String)
        Me.GetMultiDelivery2Async(recId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetMultiDelivery2Async(ByVal recId As String, ByVal userState As Object)
        If (Me.GetMultiDelivery2OperationCompleted Is Nothing) Then
            Me.GetMultiDelivery2OperationCompleted = AddressOf Me.OnGetMultiDelivery2OperationCompleted
        End If
        Me.InvokeAsync("GetMultiDelivery2", New Object() {recId}, Me.GetMultiDelivery2OperationCompleted, userState)
    End Sub
    
    Private Sub OnGetMultiDelivery2OperationCompleted(ByVal arg As Object)
        If (Not (Me.GetMultiDelivery2CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetMultiDelivery2Completed(Me, New GetMultiDelivery2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDeliveries", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDeliveries(ByVal recIds() As Long, ByVal username As String, ByVal password As String) As Integer()
        ' Sends an array of Long identifiers plus the credentials and returns the Integer array
        ' exactly as the service sends it, with no local matching against recIds.
        Dim results() As Object = Me.Invoke("GetDeliveries", New Object() {recIds, username, password})
        Return CType(results(0),Integer())
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetDeliveriesAsync(ByVal recIds() As Long, ByVal username As String, ByVal password As String)
        Me.GetDeliveriesAsync(recIds, username, password, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetDeliveriesAsync(ByVal recIds() As Long, ByVal username As String, ByVal password As String, ByVal userState As Object)
        If (Me.GetDeliveriesOperationCompleted Is Nothing) Then
            Me.GetDeliveriesOperationCompleted = AddressOf Me.OnGetDeliveriesOperationCompleted
        End If
        ' The recIds array reference is placed in the request array; its contents are serialized
        ' when the exchange actually runs.
        Me.InvokeAsync("GetDeliveries", New Object() {recIds, username, password}, Me.GetDeliveriesOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetDeliveriesOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetDeliveriesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDeliveriesCompleted(Me, New GetDeliveriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDeliveries2", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDeliveries2(ByVal recId As String) As Integer
        ' A single string identifier with no credentials, returning one Integer, unlike the array
        ' form of GetDeliveries.
        Dim results() As Object = Me.Invoke("GetDeliveries2", New Object() {recId})
        Return CType(results(0),Integer)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetDeliveries2Async(ByVal recId As String)
        Me.GetDeliveries2Async(recId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetDeliveries2Async(ByVal recId As String, ByVal userState As Object)
        If (Me.GetDeliveries2OperationCompleted Is Nothing) Then
            Me.GetDeliveries2OperationCompleted = AddressOf Me.OnGetDeliveries2OperationCompleted
        End If
        Me.InvokeAsync("GetDeliveries2", New Object() {recId}, Me.GetDeliveries2OperationCompleted, userState)
    End Sub
    
    Private Sub OnGetDeliveries2OperationCompleted(ByVal arg As Object)
        If (Not (Me.GetDeliveries2CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDeliveries2Completed(Me, New GetDeliveries2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDeliveries3", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDeliveries3(ByVal recId() As String, ByVal username As String, ByVal password As String) As Integer()
        ' The parameter is named recId but is a String array, and the serializer uses that name
        ' for the XML element, so renaming it would change the request.
        Dim results() As Object = Me.Invoke("GetDeliveries3", New Object() {recId, username, password})
        Return CType(results(0),Integer())
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetDeliveries3Async(ByVal recId() As String, ByVal username As String, ByVal password As String)
        Me.GetDeliveries3Async(recId, username, password, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetDeliveries3Async(ByVal recId() As String, ByVal username As String, ByVal password As String, ByVal userState As Object)
        If (Me.GetDeliveries3OperationCompleted Is Nothing) Then
            Me.GetDeliveries3OperationCompleted = AddressOf Me.OnGetDeliveries3OperationCompleted
        End If
        Me.InvokeAsync("GetDeliveries3", New Object() {recId, username, password}, Me.GetDeliveries3OperationCompleted, userState)
    End Sub
    
    Private Sub OnGetDeliveries3OperationCompleted(ByVal arg As Object)
        If (Not (Me.GetDeliveries3CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDeliveries3Completed(Me, New GetDeliveries3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetInboxCount", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetInboxCount(ByVal username As String, ByVal password As String, ByVal isRead As Boolean) As Integer
        ' The isRead Boolean is sent as it is, and the count returned by the service comes back
        ' unchanged.
        Dim results() As Object = Me.Invoke("GetInboxCount", New Object() {username, password, isRead})
        Return CType(results(0),Integer)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetInboxCountAsync(ByVal username As String, ByVal password As String, ByVal isRead As Boolean)
        Me.GetInboxCountAsync(username, password, isRead, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetInboxCountAsync(ByVal username As String, ByVal password As String, ByVal isRead As Boolean, ByVal userState As Object)
        If (Me.GetInboxCountOperationCompleted Is Nothing) Then
            Me.GetInboxCountOperationCompleted = AddressOf Me.OnGetInboxCountOperationCompleted
        End If
        Me.InvokeAsync("GetInboxCount", New Object() {username, password, isRead}, Me.GetInboxCountOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetInboxCountOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetInboxCountCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetInboxCountCompleted(Me, New GetInboxCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getMessages", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function getMessages(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer) As MessagesBL()
        ' location, from, index and count are passed through unchanged, so any paging or filtering
        ' happens in the service. SOAP action and element names are case-sensitive, so the
        ' lowercase operation name must stay as written.
        Dim results() As Object = Me.Invoke("getMessages", New Object() {username, password, location, from, index, count})
        Return CType(results(0),MessagesBL())
    End Function
    
    '''<remarks/>
    Public Overloads Sub getMessagesAsync(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer)
        Me.getMessagesAsync(username, password, location, from, index, count, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub getMessagesAsync(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer, ByVal userState As Object)
        If (Me.getMessagesOperationCompleted Is Nothing) Then
            Me.getMessagesOperationCompleted = AddressOf Me.OngetMessagesOperationCompleted
        End If
        ' The lowercase name given to InvokeAsync must match the method name on the attribute, or
        ' the call will not find its operation.
        Me.InvokeAsync("getMessages", New Object() {username, password, location, from, index, count}, Me.getMessagesOperationCompleted, userState)
    End Sub
    
    Private Sub OngetMessagesOperationCompleted(ByVal arg As Object)
        If (Not (Me.getMessagesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getMessagesCompleted(Me, New getMessagesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendByBaseNumber", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendByBaseNumber(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer) As String
        ' Here text is an array and the recipient is a single string, the reverse of
        ' SendSimpleSMS; bodyId goes last as an integer.
        Dim results() As Object = Me.Invoke("SendByBaseNumber", New Object() {username, password, text, [to], bodyId})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendByBaseNumberAsync(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer)
        Me.SendByBaseNumberAsync(username, password, text, [to], bodyId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendByBaseNumberAsync(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal userState As Object)
        If (Me.SendByBaseNumberOperationCompleted Is Nothing) Then
            Me.SendByBaseNumberOperationCompleted = AddressOf Me.OnSendByBaseNumberOperationCompleted
        End If
        Me.InvokeAsync("SendByBaseNumber", New Object() {username, password, text, [to], bodyId}, Me.SendByBaseNumberOperationCompleted, userState)
    End Sub
    
    Private Sub OnSendByBaseNumberOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendByBaseNumberCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendByBaseNumberCompleted(Me, New SendByBaseNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendByBaseNumber2", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendByBaseNumber2(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer) As String
        ' Same request as SendByBaseNumber, but with a single text string instead of an array.
        Dim results() As Object = Me.Invoke("SendByBaseNumber2", New Object() {username, password, text, [to], bodyId})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendByBaseNumber2Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer)
        Me.SendByBaseNumber2Async(username, password, text, [to], bodyId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendByBaseNumber2Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal userState As Object)
        If (Me.SendByBaseNumber2OperationCompleted Is Nothing) Then
            Me.SendByBaseNumber2OperationCompleted = AddressOf Me.OnSendByBaseNumber2OperationCompleted
        End If
        Me.InvokeAsync("SendByBaseNumber2", New Object() {username, password, text, [to], bodyId}, Me.SendByBaseNumber2OperationCompleted, userState)
    End Sub
    
    Private Sub OnSendByBaseNumber2OperationCompleted(ByVal arg As Object)
        If (Not (Me.SendByBaseNumber2CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendByBaseNumber2Completed(Me, New SendByBaseNumber2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendByBaseNumber3", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendByBaseNumber3(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String) As String
        ' Drops bodyId, leaving four elements: the credentials, the text and the recipient.
        Dim results() As Object = Me.Invoke("SendByBaseNumber3", New Object() {username, password, text, [to]})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendByBaseNumber3Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String)
        Me.SendByBaseNumber3Async(username, password, text, [to], Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendByBaseNumber3Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal userState As Object)
        If (Me.SendByBaseNumber3OperationCompleted Is Nothing) Then
            Me.SendByBaseNumber3OperationCompleted = AddressOf Me.OnSendByBaseNumber3OperationCompleted
        End If
        Me.InvokeAsync("SendByBaseNumber3", New Object() {username, password, text, [to]}, Me.SendByBaseNumber3OperationCompleted, userState)
    End Sub
    
    Private Sub OnSendByBaseNumber3OperationCompleted(ByVal arg As Object)
        If (Not (Me.SendByBaseNumber3CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendByBaseNumber3Completed(Me, New SendByBaseNumber3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendSms2", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendSms2(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByRef recId() As Long, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByRef status() As Byte, ByRef filterId As Integer) As Integer
        ' Extends SendSms with a ByRef filterId sent as the tenth request element. The response
        ' returns the Integer result first, then recId, status and filterId.
        Dim results() As Object = Me.Invoke("SendSms2", New Object() {username, password, [to], from, text, isflash, udh, recId, status, filterId})
        recId = CType(results(1),Long())
        status = CType(results(2),Byte())
        ' filterId is read from element 3, so it must remain the last ByRef parameter; reordering
        ' the ByRef parameters would shift these indexes.
        filterId = CType(results(3),Integer)
        ' The Integer result still comes from element 0, ahead of all three outputs.
        Return CType(results(0),Integer)
    End Function
    
    '''<remarks/>
    Public Overloads Sub SendSms2Async(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal filterId As Integer)
        Me.SendSms2Async(username, password, [to], from, text, isflash, udh, recId, status, filterId, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub SendSms2Async(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal filterId As Integer, ByVal userState As Object)
        If (Me.SendSms2OperationCompleted Is Nothing) Then
            Me.SendSms2OperationCompleted = AddressOf Me.OnSendSms2OperationCompleted
        End If
        ' As with SendSmsAsync, recId, status and filterId are sent by value here. Their returned
        ' values come back only in the SendSms2Completed event arguments.
        Me.InvokeAsync("SendSms2", New Object() {username, password, [to], from, text, isflash, udh, recId, status, filterId}, Me.SendSms2OperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' For SendSms2, the wrapped Results array carries the return value at index 0, then recId,
    ''' status and filterId at indexes 1 to 3.
    ''' </summary>
    Private Sub OnSendSms2OperationCompleted(ByVal arg As Object)
        If (Not (Me.SendSms2CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendSms2Completed(Me, New SendSms2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Hands the user state of a pending ...Async call to the base class, which cancels that
        ' call. Its Completed event then reports Cancelled as true.
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        ' Nothing and empty strings return false before any parsing, so the Uri constructor is
        ' never called with Nothing, which would throw.
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        ' A relative or malformed non-empty string throws UriFormatException here, and the callers
        ' in this class do not catch it.
        Dim wsUri As System.Uri = New System.Uri(url)
        ' A URL without an explicit port gets the scheme's default, 80 for http or 443 for https.
        ' Both are below 1024, so a localhost URL with no port returns false.
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        ' Any other host, such as a machine name or an IP address, falls through to false
        ' regardless of port.
        Return false
    End Function
End Class
