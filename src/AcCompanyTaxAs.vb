''' <summary>
''' The account a company posts a tax code to (one row of AcCompanyTaxAs with its account
''' description and tax type). Each property only stores and returns its backing field.
''' </summary>
Public Class AcCompanyTaxAs
    Private FAcCompanyID As String
    Public Property AcCompanyID As String
        Get
            Return FAcCompanyID
        End Get
        Set(value As String)
            FAcCompanyID = value
        End Set
    End Property
    Private FAcTaxID As String
    Public Property AcTaxID As String
        Get
            Return FAcTaxID
        End Get
        Set(value As String)
            FAcTaxID = value
        End Set
    End Property
    Private FTaxType As String
    Public Property TaxType As String
        Get
            Return FTaxType
        End Get
        Set(value As String)
            FTaxType = value
        End Set
    End Property
    Private FAccountNo As String
    Public Property AccountNo As String
        Get
            Return FAccountNo
        End Get
        Set(value As String)
            FAccountNo = value
        End Set
    End Property
    Private FAccountDesc As String
    Public Property AccountDesc As String
        Get
            Return FAccountDesc
        End Get
        Set(value As String)
            FAccountDesc = value
        End Set
    End Property
End Class
