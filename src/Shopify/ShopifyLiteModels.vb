' Plain data models for orders, inventory levels and inventory-set outcomes, with no loading or
' saving logic of their own. ShopifyOrder holds order fields plus lists of lines and transactions.
' Its computed properties derive summaries from those lists on each read, and the payment
' summaries first filter transactions through the shared IsPayment test. The inventory classes use
' nullable quantities. The result class exposes its first user error through two read-only
' shortcuts.
Namespace Shopify

    ''' <summary>
    ''' A lightweight Shopify order — just the fields the order viewer needs.
    ''' Lines and transactions are kept as plain lists, with computed payment summaries.
    ''' </summary>
    Public Class ShopifyOrder

        Public Property GID As String = String.Empty   ' Shopify global ID
        Public Property LegacyID As Long               ' numeric order ID
        Public Property Name As String = String.Empty
        Public Property Number As Integer
        Public Property CreatedAt As DateTime
        Public Property ProcessedAt As DateTime
        Public Property UpdatedAt As DateTime
        Public Property UpdatedAtUtc As DateTime       ' UTC

        Public Property CancelledAt As Nullable(Of DateTime)
        Public Property CancelReason As String = String.Empty
        Public Property ClosedAt As Nullable(Of DateTime)
        Public Property IsTest As Boolean
        Public Property SourceName As String = String.Empty
        Public Property ChannelName As String = String.Empty
        Public Property FinancialStatus As String = String.Empty
        Public Property FulfillmentStatus As String = String.Empty
        Public Property FullyPaid As Boolean
        Public Property TaxesIncluded As Boolean
        Public Property DutiesIncluded As Boolean
        Public Property Edited As Boolean

        Public Property CurrencyCode As String = String.Empty
        Public Property PresentmentCurrencyCode As String = String.Empty
        Public Property SubtotalPrice As Decimal
        Public Property TotalDiscounts As Decimal
        Public Property TotalShippingPrice As Decimal
        Public Property TotalTax As Decimal
        Public Property TotalTip As Decimal
        Public Property TotalDuties As Decimal
        Public Property TotalAdditionalFees As Decimal
        Public Property TotalPrice As Decimal
        Public Property TotalRefunded As Decimal
        Public Property RefundCount As Integer

        Public Property ShippingTitle As String = String.Empty
        Public Property ShippingCode As String = String.Empty
        Public Property ShippingPrice As Decimal
        Public Property ShippingDiscount As Decimal
        Public Property ShippingTax As Decimal

        ''' <summary>
        ''' Starts as an empty list, so Gateways and HasNonCashTender can loop at once; any
        ''' replacement list must not be Nothing.
        ''' </summary>
        Public Property Transactions As New List(Of ShopifyOrderTransaction)

        Public Property CustomerGID As String = String.Empty  ' Shopify customer global ID
        Public Property CustomerName As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property Phone As String = String.Empty

        Public Property ShipToName As String = String.Empty
        Public Property ShipToCompany As String = String.Empty
        Public Property ShipToAddress1 As String = String.Empty
        Public Property ShipToAddress2 As String = String.Empty
        Public Property ShipToCity As String = String.Empty
        Public Property ShipToProvince As String = String.Empty
        Public Property ShipToProvinceCode As String = String.Empty
        Public Property ShipToZip As String = String.Empty
        Public Property ShipToCountryCode As String = String.Empty
        Public Property ShipToPhone As String = String.Empty
        Public Property HasShippingAddress As Boolean

        Public Property BuyerTIN As String = String.Empty
        Public Property Note As String = String.Empty
        Public Property CustomAttributesJson As String = String.Empty

        ''' <summary>
        ''' Starts empty, so HasGiftCardLine reads False until lines are added.
        ''' </summary>
        Public Property Lines As New List(Of ShopifyOrderLine)
        Public Property LinesTruncated As Boolean
        Public Property RawJson As String = String.Empty

        ''' <summary>
        ''' Needs non-null Status and Kind, since Equals is called on them directly. A transaction
        ''' counts only when both the status and the kind match, ignoring case; for example, status
        ''' "success" with kind "refund" is not a payment.
        ''' </summary>
        Public Shared Function IsPayment(ByVal t As ShopifyOrderTransaction) As Boolean
            Return t.Status.Equals("SUCCESS", StringComparison.OrdinalIgnoreCase) AndAlso
                   (t.Kind.Equals("SALE", StringComparison.OrdinalIgnoreCase) OrElse
                    t.Kind.Equals("CAPTURE", StringComparison.OrdinalIgnoreCase) OrElse
                    t.Kind.Equals("AUTHORIZATION", StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Gateways As String
            Get
                ' Builds a distinct list of gateways in the order they are first seen. For
                ' payments through "shopify_payments", then "gift_card", then "shopify_payments"
                ' again, it yields "shopify_payments, gift_card". With no payments it yields an
                ' empty string.
                Dim list As New List(Of String)
                For Each t In Transactions
                    ' Contains compares with case, so "Stripe" and "stripe" would both be listed.
                    If IsPayment(t) AndAlso t.Gateway <> String.Empty AndAlso Not list.Contains(t.Gateway) Then
                        list.Add(t.Gateway)
                    End If
                Next
                Return String.Join(", ", list)
            End Get
        End Property

        ''' <summary>True when any line is a gift card.</summary>
        Public ReadOnly Property HasGiftCardLine As Boolean
            Get
                For Each li In Lines
                    ' Stops at the first gift-card line found; an order with no lines gives False.
                    If li.IsGiftCard Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>True when the order was paid with a non-banking tender (store credit,
        ''' gift cards).</summary>
        Public ReadOnly Property HasNonCashTender As Boolean
            Get
                For Each t In Transactions
                    If IsPayment(t) Then
                        ' After lowercasing, "gift_card" must match the whole gateway, while store
                        ' credit matches as a substring in either spelling. For example, "Store
                        ' Credit" becomes "store credit" and returns True.
                        Dim g = t.Gateway.ToLower()
                        If g = "gift_card" OrElse g.Contains("store_credit") OrElse g.Contains("store credit") Then
                            Return True
                        End If
                    End If
                Next
                Return False
            End Get
        End Property

    End Class

    ''' <summary>Per-location inventory levels for a product's tracked variants.</summary>
    Public Class ShopifyInventoryLevel
        Public Property InventoryItemGID As String = String.Empty
        Public Property Tracked As Boolean
        Public Property Exists As Boolean
        Public Property IsActive As Boolean
        ''' <summary>
        ''' Nullable so that an absent value stays distinct from a real quantity of zero.
        ''' </summary>
        Public Property Available As Integer?
        Public Property OnHand As Integer?
    End Class

    ''' <summary>Outcome of an inventorySetQuantities mutation.</summary>
    Public Class ShopifyInventorySetResult
        Public Property Success As Boolean
        ''' <summary>
        ''' Stays Nothing unless a value is assigned, which keeps "no figure" apart from zero.
        ''' </summary>
        Public Property QuantityAfterChange As Integer?
        Public Property Delta As Integer?
        ''' <summary>
        ''' Each pair holds an error code in Key and its message in Value, as FirstErrorCode and
        ''' FirstErrorMessage read them.
        ''' </summary>
        Public Property UserErrors As New List(Of KeyValuePair(Of String, String))

        Public ReadOnly Property FirstErrorCode As String
            Get
                ' An empty error list returns an empty string instead of indexing past the end.
                If UserErrors.Count = 0 Then Return String.Empty
                Return UserErrors(0).Key
            End Get
        End Property

        Public ReadOnly Property FirstErrorMessage As String
            Get
                If UserErrors.Count = 0 Then Return String.Empty
                Return UserErrors(0).Value
            End Get
        End Property
    End Class

End Namespace
