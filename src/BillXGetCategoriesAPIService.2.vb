' Fetches one merchant's category list. DoAPIRequest calls GetCategories, which posts an empty
' JSON body with the bearer token to galsaroGetCategories under the merchant path, and it
' deserializes the reply into BillX_POST_ApiGetCategories_Result. Nothing is caught here, so a
' failed HTTP call or malformed JSON reaches the caller as an exception.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class BillXGetCategoriesAPIService
    Inherits BillXBearerAPIBaseService

    Public Sub New(ApiUrl As String, BearerToken As String, MerchantID As String)
        MyBase.New(ApiUrl, BearerToken, MerchantID)
    End Sub

    Public Function DoAPIRequest() As BillX_POST_ApiGetCategories_Result
        Dim result As BillX_POST_ApiGetCategories_Result = JsonConvert.DeserializeObject(Of BillX_POST_ApiGetCategories_Result)(GetCategories())

        Return result
    End Function

    Private Function GetCategories() As String
        ' The merchant ID becomes a path segment ending in "/", so the action resolves under it.
        ' Base "api/" and merchant "12" give "api/12/galsaroGetCategories", but only if
        ' _baseApiUrl ends with "/".
        Using client As New WebClient With {.BaseAddress = _baseApiUrl & String.Format("{0}/", _merchantID)}

            ' Must run before UploadString so the request uses TLS 1.2, and the setting applies to
            ' the whole process.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim action As String = "galsaroGetCategories"
            Dim body As String = String.Empty
            client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            client.AddBearerTokenAuthentication(Me._bearerToken)
            Dim result As String = client.UploadString(action, body)

            Return result
        End Using
    End Function
End Class

Public Class BillX_POST_ApiGetCategories_Result
    Property success As Integer
    <Newtonsoft.Json.JsonProperty("error")>
    Property _error As Object
    ''' <summary>
    ''' The array is flat, but each entry carries parent_id, which links it to its parent category.
    ''' </summary>
    Property data As CategoryData()

    Class CategoryData
        Property category_id As Integer
        Property parent_id As Integer
        Property name As String
    End Class
End Class
