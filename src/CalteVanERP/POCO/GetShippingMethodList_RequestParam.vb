Namespace CalteVanERP.POCO

    ''' <summary>
    ''' For getting available shipping methods and prices, customer and shipping address information is required along with a list of products for the delivery.
    ''' </summary>
    Public Class GetShippingMethodList_RequestParam


        ''' <summary>
        ''' Customer ID that belongs to the shipping address.
        ''' </summary>
        Public Property customer_id As Integer

        ''' <summary>
        ''' ID of the shipping address where the items will be delivered.
        ''' </summary>
        Public Property shipping_address_id As Integer

        ''' <summary>
        ''' Array of products where the customer wants top place the delivery.
        ''' </summary>
        Public Property products As Product()

        ''' <summary>
        ''' Each entry is one product line, serialized as product_id and quantity. Listing the same
        ''' product twice sends two separate lines.
        ''' </summary>
        Public Class Product

            ''' <summary>
            ''' Unique product ID; Is an integer.
            ''' </summary>
            Public Property product_id As Integer

            ''' <summary>
            ''' How many items of the product will be delivered; Is an integer.
            ''' </summary>
            Public Property quantity As Integer

        End Class

    End Class

End Namespace
