''' <summary>
''' Carries customer master records as a request object: one batch identifier plus a list of flat
''' customer rows, extending the shared request base. The outer class only groups the rows. Each row
''' type holds text, date, integer and decimal fields with no logic of its own. The constructor
''' creates an empty list, so callers can add rows at once, and an untouched request holds zero rows
''' rather than Nothing.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcCustomer_Request
    Inherits MyWavePowerBI_RequestBase
    ''' <summary>
    ''' The constructor does not set this, so it stays Nothing until a caller assigns it.
    ''' </summary>
    Public Property batchId As String
    Public Property data As List(Of MyWavePowerBI_FinanceAPI_AcCustomer_Data_Request)
    Sub New()
        ' Creating the list here means data is not Nothing on a new instance, though the public
        ' setter can still replace it with Nothing.
        data = New List(Of MyWavePowerBI_FinanceAPI_AcCustomer_Data_Request)
    End Sub
End Class

''' <summary>
''' One customer row made only of auto-properties with no checks, so any value is kept exactly as
''' assigned, including Nothing for strings.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcCustomer_Data_Request
    Public Property AcCustomerID As String
    Public Property AcCustomerName As String
    Public Property AcTermID As String
    Public Property AcAreaID As String
    Public Property AcCusGroupID As String
    Public Property AcCusUDGroupID As String
    Public Property BillingAddress1 As String
    Public Property BillingAddress2 As String
    Public Property BillingAddress3 As String
    Public Property BillingAddress4 As String
    Public Property BillingTel1 As String
    Public Property BillingTel2 As String
    Public Property BillingFax1 As String
    Public Property BillingFax2 As String
    Public Property BillingPostalCode As String
    Public Property BillingContact1 As String
    Public Property BillingContact2 As String
    Public Property BillingEmail As String
    Public Property BillingHomePage As String
    ''' <summary>
    ''' Yes/no flags like this one are strings rather than Boolean, so their allowed values are not
    ''' enforced here.
    ''' </summary>
    Public Property IsActive As String
    Public Property Notes As String
    Public Property CreateBy As String
    ''' <summary>
    ''' Date is a value type, so an unset date holds DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer '20241101
    Public Property AcCustomerNickName As String '20241101
    Public Property DateOfBirth As Date '20241101
    Public Property IsMember As String '20241101
    Public Property Gender As String '20241101
    Public Property MemberNo As String '20241101
    Public Property MobileNo As String '20241101
    Public Property IdentityNo As String '20241101
    Public Property MemberJoinDate As Date '20241101
    Public Property MemberExpireDate As Date '20241101
    Public Property MemberMarriageDate As Date '20241101
    Public Property AcMemberEthnicID As String '20241101
    Public Property AcMemberIncomeID As String '20241101
    Public Property AcMemberOccupationID As String '20241101
    ''' <summary>
    ''' Unset Decimal amounts are 0, so an unset balance looks the same as a real zero.
    ''' </summary>
    Public Property MemberPointBalance As Decimal '20241101
    Public Property MemberPointAccumulated As Decimal '20241101
    Public Property PriceCode As String '20241101
    Public Property AcSalesmanID As String '20241101
    Public Property IsGSTRegister As String '20241101
    Public Property GSTRegisterNumber As String '20241101
    Public Property BusinessRegisterNumber As String '20241101
    Public Property AcCurrencyID As String '20241101
    Public Property IsAllowPrintStatement As String '20241101
    Public Property IsAllowExceedCreditTerm As String '20241101
    Public Property IsAllowExceedCreditLimit As String '20241101
    Public Property LocalCreditLimit As Decimal '20241101
    Public Property LocalBalanceAmount As Decimal '20241101
    Public Property AcTaxID As String '20241101
    Public Property IsAllowCreditSalesForPOS As String '20241101
    Public Property MemberNotes As String '20241101
    Public Property AcINCardPackageID As String '20241101
    Public Property TaxSLTRegistrationNo As String '20241101
    Public Property TaxSVTRegistrationNo As String '20241101
    Public Property AcTaxIDSST As String '20250515
    Public Property SSTExemptionCertNumber As String '20250515
    Public Property AcCustomerIDParentID As String '20250515
    Public Property AcStockPriceBookMID As String '20251120
End Class
