' Entry point for TikTok Shop operations. The constructor forces TLS 1.2, sets the token and API
' hosts and loads the store's saved access token from SQL Server. Each public method then builds a
' parameter object, creates the matching request class with a fresh debug record and returns its
' parsed response. Token calls go to ServiceURL, while shop, product and order calls go to
' BaseUrl. MyStore is passed by reference to every request object, so the loaded token and the app
' key reach them.
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web
Imports System.Net
Imports ValbeRo.TikTok.POCO

Namespace TikTok
Public Class SmartTikTokManager

    ''' <summary>
    ''' Authorization page prefix; GetAuthorizationURL appends the store's service ID as-is, with no
    ''' URL encoding.
    ''' </summary>
    Private Const BaseAuthorizationURL As String = "https://services.tiktokshop.com/open/authorize?service_id="
    ''' <summary>
    ''' Host for the access-token and refresh-token calls, copied into ServiceURL.
    ''' </summary>
    Private Const BaseServiceURL As String = "https://auth.tiktok-shops.com"
    ''' <summary>
    ''' Host for the shop, product and order calls, copied into BaseUrl.
    ''' </summary>
    Private Const BaseAPIURL As String = "https://open-api.tiktokglobalshop.com"

    Public Property MyStore As SmartTikTokStore
    Public Property ServiceURL As String
    Public Property BaseUrl As String
    ''' <summary>
    ''' Replaced at the start of each public call, so it describes only the most recent request.
    ''' </summary>
    Public Property RequestDebugInfo As TikTok_RequestDebugInfo

    Dim myConnection As SqlClient.SqlConnection

    Public Sub New(paramTikTokStore As SmartTikTokStore, paramConnection As SqlClient.SqlConnection)
        ' setting connection  
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        myConnection = paramConnection
        ' TikTok & SmartStore data set
        ServiceURL = BaseServiceURL
        BaseUrl = BaseAPIURL
        MyStore = paramTikTokStore
        ' The token is read before any API call; MyStore must not be Nothing here, and a store
        ' with no saved row gets an empty token.
        MyStore.TikTokAccessToken = DoGetAccessToken(MyStore.AcTikTokStoreID, MyStore.AcCompanyID, myConnection)
    End Sub

    Private Function DoGetAccessToken(paramStoreID As String, paramCompanyID As String, paramConnection As SqlClient.SqlConnection) As String
        Dim Result As String = String.Empty

        Dim dtTable = New DataTable
        ' TOP(1) returns at most one row, matched on both store ID and company ID.
        Using SqlDA As New SqlClient.SqlDataAdapter("SELECT TOP(1) TikTokAccessToken FROM AcTikTokStore WHERE AcTikTokStoreID = @AcTikTokStoreID AND AcCompanyID = @AcCompanyID", paramConnection)
            SqlDA.SelectCommand.Parameters.AddWithValue("AcTikTokStoreID", paramStoreID)
            SqlDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
            SqlDA.Fill(dtTable)
            ' Application.DoEvents lets pending Windows Forms messages run after the query.
            Application.DoEvents()
        End Using

        ' Loops over zero or one row: with no match Result stays String.Empty, and a NULL column
        ' becomes an empty string through DBNull.ToString.
        For Each dr As DataRow In dtTable.Rows
            Result = dr.Item("TikTokAccessToken").ToString()
        Next

        Return Result
    End Function

    Public Function GetAuthorizationURL() As String
        Dim Result As String = $"{BaseAuthorizationURL}{MyStore.TikTokServiceID}"
        Return Result
    End Function

    Public Function GetAccessToken(paramAccessTokenRequest As POCO.GetAccessToken_RequestParam) As POCO.GetAccessToken_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        ' Token requests use ServiceURL, the auth host, rather than BaseUrl.
        Dim reqAccessToken As New Request.GetAccessTokenRequest(ServiceURL, MyStore, RequestDebugInfo)
        Dim Result = reqAccessToken.DoRequest(paramAccessTokenRequest)
        Return Result
    End Function

    Public Function DoRefreshToken(paramRefreshTokenRequest As DoRefreshToken_RequestParam) As DoRefreshToken_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim reqRefreshToken As New Request.DoRefreshTokenRequest(ServiceURL, MyStore, RequestDebugInfo)
        Dim Result = reqRefreshToken.DoRequest(paramRefreshTokenRequest)
        Return Result
    End Function

    ''' <summary>
    ''' Unlike the product and order methods, this one takes credentials from the caller, whose
    ''' parameter must already hold app_key and access_token because the request reads them
    ''' directly.
    ''' </summary>
    Public Function GetAuthorizedShop(paramGetAuthorizedShopRequest As POCO.GetAuthorizedShop_RequestParam) As GetAuthorizedShop_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim reqGetAuthorizedShop As New Request.GetAuthorizedShopRequest(BaseUrl, MyStore, RequestDebugInfo)
        Dim Result = reqGetAuthorizedShop.DoRequest(paramGetAuthorizedShopRequest)
        Return Result
    End Function

    Public Function Product_SyncQuantity(product_id As String, skus As Product_SyncQuantity_RequestBody.skusList()) As Product_SyncQuantity_Response
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim newRequestBody As New Product_SyncQuantity_RequestBody

        newRequestBody.product_id = product_id
        newRequestBody.skus = skus

        Dim reqUpdateStock As New Request.UpdateProductStockRequest(BaseUrl, MyStore, RequestDebugInfo)

        Dim Result = reqUpdateStock.DoRequest(newRequestBody)
        Return Result
    End Function

    Public Function GetProductList(paramPageNum As Integer, paramPageSize As Integer) As POCO.GetProductList_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim newRequestBody As New POCO.GetProductList_RequestParam

        ' Credentials come from MyStore, so the token loaded in the constructor is used unless
        ' MyStore.TikTokAccessToken has since been replaced.
        newRequestBody.access_token = MyStore.TikTokAccessToken
        newRequestBody.app_key = MyStore.TikTokAppKey
        newRequestBody.page_number = paramPageNum
        newRequestBody.page_size = paramPageSize

        Dim reqGetProdList As New Request.GetProductListRequest(BaseUrl, MyStore, RequestDebugInfo)
        Dim Result = reqGetProdList.DoRequest(newRequestBody)
        Return Result
    End Function

    Public Function GetProductDetail(paramProductID As Long) As POCO.GetProductDetail_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim newRequestBody As New POCO.GetProductDetail_RequestParam

        newRequestBody.access_token = MyStore.TikTokAccessToken
        newRequestBody.app_key = MyStore.TikTokAppKey
        newRequestBody.product_id = paramProductID

        Dim reqGetProdDetail As New Request.GetProductDetailRequest(BaseUrl, MyStore, RequestDebugInfo)
        Dim Result = reqGetProdDetail.DoRequest(newRequestBody)
        Return Result
    End Function

    ''' <summary>
    ''' paramCursor defaults to Nothing, leaving the cursor unset; the time bounds are copied
    ''' unchanged into the body.
    ''' </summary>
    Public Function GetOrderList(paramPageSize As Integer, paramCreateTimeFrom As Long, paramCreateTimeTo As Long, Optional paramCursor As String = Nothing) As POCO.GetOrderList_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim newRequestBody As New POCO.GetOrderList_RequestParam

        newRequestBody.access_token = MyStore.TikTokAccessToken
        newRequestBody.app_key = MyStore.TikTokAppKey

        newRequestBody.page_size = paramPageSize
        newRequestBody.cursor = paramCursor
        newRequestBody.create_time_from = paramCreateTimeFrom
        newRequestBody.create_time_to = paramCreateTimeTo

        Dim reqGetOrderList As New Request.GetOrderListRequest(BaseUrl, MyStore, RequestDebugInfo)
        Dim Result = reqGetOrderList.DoRequest(newRequestBody)
        Return Result
    End Function

    Public Function GetOrderDetail(paramOrderID As List(Of String)) As POCO.GetOrderDetail_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim newRequestBody As New POCO.GetOrderDetail_RequestParam

        newRequestBody.access_token = MyStore.TikTokAccessToken
        newRequestBody.app_key = MyStore.TikTokAppKey
        ' The list is assigned by reference, so later changes by the caller show in the body.
        newRequestBody.order_id_list = paramOrderID

        Dim reqGetOrderDetail As New Request.GetOrderDetailRequest(BaseUrl, MyStore, RequestDebugInfo)
        Dim Result = reqGetOrderDetail.DoRequest(newRequestBody)
        Return Result
    End Function
End Class

''' <summary>
''' Filled in by the request classes with the last URL called, the serialized request parameters,
''' and the raw reply or, on failure, the exception message.
''' </summary>
Public Class TikTok_RequestDebugInfo
    Public Property RequestUrl As String
    Public Property LastRequestJson As String

    Public Property LastResponseJson As String

End Class
End Namespace
