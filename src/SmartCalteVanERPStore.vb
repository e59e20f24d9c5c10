''' <summary>
''' Settings for one CalteVan ERP store. A store made with the parameterless constructor starts
''' with company HQ and active flag Y.
''' </summary>
Public Class SmartCalteVanERPStore
    Public Property AcCalteVanERPStoreID As String
    Public Property AcCalteVanERPStoreDesc As String
    Public Property AcCompanyID As String
    Public Property IsActive As String
    '----------------------------------------
    Public Property StoreEmail As String
    Public Property SecretKey As String
    Public Property PartnerToken As String
    Public Property AccessToken As String
    ''' <summary>
    ''' How many detail requests the batch downloads keep in flight at once.
    ''' </summary>
    Public Property OrderDownloadAsyncLimit As Integer

    Public Sub New()
        AcCalteVanERPStoreID = String.Empty
        AcCalteVanERPStoreDesc = String.Empty
        AcCompanyID = "HQ"
        IsActive = "Y"
        '----------------------------------------
        StoreEmail = String.Empty
        SecretKey = String.Empty
        PartnerToken = "YOUR_PARTNER_TOKEN"
        AccessToken = String.Empty
        OrderDownloadAsyncLimit = DefaultOrderDownloadAsyncLimit
    End Sub
    ''' <summary>
    ''' Each column named here must exist in the row, or an exception is raised. A DBNull value
    ''' becomes an empty string through ToString.
    ''' </summary>
    Public Sub New(ByVal oRow As DataRow)
        With Me
            AcCalteVanERPStoreID = oRow("AcCalteVanERPStoreID").ToString
            AcCalteVanERPStoreDesc = oRow("AcCalteVanERPStoreDesc").ToString
            AcCompanyID = oRow("AcCompanyID").ToString
            IsActive = oRow("IsActive").ToString
            '----------------------------------------
            StoreEmail = oRow("StoreEmail").ToString
            SecretKey = oRow("SecretKey").ToString
            PartnerToken = oRow("PartnerToken").ToString
            AccessToken = oRow("AccessToken").ToString
            OrderDownloadAsyncLimit = Convert.ToInt32(oRow("SGE_OrderDownloadAsyncLimit"))
        End With
    End Sub

    Public Const DefaultOrderDownloadAsyncLimit As Integer = 5
End Class
