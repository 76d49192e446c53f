' Support renewal, payment rows and instalments, online purchase of a software level and of modules
' (J4-J7), over HTTP on the running back end. Customers, levels, prices and ledger rows are test data;
' payment rows stay unpaid unless a test marks one paid itself.
Friend Module Purchase
    ''' <summary>
    ''' Catalog names passed to Sql and Cell, so each query runs against the database that holds its
    ''' table.
    ''' </summary>
    Public Const CA = "cyvirioo_almasaccounting", DA = "draravio_almasaccounting", HB = "hesabdari-Belneno-New", HP = "hesabdari-Parsik-New"

    ''' <summary>The value of a web method's XML answer.</summary>
    Function Ask(method As String, ParamArray fields() As String) As String
        ' .Value of the root joins the text of all descendants. It suits single-value answers;
        ' table answers are read with Column instead.
        Return Xml.Linq.XElement.Parse(CallMethod(method, fields)).Value
    End Function

    Function Cell(catalog As String, text As String) As Object
        ' Reads the first column of the first row. Rows(0) throws when the query returns no rows,
        ' so checks that may find nothing use COUNT(*).
        Return Sql(catalog, text).Rows(0)(0)
    End Function

    ''' <summary>A column of a table as text.</summary>
    Function Values(dt As DataTable, Optional column As Integer = 0) As String()
        ' Convert.ToString turns DBNull into "" and Booleans into "True"/"False". Decimals keep
        ' their stored scale, so 91666.6 stays "91666.6".
        Return dt.Rows.Cast(Of DataRow)().Select(Function(x) Convert.ToString(x(column))).ToArray()
    End Function
End Module

Public Class SupportRenewalTests
    <Fact>
    Public Sub RenewalMakesUnpaidInstalmentsExtendsSupportAndPostsTheInvoice()
        Const C = "tb4-100"
        ' Discount table: a 12-month renewal gets 10% and 3 instalments. Level table: vip adds
        ' 20%.
        Sql(DA, "INSERT INTO tblSupportCustomerLevelPercent(fldLevel,fldPercent) VALUES('vip',20);INSERT INTO tblSupportDiscountPercent(fldDuration,fldPercent,fldInstallmentMonths) VALUES('12',10,3)")
        ' The calculation row starts as 'new' with a total of 3,000,000 and accounting code 0. The
        ' support row expires at 14000101. The software row points at sales invoice 41001.
        Sql(CA, $"INSERT INTO tblAutoSupportCalculate(fldShomareMoshtari,fldVaziat,fldJameKol,fldCodeMoshtariHesabdari) VALUES('{C}','new',3000000,0);
            INSERT INTO almasaccounting.tblTamdid VALUES('{C}',14000101);
            INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldTypeSupport,fldLevel,fldShomareFactor) VALUES('{C}','bronz','pakhsh2',41001)")
        ' Invoice 41001 maps to ledger code 74001. Its ledger row has a debit of 1,000,000 and a
        ' credit of 1,250,000.
        Sql(HB, "INSERT INTO tblRizeForoosh(fldShomareFactor,fldCodeTafsili) VALUES(41001,74001);INSERT INTO tblRizeSanad(fldShomareSanad,fldCodeTafzili,fldBedehkar,fldBestankar) VALUES(1,'74001',1000000,1250000)")
        Sql("cyvirioo_online", $"INSERT INTO TblMain(FldImei,fldCodeMoshtari) VALUES('O35000001','{C}')")

        ' Both lookups answer JSON text, with percents printed to two decimals.
        Assert.Contains("""fldPercent"":""10.00"",""fldInstallmentMonths"":""3""", Ask("darsadtakhfif"))
        Assert.Contains("""fldLevel"":""vip"",""fldPercent"":""20.00""", Ask("sathbandimoshtarian"))
        ' The amount is the calculation row's fldJameKol.
        Assert.Equal("3000000", Ask("mablagheposhtibani", "ShomareMoshtari", C))
        ' The ledger owes the customer 250,000; the accounting code is found through the sales invoice.
        Assert.Equal("250000", Ask("mandeEtebarPoshtibani", "ShomareMoshtari", C))
        ' Finding the code also writes 74001 back into the calculation row in place of 0.
        Assert.Equal(74001L, Cell(CA, $"SELECT fldCodeMoshtariHesabdari FROM tblAutoSupportCalculate WHERE fldShomareMoshtari='{C}'"))

        Dim r = Ask("sabtePardakhtePoshtibani", "ShomareMoshtari", C, "MablaghKhales", "2750000", "MablaghFactor", "3000000", "TedadAghsat", "3", "SathPoshtibani", "VIP").Split("|"c)
        Assert.Equal("OK", r(0))
        ' 2,750,000 in three instalments 916,666 + 916,666 + 916,668, stored in tomans, unpaid, a month apart.
        Dim rows = Sql(CA, $"SELECT T1.Price, T1.IsPay, a.fldGhest, a.fldVam, a.fldDate, a.IDFromTableT FROM tblAghsatOnline a JOIN T1 ON T1.Id=a.IDFromTableT WHERE a.fldCodeMoshtari='{C}' ORDER BY a.fldGhest")
        ' Each instalment is 2,750,000 / 3 with the remainder put on the last one. Divided by ten,
        ' the three rows store 91666.6, 91666.6 and 91666.8.
        Assert.Equal({"91666.6", "91666.6", "91666.8"}, Values(rows))
        Assert.Equal({"False", "False", "False"}, Values(rows, 1))
        Assert.Equal({"1", "2", "3"}, Values(rows, 2))
        ' Every instalment's fldVam holds the first payment row id that the call returned.
        Assert.Equal({r(1), r(1), r(1)}, Values(rows, 3))
        Assert.True(CInt(rows.Rows(1)("fldDate")) > CInt(rows.Rows(0)("fldDate")))

        Assert.Equal("payed", Cell(CA, $"SELECT fldVaziat FROM tblAutoSupportCalculate WHERE fldShomareMoshtari='{C}'"))
        ' The support expiry is replaced by the date the call reported.
        Assert.Equal(CLng(r(2)), CLng(Cell(CA, $"SELECT fldDateEngheza FROM almasaccounting.tblTamdid WHERE fldCodeMoshtari='{C}'")))
        Assert.Equal("vip", Cell(CA, $"SELECT fldTypeSupport FROM tblCodeNarmafzar WHERE fldCodeNarmafzar='{C}'"))
        ' The invoice is posted in the HP catalog, found by its description ending in the payment
        ' id. It carries the ledger code 74001 and the full factor amount, not the net amount.
        Dim inv = Sql(HP, $"SELECT fldCodeTafsili, fldMablaghKolFactor FROM tblForoosh WHERE fldSharhFactor LIKE '%{r(1)}'")
        Assert.Equal(1, inv.Rows.Count)
        Assert.Equal(74001L, inv.Rows(0)("fldCodeTafsili"))
        Assert.Equal(3000000D, inv.Rows(0)("fldMablaghKolFactor"))
        ' After the renewal the device row's IMEI is stored without its leading O.
        Assert.Equal("35000001", Cell("cyvirioo_online", $"SELECT FldImei FROM TblMain WHERE fldCodeMoshtari='{C}'"))

        ' A calculation is accepted once; the tablet server renewal finds the customer by a payment row.
        Assert.StartsWith("ERROR|", Ask("sabtePardakhtePoshtibani", "ShomareMoshtari", C, "MablaghKhales", "2750000", "MablaghFactor", "3000000", "TedadAghsat", "3", "SathPoshtibani", "vip"))
        ' Any of the customer's payment rows, here the third instalment's, leads back to the
        ' customer.
        Assert.Equal("OK|" & C, Ask("RenewTabletServerByOnlinePayment", "IDFromTableT", CStr(rows.Rows(2)("IDFromTableT"))))
    End Sub

    <Fact>
    Public Sub RenewalRefusesWrongInputAndRollsBackAFailure()
        Const C = "tb4-200"
        Sql(CA, $"INSERT INTO tblAutoSupportCalculate(fldShomareMoshtari,fldVaziat,fldJameKol,fldCodeMoshtariHesabdari) VALUES('{C}','new',1000000,74002);
            INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldTypeSupport,fldLevel) VALUES('{C}','bronz','pakhsh2')")
        Dim Renew = Function(customer As String, khales As String, factor As String, level As String) Ask("sabtePardakhtePoshtibani", "ShomareMoshtari", customer, "MablaghKhales", khales, "MablaghFactor", factor, "TedadAghsat", "2", "SathPoshtibani", level)
        ' gold has no row in the level percent table, so the renewal is refused.
        Assert.StartsWith("ERROR|", Renew(C, "1000000", "1000000", "gold"))
        ' A factor amount that differs from the calculation total (900,000 against 1,000,000) is
        ' refused.
        Assert.StartsWith("ERROR|", Renew(C, "1000000", "900000", "vip"))
        ' A customer with no calculation row is refused.
        Assert.StartsWith("ERROR|", Renew("tb4-unknown", "1000000", "1000000", "vip"))
        ' No support row to extend: the payment rows made before are rolled back and the calculation stays new.
        Assert.StartsWith("ERROR|", Renew(C, "1000000", "1000000", "vip"))
        ' Both the instalment rows and the T1 payment rows were removed again.
        Assert.Equal(0L, Cell(CA, $"SELECT COUNT(*) FROM tblAghsatOnline WHERE fldCodeMoshtari='{C}'"))
        Assert.Equal(0L, Cell(CA, $"SELECT COUNT(*) FROM T1 WHERE Mobile='{C}'"))
        Assert.Equal("new", Cell(CA, $"SELECT fldVaziat FROM tblAutoSupportCalculate WHERE fldShomareMoshtari='{C}'"))
        ' An unknown customer gets "0" for the amount and for the credit, not an error.
        Assert.Equal("0", Ask("mablagheposhtibani", "ShomareMoshtari", "tb4-unknown"))
        Assert.Equal("0", Ask("mandeEtebarPoshtibani", "ShomareMoshtari", "tb4-unknown"))
        ' A payment id with no matching row is skipped with OK, not reported as an error.
        Assert.Equal("OK|SKIP", Ask("RenewTabletServerByOnlinePayment", "IDFromTableT", "987654321"))
    End Sub
End Class

Public Class PaymentRowTests
    <Fact>
    Public Sub PaymentRowIsUnpaidUntilMarkedAndInstalmentsListIt()
        Const C = "tb5-100"
        Dim id = Ask("SavePay", "Name", "tb5 customer", "Mobile", C, "Price", "150000", "Link", "https://pay.example/Home/Payment")
        Assert.True(CLng(id) > 0)
        ' -1 marks an existing unpaid row; 0 means no such id.
        Assert.Equal("-1", Ask("GetPayResultById", "Id", id))
        Assert.Equal("0", Ask("GetPayResultById", "Id", "987654321"))
        ' The instalment is tied to the payment row through IDFromTableT.
        Dim ghest = Ask("SaveAghsatOnline", "fldCodeMoshtari", C, "fldVam", "55", "fldGhest", "1", "fldDate", "14050101", "IDFromTableT", id)
        Assert.True(CLng(ghest) > 0)
        ' GetAghsatOnline joins each instalment with its payment row. Unpaid rows show an empty
        ' RefCode and IsPay False.
        Assert.Contains($"""IDFromTableT"":""{id}"",""RefCode"":"""",""IsPay"":""False"",""Link"":""https://pay.example/Home/Payment"",""Price"":""150000""", Ask("GetAghsatOnline", "CodeMoshtari", C))

        ' Nothing here marks payment through a web method, so the test sets IsPay and RefCode
        ' directly.
        Sql(CA, $"UPDATE T1 SET IsPay=1, RefCode='RC-5100' WHERE Id={id}")
        ' Once paid, the result is the reference code instead of -1.
        Assert.Equal("RC-5100", Ask("GetPayResultById", "Id", id))
        Assert.Contains("""RefCode"":""RC-5100"",""IsPay"":""True""", Ask("GetAghsatOnline", "CodeMoshtari", C))
        ' A date long past includes the row made today, while a far future date gives No Result.
        Assert.Contains($"""Id"":""{id}"",""Name"":""tb5 customer""", Ask("GetPayByDate", "StrDate", "2000-01-01"))
        Assert.Equal("No Result", Ask("GetPayByDate", "StrDate", "2999-01-01"))
        Assert.Equal("No Result", Ask("GetAghsatOnline", "CodeMoshtari", "tb5-unknown"))
    End Sub
End Class

' Level purchase: one class, since the levels, their prices and modules are shared by its tests.
Public Class LevelPurchaseTests
    Sub New()
        ' The four levels and their accounting codes are inserted once and shared. Their prices
        ' live in HB's tblkala under the same codes: 10, 15, 20 and 25 million.
        Sql(DA, "IF NOT EXISTS(SELECT 1 FROM tblKharidOnlineSatheNarmafzar) INSERT INTO tblKharidOnlineSatheNarmafzar VALUES('forooshgahi2','76002',N'Store 2'),('forooshgahi3','76003',N'Store 3'),('pakhsh2','76012',N'Distribution 2'),('pakhsh3','76013',N'Distribution 3')")
        Sql(HB, "IF NOT EXISTS(SELECT 1 FROM tblkala WHERE fldCodeKala=76002) INSERT INTO tblkala VALUES(76002,10000000),(76003,15000000),(76012,20000000),(76013,25000000)")
        ' Runs before every test. It sets the module list per level in the form
        ' level=module,module;level=....
        Assert.StartsWith("OK|", Ask("UpdateKharidOnlineModules", "LevelCodes", "forooshgahi2=M1,M2;forooshgahi3=M1,M2,M3;pakhsh2=M1,M2,M4;pakhsh3=M1,M4,M5"))
    End Sub

    <Fact>
    Public Sub UpgradePricesCreditTheCurrentLevelAndListNewModules()
        Sql(DA, "INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldLevel) VALUES('tb6-100','forooshgahi2'),('tb6-101','pakhsh4')")
        ' tb6-100 is at forooshgahi2, priced 10,000,000.
        Dim info = Ask("GetKharidOnlineUpgradeInfo", "ShomareMoshtari", "tb6-100")
        ' Credit 80% of 10,000,000; (15,000,000 - 8,000,000) x 1.15 x 1.2 for the next store level,
        ' (20,000,000 - 8,000,000) x 1.15 for distribution 2; levels with no price are left out.
        Assert.Contains("""fldLevel"":""forooshgahi3"",""fldLevelName"":""Store 3"",""fldOldPrice"":""8000000.0"",""fldNewPrice"":""15000000"",""fldUpgradeAmount"":""9660000"",""fldNewModules"":""M3:M3:""", info)
        Assert.Contains("""fldLevel"":""pakhsh2"",""fldLevelName"":""Distribution 2"",""fldOldPrice"":""8000000.0"",""fldNewPrice"":""20000000"",""fldUpgradeAmount"":""13800000"",""fldNewModules"":""M4:M4:""", info)
        ' pakhsh3 costs (25,000,000 - 8,000,000) x 1.15 = 19,550,000. It adds M4 and M5 over
        ' forooshgahi2's M1,M2, listed as code:code: entries joined by |.
        Assert.Contains("""fldUpgradeAmount"":""19550000"",""fldNewModules"":""M4:M4:|M5:M5:""", info)
        ' forooshgahi4 has no price row, so it is not offered.
        Assert.DoesNotContain("forooshgahi4", info)
        ' A customer whose level is not in the level table gets NOT-ELIGIBLE. An unknown customer
        ' gets ERROR instead.
        Assert.Equal("NOT-ELIGIBLE", Ask("GetKharidOnlineUpgradeInfo", "ShomareMoshtari", "tb6-101"))
        Assert.StartsWith("ERROR|", Ask("GetKharidOnlineUpgradeInfo", "ShomareMoshtari", "tb6-unknown"))
    End Sub

    <Fact>
    Public Sub PaidUpgradeMakesInstalmentsAndReportsItsState()
        Const C = "tb6-200"
        Sql(DA, $"INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldLevel) VALUES('{C}','forooshgahi2')")
        ' pakhsh1 is not an offered level, so the purchase is refused.
        Assert.StartsWith("ERROR|", Ask("sabteKharidOnlineSathNarmafzar", "ShomareMoshtari", C, "SathHadaf", "pakhsh1", "MablaghKhales", "100", "MablaghFactor", "100", "TedadAghsat", "1"))
        Dim r = Ask("sabteKharidOnlineSathNarmafzar", "ShomareMoshtari", C, "SathHadaf", "forooshgahi3", "MablaghKhales", "9660000", "MablaghFactor", "9660000", "TedadAghsat", "2").Split("|"c)
        ' The answer is OK, the payment row id and the payment link.
        Assert.Equal({"OK", r(1), "https://pay.example/Home/Payment"}, r)
        Dim rows = Sql(DA, $"SELECT T1.Price, T1.IsPay, a.fldVam FROM tblAghsatOnline a JOIN T1 ON T1.Id=a.IDFromTableT WHERE a.fldCodeMoshtari='{C}' ORDER BY a.fldGhest")
        ' Each of the two instalments is 9,660,000 / 2 = 4,830,000, stored divided by ten as
        ' 483000.
        Assert.Equal({"483000", "483000"}, Values(rows))
        ' Here fldVam holds the id of the purchase's payment map row, not the payment row id.
        Assert.Equal(Cell(DA, $"SELECT ID FROM tblKharidOnlinePaymentMap WHERE IDFromTableT={r(1)} AND fldSathHadaf='forooshgahi3'"), rows.Rows(1)("fldVam"))
        Assert.Equal("OK|PENDING", Ask("GetKharidOnlineStatus", "IDFromTableT", r(1)))
        ' The test marks both the payment row and the map row paid. The status reads PAID only
        ' after this.
        Sql(DA, $"UPDATE T1 SET IsPay=1 WHERE Id={r(1)}; UPDATE tblKharidOnlinePaymentMap SET fldVaziat='payed' WHERE IDFromTableT={r(1)}")
        Assert.Equal("OK|PAID", Ask("GetKharidOnlineStatus", "IDFromTableT", r(1)))
        Assert.Equal("OK|PAID", Ask("RenewLevelByOnlinePayment", "IDFromTableT", r(1)))
        Assert.StartsWith("ERROR|", Ask("GetKharidOnlineStatus", "IDFromTableT", "987654321"))
        ' Both an unknown id and 0 are refused.
        Assert.StartsWith("ERROR|", Ask("GetKharidOnlineStatus", "IDFromTableT", "0"))
    End Sub

    <Fact>
    Public Sub FreeUpgradeChangesTheLevelAndPostsTheInvoice()
        Const C = "tb6-300"
        Sql(DA, $"INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldLevel,fldShomareFactor) VALUES('{C}','forooshgahi2',46001)")
        Sql(HB, "INSERT INTO tblRizeForoosh(fldShomareFactor,fldCodeTafsili) VALUES(46001,7760001)")
        ' A net amount of 0 needs no payment. The answer has id 0 and no link, and the level
        ' changes at once.
        Assert.Equal("OK|0|", Ask("sabteKharidOnlineSathNarmafzar", "ShomareMoshtari", C, "SathHadaf", "pakhsh2", "MablaghKhales", "0", "MablaghFactor", "13800000", "TedadAghsat", "1"))
        Assert.Equal("pakhsh2", Cell(DA, $"SELECT fldLevel FROM tblCodeNarmafzar WHERE fldCodeNarmafzar='{C}'"))
        ' The invoice is posted in HB against ledger code 7760001, found through sales invoice
        ' 46001. It carries the factor amount 13,800,000.
        Assert.Equal(13800000D, Cell(HB, "SELECT fldMablaghKolFactor FROM tblForoosh WHERE fldCodeTafsili=7760001"))
    End Sub

    <Fact>
    Public Sub CustomerNumberIsFoundDirectlyOrByAccountingCode()
        Sql(DA, "INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldLevel,fldShomareFactor) VALUES('tb6-400','pakhsh2',47001)")
        Sql(HP, "INSERT INTO tblRizeForoosh(fldShomareFactor,fldCodeTafsili) VALUES(47001,7770001)")
        ' Surrounding spaces are trimmed before the input is matched as a customer number.
        Assert.Equal("tb6-400", Ask("ResolveCustomerNumber", "Input", " tb6-400 "))
        ' An accounting code is matched through HP's tblRizeForoosh invoice 47001 to the customer
        ' holding that invoice number.
        Assert.Equal("tb6-400", Ask("ResolveCustomerNumber", "Input", "7770001"))
        ' A code with no invoice gives an empty string.
        Assert.Equal("", Ask("ResolveCustomerNumber", "Input", "7770999"))
    End Sub
End Class

Public Class ModulePurchaseTests
    <Fact>
    Public Sub ModulePurchaseListsPaysAndActivatesOnce()
        Const C = "tb7-100", N = "tb7-100-701"
        ' Three modules with accounting codes and form names; tbMC's form name is empty. The
        ' customer's level tbL7 already includes tbMA.
        Sql(CA, $"INSERT INTO almasaccounting.tblPishCodeVer7 VALUES('tbMA',N'Module A',78001,'frmA'),('tbMB',N'Module B',78002,'frmB'),('tbMC',N'Module C',78003,'');
            INSERT INTO tblCodeNarmafzar(fldCodeNarmafzar,fldLevel) VALUES('{C}','tbL7');
            INSERT INTO tblKharidOnlineLevelModules VALUES('tbL7','tbMA',0)")
        Sql(HB, "INSERT INTO tblkala VALUES(78001,6000000),(78002,8000000),(78003,3000000)")

        ' The answer splits as OK, the modules the customer owns, and the modules for sale with
        ' code, price and form.
        Dim info = Ask("GetKharidModuleInfo", "CodeMoshtari", C, "CodeNarmafzar", N).Split("|"c)
        Assert.Equal("OK", info(0))
        Assert.Equal("[{""fldCode"":""tbMA"",""fldName"":""Module A""}]", info(1))
        Assert.Equal("[{""fldCode"":""tbMB"",""fldName"":""Module B"",""fldCodeHesabdari"":""78002"",""fldPrice"":""8000000"",""fldFormName"":""frmB""}]", info(2))

        ' The net amount stays 8,000,000 in two instalments; only the module list and the factor
        ' amount vary.
        Dim Buy = Function(codes As String, factor As String) Ask("sabteKharidModule", "CodeMoshtari", C, "CodeNarmafzar", N, "SelectedCodesCsv", codes, "MablaghKhales", "8000000", "MablaghFactor", factor, "TedadAghsat", "2")
        ' tbMZ is not a known module.
        Assert.StartsWith("ERROR|", Buy("tbMZ", "8000000"))
        Assert.StartsWith("ERROR|", Buy("tbMC", "8000000"))
        ' A factor amount of 9,000,000 does not match tbMB's price of 8,000,000.
        Assert.StartsWith("ERROR|", Buy("tbMB", "9000000"))
        Dim r = Buy("tbMB", "8000000").Split("|"c)
        Assert.Equal({"OK", r(1), "https://pay.example/Home/Payment"}, r)
        ' 8,000,000 / 2 = 4,000,000 per instalment, stored divided by ten as 400000.
        Assert.Equal({"400000", "400000"}, Values(Sql(CA, $"SELECT T1.Price FROM tblAghsatOnline a JOIN T1 ON T1.Id=a.IDFromTableT WHERE a.fldCodeMoshtari='{C}' AND T1.IsPay=0")))

        Assert.Equal("OK|PENDING", Ask("GetKharidModuleStatus", "IDFromTableT", r(1)))
        ' The items of a purchase are listed as code:name even while payment is still pending.
        Assert.Equal("OK|tbMB:Module B", Ask("GetKharidModulePaidItems", "IDFromTableT", r(1)))
        Sql(CA, $"UPDATE T1 SET IsPay=1 WHERE Id={r(1)}; UPDATE tblKharidModulePaymentMap SET fldVaziat='payed' WHERE IDFromTableT={r(1)}")
        Assert.Equal("OK|PAID", Ask("GetKharidModuleStatus", "IDFromTableT", r(1)))
        Assert.StartsWith("ERROR|", Ask("GetKharidModuleStatus", "IDFromTableT", "987654321"))
        ' An unknown id gives No Result here but ERROR from the status method.
        Assert.Equal("No Result", Ask("GetKharidModulePaidItems", "IDFromTableT", "987654321"))

        ' The activation is saved once, and the module then counts as bought.
        Assert.Equal("OK|1", Ask("SaveModuleActivations", "CodeMoshtari", C, "CodeNarmafzar", N, "Activations", "tbMB:AC-7100"))
        ' The answer counts the rows saved, so a repeat saves 0.
        Assert.Equal("OK|0", Ask("SaveModuleActivations", "CodeMoshtari", C, "CodeNarmafzar", N, "Activations", "tbMB:AC-7100"))
        ' The activation is stored as a tblMoshtariha row whose fldLevel is the module code.
        Assert.Equal("AC-7100", Cell(CA, $"SELECT fldActiveCode FROM tblMoshtariha WHERE fldCodeMoshtari='{C}' AND fldLevel='tbMB'"))
        info = Ask("GetKharidModuleInfo", "CodeMoshtari", C, "CodeNarmafzar", N).Split("|"c)
        Assert.Contains("""fldCode"":""tbMB""", info(1))
        ' tbMB now appears among the owned modules, leaving nothing for sale.
        Assert.Equal("", info(2))
    End Sub
End Class
