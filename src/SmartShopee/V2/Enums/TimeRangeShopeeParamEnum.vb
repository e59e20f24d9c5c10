' Lists the timestamp field names, with none as zero.
Namespace SmartShopee.V2.Enums

Public Enum TimeRangeShopeeParamEnum
    none
    create_time
    update_time
End Enum

End Namespace
