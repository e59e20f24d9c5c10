''' <summary>
''' Holds a list of clients with a timestamp, transaction number, total size and next-records link;
''' the client list starts empty.
''' </summary>
Public Class SmartXilnexStore_ClientsAPI_GetAllClients_Data
    Public Property lastTimestamp() As String
    Public Property clients() As New List(Of SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients)
    Public Property transactionNo() As Int64
    Public Property totalSize() As Integer
    Public Property nextRecordsUrl() As String
End Class
