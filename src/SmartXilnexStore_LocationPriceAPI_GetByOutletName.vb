''' <summary>
''' Request of the location prices of one outlet (the outlet name is a path segment), read by
''' limit and offset.
''' </summary>
Public Class SmartXilnexStore_LocationPriceAPI_GetByOutletName_Params

    ''' <summary>
    ''' API EndPoint (Get)
    ''' </summary>
    Public ReadOnly Property APIEndPoint() As String
        Get
            ' The outlet name is not part of this text, so the full request path is built from
            ' this base and OutletName elsewhere.
            Return "/apps/v2/locationprices/outlet"
        End Get
    End Property

    Public Property OutletName As String
    Public Property Limit As Integer
    Public Property Offset As Integer

    ''' <summary>
    ''' The constructor takes the outlet name because a request is never built without one. With the
    ''' defaults set here, a request covers rows 0 to 99; a later page needs Offset raised, for
    ''' example to 100.
    ''' </summary>
    Public Sub New(ByVal paramOutletName As String)
        Me.OutletName = paramOutletName
        Me.Limit = 100
        Me.Offset = 0
    End Sub

End Class

Public Class SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data
    ''' <summary>
    ''' Both properties start as empty instances, so code reading them before any data is set gets
    ''' an empty list and a zero total, not Nothing.
    ''' </summary>
    Public Property locationPrices As New List(Of SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data_LocationPrices)
    Public Property metadata As New SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data_Metadata
End Class

Public Class SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data_Metadata
    Public Property total As Integer
End Class

''' <summary>
''' The price scheme of one item at the outlet.
''' </summary>
Public Class SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data_LocationPrices
    Public Property id As Long
    Public Property itemId As Long
    Public Property outlet As String
    ''' <summary>
    ''' outletId is text, while id and itemId are Long.
    ''' </summary>
    Public Property outletId As String
    Public Property markDownCount As Integer
    Public Property minimumProfitMargin As Decimal
    Public Property priceScheme As New SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data_LocationPrices_PriceScheme
End Class

Public Class SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data_LocationPrices_PriceScheme
    ''' <summary>
    ''' Every price is Decimal, so sums and comparisons of these values avoid binary floating-point
    ''' rounding.
    ''' </summary>
    Public Property salePrice As Decimal
    Public Property cost As Decimal
    Public Property customPrice As Decimal
    Public Property employeePrice As Decimal
    Public Property manufacturePrice As Decimal
    Public Property webDealerPrice As Decimal
    Public Property webPrice As Decimal
    Public Property wholesalePrice As Decimal
End Class
