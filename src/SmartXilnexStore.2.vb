''' <summary>
''' Holds one store record as plain properties, each backed by a private field with no checks in its
''' getter or setter; IsActive and SalesLastSyncTimeStamp are kept as text. The parameterless
''' constructor sets defaults: empty strings for the IDs, description, app id, token and audit
''' users, "N" for IsActive, Date.MinValue for both dates, 0 for Stamp, and a fixed hex-style
''' literal for SalesLastSyncTimeStamp. The DataRow constructor reads same-named columns, so each
''' must exist. Text columns go through ToString, so DBNull becomes an empty string. The dates and
''' Stamp go through Convert, which throws on DBNull.
''' </summary>
Public Class SmartXilnexStore
    Private _AcXilnexStoreID As String
    Private _AcXilnexStoreDesc As String
    Private _AcCompanyID As String
    Private _IsActive As String
    Private _XilnexAppId As String
    Private _XilnexToken As String
    Private _SalesLastSyncTimeStamp As String
    Private _CreateBy As String
    Private _CreateDate As Date
    Private _EditBy As String
    Private _EditDate As Date
    Private _Stamp As Integer

    ' Public properties with getter and setter 
    Public Property AcXilnexStoreID() As String
        Get
            Return _AcXilnexStoreID
        End Get
        Set(ByVal Value As String)
            _AcXilnexStoreID = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property AcXilnexStoreDesc() As String
        Get
            Return _AcXilnexStoreDesc
        End Get
        Set(ByVal Value As String)
            _AcXilnexStoreDesc = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property AcCompanyID() As String
        Get
            Return _AcCompanyID
        End Get
        Set(ByVal Value As String)
            _AcCompanyID = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property IsActive() As String
        Get
            Return _IsActive
        End Get
        Set(ByVal Value As String)
            _IsActive = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property XilnexAppId() As String
        Get
            Return _XilnexAppId
        End Get
        Set(ByVal Value As String)
            _XilnexAppId = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property XilnexToken() As String
        Get
            Return _XilnexToken
        End Get
        Set(ByVal Value As String)
            _XilnexToken = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property SalesLastSyncTimeStamp() As String
        Get
            Return _SalesLastSyncTimeStamp
        End Get
        Set(ByVal Value As String)
            _SalesLastSyncTimeStamp = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property CreateBy() As String
        Get
            Return _CreateBy
        End Get
        Set(ByVal Value As String)
            _CreateBy = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property CreateDate() As Date
        Get
            Return _CreateDate
        End Get
        Set(ByVal Value As Date)
            _CreateDate = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property EditBy() As String
        Get
            Return _EditBy
        End Get
        Set(ByVal Value As String)
            _EditBy = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal Value As Date)
            _EditDate = Value
        End Set
    End Property

    ' Public properties with getter and setter 
    Public Property Stamp() As Integer
        Get
            Return _Stamp
        End Get
        Set(ByVal Value As Integer)
            _Stamp = Value
        End Set
    End Property

    Sub New()
        _AcXilnexStoreID = String.Empty
        _AcXilnexStoreDesc = String.Empty
        _AcCompanyID = String.Empty
        _IsActive = "N"
        _XilnexAppId = ""
        _XilnexToken = ""
        _SalesLastSyncTimeStamp = "0x00000000A333D6F1"
        _CreateBy = String.Empty
        _CreateDate = Date.MinValue
        _EditBy = String.Empty
        _EditDate = Date.MinValue
        _Stamp = 0
    End Sub

    Public Sub New(ByVal oRow As DataRow)
        _AcXilnexStoreID = oRow("AcXilnexStoreID").ToString
        _AcXilnexStoreDesc = oRow("AcXilnexStoreDesc").ToString
        _AcCompanyID = oRow("AcCompanyID").ToString
        _IsActive = oRow("IsActive").ToString
        _XilnexAppId = oRow("XilnexAppId").ToString
        _XilnexToken = oRow("XilnexToken").ToString
        _SalesLastSyncTimeStamp = oRow("SalesLastSyncTimeStamp").ToString
        _CreateBy = oRow("CreateBy").ToString
        _CreateDate = Convert.ToDateTime(oRow("CreateDate"))
        _EditBy = oRow("EditBy").ToString
        _EditDate = Convert.ToDateTime(oRow("EditDate"))
        _Stamp = Convert.ToInt32(oRow("Stamp"))
    End Sub


End Class
