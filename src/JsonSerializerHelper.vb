Imports Newtonsoft.Json

''' <summary>
''' JSON text of an object, with Newtonsoft's default settings, so the same object always gives
''' the same text (used as dictionary key and as MD5 input).
''' </summary>
Public NotInheritable Class JsonSerializerHelper
    Public Shared Function SerializeJson(ByVal paramObject As Object) As String
        Return JsonConvert.SerializeObject(paramObject)
    End Function
End Class
