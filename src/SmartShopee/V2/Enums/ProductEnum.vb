' Item statuses and time-range options, each enum defaulting to its zero member.
Namespace SmartShopee.V2.Enums
Public Enum ItemStatusEnum
    NONE = 0
    NORMAL
    BANNED
    DELETED
    UNLIST
End Enum

Public Enum TimeRangeShopeeParamEnum
    none
    create_time
    update_time
End Enum
End Namespace
