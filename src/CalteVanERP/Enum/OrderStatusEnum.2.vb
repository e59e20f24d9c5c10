' Lists order states, with None first as the zero value.
Namespace CalteVanERP.Enum

Public Enum OrderStatusEnum
    None
    Unpaid
    Cancelled
    Completed
    Paid
    Processed
End Enum

End Namespace
