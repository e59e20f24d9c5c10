' Order states stored as integers, with zero meaning None.
Namespace CalteVanERP.Enum
Public Enum OrderStatusEnum
    None = 0
    Unpaid = 1
    Cancelled = 2
    Completed = 3
    Paid = 4
    Processed = 5
End Enum
End Namespace
