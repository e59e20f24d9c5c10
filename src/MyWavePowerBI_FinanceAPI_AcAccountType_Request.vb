''' <summary>
''' Carries a batch identifier, an Action string and a list of account-type rows in one request.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcAccountType_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    Public Property Action As String
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, unless a caller replaces it.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountType_Data_Request)

End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountType_Data_Request
    Public Property AcAccountTypeID As String
    Public Property AcAccountTypeDesc As String
    Public Property AcCompanyID As String
    Public Property AccountCategory As String
    ''' <summary>
    ''' Declared as Decimal rather than Integer, so fractional sequence values are accepted.
    ''' </summary>
    Public Property DisplaySeq As Decimal
    Public Property IsSystem As String
    Public Property CreateBy As String
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer
End Class
