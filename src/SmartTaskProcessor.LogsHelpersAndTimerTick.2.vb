' Handles logging, log trimming, manual task runs, CSV export, database version lookup and two
' sync-manager wrappers for the task processor control. Messages go into two memo editors:
' DoAddLog writes to the process log, DoAddErrorLog writes to the error log, and
' DoAddErrorLogIfSyncError fills both from a sync manager's error buffer. The task queue table in
' dsTaskQueue is the shared state: manual runs read task fields from it, finished rows are purged
' from it, and EWalletTask scans it. Each path here that calls DoTaskByManual first turns off the
' executor timer and the execute button, then turns them back on in a Finally block.
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Log"
    Private Sub DoAddLog(ByVal paramLog As String)
        ' Adds one line break after each message, so every call becomes its own line in the
        ' process log.
        mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
    End Sub

    Private Sub DoAddErrorLog(ByVal paramLog As String)
        ' The line break is written twice, which leaves a blank line between error entries.
        mmErrorLog.MaskBox.AppendText(String.Format("{0}{1}{1}", paramLog, vbCrLf))
    End Sub

    Private Sub DoAddErrorLogIfSyncError(ByVal paramSyncErrorLog As System.Text.StringBuilder, ByVal paramTaskType As String,
                                         ByVal paramDBDatabaseName As String)
        ' An empty buffer means the sync run recorded no error, so nothing is logged. Otherwise
        ' the same text goes to both logs, and the database name is added only to the error log.
        If paramSyncErrorLog.Length > 0 Then
            DoAddLog(String.Format("Task: {0} error: {1}", paramTaskType, paramSyncErrorLog.ToString()))
            DoAddErrorLog(String.Format("Task: {0} error: {1}", paramTaskType, paramSyncErrorLog.ToString()))
            DoAddErrorLog(String.Format("Database: {0}", paramDBDatabaseName))
        End If
    End Sub
#End Region

    Private Sub btnClearLog_Click(sender As Object, e As EventArgs) Handles btnClearLog.Click
        ' Clears both memo logs and also removes every processed row from the queue table, not
        ' just the log text.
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

            ' Select returns a separate array of rows, so deleting rows inside this loop does not
            ' disturb the enumeration.
            For Each row As DataRow In dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='Y'")
                row.Delete()
            Next

            ' Delete only marks rows as Deleted. AcceptChanges removes them from the table for
            ' good; without it they would stay in the table until changes were accepted.
            dsTaskQueue.Tables(FTableTaskQueue).AcceptChanges()

        Catch ex As Exception
            DoAddErrorLog(String.Format("Error on execute Task {0}.{1}{2}", "DoClearCompletedTask", vbCrLf, ex.Message))
        Finally

        End Try
    End Sub

    Private Sub DoClearCompletedTaskByTotalCompletedTaskCount()
        ' This acts only when there are more than 1000 processed rows. At 1001 it removes every
        ' processed row; at exactly 1000 it does nothing.
        If dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='Y'").Length > 1000 Then

            Try

                For Each row As DataRow In dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='Y'")
                    row.Delete()
                Next

                dsTaskQueue.Tables(FTableTaskQueue).AcceptChanges()

            Catch ex As Exception
                DoAddErrorLog(String.Format("Error on execute Task {0}.{1}{2}", "DoClearCompletedTask", vbCrLf, ex.Message))
            Finally

            End Try
        End If
    End Sub

    Private Sub DoClearProcessLogByTotalLinesCount()
        ' The whole log is wiped rather than trimmed. With a limit of 500, the memo clears once it
        ' holds 500 lines and starts again from empty.
        If mmProcessLog.Lines.Length >= txtLogLineMaxLimit.Value Then mmProcessLog.Text = String.Empty
    End Sub

    Private Sub DoClearErrorLogByTotalLinesCount()
        If mmErrorLog.Lines.Length >= txtLogLineMaxLimit.Value Then mmErrorLog.Text = String.Empty
    End Sub

    Private Sub btnExecuteCurrentTask_Click(sender As Object, e As EventArgs) Handles btnExecuteCurrentTask.Click

        DoExecuteCurrentTask()

    End Sub

    Private Sub DoExecuteCurrentTask()

        ' This checks that the binding source has rows and that the grid has a focused data row.
        ' The values below come from the focused grid row.
        If bsTaskQueue.Count > 0 AndAlso gvTaskQueue.GetFocusedDataRow() IsNot Nothing Then

            ' ToString turns a DBNull cell into an empty string, which is why a blank description
            ' is detected by the Trim check below.
            Dim strTaskType As String = gvTaskQueue.GetFocusedRowCellValue("TaskType").ToString()
            Dim strTaskDescription As String = gvTaskQueue.GetFocusedRowCellValue("TaskDescription").ToString()
            Dim strTaskRecordID As String = gvTaskQueue.GetFocusedRowCellValue("TaskRecordID").ToString()
            Dim strDBConnectionString As String = gvTaskQueue.GetFocusedRowCellValue("DBConnectionString").ToString()
            Dim strDBDatabaseName As String = gvTaskQueue.GetFocusedRowCellValue("DBDatabaseName").ToString()
            Dim strDisplayMessage As String = String.Empty

            ' The choice here only decides whether the description appears in the confirmation
            ' prompt.
            If strTaskDescription.Trim() = String.Empty Then
                strDisplayMessage = String.Format("Are you sure you want to execute task [{0}] now?", strTaskType)
            Else
                strDisplayMessage = String.Format("Are you sure you want to execute task [{0}: {1}] now?", strTaskType, strTaskDescription)
            End If

            If MessageBox.Show(strDisplayMessage, "Task Processor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then


                Try

                    ' Turning off the timer stops a scheduled tick from starting another task
                    ' while this manual run is in progress.
                    btnExecuteCurrentTask.Enabled = False
                    tmrTaskExecutor.Enabled = False

                    DoTaskByManual(strTaskRecordID, strDBConnectionString)
                Catch ex As Exception
                    DoAddLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName,
                                           strTaskType, vbCrLf, ex.Message))
                    DoAddErrorLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName,
                                                strTaskType, vbCrLf, ex.Message))

                Finally
                    ' This is in Finally, so the button and timer come back on even when
                    ' DoTaskByManual throws.
                    btnExecuteCurrentTask.Enabled = True
                    tmrTaskExecutor.Enabled = True
                End Try
            End If

        Else

            MessageBox.Show("There's no task being selected.", "Task Processor", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If
    End Sub

    ''' <summary>
    ''' Returns True unless any step throws. In that case the error is written to the console and
    ''' False is returned, and a file may or may not have been written.
    ''' </summary>
    Public Function ExportToCSV(ByVal paramMyData As DataTable, ByVal paramSeparator As String, ByVal paramFileName As String) As Boolean

        ExportToCSV = True


        Try
            Dim sbOutput As New StringBuilder()
            Dim separator As String = paramSeparator, group As String = """"
            Dim endline As String = Environment.NewLine
            Dim columnCount As Integer = paramMyData.Columns.Count
            Dim curColPos As Integer = 0

            ' A separator follows every column except the last. curColPos counts columns to spot
            ' the last one. For columns A and B with one row 1,x, the output is A,B then 1,x, each
            ' ending with Environment.NewLine.
            For Each col As DataColumn In paramMyData.Columns
                curColPos = curColPos + 1
                If curColPos = columnCount Then
                    sbOutput.Append(wrapValue(col.ColumnName, group, separator))
                Else
                    sbOutput.Append(wrapValue(col.ColumnName, group, separator) + separator)
                End If
            Next
            sbOutput.Append(endline)

            For Each row As DataRow In paramMyData.Rows
                curColPos = 0
                For Each col As DataColumn In paramMyData.Columns
                    curColPos = curColPos + 1
                    If curColPos = columnCount Then
                        ' DBNull becomes an empty string through ToString, so wrapValue never gets
                        ' Nothing from this loop.
                        sbOutput.Append(wrapValue(row(col).ToString(), group, separator))
                    Else
                        sbOutput.Append(wrapValue(row(col).ToString(), group, separator) + separator)
                    End If
                Next
                sbOutput.Append(endline)
            Next

            ' The StreamWriter path constructor overwrites any existing file and writes UTF-8. The
            ' whole text is built in memory first, so a failure during building writes nothing.
            Using TXTWriter As New StreamWriter(paramFileName)
                TXTWriter.Write(sbOutput.ToString())
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message & vbCrLf & ex.StackTrace)
            ExportToCSV = False
        End Try
    End Function

    ''' <summary>
    ''' Only values that contain the separator, a quote or a line break are wrapped in quotes, and
    ''' only then are embedded quotes doubled. With a comma separator, a,"b" becomes "a,""b""".
    ''' An empty separator makes
    ''' Contains true for every value, so every value gets wrapped.
    ''' </summary>
    Public Function wrapValue(ByVal value As String, ByVal group As String, ByVal separator As String) As String
        If value.Contains(separator) OrElse value.Contains(group) OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) Then
            If value.Contains(group) = True Then
                value = value.Replace(group, group + group)
            End If
            value = group + value + group
        End If
        Return value
    End Function

    ''' <summary>
    ''' Returns four version strings through ByRef parameters: the parent pair from
    ''' ParentDBConnectionString and the sub pair from DBConnectionString. If the row's table has no
    ''' such column, that pair keeps whatever value the caller passed in.
    ''' </summary>
    Private Sub InitCompatibleVersion(ByVal paramConnectionRow As DataRow,
                                      ByRef paramSubCompGalsaRoVersion As String,
                                      ByRef paramSubCompGalsaRoSubCompClientSocketCompatibleVersion As String,
                                      ByRef paramParentGalsaRoVersion As String,
                                      ByRef paramParentGalsaRoSubCompClientSocketCompatibleVersion As String)


        Dim dtVersion As New DataTable()

        ' Columns.IndexOf returns -1 when the column is absent, so the parent database is queried
        ' only when the row carries a parent connection string.
        If paramConnectionRow.Table.Columns.IndexOf("ParentDBConnectionString") >= 0 Then
            Dim ParentConn As New SqlConnection(paramConnectionRow("ParentDBConnectionString").ToString())
            Try
                ParentConn.Open()

                ' Only the first row of AcSystem is read. Under SQL Server's default null
                ' handling, a NULL version or build number makes the joined value NULL, which
                ' ToString turns into an empty string.
                Using ParentDataAdapter As New SqlDataAdapter("SELECT SystemVersion + ' Build ' + SystemBuildNumber AS iCenterVersion, SmartSQLClientSocketCompatibleVersion From AcSystem", ParentConn)
                    ParentDataAdapter.SelectCommand.CommandType = CommandType.Text
                    ' The timeout is in seconds, which allows up to ten minutes for the query.
                    ParentDataAdapter.SelectCommand.CommandTimeout = 600
                    ParentDataAdapter.Fill(dtVersion)
                End Using

                If dtVersion.Rows.Count > 0 Then
                    paramParentGalsaRoVersion = dtVersion.Rows(0)("iCenterVersion").ToString()
                    paramParentGalsaRoSubCompClientSocketCompatibleVersion = dtVersion.Rows(0)("SmartSQLClientSocketCompatibleVersion").ToString()
                Else
                    paramParentGalsaRoVersion = String.Empty
                    paramParentGalsaRoSubCompClientSocketCompatibleVersion = String.Empty
                End If

            Catch ex As Exception
                paramParentGalsaRoVersion = String.Empty
                paramParentGalsaRoSubCompClientSocketCompatibleVersion = String.Empty
            Finally
                ' Close runs in Finally, so the connection is released on both success and
                ' failure.
                ParentConn.Close()
            End Try
        End If

        Dim dtChildVersion As New DataTable()
        ' This is the same lookup against the row's own database, and it fills the sub pair of
        ' outputs.
        If paramConnectionRow.Table.Columns.IndexOf("DBConnectionString") >= 0 Then
            Dim ChildConn As New SqlConnection(paramConnectionRow("DBConnectionString").ToString())

            Try
                ChildConn.Open()

                Using ChildDataAdapter As New SqlDataAdapter("SELECT SystemVersion + ' Build ' + SystemBuildNumber AS iCenterVersion, SmartSQLClientSocketCompatibleVersion From AcSystem", ChildConn)
                    ChildDataAdapter.SelectCommand.CommandType = CommandType.Text
                    ChildDataAdapter.SelectCommand.CommandTimeout = 600
                    ChildDataAdapter.Fill(dtChildVersion)
                End Using

                If dtChildVersion.Rows.Count > 0 Then
                    paramSubCompGalsaRoVersion = dtChildVersion.Rows(0)("iCenterVersion").ToString()
                    paramSubCompGalsaRoSubCompClientSocketCompatibleVersion = dtChildVersion.Rows(0)("SmartSQLClientSocketCompatibleVersion").ToString()
                Else
                    paramSubCompGalsaRoVersion = String.Empty
                    paramSubCompGalsaRoSubCompClientSocketCompatibleVersion = String.Empty
                End If

            Catch ex As Exception
                paramSubCompGalsaRoVersion = String.Empty
                paramSubCompGalsaRoSubCompClientSocketCompatibleVersion = String.Empty
            Finally
                ChildConn.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A row in the version-compatible table for this connection ID marks it as not compatible. No
    ''' row means compatible.
    ''' </summary>
    Private Function IsSyncTaskTypeVersionCompatible(ByVal paramAcDBConnectionID As String, ByRef strMessage As String) As Boolean
        Dim boVersionCompatible As Boolean = True

        Dim rowsVersion As DataRow() = dsTaskQueue.Tables(FTableTaskVersionCompatible).Select(String.Format("AcDBConnectionID='{0}'", paramAcDBConnectionID))

        If rowsVersion.Length > 0 Then

            boVersionCompatible = False

            ' The message comes from the first matching row only. When the connection is
            ' compatible, strMessage is left as the caller passed it.
            strMessage = rowsVersion(0)("Message").ToString()

        End If

        Return boVersionCompatible

    End Function
    ''' <summary>
    ''' Unlike DoExecuteCurrentTask, this asks for no confirmation and does not use the focused row.
    ''' It runs every queue row whose TaskType is exactly "Refresh Boost API Token".
    ''' </summary>
    Public Sub EWalletTask()

        If bsTaskQueue.Count > 0 Then

            ' Each matching row has its own Try, so a failure on one row is logged and the loop
            ' moves on to the next.
            For Each row As DataRow In dsTaskQueue.Tables(FTableTaskQueue).Rows

                Dim strTaskType As String = row("TaskType").ToString()
                Dim strTaskDescription As String = row("TaskDescription").ToString()
                Dim strTaskRecordID As String = row("TaskRecordID").ToString()
                Dim strDBConnectionString As String = row("DBConnectionString").ToString()
                Dim strDBDatabaseName As String = row("DBDatabaseName").ToString()
                Dim strDisplayMessage As String = String.Empty

                If strTaskType.ToString() = "Refresh Boost API Token" Then
                    Try

                        btnExecuteCurrentTask.Enabled = False
                        tmrTaskExecutor.Enabled = False

                        DoTaskByManual(strTaskRecordID, strDBConnectionString)
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName,
                                           strTaskType, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Error on execute Task [{0}].[{1}].{2}{3}", strDBDatabaseName,
                                                strTaskType, vbCrLf, ex.Message))

                    Finally
                        btnExecuteCurrentTask.Enabled = True
                        tmrTaskExecutor.Enabled = True
                    End Try

                End If

            Next
        End If
    End Sub

#Region "Quavilor OMS API"
    ''' <summary>
    ''' The connection is supplied and owned by the caller; this method neither opens nor closes it.
    ''' A new error buffer is used for each call, so errors from earlier runs are not reported
    ''' again.
    ''' </summary>
    Private Sub SmartSyncManagerDo_QuavilorOMS_SH_SendQuantity(ByVal oRow As DataRow, ByVal strTaskType As String,
                                                     ByVal strDBDatabaseName As String, ByVal myConnection As SqlConnection)
        Dim sbError As New System.Text.StringBuilder
        Dim mySyncManager = New SmartSyncManager(oRow)

        mySyncManager.pbarMaster = pbarMaster
        mySyncManager.lblProgress = lblProgress
        mySyncManager.SyncErrorLog = sbError
        ' Both wrappers set up the manager the same way and give it the control's progress bar,
        ' label and process log, so the sync run can report progress directly to the UI.
        mySyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto

        mySyncManager.mmProcessLog = mmProcessLog
        mySyncManager.DoProcess_QUAVILOR_OMS_SH_SEND_QUANTITY(myConnection)

        ' This runs after DoProcess returns, so it reports whatever the manager added to sbError
        ' during the run.
        DoAddErrorLogIfSyncError(mySyncManager.SyncErrorLog, strTaskType, strDBDatabaseName)

        mySyncManager = Nothing
    End Sub

    ''' <summary>
    ''' Sets up the manager just as the send-quantity wrapper does and differs only in the DoProcess
    ''' method it calls.
    ''' </summary>
    Private Sub SmartSyncManagerDo_QuavilorOMS_SH_ReceivePOSToken(ByVal oRow As DataRow, ByVal strTaskType As String,
                                                     ByVal strDBDatabaseName As String, ByVal myConnection As SqlConnection)
        Dim sbError As New System.Text.StringBuilder
        Dim mySyncManager = New SmartSyncManager(oRow)

        mySyncManager.pbarMaster = pbarMaster
        mySyncManager.lblProgress = lblProgress
        mySyncManager.SyncErrorLog = sbError
        mySyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto

        mySyncManager.mmProcessLog = mmProcessLog
        mySyncManager.DoProcess_QUAVILOR_OMS_RECEIVE_POS_TOKEN(myConnection)

        DoAddErrorLogIfSyncError(mySyncManager.SyncErrorLog, strTaskType, strDBDatabaseName)

        mySyncManager = Nothing
    End Sub

#End Region
    ''' <summary>
    ''' Encrypts with the Rijndael provider and returns the result as Base64. DecryptData uses the
    ''' same provider and the same fixed key, so it reverses this method.
    ''' </summary>
    Public Function EncryptData(ByVal sData As String) As String
        Dim symEncryption As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim key As New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")

        Dim encrypted As Encryption.Data = symEncryption.Encrypt(New Encryption.Data(sData), key)
        Return encrypted.ToBase64
    End Function

    Public Function DecryptData(ByVal sEncryptData As String) As String

        Dim symEncryption As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim key As New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")
        Dim decrypted As New Encryption.Data()
        ' The Base64 text is loaded into an empty Data object before decryption, mirroring the
        ' ToBase64 output of EncryptData.
        decrypted.Base64 = sEncryptData
        Dim decryptedResult As Encryption.Data = symEncryption.Decrypt(decrypted, key)
        Return decryptedResult.ToString
    End Function
End Class
