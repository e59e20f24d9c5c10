' Defines the shape of a batched supplier request: an empty base class, a request type that pairs
' a batch identifier with a list of supplier records, and the record type holding each supplier's
' fields. The classes carry data only and have no behaviour of their own.
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports CsvHelper
Imports System.Web

#Region "Get Access Token, Request and Response"

''' <summary>
''' Declares no members, so derived requests inherit nothing from it. It only gives request types a
''' common base type.
''' </summary>
Public Class MyWavePowerBI_RequestBase

End Class

#End Region

''' <summary>
''' One request carries one batchId and any number of supplier records in data.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcSupplier_Request
    Inherits MyWavePowerBI_RequestBase

    Public Property batchId As String
    ''' <summary>
    ''' Initialised with New, so a freshly constructed request has an empty list ready for Add. The
    ''' public setter can still replace it, including with Nothing.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcSupplier_Data_Request)


End Class
''' <summary>
''' Holds one supplier's fields, mostly as strings. The class applies no validation, so every value
''' is stored as given.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcSupplier_Data_Request
    Public Property AcSupplierID As String
    Public Property AcSupplierName As String
    Public Property AcTermID As String
    Public Property AcCurrencyID As String
    Public Property AcSupGroupID As String
    Public Property AcSupUDGroupID As String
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
    ''' Yes/no style fields such as this one are typed String, not Boolean, so the class does not
    ''' restrict them to two values.
    ''' </summary>
    Public Property IsActive As String
    Public Property Notes As String
    Public Property CreateBy As String
    ''' <summary>
    ''' DateTime is a value type, so an unassigned CreateDate or EditDate holds DateTime.MinValue
    ''' rather than Nothing.
    ''' </summary>
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    Public Property Stamp As Int32
    Public Property IsGSTRegister As String
    Public Property GSTRegisterNumber As String
    Public Property BusinessRegisterNumber As String
    Public Property IsGSTSelfBilled As String
    Public Property GSTSelfBilledApprovalNumber As String
    Public Property AcTaxID As String
    Public Property AcSupplierNickName As String
    Public Property PurchasePriceIsGSTInclusive As String
    Public Property IsPurchaseStockBySKU As String
    Public Property BillingBankAccountInfo As String
    Public Property TaxSLTRegistrationNo As String
    Public Property TaxSVTRegistrationNo As String
    Public Property AcTaxIDSST As String
    Public Property SSTExemptionCertNumber As String
    Public Property IsAllowExceedCreditTerm As String
    Public Property IsAllowExceedCreditLimit As String
    ''' <summary>
    ''' Decimal amounts default to 0, so an unset limit or balance cannot be told apart from a real
    ''' zero.
    ''' </summary>
    Public Property LocalCreditLimit As Decimal
    Public Property LocalBalanceAmount As Decimal
    Public Property FastOrderDataSource As String
    Public Property SupplierExtraRemark1 As String
    Public Property SupplierExtraRemark2 As String
    Public Property SupplierExtraRemark3 As String
    Public Property SupplierExtraRemark4 As String
    Public Property SupplierExtraRemark5 As String
    Public Property SupplierExtraRemark6 As String
    Public Property SupplierExtraRemark7 As String
    Public Property SupplierExtraRemark8 As String
    Public Property SupplierExtraRemark9 As String
    Public Property SupplierExtraRemark10 As String
    Public Property IsEnablePurchaseBySupplierSKU As String
    Public Property IsEnablePurchaseByLocationZone As String
    Public Property AcLocationZoneID As String
    Public Property IsEnablePurchaseByMinimumOrderValue As String
    Public Property MinimumOrderValue As Decimal
    Public Property IsEnablePurchaseExpiry As String
    ''' <summary>
    ''' An unset PurchaseExpiryDays is 0, the same as an explicit zero.
    ''' </summary>
    Public Property PurchaseExpiryDays As Integer
    Public Property IsEnableVoidExpiredPurchase As String
    Public Property IsEnablePurchaseLimit As String
    Public Property LocalPurchaseLimit As Decimal
    Public Property LocalPurchaseBalance As Decimal

End Class
