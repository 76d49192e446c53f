' Serves web methods that resolve a per-caller database connection from the Imei argument, run a
' stored procedure or a query against it, and hand the rows to setOutput as JSON built by
' DatatableToJson, or the text "No Result" when there is no connection or no rows. Each method
' first compares Connection(Imei) with the "No Result" sentinel and touches no database when they
' match. Several methods first read the caller's TblSetting row, matched on FldImei, and use its
' FldDastrasiAshkhas or FldDastrasiKala access level and its FldC_Visitor code to choose a stored
' procedure and its parameters, or to choose between an unrestricted and a visitor-restricted
' group query. The data reaches the caller through setOutput, not through the function's return
' value.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Web.UI.WebControls
Imports System.Web.Mail.MailMessage
Imports CalvoNia
Imports System.Data.Common

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Public Function GetStoredNew(ByVal NameStored As String, ByVal fldFeeTasvie As Long, ByVal Imei As String) As String
        Dim MyClass1 As New Class1
        ' As New applies to both names, so each starts as an empty table. TslsDt receives the
        ' settings row, and DtOutput is replaced by the procedure's result set.
        Dim TslsDt, DtOutput As New DataTable

        ' The method compares this value with the exact text "No Result". On a match it reports
        ' "No Result" without opening a connection.
        Dim ConStr As String = Connection(Imei)

        If ConStr <> "No Result" Then

            Dim Sq As String
            Dim Con As New SqlClient.SqlConnection()
            Dim cmd As New SqlClient.SqlCommand

            Con.ConnectionString = ConStr
            cmd.Connection = Con
            ' CommandText will be a bare procedure name, so the parameters added below are bound
            ' by name and must match what the chosen procedure declares.
            cmd.CommandType = CommandType.StoredProcedure


            ' VB Select Case never falls through. The empty cases for
            ' ShowListMojoodieAnbarForForooshAlvilor and soorathesab only match the name, so those
            ' procedures run as requested with no parameters and do not share the body of the next
            ' case.
            Select Case NameStored

                Case "ListeAshkhasBaMande"
                    cmd.Parameters.AddWithValue("@Filter", "")

                Case "ListAshkhas"

                    ' Row 0 of this lookup supplies the access level and FldC_Visitor. If no row
                    ' matches, no parameters are added and a procedure literally named ListAshkhas
                    ' is executed.
                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        ' This is a late-bound Object from the row, compared numerically with 1, 2
                        ' and 3. Any other value leaves NameStored as "ListAshkhas" with no
                        ' parameters.
                        Dim FldDastrasiAshkhas = TslsDt.Rows(0)("FldDastrasiAshkhas")

                        If FldDastrasiAshkhas = 1 Then
                            cmd.Parameters.AddWithValue("@Filter", "")
                            NameStored = "ListeAshkhasBaMandeNew"

                        ElseIf FldDastrasiAshkhas = 2 Then
                            cmd.Parameters.AddWithValue("@Filter", "")
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            NameStored = "ListeAshkhasBaMandeVizitorNew"
                        ElseIf FldDastrasiAshkhas = 3 Then
                            cmd.Parameters.AddWithValue("@Filter", "")
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            NameStored = "ListeAshkhasBaMandeGroupNew"
                        End If

                    End If

                Case "ShowBankeMoshtari"

                    ' The procedure run is ShowBankeMoshtari whether or not a settings row exists,
                    ' because the assignment below repeats the requested name.
                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        NameStored = "ShowBankeMoshtari"
                    End If

                Case "ShowListSandoogh"


                    ' With a settings row, the request is redirected to zo100ShowSandoogh. Without
                    ' one, a procedure named ShowListSandoogh is executed with no parameters.
                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        NameStored = "zo100ShowSandoogh"
                    End If

                Case "ShowListMojoodieAnbarForForooshAlvilor"

                Case "ListKala"
                    ' At level 1 the procedure gets the visitor code plus fldFeeTasvie as
                    ' @fldCodeTasvie. At level 2 it gets only the visitor code. With no row, or
                    ' any other level, a procedure named ListKala runs without parameters.
                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        Dim FldDastrasiKala = TslsDt.Rows(0)("FldDastrasiKala")

                        If FldDastrasiKala = 1 Then
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            cmd.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New"

                        ElseIf FldDastrasiKala = 2 Then
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New"

                        End If
                    End If

                Case "UpdateFee"
                    ' A settings row is needed to supply @CodeVizitor. Without one, a procedure
                    ' named UpdateFee is called with no parameters instead of ShowListUpdateFee.
                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                        cmd.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                        NameStored = "ShowListUpdateFee"
                    End If

                Case "soorathesab"

            End Select


            ' Allows 240 seconds before the call times out, eight times the SqlCommand default of
            ' 30.
            cmd.CommandTimeout = 240

            ' This is set after the Select Case because the cases may have replaced NameStored.
            cmd.CommandText = NameStored

            ' The connection is opened before the Try, so an open failure raises out of the method
            ' and the Finally block does not run.
            Con.Open()


            Dim result As SqlDataReader
            Try
                result = cmd.ExecuteReader()

                DtOutput = New DataTable()

                ' Load reads the whole result set into DtOutput. The Finally closes the connection
                ' whether ExecuteReader or Load succeeds or throws. A throw leaves the method
                ' without calling setOutput.
                DtOutput.Load(result)
            Finally
                Con.Close()
            End Try
            Dim JsonObject As New DatatableToJson
            ' Zero rows and a missing connection both produce "No Result", so the output alone
            ' cannot tell them apart.
            If DtOutput.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtOutput))
            Else
                setOutput("No Result")
            End If


        Else
            setOutput("No Result")
        End If

        ' The payload goes only through setOutput, and this return value is always empty.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Performs the same name mapping and execution as GetStoredNew, except that ListKala at access
    ''' levels 1 and 2 selects the procedures ending in -New2 instead of -New.
    ''' </summary>
    <WebMethod()>
    Public Function GetStoredNew2(ByVal NameStored As String, ByVal fldFeeTasvie As Long, ByVal Imei As String) As String
        Dim MyClass1 As New Class1
        Dim TslsDt, DtOutput As New DataTable

        Dim ConStr As String = Connection(Imei)

        If ConStr <> "No Result" Then

            Dim Sq As String
            Dim Con As New SqlClient.SqlConnection()
            Dim cmd As New SqlClient.SqlCommand

            Con.ConnectionString = ConStr
            cmd.Connection = Con
            cmd.CommandType = CommandType.StoredProcedure


            Select Case NameStored

                Case "ListeAshkhasBaMande"
                    cmd.Parameters.AddWithValue("@Filter", "")

                Case "ListAshkhas"

                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        Dim FldDastrasiAshkhas = TslsDt.Rows(0)("FldDastrasiAshkhas")

                        If FldDastrasiAshkhas = 1 Then
                            cmd.Parameters.AddWithValue("@Filter", "")
                            NameStored = "ListeAshkhasBaMandeNew"

                        ElseIf FldDastrasiAshkhas = 2 Then
                            cmd.Parameters.AddWithValue("@Filter", "")
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            NameStored = "ListeAshkhasBaMandeVizitorNew"
                        ElseIf FldDastrasiAshkhas = 3 Then
                            cmd.Parameters.AddWithValue("@Filter", "")
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            NameStored = "ListeAshkhasBaMandeGroupNew"
                        End If

                    End If

                Case "ShowBankeMoshtari"

                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        NameStored = "ShowBankeMoshtari"
                    End If

                Case "ShowListSandoogh"


                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        NameStored = "zo100ShowSandoogh"
                    End If

                Case "ShowListMojoodieAnbarForForooshAlvilor"

                Case "ListKala"
                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        Dim FldDastrasiKala = TslsDt.Rows(0)("FldDastrasiKala")

                        If FldDastrasiKala = 1 Then
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            cmd.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            ' This branch and the level 2 branch below are the only differences
                            ' from GetStoredNew. The -New2 procedures receive the same parameters.
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New2"

                        ElseIf FldDastrasiKala = 2 Then
                            cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New2"

                        End If
                    End If

                Case "UpdateFee"
                    Sq = "Select * From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
                    TslsDt = MyClass1.GDtTB(Sq, ConStr)

                    If TslsDt.Rows.Count > 0 Then
                        cmd.Parameters.AddWithValue("@CodeVizitor", TslsDt.Rows(0)("FldC_Visitor"))
                        cmd.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                        NameStored = "ShowListUpdateFee"
                    End If

                Case "soorathesab"

            End Select


            cmd.CommandTimeout = 240

            cmd.CommandText = NameStored

            Con.Open()


            Dim result As SqlDataReader
            Try
                result = cmd.ExecuteReader()

                DtOutput = New DataTable()

                DtOutput.Load(result)
            Finally
                Con.Close()
            End Try
            Dim JsonObject As New DatatableToJson
            If DtOutput.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtOutput))
            Else
                setOutput("No Result")
            End If


        Else
            setOutput("No Result")
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the tblDeleteList rows whose fldDateUpdate is later than the DateUpdate argument.
    ''' </summary>
    <WebMethod()>
    Function GetListDeleted(ByVal Imei As String, ByVal StrType As String, ByVal DateUpdate As String) As String
        Dim MyClass1 As New Class1
        Dim DtFactor As DataTable
        Dim FirstSQLCommand, SqlCommand, ConStr As String
        Dim arrString(4) As String

        ConStr = Connection(Imei)
        If ConStr <> "No Result" Then

            FirstSQLCommand = "Select * From TblSetting Where FldImei = '" & Imei & "'"

            FirstSQLCommand = String.Format(FirstSQLCommand, Imei)

            ' DateUpdate is sent as a quoted literal, so SQL Server converts it to fldDateUpdate's
            ' type and must accept its format. The comparison is strict, so a row stamped exactly
            ' at DateUpdate is left out.
            SqlCommand = "select * from tblDeleteList where  fldDateUpdate > '" & EscapeSqlLiteral(DateUpdate) & "'"
            DtFactor = MyClass1.GDtTB(SqlCommand, ConStr)

            Dim JsonObject As New DatatableToJson

            If DtFactor.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtFactor))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Lists groups from tblGroupAshkhas according to the caller's FldDastrasiAshkhas. Levels "1"
    ''' and "2" get every group. Level "3" gets only groups whose fldGroupId is assigned to
    ''' CodeVisitor in tblGroupDastrasi.
    ''' </summary>
    <WebMethod()>
    Function GetListGroupAshkhas(ByVal Imei As String, ByVal CodeVisitor As String) As String
        Dim MyClass1 As New Class1
        Dim DtFactor As DataTable
        Dim FirstSQLCommand, SqlCommand, ConStr As String
        Dim arrString(4) As String

        ConStr = Connection(Imei)
        If ConStr <> "No Result" Then
            FirstSQLCommand = "Select FldDastrasiAshkhas From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
            ' The level is held as a String, so the checks below compare text with "1", "2" and
            ' "3", unlike the numeric checks in GetStoredNew.
            Dim DastrasiAshkhas As String = MyClass1.SingleSelect(FirstSQLCommand, ConStr)
            If DastrasiAshkhas = "1" Or DastrasiAshkhas = "2" Then
                ' Converting fldGroupId to varchar sorts it as text: codes 9, 10 and 101 come out
                ' as 10, 101, 9.
                SqlCommand = "Select fldGroupId,fldGroupName From tblGroupAshkhas ORDER BY CONVERT(varchar, fldGroupId)"

            ElseIf DastrasiAshkhas = "3" Then
                ' This is an exact match: a group is returned only if its fldGroupId equals one of
                ' the visitor's fldCodeGroup values.
                SqlCommand = "Select fldGroupId,fldGroupName From tblGroupAshkhas WHERE " & _
                            " fldGroupId in(SELECT " & _
                            " fldCodeGroup FROM " & _
                            "  tblGroupDastrasi WHERE  " & _
                            "      (fldVizitor = '" & EscapeSqlLiteral(CodeVisitor) & "')) " & _
                            "ORDER BY CONVERT(varchar, fldGroupId)"

            End If

            DtFactor = MyClass1.GDtTB(SqlCommand, ConStr)

            Dim JsonObject As New DatatableToJson

            If DtFactor.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtFactor))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the same access levels as GetListGroupAshkhas, but level "3" matches groups by code
    ''' prefix instead of exact code.
    ''' </summary>
    <WebMethod()>
    Function GetListGroupAshkhas2(ByVal Imei As String, ByVal CodeVisitor As String) As String
        Dim MyClass1 As New Class1
        Dim DtFactor As DataTable
        Dim FirstSQLCommand, SqlCommand, ConStr As String
        Dim arrString(4) As String

        ConStr = Connection(Imei)
        If ConStr <> "No Result" Then
            FirstSQLCommand = "Select FldDastrasiAshkhas From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
            Dim DastrasiAshkhas As String = MyClass1.SingleSelect(FirstSQLCommand, ConStr)
            If DastrasiAshkhas = "1" Or DastrasiAshkhas = "2" Then
                SqlCommand = "Select fldGroupId,fldGroupName From tblGroupAshkhas ORDER BY CONVERT(varchar, fldGroupId)"

            ElseIf DastrasiAshkhas = "3" Then
                ' Matches in both directions on the text of the codes. With code 12 assigned,
                ' groups 1, 12 and 123 are returned, but 13 is not. DISTINCT drops a group matched
                ' by several assignments. There is no ORDER BY, so the server decides the row
                ' order.
                SqlCommand = "SELECT DISTINCT g.fldGroupId, g.fldGroupName" & vbLf & _
                        "                        FROM tblGroupAshkhas g" & vbLf & _
                        "                        JOIN tblGroupDastrasi d " & vbLf & _
                        "                            ON CAST(g.fldGroupId AS NVARCHAR) LIKE CAST(d.fldCodeGroup AS NVARCHAR) + '%' " & vbLf & _
                        "                               OR CAST(d.fldCodeGroup AS NVARCHAR) LIKE CAST(g.fldGroupId AS NVARCHAR) + '%'" & vbLf & _
                        "                        WHERE d.fldVizitor ='" & EscapeSqlLiteral(CodeVisitor) & "'"

            End If

            DtFactor = MyClass1.GDtTB(SqlCommand, ConStr)

            Dim JsonObject As New DatatableToJson

            If DtFactor.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtFactor))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the same rows as GetListGroupAshkhas2, but the columns are renamed.
    ''' </summary>
    <WebMethod()>
    Function GetListGroupAshkhas3(ByVal Imei As String, ByVal CodeVisitor As String) As String
        Dim MyClass1 As New Class1
        Dim DtFactor As DataTable
        Dim FirstSQLCommand, SqlCommand, ConStr As String
        Dim arrString(4) As String

        ConStr = Connection(Imei)
        If ConStr <> "No Result" Then
            FirstSQLCommand = "Select FldDastrasiAshkhas From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
            Dim DastrasiAshkhas As String = MyClass1.SingleSelect(FirstSQLCommand, ConStr)
            If DastrasiAshkhas = "1" Or DastrasiAshkhas = "2" Then
                ' The aliases make the table passed to ConvertDataTableToJSON carry columns
                ' FldC_Gorooh and FldN_Gorooh instead of fldGroupId and fldGroupName.
                SqlCommand = "Select fldGroupId as FldC_Gorooh,fldGroupName as FldN_Gorooh From tblGroupAshkhas ORDER BY CONVERT(varchar, fldGroupId)"

            ElseIf DastrasiAshkhas = "3" Then
                SqlCommand = "SELECT DISTINCT g.fldGroupId as FldC_Gorooh, g.fldGroupName as FldN_Gorooh" & vbLf & _
                        "                        FROM tblGroupAshkhas g" & vbLf & _
                        "                        JOIN tblGroupDastrasi d " & vbLf & _
                        "                            ON CAST(g.fldGroupId AS NVARCHAR) LIKE CAST(d.fldCodeGroup AS NVARCHAR) + '%' " & vbLf & _
                        "                               OR CAST(d.fldCodeGroup AS NVARCHAR) LIKE CAST(g.fldGroupId AS NVARCHAR) + '%'" & vbLf & _
                        "                        WHERE d.fldVizitor ='" & EscapeSqlLiteral(CodeVisitor) & "'"

            End If

            DtFactor = MyClass1.GDtTB(SqlCommand, ConStr)

            Dim JsonObject As New DatatableToJson

            If DtFactor.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtFactor))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Lists groups from tblGroupKala according to FldDastrasiKala. Only "1" returns every group.
    ''' Any other text, including "2" or an empty result, restricts the list to groups assigned to
    ''' CodeVisitor in tblGroupDastrasiKala.
    ''' </summary>
    <WebMethod()>
    Function GetListGroupKala(ByVal Imei As String, ByVal CodeVisitor As String) As String
        Dim MyClass1 As New Class1
        Dim DtFactor As DataTable
        Dim FirstSQLCommand, SqlCommand, ConStr As String
        Dim arrString(4) As String

        ConStr = Connection(Imei)
        If ConStr <> "No Result" Then
            FirstSQLCommand = "Select FldDastrasiKala From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
            Dim DastrasiKala As String = MyClass1.SingleSelect(FirstSQLCommand, ConStr)
            If DastrasiKala = "1" Then
                SqlCommand = "Select fldGroupId,fldGroupName From tblGroupKala ORDER BY CONVERT(varchar, fldGroupId)"

            Else
                ' This is an exact-code match on fldCodeGroup, sorted as text in the same way as
                ' the unrestricted query.
                SqlCommand = "Select fldGroupId,fldGroupName From tblGroupKala WHERE " & _
                             " fldGroupId in(SELECT " & _
                             " fldCodeGroup FROM " & _
                             "  tblGroupDastrasiKala WHERE  " & _
                             "(fldVizitor = '" & EscapeSqlLiteral(CodeVisitor) & "')) " & _
                             "ORDER BY CONVERT(varchar, fldGroupId)"
            End If

            DtFactor = MyClass1.GDtTB(SqlCommand, ConStr)

            Dim JsonObject As New DatatableToJson

            If DtFactor.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtFactor))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Applies the same level rule as GetListGroupKala, with the columns aliased to FldC_Gorooh and
    ''' FldN_Gorooh.
    ''' </summary>
    <WebMethod()>
    Function GetListGroupKala2(ByVal Imei As String, ByVal CodeVisitor As String) As String
        Dim MyClass1 As New Class1
        Dim DtFactor As DataTable
        Dim FirstSQLCommand, SqlCommand, ConStr As String
        Dim arrString(4) As String

        ConStr = Connection(Imei)
        If ConStr <> "No Result" Then
            FirstSQLCommand = "Select FldDastrasiKala From TblSetting Where FldImei = '" & EscapeSqlLiteral(Imei) & "'"
            Dim DastrasiKala As String = MyClass1.SingleSelect(FirstSQLCommand, ConStr)
            If DastrasiKala = "1" Then
                SqlCommand = "Select fldGroupId as FldC_Gorooh,fldGroupName as FldN_Gorooh From tblGroupKala ORDER BY CONVERT(varchar, fldGroupId)"

            Else
                SqlCommand = "Select fldGroupId as FldC_Gorooh,fldGroupName as FldN_Gorooh From tblGroupKala WHERE " & _
                             " fldGroupId in(SELECT " & _
                             " fldCodeGroup FROM " & _
                             "  tblGroupDastrasiKala WHERE  " & _
                             "(fldVizitor = '" & EscapeSqlLiteral(CodeVisitor) & "')) " & _
                             "ORDER BY CONVERT(varchar, fldGroupId)"
            End If

            DtFactor = MyClass1.GDtTB(SqlCommand, ConStr)

            Dim JsonObject As New DatatableToJson

            If DtFactor.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(DtFactor))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the same columns as GetEshantion, but only the visitor's tblEshantionVisitori rows
    ''' updated after DateUpdate, with the cut-off moved two seconds earlier.
    ''' </summary>
    <WebMethod()>
    Public Function GetEshantionfast(ByVal Imei As String, ByVal CodeVisitor As String, ByVal DateUpdate As String) As String
        Dim MyClass1 As New Class1
        Dim ConStr As String = Connection(Imei)
        If ConStr <> "No Result" Then

            Dim StrDate As String
            Dim dTime As DateTime
            dTime = Nothing


            ' Date.Parse reads the text using the server's current culture and throws
            ' FormatException for text it cannot read, which ends the call before any query runs.
            dTime = Date.Parse(DateUpdate)
            ' Assigning the Date back to a String formats it with the current culture's default
            ' pattern. A parsed time of 10:00:05 becomes 10:00:03, so rows stamped in the two
            ' seconds before the requested point are returned as well.
            DateUpdate = dTime.AddSeconds(-2)

            Dim TslsDt As DataTable

            ' The comparison with fldDateUpdate is strict and relies on SQL Server converting the
            ' reformatted text.
            StrDate = "select fldCodeKala,fldTedadEshantion,fldCountForoosh,fldVaziat from tblEshantionVisitori where fldCodeVisitor='" & EscapeSqlLiteral(CodeVisitor) & "' and fldDateUpdate > '" & DateUpdate & "'"


            TslsDt = MyClass1.GDtTB(StrDate, ConStr)


            Dim JsonObject As New DatatableToJson

            If TslsDt.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(TslsDt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Returns every row of tblEshantionTabaghati without filtering by visitor. Each row pairs
    ''' fldCodeKalaForoosh and fldTedadForoosh with fldCodeKalaEshantion and fldTedadEshantion under
    ''' a fldShomareTabaghe. Imei only selects the database.
    ''' </summary>
    <WebMethod()>
    Public Function GetEshantion2(ByVal Imei As String) As String
        Dim MyClass1 As New Class1
        Dim ConStr As String = Connection(Imei)
        If ConStr <> "No Result" Then

            Dim StrDate As String

            Dim TslsDt As DataTable

            StrDate = "select ID, fldCodeKalaForoosh, fldShomareTabaghe, fldTedadForoosh, fldCodeKalaEshantion, fldTedadEshantion from tblEshantionTabaghati"


            TslsDt = MyClass1.GDtTB(StrDate, ConStr)


            Dim JsonObject As New DatatableToJson

            If TslsDt.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(TslsDt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Works like GetEshantion2 but reads tblEshantionGroupTabaghati2, where the sold and given
    ''' sides are group codes instead of item codes.
    ''' </summary>
    <WebMethod()>
    Public Function GetEshantionGroup(ByVal Imei As String) As String
        Dim MyClass1 As New Class1
        Dim ConStr As String = Connection(Imei)
        If ConStr <> "No Result" Then

            Dim StrDate As String

            Dim TslsDt As DataTable

            StrDate = "select ID, fldCodeGroupKala, fldShomareTabaghe, fldTedadForoosh, fldCodeGroupKalaEshantion, fldTedadEshantion from tblEshantionGroupTabaghati2"


            TslsDt = MyClass1.GDtTB(StrDate, ConStr)


            Dim JsonObject As New DatatableToJson

            If TslsDt.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(TslsDt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Returns every row and column of tblGalleryPic with no filter, so the output grows with the
    ''' table.
    ''' </summary>
    <WebMethod()>
    Public Function GetGalleryKala(ByVal Imei As String) As String
        Dim MyClass1 As New Class1
        Dim ConStr As String = Connection(Imei)
        If ConStr <> "No Result" Then

            Dim StrDate As String

            Dim TslsDt As DataTable

            StrDate = "select * from tblGalleryPic"


            TslsDt = MyClass1.GDtTB(StrDate, ConStr)


            Dim JsonObject As New DatatableToJson

            If TslsDt.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(TslsDt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Returns each tblFee row for every fldCodeTasvie at once. No settlement code is passed here,
    ''' unlike the UpdateFee path of GetStoredNew.
    ''' </summary>
    <WebMethod()>
    Public Function GetListFee(ByVal Imei As String) As String
        Dim MyClass1 As New Class1
        Dim ConStr As String = Connection(Imei)
        If ConStr <> "No Result" Then

            Dim StrDate As String

            Dim TslsDt As DataTable

            StrDate = "Select fldCodeKala,fldCodeTasvie,fldFee From tblFee"


            TslsDt = MyClass1.GDtTB(StrDate, ConStr)


            Dim JsonObject As New DatatableToJson

            If TslsDt.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(TslsDt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Returns the visitor's complete tblEshantionVisitori set, with the same columns that
    ''' GetEshantionfast limits by update time.
    ''' </summary>
    <WebMethod()>
    Public Function GetEshantion(ByVal Imei As String, ByVal CodeVisitor As String) As String
        Dim MyClass1 As New Class1
        Dim ConStr As String = Connection(Imei)
        If ConStr <> "No Result" Then

            Dim StrDate As String

            Dim TslsDt As DataTable

            ' CodeVisitor is compared as text, and an empty value matches only rows whose
            ' fldCodeVisitor is an empty string.
            StrDate = "select fldCodeKala,fldTedadEshantion,fldCountForoosh,fldVaziat from tblEshantionVisitori where fldCodeVisitor='" & EscapeSqlLiteral(CodeVisitor) & "'"


            TslsDt = MyClass1.GDtTB(StrDate, ConStr)


            Dim JsonObject As New DatatableToJson

            If TslsDt.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(TslsDt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Lists visitor codes and names from every qualifying TblSetting row, not just the caller's.
    ''' The Imei argument only picks the connection.
    ''' </summary>
    <WebMethod()>
    Public Function GetVisitor(ByVal Imei As String) As String
        Dim MyClass1 As New Class1
        Dim ConStr As String = Connection(Imei)
        If ConStr <> "No Result" Then
            Dim StrDate As String

            Dim TslsDt As DataTable

            ' LEN in SQL Server ignores trailing spaces, so padding does not count toward the five
            ' characters. A NULL FldImei gives a NULL length, so that row is excluded.
            StrDate = "select FldC_Visitor,FldN_Visitor from TblSetting where len(FldImei)>5"
            TslsDt = MyClass1.GDtTB(StrDate, ConStr)

            Dim JsonObject As New DatatableToJson

            If TslsDt.Rows.Count > 0 Then
                setOutput(JsonObject.ConvertDataTableToJSON(TslsDt))
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value cannot end the surrounding quoted literal: ab'c
    ''' becomes ab''c, which SQL Server reads back as ab'c. It does nothing for values placed
    ''' outside quotes, so its result must always sit between single quotes in the SQL text.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class
