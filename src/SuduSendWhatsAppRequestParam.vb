''' <summary>
''' Carries the client id, image, contact number, message and authorization values for a send
''' request.
''' </summary>
Public Class SuduSendWhatsAppRequestParam
    Public Property clientId As String
    Public Property img As String
    Public Property contact_num As String
    Public Property msg As String
    Public Property Authorization As String
End Class
