Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.AccessControl
Imports System.Data.OleDb
Imports CalvoNia

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Looks up the stored latitude and longitude for one CodeTafzili in the database tied to a
    ''' device. The JSON or "No Result" is handed to setOutput rather than returned.
    ''' </summary>
    <WebMethod()>
    Public Function GetLocation(ByVal Imei As String, ByVal CodeTafzili As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim SqlStr As String
        Dim DbName As String
        Dim StrConDec(4) As String
        ' Connection maps the Imei to a connection string, or to the literal "No Result" when
        ' there is none. Every Imei-based method here tests for that exact text before it queries.
        DbName = Connection(Imei)
        If DbName <> "No Result" Then
            SqlStr = "Select FldC_Tafzili,FldLat,FldLon From TblLocation Where FldC_Tafzili = '" & Replace(CodeTafzili, "'", "''") & "'"
            ' GDtTB receives the resolved connection string as its second argument, so the query
            ' runs against the device's own database.
            Dt = Connect.GDtTB(SqlStr, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                ' A non-empty result is serialised whole by DatatableToJson. An empty one produces
                ' the same "No Result" text as an unknown device, so clients see one marker for
                ' both cases.
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If

    End Function

    ''' <summary>
    ''' Returns the line items of one sales invoice, selected by ShomareFactor, from the database
    ''' resolved from the customer code.
    ''' </summary>
    <WebMethod()>
    Public Function GetFactorForoosh(ByVal CodeMoshtari As String, ByVal ShomareFactor As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim SqlStr As String
        Dim DbName As String
        DbName = ConnectionByCodeMoshtari(CodeMoshtari)
        If DbName <> "No Result" Then
            ' The INNER JOINs drop any invoice line whose fldCodeKala has no tblKala row or whose
            ' fldCodeTafsili has no tblTafzili row. Each remaining line gains fldNameKala and
            ' fldSharheTafzili.
            SqlStr = $"SELECT         tblRizeForoosh.*, tblKala.fldNameKala, tblTafzili.fldSharheTafzili FROM  tblRizeForoosh INNER JOIN tblKala ON tblRizeForoosh.fldCodeKala = tblKala.fldCodeKala INNER JOIN tblTafzili ON tblRizeForoosh.fldCodeTafsili = tblTafzili.fldCodeTafzili where fldShomareFactor='{Replace(ShomareFactor, "'", "''")}'"
            Dt = Connect.GDtTB(SqlStr, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If

    End Function
    ''' <summary>
    ''' Runs the ShowListTourVisit stored procedure for a visitor and returns its rows as JSON
    ''' directly, unlike the neighbouring methods that go through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function GetTourVisitorForWindows(ByVal CodeMoshtari As String, ByVal CodeVisitor As String, ByVal Day As String, ByVal Type As String) As String
        Dim cls As New classAlmas
        Dim Dt As New DataTable
        Dim Dt2 As New DataTable
        Dim DbName As String = ""
        Dim sqlcon As New SqlConnection
        Dim sqlcmd As New SqlCommand
        Dim reader As SqlDataReader
        Dim dt3 As DataTable
        DbName = ConnectionByCodeMoshtari(CodeMoshtari)
        If DbName <> "No Result" Then
            sqlcon.ConnectionString = DbName
            sqlcmd.Connection = sqlcon
            sqlcmd.CommandType = CommandType.StoredProcedure
            ' The three inputs are bound as parameters rather than concatenated, so AddWithValue
            ' sends them as strings in whatever format the caller supplied.
            sqlcmd.Parameters.AddWithValue("@CodeVisitor", CodeVisitor)
            sqlcmd.Parameters.AddWithValue("@Day", Day)
            sqlcmd.Parameters.AddWithValue("@Type", Type)
            ' The procedure may run for up to 240 seconds before the command times out.
            sqlcmd.CommandTimeout = 240
            sqlcmd.CommandText = "ShowListTourVisit"
            sqlcon.Open()
            ' The Finally block closes the connection whether or not reading fails. The table is
            ' fully loaded before the close, so nothing after it needs the open connection.
            Try
                reader = sqlcmd.ExecuteReader()
                dt3 = New DataTable
                dt3.Load(reader)
            Finally
                sqlcon.Close()
            End Try
            Dim Detail As New DatatableToJson
            If dt3.Rows.Count > 0 Then

                Return Detail.ConvertDataTableToJSON(dt3)
            Else
                Return "No Result"
            End If
        Else

            Return "No Result"
        End If

    End Function
    ''' <summary>
    ''' Returns every row and column of tblTanzimatAndroid from the device's database.
    ''' </summary>
    <WebMethod()>
    Public Function GetTanzimatAndroid(ByVal Imei As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim SqlStr As String
        Dim DbName As String
        Dim StrConDec(4) As String
        DbName = Connection(Imei)
        If DbName <> "No Result" Then
            SqlStr = "Select * From tblTanzimatAndroid"
            Dt = Connect.GDtTB(SqlStr, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If

    End Function

    ''' <summary>
    ''' Returns tour rows for one visitor, where a DateVisit of "0" acts as a wildcard.
    ''' </summary>
    <WebMethod()>
    Public Function GetTourVisitor(ByVal Imei As String, ByVal CodeVisitor As String, ByVal DateVisit As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim SqlStr As String
        Dim DbName As String
        Dim StrConDec(4) As String
        DbName = Connection(Imei)
        If DbName <> "No Result" Then
            ' With DateVisit "0", all of the visitor's rows come back. Any other value is matched
            ' exactly against fldDateVisit as text, so it must use the stored format.
            If DateVisit = "0" Then
                SqlStr = $"select * from tblTourVisitor where fldCodeVisitor = '{Replace(CodeVisitor, "'", "''")}'"
            Else

                SqlStr = $"select * from tblTourVisitor where fldCodeVisitor = '{Replace(CodeVisitor, "'", "''")}' and  fldDateVisit='{Replace(DateVisit, "'", "''")}'"
            End If

            Dt = Connect.GDtTB(SqlStr, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If

    End Function

    ''' <summary>
    ''' Returns the id, CodeTafzili, name and number columns of every tblDaftarcheTell row.
    ''' </summary>
    <WebMethod()>
    Public Function GetDaftarchTell(ByVal Imei As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim SqlStr As String
        Dim DbName As String
        Dim StrConDec(4) As String
        DbName = Connection(Imei)
        If DbName <> "No Result" Then
            SqlStr = "select fldIdDaftarche,fldCodeTafzili, fldName, fldShomare from tblDaftarcheTell "
            Dt = Connect.GDtTB(SqlStr, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If

    End Function
    ''' <summary>
    ''' Returns the access-group codes assigned to one visitor in tblGroupDastrasi.
    ''' </summary>
    <WebMethod()>
    Public Function GetGroupDastrasiAshkhas(ByVal Imei As String, ByVal CodeVisitor As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim SqlStr As String
        Dim DbName As String
        Dim StrConDec(4) As String
        DbName = Connection(Imei)
        If DbName <> "No Result" Then
            SqlStr = "select  ID, fldCodeGroup from tblGroupDastrasi where fldVizitor='" & Replace(CodeVisitor, "'", "''") & "'"
            Dt = Connect.GDtTB(SqlStr, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If

    End Function

    ''' <summary>
    ''' Returns the code and name pairs stored in tblTasvie.
    ''' </summary>
    <WebMethod()>
    Public Function GetListTasvie(ByVal Imei As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim SqlStr As String
        Dim DbName As String
        Dim StrConDec(4) As String
        DbName = Connection(Imei)
        If DbName <> "No Result" Then
            SqlStr = "Select fldCode,fldName From tblTasvie"
            Dt = Connect.GDtTB(SqlStr, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If

    End Function
    ''' <summary>
    ''' Reports the database server's clock, not the web server's, as text through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function GetCurrentDate() As String
        Dim CurrentDate As String
        Dim Cls As New Class1
        Dim Dt As New DataTable
        Dim StrCnn As String
        Dim DbIP = MyIp
        Dim DbName = "draravio_online"
        Dim DbUser = "fenlera"
        Dim DbPass = "YOUR_DB_PASSWORD"
        Dim StrConDec(4) As String
        ' The four placeholders take server, catalog, user and password in that order, from
        ' StrConDec(0) to StrConDec(3). The same format recurs in the shop helpers below.
        Dim StrConnection As String = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        StrConDec(0) = DbIP
        StrConDec(1) = DbName
        StrConDec(2) = DbUser
        StrConDec(3) = DbPass
        StrCnn = String.Format(StrConnection, StrConDec(0), StrConDec(1), StrConDec(2), StrConDec(3))


        ' Style 120 gives the 19-character form yyyy-mm-dd hh:mi:ss. A SELECT without FROM returns
        ' exactly one row, so Rows(0) always exists.
        Dim sql As String = $"select CONVERT(VARCHAR(19), GETDATE(), 120) AS dtDate"
        Dt = Cls.GDtTB(sql, StrCnn)
        CurrentDate = Dt.Rows(0)("dtDate")
        setOutput(CurrentDate)

    End Function
    ''' <summary>
    ''' Maps a requested list name to a concrete stored procedure and its parameters, runs it
    ''' against the device's database, and passes the rows as JSON to setOutput. The returned string
    ''' is always empty.
    ''' </summary>
    <WebMethod()>
    Public Function GetStoredFast(ByVal NameStored As String, ByVal Imei As String, ByVal fldFeeTasvie As Int64, ByVal DateUpdate As String) As String

        Dim Connect As New Class1
        Dim Dt As New DataTable
        Dim Dt2 As New DataTable
        Dim DbName As String
        Dim SqlStr As String
        Dim ControlPanelVersion As Integer
        Dim dateUp As Date
        dateUp = New Date
        ' DateUpdate is parsed, moved back two seconds and parsed again, so every @DateUpdate
        ' bound below is two seconds earlier than the caller sent. For example, a value ending
        ' 10:00:05 is bound as 10:00:03. Both conversions go through the current culture's date
        ' format.
        dateUp = DateTime.Parse(DateUpdate)
        DateUpdate = dateUp.AddSeconds(-2)
        Dim DateUpdateConvert As Date = CDate(DateUpdate)
        DbName = Connection(Imei)
        If DbName <> "No Result" Then


            Dim sqlcon As New SqlConnection
            Dim sqlcmd As New SqlCommand
            sqlcon.ConnectionString = DbName
            sqlcmd.Connection = sqlcon
            sqlcmd.CommandType = CommandType.StoredProcedure
            Dim reader As SqlDataReader
            Dim dt3 As DataTable

            ' NameStored starts as the caller's request and is replaced by the procedure actually
            ' run. A name no branch matches, or a branch whose conditions fail, leaves it
            ' unchanged, and that name is executed as is.
            Select Case NameStored

                ' This is a direct request for the balance list, and only an empty @Filter is
                ' bound.
                Case "ListeAshkhasBaMande"
                    sqlcmd.Parameters.AddWithValue("@Filter", "")

                ' The TblSetting row for the Imei decides the variant. A fldVersionAndroid of 0
                ' picks the plain procedures; a positive value picks the -Fast ones, which also
                ' receive @DateUpdate. FldDastrasiAshkhas 1 binds only @Filter, while 2 and 3 also
                ' bind FldC_Visitor as @CodeVizitor and pick the Vizitor or Group procedure. No
                ' setting row, a negative version or any other access value leaves "ListAshkhas"
                ' as the procedure name.
                Case "ListAshkhas"
                    SqlStr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    Dt2 = Connect.GDtTB(SqlStr, DbName)
                    If Dt2.Rows.Count > 0 Then
                        ControlPanelVersion = Connect.SingleSelect("select fldVersionAndroid from tblControlPanel", DbName)
                        If ControlPanelVersion = 0 Then
                            Select Case Dt2.Rows(0)("FldDastrasiAshkhas")
                                Case 1
                                    sqlcmd.Parameters.AddWithValue("@Filter", "")
                                    NameStored = "ListeAshkhasBaMande"
                                Case 2
                                    sqlcmd.Parameters.AddWithValue("@Filter", "")
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    NameStored = "ListeAshkhasBaMandeVizitor"
                                Case 3
                                    sqlcmd.Parameters.AddWithValue("@Filter", "")
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    NameStored = "ListeAshkhasBaMandeGroup"
                            End Select
                        ElseIf ControlPanelVersion > 0 Then


                            Select Case Dt2.Rows(0)("FldDastrasiAshkhas")
                                Case 1
                                    sqlcmd.Parameters.AddWithValue("@Filter", "")
                                    sqlcmd.Parameters.AddWithValue("@DateUpdate", DateUpdateConvert)
                                    NameStored = "ListeAshkhasBaMande-Fast"
                                Case 2
                                    sqlcmd.Parameters.AddWithValue("@Filter", "")
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    sqlcmd.Parameters.AddWithValue("@DateUpdate", DateUpdateConvert)
                                    NameStored = "ListeAshkhasBaMandeVizitor-Fast"
                                Case 3
                                    sqlcmd.Parameters.AddWithValue("@Filter", "")
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    sqlcmd.Parameters.AddWithValue("@DateUpdate", DateUpdateConvert)
                                    NameStored = "ListeAshkhasBaMandeGroup-Fast"
                            End Select
                        End If
                    End If

                ' The setting lookup only confirms that the device has a TblSetting row. The
                ' procedure name stays ShowBankeMoshtari either way.
                Case "ShowBankeMoshtari"
                    SqlStr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    Dt2 = Connect.GDtTB(SqlStr, DbName)
                    If Dt2.Rows.Count > 0 Then
                        NameStored = "ShowBankeMoshtari"
                    End If

                ' With a setting row the request is redirected to zo100ShowSandoogh; without one,
                ' the requested name itself is run.
                Case "ShowListSandoogh"
                    SqlStr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    Dt2 = Connect.GDtTB(SqlStr, DbName)
                    If Dt2.Rows.Count > 0 Then
                        NameStored = "zo100ShowSandoogh"
                    End If

                ' No parameters are bound for this direct request, nor for GetFee and GetTasvie
                ' below.
                Case "ShowListMojoodieAnbarForForooshAlvilor"

                ' This uses the same version switch as ListAshkhas, driven by FldDastrasiKala: 1
                ' runs the base procedure and 2 the GroupKala one, both with the row's
                ' FldC_Visitor. Only the -Fast form of access 1 also binds fldFeeTasvie, under the
                ' name @fldCodeTasvie.
                Case "ListKala"
                    SqlStr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    Dt2 = Connect.GDtTB(SqlStr, DbName)
                    If Dt2.Rows.Count > 0 Then
                        ControlPanelVersion = Connect.SingleSelect("select fldVersionAndroid from tblControlPanel", DbName)
                        If ControlPanelVersion = 0 Then
                            Select Case Dt2.Rows(0)("FldDastrasiKala")
                                Case 1
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    NameStored = "ShowListMojoodieAnbarForForooshAlvilor"
                                Case 2
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala"
                            End Select

                        ElseIf ControlPanelVersion > 0 Then

                            Select Case Dt2.Rows(0)("FldDastrasiKala")
                                Case 1
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    sqlcmd.Parameters.AddWithValue("@DateUpdate", DateUpdateConvert)
                                    sqlcmd.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                                    NameStored = "ShowListMojoodieAnbarForForooshAlvilor-Fast"
                                Case 2
                                    sqlcmd.Parameters.AddWithValue("@CodeVizitor", Dt2.Rows(0)("FldC_Visitor"))
                                    sqlcmd.Parameters.AddWithValue("@DateUpdate", DateUpdateConvert)
                                    NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-Fast"
                            End Select
                        End If

                    End If

                Case "GetFee"

                Case "GetTasvie"

            End Select

            ' The timeout, name and connection are applied only after the switch, because the
            ' branches above may still change NameStored and its parameters.
            sqlcmd.CommandTimeout = 240
            sqlcmd.CommandText = NameStored
            sqlcon.Open()
            ' The Finally block closes the connection even when the procedure fails. The rows are
            ' already copied into dt3 by then.
            Try
                reader = sqlcmd.ExecuteReader()
                dt3 = New DataTable
                dt3.Load(reader)
            Finally
                sqlcon.Close()
            End Try
            Dim Detail As New DatatableToJson
            If dt3.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(dt3))
            Else
                setOutput("No Result")
            End If
        Else

            setOutput("No Result")

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Resolves a shop code to that shop's own connection string through TblMainShop in the central
    ''' draravio_online database, or returns "No Result".
    ''' </summary>
    Public Function ConnectionShop(ByVal CodeShop As String) As String
        Dim strConnection As String
        Dim Cls As New Class1
        Dim Dt As DataTable
        Dim StrCnn As String
        Dim DbIP = MyIp
        Dim DbName = "draravio_online"
        Dim DbUser = "fenlera"
        Dim DbPass = "YOUR_DB_PASSWORD"
        Dim StrConDec(4) As String
        StrConnection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        StrConDec(0) = DbIP
        StrConDec(1) = DbName
        StrConDec(2) = DbUser
        StrConDec(3) = DbPass
        StrCnn = String.Format(StrConnection, StrConDec(0), StrConDec(1), StrConDec(2), StrConDec(3))

        Dim sql As String = $"Select * From TblMainShop Where fldCodeShop = '{Replace(CodeShop, "'", "''")}'"
        Dt = Cls.GDtTB(sql, StrCnn)
        If Dt.Rows.Count > 0 Then
            ' FldAddress holds server, catalog, user and password separated by "]". For example,
            ' "a]b]c]d" fills the four placeholders in that order, and any pieces after the fourth
            ' are ignored. An address with fewer than four pieces makes StrConDec(3) fall outside
            ' the array, which throws IndexOutOfRangeException.
            StrConDec = System.Text.RegularExpressions.Regex.Split(Dt.Rows(0)("FldAddress"), "]")
            StrConnection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
            StrConnection = String.Format(StrConnection, StrConDec(0), StrConDec(1), StrConDec(2), StrConDec(3))
            Return StrConnection
        Else
            Return "No Result"
        End If
    End Function
    ''' <summary>
    ''' Reads the same TblMainShop row as ConnectionShop but returns its fldName. An unknown code
    ''' yields "No Result".
    ''' </summary>
    Public Function GetCompanyNameShop(ByVal CodeShop As String) As String
        Dim strConnection As String
        Dim Cls As New Class1
        Dim Dt As DataTable
        Dim StrCnn As String
        Dim DbIP = MyIp
        Dim DbName = "draravio_online"
        Dim DbUser = "fenlera"
        Dim DbPass = "YOUR_DB_PASSWORD"
        Dim StrConDec(4) As String
        StrConnection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        StrConDec(0) = DbIP
        StrConDec(1) = DbName
        StrConDec(2) = DbUser
        StrConDec(3) = DbPass
        StrCnn = String.Format(StrConnection, StrConDec(0), StrConDec(1), StrConDec(2), StrConDec(3))

        Dim sql As String = $"Select * From TblMainShop Where fldCodeShop = '{Replace(CodeShop, "'", "''")}'"
        Dt = Cls.GDtTB(sql, StrCnn)
        If Dt.Rows.Count > 0 Then

            Return Dt.Rows(0)("fldName")

        Else
            Return "No Result"
        End If
    End Function
    ''' <summary>
    ''' Confirms that a shop code exists by passing its fldCodeShop and fldName as JSON to
    ''' setOutput, or "No Result" when no row matches.
    ''' </summary>
    <WebMethod()>
    Public Function ConnectToShop(ByVal CodeShop As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim strCnn As String
        Dim StrConnection As String
        Dim StrConDec(4) As String
        StrConDec(0) = MyIp
        StrConDec(1) = "draravio_online"
        StrConDec(2) = "fenlera"
        StrConDec(3) = "YOUR_DB_PASSWORD"
        StrConnection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        StrCnn = String.Format(StrConnection, StrConDec(0), StrConDec(1), StrConDec(2), StrConDec(3))

        Dim Sql As String = "Select fldCodeShop,fldName From TblMainShop Where fldCodeShop = '" & Replace(CodeShop, "'", "''") & "'"
        Dt = Connect.GDtTB(Sql, StrCnn)
        If Sql <> "" Then
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function
    ''' <summary>
    ''' Registers a shop user in the database resolved from CodeShop. New users are inserted with
    ''' FldActive=1, which the login checks below require.
    ''' </summary>
    <WebMethod()>
    Public Function SignUpShopUser(ByVal ShomareMobile As String, ByVal Name As String, ByVal CodeMeli As String, ByVal Password As String, ByVal DateSignUp As String, ByVal CodeShop As String) As String
        Dim Cls As New Class1
        Dim StrSq As String
        Dim DbName As String = ConnectionShop(CodeShop)

        If DbName <> "No Result" Then
            Try

                ' Name and password go in as N'' literals, while mobile, CodeMeli and DateSignUp
                ' are plain literals. DateSignUp is stored exactly as the caller sent it.
                StrSq = "Insert Into tblShopUser (FldMobile,FldName,FldCodeMeli,FldPassword,FldDateSignUp,FldActive)" & " Values" & " (" & "'" & Replace(ShomareMobile, "'", "''") & "'" & "," & "N'" & Replace(Name, "'", "''") & "'" & "," & "'" & Replace(CodeMeli, "'", "''") & "'" & "," & "N'" & Replace(Password, "'", "''") & "'" & "," & "'" & Replace(DateSignUp, "'", "''") & "'" & ",1)"
                Cls.gAp(StrSq, DbName)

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
    ''' Adds one address row for fldUserId to the shop's tblShopAddressUser. State, city and address
    ''' text are N'' literals; the other fields are plain literals.
    ''' </summary>
    <WebMethod()>
    Public Function SaveAddressUserShop(ByVal fldUserId As String, ByVal fldState As String, ByVal fldCity As String, ByVal fldAddress As String, ByVal fldPelak As String, ByVal fldVahed As String, ByVal fldPostalCode As String, ByVal fldSelect As String, ByVal CodeShop As String) As String
        Dim Cls As New Class1
        Dim StrSq As String
        Dim DbName As String = ConnectionShop(CodeShop)

        If DbName <> "No Result" Then
            Try

                StrSq = "Insert Into tblShopAddressUser 
    (fldUserId,fldState,fldCity,fldAddress,fldPelak,fldVahed,fldPostalCode,fldSelect) 
        Values ('" & Replace(fldUserId, "'", "''") & "',N'" & Replace(fldState, "'", "''") & "',N'" & Replace(fldCity, "'", "''") & "',N'" & Replace(fldAddress, "'", "''") & "'
                    ,'" & Replace(fldPelak, "'", "''") & "','" & Replace(fldVahed, "'", "''") & "','" & Replace(fldPostalCode, "'", "''") & "','" & Replace(fldSelect, "'", "''") & "')"
                Cls.gAp(StrSq, DbName)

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
    ''' Non-web helper that returns the database server's clock in the same yyyy-mm-dd hh:mi:ss form
    ''' as GetCurrentDate.
    ''' </summary>
    Public Function datenow() As String
        Dim datex As String
        Dim Cls As New Class1
        Dim Dt As New DataTable
        Dim StrCnn As String
        Dim DbIP = MyIp
        Dim DbName = "draravio_online"
        Dim DbUser = "fenlera"
        Dim DbPass = "YOUR_DB_PASSWORD"
        Dim StrConDec(4) As String
        Dim StrConnection As String = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        StrConDec(0) = DbIP
        StrConDec(1) = DbName
        StrConDec(2) = DbUser
        StrConDec(3) = DbPass
        StrCnn = String.Format(StrConnection, StrConDec(0), StrConDec(1), StrConDec(2), StrConDec(3))


        Dim sql As String = $"select CONVERT(VARCHAR(19), GETDATE(), 120) AS dtDate"
        Dt = Cls.GDtTB(sql, StrCnn)
        datex = Dt.Rows(0)("dtDate")
        Return datex
    End Function

    ''' <summary>
    ''' Reports "Exist" when any tblShopUser row has this mobile, whatever its FldActive value, and
    ''' "New" otherwise. A deactivated account therefore still counts as taken.
    ''' </summary>
    <WebMethod()>
    Public Function CheckUsernameSignUpShop(ByVal Number As String, ByVal CodeShop As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim StrSql As String = ""
        Dim DbName As String = ConnectionShop(CodeShop)
        If DbName <> "No Result" Then
            StrSql = "Select * from tblShopUser where FldMobile=" & "'" & Replace(Number, "'", "''") & "'" & " "

            Dt = Connect.GDtTB(StrSql, DbName)
            If Dt.Rows.Count > 0 Then
                setOutput("Exist")
            Else
                setOutput("New")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Login lookup that passes the matching active user's profile columns as JSON to setOutput.
    ''' The password column is not among the selected columns.
    ''' </summary>
    <WebMethod()>
    Public Function CheckUsernameLoginShop(ByVal NumberOREmail As String, ByVal Password As String, ByVal CodeShop As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim StrSql As String = ""
        Dim DbName As String = ConnectionShop(CodeShop)
        If DbName <> "No Result" Then
            ' IsNumeric chooses the column. Text that VB reads as a number, such as 12345 or even
            ' 1e3, is matched against FldMobile; anything else is matched against FldEmail.
            If IsNumeric(NumberOREmail) = True Then
                StrSql = "Select Id, FldMobile, FldCodeMeli, FldName, FldDateSignUp, FldPersonelPic, FldActive, FldEmail, FldTell, FldState, FldCity, FldToken from tblShopUser where FldMobile=" & "'" & Replace(NumberOREmail, "'", "''") & "' and FldPassword='" & Replace(Password, "'", "''") & "' and FldActive=1"
            Else
                StrSql = "Select Id, FldMobile, FldCodeMeli, FldName, FldDateSignUp, FldPersonelPic, FldActive, FldEmail, FldTell, FldState, FldCity, FldToken from tblShopUser where FldEmail=" & "'" & Replace(NumberOREmail, "'", "''") & "' and FldPassword='" & Replace(Password, "'", "''") & "' and FldActive=1"
            End If

            Dt = Connect.GDtTB(StrSql, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(Detail.ConvertDataTableToJSON(Dt))
            Else
                setOutput("Not Found")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs the same active-user and password check as CheckUsernameLoginShop, but by mobile only,
    ''' and answers just "OK" or "Not Found" with no profile data.
    ''' </summary>
    <WebMethod()>
    Public Function CheckUserShop(ByVal NumberOREmail As String, ByVal Password As String, ByVal CodeShop As String) As String

        Dim Connect As New Class1
        Dim Dt As DataTable
        Dim StrSql As String = ""
        Dim DbName As String = ConnectionShop(CodeShop)
        If DbName <> "No Result" Then
            StrSql = "Select Id, FldMobile, FldCodeMeli, FldName, FldDateSignUp, FldPersonelPic, FldActive, FldEmail, FldTell, FldState, FldCity, FldToken from tblShopUser where FldMobile=" & "'" & Replace(NumberOREmail, "'", "''") & "' and FldPassword='" & Replace(Password, "'", "''") & "' and FldActive=1"
            Dt = Connect.GDtTB(StrSql, DbName)
            Dim Detail As New DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput("OK")
            Else
                setOutput("Not Found")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

End Class
