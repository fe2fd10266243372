''' <summary>
''' Plays the host program: FindLicense &lt;module&gt; looks up that module's licence and prints it.
''' </summary>
Module Program
    ''' <summary>
    ''' The exit code tells the caller the outcome: 0 when a licence is found, 1 when none is found,
    ''' and 2 for a wrong argument count.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        ' Exactly one argument, the module name, is accepted; any other count prints the usage
        ' line and returns 2, so it cannot be mistaken for "not found".
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: FindLicense <module>")
            Return 2
        End If
        Dim manager As SmartLicenseManager = New SmartLicenseManager
        ' found only decides the exit code; the details below are printed whether or not a licence
        ' was found.
        Dim found As Boolean = manager.FindLicenseByName(args(0))
        Console.WriteLine("Licence found: {0}", found)
        With manager.SmartLicInfo
            Console.WriteLine("Product: {0}", .ProductName)
            Console.WriteLine("Serial key: {0}", .ProductSerialKey)
            Console.WriteLine("Company: {0} ({1})", .ProductRegisteredToCompanyName, .ProductRegisteredToCompanyROC)
            Console.WriteLine("Country: {0}", .ProductCountryName)
            Console.WriteLine("Licence type: {0}, users: {1}", .ProductLicenseType, .ProductLicenseUserCount)
            Console.WriteLine("Activated: {0}, void: {1}, blocked: {2}", .ProductIsActivate, .ProductIsVoid, .ProductIsBlock)
            Console.WriteLine("Block message: {0}", .ProductBlockMessage)
            Console.WriteLine("Dealer: {0}, {1}, {2}", .ServiceProviderName, .ServiceProviderTelephone, .ServiceProviderEmail)
            ' The block notice shows 10 s later on this thread's Windows Forms message loop.
            If .ProductIsBlock Then
                ' Pumping messages for 12 s leaves about 2 s after the delayed notice appears, so
                ' it shows before Main returns; Sleep(50) keeps the loop from spinning the
                ' processor.
                Dim untilTime As Date = Now.AddSeconds(12)
                Do While Now < untilTime
                    Application.DoEvents()
                    Threading.Thread.Sleep(50)
                Loop
            End If
        End With
        Return If(found, 0, 1)
    End Function
End Module
