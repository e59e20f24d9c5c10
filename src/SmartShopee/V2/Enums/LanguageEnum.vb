' Language codes numbered 0 to 5, with NONE as the zero default.
Namespace SmartShopee.V2.Enums
Public Enum LanguageEnum
    NONE = 0
    en = 1
    ms_my = 2
    zh_hans = 3
    th = 4
    zh_Hant = 5
End Enum
End Namespace
