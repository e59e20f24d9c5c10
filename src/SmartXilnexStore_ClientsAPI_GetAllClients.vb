''' <summary>
''' Request of the client list, read by limit and offset.
''' </summary>
Public Class SmartXilnexStore_ClientsAPI_GetAllClients_Params

    ''' <summary>
    ''' API EndPoint (Get)
    ''' </summary>
    Public ReadOnly Property APIEndPoint() As String
        Get
            Return "/apps/v2/clients"
        End Get
    End Property

    Public Property Limit As Integer
    Public Property Offset As Integer

    Public Sub New()
        Me.Limit = 100
        Me.Offset = 0
    End Sub

End Class

''' <summary>
''' Response of the client list. ok and status are strings, as in the sync responses; data is
''' created with the instance.
''' </summary>
Public Class SmartXilnexStore_ClientsAPI_GetAllClients_Response
    ''' <summary>
    ''' String ENUM: true | false
    ''' </summary>
    Public Property ok As String
    Public Property status As String
    Public Property data As New SmartXilnexStore_ClientsAPI_GetAllClients_Data
End Class

''' <summary>
''' A client's billing address.
''' </summary>
Public Class SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients_Billing
    Public Property street As String
    Public Property city As String
    Public Property state As String
    Public Property zipcode As String
    Public Property country As String
End Class

''' <summary>
''' A client's shipping address.
''' </summary>
Public Class SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients_Shipping
    Public Property street As String
    Public Property city As String
    Public Property state As String
    Public Property zipcode As String
    Public Property country As String
End Class
