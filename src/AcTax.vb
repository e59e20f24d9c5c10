''' <summary>
''' Holds one tax setting, made up of an identifier, an option text and a percentage, each stored in
''' its own private backing field and read and written through a property without checks.
''' </summary>
Public Class AcTax
    Private FAcTaxID As String
    Public Property AcTaxID As String
        Get
            Return FAcTaxID
        End Get
        Set(value As String)
            FAcTaxID = value
        End Set
    End Property
    Private FTaxOption As String
    Public Property TaxOption As String
        Get
            Return FTaxOption
        End Get
        Set(value As String)
            FTaxOption = value
        End Set
    End Property
    ''' <summary>
    ''' A Decimal, so it reads as 0 until set.
    ''' </summary>
    Private FTaxPercent As Decimal
    Public Property TaxPercent() As Decimal
        Get
            Return FTaxPercent
        End Get
        Set(ByVal value As Decimal)
            FTaxPercent = value
        End Set
    End Property
End Class
