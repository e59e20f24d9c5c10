' Holds one line item's data as a plain mutable record: identifiers, quantities and prices, GST
' and local-currency variants, matching references, audit fields and per-line approval fields.
' Each public property reads and writes exactly one private field, with no validation, conversion
' or recalculation. Every total, GST split and local amount must therefore be computed and
' assigned by the calling code. The constructor is the only place that sets values on its own:
' numbers get zero, ItemNo, ItemDisplaySeq and ItemCurrencyRate get one, two flags get "N", some
' strings get empty text, and the rest stay Nothing. A Request-prefixed group of amounts sits
' beside the Item-prefixed group, and nothing in the class copies or compares between them.
Namespace EldeNix.DynaMod.Models
''' <summary>
''' No Equals or GetHashCode override is declared here, so two instances holding identical values
''' still compare as different objects, and lookups in lists or dictionaries match by reference.
''' </summary>
Public Class AcApprovalSupPurchaseOrderD

    ''' <summary>
    ''' Both identifiers are free-form strings; the class checks no format, length or uniqueness,
    ''' and the constructor leaves them Nothing until a caller assigns them.
    ''' </summary>
    Private _AcApprovalSupPurchaseOrderDID As String
    Private _AcApprovalSupPurchaseOrderMID As String
    ''' <summary>
    ''' ItemNo and ItemDisplaySeq are independent integers that both start at 1; nothing here keeps
    ''' them equal to each other or unique across the lines of one record.
    ''' </summary>
    Private _ItemNo As Integer
    Private _ItemDisplaySeq As Integer
    Private _AcCompanyID As String
    Private _AcStockID As String
    Private _AcStockUOMID As String
    ''' <summary>
    ''' Amounts use Decimal, so sums and products stay exact in base ten, and the class applies no
    ''' rounding of its own; any rounding happens wherever the values are computed.
    ''' </summary>
    Private _ItemUnitPrice As Decimal
    Private _ItemQuantity As Decimal
    Private _ItemGrossTotal As Decimal
    Private _ItemDiscountTotal As Decimal
    ''' <summary>
    ''' Unlike most text fields in this block, the discount type is not set by the constructor and
    ''' stays Nothing until assigned.
    ''' </summary>
    Private _ItemDiscountType As String
    Private _ItemDiscountAmount As Decimal
    ''' <summary>
    ''' The tax input is kept as text alongside the numeric tax amount; the constructor starts it as
    ''' an empty string rather than Nothing.
    ''' </summary>
    Private _ItemTaxInput As String
    Private _ItemTaxAmount As Decimal
    Private _ItemTotalPrice As Decimal
    ''' <summary>
    ''' The currency rate starts at 1. Apart from ItemNo and ItemDisplaySeq, it is the only numeric
    ''' field given a non-zero default, and no Request-prefixed counterpart exists.
    ''' </summary>
    Private _ItemCurrencyRate As Decimal
    ''' <summary>
    ''' The Local-prefixed amounts are stored separately from the plain ones; no code here derives
    ''' them from ItemCurrencyRate, so the two sets stay consistent only when the caller sets them
    ''' together.
    ''' </summary>
    Private _ItemLocalGrossTotal As Decimal
    Private _ItemLocalDiscountAmount As Decimal
    Private _ItemLocalTaxAmount As Decimal
    Private _ItemLocalTotalPrice As Decimal
    ''' <summary>
    ''' The three remark fields are untouched by the constructor, so they read as Nothing until set.
    ''' </summary>
    Private _ItemRemark1 As String
    Private _ItemRemark2 As String
    Private _ItemRemark3 As String
    ''' <summary>
    ''' The match fields are all strings. The constructor sets only MatchItemNo; MatchIsActive,
    ''' MatchType and MatchDocumentNo start as Nothing.
    ''' </summary>
    Private _MatchIsActive As String
    Private _MatchType As String
    Private _MatchDocumentNo As String
    Private _MatchItemNo As String
    ''' <summary>
    ''' The audit fields start empty: the two user names are Nothing and the two dates have no
    ''' value. No property fills them in automatically on create or edit.
    ''' </summary>
    Private _CreateBy As String
    Private _CreateDate As Nullable(Of DateTime)
    Private _EditBy As String
    Private _EditDate As Nullable(Of DateTime)
    ''' <summary>
    ''' Stamp is plain text that the constructor leaves as Nothing; no property here changes it when
    ''' other fields are edited.
    ''' </summary>
    Private _Stamp As String
    ''' <summary>
    ''' AcTaxID starts as an empty string, not Nothing, so an Is Nothing test on a fresh instance is
    ''' False while String.IsNullOrEmpty is True.
    ''' </summary>
    Private _AcTaxID As String
    ''' <summary>
    ''' ItemIsGSTInclusive gets no default in the constructor and reads as Nothing, while
    ''' RequestItemIsGSTInclusive starts as "N"; code comparing the two flags on a fresh instance
    ''' sees different values.
    ''' </summary>
    Private _ItemIsGSTInclusive As String
    ''' <summary>
    ''' The capital-goods flag is text; the constructor gives it "N".
    ''' </summary>
    Private _ItemIsCapitalGoods As String
    ''' <summary>
    ''' The GST percent is a bare Decimal with no range check, and the class implies no scale; both
    ''' the value and its meaning come from the caller.
    ''' </summary>
    Private _ItemGSTPercent As Decimal
    ''' <summary>
    ''' The entered unit price and the with-GST and without-GST prices are three separate fields;
    ''' writing one does not update the others.
    ''' </summary>
    Private _ItemUnitPriceInput As Decimal
    Private _ItemUnitPriceWithGST As Decimal
    Private _ItemUnitPriceWithoutGST As Decimal
    Private _ItemGrossTotalWithGST As Decimal
    Private _ItemGrossTotalWithoutGST As Decimal
    Private _ItemDiscountAmountWithGST As Decimal
    Private _ItemDiscountAmountWithoutGST As Decimal
    Private _ItemTotalPriceWithGST As Decimal
    Private _ItemTotalPriceWithoutGST As Decimal
    ''' <summary>
    ''' ItemGSTAmount is held apart from ItemTaxAmount; the class neither adds them together nor
    ''' keeps them equal.
    ''' </summary>
    Private _ItemGSTAmount As Decimal
    Private _ItemLocalGSTAmount As Decimal
    Private _ItemLocalGrossTotalWithGST As Decimal
    Private _ItemLocalGrossTotalWithoutGST As Decimal
    Private _ItemLocalDiscountAmountWithGST As Decimal
    Private _ItemLocalDiscountAmountWithoutGST As Decimal
    Private _ItemLocalTotalPriceWithGST As Decimal
    Private _ItemLocalTotalPriceWithoutGST As Decimal
    ''' <summary>
    ''' AccountNoGST starts as an empty string, while AccountNoItem stays Nothing.
    ''' </summary>
    Private _AccountNoItem As String
    Private _AccountNoGST As String
    Private _StockBarcode As String
    Private _SupplierSKU As String
    ''' <summary>
    ''' Job and department descriptions are stored beside their IDs, and nothing here ties a
    ''' description to its ID, so changing one leaves the other as it was.
    ''' </summary>
    Private _AcLocationID As String
    Private _AcAccountJobID As String
    Private _AcAccountDepartmentID As String
    Private _AcAccountJobDesc As String
    Private _AcAccountDepartmentDesc As String
    ''' <summary>
    ''' AcTariffID and TaxType both start as empty strings.
    ''' </summary>
    Private _AcTariffID As String
    Private _TaxType As String
    ''' <summary>
    ''' This Request-prefixed block mirrors most of the Item-prefixed amounts but has no
    ''' discount-total, currency-rate or capital-goods field. Its values are independent of the
    ''' Item-prefixed ones.
    ''' </summary>
    Private _RequestItemUnitPrice As Decimal
    Private _RequestItemQuantity As Decimal
    Private _RequestItemGrossTotal As Decimal
    Private _RequestItemDiscountType As String
    Private _RequestItemDiscountAmount As Decimal
    Private _RequestItemTaxInput As String
    Private _RequestItemTaxAmount As Decimal
    Private _RequestItemTotalPrice As Decimal
    Private _RequestItemLocalGrossTotal As Decimal
    Private _RequestItemLocalDiscountAmount As Decimal
    Private _RequestItemLocalTaxAmount As Decimal
    Private _RequestItemLocalTotalPrice As Decimal
    Private _RequestItemIsGSTInclusive As String
    Private _RequestItemGSTPercent As Decimal
    Private _RequestItemUnitPriceInput As Decimal
    Private _RequestItemUnitPriceWithGST As Decimal
    Private _RequestItemUnitPriceWithoutGST As Decimal
    Private _RequestItemGrossTotalWithGST As Decimal
    Private _RequestItemGrossTotalWithoutGST As Decimal
    Private _RequestItemDiscountAmountWithGST As Decimal
    Private _RequestItemDiscountAmountWithoutGST As Decimal
    Private _RequestItemTotalPriceWithGST As Decimal
    Private _RequestItemTotalPriceWithoutGST As Decimal
    Private _RequestItemGSTAmount As Decimal
    Private _RequestItemLocalGSTAmount As Decimal
    Private _RequestItemLocalGrossTotalWithGST As Decimal
    Private _RequestItemLocalGrossTotalWithoutGST As Decimal
    Private _RequestItemLocalDiscountAmountWithGST As Decimal
    Private _RequestItemLocalDiscountAmountWithoutGST As Decimal
    Private _RequestItemLocalTotalPriceWithGST As Decimal
    Private _RequestItemLocalTotalPriceWithoutGST As Decimal
    ''' <summary>
    ''' The per-line approval fields: status and performer start as Nothing, the date has no value,
    ''' and only the remark is given an empty string.
    ''' </summary>
    Private _ItemApprovalStatus As String
    Private _ItemApprovalPerformedBy As String
    Private _ItemApprovalPerformedDate As Nullable(Of DateTime)
    Private _ItemApprovalRemark As String

    ''' <summary>
    ''' The explicit zero assignments match the default value Decimal fields already have, so
    ''' removing them changes nothing. The settings that do matter are the ones, the "N" flags and
    ''' the empty strings.
    ''' </summary>
    Public Sub New()
        ' ItemNo and ItemDisplaySeq start at 1 instead of the Integer default of 0.
        _ItemNo = 1
        _ItemDisplaySeq = 1
        _ItemUnitPrice = 0
        _ItemQuantity = 0
        _ItemGrossTotal = 0
        _ItemDiscountTotal = 0
        _ItemDiscountAmount = 0
        _ItemTaxInput = String.Empty
        _ItemTaxAmount = 0
        _ItemTotalPrice = 0
        ' A rate of 1 is set here; every other amount in the class starts at 0.
        _ItemCurrencyRate = 1
        _ItemLocalGrossTotal = 0
        _ItemLocalDiscountAmount = 0
        _ItemLocalTaxAmount = 0
        _ItemLocalTotalPrice = 0
        ' MatchItemNo is a String, so the integer 0 is converted on assignment and the field
        ' starts as the text "0", not Nothing or an empty string.
        _MatchItemNo = 0
        _AcTaxID = String.Empty
        ' Only ItemIsCapitalGoods and RequestItemIsGSTInclusive receive "N" here; the other
        ' Y/N-style text fields stay Nothing.
        _ItemIsCapitalGoods = "N"
        _ItemGSTPercent = 0
        _ItemUnitPriceInput = 0
        _ItemUnitPriceWithGST = 0
        _ItemUnitPriceWithoutGST = 0
        _ItemGrossTotalWithGST = 0
        _ItemGrossTotalWithoutGST = 0
        _ItemDiscountAmountWithGST = 0
        _ItemDiscountAmountWithoutGST = 0
        _ItemTotalPriceWithGST = 0
        _ItemTotalPriceWithoutGST = 0
        _ItemGSTAmount = 0
        _ItemLocalGSTAmount = 0
        _ItemLocalGrossTotalWithGST = 0
        _ItemLocalGrossTotalWithoutGST = 0
        _ItemLocalDiscountAmountWithGST = 0
        _ItemLocalDiscountAmountWithoutGST = 0
        _ItemLocalTotalPriceWithGST = 0
        _ItemLocalTotalPriceWithoutGST = 0
        ' Only AccountNoGST is set; AccountNoItem keeps its default of Nothing.
        _AccountNoGST = String.Empty
        _AcTariffID = String.Empty
        _TaxType = String.Empty
        _RequestItemUnitPrice = 0
        _RequestItemQuantity = 0
        _RequestItemGrossTotal = 0
        _RequestItemDiscountAmount = 0
        _RequestItemTaxAmount = 0
        _RequestItemTotalPrice = 0
        _RequestItemLocalGrossTotal = 0
        _RequestItemLocalDiscountAmount = 0
        _RequestItemLocalTaxAmount = 0
        _RequestItemLocalTotalPrice = 0
        ' RequestItemIsGSTInclusive starts as "N"; its Item-prefixed counterpart is not set
        ' anywhere in this constructor.
        _RequestItemIsGSTInclusive = "N"
        _RequestItemGSTPercent = 0
        _RequestItemUnitPriceInput = 0
        _RequestItemUnitPriceWithGST = 0
        _RequestItemUnitPriceWithoutGST = 0
        _RequestItemGrossTotalWithGST = 0
        _RequestItemGrossTotalWithoutGST = 0
        _RequestItemDiscountAmountWithGST = 0
        _RequestItemDiscountAmountWithoutGST = 0
        _RequestItemTotalPriceWithGST = 0
        _RequestItemTotalPriceWithoutGST = 0
        _RequestItemGSTAmount = 0
        _RequestItemLocalGSTAmount = 0
        _RequestItemLocalGrossTotalWithGST = 0
        _RequestItemLocalGrossTotalWithoutGST = 0
        _RequestItemLocalDiscountAmountWithGST = 0
        _RequestItemLocalDiscountAmountWithoutGST = 0
        _RequestItemLocalTotalPriceWithGST = 0
        _RequestItemLocalTotalPriceWithoutGST = 0
        ' The approval remark is the only approval field given a value, an empty string.
        _ItemApprovalRemark = String.Empty
    End Sub

    ''' <summary>
    ''' This property and every one after it is a direct pass-through: Get returns the private field
    ''' and Set stores the value as given, including Nothing, negatives and zero.
    ''' </summary>
    Public Property AcApprovalSupPurchaseOrderDID As String
        Get
            Return _AcApprovalSupPurchaseOrderDID
        End Get
        Set(value As String)
            _AcApprovalSupPurchaseOrderDID = value
        End Set
    End Property

    Public Property AcApprovalSupPurchaseOrderMID As String
        Get
            Return _AcApprovalSupPurchaseOrderMID
        End Get
        Set(value As String)
            _AcApprovalSupPurchaseOrderMID = value
        End Set
    End Property

    Public Property ItemNo As Integer
        Get
            Return _ItemNo
        End Get
        Set(value As Integer)
            _ItemNo = value
        End Set
    End Property

    Public Property ItemDisplaySeq As Integer
        Get
            Return _ItemDisplaySeq
        End Get
        Set(value As Integer)
            _ItemDisplaySeq = value
        End Set
    End Property

    Public Property AcCompanyID As String
        Get
            Return _AcCompanyID
        End Get
        Set(value As String)
            _AcCompanyID = value
        End Set
    End Property

    Public Property AcStockID As String
        Get
            Return _AcStockID
        End Get
        Set(value As String)
            _AcStockID = value
        End Set
    End Property

    Public Property AcStockUOMID As String
        Get
            Return _AcStockUOMID
        End Get
        Set(value As String)
            _AcStockUOMID = value
        End Set
    End Property

    Public Property ItemUnitPrice As Decimal
        Get
            Return _ItemUnitPrice
        End Get
        Set(value As Decimal)
            _ItemUnitPrice = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the quantity triggers nothing else. For example, with ItemUnitPrice 10, changing
    ''' ItemQuantity from 0 to 5 leaves ItemGrossTotal at 0 until the caller assigns 50 to it.
    ''' </summary>
    Public Property ItemQuantity As Decimal
        Get
            Return _ItemQuantity
        End Get
        Set(value As Decimal)
            _ItemQuantity = value
        End Set
    End Property

    ''' <summary>
    ''' The gross total is stored, not computed, so it can disagree with ItemUnitPrice times
    ''' ItemQuantity if either is changed afterwards.
    ''' </summary>
    Public Property ItemGrossTotal As Decimal
        Get
            Return _ItemGrossTotal
        End Get
        Set(value As Decimal)
            _ItemGrossTotal = value
        End Set
    End Property

    ''' <summary>
    ''' ItemDiscountTotal and ItemDiscountAmount are two separate stored values with no link between
    ''' them; only the latter has a Request-prefixed counterpart.
    ''' </summary>
    Public Property ItemDiscountTotal As Decimal
        Get
            Return _ItemDiscountTotal
        End Get
        Set(value As Decimal)
            _ItemDiscountTotal = value
        End Set
    End Property

    Public Property ItemDiscountType As String
        Get
            Return _ItemDiscountType
        End Get
        Set(value As String)
            _ItemDiscountType = value
        End Set
    End Property

    Public Property ItemDiscountAmount As Decimal
        Get
            Return _ItemDiscountAmount
        End Get
        Set(value As Decimal)
            _ItemDiscountAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The tax input is text and is kept apart from ItemTaxAmount; nothing here parses it.
    ''' </summary>
    Public Property ItemTaxInput As String
        Get
            Return _ItemTaxInput
        End Get
        Set(value As String)
            _ItemTaxInput = value
        End Set
    End Property

    Public Property ItemTaxAmount As Decimal
        Get
            Return _ItemTaxAmount
        End Get
        Set(value As Decimal)
            _ItemTaxAmount = value
        End Set
    End Property

    Public Property ItemTotalPrice As Decimal
        Get
            Return _ItemTotalPrice
        End Get
        Set(value As Decimal)
            _ItemTotalPrice = value
        End Set
    End Property

    ''' <summary>
    ''' No zero or negative check is made, so a caller that divides by this rate must guard against
    ''' 0 itself.
    ''' </summary>
    Public Property ItemCurrencyRate As Decimal
        Get
            Return _ItemCurrencyRate
        End Get
        Set(value As Decimal)
            _ItemCurrencyRate = value
        End Set
    End Property

    Public Property ItemLocalGrossTotal As Decimal
        Get
            Return _ItemLocalGrossTotal
        End Get
        Set(value As Decimal)
            _ItemLocalGrossTotal = value
        End Set
    End Property

    Public Property ItemLocalDiscountAmount As Decimal
        Get
            Return _ItemLocalDiscountAmount
        End Get
        Set(value As Decimal)
            _ItemLocalDiscountAmount = value
        End Set
    End Property

    Public Property ItemLocalTaxAmount As Decimal
        Get
            Return _ItemLocalTaxAmount
        End Get
        Set(value As Decimal)
            _ItemLocalTaxAmount = value
        End Set
    End Property

    Public Property ItemLocalTotalPrice As Decimal
        Get
            Return _ItemLocalTotalPrice
        End Get
        Set(value As Decimal)
            _ItemLocalTotalPrice = value
        End Set
    End Property

    Public Property ItemRemark1 As String
        Get
            Return _ItemRemark1
        End Get
        Set(value As String)
            _ItemRemark1 = value
        End Set
    End Property

    Public Property ItemRemark2 As String
        Get
            Return _ItemRemark2
        End Get
        Set(value As String)
            _ItemRemark2 = value
        End Set
    End Property

    Public Property ItemRemark3 As String
        Get
            Return _ItemRemark3
        End Get
        Set(value As String)
            _ItemRemark3 = value
        End Set
    End Property

    Public Property MatchIsActive As String
        Get
            Return _MatchIsActive
        End Get
        Set(value As String)
            _MatchIsActive = value
        End Set
    End Property

    Public Property MatchType As String
        Get
            Return _MatchType
        End Get
        Set(value As String)
            _MatchType = value
        End Set
    End Property

    Public Property MatchDocumentNo As String
        Get
            Return _MatchDocumentNo
        End Get
        Set(value As String)
            _MatchDocumentNo = value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept as text even though the constructor seeds it from the number 0, so callers
    ''' comparing it with an integer rely on VB's implicit conversion.
    ''' </summary>
    Public Property MatchItemNo As String
        Get
            Return _MatchItemNo
        End Get
        Set(value As String)
            _MatchItemNo = value
        End Set
    End Property

    Public Property CreateBy As String
        Get
            Return _CreateBy
        End Get
        Set(value As String)
            _CreateBy = value
        End Set
    End Property

    ''' <summary>
    ''' CreateDate is Nullable(Of DateTime); read it through HasValue or GetValueOrDefault, because
    ''' Value throws when no date has been assigned.
    ''' </summary>
    Public Property CreateDate As Nullable(Of DateTime)
        Get
            Return _CreateDate
        End Get
        Set(value As Nullable(Of DateTime))
            _CreateDate = value
        End Set
    End Property

    Public Property EditBy As String
        Get
            Return _EditBy
        End Get
        Set(value As String)
            _EditBy = value
        End Set
    End Property

    Public Property EditDate As Nullable(Of DateTime)
        Get
            Return _EditDate
        End Get
        Set(value As Nullable(Of DateTime))
            _EditDate = value
        End Set
    End Property

    ''' <summary>
    ''' The stamp is stored and returned exactly as given; no property here compares or refreshes
    ''' it.
    ''' </summary>
    Public Property Stamp As String
        Get
            Return _Stamp
        End Get
        Set(value As String)
            _Stamp = value
        End Set
    End Property

    Public Property AcTaxID As String
        Get
            Return _AcTaxID
        End Get
        Set(value As String)
            _AcTaxID = value
        End Set
    End Property

    ''' <summary>
    ''' On a fresh instance this returns Nothing, so callers testing for "Y" or "N" should handle
    ''' that case too.
    ''' </summary>
    Public Property ItemIsGSTInclusive As String
        Get
            Return _ItemIsGSTInclusive
        End Get
        Set(value As String)
            _ItemIsGSTInclusive = value
        End Set
    End Property

    Public Property ItemIsCapitalGoods As String
        Get
            Return _ItemIsCapitalGoods
        End Get
        Set(value As String)
            _ItemIsCapitalGoods = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. A value of 0 is also the constructor default, so a zero here cannot tell an
    ''' unset rate apart from a deliberate zero rate.
    ''' </summary>
    Public Property ItemGSTPercent As Decimal
        Get
            Return _ItemGSTPercent
        End Get
        Set(value As Decimal)
            _ItemGSTPercent = value
        End Set
    End Property

    ''' <summary>
    ''' The entered unit price is independent of ItemUnitPrice and of the with-GST and without-GST
    ''' prices; assigning one leaves the others unchanged.
    ''' </summary>
    Public Property ItemUnitPriceInput As Decimal
        Get
            Return _ItemUnitPriceInput
        End Get
        Set(value As Decimal)
            _ItemUnitPriceInput = value
        End Set
    End Property

    Public Property ItemUnitPriceWithGST As Decimal
        Get
            Return _ItemUnitPriceWithGST
        End Get
        Set(value As Decimal)
            _ItemUnitPriceWithGST = value
        End Set
    End Property

    Public Property ItemUnitPriceWithoutGST As Decimal
        Get
            Return _ItemUnitPriceWithoutGST
        End Get
        Set(value As Decimal)
            _ItemUnitPriceWithoutGST = value
        End Set
    End Property

    Public Property ItemGrossTotalWithGST As Decimal
        Get
            Return _ItemGrossTotalWithGST
        End Get
        Set(value As Decimal)
            _ItemGrossTotalWithGST = value
        End Set
    End Property

    Public Property ItemGrossTotalWithoutGST As Decimal
        Get
            Return _ItemGrossTotalWithoutGST
        End Get
        Set(value As Decimal)
            _ItemGrossTotalWithoutGST = value
        End Set
    End Property

    Public Property ItemDiscountAmountWithGST As Decimal
        Get
            Return _ItemDiscountAmountWithGST
        End Get
        Set(value As Decimal)
            _ItemDiscountAmountWithGST = value
        End Set
    End Property

    Public Property ItemDiscountAmountWithoutGST As Decimal
        Get
            Return _ItemDiscountAmountWithoutGST
        End Get
        Set(value As Decimal)
            _ItemDiscountAmountWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' The with-GST and without-GST totals are not derived from each other or from ItemGSTAmount;
    ''' keeping them consistent is up to the code that fills them.
    ''' </summary>
    Public Property ItemTotalPriceWithGST As Decimal
        Get
            Return _ItemTotalPriceWithGST
        End Get
        Set(value As Decimal)
            _ItemTotalPriceWithGST = value
        End Set
    End Property

    Public Property ItemTotalPriceWithoutGST As Decimal
        Get
            Return _ItemTotalPriceWithoutGST
        End Get
        Set(value As Decimal)
            _ItemTotalPriceWithoutGST = value
        End Set
    End Property

    Public Property ItemGSTAmount As Decimal
        Get
            Return _ItemGSTAmount
        End Get
        Set(value As Decimal)
            _ItemGSTAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The local GST amount is a separate stored value and does not follow ItemGSTAmount or
    ''' ItemCurrencyRate.
    ''' </summary>
    Public Property ItemLocalGSTAmount As Decimal
        Get
            Return _ItemLocalGSTAmount
        End Get
        Set(value As Decimal)
            _ItemLocalGSTAmount = value
        End Set
    End Property

    Public Property ItemLocalGrossTotalWithGST As Decimal
        Get
            Return _ItemLocalGrossTotalWithGST
        End Get
        Set(value As Decimal)
            _ItemLocalGrossTotalWithGST = value
        End Set
    End Property

    Public Property ItemLocalGrossTotalWithoutGST As Decimal
        Get
            Return _ItemLocalGrossTotalWithoutGST
        End Get
        Set(value As Decimal)
            _ItemLocalGrossTotalWithoutGST = value
        End Set
    End Property

    Public Property ItemLocalDiscountAmountWithGST As Decimal
        Get
            Return _ItemLocalDiscountAmountWithGST
        End Get
        Set(value As Decimal)
            _ItemLocalDiscountAmountWithGST = value
        End Set
    End Property

    Public Property ItemLocalDiscountAmountWithoutGST As Decimal
        Get
            Return _ItemLocalDiscountAmountWithoutGST
        End Get
        Set(value As Decimal)
            _ItemLocalDiscountAmountWithoutGST = value
        End Set
    End Property

    Public Property ItemLocalTotalPriceWithGST As Decimal
        Get
            Return _ItemLocalTotalPriceWithGST
        End Get
        Set(value As Decimal)
            _ItemLocalTotalPriceWithGST = value
        End Set
    End Property

    Public Property ItemLocalTotalPriceWithoutGST As Decimal
        Get
            Return _ItemLocalTotalPriceWithoutGST
        End Get
        Set(value As Decimal)
            _ItemLocalTotalPriceWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing on a fresh instance, while AccountNoGST returns an empty string.
    ''' </summary>
    Public Property AccountNoItem As String
        Get
            Return _AccountNoItem
        End Get
        Set(value As String)
            _AccountNoItem = value
        End Set
    End Property

    Public Property AccountNoGST As String
        Get
            Return _AccountNoGST
        End Get
        Set(value As String)
            _AccountNoGST = value
        End Set
    End Property

    Public Property StockBarcode As String
        Get
            Return _StockBarcode
        End Get
        Set(value As String)
            _StockBarcode = value
        End Set
    End Property

    Public Property SupplierSKU As String
        Get
            Return _SupplierSKU
        End Get
        Set(value As String)
            _SupplierSKU = value
        End Set
    End Property

    ''' <summary>
    ''' The location, job and department IDs are all left Nothing by the constructor.
    ''' </summary>
    Public Property AcLocationID As String
        Get
            Return _AcLocationID
        End Get
        Set(value As String)
            _AcLocationID = value
        End Set
    End Property

    Public Property AcAccountJobID As String
        Get
            Return _AcAccountJobID
        End Get
        Set(value As String)
            _AcAccountJobID = value
        End Set
    End Property

    Public Property AcAccountDepartmentID As String
        Get
            Return _AcAccountDepartmentID
        End Get
        Set(value As String)
            _AcAccountDepartmentID = value
        End Set
    End Property

    Public Property AcAccountJobDesc As String
        Get
            Return _AcAccountJobDesc
        End Get
        Set(value As String)
            _AcAccountJobDesc = value
        End Set
    End Property

    Public Property AcAccountDepartmentDesc As String
        Get
            Return _AcAccountDepartmentDesc
        End Get
        Set(value As String)
            _AcAccountDepartmentDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string; no lookup or validation against tariff records happens here.
    ''' </summary>
    Public Property AcTariffID As String
        Get
            Return _AcTariffID
        End Get
        Set(value As String)
            _AcTariffID = value
        End Set
    End Property

    Public Property TaxType As String
        Get
            Return _TaxType
        End Get
        Set(value As String)
            _TaxType = value
        End Set
    End Property

    ''' <summary>
    ''' The Request-prefixed properties are as plain as the Item-prefixed ones; setting
    ''' RequestItemUnitPrice changes neither ItemUnitPrice nor any Request total.
    ''' </summary>
    Public Property RequestItemUnitPrice As Decimal
        Get
            Return _RequestItemUnitPrice
        End Get
        Set(value As Decimal)
            _RequestItemUnitPrice = value
        End Set
    End Property

    Public Property RequestItemQuantity As Decimal
        Get
            Return _RequestItemQuantity
        End Get
        Set(value As Decimal)
            _RequestItemQuantity = value
        End Set
    End Property

    Public Property RequestItemGrossTotal As Decimal
        Get
            Return _RequestItemGrossTotal
        End Get
        Set(value As Decimal)
            _RequestItemGrossTotal = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing, like ItemDiscountType.
    ''' </summary>
    Public Property RequestItemDiscountType As String
        Get
            Return _RequestItemDiscountType
        End Get
        Set(value As String)
            _RequestItemDiscountType = value
        End Set
    End Property

    Public Property RequestItemDiscountAmount As Decimal
        Get
            Return _RequestItemDiscountAmount
        End Get
        Set(value As Decimal)
            _RequestItemDiscountAmount = value
        End Set
    End Property

    Public Property RequestItemTaxInput As String
        Get
            Return _RequestItemTaxInput
        End Get
        Set(value As String)
            _RequestItemTaxInput = value
        End Set
    End Property

    Public Property RequestItemTaxAmount As Decimal
        Get
            Return _RequestItemTaxAmount
        End Get
        Set(value As Decimal)
            _RequestItemTaxAmount = value
        End Set
    End Property

    Public Property RequestItemTotalPrice As Decimal
        Get
            Return _RequestItemTotalPrice
        End Get
        Set(value As Decimal)
            _RequestItemTotalPrice = value
        End Set
    End Property

    Public Property RequestItemLocalGrossTotal As Decimal
        Get
            Return _RequestItemLocalGrossTotal
        End Get
        Set(value As Decimal)
            _RequestItemLocalGrossTotal = value
        End Set
    End Property

    Public Property RequestItemLocalDiscountAmount As Decimal
        Get
            Return _RequestItemLocalDiscountAmount
        End Get
        Set(value As Decimal)
            _RequestItemLocalDiscountAmount = value
        End Set
    End Property

    Public Property RequestItemLocalTaxAmount As Decimal
        Get
            Return _RequestItemLocalTaxAmount
        End Get
        Set(value As Decimal)
            _RequestItemLocalTaxAmount = value
        End Set
    End Property

    Public Property RequestItemLocalTotalPrice As Decimal
        Get
            Return _RequestItemLocalTotalPrice
        End Get
        Set(value As Decimal)
            _RequestItemLocalTotalPrice = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "N" from the constructor, unlike ItemIsGSTInclusive.
    ''' </summary>
    Public Property RequestItemIsGSTInclusive As String
        Get
            Return _RequestItemIsGSTInclusive
        End Get
        Set(value As String)
            _RequestItemIsGSTInclusive = value
        End Set
    End Property

    Public Property RequestItemGSTPercent As Decimal
        Get
            Return _RequestItemGSTPercent
        End Get
        Set(value As Decimal)
            _RequestItemGSTPercent = value
        End Set
    End Property

    Public Property RequestItemUnitPriceInput As Decimal
        Get
            Return _RequestItemUnitPriceInput
        End Get
        Set(value As Decimal)
            _RequestItemUnitPriceInput = value
        End Set
    End Property

    Public Property RequestItemUnitPriceWithGST As Decimal
        Get
            Return _RequestItemUnitPriceWithGST
        End Get
        Set(value As Decimal)
            _RequestItemUnitPriceWithGST = value
        End Set
    End Property

    Public Property RequestItemUnitPriceWithoutGST As Decimal
        Get
            Return _RequestItemUnitPriceWithoutGST
        End Get
        Set(value As Decimal)
            _RequestItemUnitPriceWithoutGST = value
        End Set
    End Property

    Public Property RequestItemGrossTotalWithGST As Decimal
        Get
            Return _RequestItemGrossTotalWithGST
        End Get
        Set(value As Decimal)
            _RequestItemGrossTotalWithGST = value
        End Set
    End Property

    Public Property RequestItemGrossTotalWithoutGST As Decimal
        Get
            Return _RequestItemGrossTotalWithoutGST
        End Get
        Set(value As Decimal)
            _RequestItemGrossTotalWithoutGST = value
        End Set
    End Property

    Public Property RequestItemDiscountAmountWithGST As Decimal
        Get
            Return _RequestItemDiscountAmountWithGST
        End Get
        Set(value As Decimal)
            _RequestItemDiscountAmountWithGST = value
        End Set
    End Property

    Public Property RequestItemDiscountAmountWithoutGST As Decimal
        Get
            Return _RequestItemDiscountAmountWithoutGST
        End Get
        Set(value As Decimal)
            _RequestItemDiscountAmountWithoutGST = value
        End Set
    End Property

    Public Property RequestItemTotalPriceWithGST As Decimal
        Get
            Return _RequestItemTotalPriceWithGST
        End Get
        Set(value As Decimal)
            _RequestItemTotalPriceWithGST = value
        End Set
    End Property

    Public Property RequestItemTotalPriceWithoutGST As Decimal
        Get
            Return _RequestItemTotalPriceWithoutGST
        End Get
        Set(value As Decimal)
            _RequestItemTotalPriceWithoutGST = value
        End Set
    End Property

    Public Property RequestItemGSTAmount As Decimal
        Get
            Return _RequestItemGSTAmount
        End Get
        Set(value As Decimal)
            _RequestItemGSTAmount = value
        End Set
    End Property

    Public Property RequestItemLocalGSTAmount As Decimal
        Get
            Return _RequestItemLocalGSTAmount
        End Get
        Set(value As Decimal)
            _RequestItemLocalGSTAmount = value
        End Set
    End Property

    Public Property RequestItemLocalGrossTotalWithGST As Decimal
        Get
            Return _RequestItemLocalGrossTotalWithGST
        End Get
        Set(value As Decimal)
            _RequestItemLocalGrossTotalWithGST = value
        End Set
    End Property

    Public Property RequestItemLocalGrossTotalWithoutGST As Decimal
        Get
            Return _RequestItemLocalGrossTotalWithoutGST
        End Get
        Set(value As Decimal)
            _RequestItemLocalGrossTotalWithoutGST = value
        End Set
    End Property

    Public Property RequestItemLocalDiscountAmountWithGST As Decimal
        Get
            Return _RequestItemLocalDiscountAmountWithGST
        End Get
        Set(value As Decimal)
            _RequestItemLocalDiscountAmountWithGST = value
        End Set
    End Property

    Public Property RequestItemLocalDiscountAmountWithoutGST As Decimal
        Get
            Return _RequestItemLocalDiscountAmountWithoutGST
        End Get
        Set(value As Decimal)
            _RequestItemLocalDiscountAmountWithoutGST = value
        End Set
    End Property

    Public Property RequestItemLocalTotalPriceWithGST As Decimal
        Get
            Return _RequestItemLocalTotalPriceWithGST
        End Get
        Set(value As Decimal)
            _RequestItemLocalTotalPriceWithGST = value
        End Set
    End Property

    Public Property RequestItemLocalTotalPriceWithoutGST As Decimal
        Get
            Return _RequestItemLocalTotalPriceWithoutGST
        End Get
        Set(value As Decimal)
            _RequestItemLocalTotalPriceWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' The approval status is free text with no default and no set of allowed values here; a fresh
    ''' line returns Nothing.
    ''' </summary>
    Public Property ItemApprovalStatus As String
        Get
            Return _ItemApprovalStatus
        End Get
        Set(value As String)
            _ItemApprovalStatus = value
        End Set
    End Property

    Public Property ItemApprovalPerformedBy As String
        Get
            Return _ItemApprovalPerformedBy
        End Get
        Set(value As String)
            _ItemApprovalPerformedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Has no value until assigned; setting ItemApprovalStatus does not stamp this date or
    ''' ItemApprovalPerformedBy.
    ''' </summary>
    Public Property ItemApprovalPerformedDate As Nullable(Of DateTime)
        Get
            Return _ItemApprovalPerformedDate
        End Get
        Set(value As Nullable(Of DateTime))
            _ItemApprovalPerformedDate = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string, so a fresh line never returns Nothing here unless a caller
    ''' assigns Nothing.
    ''' </summary>
    Public Property ItemApprovalRemark As String
        Get
            Return _ItemApprovalRemark
        End Get
        Set(value As String)
            _ItemApprovalRemark = value
        End Set
    End Property

End Class
End Namespace
