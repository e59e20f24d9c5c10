Imports System.Net

Namespace Shopify

    ''' <summary>
    ''' One page of a paged GraphQL connection: its nodes and the pageInfo that leads to the next
    ''' page.
    ''' </summary>
    Public Class ShopifyPage(Of T)
        Public Property Items As New List(Of T)
        Public Property HasNextPage As Boolean
        Public Property EndCursor As String = String.Empty
    End Class

    ''' <summary>A Shopify product with its first page of variants.</summary>
    Public Class ShopifyProduct
        Public Property GID As String = String.Empty
        Public Property LegacyID As Long
        Public Property Title As String = String.Empty
        Public Property Handle As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property HasOnlyDefaultVariant As Boolean
        Public Property CreatedAt As DateTime
        Public Property UpdatedAt As DateTime
        Public Property Variants As New List(Of ShopifyVariant)
        Public Property VariantsHasNextPage As Boolean
        Public Property VariantsEndCursor As String = String.Empty
        Public Property RawJson As String = String.Empty
    End Class

    ''' <summary>A product variant with its inventory item.</summary>
    Public Class ShopifyVariant
        Public Property GID As String = String.Empty
        Public Property LegacyID As Long
        Public Property Title As String = String.Empty
        Public Property SKU As String = String.Empty
        Public Property Barcode As String = String.Empty
        Public Property Price As Decimal
        Public Property CompareAtPrice As Decimal?
        Public Property Position As Integer
        Public Property InventoryItemGID As String = String.Empty
        Public Property InventoryPolicy As String = String.Empty
        Public Property Tracked As Boolean
        ''' <summary>The selected options as "Name: Value", joined with " / ".</summary>
        Public Property Options As String = String.Empty
        Public Property DuplicateSkuCount As Integer
        Public Property CreatedAt As DateTime
        Public Property UpdatedAt As DateTime
        Public Property RawJson As String = String.Empty
    End Class

    ''' <summary>One line item of an order, in shop money.</summary>
    Public Class ShopifyOrderLine
        Public Property GID As String = String.Empty
        ''' <summary>1-based position of the line within the order.</summary>
        Public Property ItemNo As Integer
        Public Property Name As String = String.Empty
        Public Property SKU As String = String.Empty
        Public Property VariantTitle As String = String.Empty
        Public Property ProductGID As String = String.Empty
        Public Property VariantGID As String = String.Empty
        Public Property Quantity As Integer
        Public Property CurrentQuantity As Integer
        Public Property OriginalUnitPrice As Decimal
        Public Property OriginalTotal As Decimal
        Public Property DiscountAllocated As Decimal
        ''' <summary>OriginalTotal less DiscountAllocated.</summary>
        Public Property LineNet As Decimal
        Public Property TaxRate As Decimal
        Public Property TaxTotal As Decimal
        Public Property Taxable As Boolean
        Public Property IsGiftCard As Boolean
        Public Property RequiresShipping As Boolean
        Public Property RawJson As String = String.Empty
    End Class

    ''' <summary>One payment transaction of an order.</summary>
    Public Class ShopifyOrderTransaction
        Public Property Kind As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property Gateway As String = String.Empty
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' The reply of the client-credentials token request. It widens to its access token, the
    ''' value a token persist handler stores.
    ''' </summary>
    Public Class ShopifyTokenResult
        Public Property AccessToken As String = String.Empty
        Public Property Scope As String = String.Empty
        Public Property ExpiresIn As Integer

        Public Shared Widening Operator CType(ByVal paramToken As ShopifyTokenResult) As String
            If paramToken Is Nothing Then Return Nothing
            Return paramToken.AccessToken
        End Operator
    End Class

    ''' <summary>
    ''' A failed Shopify call: its kind and the Shopify or HTTP code.
    ''' </summary>
    Public Class ShopifyApiException
        Inherits Exception

        Private ReadOnly FKind As ShopifyErrorKind
        Private ReadOnly FShopifyCode As String

        Public ReadOnly Property Kind As ShopifyErrorKind
            Get
                Return FKind
            End Get
        End Property

        Public ReadOnly Property ShopifyCode As String
            Get
                Return FShopifyCode
            End Get
        End Property

        ''' <summary>
        ''' paramHttpStatus and paramRawBody are taken as SmartShopifyGraphQLClient passes them; nothing reads them.
        ''' </summary>
        Public Sub New(ByVal paramKind As ShopifyErrorKind, ByVal paramShopifyCode As String, ByVal paramHttpStatus As Integer,
                       ByVal paramMessage As String, ByVal paramRawBody As String)
            MyBase.New(paramMessage)
            FKind = paramKind
            FShopifyCode = If(paramShopifyCode, String.Empty)
        End Sub

        Public Sub New(ByVal paramKind As ShopifyErrorKind, ByVal paramMessage As String, ByVal paramInner As WebException)
            MyBase.New(paramMessage, paramInner)
            FKind = paramKind
            FShopifyCode = paramInner.Status.ToString()
        End Sub
    End Class

    ''' <summary>
    ''' The URL, bodies, status, served API version, query cost and throttle state of the most
    ''' recent GraphQL attempt.
    ''' </summary>
    Public Class Shopify_RequestDebugInfo
        Public Property RequestUrl As String = String.Empty
        Public Property LastRequestJson As String = String.Empty
        Public Property LastResponseJson As String = String.Empty
        Public Property LastHttpStatus As Integer
        Public Property LastServedApiVersion As String = String.Empty
        Public Property LastRequestedQueryCost As Integer
        Public Property LastActualQueryCost As Integer
        Public Property LastThrottleMaximumAvailable As Double
        Public Property LastThrottleCurrentlyAvailable As Double
        Public Property LastThrottleRestoreRate As Double
        Public Property ThrottleRetryCount As Integer
        ''' <summary>The path of each withheld customer-data field of the last response.</summary>
        Public Property LastWithheldPaths As New List(Of String())
    End Class

End Namespace
