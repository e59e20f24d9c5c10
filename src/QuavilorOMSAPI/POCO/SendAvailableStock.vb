' Models the available-stock message. The SendAvailableStock_RequestBody constructor fills a
' common header from a single timestamp plus fixed send_code and in_company values. It records the
' message id on the request-info container and leaves an empty items wrapper for the caller to
' populate. SendAvailableStock_Response exposes IsRequestSuccess over the nested result.
Imports Newtonsoft.Json

Namespace QuavilorOMSAPI.POCO
    Public Class SendAvailableStock_RequestBody

        Public Property available_create_req As Available_Create_Request

        Public Sub New(ByVal sendSystem As String)
            Dim dateNow As Date = Date.Now
            Dim messageId = CommonHeaderRequestHelper.GetMessageId(sendSystem, dateNow)
            Dim sendMessageDate = CommonHeaderRequestHelper.GetDateNowDateFormat(dateNow)
            Dim sendMessageTime = CommonHeaderRequestHelper.GetDateNowTimeFormat(dateNow)

            ' send_code and in_company are constants here, so every stock message carries the same
            ' two values whatever sendSystem is.
            available_create_req = New Available_Create_Request() With {
                .common_header = New Common_Header() With {
                    .send_system = sendSystem,
                    .message_id = messageId,
                    .send_date = sendMessageDate,
                    .send_time = sendMessageTime,
                    .send_code = "A",
                    .in_company = "C5F0"
                }
            }

            QuavilorOMS_WebRequestInfo_Container.GetInstance().message_id = messageId

            ' The wrapper starts with available_create_req_item set to Nothing, so callers must
            ' assign the item array before serializing or the message carries no items.
            available_create_req.available_create_req_items = New Available_Create_Req_Items()
        End Sub

        Public Class Available_Create_Request
            Public Property common_header As Common_Header
            Public Property available_create_req_items As Available_Create_Req_Items
        End Class

        Public Class Common_Header
            Public Property message_id As String
            Public Property send_system As String
            Public Property send_date As String
            Public Property send_time As String

            Public Property send_code As String

            Public Property in_company As String
        End Class

        Public Class Available_Create_Req_Items
            Public Property available_create_req_item() As Available_Create_Req_Item()

        End Class
        Public Class Available_Create_Req_Item
            Public Property model_code As String
            Public Property storage_location As String
            Public Property plant As String
            ''' <summary>
            ''' Quantity is carried as a string, so the caller decides its textual format.
            ''' </summary>
            Public Property available_quantity As String

        End Class

    End Class

    Public Class SendAvailableStock_Response
        Public Property available_create_res As Available_Create_Response

        ''' <summary>
        ''' Excluded from JSON. True only for a present available_create_res whose result_code
        ''' equals "00"; anything else, including a Nothing code, gives False.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property IsRequestSuccess As Boolean
            Get
                If available_create_res Is Nothing Then
                    Return False
                End If
                Return available_create_res?.result_code = "00"
            End Get
        End Property

        Public Class Available_Create_Response
            Public Property result_message As String
            Public Property result_code As String
        End Class

    End Class
End Namespace
