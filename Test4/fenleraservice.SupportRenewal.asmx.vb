' Resolves customers, prices support-level upgrades and records support renewals across two SQL
' Server databases. One database holds customers and levels, the other holds accounting.
' ResolveCustomerNumber first tries the input as a customer code, then as an accounting party code
' whose sales invoices link back to a customer. GetKharidOnlineUpgradeInfo compares the current
' level's price and module set with each allowed target level and returns JSON rows, or a plain
' status string. The private helpers save installments in a caller-supplied transaction and post a
' one-line sales invoice, deduplicated, inside their own serializable transaction, with dates
' stored as eight-digit Jalali numbers.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports System.Data
Imports System.Collections.Generic
Imports System.Text
Imports System.Web.UI
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    Private Function SaveSupportInstallment(connection As SqlConnection, transaction As SqlTransaction, customerNumber As String,
                                  calculationId As Long, installmentNumber As Integer, dueDate As Integer,
                                  paymentId As Long) As Long
        ' The resolved name comes back already quoted with its schema, so it can be used as the
        ' CommandText of a StoredProcedure command without further escaping.
        Using command As New SqlCommand(ResolveStoredProcedureName(connection, transaction, "SaveAghsatOnline"), connection, transaction)
            command.CommandType = CommandType.StoredProcedure
            command.CommandTimeout = 240
            command.Parameters.AddWithValue("@fldCodeMoshtari", customerNumber)
            command.Parameters.AddWithValue("@fldVam", calculationId)
            command.Parameters.AddWithValue("@fldGhest", installmentNumber)
            command.Parameters.AddWithValue("@fldDate", dueDate)
            command.Parameters.AddWithValue("@IDFromTableT", paymentId)
            ' Output parameters must be added before execution so that their values are filled in
            ' afterwards.
            command.Parameters.Add("@flagSabt", SqlDbType.Int).Direction = ParameterDirection.Output
            command.Parameters.Add("@IDOutPut", SqlDbType.Int).Direction = ParameterDirection.Output
            command.ExecuteNonQuery()
            ' The Int output is widened to Long. If the procedure leaves @IDOutPut as NULL,
            ' Convert.ToInt64 throws on the DBNull value.
            Return Convert.ToInt64(command.Parameters("@IDOutPut").Value)
        End Using
    End Function

    ''' <summary>
    ''' Posts a single sales invoice for a renewal into the accounting database on its own
    ''' connection and transaction, independent of any transaction the caller holds. The invoice
    ''' description, which embeds calculationId, is the duplicate key: if an invoice with that exact
    ''' description already exists, the method returns without inserting.
    ''' </summary>
    Private Sub SaveSupportSalesInvoice(accountingCustomerCode As Long, calculationId As Long,
                                        invoiceAmount As Decimal, serverDate As Date)
        ' Codes of zero or below are rejected before any connection is opened.
        If accountingCustomerCode <= 0 Then
            Throw New Exception("کد مشتری در نرم‌افزار حسابداری معتبر نیست.")
        End If

        ' Because this text is the deduplication key, changing its wording would let calculations
        ' that were already invoiced be posted a second time. For example, calculationId 57 yields
        ' a description ending in "57".
        Dim description As String = "تمدید پشتیبانی آنلاین - صورتحساب " & calculationId
        Dim accountingConnectionString As String = "Data Source=" & MyIp & ";Initial Catalog=hesabdari-Parsik-New;Persist Security Info=True;User ID=fenlera2;Password=YOUR_DB_PASSWORD;TrustServerCertificate=True;Connect Timeout=30"
        Using connection As New SqlConnection(accountingConnectionString)
            connection.Open()
            ' Serializable isolation keeps range locks on the rows read by the duplicate check
            ' until commit, so a concurrent call for the same calculation waits and cannot slip in
            ' a matching invoice between the check and the insert.
            Using transaction As SqlTransaction = connection.BeginTransaction(IsolationLevel.Serializable)
                Try
                    Using checkCommand As New SqlCommand("SELECT COUNT(1) FROM dbo.tblForoosh WHERE fldSharhFactor=@Description;", connection, transaction)
                        checkCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 250).Value = description
                        ' A duplicate means nothing was written; the commit only ends the
                        ' transaction and releases its locks. Exit Sub still disposes the
                        ' transaction and the connection through the Using blocks.
                        If Convert.ToInt32(checkCommand.ExecuteScalar()) > 0 Then
                            transaction.Commit()
                            Exit Sub
                        End If
                    End Using

                    Dim factorNumber As Long
                    ' The next invoice number is the current maximum plus one, for example 1200 →
                    ' 1201, or 1 on an empty table because of ISNULL(…,0). UPDLOCK and HOLDLOCK
                    ' keep that range locked until commit, so a parallel caller blocks here
                    ' instead of receiving the same number.
                    Using numberCommand As New SqlCommand("SELECT ISNULL(MAX(fldShomareFactorForoosh),0)+1 FROM dbo.tblForoosh WITH (UPDLOCK,HOLDLOCK);", connection, transaction)
                        factorNumber = Convert.ToInt64(numberCommand.ExecuteScalar())
                    End Using

                    ' The same Jalali number is used in the header's @fldDate and in the item row,
                    ' and serverDate also supplies the row's HH:mm time.
                    Dim jalaliDate As Integer = ToJalaliNumber(serverDate)
                    Dim rizeTable As DataTable = CreateSupportSalesRows(factorNumber, accountingCustomerCode, invoiceAmount, jalaliDate, serverDate)
                    ' The table is empty because no cheques are received; @intHasRowCheckDaryafti
                    ' is set to 0 below to agree with it.
                    Dim checksTable As DataTable = CreateEmptyChecksTable()

                    ' Nearly every amount is zero or empty: no cash, bank, cheque, discount,
                    ' freight or VAT. Only @lngMablaghKolFactor carries invoiceAmount, which
                    ' matches the single row built by CreateSupportSalesRows.
                    Using command As New SqlCommand("dbo.InsertInfoForoosh", connection, transaction)
                        command.CommandType = CommandType.StoredProcedure
                        command.CommandTimeout = 240
                        command.Parameters.AddWithValue("@typeNetwork", "yes")
                        command.Parameters.AddWithValue("@flagForoosh", "insert")
                        command.Parameters.AddWithValue("@MultiFee", 0L)
                        command.Parameters.AddWithValue("@fldCodeTafsili", accountingCustomerCode)
                        ' "10003" matches the fldCodeVasete value 10003L that
                        ' CreateSupportSalesRows writes into the item row, so the two must change
                        ' together.
                        command.Parameters.AddWithValue("@fldCodeVasete", "10003")
                        command.Parameters.AddWithValue("@fldCodeVasete2", "")
                        command.Parameters.AddWithValue("@lngMablaghPorsant", 0L)
                        command.Parameters.AddWithValue("@fldCodeSuperVizor", "")
                        command.Parameters.AddWithValue("@lngMablaghPorsantSuperVizor", 0L)
                        command.Parameters.AddWithValue("@fldShomareFactor", factorNumber)
                        command.Parameters.AddWithValue("@fldShomareSanad", 0L)
                        command.Parameters.AddWithValue("@fldDate", jalaliDate)
                        command.Parameters.AddWithValue("@fldSharhFactor", description)
                        Dim rizeParameter As SqlParameter = command.Parameters.Add("@dtForoosh", SqlDbType.Structured)
                        ' The TypeName must name the server's table type. DataTable columns are
                        ' mapped to that type by position, not by name.
                        rizeParameter.TypeName = "dbo.tpRizeForoosh13"
                        rizeParameter.Value = rizeTable
                        Dim checksParameter As SqlParameter = command.Parameters.Add("@dtCheckDaryafti", SqlDbType.Structured)
                        checksParameter.TypeName = "dbo.tblCheckDaryaftiNewer4"
                        checksParameter.Value = checksTable
                        command.Parameters.AddWithValue("@lngHazineHamlVaNaghl", 0L)
                        command.Parameters.AddWithValue("@lngArzeshAfzode", 0L)
                        command.Parameters.AddWithValue("@lngMablaghKolFactor", invoiceAmount)
                        command.Parameters.AddWithValue("@lngMablaghKolCheckHa", 0D)
                        command.Parameters.AddWithValue("@intHasRowCheckDaryafti", 0)
                        command.Parameters.AddWithValue("@lngMablaghNaghdDaryaft", 0D)
                        command.Parameters.AddWithValue("@lngMablaghBankDaryaft", 0D)
                        command.Parameters.AddWithValue("@lngMablaghBankDaryaft2", 0D)
                        command.Parameters.AddWithValue("@lngMablaghBankDaryaft3", 0D)
                        command.Parameters.AddWithValue("@lngMablaghTakhfifDaryaft", 0D)
                        command.Parameters.AddWithValue("@lngCodeSandoghDaryaft", 0L)
                        command.Parameters.AddWithValue("@lngCodeBankDaryaft", 0L)
                        command.Parameters.AddWithValue("@lngCodeBankDaryaft2", 0L)
                        command.Parameters.AddWithValue("@lngCodeBankDaryaft3", 0L)
                        command.Parameters.AddWithValue("@ShomarePeigiri", "")
                        command.Parameters.AddWithValue("@ShomarePeigiri2", "")
                        command.Parameters.AddWithValue("@ShomarePeigiri3", "")
                        command.Parameters.AddWithValue("@strSharhNaghd", "")
                        command.Parameters.AddWithValue("@strSharhBank", "")
                        command.Parameters.AddWithValue("@strSharhBank2", "")
                        command.Parameters.AddWithValue("@strSharhBank3", "")
                        command.Parameters.AddWithValue("@strSharhCheck", "")
                        command.Parameters.AddWithValue("@strSharhTakhfif", "")
                        command.Parameters.AddWithValue("@strSharhKoli", "")
                        command.Parameters.AddWithValue("@ShomarepishFactor", 0L)
                        command.Parameters.Add("@strResult", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output
                        command.Parameters.Add("@strResult2", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output
                        command.Parameters.AddWithValue("@flagInsert", "yes")
                        command.ExecuteNonQuery()
                        ' Convert.ToString turns a NULL output into an empty string, which is
                        ' treated as success. Only the word "error", in any letter case, counts as
                        ' a failure.
                        Dim resultValue As String = Convert.ToString(command.Parameters("@strResult").Value)
                        If resultValue.Equals("error", StringComparison.OrdinalIgnoreCase) Then
                            ' Throwing here sends control to the Catch block below, which rolls
                            ' back the transaction.
                            Throw New Exception("ثبت فاکتور فروش پشتیبانی در حسابداری ناموفق بود.")
                        End If
                    End Using

                    transaction.Commit()
                Catch
                    ' A failed rollback is swallowed so that the original exception, and not the
                    ' rollback error, is the one rethrown. The bare Throw keeps its stack trace.
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the single item row for the invoice's table-valued parameter. The values in Rows.Add
    ''' are positional, so adding, removing or reordering a column needs the same change in the
    ''' value list and in dbo.tpRizeForoosh13.
    ''' </summary>
    Private Function CreateSupportSalesRows(factorNumber As Long, accountingCustomerCode As Long,
                                            invoiceAmount As Decimal, jalaliDate As Integer,
                                            serverDate As Date) As DataTable
        Dim rows As DataTable = New DataTable()
        rows.Columns.Add("fldShomareSanad", GetType(Long))
        rows.Columns.Add("fldShomareFactor", GetType(Long))
        rows.Columns.Add("fldCodeVasete", GetType(Long))
        rows.Columns.Add("fldCodeVasete2", GetType(Long))
        rows.Columns.Add("fldCodeTafsili", GetType(Long))
        rows.Columns.Add("fldCodeUser", GetType(Long))
        rows.Columns.Add("fldRadif", GetType(Integer))
        rows.Columns.Add("fldCodeAnbar", GetType(Long))
        rows.Columns.Add("fldCodeKala", GetType(Long))
        rows.Columns.Add("fldSharhKala", GetType(String))
        rows.Columns.Add("fldTedadCarton", GetType(String))
        rows.Columns.Add("fldTedadJoz", GetType(Decimal))
        rows.Columns.Add("fldFeeJoz", GetType(Decimal))
        rows.Columns.Add("fldFeeYekCarton", GetType(Decimal))
        rows.Columns.Add("fldFeeKol", GetType(Decimal))
        rows.Columns.Add("fldDarsadTakhfif", GetType(Decimal))
        rows.Columns.Add("fldMablaghTakhfif", GetType(Decimal))
        rows.Columns.Add("fldFeeVahed1BadAzTakhfif", GetType(Decimal))
        rows.Columns.Add("fldFeeVahed2BadAzTakhfif", GetType(Decimal))
        rows.Columns.Add("fldArzeshAfzode", GetType(Decimal))
        rows.Columns.Add("fldDarsadArzeshAfzoode", GetType(Integer))
        rows.Columns.Add("fldFeeKolBadAzTakhfif", GetType(Decimal))
        rows.Columns.Add("fldMablaghKhales", GetType(Decimal))
        rows.Columns.Add("fldType", GetType(String))
        rows.Columns.Add("fldDate", GetType(Long))
        rows.Columns.Add("fldTime", GetType(String))
        rows.Columns.Add("fldDateEngheza", GetType(Long))
        rows.Columns.Add("fldDateSakht", GetType(Long))
        rows.Columns.Add("fldBatchNumber", GetType(String))
        rows.Columns.Add("fldEshantion", GetType(String))
        rows.Columns.Add("fldGhymatMasrafkonande", GetType(Decimal))
        rows.Columns.Add("fldCodeMasterEshantion", GetType(String))
        rows.Columns.Add("fldDarsadTakhfifDarGhalam", GetType(Decimal))
        rows.Columns.Add("fldMablaghTakhfifDarGhalam", GetType(Decimal))
        rows.Columns.Add("fldDarsadTakhfifHajmi", GetType(Decimal))
        rows.Columns.Add("fldMablaghTakhfifHajmi", GetType(Decimal))
        rows.Columns.Add("fldDarsadTakhfifHajmiGoroohi", GetType(Decimal))
        rows.Columns.Add("fldMablaghTakhfifHajmiGoroohi", GetType(Decimal))

        ' One line at quantity 1, so the unit price, total, after-discount and net amounts are all
        ' invoiceAmount, while discounts and VAT are 0. For example, 5,000,000 fills all six of
        ' those amount columns with 5,000,000. The warehouse (1000), item (1912) and row number
        ' (1) are fixed. Vasete2 and both expiry and manufacture dates are DBNull.
        rows.Rows.Add(0L, factorNumber, 10003L, DBNull.Value, accountingCustomerCode, 0L, 1, 1000L, 1912L, "تمدید پشتیبانی - آنلاین", "0", 1D, invoiceAmount, invoiceAmount, invoiceAmount, 0D, 0D, invoiceAmount, invoiceAmount, 0D, 0, invoiceAmount, invoiceAmount, "Foroosh", CLng(jalaliDate), serverDate.ToString("HH:mm"), DBNull.Value, DBNull.Value, "0", "0", 0D, "0", 0D, 0D, 0D, 0D, 0D, 0D)
        Return rows
    End Function

    ''' <summary>
    ''' Returns a schema-only table in the layout of dbo.tblCheckDaryaftiNewer4, because the
    ''' procedure's table-valued parameter must be supplied even when there are no cheques.
    ''' </summary>
    Private Function CreateEmptyChecksTable() As DataTable
        Dim table As DataTable = New DataTable()
        table.Columns.Add("ID", GetType(Integer))
        table.Columns.Add("fldShomareCheck", GetType(String))
        table.Columns.Add("fldSayad", GetType(String))
        table.Columns.Add("fldShaba", GetType(String))
        table.Columns.Add("fldShomareHesab", GetType(Long))
        table.Columns.Add("fldDateSarResid", GetType(Integer))
        table.Columns.Add("fldCodeBank", GetType(Integer))
        table.Columns.Add("fldShobe", GetType(String))
        table.Columns.Add("fldSharhedaryaft", GetType(String))
        table.Columns.Add("fldMablagh", GetType(Decimal))
        table.Columns.Add("fldCodeSahebeCheck", GetType(String))
        Return table
    End Function

    ''' <summary>
    ''' Trims the level text and compares it case-insensitively, mapping it onto a canonical key.
    ''' "Bronze" and "bronz" both become "bronz", and any unrecognised text returns "".
    ''' </summary>
    Private Function NormalizeSupportLevel(supportLevel As String) As String
        Select Case Convert.ToString(supportLevel).Trim().ToLowerInvariant()
            Case "vip"
                Return "vip"
            Case "noghre"
                Return "noghre"
            Case "bronze", "bronz"
                Return "bronz"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Finds a stored procedure by name case-insensitively through the collation in the WHERE
    ''' clause. When several schemas contain it, the dbo one is chosen. The command joins the
    ''' caller's transaction because a command on a connection with a pending transaction must be
    ''' enlisted in it.
    ''' </summary>
    Private Function ResolveStoredProcedureName(connection As SqlConnection, transaction As SqlTransaction, procedureName As String) As String
        Using command As New SqlCommand(vbLf &
"SELECT TOP (1) QUOTENAME(SCHEMA_NAME(schema_id)) + N'.' + QUOTENAME(name)" & vbLf &
"FROM sys.procedures" & vbLf &
"WHERE name COLLATE Latin1_General_100_CI_AS = @ProcedureName" & vbLf &
"ORDER BY CASE WHEN SCHEMA_NAME(schema_id) = N'dbo' THEN 0 ELSE 1 END;", connection, transaction)
            command.Parameters.Add("@ProcedureName", SqlDbType.NVarChar, 128).Value = procedureName
            Dim value As Object = command.ExecuteScalar()
            ' ExecuteScalar returns Nothing when no row matches. The thrown message includes the
            ' database name to show where the lookup ran.
            If value Is Nothing OrElse value Is DBNull.Value Then
                Throw New Exception("Stored Procedure با نام " & procedureName & " در دیتابیس " & connection.Database & " پیدا نشد.")
            End If

            Return Convert.ToString(value)
        End Using
    End Function

    ''' <summary>
    ''' The Gregorian parts are passed as Object variables, and the result is read back from the
    ''' same three variables given as the last arguments. They are then packed as yyyymmdd, for
    ''' example 1403, 2, 9 → 14030209.
    ''' </summary>
    Private Function ToJalaliNumber(value As Date) As Integer
        Dim shamsi As New clShamsi()
        Dim year As Object = value.Year
        Dim month As Object = value.Month
        Dim day As Object = value.Day
        shamsi.JalaliDate(year, month, day, year, month, day)
        Return Convert.ToInt32(year) * 10000 + Convert.ToInt32(month) * 100 + Convert.ToInt32(day)
    End Function

    ''' <summary>
    ''' Runs the given query text against the customer database with Windows authentication. Fill
    ''' opens and closes the connection on its own. The method returns "No Result" when no rows come
    ''' back, and otherwise the rows converted to JSON.
    ''' </summary>
    Private Function GetSupportSettingList(query As String) As String
        Dim Dt As DataTable = New DataTable()
        Dim ConnStr As String = "Data Source=" & MyIp & ";Initial Catalog=draravio_almasaccounting;Integrated Security=True;Connect Timeout=30"

        Using Conn As SqlConnection = New SqlConnection(ConnStr)
            Using cmd As SqlDataAdapter = New SqlDataAdapter(query, Conn)
                cmd.Fill(Dt)
            End Using
        End Using

        If Dt.Rows.Count = 0 Then Return "No Result"

        Dim obj As CalvoNia.DatatableToJson = New CalvoNia.DatatableToJson()
        Return obj.ConvertDataTableToJSON(Dt)
    End Function

    ''' <summary>
    ''' Returns one JSON row for each allowed target level that has pricing. Failures come back as
    ''' strings rather than SOAP faults: "ERROR|…" for blank input, an unknown customer or any
    ''' exception; "NOT-ELIGIBLE" when there are no targets or no current price; and "No Result"
    ''' when every target lacks pricing.
    ''' </summary>
    <WebMethod>
    Public Function GetKharidOnlineUpgradeInfo(ShomareMoshtari As String) As String
        Try
            If String.IsNullOrWhiteSpace(ShomareMoshtari) Then
                Return "ERROR|شماره مشتری معتبر نیست."
            End If

            Dim normalizedCustomerNumber As String = ShomareMoshtari.Trim()
            Dim ConnStr As String = "Data Source=" & MyIp & ";Initial Catalog=draravio_almasaccounting;Integrated Security=True;Connect Timeout=30"

            Using Conn As SqlConnection = New SqlConnection(ConnStr)
                Conn.Open()

                Dim currentLevel As String = ""
                Using cmd As SqlCommand = New SqlCommand("SELECT TOP (1) fldLevel FROM dbo.tblCodeNarmafzar WHERE fldCodeNarmafzar=@ShomareMoshtari;", Conn)
                    cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = normalizedCustomerNumber
                    Dim levelValue As Object = cmd.ExecuteScalar()
                    If levelValue Is Nothing OrElse levelValue Is DBNull.Value Then
                        Return "ERROR|مشتری با این شماره پیدا نشد."
                    End If
                    ' The level is trimmed but its case is not changed, so the comparisons below
                    ' are exact and case-sensitive.
                    currentLevel = Convert.ToString(levelValue).Trim()
                End Using

                Dim allowedLevels As List(Of String) = GetAllowedUpgradeLevels(currentLevel)
                If allowedLevels.Count = 0 Then
                    Return "NOT-ELIGIBLE"
                End If

                ' Item1 is the level price and Item2 its display name; Nothing means the level has
                ' no pricing.
                Dim currentLevelPricing As Tuple(Of Decimal, String) = GetLevelPricing(Conn, currentLevel)
                If currentLevelPricing Is Nothing Then
                    Return "NOT-ELIGIBLE"
                End If

                ' The customer is credited 80% of the current level's price, for example
                ' 10,000,000 → 8,000,000.
                Dim oldLevelPrice As Decimal = currentLevelPricing.Item1 * 0.8D
                ' The current level's module codes are collected once and reused to filter the new
                ' modules of every target.
                Dim currentLevelModuleCodes As HashSet(Of String) = GetLevelModuleCodes(Conn, currentLevel)
                Dim resultTable As DataTable = New DataTable("table")
                resultTable.Columns.Add("fldCurrentLevel", GetType(String))
                resultTable.Columns.Add("fldCurrentLevelName", GetType(String))
                resultTable.Columns.Add("fldLevel", GetType(String))
                resultTable.Columns.Add("fldLevelName", GetType(String))
                resultTable.Columns.Add("fldOldPrice", GetType(Decimal))
                resultTable.Columns.Add("fldNewPrice", GetType(Decimal))
                resultTable.Columns.Add("fldUpgradeAmount", GetType(Decimal))
                resultTable.Columns.Add("fldNewModules", GetType(String))

                For index As Integer = 0 To allowedLevels.Count - 1
                    Dim targetLevel As String = allowedLevels(index)
                    Dim targetLevelPricing As Tuple(Of Decimal, String) = GetLevelPricing(Conn, targetLevel)
                    If targetLevelPricing Is Nothing Then
                        Continue For
                    End If

                    Dim newLevelPrice As Decimal = targetLevelPricing.Item1
                    ' The difference is floored at zero and then raised by 15%. With a new price
                    ' of 15,000,000 and a credit of 8,000,000, the result is 7,000,000 × 1.15 =
                    ' 8,050,000. A target cheaper than the credit costs 0.
                    Dim upgradePrice As Decimal = Math.Max(0D, newLevelPrice - oldLevelPrice) * 1.15D
                    ' Only these two exact level pairs get an extra ×1.2 surcharge, for example
                    ' 8,050,000 → 9,660,000.
                    If (currentLevel = "forooshgahi2" AndAlso targetLevel = "forooshgahi3") OrElse
                       (currentLevel = "pakhsh2" AndAlso targetLevel = "pakhsh3") Then
                        upgradePrice = upgradePrice * 1.2D
                    End If
                    ' AwayFromZero rounds x.5 upward, so 1234.5 becomes 1235 rather than the
                    ' banker's-rounding 1234.
                    Dim roundedUpgradePrice As Decimal = Math.Round(upgradePrice, 0, MidpointRounding.AwayFromZero)

                    ' Each tuple holds a module code in Item1, compared against the current
                    ' level's codes, plus two more fields. Only modules the customer lacks are
                    ' kept, joined as "code:a:b|code:a:b"; the string is empty when nothing is
                    ' new.
                    Dim targetLevelModules As List(Of Tuple(Of String, String, String)) = GetLevelModuleNames(Conn, targetLevel)
                    Dim newModulesBuilder As StringBuilder = New StringBuilder()
                    For moduleIndex As Integer = 0 To targetLevelModules.Count - 1
                        Dim moduleInfo As Tuple(Of String, String, String) = targetLevelModules(moduleIndex)
                        If currentLevelModuleCodes.Contains(moduleInfo.Item1) Then
                            Continue For
                        End If

                        If newModulesBuilder.Length > 0 Then
                            newModulesBuilder.Append("|")
                        End If
                        newModulesBuilder.Append(moduleInfo.Item1 & ":" & moduleInfo.Item2 & ":" & moduleInfo.Item3)
                    Next

                    Dim row As DataRow = resultTable.NewRow()
                    row("fldCurrentLevel") = currentLevel
                    row("fldCurrentLevelName") = currentLevelPricing.Item2
                    row("fldLevel") = targetLevel
                    row("fldLevelName") = targetLevelPricing.Item2
                    row("fldOldPrice") = oldLevelPrice
                    row("fldNewPrice") = newLevelPrice
                    row("fldUpgradeAmount") = roundedUpgradePrice
                    row("fldNewModules") = newModulesBuilder.ToString()
                    resultTable.Rows.Add(row)
                Next

                ' Every target was skipped because it had no pricing.
                If resultTable.Rows.Count = 0 Then
                    Return "No Result"
                End If

                Dim jsonObj As CalvoNia.DatatableToJson = New CalvoNia.DatatableToJson()
                Return jsonObj.ConvertDataTableToJSON(resultTable)
            End Using
        Catch ex As Exception
            ' Any exception, including connection failures, is returned as text so that callers
            ' only ever parse strings.
            Return "ERROR|" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Maps the input to a customer code in two steps. It first tries the input as a customer code
    ''' directly. Otherwise it treats the input as an accounting party code, collects that party's
    ''' sales invoice numbers, and returns the customer linked to the first matching invoice.
    ''' Returns "" when nothing matches and "ERROR|…" on an exception.
    ''' </summary>
    <WebMethod>
    Public Function ResolveCustomerNumber(Input As String) As String
        Try
            If String.IsNullOrWhiteSpace(Input) Then
                Return ""
            End If

            Dim normalizedInput As String = Input.Trim()

            Dim ConnStr As String = "Data Source=" & MyIp & ";" _
                                    & "Initial Catalog=draravio_almasaccounting;" _
                                    & "Integrated Security=True;" _
                                    & "Connect Timeout=30"

            Using Conn As SqlConnection = New SqlConnection(ConnStr)
                Conn.Open()

                Using cmdDirect As SqlCommand = New SqlCommand("SELECT TOP (1) fldCodeNarmafzar FROM dbo.tblCodeNarmafzar WHERE fldCodeNarmafzar=@Value;", Conn)
                    cmdDirect.Parameters.Add("@Value", SqlDbType.NVarChar, 50).Value = normalizedInput

                    Dim directValue As Object = cmdDirect.ExecuteScalar()
                    ' An exact match ends the search without touching the accounting database.
                    If directValue IsNot Nothing AndAlso directValue IsNot DBNull.Value Then
                        Return Convert.ToString(directValue).Trim()
                    End If
                End Using
            End Using

            Dim matchedFactors As List(Of Long) = New List(Of Long)()
            Dim hesabdariConnStr As String = "Data Source=" & MyIp & ";" &
                                             "Initial Catalog=hesabdari-Parsik-New;" &
                                             "Persist Security Info=True;" &
                                             "User ID=fenlera2;" &
                                             "Password=YOUR_DB_PASSWORD;" &
                                             "TrustServerCertificate=True;" &
                                             "Connect Timeout=30"
            Using hesabdariConn As SqlConnection = New SqlConnection(hesabdariConnStr)
                hesabdariConn.Open()

                ' Casting the column to text means that non-numeric input simply finds no rows
                ' instead of raising a conversion error. For example, "12345" matches
                ' fldCodeTafsili 12345.
                Using cmdFindFactor As SqlCommand = New SqlCommand("SELECT DISTINCT fldShomareFactor FROM dbo.tblRizeForoosh WHERE CAST(fldCodeTafsili AS nvarchar(50)) = @Code;", hesabdariConn)
                    cmdFindFactor.Parameters.Add("@Code", SqlDbType.NVarChar, 50).Value = normalizedInput
                    cmdFindFactor.CommandTimeout = 60

                    Using reader As SqlDataReader = cmdFindFactor.ExecuteReader()
                        While reader.Read()
                            ' NULL invoice numbers are skipped, so they never reach the lookup
                            ' below.
                            If Not reader.IsDBNull(0) Then
                                matchedFactors.Add(Convert.ToInt64(reader(0)))
                            End If
                        End While
                    End Using
                End Using
            End Using

            ' With no invoices for that party, there is nothing to link back to a customer.
            If matchedFactors.Count = 0 Then
                Return ""
            End If

            ' The first connection has already closed, so a new one is opened. There is one query
            ' per invoice number, stopping at the first hit. DISTINCT has no ORDER BY, so with
            ' several matches, which customer is returned follows the reader's unspecified order.
            Using Conn As SqlConnection = New SqlConnection(ConnStr)
                Conn.Open()

                For Each factorNumber As Long In matchedFactors
                    Using cmd As SqlCommand = New SqlCommand("SELECT TOP (1) fldCodeNarmafzar FROM dbo.tblCodeNarmafzar WHERE fldShomareFactor=@FactorNumber;", Conn)
                        cmd.Parameters.Add("@FactorNumber", SqlDbType.BigInt).Value = factorNumber

                        Dim value As Object = cmd.ExecuteScalar()
                        If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                            Return Convert.ToString(value).Trim()
                        End If
                    End Using
                Next
            End Using

            ' None of the invoice numbers is linked to a customer record.
            Return ""
        Catch ex As Exception
            Return "ERROR|" & ex.Message
        End Try
    End Function

End Class
