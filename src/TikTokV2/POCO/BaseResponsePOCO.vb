' Common response fields inherited by each response class; MustInherit prevents direct
' instantiation.
Namespace TikTokV2.POCO
Public MustInherit Class BaseResponsePOCO

    Public Property code As Integer

    Public Property message As String

    Public Property request_id As String

    Public Property JSONResult As String

End Class
End Namespace
