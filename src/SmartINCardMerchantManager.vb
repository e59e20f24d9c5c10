Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Sends INCard merchant commands for one merchant store. Every command is a JSON POST to the
''' store's API URL naming its Command; DoLogin_InitSessionCode logs in first and keeps the session
''' code the later commands carry.
''' </summary>
Public Class SmartINCardMerchantManager

#Region "Private Variables"
    Private FMyStore As SmartINCardMerchantStore
    Private FINCardSessionCode As String = String.Empty
#End Region

#Region "Constructor"
    Public Sub New(ByVal paramMyStore As SmartINCardMerchantStore)
        FMyStore = paramMyStore
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' The session code of the last successful login; empty before one.
    ''' </summary>
    Public ReadOnly Property INCardSessionCode As String
        Get
            Return FINCardSessionCode
        End Get
    End Property
#End Region

#Region "Login API"
    ''' <summary>
    ''' Logs in with the store's merchant user and keeps the session code. False when INCard
    ''' refuses the login or cannot be reached; the session code then stays empty.
    ''' </summary>
    Public Function DoLogin_InitSessionCode() As Boolean
        Try
            Dim myParams As New SmartINCardMerchant_LoginAPI_Params With {
                .WhoAmI = FMyStore.INCardMerchantWhoAmI,
                .Username = FMyStore.INCardMerchantUserName,
                .Password = FMyStore.INCardMerchantPassword}
            Dim myResponse As SmartINCardMerchant_LoginAPI_Response =
                JsonConvert.DeserializeObject(Of SmartINCardMerchant_LoginAPI_Response)(PostCommand(myParams), JsonSettings())
            If myResponse Is Nothing OrElse Not IsSuccess(myResponse.StatusCode, myResponse.Status) Then Return False
            FINCardSessionCode = If(myResponse.SessionCode, String.Empty)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Managing Voucher API"
    ''' <summary>
    ''' Looks up voucher batches by ID. paramInfo gets the reply text (or the failure).
    ''' </summary>
    Public Function DoManagingVoucherAPI_SearchVoucherBatch(ByVal paramParams As SmartINCardMerchant_VoucherAPI_SearchVcBatch_Params,
                                                           ByRef paramResponse As SmartINCardMerchant_VoucherAPI_SearchVcBatch_Response,
                                                           ByRef paramInfo As String) As Boolean
        Try
            paramInfo = PostCommand(paramParams)
            paramResponse = JsonConvert.DeserializeObject(Of SmartINCardMerchant_VoucherAPI_SearchVcBatch_Response)(paramInfo, JsonSettings())
            Return paramResponse IsNot Nothing AndAlso IsSuccess(paramResponse.StatusCode, paramResponse.Status)
        Catch ex As Exception
            paramInfo = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates or edits a voucher batch. paramStatus gets INCard's status line
    ''' ("StatusCode Status: StatusMsg"), paramInfo the reply text (or the failure).
    ''' </summary>
    Public Function DoManagingVoucherAPI_VoucherBatchUpdate(ByVal paramParams As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params,
                                                           ByRef paramResponse As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response,
                                                           ByRef paramStatus As String,
                                                           ByRef paramInfo As String) As Boolean
        Try
            paramInfo = PostCommand(paramParams)
            paramResponse = JsonConvert.DeserializeObject(Of SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response)(paramInfo, JsonSettings())
            If paramResponse Is Nothing Then
                paramStatus = "No reply from INCard."
                Return False
            End If
            paramStatus = String.Format("{0} {1}: {2}", paramResponse.StatusCode, paramResponse.Status, paramResponse.StatusMsg)
            Return IsSuccess(paramResponse.StatusCode, paramResponse.Status)
        Catch ex As Exception
            paramStatus = ex.Message
            paramInfo = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Transport"
    ''' <summary>
    ''' POSTs the command object as JSON and returns the reply text; a status other than 2xx
    ''' throws with the reply.
    ''' </summary>
    Private Function PostCommand(ByVal paramCommand As Object) As String
        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        Using myClient As New HttpClient()
            Using myContent As New StringContent(JsonConvert.SerializeObject(paramCommand, JsonSettings()), Encoding.UTF8, "application/json")
                Using myResponse As HttpResponseMessage = myClient.PostAsync(FMyStore.INCardMerchantAPIURL, myContent).GetAwaiter().GetResult()
                    Dim strBody As String = myResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    If Not myResponse.IsSuccessStatusCode Then
                        Throw New HttpRequestException(String.Format("HTTP {0}: {1}", CInt(myResponse.StatusCode), strBody))
                    End If
                    Return strBody
                End Using
            End Using
        End Using
    End Function

    Private Shared Function JsonSettings() As JsonSerializerSettings
        Return New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore,
                                                .MissingMemberHandling = MissingMemberHandling.Ignore}
    End Function

    ''' <summary>
    ''' INCard reports success as status "Success" (any casing) or status code 200.
    ''' </summary>
    Friend Shared Function IsSuccess(ByVal paramStatusCode As String, ByVal paramStatus As String) As Boolean
        Return String.Equals(If(paramStatus, String.Empty).Trim(), "Success", StringComparison.OrdinalIgnoreCase) OrElse
               If(paramStatusCode, String.Empty).Trim() = "200"
    End Function
#End Region

End Class
