''' <summary>
''' Settings of the INCard loyalty merchant (a row of AcINCardMerchantStore): the API URL and the
''' merchant user that logs in and signs every command as WhoAmI.
''' </summary>
Public Class SmartINCardMerchantStore
    Public Property AcINCardMerchantStoreID As String
    Public Property INCardMerchantAPIURL As String
    Public Property INCardMerchantWhoAmI As String
    Public Property INCardMerchantUserName As String
    Public Property INCardMerchantPassword As String

    ''' <summary>
    ''' Each column named here must exist in the row. A DBNull value becomes an empty string
    ''' through ToString.
    ''' </summary>
    Public Sub New(ByVal oRow As DataRow)
        AcINCardMerchantStoreID = oRow("AcINCardMerchantStoreID").ToString
        INCardMerchantAPIURL = oRow("INCardMerchantAPIURL").ToString
        INCardMerchantWhoAmI = oRow("INCardMerchantWhoAmI").ToString
        INCardMerchantUserName = oRow("INCardMerchantUserName").ToString
        INCardMerchantPassword = oRow("INCardMerchantPassword").ToString
    End Sub
End Class
