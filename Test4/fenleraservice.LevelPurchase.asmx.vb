Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports System.Web.Configuration

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Replaces the module list of each named level from a string such as "Gold=m1,m2;Silver=m3".
    ''' Unknown module codes are added to the module catalog first, and all changes run inside one
    ''' transaction.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateKharidOnlineModules(ByVal LevelCodes As String) As String
        Try
            If String.IsNullOrWhiteSpace(LevelCodes) Then
                Return "ERROR|داده‌ای دریافت نشد."
            End If

            ' ساخت لیست ماژول‌های هر سطح
            ' Tuple: سطح -> لیست کدهای ماژول
            Dim LevelModules As New List(Of Tuple(Of String, List(Of String)))
            ' Pairs are separated by ';', and each pair is split at its first '='. For example,
            ' "A= m1 , m2;;B=m3" yields level A with [m1, m2] and level B with [m3].
            Dim PairList = LevelCodes.Split(";"c)
            For Each Pair In PairList
                If Pair.Trim() = "" Then Continue For
                Dim EqIndex = Pair.IndexOf("="c)
                ' An index of -1 means there is no '=', and 0 means the level name is empty; both
                ' kinds of pair are skipped.
                If EqIndex <= 0 Then Continue For
                Dim LevelName = Pair.Substring(0, EqIndex).Trim()
                Dim ModuleCodes As New List(Of String)
                For Each MCode In Pair.Substring(EqIndex + 1).Split(","c)
                    Dim CleanCode = MCode.Trim()
                    ' Codes longer than 20 characters are dropped, not shortened, which matches
                    ' the NVarChar(20) parameters used below.
                    If CleanCode <> "" AndAlso CleanCode.Length <= 20 Then ModuleCodes.Add(CleanCode)
                Next
                ' A level with no valid codes is still kept, so its existing links are deleted and
                ' none are re-inserted.
                If LevelName <> "" Then LevelModules.Add(New Tuple(Of String, List(Of String))(LevelName, ModuleCodes))
            Next

            If LevelModules.Count = 0 Then Return "ERROR|سطحی برای بروزرسانی یافت نشد."

            ' With Integrated Security, the service's own Windows identity connects to the server
            ' named by MyIp.
            Dim MyConnStr As String = "Data Source=" & MyIp & ";Initial Catalog=draravio_almasaccounting;Integrated Security=True;Connect Timeout=60"
            Dim LevelCount As Integer = 0
            Dim NewModulesAdded As Integer = 0

            Using MyConnection As New SqlConnection(MyConnStr)
                MyConnection.Open()
                ' One transaction covers all levels. If any statement fails, the changes for every
                ' level are rolled back and the exception is rethrown to the outer Catch.
                Using Tran = MyConnection.BeginTransaction()
                    Try
                        For Each LevelTuple In LevelModules
                            Dim LevelName = LevelTuple.Item1
                            Dim ModuleCodes = LevelTuple.Item2

                            ' درج ماژول‌های جدید در جدول اصلی (اگر نباشند)
                            For Each MCode In ModuleCodes
                                ' A new module gets its code as its name as well; existing module
                                ' rows are left untouched.
                                Using Cmd As New SqlCommand("
IF NOT EXISTS (SELECT 1 FROM dbo.tblKharidOnlineModules WHERE fldModuleCode=@Code)
    INSERT INTO dbo.tblKharidOnlineModules (fldModuleCode, fldModuleName) VALUES (@Code, @Code);", MyConnection, Tran)
                                    Cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = MCode
                                    ' ExecuteNonQuery returns 1 when the INSERT ran and -1 when
                                    ' the IF skipped it, so only newly added codes are counted.
                                    If Cmd.ExecuteNonQuery() > 0 Then NewModulesAdded += 1
                                End Using
                            Next

                            ' حذف اتصالات قبلی سطح + درج مجدد
                            Using DeleteLevel As New SqlCommand("DELETE FROM dbo.tblKharidOnlineLevelModules WHERE fldLevel=@Level;", MyConnection, Tran)
                                ' If a level name appears twice in the input, this delete also
                                ' removes the links inserted for its first occurrence, so the last
                                ' occurrence wins.
                                DeleteLevel.Parameters.Add("@Level", SqlDbType.NVarChar, 30).Value = LevelName
                                DeleteLevel.ExecuteNonQuery()
                            End Using

                            ' fldSort follows the input order, starting at 0.
                            Dim Sort As Integer = 0
                            For Each MCode In ModuleCodes
                                ' A code repeated within one level is inserted only once, but Sort
                                ' still advances. For example, "m1,m1,m2" stores m1 at sort 0 and
                                ' m2 at sort 2.
                                Using InsLevel As New SqlCommand("
IF NOT EXISTS (SELECT 1 FROM dbo.tblKharidOnlineLevelModules WHERE fldLevel=@Level AND fldModuleCode=@Code)
    INSERT INTO dbo.tblKharidOnlineLevelModules (fldLevel, fldModuleCode, fldSort) VALUES (@Level, @Code, @Sort);", MyConnection, Tran)
                                    InsLevel.Parameters.Add("@Level", SqlDbType.NVarChar, 30).Value = LevelName
                                    InsLevel.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = MCode
                                    InsLevel.Parameters.Add("@Sort", SqlDbType.Int).Value = Sort
                                    InsLevel.ExecuteNonQuery()
                                End Using
                                Sort += 1
                            Next
                            LevelCount += 1
                        Next
                        Tran.Commit()
                    Catch
                        Tran.Rollback()
                        Throw
                    End Try
                End Using
            End Using

            Return "OK|سطوح: " & LevelCount & " - ماژول جدید: " & NewModulesAdded

        Catch ex As Exception
            ' Parse errors, connection errors and errors from the rolled-back transaction all end
            ' here as "ERROR|" followed by the exception message.
            Return "ERROR|" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Starts an order to upgrade a customer's software level. It validates the amounts and checks
    ''' the target level against the customer's current level. A zero payable amount upgrades at
    ''' once; otherwise it creates one payment per installment, a payment map row and the
    ''' installment rows in a single transaction.
    ''' </summary>
    <WebMethod()>
    Public Function sabteKharidOnlineSathNarmafzar(ByVal ShomareMoshtari As String, ByVal SathHadaf As String, ByVal MablaghKhales As Decimal, ByVal MablaghFactor As Decimal, ByVal TedadAghsat As Integer) As String
        If String.IsNullOrWhiteSpace(ShomareMoshtari) Then Return "ERROR|شماره مشتری معتبر نیست."
        If MablaghKhales < 0 Then Return "ERROR|مبلغ قابل پرداخت معتبر نیست."
        ' The invoice total must be positive and at least the payable amount. A payable amount of
        ' zero is allowed and leads to the immediate upgrade below.
        If MablaghFactor <= 0 OrElse MablaghFactor < MablaghKhales Then Return "ERROR|مبلغ فاکتور معتبر نیست."
        ' Zero or negative installment counts are treated as a single installment.
        If TedadAghsat < 1 Then TedadAghsat = 1

        Dim CustomerNumber As String = ShomareMoshtari.Trim()
        ' Convert.ToString turns a Nothing target into "", which then fails the allowed-level
        ' check.
        Dim ToLevel As String = Convert.ToString(SathHadaf).Trim()
        Try
            Dim MyConnStr As String = "Data Source=" & MyIp & ";Initial Catalog=draravio_almasaccounting;Integrated Security=True;Connect Timeout=30"

            Using MyConnection As New SqlConnection(MyConnStr)
                MyConnection.Open()

                ' سطح فعلی مشتری را بخوان
                Dim FromLevel As String = ""
                ' The current level is read by the trimmed customer number. No row, or a null
                ' level, ends with an ERROR.
                Using Cmd As New SqlCommand("SELECT TOP (1) fldLevel FROM dbo.tblCodeNarmafzar WHERE fldCodeNarmafzar=@ShomareMoshtari;", MyConnection)
                    Cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = CustomerNumber
                    Dim LevelObj = Cmd.ExecuteScalar()
                    If LevelObj Is Nothing OrElse LevelObj Is DBNull.Value Then Return "ERROR|مشتری با این شماره پیدا نشد."
                    FromLevel = Convert.ToString(LevelObj).Trim()
                End Using

                ' چک سطح معتبر
                Dim AllowedLevels = GetAllowedUpgradeLevels(FromLevel)
                ' ToLevel must be among the values GetAllowedUpgradeLevels returns for FromLevel.
                If Not AllowedLevels.Contains(ToLevel) Then Return "ERROR|ارتقا به سطح انتخابی برای این مشتری مجاز نیست."

                ' Negative amounts were rejected above, so this branch runs only for exactly zero.
                If MablaghKhales <= 0 Then
                    ' مبلغ صفر: ارتقای آنی
                    Dim CustomerAcctCode As Long = ResolveAccountingCustomerCode(MyConnection, CustomerNumber)
                    ' The tick count makes each reference text distinct. Without it, the invoice's
                    ' duplicate check on its description would treat a second upgrade between the
                    ' same two levels as a repeat.
                    ApplyKharidOnlineUpgrade(MyConnection, CustomerNumber, FromLevel, ToLevel, CustomerAcctCode, MablaghFactor, "آنی " & DateTime.Now.Ticks)
                    Return "OK|0|"
                End If

                Dim DtoNow As DateTime
                ' Installment dates follow the database server's clock, not the web server's.
                Using Cmd As New SqlCommand("SELECT GETDATE();", MyConnection)
                    DtoNow = Convert.ToDateTime(Cmd.ExecuteScalar())
                End Using

                Using Tran = MyConnection.BeginTransaction()
                    Try
                        ' تقسیم مبلغ به اقساط
                        Dim baseAmount As Decimal = Decimal.Floor(MablaghKhales / TedadAghsat)
                        Dim payIDs(TedadAghsat - 1) As Long
                        Dim allocated As Decimal = 0
                        For idx As Integer = 1 To TedadAghsat
                            Dim partAmount As Decimal = If(idx = TedadAghsat, MablaghKhales - allocated, baseAmount)
                            ' Tran is passed along with its connection for the payment insert. A
                            ' returned id of 0 or less throws, which rolls everything back.
                            Dim newPayID = SaveSupportPay(Tran.Connection, Tran, "ارتقا سطح " & CustomerNumber, CustomerNumber, partAmount)
                            If newPayID <= 0 Then Throw New Exception("ایجاد لینک پرداخت قسط " & idx & " ناموفق بود.")
                            payIDs(idx - 1) = newPayID
                            allocated = allocated + partAmount
                        Next

                        ' ثبت نگاشت پرداخت بر اساس قسط اول
                        Dim PaymentMapID As Long
                        ' The map row is tied to the first installment's payment id with status
                        ' 'new'. SCOPE_IDENTITY returns the map row's new id, which links the
                        ' installment rows to it.
                        Using Cmd As New SqlCommand("
INSERT INTO dbo.tblKharidOnlinePaymentMap (IDFromTableT, fldShomareMoshtari, fldSathFeli, fldSathHadaf, fldMablaghKhales, fldMablaghFactor, fldVaziat)
VALUES (@IDFromTableT, @ShomareMoshtari, @SathFeli, @SathHadaf, @MablaghKhales, @MablaghFactor, N'new');
SELECT CAST(SCOPE_IDENTITY() AS BIGINT);", Tran.Connection, Tran)
                            Cmd.Parameters.Add("@IDFromTableT", SqlDbType.BigInt).Value = payIDs(0)
                            Cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = CustomerNumber
                            Cmd.Parameters.Add("@SathFeli", SqlDbType.NVarChar, 30).Value = FromLevel
                            Cmd.Parameters.Add("@SathHadaf", SqlDbType.NVarChar, 30).Value = ToLevel
                            Cmd.Parameters.AddWithValue("@MablaghKhales", MablaghKhales)
                            Cmd.Parameters.AddWithValue("@MablaghFactor", MablaghFactor)
                            PaymentMapID = Convert.ToInt64(Cmd.ExecuteScalar())
                        End Using

                        ' ثبت اقساط با تاریخ جلالی (ماه به ماه)
                        For i As Integer = 1 To TedadAghsat
                            ' Installment i falls due i-1 months after the server date: the first
                            ' today, the second a month later, and so on. Each date is turned into
                            ' an integer by ToJalaliNumber.
                            Dim jalaliDate As Integer = ToJalaliNumber(DtoNow.AddMonths(i - 1))
                            Dim invID = SaveSupportInstallment(Tran.Connection, Tran, CustomerNumber, PaymentMapID, i, jalaliDate, payIDs(i - 1))
                            If invID <= 0 Then Throw New Exception("ثبت قسط " & i & " ناموفق بود.")
                        Next

                        ' لینک پرداخت را برگردان
                        Dim InvoiceLink As String = ""
                        ' Only the first payment's link is returned to the client.
                        Using Cmd As New SqlCommand("SELECT TOP (1) Link FROM dbo.T1 WHERE Id=@Id;", Tran.Connection, Tran)
                            Cmd.Parameters.Add("@Id", SqlDbType.BigInt).Value = payIDs(0)
                            Dim LinkObj = Cmd.ExecuteScalar()
                            If LinkObj IsNot Nothing AndAlso LinkObj IsNot DBNull.Value Then InvoiceLink = Convert.ToString(LinkObj)
                        End Using

                        Tran.Commit()
                        ' The success format is "OK|firstPaymentId|link", and the link is empty
                        ' when none was stored.
                        Return "OK|" & payIDs(0) & "|" & InvoiceLink
                    Catch ex As Exception
                        ' The rollback undoes the payments, the map and the installments together,
                        ' and the error is returned as a string instead of being thrown.
                        Tran.Rollback()
                        Return "ERROR|" & ex.Message
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Return "ERROR|" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Reports the status of an upgrade order by the payment id of its first installment.
    ''' </summary>
    <WebMethod()>
    Public Function GetKharidOnlineStatus(ByVal IDFromTableT As Long) As String
        Try
            Return FinalizeKharidOnlinePayment(IDFromTableT)
        Catch ex As Exception
            Return "ERROR|" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs the same check as GetKharidOnlineStatus, but any exception becomes "OK|SKIP" instead of
    ''' an error string.
    ''' </summary>
    <WebMethod()>
    Public Function RenewLevelByOnlinePayment(ByVal IDFromTableT As Long) As String
        Try
            Return FinalizeKharidOnlinePayment(IDFromTableT)
        Catch
            Return "OK|SKIP"
        End Try
    End Function

    ''' <summary>
    ''' Only reads the status of the payment map row created by sabteKharidOnlineSathNarmafzar and
    ''' writes nothing. "payed" gives OK|PAID, any other status gives OK|PENDING, and a missing row
    ''' or a non-positive id gives an ERROR.
    ''' </summary>
    Private Function FinalizeKharidOnlinePayment(ByVal IDFromTableT As Long) As String
        If IDFromTableT <= 0 Then Return "ERROR|شناسه پرداخت معتبر نیست."

        Dim MyConnStr As String = "Data Source=" & MyIp & ";Initial Catalog=draravio_almasaccounting;Integrated Security=True;Connect Timeout=30"

        Using MyConnection As New SqlConnection(MyConnStr)
            MyConnection.Open()
            Using Cmd As New SqlCommand("SELECT TOP (1) fldVaziat FROM dbo.tblKharidOnlinePaymentMap WHERE IDFromTableT=@IDFromTableT;", MyConnection)
                Cmd.Parameters.Add("@IDFromTableT", SqlDbType.BigInt).Value = IDFromTableT
                Dim Obj = Cmd.ExecuteScalar()
                If Obj Is Nothing OrElse Obj Is DBNull.Value Then Return "ERROR|سفارش ارتقا پیدا نشد."
                Dim Vaziat As String = Convert.ToString(Obj).Trim()
                If Vaziat = "payed" Then
                    Return "OK|PAID"
                End If
                Return "OK|PENDING"
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes the new level first and then tries to record a sales invoice in the accounting
    ''' database. A customer number with no matching row throws before any invoice is attempted.
    ''' </summary>
    Private Sub ApplyKharidOnlineUpgrade(ByVal connection As SqlConnection, ByVal customerNumber As String, ByVal fromLevel As String, ByVal toLevel As String, ByVal accountingCustomerCode As Long, ByVal invoiceAmount As Decimal, ByVal referenceText As String)
        Using Cmd As New SqlCommand("UPDATE dbo.tblCodeNarmafzar SET fldLevel=@TargetLevel WHERE fldCodeNarmafzar=@ShomareMoshtari;", connection)
            Cmd.Parameters.Add("@TargetLevel", SqlDbType.NVarChar, 20).Value = toLevel
            Cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = customerNumber
            If Cmd.ExecuteNonQuery() < 1 Then
                Throw New Exception("رکورد کد نرم‌افزار مشتری پیدا نشد.")
            End If
        End Using

        Try
            SaveKharidOnlineSalesInvoice(accountingCustomerCode, referenceText, fromLevel, toLevel, invoiceAmount, DateTime.Now)
        Catch
            ' اگر ثبت فاکتور نرم‌افزار حسابداری ناموفق باشد، ارتقای سطح مانع ندارد.
        End Try
    End Sub

    ''' <summary>
    ''' Records a one-line sales invoice for the upgrade in the accounting database through
    ''' InsertInfoForoosh. A zero or negative customer code throws, and ApplyKharidOnlineUpgrade
    ''' ignores that exception.
    ''' </summary>
    Private Sub SaveKharidOnlineSalesInvoice(ByVal accountingCustomerCode As Long, ByVal referenceText As String, ByVal fromLevel As String, ByVal toLevel As String, ByVal invoiceAmount As Decimal, ByVal serverDate As DateTime)
        If accountingCustomerCode <= 0 Then Throw New Exception("کد مشتری در نرم‌افزار حسابداری معتبر نیست.")

        ' The description also serves as the duplicate key below, so a repeated call is recognised
        ' only if it produces exactly the same text.
        Dim Description As String = "ارتقا از " & fromLevel & " به " & toLevel & " - " & referenceText
        Dim AccountingConnStr As String = "Data Source=" & MyIp & ";Initial Catalog=hesabdari-Belneno-New;Persist Security Info=True;User ID=db_user;Password=YOUR_DB_PASSWORD;TrustServerCertificate=True;Connect Timeout=30"

        Using AccountingConnection As New SqlConnection(AccountingConnStr)
            AccountingConnection.Open()
            ' Serializable isolation keeps the duplicate check and the number allocation
            ' consistent with concurrent saves until commit.
            Using Tran = AccountingConnection.BeginTransaction(IsolationLevel.Serializable)
                Try
                    ' --- Idempotent check ---
                    Using Check As New SqlCommand("SELECT COUNT(1) FROM dbo.tblForoosh WHERE fldSharhFactor=@Description;", AccountingConnection, Tran)
                        Check.Parameters.Add("@Description", SqlDbType.NVarChar, 250).Value = Description
                        ' A matching description means this upgrade was already invoiced. The
                        ' transaction, which has written nothing, is committed and the method
                        ' returns.
                        If Convert.ToInt32(Check.ExecuteScalar()) > 0 Then
                            Tran.Commit()
                            Return
                        End If
                    End Using

                    Dim FactorNumber As Long
                    ' UPDLOCK and HOLDLOCK keep the range locked until commit, so two saves cannot
                    ' take the same number. With a current maximum of 1520 the new factor is 1521,
                    ' and an empty table gives 1.
                    Using CmdFactor As New SqlCommand("SELECT ISNULL(MAX(fldShomareFactorForoosh),0)+1 FROM dbo.tblForoosh WITH (UPDLOCK,HOLDLOCK);", AccountingConnection, Tran)
                        FactorNumber = Convert.ToInt64(CmdFactor.ExecuteScalar())
                    End Using

                    Dim JalaliDate As Integer = ToJalaliNumber(serverDate)

                    Dim dtForoosh As DataTable = CreateKharidOnlineSalesRows(FactorNumber, accountingCustomerCode, invoiceAmount, JalaliDate, serverDate, fromLevel, toLevel)
                    ' No cheques are received for this invoice, so an empty table of the required
                    ' type is passed.
                    Dim dtCheckDaryafti As DataTable = CreateEmptyChecksTable()

                    ' Every parameter the procedure expects is supplied. Only the customer, factor
                    ' number, date, description and total carry real values; the rest are zero or
                    ' empty.
                    Using CmdSave As New SqlCommand("dbo.InsertInfoForoosh", AccountingConnection, Tran)
                        CmdSave.CommandType = CommandType.StoredProcedure
                        CmdSave.CommandTimeout = 240
                        CmdSave.Parameters.AddWithValue("@typeNetwork", "yes")
                        CmdSave.Parameters.AddWithValue("@flagForoosh", "insert")
                        CmdSave.Parameters.AddWithValue("@MultiFee", 0L)
                        CmdSave.Parameters.AddWithValue("@fldCodeTafsili", accountingCustomerCode)
                        CmdSave.Parameters.AddWithValue("@fldCodeVasete", "68446")
                        CmdSave.Parameters.AddWithValue("@fldCodeVasete2", "")
                        CmdSave.Parameters.AddWithValue("@lngMablaghPorsant", 0L)
                        CmdSave.Parameters.AddWithValue("@fldCodeSuperVizor", "")
                        CmdSave.Parameters.AddWithValue("@lngMablaghPorsantSuperVizor", 0L)
                        CmdSave.Parameters.AddWithValue("@fldShomareFactor", FactorNumber)
                        CmdSave.Parameters.AddWithValue("@fldShomareSanad", 0L)
                        CmdSave.Parameters.AddWithValue("@fldDate", JalaliDate)
                        CmdSave.Parameters.AddWithValue("@fldSharhFactor", Description)

                        ' A Structured parameter sends the DataTable as a table-valued parameter,
                        ' and its columns are matched by position to the named SQL table type.
                        Dim ParamForoosh As SqlParameter = CmdSave.Parameters.Add("@dtForoosh", SqlDbType.Structured)
                        ParamForoosh.TypeName = "dbo.tpRizeForoosh13"
                        ParamForoosh.Value = dtForoosh

                        Dim ParamCheck As SqlParameter = CmdSave.Parameters.Add("@dtCheckDaryafti", SqlDbType.Structured)
                        ParamCheck.TypeName = "dbo.tblCheckDaryaftiNewer4"
                        ParamCheck.Value = dtCheckDaryafti

                        CmdSave.Parameters.AddWithValue("@lngHazineHamlVaNaghl", 0L)
                        CmdSave.Parameters.AddWithValue("@lngArzeshAfzode", 0L)
                        CmdSave.Parameters.AddWithValue("@lngMablaghKolFactor", invoiceAmount)
                        CmdSave.Parameters.AddWithValue("@lngMablaghKolCheckHa", 0D)
                        CmdSave.Parameters.AddWithValue("@intHasRowCheckDaryafti", 0)

                        CmdSave.Parameters.AddWithValue("@lngMablaghNaghdDaryaft", 0D)
                        CmdSave.Parameters.AddWithValue("@lngMablaghBankDaryaft", 0D)
                        CmdSave.Parameters.AddWithValue("@lngMablaghBankDaryaft2", 0D)
                        CmdSave.Parameters.AddWithValue("@lngMablaghBankDaryaft3", 0D)
                        CmdSave.Parameters.AddWithValue("@lngMablaghTakhfifDaryaft", 0D)
                        CmdSave.Parameters.AddWithValue("@lngCodeSandoghDaryaft", 0L)
                        CmdSave.Parameters.AddWithValue("@lngCodeBankDaryaft", 0L)
                        CmdSave.Parameters.AddWithValue("@lngCodeBankDaryaft2", 0L)
                        CmdSave.Parameters.AddWithValue("@lngCodeBankDaryaft3", 0L)
                        CmdSave.Parameters.AddWithValue("@ShomarePeigiri", "")
                        CmdSave.Parameters.AddWithValue("@ShomarePeigiri2", "")
                        CmdSave.Parameters.AddWithValue("@ShomarePeigiri3", "")
                        CmdSave.Parameters.AddWithValue("@strSharhNaghd", "")
                        CmdSave.Parameters.AddWithValue("@strSharhBank", "")
                        CmdSave.Parameters.AddWithValue("@strSharhBank2", "")
                        CmdSave.Parameters.AddWithValue("@strSharhBank3", "")
                        CmdSave.Parameters.AddWithValue("@strSharhCheck", "")
                        CmdSave.Parameters.AddWithValue("@strSharhTakhfif", "")
                        CmdSave.Parameters.AddWithValue("@strSharhKoli", "")
                        CmdSave.Parameters.AddWithValue("@ShomarepishFactor", 0L)
                        CmdSave.Parameters.Add("@strResult", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output
                        CmdSave.Parameters.Add("@strResult2", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output
                        CmdSave.Parameters.AddWithValue("@flagInsert", "yes")

                        CmdSave.ExecuteNonQuery()

                        ' Only the word "error" in @strResult, in any letter case, counts as a
                        ' failure; every other value is treated as success.
                        If Convert.ToString(CmdSave.Parameters("@strResult").Value).Equals("error", StringComparison.OrdinalIgnoreCase) Then
                            Throw New Exception("ثبت فاکتور ارتقای سطح نرم‌افزار در حسابداری ناموفق بود.")
                        End If
                    End Using

                    Tran.Commit()
                Catch
                    ' A failed rollback is ignored so that the original exception is the one
                    ' rethrown.
                    Try
                        Tran.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the single invoice row for the table-valued parameter. Columns are matched by
    ''' position, so their order and types must stay aligned with dbo.tpRizeForoosh13.
    ''' </summary>
    Private Function CreateKharidOnlineSalesRows(ByVal factorNumber As Long, ByVal accountingCustomerCode As Long, ByVal invoiceAmount As Decimal, ByVal jalaliDate As Integer, ByVal serverDate As DateTime, ByVal fromLevel As String, ByVal toLevel As String) As DataTable
        Dim dtForoosh As New DataTable()
        dtForoosh.Columns.Add("fldShomareSanad", GetType(Long))
        dtForoosh.Columns.Add("fldShomareFactor", GetType(Long))
        dtForoosh.Columns.Add("fldCodeVasete", GetType(Long))
        dtForoosh.Columns.Add("fldCodeVasete2", GetType(Long))
        dtForoosh.Columns.Add("fldCodeTafsili", GetType(Long))
        dtForoosh.Columns.Add("fldCodeUser", GetType(Long))
        dtForoosh.Columns.Add("fldRadif", GetType(Integer))
        dtForoosh.Columns.Add("fldCodeAnbar", GetType(Long))
        dtForoosh.Columns.Add("fldCodeKala", GetType(Long))
        dtForoosh.Columns.Add("fldSharhKala", GetType(String))
        dtForoosh.Columns.Add("fldTedadCarton", GetType(String))
        dtForoosh.Columns.Add("fldTedadJoz", GetType(Decimal))
        dtForoosh.Columns.Add("fldFeeJoz", GetType(Decimal))
        dtForoosh.Columns.Add("fldFeeYekCarton", GetType(Decimal))
        dtForoosh.Columns.Add("fldFeeKol", GetType(Decimal))
        dtForoosh.Columns.Add("fldDarsadTakhfif", GetType(Decimal))
        dtForoosh.Columns.Add("fldMablaghTakhfif", GetType(Decimal))
        dtForoosh.Columns.Add("fldFeeVahed1BadAzTakhfif", GetType(Decimal))
        dtForoosh.Columns.Add("fldFeeVahed2BadAzTakhfif", GetType(Decimal))
        dtForoosh.Columns.Add("fldArzeshAfzode", GetType(Decimal))
        dtForoosh.Columns.Add("fldDarsadArzeshAfzoode", GetType(Integer))
        dtForoosh.Columns.Add("fldFeeKolBadAzTakhfif", GetType(Decimal))
        dtForoosh.Columns.Add("fldMablaghKhales", GetType(Decimal))
        dtForoosh.Columns.Add("fldType", GetType(String))
        dtForoosh.Columns.Add("fldDate", GetType(Long))
        dtForoosh.Columns.Add("fldTime", GetType(String))
        dtForoosh.Columns.Add("fldDateEngheza", GetType(Long))
        dtForoosh.Columns.Add("fldDateSakht", GetType(Long))
        dtForoosh.Columns.Add("fldBatchNumber", GetType(String))
        dtForoosh.Columns.Add("fldEshantion", GetType(String))
        dtForoosh.Columns.Add("fldGhymatMasrafkonande", GetType(Decimal))
        dtForoosh.Columns.Add("fldCodeMasterEshantion", GetType(String))
        dtForoosh.Columns.Add("fldDarsadTakhfifDarGhalam", GetType(Decimal))
        dtForoosh.Columns.Add("fldMablaghTakhfifDarGhalam", GetType(Decimal))
        dtForoosh.Columns.Add("fldDarsadTakhfifHajmi", GetType(Decimal))
        dtForoosh.Columns.Add("fldMablaghTakhfifHajmi", GetType(Decimal))
        dtForoosh.Columns.Add("fldDarsadTakhfifHajmiGoroohi", GetType(Decimal))
        dtForoosh.Columns.Add("fldMablaghTakhfifHajmiGoroohi", GetType(Decimal))

        ' The row is one unit priced at invoiceAmount with no discount or added value. The fee,
        ' the totals before and after discount, and the net amount therefore all equal
        ' invoiceAmount. Values are positional, one per column, in the order the columns were
        ' added above.
        dtForoosh.Rows.Add(0L, factorNumber, 68446L, DBNull.Value, accountingCustomerCode, 0L, 1, 1000L, 1916L, "ارتقا از " & fromLevel & " به " & toLevel, "0", 1D, invoiceAmount, invoiceAmount, invoiceAmount, 0D, 0D, invoiceAmount, invoiceAmount, 0D, 0, invoiceAmount, invoiceAmount, "Foroosh", CLng(jalaliDate), serverDate.ToString("HH:mm"), DBNull.Value, DBNull.Value, "0", "0", 0D, "0", 0D, 0D, 0D, 0D, 0D, 0D)

        Return dtForoosh
    End Function

    ''' <summary>
    ''' Finds the customer's accounting code in two steps. It first takes the factor number stored
    ''' with the software code in the main database, then the customer of that factor in the
    ''' accounting database's tblRizeForoosh. Any missing or non-numeric value yields 0.
    ''' </summary>
    Private Function ResolveAccountingCustomerCode(ByVal connection As SqlConnection, ByVal ShomareMoshtari As String) As Long
        Dim FactorNumber As Long = 0
        Using Cmd As New SqlCommand("SELECT TOP (1) fldShomareFactor FROM dbo.tblCodeNarmafzar WHERE fldCodeNarmafzar=@ShomareMoshtari AND fldShomareFactor IS NOT NULL;", connection)
            Cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = ShomareMoshtari.Trim()
            Dim Obj = Cmd.ExecuteScalar()
            If Obj Is Nothing OrElse Obj Is DBNull.Value OrElse Not Long.TryParse(Convert.ToString(Obj), FactorNumber) Then
                Return 0
            End If
        End Using

        ' The accounting database is opened on its own connection, separate from the caller's
        ' connection.
        Dim AccountingConnStr As String = "Data Source=" & MyIp & ";Initial Catalog=hesabdari-Belneno-New;Persist Security Info=True;User ID=db_user;Password=YOUR_DB_PASSWORD;TrustServerCertificate=True;Connect Timeout=30"
        Using AccountingConnection As New SqlConnection(AccountingConnStr)
            AccountingConnection.Open()
            Using Cmd As New SqlCommand("SELECT TOP (1) fldCodeTafsili FROM dbo.tblRizeForoosh WHERE fldShomareFactor=@FactorNumber;", AccountingConnection)
                Cmd.Parameters.Add("@FactorNumber", SqlDbType.BigInt).Value = FactorNumber
                Dim Obj = Cmd.ExecuteScalar()
                Dim CustomerCode As Long
                If Obj Is Nothing OrElse Obj Is DBNull.Value OrElse Not Long.TryParse(Convert.ToString(Obj), CustomerCode) Then
                    Return 0
                End If
                Return CustomerCode
            End Using
        End Using
    End Function

End Class
