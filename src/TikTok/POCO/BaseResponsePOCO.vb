Namespace TikTok.POCO
''' <summary>
''' Fields common to every v1 response; each subclass adds only its own data property.
''' </summary>
Public MustInherit Class BaseResponsePOCO

    Public Property code As Integer

    Public Property message As String

    Public Property request_id As String

End Class
End Namespace
