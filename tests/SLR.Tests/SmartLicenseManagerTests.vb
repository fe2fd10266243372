' The tests share the working folder, LICENSE_DIRECTORY and standard error: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each Fact, so the constructor and Dispose bracket every test
''' with its own temporary working folder.
''' </summary>
Public Class SmartLicenseManagerTests
    Implements IDisposable

    Public Sub New()
        ' Makes the current directory a new, randomly named temporary folder, which Dispose
        ' deletes afterwards.
        UseFreshWorkingFolder()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the current directory with everything in it, which works only if no test has
        ' moved the current directory since the constructor ran.
        Directory.Delete(Directory.GetCurrentDirectory(), True)
    End Sub

    <Fact>
    Public Sub FindsAModuleAskedInAnotherCase()
        ' The lookup uses "touchpos" against a row named "TouchPOS", so a match is expected
        ' regardless of case. The detail rows' IsAllow values map to flags: "Y" gives True and "N"
        ' gives False.
        Dim license As SerializeLicenseInfo = NewLicense("TP001")
        license.AcLicenseInfoModuleH.Rows.Add("TouchPOS", "Y", "Full", "4")
        license.AcLicenseInfoModuleD.Rows.Add("TouchPOS", "POS-CCTV Integration", "Y")
        license.AcLicenseInfoModuleD.Rows.Add("TouchPOS", "POS-MIFARE Integration", "N")
        WriteLicense(license)

        Dim manager As SmartLicenseManager = New SmartLicenseManager
        Assert.True(manager.FindLicenseByName("touchpos"))
        With manager.SmartLicInfo
            ' Putting both sides in arrays checks nine fields in one assertion. The expected
            ' "Malaysia" comes from CountryID "60", which NewLicense sets.
            Assert.Equal({"TP001", "REG-TP001", "Acme Sdn Bhd", "123456-A", "Full", "Malaysia", "Dealer Co", "03-1234", "dealer@example.com"},
                         {.ProductSerialKey, .ProductRegKey, .ProductRegisteredToCompanyName, .ProductRegisteredToCompanyROC, .ProductLicenseType, .ProductCountryName, .ServiceProviderName, .ServiceProviderTelephone, .ServiceProviderEmail})
            Assert.Equal(4, .ProductLicenseUserCount)
            Assert.True(.POS_CCTV_Integration)
            Assert.False(.POS_MIFARE_Integration)
        End With
    End Sub

    <Fact>
    Public Sub AddsUpActiveDynaModEditionsAndReadsSpecialModules()
        ' Three DynaMod edition rows are added, one of them inactive, together with two detail
        ' rows under "DynaMod-Special Module".
        Dim license As SerializeLicenseInfo = NewLicense("DM001")
        license.AcLicenseInfoModuleH.Rows.Add("DynaMod-STD-Accounting", "Y", "Full", "3")
        license.AcLicenseInfoModuleH.Rows.Add("DynaMod-ENT-Full", "N", "Full", "7")
        license.AcLicenseInfoModuleH.Rows.Add("DynaMod-PRO-Inventory", "Y", "Full", "2")
        license.AcLicenseInfoModuleD.Rows.Add("DynaMod-Special Module", "Stock Matrix", "Y")
        license.AcLicenseInfoModuleD.Rows.Add("DynaMod-Special Module", "Marketplace Lazada", "N")
        WriteLicense(license)

        Dim manager As SmartLicenseManager = New SmartLicenseManager
        Assert.True(manager.FindLicenseByName("DynaMod"))
        ' Only the two rows with Active "Y" count, so 3 + 2 = 5; if the inactive ENT row were
        ' included the total would be 12.
        Assert.Equal(5, manager.SmartLicInfo.ProductLicenseUserCount)
        Assert.True(manager.SmartLicInfo.DynaMod_SpecialModule_StockMatrix)
        Assert.False(manager.SmartLicInfo.DynaMod_SpecialModule_MarketplaceLazada)
    End Sub

    <Fact>
    Public Sub ReadsTheSmartBizModuleNameAndICenterGrants()
        Dim license As SerializeLicenseInfo = NewLicense("SB001")
        license.AcLicenseInfoModuleH.Rows.Add("SmartBizSQL", "Y", "Full", "1")
        license.AcLicenseInfoModuleH.Rows.Add("I-Center", "Y", "Full", "1")
        license.AcLicenseInfoModuleD.Rows.Add("SmartBizSQL", "Retail", "N")
        license.AcLicenseInfoModuleD.Rows.Add("SmartBizSQL", "Wholesale", "Y")
        license.AcLicenseInfoModuleD.Rows.Add("SmartBizSQL", "Service", "Y")
        license.AcLicenseInfoModuleD.Rows.Add("I-Center", "Promotion Module", "Y")
        license.AcLicenseInfoModuleD.Rows.Add("I-Center", "Business Intelligence", "N")
        WriteLicense(license)

        Dim smartBiz As SmartLicenseManager = New SmartLicenseManager
        Assert.True(smartBiz.FindLicenseByName("SmartBizSQL"))
        ' Of the three SmartBizSQL detail rows, only Wholesale is allowed, and its object name is
        ' expected as the module name.
        Assert.Equal("Wholesale", smartBiz.SmartLicInfo.SmartBizModuleName)
        ' A second manager reads the same file for I-Center, whose detail rows map to the grant
        ' flags.
        Dim iCenter As SmartLicenseManager = New SmartLicenseManager
        Assert.True(iCenter.FindLicenseByName("I-Center"))
        Assert.True(iCenter.SmartLicInfo.ICenter_Allow_Promotion)
        Assert.False(iCenter.SmartLicInfo.ICenter_Allow_Business_Intelligence)
    End Sub

    <Fact>
    Public Sub FindsNoModuleThatNoActiveRowNames()
        Dim license As SerializeLicenseInfo = NewLicense("NF001")
        license.AcLicenseInfoModuleH.Rows.Add("TouchPOS", "N", "Full", "1")
        license.AcLicenseInfoModuleH.Rows.Add("TouchFnB", "Y", "Full", "1")
        WriteLicense(license)

        ' The only TouchPOS header row is inactive, and the active row belongs to TouchFnB, so the
        ' lookup is expected to fail.
        Assert.False(New SmartLicenseManager().FindLicenseByName("TouchPOS"))
    End Sub

    <Fact>
    Public Sub ReadsOneLicenseFileSilently()
        WriteLicense(NewLicense("RL001"))
        WriteLicense(NewLicense("RL001"), "RL002")

        Dim manager As SmartLicenseManager = New SmartLicenseManager
        Dim read As Boolean = True
        ' The RL002 file holds a licence encrypted under RL001, so a key derived from "RL002"
        ' cannot decrypt it. The test expects False with no form shown. read starts as True, so a
        ' missing assignment also fails the test.
        Assert.Empty(CaptionsShownWhile(Sub() read = manager.ReadLicenseFile("RL002", Path.Combine(LicenseFolder, "RL002_lic.encrypt"))))
        Assert.False(read)
        ' The same content read under its own serial key decrypts, and LicenseInfo then holds the
        ' deserialized tables.
        Assert.True(manager.ReadLicenseFile("RL001", Path.Combine(LicenseFolder, "RL001_lic.encrypt")))
        Assert.Equal("REG-RL001", manager.LicenseInfo.AcLicenseInfo.Rows(0)("RegKey"))
    End Sub

    <Fact>
    Public Sub RefusesMadeUpAndNonBase64LicenseKeys()
        Dim manager As SmartLicenseManager = New SmartLicenseManager
        ' The first key is valid Base64 of 256 zero bytes, so it fails signature verification; the
        ' second fails Base64 decoding. Both cases must end the same way.
        For Each licenseKey As String In {Convert.ToBase64String(New Byte(255) {}), "not Base64!"}
            Dim license As SerializeLicenseInfo = NewLicense("KC001")
            license.AcLicenseInfo.Rows(0)("LicenseKey") = licenseKey
            license.AcLicenseInfoModuleH.Rows.Add("TouchPOS", "Y", "Full", "1")
            WriteLicense(license)

            Assert.Empty(CaptionsShownWhile(Sub() Assert.True(manager.FindLicenseByName("TouchPOS"))))
            ' The module is still found, but a key that fails verification must leave the licence
            ' not activated, even though the file marks it "Y".
            Assert.False(manager.SmartLicInfo.ProductIsActivate)
        Next
    End Sub

    <Fact>
    Public Sub ReportsACorruptLicenseFileAndScansOn()
        Dim license As SerializeLicenseInfo = NewLicense("CF001")
        license.AcLicenseInfoModuleH.Rows.Add("TouchPOS", "Y", "Full", "1")
        WriteLicense(license)
        ' CF000 holds the licence encrypted under CF001's key, so it cannot be decrypted. The scan
        ' is expected to report it in one message and still find CF001.
        WriteLicense(license, "CF000")

        Dim manager As SmartLicenseManager = New SmartLicenseManager
        Dim found As Boolean
        Assert.Equal({"Checking License File"}, CaptionsShownWhile(Sub() found = manager.FindLicenseByName("TouchPOS")))
        Assert.True(found)
        Assert.Equal("CF001", manager.SmartLicInfo.ProductSerialKey)
    End Sub

    <Fact>
    Public Sub ShowsTheBlockNoticeOfABlockedLicence()
        Dim license As SerializeLicenseInfo = NewLicense("BL001")
        license.AcLicenseInfo.Rows(0)("IsBlock") = "Y"
        license.AcLicenseInfo.Rows(0)("BlockFromDate") = Now.Date.ToString("yyyy-MM-dd")
        license.AcLicenseInfo.Rows(0)("BlockMessage") = "Blocked for late payment."
        license.AcLicenseInfoModuleH.Rows.Add("TouchPOS", "Y", "Full", "1")
        WriteLicense(license)

        Dim manager As SmartLicenseManager = New SmartLicenseManager
        ' Messages are pumped for 11 s so that the delayed notice appears. Its caption is the
        ' product name, because RegisterLicense uses it as the MsgBox title.
        Assert.Equal({"TouchPOS"}, CaptionsShownWhile(Sub() manager.FindLicenseByName("TouchPOS"), 11))
    End Sub

    <Fact>
    Public Sub ReportsUsageUnlessDeactivating()
        Dim license As SerializeLicenseInfo = NewLicense("UR001")
        license.AcLicenseInfoModuleH.Rows.Add("TouchPOS", "Y", "Full", "1")
        WriteLicense(license)
        Dim errors As StringWriter = New StringWriter
        ' The stub socket writes each refused request to standard error, so capturing that output
        ' shows which requests were sent.
        Console.SetError(errors)
        Try
            Dim manager As SmartLicenseManager = New SmartLicenseManager With {.IsClickDeactivate = True}
            manager.FindLicenseByName("TouchPOS")
            ' This waits 1 s so that a request arriving later would still show up before the
            ' check.
            Threading.Thread.Sleep(1000)
            Assert.DoesNotContain("UpdateActiveUserInfo", errors.ToString)

            manager.IsClickDeactivate = False
            manager.FindLicenseByName("TouchPOS")
            ' The report may arrive later, so standard error is polled every 50 ms for up to 5 s.
            Dim untilTime As Date = Now.AddSeconds(5)
            Do Until errors.ToString.Contains("UpdateActiveUserInfo") OrElse Now > untilTime
                Threading.Thread.Sleep(50)
            Loop
            ' The stub joins the values with commas: RegKey, company name, ROC and serial key, in
            ' the order UpdateActiveUserInfo passes them.
            Assert.Contains("REG-UR001, Acme Sdn Bhd, 123456-A, UR001", errors.ToString)
        Finally
            ' A writer that flushes on every write is restored, so later tests still see the
            ' stub's output.
            Console.SetError(New StreamWriter(Console.OpenStandardError()) With {.AutoFlush = True})
        End Try
    End Sub
End Class
