Public Class SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Data
    ''' <summary>
    ''' Starts as an empty list rather than Nothing.
    ''' </summary>
    Public Property barcodeLookups As New List(Of SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Data_BarcodeLookups)
    Public Property timestamp As String
    Public Property lastTimestamp As String
End Class
