' Base class for the endpoint request classes: it holds the base URL, the access token and a debug
' record supplied by the caller, and provides the steps each DoRequest shares. A subclass puts the
' standard headers on a WebClient with SetDefaultHeader and builds its URL from BaseUrl. It
' records the URL and raw JSON in CalteVanERPDebug, sends the request, and turns the reply into a
' response object with DoJsonDeserialize. Request bodies are made with DoJsonSerialize.
Option Explicit On
Imports System.Net
Imports Newtonsoft.Json

Namespace CalteVanERP.Request
    Public MustInherit Class CalteVanERPRequestBase

        'Attribute
        Private _AccessToken As String
        ''' <summary>
        ''' The caller owns this record and each request writes into it, so the caller reads the
        ''' latest call's URL and JSON through its own reference.
        ''' </summary>
        Private _CalteVanERPDebug As CalteVanERP_RequestDebugInfo
        Private _BaseUrl As String

        'Proporties
        Public Property AccessToken As String
            Get
                Return _AccessToken
            End Get
            Set(value As String)
                _AccessToken = value
            End Set
        End Property

        Public Property CalteVanERPDebug As CalteVanERP_RequestDebugInfo
            Get
                Return _CalteVanERPDebug
            End Get
            Set(value As CalteVanERP_RequestDebugInfo)
                _CalteVanERPDebug = value
            End Set
        End Property

        Public Property BaseUrl As String
            Get
                Return _BaseUrl
            End Get
            Set(value As String)
                _BaseUrl = value
            End Set
        End Property

        'Constructor
        Public Sub New(BaseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            ' CalteVanERPDebug must not be Nothing, because every DoRequest writes to it before
            ' sending.
            Me.AccessToken = AccessToken
            Me.CalteVanERPDebug = CalteVanERPDebug
            Me.BaseUrl = BaseUrl
        End Sub

        'Method
        Protected Function SetDefaultHeader(paramWebClient As WebClient) As WebClient
            ' Headers.Set replaces any value already present, so calling this twice on one client
            ' still leaves a single copy of each header.
            paramWebClient.Headers.Set("Content-Type", "application/json")
            paramWebClient.Headers.Set("Access-Token", Me.AccessToken)
            paramWebClient.Headers.Set("Accept", "application/json")
            Return paramWebClient
        End Function

        Protected Function DoJsonSerialize(jsonObject As Object) As String
            Dim settings = GetJsonSerializerSetting()
            Return JsonConvert.SerializeObject(jsonObject, settings)
        End Function

        Protected Function DoJsonDeserialize(Of T)(jsonString As String) As T
            Dim settings = GetJsonSerializerSetting()
            Return JsonConvert.DeserializeObject(Of T)(jsonString, settings)
        End Function

        Private Function GetJsonSerializerSetting() As JsonSerializerSettings
            ' NullValueHandling.Ignore leaves properties that are Nothing out of serialized bodies
            ' and skips JSON nulls when reading. MissingMemberHandling.Ignore lets a reply carry
            ' fields the response class lacks without raising an error.
            Return New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore,
                                               .MissingMemberHandling = MissingMemberHandling.Ignore}
        End Function

    End Class

End Namespace
