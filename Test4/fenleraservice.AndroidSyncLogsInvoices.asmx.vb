Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Object
Imports System.Web.UI.WebControls
Imports System.Web.Security.AntiXss
Imports System.Web.HttpUtility
Imports System.Web.Script.Serialization
Imports System
Imports System.Text.RegularExpressions


Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Passes to setOutput, as JSON, the rows of table TblName changed after DateUpdate, from the
    ''' database Connection picks for the IMEI. It sends "No Result" when Connection answers "No
    ''' Result", the name fails the pattern, or nothing matches. The return value itself is always
    ''' an empty string.
    ''' </summary>
    <WebMethod()>
    Public Function GetAndroidFast(ByVal TblName As String, ByVal Imei As String, ByVal DateUpdate As String) As String

        Dim gc As New Class1, Dt As DataTable
        Dim JsonConvertorClass As CalvoNia.DatatableToJson
        Dim gf As String
        Dim FilterQuery As String

        ' A table name cannot be a SQL parameter, so it is concatenated here. The statement runs
        ' only if the name passes the pattern below (letters, digits, underscore, dot):
        ' "dbo.tblKala" passes, while "tblKala;x" or Nothing does not.
        FilterQuery = "SELECT   *  FROM " & TblName & " WHERE fldDateUpdate > @DateUpdate"
        gf = Connection(Imei)
        If gf <> "No Result" AndAlso Regex.IsMatch(If(TblName, String.Empty), "^[A-Za-z0-9_.]+$") Then
            Dt = New DataTable
            Using GConn As New SqlConnection(gf)
                Using GCommand As New SqlCommand(FilterQuery, GConn)
                    ' Nothing becomes an empty string, so a missing date still binds a value.
                    GCommand.Parameters.AddWithValue("@DateUpdate", If(DateUpdate, String.Empty))
                    Using Da As New SqlDataAdapter(GCommand)
                        Da.Fill(Dt)
                    End Using
                End Using
            End Using
            JsonConvertorClass = New CalvoNia.DatatableToJson
            ' An empty result is reported as "No Result", not as empty JSON.
            If Dt.Rows.Count > 0 Then
                setOutput(JsonConvertorClass.ConvertDataTableToJSON(Dt))
            Else : setOutput("No Result")
            End If
        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Passes to setOutput the total sales value of one visitor between two dates, as JSON, or "0"
    ''' when the sum is NULL, or "No Result" when the IMEI has no database.
    ''' </summary>
    <WebMethod()>
    Public Function GetKarkard(ByVal C_Visitor As String, ByVal Imei As String, ByVal DateAz As String, ByVal DateTa As String) As String

        Dim gc As New Class1, Dt As DataTable
        Dim JsonConvertorClass As CalvoNia.DatatableToJson
        Dim gf As String
        Dim Query As String

        JsonConvertorClass = New CalvoNia.DatatableToJson
        gf = Connection(Imei)
        If gf <> "No Result" Then
            'جمع مبلغ قبل از تخفیف
            Query = "SELECT (SUM((CAST(dbo.tblPishPishFaktor.fldTedadJoz AS BigInt) * CAST(dbo.tblPishPishFaktor.fldFeeJoz AS BigInt))" &
" +(CAST(dbo.tblPishPishFaktor.fldTedadCarton AS BigInt) *(CAST(dbo.tblKala.fldTedadJoz AS BigInt) * CAST(dbo.tblPishPishFaktor.fldFeeJoz AS BigInt))))) AS FldSumKarkard" &
" FROM  dbo.tblPishPishFaktor INNER JOIN  dbo.tblKala ON dbo.tblPishPishFaktor.fldCodeKala = dbo.tblKala.fldCodeKala" &
" WHERE dbo.tblPishPishFaktor.fldCodeVasete = @C_Visitor And fldDate Between @DateAz And @DateTa"
            ' The query prices each line as units × unit fee plus cartons × units per carton (from
            ' tblKala) × unit fee: 3 units and 2 cartons of 12 at 1,000 give 3,000 + 24,000 =
            ' 27,000. Every factor is cast to BigInt so products are 64-bit, and BETWEEN includes
            ' both dates.
            Dt = New DataTable
            Using GConn As New SqlConnection(gf)
                Using GCommand As New SqlCommand(Query, GConn)
                    GCommand.Parameters.AddWithValue("@C_Visitor", If(C_Visitor, String.Empty))
                    GCommand.Parameters.AddWithValue("@DateAz", If(DateAz, String.Empty))
                    GCommand.Parameters.AddWithValue("@DateTa", If(DateTa, String.Empty))
                    Using Da As New SqlDataAdapter(GCommand)
                        Da.Fill(Dt)
                    End Using
                End Using
            End Using
            ' SUM without GROUP BY returns one row even when nothing matches, holding NULL, and
            ' that NULL is reported as "0".
            If Dt.Rows.Count > 0 Then
                If IsDBNull(Dt.Rows(0).Item("FldSumKarkard")) Then
                    setOutput("0")
                Else
                    setOutput(JsonConvertorClass.ConvertDataTableToJSON(Dt))
                End If

            End If
        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns all of tblSendPics as JSON; the IMEI only chooses the database. The query has no {0}
    ''' placeholder, so String.Format leaves it unchanged.
    ''' </summary>
    <WebMethod()>
    Public Function GetPics(ByVal Imei As String) As String

        Dim gc As New Class1, Dt As New DataTable
        Dim Dakhellitem As New DataTable
        Dim JsonConvertorClass As CalvoNia.DatatableToJson
        Dim gf As String
        Dim Query As String

        gf = Connection(Imei)
        If gf <> "No Result" Then

            Query = "Select * From tblSendPics"
            Query = String.Format(Query, Imei)
            Dt = gc.GDtTB(Query, gf)
            JsonConvertorClass = New CalvoNia.DatatableToJson

            If Dt.Rows.Count > 0 Then
                setOutput(JsonConvertorClass.ConvertDataTableToJSON(Dt))

            Else
                setOutput("No Result")

            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns as JSON the TblSetting rows whose FldImei equals the IMEI, which is bound as a
    ''' parameter; String.Format has no placeholder to fill.
    ''' </summary>
    <WebMethod()>
    Public Function GetSetting(ByVal Imei As String) As String

        Dim gc As New Class1, Dt As DataTable
        Dim SqlQuery As String
        Dim gf As String
        Dim ar(4) As String
        Dim JsonConvertorClass As CalvoNia.DatatableToJson
        gf = Connection(Imei)
        If gf <> "No Result" Then


            SqlQuery = "Select * From TblSetting Where FldImei = @Imei"
            SqlQuery = String.Format(SqlQuery, Imei)
            Dt = New DataTable
            Using GConn As New SqlConnection(gf)
                Using GCommand As New SqlCommand(SqlQuery, GConn)
                    GCommand.Parameters.AddWithValue("@Imei", If(Imei, String.Empty))
                    Using Da As New SqlDataAdapter(GCommand)
                        Da.Fill(Dt)
                    End Using
                End Using
            End Using
            JsonConvertorClass = New CalvoNia.DatatableToJson
            If Dt.Rows.Count > 0 Then
                setOutput(JsonConvertorClass.ConvertDataTableToJSON(Dt))
            Else : setOutput("No Result")
            End If
        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Runs the statement in Query as given on the IMEI's database through Class1.gAp.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateQuery(ByVal Query As String, ByVal Imei As String) As String
        Dim gc As New Class1
        Dim gf As String


        gf = Connection(Imei)

        If gf <> "No Result" Then
            Try
                gc.gAp(Query, gf)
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
    ''' Accepts a version report only when the IMEI has a row in TblMain of the zomorodo_online
    ''' catalog, then inserts it into TblVersionAndroidInfo there; an unknown IMEI gives "No Result"
    ''' and writes nothing.
    ''' </summary>
    <WebMethod()>
    Public Function SaveVersionAndroidInfo(ByVal Imei As String, ByVal CodeVisitor As String, ByVal NameVisitor As String, ByVal ShomareMoshtari As String, ByVal DateVersion As String, ByVal DateSetup As String, ByVal Version As String, ByVal VersionNumber As String, ByVal LastVersion As String, ByVal TypeVersion As String) As String
        Dim gc As New Class1, Dt As DataTable
        Dim DbArray(4) As String
        Dim Str1 As String, Str As String
        ' One connection and command serve both the lookup and the insert. Fill opens the closed
        ' connection and closes it again, so the insert opens it itself and the Finally closes it.
        Dim GConn = New SqlConnection
        Dim GCommand = New SqlCommand
        DbArray(0) = MyIp
        DbArray(1) = "zomorodo_online"
        DbArray(2) = "fenlera"
        DbArray(3) = "YOUR_DB_PASSWORD"
        ' The server comes from MyIp, while the catalog, user and password are fixed, and pooling
        ' is capped at 500 connections.
        Str1 = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Str1 = String.Format(Str1, DbArray(0), DbArray(1), DbArray(2), DbArray(3))
        Str = "Select top(1) * From TblMain Where FldImei = @Imei"
        GConn.ConnectionString = Str1
        GCommand.Connection = GConn
        GCommand.CommandText = Str
        GCommand.Parameters.AddWithValue("@Imei", If(Imei, String.Empty))
        Dt = New DataTable
        Using Da As New SqlDataAdapter(GCommand)
            Da.Fill(Dt)
        End Using
        If Dt.Rows.Count > 0 Then

            Try
                Str = "insert into TblVersionAndroidInfo 
    (fldCodeMoshtari,fldImei,fldCodeVisitor,fldNameVisitor,fldDateVersion,fldVersion,fldNumberVersion,fldDateSetup,fldLastVersion,fldTypeVersion) 
    Values(
        @ShomareMoshtari,
        @Imei,
        @CodeVisitor,
        @NameVisitor,  
        @DateVersion,
        @Version,
       @VersionNumber,
       @DateSetup,
       @LastVersion,
       @TypeVersion
          )"

                ' The command keeps the @Imei parameter added for the lookup, so the insert reuses
                ' it and only the other values are added.
                GCommand.CommandText = Str
                GCommand.Parameters.AddWithValue("@ShomareMoshtari", If(ShomareMoshtari, String.Empty))
                GCommand.Parameters.AddWithValue("@CodeVisitor", If(CodeVisitor, String.Empty))
                GCommand.Parameters.AddWithValue("@NameVisitor", If(NameVisitor, String.Empty))
                GCommand.Parameters.AddWithValue("@DateVersion", If(DateVersion, String.Empty))
                GCommand.Parameters.AddWithValue("@Version", If(Version, String.Empty))
                GCommand.Parameters.AddWithValue("@VersionNumber", If(VersionNumber, String.Empty))
                GCommand.Parameters.AddWithValue("@DateSetup", If(DateSetup, String.Empty))
                GCommand.Parameters.AddWithValue("@LastVersion", If(LastVersion, String.Empty))
                GCommand.Parameters.AddWithValue("@TypeVersion", If(TypeVersion, String.Empty))
                GConn.Open()
                GCommand.ExecuteNonQuery()

            Catch ex As Exception
                setOutput("No Result")

            Finally
                GConn.Close()
            End Try
            setOutput("Ok")


        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same check and flow as SaveVersionAndroidInfo, storing an SMS error report in TblErrorSms
    ''' with fldCheck 0. The Catch is empty, so a failed insert still ends with "Ok".
    ''' </summary>
    <WebMethod()>
    Public Function SaveErrorSmsBank(ByVal Imei As String, ByVal Name As String, ByVal ShomareMoshtari As String, ByVal Date1 As String, ByVal Time1 As String, ByVal Message As String, ByVal action As String, ByVal Version As String, ByVal VersionNumber As String) As String
        Dim gc As New Class1, Dt As DataTable
        Dim DbArray(4) As String
        Dim Str1 As String, Str As String
        Dim GConn = New SqlConnection
        Dim GCommand = New SqlCommand
        DbArray(0) = MyIp
        DbArray(1) = "zomorodo_online"
        DbArray(2) = "fenlera"
        DbArray(3) = "YOUR_DB_PASSWORD"
        Str1 = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Str1 = String.Format(Str1, DbArray(0), DbArray(1), DbArray(2), DbArray(3))
        Str = "Select top(1) * From TblMain Where FldImei = @Imei"
        GConn.ConnectionString = Str1
        GCommand.Connection = GConn
        GCommand.CommandText = Str
        GCommand.Parameters.AddWithValue("@Imei", If(Imei, String.Empty))
        Dt = New DataTable
        Using Da As New SqlDataAdapter(GCommand)
            Da.Fill(Dt)
        End Using
        If Dt.Rows.Count > 0 Then

            Try
                Str = "insert into TblErrorSms 
    (fldShomareMoshtari,fldImei,fldName,fldDate,fldTime,fldMessage,fldVersion,fldVersionNumber,fldAction,fldCheck) 
    Values(
        @ShomareMoshtari,
        @Imei,
        @Name,  
        @Date1,
        @Time1,
        @Message,
        @Version,
       @VersionNumber,
       @action,
        0 
          )"

                GCommand.CommandText = Str
                GCommand.Parameters.AddWithValue("@ShomareMoshtari", If(ShomareMoshtari, String.Empty))
                GCommand.Parameters.AddWithValue("@Name", If(Name, String.Empty))
                GCommand.Parameters.AddWithValue("@Date1", If(Date1, String.Empty))
                GCommand.Parameters.AddWithValue("@Time1", If(Time1, String.Empty))
                GCommand.Parameters.AddWithValue("@Message", If(Message, String.Empty))
                GCommand.Parameters.AddWithValue("@Version", If(Version, String.Empty))
                GCommand.Parameters.AddWithValue("@VersionNumber", If(VersionNumber, String.Empty))
                GCommand.Parameters.AddWithValue("@action", If(action, String.Empty))
                GConn.Open()
                GCommand.ExecuteNonQuery()

            Catch ex As Exception

            Finally
                GConn.Close()
            End Try
            setOutput("Ok")

        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same flow again, writing to the schema-qualified draravio_user.TblAndroidLog with the
    ''' visitor's code and name and fldCheck 0. Insert errors are caught without a trace and "Ok"
    ''' follows.
    ''' </summary>
    <WebMethod()>
    Public Function SaveAndroidLog(ByVal Imei As String, ByVal CodeVisitor As String, ByVal NameVisitor As String, ByVal ShomareMoshtari As String, ByVal Date1 As String, ByVal Time1 As String, ByVal Message As String, ByVal action As String, ByVal Version As String, ByVal VersionNumber As String) As String
        Dim gc As New Class1, Dt As DataTable
        Dim DbArray(4) As String
        Dim Str1 As String, Str As String
        Dim GConn = New SqlConnection
        Dim GCommand = New SqlCommand
        DbArray(0) = MyIp
        DbArray(1) = "zomorodo_online"
        DbArray(2) = "fenlera"
        DbArray(3) = "YOUR_DB_PASSWORD"
        Str1 = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        Str1 = String.Format(Str1, DbArray(0), DbArray(1), DbArray(2), DbArray(3))
        Str = "Select top(1) * From TblMain Where FldImei = @Imei"
        GConn.ConnectionString = Str1
        GCommand.Connection = GConn
        GCommand.CommandText = Str
        GCommand.Parameters.AddWithValue("@Imei", If(Imei, String.Empty))
        Dt = New DataTable
        Using Da As New SqlDataAdapter(GCommand)
            Da.Fill(Dt)
        End Using
        If Dt.Rows.Count > 0 Then

            Try
                Str = "insert into draravio_user.TblAndroidLog 
    (fldShomareMoshtari,fldImei,fldCodeVisitor,fldNameVisitor,fldDate,fldTime,fldMessage,fldVersion,fldVersionNumber,fldAction,fldCheck) 
    Values(
        @ShomareMoshtari,
        @Imei,
        @CodeVisitor,
        @NameVisitor,  
        @Date1,
        @Time1,
        @Message,
        @Version,
       @VersionNumber,
       @action,
        0 
          )"

                GCommand.CommandText = Str
                GCommand.Parameters.AddWithValue("@ShomareMoshtari", If(ShomareMoshtari, String.Empty))
                GCommand.Parameters.AddWithValue("@CodeVisitor", If(CodeVisitor, String.Empty))
                GCommand.Parameters.AddWithValue("@NameVisitor", If(NameVisitor, String.Empty))
                GCommand.Parameters.AddWithValue("@Date1", If(Date1, String.Empty))
                GCommand.Parameters.AddWithValue("@Time1", If(Time1, String.Empty))
                GCommand.Parameters.AddWithValue("@Message", If(Message, String.Empty))
                GCommand.Parameters.AddWithValue("@Version", If(Version, String.Empty))
                GCommand.Parameters.AddWithValue("@VersionNumber", If(VersionNumber, String.Empty))
                GCommand.Parameters.AddWithValue("@action", If(action, String.Empty))
                GConn.Open()
                GCommand.ExecuteNonQuery()

            Catch ex As Exception

            Finally
                GConn.Close()
            End Try
            setOutput("Ok")

        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Inserts each element of the JSON array JsonDt as one row of tblPishPishFaktor on the IMEI's
    ''' database, with fldCodeAnbar fixed at 2 and Visitor as fldCodeVasete.
    ''' </summary>
    <WebMethod()>
    Public Function SaveFaktor(ByVal JsonDt As String, ByVal Visitor As String, ByVal Imei As String) As String

        Dim GC As New Class1
        Dim Connection1 As String
        Connection1 = Connection(Imei)
        If Connection1 <> "No Result" Then
            Try
                Dim JS As New JavaScriptSerializer
                Dim DataStore As Object

                ' JavaScriptSerializer turns a JSON array of objects into an Object array of
                ' dictionaries keyed by property name. DataStore(i)(Key) reads them late-bound,
                ' which relies on Option Strict Off.
                DataStore = JS.Deserialize(Of Object)(JsonDt)
                Dim dataRecord As String
                ' An empty array inserts nothing and still reaches setOutput("Ok").
                For i = 0 To CType(DataStore, ICollection).Count - 1
                    dataRecord = "Insert Into tblPishPishFaktor (fldRadif, fldCodeAnbar, fldShomareFactor, fldNahveTasvie, fldCodeTafsili, fldCodeKala, fldSharhKala, fldFeeJoz, fldTedadJoz, fldTedadCarton, fldDate, fldLat, fldLon, fldCodeVasete,fldTozihat,fldTozihatRecord,fldShomareFactorReal) Values (" &
                        "@FldRadif,2,@FldShomareFaktor,@FldVaziatPardakht,@FldC_Tafzili,@FldCodeKala,@FldNamekala,@FldFeeForoosh,@FldTedadDarSabadJoz,@FldTedadDarSabadKol," &
                        "@FldTarikh,@FldLat,@FldLon,@Visitor,@FldTozih,@FldTozihat,@FldShomareFactorReal)"

                    ' Each row gets its own connection and no transaction spans them, so if row 3
                    ' of 5 fails, the first two stay inserted and the rest are skipped.
                    Using GConn As New SqlConnection(Connection1)
                        Using GCommand As New SqlCommand(dataRecord, GConn)
                            ' Keys map to columns by position: FldVaziatPardakht to
                            ' fldNahveTasvie, FldC_Tafzili to fldCodeTafsili, FldNamekala to
                            ' fldSharhKala, FldFeeForoosh to fldFeeJoz, FldTedadDarSabadJoz to
                            ' fldTedadJoz, FldTedadDarSabadKol to fldTedadCarton, FldTarikh to
                            ' fldDate, FldTozih to fldTozihat, FldTozihat to fldTozihatRecord. A
                            ' number 1500 becomes "1500" and JSON null an empty string. A missing
                            ' key throws and ends the loop.
                            For Each Key In New String() {"FldRadif", "FldShomareFaktor", "FldVaziatPardakht", "FldC_Tafzili", "FldCodeKala", "FldNamekala", "FldFeeForoosh", "FldTedadDarSabadJoz", "FldTedadDarSabadKol", "FldTarikh", "FldLat", "FldLon", "FldTozih", "FldTozihat", "FldShomareFactorReal"}
                                GCommand.Parameters.AddWithValue("@" & Key, If(CType(DataStore(i)(Key), String), String.Empty))
                            Next
                            GCommand.Parameters.AddWithValue("@Visitor", If(Visitor, String.Empty))
                            GConn.Open()
                            GCommand.ExecuteNonQuery()
                        End Using
                    End Using
                Next
            Catch ex As Exception
                setOutput("No Result")
            End Try

            setOutput("Ok")


        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same as SaveFaktor, but fldShomareFactorReal is neither bound nor inserted.
    ''' </summary>
    <WebMethod()>
    Public Function SaveFaktor2(ByVal JsonDt As String, ByVal Visitor As String, ByVal Imei As String) As String

        Dim GC As New Class1
        Dim Connection1 As String
        Connection1 = Connection(Imei)
        If Connection1 <> "No Result" Then
            Try
                Dim JS As New JavaScriptSerializer
                Dim DataStore As Object

                DataStore = JS.Deserialize(Of Object)(JsonDt)
                Dim dataRecord As String
                For i = 0 To CType(DataStore, ICollection).Count - 1
                    dataRecord = "Insert Into tblPishPishFaktor (fldRadif, fldCodeAnbar, fldShomareFactor, fldNahveTasvie, fldCodeTafsili, fldCodeKala, fldSharhKala, fldFeeJoz, fldTedadJoz, fldTedadCarton, fldDate, fldLat, fldLon, fldCodeVasete,fldTozihat,fldTozihatRecord) Values (" &
                        "@FldRadif,2,@FldShomareFaktor,@FldVaziatPardakht,@FldC_Tafzili,@FldCodeKala,@FldNamekala,@FldFeeForoosh,@FldTedadDarSabadJoz,@FldTedadDarSabadKol," &
                        "@FldTarikh,@FldLat,@FldLon,@Visitor,@FldTozih,@FldTozihat)"

                    Using GConn As New SqlConnection(Connection1)
                        Using GCommand As New SqlCommand(dataRecord, GConn)
                            For Each Key In New String() {"FldRadif", "FldShomareFaktor", "FldVaziatPardakht", "FldC_Tafzili", "FldCodeKala", "FldNamekala", "FldFeeForoosh", "FldTedadDarSabadJoz", "FldTedadDarSabadKol", "FldTarikh", "FldLat", "FldLon", "FldTozih", "FldTozihat"}
                                GCommand.Parameters.AddWithValue("@" & Key, If(CType(DataStore(i)(Key), String), String.Empty))
                            Next
                            GCommand.Parameters.AddWithValue("@Visitor", If(Visitor, String.Empty))
                            GConn.Open()
                            GCommand.ExecuteNonQuery()
                        End Using
                    End Using
                Next
            Catch ex As Exception
                setOutput("No Result")
            End Try

            setOutput("Ok")


        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Passes the whole JSON text to stored procedure SaveFaktorInfo in one call, leaving parsing
    ''' and inserting to it. It reports "Ok" only when the first output parameter comes back equal
    ''' to "Ok".
    ''' </summary>
    <WebMethod()>
    Public Function SaveFaktor3(ByVal JsonDt As String, ByVal Visitor As String, ByVal Imei As String) As String

        Dim GC As New Class1
        Dim Connection1 As String
        Dim GConn = New SqlConnection
        Dim GCommand = New SqlCommand

        Dim Errors As String

        Connection1 = Connection(Imei)
        Dim newdate As Date = CType(datenow(), Date)
        If Connection1 <> "No Result" Then
            Try


                GConn.ConnectionString = Connection1
                GCommand.Connection = GConn
                GCommand.CommandType = Data.CommandType.StoredProcedure
                GCommand.Parameters.AddWithValue("@JsonDt", JsonDt)
                GCommand.Parameters.AddWithValue("@Visitor", Visitor)
                ' Both outputs are varchar(2000); @strResult2 is later read as a whole number.
                GCommand.Parameters.Add("@strResult1", Data.SqlDbType.VarChar, 2000)
                GCommand.Parameters.Item("@strResult1").Direction = Data.ParameterDirection.Output
                GCommand.Parameters.Add("@strResult2", Data.SqlDbType.VarChar, 2000)
                GCommand.Parameters.Item("@strResult2").Direction = Data.ParameterDirection.Output
                ' 240 seconds instead of the SqlCommand default of 30.
                GCommand.CommandTimeout = 240
                GCommand.CommandText = "SaveFaktorInfo"
                GConn.Open()
                GCommand.ExecuteNonQuery()
                ' Read before @strResult2, so the status is kept even if the integer conversion
                ' below throws. Convert.ToString turns a DBNull output into an empty string, which
                ' is not "Ok".
                Errors = Convert.ToString(GCommand.Parameters("@strResult1").Value)
                Dim sabad As Integer
                ' A DBNull or non-numeric value throws here and lands in the empty Catch, after
                ' Errors is already set.
                sabad = CType(GCommand.Parameters("@strResult2").Value, Integer)

            Catch ex As Exception
            Finally
                GConn.Close()
            End Try


            ' If opening or executing fails, Errors is never assigned and stays Nothing, so the
            ' answer is "No Result".
            If Errors = "Ok" Then
                setOutput("Ok")

            Else : setOutput("No Result")
            End If

        Else : setOutput("No Result")
        End If
        Return String.Empty
    End Function
End Class
