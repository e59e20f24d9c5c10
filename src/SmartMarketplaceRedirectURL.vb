''' <summary>
''' Holds two marketplace callback URLs as shared constants, and its private constructor prevents
''' creating instances.
''' </summary>
Public NotInheritable Class SmartMarketplaceRedirectURL

    Public Const ShopeeCallbackURL As String = "https://callback.example/marketplace/shopee/callback"
    Public Const LazadaCallbackURL As String = "https://callback.example/marketplace/lazada/callback"

    Private Sub New()
    End Sub

End Class
