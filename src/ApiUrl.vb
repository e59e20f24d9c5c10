''' <summary>
''' Constants for a REST service: a base address ending in a slash, a client-credentials token path,
''' and relative paths for uploading products, prices, stock and outlets and for fetching
''' categories.
''' </summary>
Module ApiUrl


    Public Const BASE_API_URL As String = "https://qa.partner-host.example/api/rest/"
    Public Const AUTHENTICATION_REQUEST_URL As String = "oauth2/token/client_credentials"
    Public Const UPLOAD_PRODUCT_REQUEST_URL As String = "galsaroUploadProduct"
    Public Const UPLOAD_PRODUCT_PRICE_REQUEST_URL As String = "galsaroUploadPrice"
    Public Const UPLOAD_PRODUCT_QUANTITY_REQUEST_URL As String = "galsaroUploadStock"
    Public Const UPLOAD_OUTLET_REQUEST_URL As String = "galsaroUploadOutlet"
    Public Const GET_CATEGORIES_REQUEST_URL As String = "galsaroGetCategories"
End Module
