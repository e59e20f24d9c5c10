''' <summary>
''' Holds one supplier's values for import. Every field starts at a default, so a property the
''' import never sets still holds a defined value. Flags are "Y"/"N" strings, not Booleans.
''' </summary>
Public Class ImportSupplier
    ''' <summary>
    ''' The supplier ID starts empty. Nothing in this class checks that it is filled, unique or
    ''' trimmed, so a record whose ID the import never sets keeps an empty string here.
    ''' </summary>
    Private FAcSupplierID As String = String.Empty
    Private FAcSupplierName As String = String.Empty
    ''' <summary>
    ''' The nickname is a separate field from AcSupplierName. Neither is derived from the other, so
    ''' an import that fills only the name leaves the nickname empty.
    ''' </summary>
    Private FAcSupplierNickName As String = String.Empty
    ''' <summary>
    ''' The term defaults to "CASH" and both groups to "NA". Sub New assigns these same values
    ''' again.
    ''' </summary>
    Private FAcTermID As String = "CASH"
    ''' <summary>
    ''' The currency defaults to empty, not to a code.
    ''' </summary>
    Private FAcCurrencyID As String = String.Empty
    Private FAcSupGroupID As String = "NA"
    ''' <summary>
    ''' The user-defined group is independent of AcSupGroupID even though both start "NA". Setting
    ''' one through its property leaves the other at its default.
    ''' </summary>
    Private FAcSupUDGroupID As String = "NA"

    ''' <summary>
    ''' Billing address lines are numbered 1 to 4, while the e-invoice lines further down are
    ''' numbered from 0. For example, the third billing line is BillingAddress3, but the third
    ''' e-invoice line is EInvoiceAddressLine2. Mapping a source column with the wrong numbering
    ''' shifts each line by one.
    ''' </summary>
    Private FBillingAddress1 As String = String.Empty
    Private FBillingAddress2 As String = String.Empty
    Private FBillingAddress3 As String = String.Empty
    Private FBillingAddress4 As String = String.Empty
    ''' <summary>
    ''' There are two telephone and two fax slots, each plain text. Any spacing, dashes or country
    ''' prefix in the source value is kept exactly as given.
    ''' </summary>
    Private FBillingTel1 As String = String.Empty
    Private FBillingTel2 As String = String.Empty
    Private FBillingFax1 As String = String.Empty
    Private FBillingFax2 As String = String.Empty
    ''' <summary>
    ''' The postal code is a string rather than a number, so leading zeros survive. For example,
    ''' "01000" stays five characters instead of becoming 1000.
    ''' </summary>
    Private FBillingPostalCode As String = String.Empty
    Private FBillingContact1 As String = String.Empty
    Private FBillingContact2 As String = String.Empty
    ''' <summary>
    ''' The email and home page are stored without any format check. A malformed address is kept as
    ''' given.
    ''' </summary>
    Private FBillingEmail As String = String.Empty
    Private FBillingHomePage As String = String.Empty
    ''' <summary>
    ''' Bank account details are one free-text string, not split into bank, branch and account
    ''' parts.
    ''' </summary>
    Private FBillingBankAccountInfo As String = String.Empty

    ''' <summary>
    ''' Flags compare as text, so only the exact strings "Y" and "N" should be stored. New suppliers
    ''' start active and not GST registered.
    ''' </summary>
    Private FIsActive As String = "Y"
    ''' <summary>
    ''' Notes have no length limit in this class. Any limit would come from wherever the value is
    ''' later stored.
    ''' </summary>
    Private FNotes As String = String.Empty
    ''' <summary>
    ''' The GST registration flag and the GST number are separate fields. Setting the flag to "Y"
    ''' does not require a number here, and filling the number does not change the flag.
    ''' </summary>
    Private FIsGSTRegister As String = "N"
    Private FGSTRegisterNumber As String = String.Empty
    Private FBusinessRegisterNumber As String = String.Empty
    ''' <summary>
    ''' The self-billed flag and its approval number on the next declaration are also independent.
    ''' Either can be set without the other.
    ''' </summary>
    Private FIsGSTSelfBilled As String = "N"

    Private FGSTSelfBilledApprovalNumber As String = String.Empty

    Private FAcTaxID As String = String.Empty
    ''' <summary>
    ''' Purchase prices are treated as GST exclusive ("N") unless the import says otherwise.
    ''' </summary>
    Private FPurchasePriceIsGSTInclusive As String = "N"
    ''' <summary>
    ''' This matches the default user in ImportStockHierarchy.
    ''' </summary>
    Private FAcUserID As String = "PROCESS MANAGER"

#Region "TaxSLTSVP"
    ''' <summary>
    ''' The #Region lines only group these declarations in the editor and have no effect on the
    ''' compiled class. The SLT and SVT numbers are two separate strings that both start empty.
    ''' </summary>
    Private FTaxSLTRegistrationNo As String = String.Empty
    Private FTaxSVTRegistrationNo As String = String.Empty
#End Region
    ''' <summary>
    ''' This is a separate SST tax ID. It is not derived from AcTaxID; both start empty and are set
    ''' on their own.
    ''' </summary>
    Private FAcTaxIDSST As String = String.Empty
    ''' <summary>
    ''' The SST exemption certificate number is independent of AcTaxIDSST. An exemption number can
    ''' be stored while the SST tax ID stays empty.
    ''' </summary>
    Private FSSTExemptionCertNumber As String = String.Empty
    ''' <summary>
    ''' FastOrderDataSource defaults to "ALL".
    ''' </summary>
    Private FFastOrderDataSource As String = "ALL"

    '============Begin E-Invoice==========================================='
    Private FEInvoiceRegName As String = String.Empty
    ''' <summary>
    ''' The TIN is kept apart from the registration number on the next line. Filling one does not
    ''' fill the other.
    ''' </summary>
    Private FEInvoiceRegTIN As String = String.Empty
    Private FEInvoiceRegNumber As String = String.Empty
    ''' <summary>
    ''' New suppliers default to Malaysian ("Y") with registration type "BRN".
    ''' </summary>
    Private FEInvoiceIsMalaysian As String = "Y"
    ''' <summary>
    ''' The default type is "BRN", but FEInvoiceRegNumber_BRN still starts empty. A new record
    ''' therefore names a type that has no number until the import sets one.
    ''' </summary>
    Private FEInvoiceRegType As String = "BRN"


    ''' <summary>
    ''' There is one registration number per type, kept beside the general EInvoiceRegNumber.
    ''' Nothing in this class copies between them or checks them against EInvoiceRegType, so the
    ''' importer must fill the field it relies on.
    ''' </summary>
    Private FEInvoiceRegNumber_NRIC As String = String.Empty
    Private FEInvoiceRegNumber_PASSPORT As String = String.Empty
    Private FEInvoiceRegNumber_BRN As String = String.Empty
    ''' <summary>
    ''' EInvoiceRegType is a free string. A type value other than these four has no matching
    ''' per-type field in this class.
    ''' </summary>
    Private FEInvoiceRegNumber_ARMY As String = String.Empty

    ''' <summary>
    ''' This SST number is separate from both AcTaxIDSST and SSTExemptionCertNumber. Nothing here
    ''' copies between the three.
    ''' </summary>
    Private FEInvoiceRegSSTNumber As String = String.Empty
    Private FEInvoiceRegTourismTaxRegNumber As String = String.Empty
    ''' <summary>
    ''' The e-invoice email is separate from BillingEmail and is not filled from it.
    ''' </summary>
    Private FEInvoiceRegEmail As String = String.Empty
    ''' <summary>
    ''' AcEInvoiceSupplierMSICID starts empty rather than holding a code. It has no counterpart
    ''' among the billing fields.
    ''' </summary>
    Private FAcEInvoiceSupplierMSICID As String = String.Empty
    Private FEInvoiceRegBusinessActivityDescription As String = String.Empty
    ''' <summary>
    ''' The e-invoice contact number is separate from BillingTel1 and BillingTel2.
    ''' </summary>
    Private FEInvoiceRegContactNumber As String = String.Empty

    ''' <summary>
    ''' Address lines are numbered from 0. These e-invoice address fields are separate from the
    ''' billing address and are not filled from it.
    ''' </summary>
    Private FEInvoiceAddressLine0 As String = String.Empty
    Private FEInvoiceAddressLine1 As String = String.Empty
    Private FEInvoiceAddressLine2 As String = String.Empty
    ''' <summary>
    ''' The postal zone is separate from BillingPostalCode. As a string it keeps leading zeros in
    ''' the same way.
    ''' </summary>
    Private FEInvoiceAddressPostalZone As String = String.Empty
    Private FEInvoiceAddressCityName As String = String.Empty
    Private FAcEInvoiceAddressStateID As String = String.Empty
    ''' <summary>
    ''' The state and country IDs start empty, unlike the term and the two groups, which start with
    ''' codes.
    ''' </summary>
    Private FAcEInvoiceAddressCountryID As String = String.Empty

    ''' <summary>
    ''' Both TIN validation flags and the self-billed flag start "N".
    ''' </summary>
    Private FEInvoiceIsEnabledTINValidation As String = "N"
    Private FEInvoiceIsEnabledAutoTINValidation As String = "N"
    ''' <summary>
    ''' The e-invoice self-billed flag is a different field from IsGSTSelfBilled. Setting one to "Y"
    ''' leaves the other at "N".
    ''' </summary>
    Private FEInvoiceIsSelfBilledSupplier As String = "N"

    '============End E-Invoice============================================'

    Public Property AcSupplierID As String
        Get
            Return FAcSupplierID
        End Get
        Set(ByVal value As String)
            ' Like every setter in this class, this one stores the value exactly as given, with no
            ' trimming, case change or Nothing check. Assigning Nothing replaces the empty default
            ' with Nothing.
            FAcSupplierID = value
        End Set
    End Property

    Public Property AcSupplierName As String
        Get
            Return FAcSupplierName
        End Get
        Set(ByVal value As String)
            FAcSupplierName = value
        End Set
    End Property

    Public Property AcSupplierNickName As String
        Get
            Return FAcSupplierNickName
        End Get
        Set(ByVal value As String)
            FAcSupplierNickName = value
        End Set
    End Property

    Public Property AcTermID As String
        Get
            Return FAcTermID
        End Get
        Set(ByVal value As String)
            ' The "CASH" default only lasts while this setter is never called. Assigning an empty
            ' string replaces it with an empty term rather than falling back to "CASH".
            FAcTermID = value
        End Set
    End Property

    Public Property AcCurrencyID As String
        Get
            Return FAcCurrencyID
        End Get
        Set(ByVal value As String)
            ' An import that never sets the currency leaves this property empty, not set to any
            ' currency code.
            FAcCurrencyID = value
        End Set
    End Property

    Public Property AcSupGroupID As String
        Get
            Return FAcSupGroupID
        End Get
        Set(ByVal value As String)
            FAcSupGroupID = value
        End Set
    End Property

    Public Property AcSupUDGroupID As String
        Get
            Return FAcSupUDGroupID
        End Get
        Set(ByVal value As String)
            FAcSupUDGroupID = value
        End Set
    End Property

    Public Property BillingAddress1 As String
        Get
            Return FBillingAddress1
        End Get
        Set(ByVal value As String)
            FBillingAddress1 = value
        End Set
    End Property

    Public Property BillingAddress2 As String
        Get
            Return FBillingAddress2
        End Get
        Set(ByVal value As String)
            FBillingAddress2 = value
        End Set
    End Property

    Public Property BillingAddress3 As String
        Get
            Return FBillingAddress3
        End Get
        Set(ByVal value As String)
            FBillingAddress3 = value
        End Set
    End Property

    Public Property BillingAddress4 As String
        Get
            Return FBillingAddress4
        End Get
        Set(ByVal value As String)
            FBillingAddress4 = value
        End Set
    End Property

    Public Property BillingTel1 As String
        Get
            Return FBillingTel1
        End Get
        Set(ByVal value As String)
            FBillingTel1 = value
        End Set
    End Property

    Public Property BillingTel2 As String
        Get
            Return FBillingTel2
        End Get
        Set(ByVal value As String)
            FBillingTel2 = value
        End Set
    End Property

    Public Property BillingFax1 As String
        Get
            Return FBillingFax1
        End Get
        Set(ByVal value As String)
            FBillingFax1 = value
        End Set
    End Property

    Public Property BillingFax2 As String
        Get
            Return FBillingFax2
        End Get
        Set(ByVal value As String)
            FBillingFax2 = value
        End Set
    End Property

    Public Property BillingPostalCode As String
        Get
            Return FBillingPostalCode
        End Get
        Set(ByVal value As String)
            FBillingPostalCode = value
        End Set
    End Property

    Public Property BillingContact1 As String
        Get
            Return FBillingContact1
        End Get
        Set(ByVal value As String)
            FBillingContact1 = value
        End Set
    End Property

    Public Property BillingContact2 As String
        Get
            Return FBillingContact2
        End Get
        Set(ByVal value As String)
            FBillingContact2 = value
        End Set
    End Property

    Public Property BillingEmail As String
        Get
            Return FBillingEmail
        End Get
        Set(ByVal value As String)
            FBillingEmail = value
        End Set
    End Property

    Public Property BillingHomePage As String
        Get
            Return FBillingHomePage
        End Get
        Set(ByVal value As String)
            FBillingHomePage = value
        End Set
    End Property

    Public Property BillingBankAccountInfo As String
        Get
            Return FBillingBankAccountInfo
        End Get
        Set(ByVal value As String)
            FBillingBankAccountInfo = value
        End Set
    End Property

    Public Property IsActive As String
        Get
            Return FIsActive
        End Get
        Set(ByVal value As String)
            ' Any string is accepted here, and flags compare as text. For example, "y" or "Yes" is
            ' kept as given and is not turned into "Y".
            FIsActive = value
        End Set
    End Property

    Public Property Notes As String
        Get
            Return FNotes
        End Get
        Set(ByVal value As String)
            FNotes = value
        End Set
    End Property

    Public Property IsGSTRegister As String
        Get
            Return FIsGSTRegister
        End Get
        Set(ByVal value As String)
            ' Setting this flag to "N" does not clear GSTRegisterNumber. A previously set number
            ' stays alongside the "N".
            FIsGSTRegister = value
        End Set
    End Property

    Public Property GSTRegisterNumber As String
        Get
            Return FGSTRegisterNumber
        End Get
        Set(ByVal value As String)
            FGSTRegisterNumber = value
        End Set
    End Property

    Public Property BusinessRegisterNumber As String
        Get
            Return FBusinessRegisterNumber
        End Get
        Set(ByVal value As String)
            FBusinessRegisterNumber = value
        End Set
    End Property

    Public Property IsGSTSelfBilled As String
        Get
            Return FIsGSTSelfBilled
        End Get
        Set(ByVal value As String)
            ' Setting the self-billed flag leaves GSTSelfBilledApprovalNumber unchanged, whichever
            ' value is assigned.
            FIsGSTSelfBilled = value
        End Set
    End Property

    Public Property GSTSelfBilledApprovalNumber As String
        Get
            Return FGSTSelfBilledApprovalNumber
        End Get
        Set(ByVal value As String)
            FGSTSelfBilledApprovalNumber = value
        End Set
    End Property

    Public Property AcTaxID As String
        Get
            Return FAcTaxID
        End Get
        Set(ByVal value As String)
            FAcTaxID = value
        End Set
    End Property

    Public Property PurchasePriceIsGSTInclusive As String
        Get
            Return FPurchasePriceIsGSTInclusive
        End Get
        Set(ByVal value As String)
            ' Like the other flags, this setter accepts any text. Only an assigned value replaces
            ' the "N" default.
            FPurchasePriceIsGSTInclusive = value
        End Set
    End Property

    Public Property AcUserID As String
        Get
            Return FAcUserID
        End Get
        Set(ByVal value As String)
            ' Setting this replaces the "PROCESS MANAGER" default for this one record only. Other
            ' instances keep their own value.
            FAcUserID = value
        End Set
    End Property

#Region "TaxSLTSVP"

    Public Property TaxSLTRegistrationNo As String
        Get
            Return FTaxSLTRegistrationNo
        End Get
        Set(ByVal value As String)
            FTaxSLTRegistrationNo = value
        End Set
    End Property

    Public Property TaxSVTRegistrationNo As String
        Get
            Return FTaxSVTRegistrationNo
        End Get
        Set(ByVal value As String)
            FTaxSVTRegistrationNo = value
        End Set
    End Property
#End Region

    Public Property AcTaxIDSST As String
        Get
            Return FAcTaxIDSST
        End Get
        Set(ByVal value As String)
            FAcTaxIDSST = value
        End Set
    End Property

    Public Property SSTExemptionCertNumber As String
        Get
            Return FSSTExemptionCertNumber
        End Get
        Set(ByVal value As String)
            FSSTExemptionCertNumber = value
        End Set
    End Property

    Public Property FastOrderDataSource As String
        Get
            Return FFastOrderDataSource
        End Get
        Set(ByVal value As String)
            ' Assigning an empty string here replaces "ALL" with an empty value. There is no
            ' fallback to the default.
            FFastOrderDataSource = value
        End Set
    End Property

    Public Property EInvoiceRegName As String
        Get
            Return FEInvoiceRegName
        End Get
        Set(ByVal value As String)
            FEInvoiceRegName = value
        End Set
    End Property

    Public Property EInvoiceRegTIN As String
        Get
            Return FEInvoiceRegTIN
        End Get
        Set(ByVal value As String)
            FEInvoiceRegTIN = value
        End Set
    End Property

    Public Property EInvoiceRegNumber As String
        Get
            Return FEInvoiceRegNumber
        End Get
        Set(ByVal value As String)
            FEInvoiceRegNumber = value
        End Set
    End Property

    Public Property EInvoiceIsMalaysian As String
        Get
            Return FEInvoiceIsMalaysian
        End Get
        Set(ByVal value As String)
            ' Changing the Malaysian flag does not touch EInvoiceRegType. For example, setting "N"
            ' leaves the type at "BRN" until it is set separately.
            FEInvoiceIsMalaysian = value
        End Set
    End Property

    Public Property EInvoiceRegType As String
        Get
            Return FEInvoiceRegType
        End Get
        Set(ByVal value As String)
            ' Changing the type does not move or clear any of the per-type numbers. A value stored
            ' under the old type stays in its field.
            FEInvoiceRegType = value
        End Set
    End Property

    Public Property EInvoiceRegNumber_NRIC As String
        Get
            Return FEInvoiceRegNumber_NRIC
        End Get
        Set(ByVal value As String)
            ' This setter stores the number only in the NRIC field. EInvoiceRegNumber is not
            ' updated with it.
            FEInvoiceRegNumber_NRIC = value
        End Set
    End Property

    Public Property EInvoiceRegNumber_PASSPORT As String
        Get
            Return FEInvoiceRegNumber_PASSPORT
        End Get
        Set(ByVal value As String)
            FEInvoiceRegNumber_PASSPORT = value
        End Set
    End Property

    Public Property EInvoiceRegNumber_BRN As String
        Get
            Return FEInvoiceRegNumber_BRN
        End Get
        Set(ByVal value As String)
            FEInvoiceRegNumber_BRN = value
        End Set
    End Property

    Public Property EInvoiceRegNumber_ARMY As String
        Get
            Return FEInvoiceRegNumber_ARMY
        End Get
        Set(ByVal value As String)
            FEInvoiceRegNumber_ARMY = value
        End Set
    End Property

    Public Property EInvoiceRegSSTNumber As String
        Get
            Return FEInvoiceRegSSTNumber
        End Get
        Set(ByVal value As String)
            FEInvoiceRegSSTNumber = value
        End Set
    End Property

    Public Property EInvoiceRegTourismTaxRegNumber As String
        Get
            Return FEInvoiceRegTourismTaxRegNumber
        End Get
        Set(ByVal value As String)
            FEInvoiceRegTourismTaxRegNumber = value
        End Set
    End Property

    Public Property EInvoiceRegEmail As String
        Get
            Return FEInvoiceRegEmail
        End Get
        Set(ByVal value As String)
            FEInvoiceRegEmail = value
        End Set
    End Property

    Public Property AcEInvoiceSupplierMSICID As String
        Get
            Return FAcEInvoiceSupplierMSICID
        End Get
        Set(ByVal value As String)
            FAcEInvoiceSupplierMSICID = value
        End Set
    End Property

    Public Property EInvoiceRegBusinessActivityDescription As String
        Get
            Return FEInvoiceRegBusinessActivityDescription
        End Get
        Set(ByVal value As String)
            FEInvoiceRegBusinessActivityDescription = value
        End Set
    End Property

    Public Property EInvoiceRegContactNumber As String
        Get
            Return FEInvoiceRegContactNumber
        End Get
        Set(ByVal value As String)
            FEInvoiceRegContactNumber = value
        End Set
    End Property

    Public Property EInvoiceAddressLine0 As String
        Get
            Return FEInvoiceAddressLine0
        End Get
        Set(ByVal value As String)
            FEInvoiceAddressLine0 = value
        End Set
    End Property

    Public Property EInvoiceAddressLine1 As String
        Get
            Return FEInvoiceAddressLine1
        End Get
        Set(ByVal value As String)
            FEInvoiceAddressLine1 = value
        End Set
    End Property

    Public Property EInvoiceAddressLine2 As String
        Get
            Return FEInvoiceAddressLine2
        End Get
        Set(ByVal value As String)
            FEInvoiceAddressLine2 = value
        End Set
    End Property

    Public Property EInvoiceAddressPostalZone As String
        Get
            Return FEInvoiceAddressPostalZone
        End Get
        Set(ByVal value As String)
            FEInvoiceAddressPostalZone = value
        End Set
    End Property

    Public Property EInvoiceAddressCityName As String
        Get
            Return FEInvoiceAddressCityName
        End Get
        Set(ByVal value As String)
            FEInvoiceAddressCityName = value
        End Set
    End Property

    Public Property AcEInvoiceAddressStateID As String
        Get
            Return FAcEInvoiceAddressStateID
        End Get
        Set(ByVal value As String)
            FAcEInvoiceAddressStateID = value
        End Set
    End Property

    Public Property AcEInvoiceAddressCountryID As String
        Get
            Return FAcEInvoiceAddressCountryID
        End Get
        Set(ByVal value As String)
            FAcEInvoiceAddressCountryID = value
        End Set
    End Property

    Public Property EInvoiceIsEnabledTINValidation As String
        Get
            Return FEInvoiceIsEnabledTINValidation
        End Get
        Set(ByVal value As String)
            ' TIN validation and automatic TIN validation are separate flags. Enabling one leaves
            ' the other at "N".
            FEInvoiceIsEnabledTINValidation = value
        End Set
    End Property

    Public Property EInvoiceIsEnabledAutoTINValidation As String
        Get
            Return FEInvoiceIsEnabledAutoTINValidation
        End Get
        Set(ByVal value As String)
            FEInvoiceIsEnabledAutoTINValidation = value
        End Set
    End Property

    Public Property EInvoiceIsSelfBilledSupplier As String
        Get
            Return FEInvoiceIsSelfBilledSupplier
        End Get
        Set(ByVal value As String)
            ' This is the last e-invoice flag. Its setter, like the rest, performs no check on the
            ' text it stores.
            FEInvoiceIsSelfBilledSupplier = value
        End Set
    End Property

    ''' <summary>
    ''' Field initializers run before this body, so the values assigned here are the ones that take
    ''' effect. If a default is changed only at its declaration, it is overwritten here. Keep both
    ''' places in step.
    ''' </summary>
    Sub New()
        ' The constructor reassigns each field the same value its declaration gives. For example,
        ' FAcTermID is "CASH" from its initializer and is set to "CASH" again below, so a caller
        ' reads "CASH" either way. No assignment here reads another field, so the order of these
        ' lines does not affect the result.
        FAcSupplierID = String.Empty
        FAcSupplierName = String.Empty
        FAcSupplierNickName = String.Empty
        ' Suppose the declaration of FAcTermID were changed to another code while this line still
        ' says "CASH". New instances would still report "CASH".
        FAcTermID = "CASH"
        FAcCurrencyID = String.Empty
        FAcSupGroupID = "NA"
        FAcSupUDGroupID = "NA"

        ' The billing block resets all fourteen billing fields to empty. This matches their
        ' declarations one for one.
        FBillingAddress1 = String.Empty
        FBillingAddress2 = String.Empty
        FBillingAddress3 = String.Empty
        FBillingAddress4 = String.Empty
        FBillingTel1 = String.Empty
        FBillingTel2 = String.Empty
        FBillingFax1 = String.Empty
        FBillingFax2 = String.Empty
        FBillingPostalCode = String.Empty
        FBillingContact1 = String.Empty
        FBillingContact2 = String.Empty
        FBillingEmail = String.Empty
        FBillingHomePage = String.Empty
        FBillingBankAccountInfo = String.Empty

        ' These flag defaults must match the initializers above, or the declared value is
        ' misleading.
        FIsActive = "Y"
        FNotes = String.Empty
        FIsGSTRegister = "N"
        FGSTRegisterNumber = String.Empty
        FBusinessRegisterNumber = String.Empty
        FIsGSTSelfBilled = "N"
        FGSTSelfBilledApprovalNumber = String.Empty
        FAcTaxID = String.Empty
        ' Together with the earlier flag lines, this leaves each GST-related flag at "N" and only
        ' IsActive at "Y".
        FPurchasePriceIsGSTInclusive = "N"
        FTaxSLTRegistrationNo = String.Empty
        FTaxSVTRegistrationNo = String.Empty
        FAcTaxIDSST = String.Empty
        FSSTExemptionCertNumber = String.Empty
        ' FastOrderDataSource and AcUserID are the only non-flag, non-group fields in this block
        ' with a text default. Both must match their declarations.
        FFastOrderDataSource = "ALL"
        FAcUserID = "PROCESS MANAGER"

        'E-Invoice
        FEInvoiceRegName = String.Empty
        FEInvoiceRegTIN = String.Empty
        FEInvoiceRegNumber = String.Empty
        ' The Malaysian flag and the registration type are reset as a pair, to "Y" and "BRN",
        ' which matches their declarations.
        FEInvoiceIsMalaysian = "Y"
        FEInvoiceRegType = "BRN"


        ' All four per-type registration numbers return to empty, so no type starts with a number.
        FEInvoiceRegNumber_NRIC = String.Empty
        FEInvoiceRegNumber_PASSPORT = String.Empty
        FEInvoiceRegNumber_BRN = String.Empty
        FEInvoiceRegNumber_ARMY = String.Empty

        FEInvoiceRegSSTNumber = String.Empty
        FEInvoiceRegTourismTaxRegNumber = String.Empty
        FEInvoiceRegEmail = String.Empty
        FAcEInvoiceSupplierMSICID = String.Empty
        FEInvoiceRegBusinessActivityDescription = String.Empty
        FEInvoiceRegContactNumber = String.Empty

        ' The seven e-invoice address fields, including the state and country IDs, are all reset
        ' to empty.
        FEInvoiceAddressLine0 = String.Empty
        FEInvoiceAddressLine1 = String.Empty
        FEInvoiceAddressLine2 = String.Empty
        FEInvoiceAddressPostalZone = String.Empty
        FEInvoiceAddressCityName = String.Empty
        FAcEInvoiceAddressStateID = String.Empty
        FAcEInvoiceAddressCountryID = String.Empty

        ' The constructor ends by resetting the three e-invoice flags to "N". These match the
        ' declarations near the end of the field list.
        FEInvoiceIsEnabledTINValidation = "N"
        FEInvoiceIsEnabledAutoTINValidation = "N"
        FEInvoiceIsSelfBilledSupplier = "N"
    End Sub
End Class
