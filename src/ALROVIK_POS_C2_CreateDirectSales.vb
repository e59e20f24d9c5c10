''' <summary>
''' Wraps a list of ALROVIK_POSDirectSales_Master entries; the list is Nothing until assigned and is
''' stored by reference, not copied.
''' </summary>
Public Class ALROVIK_POS_C2_CreateDirectSales

    Private _POSDirectSales As List(Of ALROVIK_POSDirectSales_Master)

    Public Property POSDirectSales As List(Of ALROVIK_POSDirectSales_Master)
        Get
            Return _POSDirectSales
        End Get
        Set(value As List(Of ALROVIK_POSDirectSales_Master))
            _POSDirectSales = value
        End Set
    End Property

End Class
