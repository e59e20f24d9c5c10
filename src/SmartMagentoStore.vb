''' <summary>
''' Settings of one Magento store, a row of AcMagentoStore: its ID, the shop's base URL and the
''' admin user whose token SmartMagentoManager requests for the REST calls. The POS side of the
''' store is SmartPosO2OAPIStoreMagento.
''' </summary>
Public Class SmartMagentoStore
    Public Property AcMagentoStoreID As String
    Public Property MagentoAPIURL As String
    Public Property MagentoAPIUsername As String
    Public Property MagentoAPIPassword As String

    ''' <summary>
    ''' Each column named here must exist in the row. A DBNull value becomes an empty string
    ''' through ToString.
    ''' </summary>
    Public Sub New(ByVal oRow As DataRow)
        AcMagentoStoreID = oRow("AcMagentoStoreID").ToString
        MagentoAPIURL = oRow("MagentoAPIURL").ToString
        MagentoAPIUsername = oRow("MagentoAPIUsername").ToString
        MagentoAPIPassword = oRow("MagentoAPIPassword").ToString
    End Sub
End Class
