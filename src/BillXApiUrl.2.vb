''' <summary>
''' Holds the same gateway base and endpoint paths as ApiUrl, but under BILLX_ names. It has no
''' stock upload path and adds state and city lookup paths. Each path has no leading slash.
''' </summary>
Module BillXApiUrl
    Public Const BILLX_BASE_API_URL As String = "https://qa-dc.billing-api.example/gateway/api/rest/"
    Public Const BILLX_AUTHENTICATION_REQUEST_URL As String = "oauth2/token/client_credentials"
    Public Const BILLX_UPLOAD_PRODUCT_REQUEST_URL As String = "galsaroUploadProduct"
    Public Const BILLX_UPLOAD_PRODUCT_PRICE_REQUEST_URL As String = "galsaroUploadPrice"
    Public Const BILLX_UPLOAD_OUTLET_REQUEST_URL As String = "galsaroUploadOutlet"
    Public Const BILLX_GET_CATEGORIES_REQUEST_URL As String = "galsaroGetCategories"
    Public Const BILLX_GET_STATES_REQUEST_URL As String = "galsaroGetStates"
    Public Const BILLX_GET_CITIES_REQUEST_URL As String = "galsaroGetCities"

End Module
