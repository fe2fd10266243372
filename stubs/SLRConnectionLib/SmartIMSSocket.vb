' Stand-in for the vendor's connection library and its licence server, which cannot be had here.
' Like every licence-server stand-in it refuses: the login answers False and every request
' Nothing. Each refusal writes one line to standard error naming what was asked, with its values.
' It opens no connection.
Public Class SmartIMSSocket
    Private Shared FInstance As SmartIMSSocket = New SmartIMSSocket
    Private FServerUrl As String

    Public Shared ReadOnly Property Instance() As SmartIMSSocket
        Get
            Return FInstance
        End Get
    End Property

    Public Sub InitSocketInstance(ByVal strServerUrl As String)
        FServerUrl = strServerUrl
    End Sub

    Public Function LoginWithEncryptPassword(ByVal strUserName As String, ByVal strPassword As String, ByVal strApplication As String) As Boolean
        Refuse("LoginWithEncryptPassword", strUserName, strPassword, strApplication)
        Return False
    End Function

    Public Function SendRequest(ByVal strCommand As String, ByVal ParamArray values() As String) As Byte()
        Refuse(strCommand, values)
        Return Nothing
    End Function

    Private Sub Refuse(ByVal strRequest As String, ByVal ParamArray values() As String)
        Console.Error.WriteLine("SmartIMSSocket refused {0} ({1}): {2}", strRequest, FServerUrl, String.Join(", ", values))
    End Sub
End Class
