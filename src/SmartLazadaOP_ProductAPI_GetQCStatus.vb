''' <summary>
''' Holds a QC status reply: its code, request ID and an initially empty entry list.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetQCStatus
    Property Code As String
    Property Data As New List(Of SmartLazadaOP_ProductAPI_GetQCStatus_Data)
    Property Request_ID As String
End Class
