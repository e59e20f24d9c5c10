' Two plain data models for a supplier purchase-order request: a header class and a line-item
' class. Each one is a set of read/write properties over private fields, with no constructor,
' validation or database access. A line refers to its header through the shared
' AcSupPurchaseOrderReqMID string, and nothing here enforces that link. Dates are Nullable(Of
' DateTime), so an unset date is Nothing rather than DateTime.MinValue. String properties start as
' Nothing, not String.Empty, because nothing assigns them a default.
Namespace EldeNix.DynaMod.Models
''' <summary>
''' Header of one request: requestor, location, dates, cancellation state, ship-to details and audit
''' fields. Each property returns exactly what was last assigned.
''' </summary>
Public Class AcSupPurchaseOrderReqM
    ' Backing fields
    Private _AcSupPurchaseOrderReqMID As String
    Private _AcSupPORequestorID As String
    Private _AcLocationID As String
    ''' <summary>
    ''' Nullable, so check HasValue (or compare with Nothing) before using .Value; reading .Value on
    ''' an unset date throws InvalidOperationException.
    ''' </summary>
    Private _DocumentDate As Nullable(Of DateTime)
    Private _DeliveryDate As Nullable(Of DateTime)
    ''' <summary>
    ''' Held as text, not Boolean, and never interpreted here; any meaning given to its values
    ''' belongs to the code that reads it.
    ''' </summary>
    Private _IsCancel As String
    ''' <summary>
    ''' Stored separately from AcShippingMethodID below; this class does not keep the two
    ''' consistent.
    ''' </summary>
    Private _ShipToShipVia As String
    Private _ShipToAddress1 As String
    Private _ShipToAddress2 As String
    Private _ShipToAddress3 As String
    Private _ShipToAddress4 As String
    Private _ShipToPhone1 As String
    Private _ShipToPhone2 As String
    Private _ShipToFax As String
    Private _ShipToContact1 As String
    Private _ShipToContact2 As String
    Private _ShipToAttention As String
    ''' <summary>
    ''' CreateBy, CreateDate, EditBy and EditDate are plain values that this class never sets;
    ''' whoever saves the record must fill them in.
    ''' </summary>
    Private _CreateBy As String
    Private _CreateDate As Nullable(Of DateTime)
    Private _EditBy As String
    Private _EditDate As Nullable(Of DateTime)
    ''' <summary>
    ''' Opaque text that the class never reads or changes; it is only passed through unchanged.
    ''' </summary>
    Private _Stamp As String
    Private _AcShippingMethodID As String

    ' Properties
    Public Property AcSupPurchaseOrderReqMID() As String
        Get
            Return _AcSupPurchaseOrderReqMID
        End Get
        Set(ByVal value As String)
            _AcSupPurchaseOrderReqMID = value
        End Set
    End Property

    Public Property AcSupPORequestorID() As String
        Get
            Return _AcSupPORequestorID
        End Get
        Set(ByVal value As String)
            _AcSupPORequestorID = value
        End Set
    End Property

    Public Property AcLocationID() As String
        Get
            Return _AcLocationID
        End Get
        Set(ByVal value As String)
            _AcLocationID = value
        End Set
    End Property

    Public Property DocumentDate() As Nullable(Of DateTime)
        Get
            Return _DocumentDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DocumentDate = value
        End Set
    End Property

    Public Property DeliveryDate() As Nullable(Of DateTime)
        Get
            Return _DeliveryDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DeliveryDate = value
        End Set
    End Property

    Public Property IsCancel() As String
        Get
            Return _IsCancel
        End Get
        Set(ByVal value As String)
            _IsCancel = value
        End Set
    End Property

    Public Property ShipToShipVia() As String
        Get
            Return _ShipToShipVia
        End Get
        Set(ByVal value As String)
            _ShipToShipVia = value
        End Set
    End Property

    Public Property ShipToAddress1() As String
        Get
            Return _ShipToAddress1
        End Get
        Set(ByVal value As String)
            _ShipToAddress1 = value
        End Set
    End Property

    Public Property ShipToAddress2() As String
        Get
            Return _ShipToAddress2
        End Get
        Set(ByVal value As String)
            _ShipToAddress2 = value
        End Set
    End Property

    Public Property ShipToAddress3() As String
        Get
            Return _ShipToAddress3
        End Get
        Set(ByVal value As String)
            _ShipToAddress3 = value
        End Set
    End Property

    Public Property ShipToAddress4() As String
        Get
            Return _ShipToAddress4
        End Get
        Set(ByVal value As String)
            _ShipToAddress4 = value
        End Set
    End Property

    Public Property ShipToPhone1() As String
        Get
            Return _ShipToPhone1
        End Get
        Set(ByVal value As String)
            _ShipToPhone1 = value
        End Set
    End Property

    Public Property ShipToPhone2() As String
        Get
            Return _ShipToPhone2
        End Get
        Set(ByVal value As String)
            _ShipToPhone2 = value
        End Set
    End Property

    Public Property ShipToFax() As String
        Get
            Return _ShipToFax
        End Get
        Set(ByVal value As String)
            _ShipToFax = value
        End Set
    End Property

    Public Property ShipToContact1() As String
        Get
            Return _ShipToContact1
        End Get
        Set(ByVal value As String)
            _ShipToContact1 = value
        End Set
    End Property

    Public Property ShipToContact2() As String
        Get
            Return _ShipToContact2
        End Get
        Set(ByVal value As String)
            _ShipToContact2 = value
        End Set
    End Property

    Public Property ShipToAttention() As String
        Get
            Return _ShipToAttention
        End Get
        Set(ByVal value As String)
            _ShipToAttention = value
        End Set
    End Property

    Public Property CreateBy() As String
        Get
            Return _CreateBy
        End Get
        Set(ByVal value As String)
            _CreateBy = value
        End Set
    End Property

    Public Property CreateDate() As Nullable(Of DateTime)
        Get
            Return _CreateDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _CreateDate = value
        End Set
    End Property

    Public Property EditBy() As String
        Get
            Return _EditBy
        End Get
        Set(ByVal value As String)
            _EditBy = value
        End Set
    End Property

    Public Property EditDate() As Nullable(Of DateTime)
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _EditDate = value
        End Set
    End Property

    Public Property Stamp() As String
        Get
            Return _Stamp
        End Get
        Set(ByVal value As String)
            _Stamp = value
        End Set
    End Property

    Public Property AcShippingMethodID() As String
        Get
            Return _AcShippingMethodID
        End Get
        Set(ByVal value As String)
            _AcShippingMethodID = value
        End Set
    End Property
End Class

''' <summary>
''' One line of a request. Integer and Decimal members default to 0, and strings and dates default
''' to Nothing, until they are assigned.
''' </summary>
Public Class AcSupPurchaseOrderReqD
    ' Backing fields
    Private _AcSupPurchaseOrderReqDID As String
    ''' <summary>
    ''' Must hold the AcSupPurchaseOrderReqMID of the header this line belongs to; a mismatched
    ''' value is accepted without complaint.
    ''' </summary>
    Private _AcSupPurchaseOrderReqMID As String
    ''' <summary>
    ''' ItemNo and ItemDisplaySeq are independent integers, so the display order can differ from the
    ''' item number; neither is generated or checked for uniqueness here.
    ''' </summary>
    Private _ItemNo As Integer
    Private _ItemDisplaySeq As Integer
    Private _AcCompanyID As String
    Private _AcStockID As String
    Private _AcStockUOMID As String
    ''' <summary>
    ''' Decimal, so fractional quantities are kept exactly; zero or negative values are accepted as
    ''' given.
    ''' </summary>
    Private _ItemQuantity As Decimal
    Private _ItemRemark1 As String
    Private _CreateBy As String
    Private _CreateDate As Nullable(Of DateTime)
    Private _EditBy As String
    Private _EditDate As Nullable(Of DateTime)
    Private _Stamp As String
    ''' <summary>
    ''' Stored alongside AcStockID and AcStockUOMID without being derived from them or checked
    ''' against them.
    ''' </summary>
    Private _StockBarcode As String

    ' Properties
    Public Property AcSupPurchaseOrderReqDID() As String
        Get
            Return _AcSupPurchaseOrderReqDID
        End Get
        Set(ByVal value As String)
            _AcSupPurchaseOrderReqDID = value
        End Set
    End Property

    Public Property AcSupPurchaseOrderReqMID() As String
        Get
            Return _AcSupPurchaseOrderReqMID
        End Get
        Set(ByVal value As String)
            _AcSupPurchaseOrderReqMID = value
        End Set
    End Property

    Public Property ItemNo() As Integer
        Get
            Return _ItemNo
        End Get
        Set(ByVal value As Integer)
            _ItemNo = value
        End Set
    End Property

    Public Property ItemDisplaySeq() As Integer
        Get
            Return _ItemDisplaySeq
        End Get
        Set(ByVal value As Integer)
            _ItemDisplaySeq = value
        End Set
    End Property

    Public Property AcCompanyID() As String
        Get
            Return _AcCompanyID
        End Get
        Set(ByVal value As String)
            _AcCompanyID = value
        End Set
    End Property

    Public Property AcStockID() As String
        Get
            Return _AcStockID
        End Get
        Set(ByVal value As String)
            _AcStockID = value
        End Set
    End Property

    Public Property AcStockUOMID() As String
        Get
            Return _AcStockUOMID
        End Get
        Set(ByVal value As String)
            _AcStockUOMID = value
        End Set
    End Property

    Public Property ItemQuantity() As Decimal
        Get
            Return _ItemQuantity
        End Get
        Set(ByVal value As Decimal)
            ' The setter stores the value as given, with no rounding or range check.
            _ItemQuantity = value
        End Set
    End Property

    Public Property ItemRemark1() As String
        Get
            Return _ItemRemark1
        End Get
        Set(ByVal value As String)
            _ItemRemark1 = value
        End Set
    End Property

    Public Property CreateBy() As String
        Get
            Return _CreateBy
        End Get
        Set(ByVal value As String)
            _CreateBy = value
        End Set
    End Property

    Public Property CreateDate() As Nullable(Of DateTime)
        Get
            Return _CreateDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _CreateDate = value
        End Set
    End Property

    Public Property EditBy() As String
        Get
            Return _EditBy
        End Get
        Set(ByVal value As String)
            _EditBy = value
        End Set
    End Property

    Public Property EditDate() As Nullable(Of DateTime)
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _EditDate = value
        End Set
    End Property

    Public Property Stamp() As String
        Get
            Return _Stamp
        End Get
        Set(ByVal value As String)
            _Stamp = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other properties, it returns the last assigned value, or Nothing if none was
    ''' assigned.
    ''' </summary>
    Public Property StockBarcode() As String
        Get
            Return _StockBarcode
        End Get
        Set(ByVal value As String)
            _StockBarcode = value
        End Set
    End Property
End Class
End Namespace
