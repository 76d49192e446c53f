' Serves the customer side of a ticket system: login by one-time code sent to a mobile number,
' sessions and customer selection, listing tickets, and resolving ticket attachments. A login
' calls TicketAuthRequestOtp first, which is rate-limited and stores a salted hash of a fresh code
' before texting it. It then calls TicketAuthVerifyOtp, which counts an attempt, compares hashes
' and issues a session token whose hash goes into TicketSession. Later calls pass that token to
' ResolveTicketSession; the mobile and active customer code it returns scope every query, and
' TicketAuthSelectCustomer sets that code when a mobile maps to several customers. In
' dbo.TicketAttachment a null MessageId marks a staged upload until LinkTicketAttachment ties it
' to a message, and media attachments get a display name whose extension comes from the filename,
' the stored content type or the file's leading bytes.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Net
Imports CalvoNia
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text
Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

#Region " Ticket support module "

#Region " File magic-byte sniffing for audio/video "

    ''' <summary>
    ''' Detects a media file type (audio/video) from the first bytes of the
    ''' file (magic bytes), regardless of the sender-provided filename or MIME
    ''' type. Messaging clients sometimes rename voice notes and forward them,
    ''' which makes an extension-based check unreliable. This returns the actual
    ''' extension implied by the bytes (including the leading dot), or Nothing
    ''' when the bytes do not look like a known audio/video container.
    ''' </summary>
    Private Function SniffMediaExtension(header As Byte()) As String
        ' Four bytes are the least any single-offset signature below needs, so a Nothing or
        ' shorter buffer returns Nothing. Checks run top to bottom and the first match wins.
        If header Is Nothing OrElse header.Length < 4 Then
            Return Nothing
        End If

        ' MP3 with ID3v2 tag
        If header(0) = &H49 AndAlso header(1) = &H44 AndAlso header(2) = &H33 Then Return ".mp3"
        ' AMR
        If header(0) = &H23 AndAlso header(1) = &H21 AndAlso header(2) = &H41 AndAlso header(3) = &H4D Then Return ".amr"
        ' MP3 frame sync
        If header(0) = &HFF AndAlso (header(1) And &HE0) = &HE0 Then Return ".mp3"
        ' Ogg
        If header(0) = &H4F AndAlso header(1) = &H67 AndAlso header(2) = &H67 AndAlso header(3) = &H53 Then Return ".ogg"
        ' FLAC
        If header(0) = &H66 AndAlso header(1) = &H4C AndAlso header(2) = &H61 AndAlso header(3) = &H43 Then Return ".flac"
        ' WebM / Matroska
        If header(0) = &H1A AndAlso header(1) = &H45 AndAlso header(2) = &HDF AndAlso header(3) = &HA3 Then Return ".webm"

        ' RIFF container: distinguish WAV from AVI
        If header.Length >= 12 AndAlso header(0) = &H52 AndAlso header(1) = &H49 AndAlso header(2) = &H46 AndAlso header(3) = &H46 Then
            ' The form type at bytes 8 to 11 decides between WAV and AVI. A RIFF header with any
            ' other form type matches neither and falls through to the ftyp scan below.
            If header(8) = &H57 AndAlso header(9) = &H41 AndAlso header(10) = &H56 AndAlso header(11) = &H45 Then
                Return ".wav"
            ElseIf header(8) = &H41 AndAlso header(9) = &H56 AndAlso header(10) = &H49 Then
                Return ".avi"
            End If
        End If

        ' ISO Base Media File Format (MP4 family, .mov, 3GP, M4A)
        ' The ftyp box normally starts at offset 4; a few later offsets are checked too.
        For Each offset As Integer In {4, 8, 12, 16}
            ' The guard needs offset+8 bytes so the 4-byte brand after the box type can be read.
            ' With the 16-byte buffer from ResolveLocalAudioVideoAttachment, offsets 4 and 8 fit
            ' (12 and 16 bytes), while offsets 12 and 16 would need 20 and 24 bytes and are
            ' skipped.
            If header.Length >= offset + 8 AndAlso
               header(offset) = &H66 AndAlso header(offset + 1) = &H74 AndAlso
               header(offset + 2) = &H79 AndAlso header(offset + 3) = &H70 Then
                ' The brand is read as four ASCII characters. The prefix tests are case-sensitive,
                ' so any brand not starting with one of these exact prefixes is reported as .mp4.
                Dim brand As String = System.Text.Encoding.ASCII.GetString(header, offset + 4, 4)
                If brand.StartsWith("qt") Then Return ".mov"
                If brand.StartsWith("3gp") OrElse brand.StartsWith("3g2") Then Return ".3gp"
                If brand.StartsWith("M4A") Then Return ".m4a"
                Return ".mp4"
            End If
        Next

        ' Nothing means the bytes matched no known container, and callers treat that as "not
        ' audio/video".
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the attachment name and download URL for a locally-hosted message
    ''' audio / video attachment. The real file extension is resolved server-side
    ''' using three independent sources (in order of preference):
    '''   1. the extension from the original filename,
    '''   2. the ContentType stored on the attachment record,
    '''   3. a file-magic-based sniff.
    ''' </summary>
    Private Sub ResolveLocalAudioVideoAttachment(conn As SqlConnection,
        pathValue As String, codeMoshtari As String, apiBaseUrl As String,
        sessionToken As String, ticketId As Long, item As TicketMessageItem)

        ' The Substring assumes pathValue starts with the "local:" prefix. The remainder must
        ' parse as a Long id; otherwise the item is left exactly as it was.
        Dim attachmentId As Long
        If Not Long.TryParse(pathValue.Substring("local:".Length), attachmentId) Then Return

        Dim storedFileName As String = Nothing
        Dim originalName As String = Nothing
        Dim storedContentType As String = Nothing

        ' Matching on CodeMoshtari as well as Id means an id owned by another customer reads no
        ' row. The method then returns without touching the item.
        Using cmdFile As New SqlCommand("SELECT StoredFileName, OriginalFileName, ContentType FROM dbo.TicketAttachment WHERE Id=@id AND CodeMoshtari=@code;", conn)
            cmdFile.Parameters.Add("@id", SqlDbType.BigInt).Value = attachmentId
            cmdFile.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = codeMoshtari
            Using rdrFile = cmdFile.ExecuteReader()
                ' Returning inside the Using blocks still disposes the reader and the command.
                If Not rdrFile.Read() Then Return

                storedFileName = Convert.ToString(rdrFile("StoredFileName"))
                If Not rdrFile.IsDBNull(rdrFile.GetOrdinal("OriginalFileName")) Then originalName = Convert.ToString(rdrFile("OriginalFileName"))
                If Not rdrFile.IsDBNull(rdrFile.GetOrdinal("ContentType")) Then storedContentType = Convert.ToString(rdrFile("ContentType"))
            End Using
        End Using

        ' Without a stored file name there is nothing to sniff or serve, so the item keeps its
        ' current name and URL.
        If String.IsNullOrWhiteSpace(storedFileName) Then Return

        ' Source 1: extension from the original filename.
        Dim mediaExtension As String = Nothing
        ' If(originalName, "") keeps GetExtension from getting Nothing, and a name with no dot
        ' yields an empty extension. For example, "voice.OGG" gives ".ogg", which is kept only if
        ' TicketAttachmentContentType maps it to an audio/ or video/ type.
        Dim origExt As String = System.IO.Path.GetExtension(If(originalName, "")).ToLowerInvariant()
        If Not String.IsNullOrEmpty(origExt) Then
            Dim ct As String = TicketAttachmentContentType(origExt)
            If ct.StartsWith("audio/") OrElse ct.StartsWith("video/") Then mediaExtension = origExt
        End If

        ' Source 2: map ContentType back to an extension.
        If mediaExtension Is Nothing Then mediaExtension = ExtensionForAudioVideoContentType(storedContentType)

        ' Source 3: sniff from file magic bytes (last resort).
        If mediaExtension Is Nothing Then
            ' This is reached only when the name and content type gave nothing; the file is looked
            ' up under TicketAttachmentRootPath by its stored name.
            Dim tmpPath As String = System.IO.Path.Combine(TicketAttachmentRootPath(), storedFileName)
            If System.IO.File.Exists(tmpPath) Then
                ' Any I/O error while reading the header is swallowed. mediaExtension then stays
                ' Nothing and the item is left unchanged.
                Try
                    ' headerBuf(15) declares 16 bytes. If Read fills fewer, the rest stay zero,
                    ' and SniffMediaExtension still receives a 16-byte array.
                    Dim headerBuf(15) As Byte
                    Using fs As New System.IO.FileStream(tmpPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        fs.Read(headerBuf, 0, headerBuf.Length)
                    End Using
                    mediaExtension = SniffMediaExtension(headerBuf)
                Catch
                End Try
            End If
        End If

        ' No source produced an extension, so the attachment is not treated as media and the item
        ' keeps its fields.
        If String.IsNullOrEmpty(mediaExtension) Then Return

        ' Assign a download URL with a correct extension so that it downloads /
        ' plays properly on any platform.
        Dim displayName As String = If(String.IsNullOrWhiteSpace(originalName), "attachment", originalName)
        ' Only the name is lowercased before the test. For example, "note" with ".m4a" becomes
        ' "note.m4a", while "Clip.MP4" with ".mp4" stays unchanged.
        If Not displayName.ToLowerInvariant().EndsWith(mediaExtension) Then displayName &= mediaExtension
        item.AttachmentName = displayName
        ' The URL identifies the file by ticket and message id rather than attachment id, and
        ' carries the session token escaped for use in a query string.
        item.AttachmentUrl = apiBaseUrl & "/TicketAttachment.ashx?token=" & Uri.EscapeDataString(sessionToken) &
            "&ticketId=" & ticketId & "&messageId=" & item.Id
    End Sub

#End Region

#Region " Ticket media attachments (staged-first flow) "

    ''' <summary>
    ''' Returns the stored file of a pending (not yet linked to a message) local
    ''' attachment for the given customer.
    ''' </summary>
    Private Function TryGetPendingTicketAttachmentUrl(conn As SqlConnection, attachmentId As Long, context As TicketSessionContext, ByRef remoteUrl As String) As Boolean
        ' remoteUrl is cleared first, so it is Nothing on every False return.
        remoteUrl = Nothing
        ' MessageId IS NULL limits the lookup to staged uploads, so once LinkTicketAttachment has
        ' run the row no longer qualifies. The value returned through remoteUrl is the
        ' StoredFileName column.
        Using cmd As New SqlCommand("SELECT StoredFileName FROM dbo.TicketAttachment WHERE Id=@id AND CodeMoshtari=@code AND MessageId IS NULL;", conn)
            cmd.Parameters.Add("@id", SqlDbType.BigInt).Value = attachmentId
            cmd.Parameters.Add("@code", SqlDbType.NVarChar, 50).Value = context.ActiveCodeMoshtari
            Dim value = cmd.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return False
            remoteUrl = Convert.ToString(value)
            ' A row whose stored name is blank also counts as not found.
            Return Not String.IsNullOrWhiteSpace(remoteUrl)
        End Using
    End Function

    ''' <summary>
    ''' Moves a staged attachment into its message by setting TicketId and MessageId. The row is
    ''' matched by Id only, and afterwards TryGetPendingTicketAttachmentUrl no longer finds it.
    ''' </summary>
    Private Sub LinkTicketAttachment(conn As SqlConnection, attachmentId As Long, ticketId As Long, messageId As Long)
        Using cmd As New SqlCommand("UPDATE dbo.TicketAttachment SET TicketId=@ticketId, MessageId=@messageId WHERE Id=@id;", conn)
            cmd.Parameters.Add("@ticketId", SqlDbType.BigInt).Value = ticketId
            cmd.Parameters.Add("@messageId", SqlDbType.BigInt).Value = messageId
            cmd.Parameters.Add("@id", SqlDbType.BigInt).Value = attachmentId
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Both outputs start as Nothing, so a missing row or a null column leaves them Nothing. True
    ''' means a row exists, even when both columns are null.
    ''' </summary>
    Private Function TryGetLinkedAttachmentInfo(conn As SqlConnection, messageId As Long, ByRef originalName As String, ByRef contentType As String) As Boolean
        originalName = Nothing
        contentType = Nothing

        Using cmdFile As New SqlCommand("SELECT OriginalFileName, ContentType FROM dbo.TicketAttachment WHERE MessageId=@messageId;", conn)
            cmdFile.Parameters.Add("@messageId", SqlDbType.BigInt).Value = messageId
            Using rdrFile = cmdFile.ExecuteReader()
                ' Only the first row read is used. The query has no ORDER BY, so when several rows
                ' share a MessageId, which one comes first is not fixed.
                If rdrFile.Read() Then
                    If Not rdrFile.IsDBNull(rdrFile.GetOrdinal("OriginalFileName")) Then originalName = Convert.ToString(rdrFile("OriginalFileName"))
                    If Not rdrFile.IsDBNull(rdrFile.GetOrdinal("ContentType")) Then contentType = Convert.ToString(rdrFile("ContentType"))
                    Return True
                End If
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Returns the linked attachment's original file name, or a fixed Persian fallback label when
    ''' there is no row or the name is blank.
    ''' </summary>
    Private Function ResolveAttachmentDisplayName(conn As SqlConnection, messageId As Long) As String
        Dim originalName As String = Nothing
        Dim contentType As String = Nothing
        If TryGetLinkedAttachmentInfo(conn, messageId, originalName, contentType) AndAlso Not String.IsNullOrWhiteSpace(originalName) Then
            Return originalName
        End If
        Return "پیوست"
    End Function

    ''' <summary>
    ''' Uploads raw file bytes to the ftp server returned by GetFTP and
    ''' returns the public HTTP URL of the uploaded file.
    ''' </summary>
    Private Function UploadTicketAttachmentToFtp(bytes As Byte(), extension As String, ByRef errorMessage As String) As String
        Try
            ' Only the first row of GetFTP's table supplies the address and credentials.
            Dim ftpDt As DataTable = GetFTP()
            If ftpDt Is Nothing OrElse ftpDt.Rows.Count = 0 Then
                errorMessage = "اطلاعات سرور بارگذاری فایل یافت نشد."
                Return Nothing
            End If

            ' TrimEnd avoids a doubled slash when the configured address ends with "/".
            Dim ftpAddress As String = Convert.ToString(ftpDt.Rows(0)("fldAddressFtp")).TrimEnd("/"c)
            Dim ftpUser As String = Convert.ToString(ftpDt.Rows(0)("fldUser"))
            Dim ftpPass As String = Convert.ToString(ftpDt.Rows(0)("fldPass"))

            ' A GUID in "N" format (32 hex digits) gives every upload a new name, so uploads never
            ' overwrite each other. The extension is appended as given, so callers pass it with
            ' its leading dot.
            Dim uploadFileName As String = "web-" & Guid.NewGuid().ToString("N") & extension
            Dim uploadPath As String = ftpAddress & "/" & uploadFileName
            Dim myFtp As FtpWebRequest = DirectCast(WebRequest.Create(uploadPath), FtpWebRequest)
            myFtp.Credentials = New NetworkCredential(ftpUser, ftpPass)
            myFtp.Method = WebRequestMethods.Ftp.UploadFile
            ' 120000 ms gives the FTP request a two-minute timeout.
            myFtp.Timeout = 120000

            ' The Using block closes the request stream before the URL is built. A Nothing bytes
            ' array throws here and ends up in the Catch below.
            Using requestStream = myFtp.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using

            Return uploadPath.Replace("ftp://dl.veltevel.ir/", "http://dl.veltevel.ir/parsikdesk/")
        Catch ex As Exception
            ' Any failure returns Nothing with a generic Persian message, and the exception detail
            ' is dropped.
            errorMessage = "خطا در ارسال فایل به سرور بارگذاری."
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends the login OTP to the mobile number as a pattern-based SMS.
    ''' The username, password, sender number and pattern code are read from
    ''' web.config so that no credential is hardcoded in source.
    ''' </summary>
    Private Sub SendTicketOtpSms(mobile As String, code As String)
        Try
            ' Settings are read from appSettings on every call. A missing key gives Nothing, which
            ' the IsNullOrWhiteSpace check below treats like an empty value.
            Dim smsUsername As String = Convert.ToString(System.Configuration.ConfigurationManager.AppSettings("TicketOtpSmsUsername"))
            Dim smsPassword As String = Convert.ToString(System.Configuration.ConfigurationManager.AppSettings("TicketOtpSmsPassword"))
            Dim fromNumber As String = Convert.ToString(System.Configuration.ConfigurationManager.AppSettings("TicketOtpSmsFromNumber"))
            Dim patternCode As String = Convert.ToString(System.Configuration.ConfigurationManager.AppSettings("TicketOtpSmsPatternCode"))
            ' Missing username, password or pattern code silently skips sending; the sender number
            ' is not checked.
            If String.IsNullOrWhiteSpace(smsUsername) OrElse String.IsNullOrWhiteSpace(smsPassword) OrElse String.IsNullOrWhiteSpace(patternCode) Then Return

            Dim ws As New ServiceSms1.smsserver()
            Dim inputs(0) As ServiceSms1.input_data_type
            ' The code travels as the single pattern variable, under the key "password".
            inputs(0) = New ServiceSms1.input_data_type() With {.key = "password", .value = code}
            ' Errors from the SMS service are swallowed, so callers cannot tell whether the
            ' message went out.
            ws.sendPatternSms(fromNumber, New String() {mobile}, smsUsername, smsPassword, patternCode, inputs)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Requests an OTP login code for a customer mobile number. The mobile
    ''' number must already be registered for at least one customer, otherwise
    ''' the request is rejected and no code is sent.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function TicketAuthRequestOtp(ByVal Mobile As String) As TicketOtpRequestResult
        ' Success stays False on every early return below.
        Dim result As New TicketOtpRequestResult() With {.Success = False}

        ' Normalizing first makes different spellings of one number share the same throttle and
        ' OTP rows.
        Dim normalizedMobile = NormalizeMobile(Mobile)
        If Not IsValidIranianMobile(normalizedMobile) Then
            result.Message = "شماره موبایل وارد شده معتبر نیست."
            Return result
        End If

        Dim clientIp As String = GetClientIp()

        Using conn As New SqlConnection(TicketConnectionString())
            conn.Open()
            EnsureTicketAuthTables(conn)

            ' Per-mobile and per-IP rate limiting.
            Dim mobileCount As Integer = 0
            Dim ipCount As Integer = 0
            ' Int32.MaxValue stands for "no earlier request", so a first-ever request always
            ' passes the resend-interval check.
            Dim secondsSinceLast As Integer = Int32.MaxValue
            ' One round trip returns three values: the mobile's and the IP's request counts in the
            ' past hour, and the seconds since the mobile's latest request ever. When the IP is
            ' empty the IP count is always 0, leaving only the per-mobile limit. SecondsSinceLast
            ' is NULL when there is no earlier row.
            Using throttleCmd As New SqlCommand("
SELECT
    (SELECT COUNT(1) FROM dbo.TicketOtpThrottle WHERE Mobile=@mobile AND RequestedAt > DATEADD(HOUR,-1,GETDATE())) AS MobileCount,
    (SELECT COUNT(1) FROM dbo.TicketOtpThrottle WHERE RequestIp=@ip AND RequestIp <> '' AND RequestedAt > DATEADD(HOUR,-1,GETDATE())) AS IpCount,
    (SELECT DATEDIFF(SECOND, MAX(RequestedAt), GETDATE()) FROM dbo.TicketOtpThrottle WHERE Mobile=@mobile) AS SecondsSinceLast;", conn)
                throttleCmd.Parameters.Add("@mobile", SqlDbType.NVarChar, 20).Value = normalizedMobile
                throttleCmd.Parameters.Add("@ip", SqlDbType.NVarChar, 64).Value = If(clientIp, "")
                Using rdr = throttleCmd.ExecuteReader()
                    If rdr.Read() Then
                        mobileCount = Convert.ToInt32(rdr("MobileCount"))
                        ipCount = Convert.ToInt32(rdr("IpCount"))
                        If Not rdr.IsDBNull(rdr.GetOrdinal("SecondsSinceLast")) Then secondsSinceLast = Convert.ToInt32(rdr("SecondsSinceLast"))
                    End If
                End Using
            End Using

            ' With an interval of 120 s and a last request 45 s ago, the call is refused with
            ' RetryAfterSeconds = 75.
            If secondsSinceLast < TicketOtpResendIntervalSeconds Then
                result.Message = "لطفاً پیش از درخواست مجدد کمی صبر کنید."
                result.RetryAfterSeconds = TicketOtpResendIntervalSeconds - secondsSinceLast
                Return result
            End If
            ' The counts were taken before this request is logged, so a limit of N lets exactly N
            ' requests through per hour. Reaching either limit rejects the request.
            If Not (mobileCount < TicketOtpMaxRequestsPerMobilePerHour AndAlso ipCount < TicketOtpMaxRequestsPerIpPerHour) Then
                result.Message = "تعداد درخواست" & ChrW(&H200C) & "های شما بیش از حد مجاز است. لطفاً بعداً تلاش کنید."
                result.RetryAfterSeconds = TicketOtpResendIntervalSeconds
                Return result
            End If

            ' The throttle row is written before the registration check, so requests for
            ' unregistered numbers also count toward both limits.
            Using logThrottle As New SqlCommand("INSERT INTO dbo.TicketOtpThrottle(Mobile, RequestIp, RequestedAt) VALUES(@mobile,@ip,GETDATE());", conn)
                logThrottle.Parameters.Add("@mobile", SqlDbType.NVarChar, 20).Value = normalizedMobile
                logThrottle.Parameters.Add("@ip", SqlDbType.NVarChar, 64).Value = If(clientIp, "")
                logThrottle.ExecuteNonQuery()
            End Using

            ' Security requirement: the mobile number must already be registered
            ' before any code is issued.
            Dim customers = GetCustomersForMobile(conn, normalizedMobile)
            ' For an unregistered number no OTP row is written and no SMS is sent, and the call
            ' returns Success False.
            If customers.Count = 0 Then
                result.Success = False
                result.Message = "این شماره موبایل در سامانه پارسیک حساب ثبت نشده است."
                Return result
            End If

            ' Marking earlier unused codes as used leaves only the code inserted next as valid,
            ' since verification selects only IsUsed=0 rows.
            If customers.Count > 0 Then
                ' Invalidate any previously unused OTP requests for this mobile.
                Using invalidateCmd As New SqlCommand("UPDATE dbo.TicketOtpRequest SET IsUsed=1 WHERE Mobile=@mobile AND IsUsed=0;", conn)
                    invalidateCmd.Parameters.Add("@mobile", SqlDbType.NVarChar, 20).Value = normalizedMobile
                    invalidateCmd.ExecuteNonQuery()
                End Using

                ' Only the salted hash and the salt are stored; the plain code exists only in
                ' memory and in the SMS.
                Dim otpCode As String = GenerateOtpCode()
                Dim salt As String = GenerateSalt()
                Dim codeHash As String = ComputeHash(otpCode, salt)

                ' ExpiresAt is now plus the validity in seconds, taken from the database clock
                ' like every other time in this flow.
                Using insertOtp As New SqlCommand("
INSERT INTO dbo.TicketOtpRequest(Mobile, CodeHash, Salt, CreatedAt, ExpiresAt, AttemptCount, IsUsed, RequestIp)
VALUES(@mobile,@codeHash,@salt,GETDATE(),DATEADD(SECOND,@validity,GETDATE()),0,0,@ip);", conn)
                    insertOtp.Parameters.Add("@mobile", SqlDbType.NVarChar, 20).Value = normalizedMobile
                    insertOtp.Parameters.Add("@codeHash", SqlDbType.NVarChar, 128).Value = codeHash
                    insertOtp.Parameters.Add("@salt", SqlDbType.NVarChar, 64).Value = salt
                    insertOtp.Parameters.Add("@validity", SqlDbType.Int).Value = TicketOtpValiditySeconds
                    insertOtp.Parameters.Add("@ip", SqlDbType.NVarChar, 64).Value = If(clientIp, "")
                    insertOtp.ExecuteNonQuery()
                End Using

                ' Sending happens after the row is stored, and a failed send does not change the
                ' successful result.
                SendTicketOtpSms(normalizedMobile, otpCode)
            End If
        End Using

        ' Reached only for a registered number. RetryAfterSeconds tells the client when the resend
        ' check will next allow a request.
        result.Success = True
        result.Message = "در صورتی که این شماره موبایل در سامانه ثبت شده باشد، کد تایید برای آن ارسال می" & ChrW(&H200C) & "شود."
        result.RetryAfterSeconds = TicketOtpResendIntervalSeconds
        result.ExpiresInSeconds = TicketOtpValiditySeconds
        Return result
    End Function

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function TicketAuthVerifyOtp(ByVal Mobile As String, ByVal Code As String) As TicketOtpVerifyResult
        Dim result As New TicketOtpVerifyResult() With {.Success = False, .Customers = New System.Collections.Generic.List(Of TicketCustomerSummary)()}

        Dim normalizedMobile = NormalizeMobile(Mobile)
        ' The same generic message is used for a bad number, an empty code, no active code and a
        ' wrong code.
        If Not IsValidIranianMobile(normalizedMobile) OrElse String.IsNullOrWhiteSpace(Code) Then
            result.Message = "کد تایید نامعتبر یا منقضی شده است."
            Return result
        End If

        Using conn As New SqlConnection(TicketConnectionString())
            conn.Open()
            EnsureTicketAuthTables(conn)

            Dim otpId As Long = 0
            Dim storedHash As String = Nothing
            Dim storedSalt As String = Nothing
            Dim attemptCount As Integer = 0

            ' Picks the newest unused, unexpired code. Because TicketAuthRequestOtp invalidates
            ' older codes, this is normally the only candidate.
            Using findOtp As New SqlCommand("
SELECT TOP (1) Id, CodeHash, Salt, AttemptCount
FROM dbo.TicketOtpRequest
WHERE Mobile=@mobile AND IsUsed=0 AND ExpiresAt > GETDATE()
ORDER BY Id DESC;", conn)
                findOtp.Parameters.Add("@mobile", SqlDbType.NVarChar, 20).Value = normalizedMobile
                Using rdr = findOtp.ExecuteReader()
                    If rdr.Read() Then
                        otpId = Convert.ToInt64(rdr("Id"))
                        storedHash = Convert.ToString(rdr("CodeHash"))
                        storedSalt = Convert.ToString(rdr("Salt"))
                        attemptCount = Convert.ToInt32(rdr("AttemptCount"))
                    End If
                End Using
            End Using

            ' An Id of 0 means no row was read.
            If otpId = 0 Then
                result.Message = "کد تایید نامعتبر یا منقضی شده است."
                Return result
            End If

            ' The attempt is counted before hashing, by one statement that also checks the count:
            ' values 0 to 4 allow a comparison, so a code gets five tries, also when several verify
            ' calls run at once. After that, a new code must be requested.
            Dim attemptCounted As Boolean
            Using incrementAttempt As New SqlCommand("UPDATE dbo.TicketOtpRequest SET AttemptCount=AttemptCount+1 WHERE Id=@id AND AttemptCount<@maxAttempts;", conn)
                incrementAttempt.Parameters.Add("@id", SqlDbType.BigInt).Value = otpId
                incrementAttempt.Parameters.Add("@maxAttempts", SqlDbType.Int).Value = TicketOtpMaxAttempts
                attemptCounted = incrementAttempt.ExecuteNonQuery() = 1
            End Using
            ' The count read earlier is checked too, but under concurrent calls only the
            ' conditional UPDATE decides reliably, since that read may already be stale.
            If attemptCount >= TicketOtpMaxAttempts OrElse Not attemptCounted Then
                result.Message = "تعداد دفعات تلاش بیش از حد مجاز است. لطفاً کد جدید درخواست کنید."
                Return result
            End If

            ' The code is trimmed and hashed with the stored salt, then compared ordinally. This
            ' relies on ComputeHash giving the same text for the same inputs as it did when the
            ' code was issued.
            Dim providedHash As String = ComputeHash(Code.Trim(), storedSalt)
            If Not String.Equals(providedHash, storedHash, StringComparison.Ordinal) Then
                result.Message = "کد تایید نامعتبر یا منقضی شده است."
                Return result
            End If

            ' OTP verified; mark it as used (single-use).
            Using markUsedCmd As New SqlCommand("UPDATE dbo.TicketOtpRequest SET IsUsed=1, UsedAt=GETDATE() WHERE Id=@id;", conn)
                markUsedCmd.Parameters.Add("@id", SqlDbType.BigInt).Value = otpId
                markUsedCmd.ExecuteNonQuery()
            End Using

            ' Customers are read again after verification. Exactly one becomes the session's
            ' active customer; zero or several leave it null, and several also set
            ' RequiresCustomerSelection so the client calls TicketAuthSelectCustomer.
            Dim customers = GetCustomersForMobile(conn, normalizedMobile)
            Dim primaryCode As String = Nothing
            If customers.Count = 1 Then primaryCode = customers(0).CodeMoshtari

            ' Issue a durable ticket session.
            Dim sessionToken As String = GenerateSecureToken()
            ' Only the token's hash, made with the fixed salt "session", is stored, and the plain
            ' token goes to the client once. TicketAuthLogout hashes an incoming token the same
            ' way to find its row.
            Dim sessionTokenHash As String = ComputeHash(sessionToken, "session")
            Using insertSession As New SqlCommand("
INSERT INTO dbo.TicketSession(TokenHash, Mobile, ActiveCodeMoshtari, CreatedAt, ExpiresAt, LastUsedAt)
VALUES(@tokenHash,@mobile,@activeCode,GETDATE(),DATEADD(DAY,@validityDays,GETDATE()),GETDATE());", conn)
                insertSession.Parameters.Add("@tokenHash", SqlDbType.NVarChar, 128).Value = sessionTokenHash
                insertSession.Parameters.Add("@mobile", SqlDbType.NVarChar, 20).Value = normalizedMobile
                ' A null active code must be sent as DBNull.Value, because a parameter whose Value
                ' is Nothing is treated by SqlClient as not supplied.
                insertSession.Parameters.Add("@activeCode", SqlDbType.NVarChar, 50).Value = If(primaryCode Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(primaryCode, Object))
                insertSession.Parameters.Add("@validityDays", SqlDbType.Int).Value = TicketSessionValidityDays
                insertSession.ExecuteNonQuery()
            End Using

            result.Success = True
            result.Message = "ورود با موفقیت انجام شد."
            result.SessionToken = sessionToken
            result.RequiresCustomerSelection = customers.Count > 1
            result.ActiveCodeMoshtari = primaryCode
            result.Customers = customers
        End Using

        Return result
    End Function

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function TicketAuthSelectCustomer(ByVal SessionToken As String, ByVal CodeMoshtari As String) As TicketSessionInfo
        Dim result As New TicketSessionInfo() With {.Success = False, .Customers = New System.Collections.Generic.List(Of TicketCustomerSummary)()}

        Using conn As New SqlConnection(TicketConnectionString())
            conn.Open()
            EnsureTicketAuthTables(conn)

            Dim ctx As TicketSessionContext = Nothing
            ' ResolveTicketSession fills ctx from the token; when it returns False the call stops
            ' with an expired-session message.
            If Not ResolveTicketSession(conn, SessionToken, ctx) Then
                result.Message = "نشست کاربری نامعتبر است یا منقضی شده است."
                Return result
            End If

            Dim customers = GetCustomersForMobile(conn, ctx.Mobile)
            result.Customers = customers
            ' The requested code must be among the customers linked to the session's mobile right
            ' now, compared by exact string equality. A rejection still returns the list so the
            ' client can offer valid choices.
            If Not customers.Any(Function(c) c.CodeMoshtari = CodeMoshtari) Then
                result.Message = "دسترسی به این مشتری برای شما تعریف نشده است."
                result.RequiresCustomerSelection = customers.Count > 1
                Return result
            End If

            ' The update is keyed by session id, and the new active code then scopes later calls
            ' such as GetMyTickets.
            Using updateSession As New SqlCommand("UPDATE dbo.TicketSession SET ActiveCodeMoshtari=@code WHERE Id=@id;", conn)
                updateSession.Parameters.Add("@code", SqlDbType.NVarChar, 50).Value = CodeMoshtari
                updateSession.Parameters.Add("@id", SqlDbType.BigInt).Value = ctx.SessionId
                updateSession.ExecuteNonQuery()
            End Using

            result.Success = True
            result.Message = "مشتری فعال با موفقیت تغییر یافت."
            result.Mobile = ctx.Mobile
            result.ActiveCodeMoshtari = CodeMoshtari
            result.RequiresCustomerSelection = False
        End Using

        Return result
    End Function

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function TicketAuthGetSession(ByVal SessionToken As String) As TicketSessionInfo
        Dim result As New TicketSessionInfo() With {.Success = False, .Customers = New System.Collections.Generic.List(Of TicketCustomerSummary)()}

        Using conn As New SqlConnection(TicketConnectionString())
            conn.Open()
            EnsureTicketAuthTables(conn)

            Dim ctx As TicketSessionContext = Nothing
            If Not ResolveTicketSession(conn, SessionToken, ctx) Then
                result.Message = "نشست کاربری نامعتبر است یا منقضی شده است."
                Return result
            End If

            Dim customers = GetCustomersForMobile(conn, ctx.Mobile)
            result.Success = True
            result.Message = "OK"
            result.Mobile = ctx.Mobile
            result.ActiveCodeMoshtari = ctx.ActiveCodeMoshtari
            ' Selection is required only when no active customer is set and the mobile has more
            ' than one customer.
            result.RequiresCustomerSelection = String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) AndAlso customers.Count > 1
            result.Customers = customers
        End Using

        Return result
    End Function

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function TicketAuthLogout(ByVal SessionToken As String) As TicketApiResult
        Dim result As New TicketApiResult() With {.Success = True, .Message = "خارج شدید."}
        ' An empty token succeeds without touching the database, and an unknown token also
        ' succeeds because the UPDATE simply affects no rows.
        If String.IsNullOrWhiteSpace(SessionToken) Then Return result

        Using conn As New SqlConnection(TicketConnectionString())
            conn.Open()
            EnsureTicketAuthTables(conn)
            Dim tokenHash As String = ComputeHash(SessionToken, "session")
            ' RevokedAt IS NULL keeps the first revocation time when logout is repeated.
            Using revokeCmd As New SqlCommand("UPDATE dbo.TicketSession SET RevokedAt=GETDATE() WHERE TokenHash=@tokenHash AND RevokedAt IS NULL;", conn)
                revokeCmd.Parameters.Add("@tokenHash", SqlDbType.NVarChar, 128).Value = tokenHash
                revokeCmd.ExecuteNonQuery()
            End Using
        End Using

        Return result
    End Function

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function GetMyTickets(ByVal SessionToken As String, ByVal IncludeClosed As Boolean) As List(Of TicketListItem)
        Dim result As New List(Of TicketListItem)

        Using conn As New SqlConnection(TicketConnectionString())
            conn.Open()
            EnsureTicketAuthTables(conn)

            Dim ctx As TicketSessionContext = Nothing
            ' A missing session or a session with no active customer returns an empty list rather
            ' than an error.
            If Not ResolveTicketSession(conn, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then Return result

            ' Stale tickets are closed before the query, so the list and its status filter reflect
            ' that.
            AutoCloseUnansweredTickets()

            Dim sql As String = "SELECT id, fldOnvan, fldDate, fldTime, fldVaziat, fldNoe FROM cyvirioo_almasaccounting.tblMainTicket WHERE fldCodeMoshtari=@code"
            If Not IncludeClosed Then
                ' ISNULL treats a NULL status as open; only "end" and "closed" are excluded.
                sql &= " AND ISNULL(fldVaziat,'') NOT IN (N'end',N'closed')"
            End If
            sql &= " ORDER BY id DESC;"

            ' Only the customer code is a parameter, and the appended SQL pieces are fixed text.
            Using cmd As New SqlCommand(sql, conn)
                cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        ' DBNull columns become empty strings, and StatusFa is the label
                        ' TicketStatusFa gives for the raw status.
                        Dim status As String = Convert.ToString(If(rdr("fldVaziat") Is DBNull.Value, "", rdr("fldVaziat")))
                        result.Add(New TicketListItem() With {
                            .Id = Convert.ToInt64(rdr("id")),
                            .Subject = Convert.ToString(If(rdr("fldOnvan") Is DBNull.Value, "", rdr("fldOnvan"))),
                            .Status = status,
                            .StatusFa = TicketStatusFa(status),
                            .Kind = Convert.ToString(If(rdr("fldNoe") Is DBNull.Value, "", rdr("fldNoe"))),
                            .DateValue = Convert.ToString(If(rdr("fldDate") Is DBNull.Value, "", rdr("fldDate"))),
                            .TimeValue = Convert.ToString(If(rdr("fldTime") Is DBNull.Value, "", rdr("fldTime")))
                        })
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

#End Region

#End Region

End Class
