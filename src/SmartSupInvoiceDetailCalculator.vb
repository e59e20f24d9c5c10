''' <summary>
''' Works out one document line from what was keyed in: unit price, quantity, discount and tax.
''' The discount type is text: amounts and percentages joined by "+", each percentage taken from
''' what is left ("10%+5" on 200 gives 20 + 5 = 25). With tax on, the unit price is read as
''' including or excluding the GST percent; the figures come both with and without GST. A numeric
''' tax input is the keyed GST amount of the line and replaces the worked-out one; the GST
''' adjustment is added to it. Local figures are the line's figures times its currency rate, each
''' rounded on its own. With rounding on, amounts are rounded to 2 places, halves away from zero.
''' </summary>
Public Class SmartSupInvoiceDetailCalculator

    Public ReadOnly Property ItemUnitPrice As Decimal
    Public ReadOnly Property ItemUnitPriceWithGST As Decimal
    Public ReadOnly Property ItemUnitPriceWithoutGST As Decimal
    Public ReadOnly Property ItemGrossTotal As Decimal
    Public ReadOnly Property ItemGrossTotalWithGST As Decimal
    Public ReadOnly Property ItemGrossTotalWithoutGST As Decimal
    Public ReadOnly Property ItemDiscountAmount As Decimal
    Public ReadOnly Property ItemDiscountAmountWithGST As Decimal
    Public ReadOnly Property ItemDiscountAmountWithoutGST As Decimal
    Public ReadOnly Property ItemTotalPrice As Decimal
    Public ReadOnly Property ItemTotalPriceWithGST As Decimal
    Public ReadOnly Property ItemTotalPriceWithoutGST As Decimal
    Public ReadOnly Property ItemGSTAmount As Decimal
    Public ReadOnly Property ItemTaxAmount As Decimal
    Public ReadOnly Property ItemLocalGrossTotal As Decimal
    Public ReadOnly Property ItemLocalGrossTotalWithGST As Decimal
    Public ReadOnly Property ItemLocalGrossTotalWithoutGST As Decimal
    Public ReadOnly Property ItemLocalDiscountAmount As Decimal
    Public ReadOnly Property ItemLocalDiscountAmountWithGST As Decimal
    Public ReadOnly Property ItemLocalDiscountAmountWithoutGST As Decimal
    Public ReadOnly Property ItemLocalTotalPrice As Decimal
    Public ReadOnly Property ItemLocalTotalPriceWithGST As Decimal
    Public ReadOnly Property ItemLocalTotalPriceWithoutGST As Decimal
    Public ReadOnly Property ItemLocalGSTAmount As Decimal
    Public ReadOnly Property ItemLocalTaxAmount As Decimal

    Private ReadOnly FIsRoundAmount As Boolean

    Public Sub New(ByVal paramItemUnitPriceInput As Decimal,
                   ByVal paramItemQuantity As Decimal,
                   ByVal paramItemDiscountType As String,
                   ByVal paramItemCurrencyRate As Decimal,
                   ByVal paramIsEnableTax As Boolean,
                   ByVal paramItemIsGSTInclusive As Boolean,
                   ByVal paramItemGSTPercent As Decimal,
                   ByVal paramItemTaxInput As String,
                   ByVal paramItemGSTAdjustmentAmount As Decimal,
                   ByVal paramIsRoundAmount As Boolean)
        FIsRoundAmount = paramIsRoundAmount
        Dim myPercent As Decimal = If(paramIsEnableTax, paramItemGSTPercent, Decimal.Zero)
        Dim myIsInclusive As Boolean = paramIsEnableTax AndAlso paramItemIsGSTInclusive

        ItemUnitPrice = paramItemUnitPriceInput
        If myIsInclusive Then
            ItemUnitPriceWithGST = paramItemUnitPriceInput
            ItemUnitPriceWithoutGST = paramItemUnitPriceInput * 100D / (100D + myPercent)
        Else
            ItemUnitPriceWithoutGST = paramItemUnitPriceInput
            ItemUnitPriceWithGST = paramItemUnitPriceInput * (100D + myPercent) / 100D
        End If

        ItemGrossTotal = DoRound(paramItemUnitPriceInput * paramItemQuantity)
        ItemDiscountAmount = DoRound(GetDiscountAmount(ItemGrossTotal, paramItemDiscountType))
        ItemTotalPrice = ItemGrossTotal - ItemDiscountAmount

        ' The GST of the line: keyed in, or worked out on the line total.
        Dim myKeyedTax As Decimal
        If paramIsEnableTax AndAlso Decimal.TryParse(paramItemTaxInput, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, myKeyedTax) Then
            ItemGSTAmount = myKeyedTax
        ElseIf myIsInclusive Then
            ItemGSTAmount = ItemTotalPrice - DoRound(ItemTotalPrice * 100D / (100D + myPercent))
        Else
            ItemGSTAmount = DoRound(ItemTotalPrice * myPercent / 100D)
        End If
        ItemGSTAmount += paramItemGSTAdjustmentAmount
        ItemTaxAmount = ItemGSTAmount

        If myIsInclusive Then
            ItemGrossTotalWithGST = ItemGrossTotal
            ItemDiscountAmountWithGST = ItemDiscountAmount
            ItemTotalPriceWithGST = ItemTotalPrice
            ItemTotalPriceWithoutGST = ItemTotalPrice - ItemGSTAmount
            ItemGrossTotalWithoutGST = DoRound(ItemGrossTotal * 100D / (100D + myPercent))
            ItemDiscountAmountWithoutGST = ItemGrossTotalWithoutGST - ItemTotalPriceWithoutGST
        Else
            ItemGrossTotalWithoutGST = ItemGrossTotal
            ItemDiscountAmountWithoutGST = ItemDiscountAmount
            ItemTotalPriceWithoutGST = ItemTotalPrice
            ItemTotalPriceWithGST = ItemTotalPrice + ItemGSTAmount
            ItemGrossTotalWithGST = DoRound(ItemGrossTotal * (100D + myPercent) / 100D)
            ItemDiscountAmountWithGST = ItemGrossTotalWithGST - ItemTotalPriceWithGST
        End If

        ItemLocalGrossTotal = DoRound(ItemGrossTotal * paramItemCurrencyRate)
        ItemLocalGrossTotalWithGST = DoRound(ItemGrossTotalWithGST * paramItemCurrencyRate)
        ItemLocalGrossTotalWithoutGST = DoRound(ItemGrossTotalWithoutGST * paramItemCurrencyRate)
        ItemLocalDiscountAmount = DoRound(ItemDiscountAmount * paramItemCurrencyRate)
        ItemLocalDiscountAmountWithGST = DoRound(ItemDiscountAmountWithGST * paramItemCurrencyRate)
        ItemLocalDiscountAmountWithoutGST = DoRound(ItemDiscountAmountWithoutGST * paramItemCurrencyRate)
        ItemLocalTotalPrice = DoRound(ItemTotalPrice * paramItemCurrencyRate)
        ItemLocalTotalPriceWithGST = DoRound(ItemTotalPriceWithGST * paramItemCurrencyRate)
        ItemLocalTotalPriceWithoutGST = DoRound(ItemTotalPriceWithoutGST * paramItemCurrencyRate)
        ItemLocalGSTAmount = DoRound(ItemGSTAmount * paramItemCurrencyRate)
        ItemLocalTaxAmount = DoRound(ItemTaxAmount * paramItemCurrencyRate)
    End Sub

    Private Function DoRound(ByVal paramAmount As Decimal) As Decimal
        If Not FIsRoundAmount Then Return paramAmount
        Return Math.Round(paramAmount, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' The discount a discount type gives on paramAmount: parts joined by "+", a part ending in
    ''' "%" is that percent of what is left, any other part is an amount. Empty or unreadable parts
    ''' give nothing.
    ''' </summary>
    Friend Shared Function GetDiscountAmount(ByVal paramAmount As Decimal, ByVal paramDiscountType As String) As Decimal
        Dim myLeft As Decimal = paramAmount
        For Each myPart As String In If(paramDiscountType, String.Empty).Split("+"c)
            Dim myText As String = myPart.Trim
            Dim myIsPercent As Boolean = myText.EndsWith("%")
            Dim myValue As Decimal
            If Decimal.TryParse(myText.TrimEnd("%"c), Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, myValue) Then
                myLeft -= If(myIsPercent, myLeft * myValue / 100D, myValue)
            End If
        Next
        Return paramAmount - myLeft
    End Function
End Class
