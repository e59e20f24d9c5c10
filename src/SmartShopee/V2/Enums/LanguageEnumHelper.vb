' Turns a LanguageEnum member into its name. For zh_Hant and zh_Hans, the underscore becomes a
' hyphen, giving zh-Hant and zh-Hans.
Namespace SmartShopee.V2.Enums
Public Class LanguageEnumHelper

    Public Shared Function GetNames(enumValue As LanguageEnum) As String
        Dim result As String = String.Empty
        Select Case enumValue
            Case LanguageEnum.zh_Hant
                result = System.Enum.GetName(GetType(LanguageEnum), enumValue).Replace("_", "-")
            Case LanguageEnum.zh_Hans
                result = System.Enum.GetName(GetType(LanguageEnum), enumValue).Replace("_", "-")
            ' Other members keep their declared name unchanged. A value with no defined member
            ' returns Nothing.
            Case Else
                result = System.Enum.GetName(GetType(LanguageEnum), enumValue)
        End Select
        Return result
    End Function

End Class
End Namespace
