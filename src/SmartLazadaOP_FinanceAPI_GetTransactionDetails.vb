' Groups a code and request ID with a list of transaction detail rows.
Imports System.Web

Public Class SmartLazadaOP_FinanceAPI_GetTransactionDetails
    Property Code As String
    Property Data As New List(Of SmartLazadaOP_FinanceAPI_GetTransactionDetails_Data)
    Property Request_ID As String


End Class
