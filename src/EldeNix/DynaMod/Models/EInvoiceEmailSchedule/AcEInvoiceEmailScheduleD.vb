' Holds one detail row of an e-invoice email schedule: the report date range, the attachment bytes
' and password settings, the subject and message body, and the send status, log and retry count.
' The class has no logic of its own. AcEInvoiceEmailScheduleMID ties the row to the
' AcEInvoiceEmailScheduleM master that carries the same ID.
Namespace EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Public Class AcEInvoiceEmailScheduleD

    Public Property AcEInvoiceEmailScheduleDID As String
    Public Property AcEInvoiceEmailScheduleMID As String
    Public Property ItemNo As Integer
    Public Property ItemDisplaySeq As Decimal

    Public Property AcCompanyID As String
    Public Property ScheduleDate As DateTime
    Public Property ScheduleDateTime As DateTime

    ''' <summary>
    ''' These report dates are Nullable, so unset ones stay Nothing, while the non-nullable
    ''' ScheduleDate and ScheduleDateTime read as DateTime.MinValue until assigned.
    ''' </summary>
    Public Property Report_AsAtDate As Nullable(Of DateTime)
    Public Property Report_DateFrom As Nullable(Of DateTime)
    Public Property Report_DateTo As Nullable(Of DateTime)

    ''' <summary>
    ''' Both byte arrays default to Nothing, and assigning one stores a reference to the caller's
    ''' array rather than a copy.
    ''' </summary>
    Public Property FileAttachment As Byte()
    Public Property FileNameAttachment As String
    ''' <summary>
    ''' FileIsPasswordProtected and EnableEmailSendWithEmptyData are Strings, not Booleans, so
    ''' nothing here converts or checks their text.
    ''' </summary>
    Public Property FileIsPasswordProtected As String
    Public Property FilePassword As String
    Public Property EmailSubject As String

    Public Property EmailMessageBodyMode As String
    Public Property EmailMessageBodyPlainText As String
    Public Property EmailMessageBodyHTML As String

    Public Property EmailProcessStatus As String
    Public Property EmailProcessBy As String
    Public Property EmailProcessMethod As String
    Public Property EmailProcessDate As Nullable(Of DateTime)
    Public Property EmailProcessDateTime As Nullable(Of DateTime)
    Public Property EmailSendStartDate As Nullable(Of DateTime)
    Public Property EmailSendEndDate As Nullable(Of DateTime)
    Public Property EmailProcessLog As String

    Public Property EmailMessageFile As Byte()
    ''' <summary>
    ''' A new row starts this count at 0.
    ''' </summary>
    Public Property EmailRetrySendCount As Integer

    Public Property AcEmailBatchID As String

    Public Property CreateBy As String
    Public Property CreateDate As Nullable(Of DateTime)
    Public Property EditBy As String
    Public Property EditDate As Nullable(Of DateTime)
    Public Property Stamp As Integer

    Public Property EnableEmailSendWithEmptyData As String

End Class
End Namespace
