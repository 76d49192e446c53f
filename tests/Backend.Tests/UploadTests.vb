' The Android app's uploads (J13-J16): invoices and receipts, new customers, visit tours, GPS and locations.
' Each test has its own customer code, Imeis and customer catalog (cust_tcNN, the accounting stand-in).
Public Class UploadTests
    ''' <summary>
    ''' Builds a two-row JSON array for one Faktor number, the shape that every SaveFaktor variant
    ''' reads; only FldRadif and FldCodeKala differ between the rows, so a single call stores two
    ''' rows.
    ''' </summary>
    Private Shared Function Faktor(no As String) As String
        ' The {0} marks are filled by String.Replace, not String.Format, because Format would read
        ' the JSON's own braces as format items and throw; the number passed in is spliced in by
        ' plain concatenation.
        Dim row = "{""FldRadif"":""{0}"",""FldShomareFaktor"":""" & no & """,""FldVaziatPardakht"":""1"",""FldC_Tafzili"":""c1"",""FldCodeKala"":""k{0}"",""FldNamekala"":""Tea""," &
                  """FldFeeForoosh"":""1000"",""FldTedadDarSabadJoz"":""3"",""FldTedadDarSabadKol"":""0"",""FldTarikh"":""14030510"",""FldLat"":""35.7"",""FldLon"":""51.4""," &
                  """FldTozih"":""t"",""FldTozihat"":""r"",""FldShomareFactorReal"":""9""}"
        ' For example, Faktor("501") gives rows with FldRadif 1 and code k1, and FldRadif 2 and
        ' code k2, both under number 501.
        Return "[" & row.Replace("{0}", "1") & "," & row.Replace("{0}", "2") & "]"
    End Function

    <Fact>
    Public Sub InvoicesAndReceiptsAreSaved()
        AndroidTests.Device("tcimei30", "tc30", "cust_tc30")
        ' Visitor 5 is passed outside the JSON and reappears as fldCodeVasete in the stored rows
        ' checked below.
        Assert.Equal("Ok", CallMethod("SaveFaktor", "JsonDt", Faktor("501"), "Visitor", "5", "Imei", "tcimei30"))
        Assert.Equal("Ok", CallMethod("SaveFaktor2", "JsonDt", Faktor("502"), "Visitor", "5", "Imei", "tcimei30"))
        Assert.Equal("Ok", CallMethod("SaveFaktor3", "JsonDt", Faktor("503"), "Visitor", "5", "Imei", "tcimei30"))
        Assert.Equal("Ok", CallMethod("SaveFaktor4", "JsonDt", Faktor("504"), "Visitor", "5", "Imei", "tcimei30"))
        ' SaveFaktor5 and SaveFaktor6 also take a Version argument, which the other four variants
        ' do not.
        Assert.Equal("Ok", CallMethod("SaveFaktor5", "JsonDt", Faktor("505"), "Visitor", "5", "Imei", "tcimei30", "Version", "3"))
        Assert.Equal("Ok", CallMethod("SaveFaktor6", "JsonDt", Faktor("506"), "Visitor", "5", "Imei", "tcimei30", "Version", "5"))
        Dim rows = Sql("cust_tc30", "SELECT fldShomareFactor, fldCodeKala, fldCodeVasete, fldTedadJoz, fldCodeAnbar FROM tblPishPishFaktor ORDER BY ID").Rows
        ' Six calls of two rows each give 12 rows, so every variant must store both rows of its
        ' array.
        Assert.Equal(12, rows.Count)
        ' The first three rows by ID are 501/k1, 501/k2 and 502/k1. The quantity 3 comes from
        ' FldTedadDarSabadJoz, and fldCodeAnbar is 2 although no such field is posted, so the
        ' writer fills it in.
        Assert.Equal("501|k1|5|3|2,501|k2|5|3|2,502|k1|5|3|2", String.Join(",", rows.Cast(Of DataRow).Take(3).Select(Function(r) String.Join("|", r.ItemArray))))
        ' Only the SaveFaktor6 call (number 506, Version 5) is checked for carrying
        ' FldShomareFactorReal through to the table.
        Assert.Equal("9", AndroidTests.One("cust_tc30", "SELECT fldShomareFactorReal FROM tblPishPishFaktor WHERE fldShomareFactor = '506' AND fldRadif = '1'"))

        Dim daryaft = "[{""fldShomareDaryaft"":""71"",""fldMablaghDaryafti"":""500000"",""fldCodeTafzili"":""c1"",""fldCodeVaste"":""5"",""FldShomareCheck"":""0"",""fldType"":""naghd""}]"
        Dim check = "[{""fldShomareCheck"":""880"",""fldShomareHesab"":""12-3"",""fldDateSarResid"":""14030601"",""fldCodeBank"":""4"",""fldMablaghDaryafti"":""200000"",""fldCodeTafzili"":""c1"",""fldShomareDaryaft"":""71"",""fldShobe"":""Vanak"",""fldSharh"":""x""}]"
        ' SaveDaryaft2 takes two arrays in one call, the Daryaft rows and the check rows that
        ' share fldShomareDaryaft 71.
        Assert.Equal("Ok", CallMethod("SaveDaryaft2", "JsonDaryaftDt", daryaft, "JsonCheckDaryaftDt", check, "Imei", "tcimei30"))
        ' fldShomareDaryaft is cast to nvarchar before joining, because concatenating it raw with
        ' the text columns would not yield the expected string.
        Assert.Equal("71|500000|naghd", AndroidTests.One("cust_tc30", "SELECT CAST(fldShomareDaryaft AS nvarchar) + '|' + fldMablaghDaryafti + '|' + fldType FROM tblTempDaryaft"))
        ' Posts the same check as number 881 with the bank code "bank", which is not numeric.
        Assert.Equal("Ok", CallMethod("SaveCheckDaryafti", "JsonDt", check.Replace("880", "881").Replace("""4""", """bank"""), "Imei", "tcimei30"))
        ' Check 880, stored by SaveDaryaft2, keeps bank 4, while 881 is stored with bank 0, so a
        ' non-numeric bank code becomes 0. fldMablaghDaryafti lands in fldMablagh and
        ' fldShomareDaryaft lands in fldShomareDaryafti.
        Assert.Equal("880|4|200000|71,881|0|200000|71", String.Join(",", Sql("cust_tc30", "SELECT fldShomareCheck, fldCodeBank, fldMablagh, fldShomareDaryafti FROM tblTempCheckDaryafti ORDER BY fldShomareCheck").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub FailuresEmptyJsonAndUnknownDevicesGetTheCodesAnswers()
        AndroidTests.Device("tcimei31", "tc31", "cust_tc31")
        ' An empty array for SaveFaktor5 is answered "No Result" rather than Ok.
        Assert.Equal("No Result", CallMethod("SaveFaktor5", "JsonDt", "[]", "Visitor", "5", "Imei", "tcimei31", "Version", "1"))
        ' Text that is not JSON is also answered "No Result", not with an exception.
        Assert.Equal("No Result", CallMethod("SaveFaktor3", "JsonDt", "not json", "Visitor", "5", "Imei", "tcimei31"))
        Assert.Equal("No Result", CallMethod("SaveDaryaft2", "JsonDaryaftDt", "[]", "JsonCheckDaryaftDt", "[]", "Imei", "tcimei31"))
        Assert.Equal("No Result", CallMethod("SaveAshkhasNew5", "JsonDt", "[]", "Imei", "tcimei31", "Version", "1"))
        ' SaveTourFromAndroid answers an empty array with "error" instead of "No Result".
        Assert.Equal("error", CallMethod("SaveTourFromAndroid", "JsonDt", "[]", "Imei", "tcimei31"))
        ' The row-by-row writers answer Ok for an empty array and save nothing.
        Assert.Equal("Ok", CallMethod("SaveFaktor", "JsonDt", "[]", "Visitor", "5", "Imei", "tcimei31"))
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew3", "JsonDt", "[]", "Imei", "tcimei31"))
        ' Sums both table counts in one query. The expected 0 proves that the Ok answers above
        ' wrote no rows.
        Assert.Equal("0", AndroidTests.One("cust_tc31", "SELECT (SELECT COUNT(*) FROM tblPishPishFaktor) + (SELECT COUNT(*) FROM TblAshkhasNew)"))
        For Each m In {"SaveFaktor", "SaveFaktor2", "SaveFaktor3", "SaveFaktor4"}
            ' "tc-none" was never registered with Device, so even valid Faktor rows are refused
            ' with "No Result".
            Assert.Equal("No Result", CallMethod(m, "JsonDt", Faktor("1"), "Visitor", "5", "Imei", "tc-none"))
        Next
        Assert.Equal("No Result", CallMethod("SaveCheckDaryafti", "JsonDt", "[]", "Imei", "tc-none"))
        Assert.Equal("No Result", CallMethod("SaveAshkhasNew", "JsonDt", "[]", "Imei", "tc-none"))
        Assert.Equal("No Result", CallMethod("SaveGps", "JsonDt", "[]", "Imei", "tc-none"))
        Assert.Equal("No Result", CallMethod("SaveGpsTozie", "JsonDt", "[]", "Imei", "tc-none"))
        Assert.Equal("No Result", CallMethod("GetTourVisitor", "Imei", "tc-none", "CodeVisitor", "5", "DateVisit", "0"))
        ' ShowAshkhasForTour wraps its answer in markup, so the test looks for the text between
        ' tags instead of comparing the whole string.
        Assert.Contains(">No Result<", CallMethod("ShowAshkhasForTour", "CodeMoshtari", "tc-none", "CodeGroup", "", "CodeTafzili", ""))
        ' SaveAshkhasNew6test answers the same empty array differently per Version: 1 gives "No
        ' Result", 2 gives an empty string and 3 gives "error".
        Assert.Equal({"No Result", "", "error"}, {"1", "2", "3"}.Select(Function(v) CallMethod("SaveAshkhasNew6test", "JsonDt", "[]", "Imei", "tcimei31", "Version", v)))
    End Sub

    <Fact>
    Public Sub NewCustomersAreSavedOnce()
        AndroidTests.Device("tcimei32", "tc32", "cust_tc32")
        ' Builds a one-customer array. Its name is "Shop " plus the code, so each stored row can
        ' be matched to the call that made it.
        Dim row = Function(code As String) "[{""FldCodeTafzili"":""" & code & """,""FldSharheTafzili"":""Shop " & code & """,""FldVisitor"":""5"",""FldTell"":""021"",""FldMobile"":""0912""," &
                                           """FldAddress"":""Tehran"",""FldCodeGroup"":""3"",""FldC_Meli"":""001"",""FldC_Posti"":""111"",""FldShomarehesab"":""77"",""FldLat"":""35.1"",""FldLon"":""51.2""}]"
        ' SaveAshkhasNew stores n1 without FldMobile or FldCodeMeli (both read back as '-'),
        ' unlike variants 3 and 4.
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew", "JsonDt", row("n1"), "Imei", "tcimei32"))
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew3", "JsonDt", row("n3"), "Imei", "tcimei32"))
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew4", "JsonDt", row("n4"), "Imei", "tcimei32"))
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew4", "JsonDt", row("n4"), "Imei", "tcimei32"))
        ' A code posted through SaveAshkhasNew5 goes into fldCodeTafziliMovaghat and leaves
        ' FldCodeTafzili null. The Version 2 call with the same code adds no second row.
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew5", "JsonDt", row("tmp-n5"), "Imei", "tcimei32", "Version", "1"))
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew5", "JsonDt", row("tmp-n5"), "Imei", "tcimei32", "Version", "2"))
        Dim rows = Sql("cust_tc32", "SELECT ISNULL(FldCodeTafzili, '-'), ISNULL(fldCodeTafziliMovaghat, '-'), FldSharheTafzili, ISNULL(FldMobile, '-'), ISNULL(FldCodeMeli, '-') FROM TblAshkhasNew ORDER BY ID").Rows
        ' FldC_Meli from the JSON is read back from FldCodeMeli. Four rows in all: n1, n3, n4 and
        ' tmp-n5, in ID order.
        Assert.Equal("n1|-|Shop n1|-|-,n3|-|Shop n3|0912|001,n4|-|Shop n4|0912|001,-|tmp-n5|Shop tmp-n5|0912|001", String.Join(",", rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub RowWritersSaveEveryRowAndReportAFailedOne()
        AndroidTests.Device("tcimei35", "tc35", "cust_tc35")
        ' A minimal customer row with only the code, name, visitor, phone and address fields,
        ' which is enough for SaveAshkhasNew2.
        Dim c = Function(code As String) "{""fldCodeTafzili"":""" & code & """,""fldSharheTafzili"":""Shop"",""fldVisitor"":""5"",""FldTell"":""021"",""FldAddress"":""Tehran""}"
        Assert.Equal("Ok", CallMethod("SaveAshkhasNew2", "JsonDt", "[" & c("m1") & "," & c("m2") & "]", "Imei", "tcimei35"))
        ' Both rows of the array are stored, in array order.
        Assert.Equal("m1,m2", String.Join(",", Sql("cust_tc35", "SELECT FldCodeTafzili FROM TblAshkhasNew ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Dim check = Function(no As String) "{""fldShomareCheck"":""" & no & """,""fldShomareHesab"":""12-3"",""fldDateSarResid"":""14030601"",""fldCodeBank"":""4"",""fldShobe"":""Vanak""," &
                                           """fldMablaghDaryafti"":""200000"",""fldCodeTafzili"":""c1"",""fldShomareDaryaft"":""71"",""fldSharh"":""x""}"
        ' SaveCheckDaryafti stores every check of a multi-row array, not just the first.
        Assert.Equal("Ok", CallMethod("SaveCheckDaryafti", "JsonDt", "[" & check("880") & "," & check("881") & "]", "Imei", "tcimei35"))
        Assert.Equal("880,881", String.Join(",", Sql("cust_tc35", "SELECT fldShomareCheck FROM tblTempCheckDaryafti ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' A row without the fields that the writer reads is not saved, and the answer says so.
        For Each m In {"SaveFaktor", "SaveFaktor2"}
            ' "[{}]" is one row with no fields, so a variant that would answer Ok for "[]" answers
            ' "No Result" here.
            Assert.Equal("No Result", CallMethod(m, "JsonDt", "[{}]", "Visitor", "5", "Imei", "tcimei35"))
        Next
        For Each m In {"SaveAshkhasNew", "SaveAshkhasNew2", "SaveAshkhasNew3", "SaveAshkhasNew4", "SaveGps", "SaveCheckDaryafti"}
            Assert.Equal("No Result", CallMethod(m, "JsonDt", "[{}]", "Imei", "tcimei35"))
        Next
    End Sub

    <Fact>
    Public Sub ToursAreSavedAndListed()
        AndroidTests.Device("tcimei33", "tc33", "cust_tc33")
        ' Seeds two customers in different groups: c1 (Arash) in group 3 and c2 (Bahram) in group
        ' 4.
        Sql("cust_tc33", "INSERT INTO tblTafzili(fldCodeTafzili, fldSharheTafzili, fldCodeGroup) VALUES('c1', N'Arash', '3'), ('c2', N'Bahram', '4')")
        ' Filtering by CodeGroup 3 should list Arash and leave out Bahram.
        Dim forTour = CallMethod("ShowAshkhasForTour", "CodeMoshtari", "tc33", "CodeGroup", "3", "CodeTafzili", "")
        Assert.Equal("Arash", AndroidTests.Names(forTour, "Arash", "Bahram"))
        ' The Windows variant is addressed by customer code instead of an Imei and answers in
        ' markup, hence the Contains check.
        Assert.Contains(">Ok<", CallMethod("SaveTourFromWindows", "JsonDt", "[{""fldCodeVisitor"":""5"",""fldCodeTafzili"":""c1"",""fldDay"":""1"",""fldDateVisit"":""14030510""}]", "CodeMoshtari", "tc33"))
        ' The Android-side tour is for c2 on day 2, so each of the two saved tours can be told
        ' apart below.
        Assert.Equal("Ok", CallMethod("SaveTourFromAndroid", "JsonDt", "[{""fldCodeVisitor"":""5"",""fldCodeTafzili"":""c2"",""fldDay"":""2"",""fldDateVisit"":""14030511""}]", "Imei", "tcimei33"))
        ' Type ANDROID with an empty Day returns only Bahram's tour, the one saved through
        ' SaveTourFromAndroid.
        Assert.Equal("Bahram", AndroidTests.Names(CallMethod("GetTourVisitorForWindows", "CodeMoshtari", "tc33", "CodeVisitor", "5", "Day", "", "Type", "ANDROID"), "Arash", "Bahram"))
        ' Day 1 with an empty Type returns only Arash's tour, saved for day 1.
        Assert.Equal("Arash", AndroidTests.Names(CallMethod("GetTourVisitorForWindows", "CodeMoshtari", "tc33", "CodeVisitor", "5", "Day", "1", "Type", ""), "Arash", "Bahram"))
        ' Visitor 6 has no tours, so the answer holds "No Result" in markup.
        Assert.Contains(">No Result<", CallMethod("GetTourVisitorForWindows", "CodeMoshtari", "tc33", "CodeVisitor", "6", "Day", "", "Type", ""))
        ' DateVisit 0 returns the tours of every date, c1 and c2.
        Assert.Equal("c1,c2", AndroidTests.Names(CallMethod("GetTourVisitor", "Imei", "tcimei33", "CodeVisitor", "5", "DateVisit", "0"), "c1", "c2"))
        ' A real date returns only the tour saved for it, c2 on 14030511.
        Assert.Equal("c2", AndroidTests.Names(CallMethod("GetTourVisitor", "Imei", "tcimei33", "CodeVisitor", "5", "DateVisit", "14030511"), "c1", "c2"))
    End Sub

    <Fact>
    Public Sub GpsPointsAndLocationsAreSavedAndRead()
        AndroidTests.Device("tcimei34", "tc34", "cust_tc34")
        ' The first point's date is written in Persian digits and its time is "0930", which
        ' exercises how the writer converts both.
        Dim gps = "[{""FldVisitor"":""5"",""FldTarikh"":""۱۴۰۳۰۵۱۰"",""FldTime"":""0930"",""FldLat"":""35.7"",""FldLon"":""51.4""}," &
                  "{""FldVisitor"":""5"",""FldTarikh"":""14030511"",""FldTime"":""1015"",""FldLat"":""35.8"",""FldLon"":""51.5""}]"
        Assert.Equal("Ok", CallMethod("SaveGps", "JsonDt", gps, "Imei", "tcimei34"))
        ' The Persian-digit date is stored as 14030510, and "0930" reads back as 930, so the
        ' leading zero is dropped.
        Assert.Equal("14030510|930,14030511|1015", String.Join(",", Sql("cust_tc34", "SELECT FldTarikh, FldTime FROM TblGpsVisitor ORDER BY FldId").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
        ' A one-day range of 14030510 returns the 35.7 point together with the V5 text and leaves
        ' out 35.8.
        Dim g = CallMethod("GetGPSVisitor", "Imei", "tcimei34", "CodeVisitor", "5", "DateAz", "14030510", "DateTa", "14030510")
        Assert.Equal("35.7,V5", AndroidTests.Names(g, "35.7", "35.8", "V5"))
        ' Date 14030511 with times 1000–1100 catches only the 1015 point.
        Assert.Equal("35.8", AndroidTests.Names(CallMethod("GetListGpsVisitor", "Imei", "tcimei34", "CodeVisitor", "5", "DateTa", "14030511", "TimeAz", "1000", "TimeTa", "1100", "Count", "0"), "35.7", "35.8"))
        ' With date and times all 0, the answer still holds only the 35.8 point.
        Assert.Equal("35.8", AndroidTests.Names(CallMethod("GetListGpsVisitor", "Imei", "tcimei34", "CodeVisitor", "5", "DateTa", "0", "TimeAz", "0", "TimeTa", "0", "Count", "0"), "35.7", "35.8"))
        ' The 1100–1200 window holds no point, so the answer is "No Result".
        Assert.Equal("No Result", CallMethod("GetListGpsVisitor", "Imei", "tcimei34", "CodeVisitor", "5", "DateTa", "14030511", "TimeAz", "1100", "TimeTa", "1200", "Count", "1"))

        ' The first save for a code answers "Insert" and the second "Update", so each code has one
        ' location row that is overwritten.
        Assert.Equal("Insert", CallMethod("SaveLocationMoshtari", "C_Tafzili", "c1", "Lat", "35.1", "Lon", "51.1", "Imei", "tcimei34"))
        Assert.Equal("Update", CallMethod("SaveLocationMoshtari", "C_Tafzili", "c1", "Lat", "35.2", "Lon", "51.2", "Imei", "tcimei34"))
        ' GetLocation returns the values of the latest save as a JSON array.
        Assert.Equal("[{""FldC_Tafzili"":""c1"",""FldLat"":""35.2"",""FldLon"":""51.2""}]", CallMethod("GetLocation", "Imei", "tcimei34", "CodeTafzili", "c1"))
        ' A new customer's temporary code moves to the code the desktop program gave it.
        Sql("cust_tc34", "INSERT INTO TblAshkhasNew(fldCodeTafziliMovaghat) VALUES('tmp-77'); INSERT INTO TblLocation VALUES('tmp-77', '30', '50'); UPDATE TblAshkhasNew SET FldCodeTafzili = 'c77'")
        Assert.Equal("Update", CallMethod("SaveLocationMoshtari", "C_Tafzili", "tmp-77", "Lat", "30.5", "Lon", "50.5", "Imei", "tcimei34"))
        ' The location saved under tmp-77 is read back under c77, so the save moved it to the
        ' final code.
        Assert.Contains("""FldLat"":""30.5""", CallMethod("GetLocation", "Imei", "tcimei34", "CodeTafzili", "c77"))
        ' SaveLocationToziKonande answers Ok for its first save, where SaveLocationMoshtari
        ' answers "Insert", and "Update" after that.
        Assert.Equal("Ok", CallMethod("SaveLocationToziKonande", "C_Tafzili", "c2", "Lat", "36", "Lon", "52", "Imei", "tcimei34"))
        Assert.Equal("Update", CallMethod("SaveLocationToziKonande", "C_Tafzili", "c2", "Lat", "37", "Lon", "53", "Imei", "tcimei34"))
        CallMethod("SaveLocationVisitor", "C_Tafzili", "c3", "Lat", "38", "Lon", "54", "strConnection", "Data Source=127.0.0.1;Initial Catalog=cust_tc34;User ID=u;Password=p")
        Assert.Equal("c2|36,c3|38", String.Join(",", {"c2", "c3"}.Select(Function(c) c & "|" & AndroidTests.Names(CallMethod("GetLocation", "Imei", "tcimei34", "CodeTafzili", c), "36", "37", "38"))))
        ' A code with no saved location gives "No Result".
        Assert.Equal("No Result", CallMethod("GetLocation", "Imei", "tcimei34", "CodeTafzili", "c9"))

        Sql("cyvirioo_online", "INSERT INTO TblMainTozie(fldImei, fldCodeMoshtari, FldAddress) VALUES('tcimei34-t', 'tc34', '127.0.0.1]cust_tc34]u]p')")
        Assert.Equal("Ok", CallMethod("SaveGpsTozie", "JsonDt", "[{""FldRanande"":""9"",""FldTarikh"":""14030512"",""FldTime"":""1200"",""FldLat"":""36.1"",""FldLon"":""52.1""}]", "Imei", "tcimei34-t"))
        ' The point posted for the registered device lands in cust_tc34's TblGpsTozie.
        Assert.Equal("9|36.1", AndroidTests.One("cust_tc34", "SELECT FldRanande + '|' + FldLat FROM TblGpsTozie"))
        ' Unlike the row-by-row writers, SaveGpsTozie answers an empty array with "No Result".
        Assert.Equal("No Result", CallMethod("SaveGpsTozie", "JsonDt", "[]", "Imei", "tcimei34-t"))
    End Sub
End Class
