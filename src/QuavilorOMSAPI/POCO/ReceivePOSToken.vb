' Models the JSON exchanged when a backend token is pushed. ReceivePOSToken_RequestBody nests a
' common header and the token under bkendtoken_update_req. ReceivePOSToken_Response reads the
' reply, and IsRequestSuccess reduces its nested result to a Boolean.
Imports Newtonsoft.Json
Namespace QuavilorOMSAPI.POCO

    Public Class ReceivePOSToken_RequestBody
        Public Sub New(ByVal sendSystem As String, ByVal ApiToken As String)
            Dim dateNow As Date = Date.Now

            ' All header fields come from one captured instant; unlike the other request bodies
            ' here, this constructor does not write message_id to the request-info container.
            bkendtoken_update_req = New Bkendtoken_Update_Request() With {
                .common_header = New Common_Header() With {
                    .message_id = CommonHeaderRequestHelper.GetMessageId(sendSystem, dateNow),
                    .send_date = CommonHeaderRequestHelper.GetDateNowDateFormat(dateNow),
                    .send_time = CommonHeaderRequestHelper.GetDateNowTimeFormat(dateNow),
                    .send_system = sendSystem
                },
                .bkendtoken = ApiToken
            }

        End Sub
        Public Property bkendtoken_update_req As Bkendtoken_Update_Request


        Public Class Bkendtoken_Update_Request
            Public Property common_header As Common_Header
            Public Property bkendtoken As String
        End Class

        Public Class Common_Header
            Public Property message_id As String
            Public Property send_system As String
            Public Property send_date As String
            Public Property send_time As String

            ''' <summary>
            ''' The constructor never sets this, so it stays Nothing unless a caller assigns it.
            ''' </summary>
            Public Property in_company As String
        End Class
    End Class

    Public Class ReceivePOSToken_Response
        Public Property result_msg As String
        Public Property access_token As String
        Public Property refresh_token As String
        Public Property result_code As String

        Public Property error_message As String

        Public Property bkendtoken_update_res As Bkendtoken_Update_Response
        ''' <summary>
        ''' JsonIgnore keeps this computed flag out of serialized output. It is True only when the
        ''' nested response exists and its result_code is exactly "00"; a missing object, a missing
        ''' code or any other code gives False.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property IsRequestSuccess As Boolean
            Get
                If bkendtoken_update_res Is Nothing Then
                    Return False
                End If
                Return bkendtoken_update_res?.result_code = "00"
            End Get
        End Property
        Public Class Bkendtoken_Update_Response
            Public Property result_message As String
            Public Property result_code As String
        End Class

    End Class
End Namespace
