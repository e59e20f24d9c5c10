' Order statuses where NONE is 0 and later members count upward from 1.
Namespace SmartShopee.V2.Enums
Public Enum OrderStatusEnum
    NONE = 0
    UNPAID
    READY_TO_SHIP
    PROCESSED
    SHIPPED
    COMPLETED
    IN_CANCEL
    CANCELLED
    INVOICE_PENDING
End Enum
End Namespace
