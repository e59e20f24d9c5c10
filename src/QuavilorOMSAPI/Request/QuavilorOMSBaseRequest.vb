' Holds the base URL, sending-system identifier and optional access token that the request
' subclasses read to build each OMS call; subclasses append their endpoint path to BaseUrl.
Imports System.Net.Http

Namespace QuavilorOMSAPI.Request
    Public MustInherit Class QuavilorOMSBaseRequest
        Implements ICommonHeaderRequest

        Public Property BaseUrl As String Implements ICommonHeaderRequest.BaseUrl
        Public Property SendSystem As String Implements ICommonHeaderRequest.SendSystem
        Public Property AccessToken As String Implements ICommonHeaderRequest.AccessToken

        Public Sub New(baseUrl As String, sendSystem As String)
            Me.BaseUrl = baseUrl
            Me.SendSystem = sendSystem
        End Sub

        ''' <summary>
        ''' The two-argument overload leaves AccessToken as Nothing.
        ''' </summary>
        Public Sub New(baseUrl As String, sendSystem As String, accessToken As String)
            Me.New(baseUrl, sendSystem)
            Me.AccessToken = accessToken
        End Sub

    End Class

End Namespace
