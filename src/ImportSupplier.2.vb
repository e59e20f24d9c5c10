''' <summary>
''' Carries one supplier record for import as a flat set of string properties covering identity,
''' billing contact details, tax registration and e-invoice registration and address data. Every
''' property has an initializer, so a new instance holds String.Empty or a fixed default rather than
''' Nothing. Yes/no settings such as IsActive, IsGSTRegister and the e-invoice validation switches
''' are the strings "Y" or "N" rather than Boolean, so consumers must compare text. Non-empty
''' defaults include "CASH" for the term, "NA" for both group IDs, "ALL" for FastOrderDataSource and
''' "BRN" for the e-invoice registration type.
''' </summary>
Public Class ImportSupplier
    Public Property AcSupplierID As String = String.Empty
    Public Property AcSupplierName As String = String.Empty
    Public Property AcSupplierNickName As String = String.Empty
    Public Property AcTermID As String = "CASH"
    Public Property AcCurrencyID As String = String.Empty
    Public Property AcSupGroupID As String = "NA"
    Public Property AcSupUDGroupID As String = "NA"
    Public Property BillingAddress1 As String = String.Empty
    Public Property BillingAddress2 As String = String.Empty
    Public Property BillingAddress3 As String = String.Empty
    Public Property BillingAddress4 As String = String.Empty
    Public Property BillingTel1 As String = String.Empty
    Public Property BillingTel2 As String = String.Empty
    Public Property BillingFax1 As String = String.Empty
    Public Property BillingFax2 As String = String.Empty
    Public Property BillingPostalCode As String = String.Empty
    Public Property BillingContact1 As String = String.Empty
    Public Property BillingContact2 As String = String.Empty
    Public Property BillingEmail As String = String.Empty
    Public Property BillingHomePage As String = String.Empty
    Public Property BillingBankAccountInfo As String = String.Empty
    Public Property IsActive As String = "Y"
    Public Property Notes As String = String.Empty
    Public Property IsGSTRegister As String = "N"
    Public Property GSTRegisterNumber As String = String.Empty
    Public Property BusinessRegisterNumber As String = String.Empty
    Public Property IsGSTSelfBilled As String = "N"
    Public Property GSTSelfBilledApprovalNumber As String = String.Empty
    Public Property AcTaxID As String = String.Empty
    Public Property PurchasePriceIsGSTInclusive As String = "N"
    Public Property AcUserID As String = "PROCESS MANAGER"
    Public Property TaxSLTRegistrationNo As String = String.Empty
    Public Property TaxSVTRegistrationNo As String = String.Empty
    Public Property AcTaxIDSST As String = String.Empty
    Public Property SSTExemptionCertNumber As String = String.Empty
    Public Property FastOrderDataSource As String = "ALL"
    Public Property EInvoiceRegName As String = String.Empty
    Public Property EInvoiceRegTIN As String = String.Empty
    Public Property EInvoiceRegNumber As String = String.Empty
    Public Property EInvoiceIsMalaysian As String = "Y"
    Public Property EInvoiceRegType As String = "BRN"
    Public Property EInvoiceRegNumber_NRIC As String = String.Empty
    Public Property EInvoiceRegNumber_PASSPORT As String = String.Empty
    Public Property EInvoiceRegNumber_BRN As String = String.Empty
    Public Property EInvoiceRegNumber_ARMY As String = String.Empty
    Public Property EInvoiceRegSSTNumber As String = String.Empty
    Public Property EInvoiceRegTourismTaxRegNumber As String = String.Empty
    Public Property EInvoiceRegEmail As String = String.Empty
    Public Property AcEInvoiceSupplierMSICID As String = String.Empty
    Public Property EInvoiceRegBusinessActivityDescription As String = String.Empty
    Public Property EInvoiceRegContactNumber As String = String.Empty
    Public Property EInvoiceAddressLine0 As String = String.Empty
    Public Property EInvoiceAddressLine1 As String = String.Empty
    Public Property EInvoiceAddressLine2 As String = String.Empty
    Public Property EInvoiceAddressPostalZone As String = String.Empty
    Public Property EInvoiceAddressCityName As String = String.Empty
    Public Property AcEInvoiceAddressStateID As String = String.Empty
    Public Property AcEInvoiceAddressCountryID As String = String.Empty
    Public Property EInvoiceIsEnabledTINValidation As String = "N"
    Public Property EInvoiceIsEnabledAutoTINValidation As String = "N"
    Public Property EInvoiceIsSelfBilledSupplier As String = "N"
End Class
