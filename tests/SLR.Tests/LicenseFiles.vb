''' <summary>
''' Writes licence files as the licence issuer does, and runs a job while closing the messages it
''' shows.
''' </summary>
Module LicenseFiles
    ' FindLicenseByName falls back to this folder; on Linux it is one folder of that literal name
    ' inside the working folder.
    Public Const LicenseFolder As String = "C:\EldeNix\SmartLicense"

    Public Sub UseFreshWorkingFolder()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, LicenseFolder))
        Directory.SetCurrentDirectory(folder)
    End Sub

    ' A licence from Malaysia, marked activated and not blocked, with a made-up licence key and no
    ' modules.
    Public Function NewLicense(ByVal serialKey As String) As SerializeLicenseInfo
        Dim license As SerializeLicenseInfo = New SerializeLicenseInfo With {.FileExpiryDate = New Date(2030, 1, 1)}
        license.AcLicenseInfo = NewTable("AcLicenseInfo", "SerialKey RegKey SignatureID LicenseKey CompanyName CompanyRoc ActivateDate IsActivate IsBlock BlockFromDate BlockMessage IsVoid CountryID DealerCompany DealerContact DealerTelephone DealerFax DealerEmail DealerWebsite CoverForSerialKey CoverExpiryDate CoverVersion")
        license.AcLicenseInfo.Rows.Add(serialKey, "REG-" & serialKey, "SIG-" & serialKey, Convert.ToBase64String(New Byte(255) {}), "Acme Sdn Bhd", "123456-A", "2026-01-15", "Y", "N", Nothing, Nothing, "N", "60", "Dealer Co", "Ali", "03-1234", "03-5678", "dealer@example.com", "www.dealer.example")
        license.AcLicenseInfoModuleH = NewTable("AcLicenseInfoModuleH", "AcLicenseModuleHID Active LicenseType NumberOfUser")
        license.AcLicenseInfoModuleD = NewTable("AcLicenseInfoModuleD", "AcLicenseModuleHID AcLicenseObjectID IsAllow")
        Return license
    End Function

    Private Function NewTable(ByVal tableName As String, ByVal columnNames As String) As DataTable
        Dim table As DataTable = New DataTable(tableName)
        For Each columnName As String In columnNames.Split(" "c)
            table.Columns.Add(columnName)
        Next
        Return table
    End Function

    ' Serializes, compresses and encrypts the licence with its own serial key, into the file of
    ' fileSerialKey (by default that serial key).
    Public Sub WriteLicense(ByVal license As SerializeLicenseInfo, Optional ByVal fileSerialKey As String = Nothing)
        Dim serialKey As String = license.AcLicenseInfo.Rows(0)("SerialKey").ToString
        Dim xml As StringWriter = New StringWriter
        Call New XmlSerializer(GetType(SerializeLicenseInfo)).Serialize(xml, license)
        Dim zipped As MemoryStream = New MemoryStream
        Using zip As GZipStream = New GZipStream(zipped, CompressionMode.Compress)
            Dim xmlBytes As Byte() = Encoding.UTF8.GetBytes(xml.ToString)
            zip.Write(xmlBytes, 0, xmlBytes.Length)
        End Using
        Dim plainBytes As Byte() = zipped.ToArray()
        Dim salt(15) As Byte
        Call New Random().NextBytes(salt)
        Using derive As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(serialKey, salt, 1000), cipher As Aes = Aes.Create()
            cipher.Key = derive.GetBytes(32)
            cipher.IV = derive.GetBytes(16)
            Dim cipherBytes As Byte() = cipher.CreateEncryptor().TransformFinalBlock(plainBytes, 0, plainBytes.Length)
            File.WriteAllBytes(Path.Combine(LicenseFolder, If(fileSerialKey, serialKey) & SmartLicenseManager.LICENSE_FILE_SUFFIX), salt.Concat(cipherBytes).ToArray())
        End Using
    End Sub

    ' Runs job, then pumps Windows Forms messages for the given seconds. Every form that opens
    ' meanwhile is closed; their captions are returned.
    Public Function CaptionsShownWhile(ByVal job As Action, Optional ByVal seconds As Double = 0) As List(Of String)
        Dim captions As List(Of String) = New List(Of String)
        Dim closer As Timer = New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        captions.Add(form.Text)
                                        form.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            job()
            Dim untilTime As Date = Now.AddSeconds(seconds)
            Do While Now < untilTime
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
        Finally
            closer.Dispose()
        End Try
        Return captions
    End Function
End Module
