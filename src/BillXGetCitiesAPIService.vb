' Fetches the city list by posting an empty JSON request with the stored bearer token, then
' deserializing the reply into the cities result type.
Imports Newtonsoft.Json
Imports System.Net

Public Class BillXGetCitiesAPIService
    Inherits BearerAPIBaseService
    Public Sub New(ApiUrl As String, BearerToken As String)
        MyBase.New(ApiUrl, BearerToken)
    End Sub

    Public Function DoAPIRequest() As BillX_POST_ApiGetCities_Result
        Dim jsonResult = GetCities()

        Return JsonConvert.DeserializeObject(Of BillX_POST_ApiGetCities_Result)(jsonResult)
    End Function

    Private Function GetCities() As String
        ' No merchant segment is added here, so a base of "api/" resolves the action to
        ' "api/galsaroGetCities".
        Using weService = New Net.WebClient With {
            .BaseAddress = _baseApiUrl
        }

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim relativeApiUrl As String = "galsaroGetCities"
            weService.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json")

            weService.AddBearerTokenAuthentication(_bearerToken)

            Return weService.UploadString(relativeApiUrl, String.Empty)
        End Using

    End Function

End Class
