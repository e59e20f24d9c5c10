Public Class MyWavePowerBI_FinanceAPI_AcAccountDepartment_Data_Request
    Public Property AcAccountDepartmentID As String
    Public Property AcAccountDepartmentDesc As String 'Can be sent chinese character ， just don't allow & sign
    Public Property AcCompanyID As String
    Public Property CreateBy As String
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    Public Property Stamp As Integer
End Class

''' <summary>
''' One batch: all department rows share batchId and Action.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcAccountDepartment_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String 'eg: 20221004001_ACC01_R001
    Public Property Action As String '(Use the same value from GeneralSetting -> StandardProcessStepAction -> Name)
    ''' <summary>
    ''' Starts as an empty list, so callers can add rows without creating it.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountDepartment_Data_Request)
End Class
