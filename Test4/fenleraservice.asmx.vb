Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Web.Script.Serialization
Imports System.Threading
Imports calvoNia
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Configuration

<System.Web.Services.WebService(Namespace:="http://service.example/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
<ScriptService>
Partial Public Class fenleraservice
	Inherits System.Web.Services.WebService
    ''' <summary>
    ''' A Data Source of "." points SQL Server at the default instance on the local machine; every
    ''' connection string built in this class starts from this field.
    ''' </summary>
    Public MyIp As String = "."
	Private Const TicketOtpValiditySeconds As Integer = 120
	Private Const TicketOtpMaxAttempts As Integer = 5
	Private Const TicketOtpResendIntervalSeconds As Integer = 60
	Private Const TicketOtpMaxRequestsPerMobilePerHour As Integer = 5
	Private Const TicketOtpMaxRequestsPerIpPerHour As Integer = 20
	Private Const TicketSessionValidityDays As Integer = 30
	''' <summary>
	''' 30 × 1024 × 1024 = 31,457,280 bytes, so the attachment limit is 30 MiB.
	''' </summary>
	Private Const TicketAttachmentMaxSizeBytes As Long = 30L * 1024L * 1024L
	''' <summary>
	''' Each entry is lower-case and starts with a dot, so a value compared against this list must
	''' be in the same form.
	''' </summary>
	Private ReadOnly TicketAttachmentAllowedExtensions() As String = {
		".jpg", ".jpeg", ".png", ".gif", ".bmp", ".webp", ".heic", ".heif",
		".mp3", ".wav", ".m4a", ".aac", ".ogg", ".flac", ".wma", ".opus", ".amr",
		".mp4", ".mov", ".avi", ".mkv", ".webm", ".wmv", ".m4v", ".3gp",
		".pdf", ".doc", ".docx", ".xls", ".xlsx", ".txt", ".zip", ".rar"}
	''' <summary>
	''' Doubles each single quote so the value can sit inside a T-SQL string literal, for example
	''' O'Neil becomes O''Neil; Nothing comes back as an empty string.
	''' </summary>
	Private Function TicketSqlValue(value As String) As String
		Return If(value, String.Empty).Replace("'", "''")
	End Function
	''' <summary>
	''' Returns False when the TicketAdminToken app setting is missing or blank, so an empty token
	''' can never match. Otherwise the comparison is ordinal, which makes it case-sensitive.
	''' </summary>
	Private Function TicketAdminAuthorized(token As String) As Boolean
		Dim expected = Convert.ToString(ConfigurationManager.AppSettings("TicketAdminToken"))
		Return Not String.IsNullOrWhiteSpace(expected) AndAlso String.Equals(token, expected, StringComparison.Ordinal)
	End Function
	''' <summary>
	''' Uses the same server, catalog and integrated login as the support-payment methods below, so
	''' ticket data and sales data live in one database.
	''' </summary>
	Private Function TicketConnectionString() As String
		Return "Data Source=" & MyIp & ";Initial Catalog=cyvirioo_almasaccounting;Integrated Security=True;Connect Timeout=30"
	End Function
	''' <summary>
	''' Every statement is guarded by an existence check, so the batch can run on each call. The
	''' closing UPDATE copies the ToUser of an active referral into the matching assignment row, so
	''' OwnerUser always reflects the latest live referral.
	''' </summary>
	Private Sub EnsureTicketWorkflowTables(conn As SqlClient.SqlConnection)
		Using c As New SqlClient.SqlCommand("
IF OBJECT_ID(N'dbo.SupportTicketAssignments', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SupportTicketAssignments(
        TicketId bigint NOT NULL PRIMARY KEY,
        OwnerUser nvarchar(100) NOT NULL,
        AssignedAt datetime NOT NULL DEFAULT(GETDATE())
    );
END;
IF OBJECT_ID(N'dbo.SupportTicketReferrals', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SupportTicketReferrals(
        ReferralId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
        TicketId bigint NOT NULL,
        FromUser nvarchar(100) NOT NULL,
        ToUser nvarchar(100) NOT NULL,
        IsActive bit NOT NULL DEFAULT(1),
        ReferredAt datetime NOT NULL DEFAULT(GETDATE())
    );
END;
IF OBJECT_ID(N'dbo.SupportTicketInternalMessages', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SupportTicketInternalMessages(
        MessageId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
        TicketId bigint NOT NULL,
        SenderUser nvarchar(100) NOT NULL,
        Body nvarchar(max) NOT NULL,
        AttachmentPath nvarchar(1000) NULL,
        CreatedAt datetime NOT NULL DEFAULT(GETDATE())
    );
END;
IF COL_LENGTH(N'dbo.SupportTicketInternalMessages', N'AttachmentPath') IS NULL
BEGIN
    ALTER TABLE dbo.SupportTicketInternalMessages ADD AttachmentPath nvarchar(1000) NULL;
END;

UPDATE a
SET OwnerUser=r.ToUser
FROM dbo.SupportTicketAssignments a
INNER JOIN dbo.SupportTicketReferrals r ON r.TicketId=a.TicketId AND r.IsActive=1
WHERE a.OwnerUser<>r.ToUser;", conn)
			' Runs on the caller's connection, which must already be open.
			c.ExecuteNonQuery()
		End Using
	End Sub
	''' <summary>
	''' Closes tickets left in the 'answer' state after staff replied and the customer stayed silent
	''' for seven days. The method opens and disposes its own connection.
	''' </summary>
	Private Sub AutoCloseUnansweredTickets()
		Using conn As New SqlClient.SqlConnection(TicketConnectionString())
			conn.Open()
			' CreatedAt is added by a batch of its own: SQL Server compiles a whole batch before it
			' runs it, so a batch that adds the column cannot also use it.
			Using a As New SqlClient.SqlCommand("
IF OBJECT_ID(N'cyvirioo_almasaccounting.tblRizeTicket', N'U') IS NOT NULL
   AND COL_LENGTH(N'cyvirioo_almasaccounting.tblRizeTicket', N'CreatedAt') IS NULL
        ALTER TABLE cyvirioo_almasaccounting.tblRizeTicket ADD CreatedAt DATETIME2 NULL;", conn)
				a.ExecuteNonQuery()
			End Using
			' Rows without a CreatedAt are stamped with the current time first, so their seven
			' days start counting now. The close rule then looks only at the message with the
			' highest id: for example, an admin reply stamped eight days ago closes the ticket,
			' but a later customer message keeps it open.
			Using c As New SqlClient.SqlCommand("
IF OBJECT_ID(N'cyvirioo_almasaccounting.tblMainTicket', N'U') IS NOT NULL
   AND OBJECT_ID(N'cyvirioo_almasaccounting.tblRizeTicket', N'U') IS NOT NULL
BEGIN
    UPDATE cyvirioo_almasaccounting.tblRizeTicket
    SET CreatedAt=GETDATE()
    WHERE CreatedAt IS NULL;

    UPDATE t
    SET fldVaziat='end'
    FROM cyvirioo_almasaccounting.tblMainTicket t
    CROSS APPLY (
        SELECT TOP (1) r.fldType, r.CreatedAt
        FROM cyvirioo_almasaccounting.tblRizeTicket r
        WHERE r.fldTicketID=t.id
        ORDER BY r.id DESC
    ) lastMessage
    WHERE ISNULL(t.fldVaziat,'')='answer'
      AND lastMessage.fldType='admin'
      AND lastMessage.CreatedAt IS NOT NULL
      AND lastMessage.CreatedAt <= DATEADD(DAY,-7,GETDATE());
END;", conn)
				' The update scans every open ticket and its latest message, so it gets two
				' minutes instead of the default 30 seconds.
				c.CommandTimeout = 120
				c.ExecuteNonQuery()
			End Using
		End Using
	End Sub
	''' <summary>
	''' Builds a table named dtInfo that has columns but no rows. Its ten columns give callers a
	''' fixed shape for a ticket work list, even when nothing is found.
	''' </summary>
	Private Function EmptyTicketWorkTable() As DataTable
		Dim dt As New DataTable("dtInfo")
		dt.Columns.Add("id", GetType(Long))
		dt.Columns.Add("fldCodeMoshtari", GetType(String))
		dt.Columns.Add("fldOnvan", GetType(String))
		dt.Columns.Add("fldDate", GetType(String))
		dt.Columns.Add("fldVaziat", GetType(String))
		dt.Columns.Add("fldNoe", GetType(String))
		dt.Columns.Add("OwnerUser", GetType(String))
		dt.Columns.Add("ReferralIndicator", GetType(String))
		dt.Columns.Add("IsOwner", GetType(Boolean))
		dt.Columns.Add("WorkListType", GetType(String))
		Return dt
	End Function
	''' <summary>
	''' The three seed rows (vip 30, noghre 15, bronz 5) go in only when the table is first created.
	''' Limits edited later are never overwritten.
	''' </summary>
	Private Sub EnsureTicketMonthlyLimitTable(conn As SqlClient.SqlConnection)
		Using c As New SqlClient.SqlCommand("
IF OBJECT_ID(N'dbo.tblTicketMonthlyLimit', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.tblTicketMonthlyLimit(
        ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
        SupportLevel nvarchar(30) NOT NULL UNIQUE,
        MonthlyLimit int NOT NULL
    );
    INSERT INTO dbo.tblTicketMonthlyLimit(SupportLevel,MonthlyLimit)
    VALUES(N'vip',30),(N'noghre',15),(N'bronz',5);
END;", conn)
			c.ExecuteNonQuery()
		End Using
	End Sub
	''' <summary>
	''' Returns a single row that holds the level, the limit, the used count, the remaining count
	''' and the CanCreate flag. The caller must pass a non-null code, because Trim is called on it.
	''' </summary>
	Private Function TicketQuotaInfo(codeMoshtari As String) As DataTable
		Dim dt As New DataTable("dtInfo")
		Using conn As New SqlClient.SqlConnection(TicketConnectionString())
			conn.Open()
			EnsureTicketMonthlyLimitTable(conn)
			' Keeps the first six characters of the date string that clShamsi returns. The query
			' compares them with the first six characters of each ticket's fldDate.
			Dim currentMonth = (New clShamsi).CurrentFullJalaliDate().ToString().Substring(0, 6)
			' A customer with no fldTypeSupport falls back to 'bronz', whether the row is missing
			' or its value is NULL. A level with no limit row gets a limit of 0 and cannot create
			' tickets. Example: bronz with 3 tickets this month gives Remaining 2 and CanCreate 1;
			' with 6 tickets it gives Remaining 0 and CanCreate 0.
			Using c As New SqlClient.SqlCommand("
DECLARE @level nvarchar(30)=ISNULL((
    SELECT TOP (1) LOWER(LTRIM(RTRIM(fldTypeSupport)))
    FROM dbo.tblCodeNarmafzar WHERE fldCodeNarmafzar=@code
),N'bronz');
DECLARE @limit int=ISNULL((SELECT MonthlyLimit FROM dbo.tblTicketMonthlyLimit WHERE SupportLevel=@level),0);
DECLARE @used int=(SELECT COUNT(*) FROM cyvirioo_almasaccounting.tblMainTicket
                   WHERE fldCodeMoshtari=@code AND LEFT(CONVERT(varchar(20),fldDate),6)=@month);
SELECT @level AS SupportLevel,@limit AS MonthlyLimit,@used AS UsedCount,
       CASE WHEN @limit>@used THEN @limit-@used ELSE 0 END AS RemainingCount,
       CAST(CASE WHEN @used<@limit THEN 1 ELSE 0 END AS bit) AS CanCreate;", conn)
				c.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = codeMoshtari.Trim()
				c.Parameters.Add("@month", SqlDbType.VarChar, 6).Value = currentMonth
				Using r = c.ExecuteReader()
					dt.Load(r)
				End Using
			End Using
		End Using
		Return dt
	End Function
	<WebMethod()>
	Public Function GetTicketQuotaInfo(CodeMoshtari As String) As DataTable
		' A blank code returns an empty dtInfo table with no columns at all, not the quota row
		' shape.
		If String.IsNullOrWhiteSpace(CodeMoshtari) Then Return New DataTable("dtInfo")
		Return TicketQuotaInfo(CodeMoshtari)
	End Function
    ''' <summary>
    ''' Sends the string as the whole raw response, bypassing the web-service serializer.
    ''' Response.End raises a ThreadAbortException, so no code after a call to this method runs.
    ''' </summary>
    Private Sub setOutput(Output As String)
        Context.Response.Clear()
        Context.Response.Write(Output)
        Context.Response.Flush()
        Context.Response.SuppressContent = True
        Context.Response.End()
    End Sub
    ''' <summary>
    ''' Returns the fldJameKol of the customer's newest 'new' calculation row (highest ID). It
    ''' returns 0 when the number is blank, no such row exists or the value is NULL.
    ''' </summary>
    <WebMethod()>
    Public Function mablagheposhtibani(ShomareMoshtari As String) As Decimal
        If String.IsNullOrWhiteSpace(ShomareMoshtari) Then Return 0D

        Dim conStr As String =
            "Data Source=" & MyIp &
            ";Initial Catalog=cyvirioo_almasaccounting" &
            ";Integrated Security=True" &
            ";Connect Timeout=30"

        Using con As New SqlClient.SqlConnection(conStr)
            Using cmd As New SqlClient.SqlCommand("
SELECT TOP (1) fldJameKol
FROM dbo.tblAutoSupportCalculate
WHERE fldShomareMoshtari = @ShomareMoshtari
  AND fldVaziat = N'new'
ORDER BY ID DESC;", con)

                cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = ShomareMoshtari.Trim()
                con.Open()

                Dim result = cmd.ExecuteScalar()
                If result Is Nothing OrElse result Is DBNull.Value Then Return 0D

                Return Convert.ToDecimal(result)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Hands the fixed query to GetSupportSettingList and returns that method's string unchanged.
    ''' </summary>
    <WebMethod()>
    Public Function sathbandimoshtarian() As String
        Return GetSupportSettingList(
            "SELECT ID, fldLevel, fldPercent FROM dbo.tblSupportCustomerLevelPercent ORDER BY ID"
        )
    End Function
    ''' <summary>
    ''' Resolves the customer's accounting code from the sales database, then asks the accounting
    ''' database for that code's balance. Only a credit is returned; a debt or any failed lookup
    ''' gives 0.
    ''' </summary>
    <WebMethod()>
    Public Function mandeEtebarPoshtibani(ShomareMoshtari As String) As Decimal
        If String.IsNullOrWhiteSpace(ShomareMoshtari) Then Return 0D
        Dim salesConStr As String =
            "Data Source=" & MyIp &
            ";Initial Catalog=cyvirioo_almasaccounting" &
            ";Integrated Security=True" &
            ";Connect Timeout=30"
        ' The sales connection stays open for the whole method, because the fallback lookup and
        ' the write-back further down still use it while the accounting connection is open.
        Using salesCon As New SqlClient.SqlConnection(salesConStr)
            salesCon.Open()
            Dim accountingIdentity As String
            Using cmd As New SqlClient.SqlCommand("
SELECT TOP (1) fldCodeMoshtariHesabdari
FROM dbo.tblAutoSupportCalculate
WHERE fldShomareMoshtari = @ShomareMoshtari
  AND fldVaziat = N'new'
ORDER BY ID DESC;", salesCon)
                cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = ShomareMoshtari.Trim()
                Dim result = cmd.ExecuteScalar()
                If result Is Nothing OrElse result Is DBNull.Value Then Return 0D
                accountingIdentity = Convert.ToString(result).Trim()
            End Using
            ' A code that is empty after trimming is treated the same as no calculation row.
            If accountingIdentity = "" Then Return 0D
            Dim accountingConStr As String =
                "Data Source=" & MyIp &
                ";Initial Catalog=hesabdari-Belneno-New" &
                ";Persist Security Info=True;User ID=dbuser2;Password=YOUR_DB_PASSWORD;TrustServerCertificate=True;Connect Timeout=30"
            Using accountingCon As New SqlClient.SqlConnection(accountingConStr)
                accountingCon.Open()
                Dim accountingCode As Long
                ' A code that is not a positive number is rebuilt in two steps: the invoice number
                ' comes from tblCodeNarmafzar in the sales database, and that invoice's
                ' fldCodeTafsili comes from tblRizeForoosh in the accounting database.
                If Not Long.TryParse(accountingIdentity, accountingCode) OrElse accountingCode <= 0 Then
                    Dim factorNumber As Long
                    Using factorCmd As New SqlClient.SqlCommand("SELECT TOP (1) fldShomareFactor FROM dbo.tblCodeNarmafzar WHERE fldCodeNarmafzar=@ShomareMoshtari AND fldShomareFactor IS NOT NULL;", salesCon)
                        factorCmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = ShomareMoshtari.Trim()
                        Dim factorResult = factorCmd.ExecuteScalar()
                        If factorResult Is Nothing OrElse factorResult Is DBNull.Value OrElse Not Long.TryParse(Convert.ToString(factorResult), factorNumber) Then Return 0D
                    End Using
                    Using codeCmd As New SqlClient.SqlCommand("SELECT TOP (1) fldCodeTafsili FROM dbo.tblRizeForoosh WHERE fldShomareFactor=@FactorNumber;", accountingCon)
                        codeCmd.Parameters.Add("@FactorNumber", SqlDbType.BigInt).Value = factorNumber
                        Dim codeResult = codeCmd.ExecuteScalar()
                        If codeResult Is Nothing OrElse codeResult Is DBNull.Value OrElse Not Long.TryParse(Convert.ToString(codeResult), accountingCode) Then Return 0D
                        accountingIdentity = accountingCode.ToString()
                    End Using
                    ' Writes the resolved code back only to 'new' rows whose code is NULL or not
                    ' positive. Later calls then take the direct path and skip this lookup.
                    Using codeCmd As New SqlClient.SqlCommand("
UPDATE dbo.tblAutoSupportCalculate
SET fldCodeMoshtariHesabdari=@AccountingCode
WHERE fldShomareMoshtari=@ShomareMoshtari AND fldVaziat=N'new' AND ISNULL(fldCodeMoshtariHesabdari, 0) <= 0;", salesCon)
                        codeCmd.Parameters.Add("@AccountingCode", SqlDbType.BigInt).Value = accountingCode
                        codeCmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = ShomareMoshtari.Trim()
                        codeCmd.ExecuteNonQuery()
                    End Using
                End If
                ' MandeTafzili reports the balance through the @Mande output parameter; @Sanad is
                ' always passed the fixed value 99999999.
                Using cmd As New SqlClient.SqlCommand("dbo.MandeTafzili", accountingCon)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@CodeTafzili", SqlDbType.NVarChar, 10).Value = accountingIdentity
                    cmd.Parameters.Add("@Sanad", SqlDbType.BigInt).Value = 99999999L
                    Dim parMande As SqlClient.SqlParameter = cmd.Parameters.Add("@Mande", SqlDbType.BigInt)
                    parMande.Direction = ParameterDirection.Output
                    cmd.ExecuteNonQuery()
                    Dim accountingBalance As Decimal = If(parMande.Value Is DBNull.Value, 0D, Convert.ToDecimal(parMande.Value))
                    ' The sign is flipped so that credit becomes positive. Example: a Mande of
                    ' -250000 returns 250000, while a Mande of 1000 becomes -1000 and returns 0.
                    Dim customerBalance As Decimal = accountingBalance * -1
                    If customerBalance > 0 Then
                        Return customerBalance
                    Else
                        Return 0D
                    End If
                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Like sathbandimoshtarian, this returns GetSupportSettingList's output for a fixed query on
    ''' the discount table.
    ''' </summary>
    <WebMethod()>
    Public Function darsadtakhfif() As String
        Return GetSupportSettingList(
            "SELECT ID, fldDuration, fldPercent, fldInstallmentMonths FROM dbo.tblSupportDiscountPercent ORDER BY ID"
        )
    End Function
	''' <summary>
	''' Books a support payment in one transaction. It splits the net amount into payment-link
	''' installments, marks the calculation row 'payed', extends the expiry date by one year, sets
	''' the support level and records the sales invoice. It returns "OK|invoiceId|newExpireDate" on
	''' success, and "ERROR|" with a message otherwise.
	''' </summary>
	<WebMethod()>
	Public Function sabtePardakhtePoshtibani(ShomareMoshtari As String, MablaghKhales As Decimal,
											  MablaghFactor As Decimal, TedadAghsat As Integer,
											  SathPoshtibani As String) As String
		If String.IsNullOrWhiteSpace(ShomareMoshtari) Then Return "ERROR|شماره مشتری معتبر نیست."
		If MablaghKhales < 0D Then Return "ERROR|مبلغ قابل پرداخت معتبر نیست."
		If MablaghFactor <= 0D OrElse MablaghFactor < MablaghKhales Then Return "ERROR|مبلغ فاکتور معتبر نیست."
		' A count below one is raised to one, so the division further down never divides by zero.
		If TedadAghsat < 1 Then TedadAghsat = 1

		Dim customerNumber As String = ShomareMoshtari.Trim()
		Dim SelectedSupportLevel As String = NormalizeSupportLevel(SathPoshtibani)
		If SelectedSupportLevel = "" Then Return "ERROR|سطح پشتیبانی انتخاب" & ChrW(&H200C) & "شده معتبر نیست."

		Dim salesConStr = "Data Source=" & MyIp & ";Initial Catalog=cyvirioo_almasaccounting;Integrated Security=True;Connect Timeout=30"

		Using salesCon As New SqlClient.SqlConnection(salesConStr)
			salesCon.Open()
			' Any exception thrown inside this block rolls back every command run with this
			' transaction. Its message then becomes the text after "ERROR|".
			Using transaction = salesCon.BeginTransaction()
				Try
					Dim invoiceId As Long
					Dim accountingCustomerCode As Long
					Dim invoiceServerDate As Date

					' UPDLOCK with HOLDLOCK keeps the newest 'new' row locked until commit, so two
					' calls for the same customer cannot both process it. A NULL accounting code
					' makes Convert.ToInt64 throw, which rolls back the whole payment.
					Using cmd As New SqlClient.SqlCommand("
SELECT TOP (1) ID, fldCodeMoshtariHesabdari, GETDATE() AS ServerDate
FROM dbo.tblAutoSupportCalculate WITH (UPDLOCK, HOLDLOCK)
WHERE fldShomareMoshtari = @ShomareMoshtari AND fldVaziat = N'new'
ORDER BY ID DESC;", salesCon, transaction)
						cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = customerNumber

						' The reader must be closed before the next command runs on this
						' connection, and the Using block ends it at this point.
						Using reader = cmd.ExecuteReader()
							If Not reader.Read() Then Throw New Exception("صورتحساب جدیدی برای این مشتری وجود ندارد.")
							invoiceId = Convert.ToInt64(reader("ID"))
							accountingCustomerCode = Convert.ToInt64(reader("fldCodeMoshtariHesabdari"))
							invoiceServerDate = Convert.ToDateTime(reader("ServerDate"))
						End Using
					End Using

					' Installments are keyed by customer and calculation ID in fldVam. Finding any
					' existing one aborts the call, so the same calculation is never split twice.
					Using cmdExisting As New SqlClient.SqlCommand("
SELECT COUNT(1) FROM dbo.tblAghsatOnline
WHERE fldCodeMoshtari = @ShomareMoshtari AND fldVam = @CalculationId;", salesCon, transaction)
						cmdExisting.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = customerNumber
						cmdExisting.Parameters.Add("@CalculationId", SqlDbType.BigInt).Value = invoiceId
						If Convert.ToInt32(cmdExisting.ExecuteScalar()) > 0 Then
							Throw New Exception("اقساط این صورتحساب قبلاً ارسال شده است.")
						End If
					End Using

					' A net amount of zero creates no installments or payment links, but the rest
					' of the booking still runs.
					If MablaghKhales > 0D Then
						Dim installmentAmount = Decimal.Floor(MablaghKhales / TedadAghsat)
						Dim allocatedAmount As Decimal = 0D
						For i As Integer = 1 To TedadAghsat
							' Every installment except the last is the floored share; the last
							' takes whatever remains. Example: 1,000,000 over 3 gives 333,333,
							' 333,333 and 333,334, so the parts always add up to MablaghKhales.
							Dim currentAmount As Decimal = If(i = TedadAghsat, MablaghKhales - allocatedAmount, installmentAmount)
							Dim paymentId = SaveSupportPay(salesCon, transaction, "پشتیبانی " & customerNumber, customerNumber, currentAmount)
							If paymentId <= 0 Then Throw New Exception("ایجاد لینک پرداخت قسط " & i & " ناموفق بود.")
							' Installment i falls due i-1 months after the server date, so the
							' first one is due on the booking day.
							Dim dueDate = ToJalaliNumber(invoiceServerDate.AddMonths(i - 1))
							If SaveSupportInstallment(salesCon, transaction, customerNumber, invoiceId, i, dueDate, paymentId) <= 0 Then
								Throw New Exception("ثبت سررسید قسط " & i & " ناموفق بود.")
							End If
							allocatedAmount += currentAmount
						Next
					End If

					' Server time is used, not web-server time, so the due dates and the new
					' expiry come from the same clock as the locked row.
					Dim newExpireDate = ToJalaliNumber(invoiceServerDate.AddYears(1))

					Using cmd As New SqlClient.SqlCommand("
UPDATE dbo.tblAutoSupportCalculate
SET fldVaziat = N'payed'
WHERE ID = @CalculationId AND fldShomareMoshtari = @ShomareMoshtari AND fldVaziat = N'new';", salesCon, transaction)
						cmd.Parameters.Add("@CalculationId", SqlDbType.BigInt).Value = invoiceId
						cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = customerNumber
						' Exactly one row must change. The WHERE clause repeats the 'new' check,
						' so any other count aborts the booking.
						If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("وضعیت صورتحساب قابل تغییر نیست.")
					End Using

					' The catalog here is almasaccounting, not the cyvirioo_almasaccounting of the
					' connection string. If no renewal row matches the customer, the booking rolls
					' back.
					Using cmdExpire As New SqlClient.SqlCommand("
UPDATE almasaccounting.tblTamdid
SET fldDateEngheza = @ExpirationDate
WHERE fldCodeMoshtari = @ShomareMoshtari;", salesCon, transaction)
						cmdExpire.Parameters.Add("@ExpirationDate", SqlDbType.Int).Value = newExpireDate
						cmdExpire.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = customerNumber
						If cmdExpire.ExecuteNonQuery() < 1 Then Throw New Exception("رکورد تمدید مشتری پیدا نشد.")
					End Using

					' This runs on its own connection and swallows its own errors. Its change is
					' not part of this transaction and stays in place even if a later step rolls
					' back.
					ActivateCustomerTabletServer(salesCon, transaction, customerNumber)

					' The value written is the level that NormalizeSupportLevel returned; a blank
					' result was already rejected before the connection opened.
					Using cmdSupportLevel As New SqlClient.SqlCommand("
UPDATE dbo.tblCodeNarmafzar
SET fldTypeSupport = @SupportLevel
WHERE fldCodeNarmafzar = @ShomareMoshtari;", salesCon, transaction)
						cmdSupportLevel.Parameters.Add("@SupportLevel", SqlDbType.NVarChar, 20).Value = SelectedSupportLevel
						cmdSupportLevel.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = customerNumber
						If cmdSupportLevel.ExecuteNonQuery() < 1 Then Throw New Exception("رکورد کد نرم" & ChrW(&H200C) & "افزار مشتری پیدا نشد.")
					End Using

					' This runs last before the commit, so an exception thrown from it still rolls
					' back all the sales-database changes above.
					SaveSupportSalesInvoice(accountingCustomerCode, invoiceId, MablaghFactor, invoiceServerDate)

					transaction.Commit()
					Return "OK|" & invoiceId & "|" & newExpireDate
				Catch ex As Exception
					transaction.Rollback()
					Return "ERROR|" & ex.Message
				End Try
			End Using
		End Using
	End Function

    ''' <summary>
    ''' Renews a tablet server once an online payment arrives, by finding the customer behind the
    ''' payment record. The result always starts with "OK", so a caller cannot tell a skip apart
    ''' from a failure.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Function RenewTabletServerByOnlinePayment(IDFromTableT As Long) As String
        Try
            If IDFromTableT <= 0 Then Return "OK|SKIP"

            Dim salesConStr As String =
                "Data Source=" & MyIp &
                ";Initial Catalog=cyvirioo_almasaccounting" &
                ";Integrated Security=True" &
                ";Connect Timeout=30"

            Using salesCon As New SqlClient.SqlConnection(salesConStr)
                salesCon.Open()

                Dim customerNumber As String = ""
                Using cmdCustomer As New SqlClient.SqlCommand("
SELECT TOP (1) CONVERT(nvarchar(50), fldCodeMoshtari)
FROM dbo.tblAghsatOnline
WHERE IDFromTableT = @IDFromTableT;", salesCon)
                    cmdCustomer.Parameters.Add("@IDFromTableT", SqlDbType.BigInt).Value = IDFromTableT
                    Dim objResult = cmdCustomer.ExecuteScalar()
                    If objResult IsNot Nothing AndAlso objResult IsNot DBNull.Value Then
                        customerNumber = Convert.ToString(objResult).Trim()
                    End If
                End Using

                ' No matching installment row, or an empty customer number, gives "OK|SKIP".
                If String.IsNullOrWhiteSpace(customerNumber) Then Return "OK|SKIP"

                ' ActivateCustomerTabletServer swallows its own failures, so "OK|customer"
                ' confirms only that the customer was found, not that the update happened.
                ActivateCustomerTabletServer(salesCon, Nothing, customerNumber)
                Return "OK|" & customerNumber
            End Using
        Catch
            ' Any exception, including a failure to connect, is reported as a skip.
            Return "OK|SKIP"
        End Try
    End Function

    ''' <summary>
    ''' Clears a leading 'O' from every FldImei of the customer in the online database; for example,
    ''' O123456 becomes 123456. The connection and transaction arguments are ignored, because the
    ''' method opens its own connection. Blank input and all errors end silently.
    ''' </summary>
    Private Sub ActivateCustomerTabletServer(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction, customerNumber As String)
        Try
            If String.IsNullOrWhiteSpace(customerNumber) Then Return

            Dim onlineConStr As String =
                "Data Source=server.example,53021" &
                ";Initial Catalog=cyvirioo_online" &
                ";Persist Security Info=True" &
                ";User ID=dbuser" &
                ";Password=YOUR_DB_PASSWORD" &
                ";TrustServerCertificate=True" &
                ";Connect Timeout=30"

            Using onlineCon As New SqlClient.SqlConnection(onlineConStr)
                onlineCon.Open()
                ' The LIKE filter makes the update touch only values that still start with O, so
                ' running it twice leaves them unchanged. SUBSTRING may ask for one character
                ' beyond the end, which it simply truncates.
                Using cmd As New SqlClient.SqlCommand("
UPDATE dbo.TblMain
SET FldImei = SUBSTRING(FldImei, 2, LEN(FldImei))
WHERE FldImei LIKE N'O%'
  AND fldCodeMoshtari = @CustomerNumber;", onlineCon)
                    cmd.CommandTimeout = 240
                    cmd.Parameters.Add("@CustomerNumber", SqlDbType.NVarChar, 50).Value = customerNumber.Trim()
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Finds a procedure by name, ignoring case, and returns it quoted as [schema].[name].
    ''' Preferred schema matches come first, then dbo, then any other schema; an empty string means
    ''' no match.
    ''' </summary>
    Private Function TryResolveStoredProcedureName(connection As SqlClient.SqlConnection,
                                                   transaction As SqlClient.SqlTransaction,
                                                   procedureName As String,
                                                   preferredSchema As String) As String
        ' Example: for InsertPay found in both dbo and the preferred schema, the CASE ranks the
        ' preferred schema 0 and dbo 1, so the preferred schema's procedure is returned.
        Using cmd As New SqlClient.SqlCommand("
SELECT TOP (1) QUOTENAME(SCHEMA_NAME(schema_id)) + N'.' + QUOTENAME(name)
FROM sys.procedures
WHERE name COLLATE Latin1_General_100_CI_AS = @ProcedureName
ORDER BY CASE WHEN SCHEMA_NAME(schema_id) = @PreferredSchema THEN 0
              WHEN SCHEMA_NAME(schema_id) = N'dbo' THEN 1
              ELSE 2 END;", connection, transaction)
            cmd.Parameters.Add("@ProcedureName", SqlDbType.NVarChar, 128).Value = procedureName
            cmd.Parameters.Add("@PreferredSchema", SqlDbType.NVarChar, 128).Value = preferredSchema

            Dim result = cmd.ExecuteScalar()
            If result Is Nothing OrElse result Is DBNull.Value Then Return ""
            Return Convert.ToString(result)
        End Using
    End Function

    ''' <summary>
    ''' Creates one payment link through the InsertPay procedure, found with
    ''' ResolveStoredProcedureName, inside the caller's transaction. It returns the new ID, and
    ''' sabtePardakhtePoshtibani treats any value of zero or less as a failure.
    ''' </summary>
    Private Function SaveSupportPay(connection As SqlClient.SqlConnection,
                                    transaction As SqlClient.SqlTransaction,
                                    customerName As String,
                                    mobile As String,
                                    amount As Decimal) As Long
        Using cmd As New SqlClient.SqlCommand(ResolveStoredProcedureName(connection, transaction, "InsertPay"), connection, transaction)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 240
            cmd.Parameters.AddWithValue("@Name", customerName)
            cmd.Parameters.AddWithValue("@Mobile", mobile)
            ' The amount is divided by 10 and sent as invariant-culture text, so the decimal
            ' separator is always a dot. Example: 333,334 becomes "33333.4".
            cmd.Parameters.AddWithValue("@Price", (amount / 10D).ToString(CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("@Link", "https://pay.example/Home/Payment")
            cmd.Parameters.Add("@flagSabt", SqlDbType.Int).Direction = ParameterDirection.Output
            cmd.Parameters.Add("@IDOutPut", SqlDbType.Int).Direction = ParameterDirection.Output
            cmd.ExecuteNonQuery()
            ' If the procedure leaves @IDOutPut NULL, Convert.ToInt64 throws, and the caller's
            ' transaction rolls back.
            Return Convert.ToInt64(cmd.Parameters("@IDOutPut").Value)
        End Using
    End Function

End Class
