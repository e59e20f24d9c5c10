''' <summary>
''' Wraps a list of entries, each giving a store, a sales-capture value and a transaction date as
''' strings.
''' </summary>
Public Class ALROVIK_RequestSalesRecon
    Public Property entity As List(Of ALROVIK_RequestSalesRecon_Entity)

End Class

Public Class ALROVIK_RequestSalesRecon_Entity
    Public Property store As String
    Public Property salesCapture As String
    Public Property salesTransDate As String
End Class
