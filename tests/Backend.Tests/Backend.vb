' Calls the running back end over HTTP as its clients do, and reads or writes test data in the
' SQL Server stand-in.
Public Module Backend
    Public Const Service = "http://127.0.0.1:8080/fenleraservice.asmx/"

    ''' <summary>
    ''' An HTTP POST of the form fields given as name, value, name, value …; the raw answer, also
    ''' for an error status.
    ''' </summary>
    Public Function CallMethod(method As String, ParamArray fields() As String) As String
        Dim form As New Specialized.NameValueCollection()
        For i = 0 To fields.Length - 2 Step 2
            form.Add(fields(i), fields(i + 1))
        Next
        Using wc As New Net.WebClient()
            Try
                Return Text.Encoding.UTF8.GetString(wc.UploadValues(Service & method, form))
            Catch ex As Net.WebException When ex.Response IsNot Nothing
                Using r As New IO.StreamReader(ex.Response.GetResponseStream())
                    Return r.ReadToEnd()
                End Using
            End Try
        End Using
    End Function

    ''' <summary>
    ''' A ScriptService method called with a JSON body; the value of the answer's "d".
    ''' </summary>
    Public Function CallJson(method As String, args As Object) As Object
        Dim js As New Web.Script.Serialization.JavaScriptSerializer()
        Using wc As New Net.WebClient()
            wc.Encoding = Text.Encoding.UTF8
            wc.Headers(Net.HttpRequestHeader.ContentType) = "application/json; charset=utf-8"
            Return js.Deserialize(Of Dictionary(Of String, Object))(wc.UploadString(Service & method, js.Serialize(args)))("d")
        End Using
    End Function

    ''' <summary>
    ''' Runs SQL on a catalog of the stand-in and returns its first result set.
    ''' </summary>
    Public Function Sql(catalog As String, text As String) As DataTable
        Dim dt As New DataTable()
        Using da As New SqlClient.SqlDataAdapter(text, "Data Source=127.0.0.1;Initial Catalog=" & catalog & ";User ID=test;Password=test")
            da.Fill(dt)
        End Using
        Return dt
    End Function
End Module
