' Holds a payout-status response: code, request ID and a list of data entries that starts out
' empty rather than Nothing, so it can be looped over right away.
Imports System
Imports System.Collections.Generic

Public Class SmartLazadaOP_FinanceAPI_GetPayoutStatus
    Public Property Code As String
    Public Property Data As List(Of SmartLazadaOP_FinanceAPI_GetPayoutStatus_Data) = New List(Of SmartLazadaOP_FinanceAPI_GetPayoutStatus_Data)
    Public Property Request_ID As String
End Class
