Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.Web.Script.Serialization
Imports System.Web.Configuration
Imports System.Drawing
Imports System.Data.SqlClient
Imports CalvoNia
Imports System.Net.Mail
Imports System.Text
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions


Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Provides web methods for a shop app and for distribution drivers, each reading or writing in
    ''' a per-customer database. Shop methods get their connection from ConnectionShop(CodeShop).
    ''' Distribution methods look up a row in the central TblMainTozie table and build a connection
    ''' string from its FldAddress, split on "]" into server, catalog, user and password. Driver
    ''' registration runs in order: SaveTozieTokenConnection claims a free central row, then
    ''' SaveSettingTozieToken or SaveSettingTozieToken2 claims a free tblSettingTozie row in the
    ''' customer database. IsTrue is the state they share: each step first resets it to False and
    ''' sets it only on success, and GetTozieTokenData reads IsTrue, not their return values.
    ''' </summary>
    Public IsTrue As Boolean
    'اطلاعات تفصیلی کاربر
    Function SaveShopInfoUser(JsonDt As String, CodeShop As String) As String
        ' JsonDt must be a JSON array of objects. JavaScriptSerializer turns it into a collection
        ' whose Count bounds the loop, and each element becomes one tblShopUser row.
        Dim Cls As New Class1
        Dim ConStr = ConnectionShop(CodeShop)
        If ConStr <> "No Result" Then
            Try
                Dim dataAf As Object
                Dim objscript As New JavaScriptSerializer
                dataAf = objscript.Deserialize(Of Object)(JsonDt)
                Dim kk1 As Integer = 0
                Dim strQuery As String
                Do While kk1 < CType(dataAf, ICollection).Count
                    ' Each value is converted to text, its single quotes are doubled, and it is
                    ' written as an N'' Unicode literal; for example, O'Neil becomes N'O''Neil'.
                    ' Each row is a separate gAp call, so rows inserted before a failing element
                    ' stay in the table.
                    strQuery = "Insert Into tblShopUser " &
                                         "(FldCodeTafzili," &
                                         "FldSharheTafzili," &
                                         "FldVisitor," &
                                         "FldTell," &
                                         "FldAddress) " &
                                         "Values (N'" &
                                         Replace(CStr(dataAf(kk1)("FldCodeTafzili")), "'", "''") & "',N'" &
                                         Replace(CStr(dataAf(kk1)("FldSharheTafzili")), "'", "''") & "',N'" &
                                         Replace(CStr(dataAf(kk1)("FldVisitor")), "'", "''") & "',N'" &
                                         Replace(CStr(dataAf(kk1)("FldTell")), "'", "''") & "',N'" &
                                         Replace(CStr(dataAf(kk1)("FldAddress")), "'", "''") & "')"
                    Cls.gAp(strQuery, ConStr)
                    kk1 += 1
                Loop
            Catch ex As Exception
                setOutput("No Result")
            End Try
            setOutput("Ok")
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs the caller's SQL text as given against the shop database and answers "Ok". If gAp
    ''' throws, the exception is swallowed and setOutput is not called.
    ''' </summary>
    <WebMethod()>
    Function SaveShopData(StrQuery As String, CodeShop As String) As String
        Dim Cls As New Class1
        Dim ConStr = ConnectionShop(CodeShop)
        Try
            If ConStr <> "No Result" Then
                Cls.gAp(StrQuery, ConStr)
                setOutput("Ok")
            Else
                setOutput("No Result")
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs the caller's query text on the shop database and returns its rows as JSON, or "No
    ''' Result" when there are none.
    ''' </summary>
    <WebMethod()>
    Function GetAndroidShop(Query As String, CodeShop As String) As String
        Dim Dt As DataTable
        Dim ConStr = ConnectionShop(CodeShop)
        Dim Cls As New Class1
        If ConStr <> "No Result" Then
            Dt = Cls.GDtTB(Query, ConStr)
            Dim dtj As New CalvoNia.DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(dtj.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only the nine known TblName keys map to fixed SELECT statements. Any other key leaves
    ''' Selstrquery empty and gives "No Result" without running a query.
    ''' </summary>
    <WebMethod()>
    Function GetShopData(TblName As String, CodeShop As String) As String
        Dim Cls As New Class1
        Dim Selstrquery As String = ""
        Dim ConStr = ConnectionShop(CodeShop)
        If ConStr <> "No Result" Then
            Select Case TblName
                Case "TblSlider"
                    Selstrquery = "Select * from TblShopSlider "
                Case "TblUser"
                    Selstrquery = "Select * from TblShopUser "
                Case "TblGroupKala"
                    ' Groups are sorted by fldGroupId converted to text, so 10 comes before 2.
                    Selstrquery = "Select fldGroupId,fldGroupName From tblGroupKala ORDER BY CONVERT(varchar, fldGroupId)"
                Case "TblColor"
                    Selstrquery = "Select * from TblShopColor "
                Case "TblKhasise"
                    Selstrquery = "Select * from tblShopKhasise "
                Case "TblKhasiseKala"
                    Selstrquery = "Select * from tblShopKhasiseKala "
                Case "TblPicKala"
                    Selstrquery = "Select * from tblShopPicKala "
                Case "TblState"
                    Selstrquery = "Select * from tblShopState "
                Case "TblCity"
                    Selstrquery = "Select * from tblShopCity "
            End Select
            If Selstrquery <> "" Then
                Dim Dt As DataTable
                Dt = Cls.GDtTB(Selstrquery, ConStr)
                Dim dtj As New CalvoNia.DatatableToJson
                If Dt.Rows.Count > 0 Then
                    setOutput(dtj.ConvertDataTableToJSON(Dt))
                Else
                    setOutput("No Result")
                End If
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Sends a verification code by SMS using the user, password and sender number from the first
    ''' TblShopSmsServer row. On success the code itself is returned, so the client compares it with
    ''' what the user types.
    ''' </summary>
    <WebMethod()>
    Function ShopSendSms(ToNumber As String, CodeShop As String) As String
        Dim Cls As New Class1
        Dim objuser As New SendSmsService.Send
        Dim Selstrquery As String = ""
        Dim ConStr = ConnectionShop(CodeShop)
        If ConStr <> "No Result" Then
            Selstrquery = "Select top(1) * from TblShopSmsServer "
            If Selstrquery <> "" Then
                Dim Dt As DataTable
                Dt = Cls.GDtTB(Selstrquery, ConStr)
                If Dt.Rows.Count > 0 Then
                    Dim NameShop As String = GetCompanyNameShop(CodeShop)
                    Dim User = Dt.Rows(0)("fldUsername")
                    Dim Pass = Dt.Rows(0)("fldPassword")
                    Dim number = Dt.Rows(0)("fldNumberSender")
                    ' GetRandom is called with 10000 and 999999, and the result goes into the
                    ' message text together with the shop name from GetCompanyNameShop.
                    Dim MskRndm = Cls.GetRandom(10000, 999999)
                    Dim MessageTxt = " کد فعالسازی شما " + CStr(MskRndm) + " می باشد. " + "فروشگاه " + NameShop + ""
                    Dim Result() As String = objuser.SendSimpleSMS(User, Pass, New String() {ToNumber}, number, MessageTxt, True)
                    ' The first element of the send result is read as a number, and a value above
                    ' 100 counts as sent. For example, "2345678" returns the code and "11" gives
                    ' "NOT OK".
                    If Convert.ToInt64(Result(0)) > 100 Then
                        setOutput(CStr(MskRndm))
                    Else
                        setOutput("NOT OK")
                    End If
                Else
                    setOutput("No Result")
                End If
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Maps a short name to a stored procedure. Only "ListKala" is known and runs
    ''' ShowListMojoodieAnbarShop; any other name gives "No Result".
    ''' </summary>
    <WebMethod()>
    Function GetStoredShop(NameStored As String, CodeShop As String) As String
        Dim Cls As New Class1
        Dim Dt As New DataTable
        Dim DtLog As New DataTable
        Dim Selstrquery As String = ""
        Dim ConStr = ConnectionShop(CodeShop)
        If ConStr <> "No Result" Then
            Dim con As New SqlConnection()
            Dim cmd As New SqlCommand()
            Dim c4 As SqlDataReader
            con.ConnectionString = ConStr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            Select Case NameStored
                Case "ListKala"
                    Selstrquery = "ShowListMojoodieAnbarShop"
            End Select
            If Selstrquery <> "" Then
                cmd.CommandTimeout = 240
                cmd.CommandText = Selstrquery
                con.Open()
                c4 = cmd.ExecuteReader()
                Dim Dt2 As New DataTable
                Dt2.Load(c4)
                con.Close()
                Dim dtj As New CalvoNia.DatatableToJson
                If Dt2.Rows.Count > 0 Then
                    setOutput(dtj.ConvertDataTableToJSON(Dt2))
                Else
                    setOutput("No Result")
                End If
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reports a driver's registration status. The Imei both selects the customer database through
    ''' TozieTokenConnection2 and matches fldTokenId in tblSettingMovaghatTozie.
    ''' </summary>
    <WebMethod()>
    Function GetVaziatTozie(Imei As String) As String
        Dim Dt As DataTable
        Dim Cls As New Class1
        Dim Selstrquery As String
        Dim Conection = TozieTokenConnection2(Imei)
        If Conection <> "No Result" Then
            Selstrquery = "Select * from cyvirioo_majidfenlera.tblSettingMovaghatTozie where fldTokenId='" + Replace(Imei, "'", "''") + "'"
            Dt = Cls.GDtTB(Selstrquery, Conection)
            Dim dtj As New CalvoNia.DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(dtj.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Finds the customer database for a device. It reads the first TblMainTozie row whose fldImei
    ''' matches, using a fixed central connection built from MyIp.
    ''' </summary>
    Function TozieTokenConnection2(fldImei As String) As String
        Dim cls As New Class1
        Dim Dt As DataTable
        Dim StrQuery As String
        Dim Pass = New String(4) {}
        Pass(0) = MyIp

        Pass(1) = "cyvirioo_online"
        Pass(2) = "fenlera"
        Pass(3) = "YOUR_DB_PASSWORD"
        Dim Conection As String = "Data Source={0};Initial Catalog={1};Persist Security Info=True;" &
                                  "User ID={2};Password={3};Max Pool Size=500;"
        Conection = String.Format(Conection, Pass(0), Pass(1), Pass(2), Pass(3))
        StrQuery = "Select top(1) * From TblMainTozie Where fldImei = '" + Replace(fldImei, "'", "''") + "'"
        Dt = cls.GDtTB(StrQuery, Conection)
        If Dt.Rows.Count > 0 Then
            ' FldAddress must hold at least four "]"-separated parts, used in order as server,
            ' catalog, user and password. For example, s]c]u]x gives Data Source=s;Initial
            ' Catalog=c;User ID=u;Password=x. Extra parts are ignored, and fewer than four make
            ' the indexing throw.
            Dim Result() As String = System.Text.RegularExpressions.Regex.Split(Dt.Rows(0)("FldAddress"), "]")
            Conection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;" &
                        "User ID={2};Password={3};Max Pool Size=500;"
            Conection = String.Format(Conection, Result(0), Result(1), Result(2), Result(3))
            Return Conection
        Else
            Return "No Result"
        End If
    End Function

    ''' <summary>
    ''' Same lookup as TozieTokenConnection2, keyed by customer code instead of device, so callers
    ''' that know only the customer code can reach the customer database.
    ''' </summary>
    Function TozieTokenConnection(fldCodeMoshtari As String) As String
        Dim cls As New Class1
        Dim Dt As DataTable
        Dim StrQuery As String
        Dim Pass = New String(4) {}
        Pass(0) = MyIp

        Pass(1) = "cyvirioo_online"
        Pass(2) = "fenlera"
        Pass(3) = "YOUR_DB_PASSWORD"
        Dim Conection As String = "Data Source={0};Initial Catalog={1};Persist Security Info=True;" &
                                  "User ID={2};Password={3};Max Pool Size=500;"
        Conection = String.Format(Conection, Pass(0), Pass(1), Pass(2), Pass(3))
        StrQuery = "Select top(1) * From TblMainTozie Where fldCodeMoshtari = '" + Replace(fldCodeMoshtari, "'", "''") + "'"
        Dt = cls.GDtTB(StrQuery, Conection)
        If Dt.Rows.Count > 0 Then
            Dim Result() As String = System.Text.RegularExpressions.Regex.Split(Dt.Rows(0)("FldAddress"), "]")
            Conection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;" &
                        "User ID={2};Password={3};Max Pool Size=500;"
            Conection = String.Format(Conection, Result(0), Result(1), Result(2), Result(3))
            Return Conection
        Else
            Return "No Result"
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the customer database is reachable and has no tblSettingMovaghatTozie
    ''' row for the token. An existing row or a missing connection both give False.
    ''' </summary>
    Private Function isHasTokenTozie(fldTokenId As String, fldCodeMoshtari As String) As Boolean
        Dim Cls As New Class1
        Dim Dt As DataTable
        Dim Selstrquery As String
        Dim Conection = TozieTokenConnection(fldCodeMoshtari)
        Selstrquery = "select * from cyvirioo_majidfenlera.tblSettingMovaghatTozie where fldTokenId='" + Replace(fldTokenId, "'", "''") + "'"
        If Conection <> "No Result" Then
            Dt = Cls.GDtTB(Selstrquery, Conection)
            Dim dtj As New CalvoNia.DatatableToJson
            If Dt.Rows.Count = 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Records a pending driver request with fldVaziat 0 and the push token, unless the Imei is
    ''' already recorded, in which case it answers "Is Exist". SaveSettingTozieToken later sets
    ''' fldVaziat to 1.
    ''' </summary>
    <WebMethod()>
    Public Function TozieSave(fldImei As String, fldNameRanande As String, fldCodeMoshtari As String, Token As String) As String
        Dim Cls As New Class1
        Dim Query As String
        Dim Conection = TozieTokenConnection(fldCodeMoshtari)
        If Conection <> "No Result" Then
            Try
                If isHasTokenTozie(fldImei, fldCodeMoshtari) Then
                    Query = "Insert Into cyvirioo_majidfenlera.tblSettingMovaghatTozie (fldTokenId, fldNameRanande, fldVaziat, fldSharh,fldTokenPush) " & vbLf &
                                "                Values ('" + Replace(fldImei, "'", "''") + "',N'" + Replace(fldNameRanande, "'", "''") + "', 0 ,'','" + Replace(Token, "'", "''") + "')"
                    Cls.gAp(Query, Conection)
                    setOutput("Ok")
                Else
                    setOutput("Is Exist")
                    ' Exit Function returns Nothing instead of String.Empty; the answer has
                    ' already gone out through setOutput.
                    Exit Function
                End If
            Catch ex As Exception

            End Try
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Claims the customer's lowest-ID central row whose fldImei is shorter than 15 characters and
    ''' writes the token into fldImei. IsTrue mirrors the return value.
    ''' </summary>
    Function SaveTozieTokenConnection(fldCodeMoshtari As String, fldTokenId As String) As Boolean
        Dim cls As New Class1
        Dim Dt As DataTable
        Dim StrQuery As String
        Dim Pass = New String(4) {}
        IsTrue = False
        Pass(0) = MyIp

        Pass(1) = "cyvirioo_online"
        Pass(2) = "fenlera"
        Pass(3) = "YOUR_DB_PASSWORD"
        Dim Conection As String = "Data Source={0};Initial Catalog={1};Persist Security Info=True;" &
                                  "User ID={2};Password={3};Max Pool Size=500;"
        Conection = String.Format(Conection, Pass(0), Pass(1), Pass(2), Pass(3))
        ' MIN always returns one row, which holds NULL when no free row exists. Converting that
        ' NULL to Long then throws, and the catch returns False, so the Rows.Count test alone does
        ' not detect the no-free-row case.
        StrQuery = "Select  MIN(ID) AS ID From TblMainTozie Where len(fldImei)<15 and fldCodeMoshtari = '" + Replace(fldCodeMoshtari, "'", "''") + "'"
        Dt = cls.GDtTB(StrQuery, Conection)
        If Dt.Rows.Count > 0 Then
            Try
                Dim ID As Long = Dt.Rows(0)("ID")
                ' The update repeats the len(fldImei)<15 test, so a row that another request
                ' filled between the two queries is not overwritten.
                StrQuery = "Update TblMainTozie Set fldImei='" + Replace(fldTokenId, "'", "''") + "' Where len(fldImei)<15 and ID=" + CStr(ID) + " and fldCodeMoshtari = '" + Replace(fldCodeMoshtari, "'", "''") + "'"
                cls.gAp(StrQuery, Conection)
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
    ''' Claims the lowest free tblSettingTozie row in the customer database for the driver, storing
    ''' the push token too when one is given. It then sets the pending tblSettingMovaghatTozie row
    ''' to fldVaziat 1.
    ''' </summary>
    Private Function SaveSettingTozieToken(fldTokenId As String, NameRanande As String, fldCodeMoshtari As String, fldTokenPush As String) As Boolean
        Dim cls As New Class1
        Dim StrQuery As String
        Dim Dt As DataTable
        IsTrue = False
        If fldTokenPush = "" Then
            ' With no push token, SaveSettingTozieToken2 does the work. Its outcome reaches
            ' GetTozieTokenData only through IsTrue, because this branch returns the default
            ' False.
            SaveSettingTozieToken2(fldTokenId, NameRanande, fldCodeMoshtari)
        Else
            ' The free-row search is not filtered by customer, because the connection already
            ' points at that customer's own database. With no free row, MIN gives NULL, ToString
            ' gives an empty string, and converting that to Long throws; the exception is not
            ' caught here and reaches GetTozieTokenData.
            StrQuery = "select MIN(FldId) AS FldId from tblSettingTozie where len(FldImei)<15"
            Dim Conection As String = TozieTokenConnection(fldCodeMoshtari)
            If Conection <> "No Result" Then
                Dt = cls.GDtTB(StrQuery, Conection)
                Dim dtj As New CalvoNia.DatatableToJson
                Dim FldId As Long
                If Dt.Rows.Count > 0 Then
                    FldId = Dt.Rows(0)("FldId").ToString
                    StrQuery = "Update tblSettingTozie Set fldImei='" + Replace(fldTokenId, "'", "''") + "',FldN_Ranandeh=N'" + Replace(NameRanande, "'", "''") + "',fldToken='" + Replace(fldTokenPush, "'", "''") + "' Where len(fldImei)<15 and FldId=" + CStr(FldId)
                    cls.gAp(StrQuery, Conection)

                    Dim QueryUpdate = "Update cyvirioo_majidfenlera.tblSettingMovaghatTozie Set fldVaziat=1 where fldTokenId='" + Replace(fldTokenId, "'", "''") + "'"
                    cls.gAp(QueryUpdate, Conection)
                    IsTrue = True
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Does the same claim as SaveSettingTozieToken, but leaves fldToken untouched.
    ''' </summary>
    Private Function SaveSettingTozieToken2(fldTokenId As String, NameRanande As String, fldCodeMoshtari As String) As Boolean
        Dim cls As New Class1
        Dim StrQuery As String
        Dim Dt As DataTable
        IsTrue = False
        StrQuery = "select MIN(FldId) AS FldId from tblSettingTozie where len(FldImei)<15"
        Dim Conection As String = TozieTokenConnection(fldCodeMoshtari)
        If Conection <> "No Result" Then
            Dt = cls.GDtTB(StrQuery, Conection)
            Dim dtj As New CalvoNia.DatatableToJson
            Dim FldId As Long
            If Dt.Rows.Count > 0 Then
                FldId = Dt.Rows(0)("FldId").ToString
                StrQuery = "Update tblSettingTozie Set fldImei='" + Replace(fldTokenId, "'", "''") + "',FldN_Ranandeh=N'" + Replace(NameRanande, "'", "''") + "' Where len(fldImei)<15 and FldId=" + CStr(FldId)
                cls.gAp(StrQuery, Conection)
                Dim QueryUpdate = "Update cyvirioo_majidfenlera.tblSettingMovaghatTozie Set fldVaziat=1 where fldTokenId='" + Replace(fldTokenId, "'", "''") + "'"
                cls.gAp(QueryUpdate, Conection)
                IsTrue = True
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Registers a driver in two ordered steps and answers "OK" only when both have set IsTrue. The
    ''' second step resets IsTrue first, so a failure there gives "No Result" even though the
    ''' central row was already claimed. The answer is returned directly, not through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function GetTozieTokenData(CodeMoshtari As String, NameRanande As String, TokenId As String, TokenPush As String)
        Try
            SaveTozieTokenConnection(CodeMoshtari, TokenId)
            If IsTrue = True Then
                SaveSettingTozieToken(TokenId, NameRanande, CodeMoshtari, TokenPush)
            End If

            If IsTrue = True Then
                Return "OK"
            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "No Result"
        End Try
    End Function

    ''' <summary>
    ''' Same device lookup as TozieTokenConnection2 but without TOP(1); when several rows match,
    ''' only the first one read is used.
    ''' </summary>
    Function ConnectionTozie(Imei As String) As String
        Dim cls As New Class1
        Dim Dt As DataTable
        Dim StrQuery As String
        Dim Pass = New String(4) {}
        Pass(0) = MyIp

        Pass(1) = "cyvirioo_online"
        Pass(2) = "fenlera"
        Pass(3) = "YOUR_DB_PASSWORD"
        Dim Conection As String = "Data Source={0};Initial Catalog={1};Persist Security Info=True;" &
                                  "User ID={2};Password={3};Max Pool Size=500;"
        Conection = String.Format(Conection, Pass(0), Pass(1), Pass(2), Pass(3))
        StrQuery = "Select * From TblMainTozie Where FldImei = '" + Replace(Imei, "'", "''") + "'"
        Dt = cls.GDtTB(StrQuery, Conection)
        If Dt.Rows.Count > 0 Then
            Dim Result() As String = System.Text.RegularExpressions.Regex.Split(Dt.Rows(0)("FldAddress"), "]")
            Conection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;" &
                        "User ID={2};Password={3};Max Pool Size=500;"
            Conection = String.Format(Conection, Result(0), Result(1), Result(2), Result(3))
            Return Conection
        Else
            Return "No Result"
        End If
    End Function

    ''' <summary>
    ''' Stores payments sent by the device as JSON. Each array element becomes one tblTempDaryaft
    ''' row in the customer database found by ConnectionTozie.
    ''' </summary>
    <WebMethod()>
    Function SaveDaryaft1(JsonDt As String, Imei As String) As String
        Dim Cls As New Class1
        Dim ConStr = ConnectionTozie(Imei)
        If ConStr <> "No Result" Then
            Try
                Dim dataAf As Object
                Dim objscript As New JavaScriptSerializer
                dataAf = objscript.Deserialize(Of Object)(JsonDt)
                Dim kk1 As Integer = 0
                Dim strQuery As String
                Do While kk1 < CType(dataAf, ICollection).Count
                    ' fldShomareDaryaft and FldShomareCheck go through CInt, so a non-numeric
                    ' value throws and ends the loop; rows already inserted stay in the table.
                    Dim fldShomareDaryaft As Integer = CInt(dataAf(kk1)("fldShomareDaryaft"))
                    Dim fldMablaghDaryafti As String = Replace(CStr(dataAf(kk1)("fldMablaghDaryafti")), "'", "''")
                    Dim FldMablaghTakhfif As String = Replace(CStr(dataAf(kk1)("FldMablaghTakhfif")), "'", "''")
                    Dim FldSharhKol As String = Replace(CStr(dataAf(kk1)("FldSharhKol")), "'", "''")
                    Dim fldShomareSanad As Integer = 0
                    Dim fldCodeTafzili As String = Replace(CStr(dataAf(kk1)("fldCodeTafzili")), "'", "''")
                    Dim fldSharh As String = Replace(CStr(dataAf(kk1)("fldSharh")), "'", "''")
                    Dim fldCodeVaste As String = Replace(CStr(dataAf(kk1)("fldCodeVaste")), "'", "''")
                    Dim fldCodeSandogh As String
                    ' Cash-box and bank codes fall back to "0" when they are not numeric; for
                    ' example, "" or "abc" becomes "0".
                    If IsNumeric(dataAf(kk1)("fldCodeSandogh")) = True Then
                        fldCodeSandogh = CStr(dataAf(kk1)("fldCodeSandogh"))
                    Else
                        fldCodeSandogh = "0"
                    End If
                    Dim fldCodeBank As String
                    If IsNumeric(dataAf(kk1)("fldCodeBank")) = True Then
                        fldCodeBank = CStr(dataAf(kk1)("fldCodeBank"))
                    Else
                        fldCodeBank = "0"
                    End If
                    Dim fldShomareReshte As Integer = 0
                    Dim FldShomareCheck As Integer = CInt(dataAf(kk1)("FldShomareCheck"))
                    Dim FldDateDaryaft As String = Replace(CStr(dataAf(kk1)("FldDateDaryaft")), "'", "''")
                    Dim FldType As String = Replace(CStr(dataAf(kk1)("fldType")), "'", "''")
                    ' fldShomareSanad is always 0 and fldShomareDaryaftReal is always NULL, while
                    ' FldSharhKol is stored in the FldSharhTakhfif column.
                    strQuery = "INSERT INTO tblTempDaryaft " &
                        "(fldShomareDaryaft,fldMablaghDaryafti,FldMablaghTakhfif,FldSharhTakhfif,fldShomareSanad,fldCodeTafzili,fldSharh,fldCodeVaste,fldCodeSandoogh,fldCodeBank,fldDateDaryaft,fldType,fldShomareDaryaftReal,fldShomareCheck) " & vbLf &
                        "Values(" & fldShomareDaryaft & ",'" & fldMablaghDaryafti & "','" & FldMablaghTakhfif & "','" & FldSharhKol & "'," & fldShomareSanad &
                               ",'" & fldCodeTafzili & "','" & fldSharh & "','" & fldCodeVaste & "','" & fldCodeSandogh &
                               "','" & fldCodeBank & "','" & FldDateDaryaft & "','" & FldType & "'," & "NULL" & "," & FldShomareCheck & ")"
                    Cls.gAp(strQuery, ConStr)
                    kk1 += 1
                Loop
            Catch ex As Exception
                setOutput("No Result")
            End Try
            setOutput("Ok")
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
End Class
