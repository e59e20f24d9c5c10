' Stand-in for MailBee.NET's MailBee.Mime (MailMessage, addresses, attachments, headers; not
' available here). The message is turned into a MimeKit message to be sent or saved.
Imports System.IO
Imports MimeKit

Namespace Global.MailBee.Mime

    ''' <summary>One address (or "Name &lt;address&gt;") as text.</summary>
    Public Class EmailAddress
        Public Property AsString As String = String.Empty
    End Class

    ''' <summary>A list of addresses as comma-separated text.</summary>
    Public Class EmailAddressCollection
        Public Property AsString As String = String.Empty
    End Class

    ''' <summary>Extra MIME headers of an attachment.</summary>
    Public Class HeaderCollection
        Friend ReadOnly FHeaders As New List(Of KeyValuePair(Of String, String))

        ''' <summary>
        ''' Adds a header. With paramReplaceExisting, a header of the same name is replaced.
        ''' paramPosition is accepted and not used.
        ''' </summary>
        Public Sub Add(ByVal paramName As String, ByVal paramValue As String, Optional ByVal paramReplaceExisting As Boolean = False, Optional ByVal paramPosition As Integer = 0)
            If paramReplaceExisting Then FHeaders.RemoveAll(Function(h) String.Equals(h.Key, paramName, StringComparison.OrdinalIgnoreCase))
            FHeaders.Add(New KeyValuePair(Of String, String)(paramName, paramValue))
        End Sub
    End Class

    ''' <summary>Options of a new attachment; the callers give none.</summary>
    Public Class NewAttachmentOptions
    End Class

    Public Class Attachment
        Friend Property Filename As String
        Friend Property ContentID As String
        Friend Property ContentType As String
        Friend Property Data As Byte()
        Friend Property Headers As HeaderCollection
    End Class

    Public Class AttachmentCollection
        Private ReadOnly FItems As New List(Of Attachment)

        ''' <summary>The attachment of that file name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal paramFilename As String) As Attachment
            Get
                Return FItems.Find(Function(a) String.Equals(a.Filename, paramFilename, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>Attaches a file from disk under its own name.</summary>
        Public Sub Add(ByVal paramFilePath As String)
            FItems.Add(New Attachment With {.Filename = Path.GetFileName(paramFilePath), .ContentType = MimeTypes.GetMimeType(paramFilePath), .Data = File.ReadAllBytes(paramFilePath)})
        End Sub

        ''' <summary>
        ''' Attaches the whole content of a stream. With a content ID the part is an inline
        ''' resource of the HTML body (cid:). paramOptions and paramExtra are accepted and not used.
        ''' </summary>
        Public Sub Add(ByVal paramStream As Stream, ByVal paramFilename As String, ByVal paramContentID As String, ByVal paramContentType As String,
                       ByVal paramHeaders As HeaderCollection, ByVal paramOptions As NewAttachmentOptions, Optional ByVal paramExtra As Object = Nothing)
            Dim myData As New MemoryStream()
            If paramStream.CanSeek Then paramStream.Position = 0
            paramStream.CopyTo(myData)
            FItems.Add(New Attachment With {.Filename = paramFilename, .ContentID = paramContentID, .ContentType = paramContentType, .Data = myData.ToArray(), .Headers = paramHeaders})
        End Sub

        ''' <summary>Removes the attachments of that file name.</summary>
        Public Sub Remove(ByVal paramFilename As String)
            FItems.RemoveAll(Function(a) String.Equals(a.Filename, paramFilename, StringComparison.OrdinalIgnoreCase))
        End Sub

        Friend ReadOnly Property Items As List(Of Attachment)
            Get
                Return FItems
            End Get
        End Property
    End Class

    Public Class MailMessage
        Friend ReadOnly Property From As New EmailAddress
        Public ReadOnly Property [To] As New EmailAddressCollection
        Public ReadOnly Property Cc As New EmailAddressCollection
        Public ReadOnly Property Bcc As New EmailAddressCollection
        Public Property Subject As String = String.Empty
        Public Property BodyPlainText As String = String.Empty
        Public Property BodyHtmlText As String = String.Empty
        Public ReadOnly Property Attachments As New AttachmentCollection

        ''' <summary>Writes the message as MIME (.eml) to the stream.</summary>
        Public Sub SaveMessage(ByVal paramStream As Stream)
            ToMimeMessage().WriteTo(paramStream)
        End Sub

        ''' <summary>The message as a MimeKit message, as it is sent and saved.</summary>
        Friend Function ToMimeMessage() As MimeMessage
            Dim myMessage As New MimeMessage()
            AddAddresses(myMessage.From, From.AsString)
            AddAddresses(myMessage.To, [To].AsString)
            AddAddresses(myMessage.Cc, Cc.AsString)
            AddAddresses(myMessage.Bcc, Bcc.AsString)
            myMessage.Subject = If(Subject, String.Empty)

            Dim myBuilder As New BodyBuilder()
            If Not String.IsNullOrEmpty(BodyPlainText) Then myBuilder.TextBody = BodyPlainText
            If Not String.IsNullOrEmpty(BodyHtmlText) Then myBuilder.HtmlBody = BodyHtmlText
            For Each myAttachment As Attachment In Attachments.Items
                Dim myContentType As ContentType = ContentType.Parse(If(String.IsNullOrEmpty(myAttachment.ContentType), "application/octet-stream", myAttachment.ContentType))
                Dim myPart As MimeEntity
                If Not String.IsNullOrEmpty(myAttachment.ContentID) AndAlso myBuilder.HtmlBody IsNot Nothing Then
                    myPart = myBuilder.LinkedResources.Add(myAttachment.Filename, myAttachment.Data, myContentType)
                    myPart.ContentId = myAttachment.ContentID
                Else
                    myPart = myBuilder.Attachments.Add(myAttachment.Filename, myAttachment.Data, myContentType)
                    If Not String.IsNullOrEmpty(myAttachment.ContentID) Then myPart.ContentId = myAttachment.ContentID
                End If
                If myAttachment.Headers IsNot Nothing Then
                    For Each myHeader As KeyValuePair(Of String, String) In myAttachment.Headers.FHeaders
                        myPart.Headers.Add(myHeader.Key, myHeader.Value)
                    Next
                End If
            Next
            myMessage.Body = myBuilder.ToMessageBody()
            Return myMessage
        End Function

        Private Shared Sub AddAddresses(ByVal paramList As InternetAddressList, ByVal paramText As String)
            If String.IsNullOrWhiteSpace(paramText) Then Return
            paramList.AddRange(InternetAddressList.Parse(paramText))
        End Sub
    End Class

End Namespace
