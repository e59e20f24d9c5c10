Imports System.Data.SqlClient

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Runs the supplier invoice import once for each active auto-task row returned for this task.
    ''' It returns True only if every row completes. The first failing row stops the rest and the
    ''' method returns False.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_SUP_INVOICE() As Boolean
        ' Stays False unless the loop completes, so it becomes True only when every fetched row
        ' ran without throwing; if the procedure returns zero rows, the loop body never runs and
        ' the method still returns True.
        Dim ret As Boolean = False

        ' Must end up with every column read below; a missing column makes r.Item throw, and the
        ' outer handler turns that into a False return.
        Dim dt As New DataTable

        ' This connection is used only for the lookup query. The task manager is given
        ' FAcDBConnection, not this connection.
        Dim acCon As New SqlConnection(FAcDBConnection.DBConnectionString)

        ' This Try wraps opening the connection, the lookup and the whole loop, so a failure at
        ' any of these stages ends in the same catch and the same Finally.
        Try
            ' Opened before Fill, so the adapter uses the already open connection and leaves it
            ' open; the Finally block below closes it.
            acCon.Open()

            ' This is a stored procedure name, not a SQL statement, so the CommandType set just
            ' below is needed for the named parameter to be sent as a procedure argument.
            Dim selectSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            ' The Using block disposes only the adapter; the connection it was given stays open
            ' until the Finally block.
            Using aDA As New SqlClient.SqlDataAdapter(selectSQL, acCon)
                aDA.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, i.e. ten minutes, for the lookup query alone.
                aDA.SelectCommand.CommandTimeout = 600
                ' The task is matched by the enum member's name as text, so renaming the member
                ' changes which rows are fetched.
                aDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_SUP_INVOICE.ToString)
                ' Adds one DataRow per result row; the rows are then processed in the order the
                ' procedure returned them.
                aDA.Fill(dt)
            End Using

            ' Rows run one after another on this thread; with three rows where the second fails,
            ' the first row's work is done, the third never starts, and the method returns False.
            For Each r As DataRow In dt.Rows
                ' ToString turns a DBNull column into an empty string, so a missing setting
                ' reaches the task manager as "" rather than Nothing.
                Dim lAcIntegrationProjectMID As String = r.Item("AcIntegrationProjectMID").ToString
                Dim lAcIntegrationTaskMID As String = r.Item("AcIntegrationTaskMID").ToString
                Dim lAcCompanyID As String = r.Item("AcCompanyID").ToString
                ' The FileImportDirectory column is passed to the manager's ImportPath property,
                ' so the column and property names differ.
                Dim lImportPath As String = r.Item("FileImportDirectory").ToString
                Dim lServiceUrl As String = r.Item("ServiceUrl").ToString
                Dim lServiceUsername As String = r.Item("ServiceUsername").ToString
                Dim lServicePassword As String = r.Item("ServicePassword").ToString
                Dim lTaskMethod As String = r.Item("TaskMethod").ToString
                Dim lTaskType As String = r.Item("TaskType").ToString
                Dim lFileFormatFileName As String = r.Item("FileFormatFileName").ToString
                Dim lFileFormatType As String = r.Item("FileFormatType").ToString
                Dim lCSVDelimiter As String = r.Item("CSVDelimiter").ToString

                ' Declared inside the loop, so each row starts from Nothing and no manager is
                ' reused between rows.
                Dim myAcIntegrationTaskManager As SmartIntegrationTaskManager = Nothing

                ' Only the manager work is inside this Try; an error while reading the columns
                ' above skips the message prefix below and reaches the outer handler with its raw
                ' message.
                Try
                    ' A new manager is created for each row, so settings from one project never
                    ' carry over into the next.
                    myAcIntegrationTaskManager = New SmartIntegrationTaskManager(Me.FAcDBConnection)
                    myAcIntegrationTaskManager.AcCompanyID = lAcCompanyID
                    myAcIntegrationTaskManager.AcIntegrationProjectMID = lAcIntegrationProjectMID
                    ' The shared trigger method, progress label, progress bar, process log memo
                    ' and error log are passed to every row's manager, so all rows report to the
                    ' same controls and the same log.
                    myAcIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    myAcIntegrationTaskManager.lblProgress = lblProgress
                    myAcIntegrationTaskManager.pbarMaster = pbarMaster
                    myAcIntegrationTaskManager.mmProcessLog = mmProcessLog
                    myAcIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    ' Fixed text, the same for every row, so rows run from here cannot be told
                    ' apart by this value.
                    myAcIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    ' The import path and service settings below come straight from the current
                    ' row, and any of them may be an empty string.
                    myAcIntegrationTaskManager.ImportPath = lImportPath

                    myAcIntegrationTaskManager.ServiceUrl = lServiceUrl
                    myAcIntegrationTaskManager.ServiceUsername = lServiceUsername
                    myAcIntegrationTaskManager.ServicePassword = lServicePassword
                    myAcIntegrationTaskManager.TaskMethod = lTaskMethod
                    myAcIntegrationTaskManager.TaskType = lTaskType
                    myAcIntegrationTaskManager.FileFormatFileName = lFileFormatFileName
                    myAcIntegrationTaskManager.FileFormatType = lFileFormatType
                    myAcIntegrationTaskManager.CSVDelimiter = lCSVDelimiter

                    ' This call and the enum member in the lookup are the only task-specific parts
                    ' of this method; the two other methods change just these, plus the error
                    ' text.
                    myAcIntegrationTaskManager.DoTask_MELMERIO_IMPORT_SUP_INVOICE()

                    ' Copies the manager's log reference back, so any builder the manager swapped
                    ' in during the task is kept.
                    SyncErrorLog = myAcIntegrationTaskManager.SyncErrorLog
                    ' Skipped when the task throws, but the variable is declared per iteration, so
                    ' nothing from a failed row reaches the next one.
                    myAcIntegrationTaskManager = Nothing

                Catch ex As Exception
                    ' For example, an inner message "X" becomes "Failed to import from MELMERIO
                    ' Supplier Invoice Excel files: X", and the original exception is kept as
                    ' InnerException.
                    Dim lErrorLog As String = "Failed to import from MELMERIO Supplier Invoice Excel files"
                    ' This exception is caught by the outer handler, which ends the loop. Later
                    ' rows are not run, and the method returns False.
                    Throw New Exception(lErrorLog & ": " & ex.Message, ex)
                End Try

            Next

            ' Reached only after the last row finishes, or at once when the lookup returned no
            ' rows.
            ret = True

        Catch ex As Exception
            ' Callers see only False. The error, including one from opening the connection or
            ' running the lookup query, is added to SyncErrorLog.
            SyncErrorLog.AppendLine(ex.Message)
            ' Rows that finished before the failure have already run their imports; returning
            ' False does not undo them.
            ret = False
        Finally
            ' Runs on every path. Closing a connection that never opened does not throw.
            acCon.Close()
        End Try

        ' ret was set on each path through the Try, and Finally has run by the time this line is
        ' reached.
        Return ret

    End Function

    ''' <summary>
    ''' Same flow as the supplier invoice import, but for credit notes. Note that the task method
    ''' uses the short suffix CN.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_SUP_CREDIT_NOTE() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        Dim acCon As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            acCon.Open()

            Dim selectSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using aDA As New SqlClient.SqlDataAdapter(selectSQL, acCon)
                aDA.SelectCommand.CommandType = CommandType.StoredProcedure
                aDA.SelectCommand.CommandTimeout = 600
                ' Only this enum member differs from the supplier invoice lookup; the stored
                ' procedure, timeout and columns are the same.
                aDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_SUP_CREDIT_NOTE.ToString)
                aDA.Fill(dt)
            End Using

            ' As in the invoice method, the first row whose task throws ends the loop, and later
            ' credit note rows are skipped.
            For Each r As DataRow In dt.Rows
                Dim lAcIntegrationProjectMID As String = r.Item("AcIntegrationProjectMID").ToString
                Dim lAcIntegrationTaskMID As String = r.Item("AcIntegrationTaskMID").ToString
                Dim lAcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim lImportPath As String = r.Item("FileImportDirectory").ToString
                Dim lServiceUrl As String = r.Item("ServiceUrl").ToString
                Dim lServiceUsername As String = r.Item("ServiceUsername").ToString
                Dim lServicePassword As String = r.Item("ServicePassword").ToString
                Dim lTaskMethod As String = r.Item("TaskMethod").ToString
                Dim lTaskType As String = r.Item("TaskType").ToString
                Dim lFileFormatFileName As String = r.Item("FileFormatFileName").ToString
                Dim lFileFormatType As String = r.Item("FileFormatType").ToString
                Dim lCSVDelimiter As String = r.Item("CSVDelimiter").ToString

                Dim myAcIntegrationTaskManager As SmartIntegrationTaskManager = Nothing

                Try
                    myAcIntegrationTaskManager = New SmartIntegrationTaskManager(Me.FAcDBConnection)
                    myAcIntegrationTaskManager.AcCompanyID = lAcCompanyID
                    myAcIntegrationTaskManager.AcIntegrationProjectMID = lAcIntegrationProjectMID
                    myAcIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    myAcIntegrationTaskManager.lblProgress = lblProgress
                    myAcIntegrationTaskManager.pbarMaster = pbarMaster
                    myAcIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' The same error log object is handed on, and the task's version of it is read
                    ' back after the call.
                    myAcIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    myAcIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    myAcIntegrationTaskManager.ImportPath = lImportPath

                    myAcIntegrationTaskManager.ServiceUrl = lServiceUrl
                    myAcIntegrationTaskManager.ServiceUsername = lServiceUsername
                    myAcIntegrationTaskManager.ServicePassword = lServicePassword
                    myAcIntegrationTaskManager.TaskMethod = lTaskMethod
                    myAcIntegrationTaskManager.TaskType = lTaskType
                    myAcIntegrationTaskManager.FileFormatFileName = lFileFormatFileName
                    myAcIntegrationTaskManager.FileFormatType = lFileFormatType
                    myAcIntegrationTaskManager.CSVDelimiter = lCSVDelimiter

                    ' Must be changed together with the enum member used in the lookup above, or
                    ' rows fetched for one task would be run by another task's method.
                    myAcIntegrationTaskManager.DoTask_MELMERIO_IMPORT_SUP_CN()

                    SyncErrorLog = myAcIntegrationTaskManager.SyncErrorLog
                    myAcIntegrationTaskManager = Nothing

                Catch ex As Exception
                    ' The prefix names credit notes, so a log line shows which of the three
                    ' imports failed.
                    Dim lErrorLog As String = "Failed to import from MELMERIO Supplier Credit Note Excel files"
                    Throw New Exception(lErrorLog & ": " & ex.Message, ex)
                End Try

            Next

            ret = True

        Catch ex As Exception
            ' The wrapped message, with its credit note prefix, is what lands in SyncErrorLog; the
            ' inner exception's stack is not written.
            SyncErrorLog.AppendLine(ex.Message)
            ret = False
        Finally
            ' Also runs when Open itself failed.
            acCon.Close()
        End Try

        ' False means at least one stage failed; the log holds the message, and earlier rows'
        ' imports have already run.
        Return ret

    End Function

    ''' <summary>
    ''' Same flow as the supplier invoice import, but for debit notes. Note that the task method
    ''' uses the short suffix DN.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_SUP_DEBIT_NOTE() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        Dim acCon As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            acCon.Open()

            Dim selectSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using aDA As New SqlClient.SqlDataAdapter(selectSQL, acCon)
                aDA.SelectCommand.CommandType = CommandType.StoredProcedure
                aDA.SelectCommand.CommandTimeout = 600
                ' Only this enum member differs from the other two lookups; the returned columns
                ' are read the same way.
                aDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_SUP_DEBIT_NOTE.ToString)
                aDA.Fill(dt)
            End Using

            ' An empty result skips the loop, and the method reports True although no debit note
            ' import ran.
            For Each r As DataRow In dt.Rows
                Dim lAcIntegrationProjectMID As String = r.Item("AcIntegrationProjectMID").ToString
                Dim lAcIntegrationTaskMID As String = r.Item("AcIntegrationTaskMID").ToString
                Dim lAcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim lImportPath As String = r.Item("FileImportDirectory").ToString
                Dim lServiceUrl As String = r.Item("ServiceUrl").ToString
                Dim lServiceUsername As String = r.Item("ServiceUsername").ToString
                Dim lServicePassword As String = r.Item("ServicePassword").ToString
                Dim lTaskMethod As String = r.Item("TaskMethod").ToString
                Dim lTaskType As String = r.Item("TaskType").ToString
                Dim lFileFormatFileName As String = r.Item("FileFormatFileName").ToString
                Dim lFileFormatType As String = r.Item("FileFormatType").ToString
                Dim lCSVDelimiter As String = r.Item("CSVDelimiter").ToString

                Dim myAcIntegrationTaskManager As SmartIntegrationTaskManager = Nothing

                Try
                    myAcIntegrationTaskManager = New SmartIntegrationTaskManager(Me.FAcDBConnection)
                    myAcIntegrationTaskManager.AcCompanyID = lAcCompanyID
                    myAcIntegrationTaskManager.AcIntegrationProjectMID = lAcIntegrationProjectMID
                    myAcIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    myAcIntegrationTaskManager.lblProgress = lblProgress
                    myAcIntegrationTaskManager.pbarMaster = pbarMaster
                    myAcIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' The shared log goes in here and is read back after the call, so messages
                    ' written by this row's task stay in the caller's log.
                    myAcIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    myAcIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    myAcIntegrationTaskManager.ImportPath = lImportPath

                    myAcIntegrationTaskManager.ServiceUrl = lServiceUrl
                    myAcIntegrationTaskManager.ServiceUsername = lServiceUsername
                    myAcIntegrationTaskManager.ServicePassword = lServicePassword
                    myAcIntegrationTaskManager.TaskMethod = lTaskMethod
                    myAcIntegrationTaskManager.TaskType = lTaskType
                    myAcIntegrationTaskManager.FileFormatFileName = lFileFormatFileName
                    myAcIntegrationTaskManager.FileFormatType = lFileFormatType
                    myAcIntegrationTaskManager.CSVDelimiter = lCSVDelimiter

                    ' Paired with the debit note enum member in the lookup above; the two must
                    ' name the same task.
                    myAcIntegrationTaskManager.DoTask_MELMERIO_IMPORT_SUP_DN()

                    SyncErrorLog = myAcIntegrationTaskManager.SyncErrorLog
                    myAcIntegrationTaskManager = Nothing

                Catch ex As Exception
                    ' The prefix names debit notes, keeping this failure distinct from the invoice
                    ' and credit note messages.
                    Dim lErrorLog As String = "Failed to import from MELMERIO Supplier Debit Note Excel files"
                    Throw New Exception(lErrorLog & ": " & ex.Message, ex)
                End Try

            Next

            ret = True

        Catch ex As Exception
            ' Only the message text is appended, as in the other two methods, so the caller gets
            ' False plus this log line.
            SyncErrorLog.AppendLine(ex.Message)
            ret = False
        Finally
            acCon.Close()
        End Try

        ' Returns True only when every fetched debit note row completed, including the case of no
        ' rows.
        Return ret

    End Function

End Class
