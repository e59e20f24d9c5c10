' A data-only class of public auto-implemented properties with no logic, so every value is
' whatever the caller or a serializer assigns; value-type fields start at 0 or False and
' reference-type fields start as Nothing.
Namespace Xilnex.POCO
    Public Class Item
        Public Property id As Integer
        ''' <summary>
        ''' Kept as a String, so no date parsing or validation happens here; businessDateTime below
        ''' behaves the same way.
        ''' </summary>
        Public Property salesDate As String
        Public Property itemId As Integer
        Public Property itemCode As String
        Public Property alternateLookup As String
        Public Property itemName As String
        Public Property itemType As String
        Public Property model As String
        Public Property description As String
        Public Property brand As String
        ''' <summary>
        ''' unitPrice, quantity, profit and cost are set independently, and nothing here keeps them
        ''' consistent with one another.
        ''' </summary>
        Public Property unitPrice As Decimal
        Public Property quantity As Decimal
        Public Property profit As Decimal
        Public Property cost As Decimal
        ''' <summary>
        ''' Unlike discountPercentage, which is a Decimal, this discount is held as free text.
        ''' </summary>
        Public Property advanceDiscount As String
        Public Property discountPercentage As Decimal
        Public Property instoreOutlet As String
        ''' <summary>
        ''' A reference-type property with no initializer, so it is Nothing until assigned and
        ''' callers must check before use.
        ''' </summary>
        Public Property priceSchemes As PriceSchemes
        Public Property uniqueId As String
        Public Property matrixId As String
        Public Property matrixBarcode As String
        Public Property matrixX As String
        Public Property matrixY As String
        Public Property salesPerson As String
        ''' <summary>
        ''' Not derived from unitPrice times quantity; the class stores whatever subtotal is
        ''' supplied.
        ''' </summary>
        Public Property subtotal As Decimal
        Public Property taxCode As String
        Public Property gstPercentage As Decimal
        Public Property gstAmount As Decimal
        ''' <summary>
        ''' Only a flag; gstAmount and totalTaxAmount are not recalculated when it changes.
        ''' </summary>
        Public Property gstInclusive As Boolean
        Public Property enterPrice As Decimal
        Public Property scanCode As String
        Public Property remark As String
        Public Property deliveryQuantity As Decimal
        Public Property discountAmount As Decimal
        Public Property category As String
        Public Property pcid As String
        Public Property salesType As String
        Public Property promoGroup As String
        Public Property businessDateTime As String
        Public Property voucherNumber As String
        ''' <summary>
        ''' These fifteen String slots carry no meaning within this class and default to Nothing.
        ''' </summary>
        Public Property customValueOne As String
        Public Property customValueTwo As String
        Public Property customValueThree As String
        Public Property customValueFour As String
        Public Property customValueFive As String
        Public Property customValueSix As String
        Public Property customValueSeven As String
        Public Property customValueEight As String
        Public Property customValueNine As String
        Public Property customValueTen As String
        Public Property customValueEleven As String
        Public Property customValueTwelve As String
        Public Property customValueThirteen As String
        Public Property customValueFourteen As String
        Public Property customValueFifteen As String
        Public Property discountRemark As String
        Public Property totalTaxAmount As Decimal
        Public Property isServiceCharge As Boolean
        Public Property isPrint As Boolean
        ''' <summary>
        ''' Held as a String rather than a number, so any ordering by it is textual.
        ''' </summary>
        Public Property itemIndex As String
        Public Property foc As Boolean
        Public Property serviceChargePercentage As Decimal
        Public Property stockType As String
        Public Property orderSource As String
        Public Property deliveryType As String
        Public Property totalBillLevelDiscountAmount As Decimal
        ' Property for subItems
        Public Property subItems As List(Of Object)
    End Class


End Namespace
