' Groups a confirmed order's delivery target, line items and member. Items starts as an empty
' list, while DeliverTo and Member stay Nothing unless supplied.
Imports Newtonsoft.Json

Public Class SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data
    Public Property DeliverTo As SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data_DeliverTo
    Public Property Items As New List(Of SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data_Items)
    Public Property Member As SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data_Member

End Class
