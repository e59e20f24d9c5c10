' Runs pending scheduled price-update tasks for the current database and records each outcome in a
' schedule table in the master database. ProcessStockPriceUpdaterSchedule opens the single
' connection built by the constructor and loads the rows not yet marked successful. For each row
' whose date and time have been reached, it executes the stored SQL and then marks the row
' successful or stores the error. Optional progress bar, label and memo controls are updated when
' assigned, and failures accumulate in SyncErrorLog for the caller to read afterwards.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

Public Class SmartStockPriceUpdaterScheduleManager

#Region "Declaration"
    Private _pbarMaster As ProgressBarControl
    Public Property pbarMaster() As ProgressBarControl
        Get
            Return _pbarMaster
        End Get
        Set(ByVal value As ProgressBarControl)
            _pbarMaster = value
        End Set
    End Property

    Private _lblProgress As LabelControl
    Public Property lblProgress() As LabelControl
        Get
            Return _lblProgress
        End Get
        Set(ByVal value As LabelControl)
            _lblProgress = value
        End Set
    End Property

    Private _mmProcessLog As MemoEdit
    Public Property mmProcessLog() As MemoEdit
        Get
            Return _mmProcessLog
        End Get
        Set(ByVal value As MemoEdit)
            _mmProcessLog = value
        End Set
    End Property

    Private _SyncBy As String
    Public Property SyncBy() As String
        Get
            Return _SyncBy
        End Get
        Set(ByVal value As String)
            _SyncBy = value
        End Set
    End Property

    Private _SyncErrorLog As System.Text.StringBuilder
    Public Property SyncErrorLog() As System.Text.StringBuilder
        Get
            Return _SyncErrorLog
        End Get
        Set(ByVal value As System.Text.StringBuilder)
            _SyncErrorLog = value
        End Set
    End Property

    Private _currentDateTime As DateTime
    Public Property currentDateTime() As DateTime
        Get
            Return _currentDateTime
        End Get
        Set(ByVal value As DateTime)
            _currentDateTime = value
        End Set
    End Property

    Private myDBConnection As AcDBConnection
    Private myConnection As SqlConnection

#End Region

    Sub New(ByVal paramAcDBConnection As AcDBConnection)
        Me.myDBConnection = paramAcDBConnection
        ' The due-time cutoff is fixed when the object is built, not when processing starts;
        ' assign currentDateTime to move it.
        Me.currentDateTime = DateTime.Now
        ' One connection serves the query, every task and every status update. It is opened at the
        ' start of each run and closed in Finally, so the method can be called again.
        Me.myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Me.SyncErrorLog = New System.Text.StringBuilder
    End Sub

    Public Sub ProcessStockPriceUpdaterSchedule()
        If Me.SyncErrorLog Is Nothing Then Me.SyncErrorLog = New System.Text.StringBuilder
        ' LastExecuteBy falls back to "PROCESS MANAGER" when SyncBy is blank.
        Dim vSyncBy As String = If(String.IsNullOrEmpty(Me.SyncBy), "PROCESS MANAGER", Me.SyncBy)

        Try
            myConnection.Open()

            Dim vValbeRoData As New DataTable
            ' DB_NAME() limits rows to the database this connection points at, so DatabaseName is
            ' constant and schedules run in ExecuteDate, then ExecuteTime order.
            Dim vSQL As String = "SELECT * FROM [master].dbo.[GalsaRoPriceUpdater] " &
                "WHERE IsExecuteSuccessful <> 'Y' AND DatabaseName = DB_NAME() " &
                "ORDER BY DatabaseName, ExecuteDate, ExecuteTime"
            Using objDA As New SqlClient.SqlDataAdapter(vSQL, myConnection)
                objDA.SelectCommand.CommandType = CommandType.Text
                ' The timeout is in seconds, so the load may run up to ten minutes.
                objDA.SelectCommand.CommandTimeout = 600
                objDA.Fill(vValbeRoData)
            End Using

            Dim vTotalCount As Integer
            Dim vIndex As Integer
            If vValbeRoData.Rows.Count = 0 Then
                DoAddLog("Stock Price Updater schedule skipped: 0 pending schedule")
                ' Exit Try still runs Finally, so the bar and label show completion even when
                ' nothing was pending.
                Exit Try
            Else
                vTotalCount = vValbeRoData.Rows.Count
                vIndex = 0
                ' Position advances for every row, including rows that are not yet due, so the bar
                ' reaches its maximum at the last row.
                If Not pbarMaster Is Nothing Then pbarMaster.Properties.Maximum = vTotalCount
            End If

            For Each vDataRow As DataRow In vValbeRoData.Rows
                vIndex += 1
                If Not pbarMaster Is Nothing Then pbarMaster.Position = vIndex

                Try
                    If vDataRow("IsExecuteSuccessful").ToString = "Y" Then Continue For

                    ' Only the date part of ExecuteDate and the time-of-day part of ExecuteTime
                    ' are compared below.
                    Dim vExecuteDate As DateTime = CDate(vDataRow("ExecuteDate"))
                    Dim vExecuteTime As DateTime = CDate(vDataRow("ExecuteTime"))
                    ' With a cutoff of 10:30 today, a row for yesterday at any time is due, a row
                    ' for today at 10:00 is due, and a row for today at 11:00 waits for a later
                    ' run.
                    If vExecuteDate.Date < currentDateTime.Date OrElse (vExecuteDate.Date = currentDateTime.Date AndAlso vExecuteTime.TimeOfDay <= currentDateTime.TimeOfDay) Then
                        DoUpdateProgress(String.Format("Running price update schedule {0} for database {1}...", vDataRow("DocumentNo").ToString, vDataRow("DatabaseName").ToString))
                        Dim vHasError As String = String.Empty

                        Try
                            ' ExecuteTask holds SQL text that runs unchanged on the shared
                            ' connection. Its error message is captured rather than rethrown, so
                            ' the row can be recorded as failed.
                            Dim cmd As New SymeTra(vDataRow("ExecuteTask").ToString)
                            cmd.ExecuteNonQueryCommand(Me.myConnection)
                        Catch ex As Exception
                            vHasError = ex.Message
                        End Try

                        If vHasError = String.Empty Then
                            ' Setting IsExecuteSuccessful to 'Y' removes the row from the next
                            ' run's query, and ExecuteCount counts every attempt, successful or
                            ' not.
                            Dim clsSymeTra As New SymeTra("UPDATE [master].dbo.[GalsaRoPriceUpdater] SET LastExecuteDate = GETDATE(), LastExecuteBy=@LastExecuteBy#s, ExecuteCount=ExecuteCount+1, IsExecuteSuccessful='Y' WHERE GalsaRoPriceUpdaterID=@GalsaRoPriceUpdaterID#s")
                            clsSymeTra.SetParameter("LastExecuteBy", vSyncBy, True)
                            clsSymeTra.SetParameter("GalsaRoPriceUpdaterID", vDataRow("GalsaRoPriceUpdaterID").ToString, True)
                            clsSymeTra.ExecuteNonQueryCommand(myConnection)

                            DoAddLog(String.Format("Price update schedule {0} ({1}) executed successfully.", vDataRow("DocumentNo").ToString, vDataRow("DatabaseName").ToString))

                            Try
                                ' This runs only after a successful task. The OBJECT_ID guard
                                ' calls the procedure only where it exists, and a failure here is
                                ' just logged, so the row stays marked successful.
                                Dim clsImpactSymeTra As New SymeTra("IF OBJECT_ID('dbo.pfPromotionPriceImpactDetect') IS NOT NULL EXEC dbo.pfPromotionPriceImpactDetect @Scope = 'UPDATERDOC', @SuppressResult = 'Y', @UpdaterDocID = @UpdaterDocVal#s")
                                clsImpactSymeTra.SetParameter("UpdaterDocVal", vDataRow("DocumentNo").ToString, True)
                                clsImpactSymeTra.ExecuteNonQueryCommand(myConnection)
                            Catch ex As Exception
                                DoAddLog(String.Format("Price-impact detect skipped for {0}: {1}", vDataRow("DocumentNo").ToString, ex.Message))
                            End Try

                        Else
                            ' The failure path leaves IsExecuteSuccessful untouched, so the row is
                            ' picked up again on the next run with its error kept in ProcessLog.
                            Dim clsSymeTra As New SymeTra("UPDATE [master].dbo.[GalsaRoPriceUpdater] SET LastExecuteDate = GETDATE(), LastExecuteBy=@LastExecuteBy#s, ExecuteCount=ExecuteCount+1, ProcessLog=@ProcessLog#s WHERE GalsaRoPriceUpdaterID=@GalsaRoPriceUpdaterID#s")
                            clsSymeTra.SetParameter("LastExecuteBy", vSyncBy, True)
                            clsSymeTra.SetParameter("ProcessLog", vHasError, True)
                            clsSymeTra.SetParameter("GalsaRoPriceUpdaterID", vDataRow("GalsaRoPriceUpdaterID").ToString, True)
                            clsSymeTra.ExecuteNonQueryCommand(myConnection)

                            SyncErrorLog.AppendLine(String.Format("Price update schedule {0} ({1}) failed: {2}", vDataRow("DocumentNo").ToString, vDataRow("DatabaseName").ToString, vHasError))
                        End If
                    End If
                Catch ex As Exception
                    ' A bad date value or a failed status update lands here, and the loop
                    ' continues with the next row.
                    SyncErrorLog.AppendLine(ex.Message)
                End Try
            Next
        Catch ex As Exception
            ' This catches a failed open or load, in which case no task runs at all.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            If Not myConnection Is Nothing AndAlso Not myConnection.State = ConnectionState.Closed Then myConnection.Close()
            If Not pbarMaster Is Nothing Then
                pbarMaster.Properties.Maximum = 100
                pbarMaster.Position = 100
            End If
            If Not lblProgress Is Nothing Then lblProgress.Text = "Process Completed"

            ' Pumping messages lets the final bar and label state paint before control returns.
            Application.DoEvents()
        End Try
    End Sub

#Region "Logging"
    ''' <summary>
    ''' The label is set directly, with no thread marshalling, and DoEvents repaints it during the
    ''' long synchronous loop.
    ''' </summary>
    Protected Sub DoUpdateProgress(ByVal paramProgress As String)
        If Not Me.lblProgress Is Nothing Then
            Me.lblProgress.Text = paramProgress
            Application.DoEvents()
        End If
    End Sub

    Protected Sub DoAddLog(ByVal paramLog As String)
        If Not Me.mmProcessLog Is Nothing Then
            If Me.mmProcessLog.InvokeRequired Then
                ' The call re-enters on the memo's own thread, where InvokeRequired is false, so
                ' the text is appended there.
                Me.mmProcessLog.Invoke(Sub() DoAddLog(paramLog))
            Else
                Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
            End If
        End If
    End Sub
#End Region


End Class
