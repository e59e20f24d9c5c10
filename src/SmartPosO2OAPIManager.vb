' Sends order create and cancel requests as JSON over HTTPS POST to a REST endpoint and reports
' each outcome as a Boolean plus ByRef strings. The base address and bearer key both come from the
' store settings object held by the manager. The default indexed property joins that base address
' to a fixed path chosen by an enum value. Each Do function builds its URL from that property,
' serializes the request, posts it and binds the reply to a response type. The store object must
' be set before any call, because the URL lookup reads it outside the functions' Try blocks.
Imports Newtonsoft.Json
Imports System.Net.Http
Public Class SmartPosO2OAPIManager
    Private FMyStore As SmartPosO2OAPIStoreMagento
    Private Const POST_METHOD As String = "POST"
    Private Const GET_METHOD As String = "GET"
    Private Const PUT_METHOD As String = "PUT"
    Private Const CONTENT_TYPE As String = "application/json"
    Private Const BEARER As String = "Bearer"
    Public Property MyStore As SmartPosO2OAPIStoreMagento
        Get
            Return FMyStore
        End Get
        Set(value As SmartPosO2OAPIStoreMagento)
            FMyStore = value
        End Set
    End Property
    Public Sub New(paramMyMagentoPosStore As SmartPosO2OAPIStoreMagento)
        FMyStore = paramMyMagentoPosStore
    End Sub
    ''' <summary>
    ''' Each member selects one path in MyAPIUrl, and the trailing comments note the HTTP verb meant
    ''' for it.
    ''' </summary>
    Public Enum SmartPosO2OAPI
        '************************
        'Magento Order API
        '************************
        MagentoOrderAPI_CreateMagentoOrder 'POST
        MagentoOrderAPI_CancelMagentoOrder 'POST
        MagentoOrderAPI_GetMagentoOrder_By_PageNumber 'GET
        MagentoOrderAPI_GetMagentoOrder_By_AcMagentoOrderMID 'GET
    End Enum
    ''' <summary>
    ''' Because it is Default, manager(SmartPosO2OAPI.MagentoOrderAPI_CancelMagentoOrder) works;
    ''' with root R the result is R/MagentoOrders/simple/cancel, so the root should carry no
    ''' trailing slash. A Nothing PosAPIUrl formats as an empty string, leaving only the path.
    ''' </summary>
    Default Public ReadOnly Property MyAPIUrl(paramSmartPosO2OAPI As SmartPosO2OAPI) As String
        Get
            Dim StrAPIRoot As String = String.Format("{0}", FMyStore.PosAPIUrl)
            Dim StrAPI As String = String.Empty
            Select Case paramSmartPosO2OAPI
                '================================================
                'Magento Order API
                '================================================
                Case SmartPosO2OAPI.MagentoOrderAPI_CreateMagentoOrder 'POST
                    StrAPI = "/MagentoOrders/simple"
                Case SmartPosO2OAPI.MagentoOrderAPI_CancelMagentoOrder 'POST
                    StrAPI = "/MagentoOrders/simple/cancel"
                Case SmartPosO2OAPI.MagentoOrderAPI_GetMagentoOrder_By_PageNumber
                    StrAPI = "/MagentoOrders/simple/page" 'GET
                Case SmartPosO2OAPI.MagentoOrderAPI_GetMagentoOrder_By_AcMagentoOrderMID
                    StrAPI = "/MagentoOrders/simple/MagentoOrder" 'GET
            End Select
            Return String.Format("{0}{1}", StrAPIRoot, StrAPI)
        End Get
    End Property

    ''' <summary>
    ''' Order Sync API
    ''' </summary>
    Public Function DoMagentoOrderAPI_CreateMagentoOrder(paramMagentoOrder As SmartPosO2OAPI_CustomerMagentoOrder_Request, ByRef paramRequestUrl As String, ByRef paramJsonResult As String, ByRef paramRequestMessageJson As String) As Boolean
        Dim ResultStatus As Boolean = False
        Dim MyRequestUrl As String = String.Empty
        ' These settings apply only to binding the reply; the request is serialized with default
        ' settings, so extra reply fields are ignored rather than raising an error.
        Dim jsonSetting As New JsonSerializerSettings
        jsonSetting.NullValueHandling = NullValueHandling.Include
        jsonSetting.MissingMemberHandling = MissingMemberHandling.Ignore
        '
        Dim ErrorString As New Text.StringBuilder
        MyRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartPosO2OAPI.MagentoOrderAPI_CreateMagentoOrder))
        paramRequestUrl = MyRequestUrl
        Try
            ' This assignment is process-wide, so every later ServicePointManager connection in
            ' the process is limited to TLS 1.2.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Using webClient = New Net.WebClient()
                Dim MyHeader_Authorization As String = String.Format("{0} {1}", BEARER, Me.MyStore.PosAPIKey)
                webClient.Headers.Set("Authorization", MyHeader_Authorization)
                webClient.Headers.Set("Content-Type", CONTENT_TYPE)
                webClient.Headers.Set("Accept", CONTENT_TYPE)
                ' paramRequestMessageJson is filled before sending, so callers can log the payload
                ' even when the POST fails.
                Dim JsonString = JsonConvert.SerializeObject(paramMagentoOrder)
                paramRequestMessageJson = JsonString
                Try
                    Dim RequestByteArray = System.Text.Encoding.UTF8.GetBytes(JsonString.ToString())
                    ' A non-success HTTP status makes UploadData throw a WebException, which the
                    ' inner Catch handles; only the exception message reaches paramJsonResult, not
                    ' the error body.
                    Dim ResponseByteArray = webClient.UploadData(MyRequestUrl, POST_METHOD, RequestByteArray)
                    Dim ResponseJsonString = System.Text.Encoding.UTF8.GetString(ResponseByteArray)
                    ErrorString.AppendLine(ResponseJsonString)
                    ErrorString.AppendLine(String.Empty)
                    ' The body is parsed twice, first to a generic token and then, through
                    ' ToString, into the typed response. An empty or "null" body yields Nothing
                    ' here, so ToString throws and the call returns False.
                    Dim myDeserializedResponseObject = JsonConvert.DeserializeObject(ResponseJsonString)

                    Dim myResponseJsonString = myDeserializedResponseObject.ToString
                    Dim myResponseObject As SmartPosO2OAPI_CustomerMagentoOrder_Response = JsonConvert.DeserializeObject(Of SmartPosO2OAPI_CustomerMagentoOrder_Response)(myResponseJsonString, jsonSetting)

                    If myResponseObject.DocumentHeader IsNot Nothing Then
                        ResultStatus = True
                    Else
                        ResultStatus = False
                    End If
                Catch ex As Exception
                    ErrorString.AppendLine(ex.Message)
                    ResultStatus = False
                End Try
            End Using
        Catch ex As Exception
            ErrorString.AppendLine(ex.Message)
            ResultStatus = False
        End Try
        ' The result is built on every path, so callers always receive whatever text was gathered.
        paramJsonResult = ErrorString.ToString
        Return ResultStatus
    End Function
    ''' <summary>
    ''' Order Sync API
    ''' </summary>
    Public Function DoMagentoOrderAPI_CancelMagentoOrder(paramMagentoOrder As SmartPosO2OAPI_CustomerMagentoOrder_Request, ByRef paramRequestUrl As String, ByRef paramJsonResult As String, ByRef paramRequestMessageJson As String) As Boolean
        Dim ResultStatus As Boolean = False
        Dim MyRequestUrl As String = String.Empty
        Dim jsonSetting As New JsonSerializerSettings
        jsonSetting.NullValueHandling = NullValueHandling.Include
        jsonSetting.MissingMemberHandling = MissingMemberHandling.Ignore
        '
        Dim ErrorString As New Text.StringBuilder
        MyRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartPosO2OAPI.MagentoOrderAPI_CancelMagentoOrder))
        paramRequestUrl = MyRequestUrl
        Try
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Using webClient = New Net.WebClient()
                Dim MyHeader_Authorization As String = String.Format("{0} {1}", BEARER, Me.MyStore.PosAPIKey)
                webClient.Headers.Set("Authorization", MyHeader_Authorization)
                webClient.Headers.Set("Content-Type", CONTENT_TYPE)
                webClient.Headers.Set("Accept", CONTENT_TYPE)
                Dim JsonString = JsonConvert.SerializeObject(paramMagentoOrder)
                paramRequestMessageJson = JsonString
                Try
                    Dim RequestByteArray = System.Text.Encoding.UTF8.GetBytes(JsonString.ToString())
                    Dim ResponseByteArray = webClient.UploadData(MyRequestUrl, POST_METHOD, RequestByteArray)
                    Dim ResponseJsonString = System.Text.Encoding.UTF8.GetString(ResponseByteArray)
                    ErrorString.AppendLine(ResponseJsonString)
                    ErrorString.AppendLine(String.Empty)
                    Dim myDeserializedResponseObject = JsonConvert.DeserializeObject(ResponseJsonString)

                    Dim myResponseJsonString = myDeserializedResponseObject.ToString
                    Dim myResponseObject As SmartPosO2OAPI_CustomerMagentoOrder_Response = JsonConvert.DeserializeObject(Of SmartPosO2OAPI_CustomerMagentoOrder_Response)(myResponseJsonString, jsonSetting)

                    If myResponseObject.DocumentHeader IsNot Nothing Then
                        ResultStatus = True
                    Else
                        ResultStatus = False
                    End If
                Catch ex As Exception
                    ErrorString.AppendLine(ex.Message)
                    ResultStatus = False
                End Try
            End Using
        Catch ex As Exception
            ErrorString.AppendLine(ex.Message)
            ResultStatus = False
        End Try
        paramJsonResult = ErrorString.ToString
        Return ResultStatus
    End Function

End Class
