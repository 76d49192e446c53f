Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Web.Script.Services
Imports System.Web
Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Public Function GetStored(NameStored As String, Imei As String) As String
        Dim ClsV As New Class1
        Dim DT As New DataTable
        Dim DtUsers As New DataTable
        ' Connection returns the text "No Result" instead of a connection string when it cannot
        ' resolve one for this IMEI, and the check below relies on that exact value.
        Dim constr As String = Connection(Imei)
        Dim constr2 As String = ConnectionTozie(Imei)

        ' When no connection string comes back, the method skips all database work and only
        ' reports "No Result".
        If constr <> "No Result" Then
            Dim sqlcon As New SqlConnection()
            Dim sqlcom As New SqlCommand()
            sqlcon.ConnectionString = constr
            sqlcom.Connection = sqlcon
            ' Every name chosen below is run as a stored procedure name, so NameStored must hold a
            ' procedure that exists on the resolved database.
            sqlcom.CommandType = CommandType.StoredProcedure
            Dim read As SqlDataReader
            ' Each case only adds parameters and may swap NameStored; the shared block after End
            ' Select opens the connection and runs whatever name is left. Matching is exact and
            ' case-sensitive on the request name.
            Select Case NameStored

                Case "ListeAshkhasBaMande"
                    ' This name is run as given, with an empty filter as its only parameter.
                    sqlcom.Parameters.AddWithValue("@Filter", "")

                Case "ListAshkhas"
                    ' Single quotes in the IMEI are doubled so the value stays inside the SQL
                    ' literal. The first matching settings row decides the procedure and the
                    ' visitor code.
                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        ' The access level picks the procedure: 1 runs the full list without a
                        ' visitor, while 2 and 3 also pass the device's visitor code. For any
                        ' other value no parameter is added and NameStored keeps "ListAshkhas".
                        Select Case DT.Rows(0)("FldDastrasiAshkhas")
                            Case 1
                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                NameStored = "ListeAshkhasBaMande"
                            Case 2

                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ListeAshkhasBaMandeVizitor"

                            Case 3

                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ListeAshkhasBaMandeGroup"


                        End Select
                    End If

                ' The settings lookup only checks that the device has a row. The procedure name
                ' stays the same and no parameters are added.
                Case "ShowBankeMoshtari"

                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        NameStored = "ShowBankeMoshtari"
                    End If

                ' A request for "ShowListSandoogh" runs the procedure zo100ShowSandoogh, but only
                ' when the device has a settings row; otherwise the original name is run.
                Case "ShowListSandoogh"

                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        NameStored = "zo100ShowSandoogh"
                    End If

                ' This case is empty, so the procedure named in the request runs with no
                ' parameters.
                Case "ShowListMojoodieAnbarForForooshAlvilor"

                Case "ListKala"

                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        ' FldDastrasiKala 1 picks the per-visitor stock list and 2 picks the
                        ' grouped-goods list. Both pass FldC_Visitor as @CodeVizitor.
                        Select Case DT.Rows(0)("FldDastrasiKala")
                            Case 1
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                sqlcom.CommandTimeout = 2400
                                NameStored = "ShowListMojoodieAnbarForForooshAlvilor"
                            Case 2

                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                sqlcom.CommandTimeout = 2400
                                NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala"
                        End Select
                    End If


                Case "ListKala2"

                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        Dim result As Object
                        ' Unlike "ListKala", level 1 here runs the procedure at once and reads a
                        ' single value instead of a row set.
                        Select Case DT.Rows(0)("FldDastrasiKala")
                            Case 1
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ShowListMojoodieAnbarForForooshAlvilor"
                                sqlcom.CommandTimeout = 2400
                                sqlcom.CommandText = NameStored
                                sqlcon.Open()
                                ' ExecuteScalar yields the first column of the first row, or
                                ' Nothing when there are no rows. The If operator below turns
                                ' Nothing into "No Result" before calling ToString.
                                result = sqlcom.ExecuteScalar()
                                sqlcon.Close()
                                setOutput(If(result, "No Result").ToString)
                            Case 2

                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala"
                        End Select
                    End If

                Case "GetHavale"

                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        ' The raw IMEI goes in as a typed parameter, so it needs none of the quote
                        ' doubling used for the settings query.
                        sqlcom.Parameters.AddWithValue("@imei", Imei)
                        NameStored = "ShowHavaleGoroohi"
                    End If

                Case "GetHavaleByUser"

                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"

                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        sqlcom.Parameters.AddWithValue("@imei", Imei)
                        ' The visitor code from settings is passed under the name @C_Ranadeh, so
                        ' the procedure filters by that code.
                        sqlcom.Parameters.AddWithValue("@C_Ranadeh", DT.Rows(0)("FldC_Visitor"))
                        NameStored = "ShowHavaleGoroohiByRanadeh"
                    End If

                Case "GetFactorByHavale"

                    Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        sqlcom.Parameters.AddWithValue("@imei", Imei)
                        sqlcom.Parameters.AddWithValue("@C_Ranadeh", DT.Rows(0)("FldC_Visitor"))
                        ' The parameters are the same as in GetHavaleByUser; only the procedure
                        ' differs.
                        NameStored = "ShowFactorForooshByHavale"
                    End If

                ' An unknown request name reports "No Result" and returns before any connection is
                ' opened.
                Case Else
                    Me.setOutput("No Result")
                    Return String.Empty

            End Select

            ' Sets the timeout that applies when the shared block runs the command.
            sqlcom.CommandTimeout = 240
            sqlcom.CommandText = NameStored
            ' Closing first keeps Open from throwing when the connection is already open.
            If sqlcon.State = ConnectionState.Open Then
                sqlcon.Close()
            End If
            sqlcon.Open()
            Dim dtResult As New DataTable
            Try
                ' The reader is fully consumed by Load. The Finally block closes the connection
                ' even if the procedure or the load throws, and the exception still propagates.
                read = sqlcom.ExecuteReader
                dtResult.Load(read)
            Finally
                sqlcon.Close()
            End Try
            Dim j As New CalvoNia.DatatableToJson
            ' An empty result set is reported as the text "No Result" rather than as an empty JSON
            ' array.
            If dtResult.Rows.Count > 0 Then

                Me.setOutput(j.ConvertDataTableToJSON(dtResult))
            Else
                Me.setOutput("No Result")


            End If

        Else
            ' Reached when Connection returned "No Result" for this IMEI.
            Me.setOutput("No Result")


        End If
        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetListKala(fldFeeTasvie As Long, Imei As String, Version As String) As String
        Dim ClsV As New Class1
        Dim DT As New DataTable
        Dim DtUsers As New DataTable
        Dim TypeFactor As String = ""
        Dim NameStored As String
        Dim limit As String
        If limit = "" Then
            limit = 0
        End If
        ' The same "No Result" value from Connection marks an IMEI that has no database.
        Dim constr As String = Connection(Imei)

        If constr <> "No Result" Then
            Dim sqlcon As New SqlConnection()
            Dim sqlcom As New SqlCommand()
            sqlcon.ConnectionString = constr
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.StoredProcedure


            ' The device must have a TblSetting row. With no row, the method neither runs a
            ' procedure nor calls setOutput.
            Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            DT = ClsV.GDtTB(sql, constr)
            If DT.Rows.Count > 0 Then
                Dim read As SqlDataReader
                ' Version is compared as text, so "1" matches but " 1" or "01" go to the Else
                ' branch.
                If Version = "1" Then

                    Select Case DT.Rows(0)("FldDastrasiKala")
                        Case 1
                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            ' Only the level-1 variants take the settlement code. The grouped
                            ' variants receive just the visitor code.
                            sqlcom.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New"
                        Case 2

                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New"
                    End Select
                ElseIf Version = "2" Then

                    Select Case DT.Rows(0)("FldDastrasiKala")
                        Case 1
                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            sqlcom.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New2"
                        Case 2

                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New2"
                    End Select
                ElseIf Version = "3" Then

                    Select Case DT.Rows(0)("FldDastrasiKala")
                        Case 1
                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            sqlcom.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New3"
                        Case 2

                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New3"
                    End Select
                ElseIf Version = "4" Then

                    Select Case DT.Rows(0)("FldDastrasiKala")
                        Case 1
                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            sqlcom.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New4"
                        Case 2

                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New4"
                    End Select
                ElseIf Version = "5" Then

                    Select Case DT.Rows(0)("FldDastrasiKala")
                        Case 1
                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            sqlcom.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New5"
                        Case 2

                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New5"
                    End Select
                Else

                    Select Case DT.Rows(0)("FldDastrasiKala")
                        Case 1
                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            sqlcom.Parameters.AddWithValue("@fldCodeTasvie", fldFeeTasvie)
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilor-New"
                        Case 2

                            sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                            NameStored = "ShowListMojoodieAnbarForForooshAlvilorGroupKala-New"
                    End Select
                End If


                ' The procedure name is set only after the version and access level have been
                ' resolved above.
                sqlcom.CommandTimeout = 240
                sqlcom.CommandText = NameStored
                sqlcon.Open()
                Dim dtResult As New DataTable
                ' As in GetStored, Finally closes the connection whether or not reading succeeds.
                Try
                    read = sqlcom.ExecuteReader
                    dtResult.Load(read)
                Finally
                    sqlcon.Close()
                End Try
                Dim j As New CalvoNia.DatatableToJson
                ' Rows are serialized to JSON. An empty table is reported as "No Result".
                If dtResult.Rows.Count > 0 Then

                    Me.setOutput(j.ConvertDataTableToJSON(dtResult))
                Else
                    Me.setOutput("No Result")


                End If
            End If


        Else
            ' Reached only when the IMEI resolves to no connection string.
            Me.setOutput("No Result")


        End If
        Return String.Empty
    End Function

    <WebMethod()>
    Public Function GetListAshkhas(Imei As String, Version As String) As String
        Dim ClsV As New Class1
        Dim DT As New DataTable
        Dim DtUsers As New DataTable
        Dim TypeFactor As String = ""
        Dim NameStored As String
        Dim limit As String
        If limit = "" Then
            limit = 0
        End If
        Dim constr As String = Connection(Imei)

        If constr <> "No Result" Then
            Dim sqlcon As New SqlConnection()
            Dim sqlcom As New SqlCommand()
            sqlcon.ConnectionString = constr
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.StoredProcedure
            ' This first lookup only decides whether the device has a settings row at all. Each
            ' branch below reads the same row again before choosing.
            Dim sql As String = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
            DT = ClsV.GDtTB(sql, constr)
            If DT.Rows.Count > 0 Then
                Dim read As SqlDataReader
                If Version = "1" Then
                    sql = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        ' Level 1 lists all customers with just an empty filter, while levels 2
                        ' and 3 also restrict by the device's visitor code.
                        Select Case DT.Rows(0)("FldDastrasiAshkhas")
                            Case 1
                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                NameStored = "ListeAshkhasBaMandeNew-v1"
                            Case 2

                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ListeAshkhasBaMandeVizitorNew-v1"

                            Case 3

                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ListeAshkhasBaMandeGroupNew-v1"
                        End Select
                    End If
                Else
                    sql = "Select * From TblSetting Where FldImei = '" & Replace(Imei, "'", "''") & "'"
                    DT = ClsV.GDtTB(sql, constr)
                    If DT.Rows.Count > 0 Then
                        ' These are the same three levels as the version-1 branch, but they map to
                        ' the procedure names without the "-v1" suffix.
                        Select Case DT.Rows(0)("FldDastrasiAshkhas")
                            Case 1
                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                NameStored = "ListeAshkhasBaMandeNew"
                            Case 2

                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ListeAshkhasBaMandeVizitorNew"

                            Case 3

                                sqlcom.Parameters.AddWithValue("@Filter", "")
                                sqlcom.Parameters.AddWithValue("@CodeVizitor", DT.Rows(0)("FldC_Visitor"))
                                NameStored = "ListeAshkhasBaMandeGroupNew"
                        End Select
                    End If
                End If


                ' The chosen name is run with the same timeout as the other methods in this class.
                sqlcom.CommandTimeout = 240
                sqlcom.CommandText = NameStored
                sqlcon.Open()
                Dim dtResult As New DataTable
                ' The reader is loaded into a DataTable and the connection is closed before any
                ' JSON is built.
                Try
                    read = sqlcom.ExecuteReader
                    dtResult.Load(read)
                Finally
                    sqlcon.Close()
                End Try
                Dim j As New CalvoNia.DatatableToJson
                ' An empty result set is reported as "No Result". Otherwise the JSON text of all
                ' rows goes to setOutput.
                If dtResult.Rows.Count > 0 Then

                    Me.setOutput(j.ConvertDataTableToJSON(dtResult))
                Else
                    Me.setOutput("No Result")


                End If
            End If


        Else
            ' Reached when the IMEI resolves to no connection string; the method still returns
            ' String.Empty.
            Me.setOutput("No Result")


        End If
        Return String.Empty
    End Function
End Class
