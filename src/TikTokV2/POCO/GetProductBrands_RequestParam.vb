' Carries the parameters for a paged brand query: credentials, timestamp and signature, plus
' page_size and next_page_token.
Namespace TikTokV2.POCO
Public Class GetProductBrands_RequestParam
    Public Property app_key As String
    Public Property access_token As String
    Public Property timestamp As Long
    Public Property sign As String
    Public Property page_size As Integer
    Public Property next_page_token As String

    ''' <summary>
    ''' Takes next_page_token before page_size, the reverse of the property order, so positional
    ''' callers must follow this signature.
    ''' </summary>
    Public Sub New(app_key As String, access_token As String, timestamp As Long, sign As String, next_page_token As String, page_size As Integer)
        Me.app_key = app_key
        Me.access_token = access_token
        Me.timestamp = timestamp
        Me.sign = sign
        Me.page_size = page_size
        Me.next_page_token = next_page_token
    End Sub
    Public Sub New()
    End Sub
End Class
End Namespace
