Public Class SmartXilnexStore_SyncAPI_SyncItems_Data
    Public Property lastTimestamp As String
    ''' <summary>
    ''' Starts as an empty list rather than Nothing.
    ''' </summary>
    Public Property items As New List(Of SmartXilnexStore_SyncAPI_SyncItems_Data_Item)
End Class
