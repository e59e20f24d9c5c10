' Base for Xilnex API request classes: it keeps the store's credentials and base URL, puts JSON
' and auth headers on a WebClient, and converts objects to and from JSON. Both JSON helpers share
' settings that drop nulls and skip unknown fields.
Imports System.Net
Imports Newtonsoft.Json
Namespace Xilnex.Request
Public Class XilnexRequestBase
    Public Property _StoreInfo As SmartXilnexStore
    Public Property _BaseUrl As String = "https://api.xilnex.com"
    Public Sub New(xilexStore As SmartXilnexStore)
        _StoreInfo = xilexStore
    End Sub
    ''' <summary>
    ''' Headers.Set replaces existing values, so repeat calls don't duplicate headers. _StoreInfo
    ''' must be set first, since appid and token come from it.
    ''' </summary>
    Protected Function SetDefaultHeader(paramWebClient As System.Net.WebClient) As System.Net.WebClient

        paramWebClient.Headers.Set("Accept", "application/json")
        paramWebClient.Headers.Set("Content-Type", "application/json")
        paramWebClient.Headers.Set("appid", _StoreInfo.XilnexAppId)
        paramWebClient.Headers.Set("token", _StoreInfo.XilnexToken)
        paramWebClient.Headers.Set("auth", "5")
        Return paramWebClient
    End Function

    Protected Function DoJsonSerialize(jsonObject As Object) As String
        Dim setting = GetJsonSerializerSetting()
        Return JsonConvert.SerializeObject(jsonObject, setting)

    End Function

    Protected Function DoJsonDeserialize(Of T)(jsonString As String) As T
        Dim setting = GetJsonSerializerSetting()
        Return JsonConvert.DeserializeObject(Of T)(jsonString, setting)
    End Function
    ''' <summary>
    ''' Builds fresh settings on each call.
    ''' </summary>
    Private Function GetJsonSerializerSetting() As JsonSerializerSettings
        Dim mRes As New JsonSerializerSettings
        mRes.NullValueHandling = NullValueHandling.Ignore
        mRes.MissingMemberHandling = MissingMemberHandling.Ignore
        Return mRes
    End Function
End Class
End Namespace
