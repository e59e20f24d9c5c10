''' <summary>
''' Holds one WhatsApp schedule entry as plain auto-properties with no logic: ids for company,
''' schedule, store, message, object, report format and user; the target, full formatted list and
''' copy-to numbers; item order values; schedule and report date ranges; and byte-array payloads for
''' a report format and a file attachment, with the attachment's file names and a batch id.
''' </summary>
Public Class SmartWhatsappScheduleM
    Public Property AcCompanyID As String

    Public Property AcWhatsappScheduleMID As String
    Public Property AcWhatsappScheduleMDesc As String
    Public Property AcWhatsappStoreID As String
    Public Property AcCompanyWhatsappMessageID As String
    Public Property Whatsapp_TO As String
    Public Property AcObjectID As String
    Public Property AcReportFormatID As String
    Public Property AcUserID As String
    Public Property AcUserName As String
    Public Property WhatsAppMessageBodyText As String
    Public Property Whatsapp_CopyTo As String
    Public Property ItemNo As Integer
    Public Property ItemDisplaySeq As Integer
    Public Property ScheduleDate As Date
    Public Property ScheduleDateTime As Date
    Public Property Report_AsAtDate As Date
    Public Property Report_DateFrom As Date
    Public Property Report_DateTo As Date
    Public Property ReportTitle As String
    Public Property ReportFormat As Byte()
    Public Property Whatsapp_TO_FullList_Formatted As String
    Public Property FileNameAttachment As String
    Public Property FileNameAttachment_FullName As String
    Public Property FileAttachment As Byte()
    Public Property FileBatchID As String
End Class
