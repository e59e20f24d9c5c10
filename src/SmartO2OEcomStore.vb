''' <summary>
''' Settings of one O2O e-commerce (OpenCart) store, a row of AcO2OEcomStore: its ID, the shop's
''' base URL and the REST admin API key that SmartO2OEcomManager sends with every request.
''' </summary>
Public Class SmartO2OEcomStore
    Public Property AcO2OEcomStoreID As String
    Public Property O2OEcomAPIURL As String
    Public Property O2OEcomAPIKey As String

    ''' <summary>
    ''' Each column named here must exist in the row. A DBNull value becomes an empty string
    ''' through ToString.
    ''' </summary>
    Public Sub New(ByVal oRow As DataRow)
        AcO2OEcomStoreID = oRow("AcO2OEcomStoreID").ToString
        O2OEcomAPIURL = oRow("O2OEcomAPIURL").ToString
        O2OEcomAPIKey = oRow("O2OEcomAPIKey").ToString
    End Sub
End Class
