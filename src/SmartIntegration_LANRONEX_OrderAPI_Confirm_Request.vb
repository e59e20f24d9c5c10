''' <summary>
''' Request body naming the order and company code to confirm.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Confirm_Request
    Public Property OrderID As String
    Public Property CompCode As String
End Class
