''' <summary>
''' Groups seven string IDs (stock group, category, three user-defined groups, e-invoice item tax
''' type and user) as one settable set of values with preset defaults. The group, category and
''' user-defined group IDs start as "NA", the tax type as "06" and the user as "PROCESS MANAGER".
''' The defaults come from field initializers, so every new instance starts from the same set. Each
''' property is a direct get/set over its field with no checks, so any default can be replaced by
''' any string, including Nothing, and that value is returned as is.
''' </summary>
Public Class ImportStockHierarchy

    Private FAcStockGroupID As String = "NA"
    Private FAcStockCategoryID As String = "NA"
    Private FAcStockUDGroup1ID As String = "NA"
    Private FAcStockUDGroup2ID As String = "NA"
    Private FAcStockUDGroup3ID As String = "NA"
    Private FAcEInvoiceItemTaxTypeID As String = "06"
    Private FAcUserID As String = "PROCESS MANAGER"
    Public Property AcStockGroupID As String
        Get
            Return FAcStockGroupID
        End Get
        Set(ByVal value As String)
            FAcStockGroupID = value
        End Set
    End Property

    Public Property AcStockCategoryID As String
        Get
            Return FAcStockCategoryID
        End Get
        Set(ByVal value As String)
            FAcStockCategoryID = value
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

    Public Property AcEInvoiceItemTaxTypeID As String
        Get
            Return FAcEInvoiceItemTaxTypeID
        End Get
        Set(ByVal value As String)
            FAcEInvoiceItemTaxTypeID = value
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

    Public Property AcUserID As String
        Get
            Return FAcUserID
        End Get
        Set(ByVal value As String)
            FAcUserID = value
        End Set
    End Property
End Class
