Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports CalvoNia
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Net.FtpWebRequest
Imports System.Text
Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Doubles every single quote so the value can sit between the quote marks of a SQL string
    ''' literal. For example, O'Neil becomes O''Neil. Nothing is passed through unchanged, and VB
    ''' string concatenation then puts an empty string in that position.
    ''' </summary>
    Private Function SafeSql(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Saves the token connection and then the visitor settings, reading the class-level IsTrue
    ''' flag after each step. "OK" is returned only when the flag is still True after both calls.
    ''' Any exception, or a False flag, gives "No Result".
    ''' </summary>
    <WebMethod()>
    Public Function GetTokenData3(ByVal CodeMoshtari As String, ByVal NameVisitor As String, ByVal TokenId As String, ByVal CodeVisitor As String) As Object
        Dim result As Object = Nothing
        Try
            ' The order matters because IsTrue is shared class state. The check on the next line
            ' reflects whatever this call left in the flag, and SaveSettingToken2 runs only when
            ' that is True.
            SaveTokenConnection(CodeMoshtari, TokenId)
            If IsTrue Then SaveSettingToken2(TokenId, NameVisitor, CodeMoshtari, CodeVisitor)
            If IsTrue Then
                result = "OK"
            Else
                result = "No Result"
            End If
        Catch ex As Exception
            result = "No Result"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same body as GetTokenData3. The two are separate web methods, so a change to one does not
    ''' carry over to the other.
    ''' </summary>
    <WebMethod()>
    Public Function GetTokenData2(ByVal CodeMoshtari As String, ByVal NameVisitor As String, ByVal TokenId As String, ByVal CodeVisitor As String) As Object
        Dim result As Object = Nothing
        Try
            SaveTokenConnection(CodeMoshtari, TokenId)
            If IsTrue Then SaveSettingToken2(TokenId, NameVisitor, CodeMoshtari, CodeVisitor)
            If IsTrue Then
                result = "OK"
            Else
                result = "No Result"
            End If
        Catch ex As Exception
            result = "No Result"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The result is inverted relative to the name. It returns True when the customer database has
    ''' no tblSettingMovaghat row for the token, meaning the token may be inserted. It returns False
    ''' when a row exists, and also when the customer connection cannot be resolved.
    ''' </summary>
    Private Function isHasToken(ByVal fldTokenId As String, ByVal fldCodeMoshtari As String) As Boolean
        Dim cls As New Class1
        Dim dt As DataTable
        Dim cnStrshahrak As String
        Dim sqlQuery As String
        sqlQuery = "select * from zomorodo_majidfenlera.tblSettingMovaghat where fldTokenId='" & SafeSql(fldTokenId) & "'"

        ' TokenConnection signals an unknown customer with the literal "No Result". Every caller
        ' in this class compares against that exact string.
        cnStrshahrak = TokenConnection(fldCodeMoshtari)
        If cnStrshahrak <> "No Result" Then
            dt = cls.GDtTB(sqlQuery, cnStrshahrak)
            Dim sd As New DatatableToJson
            If dt.Rows.Count = 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Inserts a new tblSettingMovaghat row, with fldVaziat 0 and an empty fldSharh, only when
    ''' isHasToken reports the token absent. The outcome is reported through setOutput as "Ok", "Is
    ''' Exist" or "No Result". The return value is Nothing on the exists path and an empty string
    ''' otherwise. If the insert throws, nothing is passed to setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function TokenSave(ByVal fldTokenId As String, ByVal fldNameVisitor As String, ByVal fldCodeMoshtari As String) As String
        Dim cls As New Class1
        Dim cnStrshahrak As String
        Dim sqlQuery As String
        cnStrshahrak = TokenConnection(fldCodeMoshtari)
        If cnStrshahrak <> "No Result" Then
            Try

                If isHasToken(fldTokenId, fldCodeMoshtari) = True Then

                    ' The N prefix makes the visitor name a Unicode literal, so names in non-Latin
                    ' scripts are stored intact.
                    sqlQuery = "Insert Into zomorodo_majidfenlera.tblSettingMovaghat (fldTokenId, fldNameVisitor, fldVaziat, fldSharh) 
                Values ('" & SafeSql(fldTokenId) & "',N'" & SafeSql(fldNameVisitor) & "', 0 ,'')"
                    cls.gAp(sqlQuery, cnStrshahrak)
                    setOutput("Ok")

                Else
                    setOutput("Is Exist")
                    Return Nothing
                End If
            Catch ex As Exception

            End Try

        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Same flow as TokenSave, but version, version number and date are also stored, and values are
    ''' bound as SqlCommand parameters rather than concatenated. When the token already exists, the
    ''' version columns are updated only if both version and date are non-empty. Otherwise nothing
    ''' is written and no output is produced.
    ''' </summary>
    <WebMethod()>
    Public Function TokenSave2(ByVal fldTokenId As String, ByVal fldNameVisitor As String, ByVal fldCodeMoshtari As String, ByVal fldVersion As String, ByVal fldVersionNumber As String, ByVal fldDate As String) As String
        Dim cls As New Class1
        Dim cnStrshahrak As String
        Dim sqlQuery As String
        cnStrshahrak = TokenConnection(fldCodeMoshtari)
        If cnStrshahrak <> "No Result" Then
            Try

                If isHasToken(fldTokenId, fldCodeMoshtari) = True Then

                    sqlQuery = "Insert Into zomorodo_majidfenlera.tblSettingMovaghat (fldTokenId, fldNameVisitor, fldVaziat, fldSharh,fldVersion,fldVersionNumber,fldDate) 
                Values (@fldTokenId, @fldNameVisitor, 0 ,'', @fldVersion, @fldVersionNumber, @fldDate)"
                    Using sqlConn As New SqlConnection(cnStrshahrak)
                        Using command As New SqlCommand(sqlQuery, sqlConn)
                            ' SqlClient treats a parameter whose value is Nothing as not supplied.
                            ' Each Nothing argument is therefore replaced with an empty string
                            ' before binding.
                            command.Parameters.AddWithValue("@fldTokenId", If(fldTokenId, String.Empty))
                            command.Parameters.AddWithValue("@fldNameVisitor", If(fldNameVisitor, String.Empty))
                            command.Parameters.AddWithValue("@fldVersion", If(fldVersion, String.Empty))
                            command.Parameters.AddWithValue("@fldVersionNumber", If(fldVersionNumber, String.Empty))
                            command.Parameters.AddWithValue("@fldDate", If(fldDate, String.Empty))
                            sqlConn.Open()
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    setOutput("Ok")

                Else
                    ' VB string comparison treats Nothing as "", so a Nothing version or date
                    ' counts as empty. For example, fldVersion "2.1" with fldDate "" skips the
                    ' update, produces no output and returns Nothing.
                    If fldVersion <> "" And fldDate <> "" Then
                        sqlQuery = "Update zomorodo_majidfenlera.tblSettingMovaghat 
                    Set fldVersion= @fldVersion
                       ,fldVersionNumber= @fldVersionNumber 
                       ,fldDate= @fldDate
                      where fldTokenId= @fldTokenId "
                        Using sqlConn As New SqlConnection(cnStrshahrak)
                            Using command As New SqlCommand(sqlQuery, sqlConn)
                                command.Parameters.AddWithValue("@fldVersion", If(fldVersion, String.Empty))
                                command.Parameters.AddWithValue("@fldVersionNumber", If(fldVersionNumber, String.Empty))
                                command.Parameters.AddWithValue("@fldDate", If(fldDate, String.Empty))
                                command.Parameters.AddWithValue("@fldTokenId", If(fldTokenId, String.Empty))
                                sqlConn.Open()
                                command.ExecuteNonQuery()
                            End Using
                        End Using
                        ' "Is Exist" is reported only after the update has run. An existing token
                        ' without both version and date gets no output at all.
                        setOutput("Is Exist")
                    End If

                    Return Nothing
                End If
            Catch ex As Exception

            End Try

        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks up the trimmed customer code in tblcodenarmafzar using classAlmas with no explicit
    ''' connection. It returns "Parsik" when fldParsik in the first row equals "ok" exactly,
    ''' case-sensitively. Any other value gives "Zomorod", and an unknown code gives an empty
    ''' string.
    ''' </summary>
    Public Function CheckSoftwareMode(ByVal CodeMoshtari As String) As String
        Dim result As String = ""
        Dim cls As New classAlmas
        Dim dt As New DataTable


        dt.Clear()
        dt = cls.GDtTB("select * from tblcodenarmafzar where fldcodenarmafzar = '" & SafeSql(Trim(CodeMoshtari)) & "'")
        If dt.Rows.Count > 0 Then
            If dt.Rows(0)("fldParsik").ToString = "ok" Then
                result = "Parsik"
            Else
                result = "Zomorod"
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same insert logic as TokenSave, but the output is prefixed with the software mode. Examples
    ''' are "Parsik-Ok" and "Zomorod-Is Exist", while an unknown mode produces "-Ok". The "No
    ''' Result" output carries no prefix.
    ''' </summary>
    <WebMethod()>
    Public Function TokenSave3(ByVal fldTokenId As String, ByVal fldNameVisitor As String, ByVal fldCodeMoshtari As String) As String
        Dim cls As New Class1
        Dim cnStrshahrak As String
        Dim sqlQuery As String
        ' The mode is computed before the connection check, so this lookup runs even when the
        ' customer database later turns out to be unresolvable.
        Dim sMode As String = CheckSoftwareMode(fldCodeMoshtari)

        cnStrshahrak = TokenConnection(fldCodeMoshtari)
        If cnStrshahrak <> "No Result" Then
            Try

                If isHasToken(fldTokenId, fldCodeMoshtari) = True Then

                    sqlQuery = "Insert Into zomorodo_majidfenlera.tblSettingMovaghat (fldTokenId, fldNameVisitor, fldVaziat, fldSharh) 
                Values ('" & SafeSql(fldTokenId) & "',N'" & SafeSql(fldNameVisitor) & "', 0 ,'')"
                    cls.gAp(sqlQuery, cnStrshahrak)
                    setOutput(sMode & "-" & "Ok")

                Else
                    setOutput(sMode & "-" & "Is Exist")
                    Return Nothing
                End If
            Catch ex As Exception

            End Try

        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Resolves the customer database from the token itself, via a TblMain lookup by FldImei, then
    ''' reads the token's tblSettingMovaghat row. JSON of the result table is output only when
    ''' fldVaziat in the first row is 1. Any other status gives "No Active". A missing settings row
    ''' gives "No Result", while an unregistered token gives "No Active".
    ''' </summary>
    <WebMethod()>
    Public Function GetVaziat(ByVal fldTokenId As String) As String
        Dim cls As New Class1
        Dim dt As DataTable
        Dim cnStrshahrak As String
        Dim sqlQuery As String = ""

        cnStrshahrak = Connection(fldTokenId)
        If cnStrshahrak <> "No Result" Then
            sqlQuery = "Select * from Zomorodo_majidfenlera.tblSettingMovaghat where fldTokenId='" & SafeSql(fldTokenId) & "'"
            dt = cls.GDtTB(sqlQuery, cnStrshahrak)
            Dim sd As New DatatableToJson
            If dt.Rows.Count > 0 Then
                Dim odj As Integer = CInt(dt.Rows(0)("fldVaziat").ToString)
                If odj = 1 Then
                    setOutput(sd.ConvertDataTableToJSON(dt))
                Else
                    setOutput("No Active")
                End If


            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Active")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Detaches a device token from a customer by replacing it with a new sequential numeric code.
    ''' First it confirms the central TblMain row for this customer and token. It then computes the
    ''' next code, rewrites the customer's TblSetting row and the central TblMain row to that code,
    ''' and deletes the token's tblSettingMovaghat row. It returns True and sets IsTrue only after
    ''' all of these steps.
    ''' </summary>
    Public Function DisableTokenVisitor(ByVal CodeMoshtari As String, ByVal TokenId As String) As Boolean

        Dim clsalmas = New Class1
        Dim myDt As DataTable
        ' The shared flag is reset first. A rejected or failed call therefore leaves IsTrue False
        ' for any caller that reads it afterwards.
        IsTrue = False
        Dim cn As String
        Dim cnStrshahrak As String
        ' New String(4) {} allocates five slots, indices 0 to 4. The format string uses only the
        ' first four.
        Dim Connections() As String = New String(4) {}
        Connections(0) = MyIp


        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"


        ' Builds the connection string for the central database that holds TblMain. MyIp supplies
        ' the server.
        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQueryTarh As String = "Select  * From TblMain Where fldCodeMoshtari = '" & SafeSql(CodeMoshtari) & "' and fldImei='" & SafeSql(TokenId) & "'"
        myDt = clsalmas.GDtTB(sqlQueryTarh, cn)

        If myDt.Rows.Count > 0 Then
            Try
                cnStrshahrak = TokenConnection(CodeMoshtari)
                Dim sqlQuery2 As String
                Dim cd As Long
                ' Only FldImei values made entirely of digits and shorter than seven characters
                ' count toward the maximum. Casting to BIGINT compares them as numbers, so 345
                ' beats 99. For example, values 12, 345, abc and 1234567 give a maximum of 345,
                ' and the new code becomes 346.
                sqlQuery2 = "SELECT MAX(CAST(FldImei AS BIGINT)) AS MaxValue FROM  TblMain WHERE  (ISNUMERIC(FldImei) = 1) AND (FldImei NOT LIKE '%[^0-9]%') AND (LEN(FldImei) < 7) AND (FldImei NOT LIKE '%o%')"
                ' MAX yields NULL when no value qualifies, which the IsDBNull check catches. cd
                ' then stays at its default of 0 and the first assigned code is 1.
                If Not IsDBNull(clsalmas.SingleSelect(sqlQuery2, cn)) Then
                    cd = clsalmas.SingleSelect(sqlQuery2, cn)
                End If
                cd = cd + 1
                sqlQuery2 = "Select  FldId  From TblSetting Where  FldImei='" & SafeSql(TokenId) & "'"
                ' The row is located in the customer database by the old token. The update below
                ' targets that FldId.
                Dim fldId As Long = clsalmas.SingleSelect(sqlQuery2, cnStrshahrak)
                Dim d1 As String = CStr(cd)
                ' The visitor title is a fixed prefix followed by the new number. For example, cd
                ' 346 gives the prefix followed by 346.
                Dim TitleVisitor As String = "ویزیتور" & cd
                ' FldImei receives the number unquoted, while FldC_Visitor receives the same
                ' number as text. The two columns therefore hold matching codes.
                Dim sqlM = "update TblSetting set FldImei=" & cd & ", FldC_Visitor='" & d1 & "', FldN_Visitor='" & TitleVisitor & "' Where  FldId='" & fldId & "'"
                clsalmas.gAp(sqlM, cnStrshahrak)
                ' Moves the central TblMain record from the token to the new code. The
                ' customer-side and central records now refer to the same number.
                sqlQuery2 = "Update TblMain Set fldImei='" & cd & "' Where  fldImei='" & SafeSql(TokenId) & "' and fldCodeMoshtari = '" & SafeSql(CodeMoshtari) & "'"
                clsalmas.gAp(sqlQuery2, cn)
                Dim sql As String = "select * from zomorodo_majidfenlera.tblSettingMovaghat where fldTokenId='" & SafeSql(TokenId) & "'"
                Dim dtTokenId As New DataTable
                dtTokenId = clsalmas.GDtTB(sql, cnStrshahrak)
                If dtTokenId.Rows.Count > 0 Then
                    ' Only the first matching row is deleted, identified by its Id.
                    Dim IdToken = CLng(dtTokenId.Rows(0)("Id"))
                    Dim sqlDElete As String = "delete zomorodo_majidfenlera.tblSettingMovaghat where Id=" & IdToken & ""
                    clsalmas.gAp(sqlDElete, cnStrshahrak)
                End If
                IsTrue = True
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If



    End Function

    ''' <summary>
    ''' Rewrites a local "Data Source=." in the customer connection string to a fixed remote server
    ''' and port. It then runs DisableTokenVisitor, and only if that returns True does it set
    ''' fldVaziat to 0 for the token. There is no As clause, so the Boolean results are returned as
    ''' Object.
    ''' </summary>
    <WebMethod()>
    Public Function DisbaleVisitor(ByVal CodeMoshtari As String, ByVal TokenId As String)
        Dim cls As New Class1
        Dim sqlQuery As String
        sqlQuery = "update zomorodo_majidfenlera.tblSettingMovaghat set fldVaziat=0 where fldTokenId='" & SafeSql(TokenId) & "'"
        ' The "No Result" check on the next line still works after the Replace, because that
        ' sentinel does not contain "Data Source=.".
        Dim cnStr As String = TokenConnection(CodeMoshtari).Replace("Data Source=.", "Data Source=sqlhost.example,53021")
        If cnStr <> "No Result" Then
            Try
                If DisableTokenVisitor(CodeMoshtari, TokenId) = True Then
                    cls.gAp(sqlQuery, cnStr)
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks up the customer code registered for a device id in the central TblMain. The answer
    ''' goes to the caller through setOutput, and the function's own DataTable return value is
    ''' Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function GetCodeMoshtari(ByVal imei As String) As DataTable

        Dim mysql As String
        Dim cls As New Class1
        Dim cn As String
        Dim Connections() As String = New String(4) {}

        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"

        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))

        mysql = "Select fldCodeMoshtari From TblMain where FldImei='" & SafeSql(imei) & "'"
        Dim fldCodeMoshtari As String = cls.SingleSelect(mysql, cn)

        If Not fldCodeMoshtari Is Nothing Then
            setOutput(fldCodeMoshtari)
        Else
            setOutput("No Result")
        End If


    End Function

    ''' <summary>
    ''' The device lookup acts only as a gate. Any device registered in TblMain receives every
    ''' TblVideoLink row with fldVaziat 1, regardless of which customer it belongs to. Len of
    ''' Nothing is 0, so an unknown device gets "No Result".
    ''' </summary>
    <WebMethod()>
    Public Function GetVideoAmoozesh(ByVal imei As String) As DataTable

        Dim mysql As String
        Dim cls As New Class1
        Dim cn As String
        Dim Connections() As String = New String(4) {}

        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"

        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))

        mysql = "Select fldCodeMoshtari From TblMain where FldImei='" & SafeSql(imei) & "'"
        Dim fldCodeMoshtari As String = cls.SingleSelect(mysql, cn)

        If Len(fldCodeMoshtari) > 0 Then
            mysql = "Select * From TblVideoLink where fldVaziat=1"
            Dim dt As DataTable = cls.GDtTB(mysql, cn)

            Dim cjson As New DatatableToJson
            If dt.Rows.Count > 0 Then
                setOutput(cjson.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If


    End Function


    <WebMethod()>
    Public Function ShowAshkhasForTour(CodeMoshtari As String, CodeGroup As String, CodeTafzili As String) As String
        Dim cls As New Class1
        Dim dt As New DataTable

        Dim sqlConn As New SqlConnection
        Dim command As New SqlCommand
        Dim readDr As SqlDataReader
        Dim cnStrshahrak As String


        Dim sqlQuery As String = ""

        cnStrshahrak = ConnectionByCodeMoshtari(CodeMoshtari)
        Try
            If cnStrshahrak <> "No Result" Then
                sqlConn.ConnectionString = cnStrshahrak
                command.Connection = sqlConn
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@CodeGroup", CodeGroup)
                command.Parameters.AddWithValue("@CodeTafzili", CodeTafzili)
                command.CommandTimeout = 240
                command.CommandText = "zOnlineShowAshkhasForTour"
                sqlConn.Open()
                readDr = command.ExecuteReader()
                ' DataTable.Load consumes the whole reader, so closing the connection afterwards
                ' does not lose rows.
                dt.Load(readDr)
                sqlConn.Close()
                Dim cjson As New DatatableToJson
                Return cjson.ConvertDataTableToJSON(dt)

            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "Error :" + ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Finds the TblMain row whose FldImei matches the argument and builds that customer's
    ''' connection string from its FldAddress column. FldAddress holds server, database, user and
    ''' password joined by "]". For example, A]B]C]D gives Data Source=A, Initial Catalog=B, User
    ''' ID=C and Password=D. The pool size here is 500, while the customer-code variants use 200.
    ''' </summary>
    Public Function Connection(ByVal Imei As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}

        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"




        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQueryTarh As String = "Select * From TblMain Where FldImei = '" & SafeSql(Imei) & "'"
        myDt = clsalmas.GDtTB(sqlQueryTarh, cn)

        If myDt.Rows.Count > 0 Then
            ' A lone "]" in a .NET regular expression matches the literal character, so this
            ' splits on each "]". Pieces beyond the fourth are ignored, and only the first
            ' matching row is used.
            Connections = System.Text.RegularExpressions.Regex.Split(myDt.Rows(0)("FldAddress"), "]")
            cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
            cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
            Return cn
        Else
            Return "No Result"
        End If
    End Function
    ''' <summary>
    ''' Same construction as Connection, but keyed by customer code. A null or blank code returns
    ''' "No Result" before any query runs.
    ''' </summary>
    Public Function ConnectionByCodeMoshtari(ByVal CodeMoshtari As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}
        If String.IsNullOrWhiteSpace(CodeMoshtari) Then
            Return "No Result"
        End If
        Connections(0) = MyIp

        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"
        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQuery As String = "Select * From TblMain Where fldCodeMoshtari = '" & SafeSql(CodeMoshtari) & "'"
        myDt = clsalmas.GDtTB(sqlQuery, cn)

        If myDt.Rows.Count > 0 Then

            Connections = System.Text.RegularExpressions.Regex.Split(myDt.Rows(0)("FldAddress"), "]")
            cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
            cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
            Return cn
        Else
            Return "No Result"
        End If
    End Function

    ''' <summary>
    ''' Same lookup as ConnectionByCodeMoshtari, but the built connection string is encrypted with
    ''' EncryptionDecryption.encrypt and passed through setOutput. A blank code, however, comes back
    ''' as the return value "No Result" instead of through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function ConnectionByCodeMoshtari2(ByVal CodeMoshtari As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}
        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"
        If String.IsNullOrWhiteSpace(CodeMoshtari) Then
            Return "No Result"
        End If
        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQuery As String = "Select * From TblMain Where fldCodeMoshtari = '" & SafeSql(CodeMoshtari) & "'"
        myDt = clsalmas.GDtTB(sqlQuery, cn)
        If myDt.Rows.Count > 0 Then
            Connections = System.Text.RegularExpressions.Regex.Split(myDt.Rows(0)("FldAddress"), "]")
            cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
            cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
            setOutput(EncryptionDecryption.encrypt(cn))
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Outputs every distinct name and customer code pair from TblMain as JSON, or "No Result" when
    ''' the table is empty.
    ''' </summary>
    <WebMethod()>
    Public Function GetAllUsers() As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}

        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"


        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQueryTarh As String = "SELECT DISTINCT fldName, fldCodeMoshtari FROM TblMain "
        myDt = clsalmas.GDtTB(sqlQueryTarh, cn)
        Dim cjson As New DatatableToJson
        If myDt.Rows.Count > 0 Then
            setOutput(cjson.ConvertDataTableToJSON(myDt))
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same output shape as GetAllUsers, restricted to one exact customer code.
    ''' </summary>
    <WebMethod()>
    Public Function GetUserByShomareMoshtari(ByVal shomareMoshtari As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}

        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"


        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQueryTarh As String = "SELECT DISTINCT fldName, fldCodeMoshtari FROM TblMain where fldCodeMoshtari='" & SafeSql(shomareMoshtari) & "'"
        myDt = clsalmas.GDtTB(sqlQueryTarh, cn)
        Dim cjson As New DatatableToJson
        If myDt.Rows.Count > 0 Then
            setOutput(cjson.ConvertDataTableToJSON(myDt))
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Matches names by substring with LIKE. SafeSql leaves % and _ untouched, so they act as
    ''' wildcards: "a_b" also matches "axb", and an empty name matches every row.
    ''' </summary>
    <WebMethod()>
    Public Function GetUserByName(ByVal name As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}

        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"


        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQueryTarh As String = "SELECT DISTINCT fldName, fldCodeMoshtari FROM TblMain where fldName like N'%" & SafeSql(name) & "%'"
        myDt = clsalmas.GDtTB(sqlQueryTarh, cn)
        Dim cjson As New DatatableToJson
        If myDt.Rows.Count > 0 Then
            setOutput(cjson.ConvertDataTableToJSON(myDt))
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same lookup as ConnectionByCodeMoshtari2, but the encrypted connection string is returned
    ''' directly instead of through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function ConnectionByCodeMoshtari3(ByVal CodeMoshtari As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}
        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"
        If String.IsNullOrWhiteSpace(CodeMoshtari) Then
            Return "No Result"
        End If


        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQuery As String = "Select * From TblMain Where fldCodeMoshtari = '" & SafeSql(CodeMoshtari) & "'"
        myDt = clsalmas.GDtTB(sqlQuery, cn)

        If myDt.Rows.Count > 0 Then

            Connections = System.Text.RegularExpressions.Regex.Split(myDt.Rows(0)("FldAddress"), "]")
            cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
            cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
            Return EncryptionDecryption.encrypt(cn)
        Else
            Return "No Result"
        End If
    End Function
    ''' <summary>
    ''' Same as ConnectionByCodeMoshtari3, but the customer row is read from TblMainTtac instead of
    ''' TblMain.
    ''' </summary>
    <WebMethod()>
    Public Function ConnectionByCodeMoshtariForTtac(ByVal CodeMoshtari As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}
        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"
        If String.IsNullOrWhiteSpace(CodeMoshtari) Then
            Return "No Result"
        End If


        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQuery As String = "Select * From TblMainTtac Where fldCodeMoshtari = '" & SafeSql(CodeMoshtari) & "'"
        myDt = clsalmas.GDtTB(sqlQuery, cn)

        If myDt.Rows.Count > 0 Then

            Connections = System.Text.RegularExpressions.Regex.Split(myDt.Rows(0)("FldAddress"), "]")
            cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
            cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
            Return EncryptionDecryption.encrypt(cn)
        Else
            Return "No Result"
        End If
    End Function


    ''' <summary>
    ''' Outputs every TblVersion row whose FldType equals the given type, as JSON, or "No Result"
    ''' when none match.
    ''' </summary>
    <WebMethod()>
    Public Function Version(ByVal Imei As String, ByVal Type As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}

        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"




        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=200;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Dim sqlQueryTarh As String = "Select * From TblVersion where FldType='" & SafeSql(Type) & "'"
        myDt = clsalmas.GDtTB(sqlQueryTarh, cn)
        Dim cjson As New DatatableToJson
        If myDt.Rows.Count > 0 Then
            setOutput(cjson.ConvertDataTableToJSON(myDt))
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies the rows of zomorodo_user.TblMainFTP into a new table named "dtFtp" with four fixed
    ''' columns. A DataTable returned from a web method needs a TableName to be XML-serialized, and
    ''' the copy also gives it a known schema. On an exception, "No Result" goes to setOutput and
    ''' the function returns Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function GetFTP() As DataTable
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}
        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"
        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Try
            Dim dt As New DataTable("dtFtp")

            dt.Columns.Add("Id", Type.GetType("System.Int64"))
            dt.Columns.Add("fldAddressFtp", Type.GetType("System.String"))
            dt.Columns.Add("fldUser", Type.GetType("System.String"))
            dt.Columns.Add("fldPass", Type.GetType("System.String"))

            Dim sqlQuery As String = "SELECT         Id, fldAddressFtp, fldUser, fldPass FROM            zomorodo_user.TblMainFTP"
            myDt = clsalmas.GDtTB(sqlQuery, cn)
            If myDt.Rows.Count > 0 Then
                ' Each source row is copied column by column. An empty result still returns the
                ' empty, named table rather than Nothing.
                For IR As Integer = 0 To myDt.Rows.Count - 1
                    Dim dr As DataRow = dt.NewRow
                    dr("Id") = myDt.Rows(IR)("Id")
                    dr("fldAddressFtp") = myDt.Rows(IR)("fldAddressFtp")
                    dr("fldUser") = myDt.Rows(IR)("fldUser")
                    dr("fldPass") = myDt.Rows(IR)("fldPass")
                    dt.Rows.Add(dr)
                Next
            End If



            Return dt
        Catch ex As Exception
            setOutput("No Result")
        End Try
    End Function

    ''' <summary>
    ''' Returns tblFtpPic rows for one customer code and type as JSON. If nothing matches it returns
    ''' "No Result", and any exception returns "Error".
    ''' </summary>
    <WebMethod()>
    Public Function GetPicFTP(ByVal CodeMoshtari As String, Type As String) As String
        Dim clsalmas = New Class1
        Dim myDt As DataTable
        Dim cn As String
        Dim Connections() As String = New String(4) {}
        Connections(0) = MyIp
        Connections(1) = "zomorodo_online"
        Connections(2) = "fenlera"
        Connections(3) = "<password>"
        cn = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        cn = String.Format(cn, Connections(0), Connections(1), Connections(2), Connections(3))
        Try
            Dim sqlQuery As String = "SELECT     Id, fldFtpAddress, fldCodeMoshtari, fldUsername, fldPassword, fldLink,fldType FROM  tblFtpPic where fldCodeMoshtari = '" & SafeSql(CodeMoshtari) & "' and fldType='" & SafeSql(Type) & "' "
            myDt = clsalmas.GDtTB(sqlQuery, cn)
            Dim cjson As New DatatableToJson
            If myDt.Rows.Count > 0 Then
                Return cjson.ConvertDataTableToJSON(myDt)
            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "Error"
        End Try
    End Function
End Class
