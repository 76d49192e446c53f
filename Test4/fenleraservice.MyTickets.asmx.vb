' Implements the customer-facing ticket web methods, which return JSON: reading the monthly quota,
' creating tickets, listing and replying to their messages, closing tickets, and uploading and
' downloading attachments. Each method opens its own connection and calls EnsureTicketAuthTables.
' It then calls ResolveTicketSession and refuses to go further unless the session resolves to an
' active customer code. Every later query is filtered by that code. Attachments are a two-step
' flow: UploadMyTicketAttachment stores the file and returns a numeric token. CreateMyTicket or
' ReplyMyTicket then turns that token into the message's fldPath and links it to the new message
' row.
Imports System.IO
Imports System.Web.Script.Services
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web.Configuration
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Mail
Imports System.Net.HttpWebRequest
Imports System.Data
Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the quota figures for the session's active customer, taken from the first row of
    ''' TicketQuotaInfo. Success stays False, with a message, when the session does not resolve or
    ''' no quota row exists.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function GetMyTicketQuota(SessionToken As String) As TicketQuotaResult
        Dim result As New TicketQuotaResult With {.Success = False}
        Using con As New SqlConnection(TicketConnectionString)
            con.Open()
            ' The support tables are ensured before the session lookup, so ResolveTicketSession
            ' can query them even on a fresh database.
            EnsureTicketAuthTables(con)

            Dim ctx As TicketSessionContext = Nothing
            ' An invalid token and a session with no selected customer give the same message, so
            ' callers cannot tell them apart.
            If Not ResolveTicketSession(con, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then
                result.Message = "نشست کاربری نامعتبر است یا مشتری انتخاب نشده است."
                Return result
            End If

            ' TicketQuotaInfo is called without the open connection and is keyed only by the
            ' customer code; only row 0 is read.
            Dim dt As DataTable = TicketQuotaInfo(ctx.ActiveCodeMoshtari)
            If dt.Rows.Count = 0 Then
                result.Message = "اطلاعات سهمیه یافت نشد."
                Return result
            End If

            Dim row = dt.Rows(0)
            result.Success = True
            result.Message = "OK"
            result.SupportLevel = Convert.ToString(row("SupportLevel"))
            ' Convert.ToInt32 and Convert.ToBoolean throw on a DBNull column rather than
            ' defaulting, so the quota query is relied on to fill every field.
            result.MonthlyLimit = Convert.ToInt32(row("MonthlyLimit"))
            result.UsedCount = Convert.ToInt32(row("UsedCount"))
            result.RemainingCount = Convert.ToInt32(row("RemainingCount"))
            result.CanCreate = Convert.ToBoolean(row("CanCreate"))
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Creates a ticket head row plus its first client message, optionally with an attachment from
    ''' an earlier upload. Returns the new ticket id only after both inserts have succeeded.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function CreateMyTicket(SessionToken As String, Subject As String, Body As String, Kind As String, AttachmentToken As String) As TicketCreateResult
        Dim result As New TicketCreateResult With {.Success = False}
        ' Empty input is rejected before any connection is opened.
        If String.IsNullOrWhiteSpace(Subject) OrElse String.IsNullOrWhiteSpace(Body) Then
            result.Message = "عنوان و متن تیکت الزامی است."
            Return result
        End If
        ' Any Kind other than a case-insensitive "shekayat" becomes "poshtibani": "SHEKAYAT" gives
        ' "shekayat", while "abc" or Nothing give "poshtibani".
        Dim kindNorm As String = If(String.Equals(Kind, "shekayat", StringComparison.OrdinalIgnoreCase), "shekayat", "poshtibani")

        Using con As New SqlConnection(TicketConnectionString)
            con.Open()
            EnsureTicketAuthTables(con)
            Dim ctx As TicketSessionContext = Nothing
            If Not ResolveTicketSession(con, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then
                result.Message = "نشست کاربری نامعتبر است یا مشتری انتخاب نشده است."
                Return result
            End If
            ' Runs after the session check and before the quota read, so any rows it changes are
            ' already visible to TicketQuotaInfo below.
            AutoCloseUnansweredTickets()

            Dim dtQuota As DataTable = TicketQuotaInfo(ctx.ActiveCodeMoshtari)
            ' A missing quota row is treated the same as a spent quota, so no ticket is created.
            If dtQuota.Rows.Count = 0 OrElse Not CBool(dtQuota.Rows(0)("CanCreate")) Then
                result.Message = "سقف تعداد تیکت‌های این ماه برای سطح پشتیبانی شما به پایان رسیده است."
                Return result
            End If

            ' This one value is written to fldDate of both the head row and the first message row,
            ' so they carry the same date.
            Dim nowTicks As Long = New clShamsi().CurrentFullJalaliDate
            Dim ticketId As Long
            ' The trailing SELECT SCOPE_IDENTITY() runs in the same batch, so ExecuteScalar
            ' returns the id generated by this INSERT and not by one on another connection.
            Using cmdHead As New SqlCommand("
INSERT INTO cyvirioo_almasaccounting.tblMainTicket(fldCodeMoshtari, fldOnvan, fldDate, fldVaziat, fldNoe, fldKarbar)
VALUES(@code,@subject,@date,N'new',@kind,@code);
SELECT CAST(SCOPE_IDENTITY() AS bigint);", con)
                cmdHead.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                cmdHead.Parameters.Add("@subject", SqlDbType.NVarChar, 500).Value = Subject.Trim()
                cmdHead.Parameters.Add("@date", SqlDbType.BigInt).Value = nowTicks
                cmdHead.Parameters.Add("@kind", SqlDbType.NVarChar, 20).Value = kindNorm
                ticketId = Convert.ToInt64(cmdHead.ExecuteScalar())
            End Using

            ' "#" is the stored marker for "no attachment", which GetMyTicketMessages and
            ' DownloadMyTicketAttachment test for.
            Dim attachmentUrl As String = "#"
            Dim pendingAttachmentId As Long = 0
            ' The token is the numeric id that UploadMyTicketAttachment returned. For example,
            ' "57" parses to 57, while "x57" fails TryParse, which leaves the id at 0, so no
            ' attachment is used.
            If Not String.IsNullOrWhiteSpace(AttachmentToken) AndAlso Long.TryParse(AttachmentToken, pendingAttachmentId) Then
                Dim pendingUrl As String = Nothing
                If TryGetPendingTicketAttachmentUrl(con, pendingAttachmentId, ctx, pendingUrl) Then
                    attachmentUrl = pendingUrl
                Else
                    ' A token that TryGetPendingTicketAttachmentUrl rejects is zeroed so the link
                    ' step below is skipped, and the message keeps the "#" path.
                    pendingAttachmentId = 0
                End If
            End If

            Dim msgId As Long
            ' CreatedAt is added by a batch of its own: SQL Server compiles a whole batch before it
            ' runs it, so the batch that adds the column cannot also insert into it.
            Using cmdCol As New SqlCommand("
IF COL_LENGTH(N'cyvirioo_almasaccounting.tblRizeTicket', N'CreatedAt') IS NULL
    ALTER TABLE cyvirioo_almasaccounting.tblRizeTicket ADD CreatedAt DATETIME2 NULL;", con)
                cmdCol.ExecuteNonQuery()
            End Using
            Using cmdMsg As New SqlCommand("
INSERT INTO cyvirioo_almasaccounting.tblRizeTicket(fldTicketID, fldCodeMoshtari, fldMatn, fldPath, fldDate, fldVaziat, fldType, fldKarbar, CreatedAt)
VALUES(@ticketId,@code,@body,@path,@date,N'new',N'client',@code,GETDATE());
SELECT CAST(SCOPE_IDENTITY() AS bigint);", con)
                cmdMsg.Parameters.Add("@ticketId", SqlDbType.BigInt).Value = ticketId
                cmdMsg.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                cmdMsg.Parameters.Add("@body", SqlDbType.NVarChar, -1).Value = Body.Trim()
                cmdMsg.Parameters.Add("@path", SqlDbType.NVarChar, 500).Value = attachmentUrl
                cmdMsg.Parameters.Add("@date", SqlDbType.BigInt).Value = nowTicks
                msgId = Convert.ToInt64(cmdMsg.ExecuteScalar())
            End Using

            ' Linking waits until the message insert, because it needs both the ticket id and the
            ' new message id.
            If pendingAttachmentId > 0 Then LinkTicketAttachment(con, pendingAttachmentId, ticketId, msgId)

            result.Success = True
            result.Message = "تیکت با موفقیت ثبت شد."
            result.TicketId = ticketId
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Lists the messages of one ticket in id order, with attachment names and URLs filled in. On a
    ''' bad session or a ticket not owned by the customer it returns an empty list, not an error.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function GetMyTicketMessages(SessionToken As String, TicketId As Long) As List(Of TicketMessageItem)
        Dim result As New List(Of TicketMessageItem)
        Using con As New SqlConnection(TicketConnectionString)
            con.Open()
            EnsureTicketAuthTables(con)
            Dim ctx As TicketSessionContext = Nothing
            If Not ResolveTicketSession(con, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then Return result
            If Not TicketBelongsToCustomer(con, TicketId, ctx.ActiveCodeMoshtari) Then Return result

            ' Collects message ids whose path has the "local:" prefix, so they can be resolved
            ' after the reader is closed.
            Dim localAttachMap As New Dictionary(Of Long, String)
            Using cmd As New SqlCommand("
SELECT id, fldMatn, fldPath, fldDate, fldTime, fldVaziat, fldType
FROM cyvirioo_almasaccounting.tblRizeTicket
WHERE fldTicketID=@id AND fldCodeMoshtari=@code
ORDER BY id;", con)
                cmd.Parameters.Add("@id", SqlDbType.BigInt).Value = TicketId
                cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' A NULL path is read as "#", so it yields HasAttachment False just as an
                        ' explicit "#" does.
                        Dim attachmentPath As String = Convert.ToString(If(reader("fldPath") Is DBNull.Value, "#", reader("fldPath")))
                        Dim msgStatus As String = Convert.ToString(If(reader("fldVaziat") Is DBNull.Value, "", reader("fldVaziat")))
                        Dim hasAttachment As Boolean = Not String.IsNullOrWhiteSpace(attachmentPath) AndAlso attachmentPath <> "#"
                        Dim itemId As Long = Convert.ToInt64(reader("id"))
                        Dim attachmentUrl As String = ""
                        ' An absolute http or https path is returned as the URL directly. A
                        ' "local:" path is deferred with an empty URL. Any other non-"#" path is
                        ' flagged as an attachment but gets no URL.
                        If hasAttachment AndAlso (attachmentPath.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse attachmentPath.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
                            attachmentUrl = attachmentPath
                        ElseIf hasAttachment AndAlso attachmentPath.StartsWith("local:", StringComparison.OrdinalIgnoreCase) Then
                            localAttachMap(itemId) = attachmentPath
                        End If
                        result.Add(New TicketMessageItem With {
                            .Id = itemId,
                            .Body = Convert.ToString(If(reader("fldMatn") Is DBNull.Value, "", reader("fldMatn"))),
                            .SenderType = Convert.ToString(If(reader("fldType") Is DBNull.Value, "", reader("fldType"))),
                            .Status = msgStatus,
                            .StatusFa = TicketStatusFa(msgStatus),
                            .DateValue = Convert.ToString(If(reader("fldDate") Is DBNull.Value, "", reader("fldDate"))),
                            .TimeValue = Convert.ToString(If(reader("fldTime") Is DBNull.Value, "", reader("fldTime"))),
                            .HasAttachment = hasAttachment,
                            .AttachmentName = "",
                            .AttachmentUrl = attachmentUrl
                        })
                    End While
                End Using
            End Using

            ' Holds only the scheme, host and port of the current request, and is passed on for
            ' building URLs to local attachments.
            Dim baseUrl As String = Context.Request.Url.GetLeftPart(UriPartial.Authority)
            ' This second pass runs after the data reader is disposed, because an open reader
            ' blocks further commands on the same connection unless multiple active result sets
            ' are enabled.
            For i As Integer = 0 To result.Count - 1
                If result(i).HasAttachment Then
                    result(i).AttachmentName = ResolveAttachmentDisplayName(con, result(i).Id)
                    ' When the resolved name is the fixed default label, the last URL segment is
                    ' used instead. For a URL ending in /files/a.pdf?x=1 the segment is
                    ' "a.pdf?x=1", and cutting at "?" leaves "a.pdf". A URL ending in "/" is
                    ' skipped, and local attachments have an empty URL here, so they keep the
                    ' label.
                    If result(i).AttachmentName = "پیوست" AndAlso Not String.IsNullOrEmpty(result(i).AttachmentUrl) Then
                        Dim lastSlash As Integer = result(i).AttachmentUrl.LastIndexOf("/"c)
                        If lastSlash >= 0 AndAlso lastSlash < result(i).AttachmentUrl.Length - 1 Then
                            Dim rawName As String = result(i).AttachmentUrl.Substring(lastSlash + 1)
                            Dim qIdx As Integer = rawName.IndexOf("?"c)
                            If qIdx > 0 Then rawName = rawName.Substring(0, qIdx)
                            If rawName.Length > 0 Then result(i).AttachmentName = rawName
                        End If
                    End If
                    Dim localPath As String = Nothing
                    ' Only "local:" entries reach ResolveLocalAudioVideoAttachment, which receives
                    ' the item itself so it can fill in its fields.
                    If localAttachMap.TryGetValue(result(i).Id, localPath) Then
                        ResolveLocalAudioVideoAttachment(con, localPath, ctx.ActiveCodeMoshtari, baseUrl, SessionToken, TicketId, result(i))
                    End If
                End If
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Appends a client message to an owned ticket, optionally links an uploaded attachment, and
    ''' then sets the ticket head's status back to 'new'.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function ReplyMyTicket(SessionToken As String, TicketId As Long, Body As String, AttachmentToken As String) As TicketApiResult
        Dim result As New TicketApiResult With {.Success = False}
        ' A non-positive ticket id is rejected here with the same message as an empty body.
        If TicketId <= 0 OrElse String.IsNullOrWhiteSpace(Body) Then
            result.Message = "متن پاسخ الزامی است."
            Return result
        End If
        Using con As New SqlConnection(TicketConnectionString)
            con.Open()
            EnsureTicketAuthTables(con)
            Dim ctx As TicketSessionContext = Nothing
            If Not ResolveTicketSession(con, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then
                result.Message = "نشست کاربری نامعتبر است یا مشتری انتخاب نشده است."
                Return result
            End If
            If Not TicketBelongsToCustomer(con, TicketId, ctx.ActiveCodeMoshtari) Then
                result.Message = "تیکت مورد نظر یافت نشد."
                Return result
            End If
            ' Only the message row gets this date; the head row's fldDate is left as it was.
            Dim nowTicks As Long = New clShamsi().CurrentFullJalaliDate
            Dim attachmentUrl As String = "#"
            Dim pendingAttachmentId As Long = 0
            If Not String.IsNullOrWhiteSpace(AttachmentToken) AndAlso Long.TryParse(AttachmentToken, pendingAttachmentId) Then
                Dim pendingUrl As String = Nothing
                If TryGetPendingTicketAttachmentUrl(con, pendingAttachmentId, ctx, pendingUrl) Then
                    attachmentUrl = pendingUrl
                Else
                    pendingAttachmentId = 0
                End If
            End If
            Dim msgId As Long
            ' CreatedAt is added by a batch of its own: SQL Server compiles a whole batch before it
            ' runs it, so the batch that adds the column cannot also insert into it.
            Using cmdCol As New SqlCommand("
IF COL_LENGTH(N'cyvirioo_almasaccounting.tblRizeTicket', N'CreatedAt') IS NULL
    ALTER TABLE cyvirioo_almasaccounting.tblRizeTicket ADD CreatedAt DATETIME2 NULL;", con)
                cmdCol.ExecuteNonQuery()
            End Using
            Using cmd As New SqlCommand("
INSERT INTO cyvirioo_almasaccounting.tblRizeTicket(fldTicketID, fldCodeMoshtari, fldMatn, fldPath, fldDate, fldVaziat, fldType, fldKarbar, CreatedAt)
VALUES(@ticketId,@code,@body,@path,@date,N'new',N'client',@code,GETDATE());
SELECT CAST(SCOPE_IDENTITY() AS bigint);", con)
                cmd.Parameters.Add("@ticketId", SqlDbType.BigInt).Value = TicketId
                cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                cmd.Parameters.Add("@body", SqlDbType.NVarChar, -1).Value = Body.Trim()
                cmd.Parameters.Add("@path", SqlDbType.NVarChar, 500).Value = attachmentUrl
                cmd.Parameters.Add("@date", SqlDbType.BigInt).Value = nowTicks
                msgId = Convert.ToInt64(cmd.ExecuteScalar())
            End Using
            ' Linking happens after the insert for the same reason as in CreateMyTicket: it needs
            ' the new message id.
            If pendingAttachmentId > 0 Then LinkTicketAttachment(con, pendingAttachmentId, TicketId, msgId)
            ' The status is set to 'new' with no condition on its current value, so replying to a
            ' ticket closed with 'end' also sets it back to 'new'.
            Using cmd As New SqlCommand("UPDATE cyvirioo_almasaccounting.tblMainTicket SET fldVaziat=N'new' WHERE id=@id AND fldCodeMoshtari=@code;", con)
                cmd.Parameters.Add("@id", SqlDbType.BigInt).Value = TicketId
                cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                cmd.ExecuteNonQuery()
            End Using
            result.Success = True
            result.Message = "پاسخ شما با موفقیت ارسال شد."
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Marks an owned ticket as closed by setting its head status to 'end'; its messages are left
    ''' untouched.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function CloseMyTicket(SessionToken As String, TicketId As Long) As TicketApiResult
        Dim result As New TicketApiResult With {.Success = False}
        ' Ids of zero or less are refused before any connection is opened.
        If TicketId <= 0 Then
            result.Message = "شناسه تیکت نامعتبر است."
            Return result
        End If
        Using con As New SqlConnection(TicketConnectionString)
            con.Open()
            EnsureTicketAuthTables(con)
            Dim ctx As TicketSessionContext = Nothing
            If Not ResolveTicketSession(con, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then
                result.Message = "نشست کاربری نامعتبر است یا مشتری انتخاب نشده است."
                Return result
            End If
            If Not TicketBelongsToCustomer(con, TicketId, ctx.ActiveCodeMoshtari) Then
                result.Message = "تیکت مورد نظر یافت نشد."
                Return result
            End If
            ' The customer-code condition repeats the ownership check, so the UPDATE alone cannot
            ' touch another customer's ticket.
            Using cmd As New SqlCommand("UPDATE cyvirioo_almasaccounting.tblMainTicket SET fldVaziat=N'end' WHERE id=@id AND fldCodeMoshtari=@code;", con)
                cmd.Parameters.Add("@id", SqlDbType.BigInt).Value = TicketId
                cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                cmd.ExecuteNonQuery()
            End Using
            result.Success = True
            result.Message = "تیکت با موفقیت بسته شد."
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Validates, decodes and stores one uploaded file, then records it in dbo.TicketAttachment.
    ''' The new row id is returned as the token that CreateMyTicket and ReplyMyTicket accept.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function UploadMyTicketAttachment(SessionToken As String, FileName As String, ContentBase64 As String) As TicketAttachmentUploadResult
        Dim result As New TicketAttachmentUploadResult With {.Success = False}
        If String.IsNullOrWhiteSpace(FileName) OrElse String.IsNullOrWhiteSpace(ContentBase64) Then
            result.Message = "اطلاعات فایل ناقص است."
            Return result
        End If
        ' The extension is lower-cased before the lookup, so "Report.PDF" is checked as ".pdf". A
        ' name with no extension is checked as an empty string.
        Dim extension As String = IO.Path.GetExtension(FileName).ToLowerInvariant()
        If Not TicketAttachmentAllowedExtensions.Contains(extension) Then
            result.Message = "نوع فایل انتخاب‌شده مجاز نیست."
            Return result
        End If
        Dim fileBytes() As Byte
        Try
            ' Malformed Base64 throws FormatException, which the bare Catch turns into a
            ' validation message.
            fileBytes = Convert.FromBase64String(ContentBase64)
        Catch
            result.Message = "محتوای فایل نامعتبر است."
            Return result
        End Try
        ' The size is checked on the decoded bytes, not on the Base64 text, which is about a third
        ' longer. An empty decode is refused as well.
        If fileBytes.Length = 0 OrElse fileBytes.Length > TicketAttachmentMaxSizeBytes Then
            result.Message = "حجم فایل بیش از ۳۰ مگابایت مجاز نیست."
            Return result
        End If

        Using con As New SqlConnection(TicketConnectionString)
            con.Open()
            EnsureTicketAuthTables(con)
            Dim ctx As TicketSessionContext = Nothing
            If Not ResolveTicketSession(con, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then
                result.Message = "نشست کاربری نامعتبر است یا مشتری انتخاب نشده است."
                Return result
            End If
            Dim uploadError As String = Nothing
            ' Storage runs only after the session has resolved. A blank returned name means
            ' failure, and uploadError, when set, is passed to the caller as the message.
            Dim ftpFileName As String = UploadTicketAttachmentToFtp(fileBytes, extension, uploadError)
            If String.IsNullOrWhiteSpace(ftpFileName) Then
                result.Message = If(String.IsNullOrWhiteSpace(uploadError), "خطا در بارگذاری فایل.", uploadError)
                Return result
            End If
            ' Path.GetFileName drops any directory part the client sent, leaving only the final
            ' name for display and download.
            Dim originalFileName As String = IO.Path.GetFileName(FileName)
            Dim contentType As String = TicketAttachmentContentType(extension)
            Dim attachmentId As Long
            Using cmd As New SqlCommand("
INSERT INTO dbo.TicketAttachment(StoredFileName, OriginalFileName, ContentType, SizeBytes, CodeMoshtari, SessionTokenHash, CreatedAt)
VALUES(@stored,@original,@contentType,@size,@code,@tokenHash,GETDATE());
SELECT CAST(SCOPE_IDENTITY() AS bigint);", con)
                cmd.Parameters.Add("@stored", SqlDbType.NVarChar, 260).Value = ftpFileName
                cmd.Parameters.Add("@original", SqlDbType.NVarChar, 260).Value = originalFileName
                cmd.Parameters.Add("@contentType", SqlDbType.NVarChar, 150).Value = contentType
                cmd.Parameters.Add("@size", SqlDbType.BigInt).Value = fileBytes.LongLength
                cmd.Parameters.Add("@code", SqlDbType.NVarChar, 50).Value = ctx.ActiveCodeMoshtari
                ' The session token is stored only as its ComputeHash value, which ties the upload
                ' to the uploading session without keeping the raw token.
                cmd.Parameters.Add("@tokenHash", SqlDbType.NVarChar, 128).Value = ComputeHash(SessionToken, "session")
                attachmentId = Convert.ToInt64(cmd.ExecuteScalar())
            End Using
            result.Success = True
            result.Message = "فایل با موفقیت بارگذاری شد."
            ' The token is the decimal text of the identity value, which the later Long.TryParse
            ' calls read back.
            result.AttachmentToken = attachmentId.ToString()
            result.FileName = originalFileName
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns one message's attachment as Base64 after checking the session, ticket ownership and
    ''' that the message belongs to that ticket and customer. It handles "local:" paths and absolute
    ''' http/https URLs; any other path is reported as unavailable.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function DownloadMyTicketAttachment(SessionToken As String, TicketId As Long, MessageId As Long) As TicketAttachmentDownloadResult
        Dim result As New TicketAttachmentDownloadResult With {.Success = False}
        Using con As New SqlConnection(TicketConnectionString)
            con.Open()
            EnsureTicketAuthTables(con)
            Dim ctx As TicketSessionContext = Nothing
            If Not ResolveTicketSession(con, SessionToken, ctx) OrElse String.IsNullOrWhiteSpace(ctx.ActiveCodeMoshtari) Then
                result.Message = "نشست کاربری نامعتبر است یا مشتری انتخاب نشده است."
                Return result
            End If
            If Not TicketBelongsToCustomer(con, TicketId, ctx.ActiveCodeMoshtari) Then
                result.Message = "تیکت مورد نظر یافت نشد."
                Return result
            End If

            Dim attachmentPath As String = Nothing
            ' Filtering on message id, ticket id and customer code together stops a caller from
            ' reading a message of another ticket by guessing its id.
            Using cmd As New SqlCommand("SELECT fldPath FROM cyvirioo_almasaccounting.tblRizeTicket WHERE id=@id AND fldTicketID=@ticketId AND fldCodeMoshtari=@code;", con)
                cmd.Parameters.Add("@id", SqlDbType.BigInt).Value = MessageId
                cmd.Parameters.Add("@ticketId", SqlDbType.BigInt).Value = TicketId
                cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                Dim value As Object = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row matches and DBNull when fldPath is NULL;
                ' both are reported as message not found.
                If value Is Nothing OrElse value Is DBNull.Value Then
                    result.Message = "پیام مورد نظر یافت نشد."
                    Return result
                End If
                attachmentPath = Convert.ToString(value)
            End Using

            If String.IsNullOrWhiteSpace(attachmentPath) OrElse attachmentPath = "#" Then
                result.Message = "این پیام پیوستی ندارد."
                Return result
            End If

            If attachmentPath.StartsWith("local:", StringComparison.OrdinalIgnoreCase) Then
                Dim pendingId As Long
                ' The text after the prefix must be a whole number: "local:42" gives attachment id
                ' 42, while "local:abc" is rejected.
                If Not Long.TryParse(attachmentPath.Substring("local:".Length), pendingId) Then
                    result.Message = "پیوست نامعتبر است."
                    Return result
                End If
                Dim storedName As String = Nothing
                Dim originalName As String = Nothing
                Dim ct As String = "application/octet-stream"
                ' The attachment row is also filtered by customer code, so a path pointing at
                ' another customer's attachment id finds no row.
                Using cmd As New SqlCommand("SELECT StoredFileName, OriginalFileName, ContentType FROM dbo.TicketAttachment WHERE Id=@id AND CodeMoshtari=@code;", con)
                    cmd.Parameters.Add("@id", SqlDbType.BigInt).Value = pendingId
                    cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = ctx.ActiveCodeMoshtari
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then
                            result.Message = "پیوست یافت نشد."
                            Return result
                        End If
                        storedName = Convert.ToString(r("StoredFileName"))
                        originalName = Convert.ToString(r("OriginalFileName"))
                        ' The content type falls back to application/octet-stream when the column
                        ' is NULL.
                        If Not r.IsDBNull(r.GetOrdinal("ContentType")) Then ct = Convert.ToString(r("ContentType"))
                    End Using
                End Using
                ' The file is read from the directory given by TicketAttachmentRootPath, using the
                ' stored name recorded at upload time.
                Dim filePath As String = IO.Path.Combine(TicketAttachmentRootPath(), storedName)
                If Not IO.File.Exists(filePath) Then
                    result.Message = "فایل پیوست در سرور یافت نشد."
                    Return result
                End If
                result.Success = True
                result.Message = "OK"
                result.FileName = originalName
                result.ContentType = ct
                result.ContentBase64 = Convert.ToBase64String(IO.File.ReadAllBytes(filePath))
                Return result
            End If

            If attachmentPath.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse attachmentPath.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                Dim fileName As String = Nothing
                Dim ct As String = Nothing
                ' A name and content type saved for the linked attachment take priority. The
                ' fallbacks are the last segment of the URL path, with no query, and a type based
                ' on the URL's extension.
                TryGetLinkedAttachmentInfo(con, MessageId, fileName, ct)
                If String.IsNullOrWhiteSpace(fileName) Then fileName = IO.Path.GetFileName(New Uri(attachmentPath).AbsolutePath)
                If String.IsNullOrWhiteSpace(ct) Then ct = TicketAttachmentContentType(IO.Path.GetExtension(attachmentPath).ToLowerInvariant())

                Try
                    ' The whole file is fetched into memory before encoding, so the response holds
                    ' the full content as Base64.
                    Using wc As New WebClient()
                        Dim bytes As Byte() = wc.DownloadData(attachmentPath)
                        result.Success = True
                        result.Message = "OK"
                        result.FileName = fileName
                        result.ContentType = ct
                        result.ContentBase64 = Convert.ToBase64String(bytes)
                    End Using
                Catch ex As Exception
                    ' Any download failure leaves Success False with a generic message; the
                    ' exception details are not returned.
                    result.Message = "خطا در دریافت فایل پیوست از سرور."
                End Try
            Else
                ' Paths that are neither "local:" nor absolute http/https are not read at all,
                ' only reported.
                result.Message = "این پیوست با نسخه قبلی برنامه ثبت شده و از طریق این برنامه در دسترس نیست."
            End If
        End Using
        Return result
    End Function


End Class
