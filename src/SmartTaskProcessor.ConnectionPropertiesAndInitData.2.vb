' Holds the connection identity properties, a timer that runs due queued tasks, and two
' initializers that load the master dataset and check version compatibility. DoInitData handles
' one connection ID; DoInitDataForAllConnection handles every active connection. For each
' connection row, both initializers read dsMaster from the embedded XML dataset file and call
' DoBuildTaskQueue. If the connection has an active task whose type starts with "Sync", they also
' add a row to the version-compatibility table when its versions fall outside the accepted range.
' The timer reads rows in dsTaskQueue's task queue table that are still marked IsProcessed='N' and
' hands each one whose time has come to DoTask.
Imports System.Data.SqlClient
Imports SmartAccLibrary
Imports FlexCel.Report

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' Setting this only replaces the stored field and reloads nothing; DoInitData overwrites the
    ''' field with its own argument.
    ''' </summary>
    Public Property AcDBConnectionID() As String
        Get
            AcDBConnectionID = FAcDBConnectionID
        End Get
        Set(ByVal Value As String)
            FAcDBConnectionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Like AcDBConnectionID, this is a plain stored value that DoInitData also overwrites.
    ''' </summary>
    Public Property DBConnectionString() As String
        Get
            DBConnectionString = FDBConnectionString
        End Get
        Set(ByVal Value As String)
            FDBConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the due tasks on each tick.
    ''' </summary>
    Private Sub tmrTaskExecutor_Tick(sender As Object, e As EventArgs) Handles tmrTaskExecutor.Tick
        '-- Check Log
        DoClearProcessLogByTotalLinesCount()

        Try
            '-- Disable timer to avoid chain execution
            tmrTaskExecutor.Enabled = False

            If bsTaskQueue.Count > 0 Then
                ' Select returns an array of the pending rows, ordered by TaskTime ascending, so
                ' earlier tasks run first. If DoTask changes row state, the loop is not disturbed.
                Dim FilteredRows() As DataRow = dsTaskQueue.Tables(FTableTaskQueue).Select("IsProcessed='N'", "TaskTime")

                For Each drTaskQueue In FilteredRows
                    Dim jobTime As Date
                    Dim jobAcTaskID As String

                    jobTime = Convert.ToDateTime(drTaskQueue("TaskTime"))
                    jobAcTaskID = drTaskQueue("AcTaskID").ToString

                    ' Rows whose TaskTime is still in the future are skipped and picked up by a
                    ' later tick once the clock passes them.
                    If Now >= jobTime Then
                        '-- Process any pending Windows events, such as progress bar display, so forth.
                        Application.DoEvents()

                        DoTask(jobAcTaskID)
                    End If
                Next
            End If
        Finally
            '-- Enable timer again after execution
            tmrTaskExecutor.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Initializes for a single connection: it stores both arguments, loads dsMaster, builds the
    ''' task queue and records any version incompatibility for that connection.
    ''' </summary>
    Public Sub DoInitData(paramAcDBConnectionID As String, paramDBConnectionString As String)
        FAcDBConnectionID = paramAcDBConnectionID
        FDBConnectionString = paramDBConnectionString

        Try
            ' IgnoreSchema reads the data into the tables dsMaster already defines. If reading
            ' fails, the error is only shown and the method goes on with whatever dsMaster already
            ' holds.
            dsMaster.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile, XmlReadMode.IgnoreSchema)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Read Properties", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Matches on the connection ID alone, so the IsActive flag is not checked here, unlike in
        ' DoInitDataForAllConnection.
        For Each dr In dsMaster.Tables(FTableDBConnection).Select($"AcDBConnectionID = '{FAcDBConnectionID}'")
            DoBuildTaskQueue(dr)

            ' CurrentRows with this filter limits the view to this connection's tasks that are
            ' flagged active.
            Dim dvTask = New DataView(dsMaster.Tables(FTableTask), $"AcDBConnectionID='{dr("AcDBConnectionID").ToString}' AND IsActiveTask = 'Y'", "", DataViewRowState.CurrentRows)

            Dim blnHasSyncAction As Boolean = False
            For Each drvTask As DataRowView In dvTask
                Dim jobAcTaskID As String
                Dim jobTaskType As String
                Dim jobScheduleDesc As String

                jobAcTaskID = drvTask("AcTaskID").ToString
                jobTaskType = drvTask("TaskType").ToString
                jobScheduleDesc = drvTask("TaskDescription").ToString

                ' One Sync task is enough to require the version check, so the scan stops at the
                ' first match.
                If jobTaskType.StartsWith("Sync") Then
                    blnHasSyncAction = True
                    Exit For
                End If
            Next

            If blnHasSyncAction = True Then
                Dim MasterLatestDBVersion As String = String.Empty
                Dim MasterCompatibleVersion As String = String.Empty
                Dim SubsidiaryLatestDBVersion As String = String.Empty
                Dim SubsidiaryCompatibleVersion As String = String.Empty

                ' The four version strings for this connection come from InitCompatibleVersion.
                ' All four start empty.
                InitCompatibleVersion(dr, MasterLatestDBVersion, MasterCompatibleVersion, SubsidiaryLatestDBVersion, SubsidiaryCompatibleVersion)

                Dim blnIsVersionCompatible As Boolean = True
                Dim message As String = String.Empty

                ' These are string comparisons done character by character. For example, "2025.1
                ' Build 0000" is greater than "2024.4 Build 0004" because '5' beats '4' at the
                ' fourth character, so that version would be flagged. The value "2024.4 Build
                ' 0004" itself passes.
                If MasterCompatibleVersion > "2024.4 Build 0004" Then
                    blnIsVersionCompatible = False
                    message = $"DynaMod Process Manager version is not compatible with Subsidiary Company DynaMod. Please upgrade DynaMod Process Manager program to {MasterCompatibleVersion} or above."
                End If

                ' The latest DB version must not sort below "2021.1 Build 0000". Each failing
                ' check overwrites message, so the message of the last failing check is the one
                ' kept.
                If MasterLatestDBVersion < "2021.1 Build 0000" Then
                    blnIsVersionCompatible = False
                    message = $"Subsidiary Company DynaMod version is not compatible with DynaMod Process Manager Program. Please upgrade DynaMod to {"2021.1 Build 0000"} or above."
                End If

                If SubsidiaryCompatibleVersion > "2024.4 Build 0004" Then
                    blnIsVersionCompatible = False
                    message = $"DynaMod Process Manager version is not compatible with Parent Company DynaMod. Please upgrade DynaMod Process Manager program to {SubsidiaryCompatibleVersion} or above."
                End If

                If SubsidiaryLatestDBVersion < "2021.1 Build 0000" Then
                    blnIsVersionCompatible = False
                    message = $"Parent Company DynaMod version is not compatible with DynaMod Process Manager Program. Please upgrade DynaMod to {"2021.1 Build 0000"} or above."
                End If

                ' Only incompatible connections get a row. A compatible connection leaves no row
                ' at all, not a "Y" row.
                If blnIsVersionCompatible = False Then
                    Dim drTaskVersionCompatible As DataRow = dsTaskQueue.Tables(FTableTaskVersionCompatible).NewRow

                    drTaskVersionCompatible("AcDBConnectionID") = dr("AcDBConnectionID").ToString
                    drTaskVersionCompatible("IsVersionCompatible") = "N"
                    drTaskVersionCompatible("Message") = message
                    dsTaskQueue.Tables(FTableTaskVersionCompatible).Rows.Add(drTaskVersionCompatible)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same flow as DoInitData, but it covers every connection flagged IsActive='Y'. It does not
    ''' store a connection ID or connection string.
    ''' </summary>
    Public Sub DoInitDataForAllConnection()
        Try
            dsMaster.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile, XmlReadMode.IgnoreSchema)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Read Properties", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Emptying the compatibility table first means it reflects only this run. Without this,
        ' rows from earlier runs would remain alongside the new ones.
        dsTaskQueue.Tables(FTableTaskVersionCompatible).Clear()
        ' Each active connection gets its task queue built, whether or not it has Sync tasks.
        For Each dr In dsMaster.Tables(FTableDBConnection).Select("IsActive='Y'")
            DoBuildTaskQueue(dr)

            Dim dvTask = New DataView(dsMaster.Tables(FTableTask), $"AcDBConnectionID='{dr("AcDBConnectionID").ToString}' AND IsActiveTask = 'Y'", "", DataViewRowState.CurrentRows)

            Dim blnHasSyncAction As Boolean = False
            For Each drvTask As DataRowView In dvTask
                Dim jobAcTaskID As String
                Dim jobTaskType As String
                Dim jobScheduleDesc As String

                jobAcTaskID = drvTask("AcTaskID").ToString
                jobTaskType = drvTask("TaskType").ToString
                jobScheduleDesc = drvTask("TaskDescription").ToString

                If jobTaskType.StartsWith("Sync") Then
                    blnHasSyncAction = True
                    Exit For
                End If
            Next

            If blnHasSyncAction = True Then
                Dim MasterLatestDBVersion As String = String.Empty
                Dim MasterCompatibleVersion As String = String.Empty
                Dim SubsidiaryLatestDBVersion As String = String.Empty
                Dim SubsidiaryCompatibleVersion As String = String.Empty

                ' The version strings are fetched per connection row, so one connection's values
                ' never carry over to the next.
                InitCompatibleVersion(dr, MasterLatestDBVersion, MasterCompatibleVersion, SubsidiaryLatestDBVersion, SubsidiaryCompatibleVersion)

                Dim blnIsVersionCompatible As Boolean = True
                Dim message As String = String.Empty

                ' These are the same four checks as in DoInitData. If several fail, the parent
                ' company message from the last check is the one recorded.
                If MasterCompatibleVersion > "2024.4 Build 0004" Then
                    blnIsVersionCompatible = False
                    message = $"DynaMod Process Manager version is not compatible with Subsidiary Company DynaMod. Please upgrade DynaMod Process Manager program to {MasterCompatibleVersion} or above."
                End If

                If MasterLatestDBVersion < "2021.1 Build 0000" Then
                    blnIsVersionCompatible = False
                    message = $"Subsidiary Company DynaMod version is not compatible with DynaMod Process Manager Program. Please upgrade DynaMod to {"2021.1 Build 0000"} or above."
                End If

                If SubsidiaryCompatibleVersion > "2024.4 Build 0004" Then
                    blnIsVersionCompatible = False
                    message = $"DynaMod Process Manager version is not compatible with Parent Company DynaMod. Please upgrade DynaMod Process Manager program to {SubsidiaryCompatibleVersion} or above."
                End If

                If SubsidiaryLatestDBVersion < "2021.1 Build 0000" Then
                    blnIsVersionCompatible = False
                    message = $"Parent Company DynaMod version is not compatible with DynaMod Process Manager Program. Please upgrade DynaMod to {"2021.1 Build 0000"} or above."
                End If

                ' The row is keyed by AcDBConnectionID, so code reading this table can tell which
                ' connection failed and why.
                If blnIsVersionCompatible = False Then
                    Dim drTaskVersionCompatible As DataRow = dsTaskQueue.Tables(FTableTaskVersionCompatible).NewRow

                    drTaskVersionCompatible("AcDBConnectionID") = dr("AcDBConnectionID").ToString
                    drTaskVersionCompatible("IsVersionCompatible") = "N"
                    drTaskVersionCompatible("Message") = message
                    dsTaskQueue.Tables(FTableTaskVersionCompatible).Rows.Add(drTaskVersionCompatible)
                End If
            End If
        Next
    End Sub

End Class
