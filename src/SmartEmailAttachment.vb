''' <summary>
''' One attachment of a SmartEmailManager message: its bytes, media type and, for an image shown in
''' the HTML body (cid:), its content ID.
''' </summary>
Public Class SmartEmailAttachment
    Public Property FileName As String
    Public Property ContentType As String
    Public Property ContentBytes As Byte()
    Public Property ContentId As String
    Public Property IsInline As Boolean
End Class
