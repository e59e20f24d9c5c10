''' <summary>
''' Request payload holding a batch id, an action and a list of location rows that starts empty.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcLocation_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    Public Property Action As String
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcLocation_Data_Request)
End Class
