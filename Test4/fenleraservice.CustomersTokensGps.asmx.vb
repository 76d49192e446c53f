Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.UI
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports System.Web.Script.Services

Partial Public Class fenleraservice
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Adds one TblAshkhasNew row for each element of the JSON array and does not check for codes
    ''' that already exist. The reply goes through setOutput, and the function value itself is
    ''' always an empty string. The JSON keys FldC_Meli, FldC_Posti and FldShomarehesab feed the
    ''' columns FldCodeMeli, fldCodePosti and FldShomareHesab.
    ''' </summary>
    <WebMethod()>
    Public Function SaveAshkhasNew3(ByVal JsonDt As String, ByVal Imei As String) As String
        Dim myCon As String
        Dim Str As String
        Dim Op1 As New Class1
        Dim Js As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oParams As Object
        Dim i As Integer
        ' Connection maps the device identifier to a connection string. The literal "No Result" is
        ' the sentinel for an unknown device, so every method here compares against that exact
        ' text.
        myCon = Connection(Imei)
        If myCon <> "No Result" Then

            Try
                ' Deserializing into Object turns a JSON array of objects into an array of
                ' string-keyed dictionaries, so oParams(i)("Key") is late-bound indexing. A key
                ' that is absent makes the lookup throw, and control goes to the Catch.
                oParams = Js.Deserialize(Of Object)(JsonDt)

                ' The bound is Count - 1, so an empty array "[]" runs the loop zero times.
                For i = 0 To CType(oParams, ICollection).Count - 1
                    ' Each value passes through EscapeSql, which doubles single quotes, and is
                    ' wrapped in N'...' so Persian text stays Unicode. Example: O'Neil becomes
                    ' N'O''Neil'.
                    Str = "Insert Into TblAshkhasNew (FldCodeTafzili,FldSharheTafzili,FldVisitor,FldTell,FldMobile,FldAddress," _
                          & "FldCodeGroup,FldCodeMeli,fldCodePosti,FldShomareHesab,FldLat,FldLon) " _
                          & "Values (N'" & EscapeSql(oParams(i)("FldCodeTafzili")) & "',N'" & EscapeSql(oParams(i)("FldSharheTafzili")) & "',N'" & EscapeSql(oParams(i)("FldVisitor")) & "',N'" & EscapeSql(oParams(i)("FldTell")) & "',N'" & EscapeSql(oParams(i)("FldMobile")) & "',N'" & EscapeSql(oParams(i)("FldAddress")) & "'" _
                          & ",N'" & EscapeSql(oParams(i)("FldCodeGroup")) & "',N'" & EscapeSql(oParams(i)("FldC_Meli")) & "',N'" & EscapeSql(oParams(i)("FldC_Posti")) & "',N'" & EscapeSql(oParams(i)("FldShomarehesab")) & "',N'" & EscapeSql(oParams(i)("FldLat")) & "',N'" & EscapeSql(oParams(i)("FldLon")) & "')"

                    ' Each element is its own statement, sent in array order. No transaction is
                    ' opened here around the loop.
                    Op1.gAp(Str, myCon)
                Next

            Catch ex As Exception
                setOutput("No Result")
            End Try

            setOutput("Ok")

        Else
            setOutput("No Result")
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Performs the same insert as SaveAshkhasNew3 but skips any element whose code already exists
    ''' in the table. This makes resending the same batch possible without adding those rows again.
    ''' </summary>
    <WebMethod()>
    Public Function SaveAshkhasNew4(ByVal JsonDt As String, ByVal Imei As String) As String
        Dim myCon As String
        Dim Str, StrCompare As String
        Dim Op1 As New Class1
        Dim Js As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oParams As Object
        Dim i As Integer
        Dim Dt As New DataTable
        myCon = Connection(Imei)
        If myCon <> "No Result" Then

            Try
                oParams = Js.Deserialize(Of Object)(JsonDt)

                For i = 0 To CType(oParams, ICollection).Count - 1
                    ' The incoming code is matched against both FldCodeTafzili and
                    ' fldCodeTafziliMovaghat. A match in either column counts as "already
                    ' present".
                    StrCompare = "Select * From TblAshkhasNew Where FldCodeTafzili = '" & EscapeSql(oParams(i)("FldCodeTafzili")) & "' or fldCodeTafziliMovaghat='" & EscapeSql(oParams(i)("FldCodeTafzili")) & "'"
                    Dt = Op1.GDtTB(StrCompare, myCon)
                    ' Only a lookup that returns zero rows leads to the insert.
                    If Dt.Rows.Count = 0 Then
                        Str = "Insert Into TblAshkhasNew (FldCodeTafzili,FldSharheTafzili,FldVisitor,FldTell,FldMobile,FldAddress," _
                              & "FldCodeGroup,FldCodeMeli,fldCodePosti,FldShomareHesab,FldLat,FldLon) " _
                              & "Values (N'" & EscapeSql(oParams(i)("FldCodeTafzili")) & "',N'" & EscapeSql(oParams(i)("FldSharheTafzili")) & "',N'" & EscapeSql(oParams(i)("FldVisitor")) & "',N'" & EscapeSql(oParams(i)("FldTell")) & "',N'" & EscapeSql(oParams(i)("FldMobile")) & "',N'" & EscapeSql(oParams(i)("FldAddress")) & "'" _
                              & ",N'" & EscapeSql(oParams(i)("FldCodeGroup")) & "',N'" & EscapeSql(oParams(i)("FldC_Meli")) & "',N'" & EscapeSql(oParams(i)("FldC_Posti")) & "',N'" & EscapeSql(oParams(i)("FldShomarehesab")) & "',N'" & EscapeSql(oParams(i)("FldLat")) & "',N'" & EscapeSql(oParams(i)("FldLon")) & "')"

                        Op1.gAp(Str, myCon)
                    End If
                Next

            Catch ex As Exception
                setOutput("No Result")
            End Try

            setOutput("Ok")

        Else
            setOutput("No Result")
        End If
        Return String.Empty

    End Function


    <WebMethod()>
    Public Function SaveAshkhasNew5(ByVal JsonDt As String, ByVal Imei As String, ByVal Version As String) As String
        Dim myCon As String
        Dim Op1 As New Class1
        Dim Result As String
        Dim Jsondate As Date
        Dim DtResult As New SqlConnection
        Dim mySqlcom As New SqlCommand
        Dim Val As Integer

        myCon = Connection(Imei)
        Jsondate = datenow()
        If myCon <> "No Result" Then
            Try
                DtResult.ConnectionString = myCon
                mySqlcom.Connection = DtResult
                mySqlcom.CommandType = CommandType.StoredProcedure
                ' Line breaks and tabs become spaces, and then any run of whitespace collapses to
                ' one space. Example: "{\r\n\t\"a\":1}" becomes "{ \"a\":1}". Whitespace inside
                ' JSON string values is collapsed as well.
                Dim NewJsonDt As String = JsonDt.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
                NewJsonDt = Regex.Replace(NewJsonDt, "\s+", " ")
                mySqlcom.Parameters.AddWithValue("@JsonDt", NewJsonDt)
                ' SqlClient needs a size for variable-length output parameters, so 2000 characters
                ' is the most the procedure can hand back in each.
                mySqlcom.Parameters.Add("@strResult1", SqlDbType.VarChar, 2000)
                mySqlcom.Parameters.Item("@strResult1").Direction = ParameterDirection.Output
                mySqlcom.Parameters.Add("@strResult2", SqlDbType.VarChar, 2000)
                mySqlcom.Parameters.Item("@strResult2").Direction = ParameterDirection.Output

                ' Allows 240 seconds instead of the default 30 for the batch procedure.
                mySqlcom.CommandTimeout = 240
                ' Both branches set the same procedure name, so Version does not change which
                ' procedure runs.
                Select Case Version
                    Case "1"
                        mySqlcom.CommandText = "SaveAshkhasNewInfo"
                    Case Else
                        mySqlcom.CommandText = "SaveAshkhasNewInfo"
                End Select

                DtResult.Open()
                mySqlcom.ExecuteNonQuery()
                Result = Convert.ToString(mySqlcom.Parameters.Item("@strResult1").Value)
                ' @strResult2 is VarChar but is read into an Integer. Non-numeric text throws here
                ' into the Catch, but Result is already set on the line above, so the reply still
                ' follows strResult1.
                Val = mySqlcom.Parameters.Item("@strResult2").Value
            Catch ex As Exception

            Finally
                ' Finally closes the connection whether or not anything in the Try threw.
                DtResult.Close()
            End Try
            ' If an exception came before Result was assigned, Result is still Nothing, which is
            ' not "Ok", and the reply becomes "No Result".
            If Result = "Ok" Then
                setOutput("Ok")
            Else
                setOutput("No Result")
            End If
        Else
            setOutput("No Result")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns a fixed reply chosen only by Version and never reads JsonDt or Imei. "1" gives "No
    ''' Result", "2" gives an empty string and "3" gives "error". Any other value never calls
    ''' setOutput.
    ''' </summary>
    <WebMethod()>
    Public Function SaveAshkhasNew6test(ByVal JsonDt As String, ByVal Imei As String, ByVal Version As String) As String

        Select Case Version
            Case "1"

                setOutput("No Result")


            Case "2"

                setOutput("")

            Case "3"

                setOutput("error")
        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the token into the TblSetting row whose FldImei matches. When no row matches, the
    ''' update changes nothing and the reply is still Ok.
    ''' </summary>
    <WebMethod()>
    Public Function SaveToken(ByVal Token As String, ByVal Imei As String) As String
        Dim myCon As String

        Dim Op1 As New Class1
        Dim Str As String

        myCon = Connection(Imei)
        If myCon <> "No Result" Then
            Try
                Str = "Update TblSetting Set fldToken='" & EscapeSql(Token) & "' Where FldImei = '" & EscapeSql(Imei) & "'"
                Op1.gAp(Str, myCon)
            Catch ex As Exception

            End Try
            setOutput("Ok")
        Else
            setOutput("No Result")
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Upserts the token in a database fixed by the connection string built below, not the one
    ''' Connection(Imei) would choose.
    ''' </summary>
    <WebMethod()>
    Public Function SaveToken2(ByVal Token As String, ByVal Imei As String) As String
        Dim myCon As String
        Dim Dt As New DataTable
        Dim Op1 As New Class1
        Dim Str As String

        myCon = "Data Source=" & MyIp & ";Initial Catalog=SampleSalesDb;Persist Security Info=True;User ID=SampleSalesUser;Password=<password>;"
        If myCon <> "No Result" Then
            Try
                Str = "Select * From TblSetting Where FldImei = '" & EscapeSql(Imei) & "'"
                Dt = Op1.GDtTB(Str, myCon)
                ' With zero matching rows a new row holding only the identifier and token is
                ' inserted. Otherwise every matching row has its token updated.
                If Dt.Rows.Count = 0 Then
                    Str = "Insert into TblSetting(FldImei,fldToken) Values('" & EscapeSql(Imei) & "','" & EscapeSql(Token) & "')"
                    Op1.gAp(Str, myCon)
                Else
                    Str = "Update TblSetting Set fldToken='" & EscapeSql(Token) & "' Where FldImei = '" & EscapeSql(Imei) & "'"
                    Op1.gAp(Str, myCon)
                End If
            Catch ex As Exception

            End Try
            setOutput("Ok")
        Else
            setOutput("No Result")
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Inserts one TblGpsVisitor row per JSON element. A missing date or time is filled from the
    ''' server clock.
    ''' </summary>
    <WebMethod()>
    Public Function SaveGps(ByVal JsonDt As String, ByVal Imei As String) As String
        Dim myCon As String
        Dim Str, Tarikh, Time, Year, Month, Day, Hour, Minu As String
        Dim Op1 As New Class1
        Dim Js As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oParams As Object
        Dim i As Integer

        myCon = Connection(Imei)
        If myCon <> "No Result" Then


            Try
                oParams = Js.Deserialize(Of Object)(JsonDt)

                For i = 0 To CType(oParams, ICollection).Count - 1
                    ' The date is reduced to ASCII digits and compared numerically with 0 through
                    ' implicit conversion. A date with no digits converts to 0, so it falls
                    ' through to the server date.
                    If ConvertNumbersPersian2English(CStr(oParams(i)("FldTarikh"))) > 0 Then
                        ' Separators are dropped, so a Persian-digit date such as "۱۴۰۲/۰۵/۰۱" is
                        ' stored as "14020501".
                        Tarikh = ConvertNumbersPersian2English(oParams(i)("FldTarikh"))
                    Else
                        ' Year, Month and Day are Strings, so the clock parts become text, and the
                        ' < 10 tests convert them back to numbers. Example: month 3 and day 7
                        ' become "03" and "07".
                        Year = Date.Now.Year
                        Month = Date.Now.Month
                        Day = Date.Now.Day
                        If Month < 10 Then
                            Month = "0" & Month.ToString
                        End If
                        If Day < 10 Then
                            Day = "0" & Day.ToString
                        End If
                        ' The fallback is the Gregorian yyyyMMdd form of the server date. The
                        ' client's value is stored as whatever digits it sent.
                        Tarikh = Year.ToString & Month.ToString & Day.ToString
                    End If
                    ' Time is only checked for being empty. A time that was sent is stored as is,
                    ' without digit conversion.
                    If CStr(oParams(i)("FldTime")) = "" Then
                        Hour = Date.Now.Hour
                        Minu = Date.Now.Minute
                        If Hour < 10 Then
                            Hour = "0" & Hour.ToString
                        End If
                        If Minu < 10 Then
                            Minu = "0" & Minu.ToString
                        End If
                        ' Gives HHmm with leading zeros. Example: 9:05 becomes "0905".
                        Time = Hour.ToString & Minu.ToString
                    Else
                        Time = oParams(i)("FldTime")
                    End If
                    Str = "Insert Into TblGpsVisitor (FldVisitor,FldTarikh,FldTime,FldLat,FldLon) " _
                             & "Values (N'" & EscapeSql(oParams(i)("FldVisitor")) & "',N'" & EscapeSql(Tarikh) & "',N'" & EscapeSql(Time) & "',N'" & EscapeSql(oParams(i)("FldLat")) & "',N'" & EscapeSql(oParams(i)("FldLon")) & "')"
                    Op1.gAp(Str, myCon)
                Next

            Catch ex As Exception
                setOutput("No Result")
            End Try

            setOutput("Ok")

        Else
            setOutput("No Result")
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Keeps only digits and maps Persian digits to ASCII, dropping every other character. Example:
    ''' "۱2-۳" becomes "123". Input with no digits returns Nothing, not an empty string.
    ''' </summary>
    Public Function ConvertNumbersPersian2English(ByVal sNumber As String) As String
        ' An array bound of 10 gives 11 slots, and only indexes 0 to 9 are filled and read.
        Dim x(10) As String
        Dim y(10) As String
        Dim Res As String

        x(0) = "۰"
        x(1) = "۱"
        x(2) = "۲"
        x(3) = "۳"
        x(4) = "۴"
        x(5) = "۵"
        x(6) = "۶"
        x(7) = "۷"
        x(8) = "۸"
        x(9) = "۹"
        y(0) = "0"
        y(1) = "1"
        y(2) = "2"
        y(3) = "3"
        y(4) = "4"
        y(5) = "5"
        y(6) = "6"
        y(7) = "7"
        y(8) = "8"
        y(9) = "9"

        ' Each character is compared with all ten Persian/ASCII digit pairs, and at most one pair
        ' can match.
        For i As Integer = 0 To sNumber.Length - 1
            Dim j As Integer = 0
            Do
                ' Mid is 1-based, hence i + 1 for the 0-based loop index.
                If Mid(sNumber, i + 1, 1) = x(j) Then
                    Res = Res + y(j)
                ElseIf Mid(sNumber, i + 1, 1) = y(j) Then
                    Res = Res + y(j)
                End If
                j += 1
            Loop While j <= 9
        Next
        ConvertNumbersPersian2English = Res
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal. Nothing is returned
    ''' as an empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As Object) As String
        ' CStr turns numbers or booleans from the JSON into text. CStr(Nothing) gives Nothing,
        ' which the next check catches.
        Dim text As String = CStr(value)
        If text Is Nothing Then
            Return ""
        End If
        Return text.Replace("'", "''")
    End Function

End Class
