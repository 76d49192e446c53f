Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography


Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    '#13. دریافت بسته ورود 
    <WebMethod()>
    Public Function UpdateVer7(CodeMoshtari As String) As DataTable


        Dim cl As New classAlmas
        Dim Dt As New DataTable
        Dim DtMessage As New DataTable

        ' Every reply is a one-row table in this five-column layout. Callers read it by position
        ' through Row(0) to Row(4), so the column order messageerror, messagesherkat,
        ' linkedownload, version, fldTypeAction must stay in step with the Row indexes used below.
        Dim Rtn As New DataTable("table")
        Dim Col As New DataColumn("messageerror")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("messagesherkat")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("linkedownload")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("version")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("fldTypeAction")
        Rtn.Columns.Add(Col)
        ' One detached row is filled by whichever branch runs and is added to Rtn just before that
        ' branch returns, so each call sends back exactly one row.
        Dim Row As DataRow = Rtn.NewRow
        Dim Parsik As String

        ' A code that fails IsCorrectShomareMoshtariAlmas ends the call at once. It returns
        ' "wrong" in the first column and "no" in the link, version and action columns, and no
        ' database work is done.
        If IsCorrectShomareMoshtariAlmas(CodeMoshtari) = False Then Row(0) = "wrong" : Row(1) = "پیام شرکت" : Row(2) = "no" : Row(3) = "no" : Row(4) = "no" : Rtn.Rows.Add(Row) : Return Rtn
        ' Records that this code checked in, stamped with the current Jalali date as a Long. An
        ' existing tblLiveCustomer row gets its fldDate overwritten; otherwise a new row is
        ' inserted. Any exception here is swallowed, so a failure to log does not stop the message
        ' lookup below.
        Try
            Dim CL2 As New clShamsi
            Dim currentDate As Long = CL2.CurrentFullJalaliDate
            ' Each user value is placed between single quotes with every quote doubled, so an
            ' input such as O'Neil is sent as O''Neil and stays inside the literal.
            Dim Dt2 As DataTable = cl.GDtTB("Select fldCodeMoshtari from [cyvirioo_majidfenlera].[tblLiveCustomer] Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
            If Dt2.Rows.Count > 0 Then
                ' currentDate is concatenated as a bare number, so fldDate receives a numeric
                ' value rather than quoted text.
                cl.gAp("Update [cyvirioo_majidfenlera].[tblLiveCustomer] set fldDate=" & currentDate & " where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
            Else
                cl.gAp("INSERT        INTO              [cyvirioo_majidfenlera].[tblLiveCustomer](fldCodeMoshtari, fldDate)
                            VALUES        ('" & Replace(CodeMoshtari, "'", "''") & "'," & currentDate & ")")
            End If
        Catch ex As Exception

        End Try
        ' A message stored under this exact code takes priority over any broadcast message. TOP
        ' (1) has no ORDER BY, so when several rows match, the row returned is whichever one the
        ' server yields first.
        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id        FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            Rtn.Rows.Add(Row)
            Return Rtn
        End If
        ' This chooses the broadcast audience. A tblCodeNarmafzar row whose fldCodeNarmafzar
        ' equals this code and whose fldparsik is 'ok' routes the client to messages stored under
        ' "allparsik"; every other code falls back to "all".
        Dt.Rows.Clear()
        Dt = cl.GDtTB("Select fldParsik from tblCodeNarmafzar Where fldCodeNarmafzar='" & Replace(CodeMoshtari, "'", "''") & "' and fldparsik='ok'")
        If Dt.Rows.Count > 0 Then
            Parsik = "allparsik"
        Else
            Parsik = "all"
        End If
        Dt.Rows.Clear()
        ' Parsik is always one of the two fixed literals set above, so it is inserted without
        ' quote doubling.
        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='" & Parsik & "'")


        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            Rtn.Rows.Add(Row)
            Return Rtn
        Else
            ' When there is neither a personal nor a broadcast message, the reply still reports
            ' "true". This marks a valid code with nothing to offer, unlike the "wrong" row used
            ' for a rejected code.
            Row(0) = "true"
            Row(1) = "no"
            Row(2) = "no"
            Row(3) = "no"
            Row(4) = "no"
            Rtn.Rows.Add(Row)
            Return Rtn
        End If


    End Function
    '#13-2. دریافت بسته ورود 
    <WebMethod()>
    Public Function UpdateVer75(CodeMoshtari As String) As DataTable


        Dim cl As New classAlmas
        Dim Dt As New DataTable
        Dim DtMessage As New DataTable

        Dim Rtn As New DataTable("table")
        Dim Col As New DataColumn("messageerror")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("messagesherkat")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("linkedownload")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("version")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("fldTypeAction")
        Rtn.Columns.Add(Col)
        ' The layout is the same as in UpdateVer7 plus a sixth column for the end-of-support
        ' value, so every Row assignment here runs from Row(0) to Row(5).
        Col = New DataColumn("fldEndOfSupport")
        Rtn.Columns.Add(Col)
        Dim Row As DataRow = Rtn.NewRow
        Dim Parsik As String

        ' A rejected code returns "wrong" with "no" in the link, version, action and
        ' end-of-support columns.
        If IsCorrectShomareMoshtariAlmas(CodeMoshtari) = False Then Row(0) = "wrong" : Row(1) = "پیام شرکت" : Row(2) = "no" : Row(3) = "no" : Row(4) = "no" : Row(5) = "no" : Rtn.Rows.Add(Row) : Return Rtn
        Try
            Dim CL2 As New clShamsi
            Dim currentDate As Long = CL2.CurrentFullJalaliDate
            Dim DtLive As DataTable = cl.GDtTB("Select fldCodeMoshtari from [cyvirioo_majidfenlera].[tblLiveCustomer] Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
            If DtLive.Rows.Count > 0 Then
                cl.gAp("Update [cyvirioo_majidfenlera].[tblLiveCustomer] set fldDate=" & currentDate & " where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
            Else
                cl.gAp("INSERT        INTO              [cyvirioo_majidfenlera].[tblLiveCustomer](fldCodeMoshtari, fldDate)
                            VALUES        ('" & Replace(CodeMoshtari, "'", "''") & "'," & currentDate & ")")
            End If
        Catch ex As Exception

        End Try
        ' The end-of-support value is the fldDateEngheza of one tblTamdid row for this code, or
        ' the text "no" when the code has no row there. It is read before the message lookups so
        ' that both message branches can return it.
        Dim Dt2 As DataTable = cl.GDtTB("select top(1) fldDateEngheza  FROM almasaccounting.tblTamdid where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
        Dim EndOFSupportDate As String
        If Dt2.Rows.Count > 0 Then
            EndOFSupportDate = Dt2.Rows(0)("fldDateEngheza")
        Else
            EndOFSupportDate = "no"
        End If
        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id        FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            Row(5) = EndOFSupportDate
            Rtn.Rows.Add(Row)
            Return Rtn
        End If
        Dt.Rows.Clear()
        ' The audience choice works exactly as in UpdateVer7: "allparsik" for codes marked 'ok' in
        ' tblCodeNarmafzar, "all" for the rest.
        Dt = cl.GDtTB("Select fldParsik from tblCodeNarmafzar Where fldCodeNarmafzar='" & Replace(CodeMoshtari, "'", "''") & "' and fldparsik='ok'")
        If Dt.Rows.Count > 0 Then
            Parsik = "allparsik"
        Else
            Parsik = "all"
        End If
        Dt.Rows.Clear()
        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='" & Parsik & "'")


        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            Row(5) = EndOFSupportDate
            Rtn.Rows.Add(Row)
            Return Rtn
        Else
            ' Only the branches that found a message carry EndOFSupportDate. This no-message reply
            ' sends "no" in every column after the first.
            Row(0) = "true"
            Row(1) = "no"
            Row(2) = "no"
            Row(3) = "no"
            Row(4) = "no"
            Row(5) = "no"
            Rtn.Rows.Add(Row)
            Return Rtn
        End If
    End Function
    ''' <summary>
    ''' This variant of UpdateVer75 validates with IsCorrectShomareMoshtari instead of the Almas
    ''' check and never consults tblCodeNarmafzar. Its broadcast fallback therefore always reads the
    ''' "all" messages.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateVer75Old(CodeMoshtari As String) As DataTable


        Dim cl As New classAlmas
        Dim Dt As New DataTable
        Dim DtMessage As New DataTable

        Dim Rtn As New DataTable("table")
        Dim Col As New DataColumn("messageerror")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("messagesherkat")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("linkedownload")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("version")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("fldTypeAction")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("fldEndOfSupport")
        Rtn.Columns.Add(Col)
        Dim Row As DataRow = Rtn.NewRow

        If IsCorrectShomareMoshtari(CodeMoshtari) = False Then Row(0) = "wrong" : Row(1) = "پیام شرکت" : Row(2) = "no" : Row(3) = "no" : Row(4) = "no" : Row(5) = "no" : Rtn.Rows.Add(Row) : Return Rtn
        Try
            Dim CL2 As New clShamsi
            Dim currentDate As Long = CL2.CurrentFullJalaliDate
            Dim DtLive As DataTable = cl.GDtTB("Select fldCodeMoshtari from [cyvirioo_majidfenlera].[tblLiveCustomer] Where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
            If DtLive.Rows.Count > 0 Then
                cl.gAp("Update [cyvirioo_majidfenlera].[tblLiveCustomer] set fldDate=" & currentDate & " where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
            Else
                cl.gAp("INSERT        INTO              [cyvirioo_majidfenlera].[tblLiveCustomer](fldCodeMoshtari, fldDate)
                            VALUES        ('" & Replace(CodeMoshtari, "'", "''") & "'," & currentDate & ")")
            End If
        Catch ex As Exception

        End Try
        Dim Dt2 As DataTable = cl.GDtTB("select top(1) fldDateEngheza  FROM almasaccounting.tblTamdid where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
        Dim EndOFSupportDate As String
        If Dt2.Rows.Count > 0 Then
            EndOFSupportDate = Dt2.Rows(0)("fldDateEngheza")
        Else
            EndOFSupportDate = "no"
        End If

        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id        FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            Row(5) = EndOFSupportDate
            Rtn.Rows.Add(Row)
            Return Rtn
        End If
        Dt.Rows.Clear()
        ' The broadcast fallback is fixed to the "all" audience whatever the code's fldparsik
        ' value.
        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='all'")


        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            Row(5) = EndOFSupportDate
            Rtn.Rows.Add(Row)
            Return Rtn
        Else
            Row(0) = "true"
            Row(1) = "no"
            Row(2) = "no"
            Row(3) = "no"
            Row(4) = "no"
            Row(5) = "no"
            Rtn.Rows.Add(Row)
            Return Rtn
        End If
    End Function

    ''' <summary>
    ''' Lists the level and activation code stored in tblMoshtariha for one pair of CodeMoshtari and
    ''' strCodeNarmafzar, with one output row per matching source row.
    ''' </summary>
    <WebMethod()>
    Public Function ActiveLevel(CodeMoshtari As String, strCodeNarmafzar As String) As DataTable
        Dim cl As New classAlmas
        Dim Dt As New DataTable
        Dim DtMessage As New DataTable

        Dim Rtn As New DataTable("table")
        Dim Col As New DataColumn("level")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("activecodelevel")
        Rtn.Columns.Add(Col)
        ' An invalid code returns the two-column table with no rows. A valid code with no matches
        ' gets the same result, so the two cases look alike to the caller.
        If IsCorrectShomareMoshtari(CodeMoshtari) = False Then Return Rtn
        ' Both codes must match, and rows whose fldLevel is NULL are left out.
        Dt = cl.GDtTB("SELECT        fldActiveCode, fldLevel
                    FROM            dbo.tblMoshtariha
                WHERE fldCodeMoshtari = '" & Replace(CodeMoshtari, "'", "''") & "' AND fldCodeNarmafzar= '" & Replace(strCodeNarmafzar, "'", "''") & "' AND fldLevel IS NOT NULL")
        ' Each source row is copied with fldLevel first and fldActiveCode second, matching the
        ' "level" and "activecodelevel" columns.
        For i As Long = 0 To Dt.Rows.Count - 1
            Dim Row As DataRow = Rtn.NewRow
            Row(0) = Dt.Rows(i)("fldLevel")
            Row(1) = Dt.Rows(i)("fldActiveCode")
            Rtn.Rows.Add(Row)
        Next
        Return Rtn

    End Function
    '#17. به روزرسانی نرم افزار ویندوزی ریموت
    <WebMethod()>
    Public Function DownloadUpdate(CodeMoshtari As String) As DataTable


        Dim cl As New classAlmas
        Dim Dt As New DataTable
        Dim DtMessage As New DataTable

        Dim Rtn As New DataTable("table")
        Dim Col As New DataColumn("messageerror")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("messagesherkat")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("linkedownload")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("version")
        Rtn.Columns.Add(Col)
        Col = New DataColumn("fldTypeAction")
        Rtn.Columns.Add(Col)
        Dim Row As DataRow = Rtn.NewRow
        Dim Parsik As String

        ' The lookup order is the same as in UpdateVer7: personal message, then the "allparsik" or
        ' "all" broadcast. The differences are that this method validates with
        ' IsCorrectShomareMoshtari and never touches tblLiveCustomer.
        If IsCorrectShomareMoshtari(CodeMoshtari) = False Then Row(0) = "wrong" : Row(1) = "پیام شرکت" : Row(2) = "no" : Row(3) = "no" : Row(4) = "no" : Rtn.Rows.Add(Row) : Return Rtn
        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id        FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='" & Replace(CodeMoshtari, "'", "''") & "'")
        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            ' Whenever a message is actually served, the code and the served fldVersion are passed
            ' to InsertDownLoadInfo. The no-message branch records nothing.
            InsertDownLoadInfo(CodeMoshtari, Dt.Rows(0)("fldVersion"))
            Rtn.Rows.Add(Row)
            Return Rtn
        End If
        Dt.Rows.Clear()
        Dt = cl.GDtTB("Select fldParsik from tblCodeNarmafzar Where fldCodeNarmafzar='" & Replace(CodeMoshtari, "'", "''") & "' and fldparsik='ok'")
        If Dt.Rows.Count > 0 Then
            Parsik = "allparsik"
        Else
            Parsik = "all"
        End If
        Dt.Rows.Clear()
        Dt = cl.GDtTB("SELECT        TOP (1) fldMessage, fldLinkeDownload, fldVersion, fldCodeMoshtari,fldTypeAction, id FROM almasaccounting.tblMessageOnline where fldCodeMoshtari='" & Parsik & "'")


        If Dt.Rows.Count > 0 Then
            Row(0) = "true"
            Row(1) = Dt.Rows(0)("fldMessage")
            Row(2) = Dt.Rows(0)("fldLinkeDownload")
            Row(3) = Dt.Rows(0)("fldVersion")
            Row(4) = Dt.Rows(0)("fldTypeAction")
            Rtn.Rows.Add(Row)
            InsertDownLoadInfo(CodeMoshtari, Dt.Rows(0)("fldVersion"))
            Return Rtn
        Else
            Row(0) = "true"
            Row(1) = "no"
            Row(2) = "no"
            Row(3) = "no"
            Row(4) = "no"
            Rtn.Rows.Add(Row)
            Return Rtn
        End If


    End Function

    ''' <summary>
    ''' Stores one ticket message for a code. It returns 1 on success, or -1 if building or running
    ''' the insert throws; with no declared return type the result travels as Object.
    ''' </summary>
    <WebMethod()>
    Public Function SaveTiket(CodeMoshtari As String, strMatn As String, PathFile As String, Onvan As String, Noe As String)
        Try
            Dim cl As New classAlmas
            Dim sh As New clShamsi
            Dim currentDate As Long = sh.CurrentFullJalaliDate

            ' The status is always written as 'new' and fldKarbar as 'admin'. The text, path and
            ' title go in as N'' literals so non-Latin characters survive, while the code and
            ' fldNoe are plain literals.
            cl.gAp("INSERT    INTO              cyvirioo_majidfenlera.tblTicket( fldCodeMoshtari, fldMatn, fldPath, fldOnvan, fldDate, fldVaziat, fldKarbar,fldNoe)
                                                        VALUES        ('" & Replace(CodeMoshtari, "'", "''") & "',N'" & Replace(strMatn, "'", "''") & "',N'" & Replace(PathFile, "'", "''") & "',N'" & Replace(Onvan, "'", "''") & "'," & currentDate & ",'new','admin','" & Replace(Noe, "'", "''") & "')")
            Return 1
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Creates a main ticket header. It returns 1 on success, -2 when the quota refuses, and -1 on
    ''' any exception.
    ''' </summary>
    <WebMethod()>
    Public Function SaveMainTiket(CodeMoshtari As String, Onvan As String, strVaziat As String, User As String, Noe As String)
        Try
            ' The quota is checked before any insert: -2 is returned when TicketQuotaInfo gives no
            ' row or its CanCreate column is False. A CanCreate value that CBool cannot convert
            ' throws and lands in the Catch, giving -1.
            Dim dtQuota As DataTable = TicketQuotaInfo(CodeMoshtari)
            If dtQuota.Rows.Count = 0 OrElse CBool(dtQuota.Rows(0)("CanCreate")) = False Then
                Return -2
            End If

            Dim cl As New classAlmas
            Dim sh As New clShamsi
            Dim currentDate As Long = sh.CurrentFullJalaliDate
            ' Unlike SaveTiket, every value here passes through TicketSqlValue before it is placed
            ' between the quotes, and the caller supplies both the status and the user.
            Dim sql As String = "INSERT    INTO              cyvirioo_almasaccounting.tblMainTicket( fldCodeMoshtari, fldOnvan,fldDate,fldVaziat,fldNoe,fldKarbar)
                                                        VALUES        ('" & TicketSqlValue(CodeMoshtari) & "',N'" & TicketSqlValue(Onvan) & "'," & currentDate & ",N'" & TicketSqlValue(strVaziat) & "','" & TicketSqlValue(Noe) & "',N'" & TicketSqlValue(User) & "')"
            cl.gAp(sql)

            Return 1
        Catch ex As Exception
            Return -1
        End Try

    End Function

    <WebMethod()>
    Public Function GetMainTicket(CodeMoshtari As String) As DataTable
        Dim dt As New DataTable()
        Try
            ' Auto-closing runs before the read, so the statuses returned already reflect any
            ' tickets it has just closed.
            AutoCloseUnansweredTickets()

            Dim conn As New SqlConnection()

            Dim cmd As New SqlCommand()
            Dim cl As New classAlmas
            Dim sh As New clShamsi
            Dim currentDate As Long = sh.CurrentFullJalaliDate
            Dim Qry As String

            ' A fresh typed table is filled column by column, so only these eight columns reach
            ' the caller whatever else tblMainTicket holds, and id is carried as Int64.
            Dim Retval As New DataTable("dtInfo")
            Retval.Columns.Add("id", Type.GetType("System.Int64"))
            Retval.Columns.Add("fldCodeMoshtari", Type.GetType("System.String"))
            Retval.Columns.Add("fldOnvan", Type.GetType("System.String"))
            Retval.Columns.Add("fldDate", Type.GetType("System.String"))
            Retval.Columns.Add("fldTime", Type.GetType("System.String"))
            Retval.Columns.Add("fldVaziat", Type.GetType("System.String"))
            Retval.Columns.Add("fldNoe", Type.GetType("System.String"))
            Retval.Columns.Add("fldKarbar", Type.GetType("System.String"))

            ' Rows for the given code come back in ascending ID order. A code with no tickets gets
            ' the empty typed table.
            Qry = "SELECT * FROM cyvirioo_almasaccounting.tblMainTicket WHERE(fldCodeMoshtari = '" & TicketSqlValue(CodeMoshtari) & "') ORDER BY ID"
            dt = cl.GDtTB(Qry)
            If dt.Rows.Count > 0 Then
                For i = 0 To dt.Rows.Count - 1
                    Dim row As DataRow = Retval.NewRow
                    row("id") = dt.Rows(i)("id")
                    row("fldCodeMoshtari") = dt.Rows(i)("fldCodeMoshtari")
                    row("fldOnvan") = dt.Rows(i)("fldOnvan")
                    row("fldDate") = dt.Rows(i)("fldDate")
                    row("fldTime") = dt.Rows(i)("fldTime")
                    row("fldVaziat") = dt.Rows(i)("fldVaziat")
                    row("fldNoe") = dt.Rows(i)("fldNoe")
                    row("fldKarbar") = dt.Rows(i)("fldKarbar")
                    Retval.Rows.Add(row)
                Next
            End If
            Return Retval
        Catch ex As Exception
            ' On any exception the failure is reported through setOutput("No Result") instead of
            ' as a table.
            setOutput("No Result")
        End Try
    End Function

    ''' <summary>
    ''' Admin listing of every ticket for every code, gated by a token kept in the TicketAdminToken
    ''' app setting.
    ''' </summary>
    <WebMethod()>
    Public Function GetAllMainTickets(AdminToken As String) As DataTable
        ' The table is built before the token check, so a refused call still returns the expected
        ' column layout with zero rows.
        Dim retVal As New DataTable("dtInfo")
        retVal.Columns.Add("id", GetType(Long))
        retVal.Columns.Add("fldCodeMoshtari", GetType(String))
        retVal.Columns.Add("fldOnvan", GetType(String))
        retVal.Columns.Add("fldDate", GetType(String))
        retVal.Columns.Add("fldTime", GetType(String))
        retVal.Columns.Add("fldVaziat", GetType(String))
        retVal.Columns.Add("fldNoe", GetType(String))
        retVal.Columns.Add("fldKarbar", GetType(String))

        Dim configuredToken As String = Convert.ToString(System.Configuration.ConfigurationManager.AppSettings("TicketAdminToken"))
        ' The call is refused when the setting is missing, empty or whitespace, or when the
        ' supplied token differs in any character. The Ordinal comparison also makes letter case
        ' matter.
        If String.IsNullOrWhiteSpace(configuredToken) OrElse Not String.Equals(AdminToken, configuredToken, StringComparison.Ordinal) Then
            Return retVal
        End If

        ' As in GetMainTicket, auto-closing runs first so the listed statuses are current.
        AutoCloseUnansweredTickets()

        ' This query opens its own connection with Integrated Security to the
        ' cyvirioo_almasaccounting catalog on MyIp, instead of using the classAlmas helpers the
        ' other ticket methods rely on.
        Dim adminConnString As String = "Data Source=" & MyIp & ";Initial Catalog=cyvirioo_almasaccounting;Integrated Security=True;Connect Timeout=30"

        Using conn As New SqlConnection(adminConnString)
            ' CONVERT style 100 renders fldTime as "mon dd yyyy hh:miAM", and RIGHT(…, 7) keeps
            ' only the clock part. For example, a time of 14:05 becomes " 2:05PM" with a leading
            ' space. Rows come back with the highest id first.
            Using cmd As New SqlCommand("
SELECT id, fldCodeMoshtari, fldOnvan, fldDate,
       RIGHT(CONVERT(VARCHAR, fldTime, 100), 7) AS fldTime,
       fldVaziat, fldNoe, fldKarbar
FROM cyvirioo_almasaccounting.tblMainTicket
ORDER BY id DESC;", conn)
                conn.Open()
                Using rd As SqlDataReader = cmd.ExecuteReader()
                    ' Load fills the preset columns by name, so the typed schema above is kept.
                    ' The Using blocks close the reader and the connection even if loading fails.
                    retVal.Load(rd)
                End Using
            End Using
        End Using

        Return retVal
    End Function

End Class
