' Fetches the state list. GetStates posts an empty JSON request carrying the inherited bearer
' token, and DoAPIRequest deserializes the returned text directly into the states result.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class BillXGetStatesAPIService
    Inherits BearerAPIBaseService

    Public Sub New(ApiUrl As String, BearerToken As String)
        MyBase.New(ApiUrl, BearerToken)
    End Sub

    Public Function DoAPIRequest() As BillX_POST_ApiGetStates_Result
        Dim result As BillX_POST_ApiGetStates_Result = JsonConvert.DeserializeObject(Of BillX_POST_ApiGetStates_Result)(GetStates())

        Return result
    End Function

    Private Function GetStates() As String
        ' The action is resolved against the plain base URL with no merchant segment, so "api/"
        ' gives "api/galsaroGetStates".
        Using client As New WebClient With {.BaseAddress = _baseApiUrl}

            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim action As String = "galsaroGetStates"
            Dim body As String = String.Empty
            client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            client.AddBearerTokenAuthentication(Me._bearerToken)
            ' Any HTTP or network failure is raised from here to the caller, because neither
            ' method catches exceptions.
            Dim result As String = client.UploadString(action, body)

            Return result
        End Using
    End Function
End Class
