''' <summary>
''' Models the reply to the outlet listing as a tree. The top object carries status fields and a
''' list of outlets, each outlet holds one terminal group, and each group holds a row number and a
''' list of terminal entries. Every constructor that owns a child creates that child up front. A
''' freshly built instance can therefore be walked down to the entry lists without null checks,
''' unless a caller later assigns Nothing.
''' </summary>
Public Class SmartINCardMerchant_OutletAPI_GetAllOutlets_Response
    Private _StatusCode As String
    Public Property StatusCode() As String
        Get
            Return _StatusCode
        End Get
        Set(ByVal value As String)
            _StatusCode = value
        End Set
    End Property

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

    Private _StatusMsg As String
    Public Property StatusMsg() As String
        Get
            Return _StatusMsg
        End Get
        Set(ByVal value As String)
            _StatusMsg = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list, so Count is 0 rather than an error when nothing has been added.
    ''' </summary>
    Private _Outlets As List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Outlets_Response)
    Public Property Outlets() As List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Outlets_Response)
        Get
            Return _Outlets
        End Get
        Set(ByVal value As List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Outlets_Response))
            _Outlets = value
        End Set
    End Property

    Public Sub New()
        Outlets = New List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Outlets_Response)
    End Sub

End Class

''' <summary>
''' One outlet in the reply: its merchant identifier and nickname, plus a single terminal group
''' object rather than a list.
''' </summary>
Public Class SmartINCardMerchant_OutletAPI_GetAllOutlets_Outlets_Response
    Private _MerchantID As String
    Public Property MerchantID() As String
        Get
            Return _MerchantID
        End Get
        Set(ByVal value As String)
            _MerchantID = value
        End Set
    End Property

    Private _MerchantNick As String
    Public Property MerchantNick() As String
        Get
            Return _MerchantNick
        End Get
        Set(ByVal value As String)
            _MerchantNick = value
        End Set
    End Property

    Private _Terminal As SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_Response
    Public Property Terminal() As SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_Response
        Get
            Return _Terminal
        End Get
        Set(ByVal value As SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_Response)
            _Terminal = value
        End Set
    End Property

    ''' <summary>
    ''' Creating the terminal group here lets callers read Terminal.TT directly on a new outlet.
    ''' </summary>
    Public Sub New()
        Terminal = New SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_Response
    End Sub

End Class

''' <summary>
''' Groups an outlet's terminals. The row value is an Integer, so it reads 0 when not set.
''' </summary>
Public Class SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_Response

    Private _row As Integer
    Public Property row() As Integer
        Get
            Return _row
        End Get
        Set(ByVal value As Integer)
            _row = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this to an empty list, and each entry describes one terminal.
    ''' </summary>
    Private _TT As List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_TT_Response)
    Public Property TT() As List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_TT_Response)
        Get
            Return _TT
        End Get
        Set(ByVal value As List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_TT_Response))
            _TT = value
        End Set
    End Property

    Public Sub New()
        TT = New List(Of SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_TT_Response)
    End Sub

End Class
''' <summary>
''' One terminal entry: identifier, type, Pos, activation and status, all kept as raw strings with
''' no parsing or validation.
''' </summary>
Public Class SmartINCardMerchant_OutletAPI_GetAllOutlets_Terminal_TT_Response
    Private _TerminalID As String
    Public Property TerminalID() As String
        Get
            Return _TerminalID
        End Get
        Set(ByVal value As String)
            _TerminalID = value
        End Set
    End Property

    Private _TermType As String
    Public Property TermType() As String
        Get
            Return _TermType
        End Get
        Set(ByVal value As String)
            _TermType = value
        End Set
    End Property

    Private _Pos As String
    Public Property Pos() As String
        Get
            Return _Pos
        End Get
        Set(ByVal value As String)
            _Pos = value
        End Set
    End Property

    ''' <summary>
    ''' Held as text, not Boolean, so whatever the reply sends is kept unchanged; compare it as a
    ''' string.
    ''' </summary>
    Private _Activate As String
    Public Property Activate() As String
        Get
            Return _Activate
        End Get
        Set(ByVal value As String)
            _Activate = value
        End Set
    End Property

    ''' <summary>
    ''' This is separate from the top-level Status on the list reply and belongs to a single
    ''' terminal.
    ''' </summary>
    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property
End Class
