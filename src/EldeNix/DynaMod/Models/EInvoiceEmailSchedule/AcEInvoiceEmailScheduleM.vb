' Holds the master record of an e-invoice email schedule: the source document, recipients, email
' settings, report format and schedule window. Detail and report-query rows point back to it
' through AcEInvoiceEmailScheduleMID. This class holds no list of those rows and enforces no link
' to them.
Namespace EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Public Class AcEInvoiceEmailScheduleM

    Public Property AcEInvoiceEmailScheduleMID As String
    Public Property AcEInvoiceEmailMID As String
    Public Property AcEInvoiceTaskMID As String
    Public Property AcEInvoiceProjectMID As String

    Public Property AcLocationID As String
    Public Property DocumentSource As String
    Public Property DocumentType As String
    Public Property DocumentDate As DateTime

    Public Property DocumentCardID As String
    Public Property DocumentNumber As String
    Public Property ReferenceNumber As String
    ''' <summary>
    ''' IsActive is a String, so its meaning rests on whatever text callers store.
    ''' </summary>
    Public Property IsActive As String
    Public Property AcCompanyID As String

    Public Property AcCompanyEmailSettingID As String
    Public Property AcCompanyEmailMessageID As String

    ''' <summary>
    ''' Each recipient field is one String, and no splitting or address validation happens here.
    ''' </summary>
    Public Property Email_TO As String
    Public Property Email_CC As String
    Public Property Email_BCC As String

    Public Property AcObjectID As String
    Public Property AcReportFormatID As String

    ''' <summary>
    ''' Nothing keeps ScheduleDateFrom at or before ScheduleDateTo, and both default to
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property ScheduleDateFrom As DateTime
    Public Property ScheduleDateTo As DateTime

    Public Property AcUserID As String
    Public Property CreateBy As String
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    Public Property Stamp As Integer


End Class
End Namespace
