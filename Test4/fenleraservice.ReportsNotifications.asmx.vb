Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web.HttpContext
Imports CalvoNia

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Most web methods here use Connection to map the device Imei to that customer's database
    ''' connection string, run a report procedure or query there, and send the rows as JSON built by
    ''' DatatableToJson through setOutput. Connection's literal "No Result" is the shared failure
    ''' signal, and each method checks it before opening a database. An empty result set gets the
    ''' same "No Result" text, so the client cannot tell a missing connection from a report with no
    ''' rows. The notification readers also mark each row they return as read through the Id
    ''' overload of updateNotification, so a later GetNotification or GetNotification3 call no
    ''' longer picks it up. Each web method returns String.Empty, so the client sees only what
    ''' setOutput writes.
    ''' </summary>
    <WebMethod()>
    Public Function GetRizReportFactor2(ByVal Imei As String, ByVal ShomareFactor As String, ByVal CodeVisitor As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        ' An empty visitor code becomes 0, stored as the string "0" through implicit conversion,
        ' so the procedure always gets a value; ShomareFactor gets the same fallback on the next
        ' line.
        If CodeVisitor = "" Then CodeVisitor = 0
        If ShomareFactor = "" Then ShomareFactor = 0

        ' When Connection finds no database for this Imei, it returns the literal "No Result". The
        ' method then answers "No Result" without running any query.
        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            ' Because the command is a stored procedure, CommandText names the procedure and
            ' parameters bind by name. The 240-second CommandTimeout replaces the default 30
            ' seconds.
            cm.CommandType = CommandType.StoredProcedure
            ' AddWithValue infers the SQL type from the .NET value, so both codes reach the
            ' procedure as strings and the procedure converts them.
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@ShomareFactor", ShomareFactor)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetRizReportFactor2"
            cn.Open()
            Dim dtt As New DataTable
            ' Try/Finally closes the connection even when ExecuteReader or Load throws; the
            ' exception still goes to the caller.
            Try
                dr = cm.ExecuteReader()
                ' Load drains the reader into dtt, so the connection can be closed before the JSON
                ' conversion.
                dtt.Load(dr)
            Finally
                cn.Close()
            End Try
            Dim converte As New DatatableToJson
            ' Only a non-empty table is converted; zero rows are reported as "No Result".
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Follows the same steps as GetRizReportFactor2, but binds only the visitor code and runs
    ''' zOnlineGetRizReportFactor3.
    ''' </summary>
    <WebMethod()>
    Public Function GetRizReportFactor3(ByVal Imei As String, ByVal CodeVisitor As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetRizReportFactor3"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetRizReportFactor4(ByVal Imei As String, ByVal ShomareFactor As String, ByVal CodeVisitor As String, ByVal fldDate As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0
        If ShomareFactor = "" Then ShomareFactor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@ShomareFactor", ShomareFactor)
            cm.Parameters.AddWithValue("@Date", fldDate)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetRizReportFactor4"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Binds only the visitor code, like GetRizReportFactor3, and runs zOnlineGetRizReportFactor5.
    ''' </summary>
    <WebMethod()>
    Public Function GetRizReportFactor5(ByVal Imei As String, ByVal CodeVisitor As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetRizReportFactor5"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Binds only the visitor code against zOnlineGetRizReportFactor6. GetDataCount can run the
    ''' same procedure and return only its row count.
    ''' </summary>
    <WebMethod()>
    Public Function GetRizReportFactor6(ByVal Imei As String, ByVal CodeVisitor As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetRizReportFactor6"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns a row count instead of rows. NameMethod picks the procedure, the whole result is
    ''' loaded, and only dtt.Rows.Count is sent. For example, 37 rows give "37" and no rows give
    ''' "0", unlike the other methods; a missing connection still gives "No Result".
    ''' </summary>
    <WebMethod()>
    Public Function GetDataCount(ByVal Imei As String, ByVal CodeVisitor As String, ByVal NameMethod As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandTimeout = 240
            ' NameMethod must be one of the three names below, because no other value sets
            ' CommandText. Each case binds only @CodeVasete.
            Select Case NameMethod

                Case "GetRizReportFactor6"
                    cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
                    cm.CommandText = "zOnlineGetRizReportFactor6"
                Case "GetRizReportFactor8"
                    cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
                    cm.CommandText = "zOnlineGetRizReportFactor8"
                Case "GetRizReportFactor9"
                    cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
                    cm.CommandText = "zOnlineGetRizReportFactor9"
            End Select
            cn.Open()
            ' The full result set is loaded only to count its rows.
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then

                setOutput(dtt.Rows.Count.ToString())
            Else
                setOutput("0")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetAllData(ByVal Imei As String, ByVal CodeVisitor As String, ByVal page As Long, ByVal count As Long, ByVal NameMethod As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""


        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@page", page)
            cm.Parameters.AddWithValue("@count", count)
            ' As in GetDataCount, only the listed names set CommandText. GetRizReportFactor7 is
            ' accepted here but not by GetDataCount.
            Select Case NameMethod
                Case "GetRizReportFactor7"
                    cm.CommandText = "zOnlineGetRizReportFactor7"
                Case "GetRizReportFactor8"
                    cm.CommandText = "zOnlineGetRizReportFactor8"
                Case "GetRizReportFactor9"
                    cm.CommandText = "zOnlineGetRizReportFactor9"
            End Select
            cm.CommandTimeout = 240
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' A date-range report: DateAz and DateTa are passed as text, so the procedure decides how they
    ''' are parsed and compared.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportFactor2(ByVal Imei As String, ByVal CodeVisitor As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@DateAz", DateAz)
            cm.Parameters.AddWithValue("@DateTa", DateTa)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetReportFactor2"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetReportFactor3(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeSuperVisor As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@CodeSuperVisor", CodeSuperVisor)
            cm.Parameters.AddWithValue("@DateAz", DateAz)
            cm.Parameters.AddWithValue("@DateTa", DateTa)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetReportFactor3"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' A date-range sales report filtered by the detail code CodeTafzili in addition to the
    ''' visitor; only the visitor code gets the 0 fallback.
    ''' </summary>
    <WebMethod()>
    Public Function GetReportFactorForoosh(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeTafzili As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@CodeTafzili", CodeTafzili)
            cm.Parameters.AddWithValue("@DateAz", DateAz)
            cm.Parameters.AddWithValue("@DateTa", DateTa)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetReportFactorForoosh"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetRizeFactorForoosh(ByVal Imei As String, ByVal CodeVisitor As String, ByVal strDate As String, ByVal ShomareForoosh As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@Date", strDate)
            cm.Parameters.AddWithValue("@ShomareForoosh", ShomareForoosh)
            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetRizeFactorForoosh"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads a visitor's GPS points with inline SQL instead of a procedure. Visitor, date and times
    ''' are bound as parameters, while Count is written into TOP as an Integer.
    ''' </summary>
    <WebMethod()>
    Public Function GetListGpsVisitor(ByVal Imei As String, ByVal CodeVisitor As String, ByVal DateTa As String, ByVal TimeAz As String, ByVal TimeTa As String, ByVal Count As Integer) As String

        Dim cls As New Class1
        Dim dt As DataTable
        Dim query, StrConnection As String

        ' Each string is compared with 0 through implicit numeric conversion, so "0" counts as
        ' zero. And evaluates all three sides, so a non-numeric value throws here. When all three
        ' are zero, the query returns the visitor's row with the highest FldId, that is, the
        ' latest point.
        If DateTa = 0 And TimeAz = 0 And TimeTa = 0 Then
            query = "SELECT *  FROM TblGpsVisitor WHERE  FldId=" & "(SELECT max(FldId)  FROM TblGpsVisitor where FldVisitor=@CodeVisitor) "
        Else
            ' Otherwise the query returns the points on date DateTa between TimeAz and TimeTa,
            ' ordered by FldTime cast to int. Count 0 returns all of them and Count 5 gives Select
            ' Top(5). A negative Count leaves query as Nothing, which skips the database and
            ' answers "No Result".
            If Count = 0 Then
                query = "Select * From TblGpsVisitor Where FldVisitor = @CodeVisitor And FldTarikh = @DateTa and fldTime between @TimeAz And @TimeTa ORDER BY CAST(FldTime AS int)"
            Else
                If Count > 0 Then
                    query = "Select Top(" & Count & ") * From TblGpsVisitor Where FldVisitor = @CodeVisitor And FldTarikh = @DateTa and fldTime between @TimeAz And @TimeTa ORDER BY CAST(FldTime AS int)"
                End If

            End If


        End If

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            dt = New DataTable
            If query IsNot Nothing Then
                Dim cn As New SqlClient.SqlConnection(StrConnection)
                Dim cm As New SqlClient.SqlCommand(query, cn)
                cm.Parameters.AddWithValue("@CodeVisitor", CodeVisitor)
                ' All three values are parsed as Decimal with the invariant culture, even for the
                ' latest-point query, so each one must be numeric text.
                cm.Parameters.AddWithValue("@DateTa", Decimal.Parse(DateTa, System.Globalization.CultureInfo.InvariantCulture))
                cm.Parameters.AddWithValue("@TimeAz", Decimal.Parse(TimeAz, System.Globalization.CultureInfo.InvariantCulture))
                cm.Parameters.AddWithValue("@TimeTa", Decimal.Parse(TimeTa, System.Globalization.CultureInfo.InvariantCulture))
                cn.Open()
                dt.Load(cm.ExecuteReader())
                cn.Close()
            End If
            Dim converte As New DatatableToJson
            ' dt is created before the query check, so a skipped query reaches this test with zero
            ' rows.
            If dt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function


    ''' <summary>
    ''' Returns every notification addressed to this visitor or to everyone, read or unread, and
    ''' then marks the unread ones as read.
    ''' </summary>
    <WebMethod()>
    Public Function GetAllNotification(ByVal Imei As String, ByVal CodeVisitor As String) As String

        Dim cls As New Class1
        Dim dt As DataTable
        Dim query, StrConnection As String

        ' fldCodeVasete=0 marks a notification meant for all visitors, so those rows are returned
        ' to everyone along with the visitor's own.
        query = "SELECT   *  FROM tblSendNotification WHERE  fldCodeVasete= @CodeVisitor or fldCodeVasete=0"

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection(StrConnection)
            Dim cm As New SqlClient.SqlCommand(query, cn)
            cm.Parameters.AddWithValue("@CodeVisitor", CodeVisitor)
            dt = New DataTable
            cn.Open()
            dt.Load(cm.ExecuteReader())
            cn.Close()
            Dim converte As New DatatableToJson
            If dt.Rows.Count > 0 Then
                ' Rows are marked one at a time after loading, so the JSON still shows each row's
                ' fldVaziat as it was before this call. updateNotification swallows its own
                ' errors, so a failed update does not stop the reply.
                For i As Integer = 0 To dt.Rows.Count - 1
                    updateNotification(StrConnection, dt.Rows(i).Item("Id"))
                Next
                setOutput(converte.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Selects only unread rows (fldVaziat=0) for this visitor or for everyone. Once they are
    ''' marked, a repeat call answers "No Result" until new rows arrive.
    ''' </summary>
    <WebMethod()>
    Public Function GetNotification(ByVal Imei As String, ByVal CodeVisitor As String) As String

        Dim cls As New Class1
        Dim dt As DataTable
        Dim query, StrConnection As String

        query = "SELECT   *  FROM tblSendNotification WHERE  fldVaziat=0 and (fldCodeVasete= @CodeVisitor or fldCodeVasete=0)"

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection(StrConnection)
            Dim cm As New SqlClient.SqlCommand(query, cn)
            cm.Parameters.AddWithValue("@CodeVisitor", CodeVisitor)
            dt = New DataTable
            cn.Open()
            dt.Load(cm.ExecuteReader())
            cn.Close()
            Dim converte As New DatatableToJson
            If dt.Rows.Count > 0 Then
                Dim id As Long
                For i As Integer = 0 To dt.Rows.Count - 1
                    ' The Id column drives the per-row update and is converted to Long for the
                    ' overload.
                    id = dt.Rows(i).Item("Id")
                    updateNotification(StrConnection, id)
                Next
                setOutput(converte.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same as GetNotification, but selects unread rows by device Imei instead of visitor code. The
    ''' Imei both picks the database and filters the rows.
    ''' </summary>
    <WebMethod()>
    Public Function GetNotification3(ByVal Imei As String) As String

        Dim cls As New Class1
        Dim dt As DataTable
        Dim query, StrConnection As String

        query = "SELECT   *  FROM tblSendNotification WHERE fldVaziat=0 and fldImei= @Imei"

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection(StrConnection)
            Dim cm As New SqlClient.SqlCommand(query, cn)
            cm.Parameters.AddWithValue("@Imei", Imei)
            dt = New DataTable
            cn.Open()
            dt.Load(cm.ExecuteReader())
            cn.Close()
            Dim converte As New DatatableToJson
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    updateNotification(StrConnection, dt.Rows(i).Item("Id"))
                Next
                setOutput(converte.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetNotification2(ByVal Imei As String) As String

        Dim cls As New Class1
        Dim dt As DataTable
        Dim query, StrConnection As String
        Dim ArIp(4), ConStr As String
        ' Here Connection(Imei) only acts as a gate. The notices are read from a fixed central
        ' database whose connection string is built from MyIp and the fixed catalog and account in
        ' ArIp.
        ArIp(0) = MyIp
        ArIp(1) = "cyvirioo_online"
        ArIp(2) = "service_user"
        ArIp(3) = "YOUR_PASSWORD"
        StrConnection = Connection(Imei)

        If StrConnection <> "No Result" Then
            ConStr = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
            ConStr = String.Format(ConStr, ArIp(0), ArIp(1), ArIp(2), ArIp(3))
            ' Returns at most five notices with FldType=1 and FldVaziat=1, newest Id first.
            query = "SELECT Top(5) Id, FldTitle, FldMessage, FldDate, FldTime, FldVaziat, FldDateEnd, FldTimeEnd,FldLink,FldType
FROM            TblTablighVisitor where FldType=1 and FldVaziat=1 order by Id desc"
            dt = cls.GDtTB(query, ConStr)
            Dim converte As New DatatableToJson
            If dt.Rows.Count > 0 Then
                ' After a non-empty read, every notice still at FldVaziat=0 is set to 1. Any error
                ' from that statement is ignored, so the fetched rows are still sent.
                query = "update TblTablighVisitor set FldVaziat=1 where FldVaziat=0"
                Try
                    Dim dtu As DataTable
                    dtu = cls.GDtTB(query, ConStr)
                Catch ex As Exception

                End Try

                setOutput(converte.ConvertDataTableToJSON(dt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    Public Sub updateNotification(ByVal StrConnection As String)
        Dim cls As New Class1
        Dim query As String
        query = "update tblSendNotification set fldVaziat=1 where fldVaziat=0"
        Try
            cls.gAp(query, StrConnection)
        Catch ex As Exception

        End Try
    End Sub
    ' Marks the bank SMS rows that the device has fetched as sent, as getSmsBankFromServer does.
    Public Sub updateVaziat(ByVal StrConnection As String)
        Dim cls As New Class1
        cls.gAp("update tblRizeSmsBank set fldVaziat='send' where fldVaziat='no'", StrConnection)
    End Sub
    ''' <summary>
    ''' Marks one notification as read. The Id condition limits the update to that row, and
    ''' fldVaziat=0 leaves already-read rows untouched. Id is a Long, so it goes into the SQL as
    ''' plain digits; for example, 42 gives "and Id=42". Errors are swallowed so callers can loop
    ''' over many rows.
    ''' </summary>
    Public Sub updateNotification(ByVal StrConnection As String, ByVal Id As Long)
        Dim cls As New Class1
        Dim query As String
        query = "update tblSendNotification set fldVaziat=1 where fldVaziat=0 and Id=" & Id
        Try
            cls.gAp(query, StrConnection)
        Catch ex As Exception

        End Try
    End Sub

    <WebMethod()>
    Public Function GetReportRizePishFactor(ByVal Imei As String, ByVal CodeVisitor As String, ByVal CodeTafsili As String, ByVal fldShomarehFactor As String) As String

        Dim cls As New Class1
        Dim dt, dtout As New DataTable
        Dim StrConnection As String
        Dim result As String = ""

        If CodeVisitor = "" Then CodeVisitor = 0

        StrConnection = Connection(Imei)
        If StrConnection <> "No Result" Then
            Dim cn As New SqlClient.SqlConnection
            Dim cm As New SqlClient.SqlCommand
            Dim dr As SqlClient.SqlDataReader

            cn.ConnectionString = StrConnection
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@CodeVasete", CodeVisitor)
            cm.Parameters.AddWithValue("@CTafsili", CodeTafsili)
            cm.Parameters.AddWithValue("@fldShomareFactor", fldShomarehFactor)

            cm.CommandTimeout = 240
            cm.CommandText = "zOnlineGetReportRizePishFaktor"
            cn.Open()
            dr = cm.ExecuteReader()
            Dim dtt As New DataTable
            dtt.Load(dr)
            cn.Close()
            Dim converte As New DatatableToJson
            If dtt.Rows.Count > 0 Then
                setOutput(converte.ConvertDataTableToJSON(dtt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function
End Class
