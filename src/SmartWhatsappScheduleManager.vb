' Builds one scheduled report as a PDF and sends it over WhatsApp to every number collected for
' the schedule. The constructor loads the schedule header from a data row and reads the company
' switch for scheduled WhatsApp. Callers then add recipients and data sources, register the
' ReportParams and other tables in the shared DataSet, call DoReport_Build, and finally call
' DoReport_SendWhatsapp. DoReport_Build writes the PDF under the application folder and records
' its path on the header, and DoReport_SendWhatsapp passes that path to DoSendAsync for each
' number in turn.
Imports Stimulsoft.Report
Imports System.Data.SqlClient
Imports Stimulsoft.Report.Export
Imports System.IO
Imports System.Threading.Tasks
Imports System.Net.Http
Imports System.Windows.Forms

Public Class SmartWhatsappScheduleManager

#Region "Process Variables"

    Public Enum SystemWhatsappProcessStatus
        [NEW] = 1
        DRAFT = 2
        SCHEDULED = 3
        READY = 4
        PENDING = 5
        SUCCESS = 6
        FAILED = 7
        ABORT = 8
    End Enum

    Public Enum SystemWhatsappProcessMethod
        MANUAL = 1
        AUTO = 2
    End Enum

    Public Enum SystemWhatsappMessageBodyMode
        PLAIN = 1
        HTML = 2
    End Enum

#End Region

    ''' <summary>
    ''' Holds the schedule fields read in the constructor, plus the values filled in later:
    ''' FileBatchID and the attachment name, path and bytes from DoReport_Build, and the merged body
    ''' text from DoReport_SendWhatsapp.
    ''' </summary>
    Private FWhatsappHeader As SmartWhatsappScheduleM
    Public Property WhatsappHeader() As SmartWhatsappScheduleM
        Get
            Return Me.FWhatsappHeader
        End Get
        Set(ByVal Value As SmartWhatsappScheduleM)
            Me.FWhatsappHeader = Value
        End Set
    End Property

    ''' <summary>
    ''' Only DoAddWhatsappRecipients fills this list, and it appends, so adding the same table twice
    ''' sends to each number twice.
    ''' </summary>
    Private FWhatsappRecipients As List(Of SmartWhatsappScheduleRecipient)
    Public Property WhatsappRecipients() As List(Of SmartWhatsappScheduleRecipient)
        Get
            Return Me.FWhatsappRecipients
        End Get
        Set(ByVal Value As List(Of SmartWhatsappScheduleRecipient))
            Me.FWhatsappRecipients = Value
        End Set
    End Property

    ''' <summary>
    ''' DoAddReportData_ReportParams scans these entries for the one named ReportParams.
    ''' </summary>
    Private FWhatsappReportDataSources As List(Of SmartWhatsappScheduleReportDataSource)
    Public Property WhatsappReportDataSource() As List(Of SmartWhatsappScheduleReportDataSource)
        Get
            Return Me.FWhatsappReportDataSources
        End Get
        Set(ByVal Value As List(Of SmartWhatsappScheduleReportDataSource))
            Me.FWhatsappReportDataSources = Value
        End Set
    End Property

    Private FRptMaster As StiReport
    Public Property RptMaster As StiReport
        Get
            Return Me.FRptMaster
        End Get
        Set(value As StiReport)
            Me.FRptMaster = value
        End Set
    End Property

    ''' <summary>
    ''' DoRegisterData keeps at most one table per name here, and DoReport_Build binds the whole set
    ''' to the report.
    ''' </summary>
    Private FdsReport As DataSet
    Public Property dsReport As DataSet
        Get
            Return Me.FdsReport
        End Get
        Set(value As DataSet)
            Me.FdsReport = value
        End Set
    End Property

    Private FdtReportParams As DataTable
    Private _oSqlConn As SqlConnection
    Private FoCompanySettings As SmartCompanySystemSetting
    ''' <summary>
    ''' Read once in the constructor, so a later change to the company setting is not seen by this
    ''' instance; DoSendAsync checks it before every send.
    ''' </summary>
    Private _isEnableWhatsAppSchedule As Boolean = False
    Private _isFoundWhatsappStoreSetting As Boolean = False


    ''' <summary>
    ''' Every column named below must exist in the header row. The string fields turn DBNull into an
    ''' empty string, but the date, number and ReportFormat fields throw on DBNull, so the row must
    ''' hold values there.
    ''' </summary>
    Public Sub New(paramMyCompany As String, paramMyConnection As SqlConnection, paramHeaderRow As DataRow)

        Me.dsReport = New DataSet("DSReport")
        Me.DoStiReport_Init()

        Me.FWhatsappHeader = New SmartWhatsappScheduleM
        Me.FWhatsappRecipients = New List(Of SmartWhatsappScheduleRecipient)
        Me.FWhatsappReportDataSources = New List(Of SmartWhatsappScheduleReportDataSource)

        _oSqlConn = paramMyConnection
        FoCompanySettings = New SmartCompanySystemSetting(paramMyCompany, _oSqlConn)
        _isEnableWhatsAppSchedule = FoCompanySettings.IsEnableScheduleWhatsappReport

        With Me.FWhatsappHeader
            .AcCompanyID = paramHeaderRow("AcCompanyID").ToString
            .AcWhatsappScheduleMID = paramHeaderRow("AcWhatsappScheduleMID").ToString
            .AcWhatsappScheduleMDesc = paramHeaderRow("AcWhatsappScheduleMDesc").ToString
            .AcWhatsappStoreID = paramHeaderRow("AcWhatsappStoreID").ToString
            .AcCompanyWhatsappMessageID = paramHeaderRow("AcCompanyWhatsappMessageID").ToString
            .Whatsapp_TO = paramHeaderRow("Whatsapp_TO").ToString
            .AcObjectID = paramHeaderRow("AcObjectID").ToString
            .AcReportFormatID = paramHeaderRow("AcReportFormatID").ToString
            .AcUserID = paramHeaderRow("AcUserID").ToString
            .AcUserName = paramHeaderRow("AcUserName").ToString
            .WhatsAppMessageBodyText = paramHeaderRow("WhatsAppMessageBodyText").ToString
            .Whatsapp_CopyTo = paramHeaderRow("WhatsApp_CC").ToString
            .ItemNo = Convert.ToInt32(paramHeaderRow("ItemNo"))
            ' The decimal is rounded by CInt to the nearest even integer on a tie, so 2.5 becomes
            ' 2 and 3.5 becomes 4.
            .ItemDisplaySeq = CInt(Convert.ToDecimal(paramHeaderRow("ItemDisplaySeq")))
            .ScheduleDate = Convert.ToDateTime(paramHeaderRow("ScheduleDate"))
            .ScheduleDateTime = Convert.ToDateTime(paramHeaderRow("ScheduleDateTime"))
            .Report_AsAtDate = Convert.ToDateTime(paramHeaderRow("Report_AsAtDate"))
            .Report_DateFrom = Convert.ToDateTime(paramHeaderRow("Report_DateFrom"))
            .Report_DateTo = Convert.ToDateTime(paramHeaderRow("Report_DateTo"))
            .ReportTitle = paramHeaderRow("ReportTitle").ToString
            ' Holds the compressed, XML-serialized report layout that DoReport_Build decompresses
            ' and loads.
            .ReportFormat = CType(paramHeaderRow("ReportFormat"), Byte())

        End With

    End Sub

#Region "Generating report"
    ''' <summary>
    ''' Gives the StiReport its engine and VB script settings before any layout is loaded into it.
    ''' </summary>
    Private Sub DoStiReport_Init()
        Me.FRptMaster = New StiReport
        With Me.FRptMaster
            .EngineVersion = Engine.StiEngineVersion.EngineV2
            .ScriptLanguage = StiReportLanguageType.VB
            .ReportAlias = "Report"
            .ReportName = "Report"
        End With
    End Sub

    ''' <summary>
    ''' Turns each row into a recipient and appends it to the list. A missing column or a DBNull in
    ''' an item number column throws and stops the loop, leaving the rows added so far in the list.
    ''' </summary>
    Public Sub DoAddWhatsappRecipients(ByVal paramWhatsappRecipients As DataTable)
        Try

            For Each rowWhatsappRecipients As DataRow In paramWhatsappRecipients.Rows
                Dim oWhatsappReply As New SmartWhatsappScheduleRecipient
                oWhatsappReply.AcWhatsappScheduleMID = rowWhatsappRecipients("AcWhatsappScheduleMID").ToString
                oWhatsappReply.AcWhatsappScheduleRecipient_ItemNo = Convert.ToInt32(rowWhatsappRecipients("AcWhatsappScheduleRecipient_ItemNo"))
                oWhatsappReply.AcWhatsAppRecipientGroupD_ItemNo = Convert.ToInt32(rowWhatsappRecipients("AcWhatsAppRecipientGroupD_ItemNo"))
                oWhatsappReply.AcWhatsappRecipientGroupMID = rowWhatsappRecipients("AcWhatsappRecipientGroupMID").ToString
                oWhatsappReply.AcWhatsappRecipientID = rowWhatsappRecipients("AcWhatsappRecipientID").ToString
                oWhatsappReply.AcWhatsappRecipientName = rowWhatsappRecipients("AcWhatsappRecipientName").ToString
                ' This may hold several numbers separated by commas or semicolons, and
                ' DoReport_SendWhatsapp splits them.
                oWhatsappReply.Whatsapp = rowWhatsappRecipients("Whatsapp").ToString
                oWhatsappReply.AcCompanyID = rowWhatsappRecipients("AcCompanyID").ToString
                Me.FWhatsappRecipients.Add(oWhatsappReply)
            Next
        Catch ex As Exception
            ' Only the message text is carried into the new exception; each catch in this class
            ' does the same.
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one data source per row. DoAddReportData_ReportParams later reads these entries, so
    ''' this must run before it.
    ''' </summary>
    Public Sub DoAddWhatsappReportDataSources(ByVal paramWhatsappReportDataSources As DataTable)
        Try
            For Each rowReportDataSources As DataRow In paramWhatsappReportDataSources.Rows
                Dim oReportDataSources As New SmartWhatsappScheduleReportDataSource
                With oReportDataSources
                    .AcWhatsappScheduleDReportQueryID = rowReportDataSources("AcWhatsappScheduleDReportQueryID").ToString
                    .AcWhatsappScheduleMID = rowReportDataSources("AcWhatsappScheduleMID").ToString
                    .ItemNo = Convert.ToInt32(rowReportDataSources("ItemNo"))
                    .ItemDisplaySeq = Convert.ToInt32(rowReportDataSources("ItemDisplaySeq"))
                    .Report_AsAtDate = Convert.ToDateTime(rowReportDataSources("Report_AsAtDate"))
                    .Report_DateFrom = Convert.ToDateTime(rowReportDataSources("Report_DateFrom"))
                    .Report_DateTo = Convert.ToDateTime(rowReportDataSources("Report_DateTo"))
                    .DataSourceName = rowReportDataSources("DataSourceName").ToString
                    .DataSourceQuery = rowReportDataSources("DataSourceQuery").ToString
                    .DataSourceQueryPartialBinded = rowReportDataSources("DataSourceQueryPartialBinded").ToString
                    .DataSourceQueryRaw = rowReportDataSources("DataSourceQueryRaw").ToString
                    ' A DBNull object leaves DataSourceObject unset rather than failing the cast.
                    If rowReportDataSources("DataSourceObject") IsNot DBNull.Value Then .DataSourceObject = CType(rowReportDataSources("DataSourceObject"), Byte())
                    .AcCompanyID = rowReportDataSources("AcCompanyID").ToString
                End With
                Me.FWhatsappReportDataSources.Add(oReportDataSources)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub DoAddReportData_CompanyProfile(ByVal paramCompany As DataTable, ByVal paramDataSourceName As String)
        Me.DoRegisterData(paramCompany, paramDataSourceName)
    End Sub

    Public Sub DoAddReportData_UserProfile(ByVal paramUser As DataTable, ByVal paramDataSourceName As String)
        Me.DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' For each data source named ReportParams, decompresses its stored bytes, deserializes them
    ''' into a dataset and registers that dataset's ReportParams table. When several entries match,
    ''' the last one replaces the earlier ones, because DoRegisterData swaps tables by name.
    ''' DoReport_Build reads row 0 of this table, so this step must come before the build.
    ''' </summary>
    Public Sub DoAddReportData_ReportParams()
        Try
            For Each oReportDataSource As SmartWhatsappScheduleReportDataSource In FWhatsappReportDataSources
                If oReportDataSource.DataSourceName.Equals("ReportParams") Then
                    Dim oReportDataset As New SerializeReportDataset
                    oReportDataset = GenericXmlSerializer.DeserializeObject(Of SerializeReportDataset)(SmartLib.Decompress(oReportDataSource.DataSourceObject))
                    If oReportDataset.DsReport.Tables("ReportParams") IsNot Nothing Then
                        ' A copy is registered because a DataTable that already belongs to one
                        ' DataSet cannot be added to another.
                        DoRegisterData(oReportDataset.DsReport.Tables("ReportParams").Copy, "ReportParams")
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub DoAddReportData(ByVal paramUser As DataTable, ByVal paramDataSourceName As String)
        Me.DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Renames the table to the requested name and puts it in dsReport in place of any table with
    ''' that name. Relations are cleared each time, and constraints are cleared on every table
    ''' before a same-name removal, so that no relation or key blocks Tables.Remove. Any
    ''' ReportMasterData table is also dropped on each call.
    ''' </summary>
    Private Sub DoRegisterData(ByVal dt As DataTable, ByVal sDataTableName As String)
        Try
            dt.TableName = sDataTableName
            If dsReport.Tables("ReportMasterData") IsNot Nothing Then dsReport.Tables.Remove("ReportMasterData")
            dsReport.Relations.Clear()
            If dsReport.Tables(sDataTableName) IsNot Nothing Then
                For Each oDataTable As DataTable In dsReport.Tables
                    dsReport.Tables(oDataTable.TableName).Constraints.Clear()
                Next
                ' Clearing the constraints first keeps this removal from being refused when
                ' another table's key depends on this one.
                dsReport.Tables.Remove(sDataTableName)
            End If
            dsReport.Tables.Add(dt)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The steps run in this order: register the DataSet, load the layout taken from the header,
    ''' render, export the PDF, then read the file back into the header. On success the header holds
    ''' the file name, the full path and the file bytes that DoReport_SendWhatsapp relies on.
    ''' </summary>
    Public Sub DoReport_Build()
        Try
            RptMaster.RegData(dsReport)

            Dim oReportComponent As New SerializeStiReportFormat
            ' ReportFormat is decompressed first and then deserialized, which reverses how it was
            ' stored.
            oReportComponent = GenericXmlSerializer.DeserializeObject(Of SerializeStiReportFormat)(SmartLib.Decompress(FWhatsappHeader.ReportFormat))

            'Passing Report Format to Report Components
            RptMaster.Load(oReportComponent.ReportFormat)

            'Run Report To Merge The Data
            RptMaster.Render(False)


            'Setup Export PDF Settings
            Dim ExportSettings As New StiPdfExportSettings

            ' Gives the batch ID its shape: an eight-digit date, an underscore, a six-digit time
            ' on a 12-hour clock, an underscore, then the first six characters of a new GUID. The
            ' GUID part keeps two builds within the same second from sharing a folder.
            Dim sBatchControl As String = String.Format("{0}_{1}", Now.ToString("yyyyMMdd_hhmmss"), Guid.NewGuid.ToString.Substring(0, 6))
            WhatsappHeader.FileBatchID = sBatchControl

            ' Produces a path of the form StartupPath\Whatsapp\Schedule\ObjectID\BatchID, so each
            ' build gets its own folder.
            Dim sDestinationDirectory As String = String.Format("{0}\Whatsapp\Schedule\{1}\{2}", Application.StartupPath, Me.WhatsappHeader.AcObjectID, Me.WhatsappHeader.FileBatchID)
            Dim sFileExt As String = ".pdf"
            Dim sFileName As String = String.Empty
            Dim sReportTitle As String = Me.WhatsappHeader.ReportTitle
            Dim sReportFormatID As String = Me.WhatsappHeader.AcReportFormatID

            ' Throws unless ReportParams is registered and has at least one row.
            Dim drParam As DataRow = dsReport.Tables("ReportParams").Rows(0)
            Dim dReportDateFrom, dReportDateTo, dReportAsAtDate As Date

            If drParam.Table.Columns.IndexOf("DateFrom") >= 0 Then dReportDateFrom = Convert.ToDateTime(drParam("DateFrom"))
            If drParam.Table.Columns.IndexOf("DateTo") >= 0 Then dReportDateTo = Convert.ToDateTime(drParam("DateTo"))
            If drParam.Table.Columns.IndexOf("AsAtDate") >= 0 Then dReportAsAtDate = Convert.ToDateTime(drParam("AsAtDate"))

            ' The report title becomes the file name once the characters that the regex rejects
            ' are swapped for underscores.
            sFileName = DoFileNameAutoCorrection(sReportTitle)

            Dim sDestinationFile As String = String.Format("{0}\{1}{2}", sDestinationDirectory, sFileName, sFileExt)

            'export to PDF
            If Not Directory.Exists(sDestinationDirectory) Then Directory.CreateDirectory(sDestinationDirectory)
            ' The directory is created on the line above, so the export does not fail on a missing
            ' folder.
            RptMaster.ExportDocument(StiExportFormat.Pdf, sDestinationFile, ExportSettings)

            WhatsappHeader.FileNameAttachment = String.Format("{0}{1}", sFileName, sFileExt)
            WhatsappHeader.FileNameAttachment_FullName = sDestinationFile
            'Read File into Byte
            Using fStream = New FileStream(sDestinationFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)

                ' Sizes the array to the file length, which is converted to Integer, and then
                ' fills it with a single Read call.
                ReDim WhatsappHeader.FileAttachment(CInt(fStream.Length) - 1)
                fStream.Read(WhatsappHeader.FileAttachment, 0, CType(fStream.Length, Integer))
                fStream.Close()
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each character listed in the regex class with an underscore and keeps every other
    ''' character, spaces included.
    ''' </summary>
    Private Function DoFileNameAutoCorrection(ByVal paramFileName As String) As String
        DoFileNameAutoCorrection = String.Empty
        ' The class covers backslash, tilde, hash, percent, ampersand, asterisk, braces, slash,
        ' colon, angle brackets, question mark, pipe, double quote and hyphen. For example, Sales:
        ' Q1/Q2-East becomes Sales_ Q1_Q2_East.
        Dim regexSearch As String = "[\\~#%&*{}/:<>?|\""" + """-]" 'regex pattern
        Dim regexReplace As String = "_" 'replace "\" & ":" & "<" & ">" & "|" & "*" & "?" with "_"
        Dim sPattern As String = paramFileName
        Dim oRegEx As New Text.RegularExpressions.Regex(regexSearch)
        DoFileNameAutoCorrection = oRegEx.Replace(sPattern, regexReplace)
        Return DoFileNameAutoCorrection
    End Function

    ''' <summary>
    ''' Fills the four placeholders from the header's own fields, not from the ReportParams table.
    ''' For example, {Report_Title} as at {Report_AsAtDate} with the title Stock gives Stock as at,
    ''' followed by the header's as-at date written as yyyy-MM-dd.
    ''' </summary>
    Private Function DoReportMailMergeData(ByVal paramContent As String) As String
        DoReportMailMergeData = paramContent
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_Title}", WhatsappHeader.ReportTitle)
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_DateFrom}", WhatsappHeader.Report_DateFrom.ToString("yyyy-MM-dd"))
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_DateTo}", WhatsappHeader.Report_DateTo.ToString("yyyy-MM-dd"))
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_AsAtDate}", WhatsappHeader.Report_AsAtDate.ToString("yyyy-MM-dd"))
        Return DoReportMailMergeData
    End Function

#End Region

#Region "Submit Whatsapp application"

    ''' <summary>
    ''' Waits for each send to finish, so the caller records the schedule only after the numbers
    ''' were sent to, and an exception raised here reaches the caller.
    ''' </summary>
    Public Sub DoReport_SendWhatsapp()

        Try
            ' The merge runs once, and every number receives the same text.
            Dim BodyMessage As String = DoReportMailMergeData(WhatsappHeader.WhatsAppMessageBodyText)

            Try

                Dim recipientNumList As New List(Of String)()
                Dim intCountRecipient As Integer = 1

                'Cater For list of whatsapp number in WhatsApp_TO
                If WhatsappHeader.Whatsapp_TO <> String.Empty Then
                    ' Commas become semicolons and spaces are removed before splitting, so 111,
                    ' 222;;333 yields 111, 222 and 333, with the empty piece skipped.
                    For Each strNumList As String In WhatsappHeader.Whatsapp_TO.Replace(",", ";").Replace(" ", "").Split(";")
                        If Not String.IsNullOrEmpty(strNumList) Then
                            recipientNumList.Add(strNumList)
                            intCountRecipient += 1
                        End If
                    Next
                End If

                'Cater for whatsapp distribution in whatsapp recipient.
                If WhatsappRecipients.Count > 0 Then
                    ' Numbers are not deduplicated, so a number found both in Whatsapp_TO and in a
                    ' recipient receives the message twice.
                    For Each eachRecipient As SmartWhatsappScheduleRecipient In WhatsappRecipients
                        For Each strWhatsappNum As String In eachRecipient.Whatsapp.Replace(",", ";").Replace(" ", "").Split(";")
                            If Not String.IsNullOrEmpty(strWhatsappNum) Then
                                recipientNumList.Add(strWhatsappNum)
                                intCountRecipient += 1
                            End If
                        Next
                        intCountRecipient += 1
                    Next
                End If
                Dim oSendWhatsappResult As SendWhatsappResponse = Nothing
                For Each eachWhatsappNum As String In recipientNumList
                    ' Each send runs on the thread pool and is waited for here, so the numbers are
                    ' sent one at a time in list order.
                    oSendWhatsappResult = Task.Run(Function() DoSendAsync(_oSqlConn, WhatsappHeader.FileNameAttachment_FullName, BodyMessage, eachWhatsappNum)).GetAwaiter().GetResult()

                    ' DoSendAsync reports problems through isSuccess instead of throwing, so this
                    ' check is where a failed send becomes an exception.
                    If oSendWhatsappResult.isSuccess = False Then
                        Dim errorMessage As String = $"Failed to send whatsapp to the number [{eachWhatsappNum}]"
                        oSendWhatsappResult.responseMessage = $"{errorMessage}{vbCrLf}Message:{oSendWhatsappResult.responseMessage}"

                        ' The first failure is thrown, as a failed e-mail send is, so later numbers
                        ' receive nothing and the caller records the schedule as failed.
                        Throw New Exception(oSendWhatsappResult.responseMessage)
                    End If
                Next

                ' Stores the merged text back on the header once every number was sent to.
                WhatsappHeader.WhatsAppMessageBodyText = BodyMessage
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends one message with its attachment to one number and always returns a response object. A
    ''' disabled feature, missing store settings, a non-success HTTP status and any exception all
    ''' come back as isSuccess False with a message.
    ''' </summary>
    Public Async Function DoSendAsync(oConn As SqlConnection, AttachmentFilePath As String, BodyMessage As String, RecipientContactNum As String, Optional onlyUseAPI As Boolean = False) As Task(Of SendWhatsappResponse)

        Try
            ' Returns before touching the database when the company has scheduled WhatsApp turned
            ' off.
            If _isEnableWhatsAppSchedule = False Then
                Dim whatsappResponseMessage As String = "Whatsapp Feature not enable."
                Return New SendWhatsappResponse(False, whatsappResponseMessage)
            End If

            ' Loads the store settings through the given connection; without them no request is
            ' built.
            Dim oWhatsAppSuduSetting As New WhatsAppSuduSettings(oConn)

            If oWhatsAppSuduSetting.IsSettingsFound = False Then
                Dim whatsappResponseMessage As String = "Kindly setup the WhatsApp Store Settings before proceed to send whatsapp by API."
                Return New SendWhatsappResponse(False, whatsappResponseMessage)
            End If

            Dim oNewSuduSendWhatsappRequest As New SuduSendWhatsAppRequest(oConn, String.Empty, AttachmentFilePath, BodyMessage, RecipientContactNum)
            If oNewSuduSendWhatsappRequest Is Nothing Then GoTo FailEnd

            ' Blocks on the request through Result, while the body read below is awaited.
            Dim oResponseMessage As HttpResponseMessage = oNewSuduSendWhatsappRequest.DoRequestAsync.Result
            If oResponseMessage Is Nothing Then GoTo FailEnd

            Dim responseData As String = Await oResponseMessage.Content.ReadAsStringAsync()
            ' An empty message means success. On a failure status the response body is returned,
            ' or the fixed text when the body is empty, so a 400 with no body gives Send Whatsapp
            ' Incomplete.
            Dim responseMessage As String = IIf(oResponseMessage.IsSuccessStatusCode, "", IIf(String.IsNullOrEmpty(responseData), "Send Whatsapp Incomplete.", responseData))
            Return New SendWhatsappResponse(oResponseMessage.IsSuccessStatusCode, responseMessage)

' Reaching this label via GoTo returns a failed response with a fixed text.
FailEnd:
            Return New SendWhatsappResponse(False, "Send Whatsapp Incomplete.")
        Catch ex As Exception
            ' An exception becomes a failed response carrying its message, which the caller then
            ' wraps with the number it was sending to.
            Return New SendWhatsappResponse(False, ex.Message)
        End Try

    End Function

#End Region


End Class
