''' <summary>
''' Carries an integer response status, set to zero on construction.
''' </summary>
Public Class SmartEInvoice_ValidateTaxpayerTIN_API_Response

    Public ResponseStatus As Integer

    Public Sub New()
        ResponseStatus = 0
    End Sub

End Class
