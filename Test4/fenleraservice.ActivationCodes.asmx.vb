Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.IO
Imports System.Data.SqlClient

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Returns one row for an admin: Success, Message, FileName, ContentType and the file as
    ''' Base64. Checks run in order: token and ids, message row, path form, attachment row, then the
    ''' file on disk. The first failure returns with Success still False and a Persian message, and
    ''' only a full pass fills the file fields.
    ''' </summary>
    <WebMethod()>
    Public Function AdminDownloadTicketAttachment(ByVal AdminToken As String, ByVal TicketId As Long, ByVal MessageId As Long) As DataTable
        Dim dtInfo As New DataTable("dtInfo")
        dtInfo.Columns.Add("Success", GetType(Boolean))
        dtInfo.Columns.Add("Message", GetType(String))
        dtInfo.Columns.Add("FileName", GetType(String))
        dtInfo.Columns.Add("ContentType", GetType(String))
        dtInfo.Columns.Add("ContentBase64", GetType(String))
        ' The row is added with defaults before any check, so each early return still yields
        ' exactly one row rather than an empty table.
        Dim drInfo As DataRow = dtInfo.NewRow()
        drInfo("Success") = False
        drInfo("Message") = ""
        drInfo("FileName") = ""
        drInfo("ContentType") = ""
        drInfo("ContentBase64") = ""
        dtInfo.Rows.Add(drInfo)
        ' Ids of zero or less are refused along with a failed token check, before any connection
        ' is opened.
        If Not TicketAdminAuthorized(AdminToken) OrElse TicketId <= 0 OrElse MessageId <= 0 Then
            drInfo("Message") = "دسترسی غیرمجاز است."
            Return dtInfo
        End If
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureTicketAuthTables(cn)
            Dim fldPath As String = Nothing
            Dim attachmentId As Long
            ' Both the message id and the ticket id are in the WHERE clause, so a message id from
            ' another ticket finds no row and is reported as a missing message.
            Using cmdPath As New SqlCommand("SELECT fldPath FROM cyvirioo_almasaccounting.tblRizeTicket WHERE id=@id AND fldTicketID=@ticketId;", cn)
                cmdPath.Parameters.Add("@id", SqlDbType.BigInt).Value = MessageId
                cmdPath.Parameters.Add("@ticketId", SqlDbType.BigInt).Value = TicketId
                Dim objPath As Object = cmdPath.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row matches and DBNull when fldPath is NULL,
                ' and both count as a missing message.
                If objPath Is Nothing OrElse objPath Is DBNull.Value Then
                    drInfo("Message") = "پیام مورد نظر یافت نشد."
                    Return dtInfo
                End If
                fldPath = Convert.ToString(objPath)
            End Using
            ' A blank path or a lone "#" marks a message with no attachment.
            If String.IsNullOrWhiteSpace(fldPath) OrElse fldPath = "#" Then
                drInfo("Message") = "این پیام پیوستی ندارد."
                Return dtInfo
            End If
            ' Only paths prefixed "local:" (any case) point to a row in dbo.TicketAttachment. Any
            ' other value is treated as a direct address and nothing is served.
            If Not fldPath.StartsWith("local:", StringComparison.OrdinalIgnoreCase) Then
                drInfo("Message") = "این پیوست یک آدرس مستقیم است."
                Return dtInfo
            End If
            ' The text after the prefix must parse as a Long: "local:42" gives attachment id 42,
            ' while "local:" or "local:x" ends with the invalid-attachment message.
            If Not Long.TryParse(fldPath.Substring("local:".Length), attachmentId) Then
                drInfo("Message") = "پیوست نامعتبر است."
                Return dtInfo
            End If
            Dim storedFileName As String = Nothing
            Dim originalFileName As String = Nothing
            Dim contentType As String = "application/octet-stream"
            Using cmdFile As New SqlCommand("SELECT StoredFileName, OriginalFileName, ContentType FROM dbo.TicketAttachment WHERE Id=@id;", cn)
                cmdFile.Parameters.Add("@id", SqlDbType.BigInt).Value = attachmentId
                Using rd As SqlDataReader = cmdFile.ExecuteReader()
                    If Not rd.Read() Then
                        drInfo("Message") = "پیوست یافت نشد."
                        Return dtInfo
                    End If
                    storedFileName = Convert.ToString(rd("StoredFileName"))
                    originalFileName = Convert.ToString(rd("OriginalFileName"))
                    If Not rd.IsDBNull(rd.GetOrdinal("ContentType")) Then contentType = Convert.ToString(rd("ContentType"))
                End Using
            End Using
            ' The stored name is joined to the root from TicketAttachmentRootPath, and the caller
            ' is given OriginalFileName instead.
            Dim fullPath As String = Path.Combine(TicketAttachmentRootPath(), storedFileName)
            If Not File.Exists(fullPath) Then
                drInfo("Message") = "فایل پیوست در سرور یافت نشد."
                Return dtInfo
            End If
            drInfo("Success") = True
            drInfo("Message") = "OK"
            drInfo("FileName") = originalFileName
            drInfo("ContentType") = contentType
            ' The whole file is read into memory and Base64-encoded, so a 3,000-byte file becomes
            ' 4,000 characters.
            drInfo("ContentBase64") = Convert.ToBase64String(File.ReadAllBytes(fullPath))
        End Using
        Return dtInfo
    End Function


    <WebMethod()>
    Public Function TooleTarikhError(ByVal CodeMoshtari As String)
        CodeMoshtari = 1
    End Function


    ''' <summary>
    ''' Returns one row with columns activecode and level. An activated customer and software number
    ''' get the stored code and level. A code failing IsCorrectShomareMoshtari gets
    ''' "Error-CodeMoshtari" in both columns, and no activation row gives "NO-Active" in both. A
    ''' failed level lookup keeps the code with level "Error-CodeMoshtari".
    ''' </summary>
    <WebMethod()>
    Public Function ActiveCodeOnline(ByVal CodeMoshtari As String, ByVal strCodeNarmafzar As String) As DataTable
        Dim da As New classAlmas
        Dim dtnomre As New DataTable
        Dim dtnomreV2 As New DataTable
        Dim dt As New DataTable("table")
        Dim dcnomre As New DataColumn("activecode")
        dt.Columns.Add(dcnomre)
        Dim dcLevel As New DataColumn("level")
        dt.Columns.Add(dcLevel)
        Dim drNomre As DataRow = dt.NewRow()
        If IsCorrectShomareMoshtari(CodeMoshtari) = False Then
            drNomre(0) = "Error-CodeMoshtari"
            drNomre(1) = "Error-CodeMoshtari"
            dt.Rows.Add(drNomre)
            Return dt
        End If
        ' The level name is matched in two spellings that differ in the final letter, so a row
        ' stored with either form is found; TOP (1) keeps one row when several match.
        dtnomre = da.GDtTB("SELECT        TOP (1) fldActiveCode
                            FROM [dbo].[tblMoshtariha]
                            WHERE (fldCodeMoshtari = '" & EscapeSqlQuote(CodeMoshtari) & "') AND (fldNameLevel = N'فعالسازی' OR fldNameLevel = N'فعالسازي') And fldCodeNarmafzar='" & EscapeSqlQuote(strCodeNarmafzar) & "'")
        If dtnomre.Rows.Count > 0 Then
            drNomre(0) = dtnomre.Rows(0).Item("fldActiveCode")
            dtnomre.Clear()
            ' The level is looked up by the customer code in tblCodeNarmafzar.fldCodeNarmafzar,
            ' the same key isCorrectCodeMoshtari and SaveInfo use for that table.
            dtnomre = da.GDtTB("SELECT   fldLevel FROM dbo.tblCodeNarmafzar WHERE        (fldCodeNarmafzar = '" & EscapeSqlQuote(CodeMoshtari) & "')")
            If dtnomre.Rows.Count > 0 Then
                drNomre(1) = dtnomre.Rows(0).Item("fldLevel")
            Else
                drNomre(1) = "Error-CodeMoshtari"
            End If
        Else
            drNomre(0) = "NO-Active"
            drNomre(1) = "NO-Active"
        End If
        dt.Rows.Add(drNomre)
        Return dt
    End Function


    ''' <summary>
    ''' Fixed answer with the same two columns as ActiveCodeOnline; reads no database.
    ''' </summary>
    <WebMethod()>
    Public Function ActiveCodeOnlineTest(ByVal CodeMoshtari As String, ByVal strCodeNarmafzar As String) As DataTable
        Dim da As New classAlmas
        Dim dtnomre As New DataTable
        Dim dtnomreV2 As New DataTable
        Dim dt As New DataTable("table")
        Dim dcnomre As New DataColumn("activecode")
        dt.Columns.Add(dcnomre)
        Dim dcLevel As New DataColumn("level")
        dt.Columns.Add(dcLevel)
        Dim drNomre As DataRow = dt.NewRow()
        drNomre(0) = "3216545645"
        dtnomre.Clear()
        drNomre(1) = "pakhst3"
        dt.Rows.Add(drNomre)
        Return dt
    End Function
    ''' <summary>
    ''' Records a download in tblUpdateOnlineMoshtari. The date is the Shamsi number from
    ''' CurrentFullJalaliDate, written unquoted, so 1403/02/05 is stored as 14030205; code and
    ''' version are quoted and escaped.
    ''' </summary>
    Private Sub InsertDownLoadInfo(ByVal CodeMoshtari, ByVal Version)
        Dim da As New classAlmas
        Dim cls As New clShamsi
        Dim shamsitarikh As Long = cls.CurrentFullJalaliDate
        da.gAp("INSERT INTO almasaccounting.tblUpdateOnlineMoshtari(fldCodeMoshtari, fldDate, fldVersion)  VALUES('" & EscapeSqlQuote(CodeMoshtari) & "'," & shamsitarikh & ",'" & EscapeSqlQuote(Version) & "')")
    End Sub
    <WebMethod()>
    Public Function ReturnTable() As DataTable
        Dim dt As New DataTable("user")
        Dim d1 As New DataColumn("ID")
        dt.Columns.Add(d1)
        Dim d2 As New DataColumn("Name")
        dt.Columns.Add(d2)
        Dim dr As DataRow = dt.NewRow()
        dr.Item(0) = "1"
        dr.Item(1) = "Jonh"
        dt.Rows.Add(dr)
        Dim dr2 As DataRow = dt.NewRow()
        dr2.Item(0) = "2"
        dr2.Item(1) = "David"
        dt.Rows.Add(dr2)
        Return dt
    End Function
    ''' <summary>
    ''' Next row number for tblMoshtariha is the largest fldRadif converted to a decimal, plus one.
    ''' The conversion makes the compare numeric: with "9" and "10" stored the maximum is 10 and the
    ''' result is 11, where a text compare would pick "9".
    ''' </summary>
    Public Function Radif()
        Dim dt As New DataTable
        Dim da As New classAlmas
        dt = da.GDtTB("Select Max(Convert(dec,fldRadif)) As MaxRadif from tblMoshtariha")
        Return dt.Rows(0).Item("MaxRadif") + 1
    End Function
    ''' <summary>
    ''' Returns the stored fldTedadClient for the customer and lock number, or 0 when no row matches
    ''' or the value is NULL.
    ''' </summary>
    <WebMethod()>
    Public Function TedadClientInNetwork(ByVal CodeMoshtari As String, ByVal ShomareLock As String)
        Dim da As New classAlmas
        Dim dt As New DataTable
        dt = da.GDtTB("Select fldTedadClient from tblMoshtariha Where fldCodeMoshtari='" & EscapeSqlQuote(CodeMoshtari) & "' And fldCodeNarmafzar='" & EscapeSqlQuote(ShomareLock) & "'")
        If dt.Rows.Count > 0 Then
            If Not IsDBNull(dt.Rows(0).Item("fldTedadClient")) Then
                Return dt.Rows(0).Item("fldTedadClient")
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Hands out a lock number once per invoice number and customer. The first call, while
    ''' fldVaziat is "no", returns fldShomareLock and sets fldVaziat to 'yes'. Later calls return
    ''' "used", and an unknown pair returns "empty".
    ''' </summary>
    <WebMethod()>
    Public Function RegLock(shomarefactor, shomaremoshtari)
        Dim da As New classAlmas
        Dim dt As New DataTable
        dt = da.GDtTB("SELECT fldVaziat,fldShomareLock FROM cyvirioo_majidfenlera.tblLockRegOnline  where fldShomareFactor='" & EscapeSqlQuote(shomarefactor) & "' and fldCodeMoshtari='" & EscapeSqlQuote(shomaremoshtari) & "'")
        If dt.Rows.Count > 0 Then
            If dt.Rows(0).Item("fldVaziat") = "no" Then
                Dim shomareLock
                shomareLock = dt.Rows(0).Item("fldShomareLock")
                da.gAp("update cyvirioo_majidfenlera.tblLockRegOnline set fldVaziat='yes'  where fldShomareFactor='" & EscapeSqlQuote(shomarefactor) & "' and fldCodeMoshtari='" & EscapeSqlQuote(shomaremoshtari) & "'")
                Return shomareLock
            Else
                Return "used"
            End If
        Else
            Return "empty"
        End If

    End Function
    ''' <summary>
    ''' When the customer code is absent from tblMoshtariha, inserts the main customer row and a
    ''' one-year support row and returns ActiveCode. Otherwise returns the code already stored on
    ''' the customer's main row for this software number, or "Not_In_Arshive".
    ''' </summary>
    Public Function SaveInfo(CodeMoshtari, ActiveCode, Name, Tell, Mobile, NoeFaaliat, ShomareNarmafzar, City, Company)
        Dim da As New classAlmas
        Dim dt As New DataTable
        Dim dtLevel As New DataTable
        Dim dtfavores As New DataTable
        dt = da.GDtTB("Select FldCodeMoshtari from TblMoshtariha Where FldCodeMoshtari = '" & EscapeSqlQuote(CodeMoshtari) & "'")
        Dim bool = dt.Rows.Count
        ' dtLevel.Rows(0) is read in the insert branch, so a tblCodeNarmafzar row for the code
        ' must exist; ActiveCode checks exactly this with isCorrectCodeMoshtari before calling
        ' here.
        dtLevel = da.GDtTB("Select FLdLevel from TblCodeNarmafzar where fldCodeNarmafzar='" & EscapeSqlQuote(CodeMoshtari) & "'")
        Dim sal As Long, mah As Long, rooz As Long
        Call New clShamsi().JalaliDate(Today.Year, Today.Month, Today.Day, sal, mah, rooz)

        If bool = 0 Then

            ' The row gets fldType 'main', which the else branch filters on, and the activation
            ' level name that ActiveCodeOnline searches for, so later calls find this code.
            da.gAp("Insert Into tblMoshtariha ( fldCodeMoshtari, fldCodeNarmafzar, fldName, fldTell, fldNoeFaaliat, fldDate, fldAdress, fldCodeNarmafzar2, fldRadif,fldNoeSave,fldMobile,fldShomareForooshgah,fldActiveCode,fldNameSherkat,fldAshnaei,fldTozihat,FldCodeNamayande,FldNameNamayande,FldCityNamayande,FldNameLevel,FldNameKarbar,fldType) Values('" & _
                   EscapeSqlQuote(CodeMoshtari) & "','" & _
                    EscapeSqlQuote(ShomareNarmafzar) & "','" & _
                     EscapeSqlQuote(Name) & "','" & _
                     EscapeSqlQuote(Tell) & "','" & _
                     EscapeSqlQuote(NoeFaaliat) & "','" & _
                    (sal * 10000 + mah * 100 + rooz) & "','" & _
                    EscapeSqlQuote(City.Trim()) & "','" & _
                    EscapeSqlQuote(ShomareNarmafzar.Trim()) & "','" & _
                    Radif() & "','soft','" & _
                    EscapeSqlQuote(Mobile.Trim) & "','" & _
                     "" & "','" & _
                     EscapeSqlQuote(ActiveCode) & "','" & _
                     EscapeSqlQuote(Company) & "','" & _
                     "" & "','" & _
                     "ver7" & "','" & _
                     "" & "','" & _
                     "" & "','" & _
                     "" & "','" & _
                     "فعالسازی" & "','" & _
                     "" & "','" & _
                    "main" & "')")
            ' Support runs from today to the same month and day a year later: with sal 1403, mah 2
            ' and rooz 5, the start is 14030205 and the end is (1403 + 1) * 10000 + 200 + 5 =
            ' 14040205.
            da.gAp("Insert into tblPoshtibani (FldCodeMoshtari,FldCodeNarmafzar2,FldLevel,FldTarikhStart,FldTarikhEnd) values('" & EscapeSqlQuote(CodeMoshtari) & "','" & EscapeSqlQuote(ShomareNarmafzar.Trim) & "','" & dtLevel.Rows(0).Item("FldLevel") & "','" & sal * 10000 + mah * 100 + rooz & "','" & (sal + 1) * 10000 + mah * 100 + rooz & "')")
            Return ActiveCode
        Else
            Dim dt29 As New DataTable
            dt29 = da.GDtTB("Select fldCodeMoshtari,fldActiveCode from tblMoshtariha Where fldType='main' and fldCodeMoshtari='" & EscapeSqlQuote(CodeMoshtari) & "' and fldCodeNarmafzar='" & EscapeSqlQuote(ShomareNarmafzar) & "'")
            If dt29.Rows.Count > 0 Then
                Return dt29.Rows(0).Item("fldActiveCode")
            Else
                Return "Not_In_Arshive"
            End If

        End If
    End Function
    Public Function isCorrectCodeMoshtari(ByVal CodeMoshtari)
        Dim da As New classAlmas
        Dim dt As New DataTable
        dt = da.GDtTB("Select fldCodeNarmafzar from tblCodeNarmafzar Where fldCodeNarmafzar='" & EscapeSqlQuote(CodeMoshtari) & "'")
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Three checks, each with its own answer: the card serial must have at most three recorded
    ''' failures, the customer code must exist in tblCodeNarmafzar, and the software number must end
    ''' in -701, -702 or -703. The computed code then goes through SaveInfo, so a returning customer
    ''' gets the stored code instead.
    ''' </summary>
    <WebMethod()>
    Public Function ActiveCode(ByVal CodeMoshtari, ByVal Name, ByVal Tell, ByVal Mobile, ByVal NoeFaaliat, ByVal CodeNarmafzar, ByVal city, ByVal company, ByVal SerialeCart)
        If HasMojavezSerialeCart(SerialeCart) = True Then
            If isCorrectCodeMoshtari(CodeMoshtari) = True Then
                ' Takes the last four characters of the trimmed number: for "12345-702" (length
                ' 9), Mid starts at 6 and gives "-702".
                Dim test As String = (Mid(CodeNarmafzar.Trim, Len(CodeNarmafzar.Trim) - 3, 4))
                If test = "-701" Or test = "-702" Or test = "-703" Then
                    Dim active As String = (CalculateActiveCode700(CodeNarmafzar))
                    If active <> "error" Then
                        active = (SaveInfo(CodeMoshtari, active, Name, Tell, Mobile, NoeFaaliat, CodeNarmafzar, city, company))
                        Return (active)
                    Else
                        Return (active)
                    End If
                Else
                    Return ("enteha_ghalat")
                End If
            Else
                AddKhata(SerialeCart)
                Return ("codemoshtari_not_found")
            End If
        Else
            Return ("Adame_Mojaveze-Serial")
        End If
    End Function
    ''' <summary>
    ''' True when the serial exists in tblUserSms and its failure count is NULL or at most 3, and an
    ''' unknown serial is refused. Since AddKhata adds one per failure, the fourth failure blocks
    ''' the serial.
    ''' </summary>
    Public Function HasMojavezSerialeCart(SerialeCart)
        Dim dt As New DataTable
        Dim da As New classAlmas
        dt = da.GDtTB("Select fldEjazeCodeGereftaneOnline from tblUserSms where fldRadif='" & EscapeSqlQuote(SerialeCart) & "'")
        If dt.Rows.Count > 0 Then
            If IsDBNull(dt.Rows(0).Item("fldEjazeCodeGereftaneOnline")) Then
                Return True
            Else
                Dim KhataHa As Integer = dt.Rows(0).Item("fldEjazeCodeGereftaneOnline")
                If KhataHa > 3 Then
                    Return False
                Else
                    Return True
                End If
            End If
        Else
            Return (False)
        End If
    End Function
    ''' <summary>
    ''' Adds one failure to the serial's count, with NULL becoming 1; an unknown serial is left
    ''' alone.
    ''' </summary>
    Private Sub AddKhata(SerialeCart)
        Dim da As New classAlmas
        Dim dtEjazeh As New DataTable
        dtEjazeh = da.GDtTB("Select fldEjazeCodeGereftaneOnline from tblUserSms where fldRadif='" & EscapeSqlQuote(SerialeCart) & "'")
        If dtEjazeh.Rows.Count > 0 Then
            If IsDBNull(dtEjazeh.Rows(0).Item("fldEjazeCodeGereftaneOnline")) Then
                da.gAp("update tblUserSms set fldEjazeCodeGereftaneOnline='1' where fldRadif='" & EscapeSqlQuote(SerialeCart) & "'")
            Else
                Dim Ejazeh As Long
                Ejazeh = dtEjazeh.Rows(0).Item("fldEjazeCodeGereftaneOnline")
                Ejazeh = Ejazeh + 1
                da.gAp("update tblUserSms set fldEjazeCodeGereftaneOnline='" & Ejazeh & "'   where fldRadif='" & EscapeSqlQuote(SerialeCart) & "'")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Doubles each single quote so the value fits inside a quoted SQL literal: a'b becomes a''b.
    ''' Nothing becomes an empty string through Convert.ToString.
    ''' </summary>
    Private Shared Function EscapeSqlQuote(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
