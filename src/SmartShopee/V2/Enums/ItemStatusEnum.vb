' Lists item states, with NONE first as the zero value.
Namespace SmartShopee.V2.Enums

Public Enum ItemStatusEnum
    NONE
    NORMAL
    BANNED
    DELETED
    UNLIST
End Enum

End Namespace
