' Authentication and attachment helpers for a customer ticket service. EnsureTicketAuthTables
' creates the OTP, throttle, session and attachment tables if they are missing, and must run
' before any query that reads them. A raw mobile number goes through NormalizeMobile and
' IsValidIranianMobile. GetCustomersForMobile then expands it with MobileLookupCandidates to find
' the linked customer codes. Session tokens are looked up by their ComputeHash digest under the
' fixed salt "session". ResolveTicketSession re-checks the session's active customer against the
' mobile's current links on every call.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Configuration
Imports System.IO
Imports System.Data
Imports System.Web.Script.Serialization
Imports System.Net.WebRequestMethods

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService
    Private Sub EnsureTicketAuthTables(conn As SqlConnection)
        ' Each block is guarded by OBJECT_ID, so the script can run repeatedly: it only creates
        ' missing tables and their indexes, and never alters a table that already exists. The OTP
        ' and session tables hold hashes rather than raw codes or tokens; the (Mobile, Id DESC)
        ' and (Mobile/RequestIp, RequestedAt DESC) indexes serve newest-first lookups per mobile
        ' or IP.
        Const sql = "
IF OBJECT_ID(N'dbo.TicketOtpRequest', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.TicketOtpRequest(
        Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
        Mobile nvarchar(20) NOT NULL,
        CodeHash nvarchar(128) NOT NULL,
        Salt nvarchar(64) NOT NULL,
        CreatedAt datetime2 NOT NULL DEFAULT(GETDATE()),
        ExpiresAt datetime2 NOT NULL,
        AttemptCount int NOT NULL DEFAULT(0),
        IsUsed bit NOT NULL DEFAULT(0),
        UsedAt datetime2 NULL,
        RequestIp nvarchar(64) NULL
    );
    CREATE INDEX IX_TicketOtpRequest_Mobile ON dbo.TicketOtpRequest(Mobile, Id DESC);
END;
IF OBJECT_ID(N'dbo.TicketOtpThrottle', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.TicketOtpThrottle(
        Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
        Mobile nvarchar(20) NOT NULL,
        RequestIp nvarchar(64) NULL,
        RequestedAt datetime2 NOT NULL DEFAULT(GETDATE())
    );
    CREATE INDEX IX_TicketOtpThrottle_Mobile ON dbo.TicketOtpThrottle(Mobile, RequestedAt DESC);
    CREATE INDEX IX_TicketOtpThrottle_Ip ON dbo.TicketOtpThrottle(RequestIp, RequestedAt DESC);
END;
IF OBJECT_ID(N'dbo.TicketSession', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.TicketSession(
        Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
        TokenHash nvarchar(128) NOT NULL UNIQUE,
        Mobile nvarchar(20) NOT NULL,
        ActiveCodeMoshtari nvarchar(50) NULL,
        CreatedAt datetime2 NOT NULL DEFAULT(GETDATE()),
        ExpiresAt datetime2 NOT NULL,
        RevokedAt datetime2 NULL,
        LastUsedAt datetime2 NULL
    );
    CREATE INDEX IX_TicketSession_TokenHash ON dbo.TicketSession(TokenHash);
END;
IF OBJECT_ID(N'dbo.TicketAttachment', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.TicketAttachment(
        Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
        StoredFileName nvarchar(260) NOT NULL,
        OriginalFileName nvarchar(260) NOT NULL,
        ContentType nvarchar(150) NULL,
        SizeBytes bigint NOT NULL,
        CodeMoshtari nvarchar(50) NOT NULL,
        TicketId bigint NULL,
        MessageId bigint NULL,
        SessionTokenHash nvarchar(128) NULL,
        CreatedAt datetime2 NOT NULL DEFAULT(GETDATE())
    );
    CREATE INDEX IX_TicketAttachment_Code ON dbo.TicketAttachment(CodeMoshtari);
END;"
        Using c As New SqlCommand(sql, conn)
            ' The DDL can take longer than the default 30-second command timeout on a busy
            ' database, so this allows 60 seconds.
            c.CommandTimeout = 60
            c.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Reduces any input to a local form with a leading zero, e.g. "+98 912 345 6789" becomes
    ''' digits "989123456789", which is 12 long and starts with 98, so it yields "9123456789" and
    ''' then "09123456789". Null, blank or digit-free input returns an empty string.
    ''' </summary>
    Private Function NormalizeMobile(mobile As String) As String
        If String.IsNullOrWhiteSpace(mobile) Then Return String.Empty
        Dim value = New String(mobile.Where(AddressOf Char.IsDigit).ToArray())
        If value.Length = 0 Then Return String.Empty
        If value.StartsWith("0098") Then
            value = value.Substring(4)
        ElseIf value.StartsWith("98") AndAlso value.Length = 12 Then
            value = value.Substring(2)
        End If
        If Not value.StartsWith("0"c) Then value = "0" & value
        Return value
    End Function
    Private Function IsValidIranianMobile(normalizedMobile As String) As Boolean
        ' Null is treated as empty and fails; only exactly 11 digits starting with 09 pass, which
        ' is the output shape of NormalizeMobile.
        Return Regex.IsMatch(If(normalizedMobile, ""), "^09\d{9}$")
    End Function
    ''' <summary>
    ''' For "09123456789" this yields "09123456789", "9123456789", "+989123456789" and
    ''' "00989123456789". Substring(1) throws on an empty string, so the input must already be
    ''' normalized and validated.
    ''' </summary>
    Private Function MobileLookupCandidates(normalizedMobile As String) As String()
        Dim local = normalizedMobile.Substring(1)
        Return {
            normalizedMobile,
            local,
            "+98" & local,
            "0098" & local
        }
    End Function
    ''' <summary>
    ''' Returns one entry per distinct customer row whose stored mobile matches any of the four
    ''' candidate spellings. The list is empty when nothing matches.
    ''' </summary>
    Private Function GetCustomersForMobile(conn As SqlConnection, normalizedMobile As String) As List(Of TicketCustomerSummary)
        Dim result As New List(Of TicketCustomerSummary)()
        Dim candidates = MobileLookupCandidates(normalizedMobile)
        Const sql = "
SELECT DISTINCT fldCodeMoshtari, fldName, fldSemat, fldLevel
FROM dbo.tblLevelSupport
WHERE fldMobile IN (@m0,@m1,@m2,@m3);"
        Using c As New SqlCommand(sql, conn)
            c.Parameters.Add("@m0", SqlDbType.NVarChar, 50).Value = candidates(0)
            c.Parameters.Add("@m1", SqlDbType.NVarChar, 50).Value = candidates(1)
            c.Parameters.Add("@m2", SqlDbType.NVarChar, 50).Value = candidates(2)
            c.Parameters.Add("@m3", SqlDbType.NVarChar, 50).Value = candidates(3)
            Using r As SqlDataReader = c.ExecuteReader()
                While r.Read()
                    Dim code = Convert.ToString(If(r("fldCodeMoshtari") Is DBNull.Value, "", r("fldCodeMoshtari"))).Trim()
                    ' Rows with a null or blank customer code are dropped, so every returned entry
                    ' has a usable CodeMoshtari.
                    If code = "" Then Continue While
                    result.Add(New TicketCustomerSummary With {
                        .CodeMoshtari = code,
                        .Name = Convert.ToString(If(r("fldName") Is DBNull.Value, "", r("fldName"))).Trim(),
                        .Semat = Convert.ToString(If(r("fldSemat") Is DBNull.Value, "", r("fldSemat"))).Trim(),
                        .Level = Convert.ToString(If(r("fldLevel") Is DBNull.Value, "", r("fldLevel"))).Trim()
                    })
                End While
            End Using
        End Using
        Return result
    End Function
    Private Function GenerateOtpCode() As String
        Using rng As New RNGCryptoServiceProvider()
            Dim buffer(3) As Byte
            rng.GetBytes(buffer)
            ' Four random bytes form a UInt32, and reducing it mod 1000000 gives 0 to 999999. "D6"
            ' zero-pads, so 42 becomes "000042" and the code is always six characters.
            Dim value = BitConverter.ToUInt32(buffer, 0) Mod 1000000UI
            Return value.ToString("D6")
        End Using
    End Function
    Private Function GenerateSecureToken() As String
        Using rng As New RNGCryptoServiceProvider()
            Dim buffer(31) As Byte
            rng.GetBytes(buffer)
            ' The 32 bytes encode to 44 Base64 characters with one "=" of padding. After the
            ' URL-safe substitutions and removing the padding, the token is 43 characters and can
            ' travel in URLs without escaping.
            Return Convert.ToBase64String(buffer).Replace("+", "-").Replace("/", "_").Replace("=", "")
        End Using
    End Function
    Private Function GenerateSalt() As String
        Using rng As New RNGCryptoServiceProvider()
            Dim buffer(15) As Byte
            rng.GetBytes(buffer)
            ' Sixteen bytes give a 24-character Base64 string, which fits the 64-character Salt
            ' column.
            Return Convert.ToBase64String(buffer)
        End Using
    End Function
    ''' <summary>
    ''' Hashes "salt:value" as UTF-8 with SHA-256 and returns 64 lowercase hex characters. The same
    ''' value and salt always give the same digest, which is what lets stored hashes be matched by
    ''' equality.
    ''' </summary>
    Private Function ComputeHash(value As String, salt As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim bytes = Encoding.UTF8.GetBytes(salt & ":" & value)
            Dim hash = sha.ComputeHash(bytes)
            Dim sb As New StringBuilder()
            For Each b In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function
    Private Function GetClientIp() As String
        Try
            Dim forwarded = Context.Request.Headers("X-Forwarded-For")
            If Not String.IsNullOrWhiteSpace(forwarded) Then
                ' Only the first entry of a comma-separated forwarding list is returned.
                Return forwarded.Split(","c)(0).Trim()
            End If
            Return Context.Request.UserHostAddress
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns True and fills context only for a token whose hash matches a session that is neither
    ''' revoked nor expired. Otherwise it returns False with context left as Nothing.
    ''' </summary>
    Private Function ResolveTicketSession(conn As SqlConnection, sessionToken As String, ByRef context As TicketSessionContext) As Boolean
        context = Nothing
        If String.IsNullOrWhiteSpace(sessionToken) Then Return False
        ' The fixed salt makes the hash deterministic, so the database can find the session
        ' through the unique TokenHash index.
        Dim tokenHash = ComputeHash(sessionToken, "session")
        Const sql = "
SELECT Id, Mobile, ActiveCodeMoshtari
FROM dbo.TicketSession
WHERE TokenHash=@tokenHash AND RevokedAt IS NULL AND ExpiresAt > GETDATE();"
        Using c As New SqlCommand(sql, conn)
            c.Parameters.Add("@tokenHash", SqlDbType.NVarChar, 128).Value = tokenHash
            Using r As SqlDataReader = c.ExecuteReader()
                If Not r.Read() Then Return False
                context = New TicketSessionContext With {
                    .SessionId = Convert.ToInt64(r("Id")),
                    .Mobile = Convert.ToString(r("Mobile")),
                    .ActiveCodeMoshtari = If(r("ActiveCodeMoshtari") Is DBNull.Value, Nothing, Convert.ToString(r("ActiveCodeMoshtari")))
                }
            End Using
        End Using
        ' This runs after the reader's Using block has closed it, because an open SqlDataReader
        ' blocks other commands on the same connection unless MARS is enabled.
        Using update As New SqlCommand("UPDATE dbo.TicketSession SET LastUsedAt=GETDATE() WHERE Id=@id;", conn)
            update.Parameters.Add("@id", SqlDbType.BigInt).Value = context.SessionId
            update.ExecuteNonQuery()
        End Using
        ' If the mobile is no longer linked to the stored active customer, the code is cleared in
        ' the returned context only; the session row keeps its old value and the call still
        ' returns True.
        If Not String.IsNullOrWhiteSpace(context.ActiveCodeMoshtari) Then
            Dim linkedCustomers = GetCustomersForMobile(conn, context.Mobile)
            Dim activeCode = context.ActiveCodeMoshtari
            If Not linkedCustomers.Any(Function(c) c.CodeMoshtari = activeCode) Then
                context.ActiveCodeMoshtari = Nothing
            End If
        End If
        Return True
    End Function
    Private Function TicketStatusFa(status As String) As String
        ' Trims and lowercases the status, maps its synonyms to one of four fixed Persian labels,
        ' and sends null, empty or unknown values to a fallback label.
        Select Case If(status, "").Trim().ToLowerInvariant()
            Case "new", "sent", "waiting" : Return "ارسال شده"
            Case "progress", "inprogress", "در حال بررسی" : Return "در حال بررسی"
            Case "answer", "answered" : Return "پاسخ داده شده"
            Case "end", "closed" : Return "بسته شده"
            Case Else : Return "نامشخص"
        End Select
    End Function
    ''' <summary>
    ''' True only when a ticket row has both this id and this customer code, so a ticket id alone
    ''' never grants access.
    ''' </summary>
    Private Function TicketBelongsToCustomer(conn As SqlConnection, ticketId As Long, codeMoshtari As String) As Boolean
        Using c As New SqlCommand("SELECT COUNT(1) FROM cyvirioo_almasaccounting.tblMainTicket WHERE id=@id AND fldCodeMoshtari=@code;", conn)
            c.Parameters.Add("@id", SqlDbType.BigInt).Value = ticketId
            c.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = codeMoshtari
            Return Convert.ToInt32(c.ExecuteScalar()) > 0
        End Using
    End Function
    Private Function TicketAttachmentRootPath() As String
        ' A missing or blank setting falls back to a path relative to the application root.
        Dim configured = Convert.ToString(ConfigurationManager.AppSettings("TicketAttachmentStoragePath"))
        If String.IsNullOrWhiteSpace(configured) Then configured = "App_Data\TicketAttachments"
        Dim target = configured
        ' Relative paths are resolved with Server.MapPath, so the default becomes the application
        ' folder's App_Data\TicketAttachments.
        If Not Path.IsPathRooted(target) Then target = Path.Combine(Server.MapPath("~/"), configured)
        ' Each call creates the folder if it is absent, so callers can write into the returned
        ' path straight away.
        If Not Directory.Exists(target) Then Directory.CreateDirectory(target)
        Return target
    End Function
    Private Function TicketAttachmentContentType(extension As String) As String
        ' Matches exact strings that include the leading dot, e.g. ".png". Any unlisted extension
        ' gets the generic binary type.
        Select Case extension
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".png" : Return "image/png"
            Case ".gif" : Return "image/gif"
            Case ".bmp" : Return "image/bmp"
            Case ".webp" : Return "image/webp"
            Case ".heic" : Return "image/heic"
            Case ".heif" : Return "image/heif"
            Case ".mp3" : Return "audio/mpeg"
            Case ".wav" : Return "audio/wav"
            Case ".m4a" : Return "audio/mp4"
            Case ".aac" : Return "audio/aac"
            Case ".ogg" : Return "audio/ogg"
            Case ".flac" : Return "audio/flac"
            Case ".wma" : Return "audio/x-ms-wma"
            Case ".opus" : Return "audio/opus"
            Case ".amr" : Return "audio/amr"
            Case ".mp4" : Return "video/mp4"
            Case ".mov" : Return "video/quicktime"
            Case ".avi" : Return "video/x-msvideo"
            Case ".mkv" : Return "video/x-matroska"
            Case ".webm" : Return "video/webm"
            Case ".wmv" : Return "video/x-ms-wmv"
            Case ".m4v" : Return "video/x-m4v"
            Case ".3gp" : Return "video/3gpp"
            Case ".pdf" : Return "application/pdf"
            Case ".doc" : Return "application/msword"
            Case ".docx" : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".xls" : Return "application/vnd.ms-excel"
            Case ".xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".txt" : Return "text/plain"
            Case ".zip" : Return "application/zip"
            Case ".rar" : Return "application/x-rar-compressed"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Private Function ExtensionForAudioVideoContentType(contentType As String) As String
        ' Maps audio and video MIME types back to an extension after trimming and lowercasing, and
        ' also accepts "audio/x-wav". Images, documents and unknown types return Nothing, which
        ' lets callers tell when a type is not audio or video.
        Select Case If(contentType, "").Trim().ToLowerInvariant()
            Case "audio/mpeg" : Return ".mp3"
            Case "audio/wav", "audio/x-wav" : Return ".wav"
            Case "audio/mp4" : Return ".m4a"
            Case "audio/aac" : Return ".aac"
            Case "audio/ogg" : Return ".ogg"
            Case "audio/flac" : Return ".flac"
            Case "audio/x-ms-wma" : Return ".wma"
            Case "audio/opus" : Return ".opus"
            Case "audio/amr" : Return ".amr"
            Case "video/mp4" : Return ".mp4"
            Case "video/quicktime" : Return ".mov"
            Case "video/x-msvideo" : Return ".avi"
            Case "video/x-matroska" : Return ".mkv"
            Case "video/webm" : Return ".webm"
            Case "video/x-ms-wmv" : Return ".wmv"
            Case "video/x-m4v" : Return ".m4v"
            Case "video/3gpp" : Return ".3gp"
            Case Else : Return Nothing
        End Select
    End Function
End Class
