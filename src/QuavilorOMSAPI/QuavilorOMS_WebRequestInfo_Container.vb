' Keeps one process-wide record of the latest HTTP exchange, created on first use. The logging
' handler overwrites its URL, bodies and messages on every send, so it reflects only the most
' recent call.
Imports System.Net.Http

Namespace QuavilorOMSAPI
Public Class QuavilorOMS_WebRequestInfo_Container

    Private Shared _instance As QuavilorOMS_WebRequestInfo_Container

    Public Shared Function GetInstance() As QuavilorOMS_WebRequestInfo_Container
        If _instance Is Nothing Then
            _instance = New QuavilorOMS_WebRequestInfo_Container
        End If

        Return _instance
    End Function
    Private Sub New()

    End Sub

    Public Property message_id As String
    Public Property RequestURL As String
    Public Property RequestBody As String
    Public Property ResponseBody As String
    Public Property RequestMessageInfo As HttpRequestMessage
    Public Property ResponseMessageInfo As HttpResponseMessage
End Class
End Namespace
