Imports System.Web.Services
Imports System.Data.SqlClient
Imports CalvoNia

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

#Region "Installment Purchase Helpers"
    ' Returns the price (from tblkala, via fldCodeHesabdari) and the name of a level from tblKharidOnlineSatheNarmafzar.
    ' price → item.Item1, fldName → item.Item2
    Private Function GetLevelPricing(connection As SqlConnection, level As String) As Tuple(Of Decimal, String)
        ' Reads two databases in turn. The caller's connection supplies the level's accounting
        ' code and display name, and a separate accounting catalog supplies the sale fee. Nothing
        ' is returned when the level row is missing, the code is blank or not a whole number, or
        ' the item has no fee.
        Dim codeHesabdari As String = ""
        Dim levelName As String = ""

        Using cmd As New SqlCommand(
            "SELECT TOP (1) fldCodeHesabdari, fldName FROM dbo.tblKharidOnlineSatheNarmafzar WHERE fldLevel=@Level;",
            connection)
            ' Only the first matching row is read. TOP (1) has no ORDER BY, so if several rows
            ' share a level, the server picks which one is used.
            cmd.Parameters.Add("@Level", SqlDbType.NVarChar, 15).Value = level
            Using rd As SqlDataReader = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                ' Convert.ToString turns DBNull into an empty string, so a null code reaches the
                ' blank check below instead of throwing.
                codeHesabdari = Convert.ToString(rd("fldCodeHesabdari")).Trim()
                levelName = Convert.ToString(rd("fldName")).Trim()
            End Using
        End Using

        If codeHesabdari = "" Then Return Nothing
        Dim codeKala As Long
        ' A code such as "A12" fails TryParse and returns Nothing, while "0012" parses as 12.
        If Not Long.TryParse(codeHesabdari, codeKala) Then Return Nothing

        Dim hesabdariConnStr = "Data Source=" & MyIp &
            ";Initial Catalog=hesabdari-Belneno-New;Persist Security Info=True;" &
            "User ID=appuser;Password=YOUR_DB_PASSWORD;TrustServerCertificate=True;Connect Timeout=30"

        ' The price lives in another catalog, so a second connection is opened here. The caller's
        ' connection stays open but is not used for this lookup.
        Using hConn As New SqlConnection(hesabdariConnStr)
            hConn.Open()
            Using cmd As New SqlCommand(
                "SELECT TOP (1) fldFeeForoosh FROM dbo.tblkala WHERE fldCodeKala=@CodeKala;",
                hConn)
                cmd.Parameters.Add("@CodeKala", SqlDbType.BigInt).Value = codeKala
                Dim val = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no item row matches and DBNull when the fee
                ' column is null. Both cases count as having no price.
                If val Is Nothing OrElse val Is DBNull.Value Then Return Nothing
                ' Item1 is the fee as a Decimal and Item2 is the trimmed level name.
                Return New Tuple(Of Decimal, String)(Convert.ToDecimal(val), levelName)
            End Using
        End Using
    End Function

    ' Returns list of (ModuleCode, ModuleName, FormName) for a level from tblKharidOnlineLevelModules JOIN tblKharidOnlineModules
    Private Function GetLevelModuleNames(connection As SqlConnection, level As String) As List(Of Tuple(Of String, String, String))
        ' Rows come ordered by the link table's sort column and then by module name. The list
        ' keeps that order and any duplicates, and a null form name arrives as an empty string
        ' through ISNULL.
        Dim result As New List(Of Tuple(Of String, String, String))()
        Using cmd As New SqlCommand(
            "
SELECT m.fldModuleCode, m.fldModuleName, ISNULL(m.fldFormName, N'') AS fldFormName
FROM dbo.tblKharidOnlineLevelModules lm
INNER JOIN dbo.tblKharidOnlineModules m ON m.fldModuleCode = lm.fldModuleCode
WHERE lm.fldLevel = @Level
ORDER BY lm.fldSort, m.fldModuleName;",
            connection)
            cmd.Parameters.Add("@Level", SqlDbType.NVarChar, 30).Value = level
            Using rd As SqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    result.Add(New Tuple(Of String, String, String)(
                        Convert.ToString(rd("fldModuleCode")),
                        Convert.ToString(rd("fldModuleName")),
                        Convert.ToString(rd("fldFormName"))))
                End While
            End Using
        End Using
        ' An unknown level gives an empty list, not Nothing.
        Return result
    End Function

    ' Returns the set of module codes available for a given sath level
    Private Function GetLevelModuleCodes(connection As SqlConnection, level As String) As HashSet(Of String)
        ' This set uses the default case-sensitive comparer, unlike the OrdinalIgnoreCase sets
        ' further down. Repeated codes from the name list collapse into one entry.
        Dim result As New HashSet(Of String)()
        Dim namesList = GetLevelModuleNames(connection, level)
        For Each item In namesList
            result.Add(item.Item1)
        Next
        Return result
    End Function

    ' Extracts the family prefix (forooshgahi, pakhsh) from a level string like "forooshgahi2"
    Private Function GetLevelFamily(level As String) As String
        ' Matching is by case-insensitive prefix. "Pakhsh2" yields "pakhsh" and "forooshgahiX"
        ' still yields "forooshgahi", while any other text yields an empty string, meaning no
        ' family.
        If String.IsNullOrEmpty(level) Then Return ""
        If level.StartsWith("forooshgahi", StringComparison.OrdinalIgnoreCase) Then Return "forooshgahi"
        If level.StartsWith("pakhsh", StringComparison.OrdinalIgnoreCase) Then Return "pakhsh"
        Return ""
    End Function

    ' Extracts the numeric rank from a level string like "forooshgahi3" -> 3
    Private Function GetLevelRank(level As String) As Integer
        Dim family = GetLevelFamily(level)
        If family = "" Then Return 0
        ' The family name is cut off by its length. For example, "forooshgahi3" leaves "3", which
        ' becomes rank 3, while a bare "pakhsh" leaves "", fails TryParse and gives 0.
        Dim numPart = level.Substring(family.Length)
        Dim rank As Integer
        ' TryParse with its default style accepts surrounding spaces and a sign. So "pakhsh 2"
        ' gives 2, and "pakhsh-1" gives -1, which the caller's range check then rejects.
        If Integer.TryParse(numPart, rank) Then Return rank
        Return 0
    End Function

    ' Returns the list of allowed upgrade levels for a given current level
    Private Function GetAllowedUpgradeLevels(currentLevel As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim family = GetLevelFamily(currentLevel)
        Dim rank = GetLevelRank(currentLevel)
        ' Only ranks 1 to 4 produce upgrades. Rank 0 (from an unparsable level) or anything above
        ' 4 gives an empty list.
        If family = "" OrElse rank < 1 OrElse rank > 4 Then Return result

        If family = "forooshgahi" Then
            ' forooshgahi users can upgrade to any higher forooshgahi level OR any pakhsh level
            For i As Integer = rank + 1 To 4
                ' The generated level names are always lowercase, whatever the case of the input.
                result.Add("forooshgahi" & i)
            Next
            ' The pakhsh loop starts at the current rank, not rank + 1. So "forooshgahi2" also
            ' gets pakhsh2, pakhsh3 and pakhsh4, and "forooshgahi4" gets only pakhsh4.
            For i As Integer = rank To 4
                result.Add("pakhsh" & i)
            Next
        ElseIf family = "pakhsh" Then
            ' pakhsh users can only upgrade within pakhsh family
            For i As Integer = rank + 1 To 4
                result.Add("pakhsh" & i)
            Next
        End If
        Return result
    End Function

#End Region

#Region "Module Purchase Helpers"
    Private Function ModuleCyviriooConnString() As String
        ' Uses integrated Windows security against the cyvirioo catalog on the MyIp host. Every
        ' module, customer, payment-map and T1 query below that is not a price lookup goes through
        ' this catalog.
        Return "Data Source=" & MyIp & ";Initial Catalog=cyvirioo_almasaccounting;Integrated Security=True;Connect Timeout=30"
    End Function

    Private Function ModuleHesabdariConnString() As String
        ' Points to the same accounting catalog that GetLevelPricing builds inline. Here it is
        ' used only for tblkala fee lookups.
        Return "Data Source=" & MyIp & ";Initial Catalog=hesabdari-Belneno-New;Persist Security Info=True;User ID=appuser;Password=YOUR_DB_PASSWORD;TrustServerCertificate=True;Connect Timeout=30"
    End Function

    ' Returns price for each module (from tblPishCodeVer7 joined with tblkala) as dictionary:
    ' key = ModuleCode, value = (ModuleName, CodeHesabdari, PriceRial, FormName)
    Private Function GetPricedModules() As Dictionary(Of String, Tuple(Of String, Long, Decimal, String))
        ' Keys ignore case, so a code the client sends as "abc" matches a table code "ABC".
        Dim result As New Dictionary(Of String, Tuple(Of String, Long, Decimal, String))(StringComparer.OrdinalIgnoreCase)
        ' Module rows are buffered in memory so the first connection is closed before the
        ' accounting catalog is opened.
        Dim moduleRows As New List(Of Tuple(Of String, String, Long, String))()

        Using zConn As New SqlConnection(ModuleCyviriooConnString())
            zConn.Open()
            ' Only modules with a non-zero accounting code are candidates for pricing.
            Using cmd As New SqlCommand(
                "SELECT fldCode, fldName, fldCodeHesabdari, ISNULL(fldFormName, N'') AS fldFormName FROM almasaccounting.tblPishCodeVer7 WHERE fldCodeHesabdari <> 0;",
                zConn)
                Using rd As SqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim newCode As String = Convert.ToString(rd("fldCode")).Trim()
                        ' Blank codes are skipped because they would become unusable dictionary
                        ' keys.
                        If newCode = "" Then Continue While
                        moduleRows.Add(New Tuple(Of String, String, Long, String)(
                            newCode,
                            Convert.ToString(rd("fldName")).Trim(),
                            Convert.ToInt64(rd("fldCodeHesabdari")),
                            Convert.ToString(rd("fldFormName")).Trim()))
                    End While
                End Using
            End Using
        End Using

        Dim priceMap As New Dictionary(Of Long, Decimal)()
        Using hConn As New SqlConnection(ModuleHesabdariConnString())
            hConn.Open()
            ' Only items with a fee above 5,000,000 are loaded. A module whose item costs that
            ' much or less drops out of the result and cannot be selected for purchase.
            Using cmd As New SqlCommand(
                "SELECT fldCodeKala, fldFeeForoosh FROM dbo.tblkala WHERE fldFeeForoosh > 5000000;", hConn)
                ' This query reads every qualifying item rather than only the codes needed, and it
                ' runs with a 120-second timeout instead of the default 30.
                cmd.CommandTimeout = 120
                Using rd As SqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim codeKala As Long = Convert.ToInt64(rd("fldCodeKala"))
                        ' If an item code repeats, the first row read keeps its fee.
                        If Not priceMap.ContainsKey(codeKala) Then
                            priceMap(codeKala) = Convert.ToDecimal(rd("fldFeeForoosh"))
                        End If
                    End While
                End Using
            End Using
        End Using

        ' The in-memory join prices a module only when its accounting code has a fee in priceMap.
        ' The first module row per code, compared without case, wins. For example, module "M1"
        ' with code 1001 and fee 6,000,000 becomes result("M1") = (name, 1001, 6000000, form).
        For Each item In moduleRows
            Dim newPrice As Decimal
            If priceMap.TryGetValue(item.Item3, newPrice) Then
                If Not result.ContainsKey(item.Item1) Then
                    result(item.Item1) = New Tuple(Of String, Long, Decimal, String)(item.Item2, item.Item3, newPrice, item.Item4)
                End If
            End If
        Next
        Return result
    End Function

    Private Function GetPurchasedModuleCodes(connection As SqlConnection, customerNumber As String) As HashSet(Of String)
        ' Gathers, into one case-insensitive set, the modules linked to the customer's level plus
        ' the distinct fldLevel values of the customer's tblMoshtariha rows. Level strings and
        ' module codes therefore sit side by side in the result.
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim customerLevel As String = ""

        Using cmd As New SqlCommand(
            "SELECT TOP (1) fldLevel FROM dbo.tblCodeNarmafzar WHERE fldCodeNarmafzar=@Customer;",
            connection)
            ' The same customer number is matched against fldCodeNarmafzar here and against
            ' fldCodeMoshtari in the last query.
            cmd.Parameters.Add("@Customer", SqlDbType.NVarChar, 50).Value = customerNumber
            Dim sath = cmd.ExecuteScalar()
            If sath IsNot Nothing AndAlso Not sath Is DBNull.Value Then
                customerLevel = Convert.ToString(sath).Trim()
            End If
        End Using

        ' A missing, null or blank level skips the level-module lookup, but the tblMoshtariha
        ' query still runs.
        If customerLevel <> "" Then
            Using cmd As New SqlCommand(
                "SELECT fldModuleCode FROM dbo.tblKharidOnlineLevelModules WHERE fldLevel=@Level;",
                connection)
                cmd.Parameters.Add("@Level", SqlDbType.NVarChar, 30).Value = customerLevel
                Using rd As SqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        result.Add(Convert.ToString(rd(0)).Trim())
                    End While
                End Using
            End Using
        End If

        Using cmd As New SqlCommand(
            "SELECT DISTINCT fldLevel FROM dbo.tblMoshtariha WHERE fldCodeMoshtari=@Customer AND fldLevel IS NOT NULL;",
            connection)
            cmd.Parameters.Add("@Customer", SqlDbType.NVarChar, 50).Value = customerNumber
            Using rd As SqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    result.Add(Convert.ToString(rd(0)).Trim())
                End While
            End Using
        End Using

        ' An unknown customer gives an empty set, which callers treat as owning nothing.
        Return result
    End Function

    Private Function GetModuleFormMap(connection As SqlConnection) As Dictionary(Of String, String)
        ' For each code the first form name read is kept. Rows with a blank code, or a null or
        ' blank form name, are left out.
        Dim formMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New SqlCommand(
            "SELECT fldModuleCode, fldFormName FROM dbo.tblKharidOnlineModules WHERE fldFormName IS NOT NULL AND LTRIM(RTRIM(fldFormName)) <> '';",
            connection)
            Using rd As SqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    Dim newCode As String = Convert.ToString(rd("fldModuleCode")).Trim()
                    If newCode <> "" AndAlso Not formMap.ContainsKey(newCode) Then
                        formMap(newCode) = Convert.ToString(rd("fldFormName")).Trim()
                    End If
                End While
            End Using
        End Using
        Return formMap
    End Function

    Private Function GetModuleNameMap(connection As SqlConnection) As Dictionary(Of String, String)
        ' Names from tblPishCodeVer7 are loaded first and take precedence. tblKharidOnlineModules
        ' only fills in codes not already present, so a code found in both tables keeps the first
        ' table's name.
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Using cmd As New SqlCommand(
            "SELECT fldCode, fldName FROM almasaccounting.tblPishCodeVer7 WHERE fldName IS NOT NULL;",
            connection)
            Using rd As SqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    Dim newCode As String = Convert.ToString(rd("fldCode")).Trim()
                    If newCode <> "" AndAlso Not result.ContainsKey(newCode) Then
                        result(newCode) = Convert.ToString(rd("fldName")).Trim()
                    End If
                End While
            End Using
        End Using

        ' Codes are trimmed and compared without case, so " m1" here counts as a repeat of an
        ' existing "M1".
        Using cmd As New SqlCommand(
            "SELECT fldModuleCode, fldModuleName FROM dbo.tblKharidOnlineModules WHERE fldModuleName IS NOT NULL;",
            connection)
            Using rd As SqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    Dim newCode As String = Convert.ToString(rd("fldModuleCode")).Trim()
                    If newCode <> "" AndAlso Not result.ContainsKey(newCode) Then
                        result(newCode) = Convert.ToString(rd("fldModuleName")).Trim()
                    End If
                End While
            End Using
        End Using

        Return result
    End Function

    <WebMethod()>
    Public Function GetKharidModuleInfo(CodeMoshtari As String, CodeNarmafzar As String) As String
        ' On success returns "OK|" followed by two JSON tables separated by "|". The first lists
        ' owned codes with display names. The second lists priced modules not yet owned, with
        ' their code, name, accounting code, price and form name. Any failure returns "ERROR|"
        ' plus a message.
        Try
            If String.IsNullOrWhiteSpace(CodeMoshtari) Then
                Return "ERROR|شماره مشتری معتبر نیست."
            End If
            Dim customerNumber As String = CodeMoshtari.Trim()

            Dim purchased As HashSet(Of String)
            Dim moduleNameMap As Dictionary(Of String, String)
            ' The owned set and the name map share one connection. It is closed before
            ' GetPricedModules opens its own two.
            Using connection As New SqlConnection(ModuleCyviriooConnString())
                connection.Open()
                purchased = GetPurchasedModuleCodes(connection, customerNumber)
                moduleNameMap = GetModuleNameMap(connection)
            End Using

            Dim priced = GetPricedModules()
            Dim grid As New DataTable("table")
            grid.Columns.Add("fldCode", GetType(String))
            grid.Columns.Add("fldName", GetType(String))

            ' Despite its name, this table is filled with priced modules the customer does not
            ' own, which is the list that can be bought.
            Dim purchasedTable As New DataTable("table")
            purchasedTable.Columns.Add("fldCode", GetType(String))
            purchasedTable.Columns.Add("fldName", GetType(String))
            purchasedTable.Columns.Add("fldCodeHesabdari", GetType(Long))
            purchasedTable.Columns.Add("fldPrice", GetType(Decimal))
            purchasedTable.Columns.Add("fldFormName", GetType(String))

            ' The owned set ignores case, so a priced key that differs only in case still counts
            ' as owned and is left out.
            For Each item In priced
                If Not purchased.Contains(item.Key) Then
                    purchasedTable.Rows.Add(
                        item.Key, item.Value.Item1, item.Value.Item2, item.Value.Item3, item.Value.Item4)
                End If
            Next

            ' Names are chosen in order: the priced module name, then the name map, then the code
            ' itself. This means every owned entry produces a row even when no name is known.
            For Each code In purchased
                Dim moduleName As String
                If priced.ContainsKey(code) Then
                    moduleName = priced(code).Item1
                ElseIf moduleNameMap.ContainsKey(code) Then
                    moduleName = moduleNameMap(code)
                Else
                    moduleName = code
                End If
                grid.Rows.Add(code, moduleName)
            Next

            Dim js As New DatatableToJson()
            Dim t As String = js.ConvertDataTableToJSON(grid)
            Dim t2 As String = js.ConvertDataTableToJSON(purchasedTable)
            Return "OK|" & t & "|" & t2

        Catch ex As Exception
            ' Every exception, including connection failures, comes back as text rather than being
            ' thrown, so callers must check the prefix.
            Return "ERROR|" & ex.Message
        End Try
    End Function

    <WebMethod()>
    Public Function sabteKharidModule(CodeMoshtari As String, CodeNarmafzar As String, SelectedCodesCsv As String, MablaghKhales As Decimal, MablaghFactor As Decimal, TedadAghsat As Integer) As String
        If String.IsNullOrWhiteSpace(CodeMoshtari) Then
            Return "ERROR|شماره مشتری معتبر نیست."
        End If
        If String.IsNullOrWhiteSpace(CodeNarmafzar) Then
            Return "ERROR|کد نرم‌افزار معتبر نیست."
        End If
        If String.IsNullOrWhiteSpace(SelectedCodesCsv) Then
            Return "ERROR|ماژولی انتخاب نشده است."
        End If
        If MablaghKhales < 0 Then
            Return "ERROR|مبلغ قابل پرداخت معتبر نیست."
        End If
        ' The factor must be positive and at least the net amount. For example, a factor of
        ' 10,000,000 with a net of 12,000,000 is rejected.
        If MablaghFactor <= 0 OrElse MablaghFactor < MablaghKhales Then
            Return "ERROR|مبلغ فاکتور معتبر نیست."
        End If
        ' A zero or negative installment count is treated as a single payment.
        If TedadAghsat < 1 Then
            TedadAghsat = 1
        End If

        Dim customerNumber As String = CodeMoshtari.Trim()
        Dim narmafzarCode = CodeNarmafzar.Trim()

        Try
            Dim pricedModules = GetPricedModules()
            Dim selectedList As New List(Of String)()
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Repeats are dropped case-insensitively because seen.Add returns False for them, so
            ' "A, a ,B" becomes A and B. Any code missing from the priced list aborts the request
            ' before anything is written.
            For Each rawCode In SelectedCodesCsv.Split(","c)
                Dim c = rawCode.Trim()
                If c = "" OrElse Not seen.Add(c) Then
                    Continue For
                End If
                If Not pricedModules.ContainsKey(c) Then
                    Return "ERROR|ماژول نامعتبر یا غیرقابل خرید: " & c
                End If
                selectedList.Add(c)
            Next

            If selectedList.Count = 0 Then
                Return "ERROR|ماژولی انتخاب نشده است."
            End If

            Dim totalModulesPrice As Decimal = 0
            For Each mCode In selectedList
                totalModulesPrice += pricedModules(mCode).Item3
            Next

            ' The factor may exceed the sum of current prices by at most 1 and may be lower. For
            ' example, prices of 6,000,000 and 7,000,000 allow a factor up to 13,000,001.
            If MablaghFactor > totalModulesPrice + 1 Then
                Return "ERROR|مبلغ فاکتور با قیمت ماژول‌ها هم‌خوان نیست."
            End If

            Using conn As New SqlConnection(ModuleCyviriooConnString())
                conn.Open()

                'Server date for due-date calc
                Dim serverDate As DateTime
                ' The database clock is read once, before the transaction, so all due dates come
                ' from one value.
                Using cmd As New SqlCommand("SELECT GETDATE();", conn)
                    serverDate = Convert.ToDateTime(cmd.ExecuteScalar())
                End Using

                ' Every write below is bound to this transaction. A failure at any step rolls all
                ' of them back.
                Using tran = conn.BeginTransaction()
                    Try
                        'تقسیم مبلغ خالص به اقساط
                        Dim baseAmt As Decimal = Math.Floor(MablaghKhales / TedadAghsat)
                        ' The array holds TedadAghsat ids, indexed by installment number minus
                        ' one.
                        Dim idsFromTableT(TedadAghsat - 1) As Long
                        Dim createdForAmount As Decimal = 0

                        ' Create one T1 payment row per installment
                        For inst As Integer = 1 To TedadAghsat
                            ' The last installment takes the remainder so the parts add up to the
                            ' net exactly: 3,333,333, 3,333,333 and 3,333,334. With a net of 0
                            ' every part is 0.
                            Dim partAmount As Decimal = If(inst = TedadAghsat, MablaghKhales - createdForAmount, baseAmt)
                            Dim idFromTableT = SaveSupportPay(tran.Connection, tran, "خرید ماژول " & customerNumber, customerNumber, partAmount)
                            ' A non-positive id from SaveSupportPay counts as failure. Throwing
                            ' sends control to the rollback below.
                            If idFromTableT <= 0 Then Throw New Exception("ایجاد لینک پرداخت قسط " & inst & " ناموفق بود.")
                            idsFromTableT(inst - 1) = idFromTableT
                            createdForAmount += partAmount
                        Next

                        ' The first installment's payment id stands for the whole order. It is
                        ' stored in the map row, used to read the link, returned to the caller,
                        ' and is the key GetKharidModuleStatus looks up.
                        Dim primaryIDFromTableT As Long = idsFromTableT(0)

                        ' Create one map row for gateway identifier/state
                        Dim idMap As Long
                        ' The map row starts in state 'new'. SCOPE_IDENTITY returns the identity
                        ' created by this insert, which becomes IDMap for the item and installment
                        ' rows.
                        Using cmd As New SqlCommand("
INSERT INTO dbo.tblKharidModulePaymentMap (IDFromTableT, fldShomareMoshtari, fldCodeNarmafzar, fldMablaghKhales, fldMablaghFactor, fldVaziat)
VALUES (@IDFromTableT, @ShomareMoshtari, @CodeNarmafzar, @MablaghKhales, @MablaghFactor, N'new');
SELECT CAST(SCOPE_IDENTITY() AS BIGINT);", tran.Connection, tran)
                            cmd.Parameters.Add("@IDFromTableT", SqlDbType.BigInt).Value = primaryIDFromTableT
                            cmd.Parameters.Add("@ShomareMoshtari", SqlDbType.NVarChar, 50).Value = customerNumber
                            cmd.Parameters.Add("@CodeNarmafzar", SqlDbType.NVarChar, 50).Value = narmafzarCode
                            ' AddWithValue infers a decimal parameter type from the Decimal
                            ' argument.
                            cmd.Parameters.AddWithValue("@MablaghKhales", MablaghKhales)
                            cmd.Parameters.AddWithValue("@MablaghFactor", MablaghFactor)
                            idMap = Convert.ToInt64(cmd.ExecuteScalar())
                        End Using

                        ' Insert module items (one record per module)
                        For Each mCode In selectedList
                            ' The stored name and price come from the server-side pricing, not
                            ' from anything the client sent.
                            Dim info = pricedModules(mCode)
                            Using cmd As New SqlCommand("
INSERT INTO dbo.tblKharidModuleItems (IDMap, fldModuleCode, fldCodeHesabdari, fldName, fldPrice)
VALUES (@IDMap, @Code, @CodeHesabdari, @Name, @Price);", tran.Connection, tran)
                                cmd.Parameters.Add("@IDMap", SqlDbType.BigInt).Value = idMap
                                cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = mCode
                                cmd.Parameters.Add("@CodeHesabdari", SqlDbType.BigInt).Value = info.Item2
                                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 200).Value = info.Item1
                                cmd.Parameters.AddWithValue("@Price", info.Item3)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next

                        'ثبت اقساط مشتری
                        For inst As Integer = 1 To TedadAghsat
                            ' Installment n falls due n - 1 months after the server date.
                            ' AddMonths clamps to the month's end, so 31 January plus one month
                            ' gives the last day of February.
                            Dim dueDate As DateTime = serverDate.AddMonths(inst - 1)
                            Dim dueDateJalali = ToJalaliNumber(dueDate)
                            ' Each installment is tied to the T1 row created for it, using the
                            ' same index as the creation loop.
                            Dim idJarEco = SaveSupportInstallment(tran.Connection, tran, customerNumber, idMap, inst, dueDateJalali, idsFromTableT(inst - 1))
                            If idJarEco <= 0 Then Throw New Exception("ثبت قسط " & inst & " ناموفق بود.")
                        Next

                        Dim paymentLink As String = ""
                        ' The link is read on the transaction's connection, so the T1 row created
                        ' above is visible. A null link leaves paymentLink empty.
                        Using cmd As New SqlCommand("SELECT TOP (1) Link FROM dbo.T1 WHERE Id=@Id;", tran.Connection, tran)
                            cmd.Parameters.Add("@Id", SqlDbType.BigInt).Value = primaryIDFromTableT
                            Dim linkVal = cmd.ExecuteScalar()
                            If linkVal IsNot Nothing AndAlso Not linkVal Is DBNull.Value Then
                                paymentLink = Convert.ToString(linkVal)
                            End If
                        End Using

                        ' The commit happens only after every write and the link read. Returning
                        ' from inside the Using blocks still disposes the transaction and the
                        ' connection.
                        tran.Commit()
                        Return "OK|" & primaryIDFromTableT & "|" & paymentLink

                    Catch ex As Exception
                        ' Failures before the transaction begins, such as pricing or opening the
                        ' connection, are caught by the outer Catch instead.
                        tran.Rollback()
                        Return "ERROR|" & ex.Message
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Return "ERROR|" & ex.Message
        End Try
    End Function

    <WebMethod()>
    Public Function GetKharidModuleStatus(IDFromTableT As Long) As String
        Try
            If IDFromTableT <= 0 Then
                Return "ERROR|شناسه پرداخت معتبر نیست."
            End If

            Using connection As New SqlConnection(ModuleCyviriooConnString())
                connection.Open()
                Using cmd As New SqlCommand(
                    "SELECT TOP (1) fldVaziat FROM dbo.tblKharidModulePaymentMap WHERE IDFromTableT=@IDFromTableT;",
                    connection)
                    cmd.Parameters.Add("@IDFromTableT", SqlDbType.BigInt).Value = IDFromTableT
                    Dim state = cmd.ExecuteScalar()
                    If state Is Nothing OrElse state Is DBNull.Value Then
                        Return "ERROR|سفارش پیدا نشد."
                    End If
                    If Convert.ToString(state).Trim() = "payed" Then
                        Return "OK|PAID"
                    End If
                    Return "OK|PENDING"
                End Using
            End Using
        Catch ex As Exception
            Return "ERROR|" & ex.Message
        End Try
    End Function

#End Region

End Class
