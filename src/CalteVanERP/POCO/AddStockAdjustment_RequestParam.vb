Namespace CalteVanERP.POCO
    ''' <summary>
    ''' Body of a stock adjustment: the warehouse, the reason and notes, and the new quantity of
    ''' each item. Property names are the JSON keys.
    ''' </summary>
    Public Class AddStockAdjustment_RequestParam
        Public Property warehouse_id As Long
        Public Property reason As String
        Public Property notes As String
        Public Property products As Products()
    End Class

    ''' <summary>
    ''' One item line of a stock adjustment.
    ''' </summary>
    Public Class Products
        Public Property item_id As Long
        Public Property quantity As Integer
    End Class
End Namespace
