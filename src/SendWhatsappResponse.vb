''' <summary>
''' Pairs a WhatsApp send's success flag with its response message, both set through the
''' constructor.
''' </summary>
Public Class SendWhatsappResponse

    Public Property isSuccess As Boolean
    Public Property responseMessage As String

    Sub New(ByVal isSuccess As Boolean, responseMessage As String)

        Me.isSuccess = isSuccess
        Me.responseMessage = responseMessage

    End Sub
End Class
