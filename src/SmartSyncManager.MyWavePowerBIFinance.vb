' Runs the scheduled uploads of finance reference data to MyWave Power BI, with one public
' function for each data set: fiscal year, fiscal month, company, location, account chart, account
' type and account special type. Each function asks the stored procedure
' pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask for the task rows of its own enum member. It
' then builds API credentials from each row and passes them, together with this class's progress
' label, progress bar, process log and error log, to a new MyWavePowerBITaskManager that runs the
' matching DoTask method. The error log is state they share: it goes into each manager, is taken
' back after each task, and both failure paths append to it. Each function returns True when every
' row ran without an exception, including when no rows came back, and returns False after logging
' the first failure.
Imports BoostApiSDK
Imports ComponentPro.IO
Imports ComponentPro.Net
Imports ComponentPro.Saver
Imports ComponentPro.Security
Imports Lazop
Imports MailBee.Mime
Imports MailBee.Pop3Mail
Imports MailBee.SmtpMail
Imports Newtonsoft.Json
Imports SmartEInvoiceRestClient
Imports SmartGrabFoodIntegration
Imports SmartGrabMartIntegration
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports Atp.FileSystem
Imports Atp.Ftp
Imports DevExpress.XtraEditors
Imports System.Windows.Forms
Imports System.Web
Imports Staff = SmartAccLibrary

Imports SmartDocJSONModel
Imports SmartDocProvider.SmartDocDataProvider
Imports SmartLexiconProvider
Imports Ionic.Zip
Imports System.Drawing.Imaging
Imports SmartAccLibrary
Imports BusinessObjects
Imports AutoReminder
Imports SmartGrabFoodIntegration.SmartGrabFood
Imports GalsaRoLibrary
Imports SmartPackageChain
Imports SmartPickLevy
Imports SmartGrabCarIntegration
Imports SHS_EMonthlyReport_Utility
Imports RestSharp

Imports System.Net.Security
Imports System.Text.Json
Imports System.Net.Http
Imports System.ComponentModel.DataAnnotations
Imports DevExpress.XtraEditors.Repository
Imports System.Net.Http.Headers
Imports Text = System.Text
Imports RestSharp.Serializers
Imports DevExpress.XtraSpreadsheet.Utils
Imports ValbeRo.SmartLenderIntegration
Imports ValbeRo.SmartLOLSalesPersonIntegration
Imports SmartOnlineStoreIntegration
Imports System.ServiceModel.Configuration
Imports SmartLazadaIntegration
Imports SmartTikTokIntegration
Imports DevExpress.Utils.Behaviors
Imports SmartPoslajuIntegration

Partial Public Class SmartSyncManager

#Region "DETAILS BELOW MODULES - MYWAVE POWER BI UPLOADING"


    ''' <summary>
    ''' Runs the fiscal year task for every row the lookup returns. It returns True when no
    ''' exception escaped, and False after writing the first one's message to SyncErrorLog.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR() As Boolean
        ' Only the line after the loop sets this to True, so every path that leaves the Try early
        ' ends with False.
        Dim bReturn As Boolean = False

        Dim oDT_Task As New DataTable

        ' The connection is created before the Try so that the Finally can reach it. An exception
        ' from this constructor is not caught here and leaves the method without being logged.
        Dim oSqlConn As New SqlClient.SqlConnection(Me.FAcDBConnection.DBConnectionString)
        Try

            ' Opening inside the Try means a failed open is logged and returns False. The
            ' connection then stays open through the whole loop, because only the Finally closes
            ' it.
            oSqlConn.Open()

            ' Every function in this region calls the same procedure; only the task parameter
            ' below tells them apart.
            Dim sSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using adapter As New SqlClient.SqlDataAdapter(sSQL, oSqlConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout counts seconds, so the lookup may run for up to ten minutes. A
                ' timeout throws, and the outer Catch logs it.
                adapter.SelectCommand.CommandTimeout = 600
                ' Enum ToString yields the member name, so the procedure receives the text
                ' MYWAVE_POWERBI_FINANCE_ACFISCALYEAR. This member has to name the same data set
                ' as the DoTask method called below, so a copy of this function for a new data set
                ' must change both.
                adapter.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACFISCALYEAR.ToString())
                ' The connection is already open, so Fill leaves it open instead of opening and
                ' closing it by itself.
                adapter.Fill(oDT_Task)
            End Using

            ' An empty table skips the loop and the function still returns True. True therefore
            ' means that nothing failed, not that anything was uploaded. Rows run one at a time,
            ' in the order the procedure returns them.
            For Each oRow As DataRow In oDT_Task.Rows
                ' ToString on a DBNull column gives an empty string, so a null text column passes
                ' through as empty instead of throwing. A column name missing from the result set
                ' throws ArgumentException, which ends the method through the outer Catch.
                Dim sAcMyWavePowerBIProjectMID As String = oRow("AcMyWavePowerBIProjectMID").ToString()
                Dim sAcMyWavePowerBITaskMID As String = oRow("AcMyWavePowerBITaskMID").ToString()
                Dim sAcCompanyID As String = oRow("AcCompanyID").ToString()
                ' Convert.ToDateTime throws on DBNull, and this line is outside the inner Try.
                ' A task row with no EffectiveDate therefore ends the method with False, and
                ' the outer Catch writes the error to SyncErrorLog.
                Dim dEffectiveDate As Date = Convert.ToDateTime(oRow("EffectiveDate"))
                Dim sAcMyWavePowerBIStoreID As String = oRow("AcMyWavePowerBIStoreID").ToString()

                Dim sClientID As String = oRow("ClientID").ToString()
                Dim sClientPassword As String = oRow("ClientPassword").ToString()
                Dim sHostName As String = oRow("HostName").ToString()
                Dim sCompanyUUID As String = oRow("CompanyUUID").ToString()
                Dim sBaseUrl As String = oRow("BaseUrl").ToString()
                Dim sMyWaveFinanceEndPoint As String = oRow("MyWaveFinanceEndPoint").ToString()
                Dim sServiceUrl As String = oRow("ServiceUrl").ToString()

                ' Each row gets a new credentials object, so one row's host, company and endpoint
                ' cannot carry over into the next task.
                Dim oMyWavePowerBICredentials As New MyWavePowerBI_API_Credentials
                oMyWavePowerBICredentials.Username = sClientID
                oMyWavePowerBICredentials.Password_Encrypted = sClientPassword
                oMyWavePowerBICredentials.Host = sHostName
                oMyWavePowerBICredentials.CompanyUUID = sCompanyUUID
                ' No separator is added between BaseUrl and MyWaveFinanceEndPoint, only before
                ' ServiceUrl, so one of the first two must carry the slash. For example, "B/" +
                ' "fin" + "/" + "year" gives "B/fin/year", while BaseUrl "B" gives "Bfin/year". If
                ' all three columns are null, the endpoint is just "/".
                oMyWavePowerBICredentials.APIEndPoint = $"{sBaseUrl}{sMyWaveFinanceEndPoint}/{sServiceUrl}"

                Try

                    ' Each row gets a new manager. The only things carried between rows are the
                    ' shared controls and the error log.
                    Dim oMyWavePowerBITaskManager As MyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)
                    oMyWavePowerBITaskManager.AcCompanyID = sAcCompanyID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = sAcMyWavePowerBIProjectMID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = sAcMyWavePowerBIStoreID
                    ' All of these assignments come before the DoTask call, which is the step that
                    ' runs the task with them.
                    oMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    ' The same label, progress bar and log control go to every manager created in
                    ' this region.
                    oMyWavePowerBITaskManager.lblProgress = lblProgress
                    oMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    oMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    oMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    ' A fixed name for runs started from these functions, whatever
                    ' MySyncTriggerMethod holds.
                    oMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    oMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = oMyWavePowerBICredentials
                    oMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR()
                    ' This is read back after the task runs, so the log the manager holds at
                    ' the end becomes this class's log for the next row and for the caller. If
                    ' DoTask throws, this line is skipped and the outer Catch appends to the log
                    ' this class held before the call.
                    SyncErrorLog = oMyWavePowerBITaskManager.SyncErrorLog
                    ' This only clears the local variable; the next row builds its own manager.
                    oMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to MyWave PowerBI"
                    ' Throwing here ends the For Each, so rows after a failed one are not
                    ' uploaded in this run. The outer Catch logs the new exception's message,
                    ' which carries the inner exception's message, and returns False.
                    Throw New Exception(sMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' Reached only when the task for every row has returned without throwing.
            bReturn = True
        Catch ex As Exception
            ' Only the message is kept, not the stack trace. For a task failure it is the prefixed
            ' text built in the inner Catch.
            SyncErrorLog.AppendLine(ex.Message)

            bReturn = False
        Finally
            ' Runs after success and failure alike, and releases the connection that has been open
            ' since the lookup.
            oSqlConn.Close()
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the fiscal month task with the same flow as the fiscal year function: one lookup by
    ''' task name, then one manager for each returned row.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH() As Boolean
        Dim bReturn As Boolean = False

        Dim oDT_Task As New DataTable

        ' This connection serves only the task lookup. The manager is given FAcDBConnection
        ' itself, not this open connection.
        Dim oSqlConn As New SqlClient.SqlConnection(Me.FAcDBConnection.DBConnectionString)
        Try

            ' If Open fails, the loop never runs, and the method logs the error and returns False.
            oSqlConn.Open()

            Dim sSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using adapter As New SqlClient.SqlDataAdapter(sSQL, oSqlConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' The member name MYWAVE_POWERBI_FINANCE_ACFISCALMONTH filters the procedure's
                ' rows. It must describe the same data set as
                ' DoTask_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH, which is called below.
                adapter.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACFISCALMONTH.ToString())
                adapter.Fill(oDT_Task)
            End Using

            ' Duplicate task rows are not filtered out here, so two rows for the same company each
            ' get their own run.
            For Each oRow As DataRow In oDT_Task.Rows
                Dim sAcMyWavePowerBIProjectMID As String = oRow("AcMyWavePowerBIProjectMID").ToString()
                Dim sAcMyWavePowerBITaskMID As String = oRow("AcMyWavePowerBITaskMID").ToString()
                Dim sAcCompanyID As String = oRow("AcCompanyID").ToString()
                ' A DBNull here ends the method with False, logged by the outer Catch, because
                ' this is outside the inner Try.
                Dim dEffectiveDate As Date = Convert.ToDateTime(oRow("EffectiveDate"))
                Dim sAcMyWavePowerBIStoreID As String = oRow("AcMyWavePowerBIStoreID").ToString()

                Dim sClientID As String = oRow("ClientID").ToString()
                ' The value is read as text and placed unchanged in Password_Encrypted; this
                ' function does not transform it.
                Dim sClientPassword As String = oRow("ClientPassword").ToString()
                Dim sHostName As String = oRow("HostName").ToString()
                Dim sCompanyUUID As String = oRow("CompanyUUID").ToString()
                Dim sBaseUrl As String = oRow("BaseUrl").ToString()
                Dim sMyWaveFinanceEndPoint As String = oRow("MyWaveFinanceEndPoint").ToString()
                Dim sServiceUrl As String = oRow("ServiceUrl").ToString()

                Dim oMyWavePowerBICredentials As New MyWavePowerBI_API_Credentials
                oMyWavePowerBICredentials.Username = sClientID
                oMyWavePowerBICredentials.Password_Encrypted = sClientPassword
                oMyWavePowerBICredentials.Host = sHostName
                oMyWavePowerBICredentials.CompanyUUID = sCompanyUUID
                ' The endpoint is joined from three columns with a slash only before ServiceUrl,
                ' for example "B/" + "fin" + "/" + "month" = "B/fin/month".
                oMyWavePowerBICredentials.APIEndPoint = $"{sBaseUrl}{sMyWaveFinanceEndPoint}/{sServiceUrl}"

                Try

                    Dim oMyWavePowerBITaskManager As MyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)
                    oMyWavePowerBITaskManager.AcCompanyID = sAcCompanyID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = sAcMyWavePowerBIProjectMID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = sAcMyWavePowerBIStoreID
                    oMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oMyWavePowerBITaskManager.lblProgress = lblProgress
                    oMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    oMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    ' The manager receives the current log, so its entries follow whatever earlier
                    ' rows have already written.
                    oMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    oMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    oMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = oMyWavePowerBICredentials
                    ' This is the only call that differs from the sibling functions apart from the
                    ' enum member above.
                    oMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH()
                    SyncErrorLog = oMyWavePowerBITaskManager.SyncErrorLog
                    oMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to MyWave PowerBI"
                    ' Wrapping keeps the original exception as InnerException and puts its text
                    ' after a fixed prefix. For example, an inner message "Timeout" is logged as
                    ' "Failed to export to MyWave PowerBI: Timeout".
                    Throw New Exception(sMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' True only after the task for the last row has returned normally.
            bReturn = True
        Catch ex As Exception
            ' Lookup failures and task failures both end up here. The prefix added by the inner
            ' Catch is what tells them apart in the log.
            SyncErrorLog.AppendLine(ex.Message)

            bReturn = False
        Finally
            ' Close is also called when Open failed, and SqlConnection.Close on a connection that
            ' is not open does not throw.
            oSqlConn.Close()
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the company task for each active task row. It returns True if none threw, and False
    ''' with the message logged otherwise.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACCOMPANY() As Boolean
        Dim bReturn As Boolean = False

        Dim oDT_Task As New DataTable

        Dim oSqlConn As New SqlClient.SqlConnection(Me.FAcDBConnection.DBConnectionString)
        Try

            ' The connection stays open from here until the Finally, including while each row's
            ' task runs.
            oSqlConn.Open()

            Dim sSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using adapter As New SqlClient.SqlDataAdapter(sSQL, oSqlConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' MYWAVE_POWERBI_FINANCE_ACCOMPANY must match
                ' DoTask_MYWAVE_POWERBI_FINANCE_ACCOMPANY below, or rows for one data set would
                ' run another data set's task.
                adapter.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACCOMPANY.ToString())
                adapter.Fill(oDT_Task)
            End Using

            ' With no matching rows the loop body never runs and the result is True.
            For Each oRow As DataRow In oDT_Task.Rows
                Dim sAcMyWavePowerBIProjectMID As String = oRow("AcMyWavePowerBIProjectMID").ToString()
                Dim sAcMyWavePowerBITaskMID As String = oRow("AcMyWavePowerBITaskMID").ToString()
                ' This is the company the manager is set to, so each row sends data under its own
                ' company.
                Dim sAcCompanyID As String = oRow("AcCompanyID").ToString()
                ' A DBNull here ends the method with False, logged by the outer Catch, because
                ' this is outside the inner Try.
                Dim dEffectiveDate As Date = Convert.ToDateTime(oRow("EffectiveDate"))
                Dim sAcMyWavePowerBIStoreID As String = oRow("AcMyWavePowerBIStoreID").ToString()

                Dim sClientID As String = oRow("ClientID").ToString()
                Dim sClientPassword As String = oRow("ClientPassword").ToString()
                Dim sHostName As String = oRow("HostName").ToString()
                Dim sCompanyUUID As String = oRow("CompanyUUID").ToString()
                Dim sBaseUrl As String = oRow("BaseUrl").ToString()
                Dim sMyWaveFinanceEndPoint As String = oRow("MyWaveFinanceEndPoint").ToString()
                Dim sServiceUrl As String = oRow("ServiceUrl").ToString()

                Dim oMyWavePowerBICredentials As New MyWavePowerBI_API_Credentials
                oMyWavePowerBICredentials.Username = sClientID
                oMyWavePowerBICredentials.Password_Encrypted = sClientPassword
                oMyWavePowerBICredentials.Host = sHostName
                oMyWavePowerBICredentials.CompanyUUID = sCompanyUUID
                ' Worked example: BaseUrl "B/", endpoint "fin" and service "company" give
                ' "B/fin/company".
                oMyWavePowerBICredentials.APIEndPoint = $"{sBaseUrl}{sMyWaveFinanceEndPoint}/{sServiceUrl}"

                Try

                    ' The manager is built from FAcDBConnection, the same connection settings this
                    ' method used for the lookup.
                    Dim oMyWavePowerBITaskManager As MyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)
                    oMyWavePowerBITaskManager.AcCompanyID = sAcCompanyID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = sAcMyWavePowerBIProjectMID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = sAcMyWavePowerBIStoreID
                    oMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oMyWavePowerBITaskManager.lblProgress = lblProgress
                    oMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    oMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    oMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    oMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    oMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = oMyWavePowerBICredentials
                    ' Runs only after every property above is set.
                    oMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACCOMPANY()
                    SyncErrorLog = oMyWavePowerBITaskManager.SyncErrorLog
                    oMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to MyWave PowerBI"
                    ' Rethrowing ends the loop at the failing row. Rows already processed keep
                    ' their results, but later rows wait for the next run.
                    Throw New Exception(sMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' This is not reached if any row threw.
            bReturn = True
        Catch ex As Exception
            ' The log keeps the message of whichever exception reached this point first, whether
            ' it came from the lookup or from a task.
            SyncErrorLog.AppendLine(ex.Message)

            bReturn = False
        Finally
            ' Closes the lookup connection whichever way the Try ended.
            oSqlConn.Close()
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the location task for each row the lookup returns, using the same credentials and
    ''' manager setup as the other functions in this region.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACLOCATION() As Boolean
        Dim bReturn As Boolean = False

        Dim oDT_Task As New DataTable

        Dim oSqlConn As New SqlClient.SqlConnection(Me.FAcDBConnection.DBConnectionString)
        Try

            ' An open failure skips the lookup and the loop, and the method logs the error and
            ' returns False.
            oSqlConn.Open()

            Dim sSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using adapter As New SqlClient.SqlDataAdapter(sSQL, oSqlConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' This is a ten-minute limit in seconds, applied only to the lookup procedure and
                ' not to the upload.
                adapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives the text MYWAVE_POWERBI_FINANCE_ACLOCATION, the enum
                ' member's name.
                adapter.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACLOCATION.ToString())
                adapter.Fill(oDT_Task)
            End Using

            ' Each row is one task configuration and is handled completely before the next row
            ' starts.
            For Each oRow As DataRow In oDT_Task.Rows
                Dim sAcMyWavePowerBIProjectMID As String = oRow("AcMyWavePowerBIProjectMID").ToString()
                Dim sAcMyWavePowerBITaskMID As String = oRow("AcMyWavePowerBITaskMID").ToString()
                Dim sAcCompanyID As String = oRow("AcCompanyID").ToString()
                ' A DBNull here ends the method with False, logged by the outer Catch, because
                ' this is outside the inner Try.
                Dim dEffectiveDate As Date = Convert.ToDateTime(oRow("EffectiveDate"))
                ' An empty store ID column reaches the manager as an empty string.
                Dim sAcMyWavePowerBIStoreID As String = oRow("AcMyWavePowerBIStoreID").ToString()

                Dim sClientID As String = oRow("ClientID").ToString()
                Dim sClientPassword As String = oRow("ClientPassword").ToString()
                Dim sHostName As String = oRow("HostName").ToString()
                Dim sCompanyUUID As String = oRow("CompanyUUID").ToString()
                Dim sBaseUrl As String = oRow("BaseUrl").ToString()
                Dim sMyWaveFinanceEndPoint As String = oRow("MyWaveFinanceEndPoint").ToString()
                Dim sServiceUrl As String = oRow("ServiceUrl").ToString()

                Dim oMyWavePowerBICredentials As New MyWavePowerBI_API_Credentials
                oMyWavePowerBICredentials.Username = sClientID
                oMyWavePowerBICredentials.Password_Encrypted = sClientPassword
                oMyWavePowerBICredentials.Host = sHostName
                oMyWavePowerBICredentials.CompanyUUID = sCompanyUUID
                ' Because of the "/" before ServiceUrl, an empty ServiceUrl leaves a trailing
                ' slash, for example "B/fin/".
                oMyWavePowerBICredentials.APIEndPoint = $"{sBaseUrl}{sMyWaveFinanceEndPoint}/{sServiceUrl}"

                Try

                    ' A new manager for each row means no task settings carry over between rows.
                    Dim oMyWavePowerBITaskManager As MyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)
                    oMyWavePowerBITaskManager.AcCompanyID = sAcCompanyID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = sAcMyWavePowerBIProjectMID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = sAcMyWavePowerBIStoreID
                    oMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oMyWavePowerBITaskManager.lblProgress = lblProgress
                    oMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    oMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    ' The log passed in here is the one taken back from the previous row's
                    ' manager, or the original log for the first row.
                    oMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    oMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    oMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = oMyWavePowerBICredentials
                    ' This is the step that calls the location task on the manager.
                    oMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACLOCATION()
                    SyncErrorLog = oMyWavePowerBITaskManager.SyncErrorLog
                    oMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to MyWave PowerBI"
                    ' Passing ex as the second argument keeps the original exception reachable as
                    ' InnerException. The outer Catch logs only the combined message.
                    Throw New Exception(sMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' True here means that every location row completed without an exception.
            bReturn = True
        Catch ex As Exception
            ' A failure in the lookup or in any row is written here once, and the function then
            ' returns False.
            SyncErrorLog.AppendLine(ex.Message)

            bReturn = False
        Finally
            ' The connection is closed here and nowhere else.
            oSqlConn.Close()
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the account chart task for each active task row, following the same lookup-then-run
    ''' steps as the other functions.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART() As Boolean
        Dim bReturn As Boolean = False

        Dim oDT_Task As New DataTable

        Dim oSqlConn As New SqlClient.SqlConnection(Me.FAcDBConnection.DBConnectionString)
        Try

            ' The connection opened here is the one Fill uses, and it stays open until the
            ' Finally.
            oSqlConn.Open()

            Dim sSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using adapter As New SqlClient.SqlDataAdapter(sSQL, oSqlConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART selects the rows, and the matching DoTask
                ' method below runs the task for them.
                adapter.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART.ToString())
                adapter.Fill(oDT_Task)
            End Using

            ' The returned order sets the upload order, and a failure stops any rows after it.
            For Each oRow As DataRow In oDT_Task.Rows
                Dim sAcMyWavePowerBIProjectMID As String = oRow("AcMyWavePowerBIProjectMID").ToString()
                Dim sAcMyWavePowerBITaskMID As String = oRow("AcMyWavePowerBITaskMID").ToString()
                Dim sAcCompanyID As String = oRow("AcCompanyID").ToString()
                ' A DBNull here ends the method with False, logged by the outer Catch, because
                ' this is outside the inner Try.
                Dim dEffectiveDate As Date = Convert.ToDateTime(oRow("EffectiveDate"))
                Dim sAcMyWavePowerBIStoreID As String = oRow("AcMyWavePowerBIStoreID").ToString()

                ' ClientID becomes the credentials' Username below.
                Dim sClientID As String = oRow("ClientID").ToString()
                Dim sClientPassword As String = oRow("ClientPassword").ToString()
                Dim sHostName As String = oRow("HostName").ToString()
                Dim sCompanyUUID As String = oRow("CompanyUUID").ToString()
                Dim sBaseUrl As String = oRow("BaseUrl").ToString()
                Dim sMyWaveFinanceEndPoint As String = oRow("MyWaveFinanceEndPoint").ToString()
                Dim sServiceUrl As String = oRow("ServiceUrl").ToString()

                Dim oMyWavePowerBICredentials As New MyWavePowerBI_API_Credentials
                oMyWavePowerBICredentials.Username = sClientID
                oMyWavePowerBICredentials.Password_Encrypted = sClientPassword
                oMyWavePowerBICredentials.Host = sHostName
                oMyWavePowerBICredentials.CompanyUUID = sCompanyUUID
                ' For example, "B/" + "fin" + "/" + "chart" gives "B/fin/chart"; a null BaseUrl
                ' leaves "fin/chart".
                oMyWavePowerBICredentials.APIEndPoint = $"{sBaseUrl}{sMyWaveFinanceEndPoint}/{sServiceUrl}"

                Try

                    ' Each row gets its own manager, so settings from one chart row do not reach
                    ' the next.
                    Dim oMyWavePowerBITaskManager As MyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)
                    oMyWavePowerBITaskManager.AcCompanyID = sAcCompanyID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = sAcMyWavePowerBIProjectMID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = sAcMyWavePowerBIStoreID
                    oMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oMyWavePowerBITaskManager.lblProgress = lblProgress
                    oMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    oMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    ' The shared log goes in before the call so the task can add its entries to
                    ' it.
                    oMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    oMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    oMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = oMyWavePowerBICredentials
                    ' This is the only account chart specific call in the loop body.
                    oMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART()
                    SyncErrorLog = oMyWavePowerBITaskManager.SyncErrorLog
                    oMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to MyWave PowerBI"
                    ' The prefix marks the logged line as a task failure, not a lookup failure.
                    Throw New Exception(sMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' Reached only if no row threw.
            bReturn = True
        Catch ex As Exception
            ' The message is logged before False is returned, so callers can inspect SyncErrorLog
            ' to see why.
            SyncErrorLog.AppendLine(ex.Message)

            bReturn = False
        Finally
            ' Runs even when Open or Fill threw.
            oSqlConn.Close()
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the account type task for each active task row. It returns False with the message
    ''' logged on the first exception.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE() As Boolean
        Dim bReturn As Boolean = False

        Dim oDT_Task As New DataTable

        Dim oSqlConn As New SqlClient.SqlConnection(Me.FAcDBConnection.DBConnectionString)
        Try

            ' Opened once and reused by the adapter below, which does not close it.
            oSqlConn.Open()

            Dim sSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using adapter As New SqlClient.SqlDataAdapter(sSQL, oSqlConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives the member name MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE, and
                ' that member must match the DoTask method called in the loop.
                adapter.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE.ToString())
                adapter.Fill(oDT_Task)
            End Using

            ' An empty result gives True without calling any task.
            For Each oRow As DataRow In oDT_Task.Rows
                Dim sAcMyWavePowerBIProjectMID As String = oRow("AcMyWavePowerBIProjectMID").ToString()
                Dim sAcMyWavePowerBITaskMID As String = oRow("AcMyWavePowerBITaskMID").ToString()
                Dim sAcCompanyID As String = oRow("AcCompanyID").ToString()
                ' A DBNull here ends the method with False, logged by the outer Catch, because
                ' this is outside the inner Try.
                Dim dEffectiveDate As Date = Convert.ToDateTime(oRow("EffectiveDate"))
                Dim sAcMyWavePowerBIStoreID As String = oRow("AcMyWavePowerBIStoreID").ToString()

                Dim sClientID As String = oRow("ClientID").ToString()
                Dim sClientPassword As String = oRow("ClientPassword").ToString()
                Dim sHostName As String = oRow("HostName").ToString()
                Dim sCompanyUUID As String = oRow("CompanyUUID").ToString()
                Dim sBaseUrl As String = oRow("BaseUrl").ToString()
                Dim sMyWaveFinanceEndPoint As String = oRow("MyWaveFinanceEndPoint").ToString()
                ' ServiceUrl is the last part of the endpoint, placed after the only slash this
                ' code adds.
                Dim sServiceUrl As String = oRow("ServiceUrl").ToString()

                Dim oMyWavePowerBICredentials As New MyWavePowerBI_API_Credentials
                oMyWavePowerBICredentials.Username = sClientID
                oMyWavePowerBICredentials.Password_Encrypted = sClientPassword
                oMyWavePowerBICredentials.Host = sHostName
                oMyWavePowerBICredentials.CompanyUUID = sCompanyUUID
                ' For example, "B/" + "fin" + "/" + "type" = "B/fin/type".
                oMyWavePowerBICredentials.APIEndPoint = $"{sBaseUrl}{sMyWaveFinanceEndPoint}/{sServiceUrl}"

                Try

                    ' Constructing the manager is inside the inner Try, so a constructor failure
                    ' is also reported as a failed export.
                    Dim oMyWavePowerBITaskManager As MyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)
                    oMyWavePowerBITaskManager.AcCompanyID = sAcCompanyID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = sAcMyWavePowerBIProjectMID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = sAcMyWavePowerBIStoreID
                    oMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oMyWavePowerBITaskManager.lblProgress = lblProgress
                    oMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    oMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    ' The manager starts from the log as the previous row left it.
                    oMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    oMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    oMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = oMyWavePowerBICredentials
                    ' This is the call that runs the account type task with the properties set
                    ' above.
                    oMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE()
                    SyncErrorLog = oMyWavePowerBITaskManager.SyncErrorLog
                    oMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to MyWave PowerBI"
                    ' After this throw, no later account type row runs in this call.
                    Throw New Exception(sMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' Set only after the loop completes.
            bReturn = True
        Catch ex As Exception
            ' Only the text is logged; the exception object itself goes no further than this
            ' Catch.
            SyncErrorLog.AppendLine(ex.Message)

            bReturn = False
        Finally
            ' Releases the lookup connection on every path.
            oSqlConn.Close()
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the account special type task for each active task row, using the same steps and the
    ''' same return rule as the other functions in this region.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE() As Boolean
        Dim bReturn As Boolean = False

        Dim oDT_Task As New DataTable

        Dim oSqlConn As New SqlClient.SqlConnection(Me.FAcDBConnection.DBConnectionString)
        Try

            ' A failed open is logged and gives False, and no task runs.
            oSqlConn.Open()

            Dim sSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using adapter As New SqlClient.SqlDataAdapter(sSQL, oSqlConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' The member name MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE is sent as text and
                ' must match the DoTask method below.
                adapter.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE.ToString())
                adapter.Fill(oDT_Task)
            End Using

            ' Rows are handled in returned order, each with its own credentials and manager.
            For Each oRow As DataRow In oDT_Task.Rows
                Dim sAcMyWavePowerBIProjectMID As String = oRow("AcMyWavePowerBIProjectMID").ToString()
                Dim sAcMyWavePowerBITaskMID As String = oRow("AcMyWavePowerBITaskMID").ToString()
                Dim sAcCompanyID As String = oRow("AcCompanyID").ToString()
                ' A DBNull here ends the method with False, logged by the outer Catch, because
                ' this is outside the inner Try.
                Dim dEffectiveDate As Date = Convert.ToDateTime(oRow("EffectiveDate"))
                Dim sAcMyWavePowerBIStoreID As String = oRow("AcMyWavePowerBIStoreID").ToString()

                Dim sClientID As String = oRow("ClientID").ToString()
                Dim sClientPassword As String = oRow("ClientPassword").ToString()
                Dim sHostName As String = oRow("HostName").ToString()
                Dim sCompanyUUID As String = oRow("CompanyUUID").ToString()
                Dim sBaseUrl As String = oRow("BaseUrl").ToString()
                Dim sMyWaveFinanceEndPoint As String = oRow("MyWaveFinanceEndPoint").ToString()
                Dim sServiceUrl As String = oRow("ServiceUrl").ToString()

                Dim oMyWavePowerBICredentials As New MyWavePowerBI_API_Credentials
                oMyWavePowerBICredentials.Username = sClientID
                oMyWavePowerBICredentials.Password_Encrypted = sClientPassword
                oMyWavePowerBICredentials.Host = sHostName
                oMyWavePowerBICredentials.CompanyUUID = sCompanyUUID
                ' For example, "B/" + "fin" + "/" + "special" gives "B/fin/special".
                oMyWavePowerBICredentials.APIEndPoint = $"{sBaseUrl}{sMyWaveFinanceEndPoint}/{sServiceUrl}"

                Try

                    ' A new manager per row, built from the same connection settings as the
                    ' lookup.
                    Dim oMyWavePowerBITaskManager As MyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)
                    oMyWavePowerBITaskManager.AcCompanyID = sAcCompanyID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = sAcMyWavePowerBIProjectMID
                    oMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = sAcMyWavePowerBIStoreID
                    oMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oMyWavePowerBITaskManager.lblProgress = lblProgress
                    oMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    oMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    oMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    oMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    oMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = oMyWavePowerBICredentials
                    ' This is the special type call; everything else in the loop matches the
                    ' sibling functions.
                    oMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE()
                    SyncErrorLog = oMyWavePowerBITaskManager.SyncErrorLog
                    oMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to MyWave PowerBI"
                    ' The wrapped message reaches the outer Catch, which logs it and returns
                    ' False.
                    Throw New Exception(sMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' True only if every row ran without an exception, or if there were no rows.
            bReturn = True
        Catch ex As Exception
            ' Records why the function failed, for the caller to read from SyncErrorLog.
            SyncErrorLog.AppendLine(ex.Message)

            bReturn = False
        Finally
            ' Closes the connection opened before the lookup, whichever way the Try ended.
            oSqlConn.Close()
        End Try

        Return bReturn
    End Function

#End Region

End Class
