''' <summary>
''' One CalteVan store customer as saved to AcCalteVanCustomerM. The SG_ fields are copied from the
''' store API; the addresses are AcCalteVanCustomerD rows under the same AcCalteVanCustomerMID.
''' </summary>
Public Class AcCalteVanCustomerM

    Public Property AcCalteVanCustomerMID As String
    Public Property AcCalteVanStoreID As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' Nothing here sets it; it starts empty so the save procedure receives a value.
    ''' </summary>
    Public Property AcCustomerID As String = String.Empty
    Public Property SG_CustomerID As Integer
    Public Property SG_BirthdayDate As Date
    Public Property SG_DateAdded As Date
    Public Property SG_CustomerGroup As String
    Public Property SG_CustomerGroupID As Integer
    Public Property SG_Email As String
    Public Property SG_Gender As String
    Public Property SG_Name As String
    Public Property SG_RewardPoints As String
    Public Property SG_Status As String
    Public Property SG_Telephone As String
    Public Property SG_TransactionTotals As String
    Public Property UserID As String
    Public Property IsActive As String

End Class

''' <summary>
''' One address of a CalteVan store customer, as saved to AcCalteVanCustomerD.
''' </summary>
Public Class AcCalteVanCustomerD

    Public Property AcCalteVanCustomerDID As String
    Public Property AcCalteVanCustomerMID As String
    Public Property AcCalteVanStoreID As String
    Public Property AcCompanyID As String
    Public Property SG_CustomerID As Integer
    Public Property SG_Address_1 As String
    Public Property SG_Address_2 As String
    Public Property SG_AddressID As Integer
    Public Property SG_City As String
    Public Property SG_Company As String
    Public Property SG_CompanyID As String
    Public Property SG_Country As String
    Public Property SG_Country_ID As String
    Public Property SG_FirstName As String
    Public Property SG_LastName As String
    Public Property SG_Postcode As String
    Public Property SG_Telephone_2 As String
    Public Property SG_Zone As String
    Public Property SG_Zone_Code As String
    Public Property SG_Zone_ID As String
    ''' <summary>
    ''' Nothing here sets it; it starts empty so the save procedure receives a value.
    ''' </summary>
    Public Property SG_TaxID As String = String.Empty
    Public Property UserID As String

End Class
