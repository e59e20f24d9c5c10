''' <summary>
''' Plain data holders for a product upload: the request carries every product field as a string
''' plus an array of barcodes, and POST_Upload_Result receives the server's reply with a success
''' code and error and data arrays. Each request property simply reads and writes its backing field,
''' with no checks or defaults, so unset fields stay Nothing.
''' </summary>
Public Class POST_ApiUploadProduct_Request
    Private _AcStockID As String
    Private _AcStockUOMID As String
    Private _AcStockUOMDescription As String
    Private _StockDescription1 As String
    ''' <summary>
    ''' The price is held as text, so any number formatting is up to whoever fills it in.
    ''' </summary>
    Private _StockPrice1 As String
    Private _AcStockCategoryID As String
    Private _AcStockColorID As String
    Private _AcStockSizeID As String
    Private _StockIsActive As String
    Private _StockArticleNo As String
    ''' <summary>
    ''' One product can carry several barcodes; the field starts as Nothing, not as an empty array.
    ''' </summary>
    Private _Barcode() As String
    ''' <summary>
    ''' This and StockBrandID are independent fields; nothing here keeps them in step, and the same
    ''' holds for AcStockCategoryID and CategoryID.
    ''' </summary>
    Private _AcStockBrandID As String
    Private _StockBrandID As String
    Private _StockNotes As String
    Private _CategoryID As String
    Private _NonHalal As String
    Public Property AcStockID() As String
        Get
            Return _AcStockID
        End Get
        Set(value As String)
            _AcStockID = value
        End Set
    End Property
    Public Property AcStockUOMID() As String
        Get
            Return _AcStockUOMID
        End Get
        Set(value As String)
            _AcStockUOMID = value
        End Set
    End Property
    Public Property AcStockUOMDescription() As String
        Get
            Return _AcStockUOMDescription
        End Get
        Set(value As String)
            _AcStockUOMDescription = value
        End Set
    End Property
    Public Property StockDescription1() As String
        Get
            Return _StockDescription1
        End Get
        Set(value As String)
            _StockDescription1 = value
        End Set
    End Property
    Public Property StockPrice1() As String
        Get
            Return _StockPrice1
        End Get
        Set(value As String)
            _StockPrice1 = value
        End Set
    End Property
    Public Property AcStockCategoryID() As String
        Get
            Return _AcStockCategoryID
        End Get
        Set(value As String)
            _AcStockCategoryID = value
        End Set
    End Property
    Public Property AcStockColorID() As String
        Get
            Return _AcStockColorID
        End Get
        Set(value As String)
            _AcStockColorID = value
        End Set
    End Property
    Public Property AcStockSizeID() As String
        Get
            Return _AcStockSizeID
        End Get
        Set(value As String)
            _AcStockSizeID = value
        End Set
    End Property
    Public Property StockIsActive() As String
        Get
            Return _StockIsActive
        End Get
        Set(value As String)
            _StockIsActive = value
        End Set
    End Property
    Public Property StockArticleNo() As String
        Get
            Return _StockArticleNo
        End Get
        Set(value As String)
            _StockArticleNo = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored array itself, so a caller changing its elements changes the
    ''' request too.
    ''' </summary>
    Public Property Barcode() As String()
        Get
            Return _Barcode
        End Get
        Set(value() As String)
            _Barcode = value
        End Set
    End Property
    Public Property AcStockBrandID() As String
        Get
            Return _AcStockBrandID
        End Get
        Set(value As String)
            _AcStockBrandID = value
        End Set
    End Property
    Public Property StockBrandID() As String
        Get
            Return _StockBrandID
        End Get
        Set(value As String)
            _StockBrandID = value
        End Set
    End Property
    Public Property StockNotes() As String
        Get
            Return _StockNotes
        End Get
        Set(value As String)
            _StockNotes = value
        End Set
    End Property
    Public Property CategoryID() As String
        Get
            Return _CategoryID
        End Get
        Set(value As String)
            _CategoryID = value
        End Set
    End Property
    Public Property NonHalal() As String
        Get
            Return _NonHalal
        End Get
        Set(value As String)
            _NonHalal = value
        End Set
    End Property
End Class

Public Class POST_Upload_Result
    ''' <summary>
    ''' success holds whatever integer the server sends rather than a Boolean.
    ''' </summary>
    Property success As Integer
    ''' <summary>
    ''' Newtonsoft maps the JSON key error onto _error through this attribute; without it the
    ''' serializer would look for a key named _error.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("error")>
    Property _error() As Object()
    ''' <summary>
    ''' With Newtonsoft, untyped array elements arrive as JSON token objects, so their contents must
    ''' be read field by field.
    ''' </summary>
    Property data() As Object()
End Class
