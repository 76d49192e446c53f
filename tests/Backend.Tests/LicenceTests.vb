' Licence activation codes and the desktop program's update check (J8-J9), over HTTP on the running back
' end. Registered customers, card serials, support expiry dates and messages are test data.
Friend Module Licence
    ''' <summary>The values of one column of a DataTable answer, row by row.</summary>
    Function Column(name As String, method As String, ParamArray fields() As String) As String()
        Return Xml.Linq.XElement.Parse(CallMethod(method, fields)).Descendants().Where(Function(e) e.Name.LocalName = name).Select(Function(e) e.Value).ToArray()
    End Function

    ''' <summary>
    ''' Today's date in the Persian calendar, packed as the yyyymmdd number the back end stores. For
    ''' example, year 1403, month 2, day 9 gives 1403*10000 + 2*100 + 9 = 14030209.
    ''' </summary>
    Function JalaliToday() As Long
        Dim pc As New Globalization.PersianCalendar(), d = Date.Today
        Return pc.GetYear(d) * 10000L + pc.GetMonth(d) * 100 + pc.GetDayOfMonth(d)
    End Function

    ''' <summary>A registered customer: its software code, level and support expiry (yyyymmdd, Jalali).</summary>
    Sub Customer(code As String, level As String, expiry As Long)
        ' Writes the software row with its level, then the support expiry row. The expiry goes
        ' into almasaccounting.tblTamdid as positional values (code, expiry).
        Sql(Purchase.CA, $"INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldLevel) VALUES('{code}','{level}');
            INSERT INTO almasaccounting.tblTamdid VALUES('{code}',{expiry})")
    End Sub
End Module

Public Class LicenceTests
    ''' <summary>
    ''' Jalali yyyymmdd numbers far after and far before any current date. A customer given Running
    ''' has support still in force, and one given Expired has support already over, whenever the
    ''' tests run.
    ''' </summary>
    Const Running = 15000101, Expired = 13000101

    ''' <summary>
    ''' Only the customer number, the software code and the card serial vary between calls; the
    ''' other fields are fixed filler. The answer is either the activation code or one of the
    ''' refusal words checked below.
    ''' </summary>
    Function ActiveCode(customer As String, narmafzar As String, serial As String) As String
        Return CallJson("ActiveCode", New Dictionary(Of String, Object) From {{"CodeMoshtari", customer}, {"Name", "Ali"}, {"Tell", "021"},
            {"Mobile", "0912"}, {"NoeFaaliat", "pakhsh"}, {"CodeNarmafzar", narmafzar}, {"city", "Tehran"}, {"company", "Co"}, {"SerialeCart", serial}})
    End Function

    <Fact>
    Public Sub PermittedSerialGetsACodeThatIsRecorded()
        ' Registers the customer with level pakhsh3 and support still running, which the
        ' activation requires.
        Customer("tb8-100", "pakhsh3", Running)
        Sql(Purchase.CA, "INSERT INTO tblUserSms VALUES('tb8-S1',NULL); INSERT INTO tblMoshtariha(fldCodeMoshtari,fldRadif) VALUES('tb8-000','40')")
        Dim code = ActiveCode("tb8-100", "5123-701", "tb8-S1")
        ' A successful call returns the code itself, so it must not be any of the four words the
        ' service uses for refusals.
        Assert.DoesNotContain(code, {"error", "enteha_ghalat", "codemoshtari_not_found", "Adame_Mojaveze-Serial"})
        Dim row = Sql(Purchase.CA, "SELECT fldActiveCode, fldCodeNarmafzar, fldType, fldRadif FROM tblMoshtariha WHERE fldCodeMoshtari='tb8-100'").Rows
        ' The issued code is stored as the customer's "main" row together with the software code
        ' it was asked for.
        Assert.Equal({code, "5123-701", "main"}, {CStr(row(0)(0)), CStr(row(0)(1)), CStr(row(0)(2))})
        ' The new row's fldRadif comes out above the 40 already in the table.
        Assert.True(CDec(row(0)(3)) > 40)
        Dim support = Sql(Purchase.CA, "SELECT FldLevel, FldTarikhStart, FldTarikhEnd FROM tblPoshtibani WHERE FldCodeMoshtari='tb8-100'").Rows(0)
        ' The support period runs from today to the same day one year on. The level is copied from
        ' the software row, here pakhsh3.
        Assert.Equal({"pakhsh3", CStr(JalaliToday()), CStr(JalaliToday() + 10000)}, {CStr(support(0)), CStr(support(1)), CStr(support(2))})
        ' Asked again, the archived code comes back; the desktop program then reads it with its level.
        Assert.Equal(code, ActiveCode("tb8-100", "5123-701", "tb8-S1"))
        ' ActiveCodeOnline answers a table with activecode and level columns; Column reads each
        ' one separately.
        Assert.Equal({code}, Column("activecode", "ActiveCodeOnline", "CodeMoshtari", "tb8-100", "strCodeNarmafzar", "5123-701"))
        Assert.Equal({"pakhsh3"}, Column("level", "ActiveCodeOnline", "CodeMoshtari", "tb8-100", "strCodeNarmafzar", "5123-701"))
    End Sub

    <Fact>
    Public Sub BadSerialUnknownCustomerAndWrongEndingAreRefused()
        Customer("tb8-200", "pakhsh2", Running)
        ' The second column counts tries. tb8-S2 is already at 4 and refused; tb8-S3 at 3 is still
        ' allowed; tb8-S4 is NULL.
        Sql(Purchase.CA, "INSERT INTO tblUserSms VALUES('tb8-S2',4),('tb8-S3',3),('tb8-S4',NULL)")
        Assert.Equal("Adame_Mojaveze-Serial", ActiveCode("tb8-200", "5123-701", "tb8-S2"))
        ' A serial with no row in tblUserSms is refused the same way as one past its limit.
        Assert.Equal("Adame_Mojaveze-Serial", ActiveCode("tb8-200", "5123-701", "tb8-S9"))
        Assert.Equal("enteha_ghalat", ActiveCode("tb8-200", "5123-799", "tb8-S4"))
        ' An unknown customer number counts as a failed try of the serial; past three it is refused.
        Assert.Equal("codemoshtari_not_found", ActiveCode("tb8-unknown", "5123-701", "tb8-S4"))
        Assert.Equal("codemoshtari_not_found", ActiveCode("tb8-unknown", "5123-701", "tb8-S3"))
        ' Descending order lists tb8-S4 before tb8-S3. tb8-S4 went from NULL to 1 and tb8-S3 from
        ' 3 to 4 over the calls above.
        Assert.Equal({"1", "4"}, Values(Sql(Purchase.CA, "SELECT fldEjazeCodeGereftaneOnline FROM tblUserSms WHERE fldRadif IN ('tb8-S4','tb8-S3') ORDER BY fldRadif DESC")))
        Assert.Equal("Adame_Mojaveze-Serial", ActiveCode("tb8-200", "5123-701", "tb8-S3"))
        ' None of the refused or unknown calls wrote an activation row.
        Assert.Equal(0L, Cell(Purchase.CA, "SELECT COUNT(*) FROM tblMoshtariha WHERE fldCodeMoshtari IN ('tb8-200','tb8-unknown')"))
    End Sub

    <Fact>
    Public Sub ActivationsAreReadOnlyWhileSupportRuns()
        Customer("tb8-300", "pakhsh2", Running)
        Customer("tb8-301", "pakhsh2", Expired)
        ' Each customer gets a main row with a client count and a module row whose fldLevel names
        ' the module. The main rows' fldLevel is NULL.
        Sql(Purchase.CA, "INSERT INTO tblMoshtariha(fldCodeMoshtari,fldCodeNarmafzar,fldActiveCode,FldNameLevel,fldType,fldTedadClient,fldLevel) VALUES
            ('tb8-300','L-300','AC300',N'فعالسازی','main',5,NULL),('tb8-300','L-300','AC-A',N'ماژول','module',NULL,'modA'),
            ('tb8-301','L-301','AC301',N'فعالسازی','main',2,NULL),('tb8-301','L-301','AC-B',N'ماژول','module',NULL,'modB')")
        ' The level reported is pakhsh2 from the software row, not the NULL fldLevel of the main
        ' row.
        Assert.Equal({"AC300", "pakhsh2"}, Column("activecode", "ActiveCodeOnline", "CodeMoshtari", "tb8-300", "strCodeNarmafzar", "L-300").Concat(Column("level", "ActiveCodeOnline", "CodeMoshtari", "tb8-300", "strCodeNarmafzar", "L-300")))
        ' A running customer with a lock number that has no main row gets NO-Active.
        Assert.Equal({"NO-Active"}, Column("activecode", "ActiveCodeOnline", "CodeMoshtari", "tb8-300", "strCodeNarmafzar", "L-999"))
        ' Expired support and an unknown customer both give Error-CodeMoshtari, so the caller
        ' cannot tell them apart.
        Assert.Equal({"Error-CodeMoshtari"}, Column("activecode", "ActiveCodeOnline", "CodeMoshtari", "tb8-301", "strCodeNarmafzar", "L-301"))
        Assert.Equal({"Error-CodeMoshtari"}, Column("activecode", "ActiveCodeOnline", "CodeMoshtari", "tb8-unknown", "strCodeNarmafzar", "L-300"))
        ' ActiveLevel lists the module rows: fldLevel as level and the row's code as
        ' activecodelevel.
        Assert.Equal({"modA"}, Column("level", "ActiveLevel", "CodeMoshtari", "tb8-300", "strCodeNarmafzar", "L-300"))
        Assert.Equal({"AC-A"}, Column("activecodelevel", "ActiveLevel", "CodeMoshtari", "tb8-300", "strCodeNarmafzar", "L-300"))
        ' For the expired customer ActiveLevel returns no rows at all, instead of an error value.
        Assert.Empty(Column("level", "ActiveLevel", "CodeMoshtari", "tb8-301", "strCodeNarmafzar", "L-301"))
        ' The main row's fldTedadClient is returned as text. An unknown customer gives "0".
        Assert.Equal("5", Ask("TedadClientInNetwork", "CodeMoshtari", "tb8-300", "ShomareLock", "L-300"))
        Assert.Equal("0", Ask("TedadClientInNetwork", "CodeMoshtari", "tb8-unknown", "ShomareLock", "L-300"))
    End Sub

    <Fact>
    Public Sub LockIsHandedOutOnceAndUserNeedsBothNameAndPassword()
        ' One lock registration row for invoice tb8-F1 in the 'no' state with its lock value, plus
        ' one web user.
        Sql(Purchase.CA, "INSERT INTO cyvirioo_majidfenlera.tblLockRegOnline VALUES('tb8-F1','tb8-400','no','LOCK-4711'); INSERT INTO webtblUserInfo VALUES('tb8user','pw-8','1')")
        ' CallJson returns an Object. Assert.Equal then compares it with the expected string.
        Dim Reg = Function(factor As String) CallJson("RegLock", New Dictionary(Of String, Object) From {{"shomarefactor", factor}, {"shomaremoshtari", "tb8-400"}})
        Assert.Equal("LOCK-4711", Reg("tb8-F1"))
        ' Once handed out, the same invoice answers "used" instead of the lock value again.
        Assert.Equal("used", Reg("tb8-F1"))
        ' An invoice number with no registration row gives "empty".
        Assert.Equal("empty", Reg("tb8-F9"))
        Dim User = Function(name As String, password As String) CallJson("IsCorrectInfoUser", New Dictionary(Of String, Object) From {{"UserName", name}, {"Password", password}})
        ' The answer is a Boolean. It is True only when both the user name and the password match
        ' the seeded row.
        Assert.Equal(True, User("tb8user", "pw-8"))
        Assert.Equal(False, User("tb8user", "pw-9"))
        Assert.Equal(False, User("tb8other", "pw-8"))
    End Sub
End Class

' The update check: one class, since the messages for all customers are shared by its tests.
Public Class UpdateCheckTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. The IF NOT EXISTS
    ''' guard inserts the three messages only once per database. They are one for 'all', one for
    ''' 'allparsik' and a 'force' one for tb9-101 alone.
    ''' </summary>
    Sub New()
        Sql(Purchase.CA, "IF NOT EXISTS(SELECT 1 FROM almasaccounting.tblMessageOnline WHERE fldCodeMoshtari='all')
            INSERT INTO almasaccounting.tblMessageOnline(fldMessage,fldLinkeDownload,fldVersion,fldCodeMoshtari,fldTypeAction) VALUES
            ('For all','https://dl.example/all.exe','7.5','all','update'),('For Parsik','https://dl.example/parsik.exe','7.6','allparsik','update'),
            ('Just you','https://dl.example/tb9.exe','7.7','tb9-101','force')")
    End Sub

    Sub Registered(code As String, expiry As Long, Optional parsik As String = Nothing)
        ' Adds the customer row, its support expiry and a software row carrying fldParsik. When
        ' parsik is omitted, Nothing interpolates as an empty string, so fldParsik is stored as
        ' ''.
        Sql(Purchase.CA, $"INSERT INTO tblMoshtariha(fldCodeMoshtari) VALUES('{code}'); INSERT INTO almasaccounting.tblTamdid VALUES('{code}',{expiry});
            INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldParsik) VALUES('{code}','{parsik}')")
    End Sub

    <Fact>
    Public Sub UpdateCheckGivesTheMessageAndMarksTheCustomerLive()
        Registered("tb9-100", 15000101)
        ' Each of the five columns is read from its own call and must occur exactly once (Single).
        ' A running customer with no own or Parsik message gets messageerror "true" and the 'all'
        ' message.
        Assert.Equal({"true", "For all", "https://dl.example/all.exe", "7.5", "update"}, {"messageerror", "messagesherkat", "linkedownload", "version", "fldTypeAction"}.Select(Function(c) Column(c, "UpdateVer7", "CodeMoshtari", "tb9-100").Single()))
        ' The check itself records the customer in tblLiveCustomer with today's Jalali date.
        Assert.Equal(JalaliToday(), Cell(Purchase.CA, "SELECT fldDate FROM cyvirioo_majidfenlera.tblLiveCustomer WHERE fldCodeMoshtari='tb9-100'"))
        ' UpdateVer75 also returns the support end date stored by Registered.
        Assert.Equal({"15000101"}, Column("fldEndOfSupport", "UpdateVer75", "CodeMoshtari", "tb9-100"))
        Assert.Equal({"7.5"}, Column("version", "DownloadUpdate", "CodeMoshtari", "tb9-100"))
        ' DownloadUpdate logs exactly one row with the offered version and today's date.
        Assert.Equal(1L, Cell(Purchase.CA, $"SELECT COUNT(*) FROM almasaccounting.tblUpdateOnlineMoshtari WHERE fldCodeMoshtari='tb9-100' AND fldVersion='7.5' AND fldDate={JalaliToday()}"))
        Assert.Equal("true", Ask("UpdateTest", "CodeMoshtari", "tb9-100"))
    End Sub

    <Fact>
    Public Sub OwnMessageWinsThenParsikThenAll()
        Registered("tb9-101", 15000101)
        Registered("tb9-102", 15000101, "ok")
        ' tb9-101 has a message addressed to its own code, which is chosen over the Parsik and
        ' 'all' ones.
        Assert.Equal({"Just you"}, Column("messagesherkat", "UpdateVer7", "CodeMoshtari", "tb9-101"))
        ' A non-empty fldParsik selects the 'allparsik' message in UpdateVer7, UpdateVer75 and
        ' DownloadUpdate.
        Assert.Equal({"For Parsik"}, Column("messagesherkat", "UpdateVer7", "CodeMoshtari", "tb9-102"))
        Assert.Equal({"For Parsik"}, Column("messagesherkat", "UpdateVer75", "CodeMoshtari", "tb9-102"))
        Assert.Equal({"For Parsik"}, Column("messagesherkat", "DownloadUpdate", "CodeMoshtari", "tb9-102"))
        ' UpdateVer75Old ignores the Parsik flag and returns the 'all' message.
        Assert.Equal({"For all"}, Column("messagesherkat", "UpdateVer75Old", "CodeMoshtari", "tb9-102"))
    End Sub

    <Fact>
    Public Sub ExpiredOrUnknownCustomerGetsWrong()
        Registered("tb9-103", 13000101)
        For Each code In {"tb9-103", "tb9-unknown"}
            For Each method In {"UpdateVer7", "UpdateVer75", "UpdateVer75Old", "DownloadUpdate"}
                ' All four methods answer "wrong" both for support that has ended and for a
                ' customer that does not exist.
                Assert.Equal({"wrong"}, Column("messageerror", method, "CodeMoshtari", code))
            Next
            Assert.Equal("false", Ask("UpdateTest", "CodeMoshtari", code))
        Next
        ' Refused checks do not mark the customer live.
        Assert.Equal(0L, Cell(Purchase.CA, "SELECT COUNT(*) FROM cyvirioo_majidfenlera.tblLiveCustomer WHERE fldCodeMoshtari IN ('tb9-103','tb9-unknown')"))
    End Sub
End Class
