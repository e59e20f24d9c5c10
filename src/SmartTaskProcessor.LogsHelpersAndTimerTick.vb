' Keeps the task processor control's log panes and task queue tidy, exports tables to CSV, reads
' system versions from SQL Server, encrypts strings, and runs due tasks from a timer or a button.
' On each timer tick, the unprocessed rows of dsTaskQueue are taken in TaskTime order, and each
' row whose time has come goes to DoTaskAsync or DoTask, as IsAsyncTask decides. The manual path
' asks for confirmation and then calls DoTaskAsync or DoTaskByManual for the focused grid row.
' Both paths switch tmrTaskExecutor off while they work and back on in Finally, and the tick also
' holds the _tickRunning flag so ticks cannot overlap. Results and failures go to the process and
' error memos, which are emptied by the clear button or once they reach the line limit.
Imports ValbeRo.Encryption

Imports System.Text
Imports System.Threading
Imports SmartAccLibrary
Imports System.Threading.Tasks

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Declaration"

#End Region

    ''' <summary>
    ''' Appends one entry and a line break to the process memo, and does nothing while the memo or
    ''' its edit box does not exist.
    ''' </summary>
    Private Sub DoAddLog(ByVal paramLog As String)
        If mmProcessLog IsNot Nothing AndAlso mmProcessLog.MaskBox IsNot Nothing Then
            mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
        End If
    End Sub

    ''' <summary>
    ''' Writes two line breaks after each entry, so error entries are separated by a blank line.
    ''' </summary>
    Private Sub DoAddErrorLog(ByVal paramLog As String)
        If mmErrorLog IsNot Nothing AndAlso mmErrorLog.MaskBox IsNot Nothing Then
            mmErrorLog.MaskBox.AppendText(String.Format("{0}{1}{1}", paramLog, vbNewLine))
        End If
    End Sub

    ''' <summary>
    ''' Stays silent when the sync log is empty. Otherwise it writes the error to both memos, and
    ''' the database name goes only to the error memo, right after the error.
    ''' </summary>
    Private Sub DoAddErrorLogIfSyncError(ByVal paramSyncErrorLog As StringBuilder, ByVal paramTaskType As String, ByVal paramDBDatabaseName As String)
        If paramSyncErrorLog.Length > 0 Then
            Me.DoAddLog(String.Format("Task: {0} error: {1}", paramTaskType, paramSyncErrorLog.ToString))
            Me.DoAddErrorLog(String.Format("Task: {0} error: {1}", paramTaskType, paramSyncErrorLog.ToString))
            Me.DoAddErrorLog(String.Format("Database: {0}", paramDBDatabaseName))
        End If
    End Sub

    ''' <summary>
    ''' Empties both memos and drops processed rows from the queue, while rows still waiting stay
    ''' queued.
    ''' </summary>
    Private Sub btnClearLog_Click(sender As Object, e As EventArgs) Handles btnClearLog.Click
        DoClearProcessLog()
        DoClearErrorLog()
        DoClearCompletedTask()
    End Sub

    Private Sub DoClearProcessLog()
        mmProcessLog.Text = String.Empty
    End Sub

    Private Sub DoClearErrorLog()
        mmErrorLog.Text = String.Empty
    End Sub


    Private Sub DoClearCompletedTask()
        Try
            ' Select returns an array, so rows can be deleted while the loop runs without changing
            ' the collection being walked.
            For Each oRow As DataRow In dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='Y'")
                oRow.Delete()
            Next

            ' AcceptChanges removes the deleted rows for good, so no pending deletions are left in
            ' the table.
            dsTaskQueue.Tables(FTableTaskQueue).AcceptChanges()
        Catch ex As Exception
            DoAddErrorLog(String.Format("Error on execute Task {0}." & vbNewLine & "{1}", "DoClearCompletedTask", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The same purge as DoClearCompletedTask, but it runs only when the processed rows pass a
    ''' threshold; its error text still names DoClearCompletedTask.
    ''' </summary>
    Private Sub DoClearCompletedTaskByTotalCompletedTaskCount()
        ' The test is strictly greater than, so 1000 processed rows are kept and 1001 trigger a
        ' purge of all of them.
        If dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='Y'").Length > 1000 Then
            Try
                For Each oRow As DataRow In dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='Y'")
                    oRow.Delete()
                Next

                dsTaskQueue.Tables(FTableTaskQueue).AcceptChanges()
            Catch ex As Exception
                DoAddErrorLog(String.Format("Error on execute Task {0}." & vbNewLine & "{1}", "DoClearCompletedTask", ex.Message))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears the whole memo rather than trimming old lines. For example, with a limit of 500, the
    ''' memo empties as soon as it reaches 500 lines.
    ''' </summary>
    Private Sub DoClearProcessLogByTotalLinesCount()
        If mmProcessLog.Lines.Length >= txtLogLineMaxLimit.Value Then
            mmProcessLog.Text = String.Empty
        End If
    End Sub

    Private Sub DoClearErrorLogByTotalLinesCount()
        If mmErrorLog.Lines.Length >= txtLogLineMaxLimit.Value Then
            mmErrorLog.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' DoExecuteCurrentTask is not awaited here, so the click handler returns at its first Await
    ''' while the task goes on.
    ''' </summary>
    Private Sub btnExecuteCurrentTask_Click(sender As Object, e As EventArgs) Handles btnExecuteCurrentTask.Click
        DoExecuteCurrentTask()
    End Sub

    ''' <summary>
    ''' Builds the file in memory, writing a header row of column names and then one line per data
    ''' row, with no separator after the last column. Any failure, including a write error, is
    ''' written to the console and returns False. With separator ";" and columns A, B, the header is
    ''' A;B.
    ''' </summary>
    Public Function ExportToCSV(ByVal paramMyData As DataTable, ByVal paramSeparator As String, ByVal paramFileName As String) As Boolean
        ExportToCSV = True
        Try
            Dim myStringBuilder As New StringBuilder()
            Dim groupBy As String = paramSeparator
            Dim separator As String = ControlChars.Quote
            Dim endline As String = System.Environment.NewLine

            ' Header
            Dim columnsCount As Integer = paramMyData.Columns.Count
            Dim currentCol As Integer = 0
            For Each column As DataColumn In paramMyData.Columns
                currentCol += 1
                ' Counting columns is what tells the last one apart, so no trailing separator is
                ' written on it.
                If currentCol = columnsCount Then
                    myStringBuilder.Append(wrapValue(column.ColumnName, separator, groupBy))
                Else
                    myStringBuilder.Append(wrapValue(column.ColumnName, separator, groupBy) & groupBy)
                End If
            Next
            myStringBuilder.Append(endline)

            ' Detail
            For Each row As DataRow In paramMyData.Rows
                currentCol = 0
                For Each column As DataColumn In paramMyData.Columns
                    currentCol += 1
                    If currentCol = columnsCount Then
                        myStringBuilder.Append(wrapValue(row(column).ToString(), separator, groupBy))
                    Else
                        myStringBuilder.Append(wrapValue(row(column).ToString(), separator, groupBy) & groupBy)
                    End If
                Next
                myStringBuilder.Append(endline)
            Next

            ' A StreamWriter opened on a path creates the file or overwrites an existing one.
            Using outfile As System.IO.StreamWriter = New System.IO.StreamWriter(paramFileName)
                outfile.Write(myStringBuilder.ToString())
            End Using
        Catch ex As Exception
            System.Console.WriteLine(ex.Message & vbCrLf & ex.StackTrace)
            ExportToCSV = False
        End Try
    End Function

    Public Function wrapValue(ByVal value As String, ByVal group As String, ByVal separator As String) As String
        ' A value is quoted when it contains the field separator, a quote or a line break, and any
        ' quotes inside it are doubled. With ",": a,"b" becomes "a,""b""". An empty separator is
        ' found in every string, so then every value is quoted.
        If value.Contains(separator) OrElse value.Contains(group) OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) Then
            If value.Contains(group) Then
                value = value.Replace(group, group & group)
            End If
            value = group & value & group
        End If
        Return value
    End Function

    ''' <summary>
    ''' Fills the version strings from AcSystem, first on the parent connection and then on the
    ''' row's own connection. An output whose connection column is missing from the row's table is
    ''' left as the caller passed it. Read failures set the outputs to empty strings instead of
    ''' throwing.
    ''' </summary>
    Private Sub InitCompatibleVersion(ByVal paramConnectionRow As DataRow, ByRef paramSubCompGalsaRoVersion As String, ByRef paramSubCompGalsaRoSubCompClientSocketCompatibleVersion As String,
                                      ByRef paramParentGalsaRoVersion As String, ByRef paramParentGalsaRoSubCompClientSocketCompatibleVersion As String, ByRef paramIsParentConnectionFailed As Boolean)
        paramIsParentConnectionFailed = False

        '' Try get the version from parent server
        Dim myParentDT As New DataTable
        ' The failure flag is set only here, so a table without ParentDBConnectionString always
        ' reports the parent connection as not failed.
        If paramConnectionRow.Table.Columns.IndexOf("ParentDBConnectionString") >= 0 Then
            Dim retryCount As Integer = 0
            Dim success As Boolean = False
            ' Up to three attempts, each on a new connection. After three failures, retryCount is
            ' 3, the loop ends, and the parent is marked as failed.
            Do
                Dim myParentConnection As New SqlClient.SqlConnection(paramConnectionRow("ParentDBConnectionString").ToString)
                Try
                    '' Open the connection
                    myParentConnection.Open()

                    Using myDA As New SqlClient.SqlDataAdapter("SELECT SystemVersion + ' Build ' + SystemBuildNumber AS iCenterVersion, SmartSQLClientSocketCompatibleVersion From AcSystem", myParentConnection)
                        '' Init the select command
                        myDA.SelectCommand.CommandType = CommandType.Text
                        myDA.SelectCommand.CommandTimeout = 600

                        myDA.Fill(myParentDT)
                    End Using

                    ' Only the first AcSystem row is read. An empty table counts as success, with
                    ' empty version strings.
                    If myParentDT.Rows.Count > 0 Then
                        paramParentGalsaRoVersion = myParentDT.Rows(0)("iCenterVersion").ToString
                        paramParentGalsaRoSubCompClientSocketCompatibleVersion = myParentDT.Rows(0)("SmartSQLClientSocketCompatibleVersion").ToString
                    Else
                        paramParentGalsaRoVersion = String.Empty
                        paramParentGalsaRoSubCompClientSocketCompatibleVersion = String.Empty
                    End If
                    success = True
                Catch ex As Exception
                    paramParentGalsaRoVersion = String.Empty
                    paramParentGalsaRoSubCompClientSocketCompatibleVersion = String.Empty
                    retryCount += 1
                Finally
                    myParentConnection.Close()
                End Try

            Loop Until success OrElse retryCount >= 3

            paramIsParentConnectionFailed = Not success
        End If


        Dim myDT As New DataTable
        ' The local database gets a single attempt, with no retry and no failure flag. Only empty
        ' strings show that it failed.
        If paramConnectionRow.Table.Columns.IndexOf("DBConnectionString") >= 0 Then
            Dim myConnection As New SqlClient.SqlConnection(paramConnectionRow("DBConnectionString").ToString)
            Try
                '' Open the connection
                myConnection.Open()

                Using myDA As New SqlClient.SqlDataAdapter("SELECT SystemVersion + ' Build ' + SystemBuildNumber AS iCenterVersion, SmartSQLClientSocketCompatibleVersion From AcSystem", myConnection)
                    '' Init the select command
                    myDA.SelectCommand.CommandType = CommandType.Text
                    myDA.SelectCommand.CommandTimeout = 600

                    myDA.Fill(myDT)
                End Using

                If myDT.Rows.Count > 0 Then
                    paramSubCompGalsaRoVersion = myDT.Rows(0)("iCenterVersion").ToString
                    paramSubCompGalsaRoSubCompClientSocketCompatibleVersion = myDT.Rows(0)("SmartSQLClientSocketCompatibleVersion").ToString
                Else
                    paramSubCompGalsaRoVersion = String.Empty
                    paramSubCompGalsaRoSubCompClientSocketCompatibleVersion = String.Empty
                End If

            Catch ex As Exception
                paramSubCompGalsaRoVersion = String.Empty
                paramSubCompGalsaRoSubCompClientSocketCompatibleVersion = String.Empty

            Finally
                myConnection.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A task is treated as incompatible when the version table has any row for the connection ID,
    ''' and the message comes from the first such row. When there is no match, strMessage is left
    ''' unchanged.
    ''' </summary>
    Private Function IsSyncTaskTypeVersionCompatible(ByVal paramAcDBConnectionID As String, ByRef strMessage As String) As Boolean
        '' Init Variable
        IsSyncTaskTypeVersionCompatible = True

        ' The ID is put between single quotes in the filter expression, so an ID that contains a
        ' quote changes the expression.
        Dim myRows As DataRow() = dsTaskQueue.Tables(FTableTaskVersionCompatible).Select(String.Format("AcDBConnectionID='{0}'", paramAcDBConnectionID))

        If myRows.Length > 0 Then
            IsSyncTaskTypeVersionCompatible = False
            strMessage = myRows(0)("Message").ToString
        End If
    End Function


    ''' <summary>
    ''' Walks every queue row, processed or not, and runs only the rows of type "Refresh Boost API
    ''' Token" through DoTaskByManual. The button and the timer are switched off around each run.
    ''' </summary>
    Public Sub EWalletTask()
        '' Try to process the task
        If bsTaskQueue.Count > 0 Then

            '' Search for the row find by current time
            For Each oRow As DataRow In dsTaskQueue.Tables(FTableTaskQueue).Rows
                Dim strTaskType As String = oRow("TaskType").ToString
                Dim strTaskDescription As String = oRow("TaskDescription").ToString

                Dim strTaskRecordID As String = oRow("TaskRecordID").ToString

                '' Init database connection
                Dim strDBConnectionString As String = oRow("DBConnectionString").ToString
                Dim strDBDatabaseName As String = oRow("DBDatabaseName").ToString

                If (strTaskType.ToString = "Refresh Boost API Token") Then

                    Try
                        '' Disable the execute button
                        btnExecuteCurrentTask.Enabled = False

                        '' Disable the timer while processing the task
                        Me.tmrTaskExecutor.Enabled = False

                        ' A failure is logged and the loop goes on with the next row.
                        Call DoTaskByManual(strTaskRecordID, strDBConnectionString)

                    Catch ex As Exception
                        '' Log the message on the log frame
                        DoAddLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName, strTaskType, vbNewLine, ex.Message))


                        DoAddErrorLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName, strTaskType, vbNewLine, ex.Message))
                    Finally
                        ' Turned back on after each matching row, so the timer can tick between
                        ' rows.
                        btnExecuteCurrentTask.Enabled = True
                        Me.tmrTaskExecutor.Enabled = True
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a sync manager for the row that reports progress to this control's bar, label and
    ''' process memo, with a fresh error buffer and the Auto trigger. It runs the send-quantity
    ''' process on the caller's connection and then reports any collected errors.
    ''' </summary>
    Private Sub SmartSyncManagerDo_QuavilorOMS_SH_SendQuantity(ByVal oRow As DataRow, ByVal strTaskType As String, ByVal strDBDatabaseName As String, ByVal myConnection As System.Data.SqlClient.SqlConnection)

        '' Start process
        Dim SyncErrorLog As New Text.StringBuilder
        Dim SmartSyncManager As New SmartSyncManager(oRow)
        SmartSyncManager.pbarMaster = pbarMaster
        SmartSyncManager.lblProgress = lblProgress
        SmartSyncManager.SyncErrorLog = SyncErrorLog
        SmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
        SmartSyncManager.mmProcessLog = mmProcessLog
        SmartSyncManager.DoProcess_QUAVILOR_OMS_SH_SEND_QUANTITY(myConnection)

        ' The buffer is read back through the manager's property, so errors appended by the
        ' process show up here.
        DoAddErrorLogIfSyncError(SmartSyncManager.SyncErrorLog, strTaskType, strDBDatabaseName)

        SmartSyncManager = Nothing
    End Sub

    ''' <summary>
    ''' Set up the same way as the send-quantity routine, but it runs the receive-POS-token process.
    ''' </summary>
    Private Sub SmartSyncManagerDo_QuavilorOMS_SH_ReceivePOSToken(ByVal oRow As DataRow, ByVal strTaskType As String, ByVal strDBDatabaseName As String, ByVal myConnection As System.Data.SqlClient.SqlConnection)

        '' Start process
        Dim SyncErrorLog As New Text.StringBuilder
        Dim SmartSyncManager As New SmartSyncManager(oRow)
        SmartSyncManager.pbarMaster = pbarMaster
        SmartSyncManager.lblProgress = lblProgress
        SmartSyncManager.SyncErrorLog = SyncErrorLog
        SmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
        SmartSyncManager.mmProcessLog = mmProcessLog
        SmartSyncManager.DoProcess_QUAVILOR_OMS_RECEIVE_POS_TOKEN(myConnection)

        DoAddErrorLogIfSyncError(SmartSyncManager.SyncErrorLog, strTaskType, strDBDatabaseName)

        SmartSyncManager = Nothing


    End Sub

    ''' <summary>
    ''' Encrypts with Rijndael through ValbeRo.Encryption, using a key string fixed in the method,
    ''' and returns Base64. DecryptData must use the same key string, or data encrypted here cannot
    ''' be read back.
    ''' </summary>
    Public Function EncryptData(ByVal sData As String) As String
        Dim SSlEnc As New ValbeRo.Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True) 'Instantiate
        Dim decrypted As Encryption.Data = New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")
        Dim encrypted As Encryption.Data = SSlEnc.Encrypt(New Encryption.Data(sData), decrypted)

        EncryptData = encrypted.ToBase64
    End Function

    ''' <summary>
    ''' Reverses EncryptData: the input is read as Base64, decrypted with the same fixed key string,
    ''' and returned as text.
    ''' </summary>
    Public Function DecryptData(ByVal sEncryptData As String) As String
        Dim SSlEnc As New ValbeRo.Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True) 'Instantiate

        Dim decrypted As Encryption.Data = New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")
        Dim decData As ValbeRo.Encryption.Data

        Dim encryptData As Encryption.Data = New Encryption.Data
        encryptData.Base64 = sEncryptData

        decData = SSlEnc.Decrypt(encryptData, decrypted) 'Decrypt
        DecryptData = decData.ToString
    End Function

    ''' <summary>
    ''' Case-insensitive, so "abc" and "ABC" both match an entry "Abc" in AsyncTaskTypes.
    ''' </summary>
    Private Function IsAsyncTask(taskType As String) As Boolean
        Return AsyncTaskTypes.Any(Function(x) x.Equals(taskType, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Error messages go only to the error memo, after a database line. Other messages go only to
    ''' the process memo.
    ''' </summary>
    Private Sub LogTask(message As String, Optional isError As Boolean = False, Optional dbName As String = "")
        If isError Then
            DoAddErrorLog(String.Format("Database: {0}", dbName))
            DoAddErrorLog(message)
        Else
            DoAddLog(message)
        End If
    End Sub

    ''' <summary>
    ''' Async Sub lets the timer event await DoTaskAsync. The flag and the disabled timer together
    ''' keep ticks from running at the same time.
    ''' </summary>
    Private Async Sub tmrTaskExecutor_Tick(sender As System.Object, e As System.EventArgs) Handles tmrTaskExecutor.Tick

        ' Sets the flag from 0 to 1 in one step. If a tick already holds it, this tick returns
        ' without touching the timer.
        If Interlocked.CompareExchange(_tickRunning, 1, 0) <> 0 Then
            Return
        End If

        Call DoClearProcessLogByTotalLinesCount()

        Try
            ' Switching the timer off stops new ticks from arriving while tasks run. Finally turns
            ' it back on, even after an exception.
            Me.tmrTaskExecutor.Enabled = False

            ''Try to process the task
            If bsTaskQueue.Count > 0 Then

                ''Search for the row find by current time
                For Each oRow As DataRow In dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='N'", "TaskTime")
                    Dim dTaskTime As DateTime = Convert.ToDateTime(oRow("TaskTime"))

                    Dim strAcTaskID As String = oRow("AcTaskID").ToString

                    ' Rows are sorted by TaskTime, but the loop keeps going after a future row, so
                    ' every due row in the selection is run on this tick.
                    If Now >= dTaskTime Then

                        ' Lets the form handle pending messages before each task, so the window
                        ' keeps repainting during long runs.
                        Application.DoEvents()
                        If IsAsyncTask(CStr(oRow("taskType"))) Then
                            Await DoTaskAsync(strAcTaskID, False, Nothing)
                        Else
                            DoTask(strAcTaskID)
                        End If


                    End If
                Next
            End If

        Finally
            ' The flag is released before the timer is turned back on, so the next tick can take
            ' it.
            Interlocked.Exchange(_tickRunning, 0)
            Me.tmrTaskExecutor.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs the focused grid row after a Yes/No confirmation. Async task types go to DoTaskAsync
    ''' flagged as manual, and other types go to DoTaskByManual. Failures are logged to both memos,
    ''' and the button and timer are turned back on in Finally.
    ''' </summary>
    Private Async Function DoExecuteCurrentTask() As Task

        ' Without a focused row that has a TaskRecordID, the method only shows a notice.
        If bsTaskQueue.Count > 0 AndAlso gvTaskQueue.GetFocusedRowCellValue("TaskRecordID") IsNot Nothing Then

            Dim strTaskType As String = gvTaskQueue.GetFocusedRowCellValue("TaskType").ToString
            Dim strTaskDescription As String = gvTaskQueue.GetFocusedRowCellValue("TaskDescription").ToString
            Dim strTaskRecordID As String = gvTaskQueue.GetFocusedRowCellValue("TaskRecordID").ToString

            '' Init database connection
            Dim strDBConnectionString As String = gvTaskQueue.GetFocusedRowCellValue("DBConnectionString").ToString
            Dim strDBDatabaseName As String = gvTaskQueue.GetFocusedRowCellValue("DBDatabaseName").ToString

            Dim strDisplayMessage As String = String.Empty
            ' An empty or blank description is left out of the prompt, so only the task type is
            ' shown.
            If strTaskDescription.Trim = String.Empty Then
                strDisplayMessage = String.Format("Are you sure you want to execute task [{0}] now?", strTaskType)
            Else
                strDisplayMessage = String.Format("Are you sure you want to execute task [{0}: {1}] now?", strTaskType, strTaskDescription)
            End If


            If MessageBox.Show(strDisplayMessage, "Task Processor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Try
                    '' Disable the execute button
                    btnExecuteCurrentTask.Enabled = False

                    '' Disable the timer while processing the task
                    Me.tmrTaskExecutor.Enabled = False

                    If IsAsyncTask(strTaskType) Then
                        Await DoTaskAsync(strTaskRecordID, True, strDBConnectionString)
                    Else
                        DoTaskByManual(strTaskRecordID, strDBConnectionString)
                    End If

                Catch ex As Exception
                    '' Log the message on the log frame
                    DoAddLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName, strTaskType, vbNewLine, ex.Message))
                    DoAddErrorLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName, strTaskType, vbNewLine, ex.Message))

                Finally
                    '' Enable the execute button
                    btnExecuteCurrentTask.Enabled = True

                    '' Enable back the timer back
                    Me.tmrTaskExecutor.Enabled = True
                End Try
            End If
        Else
            MessageBox.Show("There's no task being selected.", "Task Processor", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Function



End Class
