''' <summary>
''' The licences or covers found in one scan of the licence folder.
''' </summary>
Public Class SmartLicenseInfoCollection
    Inherits List(Of SmartLicenseInfo)
End Class
