''' <summary>
''' Runs one sync task per DoTask method, each by the same steps: create a new task object, copy the
''' connection, progress bar, label, user, company and project onto it, call RunProcess with
''' MySyncTriggerMethod, then take the task's SyncErrorLog back. The connection from the constructor
''' is reused by every task, and the other properties must be set before a DoTask call because they
''' are copied at that moment. Each method returns False only when an exception escapes; a failure
''' the task records only in its own SyncStatus still returns True.
''' </summary>
Public Class ALROVIKTaskManager

    ''' <summary>
    ''' This value is passed to RunProcess, which takes ALROVIKTaskBase.SyncTriggerMethodEnum, by
    ''' its underlying value; in that enum Auto is 0 and Manual is 1.
    ''' </summary>
    Public Property MySyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum = SQLAccountingTaskBase.SyncTriggerMethodEnum.Auto
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' mmProcessLog is not among the values the DoTask methods copy onto a task.
    ''' </summary>
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit
    ''' <summary>
    ''' Serves as input and output: each DoTask hands it to the task and then replaces it with the
    ''' task's builder, and the Catch blocks append to it, so it must not be Nothing when a task
    ''' throws.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property SyncBy As String
    Public Property AcCompanyID As String
    Public Property AcALROVIKProjectMID As String

    Private FAcDBConnection As AcDBConnection
    ''' <summary>
    ''' The connection object is kept for the manager's lifetime and handed to every task object it
    ''' creates.
    ''' </summary>
    Public Sub New(paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub
    Public Function DoTask_UPLOAD_POS_SALES() As Boolean
        ' Starts False and only the last statement of the Try sets True, so an exception anywhere
        ' in setup or the run leaves False.
        Dim blnResult As Boolean = False

        Try
            Dim SQLAcctTask_Export_Stock As New ALROVIKTaskRun_Upload_POS_Sales
            With SQLAcctTask_Export_Stock
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                ' If this throws, the copy-back below is skipped and the message goes into the
                ' builder the caller set.
                .RunProcess(MySyncTriggerMethod)

                ' ALROVIKTaskBase.RunProcess swaps in a new StringBuilder, so reading the task's
                ' builder back is how its messages reach this manager.
                Me.SyncErrorLog = .SyncErrorLog
            End With

            ' Reached whenever RunProcess returns, including a run that ended with SyncStatus
            ' Failed, since that status is not read here.
            blnResult = True
        Catch ex As Exception
            blnResult = False

            ' If SyncErrorLog is Nothing this line throws, and that exception leaves the method.
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    Public Function DoTask_REQUEST_SALES_RECON() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' Same steps as DoTask_UPLOAD_POS_SALES with only the task class changed; a new object
            ' per call means nothing from an earlier run carries over except what the manager
            ' copies in.
            Dim SQLAcctTask_Export_Stock As New ALROVIKTaskRun_Request_Sales_Recon
            With SQLAcctTask_Export_Stock
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    Public Function DoTask_UPLOAD_POINT_REDEMPTION() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' Each DoTask method can be called alone; none here depends on another having run
            ' first.
            Dim SQLAcctTask_Export_Stock As New ALROVIKTaskRun_Upload_Point_Redemption
            With SQLAcctTask_Export_Stock
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    'IMPORT STOCKS
    Public Function DoTask_DOWNLOAD_STOCK() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' Unless the caller changed MySyncTriggerMethod, this run is passed Auto.
            Dim ALROVIKTask As New ALROVIKTaskRun_Download_Stock
            With ALROVIKTask
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    Public Function DoTask_SYNC_STOCK_MASTER() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' When several DoTask methods run in a row, SyncErrorLog afterwards holds the builder
            ' of the last task that returned normally, not a combined log of all of them.
            Dim ALROVIKTask As New ALROVIKTaskRun_Sync_Stock_Master
            With ALROVIKTask
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    Public Function DoTask_SYNC_STOCK_BALANCE() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' Any failure here, including one raised by RunProcess, is reported only through the
            ' return value and SyncErrorLog.
            Dim ALROVIKTask As New ALROVIKTaskRun_Sync_Stock_Balance
            With ALROVIKTask
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    Public Function DoTask_SYNC_STOCK_COST() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' Creating the task object is inside the Try too, so a constructor failure is caught
            ' and logged like a run failure.
            Dim ALROVIKTask As New ALROVIKTaskRun_Sync_Stock_Cost
            With ALROVIKTask
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    Public Function DoTask_SYNC_STOCK_MOVEMENT() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' The same settings are copied in the same order for every task, so a setting added to
            ' the tasks has to be added to each of these With blocks.
            Dim ALROVIKTask As New ALROVIKTaskRun_Sync_Stock_Movement
            With ALROVIKTask
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
    Public Function DoTask_SYNC_STOCK_PRICE() As Boolean
        Dim blnResult As Boolean = False

        Try
            ' The connection is the constructor's FAcDBConnection, not a public property, so a
            ' different database needs a new manager.
            Dim ALROVIKTask As New ALROVIKTaskRun_Sync_Stock_Price
            With ALROVIKTask
                .pbarMaster = Me.pbarMaster
                .lblProgress = Me.lblProgress
                .SyncErrorLog = Me.SyncErrorLog
                .SyncBy = Me.SyncBy
                .AcCompanyID = Me.AcCompanyID
                .AcALROVIKProjectMID = Me.AcALROVIKProjectMID
                .myDBConnection = FAcDBConnection
                .RunProcess(MySyncTriggerMethod)

                Me.SyncErrorLog = .SyncErrorLog
            End With


            blnResult = True
        Catch ex As Exception
            blnResult = False

            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return blnResult
    End Function
End Class
