Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.Data.SqlClient
Imports System.Text
Imports CalvoNia
Imports System.Web.HttpContext
Imports System.Web.Services.Protocols.SoapProtocolVersion
Imports System.Net.Mail
Imports System.Data

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

#Region "Module Payment Map Lookup"
    ' Returns the modules whose items are linked to a specific IDFromTableT.
    ' Format: "OK|CODE1:Name1|CODE2:Name2|..."
    <WebMethod()>
    Public Function GetKharidModulePaidItems(ByVal IDFromTableT As Long) As String
        ' Non-positive IDs are rejected before any connection opens. Any exception, including a
        ' failed connection or query, becomes "ERROR|" plus its message, so a caller always gets
        ' one of three shapes: "OK|...", "No Result" or "ERROR|...".
        Try
            If IDFromTableT <= 0 Then
                Return "ERROR|شناسه پرداخت معتبر نیست."
            End If

            ' The connection string comes from ModuleCyviriooConnString, not from
            ' classAlmas.Connect as in the other methods of this class, so the module tables are
            ' read through a separate connection setting.
            Using Conn As New SqlConnection(ModuleCyviriooConnString())
                Conn.Open()
                Dim out As New StringBuilder()
                ' One payment map row can own many items, and each joined item becomes one
                ' CODE:Name pair. There is no ORDER BY, so the pairs come back in whatever order
                ' the server returns them.
                Using cmd As New SqlCommand("
SELECT i.fldModuleCode, i.fldName
FROM dbo.tblKharidModuleItems i
INNER JOIN dbo.tblKharidModulePaymentMap m ON m.ID = i.IDMap
WHERE m.IDFromTableT = @IDFromTableT;", Conn)
                    cmd.Parameters.Add("@IDFromTableT", SqlDbType.BigInt).Value = IDFromTableT
                    Using rdr = cmd.ExecuteReader()
                        While rdr.Read()
                            ' The separator is added only before the second and later pairs. Rows
                            ' (A1, Alpha) and (B2, Beta) build "A1:Alpha|B2:Beta", which is
                            ' returned as "OK|A1:Alpha|B2:Beta". Both fields are trimmed first.
                            If out.Length > 0 Then out.Append("|")
                            out.Append(Convert.ToString(rdr("fldModuleCode")).Trim() & ":" &
                                       Convert.ToString(rdr("fldName")).Trim())
                        End While
                    End Using
                End Using
                ' When no rows match, the reply is the bare "No Result" with no "OK|" prefix.
                If out.Length = 0 Then Return "No Result"
                Return "OK|" & out.ToString()
            End Using
        Catch ex As Exception
            Return "ERROR|" & ex.Message
        End Try
    End Function
#End Region

#Region "Module Activation Save"
    ' Saves module activations for a customer into tblMoshtariha.
    ' Activations format:
    '   "Level:ActiveCode|Level2:ActiveCode2|..."
    ' Returns "OK|<insertedCount>" or "ERROR|<message>".
    <WebMethod()>
    Public Function SaveModuleActivations(ByVal CodeMoshtari As String,
                                          ByVal CodeNarmafzar As String,
                                          ByVal Activations As String) As String
        Try
            ' The customer code is checked before the software code. An empty activation list
            ' counts as success with zero inserts and never touches the database.
            If String.IsNullOrWhiteSpace(CodeMoshtari) Then Return "ERROR|شماره مشتری معتبر نیست."
            If String.IsNullOrWhiteSpace(CodeNarmafzar) Then Return "ERROR|کد نرم‌افزار معتبر نیست."
            If String.IsNullOrWhiteSpace(Activations) Then Return "OK|0"

            Dim cust As String = CodeMoshtari.Trim()
            Dim nf As String = CodeNarmafzar.Trim()
            ' The date is computed once before the loop, so every row written by one call gets the
            ' same fldDate. It is stored as the text form of the integer that ToJalaliNumber
            ' returns.
            Dim todayInt As Integer = ToJalaliNumber(DateTime.Now)
            Dim inserted As Integer = 0

            Using Conn As New SqlConnection(ModuleCyviriooConnString())
                Conn.Open()
                ' Trace for "L1:ABC||:X|L2:": "L1:ABC" is attempted; the empty part is skipped;
                ' ":X" has its colon at index 0 and is skipped; "L2:" has an empty code and is
                ' skipped. Only the first colon splits, so "L3:A:B" gives level "L3" and code
                ' "A:B".
                Dim items = Activations.Split("|"c)
                For Each itemPart In items
                    If itemPart.Trim() = "" Then Continue For
                    Dim colonIdx As Integer = itemPart.IndexOf(":"c)
                    If colonIdx <= 0 Then Continue For
                    Dim level As String = itemPart.Substring(0, colonIdx).Trim()
                    Dim activeCode As String = itemPart.Substring(colonIdx + 1).Trim()
                    If level = "" OrElse activeCode = "" Then Continue For

                    ' IF NOT EXISTS keys rows on customer, software and level. An existing row for
                    ' that key is left untouched, even when the incoming active code differs. The
                    ' INSERT runs only when no such row exists, and only then does ExecuteNonQuery
                    ' report a positive row count. Each item is its own command with no
                    ' surrounding transaction, so an exception midway keeps earlier inserts and
                    ' returns "ERROR|..." without a count.
                    Using cmd As New SqlCommand("
IF NOT EXISTS (SELECT 1 FROM dbo.tblMoshtariha WHERE fldCodeMoshtari=@Customer AND fldCodeNarmafzar=@Narmafzar AND fldLevel=@Level)
INSERT INTO dbo.tblMoshtariha (fldCodeMoshtari, fldCodeNarmafzar, fldCodeNarmafzar2, fldDate, fldNoeSave, fldActiveCode, fldLevel, fldType)
VALUES (@Customer, @Narmafzar, @Narmafzar, @Date, N'آنلاین', @ActiveCode, @Level, N'ماژول');", Conn)
                        ' The same @Narmafzar value fills both fldCodeNarmafzar and
                        ' fldCodeNarmafzar2.
                        cmd.Parameters.Add("@Customer", SqlDbType.NVarChar, 50).Value = cust
                        cmd.Parameters.Add("@Narmafzar", SqlDbType.NVarChar, 50).Value = nf
                        cmd.Parameters.Add("@Date", SqlDbType.NVarChar, 20).Value = todayInt.ToString()
                        cmd.Parameters.Add("@ActiveCode", SqlDbType.NVarChar, 100).Value = activeCode
                        cmd.Parameters.Add("@Level", SqlDbType.NVarChar, 30).Value = level
                        Dim rows As Integer = cmd.ExecuteNonQuery()
                        ' Only rows actually inserted are counted. A reply of "OK|0" can therefore
                        ' mean every level was already present.
                        If rows > 0 Then inserted += 1
                    End Using
                Next
            End Using

            Return "OK|" & inserted.ToString()
        Catch ex As Exception
            Return "ERROR|" & ex.Message
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Each call appends one row with no duplicate check, and fldIdAndroid stays unset. Single
    ''' quotes in each value are doubled before the value is embedded, and the message text is
    ''' written as an N'' Unicode literal.
    ''' </summary>
    <WebMethod()>
    Public Function sendSmsBankToServer(ByVal CodeMoshtari As String, ByVal codeBankAndroid As String, ByVal CodeBankWindows As String, ByVal MatnBank As String)
        Dim xx As classAlmas = New classAlmas()
        xx.gAp("INSERT INTO tblRizeSmsBank
                         (fldCodeMoshtari, fldCodeBankAndroid, fldCodeBankWindows, fldMatn)
                            VALUES   ('" & Replace(CodeMoshtari, "'", "''") & "','" & Replace(codeBankAndroid, "'", "''") & "','" & Replace(CodeBankWindows, "'", "''") & "',N'" & Replace(MatnBank, "'", "''") & "')")
    End Function

    ''' <summary>
    ''' The customer code together with IdAndroid acts as a duplicate key. The row is inserted only
    ''' when the count of existing rows for that pair is zero. IdAndroid is a Long, so it is
    ''' concatenated unquoted.
    ''' </summary>
    <WebMethod()>
    Public Function sendSmsBankToServer2(ByVal CodeMoshtari As String, ByVal codeBankAndroid As String, ByVal CodeBankWindows As String, ByVal MatnBank As String, ByVal IdAndroid As Long)
        Dim xx As classAlmas = New classAlmas()
        Dim Count As Integer = xx.SingleSelect("select count(ID) from tblRizeSmsBank where fldIdAndroid=" & IdAndroid & " and fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' ")
        If Count = 0 Then
            xx.gAp("INSERT INTO tblRizeSmsBank
                         (fldCodeMoshtari, fldCodeBankAndroid, fldCodeBankWindows, fldMatn,fldIdAndroid)
                            VALUES   ('" & Replace(CodeMoshtari, "'", "''") & "','" & Replace(codeBankAndroid, "'", "''") & "','" & Replace(CodeBankWindows, "'", "''") & "',N'" & Replace(MatnBank, "'", "''") & "'," & IdAndroid & ")")
        End If
    End Function

    ''' <summary>
    ''' Same duplicate-checked insert as sendSmsBankToServer2, but the outcome is reported through
    ''' setOutput instead of being silently dropped.
    ''' </summary>
    <WebMethod()>
    Public Function sendSmsBankToServer3(ByVal CodeMoshtari As String, ByVal codeBankAndroid As String, ByVal CodeBankWindows As String, ByVal MatnBank As String, ByVal IdAndroid As Long)
        Dim xx As classAlmas = New classAlmas()
        Dim Count As Integer = xx.SingleSelect("select count(ID) from tblRizeSmsBank where fldIdAndroid=" & IdAndroid & " and fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' ")
        If Count = 0 Then
            xx.gAp("INSERT INTO tblRizeSmsBank
                         (fldCodeMoshtari, fldCodeBankAndroid, fldCodeBankWindows, fldMatn,fldIdAndroid)
                            VALUES   ('" & Replace(CodeMoshtari, "'", "''") & "','" & Replace(codeBankAndroid, "'", "''") & "','" & Replace(CodeBankWindows, "'", "''") & "',N'" & Replace(MatnBank, "'", "''") & "'," & IdAndroid & ")")
            ' After inserting, the rows for the pair are counted again. "Ok" is reported only when
            ' exactly one row exists. "No Result" covers both zero rows and more than one row,
            ' such as when a parallel call inserted the same pair in between.
            Count = xx.SingleSelect("select count(ID) from tblRizeSmsBank where fldIdAndroid=" & IdAndroid & " and fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' ")
            If Count = 1 Then
                setOutput("Ok")
            Else
                setOutput("No Result")
            End If

        Else
            ' "Is Exist" means the pair was already stored and nothing was inserted.
            setOutput("Is Exist")
        End If
    End Function

    <WebMethod()>
    Public Function getSmsBankFromServer(ByVal CodeMoshtari As String) As String
        Dim xx As classAlmas = New classAlmas()
        ' This runs as its own statement before the locked batch. It strips every double-quote
        ' character from the customer's pending (fldVaziat='no') message texts, so the JSON built
        ' below receives texts without them.
        xx.gAp("update tblRizeSmsBank set fldMatn=Replace(fldMatn,'""','')  Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no'")
        ' In one batch, UPDLOCK and HOLDLOCK keep the pending rows locked until COMMIT while they
        ' are read and then marked 'send'. A concurrent call for the same customer waits on those
        ' locks and then finds the rows already marked. Rows become 'send' as soon as they are
        ' read here, whether or not the client receives the response.
        Dim dt As DataTable = xx.GDtTB("BEGIN TRAN; SELECT    fldCodeMoshtari, fldCodeBankAndroid, fldCodeBankWindows, fldMatn, fldVaziat, fldDatetime,fldSharh
                            From tblRizeSmsBank WITH (UPDLOCK, HOLDLOCK) Where fldCodeMoshtari ='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no';
                            update tblRizeSmsBank set fldVaziat='send' Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no'; COMMIT;")
        Dim dj As DatatableToJson = New DatatableToJson()
        ' No pending rows gives "No Result" rather than an empty JSON array.
        If dt.Rows.Count > 0 Then
            Return dj.ConvertDataTableToJSON(dt)
        Else
            Return "No Result"
        End If

    End Function

    <WebMethod()>
    Public Function getSmsBankFromServerEncript(ByVal CodeMoshtari As String) As String
        Dim xx As classAlmas = New classAlmas()
        xx.gAp("update tblRizeSmsBank set fldMatn=Replace(fldMatn,'""','')  Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no'")
        ' Same read-and-mark batch as getSmsBankFromServer. Any call to either method consumes the
        ' customer's pending rows for both.
        Dim dt As DataTable = xx.GDtTB("BEGIN TRAN; SELECT    fldCodeMoshtari, fldCodeBankAndroid, fldCodeBankWindows, fldMatn, fldVaziat, fldDatetime,fldSharh
                            FROM         tblRizeSmsBank WITH (UPDLOCK, HOLDLOCK) Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no';
                            update tblRizeSmsBank set fldVaziat='send' Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no'; COMMIT;")
        Dim dj As DatatableToJson = New DatatableToJson()
        If dt.Rows.Count > 0 Then
            Dim js As String = dj.ConvertDataTableToJSON(dt)
            ' Only the JSON passes through EncryptionDecryption.encrypt. The "No Result" reply is
            ' returned as plain text, so the client must check for it before decrypting.
            js = EncryptionDecryption.encrypt(js)
            Return js
        Else
            Return "No Result"
        End If

    End Function
    <WebMethod()>
    Public Function getSmsBankFromServerEncriptForDivar(ByVal CodeMoshtari As String) As String
        Dim xx As classAlmas = New classAlmas()
        ' All three statements add fldCodeBankAndroid=30. Pending rows with other codes keep
        ' fldVaziat='no' for the other readers. This SELECT also leaves out fldSharh.
        xx.gAp("update tblRizeSmsBank set fldMatn=Replace(fldMatn,'""','')  Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no' and fldCodeBankAndroid=30")
        Dim dt As DataTable = xx.GDtTB("BEGIN TRAN; SELECT    fldCodeMoshtari, fldCodeBankAndroid, fldCodeBankWindows, fldMatn, fldVaziat, fldDatetime
                            FROM         tblRizeSmsBank WITH (UPDLOCK, HOLDLOCK) Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no' and fldCodeBankAndroid=30;
                            update tblRizeSmsBank set fldVaziat='send' Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "' and fldVaziat='no' and fldCodeBankAndroid=30; COMMIT;")
        Dim dj As DatatableToJson = New DatatableToJson()
        If dt.Rows.Count > 0 Then
            Dim js As String = dj.ConvertDataTableToJSON(dt)
            js = EncryptionDecryption.encrypt(js)
            Return js
        Else
            Return "No Result"
        End If

    End Function
    <WebMethod()>
    Public Function getListeBankFromServer() As String
        Dim xx As classAlmas = New classAlmas()
        Dim dt As DataTable = New DataTable()
        ' Reads the whole bank list. The result goes out through setOutput, as JSON or "No
        ' Result", instead of as the function's return value.
        dt = xx.GDtTB("SELECT ID,fldCodeBank, fldNameBank,fldShomareSms FROM tblListeBankSms")
        Dim dj As DatatableToJson = New DatatableToJson()
        If dt.Rows.Count > 0 Then

            setOutput(dj.ConvertDataTableToJSON(dt))

        Else
            setOutput("No Result")

        End If


    End Function

    '''''''''''''''''''''''''''''________________Pay
    <WebMethod()>
    Public Function GetPayResultById(ByVal Id As Long) As String
        Dim xx As classAlmas = New classAlmas
        ' Id is a Long, so it is concatenated into the WHERE clause unquoted.
        Dim sql As String = "Select * from T1 where Id=" & Id

        Try
            Dim dt As DataTable = xx.GDtTB(sql)
            If dt.Rows.Count > 0 Then
                ' Outcomes through the String return: RefCode when IsPay is True, "-1" when the
                ' row exists but is unpaid, "0" when no row has that Id. A null IsPay makes the
                ' comparison throw, which lands in the catch and returns "Error".
                If dt.Rows(0)("IsPay") = True Then

                    Return dt.Rows(0)("RefCode")

                Else
                    Return -1
                End If
            Else
                Return 0
            End If

        Catch ex As Exception
            Return "Error"
        End Try

    End Function

    '____________________________ GetAghsatOnline
    <WebMethod()>
    Public Function GetAghsatOnline(ByVal CodeMoshtari As String) As String
        Dim xx As classAlmas = New classAlmas
        ' The inner join drops installment rows whose IDFromTableT has no matching T1 row. Results
        ' are sorted by fldDate ascending. The customer code has its quotes doubled before being
        ' placed into {0}.
        Dim sql As String = String.Format("SELECT   tblAghsatOnline.fldCodeMoshtari, tblAghsatOnline.fldVam, tblAghsatOnline.fldGhest, tblAghsatOnline.fldDate, tblAghsatOnline.IDFromTableT, T1.RefCode, 
                            T1.IsPay, T1.Link, T1.Price, tblAghsatOnline.ID
                            FROM         tblAghsatOnline INNER JOIN
                                                     T1 ON tblAghsatOnline.IDFromTableT = T1.Id
                            WHERE     (tblAghsatOnline.fldCodeMoshtari = '{0}')
                            ORDER BY tblAghsatOnline.fldDate", Replace(CodeMoshtari, "'", "''"))

        Try
            Dim dt As DataTable = xx.GDtTB(sql)
            Dim dj As DatatableToJson = New DatatableToJson()
            If dt.Rows.Count > 0 Then
                Return dj.ConvertDataTableToJSON(dt)
            Else
                Return "No Result"
            End If

        Catch ex As Exception
            Return "Error"
        End Try

    End Function
    '___________________TABLIGH
    <WebMethod()>
    Public Function GetTabligh() As String
        Dim xx As classAlmas = New classAlmas
        ' Returns every row and column of tblTabligh as JSON.
        Dim sql As String = "SELECT   *   FROM   tblTabligh"

        Try
            Dim dt As DataTable = xx.GDtTB(sql)
            Dim dj As DatatableToJson = New DatatableToJson()
            If dt.Rows.Count > 0 Then
                Return dj.ConvertDataTableToJSON(dt)
            Else
                Return "No Result"
            End If

        Catch ex As Exception
            Return "Error"
        End Try

    End Function

    ''----------GetWebinar
    <WebMethod()>
    Public Function getWebinarAllData(ByVal CodeMoshtari As String, ByVal datenow As String) As String


        ' The GetWebinarInfo stored procedure serves both this list call and getWebinarOneData.
        ' Here @id is 0 and @date comes from the caller, while getWebinarOneData sends an empty
        ' date and a real id.
        Dim xx As classAlmas = New classAlmas()
        Dim dt As DataTable = New DataTable()
        Dim list As DataTable = New DataTable()
        Dim tokenstr As String = ""

        Dim db As SqlConnection = New SqlConnection()
        Dim cmd As SqlCommand = New SqlCommand()

        Try
            db.ConnectionString = xx.Connect()
            cmd.Connection = db
            cmd.CommandType = CommandType.StoredProcedure
            ' AddWithValue infers the SQL type from the .NET value, so the date goes over as
            ' NVarChar text.
            cmd.Parameters.AddWithValue("@date", datenow)
            cmd.Parameters.AddWithValue("@id", 0)
            cmd.Parameters.AddWithValue("@CodeMoshtari", CodeMoshtari)
            ' The 240-second timeout covers the stored procedure's run and matches the other
            ' procedure calls in this class.
            cmd.CommandTimeout = 240
            cmd.CommandText = "GetWebinarInfo"
            db.Open()

            Dim sdr As SqlDataReader
            Dim ds As DataTable = New DataTable()
            ' Load consumes the reader into a DataTable inside Try/Finally, so the connection
            ' closes even when ExecuteReader or Load throws. The outer Catch then turns that
            ' exception into "Error".
            Try
                sdr = cmd.ExecuteReader

                ds.Load(sdr)
            Finally
                db.Close()
            End Try

            Dim dj As DatatableToJson = New DatatableToJson()
            If ds.Rows.Count > 0 Then
                Return dj.ConvertDataTableToJSON(ds)
            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "Error"
        End Try

    End Function
    <WebMethod()>
    Public Function getWebinarOneData(ByVal CodeMoshtari As String, ByVal id As Integer) As String


        Dim xx As classAlmas = New classAlmas()
        Dim dt As DataTable = New DataTable()
        Dim list As DataTable = New DataTable()
        Dim tokenstr As String = ""

        Dim db As SqlConnection = New SqlConnection()
        Dim cmd As SqlCommand = New SqlCommand()

        Try
            db.ConnectionString = xx.Connect()
            cmd.Connection = db
            cmd.CommandType = CommandType.StoredProcedure
            ' The empty date and the specific id select one webinar through the same procedure
            ' that getWebinarAllData calls with id 0.
            cmd.Parameters.AddWithValue("@date", "")
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@CodeMoshtari", CodeMoshtari)
            cmd.CommandTimeout = 240
            cmd.CommandText = "GetWebinarInfo"
            db.Open()

            Dim sdr As SqlDataReader
            Dim ds As DataTable = New DataTable()
            Try
                sdr = cmd.ExecuteReader

                ds.Load(sdr)
            Finally
                db.Close()
            End Try

            Dim dj As DatatableToJson = New DatatableToJson()
            If ds.Rows.Count > 0 Then
                Return dj.ConvertDataTableToJSON(ds)
            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "Error"
        End Try

    End Function


    ''''''''''''''''''''''--------GetIp
    <WebMethod()>
    Public Function GetIP(ByVal Pass As String) As DataTable
        Dim xx As classAlmas = New classAlmas
        ' Pass has its quotes doubled and is matched against tblSetting.
        Dim sql As String = String.Format("Select IP,fldFrame,fldPort from tblSetting where Pass = '{0}'", Replace(Pass, "'", "''"))

        Try

            Dim dt As DataTable
            ' The table is given the name "dt" because a DataTable returned from a web method must
            ' have a name to be serialized. Typed columns give the client a fixed schema even when
            ' no row matches.
            Dim dt2 As New DataTable("dt")
            dt2.Columns.Add("IP", Type.GetType("System.String"))
            dt2.Columns.Add("fldFrame", Type.GetType("System.Int32"))
            dt2.Columns.Add("fldPort", Type.GetType("System.Int32"))
            dt = xx.GDtTB(sql)


            ' Only the first matching row is copied. No match returns the empty table with its
            ' three columns.
            If dt.Rows.Count > 0 Then
                Dim dre As DataRow
                dre = dt2.NewRow
                dre("IP") = dt.Rows(0)("IP")
                dre("fldFrame") = dt.Rows(0)("fldFrame")
                ' The fldFrame and fldPort columns are Int32, so a stored value that cannot
                ' convert throws into the catch. The catch writes "No Result" through setOutput
                ' and returns Nothing.
                dre("fldPort") = dt.Rows(0)("fldPort")
                dt2.Rows.Add(dre)
            End If
            Return dt2

        Catch ex As Exception
            setOutput("No Result")
            Return Nothing

        End Try

    End Function

    <WebMethod()>
    Public Function WebinarRes(ByVal CodeMoshtari As String, ByVal Shomare As String, ByVal id As Integer, ByVal flag As Integer) As String
        Dim xx As classAlmas = New classAlmas()
        Dim dt As DataTable = New DataTable()
        Dim list As DataTable = New DataTable()
        Dim tokenstr As String = ""
        ' The Using blocks dispose the command and close the connection. There is no Try, so any
        ' database exception reaches the client as a SOAP fault rather than a string.
        Using db As SqlConnection = New SqlConnection(xx.Connect)
            Using cmd As SqlCommand = New SqlCommand("WebinarRes", db)

                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CodeMoshtari", CodeMoshtari)
                cmd.Parameters.AddWithValue("@Shomare", Shomare)
                cmd.Parameters.AddWithValue("@WebinarID", id)
                cmd.Parameters.AddWithValue("@flag", flag)
                ' @Res is a VarChar(2000) output parameter. Its value exists only after
                ' ExecuteNonQuery returns.
                cmd.Parameters.Add("@Res", SqlDbType.VarChar, 2000)
                cmd.Parameters("@Res").Direction = ParameterDirection.Output
                cmd.CommandTimeout = 240
                db.Open()


                cmd.ExecuteNonQuery()
                ' Convert.ToString turns a DBNull output into an empty string rather than
                ' throwing.
                Dim Res As String = Convert.ToString(cmd.Parameters("@Res").Value)


                Return Res
            End Using

        End Using
    End Function

    <WebMethod()>
    Public Function GetWebinarInfo(ByVal CodeMoshtari As String, ByVal StrDate As String) As String
        Dim xx As classAlmas = New classAlmas
        ' CodeMoshtari is not used. The query matches GetPayByDate's, returning T1 rows whose
        ' fldLastDateUpdate is greater than StrDate. StrDate is embedded as a quoted literal, so
        ' the server compares it according to that column's type.
        Dim sql As String = "Select * from T1 where fldLastDateUpdate >'" & Replace(StrDate, "'", "''") & "'"

        Try
            Dim dt As DataTable = xx.GDtTB(sql)
            Dim dj As DatatableToJson = New DatatableToJson()
            If dt.Rows.Count > 0 Then
                Return dj.ConvertDataTableToJSON(dt)
            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "Error"
        End Try

    End Function
    <WebMethod()>
    Public Function GetPayByDate(ByVal StrDate As String) As String
        Dim xx As classAlmas = New classAlmas
        ' Same query as GetWebinarInfo: T1 rows whose fldLastDateUpdate is greater than StrDate,
        ' or "No Result".
        Dim sql As String = "Select * from T1 where fldLastDateUpdate >'" & Replace(StrDate, "'", "''") & "'"

        Try
            Dim dt As DataTable = xx.GDtTB(sql)
            Dim dj As DatatableToJson = New DatatableToJson()
            If dt.Rows.Count > 0 Then
                Return dj.ConvertDataTableToJSON(dt)
            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "Error"
        End Try

    End Function
    '''''-----SaveAghsatOnline
    <WebMethod()>
    Public Function SaveAghsatOnline(ByVal fldCodeMoshtari As String, ByVal fldVam As Long, ByVal fldGhest As Integer, ByVal fldDate As Integer, ByVal IDFromTableT As Long) As Long
        Dim xx As classAlmas = New classAlmas()
        Dim db As SqlConnection = New SqlConnection()
        Dim cmd As SqlCommand = New SqlCommand()
        Try
            db.ConnectionString = xx.Connect()
            cmd.Connection = db
            cmd.CommandType = CommandType.StoredProcedure
            ' @flagSabt is registered as an output but never read. The caller gets only @IDOutPut.
            cmd.Parameters.AddWithValue("@fldCodeMoshtari", fldCodeMoshtari)
            cmd.Parameters.AddWithValue("@fldVam", fldVam)
            cmd.Parameters.AddWithValue("@fldGhest", fldGhest)
            cmd.Parameters.AddWithValue("@fldDate", fldDate)
            cmd.Parameters.AddWithValue("@IDFromTableT", IDFromTableT)
            cmd.Parameters.Add("@flagSabt", SqlDbType.Int)
            cmd.Parameters("@flagSabt").Direction = ParameterDirection.Output
            cmd.Parameters.Add("@IDOutPut", SqlDbType.Int)
            cmd.Parameters("@IDOutPut").Direction = ParameterDirection.Output
            cmd.CommandTimeout = 240
            cmd.CommandText = "SaveAghsatOnline"
            db.Open()
            cmd.ExecuteNonQuery()
            ' The Int output goes through Convert.ToString and then implicit conversion to Long. A
            ' DBNull output becomes "" and fails that conversion, which falls into the empty
            ' Catch.
            Dim IDOutPut As Long = Convert.ToString(cmd.Parameters("@IDOutPut").Value)
            ' Both branches return the same value. Because the empty Catch lets the function end
            ' without a Return, an exception also yields the Long default of 0, so 0 covers both
            ' "no ID" and failure.
            If IDOutPut <> 0 Then
                Return IDOutPut
            Else
                Return 0
            End If
        Catch ex As Exception

        Finally
            ' The Finally closes the connection on both the success path and the
            ' swallowed-exception path.
            db.Close()
        End Try

    End Function

    ''---------SavePay
    <WebMethod()>
    Public Function SavePay(ByVal Name As String, ByVal Mobile As String, ByVal Price As String, Link As String) As Long
        Dim xx As classAlmas = New classAlmas()
        Dim db As SqlConnection = New SqlConnection()
        Dim cmd As SqlCommand = New SqlCommand()
        Try
            db.ConnectionString = xx.Connect()
            cmd.Connection = db
            cmd.CommandType = CommandType.StoredProcedure
            ' Price is sent as a string, and the procedure's own parameter type decides how it is
            ' converted.
            cmd.Parameters.AddWithValue("@Name", Name)
            cmd.Parameters.AddWithValue("@Mobile", Mobile)
            cmd.Parameters.AddWithValue("@Price", Price)
            cmd.Parameters.AddWithValue("@Link", Link)
            cmd.Parameters.Add("@flagSabt", SqlDbType.Int)
            cmd.Parameters("@flagSabt").Direction = ParameterDirection.Output
            cmd.Parameters.Add("@IDOutPut", SqlDbType.Int)
            cmd.Parameters("@IDOutPut").Direction = ParameterDirection.Output
            cmd.CommandTimeout = 240
            cmd.CommandText = "InsertPay"
            db.Open()
            cmd.ExecuteNonQuery()
            ' Same output handling as SaveAghsatOnline. A DBNull or any exception ends as a return
            ' of 0, the same as a zero @IDOutPut from InsertPay.
            Dim IDOutPut As Long = Convert.ToString(cmd.Parameters("@IDOutPut").Value)
            If IDOutPut <> 0 Then
                Return IDOutPut
            Else
                Return 0
            End If
        Catch ex As Exception

        Finally
            db.Close()
        End Try

    End Function
End Class
