Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions

''' <summary>
''' Turns the HTML of a document note into a mail body: each image embedded in the HTML
''' (src="data:image/...;base64,...") becomes an attachment with a content ID, and its src becomes
''' "cid:" plus that ID. Export fills HtmlBody and EmbeddedAttachments and puts the body, with the
''' images as linked resources, on the given MailMessage as its HTML view.
''' </summary>
Public Class SmartRichEditMailMessageExporter
    Private Shared ReadOnly FEmbeddedImage As New Regex("(<img\b[^>]*?\bsrc\s*=\s*)([""'])data:(image/[\w.+-]+);base64,([^""']*)\2", RegexOptions.IgnoreCase)

    Private ReadOnly FNote As SmartAccDocumentNote.DocumentNoteBox
    Private ReadOnly FMailMessage As MailMessage
    Private FHtmlBody As String = String.Empty
    Private ReadOnly FEmbeddedAttachments As New List(Of SmartAttachementInfo)

    Public Sub New(ByVal paramNote As SmartAccDocumentNote.DocumentNoteBox, ByVal paramMailMessage As MailMessage)
        FNote = paramNote
        FMailMessage = paramMailMessage
    End Sub

    Public ReadOnly Property HtmlBody As String
        Get
            Return FHtmlBody
        End Get
    End Property

    Public ReadOnly Property EmbeddedAttachments As List(Of SmartAttachementInfo)
        Get
            Return FEmbeddedAttachments
        End Get
    End Property

    Public Sub Export()
        FEmbeddedAttachments.Clear()
        FHtmlBody = FEmbeddedImage.Replace(If(FNote.HtmlText, String.Empty),
            Function(paramMatch As Match)
                Dim myContentId As String = String.Format("image{0}_{1}", FEmbeddedAttachments.Count + 1, Guid.NewGuid.ToString("N"))
                FEmbeddedAttachments.Add(New SmartAttachementInfo(New MemoryStream(Convert.FromBase64String(paramMatch.Groups(4).Value)), paramMatch.Groups(3).Value, myContentId))
                Return String.Format("{0}{1}cid:{2}{1}", paramMatch.Groups(1).Value, paramMatch.Groups(2).Value, myContentId)
            End Function)

        Dim myView As AlternateView = AlternateView.CreateAlternateViewFromString(FHtmlBody, Nothing, "text/html")
        For Each myAttachment As SmartAttachementInfo In FEmbeddedAttachments
            myView.LinkedResources.Add(New LinkedResource(New MemoryStream(DirectCast(myAttachment.Stream, MemoryStream).ToArray), myAttachment.MimeType) With {.ContentId = myAttachment.ContentId})
        Next
        FMailMessage.IsBodyHtml = True
        FMailMessage.AlternateViews.Add(myView)
    End Sub
End Class
