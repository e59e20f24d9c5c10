Namespace SmartShopee.V2
''' <summary>
''' Holds the last request URL and reply body of SmartShopeeOPManagerV2, for callers that store the
''' raw JSON. One instance for the whole program, so read it right after the call it belongs to.
''' </summary>
Public Class Shopee_WebRequestInfo_Container

    Private Shared FInstance As Shopee_WebRequestInfo_Container

    Public Property RequestUrl As String = String.Empty
    Public Property ResponseBody As String = String.Empty

    Public Shared Function GetInstance() As Shopee_WebRequestInfo_Container
        If FInstance Is Nothing Then
            FInstance = New Shopee_WebRequestInfo_Container
        End If
        Return FInstance
    End Function

End Class
End Namespace
