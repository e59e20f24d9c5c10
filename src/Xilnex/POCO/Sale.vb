' Holds one sale record as a flat set of auto-implemented properties, with item and collection
' lists, two addresses and a client object. It carries no logic of its own, so every value is
' whatever a caller or deserializer assigns.
Imports ValbeRo.Xilnex.POCO

Namespace Xilnex.POCO
Public Class Sale

    ''' <summary>
    ''' The class never creates either list, so on a new instance both are Nothing until assigned;
    ''' check for that before iterating or adding.
    ''' </summary>
    Public Property items As List(Of Item)
    Public Property collection As List(Of Collection)

    Public Property id As Integer
    ''' <summary>
    ''' This value and the other date-time and pickupTime properties are kept as strings, so this
    ''' class neither parses nor checks any format.
    ''' </summary>
    Public Property dateTime As String
    Public Property recipientName As String
    Public Property clientId As String
    Public Property clientName As String
    ''' <summary>
    ''' Decimal amounts default to 0, and nothing ties them together. For example, balance,
    ''' grandTotal and totalQuantity are not derived from paid or items, so each must be set on its
    ''' own.
    ''' </summary>
    Public Property paid As Decimal
    Public Property balance As Decimal
    Public Property term As String
    Public Property cashier As String
    ''' <summary>
    ''' The billing and shipping addresses are independent properties, and nothing copies one into
    ''' the other.
    ''' </summary>
    Public Property billingAddress As Address
    Public Property shippingAddress As Address
    Public Property shippingRemark As String
    Public Property shipmentDateTime As String
    Public Property salesPerson As String
    Public Property shippingStatus As String
    Public Property status As String
    Public Property paymentStatus As String
    Public Property outlet As String
    Public Property confirmOutlet As String
    Public Property remark As String
    Public Property salesType As String
    Public Property discountPercentage As Decimal
    Public Property billDiscountAmount As Decimal
    Public Property taxPercentage As Decimal
    Public Property cost As Decimal
    Public Property profit As Decimal
    Public Property rounding As Decimal
    Public Property recipientContact As String
    Public Property netAmount As Decimal
    Public Property grandTotal As Decimal
    Public Property gstTaxAmount As Decimal
    Public Property exchangeRate As Decimal
    Public Property foreignTotalAmount As Decimal
    Public Property currencyCode As String
    Public Property siteId As String
    Public Property reference As String
    Public Property shipmentProvider As String
    Public Property businessDateTime As String
    Public Property customFieldValueOne As String
    Public Property customFieldValueTwo As String
    Public Property customFieldValueThree As String
    Public Property customFieldValueFour As String
    Public Property customFieldValueFive As String
    Public Property orderNo As String
    Public Property paxNumber As String
    Public Property orderSource As String
    Public Property deliveryType As String
    Public Property pickupTime As String
    Public Property orderStatus As String
    Public Property outletId As String
    Public Property salesOrderNo As String
    Public Property trackingLink As String
    Public Property trackingNumber As String
    ''' <summary>
    ''' This class does not fill clientId, clientName or customerEmail from client, so keep them
    ''' consistent yourself.
    ''' </summary>
    Public Property client As Client
    Public Property paymentFlowType As String
    Public Property customerAlternateLookup As String
    Public Property customerEmail As String
    Public Property totalBillDiscountAmount As Decimal
    Public Property cancelBy As String
    Public Property cancelRemark As String
    Public Property cancelOutlet As String
    Public Property cancelOutletId As String
    Public Property cancelDateTime As String
    Public Property totalQuantity As Decimal
End Class
End Namespace
