''' <summary>
''' Identifies the member on a confirmed order, with every field held as text.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data_Member
    Public Property Member As String
    Public Property MemberNo As String
    Public Property NRICNo As String
End Class
