''' <summary>
''' The content of a licence file, as XmlSerializer reads it.
''' </summary>
Public Class SerializeLicenseInfo
    Public Property FileExpiryDate As Date
    Public Property AcLicenseInfo As DataTable
    Public Property AcLicenseInfoModuleH As DataTable
    Public Property AcLicenseInfoModuleD As DataTable
End Class
