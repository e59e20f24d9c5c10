''' <summary>
''' The error object of a failed CalteVan store API reply.
''' </summary>
Public Class SmartCalteVan_Error
    Public Property Code As String
    Public Property Msg As String
    Public Sub New()
    End Sub
End Class
