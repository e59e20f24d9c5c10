''' <summary>
''' Carries one public integer response status, which stays zero until assigned.
''' </summary>
Public Class SmartEInvoice_ValidateTaxpayerTIN_API_Response
    Public ResponseStatus As Integer = 0
End Class
