''' <summary>
''' Reply to an order create: Status "0" on success, the message, and the order as stored.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Response
    Public Property Status As String
    Public Property Message As String
    Public Property Data As SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data
End Class

''' <summary>
''' Reply to an order confirm: Status "0" on success, the message, and the confirmed order.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Confirm_Response
    Public Property Status As String
    Public Property Message As String
    Public Property Data As SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data
End Class

''' <summary>
''' Delivery address block of an order create; the cash sales export sends it empty.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_DeliverTo
End Class

''' <summary>
''' Delivery address block of a created order; nothing of it is read.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_DeliverTo
End Class

''' <summary>
''' Delivery address block of a confirmed order; nothing of it is read.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data_DeliverTo
End Class
