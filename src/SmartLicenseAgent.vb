''' <summary>
''' Checks licence keys for SmartLicenseManager and passes its requests to the licence server.
''' </summary>
Public Class SmartLicenseAgent
    ' The public half of the licence issuer's RSA key. A valid licence key is the issuer's
    ' signature of the licence's SignatureID.
    Private Const ISSUER_PUBLIC_KEY As String = "<RSAKeyValue><Modulus>shvZ+MBuA14jIT/n1uZsyKfP4GthFKmmdpgvNcsbnvZbJRNHFk9kWfz6Vw+za+BzoFL+D59a5TmB6NWIOIqhiMeHuucwmAp5xbEWLICi3kEapG5O42T4B01gytLAwsupT3mVS14Do8LxcTN3KCUkS/7kPsDcH0BAXKV8++WRtpRTVbYi+Z2QvZyy4ifORV9ZdAGeKSCzBmyikaqUq+KDHD/stwPxkuyobnYtleTORseAVZtoAi5btvZVciueRg0+Lnbu5BZlx95NorYx4H4bzF/xANgB8CAWB6DxjvBiDyCNrsltSRqEd8Oh7ZmkFnKTTY2gAKBIXz0r1P/Ee//NBw==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
    Private FKc As RSACryptoServiceProvider

    Public Sub CreateKc()
        FKc = New RSACryptoServiceProvider
        FKc.FromXmlString(ISSUER_PUBLIC_KEY)
    End Sub

    ''' <summary>
    ''' True only when strLicenseKey (Base64) is the issuer's SHA-256 RSA signature of the UTF-8
    ''' bytes of strSignatureID. Anything else, a key that is not Base64 included, gives False.
    ''' </summary>
    Public Function IsLicenseKeyValid(ByVal strLicenseKey As String, ByVal strSignatureID As String) As Boolean
        Try
            Return FKc.VerifyData(Encoding.UTF8.GetBytes(strSignatureID), "SHA256", Convert.FromBase64String(strLicenseKey))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub UpdateActiveUserInfo(ByVal strRegKey As String, ByVal strCompanyName As String, ByVal strCompanyROC As String, ByVal strSerialKey As String, ByVal strCoverSerialKey As String)
        SLRConnectionLib.SmartIMSSocket.Instance.SendRequest("UpdateActiveUserInfo", strRegKey, strCompanyName, strCompanyROC, strSerialKey, strCoverSerialKey)
    End Sub

    ''' <summary>
    ''' Downloads the licence file of strSerialKey into the licence folder. False when the server
    ''' sends none.
    ''' </summary>
    Public Function RetrieveLicenseFile(ByVal strSerialKey As String) As Boolean
        Dim fileBytes As Byte() = SLRConnectionLib.SmartIMSSocket.Instance.SendRequest("RetrieveLicenseFile", strSerialKey)
        If fileBytes Is Nothing Then
            Return False
        End If
        File.WriteAllBytes(Path.Combine(SmartLicenseManager.LICENSE_DIRECTORY, strSerialKey & SmartLicenseManager.LICENSE_FILE_SUFFIX), fileBytes)
        Return True
    End Function

    ''' <summary>
    ''' Shows the notice of a blocked licence, with the service provider to contact.
    ''' </summary>
    Public Sub RegisterLicense(ByVal manager As SmartLicenseManager)
        With manager.SmartLicInfo
            MsgBox(.ProductBlockMessage & vbNewLine & vbNewLine & "Please contact your service provider:" & vbNewLine & .ServiceProviderName & vbNewLine & "Tel: " & .ServiceProviderTelephone & vbNewLine & "Email: " & .ServiceProviderEmail, MsgBoxStyle.Exclamation, .ProductName)
        End With
    End Sub
End Class
