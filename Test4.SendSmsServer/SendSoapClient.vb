Imports System.ComponentModel
Imports System.ServiceModel


''' <summary>
''' ClientBase(Of SendSoap) owns the channel, its open/close lifetime and the InvokeAsync machinery.
''' Implementing SendSoap means that a CType(Me, SendSoap) call inside this class reaches the
''' interface implementations here and not a same-named overload. DebuggerStepThrough makes the
''' debugger step over these members instead of into them. Close the instance when done, or Abort it
''' once it has faulted, because the base client holds an open channel.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class SendSoapClient
    Inherits System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap)
    Implements Test4.SendSmsServer.SendSoap
    
    ''' <summary>
    ''' Begin-side delegate that InvokeAsync calls to start SendSimpleSMS. It stays Nothing until
    ''' SendSimpleSMSAsync first runs, and every later Async call on this client reuses the same
    ''' instance, so repeated calls allocate no new delegates. Every operation below keeps a begin,
    ''' end and completed field that works this way.
    ''' </summary>
    Private onBeginSendSimpleSMSDelegate As BeginOperationDelegate
    
    ''' <summary>
    ''' End-side delegate for SendSimpleSMS. InvokeAsync calls it with the IAsyncResult once the
    ''' reply is in, and the Object array it returns becomes the Results of the completed event.
    ''' </summary>
    Private onEndSendSimpleSMSDelegate As EndOperationDelegate
    
    ''' <summary>
    ''' Completion callback that InvokeAsync posts back through the synchronization context captured
    ''' at the Async call. SendSimpleSMSCompleted handlers therefore run on that context, such as a
    ''' UI thread, rather than on an I/O thread.
    ''' </summary>
    Private onSendSimpleSMSCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for SendSimpleSMS2. Its handler expects the same six packed values as
    ''' SendSimpleSMS, except that slot 2 holds one String instead of a String array.
    ''' </summary>
    Private onBeginSendSimpleSMS2Delegate As BeginOperationDelegate
    
    Private onEndSendSimpleSMS2Delegate As EndOperationDelegate
    
    Private onSendSimpleSMS2CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for SendSms. Its handler expects nine packed values; the last two are the
    ''' Long and Byte arrays that go into the request message.
    ''' </summary>
    Private onBeginSendSmsDelegate As BeginOperationDelegate
    
    ''' <summary>
    ''' End delegate for SendSms. Unlike most end delegates here, its handler returns three values
    ''' rather than one, because the response carries two arrays besides the Integer result.
    ''' </summary>
    Private onEndSendSmsDelegate As EndOperationDelegate
    
    Private onSendSmsCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for SendWithDomain; seven packed values, with domainName in slot 6.
    ''' </summary>
    Private onBeginSendWithDomainDelegate As BeginOperationDelegate
    
    Private onEndSendWithDomainDelegate As EndOperationDelegate
    
    Private onSendWithDomainCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetSmsPrice; six packed values, with the two Integer counts in slots 2
    ''' and 3.
    ''' </summary>
    Private onBeginGetSmsPriceDelegate As BeginOperationDelegate
    
    Private onEndGetSmsPriceDelegate As EndOperationDelegate
    
    Private onGetSmsPriceCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetCredit; only the two credential strings are packed.
    ''' </summary>
    Private onBeginGetCreditDelegate As BeginOperationDelegate
    
    Private onEndGetCreditDelegate As EndOperationDelegate
    
    Private onGetCreditCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetDelivery; a single boxed Long in slot 0.
    ''' </summary>
    Private onBeginGetDeliveryDelegate As BeginOperationDelegate
    
    Private onEndGetDeliveryDelegate As EndOperationDelegate
    
    Private onGetDeliveryCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetDelivery2; a single String in slot 0, unlike the Long taken by
    ''' GetDelivery.
    ''' </summary>
    Private onBeginGetDelivery2Delegate As BeginOperationDelegate
    
    Private onEndGetDelivery2Delegate As EndOperationDelegate
    
    Private onGetDelivery2CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetMultiDelivery. Its handler receives one String and goes through the
    ''' overload that wraps it in a request message.
    ''' </summary>
    Private onBeginGetMultiDeliveryDelegate As BeginOperationDelegate
    
    Private onEndGetMultiDeliveryDelegate As EndOperationDelegate
    
    Private onGetMultiDeliveryCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetMultiDelivery2. It takes the same single String as GetMultiDelivery,
    ''' but the call is a plain channel call with no message wrapper.
    ''' </summary>
    Private onBeginGetMultiDelivery2Delegate As BeginOperationDelegate
    
    Private onEndGetMultiDelivery2Delegate As EndOperationDelegate
    
    Private onGetMultiDelivery2CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetDeliveries; three packed values, with the Long array first and the
    ''' credentials after it.
    ''' </summary>
    Private onBeginGetDeliveriesDelegate As BeginOperationDelegate
    
    Private onEndGetDeliveriesDelegate As EndOperationDelegate
    
    Private onGetDeliveriesCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetDeliveries2; one String in, one Integer out.
    ''' </summary>
    Private onBeginGetDeliveries2Delegate As BeginOperationDelegate
    
    Private onEndGetDeliveries2Delegate As EndOperationDelegate
    
    Private onGetDeliveries2CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetDeliveries3; the same three-slot layout as GetDeliveries, but slot 0
    ''' is a String array.
    ''' </summary>
    Private onBeginGetDeliveries3Delegate As BeginOperationDelegate
    
    Private onEndGetDeliveries3Delegate As EndOperationDelegate
    
    Private onGetDeliveries3CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for GetInboxCount; three packed values, with the Boolean in slot 2.
    ''' </summary>
    Private onBeginGetInboxCountDelegate As BeginOperationDelegate
    
    Private onEndGetInboxCountDelegate As EndOperationDelegate
    
    Private onGetInboxCountCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for getMessages. The operation name starts with a lowercase g, and these
    ''' field and handler names follow it exactly; six packed values.
    ''' </summary>
    Private onBegingetMessagesDelegate As BeginOperationDelegate
    
    Private onEndgetMessagesDelegate As EndOperationDelegate
    
    Private ongetMessagesCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for SendByBaseNumber; five packed values, with the text array in slot 2 and
    ''' bodyId in slot 4.
    ''' </summary>
    Private onBeginSendByBaseNumberDelegate As BeginOperationDelegate
    
    Private onEndSendByBaseNumberDelegate As EndOperationDelegate
    
    Private onSendByBaseNumberCompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for SendByBaseNumber2; the same five slots as SendByBaseNumber, but text is a
    ''' single String.
    ''' </summary>
    Private onBeginSendByBaseNumber2Delegate As BeginOperationDelegate
    
    Private onEndSendByBaseNumber2Delegate As EndOperationDelegate
    
    Private onSendByBaseNumber2CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for SendByBaseNumber3; four packed values and no bodyId.
    ''' </summary>
    Private onBeginSendByBaseNumber3Delegate As BeginOperationDelegate
    
    Private onEndSendByBaseNumber3Delegate As EndOperationDelegate
    
    Private onSendByBaseNumber3CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Begin delegate for SendSms2; ten packed values, the SendSms layout plus filterId in slot 9.
    ''' </summary>
    Private onBeginSendSms2Delegate As BeginOperationDelegate
    
    ''' <summary>
    ''' End delegate for SendSms2. Its handler returns four values: two arrays, filterId, and the
    ''' Integer result.
    ''' </summary>
    Private onEndSendSms2Delegate As EndOperationDelegate
    
    Private onSendSms2CompletedDelegate As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Builds the client from the application configuration file. ClientBase looks for the one
    ''' client endpoint whose contract is SendSoap and throws InvalidOperationException if none or
    ''' more than one matches.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Selects the named endpoint element from configuration, which is the way to choose between
    ''' several endpoints configured for this contract.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Takes binding and behaviours from the named endpoint element but sends to remoteAddress
    ''' instead of the configured address. The string is parsed as a URI, so a malformed value
    ''' throws here.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Same as the string-address overload, but with an EndpointAddress object, which can also
    ''' carry identity and headers.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Needs no configuration entry at all, because binding and address come entirely from the
    ''' arguments; suits endpoints built at run time.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Raised once per SendSimpleSMSAsync call when it finishes, whether it succeeded or failed. A
    ''' failure shows up in the args' Error rather than as an exception at the call site. VB backs
    ''' this event with a hidden SendSimpleSMSCompletedEvent field, which OnSendSimpleSMSCompleted
    ''' tests for Nothing.
    ''' </summary>
    Public Event SendSimpleSMSCompleted As System.EventHandler(Of SendSimpleSMSCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for SendSimpleSMS2Async; its Results hold the single String reply at index 0.
    ''' </summary>
    Public Event SendSimpleSMS2Completed As System.EventHandler(Of SendSimpleSMS2CompletedEventArgs)
    
    ''' <summary>
    ''' Raised for SendSmsAsync; its Results are ordered recId, status, result, as built by
    ''' OnEndSendSms.
    ''' </summary>
    Public Event SendSmsCompleted As System.EventHandler(Of SendSmsCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for SendWithDomainAsync; one String reply.
    ''' </summary>
    Public Event SendWithDomainCompleted As System.EventHandler(Of SendWithDomainCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetSmsPriceAsync; the reply is a boxed Double at index 0.
    ''' </summary>
    Public Event GetSmsPriceCompleted As System.EventHandler(Of GetSmsPriceCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetCreditAsync; the reply is a boxed Double.
    ''' </summary>
    Public Event GetCreditCompleted As System.EventHandler(Of GetCreditCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetDeliveryAsync; the reply is a boxed Integer.
    ''' </summary>
    Public Event GetDeliveryCompleted As System.EventHandler(Of GetDeliveryCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetDelivery2Async; the reply is a boxed Integer.
    ''' </summary>
    Public Event GetDelivery2Completed As System.EventHandler(Of GetDelivery2CompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetMultiDeliveryAsync; the reply is the Byte array already unwrapped from the
    ''' response message.
    ''' </summary>
    Public Event GetMultiDeliveryCompleted As System.EventHandler(Of GetMultiDeliveryCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetMultiDelivery2Async; the reply is a String array.
    ''' </summary>
    Public Event GetMultiDelivery2Completed As System.EventHandler(Of GetMultiDelivery2CompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetDeliveriesAsync; the reply is an Integer array.
    ''' </summary>
    Public Event GetDeliveriesCompleted As System.EventHandler(Of GetDeliveriesCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetDeliveries2Async; the reply is a single boxed Integer.
    ''' </summary>
    Public Event GetDeliveries2Completed As System.EventHandler(Of GetDeliveries2CompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetDeliveries3Async; the reply is an Integer array.
    ''' </summary>
    Public Event GetDeliveries3Completed As System.EventHandler(Of GetDeliveries3CompletedEventArgs)
    
    ''' <summary>
    ''' Raised for GetInboxCountAsync; the reply is a boxed Integer.
    ''' </summary>
    Public Event GetInboxCountCompleted As System.EventHandler(Of GetInboxCountCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for getMessagesAsync; the reply is a MessagesBL array.
    ''' </summary>
    Public Event getMessagesCompleted As System.EventHandler(Of getMessagesCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for SendByBaseNumberAsync; one String reply.
    ''' </summary>
    Public Event SendByBaseNumberCompleted As System.EventHandler(Of SendByBaseNumberCompletedEventArgs)
    
    ''' <summary>
    ''' Raised for SendByBaseNumber2Async; one String reply.
    ''' </summary>
    Public Event SendByBaseNumber2Completed As System.EventHandler(Of SendByBaseNumber2CompletedEventArgs)
    
    ''' <summary>
    ''' Raised for SendByBaseNumber3Async; one String reply.
    ''' </summary>
    Public Event SendByBaseNumber3Completed As System.EventHandler(Of SendByBaseNumber3CompletedEventArgs)
    
    ''' <summary>
    ''' Raised for SendSms2Async; its Results are ordered recId, status, filterId, result, so the
    ''' Integer result sits last at index 3.
    ''' </summary>
    Public Event SendSms2Completed As System.EventHandler(Of SendSms2CompletedEventArgs)
    
    ''' <summary>
    ''' Blocking call that passes all six arguments unchanged to the channel and waits for the
    ''' reply. The String array it returns comes straight from the service, and transport errors or
    ''' SOAP faults surface here as exceptions. On a faulted client the channel refuses further
    ''' calls.
    ''' </summary>
    Public Function SendSimpleSMS(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean) As String() Implements Test4.SendSmsServer.SendSoap.SendSimpleSMS
        Return MyBase.Channel.SendSimpleSMS(username, password, [to], from, text, isflash)
    End Function
    
    ''' <summary>
    ''' Starts the same call without blocking and returns at once. callback, if not Nothing, runs
    ''' when the reply is ready, and asyncState comes back through the IAsyncResult. EditorBrowsable
    ''' Advanced hides the member from default IntelliSense lists.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendSimpleSMS(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendSimpleSMS
        Return MyBase.Channel.BeginSendSimpleSMS(username, password, [to], from, text, isflash, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Must receive the IAsyncResult that BeginSendSimpleSMS returned on this client. It blocks if
    ''' the reply has not arrived yet and rethrows any error from the call.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendSimpleSMS(ByVal result As System.IAsyncResult) As String() Implements Test4.SendSmsServer.SendSoap.EndSendSimpleSMS
        Return MyBase.Channel.EndSendSimpleSMS(result)
    End Function
    
    ''' <summary>
    ''' Adapter that InvokeAsync calls with the array built in SendSimpleSMSAsync. It casts each
    ''' slot back by position: 0 is username, 2 the recipient array, 5 the boxed flag. For example,
    ''' {"u","p",{"a","b"},"f","t",True} becomes BeginSendSimpleSMS("u","p",{"a","b"},"f","t",True,
    ''' callback, asyncState). A slot holding an incompatible type throws InvalidCastException.
    ''' </summary>
    Private Function OnBeginSendSimpleSMS(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim [to]() As String = CType(inValues(2),String())
        Dim from As String = CType(inValues(3),String)
        Dim text As String = CType(inValues(4),String)
        Dim isflash As Boolean = CType(inValues(5),Boolean)
        Return Me.BeginSendSimpleSMS(username, password, [to], from, text, isflash, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Called by InvokeAsync after completion. It wraps the String array reply as the only element,
    ''' so the completed event finds it at Results(0). An exception from EndSendSimpleSMS goes back
    ''' to InvokeAsync, which reports it through the completed args' Error.
    ''' </summary>
    Private Function OnEndSendSimpleSMS(ByVal result As System.IAsyncResult) As Object()
        Dim retVal() As String = Me.EndSendSimpleSMS(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Runs on the posted context. With no handler attached it does nothing with state. Otherwise
    ''' it casts state to ClientBase's InvokeAsyncCompletedEventArgs and copies Results, Error,
    ''' Cancelled and UserState into the operation-specific args.
    ''' </summary>
    Private Sub OnSendSimpleSMSCompleted(ByVal state As Object)
        If (Not (Me.SendSimpleSMSCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendSimpleSMSCompleted(Me, New SendSimpleSMSCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Passes Nothing as userState, so handlers see UserState as Nothing and cannot use it to tell
    ''' overlapping calls apart.
    ''' </summary>
    Public Overloads Sub SendSimpleSMSAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean)
        Me.SendSimpleSMSAsync(username, password, [to], from, text, isflash, Nothing)
    End Sub
    
    ''' <summary>
    ''' Creates the three delegates on first use, then hands them to InvokeAsync with the arguments
    ''' boxed into an Object array. The array's order must match the indexes OnBeginSendSimpleSMS
    ''' reads. Returns at once; the reply arrives only through SendSimpleSMSCompleted.
    ''' </summary>
    Public Overloads Sub SendSimpleSMSAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal userState As Object)
        If (Me.onBeginSendSimpleSMSDelegate Is Nothing) Then
            Me.onBeginSendSimpleSMSDelegate = AddressOf Me.OnBeginSendSimpleSMS
        End If
        If (Me.onEndSendSimpleSMSDelegate Is Nothing) Then
            Me.onEndSendSimpleSMSDelegate = AddressOf Me.OnEndSendSimpleSMS
        End If
        If (Me.onSendSimpleSMSCompletedDelegate Is Nothing) Then
            Me.onSendSimpleSMSCompletedDelegate = AddressOf Me.OnSendSimpleSMSCompleted
        End If
        ' The array holds a reference to the caller's [to] array, not a copy. userState travels
        ' outside the array and comes back as e.UserState.
        MyBase.InvokeAsync(Me.onBeginSendSimpleSMSDelegate, New Object() {username, password, [to], from, text, isflash}, Me.onEndSendSimpleSMSDelegate, Me.onSendSimpleSMSCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Single-recipient form: [to] is one String and the reply is one String; otherwise forwarded
    ''' to the channel just like SendSimpleSMS.
    ''' </summary>
    Public Function SendSimpleSMS2(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean) As String Implements Test4.SendSmsServer.SendSoap.SendSimpleSMS2
        Return MyBase.Channel.SendSimpleSMS2(username, password, [to], from, text, isflash)
    End Function
    
    ''' <summary>
    ''' Asynchronous start of SendSimpleSMS2. Match each call with exactly one EndSendSimpleSMS2
    ''' that uses the returned IAsyncResult.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendSimpleSMS2(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendSimpleSMS2
        Return MyBase.Channel.BeginSendSimpleSMS2(username, password, [to], from, text, isflash, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks until the SendSimpleSMS2 reply is in, then returns its single String.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendSimpleSMS2(ByVal result As System.IAsyncResult) As String Implements Test4.SendSmsServer.SendSoap.EndSendSimpleSMS2
        Return MyBase.Channel.EndSendSimpleSMS2(result)
    End Function
    
    ''' <summary>
    ''' Same six-slot layout as OnBeginSendSimpleSMS, but slot 2 is cast to String, so an array in
    ''' that slot would throw InvalidCastException.
    ''' </summary>
    Private Function OnBeginSendSimpleSMS2(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim [to] As String = CType(inValues(2),String)
        Dim from As String = CType(inValues(3),String)
        Dim text As String = CType(inValues(4),String)
        Dim isflash As Boolean = CType(inValues(5),Boolean)
        Return Me.BeginSendSimpleSMS2(username, password, [to], from, text, isflash, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Boxes the one String reply at index 0; a Nothing reply is stored as Nothing.
    ''' </summary>
    Private Function OnEndSendSimpleSMS2(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As String = Me.EndSendSimpleSMS2(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Skipped entirely when nobody has subscribed to SendSimpleSMS2Completed, and in that case an
    ''' error from the call is not reported anywhere.
    ''' </summary>
    Private Sub OnSendSimpleSMS2Completed(ByVal state As Object)
        If (Not (Me.SendSimpleSMS2CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendSimpleSMS2Completed(Me, New SendSimpleSMS2CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts SendSimpleSMS2Async with no userState.
    ''' </summary>
    Public Overloads Sub SendSimpleSMS2Async(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean)
        Me.SendSimpleSMS2Async(username, password, [to], from, text, isflash, Nothing)
    End Sub
    
    ''' <summary>
    ''' Same lazy delegate set-up and packing as SendSimpleSMSAsync, with the recipient boxed as a
    ''' plain String.
    ''' </summary>
    Public Overloads Sub SendSimpleSMS2Async(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal userState As Object)
        If (Me.onBeginSendSimpleSMS2Delegate Is Nothing) Then
            Me.onBeginSendSimpleSMS2Delegate = AddressOf Me.OnBeginSendSimpleSMS2
        End If
        If (Me.onEndSendSimpleSMS2Delegate Is Nothing) Then
            Me.onEndSendSimpleSMS2Delegate = AddressOf Me.OnEndSendSimpleSMS2
        End If
        If (Me.onSendSimpleSMS2CompletedDelegate Is Nothing) Then
            Me.onSendSimpleSMS2CompletedDelegate = AddressOf Me.OnSendSimpleSMS2Completed
        End If
        MyBase.InvokeAsync(Me.onBeginSendSimpleSMS2Delegate, New Object() {username, password, [to], from, text, isflash}, Me.onEndSendSimpleSMS2Delegate, Me.onSendSimpleSMS2CompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Interface implementation that takes the whole request message. The convenience overloads
    ''' below build that message and reach this method through CType(Me, SendSoap).
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function SendSms(ByVal request As Test4.SendSmsServer.SendSmsRequest) As Test4.SendSmsServer.SendSmsResponse Implements Test4.SendSmsServer.SendSoap.SendSms
        Return MyBase.Channel.SendSms(request)
    End Function
    
    ''' <summary>
    ''' Builds a SendSmsRequest from the arguments, sends it through the interface method above,
    ''' then copies the response's recId and status into the caller's ByRef variables and returns
    ''' SendSmsResult. The incoming recId and status arrays are sent in the request too. For
    ''' example, if ids = Nothing is passed as recId, afterwards ids refers to whatever array the
    ''' response carried.
    ''' </summary>
    Public Function SendSms(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByRef recId() As Long, ByRef status() As Byte) As Integer
        Dim inValue As Test4.SendSmsServer.SendSmsRequest = New Test4.SendSmsServer.SendSmsRequest()
        inValue.username = username
        inValue.password = password
        inValue.[to] = [to]
        inValue.from = from
        inValue.text = text
        inValue.isflash = isflash
        inValue.udh = udh
        inValue.recId = recId
        inValue.status = status
        ' Casting Me to SendSoap makes VB call the interface member, which is the request-taking
        ' SendSms, and not this overload with its different signature.
        Dim retVal As Test4.SendSmsServer.SendSmsResponse = CType(Me,Test4.SendSmsServer.SendSoap).SendSms(inValue)
        ' This rebinds the caller's variables to the response arrays; the arrays originally passed
        ' in are left as they were.
        recId = retVal.recId
        status = retVal.status
        Return retVal.SendSmsResult
    End Function
    
    ''' <summary>
    ''' Starts the call with a ready-made request message; finish it with EndSendSms to get the
    ''' response message.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendSms(ByVal request As Test4.SendSmsServer.SendSmsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendSms
        Return MyBase.Channel.BeginSendSms(request, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Builds the same request as the blocking overload. Here recId and status are ByVal, because
    ''' output values exist only once the reply arrives; read them back through the three-argument
    ''' EndSendSms.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendSms(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim inValue As Test4.SendSmsServer.SendSmsRequest = New Test4.SendSmsServer.SendSmsRequest()
        inValue.username = username
        inValue.password = password
        inValue.[to] = [to]
        inValue.from = from
        inValue.text = text
        inValue.isflash = isflash
        inValue.udh = udh
        inValue.recId = recId
        inValue.status = status
        Return CType(Me,Test4.SendSmsServer.SendSoap).BeginSendSms(inValue, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Returns the raw response message, leaving it to the caller to read recId, status and
    ''' SendSmsResult.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendSms(ByVal result As System.IAsyncResult) As Test4.SendSmsServer.SendSmsResponse Implements Test4.SendSmsServer.SendSoap.EndSendSms
        Return MyBase.Channel.EndSendSms(result)
    End Function
    
    ''' <summary>
    ''' Finishes the call and unpacks the response: the two arrays go to the ByRef parameters and
    ''' the Integer result is returned, as in the blocking overload.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendSms(ByVal result As System.IAsyncResult, ByRef recId() As Long, ByRef status() As Byte) As Integer
        Dim retVal As Test4.SendSmsServer.SendSmsResponse = CType(Me,Test4.SendSmsServer.SendSoap).EndSendSms(result)
        recId = retVal.recId
        status = retVal.status
        Return retVal.SendSmsResult
    End Function
    
    ''' <summary>
    ''' Unpacks nine slots. Slots 7 and 8 must hold a Long array and a Byte array, or Nothing, and
    ''' are forwarded as input fields of the request.
    ''' </summary>
    Private Function OnBeginSendSms(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim [to]() As String = CType(inValues(2),String())
        Dim from As String = CType(inValues(3),String)
        Dim text As String = CType(inValues(4),String)
        Dim isflash As Boolean = CType(inValues(5),Boolean)
        Dim udh As String = CType(inValues(6),String)
        Dim recId() As Long = CType(inValues(7),Long())
        Dim status() As Byte = CType(inValues(8),Byte())
        Return Me.BeginSendSms(username, password, [to], from, text, isflash, udh, recId, status, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' recId and status start at their defaults, which are Nothing for arrays, only so they can be
    ''' passed ByRef; EndSendSms overwrites them. The returned order is recId, status, result. For a
    ''' reply whose result is 1, the array is {recId, status, 1}, with the Integer at index 2.
    ''' </summary>
    Private Function OnEndSendSms(ByVal result As System.IAsyncResult) As Object()
        Dim recId() As Long = Me.GetDefaultValueForInitialization(Of Long())
        Dim status() As Byte = Me.GetDefaultValueForInitialization(Of Byte())
        Dim retVal As Integer = Me.EndSendSms(result, recId, status)
        Return New Object() {recId, status, retVal}
    End Function
    
    ''' <summary>
    ''' Hands e.Results, in the order OnEndSendSms produced, to SendSmsCompletedEventArgs together
    ''' with the error, cancellation flag and user state.
    ''' </summary>
    Private Sub OnSendSmsCompleted(ByVal state As Object)
        If (Not (Me.SendSmsCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendSmsCompleted(Me, New SendSmsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts SendSmsAsync with no userState.
    ''' </summary>
    Public Overloads Sub SendSmsAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte)
        Me.SendSmsAsync(username, password, [to], from, text, isflash, udh, recId, status, Nothing)
    End Sub
    
    ''' <summary>
    ''' Packs all nine arguments, including the input recId and status arrays, into the order
    ''' OnBeginSendSms expects. The out-values reach the caller only through SendSmsCompleted, never
    ''' through these parameters.
    ''' </summary>
    Public Overloads Sub SendSmsAsync(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal userState As Object)
        If (Me.onBeginSendSmsDelegate Is Nothing) Then
            Me.onBeginSendSmsDelegate = AddressOf Me.OnBeginSendSms
        End If
        If (Me.onEndSendSmsDelegate Is Nothing) Then
            Me.onEndSendSmsDelegate = AddressOf Me.OnEndSendSms
        End If
        If (Me.onSendSmsCompletedDelegate Is Nothing) Then
            Me.onSendSmsCompletedDelegate = AddressOf Me.OnSendSmsCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginSendSmsDelegate, New Object() {username, password, [to], from, text, isflash, udh, recId, status}, Me.onEndSendSmsDelegate, Me.onSendSmsCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Blocking call that forwards a single recipient plus domainName to the channel and returns
    ''' the service's String reply unchanged.
    ''' </summary>
    Public Function SendWithDomain(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String) As String Implements Test4.SendSmsServer.SendSoap.SendWithDomain
        Return MyBase.Channel.SendWithDomain(username, password, [to], from, text, isflash, domainName)
    End Function
    
    ''' <summary>
    ''' Starts SendWithDomain without blocking; pair it with EndSendWithDomain.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendWithDomain(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendWithDomain
        Return MyBase.Channel.BeginSendWithDomain(username, password, [to], from, text, isflash, domainName, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks until SendWithDomain completes and returns its String reply, rethrowing any call
    ''' error.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendWithDomain(ByVal result As System.IAsyncResult) As String Implements Test4.SendSmsServer.SendSoap.EndSendWithDomain
        Return MyBase.Channel.EndSendWithDomain(result)
    End Function
    
    ''' <summary>
    ''' Reads seven slots; domainName is the last one, in slot 6, so it must stay last when packing
    ''' in SendWithDomainAsync.
    ''' </summary>
    Private Function OnBeginSendWithDomain(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim [to] As String = CType(inValues(2),String)
        Dim from As String = CType(inValues(3),String)
        Dim text As String = CType(inValues(4),String)
        Dim isflash As Boolean = CType(inValues(5),Boolean)
        Dim domainName As String = CType(inValues(6),String)
        Return Me.BeginSendWithDomain(username, password, [to], from, text, isflash, domainName, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the String reply at Results(0).
    ''' </summary>
    Private Function OnEndSendWithDomain(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As String = Me.EndSendWithDomain(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises SendWithDomainCompleted only when a handler is attached; otherwise the result is
    ''' dropped.
    ''' </summary>
    Private Sub OnSendWithDomainCompleted(ByVal state As Object)
        If (Not (Me.SendWithDomainCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendWithDomainCompleted(Me, New SendWithDomainCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts SendWithDomainAsync with no userState.
    ''' </summary>
    Public Overloads Sub SendWithDomainAsync(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String)
        Me.SendWithDomainAsync(username, password, [to], from, text, isflash, domainName, Nothing)
    End Sub
    
    ''' <summary>
    ''' Caches the SendWithDomain delegates on first use and packs seven arguments, domainName last,
    ''' for InvokeAsync.
    ''' </summary>
    Public Overloads Sub SendWithDomainAsync(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal domainName As String, ByVal userState As Object)
        If (Me.onBeginSendWithDomainDelegate Is Nothing) Then
            Me.onBeginSendWithDomainDelegate = AddressOf Me.OnBeginSendWithDomain
        End If
        If (Me.onEndSendWithDomainDelegate Is Nothing) Then
            Me.onEndSendWithDomainDelegate = AddressOf Me.OnEndSendWithDomain
        End If
        If (Me.onSendWithDomainCompletedDelegate Is Nothing) Then
            Me.onSendWithDomainCompletedDelegate = AddressOf Me.OnSendWithDomainCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginSendWithDomainDelegate, New Object() {username, password, [to], from, text, isflash, domainName}, Me.onEndSendWithDomainDelegate, Me.onSendWithDomainCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards the two Integer counts and the text details to the channel and returns the Double
    ''' the service computes. No local check limits the counts, so negative values are sent as they
    ''' are.
    ''' </summary>
    Public Function GetSmsPrice(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String) As Double Implements Test4.SendSmsServer.SendSoap.GetSmsPrice
        Return MyBase.Channel.GetSmsPrice(username, password, irancellCount, mtnCount, from, text)
    End Function
    
    ''' <summary>
    ''' Starts GetSmsPrice without blocking; finish it with EndGetSmsPrice.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetSmsPrice(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetSmsPrice
        Return MyBase.Channel.BeginGetSmsPrice(username, password, irancellCount, mtnCount, from, text, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the GetSmsPrice reply and returns it as a Double.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetSmsPrice(ByVal result As System.IAsyncResult) As Double Implements Test4.SendSmsServer.SendSoap.EndGetSmsPrice
        Return MyBase.Channel.EndGetSmsPrice(result)
    End Function
    
    ''' <summary>
    ''' Slots 2 and 3 are converted with CType to Integer. A boxed Long there would still convert,
    ''' but would throw OverflowException if its value lay outside Integer range.
    ''' </summary>
    Private Function OnBeginGetSmsPrice(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim irancellCount As Integer = CType(inValues(2),Integer)
        Dim mtnCount As Integer = CType(inValues(3),Integer)
        Dim from As String = CType(inValues(4),String)
        Dim text As String = CType(inValues(5),String)
        Return Me.BeginGetSmsPrice(username, password, irancellCount, mtnCount, from, text, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the Double reply boxed at Results(0).
    ''' </summary>
    Private Function OnEndGetSmsPrice(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As Double = Me.EndGetSmsPrice(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetSmsPriceCompleted with the boxed Double result when a handler exists.
    ''' </summary>
    Private Sub OnGetSmsPriceCompleted(ByVal state As Object)
        If (Not (Me.GetSmsPriceCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetSmsPriceCompleted(Me, New GetSmsPriceCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetSmsPriceAsync with no userState.
    ''' </summary>
    Public Overloads Sub GetSmsPriceAsync(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String)
        Me.GetSmsPriceAsync(username, password, irancellCount, mtnCount, from, text, Nothing)
    End Sub
    
    ''' <summary>
    ''' Boxes the two Integer counts into slots 2 and 3, between the credentials and the from/text
    ''' strings.
    ''' </summary>
    Public Overloads Sub GetSmsPriceAsync(ByVal username As String, ByVal password As String, ByVal irancellCount As Integer, ByVal mtnCount As Integer, ByVal from As String, ByVal text As String, ByVal userState As Object)
        If (Me.onBeginGetSmsPriceDelegate Is Nothing) Then
            Me.onBeginGetSmsPriceDelegate = AddressOf Me.OnBeginGetSmsPrice
        End If
        If (Me.onEndGetSmsPriceDelegate Is Nothing) Then
            Me.onEndGetSmsPriceDelegate = AddressOf Me.OnEndGetSmsPrice
        End If
        If (Me.onGetSmsPriceCompletedDelegate Is Nothing) Then
            Me.onGetSmsPriceCompletedDelegate = AddressOf Me.OnGetSmsPriceCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginGetSmsPriceDelegate, New Object() {username, password, irancellCount, mtnCount, from, text}, Me.onEndGetSmsPriceDelegate, Me.onGetSmsPriceCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Blocking call with only the two credential strings; returns the service's Double reply.
    ''' </summary>
    Public Function GetCredit(ByVal username As String, ByVal password As String) As Double Implements Test4.SendSmsServer.SendSoap.GetCredit
        Return MyBase.Channel.GetCredit(username, password)
    End Function
    
    ''' <summary>
    ''' Starts GetCredit without blocking; finish it with EndGetCredit.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetCredit(ByVal username As String, ByVal password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetCredit
        Return MyBase.Channel.BeginGetCredit(username, password, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the GetCredit reply and returns the Double.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetCredit(ByVal result As System.IAsyncResult) As Double Implements Test4.SendSmsServer.SendSoap.EndGetCredit
        Return MyBase.Channel.EndGetCredit(result)
    End Function
    
    ''' <summary>
    ''' Unpacks just two String slots, username and password.
    ''' </summary>
    Private Function OnBeginGetCredit(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Return Me.BeginGetCredit(username, password, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Boxes the Double reply into a one-element result array.
    ''' </summary>
    Private Function OnEndGetCredit(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As Double = Me.EndGetCredit(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetCreditCompleted when a handler exists.
    ''' </summary>
    Private Sub OnGetCreditCompleted(ByVal state As Object)
        If (Not (Me.GetCreditCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetCreditCompleted(Me, New GetCreditCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetCreditAsync with no userState.
    ''' </summary>
    Public Overloads Sub GetCreditAsync(ByVal username As String, ByVal password As String)
        Me.GetCreditAsync(username, password, Nothing)
    End Sub
    
    ''' <summary>
    ''' Creates the GetCredit delegates once and sends a two-element argument array to InvokeAsync.
    ''' </summary>
    Public Overloads Sub GetCreditAsync(ByVal username As String, ByVal password As String, ByVal userState As Object)
        If (Me.onBeginGetCreditDelegate Is Nothing) Then
            Me.onBeginGetCreditDelegate = AddressOf Me.OnBeginGetCredit
        End If
        If (Me.onEndGetCreditDelegate Is Nothing) Then
            Me.onEndGetCreditDelegate = AddressOf Me.OnEndGetCredit
        End If
        If (Me.onGetCreditCompletedDelegate Is Nothing) Then
            Me.onGetCreditCompletedDelegate = AddressOf Me.OnGetCreditCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginGetCreditDelegate, New Object() {username, password}, Me.onEndGetCreditDelegate, Me.onGetCreditCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards a Long recId and returns the service's Integer reply.
    ''' </summary>
    Public Function GetDelivery(ByVal recId As Long) As Integer Implements Test4.SendSmsServer.SendSoap.GetDelivery
        Return MyBase.Channel.GetDelivery(recId)
    End Function
    
    ''' <summary>
    ''' Starts GetDelivery without blocking; finish it with EndGetDelivery.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetDelivery(ByVal recId As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetDelivery
        Return MyBase.Channel.BeginGetDelivery(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the GetDelivery reply and returns the Integer.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetDelivery(ByVal result As System.IAsyncResult) As Integer Implements Test4.SendSmsServer.SendSoap.EndGetDelivery
        Return MyBase.Channel.EndGetDelivery(result)
    End Function
    
    ''' <summary>
    ''' Unboxes slot 0 as Long. CType also converts a boxed Integer, so a value packed as Integer
    ''' would still work here.
    ''' </summary>
    Private Function OnBeginGetDelivery(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim recId As Long = CType(inValues(0),Long)
        Return Me.BeginGetDelivery(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the Integer reply boxed at Results(0).
    ''' </summary>
    Private Function OnEndGetDelivery(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As Integer = Me.EndGetDelivery(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetDeliveryCompleted when a handler exists.
    ''' </summary>
    Private Sub OnGetDeliveryCompleted(ByVal state As Object)
        If (Not (Me.GetDeliveryCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetDeliveryCompleted(Me, New GetDeliveryCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetDeliveryAsync with no userState.
    ''' </summary>
    Public Overloads Sub GetDeliveryAsync(ByVal recId As Long)
        Me.GetDeliveryAsync(recId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Boxes the Long recId as the only element of the argument array.
    ''' </summary>
    Public Overloads Sub GetDeliveryAsync(ByVal recId As Long, ByVal userState As Object)
        If (Me.onBeginGetDeliveryDelegate Is Nothing) Then
            Me.onBeginGetDeliveryDelegate = AddressOf Me.OnBeginGetDelivery
        End If
        If (Me.onEndGetDeliveryDelegate Is Nothing) Then
            Me.onEndGetDeliveryDelegate = AddressOf Me.OnEndGetDelivery
        End If
        If (Me.onGetDeliveryCompletedDelegate Is Nothing) Then
            Me.onGetDeliveryCompletedDelegate = AddressOf Me.OnGetDeliveryCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginGetDeliveryDelegate, New Object() {recId}, Me.onEndGetDeliveryDelegate, Me.onGetDeliveryCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Takes recId as a String rather than the Long used by GetDelivery, and returns an Integer
    ''' reply.
    ''' </summary>
    Public Function GetDelivery2(ByVal recId As String) As Integer Implements Test4.SendSmsServer.SendSoap.GetDelivery2
        Return MyBase.Channel.GetDelivery2(recId)
    End Function
    
    ''' <summary>
    ''' Starts GetDelivery2 without blocking; finish it with EndGetDelivery2.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetDelivery2(ByVal recId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetDelivery2
        Return MyBase.Channel.BeginGetDelivery2(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the GetDelivery2 reply and returns the Integer.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetDelivery2(ByVal result As System.IAsyncResult) As Integer Implements Test4.SendSmsServer.SendSoap.EndGetDelivery2
        Return MyBase.Channel.EndGetDelivery2(result)
    End Function
    
    ''' <summary>
    ''' Reads slot 0 as a String; Nothing passes through unchanged.
    ''' </summary>
    Private Function OnBeginGetDelivery2(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim recId As String = CType(inValues(0),String)
        Return Me.BeginGetDelivery2(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Boxes the Integer reply at index 0.
    ''' </summary>
    Private Function OnEndGetDelivery2(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As Integer = Me.EndGetDelivery2(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetDelivery2Completed when a handler exists.
    ''' </summary>
    Private Sub OnGetDelivery2Completed(ByVal state As Object)
        If (Not (Me.GetDelivery2CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetDelivery2Completed(Me, New GetDelivery2CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetDelivery2Async with no userState.
    ''' </summary>
    Public Overloads Sub GetDelivery2Async(ByVal recId As String)
        Me.GetDelivery2Async(recId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Caches the GetDelivery2 delegates and sends a one-element array holding the String recId.
    ''' </summary>
    Public Overloads Sub GetDelivery2Async(ByVal recId As String, ByVal userState As Object)
        If (Me.onBeginGetDelivery2Delegate Is Nothing) Then
            Me.onBeginGetDelivery2Delegate = AddressOf Me.OnBeginGetDelivery2
        End If
        If (Me.onEndGetDelivery2Delegate Is Nothing) Then
            Me.onEndGetDelivery2Delegate = AddressOf Me.OnEndGetDelivery2
        End If
        If (Me.onGetDelivery2CompletedDelegate Is Nothing) Then
            Me.onGetDelivery2CompletedDelegate = AddressOf Me.OnGetDelivery2Completed
        End If
        MyBase.InvokeAsync(Me.onBeginGetDelivery2Delegate, New Object() {recId}, Me.onEndGetDelivery2Delegate, Me.onGetDelivery2CompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Implements the interface's GetMultiDelivery under a prefixed name, so code holding this
    ''' class calls it by this name, while code holding a SendSoap reference calls it as
    ''' GetMultiDelivery.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function SendSmsServer_SendSoap_GetMultiDelivery(ByVal request As Test4.SendSmsServer.GetMultiDeliveryRequest) As Test4.SendSmsServer.GetMultiDeliveryResponse Implements Test4.SendSmsServer.SendSoap.GetMultiDelivery
        Return MyBase.Channel.GetMultiDelivery(request)
    End Function
    
    ''' <summary>
    ''' Wraps recId in a GetMultiDeliveryRequest, sends it through the interface member, and returns
    ''' only the GetMultiDeliveryResult Byte array from the response.
    ''' </summary>
    Public Function GetMultiDelivery(ByVal recId As String) As Byte()
        Dim inValue As Test4.SendSmsServer.GetMultiDeliveryRequest = New Test4.SendSmsServer.GetMultiDeliveryRequest()
        inValue.recId = recId
        ' CType(Me, SendSoap) dispatches to SendSmsServer_SendSoap_GetMultiDelivery above, which
        ' forwards the message to the channel.
        Dim retVal As Test4.SendSmsServer.GetMultiDeliveryResponse = CType(Me,Test4.SendSmsServer.SendSoap).GetMultiDelivery(inValue)
        Return retVal.GetMultiDeliveryResult
    End Function
    
    ''' <summary>
    ''' Interface Begin for the message form, also under a prefixed name; the String overload below
    ''' calls it through the interface.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function SendSmsServer_SendSoap_BeginGetMultiDelivery(ByVal request As Test4.SendSmsServer.GetMultiDeliveryRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetMultiDelivery
        Return MyBase.Channel.BeginGetMultiDelivery(request, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Builds the request from recId and starts the call through the interface. Finish it with the
    ''' Byte-array EndGetMultiDelivery.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetMultiDelivery(ByVal recId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim inValue As Test4.SendSmsServer.GetMultiDeliveryRequest = New Test4.SendSmsServer.GetMultiDeliveryRequest()
        inValue.recId = recId
        Return CType(Me,Test4.SendSmsServer.SendSoap).BeginGetMultiDelivery(inValue, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Interface End that returns the whole response message; EndGetMultiDelivery below unwraps it.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function SendSmsServer_SendSoap_EndGetMultiDelivery(ByVal result As System.IAsyncResult) As Test4.SendSmsServer.GetMultiDeliveryResponse Implements Test4.SendSmsServer.SendSoap.EndGetMultiDelivery
        Return MyBase.Channel.EndGetMultiDelivery(result)
    End Function
    
    ''' <summary>
    ''' Finishes the call through the interface End and returns just the Byte array, which may be
    ''' Nothing if the response carried none.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetMultiDelivery(ByVal result As System.IAsyncResult) As Byte()
        Dim retVal As Test4.SendSmsServer.GetMultiDeliveryResponse = CType(Me,Test4.SendSmsServer.SendSoap).EndGetMultiDelivery(result)
        Return retVal.GetMultiDeliveryResult
    End Function
    
    ''' <summary>
    ''' Reads the single String slot and calls the String overload of BeginGetMultiDelivery, which
    ''' builds the request message.
    ''' </summary>
    Private Function OnBeginGetMultiDelivery(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim recId As String = CType(inValues(0),String)
        Return Me.BeginGetMultiDelivery(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the unwrapped Byte array at Results(0), so event handlers never see the response
    ''' message.
    ''' </summary>
    Private Function OnEndGetMultiDelivery(ByVal result As System.IAsyncResult) As Object()
        Dim retVal() As Byte = Me.EndGetMultiDelivery(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetMultiDeliveryCompleted when a handler exists.
    ''' </summary>
    Private Sub OnGetMultiDeliveryCompleted(ByVal state As Object)
        If (Not (Me.GetMultiDeliveryCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetMultiDeliveryCompleted(Me, New GetMultiDeliveryCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetMultiDeliveryAsync with no userState.
    ''' </summary>
    Public Overloads Sub GetMultiDeliveryAsync(ByVal recId As String)
        Me.GetMultiDeliveryAsync(recId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Sends a one-element array holding recId; the request message is built later, inside
    ''' OnBeginGetMultiDelivery.
    ''' </summary>
    Public Overloads Sub GetMultiDeliveryAsync(ByVal recId As String, ByVal userState As Object)
        If (Me.onBeginGetMultiDeliveryDelegate Is Nothing) Then
            Me.onBeginGetMultiDeliveryDelegate = AddressOf Me.OnBeginGetMultiDelivery
        End If
        If (Me.onEndGetMultiDeliveryDelegate Is Nothing) Then
            Me.onEndGetMultiDeliveryDelegate = AddressOf Me.OnEndGetMultiDelivery
        End If
        If (Me.onGetMultiDeliveryCompletedDelegate Is Nothing) Then
            Me.onGetMultiDeliveryCompletedDelegate = AddressOf Me.OnGetMultiDeliveryCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginGetMultiDeliveryDelegate, New Object() {recId}, Me.onEndGetMultiDeliveryDelegate, Me.onGetMultiDeliveryCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Plain channel call with the same String recId as GetMultiDelivery, but the reply is a String
    ''' array and no message wrapper is involved.
    ''' </summary>
    Public Function GetMultiDelivery2(ByVal recId As String) As String() Implements Test4.SendSmsServer.SendSoap.GetMultiDelivery2
        Return MyBase.Channel.GetMultiDelivery2(recId)
    End Function
    
    ''' <summary>
    ''' Starts GetMultiDelivery2 without blocking; finish it with EndGetMultiDelivery2.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetMultiDelivery2(ByVal recId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetMultiDelivery2
        Return MyBase.Channel.BeginGetMultiDelivery2(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the String array.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetMultiDelivery2(ByVal result As System.IAsyncResult) As String() Implements Test4.SendSmsServer.SendSoap.EndGetMultiDelivery2
        Return MyBase.Channel.EndGetMultiDelivery2(result)
    End Function
    
    ''' <summary>
    ''' Reads slot 0 as the String recId.
    ''' </summary>
    Private Function OnBeginGetMultiDelivery2(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim recId As String = CType(inValues(0),String)
        Return Me.BeginGetMultiDelivery2(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the String array reply at Results(0).
    ''' </summary>
    Private Function OnEndGetMultiDelivery2(ByVal result As System.IAsyncResult) As Object()
        Dim retVal() As String = Me.EndGetMultiDelivery2(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetMultiDelivery2Completed when a handler exists.
    ''' </summary>
    Private Sub OnGetMultiDelivery2Completed(ByVal state As Object)
        If (Not (Me.GetMultiDelivery2CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetMultiDelivery2Completed(Me, New GetMultiDelivery2CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetMultiDelivery2Async with no userState.
    ''' </summary>
    Public Overloads Sub GetMultiDelivery2Async(ByVal recId As String)
        Me.GetMultiDelivery2Async(recId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Caches the GetMultiDelivery2 delegates and packs recId alone.
    ''' </summary>
    Public Overloads Sub GetMultiDelivery2Async(ByVal recId As String, ByVal userState As Object)
        If (Me.onBeginGetMultiDelivery2Delegate Is Nothing) Then
            Me.onBeginGetMultiDelivery2Delegate = AddressOf Me.OnBeginGetMultiDelivery2
        End If
        If (Me.onEndGetMultiDelivery2Delegate Is Nothing) Then
            Me.onEndGetMultiDelivery2Delegate = AddressOf Me.OnEndGetMultiDelivery2
        End If
        If (Me.onGetMultiDelivery2CompletedDelegate Is Nothing) Then
            Me.onGetMultiDelivery2CompletedDelegate = AddressOf Me.OnGetMultiDelivery2Completed
        End If
        MyBase.InvokeAsync(Me.onBeginGetMultiDelivery2Delegate, New Object() {recId}, Me.onEndGetMultiDelivery2Delegate, Me.onGetMultiDelivery2CompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Sends a Long array together with the credentials and returns the service's Integer array. An
    ''' empty or Nothing recIds array is forwarded as it is.
    ''' </summary>
    Public Function GetDeliveries(ByVal recIds() As Long, ByVal username As String, ByVal password As String) As Integer() Implements Test4.SendSmsServer.SendSoap.GetDeliveries
        Return MyBase.Channel.GetDeliveries(recIds, username, password)
    End Function
    
    ''' <summary>
    ''' Starts GetDeliveries without blocking; finish it with EndGetDeliveries.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetDeliveries(ByVal recIds() As Long, ByVal username As String, ByVal password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetDeliveries
        Return MyBase.Channel.BeginGetDeliveries(recIds, username, password, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the Integer array.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetDeliveries(ByVal result As System.IAsyncResult) As Integer() Implements Test4.SendSmsServer.SendSoap.EndGetDeliveries
        Return MyBase.Channel.EndGetDeliveries(result)
    End Function
    
    ''' <summary>
    ''' The array comes first here (slot 0), ahead of username and password, unlike most operations,
    ''' which put credentials first.
    ''' </summary>
    Private Function OnBeginGetDeliveries(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim recIds() As Long = CType(inValues(0),Long())
        Dim username As String = CType(inValues(1),String)
        Dim password As String = CType(inValues(2),String)
        Return Me.BeginGetDeliveries(recIds, username, password, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the Integer array reply at Results(0).
    ''' </summary>
    Private Function OnEndGetDeliveries(ByVal result As System.IAsyncResult) As Object()
        Dim retVal() As Integer = Me.EndGetDeliveries(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetDeliveriesCompleted when a handler exists.
    ''' </summary>
    Private Sub OnGetDeliveriesCompleted(ByVal state As Object)
        If (Not (Me.GetDeliveriesCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetDeliveriesCompleted(Me, New GetDeliveriesCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetDeliveriesAsync with no userState.
    ''' </summary>
    Public Overloads Sub GetDeliveriesAsync(ByVal recIds() As Long, ByVal username As String, ByVal password As String)
        Me.GetDeliveriesAsync(recIds, username, password, Nothing)
    End Sub
    
    ''' <summary>
    ''' Packs the array reference and the credentials in the order OnBeginGetDeliveries reads them.
    ''' </summary>
    Public Overloads Sub GetDeliveriesAsync(ByVal recIds() As Long, ByVal username As String, ByVal password As String, ByVal userState As Object)
        If (Me.onBeginGetDeliveriesDelegate Is Nothing) Then
            Me.onBeginGetDeliveriesDelegate = AddressOf Me.OnBeginGetDeliveries
        End If
        If (Me.onEndGetDeliveriesDelegate Is Nothing) Then
            Me.onEndGetDeliveriesDelegate = AddressOf Me.OnEndGetDeliveries
        End If
        If (Me.onGetDeliveriesCompletedDelegate Is Nothing) Then
            Me.onGetDeliveriesCompletedDelegate = AddressOf Me.OnGetDeliveriesCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginGetDeliveriesDelegate, New Object() {recIds, username, password}, Me.onEndGetDeliveriesDelegate, Me.onGetDeliveriesCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Takes a String recId and returns a single Integer from the service.
    ''' </summary>
    Public Function GetDeliveries2(ByVal recId As String) As Integer Implements Test4.SendSmsServer.SendSoap.GetDeliveries2
        Return MyBase.Channel.GetDeliveries2(recId)
    End Function
    
    ''' <summary>
    ''' Starts GetDeliveries2 without blocking; finish it with EndGetDeliveries2.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetDeliveries2(ByVal recId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetDeliveries2
        Return MyBase.Channel.BeginGetDeliveries2(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the Integer.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetDeliveries2(ByVal result As System.IAsyncResult) As Integer Implements Test4.SendSmsServer.SendSoap.EndGetDeliveries2
        Return MyBase.Channel.EndGetDeliveries2(result)
    End Function
    
    ''' <summary>
    ''' Reads the single String slot.
    ''' </summary>
    Private Function OnBeginGetDeliveries2(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim recId As String = CType(inValues(0),String)
        Return Me.BeginGetDeliveries2(recId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Boxes the Integer reply at Results(0).
    ''' </summary>
    Private Function OnEndGetDeliveries2(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As Integer = Me.EndGetDeliveries2(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetDeliveries2Completed when a handler exists.
    ''' </summary>
    Private Sub OnGetDeliveries2Completed(ByVal state As Object)
        If (Not (Me.GetDeliveries2CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetDeliveries2Completed(Me, New GetDeliveries2CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetDeliveries2Async with no userState.
    ''' </summary>
    Public Overloads Sub GetDeliveries2Async(ByVal recId As String)
        Me.GetDeliveries2Async(recId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Caches the GetDeliveries2 delegates and packs the String recId alone.
    ''' </summary>
    Public Overloads Sub GetDeliveries2Async(ByVal recId As String, ByVal userState As Object)
        If (Me.onBeginGetDeliveries2Delegate Is Nothing) Then
            Me.onBeginGetDeliveries2Delegate = AddressOf Me.OnBeginGetDeliveries2
        End If
        If (Me.onEndGetDeliveries2Delegate Is Nothing) Then
            Me.onEndGetDeliveries2Delegate = AddressOf Me.OnEndGetDeliveries2
        End If
        If (Me.onGetDeliveries2CompletedDelegate Is Nothing) Then
            Me.onGetDeliveries2CompletedDelegate = AddressOf Me.OnGetDeliveries2Completed
        End If
        MyBase.InvokeAsync(Me.onBeginGetDeliveries2Delegate, New Object() {recId}, Me.onEndGetDeliveries2Delegate, Me.onGetDeliveries2CompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Like GetDeliveries, but the ids are a String array; the reply is an Integer array.
    ''' </summary>
    Public Function GetDeliveries3(ByVal recId() As String, ByVal username As String, ByVal password As String) As Integer() Implements Test4.SendSmsServer.SendSoap.GetDeliveries3
        Return MyBase.Channel.GetDeliveries3(recId, username, password)
    End Function
    
    ''' <summary>
    ''' Starts GetDeliveries3 without blocking; finish it with EndGetDeliveries3.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetDeliveries3(ByVal recId() As String, ByVal username As String, ByVal password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetDeliveries3
        Return MyBase.Channel.BeginGetDeliveries3(recId, username, password, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the Integer array.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetDeliveries3(ByVal result As System.IAsyncResult) As Integer() Implements Test4.SendSmsServer.SendSoap.EndGetDeliveries3
        Return MyBase.Channel.EndGetDeliveries3(result)
    End Function
    
    ''' <summary>
    ''' Slot 0 is cast to a String array, so a Long array packed there would throw
    ''' InvalidCastException.
    ''' </summary>
    Private Function OnBeginGetDeliveries3(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim recId() As String = CType(inValues(0),String())
        Dim username As String = CType(inValues(1),String)
        Dim password As String = CType(inValues(2),String)
        Return Me.BeginGetDeliveries3(recId, username, password, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the Integer array reply at Results(0).
    ''' </summary>
    Private Function OnEndGetDeliveries3(ByVal result As System.IAsyncResult) As Object()
        Dim retVal() As Integer = Me.EndGetDeliveries3(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetDeliveries3Completed when a handler exists.
    ''' </summary>
    Private Sub OnGetDeliveries3Completed(ByVal state As Object)
        If (Not (Me.GetDeliveries3CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetDeliveries3Completed(Me, New GetDeliveries3CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetDeliveries3Async with no userState.
    ''' </summary>
    Public Overloads Sub GetDeliveries3Async(ByVal recId() As String, ByVal username As String, ByVal password As String)
        Me.GetDeliveries3Async(recId, username, password, Nothing)
    End Sub
    
    ''' <summary>
    ''' Packs the String array reference first, then the credentials.
    ''' </summary>
    Public Overloads Sub GetDeliveries3Async(ByVal recId() As String, ByVal username As String, ByVal password As String, ByVal userState As Object)
        If (Me.onBeginGetDeliveries3Delegate Is Nothing) Then
            Me.onBeginGetDeliveries3Delegate = AddressOf Me.OnBeginGetDeliveries3
        End If
        If (Me.onEndGetDeliveries3Delegate Is Nothing) Then
            Me.onEndGetDeliveries3Delegate = AddressOf Me.OnEndGetDeliveries3
        End If
        If (Me.onGetDeliveries3CompletedDelegate Is Nothing) Then
            Me.onGetDeliveries3CompletedDelegate = AddressOf Me.OnGetDeliveries3Completed
        End If
        MyBase.InvokeAsync(Me.onBeginGetDeliveries3Delegate, New Object() {recId, username, password}, Me.onEndGetDeliveries3Delegate, Me.onGetDeliveries3CompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards the credentials and the isRead flag and returns the service's Integer reply.
    ''' </summary>
    Public Function GetInboxCount(ByVal username As String, ByVal password As String, ByVal isRead As Boolean) As Integer Implements Test4.SendSmsServer.SendSoap.GetInboxCount
        Return MyBase.Channel.GetInboxCount(username, password, isRead)
    End Function
    
    ''' <summary>
    ''' Starts GetInboxCount without blocking; finish it with EndGetInboxCount.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginGetInboxCount(ByVal username As String, ByVal password As String, ByVal isRead As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginGetInboxCount
        Return MyBase.Channel.BeginGetInboxCount(username, password, isRead, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the Integer.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndGetInboxCount(ByVal result As System.IAsyncResult) As Integer Implements Test4.SendSmsServer.SendSoap.EndGetInboxCount
        Return MyBase.Channel.EndGetInboxCount(result)
    End Function
    
    ''' <summary>
    ''' Slot 2 is unboxed as Boolean; the credentials occupy slots 0 and 1.
    ''' </summary>
    Private Function OnBeginGetInboxCount(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim isRead As Boolean = CType(inValues(2),Boolean)
        Return Me.BeginGetInboxCount(username, password, isRead, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Boxes the Integer reply at Results(0).
    ''' </summary>
    Private Function OnEndGetInboxCount(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As Integer = Me.EndGetInboxCount(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises GetInboxCountCompleted when a handler exists.
    ''' </summary>
    Private Sub OnGetInboxCountCompleted(ByVal state As Object)
        If (Not (Me.GetInboxCountCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent GetInboxCountCompleted(Me, New GetInboxCountCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts GetInboxCountAsync with no userState.
    ''' </summary>
    Public Overloads Sub GetInboxCountAsync(ByVal username As String, ByVal password As String, ByVal isRead As Boolean)
        Me.GetInboxCountAsync(username, password, isRead, Nothing)
    End Sub
    
    ''' <summary>
    ''' Boxes isRead after the two credential strings.
    ''' </summary>
    Public Overloads Sub GetInboxCountAsync(ByVal username As String, ByVal password As String, ByVal isRead As Boolean, ByVal userState As Object)
        If (Me.onBeginGetInboxCountDelegate Is Nothing) Then
            Me.onBeginGetInboxCountDelegate = AddressOf Me.OnBeginGetInboxCount
        End If
        If (Me.onEndGetInboxCountDelegate Is Nothing) Then
            Me.onEndGetInboxCountDelegate = AddressOf Me.OnEndGetInboxCount
        End If
        If (Me.onGetInboxCountCompletedDelegate Is Nothing) Then
            Me.onGetInboxCountCompletedDelegate = AddressOf Me.OnGetInboxCountCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginGetInboxCountDelegate, New Object() {username, password, isRead}, Me.onEndGetInboxCountDelegate, Me.onGetInboxCountCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards six values, three of them Integers (location, index, count), and returns the
    ''' service's MessagesBL array unchanged.
    ''' </summary>
    Public Function getMessages(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer) As MessagesBL() Implements Test4.SendSmsServer.SendSoap.getMessages
        Return MyBase.Channel.getMessages(username, password, location, from, index, count)
    End Function
    
    ''' <summary>
    ''' Starts getMessages without blocking; finish it with EndgetMessages.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BegingetMessages(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BegingetMessages
        Return MyBase.Channel.BegingetMessages(username, password, location, from, index, count, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the MessagesBL array.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndgetMessages(ByVal result As System.IAsyncResult) As MessagesBL() Implements Test4.SendSmsServer.SendSoap.EndgetMessages
        Return MyBase.Channel.EndgetMessages(result)
    End Function
    
    ''' <summary>
    ''' Integer slots 2, 4 and 5 alternate with String slots 0, 1 and 3, so the packing order in
    ''' getMessagesAsync must match exactly.
    ''' </summary>
    Private Function OnBegingetMessages(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim location As Integer = CType(inValues(2),Integer)
        Dim from As String = CType(inValues(3),String)
        Dim index As Integer = CType(inValues(4),Integer)
        Dim count As Integer = CType(inValues(5),Integer)
        Return Me.BegingetMessages(username, password, location, from, index, count, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the MessagesBL array at Results(0).
    ''' </summary>
    Private Function OnEndgetMessages(ByVal result As System.IAsyncResult) As Object()
        Dim retVal() As MessagesBL = Me.EndgetMessages(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises getMessagesCompleted when a handler exists.
    ''' </summary>
    Private Sub OngetMessagesCompleted(ByVal state As Object)
        If (Not (Me.getMessagesCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent getMessagesCompleted(Me, New getMessagesCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts getMessagesAsync with no userState.
    ''' </summary>
    Public Overloads Sub getMessagesAsync(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer)
        Me.getMessagesAsync(username, password, location, from, index, count, Nothing)
    End Sub
    
    ''' <summary>
    ''' Caches the getMessages delegates and packs the six arguments in parameter order.
    ''' </summary>
    Public Overloads Sub getMessagesAsync(ByVal username As String, ByVal password As String, ByVal location As Integer, ByVal from As String, ByVal index As Integer, ByVal count As Integer, ByVal userState As Object)
        If (Me.onBegingetMessagesDelegate Is Nothing) Then
            Me.onBegingetMessagesDelegate = AddressOf Me.OnBegingetMessages
        End If
        If (Me.onEndgetMessagesDelegate Is Nothing) Then
            Me.onEndgetMessagesDelegate = AddressOf Me.OnEndgetMessages
        End If
        If (Me.ongetMessagesCompletedDelegate Is Nothing) Then
            Me.ongetMessagesCompletedDelegate = AddressOf Me.OngetMessagesCompleted
        End If
        MyBase.InvokeAsync(Me.onBegingetMessagesDelegate, New Object() {username, password, location, from, index, count}, Me.onEndgetMessagesDelegate, Me.ongetMessagesCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Sends a text array, one [to] string and an Integer bodyId, and returns the service's String
    ''' reply.
    ''' </summary>
    Public Function SendByBaseNumber(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer) As String Implements Test4.SendSmsServer.SendSoap.SendByBaseNumber
        Return MyBase.Channel.SendByBaseNumber(username, password, text, [to], bodyId)
    End Function
    
    ''' <summary>
    ''' Starts SendByBaseNumber without blocking; finish it with EndSendByBaseNumber.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendByBaseNumber(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendByBaseNumber
        Return MyBase.Channel.BeginSendByBaseNumber(username, password, text, [to], bodyId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the String.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendByBaseNumber(ByVal result As System.IAsyncResult) As String Implements Test4.SendSmsServer.SendSoap.EndSendByBaseNumber
        Return MyBase.Channel.EndSendByBaseNumber(result)
    End Function
    
    ''' <summary>
    ''' Slot 2 is a String array here; unlike the send operations above, [to] comes after text, in
    ''' slot 3.
    ''' </summary>
    Private Function OnBeginSendByBaseNumber(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim text() As String = CType(inValues(2),String())
        Dim [to] As String = CType(inValues(3),String)
        Dim bodyId As Integer = CType(inValues(4),Integer)
        Return Me.BeginSendByBaseNumber(username, password, text, [to], bodyId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the String reply at Results(0).
    ''' </summary>
    Private Function OnEndSendByBaseNumber(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As String = Me.EndSendByBaseNumber(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises SendByBaseNumberCompleted when a handler exists.
    ''' </summary>
    Private Sub OnSendByBaseNumberCompleted(ByVal state As Object)
        If (Not (Me.SendByBaseNumberCompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendByBaseNumberCompleted(Me, New SendByBaseNumberCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts SendByBaseNumberAsync with no userState.
    ''' </summary>
    Public Overloads Sub SendByBaseNumberAsync(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer)
        Me.SendByBaseNumberAsync(username, password, text, [to], bodyId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Packs text before [to], matching OnBeginSendByBaseNumber.
    ''' </summary>
    Public Overloads Sub SendByBaseNumberAsync(ByVal username As String, ByVal password As String, ByVal text() As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal userState As Object)
        If (Me.onBeginSendByBaseNumberDelegate Is Nothing) Then
            Me.onBeginSendByBaseNumberDelegate = AddressOf Me.OnBeginSendByBaseNumber
        End If
        If (Me.onEndSendByBaseNumberDelegate Is Nothing) Then
            Me.onEndSendByBaseNumberDelegate = AddressOf Me.OnEndSendByBaseNumber
        End If
        If (Me.onSendByBaseNumberCompletedDelegate Is Nothing) Then
            Me.onSendByBaseNumberCompletedDelegate = AddressOf Me.OnSendByBaseNumberCompleted
        End If
        MyBase.InvokeAsync(Me.onBeginSendByBaseNumberDelegate, New Object() {username, password, text, [to], bodyId}, Me.onEndSendByBaseNumberDelegate, Me.onSendByBaseNumberCompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Same as SendByBaseNumber, except that text is a single String.
    ''' </summary>
    Public Function SendByBaseNumber2(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer) As String Implements Test4.SendSmsServer.SendSoap.SendByBaseNumber2
        Return MyBase.Channel.SendByBaseNumber2(username, password, text, [to], bodyId)
    End Function
    
    ''' <summary>
    ''' Starts SendByBaseNumber2 without blocking; finish it with EndSendByBaseNumber2.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendByBaseNumber2(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendByBaseNumber2
        Return MyBase.Channel.BeginSendByBaseNumber2(username, password, text, [to], bodyId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the String.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendByBaseNumber2(ByVal result As System.IAsyncResult) As String Implements Test4.SendSmsServer.SendSoap.EndSendByBaseNumber2
        Return MyBase.Channel.EndSendByBaseNumber2(result)
    End Function
    
    ''' <summary>
    ''' Slot 2 is read as a String, so an array packed there would throw InvalidCastException.
    ''' </summary>
    Private Function OnBeginSendByBaseNumber2(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim text As String = CType(inValues(2),String)
        Dim [to] As String = CType(inValues(3),String)
        Dim bodyId As Integer = CType(inValues(4),Integer)
        Return Me.BeginSendByBaseNumber2(username, password, text, [to], bodyId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the String reply at Results(0).
    ''' </summary>
    Private Function OnEndSendByBaseNumber2(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As String = Me.EndSendByBaseNumber2(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises SendByBaseNumber2Completed when a handler exists.
    ''' </summary>
    Private Sub OnSendByBaseNumber2Completed(ByVal state As Object)
        If (Not (Me.SendByBaseNumber2CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendByBaseNumber2Completed(Me, New SendByBaseNumber2CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts SendByBaseNumber2Async with no userState.
    ''' </summary>
    Public Overloads Sub SendByBaseNumber2Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer)
        Me.SendByBaseNumber2Async(username, password, text, [to], bodyId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Caches the SendByBaseNumber2 delegates and packs five arguments, bodyId last.
    ''' </summary>
    Public Overloads Sub SendByBaseNumber2Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal bodyId As Integer, ByVal userState As Object)
        If (Me.onBeginSendByBaseNumber2Delegate Is Nothing) Then
            Me.onBeginSendByBaseNumber2Delegate = AddressOf Me.OnBeginSendByBaseNumber2
        End If
        If (Me.onEndSendByBaseNumber2Delegate Is Nothing) Then
            Me.onEndSendByBaseNumber2Delegate = AddressOf Me.OnEndSendByBaseNumber2
        End If
        If (Me.onSendByBaseNumber2CompletedDelegate Is Nothing) Then
            Me.onSendByBaseNumber2CompletedDelegate = AddressOf Me.OnSendByBaseNumber2Completed
        End If
        MyBase.InvokeAsync(Me.onBeginSendByBaseNumber2Delegate, New Object() {username, password, text, [to], bodyId}, Me.onEndSendByBaseNumber2Delegate, Me.onSendByBaseNumber2CompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Drops bodyId: only the credentials, text and [to] are forwarded, and the reply is a String.
    ''' </summary>
    Public Function SendByBaseNumber3(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String) As String Implements Test4.SendSmsServer.SendSoap.SendByBaseNumber3
        Return MyBase.Channel.SendByBaseNumber3(username, password, text, [to])
    End Function
    
    ''' <summary>
    ''' Starts SendByBaseNumber3 without blocking; finish it with EndSendByBaseNumber3.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendByBaseNumber3(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendByBaseNumber3
        Return MyBase.Channel.BeginSendByBaseNumber3(username, password, text, [to], callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks for the reply and returns the String.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendByBaseNumber3(ByVal result As System.IAsyncResult) As String Implements Test4.SendSmsServer.SendSoap.EndSendByBaseNumber3
        Return MyBase.Channel.EndSendByBaseNumber3(result)
    End Function
    
    ''' <summary>
    ''' Reads four String slots, with text before [to].
    ''' </summary>
    Private Function OnBeginSendByBaseNumber3(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim text As String = CType(inValues(2),String)
        Dim [to] As String = CType(inValues(3),String)
        Return Me.BeginSendByBaseNumber3(username, password, text, [to], callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Stores the String reply at Results(0).
    ''' </summary>
    Private Function OnEndSendByBaseNumber3(ByVal result As System.IAsyncResult) As Object()
        Dim retVal As String = Me.EndSendByBaseNumber3(result)
        Return New Object() {retVal}
    End Function
    
    ''' <summary>
    ''' Raises SendByBaseNumber3Completed when a handler exists.
    ''' </summary>
    Private Sub OnSendByBaseNumber3Completed(ByVal state As Object)
        If (Not (Me.SendByBaseNumber3CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendByBaseNumber3Completed(Me, New SendByBaseNumber3CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts SendByBaseNumber3Async with no userState.
    ''' </summary>
    Public Overloads Sub SendByBaseNumber3Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String)
        Me.SendByBaseNumber3Async(username, password, text, [to], Nothing)
    End Sub
    
    ''' <summary>
    ''' Caches the SendByBaseNumber3 delegates and packs four strings.
    ''' </summary>
    Public Overloads Sub SendByBaseNumber3Async(ByVal username As String, ByVal password As String, ByVal text As String, ByVal [to] As String, ByVal userState As Object)
        If (Me.onBeginSendByBaseNumber3Delegate Is Nothing) Then
            Me.onBeginSendByBaseNumber3Delegate = AddressOf Me.OnBeginSendByBaseNumber3
        End If
        If (Me.onEndSendByBaseNumber3Delegate Is Nothing) Then
            Me.onEndSendByBaseNumber3Delegate = AddressOf Me.OnEndSendByBaseNumber3
        End If
        If (Me.onSendByBaseNumber3CompletedDelegate Is Nothing) Then
            Me.onSendByBaseNumber3CompletedDelegate = AddressOf Me.OnSendByBaseNumber3Completed
        End If
        MyBase.InvokeAsync(Me.onBeginSendByBaseNumber3Delegate, New Object() {username, password, text, [to]}, Me.onEndSendByBaseNumber3Delegate, Me.onSendByBaseNumber3CompletedDelegate, userState)
    End Sub
    
    ''' <summary>
    ''' Interface implementation taking the whole SendSms2Request; the overloads below route to it
    ''' through CType(Me, SendSoap).
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function SendSms2(ByVal request As Test4.SendSmsServer.SendSms2Request) As Test4.SendSmsServer.SendSms2Response Implements Test4.SendSmsServer.SendSoap.SendSms2
        Return MyBase.Channel.SendSms2(request)
    End Function
    
    ''' <summary>
    ''' Works like the SendSms convenience overload, with filterId as an extra ByRef value: it is
    ''' sent in the request and then replaced by the response's filterId. For example, if filterId
    ''' is 0 on entry and the response carries 5, the caller's variable holds 5 afterwards.
    ''' </summary>
    Public Function SendSms2(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByRef recId() As Long, ByRef status() As Byte, ByRef filterId As Integer) As Integer
        Dim inValue As Test4.SendSmsServer.SendSms2Request = New Test4.SendSmsServer.SendSms2Request()
        inValue.username = username
        inValue.password = password
        inValue.[to] = [to]
        inValue.from = from
        inValue.text = text
        inValue.isflash = isflash
        inValue.udh = udh
        inValue.recId = recId
        inValue.status = status
        inValue.filterId = filterId
        ' This goes through the interface, which makes VB pick the request-taking SendSms2 over
        ' this overload.
        Dim retVal As Test4.SendSmsServer.SendSms2Response = CType(Me,Test4.SendSmsServer.SendSoap).SendSms2(inValue)
        recId = retVal.recId
        status = retVal.status
        ' filterId is an Integer, so it is copied by value; the arrays above are rebound to the
        ' response's instances.
        filterId = retVal.filterId
        Return retVal.SendSms2Result
    End Function
    
    ''' <summary>
    ''' Starts the call with a prepared SendSms2Request; finish it with EndSendSms2.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendSms2(ByVal request As Test4.SendSmsServer.SendSms2Request, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements Test4.SendSmsServer.SendSoap.BeginSendSms2
        Return MyBase.Channel.BeginSendSms2(request, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Builds the request from ten ByVal arguments. Read the out-values through the four-argument
    ''' EndSendSms2, not from these parameters.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function BeginSendSms2(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal filterId As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim inValue As Test4.SendSmsServer.SendSms2Request = New Test4.SendSmsServer.SendSms2Request()
        inValue.username = username
        inValue.password = password
        inValue.[to] = [to]
        inValue.from = from
        inValue.text = text
        inValue.isflash = isflash
        inValue.udh = udh
        inValue.recId = recId
        inValue.status = status
        inValue.filterId = filterId
        Return CType(Me,Test4.SendSmsServer.SendSoap).BeginSendSms2(inValue, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Returns the raw SendSms2Response message without unpacking it.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendSms2(ByVal result As System.IAsyncResult) As Test4.SendSmsServer.SendSms2Response Implements Test4.SendSmsServer.SendSoap.EndSendSms2
        Return MyBase.Channel.EndSendSms2(result)
    End Function
    
    ''' <summary>
    ''' Unpacks recId, status and filterId into the ByRef parameters and returns SendSms2Result.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
    Public Function EndSendSms2(ByVal result As System.IAsyncResult, ByRef recId() As Long, ByRef status() As Byte, ByRef filterId As Integer) As Integer
        Dim retVal As Test4.SendSmsServer.SendSms2Response = CType(Me,Test4.SendSmsServer.SendSoap).EndSendSms2(result)
        recId = retVal.recId
        status = retVal.status
        filterId = retVal.filterId
        Return retVal.SendSms2Result
    End Function
    
    ''' <summary>
    ''' Ten slots: the nine of OnBeginSendSms plus filterId, unboxed as Integer from slot 9.
    ''' </summary>
    Private Function OnBeginSendSms2(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim username As String = CType(inValues(0),String)
        Dim password As String = CType(inValues(1),String)
        Dim [to]() As String = CType(inValues(2),String())
        Dim from As String = CType(inValues(3),String)
        Dim text As String = CType(inValues(4),String)
        Dim isflash As Boolean = CType(inValues(5),Boolean)
        Dim udh As String = CType(inValues(6),String)
        Dim recId() As Long = CType(inValues(7),Long())
        Dim status() As Byte = CType(inValues(8),Byte())
        Dim filterId As Integer = CType(inValues(9),Integer)
        Return Me.BeginSendSms2(username, password, [to], from, text, isflash, udh, recId, status, filterId, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Defaults are Nothing for the arrays and 0 for filterId, and each is overwritten by
    ''' EndSendSms2. The returned order is recId, status, filterId, result; with filterId 5 and
    ''' result 1, for example, it is {recId, status, 5, 1}.
    ''' </summary>
    Private Function OnEndSendSms2(ByVal result As System.IAsyncResult) As Object()
        Dim recId() As Long = Me.GetDefaultValueForInitialization(Of Long())
        Dim status() As Byte = Me.GetDefaultValueForInitialization(Of Byte())
        Dim filterId As Integer = Me.GetDefaultValueForInitialization(Of Integer)
        Dim retVal As Integer = Me.EndSendSms2(result, recId, status, filterId)
        Return New Object() {recId, status, filterId, retVal}
    End Function
    
    ''' <summary>
    ''' Passes the four-element Results from OnEndSendSms2 to SendSms2CompletedEventArgs when a
    ''' handler exists.
    ''' </summary>
    Private Sub OnSendSms2Completed(ByVal state As Object)
        If (Not (Me.SendSms2CompletedEvent) Is Nothing) Then
            Dim e As System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of Test4.SendSmsServer.SendSoap).InvokeAsyncCompletedEventArgs)
            RaiseEvent SendSms2Completed(Me, New SendSms2CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Starts SendSms2Async with no userState.
    ''' </summary>
    Public Overloads Sub SendSms2Async(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal filterId As Integer)
        Me.SendSms2Async(username, password, [to], from, text, isflash, udh, recId, status, filterId, Nothing)
    End Sub
    
    ''' <summary>
    ''' Packs ten arguments in the order OnBeginSendSms2 reads them; filterId is boxed last, in slot
    ''' 9.
    ''' </summary>
    Public Overloads Sub SendSms2Async(ByVal username As String, ByVal password As String, ByVal [to]() As String, ByVal from As String, ByVal text As String, ByVal isflash As Boolean, ByVal udh As String, ByVal recId() As Long, ByVal status() As Byte, ByVal filterId As Integer, ByVal userState As Object)
        If (Me.onBeginSendSms2Delegate Is Nothing) Then
            Me.onBeginSendSms2Delegate = AddressOf Me.OnBeginSendSms2
        End If
        If (Me.onEndSendSms2Delegate Is Nothing) Then
            Me.onEndSendSms2Delegate = AddressOf Me.OnEndSendSms2
        End If
        If (Me.onSendSms2CompletedDelegate Is Nothing) Then
            Me.onSendSms2CompletedDelegate = AddressOf Me.OnSendSms2Completed
        End If
        MyBase.InvokeAsync(Me.onBeginSendSms2Delegate, New Object() {username, password, [to], from, text, isflash, udh, recId, status, filterId}, Me.onEndSendSms2Delegate, Me.onSendSms2CompletedDelegate, userState)
    End Sub
End Class
