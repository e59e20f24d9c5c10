Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Turns the report containers (SerializeReportDataset, SerializeStiReportFormat) into XML text
''' for the schedule tables, and back.
''' </summary>
Public NotInheritable Class GenericXmlSerializer

    Public Shared Function SerializeObject(Of T)(ByVal paramObject As T) As String
        Dim mySerializer As New XmlSerializer(GetType(T))
        Using myWriter As New StringWriter
            mySerializer.Serialize(myWriter, paramObject)
            Return myWriter.ToString
        End Using
    End Function

    Public Shared Function DeserializeObject(Of T)(ByVal paramXml As String) As T
        Dim mySerializer As New XmlSerializer(GetType(T))
        Using myReader As New StringReader(paramXml)
            Return CType(mySerializer.Deserialize(myReader), T)
        End Using
    End Function

End Class
