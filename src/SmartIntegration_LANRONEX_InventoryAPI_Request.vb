''' <summary>
''' Holds inventory request parameters; Method defaults to "date", and the import task posts only
''' Method, FromDate, ToDate and Outlet.
''' </summary>
Public Class SmartIntegration_LANRONEX_InventoryAPI_Request
    Public Property Method As String
    Public Property SKU As String
    Public Property ToSKU As String

    Public Property Outlet As String
    Public Property FromDate As String
    Public Property ToDate As String
    Public Property Barcode As String
    Public Property RawBodyContent As New List(Of String)
    Public Sub New()
        Me.Method = "date"
    End Sub
End Class
