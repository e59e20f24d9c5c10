' Lists language codes written with underscores, with NONE as zero.
Namespace SmartShopee.V2.Enums

Public Enum LanguageEnum
    NONE
    en
    ms_my
    zh_hans
    th
End Enum

End Namespace
