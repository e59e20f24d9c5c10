''' <summary>
''' Holds one company's system settings, loaded from the first row that the stored procedure
''' pfGetCompanySystemSetting returns for a company ID. The settings cover identity, home currency,
''' locations, GST/SVT/SLT tax settings, ledger accounts, cent rounding, stock and update options,
''' WhatsApp and e-invoice details. The constructor calls DoRefreshData, which copies row values
''' into private fields. The properties serve those fields, and a few of them turn stored text into
''' enums or Booleans. The shared Instance function builds one object on its first call and returns
''' that same object on every later call, whatever company ID is passed. IsGSTEffective,
''' IsSVTEffective and IsSLTEffective combine an enable flag, a date window and a registration
''' number.
''' </summary>
Public Class SmartCompanySystemSettingCache
    ''' <summary>
    ''' Shared slot for the cached object that Instance hands out. Only Instance assigns it, and
    ''' nothing in the class ever resets it, so the company loaded first stays cached.
    ''' </summary>
    Private Shared FInstance As SmartCompanySystemSettingCache

    ''' <summary>
    ''' Company identity, copied from the first result row by DoRefreshData. RegistrationNo is
    ''' trimmed and becomes an empty string when its column is null. The ID and the name are copied
    ''' as plain text.
    ''' </summary>
    Private FAcCompanyID As String
    Private FAcCompanyName As String
    Private FRegistrationNo As String

    ''' <summary>
    ''' Home currency code and rate. IsHomeCurrency compares document currencies with FAcCurrencyID.
    ''' The rate comes from Convert.ToDecimal, so a null rate column makes DoRefreshData throw
    ''' instead of storing zero.
    ''' </summary>
    Private FAcCurrencyID As String
    Private FCurrencyRate As Decimal

    ''' <summary>
    ''' Default stock location ID and its description are loaded side by side, so callers can show
    ''' the description without a second lookup.
    ''' </summary>
    Private FAcLocationID As String
    Private FAcLocationDesc As String

    ''' <summary>
    ''' Transit location pair, loaded from its own columns in the same way as the default location
    ''' pair above.
    ''' </summary>
    Private FAcLocationIDTransit As String
    Private FAcLocationDescTransit As String

    ''' <summary>
    ''' Kept as raw text rather than Boolean. IsGSTEffective treats only the exact value "N" as
    ''' disabled, so any other text, including an empty string or a lower-case "n", leaves the
    ''' decision to the date window and the registration number.
    ''' </summary>
    Private FIsEnableGst As String
    ''' <summary>
    ''' Inclusive start of the GST window tested by IsGSTEffective. It comes from
    ''' Convert.ToDateTime, so it keeps any time of day the database returns, and a null column
    ''' throws during loading.
    ''' </summary>
    Private FGstEffectiveDate As Date
    ''' <summary>
    ''' Inclusive end of the GST window. Because the comparison uses the full DateTime, a document
    ''' stamped later on the same day as a midnight end value falls outside the window.
    ''' </summary>
    Private FGstEffectiveToDate As Date
    Private FIsGstInclusive As String
    ''' <summary>
    ''' Filing frequency, read with Convert.ToInt32 and exposed unchanged. This class gives the
    ''' number no meaning of its own.
    ''' </summary>
    Private FGstFillingFrequency As Integer
    ''' <summary>
    ''' Trimmed GST registration number. An empty value makes IsGSTEffective return False even for a
    ''' date inside the window.
    ''' </summary>
    Private FGstRegisterNumber As String
    ''' <summary>
    ''' Default tax code IDs for standard-rated and zero-rated supplies and purchases, bank charges
    ''' and realized exchange gain or loss. Each is plain text from the row, and a null column
    ''' becomes an empty string.
    ''' </summary>
    Private FAcTaxIDSupplyStandardRate As String
    Private FAcTaxIDSupplyZeroRate As String
    Private FAcTaxIDPurchaseStandardRate As String
    Private FAcTaxIDPurchaseZeroRate As String
    Private FAcTaxIDBankCharge As String
    Private FAcTaxIDRealizedGainLoss As String
    ''' <summary>
    ''' Raw text returned unchanged by IsForceAcknowledgeCashSales. Nothing in this class turns it
    ''' into a Boolean.
    ''' </summary>
    Private FIsForceAcknowledgeCashSales As String
    ''' <summary>
    ''' Country code text. GSTCountryIDList and GSTCountryName map it, and anything other than "MYS"
    ''' or "SGP" falls back to the MYS / Malaysia result.
    ''' </summary>
    Private FGSTCountryID As String
    ''' <summary>
    ''' Month count read with Convert.ToInt32 and passed through as is. A null column throws during
    ''' DoRefreshData.
    ''' </summary>
    Private FGSTBadDebtReliefClaimableMonths As Integer
    ''' <summary>
    ''' Raw text. GSTIsEnabledDeliveryOrderRules derives a Boolean from it that is True only for the
    ''' exact string "Y".
    ''' </summary>
    Private FGSTEnabledDeliveryOrderRules As String

    ''' <summary>
    ''' The SVT settings follow the GST group: a text enable flag, an inclusive date window, a
    ''' filing frequency, a service-charge tax code and a trimmed registration number.
    ''' IsSVTEffective combines them in the same way IsGSTEffective does.
    ''' </summary>
    Private FIsEnableSVT As String
    Private FSVTEffectiveFromDate As Date
    Private FSVTEffectiveToDate As Date
    Private FSVTFillingFrequency As Integer
    Private FAcTaxIDServiceChargeSVT As String
    Private FSVTRegisterNumber As String

    ''' <summary>
    ''' The SLT settings have the same shape as SVT, minus the tax code. IsSLTEffective tests them
    ''' with the same rule of flag, window and non-empty registration number.
    ''' </summary>
    Private FIsEnableSLT As String
    Private FSLTEffectiveFromDate As Date
    Private FSLTEffectiveToDate As Date
    Private FSLTFillingFrequency As Integer
    Private FSLTRegisterNumber As String


    ''' <summary>
    ''' SST tax code IDs for purchases and supplies, kept as plain text and settable through public
    ''' properties.
    ''' </summary>
    Private FAcTaxIDPurchaseSST As String
    Private FAcTaxIDSupplySST As String

    ''' <summary>
    ''' Set to True only when the source column holds exactly "Y". Any other text, or a null column,
    ''' gives False.
    ''' </summary>
    Private FIsPriceSSTExclusive As Boolean
    ''' <summary>
    ''' Cent-rounding choice for each customer document type. Each one is parsed by
    ''' GetSystemRoundingOptions, so unknown or empty text becomes Disabled rather than raising an
    ''' error.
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

    ''' <summary>
    ''' Default department and job IDs. Their display descriptions are held in
    ''' FAcAccountDepartmentDesc and FAcAccountJobDesc further down.
    ''' </summary>
    Private FAcAccountDepartmentID As String
    Private FAcAccountJobID As String

    ''' <summary>
    ''' Default ledger account numbers used for posting. Each is copied through ToString, so once a
    ''' row has loaded, a null column shows up as an empty string rather than Nothing.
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
    Private FAccountNoSVTOutputControl As String
    Private FAccountNoSVTOutputControlPending As String
    Private FAccountNoSLTOutputControl As String

    ''' <summary>
    ''' SVT and SLT payable and receivable accounts. Unlike most account numbers here, these can
    ''' also be overwritten through public setters.
    ''' </summary>
    Private FAccountNoSVTPayable As String
    Private FAccountNoSVTReceivable As String
    Private FAccountNoSLTPayable As String
    Private FAccountNoSLTReceivable As String

    ''' <summary>
    ''' SVT service-charge account. Like the SVT and SLT accounts above, it has a public setter.
    ''' </summary>
    Private FAccountNoServiceChargeSVT As String
    Private FAcAccountDepartmentDesc As String
    Private FAcAccountJobDesc As String

    ''' <summary>
    ''' Account descriptions, one for each account number above, loaded from the matching
    ''' AccountDesc columns. They hold display text only and play no part in any check made by this
    ''' class.
    ''' </summary>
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


    ''' <summary>
    ''' Deferred stock-cost settings. DoRefreshData upper-cases the flag before testing it, so "y"
    ''' and "Y" both count. The method falls back to MANUAL for any text other than "AUTO".
    ''' </summary>
    Private FStockCostIsDeferredCalculate As Boolean
    Private FStockCostDeferredCalculateMethod As SystemDeferredStockCostCalculateMethod

    ''' <summary>
    ''' Prefetch switch and record count. Both columns must be present, and the count must not be
    ''' null, because neither read is guarded the way the search-limit pair is.
    ''' </summary>
    Private FEnablePrefetchRecord As Boolean
    Private FPrefetchRecordCount As Integer

    ''' <summary>
    ''' Search-limit switch and count. When their columns are missing from the result, the switch is
    ''' off and the count is 100.
    ''' </summary>
    Private FEnableSearchLimitControl As Boolean
    Private FSearchLimitControlCount As Integer

    ''' <summary>
    ''' Startup wizard flag, True only for an exact "Y" in a column that must be present.
    ''' </summary>
    Private FShowBusinessStartupWizardOnStartup As Boolean

    ''' <summary>
    ''' Stock control switches. The purchase-group and SKU columns must exist. The stock-department
    ''' and both location flags become False when their columns are absent.
    ''' </summary>
    Private FEnableStockControlByPurchaseGroup As Boolean

    Private FEnableStockControlBySKU As Boolean
    Private FIsEnableStockControlByStockDepartment As Boolean
    Private FEnableLocationControl As Boolean
    Private FEnableCustomerLocationControl As Boolean

    ''' <summary>
    ''' Start menu numbering flag. It has a setter, but the next DoRefreshData overwrites whatever
    ''' was set.
    ''' </summary>
    Private FIsShowNumberingForStartMenu As Boolean

    ''' <summary>
    ''' Raw menu option text. MySystemMenuOption turns it into an enum every time that property is
    ''' read, so a change to this field shows up at once.
    ''' </summary>
    Private FSystemMenuOptions As String
    ''' <summary>
    ''' Raw default-price text. The public CustomerDefaultPrice property parses it on every read,
    ''' and no property returns the raw string.
    ''' </summary>
    Private FCustomerDefaultPrice As String
    ''' <summary>
    ''' Defaults to True when its column is absent, unlike most of the optional flags here, which
    ''' default to False.
    ''' </summary>
    Private FCustomerPopUpSearchIncludeMember As Boolean

    ''' <summary>
    ''' Audit trail, import lock and document search history flags. Their columns are required, and
    ''' the last two are read from columns named with an Is prefix.
    ''' </summary>
    Private FEnableAuditTrail As Boolean
    Private FEnableImportLock As Boolean
    Private FEnableDocumentSearchHistory As Boolean

    ''' <summary>
    ''' Purchase order print-control flag, read from a required column and True only for "Y".
    ''' </summary>
    Private FIsEnablePrintControlPurchaseOrder As Boolean

    ''' <summary>
    ''' Free-text update-check option. It is not parsed here, and it becomes "Every 7 Days" when its
    ''' column is missing.
    ''' </summary>
    Private FAutoCheckNewVersionOption As String
    ''' <summary>
    ''' Notification flags for new releases. When their columns are absent, version and build
    ''' default to False and hotfix defaults to True.
    ''' </summary>
    Private FIsNotifyForNewVersion As Boolean
    Private FIsNotifyForNewBuild As Boolean
    Private FIsNotifyForNewHotfix As Boolean
    ''' <summary>
    ''' Free-text notify timing, with a fallback of "Next Login" when the column is missing.
    ''' </summary>
    Private FNewVersionNotifyOption As String
    ''' <summary>
    ''' Permission flags for the three update kinds. When their columns are absent, upgrade defaults
    ''' to False while update and hotfix default to True.
    ''' </summary>
    Private FIsAllowedPerformUpgrade As Boolean
    Private FIsAllowedPerformUpdate As Boolean
    Private FIsAllowedPerformHotfix As Boolean

    ''' <summary>
    ''' Defaults to True when its column is missing from the result.
    ''' </summary>
    Private FIsNotAllowedChangeQtyDetailInStockTransfer As Boolean

    ''' <summary>
    ''' Report features and the stock extra-field switch. Each defaults to False when its column is
    ''' missing, and each is exposed read-only.
    ''' </summary>
    Private FEnableReportCustomQuery As Boolean
    Private FEnableReportEmailSchedule As Boolean
    Private FEnableReportBatchFileExport As Boolean
    Private FEnableStockExtraField As Boolean
    ''' <summary>
    ''' Price code text, set to "1" when the column is absent.
    ''' </summary>
    Private FPriceCode As String

    ''' <summary>
    ''' Defaults to True when its column is absent.
    ''' </summary>
    Private FIsDisAllowedSaveEmptyStockDoc As Boolean

    ''' <summary>
    ''' Defaults to True when its column is absent, like FIsDisAllowedSaveEmptyStockDoc.
    ''' </summary>
    Private FIsEnableCreditLimitAndTermForSalesOrder As Boolean

    ''' <summary>
    ''' WhatsApp sending method. It is assigned only when the WhatsappMethod column exists. Without
    ''' that column, a new object keeps the enum's zero value, None, and a reload keeps the previous
    ''' value.
    ''' </summary>
    Private FWhatsAppMethod As WhatsAppMethodOption
    ''' <summary>
    ''' Assigned only when its column exists. On a new object without that column it stays False.
    ''' </summary>
    Private FIsEnableScheduleWhatsAppReport As Boolean
    ''' <summary>
    ''' E-invoice switch, kept as raw text and returned unchanged. No method here combines it with
    ''' the e-invoice date window the way the GST, SVT and SLT checks combine theirs.
    ''' </summary>
    Private FIsEnableEInvoiceMYS As String
    ''' <summary>
    ''' E-invoice window, process frequency and consolidation day count, all read from required
    ''' columns. A null date or number makes Convert throw during DoRefreshData.
    ''' </summary>
    Private FEInvoiceMYSEffectiveFromDate As Date
    Private FEInvoiceMYSEffectiveToDate As Date
    Private FEInvoiceMYSProcessFrequency As Integer
    Private FEInvoiceMYSConsolidateByDaysAfterMonth As Integer

    ''' <summary>
    ''' E-invoice registration details, copied as text. The suffixed number fields are held
    ''' alongside FEInvoiceRegNumber, and this class does not pick among them by FEInvoiceRegType.
    ''' </summary>
    Private FEInvoiceRegName As String
    Private FEInvoiceRegTIN As String
    Private FEInvoiceRegNumber As String
    Private FEInvoiceIsMalaysian As String
    Private FEInvoiceRegType As String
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

    ''' <summary>
    ''' Address used for e-invoicing. The state has both an ID and a description, while the country
    ''' has only an ID.
    ''' </summary>
    Private FEInvoiceAddressLine0 As String
    Private FEInvoiceAddressLine1 As String
    Private FEInvoiceAddressLine2 As String
    Private FEInvoiceAddressPostalZone As String
    Private FEInvoiceAddressCityName As String
    Private FAcEInvoiceAddressStateID As String
    Private FAcEInvoiceAddressStateDesc As String
    Private FAcEInvoiceAddressCountryID As String

    ''' <summary>
    ''' Values for the CustomerDefaultPrice property, matched against the stored texts "PRICE CODE",
    ''' "LAST SELLING" and "LAST SELLING PQD" after upper-casing.
    ''' </summary>
    Public Enum CustomerDefaultPriceOption
        PriceCode
        LastSelling
        LastSellingPQD
    End Enum

    ''' <summary>
    ''' Values for MySystemMenuOption, matched against "MOST VISITED" and "BOOKMARKS" after
    ''' upper-casing.
    ''' </summary>
    Public Enum SystemMenuOption
        MostVisited
        Bookmarks
    End Enum

    ''' <summary>
    ''' None is also the result GetSystemWhatsappMethodOptions gives for any text other than "API"
    ''' or "BROWSER".
    ''' </summary>
    Public Enum WhatsAppMethodOption
        None
        API
        Browser
    End Enum

    ''' <summary>
    ''' The setter changes only this object. Nothing in the class writes the value back, and the
    ''' next DoRefreshData replaces it with the database value.
    ''' </summary>
    Public Property IsShowNumberingForStartMenu As Boolean
        Get
            Return FIsShowNumberingForStartMenu
        End Get
        Set(ByVal value As Boolean)
            FIsShowNumberingForStartMenu = value
        End Set
    End Property

    Public Property SystemMenuOptions As String
        Get
            Return FSystemMenuOptions
        End Get
        Set(ByVal value As String)
            FSystemMenuOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Upper-cases the stored text and compares it whole, so "Bookmarks" maps to Bookmarks. Text
    ''' that matches neither value falls off the end of the getter, where VB returns the enum's zero
    ''' value, MostVisited. If no row was ever loaded, the field is Nothing and ToUpper throws.
    ''' </summary>
    Public ReadOnly Property MySystemMenuOption As SystemMenuOption
        Get
            If FSystemMenuOptions.ToUpper.Equals("MOST VISITED") Then
                Return SystemMenuOption.MostVisited
            ElseIf FSystemMenuOptions.ToUpper.Equals("BOOKMARKS") Then
                Return SystemMenuOption.Bookmarks
            End If
        End Get
    End Property

    ''' <summary>
    ''' Equals compares the whole upper-cased string, so "Last Selling PQD" cannot be caught by the
    ''' "LAST SELLING" test, and the order of the tests does not matter. Unmatched text falls off
    ''' the end of the getter and returns the zero value, PriceCode.
    ''' </summary>
    Public ReadOnly Property CustomerDefaultPrice As CustomerDefaultPriceOption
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
    ''' Settable in memory only. DoRefreshData resets it to the column value, or to True when the
    ''' column is absent.
    ''' </summary>
    Public Property CustomerPopUpSearchIncludeMember As Boolean
        Get
            Return FCustomerPopUpSearchIncludeMember
        End Get
        Set(ByVal value As Boolean)
            FCustomerPopUpSearchIncludeMember = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other read/write flags in this block, the setter affects only this cached object
    ''' until the next reload.
    ''' </summary>
    Public Property EnableAuditTrail As Boolean
        Get
            Return FEnableAuditTrail
        End Get
        Set(ByVal value As Boolean)
            FEnableAuditTrail = value
        End Set
    End Property

    Public Property EnableImportLock As Boolean
        Get
            Return FEnableImportLock
        End Get
        Set(ByVal value As Boolean)
            FEnableImportLock = value
        End Set
    End Property

    Public Property EnableDocumentSearchHistory As Boolean
        Get
            Return FEnableDocumentSearchHistory
        End Get
        Set(ByVal value As Boolean)
            FEnableDocumentSearchHistory = value
        End Set
    End Property

    Public Property IsEnablePrintControlPurchaseOrder As Boolean
        Get
            Return FIsEnablePrintControlPurchaseOrder
        End Get
        Set(ByVal value As Boolean)
            FIsEnablePrintControlPurchaseOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Returned as free text. Interpreting values such as "Every 7 Days" is left to the caller.
    ''' </summary>
    Public Property AutoCheckNewVersionOption As String
        Get
            Return FAutoCheckNewVersionOption
        End Get
        Set(ByVal value As String)
            FAutoCheckNewVersionOption = value
        End Set
    End Property

    Public Property IsNotifyForNewVersion As Boolean
        Get
            Return FIsNotifyForNewVersion
        End Get
        Set(ByVal value As Boolean)
            FIsNotifyForNewVersion = value
        End Set
    End Property

    Public Property IsNotifyForNewBuild As Boolean
        Get
            Return FIsNotifyForNewBuild
        End Get
        Set(ByVal value As Boolean)
            FIsNotifyForNewBuild = value
        End Set
    End Property

    Public Property IsNotifyForNewHotfix As Boolean
        Get
            Return FIsNotifyForNewHotfix
        End Get
        Set(ByVal value As Boolean)
            FIsNotifyForNewHotfix = value
        End Set
    End Property

    ''' <summary>
    ''' Free text, with a fallback of "Next Login" from DoRefreshData.
    ''' </summary>
    Public Property NewVersionNotifyOption As String
        Get
            Return FNewVersionNotifyOption
        End Get
        Set(ByVal value As String)
            FNewVersionNotifyOption = value
        End Set
    End Property

    Public Property IsAllowedPerformUpgrade As Boolean
        Get
            Return FIsAllowedPerformUpgrade
        End Get
        Set(ByVal value As Boolean)
            FIsAllowedPerformUpgrade = value
        End Set
    End Property

    Public Property IsAllowedPerformUpdate As Boolean
        Get
            Return FIsAllowedPerformUpdate
        End Get
        Set(ByVal value As Boolean)
            FIsAllowedPerformUpdate = value
        End Set
    End Property

    Public Property IsAllowedPerformHotfix As Boolean
        Get
            Return FIsAllowedPerformHotfix
        End Get
        Set(ByVal value As Boolean)
            FIsAllowedPerformHotfix = value
        End Set
    End Property

    Public Property IsNotAllowedChangeQtyDetailInStockTransfer As Boolean
        Get
            Return FIsNotAllowedChangeQtyDetailInStockTransfer
        End Get
        Set(ByVal value As Boolean)
            FIsNotAllowedChangeQtyDetailInStockTransfer = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so only DoRefreshData can change the value.
    ''' </summary>
    Public ReadOnly Property EnableReportCustomQuery As Boolean
        Get
            Return FEnableReportCustomQuery
        End Get
    End Property

    Public ReadOnly Property EnableReportEmailSchedule As Boolean
        Get
            Return FEnableReportEmailSchedule
        End Get
    End Property

    Public ReadOnly Property EnableReportBatchFileExport As Boolean
        Get
            Return FEnableReportBatchFileExport
        End Get
    End Property

    Public ReadOnly Property EnableStockExtraField As Boolean
        Get
            Return FEnableStockExtraField
        End Get
    End Property

    Public Property IsDisAllowedSaveEmptyStockDoc As Boolean
        Get
            Return FIsDisAllowedSaveEmptyStockDoc
        End Get
        Set(ByVal value As Boolean)
            FIsDisAllowedSaveEmptyStockDoc = value
        End Set
    End Property

    Public ReadOnly Property IsEnableCreditLimitAndTermForSalesOrder As Boolean
        Get
            Return FIsEnableCreditLimitAndTermForSalesOrder
        End Get
    End Property

    ''' <summary>
    ''' Already parsed into the enum during loading. Callers never see the raw column text.
    ''' </summary>
    Public ReadOnly Property WhatsAppMethod As WhatsAppMethodOption
        Get
            Return FWhatsAppMethod
        End Get
    End Property

    Public ReadOnly Property IsEnableScheduleWhatsappReport As Boolean
        Get
            Return FIsEnableScheduleWhatsAppReport
        End Get
    End Property

    ''' <summary>
    ''' The CentRoundOption columns map to these names without regard to case. Disabled is both the
    ''' first value and the fallback for unknown text.
    ''' </summary>
    Public Enum SystemCentRoundingOptions
        Disabled
        Enabled
        Enabled_N
        Enforced
    End Enum

    ''' <summary>
    ''' MANUAL is the zero value and the fallback in GetSystemDeferredStockCostCalculateMethod, so
    ''' only the text "AUTO", in any case, selects AUTO.
    ''' </summary>
    Public Enum SystemDeferredStockCostCalculateMethod
        MANUAL
        AUTO
    End Enum

    ''' <summary>
    ''' MYS comes first, so it is the zero value. GSTCountryIDList also returns it for any code it
    ''' does not recognise.
    ''' </summary>
    Public Enum SystemGSTCountryID
        MYS
        SGP
    End Enum

    ''' <summary>
    ''' Home currency code that IsHomeCurrency compares with. It stays Nothing if DoRefreshData
    ''' found no row.
    ''' </summary>
    Public ReadOnly Property AcCurrencyID As String
        Get
            Return FAcCurrencyID
        End Get
    End Property
    ''' <summary>
    ''' Rate exactly as stored, with no rounding or scaling by this class.
    ''' </summary>
    Public ReadOnly Property CurrencyRate As Decimal
        Get
            Return FCurrencyRate
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegName As String
        Get
            Return FEInvoiceRegName
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegTIN As String
        Get
            Return FEInvoiceRegTIN
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegNumber As String
        Get
            Return FEInvoiceRegNumber
        End Get
    End Property

    ''' <summary>
    ''' Text rather than a Boolean. This class does not interpret its value.
    ''' </summary>
    Public ReadOnly Property EInvoiceIsMalaysian As String
        Get
            Return FEInvoiceIsMalaysian
        End Get
    End Property

    ''' <summary>
    ''' Registration type text. Nothing here uses it to select one of the suffixed registration
    ''' numbers below.
    ''' </summary>
    Public ReadOnly Property EInvoiceRegType As String
        Get
            Return FEInvoiceRegType
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegNumber_NRIC As String
        Get
            Return FEInvoiceRegNumber_NRIC
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegNumber_PASSPORT As String
        Get
            Return FEInvoiceRegNumber_PASSPORT
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegNumber_BRN As String
        Get
            Return FEInvoiceRegNumber_BRN
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegNumber_ARMY As String
        Get
            Return FEInvoiceRegNumber_ARMY
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegSSTNumber As String
        Get
            Return FEInvoiceRegSSTNumber
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegTourismTaxRegNumber As String
        Get
            Return FEInvoiceRegTourismTaxRegNumber
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegEmail As String
        Get
            Return FEInvoiceRegEmail
        End Get
    End Property

    Public ReadOnly Property AcEInvoiceSupplierMSICID As String
        Get
            Return FAcEInvoiceSupplierMSICID
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegBusinessActivityDescription As String
        Get
            Return FEInvoiceRegBusinessActivityDescription
        End Get
    End Property

    Public ReadOnly Property EInvoiceRegContactNumber As String
        Get
            Return FEInvoiceRegContactNumber
        End Get
    End Property

    Public ReadOnly Property EInvoiceAddressLine0 As String
        Get
            Return FEInvoiceAddressLine0
        End Get
    End Property

    Public ReadOnly Property EInvoiceAddressLine1 As String
        Get
            Return FEInvoiceAddressLine1
        End Get
    End Property

    Public ReadOnly Property EInvoiceAddressLine2 As String
        Get
            Return FEInvoiceAddressLine2
        End Get
    End Property

    Public ReadOnly Property EInvoiceAddressPostalZone As String
        Get
            Return FEInvoiceAddressPostalZone
        End Get
    End Property

    Public ReadOnly Property EInvoiceAddressCityName As String
        Get
            Return FEInvoiceAddressCityName
        End Get

    End Property

    Public ReadOnly Property AcEInvoiceAddressStateID As String
        Get
            Return FAcEInvoiceAddressStateID
        End Get
    End Property

    Public ReadOnly Property AcEInvoiceAddressStateDesc As String
        Get
            Return FAcEInvoiceAddressStateDesc
        End Get
    End Property

    Public ReadOnly Property AcEInvoiceAddressCountryID As String
        Get
            Return FAcEInvoiceAddressCountryID
        End Get
    End Property

    ''' <summary>
    ''' Default location ID. Its description is served separately by AcLocationDesc.
    ''' </summary>
    Public ReadOnly Property AcLocationID() As String
        Get
            Return FAcLocationID
        End Get
    End Property
    Public ReadOnly Property AcLocationDesc As String
        Get
            Return FAcLocationDesc
        End Get
    End Property

    ''' <summary>
    ''' Transit location ID, paired with AcLocationDescTransit.
    ''' </summary>
    Public ReadOnly Property AcLocationIDTransit() As String
        Get
            Return FAcLocationIDTransit
        End Get
    End Property
    Public ReadOnly Property AcLocationDescTransit As String
        Get
            Return FAcLocationDescTransit
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw flag text. A caller that needs the GST state for a given date should use
    ''' IsGSTEffective, which also checks the window and the registration number.
    ''' </summary>
    Public ReadOnly Property IsEnableGst As String
        Get
            Return FIsEnableGst
        End Get
    End Property
    ''' <summary>
    ''' Inclusive lower bound used by IsGSTEffective.
    ''' </summary>
    Public ReadOnly Property GstEffectiveDate As Date
        Get
            Return FGstEffectiveDate
        End Get
    End Property
    ''' <summary>
    ''' Inclusive upper bound. For example, an end value at midnight and a document at 10:00 on that
    ''' same day gives paramDocumentDate &gt; FGstEffectiveToDate, so GST is not effective.
    ''' </summary>
    Public ReadOnly Property GstEffectiveToDate As Date
        Get
            Return FGstEffectiveToDate
        End Get
    End Property
    Public ReadOnly Property IsGstInclusive As String
        Get
            Return FIsGstInclusive
        End Get
    End Property
    Public ReadOnly Property GstFillingFrequency As Integer
        Get
            Return FGstFillingFrequency
        End Get
    End Property
    ''' <summary>
    ''' Trimmed value, or empty when the column is null or only spaces. An empty value turns
    ''' IsGSTEffective off.
    ''' </summary>
    Public ReadOnly Property GstRegisterNumber As String
        Get
            Return FGstRegisterNumber
        End Get
    End Property
    Public ReadOnly Property AcTaxIDSupplyStandardRate As String
        Get
            Return FAcTaxIDSupplyStandardRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDSupplyZeroRate As String
        Get
            Return FAcTaxIDSupplyZeroRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDPurchaseStandardRate As String
        Get
            Return FAcTaxIDPurchaseStandardRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDPurchaseZeroRate As String
        Get
            Return FAcTaxIDPurchaseZeroRate
        End Get
    End Property
    Public ReadOnly Property AcTaxIDBankCharge As String
        Get
            Return FAcTaxIDBankCharge
        End Get
    End Property
    Public ReadOnly Property AcTaxIDRealizedGainLoss As String
        Get
            Return FAcTaxIDRealizedGainLoss
        End Get
    End Property
    Public ReadOnly Property IsForceAcknowledgeCashSales As String
        Get
            Return FIsForceAcknowledgeCashSales
        End Get
    End Property
    ''' <summary>
    ''' Raw code. Use GSTCountryIDList or GSTCountryName for the mapped forms.
    ''' </summary>
    Public ReadOnly Property GSTCountryID As String
        Get
            Return FGSTCountryID
        End Get
    End Property

    Public ReadOnly Property GSTBadDebtReliefClaimableMonths As Integer
        Get
            Return FGSTBadDebtReliefClaimableMonths
        End Get
    End Property
    Public ReadOnly Property GSTEnabledDeliveryOrderRules As String
        Get
            Return FGSTEnabledDeliveryOrderRules
        End Get
    End Property
    ''' <summary>
    ''' The comparison is exact and case-sensitive: "Y" gives True, while "y", "N" or an empty
    ''' string give False. If no row was loaded, the field is Nothing and Equals throws.
    ''' </summary>
    Public ReadOnly Property GSTIsEnabledDeliveryOrderRules() As Boolean
        Get
            Return FGSTEnabledDeliveryOrderRules.Equals("Y")
        End Get
    End Property
    ''' <summary>
    ''' "MYS" and "SGP" map to their enum values. Any other code, including an empty string, falls
    ''' to MYS, so callers cannot tell an unknown country from Malaysia through this property.
    ''' </summary>
    Public ReadOnly Property GSTCountryIDList As SystemGSTCountryID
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
    ''' Same mapping as GSTCountryIDList, with names: "SGP" gives Singapore and every other code
    ''' gives Malaysia.
    ''' </summary>
    Public ReadOnly Property GSTCountryName As String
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
    ''' Settable. Setting it to "N" makes IsSVTEffective return False for every date, while any
    ''' other text hands the decision to the date window and the registration number.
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
    ''' Changing either window bound changes IsSVTEffective results straight away, because that
    ''' method reads these fields on every call.
    ''' </summary>
    Public Property SVTEffectiveFromDate() As Date
        Get
            Return FSVTEffectiveFromDate
        End Get
        Set(ByVal value As Date)
            FSVTEffectiveFromDate = value
        End Set
    End Property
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
    ''' Setting an empty string makes IsSVTEffective return False. The setter does not trim, so a
    ''' value of spaces passes the non-empty test, although DoRefreshData would trim it to empty.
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
    ''' Same rule as IsEnableSVT: only "N" disables IsSLTEffective outright.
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
    ''' An empty value disables IsSLTEffective. Unlike the loader, the setter does not trim.
    ''' </summary>
    Public Property SLTRegisterNumber() As String
        Get
            Return FSLTRegisterNumber
        End Get
        Set(ByVal value As String)
            FSLTRegisterNumber = value
        End Set
    End Property

    ''' <summary>
    ''' SST tax codes are settable in memory and are reloaded from the row by DoRefreshData.
    ''' </summary>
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
    ''' Holds the Boolean already parsed from the "Y" test during loading. A setter change lasts
    ''' until the next reload.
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
    ''' Each cent-rounding property returns the enum parsed at load time, so callers never deal with
    ''' the column text.
    ''' </summary>
    Public ReadOnly Property CentRoundOptionCusQuotation As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusQuotation
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusSalesOrder As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusSalesOrder
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusDeliveryOrder As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusDeliveryOrder
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusDeliveryReturn As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusDeliveryReturn
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusCashSales As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusCashSales
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusInvoice As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusInvoice
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusCreditNote As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusCreditNote
        End Get
    End Property
    Public ReadOnly Property CentRoundOptionCusDebitNote As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusDebitNote
        End Get
    End Property

    Public ReadOnly Property CentRoundOptionCusRefundNote As SystemCentRoundingOptions
        Get
            Return FCentRoundOptionCusRefundNote
        End Get
    End Property

    ''' <summary>
    ''' True for "Y" in any case. This is the only flag here that the loader upper-cases before
    ''' comparing.
    ''' </summary>
    Public ReadOnly Property StockCostIsDeferredCalculate As Boolean
        Get
            Return FStockCostIsDeferredCalculate
        End Get
    End Property

    Public ReadOnly Property StockCostDeferredCalculateMethod As SystemDeferredStockCostCalculateMethod
        Get
            Return FStockCostDeferredCalculateMethod
        End Get
    End Property

    ''' <summary>
    ''' Prefetch flag and count come from required columns, with no fallback.
    ''' </summary>
    Public ReadOnly Property EnablePrefetchRecord As Boolean
        Get
            Return FEnablePrefetchRecord
        End Get
    End Property
    Public ReadOnly Property PrefetchRecordCount As Integer
        Get
            Return FPrefetchRecordCount
        End Get
    End Property

    ''' <summary>
    ''' False and 100 when the columns are missing, otherwise the stored values.
    ''' </summary>
    Public ReadOnly Property EnableSearchLimitControl As Boolean
        Get
            Return FEnableSearchLimitControl
        End Get
    End Property

    Public ReadOnly Property SearchLimitControlCount As Integer
        Get
            Return FSearchLimitControlCount
        End Get
    End Property

    ''' <summary>
    ''' Price code text, "1" when the column is absent.
    ''' </summary>
    Public ReadOnly Property PriceCode As String
        Get
            Return FPriceCode
        End Get
    End Property

    ''' <summary>
    ''' Raw e-invoice switch text. It is not checked against the e-invoice window.
    ''' </summary>
    Public ReadOnly Property IsEnableEInvoiceMYS As String
        Get
            Return FIsEnableEInvoiceMYS
        End Get
    End Property
    ''' <summary>
    ''' Read from required columns. A null value makes DoRefreshData throw before any later
    ''' e-invoice field is set.
    ''' </summary>
    Public ReadOnly Property EInvoiceMYSEffectiveFromDate As Date
        Get
            Return FEInvoiceMYSEffectiveFromDate
        End Get
    End Property
    Public ReadOnly Property EInvoiceMYSEffectiveToDate As Date
        Get
            Return FEInvoiceMYSEffectiveToDate
        End Get
    End Property
    Public ReadOnly Property EInvoiceMYSProcessFrequency As Integer
        Get
            Return FEInvoiceMYSProcessFrequency
        End Get
    End Property
    Public ReadOnly Property EInvoiceMYSConsolidateByDaysAfterMonth As Integer
        Get
            Return FEInvoiceMYSConsolidateByDaysAfterMonth
        End Get
    End Property
    ''' <summary>
    ''' True only for an exact "Y".
    ''' </summary>
    Public ReadOnly Property ShowBusinessStartupWizardOnStartup As Boolean
        Get
            Return FShowBusinessStartupWizardOnStartup
        End Get
    End Property

    ''' <summary>
    ''' Company ID as returned by the procedure, not necessarily as the caller passed it.
    ''' </summary>
    Public ReadOnly Property AcCompanyID As String
        Get
            Return FAcCompanyID
        End Get
    End Property

    ''' <summary>
    ''' Default department and job IDs. Their descriptions are exposed by AcAccountDepartmentDesc
    ''' and AcAccountJobDesc.
    ''' </summary>
    Public ReadOnly Property AcAccountDepartmentID As String
        Get
            Return FAcAccountDepartmentID
        End Get
    End Property
    Public ReadOnly Property AcAccountJobID As String
        Get
            Return FAcAccountJobID
        End Get
    End Property
    ''' <summary>
    ''' Read-only account numbers. After a load, a null column surfaces here as an empty string.
    ''' </summary>
    Public ReadOnly Property AccountNoTradeDebtorControl As String
        Get
            Return FAccountNoTradeDebtorControl
        End Get
    End Property
    Public ReadOnly Property AccountNoTradeDebtorBadDebtControl As String
        Get
            Return FAccountNoTradeDebtorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoSales As String
        Get
            Return FAccountNoSales
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesReturn As String
        Get
            Return FAccountNoSalesReturn
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesTax As String
        Get
            Return FAccountNoSalesTax
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesDiscount As String
        Get
            Return FAccountNoSalesDiscount
        End Get
    End Property
    Public ReadOnly Property AccountNoServiceCharge As String
        Get
            Return FAccountNoServiceCharge
        End Get
    End Property
    Public ReadOnly Property AccountNoServiceChargeGST As String
        Get
            Return FAccountNoServiceChargeGST
        End Get
    End Property
    Public ReadOnly Property AccountNoBankCharge As String
        Get
            Return FAccountNoBankCharge
        End Get
    End Property
    Public ReadOnly Property AccountNoTradeCreditorControl As String
        Get
            Return FAccountNoTradeCreditorControl
        End Get
    End Property
    Public ReadOnly Property AccountNoTradeCreditorBadDebtControl As String
        Get
            Return FAccountNoTradeCreditorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchase As String
        Get
            Return FAccountNoPurchase
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseReturn As String
        Get
            Return FAccountNoPurchaseReturn
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseTax As String
        Get
            Return FAccountNoPurchaseTax
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseDiscount As String
        Get
            Return FAccountNoPurchaseDiscount
        End Get
    End Property
    Public ReadOnly Property AccountNoPurchaseRoundCent As String
        Get
            Return FAccountNoPurchaseRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountNoGainOnExchange As String
        Get
            Return FAccountNoGainOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountNoLossOnExchange As String
        Get
            Return FAccountNoLossOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountNoRoundCent As String
        Get
            Return FAccountNoRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountNoOtherBalance As String
        Get
            Return FAccountNoOtherBalance
        End Get
    End Property
    Public ReadOnly Property AccountNoSalesCashCollect As String
        Get
            Return FAccountNoSalesCashCollect
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTDeposit As String
        Get
            Return FAccountNoGSTDeposit
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTInputControl As String
        Get
            Return FAccountNoGSTInputControl
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTOutputControl As String
        Get
            Return FAccountNoGSTOutputControl
        End Get
    End Property
    Public ReadOnly Property AccountNoBadDebt As String
        Get
            Return FAccountNoBadDebt
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTInputBadDebtControl As String
        Get
            Return FAccountNoGSTInputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTOutputBadDebtControl As String
        Get
            Return FAccountNoGSTOutputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTReceivable As String
        Get
            Return FAccountNoGSTReceivable
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTPayable As String
        Get
            Return FAccountNoGSTPayable
        End Get
    End Property
    ''' <summary>
    ''' Backed by the column AccountNoGiftRuleGST, whose word order differs from this property's
    ''' name.
    ''' </summary>
    Public ReadOnly Property AccountNoGSTGiftRule As String
        Get
            Return FAccountNoGSTGiftRule
        End Get
    End Property
    Public ReadOnly Property AccountNoDeferredGSTInput As String
        Get
            Return FAccountNoDeferredGSTInput
        End Get
    End Property
    Public ReadOnly Property AccountNoGSTExpenses As String
        Get
            Return FAccountNoGSTExpenses
        End Get
    End Property
    ''' <summary>
    ''' Writable account number. A change made here is lost on the next DoRefreshData.
    ''' </summary>
    Public Property AccountNoSVTOutputControl As String
        Get
            Return FAccountNoSVTOutputControl
        End Get
        Set(ByVal value As String)
            FAccountNoSVTOutputControl = value
        End Set
    End Property

    Public Property AccountNoSVTOutputControlPending As String
        Get
            Return FAccountNoSVTOutputControlPending
        End Get
        Set(ByVal value As String)
            FAccountNoSVTOutputControlPending = value
        End Set
    End Property

    Public Property AccountNoSLTOutputControl As String
        Get
            Return FAccountNoSLTOutputControl
        End Get
        Set(ByVal value As String)
            FAccountNoSLTOutputControl = value
        End Set
    End Property

    Public Property AccountNoSVTPayable As String
        Get
            Return FAccountNoSVTPayable
        End Get
        Set(ByVal value As String)
            FAccountNoSVTPayable = value
        End Set
    End Property

    Public Property AccountNoSVTReceivable As String
        Get
            Return FAccountNoSVTReceivable
        End Get
        Set(ByVal value As String)
            FAccountNoSVTReceivable = value
        End Set
    End Property

    Public Property AccountNoSLTPayable As String
        Get
            Return FAccountNoSLTPayable
        End Get
        Set(ByVal value As String)
            FAccountNoSLTPayable = value
        End Set
    End Property

    Public Property AccountNoSLTReceivable As String
        Get
            Return FAccountNoSLTReceivable
        End Get
        Set(ByVal value As String)
            FAccountNoSLTReceivable = value
        End Set
    End Property

    Public Property AccountNoServiceChargeSVT As String
        Get
            Return FAccountNoServiceChargeSVT
        End Get
        Set(ByVal value As String)
            FAccountNoServiceChargeSVT = value
        End Set
    End Property
    Public ReadOnly Property AcCompanyName As String
        Get
            Return FAcCompanyName
        End Get
    End Property
    ''' <summary>
    ''' Trimmed, or empty when null.
    ''' </summary>
    Public ReadOnly Property RegistrationNo As String
        Get
            Return FRegistrationNo
        End Get
    End Property
    Public ReadOnly Property AcAccountDepartmentDesc As String
        Get
            Return FAcAccountDepartmentDesc
        End Get
    End Property
    Public ReadOnly Property AcAccountJobDesc As String
        Get
            Return FAcAccountJobDesc
        End Get
    End Property
    ''' <summary>
    ''' Display descriptions matching the account numbers above, loaded from their own columns.
    ''' </summary>
    Public ReadOnly Property AccountDescTradeDebtorControl As String
        Get
            Return FAccountDescTradeDebtorControl
        End Get
    End Property
    Public ReadOnly Property AccountDescTradeDebtorBadDebtControl As String
        Get
            Return FAccountDescTradeDebtorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescSales As String
        Get
            Return FAccountDescSales
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesReturn As String
        Get
            Return FAccountDescSalesReturn
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesTax As String
        Get
            Return FAccountDescSalesTax
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesDiscount As String
        Get
            Return FAccountDescSalesDiscount
        End Get
    End Property
    Public ReadOnly Property AccountDescServiceCharge As String
        Get
            Return FAccountDescServiceCharge
        End Get
    End Property
    Public ReadOnly Property AccountDescServiceChargeGST As String
        Get
            Return FAccountDescServiceChargeGST
        End Get
    End Property
    Public ReadOnly Property AccountDescBankCharge As String
        Get
            Return FAccountDescBankCharge
        End Get
    End Property
    Public ReadOnly Property AccountDescTradeCreditorControl As String
        Get
            Return FAccountDescTradeCreditorControl
        End Get
    End Property
    Public ReadOnly Property AccountDescTradeCreditorBadDebtControl As String
        Get
            Return FAccountDescTradeCreditorBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchase As String
        Get
            Return FAccountDescPurchase
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseReturn As String
        Get
            Return FAccountDescPurchaseReturn
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseTax As String
        Get
            Return FAccountDescPurchaseTax
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseDiscount As String
        Get
            Return FAccountDescPurchaseDiscount
        End Get
    End Property
    Public ReadOnly Property AccountDescPurchaseRoundCent As String
        Get
            Return FAccountDescPurchaseRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountDescGainOnExchange As String
        Get
            Return FAccountDescGainOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountDescLossOnExchange As String
        Get
            Return FAccountDescLossOnExchange
        End Get
    End Property
    Public ReadOnly Property AccountDescRoundCent As String
        Get
            Return FAccountDescRoundCent
        End Get
    End Property
    Public ReadOnly Property AccountDescOtherBalance As String
        Get
            Return FAccountDescOtherBalance
        End Get
    End Property
    Public ReadOnly Property AccountDescSalesCashCollect As String
        Get
            Return FAccountDescSalesCashCollect
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTDeposit As String
        Get
            Return FAccountDescGSTDeposit
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTInputControl As String
        Get
            Return FAccountDescGSTInputControl
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTOutputControl As String
        Get
            Return FAccountDescGSTOutputControl
        End Get
    End Property
    Public ReadOnly Property AccountDescBadDebt As String
        Get
            Return FAccountDescBadDebt
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTInputBadDebtControl As String
        Get
            Return FAccountDescGSTInputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTOutputBadDebtControl As String
        Get
            Return FAccountDescGSTOutputBadDebtControl
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTReceivable As String
        Get
            Return FAccountDescGSTReceivable
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTPayable As String
        Get
            Return FAccountDescGSTPayable
        End Get
    End Property
    ''' <summary>
    ''' Backed by the column AccountDescGiftRuleGST.
    ''' </summary>
    Public ReadOnly Property AccountDescGSTGiftRule As String
        Get
            Return FAccountDescGSTGiftRule
        End Get
    End Property
    Public ReadOnly Property AccountDescDeferredGSTInput As String
        Get
            Return FAccountDescDeferredGSTInput
        End Get
    End Property
    Public ReadOnly Property AccountDescGSTExpenses As String
        Get
            Return FAccountDescGSTExpenses
        End Get
    End Property
    Public ReadOnly Property AccountDescSVTOutputControl As String
        Get
            Return FAccountDescSVTOutputControl
        End Get
    End Property

    Public ReadOnly Property AccountDescSVTOutputControlPending As String
        Get
            Return FAccountDescSVTOutputControlPending
        End Get
    End Property

    Public ReadOnly Property AccountDescSLTOutputControl As String
        Get
            Return FAccountDescSLTOutputControl
        End Get
    End Property

    Public ReadOnly Property AccountDescSVTPayable As String
        Get
            Return FAccountDescSVTPayable
        End Get
    End Property

    Public ReadOnly Property AccountDescSVTReceivable As String
        Get
            Return FAccountDescSVTReceivable
        End Get
    End Property

    Public ReadOnly Property AccountDescSLTPayable As String
        Get
            Return FAccountDescSLTPayable
        End Get
    End Property

    Public ReadOnly Property AccountDescSLTReceivable As String
        Get
            Return FAccountDescSLTReceivable
        End Get
    End Property

    Public ReadOnly Property AccountDescServiceChargeSVT As String
        Get
            Return FAccountDescServiceChargeSVT
        End Get
    End Property
    ''' <summary>
    ''' Required column, True only for "Y".
    ''' </summary>
    Public ReadOnly Property EnableStockControlByPurchaseGroup As Boolean
        Get
            Return FEnableStockControlByPurchaseGroup
        End Get
    End Property

    Public ReadOnly Property EnableStockControlBySKU As Boolean
        Get
            Return FEnableStockControlBySKU
        End Get
    End Property

    Public ReadOnly Property IsEnableStockControlByStockDepartment As Boolean
        Get
            Return FIsEnableStockControlByStockDepartment
        End Get
    End Property

    ''' <summary>
    ''' False when the column is absent from the result.
    ''' </summary>
    Public ReadOnly Property EnableLocationControl As Boolean
        Get
            Return FEnableLocationControl
        End Get
    End Property

    Public ReadOnly Property EnableCustomerLocationControl As Boolean
        Get
            Return FEnableCustomerLocationControl
        End Get
    End Property

    ''' <summary>
    ''' Loads immediately, so the object is filled as soon as New returns. Any exception from the
    ''' query or from a missing required column propagates out of the constructor.
    ''' </summary>
    Public Sub New(ByVal paramAcCompanyID As String, ByVal paramMyConnection As SqlClient.SqlConnection)
        DoRefreshData(paramAcCompanyID, paramMyConnection)
    End Sub

    ''' <summary>
    ''' Reloads every setting for the given company. It can be called again on the cached Instance
    ''' to refresh it, even for another company ID. Rows after the first are ignored. With no rows,
    ''' every field keeps its previous value, which on a new object means Nothing, zero or False.
    ''' </summary>
    Public Sub DoRefreshData(ByVal paramAcCompanyID As String, ByVal paramMyConnection As SqlClient.SqlConnection)
        ' The command text names the stored procedure and one parameter, which the next line fills
        ' with the company ID.
        Dim MyCommand As New SymeTra("EXEC dbo.pfGetCompanySystemSetting @AcCompanyID#s")
        MyCommand.SetParameter("AcCompanyID", paramAcCompanyID, True)
        ' Runs on the caller's connection. This method neither opens nor disposes the connection
        ' itself.
        Dim MyTable As DataTable = MyCommand.ExecuteDataTable(paramMyConnection)

        ' With an empty result the whole block is skipped, so no field is changed and no error is
        ' raised.
        If MyTable.Rows.Count > 0 Then
            With MyTable.Rows(0)
                ' From here on, a plain .Item read of a missing column throws ArgumentException.
                ' Only the reads guarded by Columns.IndexOf tolerate absent columns.
                FAcCompanyID = .Item("AcCompanyID").ToString
                FAcCompanyName = .Item("AcCompanyName").ToString
                ' A null value becomes an empty string. Other values are trimmed, so a number made
                ' only of spaces also ends up empty.
                If IsDBNull(MyTable.Rows(0).Item("RegistrationNo")) Then
                    FRegistrationNo = String.Empty
                Else
                    FRegistrationNo = .Item("RegistrationNo").ToString.Trim
                End If

                ' Location IDs and descriptions are read as text, and a null column becomes an
                ' empty string.
                FAcLocationID = .Item("AcLocationID").ToString
                FAcLocationDesc = .Item("AcLocationDesc").ToString
                FAcLocationIDTransit = .Item("AcLocationIDTransit").ToString
                FAcLocationDescTransit = .Item("AcLocationDescTransit").ToString
                FAcAccountDepartmentID = .Item("AcAccountDepartmentID").ToString
                FAcAccountJobID = .Item("AcAccountJobID").ToString

                ' The account number reads below all use ToString, so a null column becomes an
                ' empty string instead of throwing.
                FAccountNoTradeDebtorControl = .Item("AccountNoTradeDebtorControl").ToString
                FAccountNoTradeDebtorBadDebtControl = .Item("AccountNoTradeDebtorBadDebtControl").ToString
                FAccountNoSales = .Item("AccountNoSales").ToString
                FAccountNoSalesReturn = .Item("AccountNoSalesReturn").ToString
                FAccountNoSalesTax = .Item("AccountNoSalesTax").ToString
                FAccountNoSalesDiscount = .Item("AccountNoSalesDiscount").ToString
                FAccountNoServiceCharge = .Item("AccountNoServiceCharge").ToString
                FAccountNoServiceChargeGST = .Item("AccountNoServiceChargeGST").ToString
                FAccountNoBankCharge = .Item("AccountNoBankCharge").ToString
                FAccountNoTradeCreditorControl = .Item("AccountNoTradeCreditorControl").ToString
                FAccountNoTradeCreditorBadDebtControl = .Item("AccountNoTradeCreditorBadDebtControl").ToString
                FAccountNoPurchase = .Item("AccountNoPurchase").ToString
                FAccountNoPurchaseReturn = .Item("AccountNoPurchaseReturn").ToString
                FAccountNoPurchaseTax = .Item("AccountNoPurchaseTax").ToString
                FAccountNoPurchaseDiscount = .Item("AccountNoPurchaseDiscount").ToString
                FAccountNoPurchaseRoundCent = .Item("AccountNoPurchaseRoundCent").ToString
                FAccountNoGainOnExchange = .Item("AccountNoGainOnExchange").ToString
                FAccountNoLossOnExchange = .Item("AccountNoLossOnExchange").ToString
                FAccountNoRoundCent = .Item("AccountNoRoundCent").ToString
                FAccountNoOtherBalance = .Item("AccountNoOtherBalance").ToString
                FAccountNoSalesCashCollect = .Item("AccountNoSalesCashCollect").ToString
                FAccountNoGSTDeposit = .Item("AccountNoGSTDeposit").ToString
                FAccountNoGSTInputControl = .Item("AccountNoGSTInputControl").ToString
                FAccountNoGSTOutputControl = .Item("AccountNoGSTOutputControl").ToString
                FAccountNoBadDebt = .Item("AccountNoBadDebt").ToString
                FAccountNoGSTInputBadDebtControl = .Item("AccountNoGSTInputBadDebtControl").ToString
                FAccountNoGSTOutputBadDebtControl = .Item("AccountNoGSTOutputBadDebtControl").ToString
                FAccountNoGSTReceivable = .Item("AccountNoGSTReceivable").ToString
                FAccountNoGSTPayable = .Item("AccountNoGSTPayable").ToString
                ' The column is named AccountNoGiftRuleGST, in a different word order from the
                ' field. Keep that in mind when renaming either one.
                FAccountNoGSTGiftRule = .Item("AccountNoGiftRuleGST").ToString
                FAccountNoDeferredGSTInput = .Item("AccountNoDeferredGSTInput").ToString
                FAccountNoGSTExpenses = .Item("AccountNoGSTExpenses").ToString

                ' SVT and SLT accounts are loaded here, so values set through their public setters
                ' are lost.
                FAccountNoSVTOutputControl = .Item("AccountNoSVTOutputControl").ToString
                FAccountNoSVTOutputControlPending = .Item("AccountNoSVTOutputControlPending").ToString
                FAccountNoSLTOutputControl = .Item("AccountNoSLTOutputControl").ToString

                FAccountNoSVTPayable = .Item("AccountNoSVTPayable").ToString
                FAccountNoSVTReceivable = .Item("AccountNoSVTReceivable").ToString
                FAccountNoSLTPayable = .Item("AccountNoSLTPayable").ToString
                FAccountNoSLTReceivable = .Item("AccountNoSLTReceivable").ToString

                FAccountNoServiceChargeSVT = .Item("AccountNoServiceChargeSVT").ToString

                ' Descriptions follow, column by column, in the same order as the account numbers
                ' above.
                FAcAccountDepartmentDesc = .Item("AcAccountDepartmentDesc").ToString
                FAcAccountJobDesc = .Item("AcAccountJobDesc").ToString
                FAccountDescTradeDebtorControl = .Item("AccountDescTradeDebtorControl").ToString
                FAccountDescTradeDebtorBadDebtControl = .Item("AccountDescTradeDebtorBadDebtControl").ToString
                FAccountDescSales = .Item("AccountDescSales").ToString
                FAccountDescSalesReturn = .Item("AccountDescSalesReturn").ToString
                FAccountDescSalesTax = .Item("AccountDescSalesTax").ToString
                FAccountDescSalesDiscount = .Item("AccountDescSalesDiscount").ToString
                FAccountDescServiceCharge = .Item("AccountDescServiceCharge").ToString
                FAccountDescServiceChargeGST = .Item("AccountDescServiceChargeGST").ToString
                FAccountDescBankCharge = .Item("AccountDescBankCharge").ToString
                FAccountDescTradeCreditorControl = .Item("AccountDescTradeCreditorControl").ToString
                FAccountDescTradeCreditorBadDebtControl = .Item("AccountDescTradeCreditorBadDebtControl").ToString
                FAccountDescPurchase = .Item("AccountDescPurchase").ToString
                FAccountDescPurchaseReturn = .Item("AccountDescPurchaseReturn").ToString
                FAccountDescPurchaseTax = .Item("AccountDescPurchaseTax").ToString
                FAccountDescPurchaseDiscount = .Item("AccountDescPurchaseDiscount").ToString
                FAccountDescPurchaseRoundCent = .Item("AccountDescPurchaseRoundCent").ToString
                FAccountDescGainOnExchange = .Item("AccountDescGainOnExchange").ToString
                FAccountDescLossOnExchange = .Item("AccountDescLossOnExchange").ToString
                FAccountDescRoundCent = .Item("AccountDescRoundCent").ToString
                FAccountDescOtherBalance = .Item("AccountDescOtherBalance").ToString
                FAccountDescSalesCashCollect = .Item("AccountDescSalesCashCollect").ToString
                FAccountDescGSTDeposit = .Item("AccountDescGSTDeposit").ToString
                FAccountDescGSTInputControl = .Item("AccountDescGSTInputControl").ToString
                FAccountDescGSTOutputControl = .Item("AccountDescGSTOutputControl").ToString
                FAccountDescBadDebt = .Item("AccountDescBadDebt").ToString
                FAccountDescGSTInputBadDebtControl = .Item("AccountDescGSTInputBadDebtControl").ToString
                FAccountDescGSTOutputBadDebtControl = .Item("AccountDescGSTOutputBadDebtControl").ToString
                FAccountDescGSTReceivable = .Item("AccountDescGSTReceivable").ToString
                FAccountDescGSTPayable = .Item("AccountDescGSTPayable").ToString
                ' The column is AccountDescGiftRuleGST, matching the unusual name used for the
                ' account number.
                FAccountDescGSTGiftRule = .Item("AccountDescGiftRuleGST").ToString
                FAccountDescDeferredGSTInput = .Item("AccountDescDeferredGSTInput").ToString
                FAccountDescGSTExpenses = .Item("AccountDescGSTExpenses").ToString

                FAccountDescSVTOutputControl = .Item("AccountDescSVTOutputControl").ToString
                FAccountDescSVTOutputControlPending = .Item("AccountDescSVTOutputControlPending").ToString
                FAccountDescSLTOutputControl = .Item("AccountDescSLTOutputControl").ToString

                FAccountDescSVTPayable = .Item("AccountDescSVTPayable").ToString
                FAccountDescSVTReceivable = .Item("AccountDescSVTReceivable").ToString
                FAccountDescSLTPayable = .Item("AccountDescSLTPayable").ToString
                FAccountDescSLTReceivable = .Item("AccountDescSLTReceivable").ToString


                FAccountDescServiceChargeSVT = .Item("AccountDescServiceChargeSVT").ToString

                ' Stored unchanged. IsGSTEffective later treats only "N" as off.
                FIsEnableGst = .Item("IsEnableGst").ToString

                ' Convert.ToDateTime throws on a null column, so the procedure must supply every
                ' window date, even when GST is disabled.
                FGstEffectiveDate = Convert.ToDateTime(.Item("GstEffectiveDate"))
                FGstEffectiveToDate = Convert.ToDateTime(.Item("GstEffectiveToDate"))
                FIsGstInclusive = .Item("IsGSTInclusive").ToString
                ' Convert.ToInt32 also throws on null, so the frequency must be present.
                FGstFillingFrequency = Convert.ToInt32(.Item("GstFillingFrequency"))
                ' Registration number handling matches RegistrationNo: null becomes empty and
                ' everything else is trimmed.
                If IsDBNull(MyTable.Rows(0).Item("TaxGSTRegistrationNo")) Then
                    FGstRegisterNumber = String.Empty
                Else
                    FGstRegisterNumber = .Item("TaxGSTRegistrationNo").ToString.Trim
                End If

                FAcTaxIDSupplyStandardRate = .Item("AcTaxIDSupplyStandardRate").ToString
                FAcTaxIDSupplyZeroRate = .Item("AcTaxIDSupplyZeroRate").ToString
                FAcTaxIDPurchaseStandardRate = .Item("AcTaxIDPurchaseStandardRate").ToString
                FAcTaxIDPurchaseZeroRate = .Item("AcTaxIDPurchaseZeroRate").ToString
                FAcTaxIDBankCharge = .Item("AcTaxIDBankCharge").ToString
                FAcTaxIDRealizedGainLoss = .Item("AcTaxIDRealizedGainLoss").ToString
                FIsForceAcknowledgeCashSales = .Item("IsForceAcknowledgeCashSales").ToString

                ' The SVT block repeats the GST pattern: raw flag, required dates and frequency,
                ' tax code, then a trimmed registration number.
                FIsEnableSVT = .Item("IsEnableSVT").ToString
                FSVTEffectiveFromDate = Convert.ToDateTime(.Item("SVTEffectiveFromDate"))
                FSVTEffectiveToDate = Convert.ToDateTime(.Item("SVTEffectiveToDate"))
                FSVTFillingFrequency = Convert.ToInt32(.Item("SVTFillingFrequency"))
                FAcTaxIDServiceChargeSVT = .Item("AcTaxIDServiceChargeSVT").ToString
                If IsDBNull(MyTable.Rows(0).Item("TaxSVTRegistrationNo")) Then
                    FSVTRegisterNumber = String.Empty
                Else
                    FSVTRegisterNumber = .Item("TaxSVTRegistrationNo").ToString.Trim
                End If

                ' SLT block. The SST purchase tax code is read between its fields, which makes no
                ' difference because each assignment stands alone.
                FIsEnableSLT = .Item("IsEnableSLT").ToString
                FSLTEffectiveFromDate = Convert.ToDateTime(.Item("SLTEffectiveFromDate"))
                FSLTEffectiveToDate = Convert.ToDateTime(.Item("SLTEffectiveToDate"))
                FSLTFillingFrequency = Convert.ToInt32(.Item("SLTFillingFrequency"))

                FAcTaxIDPurchaseSST = .Item("AcTaxIDPurchaseSST").ToString

                If IsDBNull(MyTable.Rows(0).Item("TaxSLTRegistrationNo")) Then
                    FSLTRegisterNumber = String.Empty
                Else
                    FSLTRegisterNumber = .Item("TaxSLTRegistrationNo").ToString.Trim
                End If

                FAcTaxIDSupplySST = .Item("AcTaxIDSupplySST").ToString
                ' Exact "Y" test with no upper-casing, so "y" gives False.
                FIsPriceSSTExclusive = .Item("IsPriceSSTExclusive").ToString.Equals("Y")

                ' Country code is stored raw. The mapping to an enum or a name happens in the
                ' properties.
                FGSTCountryID = .Item("GSTCountryID").ToString
                FGSTBadDebtReliefClaimableMonths = Convert.ToInt32(.Item("GSTBadDebtReliefClaimableMonths"))
                FGSTEnabledDeliveryOrderRules = .Item("GSTEnabledDeliveryOrderRules").ToString

                ' Each rounding column goes through GetSystemRoundingOptions. For example,
                ' "enabled_n" gives Enabled_N and "" gives Disabled.
                FCentRoundOptionCusQuotation = GetSystemRoundingOptions(.Item("CentRoundOptionCusQuotation").ToString)
                FCentRoundOptionCusSalesOrder = GetSystemRoundingOptions(.Item("CentRoundOptionCusSalesOrder").ToString)
                FCentRoundOptionCusDeliveryOrder = GetSystemRoundingOptions(.Item("CentRoundOptionCusDeliveryOrder").ToString)
                FCentRoundOptionCusDeliveryReturn = GetSystemRoundingOptions(.Item("CentRoundOptionCusDeliveryReturn").ToString)
                FCentRoundOptionCusCashSales = GetSystemRoundingOptions(.Item("CentRoundOptionCusCashSales").ToString)
                FCentRoundOptionCusInvoice = GetSystemRoundingOptions(.Item("CentRoundOptionCusInvoice").ToString)
                FCentRoundOptionCusCreditNote = GetSystemRoundingOptions(.Item("CentRoundOptionCusCreditNote").ToString)
                FCentRoundOptionCusDebitNote = GetSystemRoundingOptions(.Item("CentRoundOptionCusDebitNote").ToString)
                FCentRoundOptionCusRefundNote = GetSystemRoundingOptions(.Item("CentRoundOptionCusRefundNote").ToString)

                ' Upper-casing first means both "y" and "Y" enable deferred calculation, unlike
                ' the case-sensitive flags elsewhere in this method.
                FStockCostIsDeferredCalculate = .Item("StockCostIsDeferredCalculate").ToString.ToUpper.Equals("Y")
                ' For example, "Auto" becomes AUTO, while "", "manual" or any other text becomes
                ' MANUAL.
                FStockCostDeferredCalculateMethod = GetSystemDeferredStockCostCalculateMethod(.Item("StockCostDeferredCalculateMethod").ToString)

                ' Prefetch flag is exact "Y". The count below has no guard, so a null value
                ' throws.
                FEnablePrefetchRecord = .Item("EnablePrefetchRecord").ToString.Equals("Y")
                FPrefetchRecordCount = Convert.ToInt32(.Item("PrefetchRecordCount"))

                ' Exact "Y" test on a required column.
                FShowBusinessStartupWizardOnStartup = .Item("ShowBusinessStartupWizardOnStartup").ToString.Equals("Y")

                ' Purchase-group and SKU columns are read without a presence check, so the
                ' procedure must return them.
                FEnableStockControlByPurchaseGroup = .Item("EnableStockControlByPurchaseGroup").ToString.Equals("Y")
                FEnableStockControlBySKU = .Item("EnableStockControlBySKU").ToString.Equals("Y")
                ' Absent from the result means off, as for the location control columns below.
                FIsEnableStockControlByStockDepartment = .Table.Columns.IndexOf("EnableStockControlByStockDepartment") >= 0 AndAlso .Item("EnableStockControlByStockDepartment").ToString.Equals("Y")

                If .Table.Columns.IndexOf("EnableLocationControl") >= 0 Then
                    FEnableLocationControl = .Item("EnableLocationControl").ToString.Equals("Y")
                Else
                    FEnableLocationControl = False
                End If
                If .Table.Columns.IndexOf("EnableCustomerLocationControl") >= 0 Then
                    FEnableCustomerLocationControl = .Item("EnableCustomerLocationControl").ToString.Equals("Y")
                Else
                    FEnableCustomerLocationControl = False
                End If

                ' Exact "Y", and the column is required.
                FIsShowNumberingForStartMenu = .Item("IsShowNumberingForStartMenu").ToString.Equals("Y")

                ' Both strings are kept raw. The enum properties parse them when read and fall
                ' back to their zero values for unknown text.
                FSystemMenuOptions = .Item("SystemMenuOptions").ToString
                FCustomerDefaultPrice = .Item("CustomerDefaultPrice").ToString
                ' When the column is missing, the default here is True, which is the reverse of
                ' the location-control defaults above.
                If .Table.Columns.IndexOf("CustomerPopUpSearchIncludeMember") >= 0 Then
                    FCustomerPopUpSearchIncludeMember = .Item("CustomerPopUpSearchIncludeMember").ToString.Equals("Y")
                Else
                    FCustomerPopUpSearchIncludeMember = True
                End If

                ' Import lock and search history come from columns with an Is prefix, not from
                ' names matching the fields.
                FEnableAuditTrail = .Item("EnableAuditTrail").ToString.Equals("Y")
                FEnableImportLock = .Item("IsEnableImportLock").ToString.Equals("Y")
                FEnableDocumentSearchHistory = .Item("IsEnableDocumentSearchHistory").ToString.Equals("Y")
                FIsEnablePrintControlPurchaseOrder = .Item("IsEnablePrintControlPurchaseOrder").ToString.Equals("Y")

                ' The update-check option falls back to the literal "Every 7 Days" when the column
                ' is absent.
                If .Table.Columns.IndexOf("AutoCheckNewVersionOption") >= 0 Then
                    FAutoCheckNewVersionOption = .Item("AutoCheckNewVersionOption").ToString
                Else
                    FAutoCheckNewVersionOption = "Every 7 Days"
                End If
                ' When absent, the new-version notice is off.
                If .Table.Columns.IndexOf("IsNotifyForNewVersion") >= 0 Then
                    FIsNotifyForNewVersion = .Item("IsNotifyForNewVersion").ToString.Equals("Y")
                Else
                    FIsNotifyForNewVersion = False
                End If
                ' When absent, the new-build notice is off.
                If .Table.Columns.IndexOf("IsNotifyForNewBuild") >= 0 Then
                    FIsNotifyForNewBuild = .Item("IsNotifyForNewBuild").ToString.Equals("Y")
                Else
                    FIsNotifyForNewBuild = False
                End If
                ' When absent, the hotfix notice is on, unlike the version and build notices.
                If .Table.Columns.IndexOf("IsNotifyForNewHotfix") >= 0 Then
                    FIsNotifyForNewHotfix = .Item("IsNotifyForNewHotfix").ToString.Equals("Y")
                Else
                    FIsNotifyForNewHotfix = True
                End If
                ' Notify timing falls back to "Next Login".
                If .Table.Columns.IndexOf("NewVersionNotifyOption") >= 0 Then
                    FNewVersionNotifyOption = .Item("NewVersionNotifyOption").ToString
                Else
                    FNewVersionNotifyOption = "Next Login"
                End If
                ' When absent, upgrades are not allowed.
                If .Table.Columns.IndexOf("IsAllowedPerformUpgrade") >= 0 Then
                    FIsAllowedPerformUpgrade = .Item("IsAllowedPerformUpgrade").ToString.Equals("Y")
                Else
                    FIsAllowedPerformUpgrade = False
                End If
                ' When absent, updates are allowed.
                If .Table.Columns.IndexOf("IsAllowedPerformUpdate") >= 0 Then
                    FIsAllowedPerformUpdate = .Item("IsAllowedPerformUpdate").ToString.Equals("Y")
                Else
                    FIsAllowedPerformUpdate = True
                End If
                ' When absent, hotfixes are allowed.
                If .Table.Columns.IndexOf("IsAllowedPerformHotfix") >= 0 Then
                    FIsAllowedPerformHotfix = .Item("IsAllowedPerformHotfix").ToString.Equals("Y")
                Else
                    FIsAllowedPerformHotfix = True
                End If
                ' When absent, this restriction is on, so quantity details in stock transfers
                ' cannot be changed.
                If .Table.Columns.IndexOf("IsNotAllowedChangeQtyDetailInStockTransfer") >= 0 Then
                    FIsNotAllowedChangeQtyDetailInStockTransfer = .Item("IsNotAllowedChangeQtyDetailInStockTransfer").ToString.Equals("Y")
                Else
                    FIsNotAllowedChangeQtyDetailInStockTransfer = True
                End If

                ' When absent, custom report queries are off.
                If .Table.Columns.IndexOf("EnableReportCustomQuery") >= 0 Then
                    FEnableReportCustomQuery = .Item("EnableReportCustomQuery").ToString.Equals("Y")
                Else
                    FEnableReportCustomQuery = False
                End If

                ' When absent, the search limit switch is off.
                If .Table.Columns.IndexOf("EnableSearchLimitControl") >= 0 Then
                    FEnableSearchLimitControl = .Item("EnableSearchLimitControl").ToString.Equals("Y")
                Else
                    FEnableSearchLimitControl = False
                End If

                ' The count must not be null when the column exists, because Convert.ToInt32
                ' throws on null. The fallback of 100 applies only when the column is missing.
                If .Table.Columns.IndexOf("SearchLimitControlCount") >= 0 Then
                    FSearchLimitControlCount = Convert.ToInt32(.Item("SearchLimitControlCount"))
                Else
                    FSearchLimitControlCount = 100
                End If

                ' When their columns are absent, scheduled report e-mail, batch file export and
                ' stock extra fields all default to False.
                If .Table.Columns.IndexOf("EnableReportEmailSchedule") >= 0 Then
                    FEnableReportEmailSchedule = .Item("EnableReportEmailSchedule").ToString.Equals("Y")
                Else
                    FEnableReportEmailSchedule = False
                End If
                If .Table.Columns.IndexOf("EnableReportBatchFileExport") >= 0 Then
                    FEnableReportBatchFileExport = .Item("EnableReportBatchFileExport").ToString.Equals("Y")
                Else
                    FEnableReportBatchFileExport = False
                End If
                If .Table.Columns.IndexOf("EnableStockExtraField") >= 0 Then
                    FEnableStockExtraField = .Item("EnableStockExtraField").ToString.Equals("Y")
                Else
                    FEnableStockExtraField = False
                End If
                ' Price code falls back to "1".
                If .Table.Columns.IndexOf("PriceCode") >= 0 Then
                    FPriceCode = .Item("PriceCode").ToString
                Else
                    FPriceCode = "1"
                End If

                ' Currency code and rate are required. A null rate throws from Convert.ToDecimal.
                FAcCurrencyID = .Item("AcCurrencyID").ToString
                FCurrencyRate = Convert.ToDecimal(.Item("CurrencyRate"))

                ' When absent, saving empty stock documents is blocked.
                If .Table.Columns.IndexOf("IsDisAllowedSaveEmptyStockDoc") >= 0 Then
                    FIsDisAllowedSaveEmptyStockDoc = .Item("IsDisAllowedSaveEmptyStockDoc").ToString.Equals("Y")
                Else
                    FIsDisAllowedSaveEmptyStockDoc = True
                End If

                ' When absent, credit limit and term apply to sales orders.
                If .Table.Columns.IndexOf("IsEnableCreditLimitAndTermForSalesOrder") >= 0 Then
                    FIsEnableCreditLimitAndTermForSalesOrder = .Item("IsEnableCreditLimitAndTermForSalesOrder").ToString.Equals("Y")
                Else
                    FIsEnableCreditLimitAndTermForSalesOrder = True
                End If

                ' There is no Else branch here, so a missing column leaves the earlier value in
                ' place. That is None on a new object, or whatever the previous load set.
                If .Table.Columns.IndexOf("WhatsappMethod") >= 0 Then
                    FWhatsAppMethod = GetSystemWhatsappMethodOptions(.Item("WhatsappMethod").ToString)
                End If
                ' Same pattern: a missing column leaves the earlier value, which is False on a new
                ' object.
                If .Table.Columns.IndexOf("IsEnableWhatsappReportSchedule") >= 0 Then
                    FIsEnableScheduleWhatsAppReport = .Item("IsEnableWhatsappReportSchedule").ToString.Equals("Y")
                End If


                ' E-invoice flag text, then required dates and integers. A null in any of them
                ' throws and leaves the remaining e-invoice fields from the previous state.
                FIsEnableEInvoiceMYS = .Item("IsEnableEInvoiceMYS").ToString
                FEInvoiceMYSEffectiveFromDate = Convert.ToDateTime(.Item("EInvoiceMYSEffectiveFromDate"))
                FEInvoiceMYSEffectiveToDate = Convert.ToDateTime(.Item("EInvoiceMYSEffectiveToDate"))
                FEInvoiceMYSProcessFrequency = Convert.ToInt32(.Item("EInvoiceMYSProcessFrequency"))
                FEInvoiceMYSConsolidateByDaysAfterMonth = Convert.ToInt32(.Item("EInvoiceMYSConsolidateByDaysAfterMonth"))

                ' Registration fields are plain text copies, and a null column becomes an empty
                ' string.
                FEInvoiceRegName = .Item("EInvoiceRegName").ToString
                FEInvoiceRegTIN = .Item("EInvoiceRegTIN").ToString
                FEInvoiceRegNumber = .Item("EInvoiceRegNumber").ToString
                FEInvoiceIsMalaysian = .Item("EInvoiceIsMalaysian").ToString
                FEInvoiceRegType = .Item("EInvoiceRegType").ToString
                FEInvoiceRegNumber_NRIC = .Item("EInvoiceRegNumber_NRIC").ToString
                FEInvoiceRegNumber_PASSPORT = .Item("EInvoiceRegNumber_PASSPORT").ToString
                FEInvoiceRegNumber_BRN = .Item("EInvoiceRegNumber_BRN").ToString
                FEInvoiceRegNumber_ARMY = .Item("EInvoiceRegNumber_ARMY").ToString

                FEInvoiceRegSSTNumber = .Item("EInvoiceRegSSTNumber").ToString
                FEInvoiceRegTourismTaxRegNumber = .Item("EInvoiceRegTourismTaxRegNumber").ToString
                FEInvoiceRegEmail = .Item("EInvoiceRegEmail").ToString
                FAcEInvoiceSupplierMSICID = .Item("AcEInvoiceSupplierMSICID").ToString
                FEInvoiceRegBusinessActivityDescription = .Item("EInvoiceRegBusinessActivityDescription").ToString
                FEInvoiceRegContactNumber = .Item("EInvoiceRegContactNumber").ToString

                ' Address fields are copied the same way, with the state ID and state description
                ' read as separate columns.
                FEInvoiceAddressLine0 = .Item("EInvoiceAddressLine0").ToString
                FEInvoiceAddressLine1 = .Item("EInvoiceAddressLine1").ToString
                FEInvoiceAddressLine2 = .Item("EInvoiceAddressLine2").ToString
                FEInvoiceAddressPostalZone = .Item("EInvoiceAddressPostalZone").ToString
                FEInvoiceAddressCityName = .Item("EInvoiceAddressCityName").ToString
                FAcEInvoiceAddressStateID = .Item("AcEInvoiceAddressStateID").ToString
                FAcEInvoiceAddressStateDesc = .Item("AcEInvoiceAddressStateDesc").ToString
                FAcEInvoiceAddressCountryID = .Item("AcEInvoiceAddressCountryID").ToString

            End With
        End If
    End Sub

    ''' <summary>
    ''' Maps stored rounding text to the enum without regard to case. For example, "Enforced" gives
    ''' Enforced, while "ROUND" or "" give Disabled. Callers pass ToString results, so the argument
    ''' is never Nothing here.
    ''' </summary>
    Private Function GetSystemRoundingOptions(ByVal paramCentRoundOption As String) As SystemCentRoundingOptions
        Dim myCentRoundOption As SystemCentRoundingOptions = SystemCentRoundingOptions.Disabled

        ' Upper-casing once lets every comparison below use upper-case literals.
        paramCentRoundOption = paramCentRoundOption.ToUpper

        If paramCentRoundOption = "DISABLED" Then
            myCentRoundOption = SystemCentRoundingOptions.Disabled
        ElseIf paramCentRoundOption = "ENABLED" Then
            myCentRoundOption = SystemCentRoundingOptions.Enabled
        ElseIf paramCentRoundOption = "ENABLED_N" Then
            myCentRoundOption = SystemCentRoundingOptions.Enabled_N
        ElseIf paramCentRoundOption = "ENFORCED" Then
            myCentRoundOption = SystemCentRoundingOptions.Enforced
        Else
            myCentRoundOption = SystemCentRoundingOptions.Disabled
        End If

        ' Assigning to the function name sets the return value, the same as Return would.
        GetSystemRoundingOptions = myCentRoundOption

    End Function

    ''' <summary>
    ''' Maps stored text to the deferred stock cost method. Only "AUTO", in any case, selects AUTO,
    ''' and everything else gives MANUAL.
    ''' </summary>
    Private Function GetSystemDeferredStockCostCalculateMethod(ByVal paramDeferredStockCostCalculateMethod As String) As SystemDeferredStockCostCalculateMethod
        Dim myDeferredStockCostCalculateMethod As SystemDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.MANUAL

        paramDeferredStockCostCalculateMethod = paramDeferredStockCostCalculateMethod.ToUpper

        ' "AUTO" is the only text that changes the result away from the initial MANUAL.
        If paramDeferredStockCostCalculateMethod = "AUTO" Then
            myDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.AUTO
        ElseIf paramDeferredStockCostCalculateMethod = "MANUAL" Then
            myDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.MANUAL
        Else
            myDeferredStockCostCalculateMethod = SystemDeferredStockCostCalculateMethod.MANUAL
        End If

        GetSystemDeferredStockCostCalculateMethod = myDeferredStockCostCalculateMethod
    End Function

#Region "Method"

    ''' <summary>
    ''' Lazy single cache. The first call loads with its company ID and connection, and later calls
    ''' ignore both arguments and return that same object. To load other data, call DoRefreshData on
    ''' the returned instance.
    ''' </summary>
    Public Shared Function Instance(ByVal paramAcCompanyID As String, ByVal paramMyConnection As SqlClient.SqlConnection) As SmartCompanySystemSettingCache
        If FInstance Is Nothing Then
            FInstance = New SmartCompanySystemSettingCache(paramAcCompanyID, paramMyConnection)
        End If
        Return FInstance
    End Function

    ''' <summary>
    ''' Returns True only when the flag is not "N", the date lies between the start and end
    ''' inclusive, and the trimmed registration number is non-empty. For example, with an empty
    ''' registration number the result is False even for a date inside the window.
    ''' </summary>
    Public Function IsGSTEffective(ByVal paramDocumentDate As Date) As Boolean
        Dim blnResult As Boolean = False
        ' Only the exact text "N" short-circuits. "n" or "" go on to the window and registration
        ' checks.
        If FIsEnableGst = "N" Then
            Return False
        ElseIf FGstEffectiveDate <= paramDocumentDate And FGstEffectiveToDate >= paramDocumentDate And GstRegisterNumber <> String.Empty Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same rule as IsGSTEffective, applied to the SVT flag, window and registration number. Values
    ''' changed through the SVT setters are used immediately.
    ''' </summary>
    Public Function IsSVTEffective(ByVal paramDocumentDate As Date) As Boolean
        Dim blnResult As Boolean = False
        If FIsEnableSVT = "N" Then
            Return False
        ElseIf FSVTEffectiveFromDate <= paramDocumentDate And FSVTEffectiveToDate >= paramDocumentDate And SVTRegisterNumber <> String.Empty Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same rule applied to the SLT fields. For example, a document dated one day after
    ''' SLTEffectiveToDate returns False.
    ''' </summary>
    Public Function IsSLTEffective(ByVal paramDocumentDate As Date) As Boolean
        Dim blnResult As Boolean = False
        If FIsEnableSLT = "N" Then
            Return False
        ElseIf FSLTEffectiveFromDate <= paramDocumentDate And FSLTEffectiveToDate >= paramDocumentDate And SLTRegisterNumber <> String.Empty Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares currency codes without regard to case: "usd" against a cached "USD" gives True. A
    ''' Nothing argument, or a cache with no loaded row, makes ToUpper throw.
    ''' </summary>
    Public Function IsHomeCurrency(ByVal paramAcCurrencyID As String) As Boolean
        Dim blnResult As Boolean = False

        If paramAcCurrencyID.ToUpper = Me.AcCurrencyID.ToUpper Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Maps stored text to the WhatsApp method without regard to case. For example, "Api" gives API
    ''' and "Browser" gives Browser, while "" or any other text gives None.
    ''' </summary>
    Private Function GetSystemWhatsappMethodOptions(ByVal paramWhatsAppMethodOption As String) As WhatsAppMethodOption
        Dim myWhatsAppMethodOption As WhatsAppMethodOption = WhatsAppMethodOption.None

        paramWhatsAppMethodOption = paramWhatsAppMethodOption.ToUpper

        ' Select Case on the upper-cased text. Any value not listed falls to None.
        Select Case paramWhatsAppMethodOption
            Case "API"
                myWhatsAppMethodOption = WhatsAppMethodOption.API
            Case "BROWSER"
                myWhatsAppMethodOption = WhatsAppMethodOption.Browser
            Case Else
                myWhatsAppMethodOption = WhatsAppMethodOption.None
        End Select

        Return myWhatsAppMethodOption

    End Function

#End Region


End Class
