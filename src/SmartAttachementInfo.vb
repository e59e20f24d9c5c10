' Bundles an attachment's content stream with its MIME type and content ID, all fixed at
' construction and exposed only through read-only properties.
Imports System.IO

Public Class SmartAttachementInfo
    ''' <summary>
    ''' Keeps the stream reference itself, not a copy, so any holder that reads it moves the same
    ''' stream's position.
    ''' </summary>
    Public Sub New(ByVal stream As Stream, ByVal mimeType As String, ByVal contentId As String)
        Me.stream_Renamed = stream
        Me.mimeType_Renamed = mimeType
        Me.contentId_Renamed = contentId
    End Sub

    Private stream_Renamed As Stream

    Public ReadOnly Property Stream() As Stream
        Get
            Return stream_Renamed
        End Get
    End Property

    Private mimeType_Renamed As String

    Public ReadOnly Property MimeType() As String
        Get
            Return mimeType_Renamed
        End Get
    End Property

    Private contentId_Renamed As String

    Public ReadOnly Property ContentId() As String
        Get
            Return contentId_Renamed
        End Get
    End Property
End Class
