' Holds one company's system settings and answers a few questions derived from them: company
' identity, default and transit locations, ledger account numbers with their descriptions, GST,
' SVT and SLT tax setup, cent rounding per customer document type, stock-control and search
' switches, upgrade-notification flags, and e-invoice registration and address details. The
' constructor takes a company ID and a SqlConnection, gets a SmartCompanySystemSettingCache object
' from its shared Instance method, and copies its values into private fields. Callers then read
' plain properties, or call the date-window checks for GST, SVT, SLT and e-invoicing, the currency
' comparison, or the getters that turn stored text or codes into enum values. Each value is fixed
' when the object is built; only the properties with setters can change it afterwards, and only in
' that instance.
Imports System.Data.SqlClient

''' <summary>
''' Fields are assigned in the constructor and, apart from the public setters, nowhere else. Two
''' instances built at different times can therefore hold different values if the cache object
''' returned different data in between.
''' </summary>
Public Class SmartCompanySystemSetting
    ''' <summary>
    ''' Produced only by MySystemMenuOption from the stored menu text. MostVisited has the
    ''' underlying value 0, so it is also what that getter returns when the text matches neither
    ''' option.
    ''' </summary>
    Public Enum SystemMenuOption
        MostVisited
        Bookmarks
    End Enum

    ''' <summary>
    ''' Produced by the CustomerDefaultPrice getter from stored text. PriceCode has the underlying
    ''' value 0, so it is also what the getter returns for text it does not recognise.
    ''' </summary>
    Public Enum CustomerDefaultPriceOption
        PriceCode
        LastSelling
        LastSellingPQD
    End Enum

    ''' <summary>
    ''' Mapped from text by GetSystemWhatsappMethodOptions, where None is both the starting value
    ''' and the result for anything other than API or BROWSER. The WhatsAppMethod field, however, is
    ''' copied from the cache already as this enum.
    ''' </summary>
    Public Enum WhatsAppMethodOption
        None
        API
        Browser
    End Enum

    Private Shared FInstance As SmartCompanySystemSetting

    ''' <summary>
    ''' Company identity. RegistrationNo is the only one of these fields the constructor guards
    ''' against a DBNull value, storing an empty string in that case.
    ''' </summary>
    Private FAcCompanyID As String
    Private FAcCompanyName As String
    Private FRegistrationNo As String
    ''' <summary>
    ''' Home currency code. IsHomeCurrency compares other codes to it without regard to case;
    ''' CurrencyRate is stored and returned unchanged.
    ''' </summary>
    Private FAcCurrencyID As String
    Private FCurrencyRate As Decimal

    ''' <summary>
    ''' Default stock location and transit location, each kept as an ID plus its description. Both
    ''' come from the cache, and this class does not check that the ID and description belong
    ''' together.
    ''' </summary>
    Private FAcLocationID As String
    Private FAcLocationDesc As String
    Private FAcLocationIDTransit As String
    Private FAcLocationDescTransit As String

    ''' <summary>
    ''' GST switch and validity window. IsEnableGst is text, not Boolean, and IsGSTEffective treats
    ''' only the exact value "N" as switched off. The two dates bound an inclusive window, and an
    ''' empty register number also makes GST not effective.
    ''' </summary>
    Private FIsEnableGst As String
    Private FGstEffectiveDate As Date
    Private FGstEffectiveToDate As Date
    Private FIsGstInclusive As String
    Private FGstFillingFrequency As Integer
    Private FGstRegisterNumber As String

    ''' <summary>
    ''' Tax code IDs for standard-rated and zero-rated supply and purchase, bank charges and
    ''' realised exchange gain or loss. They are read-only and passed through exactly as the cache
    ''' supplies them.
    ''' </summary>
    Private FAcTaxIDSupplyStandardRate As String
    Private FAcTaxIDSupplyZeroRate As String
    Private FAcTaxIDPurchaseStandardRate As String
    Private FAcTaxIDPurchaseZeroRate As String
    Private FAcTaxIDBankCharge As String
    Private FAcTaxIDRealizedGainLoss As String
    ''' <summary>
    ''' Text flag, copied as-is and returned without any Boolean mapping.
    ''' </summary>
    Private FIsForceAcknowledgeCashSales As String

    ''' <summary>
    ''' GSTCountryID holds the raw country code. GSTCountryIDList and GSTCountryName map it, and
    ''' both fall back to the Malaysian values for any other code.
    ''' </summary>
    Private FGSTCountryID As String
    ''' <summary>
    ''' Month count returned as-is; this class does no arithmetic with it.
    ''' </summary>
    Private FGSTBadDebtReliefClaimableMonths As Integer
    ''' <summary>
    ''' Text flag. GSTIsEnabledDeliveryOrderRules treats it as on only when it is exactly "Y".
    ''' </summary>
    Private FGSTEnabledDeliveryOrderRules As String

    ''' <summary>
    ''' SVT settings. Every one of them has a public setter, so the results of IsSVTEffective can be
    ''' changed on a single instance without touching the cache.
    ''' </summary>
    Private FIsEnableSVT As String
    Private FSVTEffectiveFromDate As Date
    Private FSVTEffectiveToDate As Date
    Private FSVTFillingFrequency As Integer
    Private FAcTaxIDServiceChargeSVT As String
    Private FSVTRegisterNumber As String

    ''' <summary>
    ''' SLT/SST settings, also settable. IsPriceSSTExclusive is a real Boolean, while IsEnableSLT
    ''' stays text and is compared against "N".
    ''' </summary>
    Private FIsEnableSLT As String
    Private FSLTEffectiveFromDate As Date
    Private FSLTEffectiveToDate As Date
    Private FSLTFillingFrequency As Integer
    Private FSLTRegisterNumber As String
    Private FAcTaxIDPurchaseSST As String
    Private FAcTaxIDSupplySST As String
    Private FIsPriceSSTExclusive As Boolean

    ''' <summary>
    ''' Cent-rounding modes. GetSystemRoundingOptions maps the names "DISABLED", "ENABLED",
    ''' "ENABLED_N" and "ENFORCED" to these values without regard to case. Disabled, with the
    ''' underlying value 0, is the fallback for any other text.
    ''' </summary>
    Enum SystemCentRoundingOptions
        Disabled
        Enabled
        Enabled_N
        Enforced
    End Enum
    ''' <summary>
    ''' One rounding mode per customer document type, nine in all. The constructor copies them from
    ''' the cache already as enum values, and they are exposed read-only.
    ''' </summary>
    Private FCentRoundOptionCusQuotation As SystemCentRoundingOptions
    Private FCentRoundOptionCusSalesOrder As SystemCentRoundingOptions
    Private FCentRoundOptionCusDeliveryOrder As SystemCentRoundingOptions
    Private FCentRoundOptionCusDeliveryReturn As SystemCentRoundingOptions
    Private FCentRoundOptionCusCashSales As SystemCentRoundingOptions
    Private FCentRoundOptionCusInvoice As SystemCentRoundingOptions
    Private FCentRoundOptionCusCreditNote As SystemCentRoundingOptions
    Private FCentRoundOptionCusDebitNote As SystemCentRoundingOptions
    Private FCentRoundOptionCusRefundNote As SystemCentRoundingOptions

    'System Setting - Account Code
    Private FAcAccountDepartmentID As String
    Private FAcAccountJobID As String

    ''' <summary>
    ''' Ledger account numbers for the sales and debtor side. They are read-only and copied
    ''' unchanged from the cache.
    ''' </summary>
    Private FAccountNoTradeDebtorControl As String
    Private FAccountNoTradeDebtorBadDebtControl As String
    Private FAccountNoSales As String
    Private FAccountNoSalesReturn As String
    Private FAccountNoSalesTax As String
    Private FAccountNoSalesDiscount As String
    Private FAccountNoServiceCharge As String
    Private FAccountNoServiceChargeGST As String
    Private FAccountNoBankCharge As String

    ''' <summary>
    ''' Ledger account numbers for the purchase and creditor side, plus exchange gain/loss, cent
    ''' rounding, other balance and cash collection. They are read-only.
    ''' </summary>
    Private FAccountNoTradeCreditorControl As String
    Private FAccountNoTradeCreditorBadDebtControl As String
    Private FAccountNoPurchase As String
    Private FAccountNoPurchaseReturn As String
    Private FAccountNoPurchaseTax As String
    Private FAccountNoPurchaseDiscount As String
    Private FAccountNoPurchaseRoundCent As String
    Private FAccountNoGainOnExchange As String
    Private FAccountNoLossOnExchange As String
    Private FAccountNoRoundCent As String
    Private FAccountNoOtherBalance As String
    Private FAccountNoSalesCashCollect As String

    ''' <summary>
    ''' Tax-related account numbers. The GST ones are read-only, but the SVT and SLT ones from
    ''' FAccountNoSVTOutputControl onward have public setters.
    ''' </summary>
    Private FAccountNoGSTDeposit As String
    Private FAccountNoGSTInputControl As String
    Private FAccountNoGSTOutputControl As String
    Private FAccountNoBadDebt As String
    Private FAccountNoGSTInputBadDebtControl As String
    Private FAccountNoGSTOutputBadDebtControl As String
    Private FAccountNoGSTReceivable As String
    Private FAccountNoGSTPayable As String
    Private FAccountNoGSTGiftRule As String
    Private FAccountNoDeferredGSTInput As String
    Private FAccountNoGSTExpenses As String
    ''' <summary>
    ''' Changing any of these through its setter does not update the matching FAccountDesc field.
    ''' Description and number can then differ on that instance.
    ''' </summary>
    Private FAccountNoSVTOutputControl As String
    Private FAccountNoSVTOutputControlPending As String
    Private FAccountNoSLTOutputControl As String
    Private FAccountNoSVTPayable As String
    Private FAccountNoSVTReceivable As String
    Private FAccountNoSLTPayable As String
    Private FAccountNoSLTReceivable As String
    Private FAccountNoServiceChargeSVT As String

    'System Setting - Account Department & Job Description
    Private FAcAccountDepartmentDesc As String
    Private FAcAccountJobDesc As String

    'System Setting - Account Description
    Private FAccountDescTradeDebtorControl As String
    Private FAccountDescTradeDebtorBadDebtControl As String
    Private FAccountDescSales As String
    Private FAccountDescSalesReturn As String
    Private FAccountDescSalesTax As String
    Private FAccountDescSalesDiscount As String
    Private FAccountDescServiceCharge As String
    Private FAccountDescServiceChargeGST As String
    Private FAccountDescBankCharge As String

    Private FAccountDescTradeCreditorControl As String
    Private FAccountDescTradeCreditorBadDebtControl As String
    Private FAccountDescPurchase As String
    Private FAccountDescPurchaseReturn As String
    Private FAccountDescPurchaseTax As String
    Private FAccountDescPurchaseDiscount As String
    Private FAccountDescPurchaseRoundCent As String
    Private FAccountDescGainOnExchange As String
    Private FAccountDescLossOnExchange As String
    Private FAccountDescRoundCent As String
    Private FAccountDescOtherBalance As String
    Private FAccountDescSalesCashCollect As String

    Private FAccountDescGSTDeposit As String
    Private FAccountDescGSTInputControl As String
    Private FAccountDescGSTOutputControl As String
    Private FAccountDescBadDebt As String
    Private FAccountDescGSTInputBadDebtControl As String
    Private FAccountDescGSTOutputBadDebtControl As String
    Private FAccountDescGSTReceivable As String
    Private FAccountDescGSTPayable As String
    Private FAccountDescGSTGiftRule As String
    Private FAccountDescDeferredGSTInput As String
    Private FAccountDescGSTExpenses As String
    Private FAccountDescSVTOutputControl As String
    Private FAccountDescSVTOutputControlPending As String
    Private FAccountDescSLTOutputControl As String
    Private FAccountDescSVTPayable As String
    Private FAccountDescSVTReceivable As String
    Private FAccountDescSLTPayable As String
    Private FAccountDescSLTReceivable As String
    Private FAccountDescServiceChargeSVT As String

    'System Setting - Stock Control
    Private FStockCostIsDeferredCalculate As Boolean
    ''' <summary>
    ''' MANUAL has the underlying value 0. It is the starting value and also the fallback in
    ''' GetSystemDeferredStockCostCalculateMethod.
    ''' </summary>
    Enum SystemDeferredStockCostCalculateMethod
        MANUAL
        AUTO
    End Enum
    Private FStockCostDeferredCalculateMethod As SystemDeferredStockCostCalculateMethod
    ''' <summary>
    ''' Prefetch and search-limit switches, each paired with a count. The counts are copied without
    ''' range checks, so zero or negative values reach callers unchanged.
    ''' </summary>
    Private FEnablePrefetchRecord As Boolean
    Private FPrefetchRecordCount As Integer
    Private FEnableSearchLimitControl As Boolean
    Private FSearchLimitControlCount As Integer

    ''' <summary>
    ''' Stock-control and location switches. Only EnableCustomerLocationControl among them has a
    ''' setter.
    ''' </summary>
    Private FShowBusinessStartupWizardOnStartup As Boolean
    Private FEnableStockControlByPurchaseGroup As Boolean
    Private FEnableStockControlBySKU As Boolean
    Private FIsEnableStockControlByStockDepartment As Boolean
    Private FEnableLocationControl As Boolean
    Private FEnableCustomerLocationControl As Boolean

    ''' <summary>
    ''' Settable menu switch, seeded by the constructor from the cache.
    ''' </summary>
    Private FIsShowNumberingForStartMenu As Boolean
    Public Property IsShowNumberingForStartMenu() As Boolean
        Get
            Return FIsShowNumberingForStartMenu
        End Get
        Set(ByVal value As Boolean)
            FIsShowNumberingForStartMenu = value
        End Set
    End Property
    ''' <summary>
    ''' Raw menu text. Because it has a setter, assigning new text changes what MySystemMenuOption
    ''' returns from then on.
    ''' </summary>
    Private FSystemMenuOptions As String
    Public Property SystemMenuOptions() As String
        Get
            Return FSystemMenuOptions
        End Get
        Set(ByVal value As String)
            FSystemMenuOptions = value
        End Set
    End Property
    ''' <summary>
    ''' Upper-cases the stored text, then compares it exactly, with no trimming. "most visited"
    ''' gives MostVisited and "Bookmarks" gives Bookmarks. Text such as " Bookmarks" or an empty
    ''' string matches neither branch, and the getter then returns the enum default, MostVisited. A
    ''' Nothing value throws at ToUpper.
    ''' </summary>
    Public ReadOnly Property MySystemMenuOption() As SystemMenuOption
        Get
            If FSystemMenuOptions.ToUpper.Equals("MOST VISITED") Then
                Return SystemMenuOption.MostVisited
            ElseIf FSystemMenuOptions.ToUpper.Equals("BOOKMARKS") Then
                Return SystemMenuOption.Bookmarks
            End If
        End Get
    End Property

    ''' <summary>
    ''' Raw default-price text. It has no setter, so the value the CustomerDefaultPrice getter works
    ''' from is fixed at construction.
    ''' </summary>
    Private FCustomerDefaultPrice As String
    ''' <summary>
    ''' Upper-cases the text and compares it exactly against three phrases. Because the match is
    ''' exact, "LAST SELLING PQD" is not captured by the shorter "LAST SELLING" branch; "Last
    ''' Selling PQD" gives LastSellingPQD. Unrecognised text falls through and returns the default,
    ''' PriceCode. Nothing throws at ToUpper.
    ''' </summary>
    Public ReadOnly Property CustomerDefaultPrice() As CustomerDefaultPriceOption
        Get
            If FCustomerDefaultPrice.ToUpper.Equals("PRICE CODE") Then
                Return CustomerDefaultPriceOption.PriceCode
            ElseIf FCustomerDefaultPrice.ToUpper.Equals("LAST SELLING") Then
                Return CustomerDefaultPriceOption.LastSelling
            ElseIf FCustomerDefaultPrice.ToUpper.Equals("LAST SELLING PQD") Then
                Return CustomerDefaultPriceOption.LastSellingPQD
            End If
        End Get
    End Property
    ''' <summary>
    ''' Settable search switch seeded from the cache, like the audit, import-lock and search-history
    ''' flags that follow.
    ''' </summary>
    Private FCustomerPopUpSearchIncludeMember As Boolean
    Public Property CustomerPopUpSearchIncludeMember() As Boolean
        Get
            Return FCustomerPopUpSearchIncludeMember
        End Get
        Set(ByVal value As Boolean)
            FCustomerPopUpSearchIncludeMember = value
        End Set
    End Property
    Private FEnableAuditTrail As Boolean
    Public Property EnableAuditTrail() As Boolean
        Get
            Return FEnableAuditTrail
        End Get
        Set(ByVal value As Boolean)
            FEnableAuditTrail = value
        End Set
    End Property
    Private FEnableImportLock As Boolean
    Public Property EnableImportLock() As Boolean
        Get
            Return FEnableImportLock
        End Get
        Set(ByVal value As Boolean)
            FEnableImportLock = value
        End Set
    End Property
    Private FEnableDocumentSearchHistory As Boolean
    Public Property EnableDocumentSearchHistory() As Boolean
        Get
            Return FEnableDocumentSearchHistory
        End Get
        Set(ByVal value As Boolean)
            FEnableDocumentSearchHistory = value
        End Set
    End Property
    ''' <summary>
    ''' Free-text option returned unchanged. No mapping to an enum happens here, unlike the menu and
    ''' price options.
    ''' </summary>
    Private FAutoCheckNewVersionOption As String
    Public Property AutoCheckNewVersionOption() As String
        Get
            Return FAutoCheckNewVersionOption
        End Get
        Set(ByVal value As String)
            FAutoCheckNewVersionOption = value
        End Set
    End Property
    ''' <summary>
    ''' Notification flags for new versions, builds and hotfixes. They are settable and independent
    ''' of each other; no member of this class combines them.
    ''' </summary>
    Private FIsNotifyForNewVersion As Boolean
    Public Property IsNotifyForNewVersion() As Boolean
        Get
            Return FIsNotifyForNewVersion
        End Get
        Set(ByVal value As Boolean)
            FIsNotifyForNewVersion = value
        End Set
    End Property
    Private FIsNotifyForNewBuild As Boolean
    Public Property IsNotifyForNewBuild() As Boolean
        Get
            Return FIsNotifyForNewBuild
        End Get
        Set(ByVal value As Boolean)
            FIsNotifyForNewBuild = value
        End Set
    End Property
    Private FIsNotifyForNewHotfix As Boolean
    Public Property IsNotifyForNewHotfix() As Boolean
        Get
            Return FIsNotifyForNewHotfix
        End Get
        Set(ByVal value As Boolean)
            FIsNotifyForNewHotfix = value
        End Set
    End Property
    ''' <summary>
    ''' Free-text notify option, returned and stored without validation.
    ''' </summary>
    Private FNewVersionNotifyOption As String
    Public Property NewVersionNotifyOption() As String
        Get
            Return FNewVersionNotifyOption
        End Get
        Set(ByVal value As String)
            FNewVersionNotifyOption = value
        End Set
    End Property
    ''' <summary>
    ''' Permission flags for upgrade, update and hotfix. They are settable and read by no other
    ''' member of this class.
    ''' </summary>
    Private FIsAllowedPerformUpgrade As Boolean
    Public Property IsAllowedPerformUpgrade() As Boolean
        Get
            Return FIsAllowedPerformUpgrade
        End Get
        Set(ByVal value As Boolean)
            FIsAllowedPerformUpgrade = value
        End Set
    End Property
    Private FIsAllowedPerformUpdate As Boolean
    Public Property IsAllowedPerformUpdate() As Boolean
        Get
            Return FIsAllowedPerformUpdate
        End Get
        Set(ByVal value As Boolean)
            FIsAllowedPerformUpdate = value
        End Set
    End Property
    Private FIsAllowedPerformHotfix As Boolean
    Public Property IsAllowedPerformHotfix() As Boolean
        Get
            Return FIsAllowedPerformHotfix
        End Get
        Set(ByVal value As Boolean)
            FIsAllowedPerformHotfix = value
        End Set
    End Property
    ''' <summary>
    ''' The constructor assigns this one through its property rather than its field. Because the
    ''' setter only stores the value, the effect is the same.
    ''' </summary>
    Private FIsNotAllowedChangeQtyDetailInStockTransfer As Boolean
    Public Property IsNotAllowedChangeQtyDetailInStockTransfer() As Boolean
        Get
            Return FIsNotAllowedChangeQtyDetailInStockTransfer
        End Get
        Set(ByVal value As Boolean)
            FIsNotAllowedChangeQtyDetailInStockTransfer = value
        End Set
    End Property
    ''' <summary>
    ''' Report-feature switches. They are read-only, so they can only come from the cache at
    ''' construction.
    ''' </summary>
    Private FEnableReportCustomQuery As Boolean
    Public ReadOnly Property EnableReportCustomQuery() As Boolean
        Get
            Return FEnableReportCustomQuery
        End Get
    End Property
    Private FEnableReportEmailSchedule As Boolean
    Public ReadOnly Property EnableReportEmailSchedule() As Boolean
        Get
            Return FEnableReportEmailSchedule
        End Get
    End Property
    Private FEnableReportBatchFileExport As Boolean
    Public ReadOnly Property EnableReportBatchFileExport() As Boolean
        Get
            Return FEnableReportBatchFileExport
        End Get
    End Property
    Private FEnableStockExtraField As Boolean
    Public ReadOnly Property EnableStockExtraField() As Boolean
        Get
            Return FEnableStockExtraField
        End Get
    End Property
    ''' <summary>
    ''' Price code text, exposed read-only through PriceCode.
    ''' </summary>
    Private FPriceCode As String
    Private FIsDisAllowedSaveEmptyStockDoc As Boolean
    Public ReadOnly Property IsDisAllowedSaveEmptyStockDoc() As Boolean
        Get
            Return FIsDisAllowedSaveEmptyStockDoc
        End Get
    End Property
    Private FIsEnableCreditLimitAndTermForSalesOrder As Boolean
    Public ReadOnly Property IsEnableCreditLimitAndTermForSalesOrder() As Boolean
        Get
            Return FIsEnableCreditLimitAndTermForSalesOrder
        End Get
    End Property
    ''' <summary>
    ''' Copied from the cache already typed as WhatsAppMethodOption, so no text mapping happens at
    ''' construction.
    ''' </summary>
    Private FWhatsAppMethod As WhatsAppMethodOption
    Public ReadOnly Property WhatsAppMethod() As WhatsAppMethodOption
        Get
            Return FWhatsAppMethod
        End Get
    End Property
    Private FIsEnableScheduleWhatsAppReport As Boolean
    Public ReadOnly Property IsEnableScheduleWhatsappReport() As Boolean
        Get
            Return FIsEnableScheduleWhatsAppReport
        End Get
    End Property
    ''' <summary>
    ''' IsHomeCurrency reads this property, not the field directly.
    ''' </summary>
    Public ReadOnly Property AcCurrencyID() As String
        Get
            Return FAcCurrencyID
        End Get
    End Property
    Public ReadOnly Property CurrencyRate() As Decimal
        Get
            Return FCurrencyRate
        End Get
    End Property
    ''' <summary>
    ''' E-invoice switch, window and frequencies. As with GST, the switch is text and only the exact
    ''' value "N" turns it off in IsEInvoiceMYSEffective.
    ''' </summary>
    Private FIsEnableEInvoiceMYS As String
    Private FEInvoiceMYSEffectiveFromDate As Date
    Private FEInvoiceMYSEffectiveToDate As Date
    Private FEInvoiceMYSProcessFrequency As Integer
    ''' <summary>
    ''' Day count returned as-is; this class does no date arithmetic with it.
    ''' </summary>
    Private FEInvoiceMYSConsolidateByDaysAfterMonth As Integer


    'Registration Info
    Private FEInvoiceRegName As String
    Private FEInvoiceRegTIN As String
    Private FEInvoiceRegNumber As String
    Private FEInvoiceIsMalaysian As String
    Private FEInvoiceRegType As String

    ''' <summary>
    ''' Four identification numbers stored side by side with EInvoiceRegType. This class does not
    ''' choose among them by type; callers get every one.
    ''' </summary>
    Private FEInvoiceRegNumber_NRIC As String
    Private FEInvoiceRegNumber_PASSPORT As String
    Private FEInvoiceRegNumber_BRN As String
    Private FEInvoiceRegNumber_ARMY As String

    Private FEInvoiceRegSSTNumber As String
    Private FEInvoiceRegTourismTaxRegNumber As String
    Private FEInvoiceRegEmail As String
    Private FAcEInvoiceSupplierMSICID As String
    Private FEInvoiceRegBusinessActivityDescription As String
    Private FEInvoiceRegContactNumber As String

    'E-Invoice Address Info
    Private FEInvoiceAddressLine0 As String
    Private FEInvoiceAddressLine1 As String
    Private FEInvoiceAddressLine2 As String
    Private FEInvoiceAddressPostalZone As String
    Private FEInvoiceAddressCityName As String
    Private FAcEInvoiceAddressStateID As String
    Private FAcEInvoiceAddressStateDesc As String
    Private FAcEInvoiceAddressCountryID As String

    ''' <summary>
    ''' The e-invoice properties from here down to the address properties only return their fields;
    ''' nothing is trimmed, defaulted or checked for DBNull.
    ''' </summary>
    Public ReadOnly Property EInvoiceRegName() As String
        Get
            Return FEInvoiceRegName
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegTIN() As String
        Get
            Return FEInvoiceRegTIN
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegNumber() As String
        Get
            Return FEInvoiceRegNumber
        End Get
    End Property
    Public ReadOnly Property EInvoiceIsMalaysian() As String
        Get
            Return FEInvoiceIsMalaysian
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegType() As String
        Get
            Return FEInvoiceRegType
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegNumber_NRIC() As String
        Get
            Return FEInvoiceRegNumber_NRIC
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegNumber_PASSPORT() As String
        Get
            Return FEInvoiceRegNumber_PASSPORT
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegNumber_BRN() As String
        Get
            Return FEInvoiceRegNumber_BRN
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegNumber_ARMY() As String
        Get
            Return FEInvoiceRegNumber_ARMY
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegSSTNumber() As String
        Get
            Return FEInvoiceRegSSTNumber
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegTourismTaxRegNumber() As String
        Get
            Return FEInvoiceRegTourismTaxRegNumber
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegEmail() As String
        Get
            Return FEInvoiceRegEmail
        End Get
    End Property
    Public ReadOnly Property AcEInvoiceSupplierMSICID() As String
        Get
            Return FAcEInvoiceSupplierMSICID
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegBusinessActivityDescription() As String
        Get
            Return FEInvoiceRegBusinessActivityDescription
        End Get
    End Property
    Public ReadOnly Property EInvoiceRegContactNumber() As String
        Get
            Return FEInvoiceRegContactNumber
        End Get
    End Property
    Public ReadOnly Property EInvoiceAddressLine0() As String
        Get
            Return FEInvoiceAddressLine0
        End Get
    End Property
    Public ReadOnly Property EInvoiceAddressLine1() As String
        Get
            Return FEInvoiceAddressLine1
        End Get
    End Property
    Public ReadOnly Property EInvoiceAddressLine2() As String
        Get
            Return FEInvoiceAddressLine2
        End Get
    End Property
    Public ReadOnly Property EInvoiceAddressPostalZone() As String
        Get
            Return FEInvoiceAddressPostalZone
        End Get
    End Property
    Public ReadOnly Property EInvoiceAddressCityName() As String
        Get
            Return FEInvoiceAddressCityName
        End Get
    End Property
    Public ReadOnly Property AcEInvoiceAddressStateID() As String
        Get
            Return FAcEInvoiceAddressStateID
        End Get
    End Property
    Public ReadOnly Property AcEInvoiceAddressStateDesc() As String
        Get
            Return FAcEInvoiceAddressStateDesc
        End Get
    End Property
    Public ReadOnly Property AcEInvoiceAddressCountryID() As String
        Get
            Return FAcEInvoiceAddressCountryID
        End Get
    End Property
    ''' <summary>
    ''' Location getters return the fields copied in the constructor, with no lookup of the
    ''' description from the ID.
    ''' </summary>
    Public ReadOnly Property AcLocationID() As String
        Get
            Return FAcLocationID
        End Get
    End Property
    Public ReadOnly Property AcLocationDesc() As String
        Get
            Return FAcLocationDesc
        End Get
    End Property
    Public ReadOnly Property AcLocationIDTransit() As String
        Get
            Return FAcLocationIDTransit
        End Get
    End Property
    Public ReadOnly Property AcLocationDescTransit() As String
        Get
            Return FAcLocationDescTransit
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw text flag. Callers testing it must compare strings, as IsGSTEffective does
    ''' against "N".
    ''' </summary>
    Public ReadOnly Property IsEnableGst() As String
        Get
            Return FIsEnableGst
        End Get
    End Property
    ''' <summary>
    ''' Lower bound of the GST window; IsGSTEffective compares it with the document date
    ''' inclusively, time of day included.
    ''' </summary>
    Public ReadOnly Property GstEffectiveDate() As Date
        Get
            Return FGstEffectiveDate
        End Get
    End Property
    ''' <summary>
    ''' Upper bound of the GST window, also inclusive in IsGSTEffective.
    ''' </summary>
    Public ReadOnly Property GstEffectiveToDate() As Date
        Get
            Return FGstEffectiveToDate
        End Get
    End Property
    Public ReadOnly Property IsGstInclusive() As String
        Get
            Return FIsGstInclusive
        End Get
    End Property
    Public ReadOnly Property GstFillingFrequency() As Integer
        Get
            Return FGstFillingFrequency
        End Get
    End Property
    ''' <summary>
    ''' The constructor has already turned a DBNull value into an empty string, and IsGSTEffective
    ''' treats that empty string as not registered.
    ''' </summary>
    Public ReadOnly Property GstRegisterNumber() As String
        Get
            Return FGstRegisterNumber
        End Get
    End Property

    Public ReadOnly Property AcTaxIDSupplyStandardRate() As String
        Get
            Return FAcTaxIDSupplyStandardRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDSupplyZeroRate() As String
        Get
            Return FAcTaxIDSupplyZeroRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDPurchaseStandardRate() As String
        Get
            Return FAcTaxIDPurchaseStandardRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDPurchaseZeroRate() As String
        Get
            Return FAcTaxIDPurchaseZeroRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDBankCharge() As String
        Get
            Return FAcTaxIDBankCharge
        End Get
    End Property
    Public ReadOnly Property AcTaxIDRealizedGainLoss() As String
        Get
            Return FAcTaxIDRealizedGainLoss
        End Get
    End Property
    Public ReadOnly Property IsForceAcknowledgeCashSales() As String
        Get
            Return FIsForceAcknowledgeCashSales
        End Get
    End Property
    Public ReadOnly Property GSTCountryID() As String
        Get
            Return FGSTCountryID
        End Get
    End Property
    Public ReadOnly Property GSTBadDebtReliefClaimableMonths() As Integer
        Get
            Return FGSTBadDebtReliefClaimableMonths
        End Get
    End Property
    Public ReadOnly Property GSTEnabledDeliveryOrderRules() As String
        Get
            Return FGSTEnabledDeliveryOrderRules
        End Get
    End Property
    ''' <summary>
    ''' Case-sensitive exact match: "Y" gives True, while "y", "Yes" or an empty string give False.
    ''' A Nothing value throws, because Equals is called on the field itself.
    ''' </summary>
    Public ReadOnly Property GSTIsEnabledDeliveryOrderRules() As Boolean
        Get
            If FGSTEnabledDeliveryOrderRules.Equals("Y") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Supported GST country codes. MYS has the underlying value 0 and is also the fallback used
    ''' below.
    ''' </summary>
    Enum SystemGSTCountryID
        MYS
        SGP
    End Enum
    ''' <summary>
    ''' Maps the stored code: "MYS" gives MYS, "SGP" gives SGP, and any other value, Nothing
    ''' included, falls to Case Else and gives MYS.
    ''' </summary>
    Public ReadOnly Property GSTCountryIDList() As SystemGSTCountryID
        Get
            Select Case FGSTCountryID
                Case "MYS"
                    Return SystemGSTCountryID.MYS
                Case "SGP"
                    Return SystemGSTCountryID.SGP
                Case Else
                    Return SystemGSTCountryID.MYS
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Uses the same cases and the same Malaysia fallback as GSTCountryIDList, so the name and the
    ''' enum agree for every input. Adding a country means updating both.
    ''' </summary>
    Public ReadOnly Property GSTCountryName() As String
        Get
            Select Case FGSTCountryID
                Case "MYS"
                    Return "Malaysia"
                Case "SGP"
                    Return "Singapore"
                Case Else
                    Return "Malaysia"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Text flag; setting it to "N" makes IsSVTEffective return False for every date.
    ''' </summary>
    Public Property IsEnableSVT() As String
        Get
            Return FIsEnableSVT
        End Get
        Set(ByVal value As String)
            FIsEnableSVT = value
        End Set
    End Property
    ''' <summary>
    ''' Inclusive lower bound used by IsSVTEffective.
    ''' </summary>
    Public Property SVTEffectiveFromDate() As Date
        Get
            Return FSVTEffectiveFromDate
        End Get
        Set(ByVal value As Date)
            FSVTEffectiveFromDate = value
        End Set
    End Property
    ''' <summary>
    ''' Inclusive upper bound used by IsSVTEffective.
    ''' </summary>
    Public Property SVTEffectiveToDate() As Date
        Get
            Return FSVTEffectiveToDate
        End Get
        Set(ByVal value As Date)
            FSVTEffectiveToDate = value
        End Set
    End Property
    Public Property SVTFillingFrequency() As Integer
        Get
            Return FSVTFillingFrequency
        End Get
        Set(ByVal value As Integer)
            FSVTFillingFrequency = value
        End Set
    End Property
    Public Property AcTaxIDServiceChargeSVT() As String
        Get
            Return FAcTaxIDServiceChargeSVT
        End Get
        Set(ByVal value As String)
            FAcTaxIDServiceChargeSVT = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the value untrimmed, unlike the constructor, which trims it. A value of "
    ''' " assigned here is therefore non-empty and counts as registered in IsSVTEffective.
    ''' </summary>
    Public Property SVTRegisterNumber() As String
        Get
            Return FSVTRegisterNumber
        End Get
        Set(ByVal value As String)
            FSVTRegisterNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Text flag; setting it to "N" makes IsSLTEffective return False for every date.
    ''' </summary>
    Public Property IsEnableSLT() As String
        Get
            Return FIsEnableSLT
        End Get
        Set(ByVal value As String)
            FIsEnableSLT = value
        End Set
    End Property
    Public Property SLTEffectiveFromDate() As Date
        Get
            Return FSLTEffectiveFromDate
        End Get
        Set(ByVal value As Date)
            FSLTEffectiveFromDate = value
        End Set
    End Property
    Public Property SLTEffectiveToDate() As Date
        Get
            Return FSLTEffectiveToDate
        End Get
        Set(ByVal value As Date)
            FSLTEffectiveToDate = value
        End Set
    End Property
    Public Property SLTFillingFrequency() As Integer
        Get
            Return FSLTFillingFrequency
        End Get
        Set(ByVal value As Integer)
            FSLTFillingFrequency = value
        End Set
    End Property
    ''' <summary>
    ''' The setter is also untrimmed, while the constructor trims. IsSLTEffective only checks that
    ''' the value is not empty.
    ''' </summary>
    Public Property SLTRegisterNumber() As String
        Get
            Return FSLTRegisterNumber
        End Get
        Set(ByVal value As String)
            FSLTRegisterNumber = value
        End Set
    End Property
    Public Property AcTaxIDPurchaseSST() As String
        Get
            Return FAcTaxIDPurchaseSST
        End Get
        Set(ByVal value As String)
            FAcTaxIDPurchaseSST = value
        End Set
    End Property
    Public Property AcTaxIDSupplySST() As String
        Get
            Return FAcTaxIDSupplySST
        End Get
        Set(ByVal value As String)
            FAcTaxIDSupplySST = value
        End Set
    End Property
    ''' <summary>
    ''' Boolean, not text like the other enable flags, so it is tested directly rather than compared
    ''' with "N".
    ''' </summary>
    Public Property IsPriceSSTExclusive() As Boolean
        Get
            Return FIsPriceSSTExclusive
        End Get
        Set(ByVal value As Boolean)
            FIsPriceSSTExclusive = value
        End Set
    End Property
    ''' <summary>
    ''' Rounding-mode getters, one per customer document type. They return the enum copied at
    ''' construction and cannot be changed on an instance.
    ''' </summary>
    Public ReadOnly Property CentRoundOptionCusQuotation() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusQuotation
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusSalesOrder() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusSalesOrder
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusDeliveryOrder() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusDeliveryOrder
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusDeliveryReturn() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusDeliveryReturn
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusCashSales() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusCashSales
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusInvoice() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusInvoice
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusCreditNote() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusCreditNote
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusDebitNote() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusDebitNote
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusRefundNote() As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusRefundNote
        End Get
    End Property

    ''' <summary>
    ''' Stock cost getters. The method value is meaningful to callers together with the Boolean
    ''' switch above; this class does not link the two.
    ''' </summary>
    Public ReadOnly Property StockCostIsDeferredCalculate() As Boolean
        Get
            Return FStockCostIsDeferredCalculate
        End Get
    End Property
    Public ReadOnly Property StockCostDeferredCalculateMethod() As SystemDeferredStockCostCalculateMethod
        Get
            Return FStockCostDeferredCalculateMethod
        End Get
    End Property
    Public ReadOnly Property EnablePrefetchRecord() As Boolean
        Get
            Return FEnablePrefetchRecord
        End Get
    End Property
    ''' <summary>
    ''' Returned unchanged from the cache, including zero or negative values.
    ''' </summary>
    Public ReadOnly Property PrefetchRecordCount() As Integer
        Get
            Return FPrefetchRecordCount
        End Get
    End Property
    Public ReadOnly Property EnableSearchLimitControl() As Boolean
        Get
            Return FEnableSearchLimitControl
        End Get
    End Property
    Public ReadOnly Property SearchLimitControlCount() As Integer
        Get
            Return FSearchLimitControlCount
        End Get
    End Property
    ''' <summary>
    ''' Raw text switch for e-invoicing; IsEInvoiceMYSEffective treats only "N" as off.
    ''' </summary>
    Public ReadOnly Property IsEnableEInvoiceMYS() As String
        Get
            Return FIsEnableEInvoiceMYS
        End Get
    End Property
    Public ReadOnly Property EInvoiceMYSEffectiveFromDate() As Date
        Get
            Return FEInvoiceMYSEffectiveFromDate
        End Get
    End Property
    Public ReadOnly Property EInvoiceMYSEffectiveToDate() As Date
        Get
            Return FEInvoiceMYSEffectiveToDate
        End Get
    End Property
    Public ReadOnly Property EInvoiceMYSProcessFrequency() As Integer
        Get
            Return FEInvoiceMYSProcessFrequency
        End Get
    End Property
    ''' <summary>
    ''' Returned as stored; not used by any member of this class.
    ''' </summary>
    Public ReadOnly Property EInvoiceMYSConsolidateByDaysAfterMonth() As Integer
        Get
            Return FEInvoiceMYSConsolidateByDaysAfterMonth
        End Get
    End Property
    Public ReadOnly Property PriceCode() As String
        Get
            Return FPriceCode
        End Get
    End Property
    Public ReadOnly Property ShowBusinessStartupWizardOnStartup() As Boolean
        Get
            Return FShowBusinessStartupWizardOnStartup
        End Get
    End Property
    Public ReadOnly Property AcCompanyID() As String
        Get
            Return FAcCompanyID
        End Get
    End Property
    Public ReadOnly Property AcAccountDepartmentID() As String
        Get
            Return FAcAccountDepartmentID
        End Get
    End Property
    Public ReadOnly Property AcAccountJobID() As String
        Get
            Return FAcAccountJobID
        End Get
    End Property
    ''' <summary>
    ''' Read-only account-number getters. Each returns the field copied from the cache in the
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property AccountNoTradeDebtorControl() As String
        Get
            Return FAccountNoTradeDebtorControl
        End Get
    End Property
    Public ReadOnly Property AccountNoTradeDebtorBadDebtControl() As String
        Get
            Return FAccountNoTradeDebtorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoSales() As String
        Get
            Return FAccountNoSales
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesReturn() As String
        Get
            Return FAccountNoSalesReturn
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesTax() As String
        Get
            Return FAccountNoSalesTax
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesDiscount() As String
        Get
            Return FAccountNoSalesDiscount
        End Get
    End Property
    Public ReadOnly Property AccountNoServiceCharge() As String
        Get
            Return FAccountNoServiceCharge
        End Get
    End Property
    Public ReadOnly Property AccountNoServiceChargeGST() As String
        Get
            Return FAccountNoServiceChargeGST
        End Get
    End Property
    Public ReadOnly Property AccountNoBankCharge() As String
        Get
            Return FAccountNoBankCharge
        End Get
    End Property
    Public ReadOnly Property AccountNoTradeCreditorControl() As String
        Get
            Return FAccountNoTradeCreditorControl
        End Get
    End Property
    Public ReadOnly Property AccountNoTradeCreditorBadDebtControl() As String
        Get
            Return FAccountNoTradeCreditorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchase() As String
        Get
            Return FAccountNoPurchase
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseReturn() As String
        Get
            Return FAccountNoPurchaseReturn
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseTax() As String
        Get
            Return FAccountNoPurchaseTax
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseDiscount() As String
        Get
            Return FAccountNoPurchaseDiscount
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseRoundCent() As String
        Get
            Return FAccountNoPurchaseRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountNoGainOnExchange() As String
        Get
            Return FAccountNoGainOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountNoLossOnExchange() As String
        Get
            Return FAccountNoLossOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountNoRoundCent() As String
        Get
            Return FAccountNoRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountNoOtherBalance() As String
        Get
            Return FAccountNoOtherBalance
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesCashCollect() As String
        Get
            Return FAccountNoSalesCashCollect
        End Get
    End Property

    Public ReadOnly Property AccountNoGSTDeposit() As String
        Get
            Return FAccountNoGSTDeposit
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTInputControl() As String
        Get
            Return FAccountNoGSTInputControl
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTOutputControl() As String
        Get
            Return FAccountNoGSTOutputControl
        End Get
    End Property
    Public ReadOnly Property AccountNoBadDebt() As String
        Get
            Return FAccountNoBadDebt
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTInputBadDebtControl() As String
        Get
            Return FAccountNoGSTInputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTOutputBadDebtControl() As String
        Get
            Return FAccountNoGSTOutputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTReceivable() As String
        Get
            Return FAccountNoGSTReceivable
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTPayable() As String
        Get
            Return FAccountNoGSTPayable
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTGiftRule() As String
        Get
            Return FAccountNoGSTGiftRule
        End Get
    End Property
    Public ReadOnly Property AccountNoDeferredGSTInput() As String
        Get
            Return FAccountNoDeferredGSTInput
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTExpenses() As String
        Get
            Return FAccountNoGSTExpenses
        End Get
    End Property
    ''' <summary>
    ''' Unlike the GST accounts above, the SVT and SLT account numbers can be reassigned on an
    ''' instance. The matching AccountDesc getters keep their original text.
    ''' </summary>
    Public Property AccountNoSVTOutputControl() As String
        Get
            Return FAccountNoSVTOutputControl
        End Get
        Set(ByVal value As String)
            FAccountNoSVTOutputControl = value
        End Set
    End Property
    Public Property AccountNoSVTOutputControlPending() As String
        Get
            Return FAccountNoSVTOutputControlPending
        End Get
        Set(ByVal value As String)
            FAccountNoSVTOutputControlPending = value
        End Set
    End Property
    Public Property AccountNoSLTOutputControl() As String
        Get
            Return FAccountNoSLTOutputControl
        End Get
        Set(ByVal value As String)
            FAccountNoSLTOutputControl = value
        End Set
    End Property
    Public Property AccountNoSVTPayable() As String
        Get
            Return FAccountNoSVTPayable
        End Get
        Set(ByVal value As String)
            FAccountNoSVTPayable = value
        End Set
    End Property
    Public Property AccountNoSVTReceivable() As String
        Get
            Return FAccountNoSVTReceivable
        End Get
        Set(ByVal value As String)
            FAccountNoSVTReceivable = value
        End Set
    End Property
    Public Property AccountNoSLTPayable() As String
        Get
            Return FAccountNoSLTPayable
        End Get
        Set(ByVal value As String)
            FAccountNoSLTPayable = value
        End Set
    End Property
    Public Property AccountNoSLTReceivable() As String
        Get
            Return FAccountNoSLTReceivable
        End Get
        Set(ByVal value As String)
            FAccountNoSLTReceivable = value
        End Set
    End Property
    Public Property AccountNoServiceChargeSVT() As String
        Get
            Return FAccountNoServiceChargeSVT
        End Get
        Set(ByVal value As String)
            FAccountNoServiceChargeSVT = value
        End Set
    End Property

    Public ReadOnly Property AcCompanyName() As String
        Get
            Return FAcCompanyName
        End Get
    End Property
    ''' <summary>
    ''' Never Nothing because of DBNull: the constructor stores an empty string when the cache
    ''' returns DBNull.
    ''' </summary>
    Public ReadOnly Property RegistrationNo() As String
        Get
            Return FRegistrationNo
        End Get
    End Property
    '======================================================================================================
    Public ReadOnly Property AcAccountDepartmentDesc() As String
        Get
            Return FAcAccountDepartmentDesc
        End Get
    End Property
    Public ReadOnly Property AcAccountJobDesc() As String
        Get
            Return FAcAccountJobDesc
        End Get
    End Property
    '======================================================================================================
    Public ReadOnly Property AccountDescTradeDebtorControl() As String
        Get
            Return FAccountDescTradeDebtorControl
        End Get
    End Property
    Public ReadOnly Property AccountDescTradeDebtorBadDebtControl() As String
        Get
            Return FAccountDescTradeDebtorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescSales() As String
        Get
            Return FAccountDescSales
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesReturn() As String
        Get
            Return FAccountDescSalesReturn
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesTax() As String
        Get
            Return FAccountDescSalesTax
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesDiscount() As String
        Get
            Return FAccountDescSalesDiscount
        End Get
    End Property
    Public ReadOnly Property AccountDescServiceCharge() As String
        Get
            Return FAccountDescServiceCharge
        End Get
    End Property
    Public ReadOnly Property AccountDescServiceChargeGST() As String
        Get
            Return FAccountDescServiceChargeGST
        End Get
    End Property

    Public ReadOnly Property AccountDescBankCharge() As String
        Get
            Return FAccountDescBankCharge
        End Get
    End Property
    Public ReadOnly Property AccountDescTradeCreditorControl() As String
        Get
            Return FAccountDescTradeCreditorControl
        End Get
    End Property
    Public ReadOnly Property AccountDescTradeCreditorBadDebtControl() As String
        Get
            Return FAccountDescTradeCreditorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchase() As String
        Get
            Return FAccountDescPurchase
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseReturn() As String
        Get
            Return FAccountDescPurchaseReturn
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseTax() As String
        Get
            Return FAccountDescPurchaseTax
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseDiscount() As String
        Get
            Return FAccountDescPurchaseDiscount
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseRoundCent() As String
        Get
            Return FAccountDescPurchaseRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountDescGainOnExchange() As String
        Get
            Return FAccountDescGainOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountDescLossOnExchange() As String
        Get
            Return FAccountDescLossOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountDescRoundCent() As String
        Get
            Return FAccountDescRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountDescOtherBalance() As String
        Get
            Return FAccountDescOtherBalance
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesCashCollect() As String
        Get
            Return FAccountDescSalesCashCollect
        End Get
    End Property

    Public ReadOnly Property AccountDescGSTDeposit() As String
        Get
            Return FAccountDescGSTDeposit
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTInputControl() As String
        Get
            Return FAccountDescGSTInputControl
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTOutputControl() As String
        Get
            Return FAccountDescGSTOutputControl
        End Get
    End Property
    Public ReadOnly Property AccountDescBadDebt() As String
        Get
            Return FAccountDescBadDebt
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTInputBadDebtControl() As String
        Get
            Return FAccountDescGSTInputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTOutputBadDebtControl() As String
        Get
            Return FAccountDescGSTOutputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTReceivable() As String
        Get
            Return FAccountDescGSTReceivable
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTPayable() As String
        Get
            Return FAccountDescGSTPayable
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTGiftRule() As String
        Get
            Return FAccountDescGSTGiftRule
        End Get
    End Property
    Public ReadOnly Property AccountDescDeferredGSTInput() As String
        Get
            Return FAccountDescDeferredGSTInput
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTExpenses() As String
        Get
            Return FAccountDescGSTExpenses
        End Get
    End Property

    ''' <summary>
    ''' Descriptions for the settable SVT and SLT account numbers. They have no setters, so keeping
    ''' them in step after a change is up to the caller.
    ''' </summary>
    Public ReadOnly Property AccountDescSVTOutputControl() As String
        Get
            Return FAccountDescSVTOutputControl
        End Get
    End Property
    Public ReadOnly Property AccountDescSVTOutputControlPending() As String
        Get
            Return FAccountDescSVTOutputControlPending
        End Get
    End Property
    Public ReadOnly Property AccountDescSLTOutputControl() As String
        Get
            Return FAccountDescSLTOutputControl
        End Get
    End Property
    Public ReadOnly Property AccountDescSVTPayable() As String
        Get
            Return FAccountDescSVTPayable
        End Get
    End Property
    Public ReadOnly Property AccountDescSVTReceivable() As String
        Get
            Return FAccountDescSVTReceivable
        End Get
    End Property
    Public ReadOnly Property AccountDescSLTPayable() As String
        Get
            Return FAccountDescSLTPayable
        End Get
    End Property
    Public ReadOnly Property AccountDescSLTReceivable() As String
        Get
            Return FAccountDescSLTReceivable
        End Get
    End Property
    Public ReadOnly Property AccountDescServiceChargeSVT() As String
        Get
            Return FAccountDescServiceChargeSVT
        End Get
    End Property

    ''' <summary>
    ''' Read-only stock-control switches. Only customer location control, below, can be changed
    ''' afterwards.
    ''' </summary>
    Public ReadOnly Property EnableStockControlByPurchaseGroup() As Boolean
        Get
            Return FEnableStockControlByPurchaseGroup
        End Get
    End Property
    Public ReadOnly Property EnableStockControlBySKU() As Boolean
        Get
            Return FEnableStockControlBySKU
        End Get
    End Property
    Public ReadOnly Property IsEnableStockControlByStockDepartment() As Boolean
        Get
            Return FIsEnableStockControlByStockDepartment
        End Get
    End Property
    Public ReadOnly Property EnableLocationControl() As Boolean
        Get
            Return FEnableLocationControl
        End Get
    End Property
    ''' <summary>
    ''' Settable; seeded by the constructor from the cache.
    ''' </summary>
    Public Property EnableCustomerLocationControl() As Boolean
        Get
            Return FEnableCustomerLocationControl
        End Get
        Set(ByVal value As Boolean)
            FEnableCustomerLocationControl = value
        End Set
    End Property

    'Constructor
    Public Sub New(ByVal paramAcCompanyID As String, ByVal paramMyConnection As SqlConnection)
        ' The object returned by SmartCompanySystemSettingCache.Instance for this company ID and
        ' connection supplies every value this class holds.
        Dim MyObject As SmartCompanySystemSettingCache
        ' The connection is passed through unchanged; this constructor neither opens nor closes
        ' it.
        MyObject = SmartCompanySystemSettingCache.Instance(paramAcCompanyID, paramMyConnection)

        FAcCompanyID = MyObject.AcCompanyID
        FAcCompanyName = MyObject.AcCompanyName
        ' RegistrationNo is normalised so that later string comparisons and concatenations never
        ' meet a DBNull value. Most other fields are copied without this check.
        If IsDBNull(MyObject.RegistrationNo) Then
            FRegistrationNo = String.Empty
        Else
            FRegistrationNo = MyObject.RegistrationNo
        End If

        ' Locations, department and job IDs, account numbers and descriptions are copied
        ' one-to-one from properties with matching names. A new setting needs a field, a property
        ' and a line here.
        FAcLocationID = MyObject.AcLocationID
        FAcLocationDesc = MyObject.AcLocationDesc
        FAcLocationIDTransit = MyObject.AcLocationIDTransit
        FAcLocationDescTransit = MyObject.AcLocationDescTransit


        FAcAccountDepartmentID = MyObject.AcAccountDepartmentID
        FAcAccountJobID = MyObject.AcAccountJobID

        FAccountNoTradeDebtorControl = MyObject.AccountNoTradeDebtorControl
        FAccountNoTradeDebtorBadDebtControl = MyObject.AccountNoTradeDebtorBadDebtControl
        FAccountNoSales = MyObject.AccountNoSales
        FAccountNoSalesReturn = MyObject.AccountNoSalesReturn
        FAccountNoSalesTax = MyObject.AccountNoSalesTax
        FAccountNoSalesDiscount = MyObject.AccountNoSalesDiscount
        FAccountNoServiceCharge = MyObject.AccountNoServiceCharge
        FAccountNoServiceChargeGST = MyObject.AccountNoServiceChargeGST
        FAccountNoBankCharge = MyObject.AccountNoBankCharge

        FAccountNoTradeCreditorControl = MyObject.AccountNoTradeCreditorControl
        FAccountNoTradeCreditorBadDebtControl = MyObject.AccountNoTradeCreditorBadDebtControl
        FAccountNoPurchase = MyObject.AccountNoPurchase
        FAccountNoPurchaseReturn = MyObject.AccountNoPurchaseReturn
        FAccountNoPurchaseTax = MyObject.AccountNoPurchaseTax
        FAccountNoPurchaseDiscount = MyObject.AccountNoPurchaseDiscount
        FAccountNoPurchaseRoundCent = MyObject.AccountNoPurchaseRoundCent
        FAccountNoGainOnExchange = MyObject.AccountNoGainOnExchange
        FAccountNoLossOnExchange = MyObject.AccountNoLossOnExchange
        FAccountNoRoundCent = MyObject.AccountNoRoundCent
        FAccountNoOtherBalance = MyObject.AccountNoOtherBalance
        FAccountNoSalesCashCollect = MyObject.AccountNoSalesCashCollect

        FAccountNoGSTDeposit = MyObject.AccountNoGSTDeposit
        FAccountNoGSTInputControl = MyObject.AccountNoGSTInputControl
        FAccountNoGSTOutputControl = MyObject.AccountNoGSTOutputControl
        FAccountNoBadDebt = MyObject.AccountNoBadDebt
        FAccountNoGSTInputBadDebtControl = MyObject.AccountNoGSTInputBadDebtControl
        FAccountNoGSTOutputBadDebtControl = MyObject.AccountNoGSTOutputBadDebtControl
        FAccountNoGSTReceivable = MyObject.AccountNoGSTReceivable
        FAccountNoGSTPayable = MyObject.AccountNoGSTPayable
        FAccountNoGSTGiftRule = MyObject.AccountNoGSTGiftRule
        FAccountNoDeferredGSTInput = MyObject.AccountNoDeferredGSTInput
        FAccountNoGSTExpenses = MyObject.AccountNoGSTExpenses

        FAccountNoSVTOutputControl = MyObject.AccountNoSVTOutputControl
        FAccountNoSVTOutputControlPending = MyObject.AccountNoSVTOutputControlPending
        FAccountNoSLTOutputControl = MyObject.AccountNoSLTOutputControl
        FAccountNoSVTPayable = MyObject.AccountNoSVTPayable
        FAccountNoSVTReceivable = MyObject.AccountNoSVTReceivable
        FAccountNoSLTPayable = MyObject.AccountNoSLTPayable
        FAccountNoSLTReceivable = MyObject.AccountNoSLTReceivable
        FAccountNoServiceChargeSVT = MyObject.AccountNoServiceChargeSVT


        FAcAccountDepartmentDesc = MyObject.AcAccountDepartmentDesc
        FAcAccountJobDesc = MyObject.AcAccountJobDesc

        FAccountDescTradeDebtorControl = MyObject.AccountDescTradeDebtorControl
        FAccountDescTradeDebtorBadDebtControl = MyObject.AccountDescTradeDebtorBadDebtControl
        FAccountDescSales = MyObject.AccountDescSales
        FAccountDescSalesReturn = MyObject.AccountDescSalesReturn
        FAccountDescSalesTax = MyObject.AccountDescSalesTax
        FAccountDescSalesDiscount = MyObject.AccountDescSalesDiscount
        FAccountDescServiceCharge = MyObject.AccountDescServiceCharge
        FAccountDescServiceChargeGST = MyObject.AccountDescServiceChargeGST
        FAccountDescBankCharge = MyObject.AccountDescBankCharge

        FAccountDescTradeCreditorControl = MyObject.AccountDescTradeCreditorControl
        FAccountDescTradeCreditorBadDebtControl = MyObject.AccountDescTradeCreditorBadDebtControl
        FAccountDescPurchase = MyObject.AccountDescPurchase
        FAccountDescPurchaseReturn = MyObject.AccountDescPurchaseReturn
        FAccountDescPurchaseTax = MyObject.AccountDescPurchaseTax
        FAccountDescPurchaseDiscount = MyObject.AccountDescPurchaseDiscount
        FAccountDescPurchaseRoundCent = MyObject.AccountDescPurchaseRoundCent
        FAccountDescGainOnExchange = MyObject.AccountDescGainOnExchange
        FAccountDescLossOnExchange = MyObject.AccountDescLossOnExchange
        FAccountDescRoundCent = MyObject.AccountDescRoundCent
        FAccountDescOtherBalance = MyObject.AccountDescOtherBalance
        FAccountDescSalesCashCollect = MyObject.AccountDescSalesCashCollect

        FAccountDescGSTDeposit = MyObject.AccountDescGSTDeposit
        FAccountDescGSTInputControl = MyObject.AccountDescGSTInputControl
        FAccountDescGSTOutputControl = MyObject.AccountDescGSTOutputControl
        FAccountDescBadDebt = MyObject.AccountDescBadDebt
        FAccountDescGSTInputBadDebtControl = MyObject.AccountDescGSTInputBadDebtControl
        FAccountDescGSTOutputBadDebtControl = MyObject.AccountDescGSTOutputBadDebtControl
        FAccountDescGSTReceivable = MyObject.AccountDescGSTReceivable
        FAccountDescGSTPayable = MyObject.AccountDescGSTPayable
        FAccountDescGSTGiftRule = MyObject.AccountDescGSTGiftRule
        FAccountDescDeferredGSTInput = MyObject.AccountDescDeferredGSTInput
        FAccountDescGSTExpenses = MyObject.AccountDescGSTExpenses

        FAccountDescSVTOutputControl = MyObject.AccountDescSVTOutputControl
        FAccountDescSVTOutputControlPending = MyObject.AccountDescSVTOutputControlPending
        FAccountDescSLTOutputControl = MyObject.AccountDescSLTOutputControl
        FAccountDescSVTPayable = MyObject.AccountDescSVTPayable
        FAccountDescSVTReceivable = MyObject.AccountDescSVTReceivable
        FAccountDescSLTPayable = MyObject.AccountDescSLTPayable
        FAccountDescSLTReceivable = MyObject.AccountDescSLTReceivable
        FAccountDescServiceChargeSVT = MyObject.AccountDescServiceChargeSVT

        ' The GST switch, dates and filing frequency are copied raw; only the register number gets
        ' DBNull handling.
        FIsEnableGst = MyObject.IsEnableGst
        FGstEffectiveDate = MyObject.GstEffectiveDate
        FGstEffectiveToDate = MyObject.GstEffectiveToDate
        FIsGstInclusive = MyObject.IsGstInclusive
        FGstFillingFrequency = MyObject.GstFillingFrequency
        ' An empty register number makes IsGSTEffective return False even when the switch and the
        ' dates allow GST. This value is not trimmed, unlike SVT and SLT.
        If IsDBNull(MyObject.GstRegisterNumber) Then
            FGstRegisterNumber = String.Empty
        Else
            FGstRegisterNumber = MyObject.GstRegisterNumber
        End If

        FAcTaxIDSupplyStandardRate = MyObject.AcTaxIDSupplyStandardRate
        FAcTaxIDSupplyZeroRate = MyObject.AcTaxIDSupplyZeroRate
        FAcTaxIDPurchaseStandardRate = MyObject.AcTaxIDPurchaseStandardRate
        FAcTaxIDPurchaseZeroRate = MyObject.AcTaxIDPurchaseZeroRate
        FAcTaxIDBankCharge = MyObject.AcTaxIDBankCharge
        FAcTaxIDRealizedGainLoss = MyObject.AcTaxIDRealizedGainLoss
        FIsForceAcknowledgeCashSales = MyObject.IsForceAcknowledgeCashSales

        FIsEnableSVT = MyObject.IsEnableSVT
        FSVTEffectiveFromDate = MyObject.SVTEffectiveFromDate
        FSVTEffectiveToDate = MyObject.SVTEffectiveToDate
        FSVTFillingFrequency = MyObject.SVTFillingFrequency
        FAcTaxIDServiceChargeSVT = MyObject.AcTaxIDServiceChargeSVT
        ' Trimming means a register number made only of spaces becomes empty, so IsSVTEffective
        ' returns False for it.
        If IsDBNull(MyObject.SVTRegisterNumber) Then
            FSVTRegisterNumber = String.Empty
        Else
            FSVTRegisterNumber = MyObject.SVTRegisterNumber.Trim
        End If

        FIsEnableSLT = MyObject.IsEnableSLT
        FSLTEffectiveFromDate = MyObject.SLTEffectiveFromDate
        FSLTEffectiveToDate = MyObject.SLTEffectiveToDate
        FSLTFillingFrequency = MyObject.SLTFillingFrequency
        FAcTaxIDPurchaseSST = MyObject.AcTaxIDPurchaseSST
        ' The same DBNull-and-trim handling as SVT, so IsSLTEffective sees an empty string for a
        ' missing or blank number.
        If IsDBNull(MyObject.SLTRegisterNumber) Then
            FSLTRegisterNumber = String.Empty
        Else
            FSLTRegisterNumber = MyObject.SLTRegisterNumber.Trim
        End If
        FAcTaxIDSupplySST = MyObject.AcTaxIDSupplySST
        FIsPriceSSTExclusive = MyObject.IsPriceSSTExclusive

        ' Raw country code; the country getters apply the Malaysia fallback when they read it, not
        ' here.
        FGSTCountryID = MyObject.GSTCountryID
        FGSTBadDebtReliefClaimableMonths = MyObject.GSTBadDebtReliefClaimableMonths
        FGSTEnabledDeliveryOrderRules = MyObject.GSTEnabledDeliveryOrderRules
        ' Rounding modes arrive from the cache already typed as SystemCentRoundingOptions, so no
        ' text mapping runs at this point.
        FCentRoundOptionCusQuotation = MyObject.CentRoundOptionCusQuotation
        FCentRoundOptionCusSalesOrder = MyObject.CentRoundOptionCusSalesOrder

        FCentRoundOptionCusDeliveryOrder = MyObject.CentRoundOptionCusDeliveryOrder
        FCentRoundOptionCusDeliveryReturn = MyObject.CentRoundOptionCusDeliveryReturn
        FCentRoundOptionCusCashSales = MyObject.CentRoundOptionCusCashSales
        FCentRoundOptionCusInvoice = MyObject.CentRoundOptionCusInvoice
        FCentRoundOptionCusCreditNote = MyObject.CentRoundOptionCusCreditNote
        FCentRoundOptionCusDebitNote = MyObject.CentRoundOptionCusDebitNote
        FCentRoundOptionCusRefundNote = MyObject.CentRoundOptionCusRefundNote

        ' The stock cost method also arrives already typed as an enum.
        FStockCostIsDeferredCalculate = MyObject.StockCostIsDeferredCalculate
        FStockCostDeferredCalculateMethod = MyObject.StockCostDeferredCalculateMethod
        FEnablePrefetchRecord = MyObject.EnablePrefetchRecord
        FPrefetchRecordCount = MyObject.PrefetchRecordCount
        FShowBusinessStartupWizardOnStartup = MyObject.ShowBusinessStartupWizardOnStartup
        FEnableStockControlByPurchaseGroup = MyObject.EnableStockControlByPurchaseGroup
        FEnableStockControlBySKU = MyObject.EnableStockControlBySKU
        FIsEnableStockControlByStockDepartment = MyObject.IsEnableStockControlByStockDepartment
        FEnableLocationControl = MyObject.EnableLocationControl
        FEnableCustomerLocationControl = MyObject.EnableCustomerLocationControl
        FIsShowNumberingForStartMenu = MyObject.IsShowNumberingForStartMenu
        ' Raw menu and default-price text. They are mapped to enums only when MySystemMenuOption
        ' or CustomerDefaultPrice is read, so bad text surfaces there, not here.
        FSystemMenuOptions = MyObject.SystemMenuOptions
        FCustomerDefaultPrice = MyObject.CustomerDefaultPrice
        FCustomerPopUpSearchIncludeMember = MyObject.CustomerPopUpSearchIncludeMember
        FEnableAuditTrail = MyObject.EnableAuditTrail
        FEnableImportLock = MyObject.EnableImportLock
        FEnableDocumentSearchHistory = MyObject.EnableDocumentSearchHistory
        FAutoCheckNewVersionOption = MyObject.AutoCheckNewVersionOption
        FIsNotifyForNewVersion = MyObject.IsNotifyForNewVersion
        FIsNotifyForNewBuild = MyObject.IsNotifyForNewBuild
        FIsNotifyForNewHotfix = MyObject.IsNotifyForNewHotfix
        FNewVersionNotifyOption = MyObject.NewVersionNotifyOption
        FIsAllowedPerformUpgrade = MyObject.IsAllowedPerformUpgrade
        FIsAllowedPerformUpdate = MyObject.IsAllowedPerformUpdate
        FIsAllowedPerformHotfix = MyObject.IsAllowedPerformHotfix
        ' Goes through the property setter, which only stores the value, so the outcome matches
        ' the direct field assignments around it.
        IsNotAllowedChangeQtyDetailInStockTransfer = MyObject.IsNotAllowedChangeQtyDetailInStockTransfer
        FEnableSearchLimitControl = MyObject.EnableSearchLimitControl
        FSearchLimitControlCount = MyObject.SearchLimitControlCount

        FEnableReportCustomQuery = MyObject.EnableReportCustomQuery
        FEnableReportEmailSchedule = MyObject.EnableReportEmailSchedule
        FEnableReportBatchFileExport = MyObject.EnableReportBatchFileExport

        FEnableStockExtraField = MyObject.EnableStockExtraField

        ' Home currency code used by IsHomeCurrency. If it is Nothing, IsHomeCurrency throws at
        ' ToUpper.
        FAcCurrencyID = MyObject.AcCurrencyID
        FCurrencyRate = MyObject.CurrencyRate
        FPriceCode = MyObject.PriceCode
        FIsDisAllowedSaveEmptyStockDoc = MyObject.IsDisAllowedSaveEmptyStockDoc
        FIsEnableCreditLimitAndTermForSalesOrder = MyObject.IsEnableCreditLimitAndTermForSalesOrder
        FWhatsAppMethod = MyObject.WhatsAppMethod
        FIsEnableScheduleWhatsAppReport = MyObject.IsEnableScheduleWhatsappReport
        ' E-invoice switch, window and frequencies, copied raw with no DBNull handling.
        FIsEnableEInvoiceMYS = MyObject.IsEnableEInvoiceMYS
        FEInvoiceMYSEffectiveFromDate = MyObject.EInvoiceMYSEffectiveFromDate
        FEInvoiceMYSEffectiveToDate = MyObject.EInvoiceMYSEffectiveToDate
        FEInvoiceMYSProcessFrequency = MyObject.EInvoiceMYSProcessFrequency
        FEInvoiceMYSConsolidateByDaysAfterMonth = MyObject.EInvoiceMYSConsolidateByDaysAfterMonth
        ' Registration, identification and address details are copied one-to-one. Unlike
        ' RegistrationNo, none of them is checked for DBNull.
        FEInvoiceRegName = MyObject.EInvoiceRegName
        FEInvoiceRegTIN = MyObject.EInvoiceRegTIN
        FEInvoiceRegNumber = MyObject.EInvoiceRegNumber
        FEInvoiceIsMalaysian = MyObject.EInvoiceIsMalaysian
        FEInvoiceRegType = MyObject.EInvoiceRegType

        FEInvoiceRegNumber_NRIC = MyObject.EInvoiceRegNumber_NRIC
        FEInvoiceRegNumber_PASSPORT = MyObject.EInvoiceRegNumber_PASSPORT
        FEInvoiceRegNumber_BRN = MyObject.EInvoiceRegNumber_BRN
        FEInvoiceRegNumber_ARMY = MyObject.EInvoiceRegNumber_ARMY

        FEInvoiceRegSSTNumber = MyObject.EInvoiceRegSSTNumber
        FEInvoiceRegTourismTaxRegNumber = MyObject.EInvoiceRegTourismTaxRegNumber
        FEInvoiceRegEmail = MyObject.EInvoiceRegEmail
        FAcEInvoiceSupplierMSICID = MyObject.AcEInvoiceSupplierMSICID
        FEInvoiceRegBusinessActivityDescription = MyObject.EInvoiceRegBusinessActivityDescription
        FEInvoiceRegContactNumber = MyObject.EInvoiceRegContactNumber

        FEInvoiceAddressLine0 = MyObject.EInvoiceAddressLine0
        FEInvoiceAddressLine1 = MyObject.EInvoiceAddressLine1
        FEInvoiceAddressLine2 = MyObject.EInvoiceAddressLine2
        FEInvoiceAddressPostalZone = MyObject.EInvoiceAddressPostalZone
        FEInvoiceAddressCityName = MyObject.EInvoiceAddressCityName
        FAcEInvoiceAddressStateID = MyObject.AcEInvoiceAddressStateID
        FAcEInvoiceAddressStateDesc = MyObject.AcEInvoiceAddressStateDesc
        FAcEInvoiceAddressCountryID = MyObject.AcEInvoiceAddressCountryID

        ' Clears only the local variable; the fields already hold their values and do not depend
        ' on this reference.
        MyObject = Nothing
    End Sub


    ''' <summary>
    ''' Upper-cases the input and matches whole names exactly. "enabled_n" gives Enabled_N,
    ''' "Enforced" gives Enforced, and "Off" or an empty string gives Disabled. A Nothing argument
    ''' throws at ToUpper before any case is tested.
    ''' </summary>
    Private Function GetSystemRoundingOptions(ByVal paramCentRoundOption As String) As SystemCentRoundingOptions
        Dim mySystemCentRoundingOptions As SystemCentRoundingOptions
        ' Starting value; every branch below assigns again, so it is only the default if the cases
        ' are changed.
        mySystemCentRoundingOptions = SystemCentRoundingOptions.Disabled

        paramCentRoundOption = paramCentRoundOption.ToUpper

        Select Case paramCentRoundOption
            Case "DISABLED"
                mySystemCentRoundingOptions = SystemCentRoundingOptions.Disabled
            Case "ENABLED"
                mySystemCentRoundingOptions = SystemCentRoundingOptions.Enabled
            Case "ENABLED_N"
                mySystemCentRoundingOptions = SystemCentRoundingOptions.Enabled_N
            Case "ENFORCED"
                mySystemCentRoundingOptions = SystemCentRoundingOptions.Enforced
            Case Else
                mySystemCentRoundingOptions = SystemCentRoundingOptions.Disabled
        End Select

        Return mySystemCentRoundingOptions
    End Function

    ''' <summary>
    ''' Upper-cases and matches: "auto" gives AUTO, while "manual", an empty string or any other
    ''' text gives MANUAL. Nothing throws at ToUpper.
    ''' </summary>
    Private Function GetSystemDeferredStockCostCalculateMethod(ByVal paramDeferredStockCostCalculateMethod As String) As SystemDeferredStockCostCalculateMethod
        Dim mySystemDeferredStockCostCalculateMethod As SystemDeferredStockCostCalculateMethod
        mySystemDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.MANUAL

        paramDeferredStockCostCalculateMethod = paramDeferredStockCostCalculateMethod.ToUpper

        Select Case paramDeferredStockCostCalculateMethod
            Case "AUTO"
                mySystemDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.AUTO
            Case "MANUAL"
                mySystemDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.MANUAL
            Case Else
                mySystemDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.MANUAL
        End Select

        Return mySystemDeferredStockCostCalculateMethod
    End Function

    ''' <summary>
    ''' Returns True only when the GST switch is not exactly "N", the document date lies within the
    ''' window with both ends included, and the register number is not empty. For example, a
    ''' document dated on the effective-to date itself counts as effective if the register number is
    ''' set.
    ''' </summary>
    Public Function IsGSTEffective(ByVal paramDocumentDate As Date) As Boolean
        Dim myResult As Boolean
        myResult = False

        ' Only the exact string "N" short-cuts to False; "n", "No", an empty string or Nothing go
        ' on to the date and register checks. VB string equality treats Nothing as empty, so this
        ' comparison does not throw.
        If FIsEnableGst = "N" Then
            myResult = False
        Else
            ' Uses And, so all three conditions are evaluated every time. Dates are compared as
            ' full values, time of day included. The register number is read through the property,
            ' which holds the DBNull-normalised value.
            If FGstEffectiveDate <= paramDocumentDate And FGstEffectiveToDate >= paramDocumentDate And GstRegisterNumber <> String.Empty Then
                myResult = True
            Else
                myResult = False
            End If
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Same rule as IsGSTEffective, applied to the SVT switch, window and register number. Any of
    ''' them may have been changed on this instance through its setter.
    ''' </summary>
    Public Function IsSVTEffective(ByVal paramDocumentDate As Date) As Boolean
        Dim myResult As Boolean
        myResult = False

        If FIsEnableSVT = "N" Then
            myResult = False
        Else
            ' The register number here may be untrimmed if it was set through SVTRegisterNumber
            ' after construction; the constructor's trimmed value is used otherwise.
            If FSVTEffectiveFromDate <= paramDocumentDate And FSVTEffectiveToDate >= paramDocumentDate And SVTRegisterNumber <> String.Empty Then
                myResult = True
            Else
                myResult = False
            End If
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Same rule as IsGSTEffective, applied to the SLT switch, window and register number.
    ''' </summary>
    Public Function IsSLTEffective(ByVal paramDocumentDate As Date) As Boolean
        Dim myResult As Boolean
        myResult = False

        If FIsEnableSLT = "N" Then
            myResult = False
        Else
            If FSLTEffectiveFromDate <= paramDocumentDate And FSLTEffectiveToDate >= paramDocumentDate And SLTRegisterNumber <> String.Empty Then
                myResult = True
            Else
                myResult = False
            End If
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Checks only the switch and the inclusive date window. Unlike the tax checks, it needs no
    ''' registration number, so an empty EInvoiceRegTIN does not stop it returning True.
    ''' </summary>
    Public Function IsEInvoiceMYSEffective(ByVal paramDocumentDate As Date) As Boolean
        Dim myResult As Boolean
        myResult = False

        If FIsEnableEInvoiceMYS = "N" Then
            myResult = False
        Else
            ' Both ends are inclusive and time of day is included in the comparison, as in the tax
            ' checks.
            If FEInvoiceMYSEffectiveFromDate <= paramDocumentDate And FEInvoiceMYSEffectiveToDate >= paramDocumentDate Then
                myResult = True
            Else
                myResult = False
            End If
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Compares without regard to case by upper-casing both sides: "usd" against a home currency of
    ''' "USD" gives True. A Nothing argument, or a Nothing home currency, throws at ToUpper.
    ''' </summary>
    Public Function IsHomeCurrency(ByVal paramAcCurrencyID As String) As Boolean
        Dim myResult As Boolean
        myResult = False

        If paramAcCurrencyID.ToUpper = AcCurrencyID.ToUpper Then
            myResult = True
        Else
            myResult = False
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Upper-cases and matches: "api" gives API, "Browser" gives Browser, and any other text,
    ''' including an empty string, gives None. Nothing throws at ToUpper.
    ''' </summary>
    Private Function GetSystemWhatsappMethodOptions(ByVal paramWhatsAppMethodOption As String) As WhatsAppMethodOption
        Dim myEnumWhatsAppMethodOption As WhatsAppMethodOption
        myEnumWhatsAppMethodOption = WhatsAppMethodOption.None

        paramWhatsAppMethodOption = paramWhatsAppMethodOption.ToUpper

        Select Case paramWhatsAppMethodOption
            Case "API"
                myEnumWhatsAppMethodOption = WhatsAppMethodOption.API
            Case "BROWSER"
                myEnumWhatsAppMethodOption = WhatsAppMethodOption.Browser
            Case Else
                myEnumWhatsAppMethodOption = WhatsAppMethodOption.None
        End Select

        Return myEnumWhatsAppMethodOption
    End Function
End Class
