' Fetches the category list for one merchant. GetCategories posts an empty JSON request under a
' merchant-specific base address using the inherited token, and DoAPIRequest turns the response
' text into a result object.
Imports Newtonsoft.Json
Imports System.Net

Public Class BillXGetCategoriesAPIService
    Inherits BillXBearerAPIBaseService


    Public Sub New(ApiUrl As String, BearerToken As String, MerchantID As String)
        MyBase.New(ApiUrl, BearerToken, MerchantID)
    End Sub

    Public Function DoAPIRequest() As BillX_POST_ApiGetCategories_Result
        Dim jsonResult = GetCategories()

        Return JsonConvert.DeserializeObject(Of BillX_POST_ApiGetCategories_Result)(jsonResult)
    End Function

    Private Function GetCategories() As String
        ' The trailing slash keeps the merchant ID as a path segment. A base of "api/" and
        ' merchant 42 give "api/42/galsaroGetCategories".
        Using weService = New Net.WebClient With {
            .BaseAddress = String.Format("{0}{1}/", _baseApiUrl, _merchantID)
        }

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim relativeApiUrl As String = "galsaroGetCategories"
            weService.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json")

            weService.AddBearerTokenAuthentication(_bearerToken)

            ' An empty body still makes UploadString issue a POST. HTTP and network errors come
            ' out of this call as exceptions and are not caught here.
            Return weService.UploadString(relativeApiUrl, String.Empty)
        End Using

    End Function
End Class
