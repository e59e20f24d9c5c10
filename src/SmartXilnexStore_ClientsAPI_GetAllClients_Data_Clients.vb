' Holds one client record as a flat set of read-write auto-properties with no logic, validation or
' methods of its own. Apart from the nested shipping and billing objects, every member starts at
' its type default: Nothing for strings, 0 for Long, Integer and Decimal. Callers fill and read
' the values directly.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraSpreadsheet.Model
Imports FlexCel.Core
Imports Lazop
Imports Lazop.Api
Imports Lazop.Api.Utils
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web

Public Class SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients

    Public Property currency As String
    ''' <summary>
    ''' Both buddyReferenceID and id are Long and default to 0, so an unset value cannot be told
    ''' apart from a real zero.
    ''' </summary>
    Public Property buddyReferenceID As Long
    Public Property buddyPoints As Decimal
    Public Property id As Long
    Public Property name As String
    Public Property alternateLookup As String
    Public Property priceScheme As String
    Public Property creditLimit As Decimal
    Public Property billingAddress As String
    Public Property shippingAddress As String
    ''' <summary>
    ''' Starts as a fresh instance so that reading its members on a new object does not hit a null
    ''' reference; assigning Nothing to the property replaces this default.
    ''' </summary>
    Public Property shipping As SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients_Shipping = New SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients_Shipping
    ''' <summary>
    ''' Starts as a fresh instance for the same reason as shipping, independent of it.
    ''' </summary>
    Public Property billing As SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients_Billing = New SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients_Billing
    Public Property code As String
    Public Property title As String
    Public Property email As String
    Public Property type As String
    Public Property group As String
    Public Property registrationCode As String
    Public Property gender As String
    ''' <summary>
    ''' Dates such as dob, createDate and the renew and expiry dates are kept as plain strings with
    ''' no parsing or format check, so any conversion is left to the caller.
    ''' </summary>
    Public Property dob As String
    Public Property ic As String
    Public Property nationality As String
    Public Property createdBy As String
    Public Property firstName As String
    Public Property lastName As String
    Public Property phone As String
    Public Property office As String
    Public Property mobile As String
    Public Property accountNumber As String
    Public Property alternateName As String
    Public Property alternateContact As String
    Public Property alternatePhone As String
    Public Property additionalInfo As String
    Public Property fax As String
    Public Property remarks As String
    Public Property billingRemarks As String
    Public Property shippingRemarks As String
    Public Property race As String
    Public Property category As String
    ''' <summary>
    ''' Yes-no style values such as active, allowAllOutlets and gstInclusive are strings rather than
    ''' Boolean, so callers must compare text, and nothing here limits which values they hold.
    ''' </summary>
    Public Property active As String
    Public Property allowAllOutlets As String
    Public Property gstInclusive As String
    Public Property pointValue As Decimal
    Public Property lifetimePointValue As Decimal
    Public Property lastLifetimePointValue As Decimal
    Public Property lifetimePointRenewDate As String
    Public Property lastLifetimePointRenewDate As String
    Public Property accumulateValueRenewDate As String
    Public Property defaultSalesType As String
    Public Property expiryDate As String
    Public Property createdOutlet As String
    Public Property pointFactor As Decimal
    Public Property dedicatedSalesPerson As String
    Public Property image As String
    Public Property xilnexConnectOutletId As String
    Public Property xilnexConnectOutlet As String
    ''' <summary>
    ''' Integer that defaults to 0 when never set.
    ''' </summary>
    Public Property paymentTerms As Integer
    Public Property paymentTermsRemark As String
    Public Property currencyCode As String
    Public Property gstNumber As String
    Public Property taxCode As String
    Public Property createDate As String
    Public Property enableDOB As String
    Public Property allowToReceiveMarketing As String
    Public Property updateTimeStamp As String
    Public Property individualDiscount As Decimal
    ''' <summary>
    ''' Fifteen numbered custom field slots are separate properties rather than a collection, so
    ''' code that walks them must name each one, and adding a slot means adding a property.
    ''' </summary>
    Public Property customFieldValue1 As String
    Public Property customFieldValue2 As String
    Public Property customFieldValue3 As String
    Public Property customFieldValue4 As String
    Public Property customFieldValue5 As String
    Public Property customFieldValue6 As String
    Public Property customFieldValue7 As String
    Public Property customFieldValue8 As String
    Public Property customFieldValue9 As String
    Public Property customFieldValue10 As String
    Public Property customFieldValue11 As String
    Public Property customFieldValue12 As String
    Public Property customFieldValue13 As String
    Public Property customFieldValue14 As String
    Public Property customFieldValue15 As String
    ''' <summary>
    ''' Like active, verified and the later isActivated and isAutoEmailReceipt flags are free text,
    ''' not Boolean.
    ''' </summary>
    Public Property verified As String
    Public Property xCardCompanyName As String
    Public Property xCardCompanyCode As String
    Public Property xCardClientCatagory As String
    ''' <summary>
    ''' Defaults to 0; its renewal frequency on the next line is free text with no checked set of
    ''' values.
    ''' </summary>
    Public Property purchaseLimit As Decimal
    Public Property purchaseRenewalFrequency As String
    Public Property isActivatedBuddyReward As String
    Public Property isActivatedBuddyReferenceReward As String
    Public Property floatingPointValue As Decimal
    Public Property isAutoEmailReceipt As String

End Class
