' Plain data shapes for sales records: a client with two nested Address values and an
' IsoShippingDateTime, a set of price tiers, and one payment entry. They hold values only and run
' no logic. Every date and time field is a String, so nothing here parses dates or handles time
' zones.
Namespace Xilnex.POCO
    Public Class Address
        Public Property street As String
        Public Property city As String
        Public Property state As String
        Public Property zipcode As String
        Public Property country As String
    End Class

    ''' <summary>
    ''' Each price tier is a Decimal that defaults to zero, so an absent price and a real price of
    ''' zero look the same.
    ''' </summary>
    Public Class PriceSchemes
        Public Property manufacturerPrice As Decimal
        Public Property salePrice As Decimal
        Public Property employeePrice As Decimal
        Public Property wholesalePrice As Decimal
        Public Property customPrice As Decimal
        Public Property webPrice As Decimal
        Public Property webDealerPrice As Decimal
        Public Property cost As Decimal
    End Class

    ''' <summary>
    ''' Holds six date and time strings side by side with no parsing, and nothing here checks that
    ''' they agree with each other.
    ''' </summary>
    Public Class IsoShippingDateTime
        Public Property IsoPerformDate As String
        Public Property PerformDate As String
        Public Property PerformTime As String
        Public Property DateTimePerformDate As String
        Public Property PerformDateTime2 As String
        Public Property PerformDateTime As String
    End Class

    Public Class Client
        Public Property id As Integer
        Public Property name As String
        Public Property email As String
        Public Property contactNo As String
        Public Property alternateContactNo As String
        Public Property clientCode As String
        Public Property recipientContact As String
        Public Property recipientName As String
        ''' <summary>
        ''' The billing and shipping addresses are separate references that stay Nothing until set,
        ''' so check them before reading street or city.
        ''' </summary>
        Public Property billingAddress As Address
        Public Property shippingAddress As Address
        Public Property billingRemark As String
        Public Property shippingRemark As String
        Public Property shippingDateTime As String
        Public Property IsoShippingDateTime As IsoShippingDateTime
        Public Property type As String
        ''' <summary>
        ''' paymentTerms and individualDiscount are zero when unset.
        ''' </summary>
        Public Property paymentTerms As Decimal
        Public Property individualDiscount As Decimal
    End Class

    ''' <summary>
    ''' One payment line, in which amount, tenderAmount and change are separate Decimals; nothing
    ''' here derives one from another.
    ''' </summary>
    Public Class Collection
        Public Property amount As Decimal
        Public Property reference As String
        Public Property method As String
        ''' <summary>
        ''' id is an Integer, while clientID, invoiceID and salesOrderId are Strings, so those ids
        ''' compare as text rather than as numbers.
        ''' </summary>
        Public Property id As Integer
        Public Property clientID As String
        Public Property invoiceID As String
        Public Property outlet As String
        Public Property availableBalance As Decimal
        Public Property remarks As String
        Public Property salesOrderId As String
        ''' <summary>
        ''' isDeposit and isVoid default to False, so an unset flag reads as neither a deposit nor a
        ''' void.
        ''' </summary>
        Public Property isDeposit As Boolean
        Public Property cardType As String
        Public Property paymentDate As String
        Public Property isVoid As Boolean
        Public Property creditCardRate As Decimal
        Public Property siteId As Integer
        Public Property cardAppCode As String
        Public Property status As String
        Public Property receivedBy As String
        Public Property cardExpiry As String
        Public Property traceNumber As String
        Public Property remark As String
        Public Property tenderAmount As Decimal
        Public Property change As Decimal
        Public Property declarationSessionId As String
        Public Property eodLogId As String
        Public Property cardType2 As String
        Public Property cardType3 As String
        Public Property businessDate As String
        Public Property internalReferenceId As String
        Public Property usedDate As String
        Public Property prepaidCardNumber As String
        Public Property prepaidReferenceNumber As String
        ''' <summary>
        ''' exchangeRate is zero when unset, not one, so guard any arithmetic that divides by it.
        ''' </summary>
        Public Property exchangeRate As Decimal
        Public Property currencyCode As String
        Public Property foreignAmount As Decimal
        Public Property foreignGain As String
        Public Property cardLookup As String
        Public Property receivedByCashierName As String
    End Class
End Namespace
