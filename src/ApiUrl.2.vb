''' <summary>
''' Holds the gateway base address and relative endpoint paths. The paths have no leading slash and
''' the base ends with one, so they can be joined directly.
''' </summary>
Module ApiUrl
    Public Const BASE_API_URL As String = "https://qa-dc.billing-api.example/gateway/api/rest/"
    Public Const AUTHENTICATION_REQUEST_URL As String = "oauth2/token/client_credentials"
    Public Const UPLOAD_PRODUCT_REQUEST_URL As String = "galsaroUploadProduct"
    Public Const UPLOAD_PRODUCT_PRICE_REQUEST_URL As String = "galsaroUploadPrice"
    Public Const UPLOAD_PRODUCT_QUANTITY_REQUEST_URL As String = "galsaroUploadStock"
    Public Const UPLOAD_OUTLET_REQUEST_URL As String = "galsaroUploadOutlet"
    Public Const GET_CATEGORIES_REQUEST_URL As String = "galsaroGetCategories"


End Module
