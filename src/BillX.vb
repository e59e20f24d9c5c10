' Wraps a remote HTTP API whose calls are each carried out by a service object that is built fresh
' for every request and whose DoAPIRequest result is handed back unchanged. BillXAPIManager stores
' the base URL, bearer token and merchant ID and passes them into those service objects.
' Authentication calls need only the URL. Upload and lookup calls read the stored token (and, for
' most of them, the merchant ID), so they need the three-argument constructor. Every constructor
' chains down to the private one, so TLS 1.2 is selected before any request. The classes in the
' region at the end map request payloads and JSON responses, and three helper classes each hold
' one lazily created shared instance.
Imports System.Net

Public Class BillXAPIManager
    ''' <summary>
    ''' Token and merchant ID stay Nothing when the manager is built with the URL-only constructor,
    ''' and the upload and lookup calls then pass Nothing to their service objects.
    ''' </summary>
    Private _BearerToken As String
    Private _ApiUrl As String
    Private _MerchantID As String

    ''' <summary>
    ''' Private and reachable only through Me.New chaining. The assignment is process-wide on
    ''' ServicePointManager, and it replaces the enabled protocol set with TLS 1.2 alone instead of
    ''' adding to it.
    ''' </summary>
    Private Sub New()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub
    Public Sub New(ApiUrl As String)
        Me.New()
        _ApiUrl = ApiUrl
    End Sub
    ''' <summary>
    ''' Chains through the URL constructor so that both the URL and the TLS setting are in place
    ''' before the credentials are stored.
    ''' </summary>
    Public Sub New(ApiUrl As String, BearerToken As String, MerchantID As String)
        Me.New(ApiUrl)
        _BearerToken = BearerToken
        _MerchantID = MerchantID
    End Sub
    ''' <summary>
    ''' Sends username and password to the authentication service and returns its result as is. A
    ''' WebException is rethrown to the caller, and other exception types pass through untouched.
    ''' </summary>
    Public Function GetAPIAuthentication(username As String, password As String) As BillX_POST_ApiAuthentication_Result
        Dim reqAuth As New BillXAuthenticationAPIService(_ApiUrl, username, password)
        Dim resultReq As BillX_POST_ApiAuthentication_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest()
        Catch ex As WebException
            Throw ex
        End Try
        Return resultReq
    End Function

    ''' <summary>
    ''' Same flow as the username/password overload, but the service object is built from a single
    ''' API key.
    ''' </summary>
    Public Function GetAPIAuthentication(paramAPIKey As String) As BillX_POST_ApiAuthentication_Result
        Dim reqAuth As New BillXAuthenticationAPIService(_ApiUrl, paramAPIKey)
        Dim resultReq As BillX_POST_ApiAuthentication_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest()
        Catch ex As WebException
            Throw ex
        End Try
        Return resultReq
    End Function

    ''' <summary>
    ''' Reduces the key-based authentication to its token string. If DoAPIRequest returns Nothing,
    ''' the result is String.Empty.
    ''' </summary>
    Public Function GetAccessToken(paramAPIKey As String) As String
        Dim AccessToken As String = String.Empty
        Dim reqAuth As New BillXAuthenticationAPIService(_ApiUrl, paramAPIKey)
        Dim resultReq As BillX_POST_ApiAuthentication_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest()
            If resultReq IsNot Nothing Then
                ' If the response deserialized with data as Nothing, this member access raises a
                ' NullReferenceException, which the WebException handler does not catch.
                AccessToken = resultReq.data.access_token
            End If
        Catch ex As WebException
            Throw ex
        End Try
        Return AccessToken
    End Function


    ''' <summary>
    ''' paramMyJsonResult is passed ByRef straight into DoAPIRequest, so whatever the service
    ''' assigns to it reaches the caller's variable even though the method also returns a typed
    ''' result.
    ''' </summary>
    Public Function UploadProduct(bodyRequest As BillX_POST_ApiUploadProduct_Request, ByRef paramMyJsonResult As String) As BillX_POST_Upload_Result
        Dim reqAuth As New BillXUploadProductAPIService(_ApiUrl, _BearerToken, _MerchantID)
        Dim resultReq As BillX_POST_Upload_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest(bodyRequest, paramMyJsonResult)
        Catch ex As WebException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
        Return resultReq
    End Function
    ''' <summary>
    ''' Same pattern as UploadProduct, with a price-only payload that shares
    ''' BillX_POST_Upload_Result as its return type.
    ''' </summary>
    Public Function UploadProductPrice(bodyRequest As BillX_POST_ApiUploadProductPrice_Request, ByRef paramMyJsonResult As String) As BillX_POST_Upload_Result
        Dim reqAuth As New BillXUploadProductPriceAPIService(_ApiUrl, _BearerToken, _MerchantID)
        Dim resultReq As BillX_POST_Upload_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest(bodyRequest, paramMyJsonResult)
        Catch ex As WebException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
        Return resultReq
    End Function
    ''' <summary>
    ''' Same pattern as UploadProduct for outlet records. The service receives the stored token and
    ''' merchant ID.
    ''' </summary>
    Public Function UploadOutlet(bodyRequest As BillX_POST_ApiUploadOutlet_Request, ByRef paramMyJsonResult As String) As BillX_POST_Upload_Result
        Dim reqAuth As New BillXUploadOutletAPIService(_ApiUrl, _BearerToken, _MerchantID)
        Dim resultReq As BillX_POST_Upload_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest(bodyRequest, paramMyJsonResult)
        Catch ex As WebException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
        Return resultReq
    End Function

    ''' <summary>
    ''' The only lookup call that passes the merchant ID along with the token.
    ''' </summary>
    Public Function GetCategories() As BillX_POST_ApiGetCategories_Result
        Dim reqAuth As New BillXGetCategoriesAPIService(_ApiUrl, _BearerToken, _MerchantID)
        Dim resultReq As BillX_POST_ApiGetCategories_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest()
        Catch ex As WebException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
        Return resultReq
    End Function
    ''' <summary>
    ''' Unlike GetCategories, the states and cities services are built from the URL and token alone.
    ''' </summary>
    Public Function GetStates() As BillX_POST_ApiGetStates_Result
        Dim reqAuth As New BillXGetStatesAPIService(_ApiUrl, _BearerToken)
        Dim resultReq As BillX_POST_ApiGetStates_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest()
        Catch ex As WebException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
        Return resultReq
    End Function
    Public Function GetCities() As BillX_POST_ApiGetCities_Result
        Dim reqAuth As New BillXGetCitiesAPIService(_ApiUrl, _BearerToken)
        Dim resultReq As BillX_POST_ApiGetCities_Result = Nothing
        Try
            resultReq = reqAuth.DoAPIRequest()
        Catch ex As WebException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
        Return resultReq
    End Function

End Class
''' <summary>
''' Holds nothing but its shared instance, so GetInstance hands every caller the same empty object.
''' </summary>
Public Class BillXCategoryHelper

    ' Static variable to hold the singleton instance
    Private Shared _instance As BillXCategoryHelper

    Public Shared Function GetInstance() As BillXCategoryHelper
        ' Check if the instance has already been created
        If _instance Is Nothing Then
            ' If not, create a new instance and assign it to the _instance variable
            _instance = New BillXCategoryHelper()
        End If

        ' Return the singleton instance
        Return _instance
    End Function

End Class
Public Class BillXStatesHelper

    ' Static variable to hold the singleton instance
    Private Shared _instance As BillXStatesHelper

    Public Shared Function GetInstance() As BillXStatesHelper
        ' Check if the instance has already been created
        If _instance Is Nothing Then
            ' If not, create a new instance and assign it to the _instance variable
            _instance = New BillXStatesHelper()
        End If

        ' Return the singleton instance
        Return _instance
    End Function

End Class
Public Class BillXCitiesHelper

    ' Static variable to hold the singleton instance
    Private Shared _instance As BillXCitiesHelper

    Public Shared Function GetInstance() As BillXCitiesHelper
        ' Check if the instance has already been created
        If _instance Is Nothing Then
            ' If not, create a new instance and assign it to the _instance variable
            _instance = New BillXCitiesHelper()
        End If

        ' Return the singleton instance
        Return _instance
    End Function

End Class

#Region " Result Classes "

''' <summary>
''' Deserialization target for both authentication overloads and for GetAccessToken.
''' </summary>
Public Class BillX_POST_ApiAuthentication_Result
    Public Class TokenData
        Public Property access_token As String
        Public Property expires_in As Integer
        Public Property token_type As String
    End Class
    Public Property success As Integer
    ''' <summary>
    ''' JsonProperty binds the JSON key "error" to _error, and typing it as Object lets any JSON
    ''' shape deserialize into it.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("error")>
    Public Property _error As Object
    Public Property data As TokenData
End Class

''' <summary>
''' Category list response. data is an array of flat records linked through parent_id.
''' </summary>
Public Class BillX_POST_ApiGetCategories_Result

    Public Class CategoryData
        Public Property category_id As Integer
        Public Property parent_id As Integer
        Public Property name As String
    End Class
    Public Property success As Integer
    <Newtonsoft.Json.JsonProperty("error")>
    Public Property _error As Object
    Public Property data As CategoryData()
End Class

Public Class BillX_POST_ApiGetCities_Result

    ''' <summary>
    ''' Each city record carries a zone_id, the same field name used by StateData.
    ''' </summary>
    Public Class CityData
        Public Property zone_id As Integer
        Public Property city As String
    End Class
    Public Property success As Integer
    <Newtonsoft.Json.JsonProperty("error")>
    Public Property _error As Object
    Public Property data As CityData()
End Class

''' <summary>
''' States response. Each entry pairs country_id and zone_id with a name and code.
''' </summary>
Public Class BillX_POST_ApiGetStates_Result

    Public Class StateData
        Public Property country_id As Integer
        Public Property zone_id As Integer
        Public Property name As String
        Public Property code As String
    End Class
    Public Property success As Integer
    <Newtonsoft.Json.JsonProperty("error")>
    Public Property _error As Object
    Public Property data As StateData()
End Class

Public Class BillX_POST_ApiUploadOutlet_Request

    Public Property AcLocationID As String
    Public Property AcLocationDesc As String
    ''' <summary>
    ''' Defaults to "01" unless the caller assigns a value, so an outlet sent without one still
    ''' carries a terminal ID.
    ''' </summary>
    Public Property TerminalID As String = "01"
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property Postcode As String
    Public Property City As String
    Public Property ZoneID As String
    Public Property IsActive As String
    Public Property MobileNo As String
    ''' <summary>
    ''' Defaults to "N", so an outlet is sent as non-default unless the caller sets otherwise.
    ''' </summary>
    Public Property IsDefault As String = "N"


End Class

''' <summary>
''' Every field is a String, including the five price tiers, so callers format the numbers before
''' assignment.
''' </summary>
Public Class BillX_POST_ApiUploadProductPrice_Request

    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property StockPrice1 As String
    Public Property StockPrice2 As String
    Public Property StockPrice3 As String
    Public Property StockPrice4 As String
    Public Property StockPrice5 As String
    ''' <summary>
    ''' The stock's open-price flag ("Y"/"N") as the stock row holds it.
    ''' </summary>
    Public Property IsOpenPrice As String

End Class

''' <summary>
''' Product upload payload. It repeats the five price tiers of the price-only request and adds
''' description, classification and barcode fields.
''' </summary>
Public Class BillX_POST_ApiUploadProduct_Request

    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property AcStockUOMDescription As String
    Public Property StockDescription1 As String
    Public Property StockPrice1 As String
    Public Property StockPrice2 As String
    Public Property StockPrice3 As String
    Public Property StockPrice4 As String
    Public Property StockPrice5 As String

    Public Property AcStockCategoryID As String
    Public Property AcStockColorID As String
    Public Property AcStockSizeID As String
    Public Property StockIsActive As String
    Public Property StockArticleNo As String
    ''' <summary>
    ''' Initialized to an empty list so callers can Add barcodes without creating the list first.
    ''' With none added, it serializes as an empty JSON array.
    ''' </summary>
    Public Property Barcode As List(Of String) = New List(Of String)
    Public Property AcStockBrandID As String
    Public Property StockNotes As String
    Public Property CategoryID As String

End Class

''' <summary>
''' Shared result for all three upload calls. Here error and data are arrays, unlike the single
''' Object error in the lookup results, so the response must supply arrays or null for them to bind.
''' </summary>
Public Class BillX_POST_Upload_Result

    Public Property success As Integer
    <Newtonsoft.Json.JsonProperty("error")>
    Public Property _error As Object()
    Public Property data As Object()

End Class

#End Region
