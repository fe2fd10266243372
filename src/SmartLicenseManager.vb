' Finds, decrypts and interprets license files kept in a shared folder, turning the record that
' matches one product name into a SmartLicenseInfo that callers read through SmartLicInfo.
' FindLicenseByName drives the work: it scans each *.encrypt file, loads it through
' RetrieveLicenseInfo into FLicenseInfo, and then has Validate_License fill the shared
' FSmartLicenseInfo object from that loaded data, so the load must always come before the
' validation. Once a product matches and its key checks out, Validate_SmartCover_License rescans
' the folder for cover records, and the latest-expiring cover is copied onto the product. Files
' that fail to load are fetched again from the license server by DownloadCorruptLicnesefile, which
' can restart the scan. Side effects include a background thread that reports the active user and
' a timer that hands a blocked license to SmartLicenseAgent.RegisterLicense.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.IO
Public Class SmartLicenseManager
    ''' <summary>
    ''' Decrypted contents of the license file being examined. RetrieveLicenseInfo and
    ''' ReadLicenseFile overwrite it and Validate_License reads its tables, so it only describes the
    ''' last file loaded.
    ''' </summary>
    Private FLicenseInfo As SerializeLicenseInfo
    ''' <summary>
    ''' Result object the scan fills in. Validate_License writes into whichever instance this field
    ''' holds at that moment, and FindLicenseByName replaces it with the chosen license at the end.
    ''' UpdateActiveUserInfoThreading and DownloadCorruptLicnesefile also read it.
    ''' </summary>
    Private FSmartLicenseInfo As SmartLicenseInfo
    ''' <summary>
    ''' Cover records collected by Validate_SmartCover_License. That method adds to the collection
    ''' without creating it, so Validate_License must assign a new collection before calling it.
    ''' </summary>
    Private FCoverInfoCollection As SmartLicenseInfoCollection
    ''' <summary>
    ''' Backing field for IsClickDeactivate; because it is Public it can also be set directly,
    ''' bypassing the property.
    ''' </summary>
    Public FIsClickDeactivate As Boolean

    ''' <summary>
    ''' Shared across all instances and changed at run time by FindLicenseByName when the default
    ''' root is missing or the folder cannot be created, so later instances and
    ''' Validate_SmartCover_License use whichever folder was chosen last.
    ''' </summary>
    Public Shared LICENSE_DIRECTORY As String = "C:\Documents and Settings\All Users\EldeNix\SmartLicense"
    ''' <summary>
    ''' Removed from a file name to recover the serial key used to decrypt it, e.g.
    ''' ABC123_lic.encrypt gives ABC123.
    ''' </summary>
    Public Const LICENSE_FILE_SUFFIX As String = "_lic.encrypt"
    ''' <summary>
    ''' Search pattern for GetFiles. It matches any .encrypt file, including one without the _lic
    ''' suffix, whose whole name then serves as the serial key.
    ''' </summary>
    Private Const LICENSE_FILE_EXTENTION As String = "*.encrypt"
    ''' <summary>
    ''' Prepended to the product name to form the object ID a cover detail row must carry, e.g.
    ''' searching TOUCHPOS looks for COVER-TOUCHPOS after upper-casing.
    ''' </summary>
    Private Const COVER_NAME_PREFIX As String = "Cover-"

    Public ReadOnly Property LicenseInfo() As SerializeLicenseInfo
        Get
            Return FLicenseInfo
        End Get
    End Property

    Public ReadOnly Property SmartLicInfo() As SmartLicenseInfo
        Get
            Return FSmartLicenseInfo
        End Get

    End Property
    ''' <summary>
    ''' When True, FindLicenseByName still scans and reports whether a match exists, but it neither
    ''' replaces SmartLicInfo with the chosen license nor starts the active-user update thread.
    ''' </summary>
    Public Property IsClickDeactivate() As Boolean

        Get
            Return FIsClickDeactivate
        End Get
        Set(ByVal value As Boolean)
            FIsClickDeactivate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when at least one license file holds an active module row matching
    ''' strModuleName, compared upper-case. Among the matches, the one with the latest
    ''' ProductActivationDate becomes SmartLicInfo. A file that fails to load triggers a server
    ''' download and, if that succeeds and the user confirms, a nested call of this same method.
    ''' </summary>
    Public Function FindLicenseByName(ByVal strModuleName As String) As Boolean
        ' 20190521 skip create license folder in Win7
        If Not Directory.Exists("C:\Documents and Settings\All Users") Then
            ' Used when the legacy shared root is absent, so the license folder is not created
            ' under a path that does not exist on this machine.
            LICENSE_DIRECTORY = "C:\EldeNix\SmartLicense"
        End If


        ' Validate_License expects an upper-case search name, so the case is normalised once here.
        Dim strCompareString As String = strModuleName.ToUpper
        ' Creating the folder can throw, for example without write rights. The Catch tries the
        ' alternate root instead, and an exception from that second attempt is not caught and
        ' reaches the caller.
        Try
            If Not Directory.Exists(LICENSE_DIRECTORY) Then
                Directory.CreateDirectory(LICENSE_DIRECTORY)
            End If
        Catch ex As Exception
            LICENSE_DIRECTORY = "C:\EldeNix\SmartLicense"
            Directory.CreateDirectory(LICENSE_DIRECTORY)

        End Try

        Dim dirinfo As New DirectoryInfo(LICENSE_DIRECTORY)
        Dim filenames() As FileInfo
        ' An empty folder yields no files, which leaves the collection empty, so the method
        ' returns False.
        filenames = dirinfo.GetFiles(LICENSE_FILE_EXTENTION)

        ' One result object is created per scan and passed to Validate_License through the field.
        ' ProductName is kept so DownloadCorruptLicnesefile can rerun the scan for the same
        ' product.
        FSmartLicenseInfo = New SmartLicenseInfo
        FSmartLicenseInfo.EldeNixWebSite = "http://www.vendor.example"
        FSmartLicenseInfo.ProductName = strModuleName

        Dim licInfoColection As SmartLicenseInfoCollection = New SmartLicenseInfoCollection
        Dim acfoundLic As Boolean
        For Each file As FileInfo In filenames
            ' The file name minus its suffix is the serial key, which RetrieveLicenseInfo uses as
            ' the decryption key.
            Dim strSerailKey As String = file.Name.Replace(LICENSE_FILE_SUFFIX, String.Empty)
            ' This overload stores the decrypted data in FLicenseInfo, which Validate_License then
            ' reads. A False result means the file could not be decrypted or parsed.
            Dim blnValidation As Boolean = RetrieveLicenseInfo(strSerailKey, file.FullName)
            If Not blnValidation Then
                ' A file that fails to load is neither validated nor counted. The repair routine
                ' may replace it and rescan, after which this loop carries on with the next file.
                DownloadCorruptLicnesefile(strSerailKey, file.FullName)
                Continue For
            End If

            ' True only when this file has an active module row for the product. As a side effect
            ' it fills FSmartLicenseInfo.
            acfoundLic = Validate_License(strCompareString)
            If acfoundLic Then
                ' The object added is whatever FSmartLicenseInfo holds at this moment.
                licInfoColection.Add(FSmartLicenseInfo)
            End If
        Next

        ' Starts as Nothing. The loop keeps the entry with the strictly later
        ' ProductActivationDate, so on a tie the entry that came first in the collection wins.
        Dim myLicense As SmartLicenseInfo
        For Each licInfo As SmartLicenseInfo In licInfoColection
            If myLicense Is Nothing Then
                myLicense = licInfo
            Else
                ' A license with no activation date carries the far-past default set in
                ' Validate_License, so it loses to any dated license.
                If licInfo.ProductActivationDate > myLicense.ProductActivationDate Then
                    myLicense = licInfo
                End If
            End If
        Next

        ' A new result and a usage report happen only after a successful scan outside
        ' deactivation. Otherwise FSmartLicenseInfo keeps whatever the last validation left in it.
        If licInfoColection.Count > 0 And IsClickDeactivate = False Then
            FSmartLicenseInfo = myLicense
            ' The active-user update runs on its own thread so the agent call does not hold up
            ' this method. FSmartLicenseInfo is assigned before Start so the thread reads the
            ' chosen license.
            Dim th As New System.Threading.Thread(AddressOf UpdateActiveUserInfoThreading)
            th.Start()
        End If

        ' This check runs even when nothing matched, using whatever FSmartLicenseInfo holds. A
        ' missing block date is stored as a far-future default, so a blocked license without one
        ' never starts the timer. With a block date of yesterday, today is on or after it and the
        ' timer starts.
        If FSmartLicenseInfo.ProductIsBlock And Now.Date >= FSmartLicenseInfo.ProductBlockFromDate Then
            AddHandler ShowDeactivateTimer.Tick, AddressOf ShowDeactivateTimer_Tick
            ' The interval is in milliseconds, so the first Tick comes ten seconds after Start.
            ShowDeactivateTimer.Interval = 10000
            ShowDeactivateTimer.Start()
        End If
        Return licInfoColection.Count > 0
    End Function

    ''' <summary>
    ''' This is a Windows Forms timer, so Tick is raised through the owning thread's message loop
    ''' and only fires while such a loop runs.
    ''' </summary>
    Private ShowDeactivateTimer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer
    ''' <summary>
    ''' Hands this manager, with its current SmartLicInfo, to SmartLicenseAgent.RegisterLicense once
    ''' the blocked-license delay has passed.
    ''' </summary>
    Private Sub ShowDeactivateTimer_Tick(ByVal obj As Object, ByVal e As System.EventArgs)
        Dim licAgent As SmartLicenseAgent = New SmartLicenseAgent
        ' Stopped first so that later ticks do not call RegisterLicense again.
        ShowDeactivateTimer.Stop()
        licAgent.RegisterLicense(Me)
    End Sub

    ' strSearchName must be UPPERCASE
    Private Function Validate_License(ByVal strSearchName As String) As Boolean
        ' Walks the module header rows of the file loaded into FLicenseInfo. The function value
        ' starts as False and is set True on a match. With DYNAMOD, every active DynaMod row is
        ' gathered without stopping; any other name stops at its first active exact match.
        For Each drH As DataRow In FLicenseInfo.AcLicenseInfoModuleH.Rows
            ' Matches any active row whose ID starts with DYNAMOD and is longer than seven
            ' characters, e.g. DynaMod-PRO-Full, but only when the caller searched DYNAMOD itself.
            If strSearchName.Equals("DYNAMOD") AndAlso drH("AcLicenseModuleHID").ToString.Length > 7 AndAlso drH("AcLicenseModuleHID").ToString.Substring(0, 7).ToUpper.Equals("DYNAMOD") AndAlso drH("Active").ToString.ToUpper.Equals("Y") Then
                Validate_License = True
                With FSmartLicenseInfo
                    .AcLicenseModuleHID = drH("AcLicenseModuleHID").ToString
                    .ProductLicenseType = drH("LicenseType").ToString
                    .FileExpiryDate = FLicenseInfo.FileExpiryDate
                    ' Convert.ToInt32 throws on a null or non-numeric NumberOfUser. That happens
                    ' before the Try below, so the exception reaches the caller of
                    ' FindLicenseByName.
                    Dim intUserCount As Integer = Convert.ToInt32(drH("NumberOfUser"))
                    If drH("AcLicenseModuleHID").ToString.Equals("DynaMod-STD-Accounting") Then
                        .DynaMod_STD_Accounting_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-STD-Inventory") Then
                        .DynaMod_STD_Inventory_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-STD-Full") Then
                        .DynaMod_STD_Full_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-PRO-Accounting") Then
                        .DynaMod_PRO_Accounting_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-PRO-Inventory") Then
                        .DynaMod_PRO_Inventory_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-PRO-Full") Then
                        .DynaMod_PRO_Full_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-ENT-Accounting") Then
                        .DynaMod_ENT_Accounting_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-ENT-Inventory") Then
                        .DynaMod_ENT_Inventory_UserCount = intUserCount
                    ElseIf drH("AcLicenseModuleHID").ToString.Equals("DynaMod-ENT-Full") Then
                        .DynaMod_ENT_Full_UserCount = intUserCount
                    End If
                    ' The total is recomputed after each row from all nine tier counts, so it
                    ' accumulates across rows. For example, STD-Accounting with 5 users and
                    ' PRO-Inventory with 3 give 8 once both rows are seen. An ID outside this list
                    ' still sets the license type but adds no users.
                    .ProductLicenseUserCount = .DynaMod_STD_Accounting_UserCount + .DynaMod_STD_Inventory_UserCount + .DynaMod_STD_Full_UserCount + .DynaMod_PRO_Accounting_UserCount + .DynaMod_PRO_Inventory_UserCount + .DynaMod_PRO_Full_UserCount + .DynaMod_ENT_Accounting_UserCount + .DynaMod_ENT_Inventory_UserCount + .DynaMod_ENT_Full_UserCount
                End With


                ' Header details come from the first row of AcLicenseInfo. An empty table throws
                ' here; the error is shown in a message box, and the match stays True with partial
                ' details.
                Try
                    Dim ACLicenseInfo As DataTable = FLicenseInfo.AcLicenseInfo
                    FSmartLicenseInfo.ProductSerialKey = ACLicenseInfo.Rows(0).Item("SerialKey").ToString
                    FSmartLicenseInfo.ProductRegKey = ACLicenseInfo.Rows(0).Item("RegKey").ToString
                    FSmartLicenseInfo.ProductSignatureID = ACLicenseInfo.Rows(0).Item("SignatureID").ToString
                    FSmartLicenseInfo.ProductLicenseKey = ACLicenseInfo.Rows(0).Item("LicenseKey").ToString

                    Dim kc As SmartLicenseAgent = New SmartLicenseAgent
                    kc.CreateKc()
                    ' ProductIsActivate takes the result of SmartLicenseAgent.IsLicenseKeyValid on
                    ' the stored license key and signature. A void record forces it back to False
                    ' further down.
                    FSmartLicenseInfo.ProductIsActivate = kc.IsLicenseKeyValid(FSmartLicenseInfo.ProductLicenseKey, FSmartLicenseInfo.ProductSignatureID)

                    FSmartLicenseInfo.ProductRegisteredToCompanyName = ACLicenseInfo.Rows(0).Item("CompanyName").ToString
                    FSmartLicenseInfo.ProductRegisteredToCompanyROC = ACLicenseInfo.Rows(0).Item("CompanyRoc").ToString
                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("ActivateDate")) Then
                        FSmartLicenseInfo.ProductActivationDate = Convert.ToDateTime(ACLicenseInfo.Rows(0).Item("ActivateDate"))
                    Else
                        ' A missing activation date becomes a far-past default, so
                        ' FindLicenseByName's latest-activation comparison ranks this license
                        ' last.
                        FSmartLicenseInfo.ProductActivationDate = New Date(1899, 01, 01)
                    End If


                    FSmartLicenseInfo.ProductIsBlock = CBool(ACLicenseInfo.Rows(0).Item("IsBlock").ToString.ToUpper.Equals("Y"))
                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("BlockFromDate")) Then
                        FSmartLicenseInfo.ProductBlockFromDate = Convert.ToDateTime(ACLicenseInfo.Rows(0).Item("BlockFromDate"))
                    Else
                        ' A missing block start becomes a far-future default, so
                        ' FindLicenseByName's check of today against this date stays False.
                        FSmartLicenseInfo.ProductBlockFromDate = New Date(3000, 01, 01)
                    End If
                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("BlockMessage")) Then
                        FSmartLicenseInfo.ProductBlockMessage = ACLicenseInfo.Rows(0).Item("BlockMessage").ToString
                    End If

                    FSmartLicenseInfo.ProductIsVoid = CBool(ACLicenseInfo.Rows(0).Item("IsVoid").ToString.ToUpper.Equals("Y"))
                    If FSmartLicenseInfo.ProductIsVoid Then
                        FSmartLicenseInfo.ProductIsActivate = False
                    End If

                    ' Only two CountryID codes get a country name; any other value leaves
                    ' ProductCountryName unchanged.
                    If ACLicenseInfo.Rows(0).Item("CountryID").ToString.Equals("60") Then
                        FSmartLicenseInfo.ProductCountryName = "Malaysia"
                    ElseIf ACLicenseInfo.Rows(0).Item("CountryID").ToString.Equals("65") Then
                        FSmartLicenseInfo.ProductCountryName = "Singapore"
                    End If

                    FSmartLicenseInfo.ServiceProviderName = ACLicenseInfo.Rows(0).Item("DealerCompany").ToString
                    FSmartLicenseInfo.ServiceProviderContactPerson = ACLicenseInfo.Rows(0).Item("DealerContact").ToString
                    FSmartLicenseInfo.ServiceProviderTelephone = ACLicenseInfo.Rows(0).Item("DealerTelephone").ToString
                    FSmartLicenseInfo.ServiceProviderFax = ACLicenseInfo.Rows(0).Item("DealerFax").ToString
                    FSmartLicenseInfo.ServiceProviderEmail = ACLicenseInfo.Rows(0).Item("DealerEmail").ToString
                    FSmartLicenseInfo.ServiceProviderWebSite = ACLicenseInfo.Rows(0).Item("DealerWebsite").ToString

                    ' License Module Details (Granted/Denied)
                    Dim drH_Array() As DataRow = FLicenseInfo.AcLicenseInfoModuleD.Select(String.Format("AcLicenseModuleHID='{0}'", "DynaMod-Special Module"))
                    ' The special-module flags are only ever set to True. A row whose IsAllow is
                    ' not Y leaves its flag as it was, so a True already on this object stays.
                    For Each drD As DataRow In drH_Array
                        If drD("AcLicenseObjectID").ToString.Equals("Business Intelligence") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_BusinessIntelligence = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Stock Matrix") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_StockMatrix = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Subsidiary Company") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_SubsidiaryCompany = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Serial Number") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_SerialNumber = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Purchase Group Control") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_PurchaseGroupControl = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Purchase Request Control") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_PurchaseRequestControl = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Location Control") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_LocationControl = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Marketplace Hub") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_MarketplaceHub = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Marketplace Shopify") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_MarketplaceShopify = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Marketplace SmartShoppe") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_MarketplaceSmartShoppe = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Marketplace 11Street") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_Marketplace11Street = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Marketplace Lazada") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_MarketplaceLazada = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Shoppe2Go Basic") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_Shoppe2GoBasic = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Shoppe2Go Plus") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_Shoppe2GoPlus = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Shoppe2Go Premium") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_Shoppe2GoPremium = drD("IsAllow").ToString.Equals("Y")
                        End If
                        If drD("AcLicenseObjectID").ToString.Equals("Advance MultiCurrency") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                            FSmartLicenseInfo.DynaMod_SpecialModule_AdvanceMultiCurrency = drD("IsAllow").ToString.Equals("Y")
                        End If

                    Next

                    ACLicenseInfo = Nothing
                Catch ex As Exception
                    ' Any failure while reading header or detail data is shown as a message and
                    ' then swallowed. The match result stays True.
                    MsgBox(ex.ToString)
                End Try
            End If

            ' For DYNAMOD this only matches a row whose ID is exactly that word. The prefixed tier
            ' IDs fall through, so the DYNAMOD loop keeps running.
            If drH("AcLicenseModuleHID").ToString.ToUpper.Equals(strSearchName) AndAlso drH("Active").ToString.ToUpper.Equals("Y") Then

                Validate_License = True
                With FSmartLicenseInfo
                    .AcLicenseModuleHID = drH("AcLicenseModuleHID").ToString
                    .ProductLicenseType = drH("LicenseType").ToString
                    ' On this path the user count comes straight from the row rather than being
                    ' summed across tiers.
                    .ProductLicenseUserCount = Convert.ToInt32(drH("NumberOfUser"))
                    .FileExpiryDate = FLicenseInfo.FileExpiryDate
                End With


                Try
                    Dim ACLicenseInfo As DataTable = FLicenseInfo.AcLicenseInfo
                    FSmartLicenseInfo.ProductSerialKey = ACLicenseInfo.Rows(0).Item("SerialKey").ToString
                    FSmartLicenseInfo.ProductRegKey = ACLicenseInfo.Rows(0).Item("RegKey").ToString
                    FSmartLicenseInfo.ProductSignatureID = ACLicenseInfo.Rows(0).Item("SignatureID").ToString
                    FSmartLicenseInfo.ProductLicenseKey = ACLicenseInfo.Rows(0).Item("LicenseKey").ToString

                    Dim kc As SmartLicenseAgent = New SmartLicenseAgent
                    kc.CreateKc()
                    FSmartLicenseInfo.ProductIsActivate = kc.IsLicenseKeyValid(FSmartLicenseInfo.ProductLicenseKey, FSmartLicenseInfo.ProductSignatureID)

                    FSmartLicenseInfo.ProductRegisteredToCompanyName = ACLicenseInfo.Rows(0).Item("CompanyName").ToString
                    FSmartLicenseInfo.ProductRegisteredToCompanyROC = ACLicenseInfo.Rows(0).Item("CompanyRoc").ToString
                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("ActivateDate")) Then
                        FSmartLicenseInfo.ProductActivationDate = Convert.ToDateTime(ACLicenseInfo.Rows(0).Item("ActivateDate"))
                    Else
                        FSmartLicenseInfo.ProductActivationDate = New Date(1899, 01, 01)
                    End If


                    FSmartLicenseInfo.ProductIsBlock = CBool(ACLicenseInfo.Rows(0).Item("IsBlock").ToString.ToUpper.Equals("Y"))
                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("BlockFromDate")) Then
                        FSmartLicenseInfo.ProductBlockFromDate = Convert.ToDateTime(ACLicenseInfo.Rows(0).Item("BlockFromDate"))
                    Else
                        FSmartLicenseInfo.ProductBlockFromDate = New Date(3000, 01, 01)
                    End If
                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("BlockMessage")) Then
                        FSmartLicenseInfo.ProductBlockMessage = ACLicenseInfo.Rows(0).Item("BlockMessage").ToString
                    End If

                    FSmartLicenseInfo.ProductIsVoid = CBool(ACLicenseInfo.Rows(0).Item("IsVoid").ToString.ToUpper.Equals("Y"))
                    If FSmartLicenseInfo.ProductIsVoid Then
                        FSmartLicenseInfo.ProductIsActivate = False
                    End If

                    If ACLicenseInfo.Rows(0).Item("CountryID").ToString.Equals("60") Then
                        FSmartLicenseInfo.ProductCountryName = "Malaysia"
                    ElseIf ACLicenseInfo.Rows(0).Item("CountryID").ToString.Equals("65") Then
                        FSmartLicenseInfo.ProductCountryName = "Singapore"
                    End If

                    FSmartLicenseInfo.ServiceProviderName = ACLicenseInfo.Rows(0).Item("DealerCompany").ToString
                    FSmartLicenseInfo.ServiceProviderContactPerson = ACLicenseInfo.Rows(0).Item("DealerContact").ToString
                    FSmartLicenseInfo.ServiceProviderTelephone = ACLicenseInfo.Rows(0).Item("DealerTelephone").ToString
                    FSmartLicenseInfo.ServiceProviderFax = ACLicenseInfo.Rows(0).Item("DealerFax").ToString
                    FSmartLicenseInfo.ServiceProviderEmail = ACLicenseInfo.Rows(0).Item("DealerEmail").ToString
                    FSmartLicenseInfo.ServiceProviderWebSite = ACLicenseInfo.Rows(0).Item("DealerWebsite").ToString


                    ' License Module Details (Granted/Denied)
                    Dim drH_Array() As DataRow = FLicenseInfo.AcLicenseInfoModuleD.Select(String.Format("AcLicenseModuleHID='{0}'", strSearchName.Replace("'", "''")))
                    ' The filter doubles any single quote in the name so that DataTable.Select
                    ' reads it as a literal, e.g. O'NE becomes 'O''NE'.
                    For Each drD As DataRow In drH_Array

                        ' For the SmartBiz names, the first allowed detail row's object ID becomes
                        ' the module name and the loop stops.
                        If strSearchName = "SMARTBIZSQL" Or strSearchName = "SMARTBIZSOLUTION" Then
                            If drD("IsAllow").ToString.Equals("Y") Then
                                FSmartLicenseInfo.SmartBizModuleName = drD("AcLicenseObjectID").ToString
                                Exit For
                            End If
                        ElseIf strSearchName = "I-CENTER" Then

                            ' For I-CENTER and the POS-family names, each allowed object sets its
                            ' flag. As above, these flags are only ever set to True.
                            If drD("AcLicenseObjectID").ToString.Equals("Business Intelligence") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                                FSmartLicenseInfo.ICenter_Allow_Business_Intelligence = drD("IsAllow").ToString.Equals("Y")
                            End If

                            If drD("AcLicenseObjectID").ToString.Equals("Promotion Module") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                                FSmartLicenseInfo.ICenter_Allow_Promotion = drD("IsAllow").ToString.Equals("Y")
                            End If

                        ElseIf strSearchName = "I-KIOSK" Or strSearchName = "ONEEZ" Or strSearchName = "ONEFNB" Or strSearchName = "TNP-FULL" Or strSearchName = "TNP-KIOSK" Or strSearchName = "TNP-RETAIL" Or strSearchName = "TOUCHFNB" Or strSearchName = "TOUCHPOS" Then

                            If drD("AcLicenseObjectID").ToString.Equals("POS-CCTV Integration") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                                FSmartLicenseInfo.POS_CCTV_Integration = drD("IsAllow").ToString.Equals("Y")
                            End If

                            If drD("AcLicenseObjectID").ToString.Equals("POS-INCard Integration") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                                FSmartLicenseInfo.POS_INCard_Integration = drD("IsAllow").ToString.Equals("Y")
                            End If

                            If drD("AcLicenseObjectID").ToString.Equals("POS-MIFARE Integration") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                                FSmartLicenseInfo.POS_MIFARE_Integration = drD("IsAllow").ToString.Equals("Y")
                            End If

                            If drD("AcLicenseObjectID").ToString.Equals("POS-MYEGEIS Integration") AndAlso drD("IsAllow").ToString.Equals("Y") Then
                                FSmartLicenseInfo.POS_MYEG_EIS_Integration = drD("IsAllow").ToString.Equals("Y")
                            End If

                        End If
                    Next

                    ACLicenseInfo = Nothing
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try

                ' For names other than DYNAMOD, only the first matching active row is used.
                Exit For
            End If

        Next

        ' This runs whenever the shared object is marked activated, including when this file had
        ' no matching row but an earlier validation set the flag.
        If FSmartLicenseInfo.ProductIsActivate Then
            ' A fresh collection each time, so covers from an earlier check are not mixed in.
            FCoverInfoCollection = New SmartLicenseInfoCollection
            ' Rescans the whole folder, not just the current file.
            Validate_SmartCover_License(COVER_NAME_PREFIX & strSearchName)
            Dim myCover As SmartLicenseInfo
            ' Keeps the cover with the strictly later CoverExpiryDate. A cover without an expiry
            ' date gets the far-past default and loses to any dated one.
            For Each CoverInfo As SmartLicenseInfo In FCoverInfoCollection
                If myCover Is Nothing Then
                    myCover = CoverInfo
                Else
                    If CoverInfo.CoverExpiryDate > myCover.CoverExpiryDate Then
                        myCover = CoverInfo
                    End If
                End If
            Next

            If myCover IsNot Nothing Then
                With FSmartLicenseInfo
                    ' Only the single latest-expiring cover is considered. Its details are copied
                    ' only when it was issued for this product's serial key; otherwise the cover
                    ' fields stay as they were.
                    If .ProductSerialKey = myCover.CoverSerialKey Then
                        .CoverIsSubscribe = myCover.CoverIsSubscribe
                        .CoverIsCoverPlus = myCover.CoverIsCoverPlus
                        .CoverProductSerialKey = myCover.CoverProductSerialKey
                        .CoverSerialKey = myCover.CoverSerialKey
                        .CoverActivationDate = myCover.CoverActivationDate
                        .CoverExpiryDate = myCover.CoverExpiryDate
                        .CoverDaysToExpire = myCover.CoverDaysToExpire
                        .CoverYearVersion = myCover.CoverYearVersion
                    End If
                End With
            End If
        End If

    End Function

    ''' <summary>
    ''' For each license file that is activated, not void and has an active SMART COVER header, adds
    ''' one SmartLicenseInfo to FCoverInfoCollection. The file also needs an allowed Smart Cover
    ''' detail row whose object ID equals strCoverName, ignoring case.
    ''' </summary>
    Private Function Validate_SmartCover_License(ByVal strCoverName As String) As Boolean
        Dim strCompareString As String = strCoverName.ToUpper
        Dim dirinfo As New DirectoryInfo(LICENSE_DIRECTORY)
        Dim filenames() As FileInfo
        filenames = dirinfo.GetFiles(LICENSE_FILE_EXTENTION)

        ' Each file is read into this local variable through the ByRef overload. That leaves
        ' FLicenseInfo untouched, which matters because the calling Validate_License is still
        ' using it.
        Dim licInfo As SerializeLicenseInfo
        For Each file As FileInfo In filenames
            Dim strSerailKey As String = file.Name.Replace(LICENSE_FILE_SUFFIX, String.Empty)
            ' Reset so that a failed read cannot leave the previous file's data in place.
            licInfo = Nothing
            If Not RetrieveLicenseInfo(strSerailKey, file.FullName, licInfo) Then
                ' Same repair path as the main scan, so it can start a nested FindLicenseByName.
                DownloadCorruptLicnesefile(strSerailKey, file.FullName)
                Continue For
            End If

            Dim ACLicenseInfo As DataTable = licInfo.AcLicenseInfo

            ' And evaluates both conditions. A missing IsActivate or IsVoid column, or an empty
            ' table, throws here outside any Try.
            If ACLicenseInfo.Rows(0).Item("IsActivate").ToString.ToUpper.Equals("Y") And Not ACLicenseInfo.Rows(0).Item("IsVoid").ToString.ToUpper.Equals("Y") Then
                For Each drH As DataRow In licInfo.AcLicenseInfoModuleH.Rows()
                    If drH("AcLicenseModuleHID").ToString.ToUpper.Equals("SMART COVER") AndAlso drH("Active").ToString.ToUpper.Equals("Y") Then
                        Try
                            Dim drH_Array() As DataRow = licInfo.AcLicenseInfoModuleD.Select(String.Format("AcLicenseModuleHID='{0}'", "Smart Cover"))
                            For Each drD As DataRow In drH_Array
                                ' Object IDs are upper-cased before being compared with
                                ' strCompareString, which was upper-cased above.
                                If drD("AcLicenseObjectID").ToString.ToUpper.Equals(strCompareString) AndAlso drD("IsAllow").ToString.Equals("Y") Then
                                    Dim coverInfo As SmartLicenseInfo = New SmartLicenseInfo
                                    coverInfo.AcLicenseModuleHID = drH("AcLicenseModuleHID").ToString
                                    coverInfo.ProductSerialKey = ACLicenseInfo.Rows(0).Item("SerialKey").ToString
                                    ' CoverProductSerialKey is the cover file's own serial, while
                                    ' CoverSerialKey below is the product serial it covers.
                                    ' Validate_License matches the latter against
                                    ' ProductSerialKey.
                                    coverInfo.CoverProductSerialKey = ACLicenseInfo.Rows(0).Item("SerialKey").ToString
                                    coverInfo.ProductIsActivate = ACLicenseInfo.Rows(0).Item("IsActivate").ToString.ToUpper.Equals("Y")
                                    ' Every record reaching this point passed the IsActivate check
                                    ' above, so CoverIsSubscribe is True for each entry added.
                                    coverInfo.CoverIsSubscribe = coverInfo.ProductIsActivate

                                    coverInfo.CoverSerialKey = ACLicenseInfo.Rows(0).Item("CoverForSerialKey").ToString
                                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("ActivateDate")) Then
                                        coverInfo.ProductActivationDate = Convert.ToDateTime(ACLicenseInfo.Rows(0).Item("ActivateDate"))
                                    Else
                                        coverInfo.ProductActivationDate = New Date(1899, 01, 01)
                                    End If
                                    coverInfo.CoverActivationDate = coverInfo.ProductActivationDate

                                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("CoverExpiryDate")) Then
                                        coverInfo.CoverExpiryDate = Convert.ToDateTime(ACLicenseInfo.Rows(0).Item("CoverExpiryDate"))
                                    Else
                                        coverInfo.CoverExpiryDate = New Date(1899, 01, 01)
                                    End If
                                    If Not IsDBNull(ACLicenseInfo.Rows(0).Item("CoverVersion")) Then
                                        coverInfo.CoverYearVersion = Convert.ToInt32(ACLicenseInfo.Rows(0).Item("CoverVersion"))
                                    Else
                                        coverInfo.CoverYearVersion = 1899
                                    End If
                                    ' Whole days from today to expiry. An expiry ten days ahead
                                    ' gives 10, one three days past gives -3, and the missing-date
                                    ' default gives a large negative number.
                                    coverInfo.CoverDaysToExpire = DateDiff(DateInterval.Day, Now.Date, coverInfo.CoverExpiryDate)

                                    ' A file without an IsCoverPlus column counts as not Cover
                                    ' Plus instead of raising an exception.
                                    If ACLicenseInfo.Columns.Contains("IsCoverPlus") Then
                                        coverInfo.CoverIsCoverPlus = ACLicenseInfo.Rows(0).Item("IsCoverPlus").ToString.ToUpper.Equals("Y")
                                    Else
                                        coverInfo.CoverIsCoverPlus = False
                                    End If

                                    FCoverInfoCollection.Add(coverInfo)
                                    ' Leaves the detail loop after the first match, so each file
                                    ' contributes at most one cover.
                                    GoTo lbl_NxtFile
                                End If
                            Next

                        Catch ex As Exception
                            MsgBox(ex.ToString)

                        End Try
lbl_NxtFile:
                        ' Reached after a match or after the detail loop ends. Either way, only
                        ' the first active SMART COVER header in the file is examined.
                        Exit For 'Get "SMART COVER" Item

                    End If
                Next
            End If
            ACLicenseInfo = Nothing

        Next

    End Function

    ''' <summary>
    ''' Decrypts a file with its serial key, decompresses it and deserializes the XML into
    ''' FLicenseInfo, which is replaced only on success. If decryption yields Nothing it returns
    ''' False with no message; if decompression or parsing throws it returns False and shows a
    ''' message box. An exception from DecryptFile itself comes before the Try and reaches the
    ''' caller.
    ''' </summary>
    Private Function RetrieveLicenseInfo(ByVal strSerialKey As String, ByVal strFullFileName As String) As Boolean
        Dim ReadFromFileOK As Boolean = False
        Dim DecryptedBytes As Byte()
        Dim FileCrypto As EldeNixFileCrypto = New EldeNixFileCrypto

        DecryptedBytes = FileCrypto.DecryptFile(strFullFileName, strSerialKey)
        Try
            If Not DecryptedBytes Is Nothing Then
                Dim DecompressText As String = SmartLib.Decompress(DecryptedBytes)
                FLicenseInfo = GenericXmlSerializer.DeserializeObject(Of SerializeLicenseInfo)(DecompressText)
                ReadFromFileOK = True

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            ReadFromFileOK = False
        End Try
        Return ReadFromFileOK
    End Function

    ''' <summary>
    ''' Same steps as the overload above, but the result goes to the ByRef licInfo, so the caller's
    ''' current FLicenseInfo is preserved.
    ''' </summary>
    Private Function RetrieveLicenseInfo(ByVal strSerialKey As String, ByVal strFullFileName As String, ByRef licInfo As SerializeLicenseInfo) As Boolean
        Dim ReadFromFileOK As Boolean = False
        Dim DecryptedBytes As Byte()
        Dim FileCrypto As EldeNixFileCrypto = New EldeNixFileCrypto

        DecryptedBytes = FileCrypto.DecryptFile(strFullFileName, strSerialKey)
        Try
            If Not DecryptedBytes Is Nothing Then
                Dim DecompressText As String = SmartLib.Decompress(DecryptedBytes)
                licInfo = GenericXmlSerializer.DeserializeObject(Of SerializeLicenseInfo)(DecompressText)
                ReadFromFileOK = True

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            ReadFromFileOK = False
        End Try
        Return ReadFromFileOK
    End Function

    ''' <summary>
    ''' Public variant of the first overload. It also fills FLicenseInfo, but it reports
    ''' decompression or parsing failures only through its False result, with no message box.
    ''' </summary>
    Public Function ReadLicenseFile(ByVal strSerialKey As String, ByVal strFullFileName As String) As Boolean
        Dim ReadFromFileOK As Boolean = False
        Dim DecryptedBytes As Byte()
        Dim FileCrypto As EldeNixFileCrypto = New EldeNixFileCrypto

        DecryptedBytes = FileCrypto.DecryptFile(strFullFileName, strSerialKey)
        Try
            If Not DecryptedBytes Is Nothing Then
                Dim DecompressText As String = SmartLib.Decompress(DecryptedBytes)
                FLicenseInfo = GenericXmlSerializer.DeserializeObject(Of SerializeLicenseInfo)(DecompressText)
                Return True
            End If
        Catch ex As Exception
            ReadFromFileOK = False
        End Try
        Return ReadFromFileOK
    End Function

    ''' <summary>
    ''' Runs on the thread started by FindLicenseByName and reads FSmartLicenseInfo when it
    ''' executes. It passes the registration key, company name and ROC, product serial and cover
    ''' serial to SmartLicenseAgent.UpdateActiveUserInfo.
    ''' </summary>
    Sub UpdateActiveUserInfoThreading()
        Dim agent As SmartLicenseAgent = New SmartLicenseAgent
        agent.UpdateActiveUserInfo(FSmartLicenseInfo.ProductRegKey, FSmartLicenseInfo.ProductRegisteredToCompanyName, FSmartLicenseInfo.ProductRegisteredToCompanyROC, FSmartLicenseInfo.ProductSerialKey, FSmartLicenseInfo.CoverProductSerialKey)
    End Sub

    ''' <summary>
    ''' Tries to restore an unreadable license file from the license server, then tells the user
    ''' whether that worked. On success it reruns FindLicenseByName for the product held in
    ''' FSmartLicenseInfo. That happens while the caller's own scan loop is still in progress, and
    ''' the rerun replaces FSmartLicenseInfo.
    ''' </summary>
    Private Sub DownloadCorruptLicnesefile(ByVal strSerialKey As String, ByVal LicenseFileName As String)
        Dim agent As SmartLicenseAgent = New SmartLicenseAgent
        Dim bolRetrieveFile As Boolean = False
        Dim bolLoginSuccess As Boolean = False
        Try
            ' The socket client is a shared instance, set up with the license server endpoint
            ' before login. The login must succeed before the agent is asked for the file.
            SLRConnectionLib.SmartIMSSocket.Instance.InitSocketInstance(String.Format("{0}:{1}/bin", "http://license-server.example", "8000"))
            bolLoginSuccess = SLRConnectionLib.SmartIMSSocket.Instance.LoginWithEncryptPassword("LICENSE", "ENCRYPTED_PASSWORD_PLACEHOLDER", "SmartLicense")

            If bolLoginSuccess Then
                ' The file is requested by serial key. Any exception during setup, login or
                ' retrieval counts as a failed repair.
                If agent.RetrieveLicenseFile(strSerialKey) Then
                    bolRetrieveFile = True
                Else
                    bolRetrieveFile = False
                End If

            End If
        Catch
            bolRetrieveFile = False
        End Try

        If bolRetrieveFile Then
            If MsgBox("Corrupted License File Found - " & strSerialKey & vbNewLine & vbNewLine & "System Auto Repaired the File." & vbNewLine & vbNewLine & "Click OK to Retry", MsgBoxStyle.Exclamation, "Checking License File") = MsgBoxResult.Ok Then
                ' The retry uses ProductName, which FindLicenseByName set before its loop.
                FindLicenseByName(FSmartLicenseInfo.ProductName)
            End If
        Else
            ' On failure the file is left as it is, and the calling scan skips it and continues.
            MsgBox("Corrupted License File Found - " & strSerialKey & vbNewLine & vbNewLine & "System Failed to Repair the File" & vbNewLine & vbNewLine & "Try Logout and Login again the System", MsgBoxStyle.OkOnly, "Checking License File")
        End If
    End Sub

End Class
