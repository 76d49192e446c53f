' Declares an ASMX web service class with a public address string and a private helper that sends
' one string as the whole HTTP response.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports CalvoNia
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports System.Web.UI
<WebService(Namespace:="http://service.example/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class fenleraservice_Token
    Inherits System.Web.Services.WebService
    Public MyIp As String = "203.0.113.17"

    Private Sub setOutput(ByVal Output As String)
        ' Clearing first drops buffered output, so the client gets only Output.
        Context.Response.Clear()
        Context.Response.Write(Output)
        ' Ending here stops further request processing.
        Context.Response.End()
    End Sub


End Class
