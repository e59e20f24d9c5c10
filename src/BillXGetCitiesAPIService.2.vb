' Fetches the city list. DoAPIRequest posts an empty JSON body with the bearer token to
' galsaroGetCities directly under _baseApiUrl and deserializes the reply into
' BillX_POST_ApiGetCities_Result. Unlike the merchant-scoped services, the URL has no merchant
' segment and the constructor takes no merchant ID.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class BillXGetCitiesAPIService
    Inherits BearerAPIBaseService

    Public Sub New(ApiUrl As String, BearerToken As String)
        MyBase.New(ApiUrl, BearerToken)
    End Sub

    Public Function DoAPIRequest() As BillX_POST_ApiGetCities_Result
        Dim result As BillX_POST_ApiGetCities_Result = JsonConvert.DeserializeObject(Of BillX_POST_ApiGetCities_Result)(GetCities())

        Return result
    End Function

    Private Function GetCities() As String
        Using client As New WebClient With {.BaseAddress = _baseApiUrl}

            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim action As String = "galsaroGetCities"
            Dim body As String = String.Empty
            client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            client.AddBearerTokenAuthentication(Me._bearerToken)
            ' UploadString without a method argument sends a POST, and a non-success status throws
            ' a WebException, which is not caught here.
            Dim result As String = client.UploadString(action, body)

            Return result
        End Using
    End Function
End Class

Public Class BillX_POST_ApiGetCities_Result
    Property success As Integer
    <Newtonsoft.Json.JsonProperty("error")>
    Property _error As Object
    Property data As CityData()

    Class CityData
        Property zone_id As Integer
        Property city As String
    End Class
End Class
