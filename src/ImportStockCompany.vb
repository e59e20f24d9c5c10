Imports System.Data.SqlClient
Imports DynamicModuleProcessManagerSettingManagement

''' <summary>
''' Builds one stock-company record for the "HQ" company, prefilled with defaults for an import.
''' Everything is set once in the constructor. The properties are plain pass-throughs with no
''' validation, so the import can overwrite any value afterwards. Flag fields hold the strings "Y"
''' or "N", not Booleans.
''' </summary>
Public Class ImportStockCompany
    Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' Reads the AcCompanySystemSetting row for company "HQ" over the SqlConnection passed to the
    ''' constructor, then fills a private field for every column of a stock-company record. Defaults
    ''' come from two places: some fields copy a named column of that settings row, and the rest get
    ''' fixed literals such as empty strings, zero amounts, a rate of 1, "Y"/"N" flags, fixed
    ''' e-invoice codes and a fixed user ID. Data moves one way, from the connection into a
    ''' DataTable, then into the fields, and out through the public properties. Callers may read or
    ''' replace any property value after construction. The constructor alone does the work, and it
    ''' applies defaults only when the query returns at least one row.
    ''' </summary>
    Dim myConnection As New SqlConnection
    ''' <summary>
    ''' Receives a fresh GUID string only in the branch where a settings row is found. If it is
    ''' still Nothing after construction, no HQ settings row came back.
    ''' </summary>
    Private FAcStockCompanyID As String
    ''' <summary>
    ''' Set to the literal "HQ" in the same branch, which is the same literal passed as the query
    ''' parameter. Both places must change together.
    ''' </summary>
    Private FAcCompanyID As String
    ''' <summary>
    ''' No source for a stock key exists in the constructor, so this starts as an empty string and
    ''' stays empty until AcStockID is assigned.
    ''' </summary>
    Private FAcStockID As String
    ''' <summary>
    ''' Copied from the AcStockUOMID column of the settings row. FAcStockUOMIDBaseID is then copied
    ''' from this field, so the two begin with the same text.
    ''' </summary>
    Private FAcStockUOMID As String
    ''' <summary>
    ''' Both description fields start as empty strings rather than Nothing once the settings row is
    ''' found.
    ''' </summary>
    Private FStockDescription1 As String
    Private FStockDescription2 As String
    ''' <summary>
    ''' Starts at 1, the same starting value as FStockRootUOMRate. Nothing keeps the two in step
    ''' after construction.
    ''' </summary>
    Private FStockUOMRate As Decimal
    ''' <summary>
    ''' Cost, reference cost, the five prices and the government tax rate all start at exact Decimal
    ''' zero. None of them is read from settings.
    ''' </summary>
    Private FStockCost As Decimal
    Private FStockReferenceCost As Decimal
    ''' <summary>
    ''' Price levels 1 to 5 each have, by name, a matching GST-inclusive flag, a
    ''' commission-by-amount field, a commission-by-percent field and a profit-margin field further
    ''' down. All of those start at zero or "N".
    ''' </summary>
    Private FStockPrice1 As Decimal
    Private FStockPrice2 As Decimal
    Private FStockPrice3 As Decimal
    Private FStockPrice4 As Decimal
    Private FStockPrice5 As Decimal
    Private FStockGovernmentTaxRate As Decimal
    ''' <summary>
    ''' Copied from the AcCostingMethodID column. If that column holds DBNull, this field holds an
    ''' empty string.
    ''' </summary>
    Private FAcCostingMethodID As String
    ''' <summary>
    ''' Starts empty. The barcode is never derived from other fields here.
    ''' </summary>
    Private FStockBarcode As String
    ''' <summary>
    ''' Fixed to "STOCK" by the constructor, whatever the settings row contains.
    ''' </summary>
    Private FAcStockTypeID As String
    ''' <summary>
    ''' This ID and the seven after it, through the third UD group, each come from the settings
    ''' column with the same name minus the leading F.
    ''' </summary>
    Private FAcStockBrandID As String
    Private FAcStockCategoryID As String
    Private FAcStockGroupID As String
    Private FAcStockColorID As String
    Private FAcStockSizeID As String
    Private FAcStockUDGroup1ID As String
    Private FAcStockUDGroup2ID As String
    Private FAcStockUDGroup3ID As String
    Private FStockIsNotAllowDiscount As String
    ''' <summary>
    ''' Starts at "Y". IsEnablePosScan is the only other flag the constructor sets to "Y". Every
    ''' other flag starts at "N".
    ''' </summary>
    Private FStockIsActive As String
    Private FStockIsOpenPrice As String
    Private FStockIsOpenQuantity As String
    Private FStockIsWeightItem As String
    ''' <summary>
    ''' Starts empty, and FIsStockNotesAddToSales starts at "N".
    ''' </summary>
    Private FStockNotes As String
    Private FIsStockNotesAddToSales As String
    Private FStockArticleNo As String
    ''' <summary>
    ''' Stored separately from FIsEnablePriceSellAlertLevelMin. This class never compares a minimum
    ''' against its maximum or checks either against a price.
    ''' </summary>
    Private FPriceSellAlertLevelMinValue As Decimal
    Private FPriceSellAlertLevelMaxValue As Decimal
    Private FPricePurchaseAlertLevelMinValue As Decimal
    Private FPricePurchaseAlertLevelMaxValue As Decimal
    ''' <summary>
    ''' The two quantity alert values start at 0 and pair, by name, with the last two IsEnable flags
    ''' below.
    ''' </summary>
    Private FQuantityAlertLevelOnSell As Decimal
    Private FQuantityAlertLevelOnPurchase As Decimal
    ''' <summary>
    ''' Minimum, maximum, reorder, reorder-default and normal quantity levels all start at 0, so
    ''' after construction no ordering among them holds beyond all being equal.
    ''' </summary>
    Private FQuantityMinimumLevel As Decimal
    Private FQuantityMaximumLevel As Decimal
    Private FQuantityReorderLevel As Decimal
    Private FQuantityReoderDefaultValue As Decimal
    Private FQuantityNormalLevel As Decimal
    ''' <summary>
    ''' The six enable flags all start at "N". A nonzero level value has no effect on them.
    ''' </summary>
    Private FIsEnablePriceSellAlertLevelMin As String
    Private FIsEnablePriceSellAlertLevelMax As String
    Private FIsEnablePricePurchaseAlertLevelMin As String
    Private FIsEnablePricePurchaseAlertLevelMax As String
    Private FIsEnableQuantityAlertLevelOnSell As String
    Private FIsEnableQuantityAlertLevelOnPurchase As String
    ''' <summary>
    ''' Auto BOM, serial number and consign-in all start at "N".
    ''' </summary>
    Private FStockIsAutoBOM As String
    Private FStockIsSerialNumber As String
    Private FStockIsConsignIn As String
    Private FStockISBN As String
    ''' <summary>
    ''' Gets no settings column of its own. The constructor copies FAcStockUOMID into it, after that
    ''' field has been filled.
    ''' </summary>
    Private FAcStockUOMIDBaseID As String
    ''' <summary>
    ''' Filled from the AcTaxIDSupplyStandardRate column. FAcTaxIDSupplySST comes from a different
    ''' column, so the two can differ.
    ''' </summary>
    Private FAcTaxIDSupply As String
    ''' <summary>
    ''' Filled from the AcTaxIDPurchaseStandardRate column, separately from FAcTaxIDPurchaseSST.
    ''' </summary>
    Private FAcTaxIDPurchase As String
    ''' <summary>
    ''' The flag for price level 1. Its name uses "ISGST", while levels 2 to 5 follow the
    ''' StockPriceNIsGSTInclusive pattern, so code that builds names by level needs a special case
    ''' for level 1.
    ''' </summary>
    Private FStockISGSTInclusive As String
    Private FStockPrice2IsGSTInclusive As String
    Private FStockPrice3IsGSTInclusive As String
    Private FStockPrice4IsGSTInclusive As String
    Private FStockPrice5IsGSTInclusive As String
    ''' <summary>
    ''' Starts at "N" and has no matching amount field in this class.
    ''' </summary>
    Private FIsEnableServiceCharge As String
    ''' <summary>
    ''' Starts empty. Unlike the tax codes, it is not read from settings.
    ''' </summary>
    Private FAcStockGLPostingID As String
    ''' <summary>
    ''' The root cost starts at 0 and the root rate at 1. These are the same starting values as
    ''' FStockCost and FStockUOMRate.
    ''' </summary>
    Private FStockRootUOMCost As Decimal
    Private FStockRootUOMRate As Decimal
    ''' <summary>
    ''' Five commission-by-amount fields, one per price level, all starting at 0.
    ''' </summary>
    Private FCommissionByAmountStockPrice1 As Decimal
    Private FCommissionByAmountStockPrice2 As Decimal
    Private FCommissionByAmountStockPrice3 As Decimal
    Private FCommissionByAmountStockPrice4 As Decimal
    Private FCommissionByAmountStockPrice5 As Decimal
    ''' <summary>
    ''' Five commission-by-percent fields, one per price level, all starting at 0. They are stored
    ''' separately from the amount fields above.
    ''' </summary>
    Private FCommissionByPercentStockPrice1 As Decimal
    Private FCommissionByPercentStockPrice2 As Decimal
    Private FCommissionByPercentStockPrice3 As Decimal
    Private FCommissionByPercentStockPrice4 As Decimal
    Private FCommissionByPercentStockPrice5 As Decimal
    ''' <summary>
    ''' Starts at 0, while FStockPriceMarkupOption comes from settings. The option can therefore be
    ''' set while the percentage is still 0.
    ''' </summary>
    Private FStockPriceMarkupByPercent As Decimal
    ''' <summary>
    ''' The five profit-margin percentages start at 0. No price setter recomputes them.
    ''' </summary>
    Private FStockPrice1ProfitMarginPercent As Decimal
    Private FStockPrice2ProfitMarginPercent As Decimal
    Private FStockPrice3ProfitMarginPercent As Decimal
    Private FStockPrice4ProfitMarginPercent As Decimal
    Private FStockPrice5ProfitMarginPercent As Decimal
    ''' <summary>
    ''' Copied from the StockPriceMarkupOption column. It is the only markup or margin field that
    ''' comes from settings.
    ''' </summary>
    Private FStockPriceMarkupOption As String
    ''' <summary>
    ''' Height, width, length and weight all start at 0 and are assigned through their properties in
    ''' the constructor.
    ''' </summary>
    Private FStockDimensionHeight As Decimal
    Private FStockDimensionWidth As Decimal
    Private FStockDimensionLength As Decimal
    Private FStockWeight As Decimal
    ''' <summary>
    ''' This field and the next two are copied from settings columns with the same names, while the
    ''' measurements above stay at 0.
    ''' </summary>
    Private FAcStockUOMIDDimension As String
    Private FAcStockUOMIDWeight As String
    Private FAcStockUOMIDWeighingType As String
    ''' <summary>
    ''' The four extra remarks start as empty strings.
    ''' </summary>
    Private FStockExtraRemark1 As String
    Private FStockExtraRemark2 As String
    Private FStockExtraRemark3 As String
    Private FStockExtraRemark4 As String
    ''' <summary>
    ''' The two SST codes come from the AcTaxIDSupplySST and AcTaxIDPurchaseSST columns, separately
    ''' from the standard-rate codes.
    ''' </summary>
    Private FAcTaxIDSupplySST As String
    Private FAcTaxIDPurchaseSST As String
    ''' <summary>
    ''' Starts empty. No settings column feeds it.
    ''' </summary>
    Private FAcTariffID As String
    ''' <summary>
    ''' Starts at "N", and FStockNotesPurchase starts empty, mirroring the sales-notes pair above.
    ''' </summary>
    Private FIsStockNotesAddToPurchase As String
    Private FStockNotesPurchase As String
    ''' <summary>
    ''' Starts as the fixed literal "022", not a settings value.
    ''' </summary>
    Private FAcEInvoiceItemClassificationID As String
    ''' <summary>
    ''' Starts as the fixed literal "06", not a settings value.
    ''' </summary>
    Private FAcEInvoiceItemTaxTypeID As String
    ''' <summary>
    ''' Starts empty, and FIsStockForceEInvoice starts at "N".
    ''' </summary>
    Private FAcEInvoiceItemOriginCountryID As String
    Private FIsStockForceEInvoice As String
    ''' <summary>
    ''' Ten extra text slots, all starting as empty strings.
    ''' </summary>
    Private FStockExtraText01 As String
    Private FStockExtraText02 As String
    Private FStockExtraText03 As String
    Private FStockExtraText04 As String
    Private FStockExtraText05 As String
    Private FStockExtraText06 As String
    Private FStockExtraText07 As String
    Private FStockExtraText08 As String
    Private FStockExtraText09 As String
    Private FStockExtraText10 As String
    ''' <summary>
    ''' Ten extra memo slots, all starting as empty strings.
    ''' </summary>
    Private FStockExtraMemo01 As String
    Private FStockExtraMemo02 As String
    Private FStockExtraMemo03 As String
    Private FStockExtraMemo04 As String
    Private FStockExtraMemo05 As String
    Private FStockExtraMemo06 As String
    Private FStockExtraMemo07 As String
    Private FStockExtraMemo08 As String
    Private FStockExtraMemo09 As String
    Private FStockExtraMemo10 As String
    ''' <summary>
    ''' Ten extra number slots, all starting at 0.
    ''' </summary>
    Private FStockExtraNumber01 As Decimal
    Private FStockExtraNumber02 As Decimal
    Private FStockExtraNumber03 As Decimal
    Private FStockExtraNumber04 As Decimal
    Private FStockExtraNumber05 As Decimal
    Private FStockExtraNumber06 As Decimal
    Private FStockExtraNumber07 As Decimal
    Private FStockExtraNumber08 As Decimal
    Private FStockExtraNumber09 As Decimal
    Private FStockExtraNumber10 As Decimal
    ''' <summary>
    ''' Ten extra date slots. Their value after construction depends on which branch ran, so "unset"
    ''' can mean either #1/1/1899# or the Date type default.
    ''' </summary>
    Private FStockExtraDate01 As Date
    Private FStockExtraDate02 As Date
    Private FStockExtraDate03 As Date
    Private FStockExtraDate04 As Date
    Private FStockExtraDate05 As Date
    Private FStockExtraDate06 As Date
    Private FStockExtraDate07 As Date
    Private FStockExtraDate08 As Date
    Private FStockExtraDate09 As Date
    Private FStockExtraDate10 As Date
    ''' <summary>
    ''' Ten extra group IDs, all starting as empty strings, not read from settings.
    ''' </summary>
    Private FAcStockExtraGroup01ID As String
    Private FAcStockExtraGroup02ID As String
    Private FAcStockExtraGroup03ID As String
    Private FAcStockExtraGroup04ID As String
    Private FAcStockExtraGroup05ID As String
    Private FAcStockExtraGroup06ID As String
    Private FAcStockExtraGroup07ID As String
    Private FAcStockExtraGroup08ID As String
    Private FAcStockExtraGroup09ID As String
    Private FAcStockExtraGroup10ID As String
    ''' <summary>
    ''' Starts at "Y", one of only two flags the constructor turns on.
    ''' </summary>
    Private FIsEnablePosScan As String
    ''' <summary>
    ''' Starts at "N".
    ''' </summary>
    Private FIsStockBindToSalesmanCustomer As String
    ''' <summary>
    ''' Fixed to "PROCESS MANAGER" as the last step of the row-found branch. No settings column
    ''' feeds it.
    ''' </summary>
    Private FAcUserID As String

    ''' <summary>
    ''' All the properties below only read or write their backing field. Assigning through a
    ''' property or straight to the field has the same effect, which is why the constructor mixes
    ''' both styles.
    ''' </summary>
    Public Property AcStockCompanyID As String
        Get
            Return FAcStockCompanyID
        End Get
        Set(ByVal value As String)
            ' Overwriting this replaces the per-instance GUID. The setter checks neither its
            ' format nor its uniqueness.
            FAcStockCompanyID = value
        End Set
    End Property
    ''' <summary>
    ''' Changing this away from "HQ" leaves every HQ-sourced default in place. Nothing here reloads
    ''' settings for the new company.
    ''' </summary>
    Public Property AcCompanyID As String
        Get
            Return FAcCompanyID
        End Get
        Set(ByVal value As String)
            FAcCompanyID = value
        End Set
    End Property
    ''' <summary>
    ''' This is the one key the constructor leaves blank. A record read before it is set carries an
    ''' empty stock key.
    ''' </summary>
    Public Property AcStockID As String
        Get
            Return FAcStockID
        End Get
        Set(ByVal value As String)
            FAcStockID = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this does not update AcStockUOMIDBaseID. The two match only because the constructor
    ''' copied one into the other.
    ''' </summary>
    Public Property AcStockUOMID As String
        Get
            Return FAcStockUOMID
        End Get
        Set(ByVal value As String)
            FAcStockUOMID = value
        End Set
    End Property
    Public Property StockDescription1 As String
        Get
            Return FStockDescription1
        End Get
        Set(ByVal value As String)
            FStockDescription1 = value
        End Set
    End Property
    Public Property StockDescription2 As String
        Get
            Return FStockDescription2
        End Get
        Set(ByVal value As String)
            FStockDescription2 = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of StockRootUOMRate. Changing one leaves the other at its earlier value.
    ''' </summary>
    Public Property StockUOMRate As Decimal
        Get
            Return FStockUOMRate
        End Get
        Set(ByVal value As Decimal)
            FStockUOMRate = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of StockRootUOMCost. Neither setter recomputes the other.
    ''' </summary>
    Public Property StockCost As Decimal
        Get
            Return FStockCost
        End Get
        Set(ByVal value As Decimal)
            FStockCost = value
        End Set
    End Property
    Public Property StockReferenceCost As Decimal
        Get
            Return FStockReferenceCost
        End Get
        Set(ByVal value As Decimal)
            FStockReferenceCost = value
        End Set
    End Property
    ''' <summary>
    ''' Setting a price does not recompute that level's profit margin or commission fields. Each is
    ''' stored on its own.
    ''' </summary>
    Public Property StockPrice1 As Decimal
        Get
            Return FStockPrice1
        End Get
        Set(ByVal value As Decimal)
            FStockPrice1 = value
        End Set
    End Property
    Public Property StockPrice2 As Decimal
        Get
            Return FStockPrice2
        End Get
        Set(ByVal value As Decimal)
            FStockPrice2 = value
        End Set
    End Property
    Public Property StockPrice3 As Decimal
        Get
            Return FStockPrice3
        End Get
        Set(ByVal value As Decimal)
            FStockPrice3 = value
        End Set
    End Property
    Public Property StockPrice4 As Decimal
        Get
            Return FStockPrice4
        End Get
        Set(ByVal value As Decimal)
            FStockPrice4 = value
        End Set
    End Property
    Public Property StockPrice5 As Decimal
        Get
            Return FStockPrice5
        End Get
        Set(ByVal value As Decimal)
            FStockPrice5 = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0 and is not read from settings, unlike the tax code IDs.
    ''' </summary>
    Public Property StockGovernmentTaxRate As Decimal
        Get
            Return FStockGovernmentTaxRate
        End Get
        Set(ByVal value As Decimal)
            FStockGovernmentTaxRate = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the HQ setting after construction. Assigning here overrides the value for this record
    ''' only.
    ''' </summary>
    Public Property AcCostingMethodID As String
        Get
            Return FAcCostingMethodID
        End Get
        Set(ByVal value As String)
            FAcCostingMethodID = value
        End Set
    End Property
    Public Property StockBarcode As String
        Get
            Return FStockBarcode
        End Get
        Set(ByVal value As String)
            FStockBarcode = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "STOCK". The setter accepts any other text unchanged.
    ''' </summary>
    Public Property AcStockTypeID As String
        Get
            Return FAcStockTypeID
        End Get
        Set(ByVal value As String)
            FAcStockTypeID = value
        End Set
    End Property
    Public Property AcStockBrandID As String
        Get
            Return FAcStockBrandID
        End Get
        Set(ByVal value As String)
            FAcStockBrandID = value
        End Set
    End Property
    ''' <summary>
    ''' Holds HQ's default category until reassigned. An empty string here means the settings column
    ''' was DBNull, not that it was never read.
    ''' </summary>
    Public Property AcStockCategoryID As String
        Get
            Return FAcStockCategoryID
        End Get
        Set(ByVal value As String)
            FAcStockCategoryID = value
        End Set
    End Property
    Public Property AcStockGroupID As String
        Get
            Return FAcStockGroupID
        End Get
        Set(ByVal value As String)
            FAcStockGroupID = value
        End Set
    End Property
    Public Property AcStockColorID As String
        Get
            Return FAcStockColorID
        End Get
        Set(ByVal value As String)
            FAcStockColorID = value
        End Set
    End Property
    Public Property AcStockSizeID As String
        Get
            Return FAcStockSizeID
        End Get
        Set(ByVal value As String)
            FAcStockSizeID = value
        End Set
    End Property
    Public Property AcStockUDGroup1ID As String
        Get
            Return FAcStockUDGroup1ID
        End Get
        Set(ByVal value As String)
            FAcStockUDGroup1ID = value
        End Set
    End Property
    Public Property AcStockUDGroup2ID As String
        Get
            Return FAcStockUDGroup2ID
        End Get
        Set(ByVal value As String)
            FAcStockUDGroup2ID = value
        End Set
    End Property
    Public Property AcStockUDGroup3ID As String
        Get
            Return FAcStockUDGroup3ID
        End Get
        Set(ByVal value As String)
            FAcStockUDGroup3ID = value
        End Set
    End Property
    Public Property StockIsNotAllowDiscount As String
        Get
            Return FStockIsNotAllowDiscount
        End Get
        Set(ByVal value As String)
            FStockIsNotAllowDiscount = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at "Y" when the settings row was found and stays Nothing when it was not.
    ''' </summary>
    Public Property StockIsActive As String
        Get
            Return FStockIsActive
        End Get
        Set(ByVal value As String)
            FStockIsActive = value
        End Set
    End Property
    Public Property StockIsOpenPrice As String
        Get
            Return FStockIsOpenPrice
        End Get
        Set(ByVal value As String)
            FStockIsOpenPrice = value
        End Set
    End Property
    Public Property StockIsOpenQuantity As String
        Get
            Return FStockIsOpenQuantity
        End Get
        Set(ByVal value As String)
            FStockIsOpenQuantity = value
        End Set
    End Property
    Public Property StockIsWeightItem As String
        Get
            Return FStockIsWeightItem
        End Get
        Set(ByVal value As String)
            FStockIsWeightItem = value
        End Set
    End Property
    Public Property StockNotes As String
        Get
            Return FStockNotes
        End Get
        Set(ByVal value As String)
            FStockNotes = value
        End Set
    End Property
    Public Property IsStockNotesAddToSales As String
        Get
            Return FIsStockNotesAddToSales
        End Get
        Set(ByVal value As String)
            FIsStockNotesAddToSales = value
        End Set
    End Property
    Public Property StockArticleNo As String
        Get
            Return FStockArticleNo
        End Get
        Set(ByVal value As String)
            FStockArticleNo = value
        End Set
    End Property
    ''' <summary>
    ''' Stored without reference to IsEnablePriceSellAlertLevelMin. Setting a value here does not
    ''' turn that flag to "Y".
    ''' </summary>
    Public Property PriceSellAlertLevelMinValue As Decimal
        Get
            Return FPriceSellAlertLevelMinValue
        End Get
        Set(ByVal value As Decimal)
            FPriceSellAlertLevelMinValue = value
        End Set
    End Property
    Public Property PriceSellAlertLevelMaxValue As Decimal
        Get
            Return FPriceSellAlertLevelMaxValue
        End Get
        Set(ByVal value As Decimal)
            FPriceSellAlertLevelMaxValue = value
        End Set
    End Property
    ''' <summary>
    ''' Stored without reference to IsEnablePricePurchaseAlertLevelMin. The two must be set
    ''' separately for the level to be marked on.
    ''' </summary>
    Public Property PricePurchaseAlertLevelMinValue As Decimal
        Get
            Return FPricePurchaseAlertLevelMinValue
        End Get
        Set(ByVal value As Decimal)
            FPricePurchaseAlertLevelMinValue = value
        End Set
    End Property
    Public Property PricePurchaseAlertLevelMaxValue As Decimal
        Get
            Return FPricePurchaseAlertLevelMaxValue
        End Get
        Set(ByVal value As Decimal)
            FPricePurchaseAlertLevelMaxValue = value
        End Set
    End Property
    ''' <summary>
    ''' Setting a value here does not change IsEnableQuantityAlertLevelOnSell, which starts at "N".
    ''' </summary>
    Public Property QuantityAlertLevelOnSell As Decimal
        Get
            Return FQuantityAlertLevelOnSell
        End Get
        Set(ByVal value As Decimal)
            FQuantityAlertLevelOnSell = value
        End Set
    End Property
    Public Property QuantityAlertLevelOnPurchase As Decimal
        Get
            Return FQuantityAlertLevelOnPurchase
        End Get
        Set(ByVal value As Decimal)
            FQuantityAlertLevelOnPurchase = value
        End Set
    End Property
    ''' <summary>
    ''' Minimum, maximum, reorder and normal levels are stored independently. No setter checks that
    ''' the minimum stays at or below the maximum.
    ''' </summary>
    Public Property QuantityMinimumLevel As Decimal
        Get
            Return FQuantityMinimumLevel
        End Get
        Set(ByVal value As Decimal)
            FQuantityMinimumLevel = value
        End Set
    End Property
    Public Property QuantityMaximumLevel As Decimal
        Get
            Return FQuantityMaximumLevel
        End Get
        Set(ByVal value As Decimal)
            FQuantityMaximumLevel = value
        End Set
    End Property
    Public Property QuantityReorderLevel As Decimal
        Get
            Return FQuantityReorderLevel
        End Get
        Set(ByVal value As Decimal)
            FQuantityReorderLevel = value
        End Set
    End Property
    Public Property QuantityReoderDefaultValue As Decimal
        Get
            Return FQuantityReoderDefaultValue
        End Get
        Set(ByVal value As Decimal)
            FQuantityReoderDefaultValue = value
        End Set
    End Property
    Public Property QuantityNormalLevel As Decimal
        Get
            Return FQuantityNormalLevel
        End Get
        Set(ByVal value As Decimal)
            FQuantityNormalLevel = value
        End Set
    End Property
    ''' <summary>
    ''' Turning this to "Y" without also setting PriceSellAlertLevelMinValue leaves the level at the
    ''' constructor's 0.
    ''' </summary>
    Public Property IsEnablePriceSellAlertLevelMin As String
        Get
            Return FIsEnablePriceSellAlertLevelMin
        End Get
        Set(ByVal value As String)
            FIsEnablePriceSellAlertLevelMin = value
        End Set
    End Property
    Public Property IsEnablePriceSellAlertLevelMax As String
        Get
            Return FIsEnablePriceSellAlertLevelMax
        End Get
        Set(ByVal value As String)
            FIsEnablePriceSellAlertLevelMax = value
        End Set
    End Property
    Public Property IsEnablePricePurchaseAlertLevelMin As String
        Get
            Return FIsEnablePricePurchaseAlertLevelMin
        End Get
        Set(ByVal value As String)
            FIsEnablePricePurchaseAlertLevelMin = value
        End Set
    End Property
    Public Property IsEnablePricePurchaseAlertLevelMax As String
        Get
            Return FIsEnablePricePurchaseAlertLevelMax
        End Get
        Set(ByVal value As String)
            FIsEnablePricePurchaseAlertLevelMax = value
        End Set
    End Property
    Public Property IsEnableQuantityAlertLevelOnSell As String
        Get
            Return FIsEnableQuantityAlertLevelOnSell
        End Get
        Set(ByVal value As String)
            FIsEnableQuantityAlertLevelOnSell = value
        End Set
    End Property
    Public Property IsEnableQuantityAlertLevelOnPurchase As String
        Get
            Return FIsEnableQuantityAlertLevelOnPurchase
        End Get
        Set(ByVal value As String)
            FIsEnableQuantityAlertLevelOnPurchase = value
        End Set
    End Property
    Public Property StockIsAutoBOM As String
        Get
            Return FStockIsAutoBOM
        End Get
        Set(ByVal value As String)
            FStockIsAutoBOM = value
        End Set
    End Property
    Public Property StockIsSerialNumber As String
        Get
            Return FStockIsSerialNumber
        End Get
        Set(ByVal value As String)
            FStockIsSerialNumber = value
        End Set
    End Property
    Public Property StockIsConsignIn As String
        Get
            Return FStockIsConsignIn
        End Get
        Set(ByVal value As String)
            FStockIsConsignIn = value
        End Set
    End Property
    Public Property StockISBN As String
        Get
            Return FStockISBN
        End Get
        Set(ByVal value As String)
            FStockISBN = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this does not change AcStockUOMID, and setting AcStockUOMID does not change this.
    ''' </summary>
    Public Property AcStockUOMIDBaseID As String
        Get
            Return FAcStockUOMIDBaseID
        End Get
        Set(ByVal value As String)
            FAcStockUOMIDBaseID = value
        End Set
    End Property
    ''' <summary>
    ''' Holds "PROCESS MANAGER" after construction. Assigning here replaces that marker for this
    ''' record only.
    ''' </summary>
    Public Property AcUserID As String
        Get
            Return FAcUserID
        End Get
        Set(ByVal value As String)
            FAcUserID = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of AcTaxIDSupplySST. Updating one leaves the other with its settings value.
    ''' </summary>
    Public Property AcTaxIDSupply As String
        Get
            Return FAcTaxIDSupply
        End Get
        Set(ByVal value As String)
            FAcTaxIDSupply = value
        End Set
    End Property
    Public Property AcTaxIDPurchase As String
        Get
            Return FAcTaxIDPurchase
        End Get
        Set(ByVal value As String)
            FAcTaxIDPurchase = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at "N". Together with the four flags after it, every price level begins as not
    ''' GST-inclusive.
    ''' </summary>
    Public Property StockISGSTInclusive As String
        Get
            Return FStockISGSTInclusive
        End Get
        Set(ByVal value As String)
            FStockISGSTInclusive = value
        End Set
    End Property
    Public Property StockPrice2IsGSTInclusive As String
        Get
            Return FStockPrice2IsGSTInclusive
        End Get
        Set(ByVal value As String)
            FStockPrice2IsGSTInclusive = value
        End Set
    End Property
    Public Property StockPrice3IsGSTInclusive As String
        Get
            Return FStockPrice3IsGSTInclusive
        End Get
        Set(ByVal value As String)
            FStockPrice3IsGSTInclusive = value
        End Set
    End Property
    Public Property StockPrice4IsGSTInclusive As String
        Get
            Return FStockPrice4IsGSTInclusive
        End Get
        Set(ByVal value As String)
            FStockPrice4IsGSTInclusive = value
        End Set
    End Property
    Public Property StockPrice5IsGSTInclusive As String
        Get
            Return FStockPrice5IsGSTInclusive
        End Get
        Set(ByVal value As String)
            FStockPrice5IsGSTInclusive = value
        End Set
    End Property
    Public Property IsEnableServiceCharge As String
        Get
            Return FIsEnableServiceCharge
        End Get
        Set(ByVal value As String)
            FIsEnableServiceCharge = value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty. Assigning an ID here is the only way this record gets a GL posting value.
    ''' </summary>
    Public Property AcStockGLPostingID As String
        Get
            Return FAcStockGLPostingID
        End Get
        Set(ByVal value As String)
            FAcStockGLPostingID = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0, the same starting value as StockCost.
    ''' </summary>
    Public Property StockRootUOMCost As Decimal
        Get
            Return FStockRootUOMCost
        End Get
        Set(ByVal value As Decimal)
            FStockRootUOMCost = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 1, so on a fresh record it equals StockUOMRate.
    ''' </summary>
    Public Property StockRootUOMRate As Decimal
        Get
            Return FStockRootUOMRate
        End Get
        Set(ByVal value As Decimal)
            FStockRootUOMRate = value
        End Set
    End Property
    ''' <summary>
    ''' For each level, the amount and percent commissions are separate fields. Setting one does not
    ''' clear the other.
    ''' </summary>
    Public Property CommissionByAmountStockPrice1 As Decimal
        Get
            Return FCommissionByAmountStockPrice1
        End Get
        Set(ByVal value As Decimal)
            FCommissionByAmountStockPrice1 = value
        End Set
    End Property
    Public Property CommissionByAmountStockPrice2 As Decimal
        Get
            Return FCommissionByAmountStockPrice2
        End Get
        Set(ByVal value As Decimal)
            FCommissionByAmountStockPrice2 = value
        End Set
    End Property
    Public Property CommissionByAmountStockPrice3 As Decimal
        Get
            Return FCommissionByAmountStockPrice3
        End Get
        Set(ByVal value As Decimal)
            FCommissionByAmountStockPrice3 = value
        End Set
    End Property
    Public Property CommissionByAmountStockPrice4 As Decimal
        Get
            Return FCommissionByAmountStockPrice4
        End Get
        Set(ByVal value As Decimal)
            FCommissionByAmountStockPrice4 = value
        End Set
    End Property
    Public Property CommissionByAmountStockPrice5 As Decimal
        Get
            Return FCommissionByAmountStockPrice5
        End Get
        Set(ByVal value As Decimal)
            FCommissionByAmountStockPrice5 = value
        End Set
    End Property
    Public Property CommissionByPercentStockPrice1 As Decimal
        Get
            Return FCommissionByPercentStockPrice1
        End Get
        Set(ByVal value As Decimal)
            FCommissionByPercentStockPrice1 = value
        End Set
    End Property
    Public Property CommissionByPercentStockPrice2 As Decimal
        Get
            Return FCommissionByPercentStockPrice2
        End Get
        Set(ByVal value As Decimal)
            FCommissionByPercentStockPrice2 = value
        End Set
    End Property
    Public Property CommissionByPercentStockPrice3 As Decimal
        Get
            Return FCommissionByPercentStockPrice3
        End Get
        Set(ByVal value As Decimal)
            FCommissionByPercentStockPrice3 = value
        End Set
    End Property
    Public Property CommissionByPercentStockPrice4 As Decimal
        Get
            Return FCommissionByPercentStockPrice4
        End Get
        Set(ByVal value As Decimal)
            FCommissionByPercentStockPrice4 = value
        End Set
    End Property
    Public Property CommissionByPercentStockPrice5 As Decimal
        Get
            Return FCommissionByPercentStockPrice5
        End Get
        Set(ByVal value As Decimal)
            FCommissionByPercentStockPrice5 = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of StockPriceMarkupOption. Setting a percentage does not change the option read
    ''' from settings.
    ''' </summary>
    Public Property StockPriceMarkupByPercent As Decimal
        Get
            Return FStockPriceMarkupByPercent
        End Get
        Set(ByVal value As Decimal)
            FStockPriceMarkupByPercent = value
        End Set
    End Property
    Public Property StockPrice1ProfitMarginPercent As Decimal
        Get
            Return FStockPrice1ProfitMarginPercent
        End Get
        Set(ByVal value As Decimal)
            FStockPrice1ProfitMarginPercent = value
        End Set
    End Property
    Public Property StockPrice2ProfitMarginPercent As Decimal
        Get
            Return FStockPrice2ProfitMarginPercent
        End Get
        Set(ByVal value As Decimal)
            FStockPrice2ProfitMarginPercent = value
        End Set
    End Property
    Public Property StockPrice3ProfitMarginPercent As Decimal
        Get
            Return FStockPrice3ProfitMarginPercent
        End Get
        Set(ByVal value As Decimal)
            FStockPrice3ProfitMarginPercent = value
        End Set
    End Property
    Public Property StockPrice4ProfitMarginPercent As Decimal
        Get
            Return FStockPrice4ProfitMarginPercent
        End Get
        Set(ByVal value As Decimal)
            FStockPrice4ProfitMarginPercent = value
        End Set
    End Property
    Public Property StockPrice5ProfitMarginPercent As Decimal
        Get
            Return FStockPrice5ProfitMarginPercent
        End Get
        Set(ByVal value As Decimal)
            FStockPrice5ProfitMarginPercent = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the HQ settings value, or an empty string if that column was DBNull.
    ''' </summary>
    Public Property StockPriceMarkupOption As String
        Get
            Return FStockPriceMarkupOption
        End Get
        Set(ByVal value As String)
            FStockPriceMarkupOption = value
        End Set
    End Property
    ''' <summary>
    ''' The dimensions start at 0, while AcStockUOMIDDimension is read from settings. A fresh record
    ''' therefore has a unit but no measurement.
    ''' </summary>
    Public Property StockDimensionHeight As Decimal
        Get
            Return FStockDimensionHeight
        End Get
        Set(ByVal value As Decimal)
            FStockDimensionHeight = value
        End Set
    End Property
    Public Property StockDimensionWidth As Decimal
        Get
            Return FStockDimensionWidth
        End Get
        Set(ByVal value As Decimal)
            FStockDimensionWidth = value
        End Set
    End Property
    Public Property StockDimensionLength As Decimal
        Get
            Return FStockDimensionLength
        End Get
        Set(ByVal value As Decimal)
            FStockDimensionLength = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0, while AcStockUOMIDWeight is read from settings.
    ''' </summary>
    Public Property StockWeight As Decimal
        Get
            Return FStockWeight
        End Get
        Set(ByVal value As Decimal)
            FStockWeight = value
        End Set
    End Property
    Public Property AcStockUOMIDDimension As String
        Get
            Return FAcStockUOMIDDimension
        End Get
        Set(ByVal value As String)
            FAcStockUOMIDDimension = value
        End Set
    End Property
    Public Property AcStockUOMIDWeight As String
        Get
            Return FAcStockUOMIDWeight
        End Get
        Set(ByVal value As String)
            FAcStockUOMIDWeight = value
        End Set
    End Property
    ''' <summary>
    ''' Copied from the AcStockUOMIDWeighingType column. It is independent of StockIsWeightItem,
    ''' which starts at "N".
    ''' </summary>
    Public Property AcStockUOMIDWeighingType As String
        Get
            Return FAcStockUOMIDWeighingType
        End Get
        Set(ByVal value As String)
            FAcStockUOMIDWeighingType = value
        End Set
    End Property
    ''' <summary>
    ''' The four extra remarks start empty and are set through their properties in the constructor.
    ''' </summary>
    Public Property StockExtraRemark1 As String
        Get
            Return FStockExtraRemark1
        End Get
        Set(ByVal value As String)
            FStockExtraRemark1 = value
        End Set
    End Property
    Public Property StockExtraRemark2 As String
        Get
            Return FStockExtraRemark2
        End Get
        Set(ByVal value As String)
            FStockExtraRemark2 = value
        End Set
    End Property
    Public Property StockExtraRemark3 As String
        Get
            Return FStockExtraRemark3
        End Get
        Set(ByVal value As String)
            FStockExtraRemark3 = value
        End Set
    End Property
    Public Property StockExtraRemark4 As String
        Get
            Return FStockExtraRemark4
        End Get
        Set(ByVal value As String)
            FStockExtraRemark4 = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the AcTaxIDSupplySST column value. It is not derived from AcTaxIDSupply.
    ''' </summary>
    Public Property AcTaxIDSupplySST As String
        Get
            Return FAcTaxIDSupplySST
        End Get
        Set(ByVal value As String)
            FAcTaxIDSupplySST = value
        End Set
    End Property
    Public Property AcTaxIDPurchaseSST As String
        Get
            Return FAcTaxIDPurchaseSST
        End Get
        Set(ByVal value As String)
            FAcTaxIDPurchaseSST = value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty. No settings column feeds it.
    ''' </summary>
    Public Property AcTariffID As String
        Get
            Return FAcTariffID
        End Get
        Set(ByVal value As String)
            FAcTariffID = value
        End Set
    End Property
    Public Property IsStockNotesAddToPurchase As String
        Get
            Return FIsStockNotesAddToPurchase
        End Get
        Set(ByVal value As String)
            FIsStockNotesAddToPurchase = value
        End Set
    End Property
    Public Property StockNotesPurchase As String
        Get
            Return FStockNotesPurchase
        End Get
        Set(ByVal value As String)
            FStockNotesPurchase = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as the literal "022" rather than a settings value. The setter stores any replacement
    ''' as given.
    ''' </summary>
    Public Property AcEInvoiceItemClassificationID As String
        Get
            Return FAcEInvoiceItemClassificationID
        End Get
        Set(ByVal value As String)
            FAcEInvoiceItemClassificationID = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as the literal "06". It is stored independently of AcTaxIDSupply and the SST tax
    ''' codes.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID As String
        Get
            Return FAcEInvoiceItemTaxTypeID
        End Get
        Set(ByVal value As String)
            FAcEInvoiceItemTaxTypeID = value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty. It is the only e-invoice code field the constructor leaves blank.
    ''' </summary>
    Public Property AcEInvoiceItemOriginCountryID As String
        Get
            Return FAcEInvoiceItemOriginCountryID
        End Get
        Set(ByVal value As String)
            FAcEInvoiceItemOriginCountryID = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at "N".
    ''' </summary>
    Public Property IsStockForceEInvoice As String
        Get
            Return FIsStockForceEInvoice
        End Get
        Set(ByVal value As String)
            FIsStockForceEInvoice = value
        End Set
    End Property
    ''' <summary>
    ''' All ten extra text properties start as empty strings and are assigned through these setters
    ''' in the constructor.
    ''' </summary>
    Public Property StockExtraText01 As String
        Get
            Return FStockExtraText01
        End Get
        Set(ByVal value As String)
            FStockExtraText01 = value
        End Set
    End Property
    Public Property StockExtraText02 As String
        Get
            Return FStockExtraText02
        End Get
        Set(ByVal value As String)
            FStockExtraText02 = value
        End Set
    End Property
    Public Property StockExtraText03 As String
        Get
            Return FStockExtraText03
        End Get
        Set(ByVal value As String)
            FStockExtraText03 = value
        End Set
    End Property
    Public Property StockExtraText04 As String
        Get
            Return FStockExtraText04
        End Get
        Set(ByVal value As String)
            FStockExtraText04 = value
        End Set
    End Property
    Public Property StockExtraText05 As String
        Get
            Return FStockExtraText05
        End Get
        Set(ByVal value As String)
            FStockExtraText05 = value
        End Set
    End Property
    Public Property StockExtraText06 As String
        Get
            Return FStockExtraText06
        End Get
        Set(ByVal value As String)
            FStockExtraText06 = value
        End Set
    End Property
    Public Property StockExtraText07 As String
        Get
            Return FStockExtraText07
        End Get
        Set(ByVal value As String)
            FStockExtraText07 = value
        End Set
    End Property
    Public Property StockExtraText08 As String
        Get
            Return FStockExtraText08
        End Get
        Set(ByVal value As String)
            FStockExtraText08 = value
        End Set
    End Property
    Public Property StockExtraText09 As String
        Get
            Return FStockExtraText09
        End Get
        Set(ByVal value As String)
            FStockExtraText09 = value
        End Set
    End Property
    Public Property StockExtraText10 As String
        Get
            Return FStockExtraText10
        End Get
        Set(ByVal value As String)
            FStockExtraText10 = value
        End Set
    End Property
    ''' <summary>
    ''' All ten extra memo properties start as empty strings.
    ''' </summary>
    Public Property StockExtraMemo01 As String
        Get
            Return FStockExtraMemo01
        End Get
        Set(ByVal value As String)
            FStockExtraMemo01 = value
        End Set
    End Property
    Public Property StockExtraMemo02 As String
        Get
            Return FStockExtraMemo02
        End Get
        Set(ByVal value As String)
            FStockExtraMemo02 = value
        End Set
    End Property
    Public Property StockExtraMemo03 As String
        Get
            Return FStockExtraMemo03
        End Get
        Set(ByVal value As String)
            FStockExtraMemo03 = value
        End Set
    End Property
    Public Property StockExtraMemo04 As String
        Get
            Return FStockExtraMemo04
        End Get
        Set(ByVal value As String)
            FStockExtraMemo04 = value
        End Set
    End Property
    Public Property StockExtraMemo05 As String
        Get
            Return FStockExtraMemo05
        End Get
        Set(ByVal value As String)
            FStockExtraMemo05 = value
        End Set
    End Property
    Public Property StockExtraMemo06 As String
        Get
            Return FStockExtraMemo06
        End Get
        Set(ByVal value As String)
            FStockExtraMemo06 = value
        End Set
    End Property
    Public Property StockExtraMemo07 As String
        Get
            Return FStockExtraMemo07
        End Get
        Set(ByVal value As String)
            FStockExtraMemo07 = value
        End Set
    End Property
    Public Property StockExtraMemo08 As String
        Get
            Return FStockExtraMemo08
        End Get
        Set(ByVal value As String)
            FStockExtraMemo08 = value
        End Set
    End Property
    Public Property StockExtraMemo09 As String
        Get
            Return FStockExtraMemo09
        End Get
        Set(ByVal value As String)
            FStockExtraMemo09 = value
        End Set
    End Property
    Public Property StockExtraMemo10 As String
        Get
            Return FStockExtraMemo10
        End Get
        Set(ByVal value As String)
            FStockExtraMemo10 = value
        End Set
    End Property
    ''' <summary>
    ''' All ten extra number properties start at 0.
    ''' </summary>
    Public Property StockExtraNumber01 As Decimal
        Get
            Return FStockExtraNumber01
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber01 = value
        End Set
    End Property
    Public Property StockExtraNumber02 As Decimal
        Get
            Return FStockExtraNumber02
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber02 = value
        End Set
    End Property
    Public Property StockExtraNumber03 As Decimal
        Get
            Return FStockExtraNumber03
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber03 = value
        End Set
    End Property
    Public Property StockExtraNumber04 As Decimal
        Get
            Return FStockExtraNumber04
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber04 = value
        End Set
    End Property
    Public Property StockExtraNumber05 As Decimal
        Get
            Return FStockExtraNumber05
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber05 = value
        End Set
    End Property
    Public Property StockExtraNumber06 As Decimal
        Get
            Return FStockExtraNumber06
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber06 = value
        End Set
    End Property
    Public Property StockExtraNumber07 As Decimal
        Get
            Return FStockExtraNumber07
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber07 = value
        End Set
    End Property
    Public Property StockExtraNumber08 As Decimal
        Get
            Return FStockExtraNumber08
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber08 = value
        End Set
    End Property
    Public Property StockExtraNumber09 As Decimal
        Get
            Return FStockExtraNumber09
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber09 = value
        End Set
    End Property
    Public Property StockExtraNumber10 As Decimal
        Get
            Return FStockExtraNumber10
        End Get
        Set(ByVal value As Decimal)
            FStockExtraNumber10 = value
        End Set
    End Property
    ''' <summary>
    ''' A Date cannot hold a null, so assigning Nothing through this setter stores #1/1/0001#. "No
    ''' date" is therefore always some sentinel date value.
    ''' </summary>
    Public Property StockExtraDate01 As Date
        Get
            Return FStockExtraDate01
        End Get
        Set(ByVal value As Date)
            FStockExtraDate01 = value
        End Set
    End Property
    Public Property StockExtraDate02 As Date
        Get
            Return FStockExtraDate02
        End Get
        Set(ByVal value As Date)
            FStockExtraDate02 = value
        End Set
    End Property
    Public Property StockExtraDate03 As Date
        Get
            Return FStockExtraDate03
        End Get
        Set(ByVal value As Date)
            FStockExtraDate03 = value
        End Set
    End Property
    Public Property StockExtraDate04 As Date
        Get
            Return FStockExtraDate04
        End Get
        Set(ByVal value As Date)
            FStockExtraDate04 = value
        End Set
    End Property
    Public Property StockExtraDate05 As Date
        Get
            Return FStockExtraDate05
        End Get
        Set(ByVal value As Date)
            FStockExtraDate05 = value
        End Set
    End Property
    Public Property StockExtraDate06 As Date
        Get
            Return FStockExtraDate06
        End Get
        Set(ByVal value As Date)
            FStockExtraDate06 = value
        End Set
    End Property
    Public Property StockExtraDate07 As Date
        Get
            Return FStockExtraDate07
        End Get
        Set(ByVal value As Date)
            FStockExtraDate07 = value
        End Set
    End Property
    Public Property StockExtraDate08 As Date
        Get
            Return FStockExtraDate08
        End Get
        Set(ByVal value As Date)
            FStockExtraDate08 = value
        End Set
    End Property
    Public Property StockExtraDate09 As Date
        Get
            Return FStockExtraDate09
        End Get
        Set(ByVal value As Date)
            FStockExtraDate09 = value
        End Set
    End Property
    Public Property StockExtraDate10 As Date
        Get
            Return FStockExtraDate10
        End Get
        Set(ByVal value As Date)
            FStockExtraDate10 = value
        End Set
    End Property
    ''' <summary>
    ''' All ten extra group IDs start empty and are not read from settings.
    ''' </summary>
    Public Property AcStockExtraGroup01ID As String
        Get
            Return FAcStockExtraGroup01ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup01ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup02ID As String
        Get
            Return FAcStockExtraGroup02ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup02ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup03ID As String
        Get
            Return FAcStockExtraGroup03ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup03ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup04ID As String
        Get
            Return FAcStockExtraGroup04ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup04ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup05ID As String
        Get
            Return FAcStockExtraGroup05ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup05ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup06ID As String
        Get
            Return FAcStockExtraGroup06ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup06ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup07ID As String
        Get
            Return FAcStockExtraGroup07ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup07ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup08ID As String
        Get
            Return FAcStockExtraGroup08ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup08ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup09ID As String
        Get
            Return FAcStockExtraGroup09ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup09ID = value
        End Set
    End Property
    Public Property AcStockExtraGroup10ID As String
        Get
            Return FAcStockExtraGroup10ID
        End Get
        Set(ByVal value As String)
            FAcStockExtraGroup10ID = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at "Y" after construction.
    ''' </summary>
    Public Property IsEnablePosScan As String
        Get
            Return FIsEnablePosScan
        End Get
        Set(ByVal value As String)
            FIsEnablePosScan = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at "N" after construction.
    ''' </summary>
    Public Property IsStockBindToSalesmanCustomer As String
        Get
            Return FIsStockBindToSalesmanCustomer
        End Get
        Set(ByVal value As String)
            FIsStockBindToSalesmanCustomer = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the HQ system-setting row and fills every field from it or from fixed defaults. If no
    ''' HQ row exists, the fields keep their type defaults:
    ''' Nothing for strings, 0 for decimals, and #1/1/0001# for dates. That includes
    ''' AcStockCompanyID, so a caller can tell that case only by checking the
    ''' fields. If any step throws, the exception is passed on to the caller.
    ''' </summary>
    Sub New(ByVal paramMyConnection As SqlConnection)
        ' The With block supplies only .State and .Close on the next line. If Nothing is passed,
        ' reading .State throws NullReferenceException here, outside the Try, so that exception
        ' skips the Catch below.
        With paramMyConnection
            ' SqlConnection.Open throws InvalidOperationException on a connection that is already
            ' open. Closing it first lets the caller pass the connection in either state.
            If .State = ConnectionState.Open Then .Close()

            ' The Using block disposes the caller's connection when the constructor ends,
            ' including when it ends early. The caller must not rely on that connection object
            ' afterwards.
            Using paramMyConnection
                ' Any exception inside this block is caught and rethrown. Examples are a
                ' failed open, a failed query, or a missing column name in Row(...). Construction
                ' then fails instead of completing with only some fields assigned.
                Try
                    ' The connection is opened here, before it is handed to ExecuteDataTable
                    ' below.
                    paramMyConnection.Open()
                    ' The query object is local to this block and is not kept in a field after the
                    ' constructor ends.
                    Dim SQLScript As SymeTra
                    ' SELECT * returns every column of AcCompanySystemSetting. Each column named
                    ' later in Row(...) must exist there, and any extra columns are ignored.
                    SQLScript = New SymeTra("SELECT * FROM AcCompanySystemSetting WHERE AcCompanyID=@AcCompanyID#s")

                    ' "HQ" here must stay the same as the AcCompanyID assigned below. Otherwise
                    ' the record would carry one company's key but another company's defaults.
                    SQLScript.SetParameter("AcCompanyID", "HQ", True)
                    ' The result is held in a DataTable, so the Row(...) reads below work on this
                    ' in-memory copy and do not query the database again.
                    Dim TableCompanySystemSetting As DataTable = SQLScript.ExecuteDataTable(paramMyConnection)

                    ' With zero rows, nothing below runs and every field keeps its type default.
                    If TableCompanySystemSetting.Rows.Count > 0 Then
                        ' Declared inside the row-found branch, so it exists only while the
                        ' defaults are being copied.
                        Dim Row As DataRow
                        ' Only the first row is used. If more than one settings row matched, the
                        ' rest are ignored.
                        Row = TableCompanySystemSetting.Rows(0)
                        ' A fresh GUID on every construction, so two instances never share this
                        ' key. It is written as a string in the standard hyphenated form.
                        FAcStockCompanyID = System.Guid.NewGuid().ToString
                        ' This is assigned only inside this branch. With no HQ row, AcCompanyID
                        ' stays Nothing even though the query asked for HQ.
                        FAcCompanyID = "HQ"
                        ' Set to an empty string here and never derived from settings.
                        FAcStockID = String.Empty
                        ' Calling ToString on a DBNull column gives an empty string. A null
                        ' setting in the database therefore becomes "" here, never Nothing. This
                        ' applies to every Row(...).ToString assignment in this constructor.
                        FAcStockUOMID = Row("AcStockUOMID").ToString
                        ' Both descriptions start empty rather than Nothing.
                        FStockDescription1 = String.Empty
                        FStockDescription2 = String.Empty
                        ' A rate of 1 makes this UOM count one-for-one against its base. The base
                        ' unit is set to this same UOM further down.
                        FStockUOMRate = 1
                        ' The Double literal 0.0 converts to Decimal 0, so these fields start at
                        ' exact zero.
                        FStockCost = 0.0
                        ' Reference cost and the five price levels all start at exact Decimal
                        ' zero.
                        FStockReferenceCost = 0.0
                        FStockPrice1 = 0.0
                        FStockPrice2 = 0.0
                        FStockPrice3 = 0.0
                        FStockPrice4 = 0.0
                        FStockPrice5 = 0.0
                        FStockGovernmentTaxRate = 0.0

                        ' The costing method comes from the HQ settings row, not from the item
                        ' being imported.
                        FAcCostingMethodID = Row("AcCostingMethodID").ToString
                        ' Starts empty. No settings column feeds it.
                        FStockBarcode = String.Empty

                        ' The stock type is always "STOCK", whatever the settings row holds.
                        FAcStockTypeID = "STOCK"
                        ' The brand, category, group, color, size and three UD group IDs are
                        ' copied from the HQ settings row. An item with no category of its own
                        ' therefore lands in HQ's default one.
                        FAcStockBrandID = Row("AcStockBrandID").ToString
                        ' The category, group, color, size and UD group IDs each come from the
                        ' settings column with the same name.
                        FAcStockCategoryID = Row("AcStockCategoryID").ToString
                        FAcStockGroupID = Row("AcStockGroupID").ToString
                        FAcStockColorID = Row("AcStockColorID").ToString
                        FAcStockSizeID = Row("AcStockSizeID").ToString
                        FAcStockUDGroup1ID = Row("AcStockUDGroup1ID").ToString
                        FAcStockUDGroup2ID = Row("AcStockUDGroup2ID").ToString
                        FAcStockUDGroup3ID = Row("AcStockUDGroup3ID").ToString

                        ' Flag defaults: the item is active and POS scanning is on. Discount
                        ' blocking, open price, open quantity, weight item, auto BOM, serial
                        ' numbers and consign-in all start off.
                        FStockIsNotAllowDiscount = "N"
                        ' Active is the only stock-status flag in this run set to "Y".
                        FStockIsActive = "Y"
                        FStockIsOpenPrice = "N"
                        FStockIsOpenQuantity = "N"
                        FStockIsWeightItem = "N"
                        FStockNotes = String.Empty
                        FIsStockNotesAddToSales = "N"
                        FStockArticleNo = String.Empty
                        ' All price and quantity alert levels start at 0. Each matching IsEnable
                        ' flag below is "N", so none of these levels is switched on by default.
                        FPriceSellAlertLevelMinValue = 0.0
                        FPriceSellAlertLevelMaxValue = 0.0
                        FPricePurchaseAlertLevelMinValue = 0.0
                        FPricePurchaseAlertLevelMaxValue = 0.0
                        FQuantityAlertLevelOnSell = 0.0
                        FQuantityAlertLevelOnPurchase = 0.0
                        FQuantityMinimumLevel = 0.0
                        FQuantityMaximumLevel = 0.0
                        FQuantityReorderLevel = 0.0
                        FQuantityReoderDefaultValue = 0.0
                        FQuantityNormalLevel = 0.0
                        FIsEnablePriceSellAlertLevelMin = "N"
                        FIsEnablePriceSellAlertLevelMax = "N"
                        FIsEnablePricePurchaseAlertLevelMin = "N"
                        FIsEnablePricePurchaseAlertLevelMax = "N"
                        FIsEnableQuantityAlertLevelOnSell = "N"
                        FIsEnableQuantityAlertLevelOnPurchase = "N"
                        FStockIsAutoBOM = "N"
                        FStockIsSerialNumber = "N"
                        FStockIsConsignIn = "N"
                        FStockISBN = String.Empty
                        ' This must run after FAcStockUOMID is assigned above, or the base UOM
                        ' would copy Nothing. Every new item starts with its base UOM equal to its
                        ' own UOM.
                        FAcStockUOMIDBaseID = FAcStockUOMID

                        ' The supply and purchase tax codes take the standard-rate entries from HQ
                        ' settings. The SST codes further down come from separate columns.
                        FAcTaxIDSupply = Row("AcTaxIDSupplyStandardRate").ToString
                        FAcTaxIDPurchase = Row("AcTaxIDPurchaseStandardRate").ToString
                        ' Every price level starts as tax-exclusive. Price 1 uses the
                        ' StockISGSTInclusive field, and prices 2 to 5 have their own flags.
                        FStockISGSTInclusive = "N"
                        FStockPrice2IsGSTInclusive = "N"
                        FStockPrice3IsGSTInclusive = "N"
                        FStockPrice4IsGSTInclusive = "N"
                        FStockPrice5IsGSTInclusive = "N"
                        FIsEnableServiceCharge = "N"
                        ' GL posting starts empty rather than taken from settings.
                        FAcStockGLPostingID = String.Empty
                        FStockRootUOMCost = 0.0
                        ' The root UOM rate starts at 1, matching StockUOMRate, so the item's UOM
                        ' is also its root.
                        FStockRootUOMRate = 1
                        ' Commission by amount and by percent start at 0 for all five price
                        ' levels.
                        FCommissionByAmountStockPrice1 = 0.0
                        FCommissionByAmountStockPrice2 = 0.0
                        FCommissionByAmountStockPrice3 = 0.0
                        FCommissionByAmountStockPrice4 = 0.0
                        FCommissionByAmountStockPrice5 = 0.0
                        FCommissionByPercentStockPrice1 = 0.0
                        FCommissionByPercentStockPrice2 = 0.0
                        FCommissionByPercentStockPrice3 = 0.0
                        FCommissionByPercentStockPrice4 = 0.0
                        FCommissionByPercentStockPrice5 = 0.0
                        ' The markup and profit-margin percentages start at 0. Only the markup
                        ' option itself is read from settings.
                        FStockPriceMarkupByPercent = 0.0
                        FStockPrice1ProfitMarginPercent = 0.0
                        FStockPrice2ProfitMarginPercent = 0.0
                        FStockPrice3ProfitMarginPercent = 0.0
                        FStockPrice4ProfitMarginPercent = 0.0
                        FStockPrice5ProfitMarginPercent = 0.0
                        FStockPriceMarkupOption = Row("StockPriceMarkupOption").ToString
                        ' From here on, some assignments go through the properties rather than the
                        ' fields. They have the same effect, because the setters only store the
                        ' value.
                        StockDimensionHeight = 0.0
                        StockDimensionWidth = 0.0
                        StockDimensionLength = 0.0
                        StockWeight = 0.0
                        ' The dimension, weight and weighing-type UOMs come from HQ settings. The
                        ' measured values above them start at 0.
                        AcStockUOMIDDimension = Row("AcStockUOMIDDimension").ToString
                        AcStockUOMIDWeight = Row("AcStockUOMIDWeight").ToString
                        AcStockUOMIDWeighingType = Row("AcStockUOMIDWeighingType").ToString
                        StockExtraRemark1 = String.Empty
                        StockExtraRemark2 = String.Empty
                        StockExtraRemark3 = String.Empty
                        StockExtraRemark4 = String.Empty
                        ' The SST tax codes are read from their own settings columns and are
                        ' separate from the standard-rate codes above.
                        AcTaxIDSupplySST = Row("AcTaxIDSupplySST").ToString
                        AcTaxIDPurchaseSST = Row("AcTaxIDPurchaseSST").ToString
                        ' The tariff starts empty and is not read from settings.
                        AcTariffID = String.Empty
                        ' The purchase-notes flag and text mirror the sales-notes pair set
                        ' earlier: the flag starts at "N" and the text starts empty.
                        FIsStockNotesAddToPurchase = "N"
                        FStockNotesPurchase = String.Empty
                        ' The extra text, memo and group slots start empty, and the extra numbers
                        ' start at 0.
                        StockExtraText01 = String.Empty
                        ' These assignments go through the property setters. Each setter stores
                        ' the value in its backing field.
                        StockExtraText02 = String.Empty
                        StockExtraText03 = String.Empty
                        StockExtraText04 = String.Empty
                        StockExtraText05 = String.Empty
                        StockExtraText06 = String.Empty
                        StockExtraText07 = String.Empty
                        StockExtraText08 = String.Empty
                        StockExtraText09 = String.Empty
                        StockExtraText10 = String.Empty
                        StockExtraMemo01 = String.Empty
                        StockExtraMemo02 = String.Empty
                        StockExtraMemo03 = String.Empty
                        StockExtraMemo04 = String.Empty
                        StockExtraMemo05 = String.Empty
                        StockExtraMemo06 = String.Empty
                        StockExtraMemo07 = String.Empty
                        StockExtraMemo08 = String.Empty
                        StockExtraMemo09 = String.Empty
                        StockExtraMemo10 = String.Empty
                        StockExtraNumber01 = 0.0
                        StockExtraNumber02 = 0.0
                        StockExtraNumber03 = 0.0
                        StockExtraNumber04 = 0.0
                        StockExtraNumber05 = 0.0
                        StockExtraNumber06 = 0.0
                        StockExtraNumber07 = 0.0
                        StockExtraNumber08 = 0.0
                        StockExtraNumber09 = 0.0
                        StockExtraNumber10 = 0.0
                        ' The extra dates all start at #1/1/1899#, not at the Date type default of
                        ' #1/1/0001#. Code that tests for an unset date must compare against this
                        ' value.
                        StockExtraDate01 = #1/1/1899#
                        StockExtraDate02 = #1/1/1899#
                        StockExtraDate03 = #1/1/1899#
                        StockExtraDate04 = #1/1/1899#
                        StockExtraDate05 = #1/1/1899#
                        StockExtraDate06 = #1/1/1899#
                        StockExtraDate07 = #1/1/1899#
                        StockExtraDate08 = #1/1/1899#
                        StockExtraDate09 = #1/1/1899#
                        StockExtraDate10 = #1/1/1899#
                        ' All ten extra group IDs start empty.
                        AcStockExtraGroup01ID = String.Empty
                        AcStockExtraGroup02ID = String.Empty
                        AcStockExtraGroup03ID = String.Empty
                        AcStockExtraGroup04ID = String.Empty
                        AcStockExtraGroup05ID = String.Empty
                        AcStockExtraGroup06ID = String.Empty
                        AcStockExtraGroup07ID = String.Empty
                        AcStockExtraGroup08ID = String.Empty
                        AcStockExtraGroup09ID = String.Empty
                        AcStockExtraGroup10ID = String.Empty
                        ' POS scanning is the one flag here that defaults on.
                        IsEnablePosScan = "Y"
                        ' Starts at "N".
                        IsStockBindToSalesmanCustomer = "N"
                        ' These e-invoice classification and tax-type codes are fixed literals,
                        ' not read from the settings row. Changing the default means editing them
                        ' here.
                        AcEInvoiceItemClassificationID = "022"
                        ' The tax type is a fixed literal, set the same way as the classification
                        ' on the previous line.
                        AcEInvoiceItemTaxTypeID = "06"
                        ' The origin country starts empty, and forced e-invoicing starts off.
                        AcEInvoiceItemOriginCountryID = String.Empty
                        ' Starts at "N". The origin country on the previous line starts empty.
                        IsStockForceEInvoice = "N"
                        ' Marks records created by this task with a fixed user ID rather than a
                        ' signed-in user.
                        FAcUserID = "PROCESS MANAGER"


                    End If
                Catch ex As Exception
                    ' A bare Throw rethrows the same exception with its original stack trace. The
                    ' ex variable is not used.
                    Throw
                End Try
            End Using
        End With

    End Sub
End Class
