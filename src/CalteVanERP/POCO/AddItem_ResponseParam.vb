' Maps the add-item reply; its response object carries status and item_id beside the fields
' BaseResponsePOCO declares.
Namespace CalteVanERP.POCO
Public Class AddItem_ResponseParam
    Inherits BaseResponsePOCO
    ''' <summary>
    ''' Deserialized via NullResponseDeserializerJsonConverter, not default binding.
    ''' </summary>
    <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of RequestResponse)))>
    Public Property response As RequestResponse
#Disable Warning IDE1006 ' Naming Styles
    Public Class RequestResponse
#Enable Warning IDE1006 ' Naming Styles
        Public Property status As String
        Public Property item_id As Integer
    End Class
End Class
End Namespace
