''' <summary>
''' Holds fixed-asset link rows for a batched request. Each row pairs an AccountNoFixedAsset with an
''' AccountNoDeprnAccum account number for one company. Unlike the account-chart request, the
''' wrapper has no Action property, only a batch ID and the row list.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcAccountFixedAssetLink_Data_Request
    Public Property AcAccountFixedAssetLinkID As String
    Public Property AcAccountFixedAssetLinkDesc As String
    Public Property AcCompanyID As String
    Public Property AccountNoFixedAsset As String
    Public Property AccountNoDeprnAccum As String
    Public Property CreateBy As String
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    Public Property Stamp As Integer
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountFixedAssetLink_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String 'eg: 20221004001_ACC01_R001
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountFixedAssetLink_Data_Request)
End Class
