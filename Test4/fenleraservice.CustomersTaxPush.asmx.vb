Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.Data.SqlClient
Imports System.Data
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Net.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

#Region "پروژه مشتریان"
    Public Function CalculateActiveCode700(ByVal Serial)
        Dim str2, str3, str As String
        Dim s2 As String, FnumToCord As Integer
        Dim num As String
        Try

            ' Drops the last four characters of the serial, so only the leading part feeds the
            ' code; a serial shorter than four characters makes Mid fail and the Catch returns
            ' "error".
            Serial = Mid(Serial, 1, Len(Serial) - 4)
            Dim Strs As String = CStr(Serial)
            Dim str1 As String = LCase(Strs)
            ' This one lowercased serial is refused outright with the same "error" result that any
            ' exception produces.
            If str1 = "1254654761" Then
                CalculateActiveCode700 = "error"
                Exit Function
            End If
            FnumToCord = Len(str1)
            ' Each character is handled on its own and its output is appended, so the intermediate
            ' string usually grows longer than the serial.
            For k = 1 To FnumToCord
                s2 = Mid$(str1, k, 1)
                If IsNumeric(s2) Then
                    ' The tests run one after another, so a remapped digit can be remapped again:
                    ' "1" becomes "9" and then the later "9" test turns it back into "1", "2" ends
                    ' as "1" via "5", and "3" ends as "8" via "7". "8" is never remapped.
                    If s2 = "1" Then s2 = "9"
                    If s2 = "2" Then s2 = "5"
                    If s2 = "3" Then s2 = "7"
                    If s2 = "4" Then s2 = "4"
                    If s2 = "5" Then s2 = "1"
                    If s2 = "6" Then s2 = "2"
                    If s2 = "7" Then s2 = "8"
                    If s2 = "9" Then s2 = "1"
                    ' Appends s2*s2+s2 as text after string-to-number conversion, e.g. a final
                    ' digit "1" appends "2" and a final digit "4" appends "20".
                    str &= (s2 * s2) + s2
                Else
                    If s2 = "V" Then
                        str += "A"
                    Else
                        If s2 = "w" Then
                            str += "C"
                        Else
                            If s2 = "x" Then
                                str += "Q"
                            Else
                                If s2 = "y" Then
                                    str += "F"
                                Else
                                    If s2 = "z" Then
                                        str += "M"
                                    Else
                                        ' Any other non-digit is shifted five code points up, e.g.
                                        ' "a" becomes "f".
                                        str += Chr(Asc(s2) + 5)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Every zero in the intermediate string is replaced before the halves are split and
            ' converted to numbers.
            str = Replace(str, "0", "6")
            Dim ss As New clShamsi
            ss.CurrentFullJalaliDate()
            ' The reversed literal gives the fixed suffix "69" that ends every successful result.
            str3 = StrReverse("96")
            str2 = str3
            Dim num2, str4, str5 As String, num3 As Long
            str4 = num
            ' Assigning the division to a Long rounds half to even, e.g. a length of 5 gives 2.5
            ' and then 2, so the second half takes the extra character.
            num3 = Len(str) / 2
            num2 = Mid$(str, 1, num3)
            str5 = Mid$(str, num3 + 1, Len(str))
            str = CLng(num2) * CLng(str4)
            str += "-" + CStr(CLng(str5) * CLng(str4))
            ' The result is str4, then both products joined with the "-" removed, then the "69"
            ' suffix.
            CalculateActiveCode700 = Trim(str4) & Trim(str.ToString().Replace("-", "")) & Trim(str2)
        Catch ex As Exception
            CalculateActiveCode700 = "error"
        End Try
    End Function


    ''' <summary>
    ''' Exposed as a web method. Returns the text "true" or "false", not a Boolean, depending only
    ''' on IsCorrectShomareMoshtari.
    ''' </summary>
    <WebMethod>
    Public Function UpdateTest(CodeMoshtari As String)
        Dim Alm As New classFentedor
        Dim dt As New DataTable
        Dim dt2 As New DataTable

        dt2.Columns.Add("messageerror")
        dt2.Columns.Add("messagesherkat")
        dt2.Columns.Add("linkedownload")
        dt2.Columns.Add("version")


        If IsCorrectShomareMoshtari(CodeMoshtari) = False Then
            Return "false"
        End If

        Return "true"
    End Function

    <WebMethod>
    Public Function IsCorrectInfoUser(UserName, Password)
        Dim Alm As New classFentedor
        Dim dt As New DataTable
        dt = Alm.GDtTB("Select * from webtblUserInfo Where fldUserName='" & Replace(CStr(UserName), "'", "''") & "' And fldPassword='" & Replace(CStr(Password), "'", "''") & "'")
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A customer code passes only if it exists in tblMoshtariha and its support period has not run
    ''' out. "parsiktrial" is accepted when it is not in the table, and no expiry check is made for
    ''' it.
    ''' </summary>
    Public Function IsCorrectShomareMoshtari(CodeMoshtari)
        Dim Alm As New classFentedor
        Dim dt As New DataTable
        dt = Alm.GDtTB("Select fldCodeMoshtari from tblMoshtariha Where fldCodeMoshtari='" & Replace(CStr(CodeMoshtari), "'", "''") & "'")
        If dt.Rows.Count > 0 Then

            IsCorrectShomareMoshtari = True

            If PoshtibaniMonghazi(CodeMoshtari) = True Then IsCorrectShomareMoshtari = False

        Else
            If CodeMoshtari = "parsiktrial" Then
                IsCorrectShomareMoshtari = True
            Else
                IsCorrectShomareMoshtari = False

            End If
        End If
    End Function

    ''' <summary>
    ''' Looks the code up through classAlmas, but the expiry check still goes through
    ''' PoshtibaniMonghazi, which queries through classFentedor.
    ''' </summary>
    Public Function IsCorrectShomareMoshtariAlmas(CodeMoshtari As String) As Boolean
        Dim Alm As New classAlmas
        Dim dt As DataTable = Alm.GDtTB("Select fldCodeMoshtari from tblMoshtariha Where fldCodeMoshtari='" & Replace(CStr(CodeMoshtari), "'", "''") & "'")
        Return dt.Rows.Count > 0 AndAlso PoshtibaniMonghazi(CodeMoshtari) = False
    End Function

    ''' <summary>
    ''' Same existence check as IsCorrectShomareMoshtari but without any support-expiry check.
    ''' </summary>
    Public Function IsCorrectShomareMoshtariFentedor(CodeMoshtari)
        Dim Alm As New classFentedor
        Dim dt As New DataTable
        dt = Alm.GDtTB("Select fldCodeMoshtari from tblMoshtariha Where fldCodeMoshtari='" & Replace(CStr(CodeMoshtari), "'", "''") & "'")
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns True when support has expired. Only the first tblTamdid row is compared. The current
    ''' Jalali date and fldDateEngheza are compared as Long numbers, which keeps date order only if
    ''' both use the same fixed digit layout.
    ''' </summary>
    Public Function PoshtibaniMonghazi(CodeMoshtari)
        Dim Alm As New classFentedor
        Dim dt As New DataTable
        PoshtibaniMonghazi = False
        dt = Alm.GDtTB("SELECT        fldDateEngheza" & vbLf & "            FROM            almasaccounting.tblTamdid" & vbLf & "            WHERE        (fldCodeMoshtari = '" & Replace(CStr(CodeMoshtari), "'", "''") & "')")

        If dt.Rows.Count > 0 Then
            Dim class1 As New clShamsi
            Dim d1 As Long = class1.CurrentFullJalaliDate
            Dim d2 As Long = dt.Rows(0)("fldDateEngheza")
            If d1 > d2 Then
                PoshtibaniMonghazi = True
            End If
        Else
            ' A customer with no renewal row counts as expired, so IsCorrectShomareMoshtari
            ' rejects them.
            PoshtibaniMonghazi = True
        End If

    End Function



    Public Function IsActive(UserName)
        Dim Alm As New classFentedor
        ' Any fldActive other than "1" means inactive. An unknown user leaves Rows(0) out of range
        ' and throws.
        If Alm.GDtTB("Select * from WebtblUserInfo Where fldUserName='" & Replace(CStr(UserName), "'", "''") & "'").Rows(0)("fldActive") <> "1" Then Return False Else Return True

    End Function
    Private Sub SaveInfo(UserName, strMatn, strMobile, strTedad)

        Dim Alm As New classFentedor
        Dim c As New clShamsi

        ' ServerDate returns the database server's clock, not the web server's, and its full value
        ' is stored as fldTime.
        Dim strDate As String = ServerDate()
        Dim strShamsiDate As String = c.CurrentFullJalaliDate()

        Alm.gAp("INSERT INTO WebtblSmsArchive " &
            "(fldUserName, fldMatn, fldDate, fldTime, fldMobile, fldTedad) " &
            "VALUES('" & Replace(CStr(UserName), "'", "''") & "','" & Replace(CStr(strMatn), "'", "''") & "','" & strShamsiDate & "','" & strDate & "','" & Replace(CStr(strMobile), "'", "''") & "','" & Replace(CStr(strTedad), "'", "''") & "')")

    End Sub
    ''' <summary>
    ''' Uses SQL GETDATE, so every timestamp the service writes follows the database server's clock.
    ''' </summary>
    Public Function ServerDate()
        Dim Alm As New classFentedor
        Dim dt As New DataTable
        dt = Alm.GDtTB("Select GetDate() As CurrentDate")
        Return dt.Rows(0)("CurrentDate")
    End Function

    Public Function Etebar(UserName, Passwors)
        Dim Alm As New classFentedor
        Dim dt As New DataTable
        ' The credit is the sum of every fldTedad row for the user, converted to decimal. With no
        ' rows SUM yields NULL, which is reported as 0.
        dt = Alm.GDtTB("Select Sum(Convert(dec,fldTedad)) as SumTedad from webtblEtebar Where fldUserName='" & Replace(CStr(UserName), "'", "''") & "'")
        If IsDBNull(dt.Rows(0)("SumTedad")) = False Then
            Etebar = dt.Rows(0)("SumTedad")
        Else
            Etebar = 0
        End If

    End Function

    ''' <summary>
    ''' Counts numbers in a CRLF-separated list, e.g. "a" &amp; vbCrLf &amp; "b" gives 2. A trailing
    ''' CRLF adds an empty entry and is counted too.
    ''' </summary>
    Public Function TedadeShomareGoroohi(ByVal Shomare)

        Dim Alm As New classFentedor
        Dim TedadKol As Long
        If Shomare = "" Then
            TedadKol = 0
        Else
            Dim Arr() As String = Split(Shomare, vbCrLf)
            TedadKol = UBound(Arr) + 1
        End If
        Return TedadKol
    End Function
    ''' <summary>
    ''' Returns message parts per recipient times TedadeTel. Each call also logs a row to tblWebAz.
    ''' </summary>
    Public Function TedadePayamak(Matn, TedadeTel, Lang)

        Dim Alm As New classFentedor
        Dim TedadCodeNamechi As Long = 1
        Dim SabetFarsi As Integer = 69
        Dim SabetEnglish As Integer = 140
        Dim TedadKol, TedadPayam As Long

        TedadKol = Matn.ToString.Length
        If Lang = "farsi" Then
            ' Persian text uses 69-character parts: exactly 69 gives 1, otherwise length\69+1,
            ' e.g. 70 gives 2 and 138 gives 3.
            If TedadKol = SabetFarsi Then TedadPayam = 1 Else TedadPayam = TedadKol \ 69 + 1
            Alm.gAp("INSERT INTO tblWebAz (fld1, fld2) VALUES('Farsi','" & TedadPayam & "' ) ")
        Else
            ' Any Lang other than "farsi" uses 140-character blocks, each counted as 2, e.g. 100
            ' gives 2 and 200 gives 4.
            If TedadKol = SabetEnglish Then TedadPayam = 2 Else TedadPayam = (TedadKol \ 140 + 1) * 2
            Alm.gAp("INSERT INTO tblWebAz (fld1, fld2) VALUES('English','' ) ")

        End If

        Return TedadPayam * TedadeTel



    End Function

    ''' <summary>
    ''' Starts from True and turns False at the first character outside the accepted set, so an
    ''' empty string counts as Persian.
    ''' </summary>
    Public Function IsFarsi(strMatn)

        Dim s As String
        Dim n As Long

        n = strMatn.ToString.Length
        IsFarsi = True
        For i As Long = 0 To n - 1
            s = Mid(strMatn, i + 1, 1)


            ' Asc returns codes in the system ANSI code page. The accepted set is the range 194 to
            ' 237 plus a few single codes, including space, CR and LF.
            If (Asc(s) >= 194 And Asc(s) < 238) Or
                (Asc(s) = 32) Or (Asc(s) = 141) Or
                    (Asc(s) = 142) Or
                    (Asc(s) = 144) Or
                    (Asc(s) = 129) Or
                    (Asc(s) = 152) Or
                    (Asc(s) = 13) Or Asc(s) = 10 Then
            Else

                IsFarsi = False
                Exit For
            End If

        Next


    End Function

    ''' <summary>
    ''' Deducts Tedad from the user's "kasr" credit row and then archives the sent message.
    ''' </summary>
    Private Sub KasreEtebar(UserName, Tedad, strMatn, strMobile)

        Dim Alm As New classFentedor
        Dim dt As New DataTable
        Dim sbtTedad As Decimal
        Dim strDate As String
        Dim strShamsiDate As String

        Dim c As New clShamsi

        strDate = ServerDate()
        ' The time is written as unpadded hour:minute:second, e.g. "9:5:3".
        strDate = Hour(strDate) & ":" & Minute(strDate) & ":" & Second(strDate)
        strShamsiDate = c.CurrentFullJalaliDate()


        ' The new balance is computed here and written back in a separate statement. Rows(0)
        ' throws if the user has no "kasr" row.
        sbtTedad = Alm.GDtTB("Select * from WebtblEtebar  Where  fldUserName='" & Replace(CStr(UserName), "'", "''") & "' And fldType='kasr'").Rows(0)("fldTedad")
        sbtTedad = sbtTedad - Tedad
        Alm.GDtTB("Update WebtblEtebar Set fldTedad=" & sbtTedad & " Where fldUserName='" & Replace(CStr(UserName), "'", "''") & "' And fldType='kasr'")

        Alm.gAp("INSERT INTO WebtblSmsArchive " &
            "(fldUserName, fldMatn,fldDate,fldTime,fldMobile,fldTedad) " &
            "VALUES('" & Replace(CStr(UserName), "'", "''") & "','" & Replace(CStr(strMatn), "'", "''") & "','" & strShamsiDate & "','" & strDate & "','" & Replace(CStr(strMobile), "'", "''") & "','" & Tedad & "') ")

    End Sub
#End Region


#Region "tax"

    <WebMethod>
    Public Function SaveTax(CodeMoshtari As String, privateKey As String, memory As String) As Long

        Dim class1 As New classMoadian

        Dim s1 As New SqlConnection
        Dim c1 As New SqlCommand
        Dim flagSabt As Long
        Try
            s1.ConnectionString = class1.Connect()

            c1.Connection = s1
            c1.CommandType = CommandType.StoredProcedure
            c1.Parameters.AddWithValue("@CodeMoshtari", CodeMoshtari)
            c1.Parameters.AddWithValue("@privateKey", privateKey)
            c1.Parameters.AddWithValue("@memory", memory)

            c1.Parameters.Add("@flagSabt", SqlDbType.Int)
            c1.Parameters("@flagSabt").Direction = ParameterDirection.Output
            c1.Parameters.Add("@IDOutPut", SqlDbType.Int)
            c1.Parameters("@IDOutPut").Direction = ParameterDirection.Output

            ' A 240-second command timeout, longer than the ADO.NET default of 30.
            c1.CommandTimeout = 240
            c1.CommandText = "SaveTax"

            s1.Open()
            c1.ExecuteNonQuery()
            flagSabt = Convert.ToString(c1.Parameters("@IDOutPut").Value)

            s1.Close()


        Catch ex As Exception

        End Try


        ' Zero, or a failed call that left flagSabt at 0, returns 0. Any other value, negative
        ' included, is returned as is.
        If (Not flagSabt = 0) Then Return flagSabt Else Return 0
    End Function
    <WebMethod>
    Public Function SaveTidTax(CodeMoshtari As String) As String

        Dim class1 As New classMoadian

        Dim s1 As New SqlConnection
        Dim c1 As New SqlCommand
        Dim flagSabt As Long
        Try
            s1.ConnectionString = class1.Connect()

            c1.Connection = s1
            c1.CommandType = CommandType.StoredProcedure
            c1.Parameters.AddWithValue("@CodeMoshtari", CodeMoshtari)

            c1.Parameters.Add("@flagSabt", SqlDbType.Int)
            c1.Parameters("@flagSabt").Direction = ParameterDirection.Output

            c1.CommandTimeout = 240
            c1.CommandText = "SaveTidTax"

            s1.Open()
            c1.ExecuteNonQuery()
            flagSabt = Convert.ToString(c1.Parameters("@flagSabt").Value)

            s1.Close()


        Catch ex As Exception

        End Try


        ' Negative output values are reported as 0, unlike SaveTax.
        If (flagSabt > 0) Then Return flagSabt Else Return 0
    End Function
    <WebMethod>
    Public Function GetTidTax(CodeMoshtari As String) As Long
        Dim class1 As New classMoadian

        Try

            ' Reads fldShenaseOK for the customer. Any failure, including no row or a non-numeric
            ' value, returns 0.
            Dim ssss As String = String.Format("Select fldShenaseOK from draravio_moadian.tblTax where CodeMoshtari='{0}'", Replace(CodeMoshtari, "'", "''"))
            Dim Tid As Long = class1.SingleSelect(ssss)
            Return Tid

        Catch ex As Exception
            Return 0
        End Try
    End Function
#End Region


#Region "Push Notification"

    ''' <summary>
    ''' Looks up the customer's row in the central TblMain and builds a connection string from its
    ''' FldAddress. Callers test the returned text against the "No Result" sentinel instead of a
    ''' null.
    ''' </summary>
    Public Function TokenConnection(fldCodeMoshtari As String) As String
        Dim class1 As New Class1
        Dim dt2 As System.Data.DataTable
        Dim strConnection As String
        Dim Arr(4) As String

        Arr(0) = MyIp
        Arr(1) = "zomorodo_online"
        Arr(2) = "fenlera"
        Arr(3) = "YOUR_DB_PASSWORD"

        strConnection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        strConnection = String.Format(strConnection, Arr(0), Arr(1), Arr(2), Arr(3))

        Dim ssss As String = "Select top(1) * From TblMain Where fldCodeMoshtari = '" & Replace(fldCodeMoshtari, "'", "''") & "'"

        dt2 = class1.GDtTB(ssss, strConnection)
        If dt2.Rows.Count > 0 Then
            ' FldAddress must hold at least four "]"-separated parts, read in order as server,
            ' catalog, user and password. Fewer parts make Arr(3) go out of range and throw.
            Arr = System.Text.RegularExpressions.Regex.Split(dt2.Rows(0)("FldAddress"), "]")
            strConnection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
            strConnection = String.Format(strConnection, Arr(0), Arr(1), Arr(2), Arr(3))
            Return strConnection
        Else
            Return "No Result"
        End If
    End Function
    ''' <summary>
    ''' Writes the token into the customer's lowest-ID TblMain row whose fldImei is shorter than 15
    ''' characters, unless that token is already stored for the customer. It sets the shared IsTrue
    ''' flag that GetTokenData reads.
    ''' </summary>
    Public Function SaveTokenConnection(fldCodeMoshtari As String, fldTokenId As String) As Boolean
        Dim class1 As New Class1
        Dim IdMin As Long, CountImei As Integer
        Dim strConnection, ssss As String
        Dim Arr(4) As String
        Dim dt4 As System.Data.DataTable
        IsTrue = False

        Arr(0) = MyIp
        Arr(1) = "zomorodo_online"
        Arr(2) = "fenlera"
        Arr(3) = "YOUR_DB_PASSWORD"
        strConnection = "Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};Max Pool Size=500;"
        strConnection = String.Format(strConnection, Arr(0), Arr(1), Arr(2), Arr(3))
        ssss = "Select  MIN(ID) AS ID From TblMain Where len(fldImei)<15 and fldCodeMoshtari = '" & Replace(fldCodeMoshtari, "'", "''") & "'"
        dt4 = class1.GDtTB(ssss, strConnection)
        ' MIN over no matching rows still returns one row holding NULL, so this test passes.
        ' Converting that empty value to Long then throws, and the Catch returns False.
        If dt4.Rows.Count > 0 Then
            Try
                IdMin = dt4.Rows(0)("ID").ToString
                ssss = "Select Count(ID) as CountImei From TblMain Where fldImei='" & Replace(fldTokenId, "'", "''") & "' and fldCodeMoshtari = '" & Replace(fldCodeMoshtari, "'", "''") & "'"
                CountImei = class1.SingleSelect(ssss, strConnection)
                ' A token that is already registered is not written again, but the call still
                ' counts as success.
                If CountImei = 0 Then
                    ssss = "Update TblMain Set fldImei='" & Replace(fldTokenId, "'", "''") & "' Where len(fldImei)<15 and ID=" & IdMin & " and fldCodeMoshtari = '" & Replace(fldCodeMoshtari, "'", "''") & "'"
                    class1.gAp(ssss, strConnection)
                End If
                IsTrue = True
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Fills the first free tblSetting slot, meaning fldImei shorter than 15 characters, in the
    ''' customer database with token, visitor name and push token. It then marks the matching
    ''' tblSettingMovaghat rows with fldVaziat=1.
    ''' </summary>
    Private Function SaveSettingToken(fldTokenId As String, NameVisitor As String, fldCodeMoshtari As String, fldTokenPush As String) As Boolean
        Dim IdMin As Long
        Dim ssss, strConnection As String
        Dim dt As System.Data.DataTable
        Dim class1 As New Class1
        IsTrue = False


        ' An empty push token is handed to SaveSettingToken3. Exit Function then returns the
        ' default False, so callers must read IsTrue to see the outcome.
        If fldTokenPush = "" Then SaveSettingToken3(fldTokenId, NameVisitor, fldCodeMoshtari) : Exit Function
        ssss = "select MIN(FldId) AS FldId from tblSetting where len(FldImei)<15"
        strConnection = TokenConnection(fldCodeMoshtari)
        If strConnection = "No Result" Then Return False
        dt = class1.GDtTB(ssss, strConnection)
        Dim j As New CalvoNia.DatatableToJson
        If dt.Rows.Count > 0 Then
            IdMin = dt.Rows(0)("FldId").ToString
            ssss = "Update tblSetting Set fldImei='" & Replace(fldTokenId, "'", "''") & "',FldN_Visitor=N'" & Replace(NameVisitor, "'", "''") & "',fldToken='" & Replace(fldTokenPush, "'", "''") & "' Where len(fldImei)<15 and FldId=" & IdMin
            class1.gAp(ssss, strConnection)
            ssss = "Update zomorodo_majidfenlera.tblSettingMovaghat Set fldVaziat=1 where fldTokenId='" & Replace(fldTokenId, "'", "''") & "'"
            class1.gAp(ssss, strConnection)
            IsTrue = True
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Same slot fill as SaveSettingToken, but fldToken is left unchanged.
    ''' </summary>
    Private Function SaveSettingToken3(fldTokenId As String, NameVisitor As String, fldCodeMoshtari As String) As Boolean
        Dim IdMin As Long
        Dim ssss, strConnection As String
        Dim dt As System.Data.DataTable
        Dim class1 As New Class1
        IsTrue = False
        ssss = "select MIN(FldId) AS FldId from tblSetting where len(FldImei)<15"
        strConnection = TokenConnection(fldCodeMoshtari)
        If strConnection = "No Result" Then Return False
        dt = class1.GDtTB(ssss, strConnection)
        Dim j As New CalvoNia.DatatableToJson
        If dt.Rows.Count > 0 Then
            IdMin = dt.Rows(0)("FldId").ToString
            ssss = "Update tblSetting Set fldImei='" & Replace(fldTokenId, "'", "''") & "',FldN_Visitor=N'" & Replace(NameVisitor, "'", "''") & "' Where len(fldImei)<15 and FldId=" & IdMin
            class1.gAp(ssss, strConnection)
            ssss = "Update zomorodo_majidfenlera.tblSettingMovaghat Set fldVaziat=1 where fldTokenId='" & Replace(fldTokenId, "'", "''") & "'"
            class1.gAp(ssss, strConnection)
            IsTrue = True
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Order matters: SaveTokenConnection resets IsTrue and sets it only on success. The settings
    ''' step runs only then and resets it again, so "OK" means both steps succeeded.
    ''' </summary>
    <WebMethod>
    Public Function GetTokenData(CodeMoshtari As String, NameVisitor As String, TokenId As String, TokenPush As String)
        Try
            SaveTokenConnection(CodeMoshtari, TokenId)
            If IsTrue = True Then
                SaveSettingToken(TokenId, NameVisitor, CodeMoshtari, TokenPush)
            End If
            If IsTrue = True Then
                Return "OK"
            Else
                Return "No Result"
            End If
        Catch ex As Exception
            Return "No Result"
        End Try

    End Function
    ''' <summary>
    ''' Updates the tblSetting row that already holds the token, or fills the first free slot when
    ''' the token is absent. In both cases it also stores the visitor code and name.
    ''' </summary>
    Private Function SaveSettingToken2(fldTokenId As String, NameVisitor As String, fldCodeMoshtari As String, CodeVisitor As String) As Boolean

        Dim CountImei As Integer, IdMin As Long
        Dim ssss, strConnection As String
        Dim class1 As New Class1
        IsTrue = False
        strConnection = TokenConnection(fldCodeMoshtari)
        If strConnection = "No Result" Then Return False
        ssss = "select count(FldId) AS FldId from tblSetting where FldImei='" & Replace(fldTokenId, "'", "''") & "'"
        CountImei = class1.SingleSelect(ssss, strConnection)
        ' A new token takes the lowest free slot. An existing token has its row updated in place,
        ' so a device keeps a single row.
        If CountImei = 0 Then
            ssss = "select MIN(FldId) AS FldId from tblSetting where len(FldImei)<15"
            IdMin = class1.SingleSelect(ssss, strConnection)
            ssss = "Update tblSetting Set fldImei='" & Replace(fldTokenId, "'", "''") & "',FldC_Visitor='" & Replace(CodeVisitor, "'", "''") & "',FldN_Visitor=N'" & Replace(NameVisitor, "'", "''") & "' Where len(fldImei)<15 and FldId=" & IdMin
            class1.gAp(ssss, strConnection)
        Else
            ssss = "Update tblSetting Set fldImei='" & Replace(fldTokenId, "'", "''") & "',FldC_Visitor='" & Replace(CodeVisitor, "'", "''") & "',FldN_Visitor=N'" & Replace(NameVisitor, "'", "''") & "' Where FldImei='" & Replace(fldTokenId, "'", "''") & "'"
            class1.gAp(ssss, strConnection)
        End If
        ssss = "Update zomorodo_majidfenlera.tblSettingMovaghat Set fldVaziat=1 where fldTokenId='" & Replace(fldTokenId, "'", "''") & "'"
        class1.gAp(ssss, strConnection)
        IsTrue = True
        Return True
    End Function
#End Region

End Class
