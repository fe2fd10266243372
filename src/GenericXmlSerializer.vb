''' <summary>
''' Turns an XML string back into an object of type T, using an XmlSerializer built for T.
''' </summary>
Public Class GenericXmlSerializer
    Public Shared Function DeserializeObject(Of T)(ByVal strXml As String) As T
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))
        Using reader As StringReader = New StringReader(strXml)
            Return CType(serializer.Deserialize(reader), T)
        End Using
    End Function
End Class
