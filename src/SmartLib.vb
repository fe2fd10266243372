''' <summary>
''' Decompress wraps the bytes in a MemoryStream, inflates them through GZipStream and reads the
''' whole stream as UTF-8 text.
''' </summary>
Public Class SmartLib
    ''' <summary>
    ''' GZip-compressed bytes back to UTF-8 text.
    ''' </summary>
    Public Shared Function Decompress(ByVal bytes As Byte()) As String
        Using zip As GZipStream = New GZipStream(New MemoryStream(bytes), CompressionMode.Decompress)
            Using reader As StreamReader = New StreamReader(zip, Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class
