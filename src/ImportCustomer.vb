''' <summary>
''' Holds one customer record as plain mutable state: every value sits in a private field, and a
''' matching public property reads or replaces it with no checks or side effects. The constructor
''' gives every field a starting value, so a caller creates an instance, assigns only the properties
''' its source supplies, and the rest keep those defaults. Yes/no settings are held as strings such
''' as "Y" and "N" rather than Booleans, amounts as Decimal and dates as Date. The fields fall into
''' groups for the customer itself, billing contact, membership, credit and tax, and e-invoice
''' registration and address.
''' </summary>
Public Class ImportCustomer
#Region " Property Zone "
    ''' <summary>
    ''' Key of the record; it starts as an empty string, and nothing in this class rejects empty,
    ''' duplicate or Nothing values, so any such rule has to be applied by whatever consumes the
    ''' instance.
    ''' </summary>
    Private FAcCustomerID As String
    Private FAcCustomerName As String
    ''' <summary>
    ''' The term, area and group codes start as fixed codes ("CASH" for the term, "NA" for the rest)
    ''' rather than empty strings, so a record that never has them assigned still carries a
    ''' non-empty code for each.
    ''' </summary>
    Private FAcTermID As String
    Private FAcAreaID As String
    Private FAcCusGroupID As String
    Private FAcCusUDGroupID As String
    Private FBillingAddress1 As String
    Private FBillingAddress2 As String
    Private FBillingAddress3 As String
    Private FBillingAddress4 As String
    Private FBillingTel1 As String
    Private FBillingTel2 As String
    Private FBillingFax1 As String
    Private FBillingFax2 As String
    Private FBillingPostalCode As String
    Private FBillingContact1 As String
    Private FBillingContact2 As String
    Private FBillingEmail As String
    Private FBillingHomePage As String
    ''' <summary>
    ''' Flag kept as a string; the constructor sets "Y", and because the setter accepts any text,
    ''' values other than "Y" or "N" are stored and returned unchanged.
    ''' </summary>
    Private FIsActive As String
    Private FNotes As String
    '//member
    Private FAcCustomerNickName As String
    ''' <summary>
    ''' Date is a value type and cannot be Nothing; left alone it would be 0001-01-01, but the
    ''' constructor sets it to 1899-01-01 instead, and the join and marriage dates get the same
    ''' value.
    ''' </summary>
    Private FDateOfBirth As Date
    ''' <summary>
    ''' Membership flag starts as "N" and gender as "M"; neither is checked against a list of
    ''' allowed values here.
    ''' </summary>
    Private FIsMember As String
    Private FGender As String
    Private FMemberNo As String
    Private FMobileNo As String
    Private FIdentityNo As String
    Private FMemberJoinDate As Date
    ''' <summary>
    ''' Starts at 3000-01-01, so with the default join date of 1899-01-01 any present-day date falls
    ''' between the join and expire dates of a freshly built record.
    ''' </summary>
    Private FMemberExpireDate As Date
    Private FMemberMarriageDate As Date
    ''' <summary>
    ''' Ethnic, income and occupation codes start as "NA", following the same convention as the area
    ''' and group codes rather than an empty string.
    ''' </summary>
    Private FAcMemberEthnicID As String
    Private FAcMemberIncomeID As String
    Private FAcMemberOccupationID As String
    ''' <summary>
    ''' Point balance and accumulated points start at 0 and are stored independently; nothing here
    ''' keeps the balance at or below the accumulated total, and negative values are accepted.
    ''' </summary>
    Private FMemberPointBalance As Decimal
    Private FMemberPointAccumulated As Decimal
    ''//credit 
    Private FPriceCode As String
    Private FAcSalesmanID As String
    ''' <summary>
    ''' Currency code starts as an empty string, unlike the salesman code, which starts as "NA".
    ''' </summary>
    Private FAcCurrencyID As String
    ''' <summary>
    ''' Four permission flags with mixed defaults: print statement "Y", credit sales for POS "N",
    ''' exceed credit term "Y" and exceed credit limit "Y".
    ''' </summary>
    Private FIsAllowPrintStatement As String
    Private FIsAllowCreditSalesForPOS As String
    Private FIsAllowExceedCreditTerm As String
    Private FIsAllowExceedCreditLimit As String
    ''' <summary>
    ''' Credit limit and balance are both Decimal and start at 0; this class never compares them, so
    ''' a balance above the limit is stored as given.
    ''' </summary>
    Private FLocalCreditLimit As Decimal
    Private FLocalBalanceAmount As Decimal
    ''' <summary>
    ''' GST registration flag starts as "N" and the register number as empty; setting one does not
    ''' change the other.
    ''' </summary>
    Private FIsGSTRegister As String
    Private FGSTRegisterNumber As String
    Private FBusinessRegisterNumber As String
    Private FAcTaxID As String
    ''' <summary>
    ''' Declared among the credit fields but exposed next to Notes; it is a separate value from
    ''' Notes and starts empty.
    ''' </summary>
    Private FMemberNotes As String
    ''' <summary>
    ''' Parent customer link starts empty; no check here that it differs from AcCustomerID or names
    ''' an existing record.
    ''' </summary>
    Private FAcCustomerIDParentID As String
    Private FTaxSLTRegistrationNo As String
    Private FTaxSVTRegistrationNo As String
    ''' <summary>
    ''' SST tax code and exemption certificate number both start empty and are independent of
    ''' AcTaxID.
    ''' </summary>
    Private FAcTaxIDSST As String
    Private FSSTExemptionCertNumber As String
    ''' <summary>
    ''' E-invoice registration name, TIN and general registration number all start empty and are
    ''' stored apart from the billing and GST fields, so the same data may need to be set in both
    ''' places.
    ''' </summary>
    Private FEInvoiceRegName As String
    Private FEInvoiceRegTIN As String
    Private FEInvoiceRegNumber As String
    ''' <summary>
    ''' Starts as "Y"; a string flag like the others in this class.
    ''' </summary>
    Private FEInvoiceIsMalaysian As String
    ''' <summary>
    ''' Registration type starts as "BRN", which matches the suffix of one of the four per-type
    ''' number fields below; each of those fields and the general EInvoiceRegNumber are stored
    ''' separately, and nothing here copies a value between them.
    ''' </summary>
    Private FEInvoiceRegType As String
    Private FEInvoiceRegNumber_NRIC As String
    Private FEInvoiceRegNumber_PASSPORT As String
    Private FEInvoiceRegNumber_BRN As String
    Private FEInvoiceRegNumber_ARMY As String
    Private FEInvoiceRegSSTNumber As String
    Private FEInvoiceRegTourismTaxRegNumber As String
    Private FEInvoiceRegEmail As String
    ''' <summary>
    ''' MSIC code for the e-invoice registration starts empty.
    ''' </summary>
    Private FAcEInvoiceSupplierMSICID As String
    Private FEInvoiceRegBusinessActivityDescription As String
    Private FEInvoiceRegContactNumber As String
    ''' <summary>
    ''' E-invoice address lines are numbered from 0 to 2, unlike the billing lines, which run from 1
    ''' to 4.
    ''' </summary>
    Private FEInvoiceAddressLine0 As String
    Private FEInvoiceAddressLine1 As String
    Private FEInvoiceAddressLine2 As String
    Private FEInvoiceAddressPostalZone As String
    Private FEInvoiceAddressCityName As String
    ''' <summary>
    ''' State and country codes for the e-invoice address start empty, not "NA" as the area and
    ''' group codes do.
    ''' </summary>
    Private FAcEInvoiceAddressStateID As String
    Private FAcEInvoiceAddressCountryID As String
    ''' <summary>
    ''' Manual and automatic TIN validation flags both start as "N" and are set independently.
    ''' </summary>
    Private FEInvoiceIsEnabledTINValidation As String
    Private FEInvoiceIsEnabledAutoTINValidation As String
    ''' <summary>
    ''' Starts as "N"; no other field is cleared or ignored here when it is "Y".
    ''' </summary>
    Private FEInvoiceIsNotApplicable As String
    ''' <summary>
    ''' User code starts as "PROCESS MANAGER" rather than empty, so a record whose user is never
    ''' assigned carries that text.
    ''' </summary>
    Private FAcUserID As String

    ''' <summary>
    ''' Each property is a direct pass-through to its backing field: the getter returns the field
    ''' and the setter overwrites it, with no trimming, validation, defaulting or change
    ''' notification, so assigning Nothing replaces the constructor's default.
    ''' </summary>
    Public Property AcCustomerID As String
        Get
            Return FAcCustomerID
        End Get
        Set(value As String)
            FAcCustomerID = value
        End Set
    End Property
    Public Property AcCustomerName As String
        Get
            Return FAcCustomerName
        End Get
        Set(value As String)
            FAcCustomerName = value
        End Set
    End Property
    Public Property AcTermID As String
        Get
            Return FAcTermID
        End Get
        Set(value As String)
            FAcTermID = value
        End Set
    End Property
    Public Property AcAreaID As String
        Get
            Return FAcAreaID
        End Get
        Set(value As String)
            FAcAreaID = value
        End Set
    End Property
    Public Property AcCusGroupID As String
        Get
            Return FAcCusGroupID
        End Get
        Set(value As String)
            FAcCusGroupID = value
        End Set
    End Property
    Public Property AcCusUDGroupID As String
        Get
            Return FAcCusUDGroupID
        End Get
        Set(value As String)
            FAcCusUDGroupID = value
        End Set
    End Property
    Public Property BillingAddress1 As String
        Get
            Return FBillingAddress1
        End Get
        Set(value As String)
            FBillingAddress1 = value
        End Set
    End Property
    Public Property BillingAddress2 As String
        Get
            Return FBillingAddress2
        End Get
        Set(value As String)
            FBillingAddress2 = value
        End Set
    End Property
    Public Property BillingAddress3 As String
        Get
            Return FBillingAddress3
        End Get
        Set(value As String)
            FBillingAddress3 = value
        End Set
    End Property
    Public Property BillingAddress4 As String
        Get
            Return FBillingAddress4
        End Get
        Set(value As String)
            FBillingAddress4 = value
        End Set
    End Property
    Public Property BillingTel1 As String
        Get
            Return FBillingTel1
        End Get
        Set(value As String)
            FBillingTel1 = value
        End Set
    End Property
    Public Property BillingTel2 As String
        Get
            Return FBillingTel2
        End Get
        Set(value As String)
            FBillingTel2 = value
        End Set
    End Property
    Public Property BillingFax1 As String
        Get
            Return FBillingFax1
        End Get
        Set(value As String)
            FBillingFax1 = value
        End Set
    End Property
    Public Property BillingFax2 As String
        Get
            Return FBillingFax2
        End Get
        Set(value As String)
            FBillingFax2 = value
        End Set
    End Property
    Public Property BillingPostalCode As String
        Get
            Return FBillingPostalCode
        End Get
        Set(value As String)
            FBillingPostalCode = value
        End Set
    End Property
    Public Property BillingContact1 As String
        Get
            Return FBillingContact1
        End Get
        Set(value As String)
            FBillingContact1 = value
        End Set
    End Property
    ''' <summary>
    ''' Sits among the billing properties but is backed by the last-declared field; where a property
    ''' appears in the class has no effect on how it behaves.
    ''' </summary>
    Public Property AcUserID As String
        Get
            Return FAcUserID
        End Get
        Set(value As String)
            FAcUserID = value
        End Set
    End Property
    Public Property BillingContact2 As String
        Get
            Return FBillingContact2
        End Get
        Set(value As String)
            FBillingContact2 = value
        End Set
    End Property
    Public Property BillingEmail As String
        Get
            Return FBillingEmail
        End Get
        Set(value As String)
            FBillingEmail = value
        End Set
    End Property
    Public Property BillingHomePage As String
        Get
            Return FBillingHomePage
        End Get
        Set(value As String)
            FBillingHomePage = value
        End Set
    End Property
    Public Property IsActive As String
        Get
            Return FIsActive
        End Get
        Set(value As String)
            FIsActive = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the general notes; MemberNotes below is a separate field.
    ''' </summary>
    Public Property Notes As String
        Get
            Return FNotes
        End Get
        Set(value As String)
            FNotes = value
        End Set
    End Property
    Public Property MemberNotes As String
        Get
            Return FMemberNotes
        End Get
        Set(value As String)
            FMemberNotes = value
        End Set
    End Property

    Public Property AcCustomerNickName As String
        Get
            Return FAcCustomerNickName
        End Get
        Set(value As String)
            FAcCustomerNickName = value
        End Set
    End Property

    ''' <summary>
    ''' Reads 1899-01-01 until a caller assigns a date.
    ''' </summary>
    Public Property DateOfBirth As Date
        Get
            Return FDateOfBirth
        End Get
        Set(value As Date)
            FDateOfBirth = value
        End Set
    End Property

    Public Property IsMember As String
        Get
            Return FIsMember
        End Get
        Set(value As String)
            FIsMember = value
        End Set
    End Property

    Public Property Gender As String
        Get
            Return FGender
        End Get
        Set(value As String)
            FGender = value
        End Set
    End Property

    Public Property MemberNo As String
        Get
            Return FMemberNo
        End Get
        Set(value As String)
            FMemberNo = value
        End Set
    End Property

    Public Property MobileNo As String
        Get
            Return FMobileNo
        End Get
        Set(value As String)
            FMobileNo = value
        End Set
    End Property

    Public Property IdentityNo As String
        Get
            Return FIdentityNo
        End Get
        Set(value As String)
            FIdentityNo = value
        End Set
    End Property

    Public Property MemberJoinDate As Date
        Get
            Return FMemberJoinDate
        End Get
        Set(value As Date)
            FMemberJoinDate = value
        End Set
    End Property

    ''' <summary>
    ''' Reads 3000-01-01 until a caller assigns a date; nothing checks that it comes after the join
    ''' date.
    ''' </summary>
    Public Property MemberExpireDate As Date
        Get
            Return FMemberExpireDate
        End Get
        Set(value As Date)
            FMemberExpireDate = value
        End Set
    End Property

    Public Property MemberMarriageDate As Date
        Get
            Return FMemberMarriageDate
        End Get
        Set(value As Date)
            FMemberMarriageDate = value
        End Set
    End Property

    Public Property AcMemberEthnicID As String
        Get
            Return FAcMemberEthnicID
        End Get
        Set(value As String)
            FAcMemberEthnicID = value
        End Set
    End Property

    Public Property AcMemberIncomeID As String
        Get
            Return FAcMemberIncomeID
        End Get
        Set(value As String)
            FAcMemberIncomeID = value
        End Set
    End Property

    Public Property AcMemberOccupationID As String
        Get
            Return FAcMemberOccupationID
        End Get
        Set(value As String)
            FAcMemberOccupationID = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Decimal, including negative values.
    ''' </summary>
    Public Property MemberPointBalance As Decimal
        Get
            Return FMemberPointBalance
        End Get
        Set(value As Decimal)
            FMemberPointBalance = value
        End Set
    End Property

    Public Property MemberPointAccumulated As Decimal
        Get
            Return FMemberPointAccumulated
        End Get
        Set(value As Decimal)
            FMemberPointAccumulated = value
        End Set
    End Property

    Public Property PriceCode As String
        Get
            Return FPriceCode
        End Get
        Set(value As String)
            FPriceCode = value
        End Set
    End Property

    Public Property AcSalesmanID As String
        Get
            Return FAcSalesmanID
        End Get
        Set(value As String)
            FAcSalesmanID = value
        End Set
    End Property

    Public Property AcCurrencyID As String
        Get
            Return FAcCurrencyID
        End Get
        Set(value As String)
            FAcCurrencyID = value
        End Set
    End Property

    Public Property IsAllowPrintStatement As String
        Get
            Return FIsAllowPrintStatement
        End Get
        Set(value As String)
            FIsAllowPrintStatement = value
        End Set
    End Property

    Public Property IsAllowCreditSalesForPOS As String
        Get
            Return FIsAllowCreditSalesForPOS
        End Get
        Set(value As String)
            FIsAllowCreditSalesForPOS = value
        End Set
    End Property

    Public Property IsAllowExceedCreditTerm As String
        Get
            Return FIsAllowExceedCreditTerm
        End Get
        Set(value As String)
            FIsAllowExceedCreditTerm = value
        End Set
    End Property

    Public Property IsAllowExceedCreditLimit As String
        Get
            Return FIsAllowExceedCreditLimit
        End Get
        Set(value As String)
            FIsAllowExceedCreditLimit = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Decimal; the default of 0 is kept unless a caller assigns one.
    ''' </summary>
    Public Property LocalCreditLimit As Decimal
        Get
            Return FLocalCreditLimit
        End Get
        Set(value As Decimal)
            FLocalCreditLimit = value
        End Set
    End Property

    Public Property LocalBalanceAmount As Decimal
        Get
            Return FLocalBalanceAmount
        End Get
        Set(value As Decimal)
            FLocalBalanceAmount = value
        End Set
    End Property

    Public Property IsGSTRegister As String
        Get
            Return FIsGSTRegister
        End Get
        Set(value As String)
            FIsGSTRegister = value
        End Set
    End Property

    Public Property GSTRegisterNumber As String
        Get
            Return FGSTRegisterNumber
        End Get
        Set(value As String)
            FGSTRegisterNumber = value
        End Set
    End Property

    Public Property BusinessRegisterNumber As String
        Get
            Return FBusinessRegisterNumber
        End Get
        Set(value As String)
            FBusinessRegisterNumber = value
        End Set
    End Property

    Public Property AcTaxID As String
        Get
            Return FAcTaxID
        End Get
        Set(value As String)
            FAcTaxID = value
        End Set
    End Property
    Public Property AcCustomerIDParentID As String
        Get
            Return FAcCustomerIDParentID
        End Get
        Set(value As String)
            FAcCustomerIDParentID = value
        End Set
    End Property
    Public Property TaxSLTRegistrationNo As String
        Get
            Return FTaxSLTRegistrationNo
        End Get
        Set(value As String)
            FTaxSLTRegistrationNo = value
        End Set
    End Property

    Public Property TaxSVTRegistrationNo As String
        Get
            Return FTaxSVTRegistrationNo
        End Get
        Set(value As String)
            FTaxSVTRegistrationNo = value
        End Set
    End Property
    Public Property AcTaxIDSST As String
        Get
            Return FAcTaxIDSST
        End Get
        Set(value As String)
            FAcTaxIDSST = value
        End Set
    End Property

    Public Property SSTExemptionCertNumber As String
        Get
            Return FSSTExemptionCertNumber
        End Get
        Set(value As String)
            FSSTExemptionCertNumber = value
        End Set
    End Property

    Public Property EInvoiceRegName As String
        Get
            Return FEInvoiceRegName
        End Get
        Set(value As String)
            FEInvoiceRegName = value
        End Set
    End Property
    Public Property EInvoiceRegTIN As String
        Get
            Return FEInvoiceRegTIN
        End Get
        Set(value As String)
            FEInvoiceRegTIN = value
        End Set
    End Property
    ''' <summary>
    ''' General registration number, held apart from the NRIC, passport, BRN and army numbers below.
    ''' </summary>
    Public Property EInvoiceRegNumber As String
        Get
            Return FEInvoiceRegNumber
        End Get
        Set(value As String)
            FEInvoiceRegNumber = value
        End Set
    End Property
    Public Property EInvoiceIsMalaysian As String
        Get
            Return FEInvoiceIsMalaysian
        End Get
        Set(value As String)
            FEInvoiceIsMalaysian = value
        End Set
    End Property
    Public Property EInvoiceRegType As String
        Get
            Return FEInvoiceRegType
        End Get
        Set(value As String)
            FEInvoiceRegType = value
        End Set
    End Property
    Public Property EInvoiceRegNumber_NRIC As String
        Get
            Return FEInvoiceRegNumber_NRIC
        End Get
        Set(value As String)
            FEInvoiceRegNumber_NRIC = value
        End Set
    End Property
    Public Property EInvoiceRegNumber_PASSPORT As String
        Get
            Return FEInvoiceRegNumber_PASSPORT
        End Get
        Set(value As String)
            FEInvoiceRegNumber_PASSPORT = value
        End Set
    End Property

    Public Property EInvoiceRegNumber_BRN As String
        Get
            Return FEInvoiceRegNumber_BRN
        End Get
        Set(value As String)
            FEInvoiceRegNumber_BRN = value
        End Set
    End Property

    Public Property EInvoiceRegNumber_ARMY As String
        Get
            Return FEInvoiceRegNumber_ARMY
        End Get
        Set(value As String)
            FEInvoiceRegNumber_ARMY = value
        End Set
    End Property

    Public Property EInvoiceRegSSTNumber As String
        Get
            Return FEInvoiceRegSSTNumber
        End Get
        Set(value As String)
            FEInvoiceRegSSTNumber = value
        End Set
    End Property

    Public Property EInvoiceRegTourismTaxRegNumber As String
        Get
            Return FEInvoiceRegTourismTaxRegNumber
        End Get
        Set(value As String)
            FEInvoiceRegTourismTaxRegNumber = value
        End Set
    End Property
    Public Property EInvoiceRegEmail As String
        Get
            Return FEInvoiceRegEmail
        End Get
        Set(value As String)
            FEInvoiceRegEmail = value
        End Set
    End Property
    Public Property AcEInvoiceSupplierMSICID As String
        Get
            Return FAcEInvoiceSupplierMSICID
        End Get
        Set(value As String)
            FAcEInvoiceSupplierMSICID = value
        End Set
    End Property
    Public Property EInvoiceRegBusinessActivityDescription As String
        Get
            Return FEInvoiceRegBusinessActivityDescription
        End Get
        Set(value As String)
            FEInvoiceRegBusinessActivityDescription = value
        End Set
    End Property

    Public Property EInvoiceRegContactNumber As String
        Get
            Return FEInvoiceRegContactNumber
        End Get
        Set(value As String)
            FEInvoiceRegContactNumber = value
        End Set
    End Property
    ''' <summary>
    ''' First e-invoice address line; indexing starts at 0 here.
    ''' </summary>
    Public Property EInvoiceAddressLine0 As String
        Get
            Return FEInvoiceAddressLine0
        End Get
        Set(value As String)
            FEInvoiceAddressLine0 = value
        End Set
    End Property

    Public Property EInvoiceAddressLine1 As String
        Get
            Return FEInvoiceAddressLine1
        End Get
        Set(value As String)
            FEInvoiceAddressLine1 = value
        End Set
    End Property

    Public Property EInvoiceAddressLine2 As String
        Get
            Return FEInvoiceAddressLine2
        End Get
        Set(value As String)
            FEInvoiceAddressLine2 = value
        End Set
    End Property

    Public Property EInvoiceAddressPostalZone As String
        Get
            Return FEInvoiceAddressPostalZone
        End Get
        Set(value As String)
            FEInvoiceAddressPostalZone = value
        End Set
    End Property

    Public Property EInvoiceAddressCityName As String
        Get
            Return FEInvoiceAddressCityName
        End Get
        Set(value As String)
            FEInvoiceAddressCityName = value
        End Set
    End Property
    Public Property AcEInvoiceAddressStateID As String
        Get
            Return FAcEInvoiceAddressStateID
        End Get
        Set(value As String)
            FAcEInvoiceAddressStateID = value
        End Set
    End Property

    Public Property AcEInvoiceAddressCountryID As String
        Get
            Return FAcEInvoiceAddressCountryID
        End Get
        Set(value As String)
            FAcEInvoiceAddressCountryID = value
        End Set
    End Property
    Public Property EInvoiceIsEnabledTINValidation As String
        Get
            Return FEInvoiceIsEnabledTINValidation
        End Get
        Set(value As String)
            FEInvoiceIsEnabledTINValidation = value
        End Set
    End Property
    Public Property EInvoiceIsEnabledAutoTINValidation As String
        Get
            Return FEInvoiceIsEnabledAutoTINValidation
        End Get
        Set(value As String)
            FEInvoiceIsEnabledAutoTINValidation = value
        End Set
    End Property
    ''' <summary>
    ''' Read and written like the other flags, with no effect on the other e-invoice fields.
    ''' </summary>
    Public Property EInvoiceIsNotApplicable As String
        Get
            Return FEInvoiceIsNotApplicable
        End Get
        Set(value As String)
            FEInvoiceIsNotApplicable = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Sets every field in turn so that no String property reads as Nothing and every flag, code,
    ''' amount and date has a definite value before the caller assigns anything; values the caller
    ''' sets afterwards replace these, and the ones it leaves alone stay as written here.
    ''' </summary>
    Public Sub New()
        FAcCustomerID = String.Empty
        FAcCustomerName = String.Empty
        ' Term defaults to "CASH" while area, group and user-defined group default to "NA".
        FAcTermID = "CASH"
        FAcAreaID = "NA"
        FAcCusGroupID = "NA"
        FAcCusUDGroupID = "NA"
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
        ' New records start active ("Y").
        FIsActive = "Y"
        FNotes = String.Empty
        'MemberTab------------------------------------
        FAcCustomerNickName = String.Empty
        ' Example: a record built and never given a birth date returns 1899-01-01 from
        ' DateOfBirth, not Date.MinValue.
        FDateOfBirth = New Date(1899, 1, 1) ''default value
        FIsMember = "N"
        FGender = "M"
        FMemberNo = String.Empty
        FMobileNo = String.Empty
        FIdentityNo = String.Empty
        FMemberJoinDate = New Date(1899, 1, 1)
        ' The only date default in the future; join and marriage dates use the 1899-01-01 value
        ' instead.
        FMemberExpireDate = New Date(3000, 1, 1)
        FMemberMarriageDate = New Date(1899, 1, 1)
        FAcMemberEthnicID = "NA"
        FAcMemberIncomeID = "NA"
        FAcMemberOccupationID = "NA"
        ' Both point figures start at 0, so an unset record shows no points.
        FMemberPointBalance = 0
        FMemberPointAccumulated = 0
        'CreditTab----------------------------------------
        FPriceCode = "1"
        FAcSalesmanID = "NA"
        ' Left empty rather than "NA", unlike the neighbouring salesman code.
        FAcCurrencyID = String.Empty
        ' Statement printing, exceeding credit term and exceeding credit limit default to "Y";
        ' credit sales for POS defaults to "N".
        FIsAllowPrintStatement = "Y"
        FIsAllowCreditSalesForPOS = "N"
        FIsAllowExceedCreditTerm = "Y"
        FIsAllowExceedCreditLimit = "Y"
        ' Limit and balance both start at 0.
        FLocalCreditLimit = 0
        FLocalBalanceAmount = 0
        ' GST flag "N" with empty register and business numbers.
        FIsGSTRegister = "N"
        FGSTRegisterNumber = String.Empty
        FBusinessRegisterNumber = String.Empty
        FAcTaxID = String.Empty
        FMemberNotes = String.Empty
        FAcCustomerIDParentID = String.Empty
        ' Default user text assigned when a caller does not set AcUserID.
        FAcUserID = "PROCESS MANAGER"
        FTaxSLTRegistrationNo = String.Empty
        FTaxSVTRegistrationNo = String.Empty
        FAcTaxIDSST = String.Empty
        FSSTExemptionCertNumber = String.Empty
        FEInvoiceRegName = String.Empty
        FEInvoiceRegTIN = String.Empty
        FEInvoiceRegNumber = String.Empty
        ' E-invoice defaults: Malaysian "Y" and registration type "BRN", with every registration
        ' number left empty.
        FEInvoiceIsMalaysian = "Y"
        FEInvoiceRegType = "BRN"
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
        FEInvoiceAddressLine0 = String.Empty
        FEInvoiceAddressLine1 = String.Empty
        FEInvoiceAddressLine2 = String.Empty
        FEInvoiceAddressPostalZone = String.Empty
        FEInvoiceAddressCityName = String.Empty
        FAcEInvoiceAddressStateID = String.Empty
        FAcEInvoiceAddressCountryID = String.Empty
        ' Both TIN validation flags and the not-applicable flag start as "N", which completes the
        ' defaults; no field is left without an assigned value.
        FEInvoiceIsEnabledTINValidation = "N"
        FEInvoiceIsEnabledAutoTINValidation = "N"
        FEInvoiceIsNotApplicable = "N"
    End Sub
End Class
