' Front end for the ERP web API. A manager is built from a store record and a SQL connection,
' reads that store's access token from the database once, and then serves each call by creating
' the matching request object with the shared base URL and token. Every call first puts a fresh
' debug record in RequestDebugInfo and hands it to the request. The async readers cut ID lists
' into batches and pass them to RunThrottledAsync, which limits how many requests run at once,
' keeps results in batch order and gives each request its own debug record.
Option Explicit On
Imports System.Net
Imports System.Windows.Forms
Imports System.Web
Imports ValbeRo.CalteVanERP.Request
Imports Newtonsoft.Json

Namespace CalteVanERP
    Public Class SmartCalteVanERPManager

#Region "Constructor"

        'Constant
        Private Const BaseAPIURL As String = "https://opensgapi.caltevan.co/api/v1"

        Private _BaseUrl As String
        Private _AccessToken As String
        ''' <summary>
        ''' This is replaced at the start of every call. A reference taken before a call keeps the
        ''' previous call's data and does not see the new one.
        ''' </summary>
        Private _RequestDebugInfo As CalteVanERP_RequestDebugInfo

        'Property
        Public Property BaseUrl As String
            Set(value As String)
                _BaseUrl = value
            End Set
            Get
                Return _BaseUrl
            End Get
        End Property
        ''' <summary>
        ''' Requests copy the token when they are created, so a change here affects later calls,
        ''' including batches of a running async read that have not started yet.
        ''' </summary>
        Public Property AccessToken As String
            Set(value As String)
                _AccessToken = value
            End Set
            Get
                Return _AccessToken
            End Get
        End Property
        Public Property RequestDebugInfo As CalteVanERP_RequestDebugInfo
            Set(value As CalteVanERP_RequestDebugInfo)
                _RequestDebugInfo = value
            End Set
            Get
                Return _RequestDebugInfo
            End Get
        End Property


        ''' <summary>
        ''' This is used only during construction to look up the access token; the manager does not
        ''' query the database afterwards.
        ''' </summary>
        Private myConnection As SqlClient.SqlConnection

        'Default Constructor
        Public Sub New(paramCalteVanERPStore As SmartCalteVanERPStore, paramConnection As SqlClient.SqlConnection)
            ' SecurityProtocol is a process-wide setting, so this affects every
            ' ServicePointManager-based connection in the application. It is assigned before the
            ' token lookup and any API call.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            myConnection = paramConnection
            ' Request classes append paths such as "/orders" straight onto BaseUrl, so the
            ' constant is used as the prefix with no separator added.
            Me.BaseUrl = BaseAPIURL
            ' The token is read once here. When no row matches, DoGetAccessToken returns
            ' String.Empty and that value is what the requests receive.
            Me.AccessToken = DoGetAccessToken(paramCalteVanERPStore.AcCalteVanERPStoreID, paramCalteVanERPStore.AcCompanyID, Me.myConnection)
        End Sub

#End Region

#Region "Request Method"

        ''' <summary>
        ''' Runs a parameterized SELECT TOP(1) for the store and company pair. SqlDataAdapter.Fill
        ''' opens a closed connection itself and leaves it in the state it found it.
        ''' </summary>
        Private Function DoGetAccessToken(ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramConnection As SqlClient.SqlConnection) As String
            Dim resultToken As String = String.Empty
            Dim aTable As New DataTable
            Using aDataAdapter As New SqlClient.SqlDataAdapter("SELECT TOP(1) AccessToken FROM AcCalteVanERPStore " &
                                                           "WHERE AcCalteVanERPStoreID = @AcCalteVanERPStoreID AND AcCompanyID = @AcCompanyID", paramConnection)
                aDataAdapter.SelectCommand.Parameters.AddWithValue("AcCalteVanERPStoreID", paramStoreID)
                aDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
                aDataAdapter.Fill(aTable)
                ' Application.DoEvents lets the Windows Forms message queue run after the query,
                ' on whatever thread is building the manager.
                Application.DoEvents()
            End Using
            ' TOP(1) gives at most one row, so the loop takes that row's token or leaves the
            ' default. A NULL column becomes an empty string through DBNull.ToString.
            For Each row As DataRow In aTable.Rows
                resultToken = row("AccessToken").ToString()
            Next
            Return resultToken
        End Function

        Public Function GetAccessToken(paramAccessTokenRequest As POCO.GetAccessToken_RequestParam) As POCO.GetAccessToken_ResponseParam
            ' Each wrapper replaces RequestDebugInfo with a new record before creating its request
            ' and passes the current BaseUrl and AccessToken, so property changes take effect on
            ' the next call.
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim request As New GetAccessTokenRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim results = request.DoRequest(paramAccessTokenRequest)
            Return results
        End Function

        Public Function GetItemByID(itemId As Integer) As POCO.GetItemByID_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim request As New GetItemByIDRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim results = request.DoRequest(itemId)
            Return results
        End Function

        Public Function GetItemList(pageNumber As Integer, limitItemPerResponse As Integer,
                                    Optional itemName As String = "", Optional iSKU As String = "",
                                    Optional is_kit As String = "", Optional update_date_from As String = "",
                                    Optional update_date_to As String = "") As POCO.GetItemList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            ' Unlike the other list calls, page and limit travel inside the request object here,
            ' and unset filters arrive as the empty-string defaults.
            Dim param As New POCO.GetItemList_RequestParam() With {
                .isku = iSKU, .item_name = itemName,
                .limit = limitItemPerResponse, .page = pageNumber, .is_kit = is_kit,
                .update_date_from = update_date_from, .update_date_to = update_date_to
            }

            Dim request As New GetItemListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim results = request.DoRequest(param)
            Return results
        End Function

        Public Function UpdateItem(itemId As Integer, updateItemParam As POCO.UpdateItem_RequestParam) As POCO.UpdateItem_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim request As New UpdateItemRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim results = request.DoRequest(itemId, updateItemParam)
            Return results
        End Function


        Public Function AddItem(AddItemParam As POCO.AddItem_RequestParam) As POCO.AddItem_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objAddItemRequest As New AddItemRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim results = objAddItemRequest.DoRequest(AddItemParam)
            Return results
        End Function

        Public Function GetWarehouseList(pageNumber As Integer, limitItemPerResponse As Integer) As POCO.GetWarehouseList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequestObj As New GetWarehouseListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim results = objRequestObj.DoRequest(pageNumber, limitItemPerResponse)
            Return results
        End Function

        Public Function AddStockAdjustment(addStockAdjustmentParam As POCO.AddStockAdjustment_RequestParam) As POCO.AddStockAdjustment_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequestObj As New AddStockAdjustmentRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim results = objRequestObj.DoRequest(addStockAdjustmentParam)
            Return results
        End Function

        ''' <summary>
        ''' An optionalParam of Nothing is passed on as it is and adds no filter parameters to the
        ''' query.
        ''' </summary>
        Public Function GetOrderList(pageNumber As Integer, limitItemPerResponse As Integer,
                                     Optional optionalParam As POCO.GetOrderList_OptionalParam = Nothing) As POCO.GetOrderList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objGetOrderListRequest As New GetOrderListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objGetOrderListRequest.DoRequest(pageNumber, limitItemPerResponse, optionalParam)
            Return result
        End Function

        Public Function GetOrderByID(orderId As Integer) As POCO.GetOrderByID_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objGetOrderByIDRequest As New GetOrderByIDRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objGetOrderByIDRequest.DoRequest(orderId)
            Return result
        End Function

        Public Function GetOrderRemarkList() As POCO.GetOrderRemarkList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objGetOrderRemarkListRequest As New GetOrderRemarkListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objGetOrderRemarkListRequest.DoRequest()
            Return result
        End Function

        Public Function GetOrderHistoryList(orderId As Integer) As POCO.GetOrderHistoryList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objGetOrderHistoryListRequest As New GetOrderHistoryListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objGetOrderHistoryListRequest.DoRequest(orderId)
            Return result
        End Function

        Public Function AddOrder(addOrderParam As POCO.AddOrder_RequestParam) As POCO.AddOrder_ResponseParam
            ' Validation runs before any debug record is made. When it throws ArgumentException,
            ' RequestDebugInfo still holds the previous call's record and nothing is sent.
            If Not addOrderParam.ValidateRequiredProperties() Then Throw New ArgumentException(addOrderParam.errorValidationMessage)
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objAddOrderRequest As New AddOrderRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objAddOrderRequest.DoRequest(addOrderParam)
            Return result
        End Function

        Public Function GetPaymentMethodList() As POCO.GetPaymentMethodList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objGetPaymentMethodListRequest As New GetPaymentMethodListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objGetPaymentMethodListRequest.DoRequest()
            Return result
        End Function


        ''' <summary>
        ''' With no optional object the query holds only page and limit; any object that is not
        ''' Nothing makes all six filter keys appear.
        ''' </summary>
        Public Function GetProductList(pageNumber As Integer, limitItemPerResponse As Integer, Optional optional_GetProductList_Parameters As POCO.GetProductList_Optional_RequestParam = Nothing) As POCO.GetProductList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequest As New GetProductListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objRequest.DoRequest(pageNumber, limitItemPerResponse, optional_GetProductList_Parameters)
            Return result
        End Function


        Public Function GetProductByID(productID As Integer) As POCO.GetProductByID_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequestObj As New GetProductByIDRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objRequestObj.DoRequest(productID)
            Return result
        End Function


        ''' <summary>
        ''' productId is placed straight into the path, and the body goes out with default Json.NET
        ''' settings.
        ''' </summary>
        Public Function UpdateProductByID(productId As Integer, updateProductParam As POCO.UpdateProductByID_RequestParam) As POCO.UpdateProductByID_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequestObj As New UpdateProductByIDRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objRequestObj.DoRequest(productId, updateProductParam)
            Return result
        End Function

        Public Function UpdateProductImagesByURL(productId As String, UpdateProductImagesParam As POCO.UpdateProductImagesByURL_RequestParam) As POCO.UpdateProductImagesByURL_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequestObj As New UpdateProductImagesByURLRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            ' CInt raises on text that is not a number. That happens after the new debug record is
            ' set but before any URL is recorded in it.
            Dim result = objRequestObj.DoRequest(CInt(productId), UpdateProductImagesParam)
            Return result
        End Function


        Public Function GetShippingMethodList(GetShippingMethodListRequestParam As POCO.GetShippingMethodList_RequestParam) As POCO.GetShippingMethodList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequest As New GetShippingMethodListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objRequest.DoRequest(GetShippingMethodListRequestParam)
            Return result
        End Function

        Public Function GetCustomerList(pageNumber As Integer, limitItemPerResponse As Integer,
                                        Optional optionalParams As POCO.GetCustomerList_OptionalRequestParam = Nothing) As POCO.GetCustomerList_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim obj As New GetCustomerListRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = obj.DoRequest(pageNumber, limitItemPerResponse, optionalParams)
            Return result
        End Function

        Public Function GetCustomerByID(customerId As Integer) As POCO.GetCustomerByID_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim obj As New GetCustomerByIDRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = obj.DoRequest(customerId)
            Return result
        End Function

        Public Function AddPurchaseOrder(addPurchaseOrderParam As POCO.AddPurchaseOrder_RequestParam) As POCO.AddPurchaseOrder_ResponseParam
            Me.RequestDebugInfo = New CalteVanERP_RequestDebugInfo()
            Dim objRequestObj As New AddPurchaseOrderRequest(BaseUrl, AccessToken, Me.RequestDebugInfo)
            Dim result = objRequestObj.DoRequest(addPurchaseOrderParam)
            Return result
        End Function

        ''' <summary>
        ''' Reads each order by its ID, keeping up to asyncLimit requests in flight. progress gets
        ''' the number of orders read so far; an order whose call fails is left out (and noted in
        ''' sbError when given). Each result's JSONResult holds its raw reply.
        ''' </summary>
        Public Async Function GetOrderByIDAsync(orderIdList As List(Of String), progress As IProgress(Of Integer), asyncLimit As Integer,
                                                Optional sbError As System.Text.StringBuilder = Nothing) As Task(Of List(Of POCO.GetOrderByID_ResponseParam))
            ' Each ID becomes a one-element batch, so every order is its own request and progress
            ' rises by one for each finished order.
            Dim myBatches As List(Of List(Of String)) = orderIdList.Select(Function(id) New List(Of String) From {id}).ToList()
            Return Await RunThrottledAsync(myBatches, asyncLimit, progress, sbError,
                                           Function(ids As List(Of String), debugInfo As CalteVanERP_RequestDebugInfo)
                                               ' CInt runs before the request is made. A
                                               ' non-numeric ID throws there and is caught in
                                               ' RunThrottledAsync, and its error line has no URL
                                               ' because none was recorded yet.
                                               Dim result = New GetOrderByIDRequest(BaseUrl, AccessToken, debugInfo).DoRequest(CInt(ids(0)))
                                               ' The raw reply is copied from this request's own
                                               ' debug record, which no other task writes to.
                                               If result IsNot Nothing Then result.JSONResult = debugInfo.LastResponseJson
                                               Return result
                                           End Function)
        End Function

        ''' <summary>
        ''' Reads the items MultipleIDsPerRequest at a time, keeping up to asyncLimit requests in
        ''' flight; one reply page per request. progress gets the number of IDs read so far.
        ''' </summary>
        Public Async Function GetMultipleItemByIDAsync(itemIdList As List(Of String), progress As IProgress(Of Integer), asyncLimit As Integer,
                                                       Optional sbError As System.Text.StringBuilder = Nothing) As Task(Of List(Of POCO.GetMultipleItemByID_ResponseParam))
            ' SplitIDs cuts the list into chunks of MultipleIDsPerRequest, and each chunk is sent
            ' as one request carrying those IDs.
            Return Await RunThrottledAsync(SplitIDs(itemIdList), asyncLimit, progress, sbError,
                                           Function(ids As List(Of String), debugInfo As CalteVanERP_RequestDebugInfo) New GetMultipleItemByIDRequest(BaseUrl, AccessToken, debugInfo).DoRequest(ids))
        End Function

        ''' <summary>
        ''' Reads the products MultipleIDsPerRequest at a time, as GetMultipleItemByIDAsync does.
        ''' </summary>
        Public Async Function GetMultipleProductByIDAsync(productIdList As List(Of String), progress As IProgress(Of Integer), asyncLimit As Integer,
                                                          Optional sbError As System.Text.StringBuilder = Nothing) As Task(Of List(Of POCO.GetMultipleProductByID_ResponseParam))
            Return Await RunThrottledAsync(SplitIDs(productIdList), asyncLimit, progress, sbError,
                                           Function(ids As List(Of String), debugInfo As CalteVanERP_RequestDebugInfo) New GetMultipleProductByIDRequest(BaseUrl, AccessToken, debugInfo).DoRequest(ids))
        End Function

#End Region

#Region "Batch helpers"

        ''' <summary>
        ''' How many IDs one multiple-ID request carries.
        ''' </summary>
        Public Const MultipleIDsPerRequest As Integer = 50

        ''' <summary>
        ''' Cuts the list into consecutive chunks of at most MultipleIDsPerRequest IDs, keeping
        ''' their order. For example, 120 IDs give starts 0, 50 and 100 and sizes 50, 50 and
        ''' Math.Min(50, 20) = 20. An empty list gives no chunks. GetRange copies each range into a
        ''' new list.
        ''' </summary>
        Friend Shared Function SplitIDs(idList As List(Of String)) As List(Of List(Of String))
            Dim batches As New List(Of List(Of String))
            For i As Integer = 0 To idList.Count - 1 Step MultipleIDsPerRequest
                batches.Add(idList.GetRange(i, Math.Min(MultipleIDsPerRequest, idList.Count - i)))
            Next
            Return batches
        End Function

        ''' <summary>
        ''' Runs one request per batch on the thread pool with at most asyncLimit at a time and
        ''' returns the replies in batch order. Each request has its own debug record; the last one
        ''' to finish becomes RequestDebugInfo.
        ''' </summary>
        Private Async Function RunThrottledAsync(Of T As Class)(batches As List(Of List(Of String)), asyncLimit As Integer, progress As IProgress(Of Integer),
                                                               sbError As System.Text.StringBuilder,
                                                               doRequest As Func(Of List(Of String), CalteVanERP_RequestDebugInfo, T)) As Task(Of List(Of T))
            ' There is one slot per batch, and each task writes only its own index, so results
            ' stay in batch order without locking.
            Dim results(batches.Count - 1) As T
            Dim intDone As Integer = 0
            Dim myTasks As New List(Of Task)
            ' Math.Max treats an asyncLimit of zero or less as 1. A SemaphoreSlim with a zero
            ' count would never let the first request through, and a negative count throws.
            Using myGate As New Threading.SemaphoreSlim(Math.Max(1, asyncLimit))
                For i As Integer = 0 To batches.Count - 1
                    ' VB shares one For variable across iterations, so the lambda needs this
                    ' per-iteration copy; capturing i would let tasks read a later value.
                    Dim index As Integer = i
                    ' Waiting here, before Task.Run, holds back the loop itself once asyncLimit
                    ' requests are running, so no more than that many are in flight.
                    Await myGate.WaitAsync()
                    myTasks.Add(Task.Run(Sub()
                                             Dim myDebugInfo As New CalteVanERP_RequestDebugInfo()
                                             Try
                                                 ' An exception leaves this slot Nothing, and the
                                                 ' final filter removes it.
                                                 results(index) = doRequest(batches(index), myDebugInfo)
                                             Catch ex As Exception
                                                 If sbError IsNot Nothing Then
                                                     ' Tasks run in parallel and StringBuilder is not
                                                     ' thread-safe, so appends are locked on the builder
                                                     ' itself. A caller touching sbError during the run
                                                     ' would need the same lock.
                                                     SyncLock sbError
                                                         sbError.AppendLine($"{myDebugInfo.RequestUrl}: {ex.Message}")
                                                     End SyncLock
                                                 End If
                                             Finally
                                                 ' This runs on success and failure alike. The record
                                                 ' becomes RequestDebugInfo, the counter grows by the
                                                 ' batch size even for a failed batch, and the slot
                                                 ' is freed so the next waiting batch can start.
                                                 Me.RequestDebugInfo = myDebugInfo
                                                 ' Interlocked.Add returns the new total. With
                                                 ' batches of 50, 50 and 20, the reports are running
                                                 ' sums ending at 120, in whichever order the batches
                                                 ' finish.
                                                 Dim intCount As Integer = Threading.Interlocked.Add(intDone, batches(index).Count)
                                                 If progress IsNot Nothing Then progress.Report(intCount)
                                                 myGate.Release()
                                             End Try
                                         End Sub))
                Next
                ' Every task catches its own request errors, so this returns once each task has
                ' released the gate. The semaphore is disposed only after that.
                Await Task.WhenAll(myTasks)
            End Using
            ' Failed batches are dropped, so the list can be shorter than batches and an entry's
            ' position need not match its batch number.
            Return results.Where(Function(r) r IsNot Nothing).ToList()
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Holds what one request sent and got back: the URL, the raw reply, and the JSON body. The
    ''' body is set only by requests that send one, so GET calls leave it Nothing.
    ''' </summary>
    Public Class CalteVanERP_RequestDebugInfo

        Private _RequestUrl As String
        Private _LastRequestJson As String
        Private _LastResponseJson As String

        Public Property RequestUrl As String
            Get
                Return _RequestUrl
            End Get
            Set(ByVal Value As String)
                _RequestUrl = Value
            End Set
        End Property

        Public Property LastRequestJson As String
            Get
                Return _LastRequestJson
            End Get
            Set(ByVal Value As String)
                _LastRequestJson = Value
            End Set
        End Property

        Public Property LastResponseJson As String
            Get
                Return _LastResponseJson
            End Get
            Set(ByVal Value As String)
                _LastResponseJson = Value
            End Set
        End Property
    End Class
End Namespace
