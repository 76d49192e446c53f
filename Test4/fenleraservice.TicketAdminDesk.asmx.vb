Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns tickets that nobody has claimed. If the token fails, the table from
    ''' EmptyTicketWorkTable comes back with no rows, so callers see the same columns and no error.
    ''' </summary>
    <WebMethod()>
    Public Function GetUnassignedMainTickets(AdminToken As String) As DataTable
        Dim dt As DataTable = EmptyTicketWorkTable()
        If Not TicketAdminAuthorized(AdminToken) Then Return dt
        ' This call completes before the connection opens and the SELECT runs, so anything it
        ' writes is already visible to the query below.
        AutoCloseUnansweredTickets()
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            ' EnsureTicketWorkflowTables runs on the open connection before any statement reads
            ' the assignment, referral or message tables. Each workflow method repeats this step.
            EnsureTicketWorkflowTables(cn)
            ' A ticket is unassigned only when it has no row in SupportTicketAssignments. The
            ' constant columns fill OwnerUser, ReferralIndicator and IsOwner=0, so rows match the
            ' shape that GetMyMainTickets returns. Newest ids come first.
            Using cm As New SqlCommand("
SELECT t.id, t.fldCodeMoshtari, t.fldOnvan, t.fldDate, t.fldVaziat, t.fldNoe,
       N'' AS OwnerUser, N'بدون مسئول' AS ReferralIndicator, CAST(0 AS bit) AS IsOwner
FROM cyvirioo_almasaccounting.tblMainTicket t
WHERE NOT EXISTS (SELECT 1 FROM dbo.SupportTicketAssignments a WHERE a.TicketId=t.id)
ORDER BY t.id DESC;", cn)
                Using rd = cm.ExecuteReader()
                    dt.Load(rd)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Lists assigned tickets in which the user has a part: the sender or receiver of the active
    ''' referral, or the owner when no referral is active. The first WHEN that matches in each CASE
    ''' decides IsOwner and WorkListType.
    ''' </summary>
    <WebMethod()>
    Public Function GetMyMainTickets(AdminToken As String, UserName As String) As DataTable
        Dim dt As DataTable = EmptyTicketWorkTable()
        If Not TicketAdminAuthorized(AdminToken) OrElse String.IsNullOrWhiteSpace(UserName) Then Return dt
        AutoCloseUnansweredTickets()
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureTicketWorkflowTables(cn)
            ' Trace when A refers a ticket to B and no internal message exists yet: for A,
            ' WorkListType is 'referred' and IsOwner is 0. For B, it is 'mine' and IsOwner is 1.
            ' After B posts a message through SaveTicketInternalMessageWithAttachment, the result
            ' reverses. B gets 'referred' and 0, and A gets 'mine' and 1, because the newest
            ' sender by MessageId decides. DISTINCT collapses identical rows if the joins produce
            ' more than one.
            Using cm As New SqlCommand("
SELECT DISTINCT t.id, t.fldCodeMoshtari, t.fldOnvan, t.fldDate, t.fldVaziat, t.fldNoe,
       a.OwnerUser,
       CASE
         WHEN r.FromUser=@user THEN N'گفتگوی داخلی با: ' + r.ToUser
         WHEN r.ToUser=@user THEN N'گفتگوی داخلی با: ' + r.FromUser
         ELSE N'مسئول اصلی'
       END AS ReferralIndicator,
       CAST(CASE
         WHEN lastInternal.SenderUser IS NOT NULL AND lastInternal.SenderUser<>@user THEN 1
         WHEN lastInternal.SenderUser IS NULL AND r.ToUser=@user THEN 1
         WHEN r.ReferralId IS NULL AND a.OwnerUser=@user THEN 1
         ELSE 0
       END AS bit) AS IsOwner,
       CASE
         WHEN lastInternal.SenderUser=@user THEN 'referred'
         WHEN lastInternal.SenderUser IS NOT NULL AND lastInternal.SenderUser<>@user THEN 'mine'
         WHEN lastInternal.SenderUser IS NULL AND r.FromUser=@user THEN 'referred'
         WHEN lastInternal.SenderUser IS NULL AND r.ToUser=@user THEN 'mine'
         WHEN r.ReferralId IS NULL AND a.OwnerUser=@user THEN 'mine'
         ELSE 'none'
       END AS WorkListType
FROM cyvirioo_almasaccounting.tblMainTicket t
INNER JOIN dbo.SupportTicketAssignments a ON a.TicketId=t.id
LEFT JOIN dbo.SupportTicketReferrals r ON r.TicketId=t.id AND r.IsActive=1
OUTER APPLY (
    SELECT TOP (1) m.SenderUser
    FROM dbo.SupportTicketInternalMessages m
    WHERE m.TicketId=t.id
    ORDER BY m.MessageId DESC
) lastInternal
WHERE (r.FromUser=@user OR r.ToUser=@user OR (r.ReferralId IS NULL AND a.OwnerUser=@user))
ORDER BY t.id DESC;", cn)
                ' The name is trimmed. The assign, refer and save methods also store trimmed
                ' names, so padded input still matches the stored values.
                cm.Parameters.Add("@user", SqlDbType.NVarChar, 100).Value = UserName.Trim()
                Using rd = cm.ExecuteReader()
                    dt.Load(rd)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns -1 for bad input, 1 when this call created the assignment, and 0 when the ticket
    ''' already had an owner. Only a status of 'new' moves to 'progress'. A NULL status or any other
    ''' value is kept.
    ''' </summary>
    <WebMethod()>
    Public Function AssignMainTicketToMe(AdminToken As String, TicketId As Long, UserName As String) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse TicketId <= 0 OrElse String.IsNullOrWhiteSpace(UserName) Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureTicketWorkflowTables(cn)
            Using cm As New SqlCommand("
DECLARE @assigned int=0;
IF NOT EXISTS (SELECT 1 FROM dbo.SupportTicketAssignments WHERE TicketId=@tid)
BEGIN
    INSERT INTO dbo.SupportTicketAssignments(TicketId,OwnerUser,AssignedAt) VALUES(@tid,@user,GETDATE());
    SET @assigned=1;
    UPDATE cyvirioo_almasaccounting.tblMainTicket
    SET fldVaziat=CASE WHEN ISNULL(fldVaziat,'')='new' THEN 'progress' ELSE fldVaziat END
    WHERE id=@tid;
END
SELECT @assigned;", cn)
                cm.Parameters.Add("@tid", SqlDbType.BigInt).Value = TicketId
                cm.Parameters.Add("@user", SqlDbType.NVarChar, 100).Value = UserName.Trim()
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Only the current owner can refer a ticket; anyone else gets -1. Trace: A owns the ticket and
    ''' refers it to B, so A→B becomes active and the owner becomes B. B then refers it to C. A→B is
    ''' deactivated, B→C is active and the owner becomes C. A now drops out of GetMyMainTickets.
    ''' </summary>
    <WebMethod()>
    Public Function ReferMainTicket(AdminToken As String, TicketId As Long, FromUser As String, ToUser As String) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse TicketId <= 0 OrElse String.IsNullOrWhiteSpace(FromUser) OrElse String.IsNullOrWhiteSpace(ToUser) Then Return -1
        ' Referring a ticket to oneself is refused before any database work. The comparison
        ' ignores case and surrounding spaces.
        If String.Equals(FromUser.Trim(), ToUser.Trim(), StringComparison.OrdinalIgnoreCase) Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureTicketWorkflowTables(cn)
            ' Earlier active referrals are switched off before the insert. This keeps one active
            ' row for the LEFT JOINs in the list and message queries.
            Using cm As New SqlCommand("
IF EXISTS (SELECT 1 FROM dbo.SupportTicketAssignments WHERE TicketId=@tid AND OwnerUser=@fromUser)
BEGIN
    UPDATE dbo.SupportTicketReferrals SET IsActive=0 WHERE TicketId=@tid AND IsActive=1;
    INSERT INTO dbo.SupportTicketReferrals(TicketId,FromUser,ToUser,IsActive,ReferredAt)
    VALUES(@tid,@fromUser,@toUser,1,GETDATE());
    UPDATE dbo.SupportTicketAssignments
    SET OwnerUser=@toUser, AssignedAt=GETDATE()
    WHERE TicketId=@tid;
    SELECT 1;
END
ELSE SELECT -1;", cn)
                cm.Parameters.Add("@tid", SqlDbType.BigInt).Value = TicketId
                cm.Parameters.Add("@fromUser", SqlDbType.NVarChar, 100).Value = FromUser.Trim()
                cm.Parameters.Add("@toUser", SqlDbType.NVarChar, 100).Value = ToUser.Trim()
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The columns are defined before the authorization check, so a rejected call still returns
    ''' this schema. Messages come oldest first, in MessageId order.
    ''' </summary>
    <WebMethod()>
    Public Function GetTicketInternalMessages(AdminToken As String, TicketId As Long, UserName As String) As DataTable
        Dim dt As New DataTable("dtInfo")
        dt.Columns.Add("MessageId", GetType(Long))
        dt.Columns.Add("SenderUser", GetType(String))
        dt.Columns.Add("Body", GetType(String))
        dt.Columns.Add("CreatedAt", GetType(Date))
        dt.Columns.Add("AttachmentPath", GetType(String))
        If Not TicketAdminAuthorized(AdminToken) OrElse TicketId <= 0 OrElse String.IsNullOrWhiteSpace(UserName) Then Return dt
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureTicketWorkflowTables(cn)
            ' Reading requires the user to be the owner or the sender of the active referral.
            ' After a referral, the receiver is the owner, so both sides of the referral pass this
            ' check. If it fails, the batch selects nothing.
            Using cm As New SqlCommand("
IF EXISTS (
    SELECT 1 FROM dbo.SupportTicketAssignments a
    LEFT JOIN dbo.SupportTicketReferrals r ON r.TicketId=a.TicketId AND r.IsActive=1
    WHERE a.TicketId=@tid AND (a.OwnerUser=@user OR r.FromUser=@user)
)
SELECT MessageId,SenderUser,Body,CreatedAt,AttachmentPath
FROM dbo.SupportTicketInternalMessages
WHERE TicketId=@tid
ORDER BY MessageId;", cn)
                cm.Parameters.Add("@tid", SqlDbType.BigInt).Value = TicketId
                cm.Parameters.Add("@user", SqlDbType.NVarChar, 100).Value = UserName.Trim()
                Using rd = cm.ExecuteReader()
                    dt.Load(rd)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Stores a text-only message. The empty attachment path is saved as NULL by the method it
    ''' calls.
    ''' </summary>
    <WebMethod()>
    Public Function SaveTicketInternalMessage(AdminToken As String, TicketId As Long, UserName As String, Body As String) As Integer
        Return SaveTicketInternalMessageWithAttachment(AdminToken, TicketId, UserName, Body, String.Empty)
    End Function

    ''' <summary>
    ''' Returns the new MessageId, or -1 when the input is invalid or the user is not involved in
    ''' the ticket. The owner and both users of the active referral may post.
    ''' </summary>
    <WebMethod()>
    Public Function SaveTicketInternalMessageWithAttachment(AdminToken As String,
                                                            TicketId As Long,
                                                            UserName As String,
                                                            Body As String,
                                                            AttachmentPath As String) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse TicketId <= 0 OrElse String.IsNullOrWhiteSpace(UserName) Then Return -1
        ' A message needs either a body or an attachment. An attachment-only message stores an
        ' empty body.
        If String.IsNullOrWhiteSpace(Body) AndAlso String.IsNullOrWhiteSpace(AttachmentPath) Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureTicketWorkflowTables(cn)
            Using cm As New SqlCommand("
IF EXISTS (
    SELECT 1
    FROM dbo.SupportTicketAssignments a
    LEFT JOIN dbo.SupportTicketReferrals r ON r.TicketId=a.TicketId AND r.IsActive=1
    WHERE a.TicketId=@tid AND (a.OwnerUser=@user OR r.FromUser=@user OR r.ToUser=@user)
)
BEGIN
    INSERT INTO dbo.SupportTicketInternalMessages(TicketId,SenderUser,Body,AttachmentPath,CreatedAt)
    VALUES(@tid,@user,@body,@attachment,GETDATE());
    SELECT CAST(SCOPE_IDENTITY() AS int);
END
ELSE SELECT -1;", cn)
                cm.Parameters.Add("@tid", SqlDbType.BigInt).Value = TicketId
                cm.Parameters.Add("@user", SqlDbType.NVarChar, 100).Value = UserName.Trim()
                ' A Nothing body becomes an empty string before trimming. A size of -1 binds the
                ' parameter as nvarchar(max).
                cm.Parameters.Add("@body", SqlDbType.NVarChar, -1).Value = If(Body, String.Empty).Trim()
                ' A blank path is stored as NULL rather than as an empty string.
                cm.Parameters.Add("@attachment", SqlDbType.NVarChar, 1000).Value =
                    If(String.IsNullOrWhiteSpace(AttachmentPath), CType(DBNull.Value, Object), AttachmentPath.Trim())
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function


    ''''''''''''''main ticket

    <WebMethod()>
    Public Function UpdateVaziatMainTicket(CodeMoshtari As String, ByVal TicketId As Long, ByVal Vaziat As String) As Integer
        Try

            Dim AlmasObj As New classAlmas
            Dim strQuery As String = ""
            strQuery = "Update " + " " + "cyvirioo_almasaccounting.tblMainTicket" + " " + "Set fldVaziat='" + TicketSqlValue(Vaziat) + "'" + " " + "where id=" + TicketId.ToString() + " and " + " " + " fldCodeMoshtari= '" + TicketSqlValue(CodeMoshtari) + "'"
            AlmasObj.gAp(strQuery)
            Return 1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    <WebMethod()>
    Public Function UpdateVaziatRizeTicket(CodeMoshtari As String, ByVal TicketId As Long, ByVal Vaziat As String) As Integer
        Try

            Dim AlmasObj As New classAlmas
            Dim strQuery As String = ""
            strQuery = "Update " + " " + "cyvirioo_almasaccounting.tblRizeTicket" + " " + "Set fldVaziat='" + TicketSqlValue(Vaziat) + "'" + " " + "where fldTicketID=" + TicketId.ToString() + " and " + " " + " fldCodeMoshtari= '" + TicketSqlValue(CodeMoshtari) + "'"
            AlmasObj.gAp(strQuery)
            Return 1
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Returns the replies of one ticket for one customer as a typed table. fldRadif is a 1-based
    ''' sequence ordered by id. For example, ids 17, 20 and 31 get fldRadif values 1, 2 and 3.
    ''' </summary>
    <WebMethod()>
    Public Function GetRizeTiket(CodeMoshtari As String, ByVal TicketId As Long) As DataTable
        Dim optSelect As SqlCommand
        Dim optConnect As SqlConnection
        Dim dtPishKhan As New DataTable
        Dim i As Integer


        Try
            optConnect = New SqlConnection
            optSelect = New SqlCommand

            Dim AlmasObj As New classAlmas
            Dim ShamsiObj As New clShamsi

            Dim ShamsiDate As Long = ShamsiObj.CurrentFullJalaliDate()
            Dim strQuery As String


            Dim dtRezODetail As New DataTable("dtInfo")

            ' Column types are fixed here, so the returned schema does not depend on what GDtTB
            ' infers. fldDate and fldTime are carried as strings.
            dtRezODetail.Columns.Add("fldRadif", Type.GetType("System.Int64"))

            dtRezODetail.Columns.Add("id", Type.GetType("System.Int64"))
            dtRezODetail.Columns.Add("fldTicketID", Type.GetType("System.Int64"))
            dtRezODetail.Columns.Add("fldCodeMoshtari", Type.GetType("System.String"))
            dtRezODetail.Columns.Add("fldMatn", Type.GetType("System.String"))
            dtRezODetail.Columns.Add("fldPath", Type.GetType("System.String"))
            dtRezODetail.Columns.Add("fldDate", Type.GetType("System.String"))
            dtRezODetail.Columns.Add("fldTime", Type.GetType("System.String"))
            dtRezODetail.Columns.Add("fldVaziat", Type.GetType("System.String"))
            dtRezODetail.Columns.Add("fldType", Type.GetType("System.String"))
            dtRezODetail.Columns.Add("fldKarbar", Type.GetType("System.String"))

            strQuery = "SELECT ROW_NUMBER() OVER(ORDER BY id) as fldRadif,id, fldTicketID, fldCodeMoshtari, fldMatn, fldPath, fldDate, fldTime, fldVaziat, fldType, fldKarbar FROM cyvirioo_almasaccounting.tblRizeTicket WHERE(fldCodeMoshtari = '" + TicketSqlValue(CodeMoshtari) + "' AND fldTicketID=" & TicketId & ") "
            dtPishKhan = AlmasObj.GDtTB(strQuery)

            ' With no matching rows, the table is returned with its columns and no rows.
            If (dtPishKhan.Rows.Count > 0) Then

                For i = 0 To dtPishKhan.Rows.Count - 1

                    Dim drRow As DataRow
                    drRow = dtRezODetail.NewRow()
                    drRow("fldRadif") = dtPishKhan.Rows(i)("fldRadif")

                    drRow("id") = dtPishKhan.Rows(i)("id")

                    drRow("fldTicketID") = dtPishKhan.Rows(i)("fldTicketID")
                    drRow("fldCodeMoshtari") = dtPishKhan.Rows(i)("fldCodeMoshtari")
                    drRow("fldMatn") = dtPishKhan.Rows(i)("fldMatn")
                    ' A NULL path becomes "#", so callers get a non-null value for replies without
                    ' a file.
                    If (IsDBNull(dtPishKhan.Rows(i)("fldPath"))) Then
                        drRow("fldPath") = "#"
                    Else
                        drRow("fldPath") = dtPishKhan.Rows(i)("fldPath")
                    End If
                    drRow("fldDate") = dtPishKhan.Rows(i)("fldDate")

                    drRow("fldTime") = dtPishKhan.Rows(i)("fldTime")
                    drRow("fldVaziat") = dtPishKhan.Rows(i)("fldVaziat")

                    drRow("fldType") = dtPishKhan.Rows(i)("fldType")
                    drRow("fldKarbar") = dtPishKhan.Rows(i)("fldKarbar")


                    dtRezODetail.Rows.Add(drRow)

                Next

            End If

            Return dtRezODetail

        Catch ex As Exception
            ' Any exception during the query or copy goes to setOutput.
            setOutput("No Result")
        End Try

    End Function

    ''' <summary>
    ''' Appends one reply row and returns 1, or -1 on any exception. fldDate is the current Jalali
    ''' date, placed as an unquoted number. fldTime is not written, and CreatedAt takes the server
    ''' time.
    ''' </summary>
    <WebMethod()>
    Public Function SaveRizeTiket(TicketID As String, CodeMoshtari As String, Matn As String, Path As String,
                          strVaziat As String, User As String, Noe As String)
        Try

            Dim AlmasObj As New classAlmas
            Dim ShamsiObj As New clShamsi
            Dim strQuery As String


            Dim ShamsiDate As Long = ShamsiObj.CurrentFullJalaliDate()
            ' COL_LENGTH is NULL only while the column is absent, so the ALTER runs on the first
            ' call and later calls do nothing. It must run before the INSERT, which names
            ' CreatedAt.
            AlmasObj.gAp("IF COL_LENGTH(N'cyvirioo_almasaccounting.tblRizeTicket', N'CreatedAt') IS NULL ALTER TABLE cyvirioo_almasaccounting.tblRizeTicket ADD CreatedAt DATETIME2 NULL;")

            strQuery = "INSERT    INTO              cyvirioo_almasaccounting.tblRizeTicket(fldTicketID,fldCodeMoshtari, fldMatn,fldPath,fldDate,fldVaziat,fldType,fldKarbar,CreatedAt)
                                                        VALUES        ('" & TicketSqlValue(TicketID) & "','" & TicketSqlValue(CodeMoshtari) & "',N'" & TicketSqlValue(Matn) & "','" & TicketSqlValue(Path) & "'," &
                ShamsiDate & ",N'" & TicketSqlValue(strVaziat) & "',N'" & TicketSqlValue(Noe) & "',N'" & TicketSqlValue(User) & "',GETDATE())"

            AlmasObj.gAp(strQuery)

            Return 1


        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Edits only rows whose fldType is 'admin'. The result is the affected row count, so 0 means
    ''' no admin reply has that id, and -1 means the input was rejected.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateAdminTicketReply(AdminToken As String, MessageId As Long, Body As String) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse MessageId <= 0 OrElse String.IsNullOrWhiteSpace(Body) Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            Using cm As New SqlCommand("
UPDATE cyvirioo_almasaccounting.tblRizeTicket
SET fldMatn=@body
WHERE id=@id AND fldType='admin';
SELECT @@ROWCOUNT;", cn)
                cm.Parameters.Add("@id", SqlDbType.BigInt).Value = MessageId
                cm.Parameters.Add("@body", SqlDbType.NVarChar, -1).Value = Body.Trim()
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Permanently removes an admin reply under the same fldType restriction. The return codes are
    ''' the same as for the update.
    ''' </summary>
    <WebMethod()>
    Public Function DeleteAdminTicketReply(AdminToken As String, MessageId As Long) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse MessageId <= 0 Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            Using cm As New SqlCommand("
DELETE FROM cyvirioo_almasaccounting.tblRizeTicket
WHERE id=@id AND fldType='admin';
SELECT @@ROWCOUNT;", cn)
                cm.Parameters.Add("@id", SqlDbType.BigInt).Value = MessageId
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates the quick-reply table with its defaults if it does not exist. Every quick-reply
    ''' method calls this on its connection before its own statement.
    ''' </summary>
    Private Sub EnsureAdminQuickReplyTable(conn As SqlConnection)
        Using cm As New SqlCommand("
IF OBJECT_ID(N'dbo.tblAdminQuickReply', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.tblAdminQuickReply(
        ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
        Title nvarchar(200) NOT NULL,
        MessageText nvarchar(max) NOT NULL,
        Category nvarchar(100) NULL,
        DisplayOrder int NOT NULL CONSTRAINT DF_tblAdminQuickReply_DisplayOrder DEFAULT(0),
        UsageCount int NOT NULL CONSTRAINT DF_tblAdminQuickReply_UsageCount DEFAULT(0),
        IsActive bit NOT NULL CONSTRAINT DF_tblAdminQuickReply_IsActive DEFAULT(1),
        CreatedAt datetime2 NOT NULL CONSTRAINT DF_tblAdminQuickReply_CreatedAt DEFAULT(GETDATE()),
        UpdatedAt datetime2 NOT NULL CONSTRAINT DF_tblAdminQuickReply_UpdatedAt DEFAULT(GETDATE())
    );
END;", conn)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' If the token fails, the table has no columns at all. An empty search matches every row.
    ''' Otherwise the text is matched as a substring of the title, the message or the category, and
    ''' % or _ in it act as LIKE wildcards. Rows are ordered by DisplayOrder ascending, then by most
    ''' used, then by title.
    ''' </summary>
    <WebMethod()>
    Public Function GetAdminQuickReplies(AdminToken As String, SearchText As String, IncludeInactive As Boolean) As DataTable
        Dim dt As New DataTable("dtInfo")
        If Not TicketAdminAuthorized(AdminToken) Then Return dt
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureAdminQuickReplyTable(cn)
            Using cm As New SqlCommand("
SELECT ID,Title,MessageText,ISNULL(Category,N'') AS Category,DisplayOrder,UsageCount,
       IsActive,CreatedAt,UpdatedAt
FROM dbo.tblAdminQuickReply
WHERE (@includeInactive=1 OR IsActive=1)
  AND (@search=N'' OR Title LIKE N'%'+@search+N'%'
       OR MessageText LIKE N'%'+@search+N'%'
       OR Category LIKE N'%'+@search+N'%')
ORDER BY DisplayOrder,UsageCount DESC,Title;", cn)
                cm.Parameters.Add("@includeInactive", SqlDbType.Bit).Value = IncludeInactive
                cm.Parameters.Add("@search", SqlDbType.NVarChar, 500).Value = If(SearchText, String.Empty).Trim()
                Using rd = cm.ExecuteReader()
                    dt.Load(rd)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' An ID of 0 or less inserts and returns the new ID. Any other ID updates and returns that ID,
    ''' or 0 when no row matched. For example, an ID of -5 is clamped to 0 and inserts. Saving with
    ''' IsActive true is how a deleted reply comes back.
    ''' </summary>
    <WebMethod()>
    Public Function SaveAdminQuickReply(AdminToken As String, ID As Integer, Title As String, MessageText As String,
                                        Category As String, DisplayOrder As Integer, IsActive As Boolean) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse String.IsNullOrWhiteSpace(Title) OrElse String.IsNullOrWhiteSpace(MessageText) Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureAdminQuickReplyTable(cn)
            Using cm As New SqlCommand("
IF @id=0
BEGIN
    INSERT INTO dbo.tblAdminQuickReply
        (Title,MessageText,Category,DisplayOrder,IsActive)
    VALUES(@title,@message,@category,@displayOrder,@isActive);
    SELECT CAST(SCOPE_IDENTITY() AS int);
END
ELSE
BEGIN
    UPDATE dbo.tblAdminQuickReply
    SET Title=@title,MessageText=@message,Category=@category,
        DisplayOrder=@displayOrder,IsActive=@isActive,UpdatedAt=GETDATE()
    WHERE ID=@id;
    SELECT CASE WHEN @@ROWCOUNT=1 THEN @id ELSE 0 END;
END;", cn)
                ' Clamping here means negative IDs and negative display orders never reach the
                ' database.
                cm.Parameters.Add("@id", SqlDbType.Int).Value = Math.Max(0, ID)
                cm.Parameters.Add("@title", SqlDbType.NVarChar, 200).Value = Title.Trim()
                cm.Parameters.Add("@message", SqlDbType.NVarChar, -1).Value = MessageText.Trim()
                ' A missing category is stored as an empty string, not NULL, so the LIKE filter
                ' can still see it.
                cm.Parameters.Add("@category", SqlDbType.NVarChar, 100).Value = If(Category, String.Empty).Trim()
                cm.Parameters.Add("@displayOrder", SqlDbType.Int).Value = Math.Max(0, DisplayOrder)
                cm.Parameters.Add("@isActive", SqlDbType.Bit).Value = IsActive
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A soft delete: the row stays but becomes inactive and is hidden unless IncludeInactive is
    ''' set. Deleting again still returns 1, because the WHERE clause ignores IsActive.
    ''' </summary>
    <WebMethod()>
    Public Function DeleteAdminQuickReply(AdminToken As String, ID As Integer) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse ID <= 0 Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureAdminQuickReplyTable(cn)
            Using cm As New SqlCommand("
UPDATE dbo.tblAdminQuickReply
SET IsActive=0,UpdatedAt=GETDATE()
WHERE ID=@id;
SELECT @@ROWCOUNT;", cn)
                cm.Parameters.Add("@id", SqlDbType.Int).Value = ID
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts one use of an active reply, which raises it in the ordering of GetAdminQuickReplies
    ''' among replies with the same DisplayOrder. Returns 0 for an unknown or inactive ID.
    ''' </summary>
    <WebMethod()>
    Public Function UseAdminQuickReply(AdminToken As String, ID As Integer) As Integer
        If Not TicketAdminAuthorized(AdminToken) OrElse ID <= 0 Then Return -1
        Using cn As New SqlConnection(TicketConnectionString())
            cn.Open()
            EnsureAdminQuickReplyTable(cn)
            Using cm As New SqlCommand("
UPDATE dbo.tblAdminQuickReply
SET UsageCount=UsageCount+1,UpdatedAt=GETDATE()
WHERE ID=@id AND IsActive=1;
SELECT @@ROWCOUNT;", cn)
                cm.Parameters.Add("@id", SqlDbType.Int).Value = ID
                Return Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
    End Function

End Class
