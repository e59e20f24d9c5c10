''' <summary>
''' Holds one location record for import as a set of plain properties, each reading and writing its
''' own private backing field with no checks, trimming or conversion. Every field is a String except
''' Latitude and Longitude, which are Decimal, and yes/no settings are kept as the strings "Y" and
''' "N" rather than Booleans. The constructor gives every backing field a starting value, so a new
''' instance has no Nothing strings. Callers are expected to create an instance and then overwrite
''' only the fields they have data for. A field left untouched keeps its constructor default.
''' Setters store whatever they receive, including Nothing, so the no-Nothing state holds only until
''' a caller assigns Nothing.
''' </summary>
Public Class ImportLocation
    ''' <summary>
    ''' Starts as an empty string. The setter does not reject empty or Nothing values, so any
    ''' uniqueness or presence rule for this id must be enforced by whatever consumes the record.
    ''' </summary>
    Public Property AcLocationID() As String
        Get
            Return Me.FAcLocationID
        End Get
        Set(value As String)
            Me.FAcLocationID = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to empty like the other descriptive and contact fields, and is not tied to
    ''' AcLocationID in any way inside this class.
    ''' </summary>
    Public Property AcCompanyID() As String
        Get
            Return Me.FAcCompanyID
        End Get
        Set(value As String)
            Me.FAcCompanyID = value
        End Set
    End Property

    Public Property AcLocationDesc() As String
        Get
            Return Me.FAcLocationDesc
        End Get
        Set(value As String)
            Me.FAcLocationDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Address1 to Address4 are four independent free-text lines, all empty by default. Nothing
    ''' here joins them or requires them to be filled in order.
    ''' </summary>
    Public Property Address1() As String
        Get
            Return Me.FAddress1
        End Get
        Set(value As String)
            Me.FAddress1 = value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return Me.FAddress2
        End Get
        Set(value As String)
            Me.FAddress2 = value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return Me.FAddress3
        End Get
        Set(value As String)
            Me.FAddress3 = value
        End Set
    End Property

    Public Property Address4() As String
        Get
            Return Me.FAddress4
        End Get
        Set(value As String)
            Me.FAddress4 = value
        End Set
    End Property

    Public Property Phone1() As String
        Get
            Return Me.FPhone1
        End Get
        Set(value As String)
            Me.FPhone1 = value
        End Set
    End Property

    Public Property Phone2() As String
        Get
            Return Me.FPhone2
        End Get
        Set(value As String)
            Me.FPhone2 = value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return Me.FFax
        End Get
        Set(value As String)
            Me.FFax = value
        End Set
    End Property

    Public Property Contact1() As String
        Get
            Return Me.FContact1
        End Get
        Set(value As String)
            Me.FContact1 = value
        End Set
    End Property

    Public Property Contact2() As String
        Get
            Return Me.FContact2
        End Get
        Set(value As String)
            Me.FContact2 = value
        End Set
    End Property

    Public Property Attention() As String
        Get
            Return Me.FAttention
        End Get
        Set(value As String)
            Me.FAttention = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most text fields, this one does not start empty. The constructor presets it to
    ''' "PROCESS MANAGER", so a record that never gets a user assigned still carries that text.
    ''' </summary>
    Public Property AcUserID() As String
        Get
            Return Me.FAcUserID
        End Get
        Set(value As String)
            Me.FAcUserID = value
        End Set
    End Property

    ''' <summary>
    ''' A yes/no setting held as text, preset to "Y". Because the setter accepts any string, values
    ''' such as "y", "Yes" or "" are stored unchanged, and code reading it must decide how to treat
    ''' them.
    ''' </summary>
    Public Property IsActive() As String
        Get
            Return Me.FIsActive
        End Get
        Set(value As String)
            Me.FIsActive = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal rather than String, preset to 0 along with Longitude. An instance whose coordinates
    ''' were never set therefore reads 0, 0, which cannot be told apart from a location deliberately
    ''' set to zero.
    ''' </summary>
    Public Property Latitude() As Decimal
        Get
            Return Me.FLatitude
        End Get
        Set(value As Decimal)
            Me.FLatitude = value
        End Set
    End Property

    Public Property Longitude() As Decimal
        Get
            Return Me.FLongitude
        End Get
        Set(value As Decimal)
            Me.FLongitude = value
        End Set
    End Property

    ''' <summary>
    ''' Zone, region, area, size, level, state and country ids (seven properties) are all preset to
    ''' the literal "NA" instead of an empty string. Code that checks for a missing value must test
    ''' for "NA" as well as empty.
    ''' </summary>
    Public Property AcLocationZoneID() As String
        Get
            Return Me.FAcLocationZoneID
        End Get
        Set(value As String)
            Me.FAcLocationZoneID = value
        End Set
    End Property

    Public Property AcLocationRegionID() As String
        Get
            Return Me.FAcLocationRegionID
        End Get
        Set(value As String)
            Me.FAcLocationRegionID = value
        End Set
    End Property

    Public Property AcLocationAreaID() As String
        Get
            Return Me.FAcLocationAreaID
        End Get
        Set(value As String)
            Me.FAcLocationAreaID = value
        End Set
    End Property

    Public Property AcLocationSizeID() As String
        Get
            Return Me.FAcLocationSizeID
        End Get
        Set(value As String)
            Me.FAcLocationSizeID = value
        End Set
    End Property

    Public Property AcLocationLevelID() As String
        Get
            Return Me.FAcLocationLevelID
        End Get
        Set(value As String)
            Me.FAcLocationLevelID = value
        End Set
    End Property

    Public Property AcLocationStateID() As String
        Get
            Return Me.FAcLocationStateID
        End Get
        Set(value As String)
            Me.FAcLocationStateID = value
        End Set
    End Property

    Public Property AcLocationCountryID() As String
        Get
            Return Me.FAcLocationCountryID
        End Get
        Set(value As String)
            Me.FAcLocationCountryID = value
        End Set
    End Property

    Public Property MobileNo1() As String
        Get
            Return Me.FMobileNo1
        End Get
        Set(value As String)
            Me.FMobileNo1 = value
        End Set
    End Property

    Public Property MobileNo2() As String
        Get
            Return Me.FMobileNo2
        End Get
        Set(value As String)
            Me.FMobileNo2 = value
        End Set
    End Property

    Public Property AreaManager() As String
        Get
            Return Me.FAreaManager
        End Get
        Set(value As String)
            Me.FAreaManager = value
        End Set
    End Property

    Public Property BranchManager() As String
        Get
            Return Me.FBranchManager
        End Get
        Set(value As String)
            Me.FBranchManager = value
        End Set
    End Property

    ''' <summary>
    ''' The EInvoice group that starts here follows the same pattern, with its own defaults set in
    ''' the second block of the constructor.
    ''' </summary>
    Public Property EInvoiceRegName() As String
        Get
            Return Me.FEInvoiceRegName
        End Get
        Set(value As String)
            Me.FEInvoiceRegName = value
        End Set
    End Property

    Public Property EInvoiceRegTIN() As String
        Get
            Return Me.FEInvoiceRegTIN
        End Get
        Set(value As String)
            Me.FEInvoiceRegTIN = value
        End Set
    End Property

    Public Property EInvoiceRegNumber() As String
        Get
            Return Me.FEInvoiceRegNumber
        End Get
        Set(value As String)
            Me.FEInvoiceRegNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Preset to "Y", so a new record counts as "Y" for this setting until a caller overwrites it.
    ''' </summary>
    Public Property EInvoiceIsMalaysian() As String
        Get
            Return Me.FEInvoiceIsMalaysian
        End Get
        Set(value As String)
            Me.FEInvoiceIsMalaysian = value
        End Set
    End Property

    ''' <summary>
    ''' Preset to "BRN", the only non-flag EInvoice field besides the portal URL that starts with a
    ''' non-empty value.
    ''' </summary>
    Public Property EInvoiceRegType() As String
        Get
            Return Me.FEInvoiceRegType
        End Get
        Set(value As String)
            Me.FEInvoiceRegType = value
        End Set
    End Property

    Public Property EInvoiceRegEmail() As String
        Get
            Return Me.FEInvoiceRegEmail
        End Get
        Set(value As String)
            Me.FEInvoiceRegEmail = value
        End Set
    End Property

    Public Property EInvoiceRegContactNumber() As String
        Get
            Return Me.FEInvoiceRegContactNumber
        End Get
        Set(value As String)
            Me.FEInvoiceRegContactNumber = value
        End Set
    End Property

    Public Property EInvoiceAddressLine0() As String
        Get
            Return Me.FEInvoiceAddressLine0
        End Get
        Set(value As String)
            Me.FEInvoiceAddressLine0 = value
        End Set
    End Property

    Public Property EInvoiceAddressLine1() As String
        Get
            Return Me.FEInvoiceAddressLine1
        End Get
        Set(value As String)
            Me.FEInvoiceAddressLine1 = value
        End Set
    End Property

    Public Property EInvoiceAddressLine2() As String
        Get
            Return Me.FEInvoiceAddressLine2
        End Get
        Set(value As String)
            Me.FEInvoiceAddressLine2 = value
        End Set
    End Property

    Public Property EInvoiceAddressPostalZone() As String
        Get
            Return Me.FEInvoiceAddressPostalZone
        End Get
        Set(value As String)
            Me.FEInvoiceAddressPostalZone = value
        End Set
    End Property

    Public Property EInvoiceAddressCityName() As String
        Get
            Return Me.FEInvoiceAddressCityName
        End Get
        Set(value As String)
            Me.FEInvoiceAddressCityName = value
        End Set
    End Property

    ''' <summary>
    ''' The EInvoice address state id is preset to an empty string, unlike AcLocationStateID, which
    ''' starts as "NA". Copying one into the other, or testing both the same way, has to allow for
    ''' the different defaults.
    ''' </summary>
    Public Property AcEInvoiceAddressStateID() As String
        Get
            Return Me.FACEInvoiceAddressStateID
        End Get
        Set(value As String)
            Me.FACEInvoiceAddressStateID = value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty, differing in the same way from AcLocationCountryID's "NA" default.
    ''' </summary>
    Public Property AcEInvoiceAddressCountryID() As String
        Get
            Return Me.FACEInvoiceAddressCountryID
        End Get
        Set(value As String)
            Me.FACEInvoiceAddressCountryID = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the next two are all preset to "N". Nothing in the class links them, so a
    ''' record can carry "Y" for validation success while both enabling flags stay "N".
    ''' </summary>
    Public Property EInvoiceIsEnabledTINValidation() As String
        Get
            Return Me.FEInvoiceIsEnabledTINValidation
        End Get
        Set(value As String)
            Me.FEInvoiceIsEnabledTINValidation = value
        End Set
    End Property

    Public Property EInvoiceIsEnabledAutoTINValidation() As String
        Get
            Return Me.FEInvoiceIsEnabledAutoTINValidation
        End Get
        Set(value As String)
            Me.FEInvoiceIsEnabledAutoTINValidation = value
        End Set
    End Property

    Public Property EInvoiceIsTINValidateSuccess() As String
        Get
            Return Me.FEInvoiceIsTINValidateSuccess
        End Get
        Set(value As String)
            Me.FEInvoiceIsTINValidateSuccess = value
        End Set
    End Property

    ''' <summary>
    ''' Preset to "N" even though the portal URL below starts non-empty. Whether the URL is used is
    ''' therefore decided by this flag, as read by other code, not by the URL being blank.
    ''' </summary>
    Public Property EInvoiceIsEnableSelfServicePortal() As String
        Get
            Return Me.FEInvoiceIsEnableSelfServicePortal
        End Get
        Set(value As String)
            Me.FEInvoiceIsEnableSelfServicePortal = value
        End Set
    End Property

    ''' <summary>
    ''' Starts with a fixed non-empty address from the constructor, not an empty string. A caller
    ''' that wants no URL must assign one explicitly.
    ''' </summary>
    Public Property EInvoiceSelfServicePortalUrl() As String
        Get
            Return Me.FEInvoiceSelfServicePortalUrl
        End Get
        Set(value As String)
            Me.FEInvoiceSelfServicePortalUrl = value
        End Set
    End Property

    Public Property EInvoiceSEPTenantID() As String
        Get
            Return Me.FEInvoiceSEPTenantID
        End Get
        Set(value As String)
            Me.FEInvoiceSEPTenantID = value
        End Set
    End Property

    Public Property EInvoiceSEPGalsaRoConfigurationID() As String
        Get
            Return Me.FEInvoiceSEPGalsaRoConfigurationID
        End Get
        Set(value As String)
            Me.FEInvoiceSEPGalsaRoConfigurationID = value
        End Set
    End Property

    ''' <summary>
    ''' Another "Y"/"N" text flag, preset to "N" by the constructor.
    ''' </summary>
    Public Property IsDownloadToPOS() As String
        Get
            Return Me.FIsDownloadToPOS
        End Get
        Set(value As String)
            Me.FIsDownloadToPOS = value
        End Set
    End Property

    ''' <summary>
    ''' Backing fields for the properties above. They are touched only by those properties and by
    ''' the constructor, so each pair always reads back exactly what was last stored.
    ''' </summary>
    Private FAcLocationID As String
    Private FAcCompanyID As String
    Private FAcLocationDesc As String
    Private FAddress1 As String
    Private FAddress2 As String
    Private FAddress3 As String
    Private FAddress4 As String
    Private FPhone1 As String
    Private FPhone2 As String
    Private FFax As String
    Private FContact1 As String
    Private FContact2 As String
    Private FAttention As String
    Private FIsActive As String
    ''' <summary>
    ''' Decimal fields start at 0 even without the constructor; the explicit assignments below only
    ''' make the default visible.
    ''' </summary>
    Private FLatitude As Decimal
    Private FLongitude As Decimal
    Private FAcLocationZoneID As String
    Private FAcLocationRegionID As String
    Private FAcLocationAreaID As String
    Private FAcLocationSizeID As String
    Private FAcLocationLevelID As String
    Private FAcLocationStateID As String
    Private FAcLocationCountryID As String
    Private FMobileNo1 As String
    Private FMobileNo2 As String
    Private FAreaManager As String
    Private FBranchManager As String

    Private FEInvoiceRegName As String
    Private FEInvoiceRegTIN As String
    Private FEInvoiceRegNumber As String
    Private FEInvoiceIsMalaysian As String
    Private FEInvoiceRegType As String
    Private FEInvoiceRegEmail As String
    Private FEInvoiceRegContactNumber As String
    Private FEInvoiceAddressLine0 As String
    Private FEInvoiceAddressLine1 As String
    Private FEInvoiceAddressLine2 As String
    Private FEInvoiceAddressPostalZone As String
    Private FEInvoiceAddressCityName As String
    Private FACEInvoiceAddressStateID As String
    Private FACEInvoiceAddressCountryID As String
    Private FEInvoiceIsEnabledTINValidation As String
    Private FEInvoiceIsEnabledAutoTINValidation As String
    Private FEInvoiceIsTINValidateSuccess As String
    Private FEInvoiceIsEnableSelfServicePortal As String
    Private FEInvoiceSelfServicePortalUrl As String
    Private FEInvoiceSEPTenantID As String
    Private FEInvoiceSEPGalsaRoConfigurationID As String

    Private FIsDownloadToPOS As String

    ''' <summary>
    ''' Declared apart from the other fields but still set in the constructor, where it gets
    ''' "PROCESS MANAGER" rather than an empty string.
    ''' </summary>
    Private FAcUserID As String
    ''' <summary>
    ''' Assigns a value to every backing field, so no String property returns Nothing on a fresh
    ''' instance. The assignments are independent, so their order does not matter. Any field added
    ''' later needs a line here, or it will start as Nothing.
    ''' </summary>
    Public Sub New()
        Me.FAcLocationID = String.Empty
        Me.FAcCompanyID = String.Empty
        Me.FAcLocationDesc = String.Empty
        Me.FAddress1 = String.Empty
        Me.FAddress2 = String.Empty
        Me.FAddress3 = String.Empty
        Me.FAddress4 = String.Empty
        Me.FPhone1 = String.Empty
        Me.FPhone2 = String.Empty
        Me.FFax = String.Empty
        Me.FContact1 = String.Empty
        Me.FContact2 = String.Empty
        Me.FAttention = String.Empty
        ' Placed between the contact fields and IsActive rather than in declaration order. Only
        ' the value matters, not the position.
        Me.FAcUserID = "PROCESS MANAGER"
        Me.FIsActive = "Y"
        Me.FLatitude = 0
        Me.FLongitude = 0
        ' The seven classification ids share the literal "NA" as their placeholder, which
        ' downstream code may compare against.
        Me.FAcLocationZoneID = "NA"
        Me.FAcLocationRegionID = "NA"
        Me.FAcLocationAreaID = "NA"
        Me.FAcLocationSizeID = "NA"
        Me.FAcLocationLevelID = "NA"
        Me.FAcLocationStateID = "NA"
        Me.FAcLocationCountryID = "NA"
        Me.FMobileNo1 = String.Empty
        Me.FMobileNo2 = String.Empty
        Me.FAreaManager = String.Empty
        Me.FBranchManager = String.Empty

        Me.FEInvoiceRegName = String.Empty
        Me.FEInvoiceRegTIN = String.Empty
        Me.FEInvoiceRegNumber = String.Empty
        ' Of the EInvoice fields, only this one, RegType and the portal URL start non-empty. The
        ' remaining flags start as "N", and everything else starts empty.
        Me.FEInvoiceIsMalaysian = "Y"
        Me.FEInvoiceRegType = "BRN"
        Me.FEInvoiceRegEmail = String.Empty
        Me.FEInvoiceRegContactNumber = String.Empty
        Me.FEInvoiceAddressLine0 = String.Empty
        Me.FEInvoiceAddressLine1 = String.Empty
        Me.FEInvoiceAddressLine2 = String.Empty
        Me.FEInvoiceAddressPostalZone = String.Empty
        Me.FEInvoiceAddressCityName = String.Empty
        Me.FACEInvoiceAddressStateID = String.Empty
        Me.FACEInvoiceAddressCountryID = String.Empty
        ' These four flags all start as "N", so a fresh record has every EInvoice validation and
        ' portal option off.
        Me.FEInvoiceIsEnabledTINValidation = "N"
        Me.FEInvoiceIsEnabledAutoTINValidation = "N"
        Me.FEInvoiceIsTINValidateSuccess = "N"
        Me.FEInvoiceIsEnableSelfServicePortal = "N"
        ' A fixed string assigned at construction. Every new instance carries this same value
        ' until it is overwritten.
        Me.FEInvoiceSelfServicePortalUrl = "https://portal.selfservice.example/internal"
        Me.FEInvoiceSEPTenantID = String.Empty
        Me.FEInvoiceSEPGalsaRoConfigurationID = String.Empty

        ' The last default. As with IsActive, any text later assigned through the property is
        ' stored as given.
        Me.FIsDownloadToPOS = "N"
    End Sub
End Class
