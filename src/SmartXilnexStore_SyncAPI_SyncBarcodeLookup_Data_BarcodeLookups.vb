Public Class SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Data_BarcodeLookups
    ''' <summary>
    ''' IDs are 64-bit integers.
    ''' </summary>
    Public Property id As Int64
    Public Property itemId As Int64
    Public Property barcode As String
    ''' <summary>
    ''' Kept as the text received, not a Boolean.
    ''' </summary>
    Public Property deleted As String
    Public Property matrixId As String
    Public Property matrixBarcode As String
    Public Property batchNo As String
End Class
