Imports System.Net
Imports Newtonsoft.Json
Imports ValbeRo.SmartShopee.V2.POCO

Namespace SmartShopee.V2
''' <summary>
''' Thrown by SmartShopeeOPManagerV2 when a call answers with an HTTP error status or with a non-empty
''' error field. It keeps the status and the reply body.
''' </summary>
Public Class ShopeeV2OPAPI_WebException
    Inherits Exception

    Public ReadOnly Property StatusCode As HttpStatusCode
    Public ReadOnly Property ResponseBody As String

    Public Sub New(paramStatusCode As HttpStatusCode, paramResponseBody As String, paramMessage As String)
        MyBase.New(paramMessage)
        StatusCode = paramStatusCode
        ResponseBody = paramResponseBody
    End Sub

    ''' <summary>
    ''' The reply read as Shopee's error body. A reply that is not JSON gives the whole text as
    ''' message.
    ''' </summary>
    Public Function GetShopeeErrorApiPOCO() As ShopeeErrorApi_POCO
        Dim myResult As ShopeeErrorApi_POCO = Nothing
        Try
            myResult = JsonConvert.DeserializeObject(Of ShopeeErrorApi_POCO)(ResponseBody)
        Catch ex As Exception
            myResult = Nothing
        End Try
        If myResult Is Nothing Then
            myResult = New ShopeeErrorApi_POCO With {._error = StatusCode.ToString, .message = ResponseBody}
        End If
        Return myResult
    End Function

End Class
End Namespace
