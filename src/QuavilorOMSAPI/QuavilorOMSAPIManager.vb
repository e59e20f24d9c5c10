' Holds the base URL, the sending system and an optional access token that callers set once. The
' request methods of this partial class then read these values from Me when they build each
' request.
Imports System.ComponentModel.DataAnnotations
Imports ValbeRo.QuavilorOMSAPI.POCO

Namespace QuavilorOMSAPI
Partial Public Class QuavilorOMSAPIManager
    Implements ICommonHeaderRequest


    '****************** SASF-30647: R1 SW Build/CP :: Account Connection Setup : API Availability Setups for non-supporting country code ************ 
    Public Property BaseUrl As String Implements ICommonHeaderRequest.BaseUrl
    Public Property SendSystem As String Implements ICommonHeaderRequest.SendSystem
    Public Property AccessToken As String Implements ICommonHeaderRequest.AccessToken

    Public Sub New(BaseUrl As String, sendSystem As String)
        Me.BaseUrl = BaseUrl
        Me.SendSystem = sendSystem
    End Sub

    ''' <summary>
    ''' Chains to the two-argument constructor, so the URL and the system are set the same way. When
    ''' no token is given, AccessToken stays Nothing and SendAvailableStock throws before it sends
    ''' anything.
    ''' </summary>
    Public Sub New(BaseUrl As String, sendSystem As String, accessToken As String)
        Me.New(BaseUrl, sendSystem)
        Me.AccessToken = accessToken
    End Sub
End Class
End Namespace
