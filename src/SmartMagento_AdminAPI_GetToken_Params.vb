''' <summary>
''' Holds the username and password sent to request a Magento admin token.
''' </summary>
Public Class SmartMagento_AdminAPI_GetToken_Params

    Public Property username As String
    Public Property password As String

End Class
