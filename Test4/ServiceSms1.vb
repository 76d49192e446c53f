Option Strict Off
Option Explicit On

' Client proxy of the pattern-SMS web service (reference ServiceSms1). Its URL is the appSetting
' ServiceSms1Url of the host's config, else the SMS stand-in's address.
Namespace ServiceSms1
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="smsserverSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class smsserver
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = If(System.Configuration.ConfigurationManager.AppSettings("ServiceSms1Url"), "http://127.0.0.1:8080/sms/smsserver.asmx")
        End Sub
        
        ''' <summary>
        ''' Sends the pattern to each number. Returns one message id per number, or a single
        ''' negative error code.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/sendPatternSms", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendPatternSms(ByVal from As String, ByVal [to]() As String, ByVal username As String, ByVal password As String, ByVal patternCode As String, ByVal inputs() As input_data_type) As Long()
            Dim results() As Object = Me.Invoke("sendPatternSms", New Object() {from, [to], username, password, patternCode, inputs})
            Return CType(results(0),Long())
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class input_data_type
        
        '''<remarks/>
        Public Property key As String
        
        '''<remarks/>
        Public Property value As String
    End Class
End Namespace
