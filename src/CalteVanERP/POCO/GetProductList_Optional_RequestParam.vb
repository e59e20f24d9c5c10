Namespace CalteVanERP.POCO
    ''' <summary>
    ''' Optional filters for the product list. The price bounds are Nullable so that Nothing means
    ''' no bound, which differs from a bound of 0. Being Integer, they take whole amounts only, so a
    ''' bound like 19.90 cannot be set. The text filters are Nothing when unused.
    ''' </summary>
    Public Class GetProductList_Optional_RequestParam
        ''' <summary>
        ''' The starting range of the product price.<br />
        ''' Use in conjunction with either price_to or both fields for the price range filter.
        ''' </summary>
        ''' <returns></returns>
        Public Property price_from As System.Nullable(Of Integer)

        ''' <summary>
        ''' The end range of the product price. <br />
        ''' Use in conjunction with either price_from or both fields for the price range filter.
        ''' </summary>
        ''' <returns></returns>
        Public Property price_to As System.Nullable(Of Integer)

        ''' <summary>
        ''' Filter based on a product type.<br /><br />
        ''' Values:<br />
        ''' simple - A simple item with no any special options<br />
        ''' configurable - Contain options that customer can select before adding the item into the cart<br />
        ''' bundle - A kit product which contains simple items. A bundled item can also contain a configurable product as an item<br />
        ''' child_bundle - A child item that is contained in a kit
        ''' </summary>
        ''' <returns></returns>
        Public Property product_type As String

        ''' <summary>
        ''' Name of the product to be searched.<br />
        ''' Example - Venom I, Table, Green Glasses
        ''' </summary>
        ''' <returns></returns>
        Public Property name As String

        ''' <summary>
        ''' Stock keeping unit (SKU) of the product.<br />
        ''' Example - ACCF3721001-001, #33030001, WS-193
        ''' </summary>
        ''' <returns></returns>
        Public Property sku As String

        ''' <summary>
        ''' Product brand of the product to be searched.<br />
        ''' Example - ICT, Datis, Ajax
        ''' </summary>
        ''' <returns></returns>
        Public Property brand As String

        ''' <summary>
        ''' Start and end of the last-update window (yyyy-MM-dd HH:mm:ss), set through
        ''' SetUpdateDateFrom and SetUpdateDateTo; Nothing sends no bound.
        ''' </summary>
        Public Property update_date_from As String
        Public Property update_date_to As String

        Public Function SetUpdateDateFrom(dateFromParam As Date) As String
            update_date_from = dateFromParam.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return update_date_from
        End Function

        Public Function SetUpdateDateTo(dateToParam As Date) As String
            update_date_to = dateToParam.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return update_date_to
        End Function
    End Class
End Namespace
