' Defines the header-only request body and the token reply for a refresh call. Constructing the
' body stamps message_id, send_date and send_time from one Date.Now reading. It then copies
' message_id to the object returned by QuavilorOMS_WebRequestInfo_Container.GetInstance.
Imports System.Net.Http
Imports ValbeRo.QuavilorOMSAPI.POCO
Imports ValbeRo.QuavilorOMSAPI.Request
Imports Newtonsoft.Json

Namespace QuavilorOMSAPI.POCO
 
    Public Class RefreshToken_RequestBody
        Public Sub New(ByVal sendSystem As String)
            header = New HeaderData()
            header.send_system = sendSystem

            Dim dateNow As Date = Date.Now

            header.message_id = CommonHeaderRequestHelper.GetMessageId(sendSystem, dateNow)
            header.send_date = CommonHeaderRequestHelper.GetDateNowDateFormat(dateNow)
            header.send_time = CommonHeaderRequestHelper.GetDateNowTimeFormat(dateNow)
            ' Runs on every construction, so the container's message_id changes even if this body
            ' is never sent.
            QuavilorOMS_WebRequestInfo_Container.GetInstance().message_id = header.message_id
        End Sub

        Public Property header As HeaderData

        Public Class HeaderData
            Public Property message_id As String
            Public Property send_system As String
            Public Property send_date As String
            Public Property send_time As String
        End Class
    End Class

    Public Class RefreshToken_Response
        Public Property result_msg As String
        Public Property access_token As String
        Public Property refresh_token As String
        Public Property result_code As String
    End Class
End Namespace
