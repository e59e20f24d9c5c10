''' <summary>
''' Wraps a list of advance sales headers; the list is Nothing until assigned and is stored by
''' reference, not copied.
''' </summary>
Public Class ALROVIK_POS_C1_SalesOrder

    Private _POSAdvanceSales As List(Of ALROVIK_POSAdvanceSales_Master)

    Public Property POSAdvanceSales As List(Of ALROVIK_POSAdvanceSales_Master)
        Get
            Return _POSAdvanceSales
        End Get
        Set(value As List(Of ALROVIK_POSAdvanceSales_Master))
            _POSAdvanceSales = value
        End Set
    End Property

End Class
