''' <summary>
''' Settings of one CalteVan store of the store REST API (a row of AcCalteVanStore): its ID, the
''' API base URL and the API key that SmartCalteVanManager sends with every request. The ERP API
''' has its own store, SmartCalteVanERPStore.
''' </summary>
Public Class SmartCalteVanStore
    Public Property AcCalteVanStoreID As String
    Public Property CalteVanAPIURL As String
    Public Property CalteVanAPIKey As String

    ''' <summary>
    ''' Each column named here must exist in the row. A DBNull value becomes an empty string
    ''' through ToString.
    ''' </summary>
    Public Sub New(ByVal oRow As DataRow)
        AcCalteVanStoreID = oRow("AcCalteVanStoreID").ToString
        CalteVanAPIURL = oRow("CalteVanAPIURL").ToString
        CalteVanAPIKey = oRow("CalteVanAPIKey").ToString
    End Sub
End Class
