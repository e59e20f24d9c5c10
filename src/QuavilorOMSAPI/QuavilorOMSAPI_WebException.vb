' Wraps an HTTP response in an exception so that a caller who catches it can read the status code,
' the reason phrase and the originating request. The single-argument constructor builds the
' message from the response itself, while the other constructors take a message from the caller.
Imports System.Net
Imports System.Net.Http

Namespace QuavilorOMSAPI
Public Class QuavilorOMSAPI_WebException
    Inherits Exception
    Public Property HttpResponseMessage As Net.Http.HttpResponseMessage

    Public ReadOnly Property HttpRequestMessage As HttpRequestMessage
        Get
            Return HttpResponseMessage.RequestMessage
        End Get
    End Property

    Public ReadOnly Property StatusCode As HttpStatusCode
        Get
            ' With no response, this returns Nothing, which for this enum type comes out as zero
            ' rather than a null value.
            If HttpResponseMessage Is Nothing Then Return Nothing
            Return HttpResponseMessage.StatusCode
        End Get
    End Property

    Public ReadOnly Property ReasonPhrase As String
        Get
            If HttpResponseMessage Is Nothing Then Return Nothing
            Return HttpResponseMessage.ReasonPhrase
        End Get
    End Property

    Public Sub New(httpRessponseMsg As HttpResponseMessage)
        MyBase.New(GetHttpResponseShortMessage(httpRessponseMsg))
        Me.HttpResponseMessage = httpRessponseMsg
    End Sub

    Public Sub New(message As String, httpRessponseMsg As HttpResponseMessage)
        MyBase.New(message)
        Me.HttpResponseMessage = httpRessponseMsg
    End Sub

    Public Sub New(message As String, httpRessponseMsg As HttpResponseMessage, innerException As Exception)
        MyBase.New(message, innerException)
        Me.HttpResponseMessage = httpRessponseMsg
    End Sub



    Private Shared Function GetHttpResponseShortMessage(httpRessponseMsg As HttpResponseMessage) As String
        ' Casts the enum to Integer so the code prints as a number. For example, NotFound becomes
        ' 404, and with the reason "Not Found" the message is "404 Not Found".
        Dim statusCode = CType(httpRessponseMsg.StatusCode, Integer)
        Return String.Format("{0} {1}", statusCode, httpRessponseMsg.ReasonPhrase)
    End Function

End Class
End Namespace
