' Holds one location record as a flat set of auto-implemented properties. Its only behavior is a
' constructor that zeroes three numeric fields. Callers fill and read the properties directly, and
' nothing here validates, links or derives values. Any rule between fields, such as closing after
' opening, must be enforced by the code that uses the object. String and Nullable(Of Date) members
' start as Nothing, and value-typed members start at zero.
Namespace EldeNix.DynaMod.Models
    Public Class AcLocation

        ''' <summary>
        ''' Sets Stamp, Latitude and Longitude to 0 explicitly. These are value types, so a new
        ''' instance reads 0 for them either way. Every String and Nullable(Of Date) member is left
        ''' as Nothing, so readers must allow for missing values.
        ''' </summary>
        Public Sub New()
            Me.Stamp = 0
            Me.Latitude = 0
            Me.Longitude = 0
        End Sub

        ''' <summary>
        ''' This and the other ...ID properties are plain strings, with no format, emptiness or
        ''' uniqueness check in this class.
        ''' </summary>
        Public Property AcLocationID As String

        Public Property AcCompanyID As String

        Public Property AcLocationDesc As String

        Public Property Address1 As String

        Public Property Address2 As String

        Public Property Address3 As String

        Public Property Address4 As String

        Public Property Phone1 As String

        Public Property Phone2 As String

        Public Property Fax As String

        Public Property Contact1 As String

        Public Property Contact2 As String

        Public Property Attention As String

        Public Property CreateBy As String

        ''' <summary>
        ''' Audit dates are nullable, so HasValue is False until a caller assigns one. CreateBy and
        ''' EditBy are not tied to them by any code here.
        ''' </summary>
        Public Property CreateDate As Nullable(Of Date)

        Public Property EditBy As String

        Public Property EditDate As Nullable(Of Date)

        ''' <summary>
        ''' Integer counter kept as an ordinary property. Nothing in this class changes it after the
        ''' constructor, so any increment or comparison happens in callers.
        ''' </summary>
        Public Property Stamp As Integer

        ''' <summary>
        ''' Flags such as this are typed String, not Boolean, so any text is accepted. The meaning
        ''' of each value is decided by the code that reads it.
        ''' </summary>
        Public Property IsActive As String

        ''' <summary>
        ''' Coordinates use Decimal, so stored digits are not rounded as binary fractions. No range
        ''' such as -90 to 90 is enforced, and the default 0 cannot be told apart from a real
        ''' coordinate of 0.
        ''' </summary>
        Public Property Latitude As Decimal

        Public Property Longitude As Decimal

        Public Property AcLocationZoneID As String

        Public Property AcLocationRegionID As String

        Public Property AcLocationAreaID As String

        Public Property AcLocationSizeID As String

        Public Property AcLocationLevelID As String

        Public Property AcLocationStateID As String

        Public Property AcLocationCountryID As String

        Public Property MobileNo1 As String

        Public Property MobileNo2 As String

        Public Property AreaManager As String

        Public Property BranchManager As String

        Public Property LocationGPSUrl As String

        Public Property LocationCompanyName As String

        Public Property LocationRegistrationNo As String

        Public Property LocationTaxGstRegistrationNo As String

        Public Property LocationTaxSVTRegistrationNo As String

        Public Property LocationTaxSLTRegistrationNo As String

        Public Property POSReceiptText01 As String

        Public Property POSReceiptText02 As String

        Public Property POSReceiptText03 As String

        Public Property LocationExtraRemark1 As String

        Public Property LocationExtraRemark2 As String

        Public Property LocationExtraRemark3 As String

        Public Property LocationExtraRemark4 As String

        Public Property LocationExtraRemark5 As String

        Public Property LocationExtraRemark6 As String

        Public Property LocationExtraRemark7 As String

        Public Property LocationExtraRemark8 As String

        Public Property LocationExtraRemark9 As String

        Public Property LocationExtraRemark10 As String

        ''' <summary>
        ''' Either date may be Nothing, and the class does not require ClosingDate to fall after
        ''' OpeningDate.
        ''' </summary>
        Public Property OpeningDate As Nullable(Of Date)

        Public Property ClosingDate As Nullable(Of Date)

        ''' <summary>
        ''' Each weekday has a From and To pair typed Nullable(Of Date), so a time of day carries a
        ''' date part with it. Nothing here requires From to precede To, and Nothing in either
        ''' member leaves that bound unset.
        ''' </summary>
        Public Property BusinessHourMonFrom As Nullable(Of Date)

        Public Property BusinessHourMonTo As Nullable(Of Date)

        Public Property BusinessHourTueFrom As Nullable(Of Date)

        Public Property BusinessHourTueTo As Nullable(Of Date)

        Public Property BusinessHourWedFrom As Nullable(Of Date)

        Public Property BusinessHourWedTo As Nullable(Of Date)

        Public Property BusinessHourThuFrom As Nullable(Of Date)

        Public Property BusinessHourThuTo As Nullable(Of Date)

        Public Property BusinessHourFriFrom As Nullable(Of Date)

        Public Property BusinessHourFriTo As Nullable(Of Date)

        Public Property BusinessHourSatFrom As Nullable(Of Date)

        Public Property BusinessHourSatTo As Nullable(Of Date)

        Public Property BusinessHourSunFrom As Nullable(Of Date)

        Public Property BusinessHourSunTo As Nullable(Of Date)

        Public Property LocationDBCompanyName As String

        Public Property EInvoiceRegName As String

        Public Property EInvoiceRegTIN As String

        Public Property EInvoiceRegNumber As String

        Public Property EInvoiceIsMalaysian As String

        Public Property EInvoiceRegType As String

        Public Property EInvoiceRegNumber_NRIC As String

        Public Property EInvoiceRegNumber_PASSPORT As String

        Public Property EInvoiceRegNumber_BRN As String

        Public Property EInvoiceRegNumber_ARMY As String

        Public Property EInvoiceRegSSTNumber As String

        Public Property EInvoiceRegTourismTaxRegNumber As String

        Public Property EInvoiceRegEmail As String

        Public Property AcEInvoiceSupplierMSICID As String

        Public Property EInvoiceRegBusinessActivityDescription As String

        Public Property EInvoiceRegContactNumber As String

        Public Property EInvoiceAddressLine0 As String

        Public Property EInvoiceAddressLine1 As String

        Public Property EInvoiceAddressLine2 As String

        Public Property EInvoiceAddressPostalZone As String

        Public Property EInvoiceAddressCityName As String

        Public Property AcEInvoiceAddressStateID As String

        Public Property AcEInvoiceAddressCountryID As String

        ''' <summary>
        ''' These switches are also strings, whose accepted values are set by callers.
        ''' </summary>
        Public Property EInvoiceIsEnabledTINValidation As String

        Public Property EInvoiceIsEnabledAutoTINValidation As String

        Public Property EInvoiceIsTINValidateSuccess As String

        ''' <summary>
        ''' Validation outcome fields (time, user, raw request and response bodies, status and log)
        ''' are separate members, all assigned from outside this class.
        ''' </summary>
        Public Property EInvoiceTINValidateDateTime As Nullable(Of Date)

        Public Property EInvoiceTINValidateBy As String

        Public Property EInvoiceTINValidateRequestBody As String

        Public Property EInvoiceTINValidateResponseBody As String

        Public Property EInvoiceTINValidateResponseStatus As String

        Public Property EInvoiceTINValidateProcessLog As String

        Public Property EInvoiceIsEnableSelfServicePortal As String

        Public Property EInvoiceSelfServicePortalUrl As String

        Public Property EInvoiceSEPTenantID As String

        Public Property EInvoiceSEPDynaModConfigurationID As String

        ''' <summary>
        ''' Also a String flag with no default, so a new instance holds Nothing here.
        ''' </summary>
        Public Property IsDownloadToPOS As String

    End Class
End Namespace
