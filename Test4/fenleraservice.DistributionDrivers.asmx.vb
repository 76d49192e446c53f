Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.Web.Script.Serialization
Imports System.Web.Script
Imports System.Web.Script.Services
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient


Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Public Function SaveDaryaft2(JsonDaryaftDt As String, JsonCheckDaryaftDt As String, Imei As String) As String
        Dim BL As New Class1
        Dim ConnectionString As String
        Dim conn As New SqlConnection
        Dim cmd As New SqlCommand

        ConnectionString = Connection(Imei)

        Dim strResult1 As String
        Dim dt As New DataTable
        ' The timestamp is taken once, before the call, and sent unchanged as @DateUpdate.
        Dim myDate As Date = datenow()

        If ConnectionString <> "No Result" Then
            Try
                conn.ConnectionString = ConnectionString
                cmd.Connection = conn
                cmd.CommandType = CommandType.StoredProcedure

                ' Both JSON strings go to the procedure untouched, unlike SaveAshkhasNew5, which
                ' collapses whitespace first.
                cmd.Parameters.AddWithValue("@JsonDaryaftDt", JsonDaryaftDt)
                cmd.Parameters.AddWithValue("@JsonCheckDaryaftDt", JsonCheckDaryaftDt)

                cmd.Parameters.AddWithValue("@DateUpdate", myDate)

                cmd.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult1").Direction = ParameterDirection.Output

                cmd.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult2").Direction = ParameterDirection.Output

                cmd.CommandTimeout = 240

                cmd.CommandText = "SaveDaryaftInfo2"
                conn.Open()
                cmd.ExecuteNonQuery()
                strResult1 = Convert.ToString(cmd.Parameters("@strResult1").Value)
                ' The Integer conversion throws on non-numeric output and jumps to the Catch. By
                ' then strResult1 has already been read, so the reply still follows it.
                Dim strResult2 As Integer = cmd.Parameters("@strResult2").Value
                conn.Close()
            Catch ex As Exception
            End Try

            ' If the lookup, open or execute threw, strResult1 is still Nothing and the reply is
            ' "No Result".
            If strResult1 = "Ok" Then
                setOutput("Ok")
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")

        End If

        Return String.Empty

    End Function
    ''' <summary>
    ''' Inserts each cheque in the JSON array into tblTempCheckDaryafti with a parameterized
    ''' statement, one connection per element.
    ''' </summary>
    <WebMethod()>
    Public Function SaveCheckDaryafti(JsonDt As String, Imei As String) As String
        Dim BL As New Class1

        Dim ConnectionString = Connection(Imei)

        If ConnectionString <> "No Result" Then
            Try

                Dim qr As String
                Dim jsonbuy = New JavaScriptSerializer().Deserialize(Of Object)(JsonDt)
                Dim LenghtDt = CType(jsonbuy, ICollection).Count

                For i As Integer = 0 To LenghtDt - 1

                    ' JavaScriptSerializer yields string-keyed dictionaries, so a key absent from
                    ' an element throws KeyNotFoundException and ends the loop in the Catch.
                    ' Numeric JSON values are converted to String on assignment.
                    Dim fldShomareCheck As String = jsonbuy(i)("fldShomareCheck")
                    Dim fldShomareHesab As String = jsonbuy(i)("fldShomareHesab")
                    Dim fldDateSarResid As String = jsonbuy(i)("fldDateSarResid")
                    Dim fldCodeBank As String

                    ' A bank code that IsNumeric rejects, including Nothing or text such as "abc",
                    ' is replaced by 0. Example: "12" is kept and "x1" becomes "0".
                    If IsNumeric(jsonbuy(i)("fldCodeBank")) Then
                        fldCodeBank = jsonbuy(i)("fldCodeBank")
                    Else
                        fldCodeBank = 0
                    End If

                    Dim fldShobe As String = jsonbuy(i)("fldShobe")
                    Dim fldMablaghDaryafti As String = jsonbuy(i)("fldMablaghDaryafti")
                    Dim fldCodeTafzili As String = jsonbuy(i)("fldCodeTafzili")
                    Dim fldShomareDaryaft As String = jsonbuy(i)("fldShomareDaryaft")
                    ' The JSON key here is fldSharh, while the column it fills is fldSharhDaryaft.
                    Dim fldSharhDaryaft As String = jsonbuy(i)("fldSharh")

                    ' The column names differ from the variables. fldMablagh receives
                    ' fldMablaghDaryafti, and fldCodesahebecheck receives the fldCodeTafzili
                    ' value.
                    qr = "INSERT INTO tblTempCheckDaryafti(fldShomareCheck,fldShomareHesab,fldDateSarResid,fldCodeBank,fldShobe,fldMablagh,fldCodesahebecheck,fldShomareDaryafti,fldSharhDaryaft)
        VALUES (@fldShomareCheck,@fldShomareHesab,@fldDateSarResid
            ,@fldCodeBank,@fldShobe,@fldMablagh
            ,@fldCodeTafzili,@fldShomareDaryaft,@fldSharhDaryaft)"

                    ' Using disposes the connection and command at the end of each element, so
                    ' every insert opens its own connection. No transaction spans the elements.
                    Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(qr, conn)
                        ' SqlClient treats a parameter whose value is Nothing as not supplied.
                        ' Coalescing with If(x, "") keeps every placeholder bound, so absent
                        ' values are stored as empty strings.
                        cmd.Parameters.AddWithValue("@fldShomareCheck", If(fldShomareCheck, ""))
                        cmd.Parameters.AddWithValue("@fldShomareHesab", If(fldShomareHesab, ""))
                        cmd.Parameters.AddWithValue("@fldDateSarResid", If(fldDateSarResid, ""))
                        cmd.Parameters.AddWithValue("@fldCodeBank", If(fldCodeBank, ""))
                        cmd.Parameters.AddWithValue("@fldShobe", If(fldShobe, ""))
                        cmd.Parameters.AddWithValue("@fldMablagh", If(fldMablaghDaryafti, ""))
                        cmd.Parameters.AddWithValue("@fldCodeTafzili", If(fldCodeTafzili, ""))
                        cmd.Parameters.AddWithValue("@fldShomareDaryaft", If(fldShomareDaryaft, ""))
                        cmd.Parameters.AddWithValue("@fldSharhDaryaft", If(fldSharhDaryaft, ""))
                        conn.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                Next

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
    ''' Mirrors SaveDaryaft2 for GPS data: one call to the SaveGpsTozie procedure with the raw JSON.
    ''' It resolves the connection through ConnectionTozie instead of Connection.
    ''' </summary>
    <WebMethod()>
    Public Function SaveGpsTozie(JsonDt As String, Imei As String) As String
        Dim BL As New Class1
        Dim ConnectionString As String
        Dim conn As New SqlConnection
        Dim cmd As New SqlCommand

        ConnectionString = ConnectionTozie(Imei)

        Dim strResult1 As String

        If ConnectionString <> "No Result" Then
            Try
                conn.ConnectionString = ConnectionString
                cmd.Connection = conn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JsonDt", JsonDt)

                cmd.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult1").Direction = ParameterDirection.Output

                cmd.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult2").Direction = ParameterDirection.Output

                cmd.CommandTimeout = 240

                cmd.CommandText = "SaveGpsTozie"
                conn.Open()
                cmd.ExecuteNonQuery()
                strResult1 = Convert.ToString(cmd.Parameters("@strResult1").Value)
                Dim strResult2 As Integer = cmd.Parameters("@strResult2").Value
                conn.Close()
            Catch ex As Exception

            End Try

            ' Success is looser here than in SaveDaryaft2. Any output other than "error" counts,
            ' so "" or "Done" give Ok, and only Nothing or "error" give "No Result". And evaluates
            ' both sides, and Nothing <> "error" is simply True in VB.
            If strResult1 <> "error" And Not (IsNothing(strResult1)) Then
                setOutput("Ok")
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Runs a stored procedure picked by NameStored and returns its rows as JSON, or "No Result"
    ''' when it returns none.
    ''' </summary>
    <WebMethod()>
    Public Function GetStoredTozieFast(NameStored As String, Imei As String, flag As Integer, LastDateUpdate As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim ConnectionString As String

        Dim DateUpdate As DateTime
        DateUpdate = Nothing

        Dim myDateNow As Date

        ' A non-empty LastDateUpdate is parsed with the current culture and moved two seconds
        ' earlier. Example: 10:00:05 becomes 10:00:03. It then goes through String and back to
        ' Date before reaching myDateNow.
        If LastDateUpdate <> "" Then
            DateUpdate = Date.Parse(LastDateUpdate)

            LastDateUpdate = DateUpdate.AddSeconds(-2)
            myDateNow = LastDateUpdate
        Else
            ' Without a last update time the current datenow() value is used.
            myDateNow = datenow()


        End If


        ConnectionString = Connection(Imei)
        If ConnectionString <> "No Result" Then

            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            conn.ConnectionString = ConnectionString
            cmd.Connection = conn
            cmd.CommandType = CommandType.StoredProcedure
            ' Each known name first checks that the device has a TblSetting row. Only GetHavale
            ' and GetHavaleByUser add parameters, and ShowListSandoogh is renamed to
            ' zo100ShowSandoogh. With no row, or a name matching no case, NameStored reaches
            ' CommandText exactly as the caller sent it.
            Select Case NameStored
                Case "GetHavale"
                    ' Replace doubles single quotes, the same as EscapeSql does in the other file.
                    Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    dt = BL.GDtTB(Qrr, ConnectionString)
                    If dt.Rows.Count > 0 Then
                        ' GetHavale runs ShowHavaleGoroohi with the identifier, the flag and the
                        ' shifted or current date.
                        cmd.Parameters.AddWithValue("@imei", Imei)
                        cmd.Parameters.AddWithValue("@flag", flag)
                        cmd.Parameters.AddWithValue("@DateUpdate", myDateNow)
                        NameStored = "ShowHavaleGoroohi"

                    End If

                Case "GetHavaleByUser"
                    Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    dt = BL.GDtTB(Qrr, ConnectionString)
                    If dt.Rows.Count > 0 Then
                        ' The visitor code comes from the device's FldC_Visitor setting, and no
                        ' date is passed to this procedure.
                        cmd.Parameters.AddWithValue("@C_Ranadeh", dt.Rows(0).Item("FldC_Visitor"))
                        cmd.Parameters.AddWithValue("@flag", flag)
                        NameStored = "ShowHavaleGoroohiByRanadeh"
                    End If
                Case "ShowBankeMoshtari"
                    Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    dt = BL.GDtTB(Qrr, ConnectionString)
                    If dt.Rows.Count > 0 Then
                        NameStored = "ShowBankeMoshtari"
                    End If
                Case "ShowBankeMa"
                    Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    dt = BL.GDtTB(Qrr, ConnectionString)
                    If dt.Rows.Count > 0 Then
                        NameStored = "ShowBankeMa"
                    End If
                Case "ShowListSandoogh"
                    Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    dt = BL.GDtTB(Qrr, ConnectionString)
                    If dt.Rows.Count > 0 Then
                        NameStored = "zo100ShowSandoogh"
                    End If
            End Select

            cmd.CommandTimeout = 240

            cmd.CommandText = NameStored
            conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            Dim tbl As New DataTable()
            ' DataTable.Load reads every row of the first result set and infers columns from the
            ' reader.
            tbl.Load(reader)
            conn.Close()

            Dim JSON As New CalvoNia.DatatableToJson
            ' An empty result gives "No Result" rather than an empty JSON array.
            If tbl.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(tbl))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs ShowHavaleGoroohiByRanadeh for the visitor code stored in the device's TblSetting row.
    ''' </summary>
    <WebMethod()>
    Public Function ShowHavaleGoroohiByRanadeh(Imei As String, flag As Integer, DateUpdate As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim ConnectionString As String

        Dim DateDateUpdate As DateTime
        DateDateUpdate = Nothing


        ' DateUpdate is a String, so the parsed time, shifted back two seconds, is turned back
        ' into text in the current culture before it is passed. An empty value is sent as the text
        ' "0".
        If DateUpdate <> "" Then
            DateDateUpdate = Date.Parse(DateUpdate)

            DateUpdate = DateDateUpdate.AddSeconds(-2)

        Else
            DateUpdate = "0"

        End If


        ConnectionString = Connection(Imei)
        If ConnectionString <> "No Result" Then
            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            conn.ConnectionString = ConnectionString
            cmd.Connection = conn
            cmd.CommandType = CommandType.StoredProcedure
            Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            dt = BL.GDtTB(Qrr, ConnectionString)
            ' Without a settings row no parameters are added, yet the procedure is still executed
            ' without them.
            If dt.Rows.Count > 0 Then
                cmd.Parameters.AddWithValue("@C_Ranadeh", dt.Rows(0).Item("FldC_Visitor"))
                cmd.Parameters.AddWithValue("@flag", flag)
                cmd.Parameters.AddWithValue("@DateUpdate", DateUpdate)


            End If

            cmd.CommandTimeout = 240

            cmd.CommandText = "ShowHavaleGoroohiByRanadeh"
            conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            Dim tbl As New DataTable()
            tbl.Load(reader)
            conn.Close()

            Dim JSON As New CalvoNia.DatatableToJson
            If tbl.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(tbl))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Version chooses between ShowHavaleGoroohiByRanadeh ("1") and ShowHavaleGoroohiByRanadeh2
    ''' ("2"). Both get the same visitor code, flag and date.
    ''' </summary>
    <WebMethod()>
    Public Function ShowHavaleGoroohiByRanadehNew(Imei As String, flag As Integer, version As String, DateUpdate As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim ConnectionString As String

        Dim DateDateUpdate As DateTime
        DateDateUpdate = Nothing


        If DateUpdate <> "" Then
            DateDateUpdate = Date.Parse(DateUpdate)

            DateUpdate = DateDateUpdate.AddSeconds(-2)

        Else
            DateUpdate = "0"

        End If


        ConnectionString = Connection(Imei)
        If ConnectionString <> "No Result" Then
            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            conn.ConnectionString = ConnectionString
            cmd.Connection = conn
            cmd.CommandType = CommandType.StoredProcedure
            Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            dt = BL.GDtTB(Qrr, ConnectionString)
            If dt.Rows.Count > 0 Then
                ' With any other version, or no settings row, CommandText stays empty, and
                ' ExecuteReader then throws InvalidOperationException. No Try surrounds it here.
                Select Case version
                    Case "1"
                        cmd.Parameters.AddWithValue("@C_Ranadeh", dt.Rows(0).Item("FldC_Visitor"))
                        cmd.Parameters.AddWithValue("@flag", flag)
                        cmd.Parameters.AddWithValue("@DateUpdate", DateUpdate)
                        cmd.CommandText = "ShowHavaleGoroohiByRanadeh"

                    Case "2"
                        cmd.Parameters.AddWithValue("@C_Ranadeh", dt.Rows(0).Item("FldC_Visitor"))
                        cmd.Parameters.AddWithValue("@flag", flag)
                        cmd.Parameters.AddWithValue("@DateUpdate", DateUpdate)
                        cmd.CommandText = "ShowHavaleGoroohiByRanadeh2"
                End Select

            End If

            cmd.CommandTimeout = 240

            conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            Dim tbl As New DataTable()
            tbl.Load(reader)
            conn.Close()

            Dim JSON As New CalvoNia.DatatableToJson
            If tbl.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(tbl))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns, as JSON, the distinct combinations of invoice, driver and phone-book details for
    ''' invoices whose fldCodeVasete equals the device's visitor code.
    ''' </summary>
    <WebMethod()>
    Public Function GetRanandeInfo(Imei As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim ConnectionString As String
        ConnectionString = Connection(Imei)
        If ConnectionString <> "No Result" Then
            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            Dim dtMatn As New DataTable
            Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            dt = BL.GDtTB(Qrr, ConnectionString)
            If dt.Rows.Count > 0 Then
                ' The visitor code is concatenated without quotes, so it goes into the SQL as a
                ' bare literal. DISTINCT removes repeats produced by the joins.
                Qrr = "select distinct [dbo].[tblRizeForoosh].[fldShomareFactor],[fldCodeRanande],[dbo].[tblRizeForoosh].[fldCodeVasete],[fldName],[fldShomare]
                        from [dbo].[tblRizeForoosh] 
                         inner join [cyvirioo_majidfenlera].[tblHavaleGroohi] 
                                                on [cyvirioo_majidfenlera].[tblHavaleGroohi] .[fldShomareFactor]=[dbo].[tblRizeForoosh].[fldShomareFactor]
                         inner join [dbo].[tblDaftarcheTell] 
                                                on [dbo].[tblDaftarcheTell].[fldCodeTafzili]=[cyvirioo_majidfenlera].[tblHavaleGroohi].[fldCodeRanande]
                        where [dbo].[tblRizeForoosh].[fldCodeVasete]=" & dt.Rows(0).Item("FldC_Visitor")
                ' dtMatn starts as an empty table, so a device without a settings row ends in "No
                ' Result".
                dtMatn = BL.GDtTB(Qrr, ConnectionString)
            End If

            Dim JSON As New CalvoNia.DatatableToJson
            If dtMatn.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(dtMatn))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' type "Daryaft" reads tblTempDaryaft and "CheckDaryaft" reads tblTempCheckDaryafti, both
    ''' filtered by fldCodeVaste. Any other type leaves dtgoods empty and gives "No Result".
    ''' </summary>
    <WebMethod()>
    Public Function GetDaryaft(Imei As String, type As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim ConnectionString As String
        ConnectionString = Connection(Imei)
        If ConnectionString <> "No Result" Then
            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            Dim dtgoods As New DataTable
            Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            dt = BL.GDtTB(Qrr, ConnectionString)
            If dt.Rows.Count > 0 Then
                Select Case type
                    Case "Daryaft"
                        Qrr = "Select * From tblTempDaryaft Where fldCodeVaste=" & dt.Rows(0).Item("FldC_Visitor")
                        dtgoods = BL.GDtTB(Qrr, ConnectionString)
                    Case "CheckDaryaft"
                        Qrr = "Select * From tblTempCheckDaryafti Where fldCodeVaste=" & dt.Rows(0).Item("FldC_Visitor")
                        dtgoods = BL.GDtTB(Qrr, ConnectionString)
                End Select
            End If

            Dim JSON As New CalvoNia.DatatableToJson
            If dtgoods.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(dtgoods))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    <WebMethod()>
    Public Function ShowFactorForooshByHavale(Imei As String, flag As Integer, ShomareHavale As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim DateUpdate As DateTime
        DateUpdate = Nothing

        Dim ConnectionString As String
        ConnectionString = Connection(Imei)

        If ConnectionString <> "No Result" Then
            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            Dim reader As SqlDataReader
            Dim JSON As New CalvoNia.DatatableToJson
            Dim tbl As New DataTable()
            conn.ConnectionString = ConnectionString
            cmd.Connection = conn
            cmd.CommandType = CommandType.StoredProcedure
            Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            dt = BL.GDtTB(Qrr, ConnectionString)
            ' The procedure runs only when the device has a settings row. Otherwise tbl stays
            ' empty and the reply is "No Result".
            If dt.Rows.Count > 0 Then
                cmd.Parameters.AddWithValue("@imei", Imei)
                cmd.Parameters.AddWithValue("@C_Ranadeh", dt.Rows(0).Item("FldC_Visitor"))
                cmd.Parameters.AddWithValue("@flag", flag)
                cmd.Parameters.AddWithValue("@ShomareHavale", ShomareHavale)
                cmd.CommandTimeout = 240
                cmd.CommandText = "ShowFactorForooshByHavale"
                conn.Open()
                reader = cmd.ExecuteReader()
                tbl.Load(reader)
                conn.Close()
            End If

            If tbl.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(tbl))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    <WebMethod()>
    Public Function ShowRizFactorForooshByHavale(Imei As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim DateUpdate As DateTime
        DateUpdate = Nothing

        Dim ConnectionString As String
        ConnectionString = Connection(Imei)

        If ConnectionString <> "No Result" Then
            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            Dim reader As SqlDataReader
            Dim JSON As New CalvoNia.DatatableToJson
            Dim tbl As New DataTable()
            conn.ConnectionString = ConnectionString
            cmd.Connection = conn
            cmd.CommandType = CommandType.StoredProcedure
            Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            dt = BL.GDtTB(Qrr, ConnectionString)
            If dt.Rows.Count > 0 Then
                cmd.Parameters.AddWithValue("@imei", Imei)
                cmd.CommandTimeout = 240
                cmd.CommandText = "ShowRizFactorForooshByHavale"
                conn.Open()
                reader = cmd.ExecuteReader()
                tbl.Load(reader)
                conn.Close()
            End If

            If tbl.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(tbl))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    <WebMethod()>
    Public Function ShowRizFactorForooshByHavaleNew(Imei As String, Version As String) As String
        Dim BL As New Class1
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim Qrr As String
        Dim DateUpdate As DateTime
        DateUpdate = Nothing

        Dim ConnectionString As String
        ConnectionString = Connection(Imei)

        If ConnectionString <> "No Result" Then
            Dim conn As New SqlConnection
            Dim cmd As New SqlCommand
            Dim reader As SqlDataReader
            Dim JSON As New CalvoNia.DatatableToJson
            Dim tbl As New DataTable()
            conn.ConnectionString = ConnectionString
            cmd.Connection = conn
            cmd.CommandType = CommandType.StoredProcedure
            Qrr = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            dt = BL.GDtTB(Qrr, ConnectionString)
            If dt.Rows.Count > 0 Then
                ' "1" and "2" choose the two procedure variants with the same @imei parameter. Any
                ' other Version leaves CommandText empty, so ExecuteReader throws.
                Select Case Version
                    Case "1"
                        cmd.Parameters.AddWithValue("@imei", Imei)
                        cmd.CommandText = "ShowRizFactorForooshByHavale"
                    Case "2"
                        cmd.Parameters.AddWithValue("@imei", Imei)
                        cmd.CommandText = "ShowRizFactorForooshByHavale2"

                End Select

                cmd.CommandTimeout = 240
                conn.Open()
                reader = cmd.ExecuteReader()
                tbl.Load(reader)
                conn.Close()
            End If

            If tbl.Rows.Count > 0 Then
                setOutput(JSON.ConvertDataTableToJSON(tbl))
            Else
                setOutput("No Result")
            End If

        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs the Query text as given against the database whose connection string
    ''' GetConnectionString finds for the identifier. When rows come back, updateVaziat receives the
    ''' same connection string before the rows are returned as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function SendSms(Query As String, Imei As String) As String

        Dim BL As New Class1
        Dim dt As DataTable
        Dim ConnectionString As String
        ' When TblMainSms has no row, this returns an empty string after already writing "No
        ' Result", and the query below still runs with it.
        ConnectionString = GetConnectionString(Imei)
        dt = BL.GDtTB(Query, ConnectionString)
        Dim JSON As New CalvoNia.DatatableToJson
        If dt.Rows.Count > 0 Then
            updateVaziat(ConnectionString)
            setOutput(JSON.ConvertDataTableToJSON(dt))
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetConnectionString(imei As String) As String
        Dim BL As New Class1
        Dim dt As DataTable
        Dim qry As String
        Dim ConnectionString As String = "Data Source=" & MyIp & ";Initial Catalog=cyvirioo_online;User ID=fenlera;Password=YOUR_PASSWORD"
        Dim FldAddress As String
        ' FldAddress of the matching TblMainSms row is itself the connection string handed back.
        ' Only the first row is used if several match.
        qry = "select FldAddress from TblMainSms where FldImei='" & Replace(imei, "'", "''") & "'"
        dt = BL.GDtTB(qry, ConnectionString)
        If dt.Rows.Count > 0 Then
            FldAddress = dt.Rows(0).Item("FldAddress")
            Return FldAddress
        Else
            ' Writes "No Result" itself on a miss, so a caller that also replies can produce two
            ' outputs.
            setOutput("No Result")
            Return String.Empty
        End If


    End Function
End Class
