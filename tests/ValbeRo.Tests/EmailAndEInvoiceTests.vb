Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Scheduled report e-mails, e-invoice e-mails, scheduled WhatsApp and the MyInvois e-invoice runs,
''' each through the code its DoProcess uses, against a scripted database, a local mail sink and a
''' local web server standing in for the e-invoice and WhatsApp services.
''' </summary>
<Collection("Company settings cache")>
Public Class EmailAndEInvoiceTests

    ''' <summary>
    ''' An object stored the way the schedules keep it: XML through GenericXmlSerializer, compressed.
    ''' </summary>
    Private Shared Function Stored(Of T)(paramObject As T) As Byte()
        ' The steps run XML, then UTF-8 bytes, then compression, so reading back must decompress
        ' before parsing the XML.
        Return SmartLib.Compress(Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(paramObject)))
    End Function

    ''' <summary>
    ''' One report format shared by every schedule row below. It is built once, since every test
    ''' uses the same layout.
    ''' </summary>
    Private Shared ReadOnly FLayout As Byte() = Stored(New SerializeStiReportFormat With {.ReportFormat = Encoding.UTF8.GetBytes("<StiSerializer><Pages /></StiSerializer>")})

    ''' <summary>
    ''' The ReportParams data set of a schedule: one row with the report's dates.
    ''' </summary>
    Private Shared Function StoredReportParams(paramDate As Date) As Byte()
        ' The data set must be named DSReport.
        Dim dsReport As New DataSet("DSReport")
        dsReport.Tables.Add(JobTestData.NewTable("DateFrom,DateTo", {paramDate, paramDate}))
        ' The table must be called ReportParams. A schedule whose sources lack it cannot be built,
        ' as S3 and W3 show below.
        dsReport.Tables(0).TableName = "ReportParams"
        Return Stored(New SerializeReportDataset With {.DsReport = dsReport})
    End Function

    ''' <summary>
    ''' The company mail setting row (Basic login) that AcCompanyEmailSetting reads.
    ''' </summary>
    Private Shared Function NewMailSetting(paramPort As Integer) As DataTable
        ' SMTP is the local sink on paramPort, with authentication on and SSL off. The sink offers
        ' AUTH PLAIN and accepts any login.
        Return JobTestData.NewTable("AcCompanyEmailSettingID,AcCompanyEmailSettingDesc,CompanyEmailAddress,CompanyEmailName,OutgoingMailServerSMTP,OutgoingMailServerPort,MailServerTimeout,IsEnableAuthentication,LoginUserName,LoginPassword,IsRememberPassword,IsEnableSSL,AuthMethod,AcEmailOAuthClientID,AcEmailOAuthTokenID,AcEmailServiceClientID",
                                    {"M1", "Mail", "mail@acme.test", "Acme Mail", "localhost", paramPort.ToString, "30", "Y", "mailer", "pw", "Y", "N", "Basic", "", "", ""})
    End Function

    ''' <summary>
    ''' The value the UPDATE written by SqlCommandBuilder sets for paramColumn.
    ''' </summary>
    Private Shared Function UpdatedValue(paramUpdate As String, paramColumn As String) As String
        ' The search matches the SET clause's "[column] = @param" text exactly. It returns Nothing
        ' when the statement does not set that column.
        Dim intAt As Integer = paramUpdate.IndexOf("[" & paramColumn & "] = @", StringComparison.Ordinal)
        If intAt < 0 Then Return Nothing
        ' The skip is the column length plus 6, for "[", "]" and " = @". For "[EmailProcessStatus]
        ' = @p3" the skip is 18 + 6 = 24, landing on "p3".
        intAt += paramColumn.Length + 6
        ' Letters and digits are taken up to the first other character, giving the parameter's
        ' name without "@".
        Dim strParam As String = New String(paramUpdate.Skip(intAt).TakeWhile(Function(c) Char.IsLetterOrDigit(c)).ToArray())
        ' The parameter's value is then read from the logged request by name.
        Return JobTestData.ValueOf(paramUpdate, strParam)
    End Function

    <Fact>
    Public Sub ScheduledReportEmail_MailsTheReportToEveryRecipient_SkipsAnEmptyReport_AndRecordsAFailedBuild()
        ' The job runs on this thread under JobUiContext. The report files it writes under the
        ' schedule folder are removed afterwards.
        DoRunAsOnUiThread(
            Sub()
                Using myDb As New ScriptedDatabase(), mySmtp As New SmtpSink(), myProcessor As New SmartTaskProcessor()
                    ' The processor is used only for its controls and log; its timer would start
                    ' queued tasks by itself.
                    myProcessor.tmrTaskExecutor.Enabled = False
                    ' S3 cannot be built (no ReportParams), S1 has data, S2 has none and may not go out empty.
                    Dim strHeader As String = "AcCompanyID,AcEmailScheduleMID,AcEmailScheduleMDesc,AcCompanyEmailSettingID,AcCompanyEmailMessageID,Email_TO,AcObjectID,AcReportFormatID,AcUserID,AcUserName,CompanyEmailAddress,CompanyEmailName,OutgoingMailServerSMTP,OutgoingMailServerPort,MailServerTimeout,IsEnableAuthentication,LoginUserName,LoginPassword,IsEnableSSL," &
                                              "EmailSubject,EmailMessageBodyMode,EmailMessageBodyPlainText,EmailMessageBodyHTML,Email_CC,Email_BCC,ItemNo,ItemDisplaySeq,ScheduleDate,ScheduleDateTime,Report_AsAtDate,Report_DateFrom,Report_DateTo,ReportTitle,ReportFormat,EnableEmailSendWithEmptyData"
                    Dim myRows As New List(Of Object())
                    ' The pending list is given in the order S3, S1, S2. That order fixes the
                    ' order of the three UPDATEs checked below.
                    For Each strSchedule As String In {"S3", "S1", "S2"}
                        ' The rows differ only in schedule ID. Each has two To addresses split by
                        ' a semicolon and placeholders in subject and body. The last column, N,
                        ' forbids sending an empty report.
                        myRows.Add({"C1", strSchedule, "Daily", "M1", "", "boss@acme.test;cfo@acme.test", "RPT-SALES", "F1", "U1", "User One", "mail@acme.test", "Acme Mail", "localhost", mySmtp.Port.ToString, "30", "Y", "mailer", "pw", "N",
                                    "{Report_Title} for {Report_DateFrom}", "PLAIN", "Attached: {Report_Title} ({Report_DateFrom} to {Report_DateTo})", "", "audit@acme.test", "", "1", "1", "2025-03-02", "2025-03-02 08:00", "2025-03-01", "2025-03-01", "2025-03-01", "Sales: Q1/Q2", FLayout, "N"})
                    Next
                    ' Ending the key at " @" sets it apart from the longer procedure names that
                    ' begin with the same text.
                    myDb.Answer("EXEC pfGetPendingScheduledEmail @", JobTestData.NewTable(strHeader, myRows.ToArray()))
                    ' Only S1 has an extra recipient from a recipient group.
                    myDb.Answer("pfGetPendingScheduledEmailRecipient", JobTestData.NewTable("AcEmailScheduleMID,AcEmailScheduleRecipient_ItemNo,AcEmailRecipientD_ItemNo,AcEmailRecipientMID,AcEmailRecipientID,AcEmailRecipientName,Email,AcCompanyID",
                                                                                              {"S1", "1", "1", "R1", "ANN", "Ann", "ann@acme.test", "C1"}))
                    Dim strSources As String = "AcEmailScheduleDReportQueryID,AcEmailScheduleMID,ItemNo,ItemDisplaySeq,Report_AsAtDate,Report_DateFrom,Report_DateTo,DataSourceName,DataSourceQuery,DataSourceQueryPartialBinded,DataSourceQueryRaw,DataSourceObject,AcCompanyID"
                    For Each strSchedule As String In {"S1", "S2", "S3"}
                        ' The MasterData source runs rpt_sales for its own schedule ID.
                        Dim myMaster As Object() = {"Q2", strSchedule, "1", "2", "2025-03-01", "2025-03-01", "2025-03-01", "MasterData", "EXEC rpt_sales '" & strSchedule & "'", "", "", DBNull.Value, "C1"}
                        ' The ReportParams source carries the stored data set in DataSourceObject
                        ' rather than as a query.
                        Dim myParams As Object() = {"Q1", strSchedule, "1", "1", "2025-03-01", "2025-03-01", "2025-03-01", "ReportParams", "", "", "", StoredReportParams(New Date(2025, 3, 1)), "C1"}
                        ' S3 gets only its MasterData source, so its build fails for want of
                        ' ReportParams; S1 and S2 get both.
                        myDb.Answer("pfGetPendingScheduledEmailReportDataSource&&@AcEmailScheduleMID=" & strSchedule, If(strSchedule = "S3", JobTestData.NewTable(strSources, myMaster), JobTestData.NewTable(strSources, myParams, myMaster)))
                    Next
                    ' S1's report query yields one row.
                    myDb.Answer("EXEC rpt_sales 'S1'", JobTestData.NewTable("DocumentNo,Amount", {"INV-1", 10.5D}))
                    ' The shorter key answers the other report queries, S2's included, with the
                    ' same columns and no rows.
                    myDb.Answer("EXEC rpt_sales", JobTestData.NewTable("DocumentNo,Amount"))
                    myDb.Answer("FROM AcCompanyEmailSetting", NewMailSetting(mySmtp.Port))
                    ' The detail row starts READY with retry count 2, so a failure is seen as 2
                    ' rising to 3 and a success as a reset to 0.
                    Dim dtDetail As DataTable = JobTestData.NewTable("AcEmailScheduleMID,ItemNo,FileNameAttachment,EmailSubject,EmailMessageBodyMode,EmailMessageBodyPlainText,EmailMessageBodyHTML,EmailProcessStatus,EmailProcessBy,EmailProcessMethod,EmailProcessDate,EmailProcessDateTime,EmailSendStartDate,EmailSendEndDate,EmailProcessLog,EmailRetrySendCount,AcEmailBatchID",
                                                                     {"S1", 1, DBNull.Value, "", "", "", "", "READY", "", "", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, "", 2, ""})
                    dtDetail.TableName = "AcEmailScheduleD"
                    ' The table is named and keyed as the detail table, so the row written back by
                    ' the job can be found by schedule and item.
                    dtDetail.PrimaryKey = {dtDetail.Columns("AcEmailScheduleMID"), dtDetail.Columns("ItemNo")}
                    myDb.Answer("FROM AcEmailScheduleD", dtDetail)
                    Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
                    drQueue("DBConnectionString") = myDb.ConnectionString
                    ' The manager gets the processor's progress controls and log, and a fresh
                    ' error log.
                    Dim mySync As New SmartSyncManager(drQueue) With {
                        .pbarMaster = myProcessor.pbarMaster, .lblProgress = myProcessor.lblProgress, .mmProcessLog = myProcessor.mmProcessLog, .SyncErrorLog = New StringBuilder}

                    Dim strErrors As String
                    Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                        myConnection.Open()
                        ' The send is asynchronous, and its awaited steps are posted back to this
                        ' thread's context.
                        Dim mySend As Task(Of String) = mySync.DoProcess_Send_Scheduled_Emails_Async(myConnection)
                        ' Pumping runs those posted steps. Without it the task would never
                        ' complete, and 30 seconds caps the wait.
                        DoPumpUntil(Function() mySend.IsCompleted, 30)
                        ' Result is read only after completion, so it does not block.
                        strErrors = mySend.Result
                    End Using

                    ' One mail, for S1: merged subject and body, the To list plus the recipients, the report.
                    Dim strMail As String = mySmtp.Messages.Single()
                    Assert.Contains("MAIL FROM:<mail@acme.test>", strMail)
                    ' The two To addresses, the recipient-group address and the CC address all
                    ' appear as recipients of the one message.
                    For Each strTo As String In {"boss@acme.test", "cfo@acme.test", "ann@acme.test", "audit@acme.test"}
                        Assert.Contains("RCPT TO:<" & strTo & ">", strMail)
                    Next
                    ' The placeholders are filled from the report title and date. The subject
                    ' keeps the colon and slash of the title.
                    Assert.Contains("Subject: Sales: Q1/Q2 for 2025-03-01", strMail)
                    Assert.Contains("Attached: Sales: Q1/Q2 (2025-03-01 to 2025-03-01)", strMail)
                    ' The file name is the title with its colon and slash turned into underscores:
                    ' "Sales: Q1/Q2" gives "Sales_ Q1_Q2.pdf".
                    Assert.Equal("Sales_ Q1_Q2.pdf", AttachmentNameOf(strMail))
                    ' Each schedule's row is updated: S3 failed (retry count raised), S1 sent, S2 held back.
                    Dim myUpdates As List(Of String) = myDb.Requests.Where(Function(r) r.Contains("UPDATE [AcEmailScheduleD]")).ToList()
                    ' S3 failed and its retry count went from 2 to 3. S1 was sent and reset to 0.
                    ' S2 was held back for empty data but is still marked SUCCESS with 0, so it is
                    ' not retried.
                    Assert.Equal({"FAILED 3", "SUCCESS 0", "SUCCESS 0"}, myUpdates.Select(Function(r) UpdatedValue(r, "EmailProcessStatus") & " " & UpdatedValue(r, "EmailRetrySendCount")))
                    Assert.StartsWith("Process failed.", UpdatedValue(myUpdates(0), "EmailProcessLog"))
                    Assert.Equal("Email sent successfully.", UpdatedValue(myUpdates(1), "EmailProcessLog"))
                    Assert.Equal("Sales_ Q1_Q2.pdf", UpdatedValue(myUpdates(1), "FileNameAttachment"))
                    ' The sent row is marked as sent by the automatic run.
                    Assert.Equal("AUTO", UpdatedValue(myUpdates(1), "EmailProcessMethod"))
                    ' The held-back row says why no mail went out.
                    Assert.Equal("No email sent due to empty data.", UpdatedValue(myUpdates(2), "EmailProcessLog"))
                    ' S3's failure also reaches the job's returned error text.
                    Assert.NotEqual(String.Empty, strErrors)
                End Using
            End Sub, "Email\Schedule\RPT-SALES")
    End Sub

    ''' <summary>
    ''' The name of the mail's attachment, without the folders the program's path put before it.
    ''' </summary>
    Private Shared Function AttachmentNameOf(paramMail As String) As String
        ' SmtpSink records the DATA line with AppendLine, which ends it with Environment.NewLine.
        ' Skipping 4 characters plus that newline lands on the message text.
        Dim strData As String = paramMail.Substring(paramMail.IndexOf("DATA" & Environment.NewLine, StringComparison.Ordinal) + 4 + Environment.NewLine.Length)
        ' MimeKit parses the message, so the attachment's name is read from its headers, not by
        ' searching the text.
        Dim myMessage As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(strData)))
        ' Single: exactly one attachment. The name is split on both path separators and the last
        ' part kept, whatever form the job's path had.
        Return myMessage.Attachments.Single().ContentDisposition.FileName.Split("\"c, "/"c).Last()
    End Function

    ''' <summary>
    ''' The value of one field of a multipart form body.
    ''' </summary>
    Private Shared Function FormValue(paramBody As String, paramName As String) As String
        ' The pattern finds name=field (quotes optional) and drops the rest of that line. It then
        ' lazily skips any further header lines up to the blank line and captures the next line as
        ' the value. For a part headed name="msg", a blank line and then the text, it returns that
        ' text.
        Return Text.RegularExpressions.Regex.Match(paramBody, "name=""?" & paramName & """?[^\n]*\n(?:[^\r\n]+\r?\n)*?\r?\n(?<v>[^\r\n]*)").Groups("v").Value
    End Function

    <Fact>
    Public Sub ScheduledWhatsApp_SendsTheReportToEachNumberWithAFreshToken_AndRecordsAFailedBuild()
        ' The program's settings: the TripleDES key for the stored client password comes from the
        ' test project's App.config; the company setting turns scheduled WhatsApp on. Once an earlier
        ' test's code has used HttpUtility, Mono's System.Web serves this test domain's settings from
        ' its web configuration (BaseDirectory\System.Web.dll.config, there being no entry assembly),
        ' which holds no App.config: the client configuration goes back, as the program's own process
        ' keeps reading ValbeRo.exe.config.
        Dim myConfigManager As Type = Type.GetType("System.Configuration.ConfigurationManager, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
        ' ChangeConfigurationSystem is not public, so it is called through reflection. It is given
        ' a new ClientConfigurationSystem made through its non-public constructor (the True
        ' argument).
        myConfigManager.GetMethod("ChangeConfigurationSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {Activator.CreateInstance(myConfigManager.Assembly.GetType("System.Configuration.ClientConfigurationSystem"), True)})
        ' The settings cache is a shared singleton held in FInstance. The old one is kept so it
        ' can be put back in Finally.
        Dim myCacheField As Reflection.FieldInfo = GetType(SmartCompanySystemSettingCache).GetField("FInstance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim myOldCache As Object = myCacheField.GetValue(Nothing)
        ' GetUninitializedObject makes a cache without running its constructor, so no company
        ' settings are read from a database.
        Dim myCache As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SmartCompanySystemSettingCache))
        For Each myField As Reflection.FieldInfo In GetType(SmartCompanySystemSettingCache).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' String fields would otherwise be Nothing; empty text keeps string checks on them
            ' working.
            If myField.FieldType Is GetType(String) Then myField.SetValue(myCache, String.Empty)
        Next
        ' Only this one flag is turned on. Every other Boolean field keeps its default of False.
        GetType(SmartCompanySystemSettingCache).GetField("FIsEnableScheduleWhatsAppReport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(myCache, True)
        myCacheField.SetValue(Nothing, myCache)
        ' The Try ensures the cache is put back even when an assertion fails. The class's
        ' collection keeps other tests of that collection from running alongside and seeing this
        ' cache.
        Try
            Using myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor(), myApi As New JobHttpSink(
                    Function(r) Tuple.Create(200, If(r.StartsWith("POST /wa/auth"), "{""token"":""T1""}", "{""status"":""sent""}")))
                ' The processor is used only for its controls and log; its timer is off.
                myProcessor.tmrTaskExecutor.Enabled = False
                ' W3 cannot be built (no ReportParams); W1 goes to three numbers and one recipient.
                Dim strHeader As String = "AcCompanyID,AcWhatsappScheduleMID,ScheduleDateTime,ReportTitle,AcWhatsappScheduleMDesc,AcWhatsappStoreID,AcCompanyWhatsappMessageID,Whatsapp_TO,AcObjectID,AcReportFormatID,AcUserID,AcUserName,WhatsAppMessageBodyText,WhatsApp_CC,ItemNo,ItemDisplaySeq,ScheduleDate,Report_AsAtDate,Report_DateFrom,Report_DateTo,ReportFormat"
                ' Both rows share one To field that mixes a comma, a space and a semicolon. It
                ' must split into three numbers. W3 comes first and fails, W1 is sent.
                Dim myRows = {"W3", "W1"}.Select(Function(s) New Object() {"C1", s, "2025-03-02 08:00", "Sales: Q1/Q2", "Daily", "WS1", "", "60111, 60122;60133", "RPT-WA", "F1", "U1", "User One", "{Report_Title} {Report_DateFrom}", "", "1", "1", "2025-03-02", "2025-03-01", "2025-03-01", "2025-03-01", FLayout}).ToArray()
                myDb.Answer("EXEC pfGetPendingScheduledWhatsapp @", JobTestData.NewTable(strHeader, myRows))
                ' One extra number for W1 comes from a recipient group and goes after the To
                ' numbers.
                myDb.Answer("pfGetPendingScheduledWhatsappRecipient", JobTestData.NewTable("AcWhatsappScheduleMID,AcWhatsappScheduleRecipient_ItemNo,AcWhatsAppRecipientGroupD_ItemNo,AcWhatsappRecipientGroupMID,AcWhatsappRecipientID,AcWhatsappRecipientName,Whatsapp,AcCompanyID",
                                                                                          {"W1", "1", "1", "G1", "ANN", "Ann", "60144", "C1"}))
                Dim strSources As String = "AcWhatsappScheduleDReportQueryID,AcWhatsappScheduleMID,ItemNo,ItemDisplaySeq,Report_AsAtDate,Report_DateFrom,Report_DateTo,DataSourceName,DataSourceQuery,DataSourceQueryPartialBinded,DataSourceQueryRaw,DataSourceObject,AcCompanyID"
                ' Only W1 has sources; W3 has none, so it cannot be built.
                myDb.Answer("pfGetPendingScheduledWhatsappReportDataSource&&@AcWhatsappScheduleMID=W1", JobTestData.NewTable(strSources,
                            {"Q1", "W1", "1", "1", "2025-03-01", "2025-03-01", "2025-03-01", "ReportParams", "", "", "", StoredReportParams(New Date(2025, 3, 1)), "C1"},
                            {"Q2", "W1", "1", "2", "2025-03-01", "2025-03-01", "2025-03-01", "MasterData", "EXEC rpt_sales 'W1'", "", "", DBNull.Value, "C1"}))
                ' The client password is stored encrypted with the same key and IV the program
                ' reads from App.config; the auth request must carry it decrypted.
                Dim strSecret As String = New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity("TestTripleDesKey24Chars!", "TestIV08").Encrypt("secret")
                ' The store's base URL ends in wa/, and the three endpoint names are joined onto
                ' it.
                myDb.Answer("FROM AcWhatsAppStore", JobTestData.NewTable("AcWhatsAppStoreID,AcWhatsAppStoreDesc,AcCompanyID,ClientId,BaseUrl,WhatsAppRegisterEndPoint,WhatsAppAuthEndPoint,WhatsAppSendMsgEndPoint,ClientPassword",
                                                                         {"WS1", "Sudu", "C1", "cli", myApi.BaseUrl & "wa/", "register", "auth", "send", strSecret}))
                ' As with mail, a retry count of 2 shows a failure as 3 and a success as 0.
                Dim dtDetail As DataTable = JobTestData.NewTable("AcWhatsappScheduleMID,ItemNo,FileNameAttachment,WhatsAppMessageBodyPlainText,WhatsappProcessStatus,WhatsappProcessBy,WhatsappProcessMethod,WhatsappProcessDate,WhatsappProcessDateTime,WhatsappSendStartDate,WhatsappSendEndDate,WhatsappProcessLog,WhatsappRetrySendCount,AcWhatsappBatchID",
                                                                 {"W1", 1, DBNull.Value, "", "READY", "", "", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, "", 2, ""})
                dtDetail.TableName = "AcWhatsappScheduleD"
                dtDetail.PrimaryKey = {dtDetail.Columns("AcWhatsappScheduleMID"), dtDetail.Columns("ItemNo")}
                myDb.Answer("FROM AcWhatsappScheduleD", dtDetail)
                Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
                drQueue("DBConnectionString") = myDb.ConnectionString
                Dim mySync As New SmartSyncManager(drQueue) With {
                    .pbarMaster = myProcessor.pbarMaster, .lblProgress = myProcessor.lblProgress, .mmProcessLog = myProcessor.mmProcessLog, .SyncErrorLog = New StringBuilder}

                ' The run waits on each reply; one that never comes would leave it hanging.
                Dim myRun As New Thread(Sub() mySync.DoProcess_Send_Scheduled_Whatsapp()) With {.IsBackground = True}
                myRun.Start()
                ' The join is capped at 60 seconds; a run that does not finish fails the test
                ' instead of blocking it.
                Assert.True(myRun.Join(60000), "The WhatsApp run did not finish.")

                ' A token per message, then the merged text and the report to each number in turn.
                Dim myPosts As List(Of String) = myApi.Requests
                ' The first auth request posts the client ID and the decrypted password as JSON.
                Assert.Equal("{""clientId"":""cli"",""password"":""secret""}", JobHttpSink.BodyOf(myPosts.First(Function(r) r.StartsWith("POST /wa/auth"))))
                Dim mySends As List(Of String) = myPosts.Where(Function(r) r.StartsWith("POST /wa/send")).ToList()
                ' The sends go in order: the three To numbers, trimmed and split on comma and
                ' semicolon, then the group recipient.
                Assert.Equal({"60111", "60122", "60133", "60144"}, mySends.Select(Function(r) FormValue(r, "contact_num")))
                ' Every send carries the token as the bare Authorization value, with no scheme
                ' before it.
                Assert.All(mySends, Sub(r) Assert.Contains("Authorization: T1", r))
                Assert.Equal("cli", FormValue(mySends(0), "clientId"))
                Assert.Equal("Sales: Q1/Q2 2025-03-01", FormValue(mySends(0), "msg"))
                ' The report follows the img field, under the same cleaned file name as in the
                ' mail test.
                Assert.Contains("Sales_ Q1_Q2.pdf", mySends(0).Substring(mySends(0).IndexOf("name=""img""", StringComparison.Ordinal)))
                Dim myUpdates As List(Of String) = myDb.Requests.Where(Function(r) r.Contains("UPDATE [AcWhatsappScheduleD]")).ToList()
                ' W3 failed (2 rising to 3) and W1 was sent (reset to 0), in the order the pending
                ' list gave them.
                Assert.Equal({"FAILED 3", "SUCCESS 0"}, myUpdates.Select(Function(r) UpdatedValue(r, "WhatsappProcessStatus") & " " & UpdatedValue(r, "WhatsappRetrySendCount")))
                ' The merged message text is saved on the sent row.
                Assert.Equal("Sales: Q1/Q2 2025-03-01", UpdatedValue(myUpdates(1), "WhatsAppMessageBodyPlainText"))
            End Using
        Finally
            myCacheField.SetValue(Nothing, myOldCache)
            ' The report files the run wrote for the RPT-WA object are removed.
            JobTestData.DoDeleteOutput("Whatsapp\Schedule\RPT-WA")
        End Try
    End Sub

    <Fact>
    Public Sub ScheduledWhatsApp_ANumberTheServiceRefuses_FailsTheSend()
        ' The TripleDES key from App.config and scheduled WhatsApp turned on, as in the test above.
        Dim myConfigManager As Type = Type.GetType("System.Configuration.ConfigurationManager, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
        ' The configuration is reset and the cache replaced the same way as in the test above, and
        ' for the same reasons.
        myConfigManager.GetMethod("ChangeConfigurationSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {Activator.CreateInstance(myConfigManager.Assembly.GetType("System.Configuration.ClientConfigurationSystem"), True)})
        Dim myCacheField As Reflection.FieldInfo = GetType(SmartCompanySystemSettingCache).GetField("FInstance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim myOldCache As Object = myCacheField.GetValue(Nothing)
        Dim myCache As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SmartCompanySystemSettingCache))
        For Each myField As Reflection.FieldInfo In GetType(SmartCompanySystemSettingCache).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If myField.FieldType Is GetType(String) Then myField.SetValue(myCache, String.Empty)
        Next
        GetType(SmartCompanySystemSettingCache).GetField("FIsEnableScheduleWhatsAppReport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(myCache, True)
        myCacheField.SetValue(Nothing, myCache)
        ' GetTempFileName creates an empty file on disk. It serves as the attachment and is
        ' deleted in Finally.
        Dim strReport As String = Path.GetTempFileName()
        Try
            Using myDb As New ScriptedDatabase(), myApi As New JobHttpSink(
                    Function(r) If(r.StartsWith("POST /wa/auth"), Tuple.Create(200, "{""token"":""T1""}"),
                                   If(FormValue(r, "contact_num") = "60122", Tuple.Create(400, "{""status"":""invalid number""}"), Tuple.Create(200, "{""status"":""sent""}"))))
                Dim strSecret As String = New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity("TestTripleDesKey24Chars!", "TestIV08").Encrypt("secret")
                myDb.Answer("FROM AcWhatsAppStore", JobTestData.NewTable("AcWhatsAppStoreID,AcWhatsAppStoreDesc,AcCompanyID,ClientId,BaseUrl,WhatsAppRegisterEndPoint,WhatsAppAuthEndPoint,WhatsAppSendMsgEndPoint,ClientPassword",
                                                                         {"WS1", "Sudu", "C1", "cli", myApi.BaseUrl & "wa/", "register", "auth", "send", strSecret}))
                Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                    myConnection.Open()
                    ' One schedule row sent to two numbers.
                    Dim dtHeader As DataTable = JobTestData.NewTable("AcCompanyID,AcWhatsappScheduleMID,ScheduleDateTime,ReportTitle,AcWhatsappScheduleMDesc,AcWhatsappStoreID,AcCompanyWhatsappMessageID,Whatsapp_TO,AcObjectID,AcReportFormatID,AcUserID,AcUserName,WhatsAppMessageBodyText,WhatsApp_CC,ItemNo,ItemDisplaySeq,ScheduleDate,Report_AsAtDate,Report_DateFrom,Report_DateTo,ReportFormat",
                                                                     {"C1", "W1", "2025-03-02 08:00", "Sales", "Daily", "WS1", "", "60111;60122", "RPT-WA", "F1", "U1", "User One", "{Report_Title}", "", "1", "1", "2025-03-02", "2025-03-01", "2025-03-01", "2025-03-01", FLayout})
                    ' The schedule manager is built straight from the header row and an open
                    ' connection, without the pending-list query.
                    Dim myManager As New SmartWhatsappScheduleManager("C1", myConnection, dtHeader.Rows(0))
                    ' The attachment path is set so the send step needs no built report.
                    myManager.WhatsappHeader.FileNameAttachment_FullName = strReport

                    ' The refusal reaches the schedule run, which then records the schedule as failed.
                    Dim myError As Exception = Assert.ThrowsAny(Of Exception)(Sub() myManager.DoReport_SendWhatsapp())
                    ' The error names the refused number in brackets, so the failing recipient can
                    ' be found.
                    Assert.Contains("[60122]", myError.Message)
                    ' The service's reply text is passed on in the message.
                    Assert.Contains("invalid number", myError.Message)
                End Using
            End Using
        Finally
            myCacheField.SetValue(Nothing, myOldCache)
            ' The temporary file is removed even when the test fails.
            File.Delete(strReport)
        End Try
    End Sub

    <Fact>
    Public Sub EInvoiceEmail_ReadsBackTheReportParamsItsRunStored_AndMailsTheInvoiceToTheBuyer()
        DoRunAsOnUiThread(
            Sub()
                Using myDb As New ScriptedDatabase(), mySmtp As New SmtpSink()
                    ' Both the run and the scripted answers share this connection's database.
                    Dim myConnection As AcDBConnection = JobTestData.NewConnection(myDb)
                    Dim myRun As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE With {
                        .AcCompanyID = "C1", .AcEInvoiceProjectMID = "P1", .myDBConnection = myConnection, .SyncErrorLog = New StringBuilder,
                        .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}
                    ' The report queries the run stores with a schedule for invoice INV-001 of 1 March.
                    Dim myHeader As New EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM With {.AcEInvoiceEmailScheduleMID = "E1", .DocumentNumber = "INV-001", .AcCompanyID = "C1"}
                    ' Report dates for a single day.
                    Dim myDetail As New EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD With {.AcEInvoiceEmailScheduleMID = "E1", .ItemNo = 1, .Report_DateFrom = New Date(2025, 3, 1), .Report_DateTo = New Date(2025, 3, 1)}
                    Dim myQueries As New List(Of EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
                    ' The private generator fills myQueries with the sources the run would store
                    ' for this schedule. The scripted answers below then return exactly what it
                    ' generated.
                    GetType(SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE).GetMethod("DoGenerate_AcEInvoiceEmailScheduleDReportQuery", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(myRun, New Object() {myQueries, myDetail, myHeader})
                    Dim dtSources As DataTable = JobTestData.NewTable("AcEInvoiceEmailScheduleDReportQueryID,AcEInvoiceEmailScheduleMID,ItemNo,ItemDisplaySeq,Report_AsAtDate,Report_DateFrom,Report_DateTo,DataSourceName,DataSourceQuery,DataSourceQueryPartialBinded,DataSourceQueryRaw,DataSourceObject,AcCompanyID",
                                                                      myQueries.Select(Function(q) New Object() {q.AcEInvoiceEmailScheduleDReportQueryID, q.AcEInvoiceEmailScheduleMID, q.ItemNo, q.ItemDisplaySeq, "2025-03-01", "2025-03-01", "2025-03-01", q.DataSourceName, q.DataSourceQuery, q.DataSourceQueryPartialBinded, q.DataSourceQueryRaw, If(q.DataSourceObject, CObj(DBNull.Value)), q.AcCompanyID}).ToArray())
                    ' The filter's quotes are doubled inside the single-quoted argument. The
                    ' document number is both bounds of the BETWEEN, so the report covers that one
                    ' invoice.
                    Assert.Equal("exec [pfims71350AcCusInvoiceM] 'AcCusInvoiceMID BETWEEN ''INV-001'' AND ''INV-001''', 'Y', '', 'N', '', 'N', '2025-03-01', '2025-03-01', 'C1' ", myQueries.Single(Function(q) q.DataSourceName = "MasterData").DataSourceQuery)
                    myDb.Answer("pfGetPendingScheduledEInvoiceEmailReportDataSource", dtSources)
                    ' The invoice report query returns one invoice row, so the report is not
                    ' empty.
                    myDb.Answer("exec [pfims71350AcCusInvoiceM]", JobTestData.NewTable("AcCusInvoiceMID,DocumentTotal", {"INV-001", 106D}))
                    ' The subject and body use the DocumentNumber and DocumentCardName
                    ' placeholders, filled from this row. There are two To addresses.
                    myDb.Answer("pfGetPendingScheduledEInvoiceEmail @", JobTestData.NewTable(
                        "AcCompanyID,AcEInvoiceEmailScheduleMID,AcEInvoiceEmailMID,AcEInvoiceTaskMID,AcEInvoiceProjectMID,AcLocationID,DocumentSource,DocumentType,DocumentDate,DocumentCardID,DocumentCardName,DocumentNumber,ReferenceNumber,AcCompanyEmailSettingID,AcCompanyEmailMessageID,Email_TO,AcObjectID,AcReportFormatID,AcUserID,AcUserName,CompanyEmailAddress,CompanyEmailName,OutgoingMailServerSMTP,OutgoingMailServerPort,MailServerTimeout,IsEnableAuthentication,LoginUserName,LoginPassword,IsEnableSSL," &
                        "EmailSubject,EmailMessageBodyMode,EmailMessageBodyPlainText,EmailMessageBodyHTML,Email_CC,Email_BCC,ItemNo,ItemDisplaySeq,ScheduleDate,ScheduleDateTime,Report_AsAtDate,Report_DateFrom,Report_DateTo,ReportTitle,ReportFormat,EInvoiceDate,EnableEmailSendWithEmptyData",
                        {"C1", "E1", "EM1", "EINVOICE_EMAIL_CUSTOMER_INVOICE", "P1", "L1", "AR", "Customer Invoice", "2025-03-01", "CUS1", "Buyer Sdn Bhd", "INV-001", "", "M1", "", "buyer@buyer.test;ap@buyer.test", "ims71350AcCusInvoiceM", "F1", "U1", "User One", "mail@acme.test", "Acme Mail", "localhost", mySmtp.Port.ToString, "30", "Y", "mailer", "pw", "N",
                         "{Report_Title} {DocumentNumber} for {DocumentCardName}", "PLAIN", "Dear {DocumentCardName}, please find {DocumentNumber} attached.", "", "", "", "1", "1", "2025-03-01", "2025-03-01 08:00", "2025-03-01", "2025-03-01", "2025-03-01", "Tax Invoice", FLayout, "2025-03-01", "N"}))
                    myDb.Answer("FROM AcCompanyEmailSetting", NewMailSetting(mySmtp.Port))
                    Dim dtScheduleD As DataTable = JobTestData.NewTable("AcEInvoiceEmailScheduleMID,ItemNo,FileNameAttachment,EmailSubject,EmailMessageBodyMode,EmailMessageBodyPlainText,EmailMessageBodyHTML,EmailProcessStatus,EmailProcessBy,EmailProcessMethod,EmailProcessDate,EmailProcessDateTime,EmailSendStartDate,EmailSendEndDate,EmailProcessLog,EmailRetrySendCount,AcEmailBatchID",
                                                                        {"E1", 1, DBNull.Value, "", "", "", "", "READY", "", "", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, "", 1, ""})
                    dtScheduleD.TableName = "AcEInvoiceEmailScheduleD"
                    dtScheduleD.PrimaryKey = {dtScheduleD.Columns("AcEInvoiceEmailScheduleMID"), dtScheduleD.Columns("ItemNo")}
                    myDb.Answer("FROM AcEInvoiceEmailScheduleD", dtScheduleD)

                    ' The run's send step, with the connection its queueing step leaves behind.
                    GetType(SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE).GetField("FmyConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(myRun, New SqlClient.SqlConnection(myDb.ConnectionString))
                    ' The private send step is invoked directly, skipping the queueing step.
                    GetType(SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE).GetMethod("DoSendScheduledEInvoiceEmail", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(myRun, Nothing)

                    Dim strMail As String = mySmtp.Messages.Single()
                    ' An empty error log means every step of the send succeeded.
                    Assert.Equal(String.Empty, myRun.SyncErrorLog.ToString)
                    Assert.Contains("RCPT TO:<buyer@buyer.test>", strMail)
                    Assert.Contains("RCPT TO:<ap@buyer.test>", strMail)
                    Assert.Contains("Subject: Tax Invoice INV-001 for Buyer Sdn Bhd", strMail)
                    Assert.Contains("Dear Buyer Sdn Bhd, please find INV-001 attached.", strMail)
                    ' The name is the title, an underscore, fourteen digits and the document
                    ' number with its hyphen turned into an underscore: INV-001 gives INV_001.
                    Assert.Matches("^Tax Invoice_\d{14}_INV_001\.pdf$", AttachmentNameOf(strMail))
                    Dim strUpdate As String = myDb.Requests.Single(Function(r) r.Contains("UPDATE [AcEInvoiceEmailScheduleD]"))
                    ' Success resets the retry count from 1 to 0 and logs the sent message.
                    Assert.Equal("SUCCESS 0 Email sent successfully.", String.Join(" ", UpdatedValue(strUpdate, "EmailProcessStatus"), UpdatedValue(strUpdate, "EmailRetrySendCount"), UpdatedValue(strUpdate, "EmailProcessLog")))
                End Using
            End Sub, "Email\Schedule\EInvoice\ims71350AcCusInvoiceM")
    End Sub

    ''' <summary>
    ''' The e-invoice store row (TPS login, no soft certificate) that SmartEInvoiceRestApiClientManager
    ''' reads, with its API at paramBaseUrl.
    ''' </summary>
    Private Shared Function NewEInvoiceStore(paramBaseUrl As String) As DataTable
        ' The store uses TPS login with no certificate files (DBNull attachments). The validate,
        ' submission-poll and details endpoints hold {tin}, {submissionUid} and {uuid}
        ' placeholders; the other endpoints are left empty.
        Return JobTestData.NewTable("AcEInvoiceStoreID,AcEInvoiceProjectMID,APIBaseUrl,ClientID,ClientSecret,ClientLoginOption,EInvoiceVersion,InvoicingPortalUrl,EInvoiceRegTIN,EInvoiceRegTIN_IsSoleProprietor,EInvoiceRegType,EInvoiceRegNumber,TaxpayerSoftCertFileAttachment,TaxpayerSoftCertFileName,TaxpayerSoftCertFilePassword,IntermediarySoftCertFileAttachment,IntermediarySoftCertFileName,IntermediarySoftCertFilePassword," &
                                    "LoginAsTaxPayerSystemEndpoint,LoginAsIntermediarySystemEndpoint,GetAllDocumentTypesEndpoint,GetDocumentTypeEndpoint,ValidateTaxpayerTINEndpoint,SubmitDocumentsEndpoint,GetDocumentEndpoint,GetSubmissionEndpoint,GetDocumentDetailsEndpoint,CancelDocumentEndpoint,RejectDocumentEndpoint",
                                    {"ES1", "P1", paramBaseUrl, "client", "secret", "TPS", "1.1", "https://portal.example", "C0001", "N", "BRN", "201901000005", DBNull.Value, "", DBNull.Value, DBNull.Value, "", DBNull.Value,
                                     "/connect/token", "/connect/token", "", "", "/api/v1.0/taxpayer/validate/{tin}", "/api/v1.0/documentsubmissions", "", "/api/v1.0/documentsubmissions/{submissionUid}", "/api/v1.0/documents/{uuid}/details", "", ""})
    End Function

    ''' <summary>
    ''' The MyInvois service: a login gives token AT1; other requests get paramReply's answer.
    ''' </summary>
    Private Shared Function NewMyInvois(paramReply As Func(Of String, Tuple(Of Integer, String))) As JobHttpSink
        ' Login is answered first, so paramReply only ever sees the other requests.
        Return New JobHttpSink(Function(r) If(r.StartsWith("POST /connect/token"), Tuple.Create(200, "{""access_token"":""AT1"",""token_type"":""Bearer"",""expires_in"":3600}"), paramReply(r)))
    End Function

    ''' <summary>
    ''' A manager for the run, as DoProcess_SmartEInvoice_* sets it up.
    ''' </summary>
    Private Shared Function NewEInvoiceManager(paramDb As ScriptedDatabase) As SmartEInvoiceTaskManager
        ' One store, ES1, is set, so the manager reads that store's row.
        Return New SmartEInvoiceTaskManager(JobTestData.NewConnection(paramDb)) With {
            .AcCompanyID = "C1", .AcEInvoiceProjectMID = "P1", .AcEInvoiceStoreID = "ES1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New StringBuilder,
            .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}
    End Function

    <Fact>
    Public Sub EInvoiceTinValidation_MarksEachCustomerByTheServiceReply()
        DoRunAsOnUiThread(
            Sub()
                ' Only TIN C999 gets 404. The "?" after it matches the validate path followed by a
                ' query string.
                Using myDb As New ScriptedDatabase(), myService As JobHttpSink = NewMyInvois(Function(r) Tuple.Create(If(r.Contains("/validate/C999?"), 404, 200), ""))
                    myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", NewEInvoiceStore(myService.BaseUrl))
                    myDb.Answer("pfSmartEInvoiceValidateTaxpayerTIN_AcCustomer_Select", JobTestData.NewTable("AcCustomerID,AcCustomerName,EInvoiceRegTIN,EInvoiceRegType,EInvoiceRegNumber",
                                                                                                             {"CUS1", "Buyer One", "C123", "BRN", "201901000005"}, {"CUS2", "Buyer Two", "C999", "NRIC", "800101-14-5555"}))

                    ' The task returns True before the checks finish; the updates arrive through
                    ' posted continuations.
                    Assert.True(NewEInvoiceManager(myDb).DoTask_EINVOICE_TIN_VALIDATION_CUSTOMER())
                    ' Pumping goes on until both customer updates are written, or for at most 20
                    ' seconds.
                    DoPumpUntil(Function() myDb.Requests.Where(Function(r) r.Contains("pfSmartEInvoiceValidateTaxpayerTIN_AcCustomer_Update")).Count() = 2, 20)

                    Dim myUpdates = myDb.Requests.Where(Function(r) r.Contains("pfSmartEInvoiceValidateTaxpayerTIN_AcCustomer_Update")).ToList()
                    ' Each customer is updated with Y or N and the HTTP status the service gave
                    ' its TIN.
                    Assert.Equal({"CUS1 Y 200", "CUS2 N 404"}, myUpdates.Select(Function(r) String.Join(" ", JobTestData.ValueOf(r, "AcCustomerID"), JobTestData.ValueOf(r, "EInvoiceIsTINValidateSuccess"), JobTestData.ValueOf(r, "EInvoiceTINValidateResponseStatus"))))
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' The e-invoice transaction row of one document, as pfGetAcEInvoiceTransactionMByDocumentNumber
    ''' gives it.
    ''' </summary>
    Private Shared Function NewTransaction(paramID As String, paramNumber As String, paramStatus As String, paramSubmission As String) As DataTable
        ' The document type is always 01 and the version 1.1. Status and submission ID vary by
        ' test.
        Return JobTestData.NewTable("AcEInvoiceTransactionMID,EInvoiceDocumentNumber,AcEInvoiceDocumentTypeID,AcEInvoiceDocumentStatusID,EInvoiceSubmissionUUID,EInvoiceVersion",
                                    {paramID, paramNumber, "01", paramStatus, paramSubmission, "1.1"})
    End Function

    <Fact>
    Public Sub EInvoiceSubmit_MapsAcceptedAndRejectedDocuments_AndPollsTheAcceptedOneToValid()
        DoRunAsOnUiThread(
            Sub()
                Using myDb As New ScriptedDatabase(), myService As JobHttpSink = NewMyInvois(
                        Function(r)
                            ' A submission containing INV-002 is rejected with a nested error
                            ' detail.
                            If r.StartsWith("POST /api/v1.0/documentsubmissions") AndAlso r.Contains("""codeNumber"":""INV-002""") Then
                                Return Tuple.Create(202, "{""submissionUID"":""SUB2"",""acceptedDocuments"":[],""rejectedDocuments"":[{""invoiceCodeNumber"":""INV-002"",""error"":{""code"":""BadArgument"",""message"":""Invalid buyer"",""details"":[{""code"":""CF321"",""message"":""Buyer TIN invalid"",""target"":""BuyerTIN""}]}}]}")
                            ElseIf r.StartsWith("POST /api/v1.0/documentsubmissions") Then
                                ' Any other submission is accepted as UUID1 under SUB1.
                                Return Tuple.Create(202, "{""submissionUID"":""SUB1"",""acceptedDocuments"":[{""uuid"":""UUID1"",""invoiceCodeNumber"":""INV-001""}],""rejectedDocuments"":[]}")
                            ElseIf r.StartsWith("GET /api/v1.0/documentsubmissions/SUB1") Then
                                ' Polling SUB1 reports UUID1 as Valid, with long ID LONG1.
                                Return Tuple.Create(200, "{""submissionUid"":""SUB1"",""documentCount"":1,""overallStatus"":""Valid"",""documentSummary"":[{""uuid"":""UUID1"",""submissionUid"":""SUB1"",""longId"":""LONG1"",""internalId"":""INV-001"",""status"":""Valid"",""dateTimeValidated"":""2025-03-01T10:00:00""}]}")
                            End If
                            Return Tuple.Create(404, "")
                        End Function)
                    myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", NewEInvoiceStore(myService.BaseUrl))
                    ' Two pending invoices at one location.
                    myDb.Answer("pfGetEInvoiceTransactionForPendingSubmission", JobTestData.NewTable("DocumentType,DocumentNumber,AcLocationID", {"Customer Invoice", "INV-001", "L1"}, {"Customer Invoice", "INV-002", "L1"}))
                    myDb.Answer("pfGetAcEInvoiceTransactionMByDocumentNumber&&'INV-001'", NewTransaction("M1", "INV-001", "", ""))
                    ' INV-002 was Invalid before; it is sent again.
                    myDb.Answer("pfGetAcEInvoiceTransactionMByDocumentNumber&&'INV-002'", NewTransaction("M2", "INV-002", "Invalid", ""))

                    Assert.True(NewEInvoiceManager(myDb).DoTask_EINVOICE_DOCUMENTS_SUBMIT())
                    ' Both final updates are awaited: M1's poll result and M2's rejected submit.
                    DoPumpUntil(Function() myDb.Requests.Any(Function(r) r.Contains("pfAcEInvoiceTransactionM_GetSubmission_Update 'M1'")) AndAlso myDb.Requests.Any(Function(r) r.Contains("pfAcEInvoiceTransactionM_SubmitDocument_Update 'M2'")), 20)

                    ' Each document is submitted on its own.
                    Dim mySubmits As List(Of String) = myService.Requests.Where(Function(r) r.StartsWith("POST /api/v1.0/documentsubmissions")).ToList()
                    ' Two documents lead to two submissions; they are not batched into one.
                    Assert.Equal(2, mySubmits.Count)
                    Dim myRequests As List(Of String) = myDb.Requests
                    ' INV-001: accepted, then polled to Valid with its share link.
                    Assert.Contains("pfAcEInvoiceTransactionM_SubmitDocument_Update 'M1', 'Accepted', 'Submitted', 'InProgress', 'SUB1', 'UUID1', 'UUID1', 'INV-001', 'N'", myRequests.Single(Function(r) r.Contains("_SubmitDocument_Update 'M1'")))
                    Dim strPolled As String = myRequests.Single(Function(r) r.Contains("_GetSubmission_Update 'M1'"))
                    ' A Valid poll stores Validated - Success with the same submission and UUID.
                    Assert.Contains("'M1', 'Validated - Success', 'Valid', 'Valid', 'SUB1', 'UUID1'", strPolled)
                    ' The share link is the portal URL, then the UUID, then share, then the long
                    ' ID.
                    Assert.Contains("'https://portal.example/UUID1/share/LONG1'", strPolled)
                    ' INV-002 (resubmitted after Invalid): rejected with the reasons in its log, never polled.
                    Dim strRejected As String = myRequests.Single(Function(r) r.Contains("_SubmitDocument_Update 'M2'"))
                    Assert.Contains("'M2', 'Rejected', 'Invalid', 'Invalid'", strRejected)
                    ' The rejection's top-level code and message are stored with a Y flag.
                    Assert.Contains("'Y', 'BadArgument', 'Invalid buyer'", strRejected)
                    ' The nested detail codes go into the log text.
                    Assert.Contains("code: CF321", strRejected)
                    ' A rejected submission is never polled.
                    Assert.DoesNotContain(myService.Requests, Function(r) r.StartsWith("GET /api/v1.0/documentsubmissions/SUB2"))
                    ' A rejected document has no validated document whose details could replace its reasons.
                    Assert.DoesNotContain(myService.Requests, Function(r) r.Contains("/details"))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub EInvoiceGetSubmission_MapsAnInvalidDocument_AndLogsTheValidationReasons()
        DoRunAsOnUiThread(
            Sub()
                Using myDb As New ScriptedDatabase(), myService As JobHttpSink = NewMyInvois(
                        Function(r)
                            If r.StartsWith("GET /api/v1.0/documentsubmissions/SUB3") Then
                                ' SUB3 reports UUID3 as Invalid, with a status reason and no long
                                ' ID.
                                Return Tuple.Create(200, "{""submissionUid"":""SUB3"",""documentCount"":1,""overallStatus"":""Invalid"",""documentSummary"":[{""uuid"":""UUID3"",""submissionUid"":""SUB3"",""longId"":"""",""status"":""Invalid"",""documentStatusReason"":""Validation failed""}]}")
                            ElseIf r.StartsWith("GET /api/v1.0/documents/UUID3/details") Then
                                ' UUID3's details name the failed validation step, with its error
                                ' code and text.
                                Return Tuple.Create(200, "{""uuid"":""UUID3"",""status"":""Invalid"",""validationResults"":{""status"":""Invalid"",""validationSteps"":[{""name"":""Step03-Taxpayer"",""status"":""Invalid"",""error"":{""errorCode"":""CF410"",""error"":""Supplier TIN not found""}}]}}")
                            End If
                            Return Tuple.Create(404, "")
                        End Function)
                    myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", NewEInvoiceStore(myService.BaseUrl))
                    ' One accepted, in-progress document is waiting for its result.
                    myDb.Answer("pfGetEInvoiceTransactionForInProgressAccepted", JobTestData.NewTable("DocumentType,DocumentNumber", {"Customer Invoice", "INV-003"}))
                    ' INV-003 already has submission SUB3, so the job polls it rather than
                    ' submitting.
                    myDb.Answer("pfGetAcEInvoiceTransactionMByDocumentNumber&&'INV-003'", NewTransaction("M3", "INV-003", "Submitted", "SUB3"))

                    Assert.True(NewEInvoiceManager(myDb).DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION())
                    ' The details update is the last write, so pumping stops when it appears.
                    DoPumpUntil(Function() myDb.Requests.Any(Function(r) r.Contains("pfAcEInvoiceTransactionM_GetDocumentDetails_Update 'M3'")), 20)

                    Dim myRequests As List(Of String) = myDb.Requests
                    ' A document that has a submission ID is never submitted again.
                    Assert.DoesNotContain(myService.Requests, Function(r) r.StartsWith("POST /api/v1.0/documentsubmissions"))
                    Dim strPolled As String = myRequests.Single(Function(r) r.Contains("_GetSubmission_Update 'M3'"))
                    ' An Invalid poll stores Validated - Failed with Invalid statuses.
                    Assert.Contains("'M3', 'Validated - Failed', 'Invalid', 'Invalid', 'SUB3', 'UUID3'", strPolled)
                    ' The status reason from the summary is stored as given.
                    Assert.Contains("'Validation failed'", strPolled)
                    Dim strDetails As String = myRequests.Single(Function(r) r.Contains("_GetDocumentDetails_Update 'M3'"))
                    ' The details update lists each failed step's name, error code and message
                    ' under "Invalid reasons:".
                    Assert.Contains("Invalid reasons:", strDetails)
                    Assert.Contains("Validation Name: Step03-Taxpayer", strDetails)
                    Assert.Contains("Validation Error Code: CF410", strDetails)
                    Assert.Contains("Validation Error Message: Supplier TIN not found", strDetails)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub EInvoiceSubmitAndGetSubmission_WriteTheRunRecordAfterBothPassesEnd()
        DoRunAsOnUiThread(
            Sub()
                ' Both jobs are run, each with its own database and service.
                For Each strJob As String In {"SUBMIT", "GET_SUBMISSION"}
                    ' Login succeeds, and every other request gets 404.
                    Using myDb As New ScriptedDatabase(), myService As JobHttpSink = NewMyInvois(Function(r) Tuple.Create(404, ""))
                        myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", NewEInvoiceStore(myService.BaseUrl))

                        Dim myManager As SmartEInvoiceTaskManager = NewEInvoiceManager(myDb)
                        Assert.True(If(strJob = "SUBMIT", myManager.DoTask_EINVOICE_DOCUMENTS_SUBMIT(), myManager.DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION()))

                        ' Nothing is pumped: both passes (the consolidated one logs in and lists its
                        ' pending invoices last) have ended before the run record is written.
                        Dim myRequests As List(Of String) = myDb.Requests
                        ' The consolidated invoice listing is the consolidated pass's last step
                        ' before it ends.
                        Dim intConsolidated As Integer = myRequests.FindIndex(Function(r) r.Contains("pfGetEInvoiceTransactionConsolidateInvoiceForPendingSubmission"))
                        ' That listing must be present and must not be the last request.
                        Assert.InRange(intConsolidated, 0, myRequests.Count - 2)
                        ' The run record is the very last request, written after both passes.
                        Assert.Equal(myRequests.Count - 1, myRequests.FindIndex(Function(r) r.Contains("pfSetAcEInvoiceProjectTaskAsProcessLog")))
                        ' Each pass logs in on its own, so two logins.
                        Assert.Equal(2, myService.Requests.Where(Function(r) r.StartsWith("POST /connect/token")).Count())
                    End Using
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub EInvoiceSubmitAndGetSubmission_RecordARefusedLoginOrAnUnreadyStoreAsAFailedRun()
        DoRunAsOnUiThread(
            Sub()
                For Each strJob As String In {"SUBMIT", "GET_SUBMISSION"}
                    ' Each job is run once with a refused login and once with a store row that
                    ' cannot be fully loaded.
                    For Each blnRefused As Boolean In {True, False}
                        ' Every request gets 401 when refused, else 404; this sink has no login
                        ' reply.
                        Using myDb As New ScriptedDatabase(), myService As New JobHttpSink(Function(r) Tuple.Create(If(blnRefused, 401, 404), ""))
                            Dim myStore As DataTable = NewEInvoiceStore(myService.BaseUrl)
                            ' Not refused: the store row lacks a column, so the settings never finish loading.
                            If Not blnRefused Then myStore.Columns.Remove("RejectDocumentEndpoint")
                            myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", myStore)

                            Dim myManager As SmartEInvoiceTaskManager = NewEInvoiceManager(myDb)
                            ' The task still returns True; the failure shows only in the run
                            ' record.
                            Assert.True(If(strJob = "SUBMIT", myManager.DoTask_EINVOICE_DOCUMENTS_SUBMIT(), myManager.DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION()))

                            ' Neither pass can work, and the run is recorded as failed with the reason.
                            Assert.Equal("Failed", JobTestData.ValueOf(myDb.Requests.Single(Function(r) r.Contains("pfSetAcEInvoiceProjectTaskAsProcessLog")), "SyncStatus"))
                            ' The reason differs: a refused login or a configuration not ready.
                            Assert.Contains(If(blnRefused, "Login to LHDN portal was refused.", "Your e-Invoice configuration not ready for the process."), myManager.SyncErrorLog.ToString)
                        End Using
                    Next
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub EInvoiceApiManager_IsNotReadyWhenTheStoreRowLacksAColumn()
        Using myDb As New ScriptedDatabase()
            ' Port 1 is given because nothing should be called.
            Dim myStore As DataTable = NewEInvoiceStore("http://localhost:1")
            myStore.Columns.Remove("RejectDocumentEndpoint")
            myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", myStore)

            Dim myApiManager As New SmartEInvoiceRestApiClientManager("C1", JobTestData.NewConnection(myDb))

            ' The settings stopped loading before the client was made, so the manager is not ready.
            Assert.Equal("ES1", myApiManager.AcEInvoiceStoreID)
            ' No API client is made when the settings fail to load.
            Assert.Null(myApiManager.myAPIClient)
            Assert.False(myApiManager.IsReadyToUse)
        End Using
    End Sub

    ''' <summary>
    ''' Runs paramTest with this thread standing in for the program's UI thread (JobUiContext), then
    ''' removes what the job wrote under paramOutputFolder.
    ''' </summary>
    Private Shared Sub DoRunAsOnUiThread(paramTest As Action, Optional paramOutputFolder As String = Nothing)
        ' The current context is saved so Finally can restore it.
        Dim myOldContext As SynchronizationContext = SynchronizationContext.Current
        ' The program's controls would put their own context in its place.
        WindowsFormsSynchronizationContext.AutoInstall = False
        ' Continuations the jobs post while this context is current are queued until DoPumpUntil
        ' runs them.
        SynchronizationContext.SetSynchronizationContext(New JobUiContext())
        Try
            paramTest()
        Finally
            ' The old context and AutoInstall are restored even when paramTest throws, so later
            ' tests on this thread are not affected.
            SynchronizationContext.SetSynchronizationContext(myOldContext)
            WindowsFormsSynchronizationContext.AutoInstall = True
            ' Deletion happens last, after any files the job wrote are closed.
            If paramOutputFolder IsNot Nothing Then JobTestData.DoDeleteOutput(paramOutputFolder)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the program's awaited work, posted back to this (UI) thread, run until paramDone holds.
    ''' </summary>
    Private Shared Sub DoPumpUntil(paramDone As Func(Of Boolean), paramSeconds As Integer)
        ' This only works inside DoRunAsOnUiThread; on any other context the cast throws.
        Dim myContext As JobUiContext = DirectCast(SynchronizationContext.Current, JobUiContext)
        ' The limit is wall-clock time from the first call.
        Dim dtmEnd As Date = Now.AddSeconds(paramSeconds)
        Do
            ' Posted work runs before each check, so at least one pump happens even if paramDone
            ' already holds.
            myContext.DoRunPosted()
            ' A timeout ends the loop without throwing; the test's assertions then report what is
            ' missing.
            If paramDone() OrElse Now > dtmEnd Then Exit Do
            ' A short sleep lets work on other threads progress between pumps.
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' The synchronization context of a test thread standing in for the program's UI thread: work
    ''' posted to it (the next step of an awaited job) runs when DoPumpUntil pumps.
    ''' </summary>
    Private NotInheritable Class JobUiContext
        Inherits SynchronizationContext

        ''' <summary>
        ''' Continuations are posted from thread-pool threads, so the queue must take concurrent
        ''' adds.
        ''' </summary>
        Private ReadOnly FPosted As New Concurrent.ConcurrentQueue(Of Action)

        ''' <summary>
        ''' Post only queues; nothing runs until DoRunPosted is called on the test thread. Send is
        ''' not overridden, so a Send runs at once on the calling thread.
        ''' </summary>
        Public Overrides Sub Post(paramCallback As SendOrPostCallback, paramState As Object)
            FPosted.Enqueue(Sub() paramCallback(paramState))
        End Sub

        ''' <summary>
        ''' A copy is the same object, so work posted to a copy lands in this queue.
        ''' </summary>
        Public Overrides Function CreateCopy() As SynchronizationContext
            Return Me
        End Function

        ''' <summary>
        ''' The loop drains until the queue is empty, including work posted by the actions it runs.
        ''' </summary>
        Public Sub DoRunPosted()
            Dim myAction As Action = Nothing
            While FPosted.TryDequeue(myAction)
                myAction()
            End While
        End Sub
    End Class

    ''' <summary>
    ''' A mail server on a loopback port that takes every message (AUTH PLAIN accepted) and keeps
    ''' each as its commands (MAIL FROM, RCPT TO, DATA lines) followed by the message text.
    ''' </summary>
    Private NotInheritable Class SmtpSink
        Implements IDisposable

        ''' <summary>
        ''' Port 0 lets the system pick a free loopback port.
        ''' </summary>
        Private ReadOnly FListener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Recorded messages, guarded by SyncLock since each connection is served on its own
        ''' thread.
        ''' </summary>
        Private ReadOnly FMessages As New List(Of String)

        Public Sub New()
            ' The listener starts before the accept thread, so Port is known as soon as the
            ' constructor returns.
            FListener.Start()
            Dim myThread As New Thread(AddressOf DoAccept) With {.IsBackground = True}
            myThread.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                ' This is the port the system chose, read back after Start.
                Return DirectCast(FListener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public ReadOnly Property Messages As List(Of String)
            Get
                SyncLock FMessages
                    ' A copy is returned, so callers can enumerate it while other connections add
                    ' messages.
                    Return New List(Of String)(FMessages)
                End SyncLock
            End Get
        End Property

        Private Sub DoAccept()
            Try
                Do
                    ' AcceptTcpClient blocks until a client connects; each client gets its own
                    ' thread.
                    Dim myClient As TcpClient = FListener.AcceptTcpClient()
                    Dim myThread As New Thread(Sub() DoServe(myClient)) With {.IsBackground = True}
                    myThread.Start()
                Loop
            Catch ex As Exception
                ' The listener was stopped.
            End Try
        End Sub

        Private Sub DoServe(paramClient As TcpClient)
            ' UTF8Encoding(False) writes no byte-order mark, which would otherwise come before the
            ' greeting.
            Using myStream As NetworkStream = paramClient.GetStream(), myReader As New StreamReader(myStream, Encoding.UTF8), myWriter As New StreamWriter(myStream, New UTF8Encoding(False))
                ' SMTP lines end in CR LF.
                myWriter.NewLine = vbCrLf
                myWriter.AutoFlush = True
                myWriter.WriteLine("220 localhost ESMTP")
                Dim sbMessage As New StringBuilder
                Do
                    Dim strLine As String = myReader.ReadLine()
                    If strLine Is Nothing Then Exit Do
                    ' Only the first word decides the reply, case-insensitively.
                    Select Case strLine.Split(" "c)(0).ToUpperInvariant()
                        Case "EHLO", "HELO"
                            ' "250-" marks a continued reply line and "250 " the last one, which
                            ' offers AUTH PLAIN.
                            myWriter.WriteLine("250-localhost")
                            myWriter.WriteLine("250 AUTH PLAIN")
                        Case "AUTH"
                            ' An AUTH line without inline credentials gets a 334 prompt, and the
                            ' next line is read as the credentials. Either way the login is
                            ' accepted.
                            If strLine.Split(" "c).Length < 3 Then
                                myWriter.WriteLine("334 ")
                                myReader.ReadLine()
                            End If
                            myWriter.WriteLine("235 2.7.0 Accepted")
                        Case "DATA"
                            ' The DATA line itself is kept, so the message text can later be found
                            ' after it.
                            sbMessage.AppendLine(strLine)
                            myWriter.WriteLine("354 End with <CRLF>.<CRLF>")
                            Dim strData As String = myReader.ReadLine()
                            ' Message lines are read up to the lone "." that ends the data.
                            While strData IsNot Nothing AndAlso strData <> "."
                                sbMessage.AppendLine(strData)
                                strData = myReader.ReadLine()
                            End While
                            SyncLock FMessages
                                FMessages.Add(sbMessage.ToString)
                            End SyncLock
                            ' Clearing the builder lets a second message on the same connection
                            ' start fresh.
                            sbMessage.Clear()
                            myWriter.WriteLine("250 2.0.0 Queued")
                        Case "QUIT"
                            myWriter.WriteLine("221 2.0.0 Bye")
                            Exit Do
                        Case Else
                            ' MAIL FROM, RCPT TO and any other command are recorded and accepted.
                            sbMessage.AppendLine(strLine)
                            myWriter.WriteLine("250 2.0.0 OK")
                    End Select
                Loop
            End Using
            ' The client is closed once the session ends or the stream runs out.
            paramClient.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener makes the blocked AcceptTcpClient throw, which ends the accept
            ' loop.
            FListener.Stop()
        End Sub
    End Class

    <Fact>
    Public Sub EInvoiceSubmit_SubmitsNoDocumentWhoseLinesCannotBeRead()
        DoRunAsOnUiThread(
            Sub()
                ' Apart from login, every request gets the same accepted-submission reply, so only
                ' the line read can stop the submit.
                Using myDb As New ScriptedDatabase(), myService As JobHttpSink = NewMyInvois(Function(r) Tuple.Create(202, "{""submissionUID"":""SUB1"",""acceptedDocuments"":[{""uuid"":""UUID1"",""invoiceCodeNumber"":""INV-001""}],""rejectedDocuments"":[]}"))
                    myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", NewEInvoiceStore(myService.BaseUrl))
                    myDb.Answer("pfGetEInvoiceTransactionForPendingSubmission", JobTestData.NewTable("DocumentType,DocumentNumber,AcLocationID", {"Customer Invoice", "INV-001", "L1"}))
                    myDb.Answer("pfGetAcEInvoiceTransactionMByDocumentNumber&&'INV-001'", NewTransaction("M1", "INV-001", "", ""))
                    ' Reading the document's lines fails with a known message.
                    myDb.Fail("pfGetAcEInvoiceTransactionDByDocumentNumber", "Lines unavailable")

                    Dim myManager As SmartEInvoiceTaskManager = NewEInvoiceManager(myDb)
                    Assert.True(myManager.DoTask_EINVOICE_DOCUMENTS_SUBMIT())
                    ' Pumping stops at whichever comes first, the reported error or a submit
                    ' update, so either outcome can be checked.
                    DoPumpUntil(Function() myManager.SyncErrorLog.ToString.Contains("Lines unavailable") OrElse myDb.Requests.Any(Function(r) r.Contains("_SubmitDocument_Update 'M1'")), 20)

                    ' The document is not sent without its lines, and the error is reported.
                    Assert.DoesNotContain(myService.Requests, Function(r) r.StartsWith("POST /api/v1.0/documentsubmissions"))
                    ' The line-read failure appears in the run's error log.
                    Assert.Contains("Lines unavailable", myManager.SyncErrorLog.ToString)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub EInvoiceGetSubmission_StoresAFailedSubmitWithoutAnErrorBodyAsInvalid()
        DoRunAsOnUiThread(
            Sub()
                ' A submission gets status 500 with an empty body; everything else gets 404.
                Using myDb As New ScriptedDatabase(), myService As JobHttpSink = NewMyInvois(Function(r) Tuple.Create(If(r.StartsWith("POST /api/v1.0/documentsubmissions"), 500, 404), ""))
                    myDb.Answer("pfGetAcEInvoiceStoreForEInvoiceProcess", NewEInvoiceStore(myService.BaseUrl))
                    ' INV-004 is listed as in progress, but its transaction has no submission ID.
                    myDb.Answer("pfGetEInvoiceTransactionForInProgressAccepted", JobTestData.NewTable("DocumentType,DocumentNumber", {"Customer Invoice", "INV-004"}))
                    ' With no submission ID, the job submits the document instead of polling it.
                    myDb.Answer("pfGetAcEInvoiceTransactionMByDocumentNumber&&'INV-004'", NewTransaction("M4", "INV-004", "", ""))

                    Assert.True(NewEInvoiceManager(myDb).DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION())
                    ' Pumping waits for the submit update that records the failure.
                    DoPumpUntil(Function() myDb.Requests.Any(Function(r) r.Contains("pfAcEInvoiceTransactionM_SubmitDocument_Update 'M4'")), 20)

                    ' A server error with an empty body is still stored as an Invalid submission.
                    Assert.Contains("'M4', 'Submitted', 'Invalid', 'Invalid'", myDb.Requests.Single(Function(r) r.Contains("_SubmitDocument_Update 'M4'")))
                End Using
            End Sub)
    End Sub

End Class
