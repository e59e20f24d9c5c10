''' <summary>
''' Plain data holder for one recipient of a schedule, with the schedule id, item numbers for the
''' schedule and group rows, and the recipient's id, name and WhatsApp number.
''' </summary>
Public Class SmartWhatsappScheduleRecipient

    Public Property AcWhatsappScheduleMID As String
    Public Property AcWhatsappScheduleRecipient_ItemNo As Integer
    Public Property AcWhatsAppRecipientGroupD_ItemNo As Integer
    Public Property AcWhatsappRecipientGroupMID As String
    Public Property AcWhatsappRecipientID As String
    Public Property AcWhatsappRecipientName As String
    Public Property Whatsapp As String
    Public Property AcCompanyID As String
End Class
