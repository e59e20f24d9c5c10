' Wraps a store's calls to the shop's open API behind one object. The constructor reads the
' store's saved access token from the database into the store object. Each public method then
' builds a request parameter object, creating it first where the caller does not pass one. It
' hands that object to a request class together with a host address, the store and a fresh debug
' record. The token and app key are read from the store at call time, so a token assigned to the
' store later is used by every call after it.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text

Namespace TikTokV2
''' <summary>
''' TikTok Full Documentation: https://partner.tiktokshop.com/docv2/page/6489fcae94ec510297d9d8fd
''' </summary>
Public Class SmartTikTokManagerV2
    ''' <summary>
    ''' The store's service ID is appended directly to this prefix by GetAuthorizationURL, so it
    ''' must end just before the ID value.
    ''' </summary>
    Private Const BaseAuthorizationURL As String = "https://services.tiktokshop.com/open/authorize?service_id="
    Private Const BaseServiceURL As String = "https://auth.tiktok-shops.com"
    Private Const BaseAPIURL As String = "https://open-api.tiktokglobalshop.com"

    Private FMyStore As SmartTikTokStoreV2

    Public Property MyStore As SmartTikTokStoreV2
        Get
            Return FMyStore
        End Get
        Set(value As SmartTikTokStoreV2)
            FMyStore = value
        End Set
    End Property

    Public Property ServiceURL As String
    Public Property BaseUrl As String
    ''' <summary>
    ''' Replaced with a new instance at the start of every call, so after a call it describes only
    ''' the most recently started request.
    ''' </summary>
    Public Property RequestDebugInfo As TikTok_RequestDebugInfo

    Private myConnection As SqlConnection

    Public Sub New(paramTikTokStore As SmartTikTokStoreV2, paramConnection As SqlConnection)
        ' Sets the protocol for the whole process through ServicePointManager, not just for this
        ' manager's requests.
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        myConnection = paramConnection

        ServiceURL = BaseServiceURL
        BaseUrl = BaseAPIURL

        ' Must be assigned before the next line, which reads the store through the MyStore
        ' property.
        FMyStore = paramTikTokStore

        ' If no matching row exists, the store's token becomes an empty string rather than
        ' Nothing.
        MyStore.TikTokAccessToken = DoGetAccessToken(MyStore.AcTikTokStoreID, MyStore.AcCompanyID, myConnection)
    End Sub

    ''' <summary>
    ''' Looks up the token by both store ID and company ID; TOP(1) limits the result to at most one
    ''' row.
    ''' </summary>
    Private Function DoGetAccessToken(ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramConnection As SqlConnection) As String
        Dim result As String = String.Empty
        Dim myDataTable As New DataTable

        Using myDataAdapter As New SqlDataAdapter("SELECT TOP(1) TikTokAccessToken FROM AcTikTokStore WHERE AcTikTokStoreID = @AcTikTokStoreID AND AcCompanyID = @AcCompanyID", paramConnection)
            myDataAdapter.SelectCommand.Parameters.AddWithValue("AcTikTokStoreID", paramStoreID)
            myDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
            ' Fill opens the connection itself if it is closed and closes it again afterwards, so
            ' the caller's connection may be passed in either state.
            myDataAdapter.Fill(myDataTable)

            ' Lets the Windows Forms message loop process pending events once the query has
            ' returned.
            Application.DoEvents()
        End Using
        For Each myDataRow As DataRow In myDataTable.Rows
            ' A database NULL converts to an empty string here, the same as having no row.
            result = myDataRow.Item("TikTokAccessToken").ToString
        Next

        Return result
    End Function

    Public Function GetAuthorizationURL() As String
        ' Example: a service ID of 123 gives the authorization prefix followed by 123.
        Return $"{BaseAuthorizationURL}{MyStore.TikTokServiceID}"
    End Function

    ''' <summary>
    ''' Token exchange and refresh go to the auth host held in ServiceURL; every other call uses
    ''' BaseUrl.
    ''' </summary>
    Public Function GetAccessToken(paramAccessTokenRequest As POCO.GetAccessToken_RequestParam) As POCO.GetAccessToken_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim myRequest As New Request.GetAccessTokenRequest(ServiceURL, MyStore, RequestDebugInfo)
        Return myRequest.DoRequest(paramAccessTokenRequest)
    End Function

    Public Function DoRefreshToken(paramRefreshTokenRequest As POCO.DoRefreshToken_RequestParam) As POCO.DoRefreshToken_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim myRequest As New Request.DoRefreshTokenRequest(ServiceURL, MyStore, RequestDebugInfo)
        Return myRequest.DoRequest(paramRefreshTokenRequest)
    End Function

    Public Function GetAuthorizedShop(paramGetAuthorizedShopRequest As POCO.GetAuthorizedShop_RequestParam) As POCO.GetAuthorizedShop_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim myRequest As New Request.GetAuthorizedShopRequest(BaseUrl, MyStore, RequestDebugInfo)
        Return myRequest.DoRequest(paramGetAuthorizedShopRequest)
    End Function

    ''' <summary>
    ''' Sends the product ID and SKU list as a request body object rather than a query parameter
    ''' set.
    ''' </summary>
    Public Function Product_SyncQuantity(product_id As String,
                                 skus() As POCO.Product_SyncQuantity_RequestBody.skusList) As POCO.Product_SyncQuantity_Response
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim myRequestParam As New POCO.Product_SyncQuantity_RequestBody With {
            .product_id = product_id, .skus = skus
        }
        Dim myRequest As New Request.UpdateProductStockRequest(BaseUrl, MyStore, RequestDebugInfo)
        Return myRequest.DoRequest(myRequestParam)
    End Function

    ''' <summary>
    ''' Page number and next-page token are both passed on unchanged, and request errors are
    ''' appended to sbError.
    ''' </summary>
    Public Function GetProductList(paramPageNum As Integer, paramPageSize As Integer, paramNextPageToken As String, sbError As StringBuilder) As POCO.GetProductList_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo

        Dim myRequestParam As New POCO.GetProductList_RequestParam()
        myRequestParam.access_token = MyStore.TikTokAccessToken
        myRequestParam.app_key = MyStore.TikTokAppKey
        myRequestParam.page_number = paramPageNum
        myRequestParam.page_size = paramPageSize
        myRequestParam.next_page_token = paramNextPageToken

        Dim myRequest As New Request.GetProductListRequest(BaseUrl, MyStore, RequestDebugInfo)
        Return myRequest.DoRequest(myRequestParam, sbError)
    End Function

    ''' <summary>
    ''' Omit the page token for the first page and pass back the token returned in the previous
    ''' response to continue. The creation-time bounds are passed through unchanged.
    ''' </summary>
    Public Function GetOrderList(paramPageSize As Integer, paramCreateTimeFrom As Long, paramCreateTimeTo As Long,
                                 sbError As StringBuilder, Optional paramNext_page_token As String = Nothing) As POCO.GetOrderList_ResponseParam
        RequestDebugInfo = New TikTok_RequestDebugInfo
        Dim myRequestParam As New POCO.GetOrderList_RequestParam()
        myRequestParam.access_token = MyStore.TikTokAccessToken
        myRequestParam.app_key = MyStore.TikTokAppKey
        myRequestParam.page_size = paramPageSize
        myRequestParam.next_page_token = paramNext_page_token
        myRequestParam.create_time_from = paramCreateTimeFrom
        myRequestParam.create_time_to = paramCreateTimeTo

        Dim myRequest As New Request.GetOrderListRequest(BaseUrl, MyStore, RequestDebugInfo)
        Return myRequest.DoRequest(myRequestParam, sbError)
    End Function

    ''' <summary>
    ''' Unlike the list calls, this request also carries the store's shop cipher.
    ''' </summary>
    Public Async Function GetProductDetailAsync(paramProductID As Long, sbError As StringBuilder) As Task(Of POCO.GetProductDetail_ResponseParam)
        RequestDebugInfo = New TikTok_RequestDebugInfo

        Dim myRequestParam As New POCO.GetProductDetail_RequestParam
        myRequestParam.access_token = MyStore.TikTokAccessToken
        myRequestParam.app_key = MyStore.TikTokAppKey
        myRequestParam.product_id = paramProductID
        myRequestParam.shop_cipher = MyStore.TikTokShopCipher

        Dim myRequest As New Request.GetProductDetailRequest(BaseUrl, MyStore, RequestDebugInfo)
        Return Await myRequest.DoRequestAsync(myRequestParam, sbError)
    End Function

    ''' <summary>
    ''' Several order IDs can be requested in one call through the ID list.
    ''' </summary>
    Public Async Function GetOrderDetailAsync(paramOrderID As List(Of String), sbError As StringBuilder) As Task(Of POCO.GetOrderDetail_ResponseParam)
        RequestDebugInfo = New TikTok_RequestDebugInfo

        Dim myRequestParam As New POCO.GetOrderDetail_RequestParam
        myRequestParam.access_token = MyStore.TikTokAccessToken
        myRequestParam.app_key = MyStore.TikTokAppKey
        myRequestParam.order_id_list = paramOrderID

        Dim myRequest As New Request.GetOrderDetailRequest(BaseUrl, MyStore, RequestDebugInfo)
        Return Await myRequest.DoRequestAsync(myRequestParam, sbError)
    End Function

End Class

''' <summary>
''' Debug record for one request's URL and its last request and response JSON. A new one is handed
''' to each request object.
''' </summary>
Public Class TikTok_RequestDebugInfo
    Public Property RequestUrl As String
    Public Property LastRequestJson As String
    Public Property LastResponseJson As String
End Class
End Namespace
