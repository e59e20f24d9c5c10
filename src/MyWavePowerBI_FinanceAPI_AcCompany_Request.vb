''' <summary>
''' Carries a batch identifier, an Action string and a list of company rows; each row holds one
''' company's registration and tax numbers, currency, four address lines, contact details and report
''' branding text.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcCompany_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    Public Property Action As String
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcCompany_Data_Request)

End Class

Public Class MyWavePowerBI_FinanceAPI_AcCompany_Data_Request
    Public Property AcCompanyID As String
    Public Property AcCompanyName As String
    Public Property RegistrationNo As String
    Public Property TaxGstRegistrationNo As String
    Public Property AcCurrencyID As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property Address3 As String
    Public Property Address4 As String
    Public Property Phone As String
    Public Property Fax As String
    Public Property Email As String
    Public Property Website As String
    Public Property Logo As String
    Public Property ReportHeader As String
    Public Property CreateBy As String
    ''' <summary>
    ''' CreateDate and EditDate are non-nullable Date values, so a row whose dates are never set
    ''' holds Date.MinValue instead of Nothing.
    ''' </summary>
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer
    Public Property MSICCode As String
    Public Property TaxSVTRegistrationNo As String
    Public Property TaxSLTRegistrationNo As String
End Class
