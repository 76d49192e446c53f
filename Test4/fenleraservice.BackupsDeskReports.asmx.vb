Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports System.Web.Security

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Looks up the tblFtpPic rows that match both the customer code and the type. It sends them to
    ''' setOutput as JSON, or sends the text "No Result" when nothing matches. The reply travels
    ''' through setOutput, not through the function's return value.
    ''' </summary>
    <WebMethod()>
    Public Function GetPicFTPForAndroid(ByVal CodeMoshtari As String, ByVal Type As String) As String

        Dim gc As New Class1
        Dim dt As DataTable
        ' Param(4) creates five slots, 0 through 4, because Visual Basic array bounds are
        ' inclusive. Only the first four are used, one for each placeholder in the connection
        ' string template.
        Dim Cnstr, Param(4) As String
        Param(0) = MyIp
        Param(1) = "cyvirioo_online"
        Param(2) = "serviceuser"
        Param(3) = "YOUR_DB_PASSWORD"
        ' String.Format fills {0} through {3} in order: server, catalog, user, password. Every
        ' method in this class builds the same string. ADO.NET pools connections by exact
        ' connection string, so these methods share one pool, capped at 500 connections by Max
        ' Pool Size.
        Cnstr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Cnstr = String.Format(Cnstr, Param(0), Param(1), Param(2), Param(3))

        Try
            ' Each single quote in the inputs is doubled so the value stays inside its SQL
            ' literal. For example, the input O'B becomes 'O''B' in the statement. Both filters
            ' must match for a row to be returned.
            Dim Query As String = "SELECT     Id, fldFtpAddress, fldCodeMoshtari, fldUsername, fldPassword, fldLink,fldType FROM  tblFtpPic where fldCodeMoshtari = '" & Replace(CodeMoshtari, "'", "''") & "' and fldType='" & Replace(Type, "'", "''") & "' "
            dt = gc.GDtTB(Query, Cnstr)
            Dim a As New CalvoNia.DatatableToJson
            ' The JSON conversion runs only when at least one row came back. With zero rows, the
            ' caller gets the plain text "No Result" instead of an empty JSON array.
            If dt.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Stores one backup link per customer number as a select-then-write upsert. If no row exists,
    ''' the link is inserted and the result is "Insert OK". If a row exists, its link is overwritten
    ''' and the result is "Update OK". Any exception returns "No Result".
    ''' </summary>
    <WebMethod()>
    Public Function SaveLinkeBackupUser(ByVal ShomareMoshtari As String, ByVal Link As String) As String
        Dim gc As New Class1
        Dim dt As DataTable
        Dim Cnstr, Param(4) As String
        Param(0) = MyIp
        Param(1) = "cyvirioo_online"
        Param(2) = "serviceuser"
        Param(3) = "YOUR_DB_PASSWORD"
        Cnstr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Cnstr = String.Format(Cnstr, Param(0), Param(1), Param(2), Param(3))

        Try
            ' The row count from this lookup is the only thing that decides between insert and
            ' update. The selected columns are not read afterwards.
            Dim query As String = "SELECT   ID, fldShomareMoshtari, fldLink, fldDate FROM tblLinkeBackupUser where fldShomareMoshtari='" & Replace(ShomareMoshtari, "'", "''") & "'"
            dt = gc.GDtTB(query, Cnstr)
            If dt.Rows.Count = 0 Then
                ' The insert supplies only the number and the link. Every other column, including
                ' fldDate, gets whatever the table itself provides.
                query = "Insert into tblLinkeBackupUser(fldShomareMoshtari,fldLink) Values('" & Replace(ShomareMoshtari, "'", "''") & "','" & Replace(Link, "'", "''") & "')"
                gc.gAp(query, Cnstr)
                Return "Insert OK"
            Else
                ' The update matches on the number alone, so if several rows share that number,
                ' all of them receive the new link.
                query = "Update tblLinkeBackupUser Set                       
                      fldLink='" & Replace(Link, "'", "''") & "' 
                      where  fldShomareMoshtari='" & Replace(ShomareMoshtari, "'", "''") & "'"
                gc.gAp(query, Cnstr)
                Return "Update OK"
            End If
        Catch ex As Exception
            ' A failure in the lookup, the insert or the update all end up here. The caller sees
            ' the same "No Result" text no matter which step failed.
            Return "No Result"
        End Try
    End Function
    ''' <summary>
    ''' Follows the same upsert flow as SaveLinkeBackupUser but also writes fldSharh. The insert and
    ''' the update both set it, so an update replaces the previous text.
    ''' </summary>
    <WebMethod()>
    Public Function SaveLinkeBackupUser2(ByVal ShomareMoshtari As String, ByVal Link As String, ByVal Sharh As String) As String
        Dim gc As New Class1
        Dim dt As DataTable
        Dim Cnstr, Param(4) As String
        Param(0) = MyIp
        Param(1) = "cyvirioo_online"
        Param(2) = "serviceuser"
        Param(3) = "YOUR_DB_PASSWORD"
        Cnstr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Cnstr = String.Format(Cnstr, Param(0), Param(1), Param(2), Param(3))

        Try
            Dim query As String = "SELECT   ID, fldShomareMoshtari, fldLink, fldDate,fldSharh FROM tblLinkeBackupUser where fldShomareMoshtari='" & Replace(ShomareMoshtari, "'", "''") & "'"
            dt = gc.GDtTB(query, Cnstr)
            If dt.Rows.Count = 0 Then
                ' The N prefix makes fldSharh an nvarchar literal, so non-Latin text survives the
                ' insert. The number and the link are sent as plain varchar literals.
                query = "Insert into tblLinkeBackupUser(fldShomareMoshtari,fldLink,fldSharh) Values('" & Replace(ShomareMoshtari, "'", "''") & "','" & Replace(Link, "'", "''") & "',N'" & Replace(Sharh, "'", "''") & "')"
                gc.gAp(query, Cnstr)
                Return "Insert OK"
            Else
                ' The update sets both the link and fldSharh on every row carrying this number.
                ' Doubled quotes are applied to each value, as in the insert.
                query = "Update tblLinkeBackupUser Set                       
                      fldLink='" & Replace(Link, "'", "''") & "' ,fldSharh=N'" & Replace(Sharh, "'", "''") & "'  
                      where  fldShomareMoshtari='" & Replace(ShomareMoshtari, "'", "''") & "'"
                gc.gAp(query, Cnstr)
                Return "Update OK"
            End If
        Catch ex As Exception
            Return "No Result"
        End Try
    End Function

    ''' <summary>
    ''' Adds one row per call with no existence check. Calling it twice with the same code leaves
    ''' two rows in tblLogBelnenoDesk.
    ''' </summary>
    <WebMethod()>
    Public Function SaveLogBelnenoDesk(ByVal fldCodeMoshtari As String) As String
        Dim gc As New Class1
        Dim Cnstr, Param(4) As String
        Param(0) = MyIp
        Param(1) = "cyvirioo_online"
        Param(2) = "serviceuser"
        Param(3) = "YOUR_DB_PASSWORD"

        Cnstr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Cnstr = String.Format(Cnstr, Param(0), Param(1), Param(2), Param(3))
        Try
            ' Only fldCodeMoshtari is supplied; the other columns are left to the table's own
            ' values.
            Dim Query As String = "Insert into tblLogBelnenoDesk(fldCodeMoshtari) Values('" & Replace(fldCodeMoshtari, "'", "''") & "')"
            gc.gAp(Query, Cnstr)
            Return "Insert OK"
        Catch ex As Exception
            Return "No Result"
        End Try

    End Function

    ''' <summary>
    ''' Appends a row to tblSharingDesk for the given host ID. Like SaveLogBelnenoDesk, it never
    ''' checks for an earlier row, so repeated IDs produce repeated rows.
    ''' </summary>
    <WebMethod()>
    Public Function SaveSharingDesk(ByVal fldHostID As String) As String
        Dim gc As New Class1

        Dim Cnstr, Param(4) As String
        Param(0) = MyIp
        Param(1) = "cyvirioo_online"
        Param(2) = "serviceuser"
        Param(3) = "YOUR_DB_PASSWORD"
        Cnstr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Cnstr = String.Format(Cnstr, Param(0), Param(1), Param(2), Param(3))
        Try

            Dim Query As String = "Insert into tblSharingDesk(fldHostID) Values('" & Replace(fldHostID, "'", "''") & "')"
            gc.gAp(Query, Cnstr)
            Return "Insert OK"
        Catch ex As Exception
            Return "No Result"
        End Try
    End Function

    ''' <summary>
    ''' Runs the SharingDesk stored procedure and copies three of its columns into a freshly built
    ''' table that is returned to the caller. On an empty result or an exception, it also sends "No
    ''' Result" through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function GetSharingDesk() As DataTable
        Dim gc As New Class1
        Dim dt As New DataTable
        Dim Cnstr, Param(4) As String
        Param(0) = MyIp
        Param(1) = "cyvirioo_online"
        Param(2) = "serviceuser"
        Param(3) = "YOUR_DB_PASSWORD"
        Cnstr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Cnstr = String.Format(Cnstr, Param(0), Param(1), Param(2), Param(3))
        ' The table gets the name "dt" because a DataTable returned from a web method is
        ' serialized to XML, and that serialization needs a TableName.
        Dim dt1 As New DataTable("dt")
        ' The schema is fixed here: Id as Int64 and the other two columns as strings. The shape of
        ' the reply therefore does not depend on whatever extra columns the procedure returns.
        dt1.Columns.Add("Id", Type.GetType("System.Int64"))

        dt1.Columns.Add("fldHostID", Type.GetType("System.String"))
        ' flddatetime is a string column, so whatever value the procedure supplies is converted to
        ' text when it is copied into the row.
        dt1.Columns.Add("flddatetime", Type.GetType("System.String"))

        Try

            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            con.ConnectionString = Cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            ' 240 seconds replaces the ADO.NET default command timeout of 30 seconds, leaving room
            ' for a slow procedure.
            cmd.CommandTimeout = 240
            cmd.CommandText = "SharingDesk"
            con.Open()
            Dim dr As SqlClient.SqlDataReader
            ' The Finally block closes the connection even when ExecuteReader or Load throws, and
            ' the exception then reaches the outer Catch.
            Try
                dr = cmd.ExecuteReader
                ' Load reads every row from the reader into dt before the connection is closed, so
                ' the copy loop below works only on in-memory data.
                dt.Load(dr)
            Finally
                con.Close()
            End Try
            If dt.Rows.Count > 0 Then

                ' Each source row becomes one new row in dt1, copied column by column by name. If
                ' the procedure's result lacks any of these three names, an exception is raised
                ' and handled by the outer Catch.
                For i = 0 To dt.Rows.Count - 1

                    Dim row As DataRow = dt1.NewRow()
                    row("Id") = dt.Rows(i)("Id")
                    row("fldHostID") = dt.Rows(i)("fldHostID")
                    row("flddatetime") = dt.Rows(i)("flddatetime")
                    dt1.Rows.Add(row)
                Next

            Else
                ' With zero rows, "No Result" goes to setOutput, but execution continues and the
                ' empty, already-named dt1 is still returned.
                setOutput("No Result")
            End If
            Return dt1
        Catch ex As Exception
            setOutput("No Result")

        End Try
    End Function

    ''' <summary>
    ''' Returns the stored link and fldSharh for one customer number as a named table with just
    ''' those two columns.
    ''' </summary>
    <WebMethod()>
    Public Function GetLinkeBackupUser(ByVal ShomareMoshtari As String) As DataTable
        Dim gc As New Class1
        Dim dt As DataTable
        Dim Cnstr, Param(4) As String
        Param(0) = MyIp
        Param(1) = "cyvirioo_online"
        Param(2) = "serviceuser"
        Param(3) = "YOUR_DB_PASSWORD"
        Cnstr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Cnstr = String.Format(Cnstr, Param(0), Param(1), Param(2), Param(3))

        Try
            Dim dt0 As New DataTable("dtBackupLink")
            dt0.Columns.Add("fldLink", Type.GetType("System.String"))
            dt0.Columns.Add("fldSharh", Type.GetType("System.String"))
            Dim query As String = "SELECT   ID, fldShomareMoshtari, fldLink, fldDate,fldSharh FROM tblLinkeBackupUser where fldShomareMoshtari='" & Replace(ShomareMoshtari, "'", "''") & "'"
            dt = gc.GDtTB(query, Cnstr)
            ' Only the first matching row is copied; any further rows for the same number are
            ' ignored.
            If dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt0.NewRow()
                dr("fldLink") = dt.Rows(0)("fldLink")
                dr("fldSharh") = dt.Rows(0)("fldSharh")
                dt0.Rows.Add(dr)
            End If
            ' When nothing matches, this is an empty table with both columns defined, not Nothing.
            Return dt0
        Catch ex As Exception
            setOutput("No Result")
        End Try
        ' This line is reached only after the Catch has run, so Nothing signals a failure rather
        ' than an empty result.
        Return Nothing
    End Function

#Region "Dor Jadid"

    ''' <summary>
    ''' Runs the query text exactly as received against the database that Connection chooses for the
    ''' given Imei. The rows are sent to setOutput as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function GetAndroid(ByVal Query As String, ByVal Imei As String) As String
        Dim gc As New Class1
        Dim dt As DataTable

        ' Connection(Imei) returns either a connection string or the text "No Result". That text
        ' is the only failure signal checked here and in every method below that calls Connection.
        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then

            dt = gc.GDtTB(Query, cnstr)

            Dim a As New CalvoNia.DatatableToJson
            If dt.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        ' The data has already gone out through setOutput, so the return value is always an empty
        ' string.
        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds a filter from the optional visitor code and date bounds, then returns the matching
    ''' GPS rows, joined with the visitor's FldN_Visitor, as JSON through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function GetGPSVisitor(ByVal Imei As String, ByVal CodeVisitor As String, ByVal DateAz As String, ByVal DateTa As String) As String
        Dim gc As New Class1
        Dim dt As DataTable
        Dim cWhere As String = ""
        ' CLng turns each non-empty input into a Long before it is joined into the SQL text. Text
        ' that is not a number throws here, before any database work, and this method has no
        ' Catch.
        If CodeVisitor <> "" Then
            cWhere = " and FldVisitor=" & CLng(CodeVisitor)
        End If
        ' Each date clause is chosen by which bounds are non-empty. For example, CodeVisitor "7",
        ' DateAz "100" and DateTa "" give " and FldVisitor=7 and FldTarikh >= 100". With both
        ' dates present, a between clause includes both ends.
        If DateAz <> "" And DateTa <> "" Then
            cWhere = cWhere & " and FldTarikh between " & CLng(DateAz) & " and " & CLng(DateTa)
        ElseIf DateAz <> "" Then
            cWhere = cWhere & " and FldTarikh >= " & CLng(DateAz)
        ElseIf DateTa <> "" Then
            cWhere = cWhere & " and FldTarikh <= " & CLng(DateTa)
        End If

        ' The subquery keeps only visitors whose tblSetting row has an FldImei longer than five
        ' characters. cWhere always starts with " and", so it can be appended directly after this
        ' condition.
        Dim Query As String = "select TblGpsVisitor.*,tblSetting.FldN_Visitor 
              from TblGpsVisitor inner join tblSetting
                ON TblGpsVisitor.FldVisitor=tblSetting.FldC_Visitor
                where FldVisitor in (select FldC_Visitor from tblSetting where len(FldImei)>5) " & cWhere

        Dim cnstr As String = Connection(Imei)

        If (cnstr <> "No Result") Then

            dt = gc.GDtTB(Query, cnstr)

            Dim a As New CalvoNia.DatatableToJson
            If dt.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Totals the tblPishPishFaktor quantities and prices for each fldSharhKala for one visitor
    ''' code and an optional date range. The result goes to setOutput as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportVisitor(ByVal Imei As String, ByVal CodeVisitor As String, ByVal DateAz As String, ByVal DateTa As String) As String
        Dim gc As New Class1
        Dim dt As DataTable
        Dim cWhere As String = ""
        ' The visitor filter is always present: an empty code becomes 0. This guarantees the where
        ' clause is never empty when the date clauses are appended with " and".
        If CodeVisitor <> "" Then
            cWhere = " fldCodeVasete=" & CLng(CodeVisitor)
        Else
            ' Assigning the number 0 to this String parameter stores the text "0", which CLng then
            ' turns back into 0.
            CodeVisitor = 0
            cWhere = " fldCodeVasete=" & CLng(CodeVisitor)
        End If
        If DateAz <> "" And DateTa <> "" Then
            cWhere = cWhere & " and fldDate between " & CLng(DateAz) & " and " & CLng(DateTa)
        ElseIf DateAz <> "" Then
            cWhere = cWhere & " and fldDate >= " & CLng(DateAz)
        ElseIf DateTa <> "" Then
            cWhere = cWhere & " and fldDate <= " & CLng(DateTa)
        End If

        ' fldTedadKol adds the summed single units to the summed cartons multiplied by each item's
        ' units per carton from tblKala. For example, 3 singles plus 2 cartons of an item with 12
        ' per carton gives 3 + 24 = 27.
        Dim Query As String = "select fldSharhKala,
	sum(cast(tblPishPishFaktor.fldTedadJoz as int)) as fldTedadJoz,
	sum(cast(tblPishPishFaktor.fldTedadCarton as int)) as fldTedadCarton,
	(sum(cast(tblPishPishFaktor.fldTedadJoz as int))+sum(cast(tblPishPishFaktor.fldTedadCarton as int)*cast(tblKala.fldTedadJoz as int))) as fldTedadKol,
	sum(cast(tblPishPishFaktor.fldFeeJoz as int)) as fldFeeJoz 
from tblPishPishFaktor inner join tblKala
on (tblKala.fldCodeKala=tblPishPishFaktor.fldCodeKala)
   where " & cWhere & " 
group by fldSharhKala "

        Dim cnstr As String = Connection(Imei)

        If (cnstr <> "No Result") Then

            dt = gc.GDtTB(Query, cnstr)

            Dim a As New CalvoNia.DatatableToJson
            If dt.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Runs the zOnlineGetReportVisitor stored procedure with the visitor code and both dates, and
    ''' sends its rows to setOutput as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportVisitor1(ByVal Imei As String, ByVal CodeVisitor As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1
        Dim dt As New DataTable()
        Dim dtResult As New DataTable()
        Dim cWhere As String = ""
        If CodeVisitor = "" Then
            ' An empty code is replaced by the text "0", so the procedure always receives a value
            ' for @CodeVasete.
            CodeVisitor = 0
        End If


        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then
            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader
            Dim dtfill As New DataTable
            con.ConnectionString = cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            ' AddWithValue infers each parameter's type from the .NET value. All three are strings
            ' here, so they are sent as nvarchar and the procedure does any conversion it needs.
            cmd.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cmd.Parameters.AddWithValue("@DateAz", DateAz)
            cmd.Parameters.AddWithValue("@DateTa", DateTa)
            cmd.CommandTimeout = 240
            cmd.CommandText = "zOnlineGetReportVisitor"

            con.Open()
            Try
                dr = cmd.ExecuteReader
                dtfill.Load(dr)
            Finally
                con.Close()
            End Try

            Dim a As New CalvoNia.DatatableToJson
            If dtfill.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dtfill))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Calls zOnlineShowSooratHesabNew for one CodeTafzili and a date range, reads two BigInt
    ''' output sums, and sends the procedure's rows to setOutput as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function ShowSooratHesabNew(ByVal Imei As String, ByVal CodeTafzili As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1
        Dim dt As New DataTable()
        Dim dtResult As New DataTable()
        Dim cWhere As String = ""
        If CodeTafzili = "" Then
            CodeTafzili = 0
        End If


        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then
            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader
            Dim dtfill As New DataTable
            con.ConnectionString = cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@CodeTafzili", CodeTafzili)
            cmd.Parameters.AddWithValue("@bigDateMin", DateAz)
            cmd.Parameters.AddWithValue("@bigDateMax", DateTa)
            ' @flagMande and @intOrder are always sent as 1; the caller has no way to change them.
            cmd.Parameters.AddWithValue("@flagMande", 1)
            cmd.Parameters.AddWithValue("@intOrder", 1)
            ' Output parameters must be added with their type and direction before execution. SQL
            ' Server then fills them on the same command object.
            cmd.Parameters.Add("@SumBedGhabl", SqlDbType.BigInt)
            cmd.Parameters("@SumBedGhabl").Direction = ParameterDirection.Output
            cmd.Parameters.Add("@SumBesGhabl", SqlDbType.BigInt)
            cmd.Parameters("@SumBesGhabl").Direction = ParameterDirection.Output
            cmd.CommandTimeout = 240
            cmd.CommandText = "zOnlineShowSooratHesabNew"

            con.Open()
            Try
                dr = cmd.ExecuteReader
                dtfill.Load(dr)
            Finally
                con.Close()
            End Try
            Dim SumBedGhabl As Long
            Dim SumBesGhabl As Long
            ' Output parameter values are available only after the reader has been consumed and
            ' closed. That is why these reads come after Load and Close rather than before.
            SumBedGhabl = cmd.Parameters("@SumBedGhabl").Value.ToString()
            SumBesGhabl = cmd.Parameters("@SumBesGhabl").Value.ToString()

            Dim a As New CalvoNia.DatatableToJson
            If dtfill.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dtfill))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    <WebMethod()>
    Public Function ShowSooratHesabNew2(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeTafzili As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1
        Dim dt As New DataTable()
        Dim dtResult As New DataTable()
        Dim cWhere As String = ""
        If CodeTafzili = "" Then
            CodeTafzili = 0
        End If


        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then
            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader
            Dim dtfill As New DataTable
            con.ConnectionString = cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@CodeTafzili", CodeTafzili)
            cmd.Parameters.AddWithValue("@bigDateMin", DateAz)
            cmd.Parameters.AddWithValue("@bigDateMax", DateTa)
            cmd.Parameters.AddWithValue("@flagMande", 1)
            cmd.Parameters.AddWithValue("@intOrder", 1)
            ' CodeVisitor is passed through unchanged; unlike CodeTafzili, an empty value is sent
            ' as an empty string rather than "0".
            cmd.Parameters.AddWithValue("@visitor", CodeVisitor)
            cmd.Parameters.Add("@SumBedGhabl", SqlDbType.BigInt)
            cmd.Parameters("@SumBedGhabl").Direction = ParameterDirection.Output
            cmd.Parameters.Add("@SumBesGhabl", SqlDbType.BigInt)
            cmd.Parameters("@SumBesGhabl").Direction = ParameterDirection.Output
            cmd.CommandTimeout = 240
            cmd.CommandText = "zOnlineShowSooratHesabNew2"

            con.Open()
            Try
                dr = cmd.ExecuteReader
                dtfill.Load(dr)
            Finally
                con.Close()
            End Try
            Dim SumBedGhabl As Long
            Dim SumBesGhabl As Long
            SumBedGhabl = cmd.Parameters("@SumBedGhabl").Value.ToString()
            SumBesGhabl = cmd.Parameters("@SumBesGhabl").Value.ToString()

            Dim a As New CalvoNia.DatatableToJson
            If dtfill.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dtfill))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Calls zOnlineGetReportMoshtari with the visitor code, CodeTafsili and both dates, and sends
    ''' the rows to setOutput as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportMoshtari(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeTafsili As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1
        Dim dt As New DataTable()
        Dim dtResult As New DataTable()
        Dim cWhere As String = ""
        If CodeVisitor = "" Then
            CodeVisitor = 0
        End If


        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then
            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader
            Dim dtfill As New DataTable
            con.ConnectionString = cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            ' CodeTafsili is not defaulted, so an empty input reaches the procedure as an empty
            ' string.
            cmd.Parameters.AddWithValue("@CTafsili", CodeTafsili)
            cmd.Parameters.AddWithValue("@DateAz", DateAz)
            cmd.Parameters.AddWithValue("@DateTa", DateTa)
            cmd.CommandTimeout = 240
            cmd.CommandText = "zOnlineGetReportMoshtari"

            con.Open()
            Try
                dr = cmd.ExecuteReader
                dtfill.Load(dr)
            Finally
                con.Close()
            End Try

            Dim a As New CalvoNia.DatatableToJson
            If dtfill.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dtfill))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Works exactly like GetReportMoshtari, with the same four parameters, but calls
    ''' zOnlineGetReportMoshtari2.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportMoshtari2(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeTafsili As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1
        Dim dt As New DataTable()
        Dim dtResult As New DataTable()
        Dim cWhere As String = ""
        If CodeVisitor = "" Then
            CodeVisitor = 0
        End If


        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then
            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader
            Dim dtfill As New DataTable
            con.ConnectionString = cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cmd.Parameters.AddWithValue("@CTafsili", CodeTafsili)
            cmd.Parameters.AddWithValue("@DateAz", DateAz)
            cmd.Parameters.AddWithValue("@DateTa", DateTa)
            cmd.CommandTimeout = 240
            cmd.CommandText = "zOnlineGetReportMoshtari2"

            con.Open()
            Try
                dr = cmd.ExecuteReader
                ' Load consumes the whole result set, so the rows are in dtfill before the Finally
                ' block closes the connection.
                dtfill.Load(dr)
            Finally
                con.Close()
            End Try

            Dim a As New CalvoNia.DatatableToJson
            If dtfill.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dtfill))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Sends the same four parameters to zOnlineGetReportMoshtari3 and returns its rows as JSON
    ''' through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportMoshtari3(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeTafsili As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1
        Dim dt As New DataTable()
        Dim dtResult As New DataTable()
        Dim cWhere As String = ""
        If CodeVisitor = "" Then
            CodeVisitor = 0
        End If


        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then
            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader
            Dim dtfill As New DataTable
            con.ConnectionString = cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cmd.Parameters.AddWithValue("@CTafsili", CodeTafsili)
            cmd.Parameters.AddWithValue("@DateAz", DateAz)
            cmd.Parameters.AddWithValue("@DateTa", DateTa)
            cmd.CommandTimeout = 240
            cmd.CommandText = "zOnlineGetReportMoshtari3"

            con.Open()
            ' The reader must be read to the end by Load before Close runs, because once the
            ' connection is closed, no more rows can be fetched.
            dr = cmd.ExecuteReader
            dtfill.Load(dr)
            con.Close()

            Dim a As New CalvoNia.DatatableToJson
            If dtfill.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dtfill))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Sends the visitor code (defaulted to "0" when empty), CodeTafsili and both dates to
    ''' zOnlineGetReportFactor, then returns its rows through setOutput as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportFactor(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeTafsili As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1
        Dim dt As New DataTable()
        Dim dtResult As New DataTable()
        Dim cWhere As String = ""
        If CodeVisitor = "" Then
            CodeVisitor = 0
        End If


        Dim cnstr As String = Connection(Imei)
        If (cnstr <> "No Result") Then
            Dim con As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader
            Dim dtfill As New DataTable
            con.ConnectionString = cnstr
            cmd.Connection = con
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cmd.Parameters.AddWithValue("@CTafsili", CodeTafsili)
            cmd.Parameters.AddWithValue("@DateAz", DateAz)
            cmd.Parameters.AddWithValue("@DateTa", DateTa)
            cmd.CommandTimeout = 240
            cmd.CommandText = "zOnlineGetReportFactor"

            con.Open()
            dr = cmd.ExecuteReader
            dtfill.Load(dr)
            con.Close()

            ' An empty result set becomes the text "No Result" rather than an empty JSON array,
            ' matching the other report methods above.
            Dim a As New CalvoNia.DatatableToJson
            If dtfill.Rows.Count > 0 Then
                setOutput(a.ConvertDataTableToJSON(dtfill))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

#End Region
End Class
