' Runs single sync and upload jobs for SmartSyncManager, each as a wrapper that builds a task
' object, gives it this manager's progress bar, progress label and shared SyncErrorLog, runs it,
' and reports success as a Boolean. The DoSync and Norneno DoProcess wrappers all pass
' FAcDBConnection and MySyncTriggerMethod to the task's RunProcess and then take the task's
' SyncErrorLog back, so errors from successive calls build up in one log. The Boost method
' authenticates each AcBoostStore row against Boost with a sandbox or live credential pair, writes
' any new token back to matching rows, and returns the outlet IDs that got no token. The SQL
' Accounting methods ask a stored procedure for the active auto-task rows of one task kind, log in
' to SQL Accounting per row, and run the matching upload on a SQLAccountingTaskManager. Each of
' those methods releases that row's login whether or not the upload succeeds.
Imports System.Data.SqlClient
Imports BoostApiSDK

Partial Public Class SmartSyncManager




    ''' <summary>
    ''' Shared with each task, which appends its errors to it. The DoSync and DoProcess methods here
    ''' add the message of an exception that ends them.
    ''' </summary>

    Public Function DoSync_AcStockBarcode() As Boolean
        ' Starts as False so that only a RunProcess that returns without throwing gives True.
        ' Every DoSync and DoProcess wrapper in this class uses the same pattern.
        Dim ReturnResult As Boolean = False

        Try
            ' A new task object is built on every call. Its progress bar, label and log are set
            ' before RunProcess is called, so they are in place for the whole run.
            Dim MyAcStockBarcode As New SyncAcStockBarcode
            MyAcStockBarcode.pbarMaster = Me.pbarMaster
            MyAcStockBarcode.lblProgress = Me.lblProgress
            MyAcStockBarcode.SyncErrorLog = Me.SyncErrorLog
            MyAcStockBarcode.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            ' Reading the log back after the run leaves this manager holding whatever log object
            ' the task ended with, even if the task replaced it. When RunProcess throws, this step
            ' is skipped and the manager keeps the log it handed over.
            SyncErrorLog = MyAcStockBarcode.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            ' When no log has been set, the failure shows only through the False return. The
            ' prefix names the task, so its line can be told apart from other tasks' errors in the
            ' shared log.
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockBarcode: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same flow as DoSync_AcStockBarcode, with SyncAcStockSupplierAs as the task and
    ''' AcStockSupplierAs as the log prefix.
    ''' </summary>
    Public Function DoSync_AcStockSupplierAs() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyAcStockSupplierAs As New SyncAcStockSupplierAs
            MyAcStockSupplierAs.pbarMaster = Me.pbarMaster
            MyAcStockSupplierAs.lblProgress = Me.lblProgress
            MyAcStockSupplierAs.SyncErrorLog = Me.SyncErrorLog
            MyAcStockSupplierAs.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcStockSupplierAs.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockSupplierAs: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same flow as DoSync_AcStockBarcode, using SyncAcPOSPurchaseHistorySource. A failure is
    ''' logged with the AcPOSPurchaseHistorySource prefix.
    ''' </summary>
    Public Function DoSync_AcPOSPurchaseHistorySource() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyAcPOSPurchaseHistorySource As New SyncAcPOSPurchaseHistorySource
            MyAcPOSPurchaseHistorySource.pbarMaster = Me.pbarMaster
            MyAcPOSPurchaseHistorySource.lblProgress = Me.lblProgress
            MyAcPOSPurchaseHistorySource.SyncErrorLog = Me.SyncErrorLog
            MyAcPOSPurchaseHistorySource.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcPOSPurchaseHistorySource.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcPOSPurchaseHistorySource: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcStockBOM. An exception from RunProcess is turned into a
    ''' False return plus a prefixed log line instead of reaching the caller.
    ''' </summary>
    Public Function DoSync_AcStockBOM() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyAcStockBOM As New SyncAcStockBOM
            MyAcStockBOM.pbarMaster = Me.pbarMaster
            MyAcStockBOM.lblProgress = Me.lblProgress
            MyAcStockBOM.SyncErrorLog = Me.SyncErrorLog
            MyAcStockBOM.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcStockBOM.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockBOM: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcStockMatrix against FAcDBConnection with the manager's
    ''' trigger method.
    ''' </summary>
    Public Function DoSync_AcStockMatrix() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyAcStockMatrix As New SyncAcStockMatrix
            MyAcStockMatrix.pbarMaster = Me.pbarMaster
            MyAcStockMatrix.lblProgress = Me.lblProgress
            MyAcStockMatrix.SyncErrorLog = Me.SyncErrorLog
            MyAcStockMatrix.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcStockMatrix.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockMatrix: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    Public Function DoSync_AcStockPOSImage() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            ' Visual Basic identifiers ignore case, so SyncAcStockPosImage resolves to the same
            ' class however its declaration capitalises POS.
            Dim MyAcStockPOSImage As New SyncAcStockPosImage
            MyAcStockPOSImage.pbarMaster = Me.pbarMaster
            MyAcStockPOSImage.lblProgress = Me.lblProgress
            MyAcStockPOSImage.SyncErrorLog = Me.SyncErrorLog
            MyAcStockPOSImage.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcStockPOSImage.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockPOSImage: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcAccountDepartment. The log prefix matches the method's
    ''' suffix.
    ''' </summary>
    Public Function DoSync_AcAccountDepartment() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyAcAccountDepartment As New SyncAcAccountDepartment
            MyAcAccountDepartment.pbarMaster = Me.pbarMaster
            MyAcAccountDepartment.lblProgress = Me.lblProgress
            MyAcAccountDepartment.SyncErrorLog = Me.SyncErrorLog
            MyAcAccountDepartment.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcAccountDepartment.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcAccountDepartment: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcAccountJob.
    ''' </summary>
    Public Function DoSync_AcAccountJob() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyAcAccountJob As New SyncAcAccountJob
            MyAcAccountJob.pbarMaster = Me.pbarMaster
            MyAcAccountJob.lblProgress = Me.lblProgress
            MyAcAccountJob.SyncErrorLog = Me.SyncErrorLog
            MyAcAccountJob.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcAccountJob.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcAccountJob: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcAccountChart.
    ''' </summary>
    Public Function DoSync_AcAccountChart() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyAcAccountChart As New SyncAcAccountChart
            MyAcAccountChart.pbarMaster = Me.pbarMaster
            MyAcAccountChart.lblProgress = Me.lblProgress
            MyAcAccountChart.SyncErrorLog = Me.SyncErrorLog
            MyAcAccountChart.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyAcAccountChart.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcAccountChart: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcAccountFixedAssetLink. The local is named MyLink here and
    ''' in the next method, but each method has its own instance.
    ''' </summary>
    Public Function DoSync_AcAccountFixedAssetLink() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyLink As New SyncAcAccountFixedAssetLink
            MyLink.pbarMaster = Me.pbarMaster
            MyLink.lblProgress = Me.lblProgress
            MyLink.SyncErrorLog = Me.SyncErrorLog
            MyLink.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyLink.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcAccountFixedAssetLink: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcAccountStockLink, with AcAccountStockLink as the log
    ''' prefix.
    ''' </summary>
    Public Function DoSync_AcAccountStockLink() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyLink As New SyncAcAccountStockLink
            MyLink.pbarMaster = Me.pbarMaster
            MyLink.lblProgress = Me.lblProgress
            MyLink.SyncErrorLog = Me.SyncErrorLog
            MyLink.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyLink.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcAccountStockLink: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape, running SyncAcCompanySystemSettingAccountOnly. A failure is logged under
    ''' AcCompanySystemSetting_AccountOnly.
    ''' </summary>
    Public Function DoSync_AcCompanySystemSetting_AccountOnly() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MySetting As New SyncAcCompanySystemSettingAccountOnly
            MySetting.pbarMaster = Me.pbarMaster
            MySetting.lblProgress = Me.lblProgress
            MySetting.SyncErrorLog = Me.SyncErrorLog
            MySetting.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MySetting.SyncErrorLog
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcCompanySystemSetting_AccountOnly: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape as the DoSync methods, applied to the Norneno sales interface task.
    ''' </summary>
    Public Function DoProcess_Norneno_Sales_Data_Interface() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyTask As New Process_Norneno_Sales_Data_Interface
            MyTask.pbarMaster = Me.pbarMaster
            MyTask.lblProgress = Me.lblProgress
            MyTask.SyncErrorLog = Me.SyncErrorLog
            MyTask.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyTask.SyncErrorLog
            ' Clearing the local only drops this method's reference before it returns. It has no
            ' effect on the log already taken back on the line above.
            MyTask = Nothing
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("Norneno_Sales_Data_Interface: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same wrapper shape as the Norneno sales method, running the inventory snapshot interface
    ''' task.
    ''' </summary>
    Public Function DoProcess_Norneno_Inventory_Snapshot_Data_Interface() As Boolean
        Dim ReturnResult As Boolean = False

        Try
            Dim MyTask As New Process_Norneno_Inventory_Snapshot_Data_Interface
            MyTask.pbarMaster = Me.pbarMaster
            MyTask.lblProgress = Me.lblProgress
            MyTask.SyncErrorLog = Me.SyncErrorLog
            MyTask.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = MyTask.SyncErrorLog
            MyTask = Nothing
            ReturnResult = True
        Catch ex As Exception
            ReturnResult = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("Norneno_Inventory_Snapshot_Data_Interface: " & ex.Message)
        End Try
        Return ReturnResult
    End Function

#Region "BOOST API MANAGEMENT"

    ''' <summary>
    ''' Authenticates each store row and stores the returned token on it. The result is a
    ''' newline-separated list of OutletIDs that authenticated without receiving a token.
    ''' </summary>
    Public Function DoProcess_Refresh_Boost_API_Token(ByVal paramConnection As SqlConnection) As String
        Dim MyConnection As SqlConnection = paramConnection
        ' Two credential pairs are held here. Each row's IsSandBox flag picks which pair is sent
        ' for authentication, while the row's own BoostAPIKey and BoostAPISecret are used only to
        ' find the row in the UPDATE.
        Dim strMyBoostAPIKey As String = "YOUR_BOOST_SANDBOX_API_KEY"
        Dim strMyBoostAPISecret As String = "YOUR_BOOST_SANDBOX_API_SECRET"
        Dim strLiveBoostAPIKey As String = "YOUR_BOOST_LIVE_API_KEY"
        Dim strLiveBoostAPISecret As String = "YOUR_BOOST_LIVE_API_SECRET"
        ' Set afresh on every row from its IsSandBox value, then passed to BoostAPIManager
        ' together with the chosen pair.
        Dim blnIsATPBoostAPI As Boolean = False
        Dim strMyBoostAPIKey_DB As String = String.Empty
        Dim strMyBoostAPISecret_DB As String = String.Empty
        Dim dtBoostAPI As New DataTable
        ' The caller must pass an open connection. Fill would open a closed connection itself and
        ' close it again afterwards, but the ExecuteNonQuery below needs the connection already
        ' open.
        Using dtAdapt As New SqlDataAdapter("SELECT BoostAPIKey, BoostAPISecret, BoostAPIToken, OutletID, IsSandBox FROM AcBoostStore", MyConnection)
            dtAdapt.Fill(dtBoostAPI)
            ' Pumps the Windows message queue once after the read, so the form can repaint before
            ' the per-row API calls start.
            System.Windows.Forms.Application.DoEvents()
        End Using
        ' Collects the OutletID of each row whose authentication call succeeded but returned no
        ' token. Rows whose call failed outright are not listed.
        Dim strUpBoostAPITokenError As New System.Text.StringBuilder
        ' With no rows, the loop is skipped and the method returns an empty string.
        If dtBoostAPI.Rows.Count > 0 Then
            For Each row As DataRow In dtBoostAPI.Rows
                ' Only the exact string "Y" counts as sandbox. Any other value, including a
                ' database null (which ToString turns into an empty string), picks the live pair.
                If row.Item("IsSandBox").ToString = "Y" Then
                    blnIsATPBoostAPI = True
                    strMyBoostAPIKey_DB = strMyBoostAPIKey
                    strMyBoostAPISecret_DB = strMyBoostAPISecret
                Else
                    blnIsATPBoostAPI = False
                    strMyBoostAPIKey_DB = strLiveBoostAPIKey
                    strMyBoostAPISecret_DB = strLiveBoostAPISecret
                End If
                'Authenticate API Credential
                Dim paramApiAuthenticationData As ApiAuthenticationData = New ApiAuthenticationData
                ' New request, result and error objects are made for every row, so a token from
                ' the previous outlet cannot be mistaken for this one's.
                Dim paramApiAuthenticationResult As ApiAuthenticationResult = New ApiAuthenticationResult
                Dim paramNewApiToken As String = ""
                Dim paramError As ApiErrorResult = New ApiErrorResult
                paramApiAuthenticationData.apiKey = strMyBoostAPIKey_DB.ToString
                paramApiAuthenticationData.apiSecret = strMyBoostAPISecret_DB.ToString
                ' The manager is built with an empty token because this call is what obtains one.
                ' It is given the same flag that chose the credential pair.
                Dim myBoostAPIManager As New BoostAPIManager(String.Empty, blnIsATPBoostAPI)
                ' DoPostAuthentication receives the request along with the result, token and error
                ' objects. Its Boolean return gates everything below: when it is False the row is
                ' skipped, and nothing is written to the table or added to the returned list.
                Dim blnFound As Boolean = myBoostAPIManager.DoPostAuthentication(paramApiAuthenticationData,
                                                                                 paramApiAuthenticationResult,
                                                                                 paramNewApiToken,
                                                                                 paramError)
                If blnFound = True Then
                    If paramApiAuthenticationResult.apiToken IsNot Nothing Then
                        ' The WHERE clause matches on the row's own key, secret and sandbox flag.
                        ' Every row sharing those three values gets the new token, and a row whose
                        ' values changed after the SELECT is not updated.
                        Using sqlCmd As New SqlCommand("UPDATE AcBoostStore SET BoostAPIToken = @APIToken" _
                                                       & " WHERE BoostAPIKey = @APIKey AND BoostAPISecret = @APISecret AND IsSandBox = @IsSandBox", MyConnection)
                            sqlCmd.CommandType = CommandType.Text
                            ' Allows the update up to 600 seconds before SqlClient raises a
                            ' timeout.
                            sqlCmd.CommandTimeout = 600
                            With sqlCmd.Parameters
                                ' AddWithValue takes the parameter type from the .NET value, so
                                ' all four values are sent as strings.
                                .AddWithValue("@APIToken", paramApiAuthenticationResult.apiToken.ToString)
                                .AddWithValue("@APIKey", row.Item("BoostAPIKey").ToString)
                                .AddWithValue("@APISecret", row.Item("BoostAPISecret").ToString)
                                .AddWithValue("@IsSandBox", row.Item("IsSandBox").ToString)
                            End With
                            sqlCmd.ExecuteNonQuery()
                        End Using
                        Dim myBoostAPIManagerUP As New BoostAPIManager(paramApiAuthenticationResult.apiToken.ToString, blnIsATPBoostAPI)
                    Else
                        ' Appended one per line, so the caller can show the returned text directly
                        ' or split it on line breaks.
                        strUpBoostAPITokenError.AppendLine(row.Item("OutletID").ToString)
                    End If
                End If
                'Authenticate API Credential
            Next
        End If
        ' Returns an empty string when every authenticated row got a token or there were no rows.
        ' Exceptions from the SELECT, the API call or the UPDATE are not caught here and reach the
        ' caller.
        Return strUpBoostAPITokenError.ToString
    End Function

#End Region

#Region "SQL ACCOUNTING TASK PROCESS"

    ''' <summary>
    ''' Runs the agent upload once for every active auto-task row configured for
    ''' SQLACC_UPLOAD_AGENT, with one SQL Accounting login per row.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_AGENT() As Boolean
        Dim ReturnResult As Boolean = False

        Dim MyDataTable As New DataTable
        ' This separate connection, built from FAcDBConnection's connection string, is used only
        ' to read the task list. The upload itself is given FAcDBConnection.
        Dim MySQLconnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            MySQLconnection.Open()
            ' The stored procedure must return AcCompanyID, AcSQLAccProjectMID and the four SQLAcc
            ' connection columns. A missing column throws when it is read, and that exception
            ' lands in the outer Catch.
            Dim SQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL, MySQLconnection)
                MyDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                MyDataAdapter.SelectCommand.CommandTimeout = 600
                ' The enum member's name is sent as the task ID, so the stored procedure returns
                ' only rows for this task. Renaming the enum member changes the value sent.
                MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_AGENT.ToString)
                MyDataAdapter.Fill(MyDataTable)
            End Using
            ' One pass per returned row. With no rows, nothing is uploaded and the method still
            ' returns True.
            For Each MyRow As DataRow In MyDataTable.Rows
                Dim strAcCompanyID As String = MyRow("AcCompanyID").ToString
                Dim strAcSQLAccProjectMID As String = MyRow("AcSQLAccProjectMID").ToString

                ' The SQL Accounting connection details come from the row, so each company and
                ' project can point to its own database and login.
                Dim baseDCFAppFullName As String = MyRow("SQLAccDCFFullName").ToString
                Dim baseDBName As String = MyRow("SQLAccDBName").ToString
                Dim baseUserName As String = MyRow("SQLAccUserName").ToString
                Dim baseUserPassword As String = MyRow("SQLAccUserPassword").ToString

                ' A separate SQL Accounting manager is made for each row. The inner Finally
                ' releases it whether the upload finishes, throws, or the login fails.
                Dim MyAcSQLAccountingManager As New SQLAccountingManager(baseDCFAppFullName, baseDBName, baseUserName, baseUserPassword)
                Try
                    If MyAcSQLAccountingManager.DoInitializeConnection(True) = True Then
                        ' The task manager is built only after DoInitializeConnection returned
                        ' True, so the COM server and manager handed to it below come from a live
                        ' login.
                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = strAcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = strAcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod

                        MySQLAccountingTaskManager.lblProgress = Me.lblProgress
                        MySQLAccountingTaskManager.pbarMaster = Me.pbarMaster
                        ' The shared log goes in before DoTask_UPLOAD_AGENT and is taken back
                        ' afterwards, the same handover the DoSync wrappers use.
                        MySQLAccountingTaskManager.SyncErrorLog = Me.SyncErrorLog
                        ' Marks the work as done by PROCESS MANAGER on the task manager's SyncBy
                        ' property.
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MyAcSQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MyAcSQLAccountingManager
                        MySQLAccountingTaskManager.DoTask_UPLOAD_AGENT()
                        Me.SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim ErrorMsg As String
                        ErrorMsg = "Failed to connect to SQL Accounting."
                        ' Throwing here leaves the loop. The inner Finally releases this row's
                        ' login, the outer Catch logs the message, and any rows after this one are
                        ' not processed.
                        Throw New Exception(ErrorMsg)
                    End If
                Finally
                    ' This runs before the outer Catch, so a row that fails still has its SQL
                    ' Accounting connection released first.
                    MyAcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ' Reached only when every row finished without an exception.
            ReturnResult = True
        Catch ex As Exception
            ' The exception message is added to SyncErrorLog, and the caller sees False.
            SyncErrorLog.AppendLine(ex.Message)
            ReturnResult = False
        Finally
            ' Closes the task-list connection on every path, including when Open itself failed.
            MySQLconnection.Close()
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SQLACC_UPLOAD_AGENT: it selects rows for SQLACC_UPLOAD_AREA and calls
    ''' DoTask_UPLOAD_AREA for each one.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_AREA() As Boolean
        Dim ReturnResult As Boolean = False

        Dim MyDataTable As New DataTable
        Dim MySQLconnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            MySQLconnection.Open()
            Dim SQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL, MySQLconnection)
                MyDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                MyDataAdapter.SelectCommand.CommandTimeout = 600
                ' The task ID sent is the name of the SQLACC_UPLOAD_AREA enum member, so only
                ' area-upload rows come back.
                MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_AREA.ToString)
                MyDataAdapter.Fill(MyDataTable)
            End Using
            For Each MyRow As DataRow In MyDataTable.Rows
                Dim strAcCompanyID As String = MyRow("AcCompanyID").ToString
                Dim strAcSQLAccProjectMID As String = MyRow("AcSQLAccProjectMID").ToString

                Dim baseDCFAppFullName As String = MyRow("SQLAccDCFFullName").ToString
                Dim baseDBName As String = MyRow("SQLAccDBName").ToString
                Dim baseUserName As String = MyRow("SQLAccUserName").ToString
                Dim baseUserPassword As String = MyRow("SQLAccUserPassword").ToString

                Dim MyAcSQLAccountingManager As New SQLAccountingManager(baseDCFAppFullName, baseDBName, baseUserName, baseUserPassword)
                Try
                    If MyAcSQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = strAcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = strAcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod

                        MySQLAccountingTaskManager.lblProgress = Me.lblProgress
                        MySQLAccountingTaskManager.pbarMaster = Me.pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = Me.SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MyAcSQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MyAcSQLAccountingManager
                        ' Runs with the shared log and the row's company and project IDs already
                        ' set on the task manager.
                        MySQLAccountingTaskManager.DoTask_UPLOAD_AREA()
                        Me.SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim ErrorMsg As String
                        ErrorMsg = "Failed to connect to SQL Accounting."
                        ' A failed login stops the remaining rows. The method then returns False
                        ' after the message is logged.
                        Throw New Exception(ErrorMsg)
                    End If
                Finally
                    MyAcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ReturnResult = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ReturnResult = False
        Finally
            ' Runs after the Catch, so the log line is written before the task-list connection
            ' closes.
            MySQLconnection.Close()
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SQLACC_UPLOAD_AGENT, for SQLACC_UPLOAD_CURRENCY rows and
    ''' DoTask_UPLOAD_CURRENCY.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CURRENCY() As Boolean
        Dim ReturnResult As Boolean = False

        Dim MyDataTable As New DataTable
        Dim MySQLconnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            MySQLconnection.Open()
            Dim SQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL, MySQLconnection)
                MyDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                MyDataAdapter.SelectCommand.CommandTimeout = 600
                ' Selects only rows whose task ID equals the SQLACC_UPLOAD_CURRENCY member name.
                MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CURRENCY.ToString)
                MyDataAdapter.Fill(MyDataTable)
            End Using
            For Each MyRow As DataRow In MyDataTable.Rows
                Dim strAcCompanyID As String = MyRow("AcCompanyID").ToString
                Dim strAcSQLAccProjectMID As String = MyRow("AcSQLAccProjectMID").ToString

                Dim baseDCFAppFullName As String = MyRow("SQLAccDCFFullName").ToString
                Dim baseDBName As String = MyRow("SQLAccDBName").ToString
                Dim baseUserName As String = MyRow("SQLAccUserName").ToString
                Dim baseUserPassword As String = MyRow("SQLAccUserPassword").ToString

                Dim MyAcSQLAccountingManager As New SQLAccountingManager(baseDCFAppFullName, baseDBName, baseUserName, baseUserPassword)
                Try
                    If MyAcSQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = strAcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = strAcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod

                        MySQLAccountingTaskManager.lblProgress = Me.lblProgress
                        MySQLAccountingTaskManager.pbarMaster = Me.pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = Me.SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MyAcSQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MyAcSQLAccountingManager
                        ' Any exception from the currency upload skips the log read-back on the
                        ' next line, passes through the inner Finally, and is logged by the outer
                        ' Catch.
                        MySQLAccountingTaskManager.DoTask_UPLOAD_CURRENCY()
                        Me.SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim ErrorMsg As String
                        ErrorMsg = "Failed to connect to SQL Accounting."
                        Throw New Exception(ErrorMsg)
                    End If
                Finally
                    ' Release happens once per row, matching the one DoInitializeConnection call
                    ' made for that row.
                    MyAcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ReturnResult = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ReturnResult = False
        Finally
            MySQLconnection.Close()
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SQLACC_UPLOAD_AGENT, for SQLACC_UPLOAD_TERM rows and
    ''' DoTask_UPLOAD_TERM.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_TERM() As Boolean
        Dim ReturnResult As Boolean = False

        Dim MyDataTable As New DataTable
        Dim MySQLconnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            MySQLconnection.Open()
            Dim SQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL, MySQLconnection)
                MyDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                MyDataAdapter.SelectCommand.CommandTimeout = 600
                ' Selects only rows whose task ID equals the SQLACC_UPLOAD_TERM member name.
                MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_TERM.ToString)
                MyDataAdapter.Fill(MyDataTable)
            End Using
            For Each MyRow As DataRow In MyDataTable.Rows
                Dim strAcCompanyID As String = MyRow("AcCompanyID").ToString
                Dim strAcSQLAccProjectMID As String = MyRow("AcSQLAccProjectMID").ToString

                Dim baseDCFAppFullName As String = MyRow("SQLAccDCFFullName").ToString
                Dim baseDBName As String = MyRow("SQLAccDBName").ToString
                Dim baseUserName As String = MyRow("SQLAccUserName").ToString
                Dim baseUserPassword As String = MyRow("SQLAccUserPassword").ToString

                Dim MyAcSQLAccountingManager As New SQLAccountingManager(baseDCFAppFullName, baseDBName, baseUserName, baseUserPassword)
                Try
                    If MyAcSQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = strAcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = strAcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod

                        MySQLAccountingTaskManager.lblProgress = Me.lblProgress
                        MySQLAccountingTaskManager.pbarMaster = Me.pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = Me.SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MyAcSQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MyAcSQLAccountingManager
                        ' Uses the COM server and SQL Accounting manager from this row's login,
                        ' never from an earlier row's.
                        MySQLAccountingTaskManager.DoTask_UPLOAD_TERM()
                        Me.SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim ErrorMsg As String
                        ErrorMsg = "Failed to connect to SQL Accounting."
                        Throw New Exception(ErrorMsg)
                    End If
                Finally
                    MyAcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ' True means every term row was processed. With an empty task list it is also True.
            ReturnResult = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ReturnResult = False
        Finally
            MySQLconnection.Close()
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SQLACC_UPLOAD_AGENT, for SQLACC_UPLOAD_PROJECT rows and
    ''' DoTask_UPLOAD_PROJECT.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_PROJECT() As Boolean
        Dim ReturnResult As Boolean = False

        Dim MyDataTable As New DataTable
        Dim MySQLconnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            MySQLconnection.Open()
            Dim SQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL, MySQLconnection)
                MyDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                MyDataAdapter.SelectCommand.CommandTimeout = 600
                ' Selects only rows whose task ID equals the SQLACC_UPLOAD_PROJECT member name.
                MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_PROJECT.ToString)
                MyDataAdapter.Fill(MyDataTable)
            End Using
            For Each MyRow As DataRow In MyDataTable.Rows
                Dim strAcCompanyID As String = MyRow("AcCompanyID").ToString
                Dim strAcSQLAccProjectMID As String = MyRow("AcSQLAccProjectMID").ToString

                Dim baseDCFAppFullName As String = MyRow("SQLAccDCFFullName").ToString
                Dim baseDBName As String = MyRow("SQLAccDBName").ToString
                Dim baseUserName As String = MyRow("SQLAccUserName").ToString
                Dim baseUserPassword As String = MyRow("SQLAccUserPassword").ToString

                Dim MyAcSQLAccountingManager As New SQLAccountingManager(baseDCFAppFullName, baseDBName, baseUserName, baseUserPassword)
                Try
                    If MyAcSQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = strAcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = strAcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod

                        MySQLAccountingTaskManager.lblProgress = Me.lblProgress
                        MySQLAccountingTaskManager.pbarMaster = Me.pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = Me.SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MyAcSQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MyAcSQLAccountingManager
                        ' Receives the row's AcSQLAccProjectMID through the property set above, so
                        ' each row's project is uploaded under its own login.
                        MySQLAccountingTaskManager.DoTask_UPLOAD_PROJECT()
                        Me.SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim ErrorMsg As String
                        ErrorMsg = "Failed to connect to SQL Accounting."
                        Throw New Exception(ErrorMsg)
                    End If
                Finally
                    ' Releases the login before the next row opens its own, so only one SQL
                    ' Accounting connection is held at a time.
                    MyAcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ReturnResult = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ReturnResult = False
        Finally
            ' Closes the task-list connection whether the loop finished, a login failed, or an
            ' upload threw.
            MySQLconnection.Close()
        End Try
        Return ReturnResult
    End Function

#End Region

End Class
