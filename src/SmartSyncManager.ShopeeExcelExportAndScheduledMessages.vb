' Exports Shopee product rows to one Excel workbook per store, and sends due scheduled emails and
' WhatsApp messages. The export runs a caller-supplied SQL script, splits the rows by
' AcShopeeStoreID and fills a FlexCel template once for each store. Each send method opens its own
' connection and fetches the pending schedule rows due at the current time. For each row it builds
' a schedule manager and feeds it recipients, data-source definitions, company and user profile
' tables and each data-source query result, in that order, before building and sending the report.
' It then writes a SUCCESS or FAILED state back to the matching schedule detail row, so a failing
' item is recorded and the loop moves on.
Imports System.Data.SqlClient
Imports FlexCel.Report
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Web
Imports System.Windows.Forms
Imports BoostApiRequest
Imports BoostApiSDK

Partial Public Class SmartSyncManager




    ''' <summary>
    ''' Returns an empty string when the export completes; otherwise it returns the message of the
    ''' first exception, and no files are written for stores after the one that failed. The caller
    ''' owns the open connection passed in; it is not opened or closed here.
    ''' </summary>
    Public Function DoProcess_Export_Shopee_Products_To_Excel(paramExportScript As String, paramConnection As SqlConnection) As String
        Dim conn As SqlConnection = paramConnection
        Dim sqlSelect As String = paramExportScript
        Dim errorLog As New Text.StringBuilder

        Try
            ' The log entry is the title, two line breaks, then the full script, so the exact SQL
            ' that ran can be recovered from the log.
            DoAddLog(String.Format("Executing Export Data (Excel): {1}...{0}{0}{2}", vbCrLf, "Export Shopee Products to Excel", sqlSelect))
            Using da As New SqlDataAdapter(sqlSelect, conn)
                ' A new command replaces the adapter's default select command so the 600-second
                ' timeout applies; the script text and connection are the same ones the adapter
                ' was built with.
                Dim cmd As New SqlCommand
                cmd.Connection = conn
                cmd.CommandTimeout = 600
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sqlSelect
                da.SelectCommand = cmd

                Dim dt As New DataTable
                ' Every product for every store is loaded in one query; the per-store split
                ' happens in memory below.
                da.Fill(dt)

                Dim templateFile As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Shopee\ShopeeProducts.xls")
                Dim report As New FlexCelReport(True)
                Dim outputFile As String = String.Empty
                dt.TableName = "ShopeeProducts"
                Dim reportTableName As String = "Shopee"

                ' ToTable with distinct = True gives one row per AcShopeeStoreID value, so the
                ' loop runs once per store. For example, rows for stores A, A, B give two passes,
                ' writing "(A) Shopee Products.xlsx" and "(B) Shopee Products.xlsx".
                For Each drStore As DataRow In dt.DefaultView.ToTable(True, New String() {"AcShopeeStoreID"}).Rows
                    Dim storeID As String = drStore("AcShopeeStoreID").ToString()
                    ' The filter quotes the ID as a string literal in DataTable expression syntax,
                    ' so it matches on the column's text value.
                    Dim storeFilter As String = String.Format("AcShopeeStoreID = '{0}'", storeID)
                    ' Clone copies only the schema, so dtStore starts empty with the same columns
                    ' and ImportRow can copy the matching rows across unchanged.
                    Dim dtStore As DataTable = dt.Clone()
                    For Each drProduct As DataRow In dt.Select(storeFilter)
                        dtStore.ImportRow(drProduct)
                    Next

                    ' The table is registered under the name "Shopee" on each pass, so the
                    ' template must refer to its data band by that name, not by the
                    ' "ShopeeProducts" name set on the full table.
                    report.AddTable(reportTableName, dtStore)
                    ' Output goes into the template folder, with the store ID in brackets at the
                    ' front of the file name; an existing file with that name is overwritten on
                    ' the next run for the same store.
                    outputFile = String.Format("{0}\Export Template\Marketplace\Shopee\({1}) Shopee Products.xlsx", Application.StartupPath, storeID)
                    ' The path set here is the one passed to Run, replacing the value given to
                    ' templateFile above.
                    templateFile = String.Format("{0}\Export Template\Marketplace\Shopee\{1}", Application.StartupPath, "ShopeeProductTemplate.xls")
                    report.Run(templateFile, outputFile)
                    ' Pumps pending UI messages between stores so the form stays responsive during
                    ' a long export.
                    Application.DoEvents()
                Next
            End Using
        Catch ex As Exception
            ' Only the message is kept; the exception ends the loop, so stores not yet reached get
            ' no file.
            errorLog.AppendLine(ex.Message)
        End Try

        ' Callers can treat an empty result as success and any other text as the error to show or
        ' log.
        Return errorLog.ToString
    End Function

#Region "SCHEDULE MANAGER"

    ''' <summary>
    ''' Returns True only if the pending list was fetched and no item failed. A failure on one item
    ''' is recorded against that item and the loop continues. An exception outside the per-item Try,
    ''' such as in the manager constructor or while recording a failure, stops the remaining items.
    ''' </summary>
    Public Function DoProcess_Send_Scheduled_Emails() As Boolean
        Dim result As Boolean = False

        'Get Pending Records (6)
        Dim sqlSelect As String
        Dim dt As New DataTable

        ' The connection is created and opened here, used for every query and update of every
        ' item, and closed in the Finally block.
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            sqlSelect = "EXEC pfGetPendingScheduledEmail @ScheduleDateTime"
            Using da As New SqlDataAdapter(sqlSelect, conn)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.CommandTimeout = 600
                ' The current time is passed as the cut-off, so the procedure decides which
                ' schedules count as due at this moment.
                da.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                da.Fill(dt)
            End Using

            ' Set as soon as the pending list loads, so an empty list still returns True; a later
            ' item failure sets it back to False.
            result = True

            Dim iCounter As Integer = 0
            Dim iTotalCount As Integer = dt.Rows.Count()

            ' The progress bar maximum equals the number of pending rows and advances by one per
            ' row before that row's work starts.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = iTotalCount
            For Each dr1 As DataRow In dt.Rows
                Dim AcCompanyID As String = dr1.Item("AcCompanyID").ToString
                Dim AcEmailScheduleMID As String = dr1.Item("AcEmailScheduleMID").ToString()
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(dr1.Item("ScheduleDateTime"))
                Dim ReportTitle As String = CStr(dr1.Item("ReportTitle").ToString)
                ' The flag is True only for the exact text "Y"; any other value, including null
                ' read as an empty string, means an email with no master data is not sent.
                Dim EnableEmailSendWithEmptyData As Boolean = CBool(IIf(dr1.Item("EnableEmailSendWithEmptyData").ToString = "Y", True, False))

                ' Starts False for each row and becomes True only when the data source named
                ' "MasterData" returns at least one row in step 6.
                Dim bIsEmailSent As Boolean = False

                ' Captured once per item so that the process date, process time and send start all
                ' carry the same instant; only the send end time is read again when the record is
                ' saved.
                Dim dtNow = Now()

                iCounter = iCounter + 1
                lblProgress.Text = $"Sending scheduled email: {AcEmailScheduleMID} scheduled on {ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{ReportTitle}]...[{iCounter.ToString()}/{iTotalCount.ToString()}]"
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                ' The manager is built from the pending row and shares this open connection. Every
                ' later step reads its keys from EmailHeader rather than from the local variables
                ' above.
                Dim rptManager = New SmartEmailScheduleManager(dr1, conn)
                Try
                    DoAddLog("  Preparing email recipients...[1/10]")
                    Dim sqlSelect4 = "EXEC pfGetPendingScheduledEmailRecipient @AcEmailScheduleMID, @AcCompanyID"
                    Dim dtx4 As New DataTable

                    Using da4 As New SqlDataAdapter(sqlSelect4, conn)
                        da4.SelectCommand.CommandType = CommandType.Text
                        da4.SelectCommand.CommandTimeout = 600
                        ' Recipients are looked up by schedule ID and company, taken from the
                        ' manager's header so they match the row the manager was built from.
                        da4.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", rptManager.EmailHeader.AcEmailScheduleMID)
                        da4.SelectCommand.Parameters.AddWithValue("AcCompanyID", rptManager.EmailHeader.AcCompanyID)
                        da4.Fill(dtx4)
                    End Using
                    rptManager.DoAddEmailRecipients(dtx4)

                    DoAddLog("  Preparing email data sources...[2/10]")
                    Dim sqlSelect5 = "EXEC pfGetPendingScheduledEmailReportDataSource @AcEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dtx5 As New DataTable

                    Using da5 As New SqlDataAdapter(sqlSelect5, conn)
                        da5.SelectCommand.CommandType = CommandType.Text
                        da5.SelectCommand.CommandTimeout = 600
                        da5.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", rptManager.EmailHeader.AcEmailScheduleMID)
                        da5.SelectCommand.Parameters.AddWithValue("ItemNo", rptManager.EmailHeader.ItemNo)
                        da5.SelectCommand.Parameters.AddWithValue("AcCompanyID", rptManager.EmailHeader.AcCompanyID)
                        da5.Fill(dtx5)
                    End Using
                    rptManager.DoAddEmailReportDataSources(dtx5)

                    DoAddLog("  Preparing report dataset (Company Profile)...[3/10]")
                    Dim sqlSelect8 = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtx8 As New DataTable

                    Using da8 As New SqlDataAdapter(sqlSelect8, conn)
                        da8.SelectCommand.CommandType = CommandType.Text
                        da8.SelectCommand.CommandTimeout = 600
                        da8.SelectCommand.Parameters.AddWithValue("AcCompanyID", rptManager.EmailHeader.AcCompanyID)
                        da8.Fill(dtx8)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[4/10]")
                    Dim sqlSelect9 = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtx9 As New DataTable

                    Using da9 As New SqlDataAdapter(sqlSelect9, conn)
                        da9.SelectCommand.CommandType = CommandType.Text
                        da9.SelectCommand.CommandTimeout = 600
                        da9.SelectCommand.Parameters.AddWithValue("AcUserID", rptManager.EmailHeader.AcUserID)
                        da9.Fill(dtx9)
                    End Using

                    ' The profile tables are added under the names "Company Profile" and "User
                    ' Profile", which the report template can refer to.
                    rptManager.DoAddReportData_CompanyProfile(dtx8, "Company Profile")
                    rptManager.DoAddReportData_UserProfile(dtx9, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[5/10]")
                    rptManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[6/10]")
                    ' Each data-source definition loaded in step 2 is run in turn. The entry named
                    ' "ReportParams" is left out of this loop, so its query is never run here.
                    For Each itm6 In rptManager.EmailReportDataSource
                        If Not (itm6.DataSourceName.Equals("ReportParams")) Then
                            Dim dtx6 As New DataTable

                            ' The stored query text runs as-is with no parameters, on the shared
                            ' connection, with the same 600-second timeout.
                            Dim sqlSelect6 = itm6.DataSourceQuery
                            Using da6 As New SqlDataAdapter(sqlSelect6, conn)
                                da6.SelectCommand.CommandType = CommandType.Text
                                da6.SelectCommand.CommandTimeout = 600
                                da6.Fill(dtx6)
                            End Using

                            ' Only the source named exactly "MasterData" (case-sensitive) decides
                            ' whether there is data to send; rows in other sources do not count.
                            If itm6.DataSourceName.Equals("MasterData") Then
                                If dtx6.Rows.Count > 0 Then
                                    bIsEmailSent = True
                                End If
                            End If

                            ' Every queried source is added under its own DataSourceName,
                            ' including empty ones, so the report always gets each table it
                            ' expects.
                            rptManager.DoAddReportData(dtx6, itm6.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[7/10]")
                    rptManager.DoReport_Build()

                    DoAddLog("  Sending email...[8/10]")
                    ' Both the empty-data setting and the data check go to the manager, which
                    ' decides whether the email actually goes out.
                    rptManager.DoReport_SendEmail(EnableEmailSendWithEmptyData, bIsEmailSent)

                    DoAddLog("  Saving record state...[9/10]")
                    Dim dtu10 As New DataTable
                    ' The detail row is read back by schedule ID and item number so it can be
                    ' updated through a command builder, not hand-written UPDATE SQL.
                    Dim sqlSelectu10 = "SELECT * FROM AcEmailScheduleD WHERE AcEmailScheduleMID = @AcEmailScheduleMID AND ItemNo = @ItemNo"
                    Using dau10 As New SqlDataAdapter(sqlSelectu10, conn)
                        dau10.SelectCommand.CommandType = CommandType.Text
                        dau10.SelectCommand.CommandTimeout = 600
                        dau10.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", rptManager.EmailHeader.AcEmailScheduleMID)
                        dau10.SelectCommand.Parameters.AddWithValue("ItemNo", rptManager.EmailHeader.ItemNo)
                        ' The builder derives the UPDATE command from this SELECT when Update is
                        ' called, so the selected table must expose a primary key or unique column
                        ' for that to work.
                        Dim cbu10 As New SqlCommandBuilder(dau10)
                        dau10.Fill(dtu10)
                        ' If no detail row matches, nothing is saved and the item still logs as
                        ' completed.
                        If dtu10.Rows.Count > 0 Then
                            Dim dru10 As DataRow = dtu10.Rows(0)

                            ' The attachment name is cut to its first 100 characters before
                            ' saving; for example, a 130-character name is stored as characters 1
                            ' to 100 and the rest is dropped.
                            If rptManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                dru10("FileNameAttachment") = rptManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                dru10("FileNameAttachment") = rptManager.EmailHeader.FileNameAttachment
                            End If
                            dru10("EmailSubject") = rptManager.EmailHeader.EmailSubject
                            dru10("EmailMessageBodyMode") = rptManager.EmailHeader.EmailMessageBodyMode
                            dru10("EmailMessageBodyPlainText") = rptManager.EmailHeader.EmailMessageBodyPlainText
                            dru10("EmailMessageBodyHTML") = rptManager.EmailHeader.EmailMessageBodyHTML
                            ' The status is SUCCESS even when no email went out because the data
                            ' was empty; only the log text below tells the two cases apart.
                            dru10("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString()
                            dru10("EmailProcessBy") = "PROCESS MANAGER"
                            ' The method records whether this run was started automatically or by
                            ' hand, based on the class's trigger setting.
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto Then
                                dru10("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString()
                            Else
                                dru10("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString()
                            End If
                            dru10("EmailProcessDate") = dtNow.Date
                            dru10("EmailProcessDateTime") = dtNow
                            dru10("EmailSendStartDate") = dtNow
                            ' Read again here rather than reusing dtNow, so the gap between start
                            ' and end covers the build and send time.
                            dru10("EmailSendEndDate") = Now()
                            ' With the flag off and no MasterData rows, the log reads "No email
                            ' sent due to empty data."; in every other case it reads "Email sent
                            ' successfully."
                            If EnableEmailSendWithEmptyData Then
                                dru10("EmailProcessLog") = "Email sent successfully."
                            Else
                                If bIsEmailSent Then
                                    dru10("EmailProcessLog") = "Email sent successfully."
                                Else
                                    dru10("EmailProcessLog") = "No email sent due to empty data."
                                End If
                            End If
                            ' A successful run resets the retry counter to zero, whatever it was
                            ' before.
                            dru10("EmailRetrySendCount") = 0
                            dru10("AcEmailBatchID") = rptManager.EmailHeader.FileBatchID

                            dau10.Update(dtu10)
                        End If
                    End Using

                    DoAddLog("  Process completed.[10/10]")
                Catch ex As Exception
                    ' The overall result becomes False, but the loop goes on to the next pending
                    ' item after the failure is recorded.
                    result = False
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                    ' The same detail row is reloaded fresh, so the failure state is written over
                    ' whatever the database holds now.
                    Dim dtu99 As New DataTable
                    Dim sqlSelectu99 = "SELECT * FROM AcEmailScheduleD WHERE AcEmailScheduleMID = @AcEmailScheduleMID AND ItemNo = @ItemNo"
                    Using dau99 As New SqlDataAdapter(sqlSelectu99, conn)
                        dau99.SelectCommand.CommandType = CommandType.Text
                        dau99.SelectCommand.CommandTimeout = 600
                        dau99.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", rptManager.EmailHeader.AcEmailScheduleMID)
                        dau99.SelectCommand.Parameters.AddWithValue("ItemNo", rptManager.EmailHeader.ItemNo)
                        Dim cbu99 As New SqlCommandBuilder(dau99)
                        dau99.Fill(dtu99)
                        If dtu99.Rows.Count > 0 Then
                            Dim dru99 As DataRow = dtu99.Rows(0)

                            ' The header's attachment name is used without a Nothing check on this
                            ' path, so a header with no name raises an exception here that escapes
                            ' to the outer Catch and ends the loop.
                            If rptManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                dru99("FileNameAttachment") = rptManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                dru99("FileNameAttachment") = rptManager.EmailHeader.FileNameAttachment
                            End If
                            dru99("EmailSubject") = rptManager.EmailHeader.EmailSubject
                            dru99("EmailMessageBodyMode") = rptManager.EmailHeader.EmailMessageBodyMode
                            dru99("EmailMessageBodyPlainText") = rptManager.EmailHeader.EmailMessageBodyPlainText
                            dru99("EmailMessageBodyHTML") = rptManager.EmailHeader.EmailMessageBodyHTML
                            dru99("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString()
                            dru99("EmailProcessBy") = "PROCESS MANAGER"
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto Then
                                dru99("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString()
                            Else
                                dru99("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString()
                            End If
                            dru99("EmailProcessDate") = dtNow.Date
                            dru99("EmailProcessDateTime") = dtNow
                            dru99("EmailSendStartDate") = dtNow
                            dru99("EmailSendEndDate") = Now()
                            ' The exception message is stored after a fixed prefix, so the failure
                            ' reason stays on the record after the run ends.
                            dru99("EmailProcessLog") = $"Process failed. {ex.Message}"
                            ' The stored count is read and incremented, so each failed run adds
                            ' one; for example, a row at 2 becomes 3.
                            dru99("EmailRetrySendCount") = Convert.ToInt32(dru99("EmailRetrySendCount")) + 1
                            dru99("AcEmailBatchID") = rptManager.EmailHeader.FileBatchID

                            dau99.Update(dtu99)
                        End If
                    End Using
                End Try
            Next
        Catch ex As Exception
            ' Reached when the connection, the pending fetch or a per-item step outside the inner
            ' Try throws; the items after that point are not processed.
            result = False
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Runs on every path, so the connection is closed and the progress label reset to "-"
            ' even after a failure.
            conn.Close()
            lblProgress.Text = "-"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Follows the same fetch, build, send and record sequence as the email method, but has no
    ''' empty-data rule: every data source is queried and a successful item is always logged as
    ''' sent.
    ''' </summary>
    Public Function DoProcess_Send_Scheduled_Whatsapp() As Boolean
        Dim result As Boolean = False

        'Get Pending Records (6)
        Dim sqlSelect As String
        Dim dt As New DataTable

        ' Uses its own connection, separate from the email method, opened here and closed in the
        ' Finally block.
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            sqlSelect = "EXEC pfGetPendingScheduledWhatsapp @ScheduleDateTime"
            Using da As New SqlDataAdapter(sqlSelect, conn)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.CommandTimeout = 600
                ' The current time is the cut-off passed to the procedure that selects due
                ' WhatsApp schedules.
                da.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                da.Fill(dt)
            End Using

            ' An empty pending list still returns True; any item failure later sets this to False.
            result = True

            Dim iCounter As Integer = 0
            Dim iTotalCount As Integer = dt.Rows.Count()

            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = iTotalCount
            For Each dr1 As DataRow In dt.Rows
                Dim AcCompanyID As String = dr1.Item("AcCompanyID").ToString
                Dim AcWhatsappScheduleMID As String = dr1.Item("AcWhatsappScheduleMID").ToString()
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(dr1.Item("ScheduleDateTime"))
                Dim ReportTitle As String = CStr(dr1.Item("ReportTitle").ToString)

                ' One instant per item, shared by the process date, process time and send start
                ' columns.
                Dim dtNow = Now()

                iCounter = iCounter + 1
                lblProgress.Text = $"Sending scheduled Whatsapp: {AcWhatsappScheduleMID} scheduled on {ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{ReportTitle}]...[{iCounter.ToString()}/{iTotalCount.ToString()}]"
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                ' Unlike the email manager, this one takes the company ID separately as well as
                ' the connection and the pending row.
                Dim rptManager = New SmartWhatsappScheduleManager(AcCompanyID, conn, dr1)
                Try
                    DoAddLog("  Preparing Whatsapp recipients...[1/10]")
                    Dim sqlSelect4 = "EXEC pfGetPendingScheduledWhatsappRecipient @AcWhatsappScheduleMID, @AcCompanyID"
                    Dim dtx4 As New DataTable

                    Using da4 As New SqlDataAdapter(sqlSelect4, conn)
                        da4.SelectCommand.CommandType = CommandType.Text
                        da4.SelectCommand.CommandTimeout = 600
                        da4.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", rptManager.WhatsappHeader.AcWhatsappScheduleMID)
                        da4.SelectCommand.Parameters.AddWithValue("AcCompanyID", rptManager.WhatsappHeader.AcCompanyID)
                        da4.Fill(dtx4)
                    End Using
                    rptManager.DoAddWhatsappRecipients(dtx4)

                    DoAddLog("  Preparing Whatsapp data sources...[2/10]")
                    Dim sqlSelect5 = "EXEC pfGetPendingScheduledWhatsappReportDataSource @AcWhatsappScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dtx5 As New DataTable

                    Using da5 As New SqlDataAdapter(sqlSelect5, conn)
                        da5.SelectCommand.CommandType = CommandType.Text
                        da5.SelectCommand.CommandTimeout = 600
                        da5.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", rptManager.WhatsappHeader.AcWhatsappScheduleMID)
                        da5.SelectCommand.Parameters.AddWithValue("ItemNo", rptManager.WhatsappHeader.ItemNo)
                        da5.SelectCommand.Parameters.AddWithValue("AcCompanyID", rptManager.WhatsappHeader.AcCompanyID)
                        da5.Fill(dtx5)
                    End Using
                    rptManager.DoAddWhatsappReportDataSources(dtx5)

                    DoAddLog("  Preparing report dataset (Company Profile)...[3/10]")
                    Dim sqlSelect8 = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtx8 As New DataTable

                    Using da8 As New SqlDataAdapter(sqlSelect8, conn)
                        da8.SelectCommand.CommandType = CommandType.Text
                        da8.SelectCommand.CommandTimeout = 600
                        da8.SelectCommand.Parameters.AddWithValue("AcCompanyID", rptManager.WhatsappHeader.AcCompanyID)
                        da8.Fill(dtx8)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[4/10]")
                    Dim sqlSelect9 = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtx9 As New DataTable

                    Using da9 As New SqlDataAdapter(sqlSelect9, conn)
                        da9.SelectCommand.CommandType = CommandType.Text
                        da9.SelectCommand.CommandTimeout = 600
                        da9.SelectCommand.Parameters.AddWithValue("AcUserID", rptManager.WhatsappHeader.AcUserID)
                        da9.Fill(dtx9)
                    End Using

                    rptManager.DoAddReportData_CompanyProfile(dtx8, "Company Profile")
                    rptManager.DoAddReportData_UserProfile(dtx9, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[5/10]")
                    rptManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[6/10]")
                    ' Every definition except "ReportParams" is queried; no source here decides
                    ' whether the message is sent.
                    For Each itm6 In rptManager.WhatsappReportDataSource
                        If Not (itm6.DataSourceName.Equals("ReportParams")) Then
                            Dim dtx6 As New DataTable

                            ' The stored query runs unparameterised on the shared connection with
                            ' a 600-second timeout.
                            Dim sqlSelect6 = itm6.DataSourceQuery
                            Using da6 As New SqlDataAdapter(sqlSelect6, conn)
                                da6.SelectCommand.CommandType = CommandType.Text
                                da6.SelectCommand.CommandTimeout = 600
                                da6.Fill(dtx6)
                            End Using

                            rptManager.DoAddReportData(dtx6, itm6.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[7/10]")
                    rptManager.DoReport_Build()

                    DoAddLog("  Sending Whatsapp...[8/10]")
                    ' The send takes no arguments, so whether a message goes out is decided by the
                    ' manager alone.
                    rptManager.DoReport_SendWhatsapp()

                    DoAddLog("  Saving record state...[9/10]")
                    Dim dtu10 As New DataTable
                    ' The WhatsApp detail row is reloaded by schedule ID and item number so a
                    ' command builder can write it back.
                    Dim sqlSelectu10 = "SELECT * FROM AcWhatsappScheduleD WHERE AcWhatsappScheduleMID = @AcWhatsappScheduleMID AND ItemNo = @ItemNo"
                    Using dau10 As New SqlDataAdapter(sqlSelectu10, conn)
                        dau10.SelectCommand.CommandType = CommandType.Text
                        dau10.SelectCommand.CommandTimeout = 600
                        dau10.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", rptManager.WhatsappHeader.AcWhatsappScheduleMID)
                        dau10.SelectCommand.Parameters.AddWithValue("ItemNo", rptManager.WhatsappHeader.ItemNo)
                        ' The UPDATE command is derived from this SELECT when Update runs, which
                        ' needs a key column in the selected table.
                        Dim cbu10 As New SqlCommandBuilder(dau10)
                        dau10.Fill(dtu10)
                        If dtu10.Rows.Count > 0 Then
                            Dim dru10 As DataRow = dtu10.Rows(0)

                            ' Attachment names longer than 100 characters are cut to the first 100
                            ' before saving.
                            If rptManager.WhatsappHeader.FileNameAttachment.Length > 100 Then
                                dru10("FileNameAttachment") = rptManager.WhatsappHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                dru10("FileNameAttachment") = rptManager.WhatsappHeader.FileNameAttachment
                            End If
                            ' The header's message text is saved into the plain-text body column.
                            dru10("WhatsAppMessageBodyPlainText") = rptManager.WhatsappHeader.WhatsAppMessageBodyText
                            dru10("WhatsappProcessStatus") = SmartWhatsappScheduleManager.SystemWhatsappProcessStatus.SUCCESS.ToString()
                            dru10("WhatsappProcessBy") = "PROCESS MANAGER"
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto Then
                                dru10("WhatsappProcessMethod") = SmartWhatsappScheduleManager.SystemWhatsappProcessMethod.AUTO.ToString()
                            Else
                                dru10("WhatsappProcessMethod") = SmartWhatsappScheduleManager.SystemWhatsappProcessMethod.MANUAL.ToString()
                            End If
                            dru10("WhatsappProcessDate") = dtNow.Date
                            dru10("WhatsappProcessDateTime") = dtNow
                            dru10("WhatsappSendStartDate") = dtNow
                            dru10("WhatsappSendEndDate") = Now()
                            ' The success log text is fixed, since this path has no empty-data
                            ' case.
                            dru10("WhatsappProcessLog") = "Whatsapp sent successfully."
                            ' Success resets the retry counter to zero.
                            dru10("WhatsappRetrySendCount") = 0
                            dru10("AcWhatsappBatchID") = rptManager.WhatsappHeader.FileBatchID

                            dau10.Update(dtu10)
                        End If
                    End Using

                    DoAddLog("  Process completed.[10/10]")
                Catch ex As Exception
                    ' The failure is logged and kept in SyncErrorLog, then recorded on the detail
                    ' row; the loop continues with the next item.
                    result = False
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                    Dim dtu99 As New DataTable
                    Dim sqlSelectu99 = "SELECT * FROM AcWhatsappScheduleD WHERE AcWhatsappScheduleMID = @AcWhatsappScheduleMID AND ItemNo = @ItemNo"
                    Using dau99 As New SqlDataAdapter(sqlSelectu99, conn)
                        dau99.SelectCommand.CommandType = CommandType.Text
                        dau99.SelectCommand.CommandTimeout = 600
                        dau99.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", rptManager.WhatsappHeader.AcWhatsappScheduleMID)
                        dau99.SelectCommand.Parameters.AddWithValue("ItemNo", rptManager.WhatsappHeader.ItemNo)
                        Dim cbu99 As New SqlCommandBuilder(dau99)
                        dau99.Fill(dtu99)
                        If dtu99.Rows.Count > 0 Then
                            Dim dru99 As DataRow = dtu99.Rows(0)

                            ' The IsNot Nothing check lets a header with no attachment name skip
                            ' the Substring call, so recording the failure does not throw at this
                            ' point.
                            If rptManager.WhatsappHeader.FileNameAttachment IsNot Nothing AndAlso rptManager.WhatsappHeader.FileNameAttachment.Length > 100 Then
                                dru99("FileNameAttachment") = rptManager.WhatsappHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                dru99("FileNameAttachment") = rptManager.WhatsappHeader.FileNameAttachment
                            End If
                            dru99("WhatsAppMessageBodyPlainText") = rptManager.WhatsappHeader.WhatsAppMessageBodyText
                            dru99("WhatsappProcessStatus") = SmartWhatsappScheduleManager.SystemWhatsappProcessStatus.FAILED.ToString()
                            dru99("WhatsappProcessBy") = "PROCESS MANAGER"
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto Then
                                dru99("WhatsappProcessMethod") = SmartWhatsappScheduleManager.SystemWhatsappProcessMethod.AUTO.ToString()
                            Else
                                dru99("WhatsappProcessMethod") = SmartWhatsappScheduleManager.SystemWhatsappProcessMethod.MANUAL.ToString()
                            End If
                            dru99("WhatsappProcessDate") = dtNow.Date
                            dru99("WhatsappProcessDateTime") = dtNow
                            dru99("WhatsappSendStartDate") = dtNow
                            dru99("WhatsappSendEndDate") = Now()
                            ' The exception message is stored with a fixed prefix as the failure
                            ' reason.
                            dru99("WhatsappProcessLog") = $"Process failed. {ex.Message}"
                            ' Adds one to the stored retry count on each failed run; for example,
                            ' 0 becomes 1.
                            dru99("WhatsappRetrySendCount") = Convert.ToInt32(dru99("WhatsappRetrySendCount")) + 1
                            dru99("AcWhatsappBatchID") = rptManager.WhatsappHeader.FileBatchID

                            dau99.Update(dtu99)
                        End If
                    End Using
                End Try
            Next
        Catch ex As Exception
            ' Any exception that reaches here ends the whole run, and no later items are
            ' processed.
            result = False
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Always closes the connection and resets the progress label, whichever path ended the
            ' run.
            conn.Close()
            lblProgress.Text = "-"
        End Try

        Return result
    End Function

#End Region

End Class
