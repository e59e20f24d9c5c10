Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' Queues the next run of each active task for the given connection: one entry per recurring
    ''' task, or one per active fixed time for fixed-time tasks. paramConnectionRow must carry
    ''' AcDBConnectionID and every column that DoAddTaskToQueue copies. Nothing is removed here, and
    ''' a repeated build only adds slots not already queued.
    ''' </summary>
    Public Sub DoBuildTaskQueue(paramConnectionRow As DataRow)
        ' The filter keeps only rows whose IsActiveTask is exactly 'Y'. No sort is given, so tasks
        ' are visited in the view's default order, and CurrentRows leaves out deleted rows.
        Dim dvAcTask As New DataView(dsMaster.Tables(FTableTask), String.Format("AcDBConnectionID='{0}' AND IsActiveTask = 'Y'", paramConnectionRow("AcDBConnectionID").ToString), "", DataViewRowState.CurrentRows)
        Dim AcTaskRow As DataRowView
        For Each AcTaskRow In dvAcTask
            Dim AcTaskID As String = AcTaskRow("AcTaskID").ToString
            Dim TaskType As String = AcTaskRow("TaskType").ToString
            Dim TaskDescription As String = AcTaskRow("TaskDescription").ToString
            Dim ExecuteTimeOption As String = AcTaskRow("ExecuteTimeOption").ToString

            ' Any ExecuteTimeOption other than "Recurring" takes the fixed-time path below, which
            ' reads the FixTime table.
            If ExecuteTimeOption = "Recurring" Then
                ' Both recurring branches use this interval. A value of 15 queues a run 15 minutes
                ' after the moment the build calls Now.
                Dim ExecuteRecurringInMinutes As Integer = Convert.ToInt32(AcTaskRow("ExecuteRecurringInMinutes"))

                ' Only the exact string "Y" counts as daily. Any other value, including "y" or an
                ' empty cell, falls through to the per-weekday flags.
                If AcTaskRow("ExecuteDaily").ToString.Equals("Y") Then
                    DoAddTaskToQueue(AcTaskID, TaskType, AcTaskRow("CustomScripts").ToString, Now.AddMinutes(ExecuteRecurringInMinutes), TaskDescription, ExecuteTimeOption, paramConnectionRow)
                Else
                    Dim IsExecuteMonday As Boolean = AcTaskRow("ExecuteMonday").ToString.Equals("Y")
                    Dim IsExecuteTuesday As Boolean = AcTaskRow("ExecuteTuesday").ToString.Equals("Y")
                    Dim IsExecuteWednesday As Boolean = AcTaskRow("ExecuteWednesday").ToString.Equals("Y")
                    Dim IsExecuteThursday As Boolean = AcTaskRow("ExecuteThursday").ToString.Equals("Y")
                    Dim IsExecuteFriday As Boolean = AcTaskRow("ExecuteFriday").ToString.Equals("Y")
                    Dim IsExecuteSaturday As Boolean = AcTaskRow("ExecuteSaturday").ToString.Equals("Y")
                    Dim IsExecuteSunday As Boolean = AcTaskRow("ExecuteSunday").ToString.Equals("Y")
                    ' DayOfWeek numbers Sunday as 0 and Saturday as 6, which is why Sunday is
                    ' tested against 0 in the condition below.
                    Dim DayNo As Integer = Today.DayOfWeek
                    ' A non-daily recurring task is queued only when today's flag is set.
                    ' Otherwise this build adds nothing for the task.
                    If (DayNo = 1 And IsExecuteMonday) Or (DayNo = 2 And IsExecuteTuesday) Or (DayNo = 3 And IsExecuteWednesday) Or (DayNo = 4 And IsExecuteThursday) Or (DayNo = 5 And IsExecuteFriday) Or (DayNo = 6 And IsExecuteSaturday) Or (DayNo = 0 And IsExecuteSunday) Then
                        DoAddTaskToQueue(AcTaskID, TaskType, AcTaskRow("CustomScripts").ToString, Now.AddMinutes(ExecuteRecurringInMinutes), TaskDescription, ExecuteTimeOption, paramConnectionRow)
                    End If
                End If
            Else
                ' Fixed times are read for this task and connection only, sorted by FixTime, so
                ' entries are added in that order. A task with no active fixed times gets no queue
                ' entries.
                Dim dvFixTime As New DataView(dsMaster.Tables(FTableFixTime), String.Format("AcDBConnectionID='{0}' AND AcTaskID ='{1}' AND IsActiveFixTime='Y' ", paramConnectionRow("AcDBConnectionID").ToString, AcTaskID), "FixTime", DataViewRowState.CurrentRows)
                If AcTaskRow("ExecuteDaily").ToString.Equals("Y") Then
                    For Each FixTimeRow As DataRowView In dvFixTime
                        Dim FixDateTime As DateTime = Convert.ToDateTime(FixTimeRow("FixTime"))
                        ' Only the hour, minute and second of the stored FixTime are kept, placed
                        ' on today's date. A stored 14:30:00 becomes today at 14:30:00 whatever
                        ' date the cell holds, and milliseconds are dropped.
                        Dim FixDateTimeToday As DateTime = Today.AddHours(FixDateTime.Hour).AddMinutes(FixDateTime.Minute).AddSeconds(FixDateTime.Second)
                        ' A time equal to or later than now runs today. One already passed moves
                        ' to the same clock time tomorrow: at 10:00, an 08:00 slot becomes
                        ' tomorrow at 08:00. Daily tasks need no weekday check.
                        If FixDateTimeToday >= Now Then
                            DoAddTaskToQueue(AcTaskID, TaskType, AcTaskRow("CustomScripts").ToString, FixDateTimeToday, TaskDescription, ExecuteTimeOption, paramConnectionRow)
                        Else
                            DoAddTaskToQueue(AcTaskID, TaskType, AcTaskRow("CustomScripts").ToString, FixDateTimeToday.AddDays(1), TaskDescription, ExecuteTimeOption, paramConnectionRow)
                        End If
                    Next
                Else
                    Dim IsExecuteMonday As Boolean = AcTaskRow("ExecuteMonday").ToString.Equals("Y")
                    Dim IsExecuteTuesday As Boolean = AcTaskRow("ExecuteTuesday").ToString.Equals("Y")
                    Dim IsExecuteWednesday As Boolean = AcTaskRow("ExecuteWednesday").ToString.Equals("Y")
                    Dim IsExecuteThursday As Boolean = AcTaskRow("ExecuteThursday").ToString.Equals("Y")
                    Dim IsExecuteFriday As Boolean = AcTaskRow("ExecuteFriday").ToString.Equals("Y")
                    Dim IsExecuteSaturday As Boolean = AcTaskRow("ExecuteSaturday").ToString.Equals("Y")
                    Dim IsExecuteSunday As Boolean = AcTaskRow("ExecuteSunday").ToString.Equals("Y")
                    Dim DayNo As Integer = Today.DayOfWeek
                    ' Fixed times for weekday-limited tasks are considered only when today itself
                    ' is flagged. On an unflagged day this build gives the task no entry, even for
                    ' a flagged day later in the week.
                    If (DayNo = 1 And IsExecuteMonday) Or (DayNo = 2 And IsExecuteTuesday) Or (DayNo = 3 And IsExecuteWednesday) Or (DayNo = 4 And IsExecuteThursday) Or (DayNo = 5 And IsExecuteFriday) Or (DayNo = 6 And IsExecuteSaturday) Or (DayNo = 0 And IsExecuteSunday) Then
                        For Each FixTimeRow As DataRowView In dvFixTime
                            Dim FixDateTime As DateTime = Convert.ToDateTime(FixTimeRow("FixTime"))
                            Dim FixDateTimeToday As DateTime = Today.AddHours(FixDateTime.Hour).AddMinutes(FixDateTime.Minute).AddSeconds(FixDateTime.Second)
                            ' A time later today can be queued for today because today already
                            ' passed the weekday test above.
                            If FixDateTimeToday >= Now Then
                                DoAddTaskToQueue(AcTaskID, TaskType, AcTaskRow("CustomScripts").ToString, FixDateTimeToday, TaskDescription, ExecuteTimeOption, paramConnectionRow)
                            Else
                                ' NextDays counts forward from today to the first flagged weekday.
                                ' Example: today is Friday (5), Monday and Friday are flagged, and
                                ' the 08:00 slot has passed. Saturday (6) fails, Sunday (0) fails,
                                ' Monday (1) matches, so NextDays is 3.
                                Dim NextDays As Integer = 1
                                Dim NextDayNo As Integer = (DayNo + NextDays) Mod 7
                                ' The loop always ends, because today's own flag is set. By
                                ' NextDays 7 the weekday number comes back to DayNo, so with only
                                ' today flagged the slot moves exactly one week ahead.
                                Do Until (NextDayNo = 1 And IsExecuteMonday) Or (NextDayNo = 2 And IsExecuteTuesday) Or (NextDayNo = 3 And IsExecuteWednesday) Or (NextDayNo = 4 And IsExecuteThursday) Or (NextDayNo = 5 And IsExecuteFriday) Or (NextDayNo = 6 And IsExecuteSaturday) Or (NextDayNo = 0 And IsExecuteSunday)
                                    NextDays += 1
                                    NextDayNo = (DayNo + NextDays) Mod 7
                                Loop
                                ' AddDays keeps the time of day, so the example above queues
                                ' Monday at 08:00.
                                DoAddTaskToQueue(AcTaskID, TaskType, AcTaskRow("CustomScripts").ToString, FixDateTimeToday.AddDays(NextDays), TaskDescription, ExecuteTimeOption, paramConnectionRow)
                            End If
                        Next
                    End If
                End If
            End If
        Next

        ' Called once, after all of this connection's tasks have been handled, rather than once
        ' per task.
        DoClearCompletedTaskByTotalCompletedTaskCount()
    End Sub

    ''' <summary>
    ''' Rebuilds the queue for one task of the given connection, using the same rules as the
    ''' all-tasks overload. The filter also matches AcTaskID, so an inactive or unknown ID matches
    ''' no row and nothing is queued, but the completed-task cleanup still runs.
    ''' </summary>
    Public Sub DoBuildTaskQueue(paramAcTaskID As String, paramConnectionRow As DataRow)
        Dim dvAcTask As New DataView(dsMaster.Tables(FTableTask), String.Format("AcDBConnectionID='{0}' AND AcTaskID='{1}' AND IsActiveTask = 'Y'", paramConnectionRow("AcDBConnectionID").ToString, paramAcTaskID), "", DataViewRowState.CurrentRows)
        Dim AcTaskRow As DataRowView
        For Each AcTaskRow In dvAcTask
            Dim AcTaskID As String = AcTaskRow("AcTaskID").ToString
            ' TaskType, TaskDescription and CustomScripts are read from the row at each call below
            ' instead of into locals. DoAddTaskToQueue receives the same values either way.
            Dim ExecuteTimeOption As String = AcTaskRow("ExecuteTimeOption").ToString

            If ExecuteTimeOption = "Recurring" Then
                Dim ExecuteRecurringInMinutes As Integer = Convert.ToInt32(AcTaskRow("ExecuteRecurringInMinutes"))

                If AcTaskRow("ExecuteDaily").ToString.Equals("Y") Then
                    ' A recurring daily task gets one entry at now plus the interval. An interval
                    ' of 60 at 09:15:00 gives 10:15:00 today.
                    DoAddTaskToQueue(AcTaskID, AcTaskRow("TaskType").ToString, AcTaskRow("CustomScripts").ToString, Now.AddMinutes(ExecuteRecurringInMinutes), AcTaskRow("TaskDescription").ToString, ExecuteTimeOption, paramConnectionRow)
                Else
                    Dim IsExecuteMonday As Boolean = AcTaskRow("ExecuteMonday").ToString.Equals("Y")
                    Dim IsExecuteTuesday As Boolean = AcTaskRow("ExecuteTuesday").ToString.Equals("Y")
                    Dim IsExecuteWednesday As Boolean = AcTaskRow("ExecuteWednesday").ToString.Equals("Y")
                    Dim IsExecuteThursday As Boolean = AcTaskRow("ExecuteThursday").ToString.Equals("Y")
                    Dim IsExecuteFriday As Boolean = AcTaskRow("ExecuteFriday").ToString.Equals("Y")
                    Dim IsExecuteSaturday As Boolean = AcTaskRow("ExecuteSaturday").ToString.Equals("Y")
                    Dim IsExecuteSunday As Boolean = AcTaskRow("ExecuteSunday").ToString.Equals("Y")
                    Dim DayNo As Integer = Today.DayOfWeek
                    ' Same weekday test as the other overload: DayNo 0 is Sunday, and if today is
                    ' unflagged no recurring entry is added.
                    If (DayNo = 1 And IsExecuteMonday) Or (DayNo = 2 And IsExecuteTuesday) Or (DayNo = 3 And IsExecuteWednesday) Or (DayNo = 4 And IsExecuteThursday) Or (DayNo = 5 And IsExecuteFriday) Or (DayNo = 6 And IsExecuteSaturday) Or (DayNo = 0 And IsExecuteSunday) Then
                        DoAddTaskToQueue(AcTaskID, AcTaskRow("TaskType").ToString, AcTaskRow("CustomScripts").ToString, Now.AddMinutes(ExecuteRecurringInMinutes), AcTaskRow("TaskDescription").ToString, ExecuteTimeOption, paramConnectionRow)
                    End If
                End If
            Else
                ' Only active fixed-time rows that match both the connection and this task are
                ' read, in FixTime order.
                Dim dvFixTime As New DataView(dsMaster.Tables(FTableFixTime), String.Format("AcDBConnectionID='{0}' AND AcTaskID ='{1}' AND IsActiveFixTime='Y' ", paramConnectionRow("AcDBConnectionID").ToString, AcTaskID), "FixTime", DataViewRowState.CurrentRows)
                If AcTaskRow("ExecuteDaily").ToString.Equals("Y") Then
                    For Each FixTimeRow As DataRowView In dvFixTime
                        Dim FixDateTime As DateTime = Convert.ToDateTime(FixTimeRow("FixTime"))
                        ' Today's date with the stored clock time: a stored 23:59:59 becomes today
                        ' at 23:59:59.
                        Dim FixDateTimeToday As DateTime = Today.AddHours(FixDateTime.Hour).AddMinutes(FixDateTime.Minute).AddSeconds(FixDateTime.Second)

                        ' A time equal to Now still counts as today, so a slot that falls exactly
                        ' on the build moment is not pushed to tomorrow.
                        If FixDateTimeToday >= Now Then
                            DoAddTaskToQueue(AcTaskID, AcTaskRow("TaskType").ToString, AcTaskRow("CustomScripts").ToString, FixDateTimeToday, AcTaskRow("TaskDescription").ToString, ExecuteTimeOption, paramConnectionRow)
                        Else
                            DoAddTaskToQueue(AcTaskID, AcTaskRow("TaskType").ToString, AcTaskRow("CustomScripts").ToString, FixDateTimeToday.AddDays(1), AcTaskRow("TaskDescription").ToString, ExecuteTimeOption, paramConnectionRow)
                        End If
                    Next
                Else
                    Dim IsExecuteMonday As Boolean = AcTaskRow("ExecuteMonday").ToString.Equals("Y")
                    Dim IsExecuteTuesday As Boolean = AcTaskRow("ExecuteTuesday").ToString.Equals("Y")
                    Dim IsExecuteWednesday As Boolean = AcTaskRow("ExecuteWednesday").ToString.Equals("Y")
                    Dim IsExecuteThursday As Boolean = AcTaskRow("ExecuteThursday").ToString.Equals("Y")
                    Dim IsExecuteFriday As Boolean = AcTaskRow("ExecuteFriday").ToString.Equals("Y")
                    Dim IsExecuteSaturday As Boolean = AcTaskRow("ExecuteSaturday").ToString.Equals("Y")
                    Dim IsExecuteSunday As Boolean = AcTaskRow("ExecuteSunday").ToString.Equals("Y")
                    Dim DayNo As Integer = Today.DayOfWeek
                    ' If today is unflagged, the For Each below is skipped and this call queues no
                    ' fixed slot.
                    If (DayNo = 1 And IsExecuteMonday) Or (DayNo = 2 And IsExecuteTuesday) Or (DayNo = 3 And IsExecuteWednesday) Or (DayNo = 4 And IsExecuteThursday) Or (DayNo = 5 And IsExecuteFriday) Or (DayNo = 6 And IsExecuteSaturday) Or (DayNo = 0 And IsExecuteSunday) Then
                        For Each FixTimeRow As DataRowView In dvFixTime
                            Dim FixDateTime As DateTime = Convert.ToDateTime(FixTimeRow("FixTime"))
                            Dim FixDateTimeToday As DateTime = Today.AddHours(FixDateTime.Hour).AddMinutes(FixDateTime.Minute).AddSeconds(FixDateTime.Second)

                            If FixDateTimeToday >= Now Then
                                DoAddTaskToQueue(AcTaskID, AcTaskRow("TaskType").ToString, AcTaskRow("CustomScripts").ToString, FixDateTimeToday, AcTaskRow("TaskDescription").ToString, ExecuteTimeOption, paramConnectionRow)
                            Else
                                ' The search starts at tomorrow. (DayNo + NextDays) Mod 7 wraps
                                ' Saturday (6) plus 1 to Sunday (0).
                                Dim NextDays As Integer = 1
                                Dim NextDayNo As Integer = (DayNo + NextDays) Mod 7
                                ' The search ends by NextDays 7 at the latest, because the
                                ' enclosing test guarantees today's weekday is flagged.
                                Do Until (NextDayNo = 1 And IsExecuteMonday) Or (NextDayNo = 2 And IsExecuteTuesday) Or (NextDayNo = 3 And IsExecuteWednesday) Or (NextDayNo = 4 And IsExecuteThursday) Or (NextDayNo = 5 And IsExecuteFriday) Or (NextDayNo = 6 And IsExecuteSaturday) Or (NextDayNo = 0 And IsExecuteSunday)
                                    NextDays += 1
                                    NextDayNo = (DayNo + NextDays) Mod 7
                                Loop
                                ' Queued on the day found, at the original clock time. Example: on
                                ' Saturday with 18:00 passed and only Saturday and Tuesday
                                ' flagged, the search skips Sunday and Monday and stops at
                                ' Tuesday, so NextDays is 3 and the run is Tuesday at 18:00.
                                DoAddTaskToQueue(AcTaskID, AcTaskRow("TaskType").ToString, AcTaskRow("CustomScripts").ToString, FixDateTimeToday.AddDays(NextDays), AcTaskRow("TaskDescription").ToString, ExecuteTimeOption, paramConnectionRow)
                            End If
                        Next
                    End If
                End If
            End If
        Next

        ' As in the other overload, the cleanup is called once per call, after the loop, even when
        ' no task row matched.
        DoClearCompletedTaskByTotalCompletedTaskCount()
    End Sub

    ''' <summary>
    ''' Adds one unprocessed queue row unless a row with the same AcTaskID and TaskTime already
    ''' exists. Fixed-time slots are whole seconds and come out the same on every build, so both
    ''' DoBuildTaskQueue overloads can run repeatedly without duplicating them. Connection settings
    ''' are copied into the row as strings.
    ''' </summary>
    Private Sub DoAddTaskToQueue(paramAcTaskID As String, paramTaskType As String, paramCustomScripts As String, paramTaskTime As DateTime, paramTaskDescription As String, paramExecuteTimeOption As String, paramConnectionRow As DataRow)
        ' TaskTime is written into the filter as yyyy-MM-dd HH:mm:ss. If any row matches both
        ' AcTaskID and that time, the slot is already queued and the call does nothing.
        If dsTaskQueue.Tables(FTableTaskQueue).Select(String.Format("AcTaskID = '{0}' AND TaskTime = '{1}'", paramAcTaskID, paramTaskTime.ToString("yyyy-MM-dd HH:mm:ss"))).Length = 0 Then
            Dim newTaskRow As DataRow = dsTaskQueue.Tables(FTableTaskQueue).NewRow
            ' A new GUID gives each queued run its own key, while AcTaskID repeats across runs of
            ' the same task.
            newTaskRow("TaskRecordID") = Guid.NewGuid.ToString()
            ' Every row added here gets the same TaskOrderID of 9999.
            newTaskRow("TaskOrderID") = 9999
            newTaskRow("AcTaskID") = paramAcTaskID
            newTaskRow("TaskType") = paramTaskType
            newTaskRow("CustomScripts") = paramCustomScripts
            newTaskRow("DBConnectionString") = paramConnectionRow("DBConnectionString").ToString
            newTaskRow("TaskTime") = paramTaskTime
            ' New rows start with IsProcessed set to "N".
            newTaskRow("IsProcessed") = "N"
            newTaskRow("TaskDescription") = paramTaskDescription
            newTaskRow("ExecuteTimeOption") = paramExecuteTimeOption
            ' Connection identity and database details come from paramConnectionRow. ToString
            ' stores a string value rather than a DBNull.
            newTaskRow("AcDBConnectionID") = paramConnectionRow("AcDBConnectionID").ToString
            newTaskRow("AcDBConnectionName") = paramConnectionRow("AcDBConnectionName").ToString
            newTaskRow("DBInstanceName") = paramConnectionRow("DBInstanceName").ToString
            newTaskRow("DBDatabaseName") = paramConnectionRow("DBDatabaseName").ToString
            newTaskRow("ParentDBInstanceName") = paramConnectionRow("ParentDBInstanceName").ToString
            newTaskRow("ParentDBDatabaseName") = paramConnectionRow("ParentDBDatabaseName").ToString
            newTaskRow("ParentDBConnectionString") = paramConnectionRow("ParentDBConnectionString").ToString
            newTaskRow("BranchAcCompanyID") = paramConnectionRow("BranchAcCompanyID").ToString
            newTaskRow("AcClientSocketSubCompID") = paramConnectionRow("AcClientSocketSubCompID").ToString
            ' The CopyIf flags and the customer-script settings below are copied as strings too. A
            ' column missing from paramConnectionRow makes the indexer throw before the row is
            ' added.
            newTaskRow("CopyIfNewStockCost") = paramConnectionRow("CopyIfNewStockCost").ToString
            newTaskRow("CopyIfNewStockReferenceCost") = paramConnectionRow("CopyIfNewStockReferenceCost").ToString
            newTaskRow("CopyIfNewStockCostingMethod") = paramConnectionRow("CopyIfNewStockCostingMethod").ToString
            newTaskRow("CopyIfNewStockPrice1") = paramConnectionRow("CopyIfNewStockPrice1").ToString
            newTaskRow("CopyIfNewStockPrice2") = paramConnectionRow("CopyIfNewStockPrice2").ToString
            newTaskRow("CopyIfNewStockPrice3") = paramConnectionRow("CopyIfNewStockPrice3").ToString
            newTaskRow("CopyIfNewStockPrice4") = paramConnectionRow("CopyIfNewStockPrice4").ToString
            newTaskRow("CopyIfNewStockPrice5") = paramConnectionRow("CopyIfNewStockPrice5").ToString
            newTaskRow("CopyIfChangeStockCost") = paramConnectionRow("CopyIfChangeStockCost").ToString
            newTaskRow("CopyIfChangeStockReferenceCost") = paramConnectionRow("CopyIfChangeStockReferenceCost").ToString
            newTaskRow("CopyIfChangeStockCostingMethod") = paramConnectionRow("CopyIfChangeStockCostingMethod").ToString
            newTaskRow("CopyIfChangeStockPrice1") = paramConnectionRow("CopyIfChangeStockPrice1").ToString
            newTaskRow("CopyIfChangeStockPrice2") = paramConnectionRow("CopyIfChangeStockPrice2").ToString
            newTaskRow("CopyIfChangeStockPrice3") = paramConnectionRow("CopyIfChangeStockPrice3").ToString
            newTaskRow("CopyIfChangeStockPrice4") = paramConnectionRow("CopyIfChangeStockPrice4").ToString
            newTaskRow("CopyIfChangeStockPrice5") = paramConnectionRow("CopyIfChangeStockPrice5").ToString
            newTaskRow("CopyIfChangeStockIsActive") = paramConnectionRow("CopyIfChangeStockIsActive").ToString
            newTaskRow("CopyIfChangeStockAlertLevel") = paramConnectionRow("CopyIfChangeStockAlertLevel").ToString
            newTaskRow("CopyIfChangeStockReorderLevel") = paramConnectionRow("CopyIfChangeStockReorderLevel").ToString
            newTaskRow("CopyIfChangeGLDistribution") = paramConnectionRow("CopyIfChangeGLDistribution").ToString
            newTaskRow("CopyIfChangeStockCommissionSetting") = paramConnectionRow("CopyIfChangeStockCommissionSetting").ToString
            newTaskRow("CopyIfChangeStockExtraRemark") = paramConnectionRow("CopyIfChangeStockExtraRemark").ToString
            newTaskRow("CopyIfChangeStockISBN") = paramConnectionRow("CopyIfChangeStockISBN").ToString
            newTaskRow("CopyIfChangeStockNotes") = paramConnectionRow("CopyIfChangeStockNotes").ToString
            newTaskRow("CopyIfChangeStockBrand") = paramConnectionRow("CopyIfChangeStockBrand").ToString
            newTaskRow("CopyIfChangeStockGroup") = paramConnectionRow("CopyIfChangeStockGroup").ToString
            newTaskRow("CopyIfChangeStockCategory") = paramConnectionRow("CopyIfChangeStockCategory").ToString
            newTaskRow("CopyIfChangeStockColor") = paramConnectionRow("CopyIfChangeStockColor").ToString
            newTaskRow("CopyIfChangeStockSize") = paramConnectionRow("CopyIfChangeStockSize").ToString
            newTaskRow("CopyIfChangeStockUDGroup1") = paramConnectionRow("CopyIfChangeStockUDGroup1").ToString
            newTaskRow("CopyIfChangeStockUDGroup2") = paramConnectionRow("CopyIfChangeStockUDGroup2").ToString
            newTaskRow("CopyIfChangeStockUDGroup3") = paramConnectionRow("CopyIfChangeStockUDGroup3").ToString
            newTaskRow("IsEnableCustomizeCustomerSelectScript") = paramConnectionRow("IsEnableCustomizeCustomerSelectScript").ToString
            newTaskRow("CustomizeCustomerSelectScript") = paramConnectionRow("CustomizeCustomerSelectScript").ToString
            newTaskRow("IsEnableCustomizeCustomerInsertScript") = paramConnectionRow("IsEnableCustomizeCustomerInsertScript").ToString
            newTaskRow("CustomizeCustomerInsertScript") = paramConnectionRow("CustomizeCustomerInsertScript").ToString
            ' The row joins the table only here, after every column is set, so a failed assignment
            ' above leaves no partial row in the queue.
            dsTaskQueue.Tables(FTableTaskQueue).Rows.Add(newTaskRow)
        End If
    End Sub

End Class
