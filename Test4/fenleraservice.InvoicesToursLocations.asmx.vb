Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System
Imports System.Data
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves an invoice JSON through the stored procedure SaveFaktorInfo2 in the database that
    ''' Connection resolves from Imei. The outcome goes to the caller through setOutput, so the
    ''' function's own return value is always an empty string.
    ''' </summary>
    <WebMethod()>
    Public Function SaveFaktor4(ByVal JsonDt As String, ByVal Visitor As String, ByVal Imei As String) As String
        Dim o As New Class1
        Dim connString, strResult1 As String
        Dim cnn As New SqlClient.SqlConnection
        Dim cmd As New SqlClient.SqlCommand
        ' The literal "No Result" is the only value this method treats as having no database; any
        ' other string is used as the connection string.
        connString = Me.Connection(Imei)
        Dim strResult2 As Integer
        Dim w As DateTime = datenow()
        If connString <> "No Result" Then
            Try
                cnn.ConnectionString = connString
                cmd.Connection = cnn
                cmd.CommandType = CommandType.StoredProcedure
                ' Carriage returns, line feeds and tabs become spaces, and then every run of
                ' whitespace collapses to one space. For example, "{\r\n\t"a":1}" reaches the
                ' procedure as "{ "a":1}". The collapse also applies to spaces inside JSON string
                ' values.
                Dim data As String = JsonDt.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
                data = Regex.Replace(data, "\s+", " ")
                cmd.Parameters.AddWithValue("@JsonDt", data)
                cmd.Parameters.AddWithValue("@Visitor", Visitor)
                ' Both results are output parameters filled by the procedure; only @strResult1
                ' decides the reported status.
                cmd.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult1").Direction = ParameterDirection.Output
                cmd.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult2").Direction = ParameterDirection.Output
                ' 240 seconds replaces the 30-second ADO.NET default so that long invoice saves
                ' are not cut off.
                cmd.CommandTimeout = 240
                cmd.CommandText = "SaveFaktorInfo2"
                cnn.Open()
                cmd.ExecuteNonQuery()
                ' Convert.ToString turns a DBNull output into an empty string, which then fails
                ' the "Ok" comparison below.
                strResult1 = Convert.ToString(cmd.Parameters("@strResult1").Value)
                strResult2 = CInt(cmd.Parameters("@strResult2").Value)
                cnn.Close()
            Catch ex As Exception
            End Try
            ' If the Try failed before strResult1 was set, it is still Nothing. VB compares
            ' Nothing as equal to "" and not to "Ok", so the client gets "No Result".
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
    ''' Follows the same flow as SaveFaktor4, except that JsonDt is passed on unchanged, without
    ''' whitespace normalisation, and Version chooses which SaveFaktorInfo procedure runs.
    ''' </summary>
    <WebMethod()>
    Public Function SaveFaktor5(ByVal JsonDt As String, ByVal Visitor As String, ByVal Imei As String, ByVal Version As String) As String
        Dim o As New Class1
        Dim connString, strResult1 As String
        Dim cnn As New SqlClient.SqlConnection
        Dim cmd As New SqlClient.SqlCommand
        connString = Me.Connection(Imei)
        Dim w As DateTime = datenow()
        If connString <> "No Result" Then
            Try
                cnn.ConnectionString = connString
                cmd.Connection = cnn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JsonDt", JsonDt)
                cmd.Parameters.AddWithValue("@Visitor", Visitor)
                cmd.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult1").Direction = ParameterDirection.Output
                cmd.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult2").Direction = ParameterDirection.Output
                cmd.CommandTimeout = 240
                Dim strResult2 As Integer

                ' "1" maps to SaveFaktorInfo, and "2" through "5" map to the suffixed names. Any
                ' other value, including Nothing or "6", falls back to SaveFaktorInfo2, the
                ' procedure SaveFaktor4 always uses.
                Select Case Version
                    Case "1"
                        cmd.CommandText = "SaveFaktorInfo"
                    Case "2"
                        cmd.CommandText = "SaveFaktorInfo2"
                    Case "3"
                        cmd.CommandText = "SaveFaktorInfo3"
                    Case "4"
                        cmd.CommandText = "SaveFaktorInfo4"
                    Case "5"
                        cmd.CommandText = "SaveFaktorInfo5"
                    Case Else
                        cmd.CommandText = "SaveFaktorInfo2"
                End Select
                cnn.Open()
                cmd.ExecuteNonQuery()
                strResult1 = Convert.ToString(cmd.Parameters("@strResult1").Value)
                strResult2 = CInt(cmd.Parameters("@strResult2").Value)
                cnn.Close()
            Catch ex As Exception
            End Try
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
    ''' Takes the same parameters and does the same procedure selection and output handling as
    ''' SaveFaktor5, statement for statement.
    ''' </summary>
    <WebMethod()>
    Public Function SaveFaktor6(ByVal JsonDt As String, ByVal Visitor As String, ByVal Imei As String, ByVal Version As String) As String
        Dim o As New Class1
        Dim connString, strResult1 As String
        Dim cnn As New SqlClient.SqlConnection
        Dim cmd As New SqlClient.SqlCommand
        connString = Me.Connection(Imei)
        Dim w As DateTime = datenow()
        If connString <> "No Result" Then
            Try
                cnn.ConnectionString = connString
                cmd.Connection = cnn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JsonDt", JsonDt)
                cmd.Parameters.AddWithValue("@Visitor", Visitor)
                cmd.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult1").Direction = ParameterDirection.Output
                cmd.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult2").Direction = ParameterDirection.Output
                cmd.CommandTimeout = 240
                Dim strResult2 As Integer

                Select Case Version
                    Case "1"
                        cmd.CommandText = "SaveFaktorInfo"
                    Case "2"
                        cmd.CommandText = "SaveFaktorInfo2"
                    Case "3"
                        cmd.CommandText = "SaveFaktorInfo3"
                    Case "4"
                        cmd.CommandText = "SaveFaktorInfo4"
                    Case "5"
                        cmd.CommandText = "SaveFaktorInfo5"
                    Case Else
                        cmd.CommandText = "SaveFaktorInfo2"
                End Select
                cnn.Open()
                cmd.ExecuteNonQuery()
                strResult1 = Convert.ToString(cmd.Parameters("@strResult1").Value)
                strResult2 = CInt(cmd.Parameters("@strResult2").Value)
                cnn.Close()
            Catch ex As Exception
            End Try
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

    <WebMethod()>
    Public Function SaveTourFromWindows(ByVal JsonDt As String, ByVal CodeMoshtari As String) As String
        Dim o As New Class1
        Dim connString, strResult1 As String
        Dim cnn As New SqlClient.SqlConnection
        Dim cmd As New SqlClient.SqlCommand
        ' ConnectionByCodeMoshtari is checked against the same "No Result" literal that Connection
        ' results are.
        connString = Me.ConnectionByCodeMoshtari(CodeMoshtari)
        Dim strResult2 As Integer
        If connString <> "No Result" Then
            Try
                cnn.ConnectionString = connString
                cmd.Connection = cnn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JsonDt", JsonDt)
                ' An empty @Type separates this caller from SaveTourFromAndroid, which sends
                ' "ANDROID" to the same procedure.
                cmd.Parameters.AddWithValue("@Type", "")
                cmd.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult1").Direction = ParameterDirection.Output
                cmd.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult2").Direction = ParameterDirection.Output
                cmd.CommandTimeout = 240
                cmd.CommandText = "SaveTourInfo"
                cnn.Open()
                cmd.ExecuteNonQuery()
                strResult1 = Convert.ToString(cmd.Parameters("@strResult1").Value)
                strResult2 = CInt(cmd.Parameters("@strResult2").Value)
                cnn.Close()
            Catch ex As Exception
            End Try
            ' Only a Nothing strResult1, left when the Try failed before the read, becomes "No
            ' Result". A DBNull output arrives as "" through Convert.ToString and is returned as
            ' an empty string.
            If IsNothing(strResult1) = False Then
                Return strResult1
            End If
            Return "No Result"
        End If
        Return "No Result"
    End Function

    <WebMethod()>
    Public Function SaveTourFromAndroid(ByVal JsonDt As String, ByVal Imei As String) As String
        Dim o As New Class1
        Dim connString, strResult1 As String
        Dim cnn As New SqlClient.SqlConnection
        Dim cmd As New SqlClient.SqlCommand
        connString = Me.Connection(Imei)
        Dim strResult2 As Integer
        If connString <> "No Result" Then
            Try
                cnn.ConnectionString = connString
                cmd.Connection = cnn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JsonDt", JsonDt)
                cmd.Parameters.AddWithValue("@Type", "ANDROID")
                cmd.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult1").Direction = ParameterDirection.Output
                cmd.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                cmd.Parameters("@strResult2").Direction = ParameterDirection.Output
                cmd.CommandTimeout = 240
                cmd.CommandText = "SaveTourInfo"
                cnn.Open()
                cmd.ExecuteNonQuery()
                strResult1 = Convert.ToString(cmd.Parameters("@strResult1").Value)
                strResult2 = CInt(cmd.Parameters("@strResult2").Value)
                cnn.Close()
            Catch ex As Exception
            End Try
            If IsNothing(strResult1) = False Then
                setOutput(strResult1)
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Inserts or updates one visitor location in TblLocation, keyed by FldC_Tafzili. It uses a
    ''' connection string supplied by the caller instead of one looked up by Imei.
    ''' </summary>
    <WebMethod()>
    Public Function SaveLocationVisitor(ByVal C_Tafzili As String, ByVal Lat As String, ByVal Lon As String, ByVal strConnection As String) As String
        Dim strResult1 As String
        Dim o As New Class1
        Dim dt As DataTable
        ' Each value is escaped because it is concatenated inside single-quoted SQL literals
        ' below.
        C_Tafzili = EscapeSqlText(C_Tafzili)
        Lat = EscapeSqlText(Lat)
        Lon = EscapeSqlText(Lon)
        Dim cmdstring As String = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & C_Tafzili & "'"
        dt = o.GDtTB(cmdstring, strConnection)
        If dt.Rows.Count > 0 Then
            ' An empty Lat skips the write. EscapeSqlText keeps Nothing as Nothing, and VB
            ' evaluates Nothing <> "" as False, so a missing Lat is skipped as well.
            If Lat <> "" Then
                cmdstring = "Update TblLocation Set FldLat = '" & Lat & "' , FldLon = '" & Lon & "' Where FldC_Tafzili = '" & C_Tafzili & "'"
                o.gAp(cmdstring, strConnection)
            End If
        Else
            If Lat <> "" Then
                cmdstring = "Insert Into TblLocation (FldC_Tafzili,FldLat,FldLon) Values ('" & C_Tafzili & "','" & Lat & "','" & Lon & "')"
                o.gAp(cmdstring, strConnection)
            End If
        End If
        Return strResult1
    End Function

    ''' <summary>
    ''' Inserts or updates a customer location. When TblAshkhasNew shows that a temporary code has
    ''' been given a permanent code, the location follows that permanent code. The result is
    ''' reported as "Update" or "Insert" through setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function SaveLocationMoshtari(ByVal C_Tafzili As String, ByVal Lat As String, ByVal Lon As String, ByVal Imei As String) As String
        Dim o As New Class1
        Dim dt, dt3 As DataTable
        Dim cn, cmdstring As String
        cn = Me.Connection(Imei)
        C_Tafzili = EscapeSqlText(C_Tafzili)
        Lat = EscapeSqlText(Lat)
        Lon = EscapeSqlText(Lon)
        ' Requires a database and both coordinates. An empty Lat or Lon gives "No Result" without
        ' touching TblLocation.
        If cn <> "No Result" And Lat <> "" And Lon <> "" Then
            ' Only codes longer than five characters are looked up as temporary codes in
            ' fldCodeTafziliMovaghat. Shorter codes go straight to the plain insert-or-update at
            ' the end.
            If C_Tafzili.Length > 5 Then
                cmdstring = "Select * From TblAshkhasNew Where fldCodeTafziliMovaghat = '" & C_Tafzili & "'"
                dt3 = o.GDtTB(cmdstring, cn)
                If dt3.Rows.Count > 0 Then
                    ' NewCode is read before the DBNull test. For a null permanent code,
                    ' DBNull.ToString yields "", and NewCode is not used on that path.
                    Dim NewCode As String = EscapeSqlText(dt3.Rows(0).Item("FldCodeTafzili").ToString)
                    ' With no permanent code assigned yet, the location stays under the temporary
                    ' code.
                    If IsDBNull(dt3.Rows(0).Item("FldCodeTafzili")) Then
                        cmdstring = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & C_Tafzili & "'"
                        dt = o.GDtTB(cmdstring, cn)
                        If dt.Rows.Count > 0 Then
                            cmdstring = "Update TblLocation Set FldLat = '" & Lat & "' , FldLon = '" & Lon & "' Where FldC_Tafzili = '" & C_Tafzili & "'"
                            o.gAp(cmdstring, cn)
                            setOutput("Update")
                        Else
                            cmdstring = "Insert Into TblLocation (FldC_Tafzili,FldLat,FldLon) Values ('" & C_Tafzili & "','" & Lat & "','" & Lon & "')"
                            o.gAp(cmdstring, cn)
                            setOutput("Insert")
                        End If
                    Else
                        Dim i As Integer = 0
                        cmdstring = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & C_Tafzili & "'"
                        dt = o.GDtTB(cmdstring, cn)
                        ' An existing row under the temporary code is renamed to the permanent
                        ' code in the same statement that stores the new coordinates.
                        If dt.Rows.Count > 0 Then
                            cmdstring = "Update TblLocation Set FldC_Tafzili='" & NewCode & "' , FldLat = '" & Lat & "' , FldLon = '" & Lon & "' Where FldC_Tafzili = '" & C_Tafzili & "'"
                            o.gAp(cmdstring, cn)
                            setOutput("Update")
                        Else
                            ' When no row exists under the temporary code, the permanent code is
                            ' checked instead.
                            cmdstring = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & NewCode & "'"
                            dt = o.GDtTB(cmdstring, cn)
                            If dt.Rows.Count > 0 Then
                                cmdstring = "Update TblLocation Set FldLat = '" & Lat & "' , FldLon = '" & Lon & "' Where FldC_Tafzili = '" & NewCode & "'"
                                o.gAp(cmdstring, cn)
                                setOutput("Update")
                            End If
                            cmdstring = "Insert Into TblLocation (FldC_Tafzili,FldLat,FldLon) Values ('" & NewCode & "','" & Lat & "','" & Lon & "')"
                            o.gAp(cmdstring, cn)
                            setOutput("Insert")
                        End If

                        ' Whichever branch ran above, the temporary code is looked up again and
                        ' written when Lat converts to a positive Double. CType throws on a
                        ' non-numeric Lat, and this method has no Try around it.
                        cmdstring = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & C_Tafzili & "'"
                        dt = o.GDtTB(cmdstring, cn)
                        If dt.Rows.Count > 0 Then
                            If CType(Lat, Double) > 0 And Lat <> "" Then
                                cmdstring = "Update TblLocation Set FldLat = '" & Lat & "' , FldLon = '" & Lon & "' Where FldC_Tafzili = '" & C_Tafzili & "'"
                                o.gAp(cmdstring, cn)
                                setOutput("Update")
                            End If
                        Else
                            If CType(Lat, Double) > 0 And Lat <> "" Then
                                cmdstring = "Insert Into TblLocation (FldC_Tafzili,FldLat,FldLon) Values ('" & C_Tafzili & "','" & Lat & "','" & Lon & "')"
                                o.gAp(cmdstring, cn)
                                setOutput("Insert")
                            End If
                        End If
                    End If
                Else
                    ' A long code with no TblAshkhasNew record gets the plain insert-or-update
                    ' under the code as given.
                    cmdstring = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & C_Tafzili & "'"
                    dt = o.GDtTB(cmdstring, cn)
                    If dt.Rows.Count > 0 Then
                        cmdstring = "Update TblLocation Set FldLat = '" & Lat & "' , FldLon = '" & Lon & "' Where FldC_Tafzili = '" & C_Tafzili & "'"
                        o.gAp(cmdstring, cn)
                        setOutput("Update")
                    Else
                        cmdstring = "Insert Into TblLocation (FldC_Tafzili,FldLat,FldLon) Values ('" & C_Tafzili & "','" & Lat & "','" & Lon & "')"
                        o.gAp(cmdstring, cn)
                        setOutput("Insert")
                    End If
                End If

            Else
                ' Codes of five characters or fewer get the same plain insert-or-update.
                cmdstring = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & C_Tafzili & "'"
                dt = o.GDtTB(cmdstring, cn)
                If dt.Rows.Count > 0 Then
                    cmdstring = "Update TblLocation Set FldLat = '" & Lat & "' , FldLon = '" & Lon & "' Where FldC_Tafzili = '" & C_Tafzili & "'"
                    o.gAp(cmdstring, cn)
                    setOutput("Update")
                Else
                    cmdstring = "Insert Into TblLocation (FldC_Tafzili,FldLat,FldLon) Values ('" & C_Tafzili & "','" & Lat & "','" & Lon & "')"
                    o.gAp(cmdstring, cn)
                    setOutput("Insert")
                End If
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Records a distributor location only when none exists yet. An existing row is reported as
    ''' "Update" without being written, and a new row is inserted only for a positive Lat.
    ''' </summary>
    <WebMethod()>
    Public Function SaveLocationToziKonande(ByVal C_Tafzili As String, ByVal Lat As String, ByVal Lon As String, ByVal Imei As String) As String
        Dim o As New Class1
        Dim dt As DataTable
        Dim cmdstring As String
        Dim cn As String = Me.Connection(Imei)
        C_Tafzili = EscapeSqlText(C_Tafzili)
        Lat = EscapeSqlText(Lat)
        Lon = EscapeSqlText(Lon)
        If cn <> "No Result" Then
            cmdstring = "Select FldC_Tafzili From TblLocation Where FldC_Tafzili = '" & C_Tafzili & "'"
            dt = o.GDtTB(cmdstring, cn)
            ' The coordinates are not changed here, so the first location stored for a code stays
            ' in place.
            If dt.Rows.Count > 0 Then
                setOutput("Update")
            Else
                ' AndAlso keeps CType from running on an empty Lat. With an empty or non-positive
                ' Lat, nothing is inserted and setOutput is not called.
                If Lat <> "" AndAlso CType(Lat, Double) > 0 Then
                    cmdstring = "Insert Into TblLocation (FldC_Tafzili,FldLat,FldLon) Values ('" & C_Tafzili & "','" & Lat & "','" & Lon & "')"
                    o.gAp(cmdstring, cn)
                    setOutput("Ok")
                End If
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Bulk-inserts customers from a JSON array into TblAshkhasNew, one INSERT per element, reading
    ''' keys spelled with a capital "Fld".
    ''' </summary>
    <WebMethod()>
    Public Function SaveAshkhasNew(ByVal JsonDt As String, ByVal Imei As String) As String
        Dim o As New Class1
        Dim connString As String
        connString = Me.Connection(Imei)
        If connString <> "No Result" Then
            Try
                Dim cmdstring As String
                ' For a JSON array, Deserialize(Of Object) yields an object array of dictionaries.
                ' Json(i)("Key") is therefore a late-bound dictionary lookup, and the ICollection
                ' cast gives the element count.
                Dim Json As Object = New JavaScriptSerializer().Deserialize(Of Object)(JsonDt)
                Dim i = 0
                Do While i < CType(Json, ICollection).Count
                    ' The N prefix makes each value a Unicode literal. Each element runs as its
                    ' own statement, so rows inserted before a failing element stay in the table.
                    cmdstring = "Insert Into TblAshkhasNew (FldCodeTafzili,FldSharheTafzili,FldVisitor,FldTell,FldAddress) Values " & _
                                "(N'" & EscapeSqlText(Json(i)("FldCodeTafzili")) & "',N'" & EscapeSqlText(Json(i)("FldSharheTafzili")) & "',N'" & EscapeSqlText(Json(i)("FldVisitor")) & "',N'" & EscapeSqlText(Json(i)("FldTell")) & "',N'" & EscapeSqlText(Json(i)("FldAddress")) & "')"
                    o.gAp(cmdstring, connString)
                    i = i + 1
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
    ''' Differs from SaveAshkhasNew only in the JSON keys it reads: the code, description and
    ''' visitor keys start with a lower-case "fld", while FldTell and FldAddress keep the capital.
    ''' </summary>
    <WebMethod()>
    Public Function SaveAshkhasNew2(ByVal JsonDt As String, ByVal Imei As String) As String
        Dim o As New Class1
        Dim connString As String
        connString = Me.Connection(Imei)
        If connString <> "No Result" Then
            Try
                Dim cmdstring As String
                Dim Json As Object = New JavaScriptSerializer().Deserialize(Of Object)(JsonDt)
                Dim i = 0
                Do While i < CType(Json, ICollection).Count
                    cmdstring = "Insert Into TblAshkhasNew (fldCodeTafzili,FldSharheTafzili,FldVisitor,FldTell,FldAddress) Values " & _
                                "(N'" & EscapeSqlText(Json(i)("fldCodeTafzili")) & "',N'" & EscapeSqlText(Json(i)("fldSharheTafzili")) & "',N'" & EscapeSqlText(Json(i)("fldVisitor")) & "',N'" & EscapeSqlText(Json(i)("FldTell")) & "',N'" & EscapeSqlText(Json(i)("FldAddress")) & "')"
                    o.gAp(cmdstring, connString)

                    i = i + 1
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
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal; for example,
    ''' O'Neil becomes O''Neil. Nothing is returned as Nothing, and other objects go through CStr
    ''' first.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As Object) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Return CStr(value).Replace("'", "''")
    End Function

End Class
