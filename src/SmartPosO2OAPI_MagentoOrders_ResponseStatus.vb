''' <summary>
''' Carries an error code, a message and a stack trace as text.
''' </summary>
Public Class SmartPosO2OAPI_MagentoOrders_ResponseStatus
    Public Property ErrorCode As String
    Public Property Message As String
    Public Property StackTrace As String

End Class
