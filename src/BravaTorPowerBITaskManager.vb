' Runs Power BI finance sync tasks, one per DoTask call. Each DoTask method creates its own
' task-run object and copies this manager's progress controls, log, identifiers, credentials and
' database connection into it. It then calls RunProcess with the configured trigger method. The
' manager's properties are shared state that the caller must set before any DoTask call, and they
' are reused unchanged by every later call. Each method returns True only when RunProcess returns
' without throwing; otherwise it appends the exception message to SyncErrorLog and returns False.
Imports System.Text
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Model
Imports SmartAccLibrary
Imports System.Web

Public Class MyWavePowerBITaskManager

    ''' <summary>
    ''' Passed unchanged to every RunProcess call; unless the caller sets it before a DoTask method,
    ''' tasks run with the Auto value.
    ''' </summary>
    Public Property MySyncTriggerMethod As MyWavePowerBITaskBase.SyncTriggerMethodEnum = MyWavePowerBITaskBase.SyncTriggerMethodEnum.Auto
    ''' <summary>
    ''' The progress bar, label and memo are handed to every task run, so all tasks report into the
    ''' same controls one after another.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    Public Property mmProcessLog As MemoEdit
    ''' <summary>
    ''' Must be assigned before any DoTask call, because each catch block calls AppendLine on it; if
    ''' it is Nothing, a failing task raises NullReferenceException out of the DoTask method instead
    ''' of returning False.
    ''' </summary>
    Public Property SyncErrorLog As Text.StringBuilder
    Public Property SyncBy As String
    Public Property AcCompanyID As String
    Public Property AcMyWavePowerBIProjectMID As String
    Public Property AcMyWavePowerBIStoreID As String
    ''' <summary>
    ''' Created by the auto-property initializer, so it holds a value even if the caller never
    ''' assigns one; the same reference is given to each task run.
    ''' </summary>
    Public Property MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
    ''' <summary>
    ''' Set once by the constructor and copied into each task run's myDBConnection; Protected so
    ''' derived classes can reach it.
    ''' </summary>
    Protected FAcDBConnection As AcDBConnection

    Public Sub New(ByVal paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub

    ''' <summary>
    ''' Builds and runs the account-department task; the other DoTask methods repeat this exact
    ''' sequence and differ only in the task-run type they create.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT() As Boolean
        Dim vReturn As Boolean = False

        Try
            ' A new task-run object is created on every call, so no task state carries over
            ' between calls except what the manager's properties hold.
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            ' The task has no other source for its connection, so this assignment must come before
            ' RunProcess.
            myTaskRunItem.myDBConnection = FAcDBConnection
            ' All assignments above must precede this call, since RunProcess is the only point
            ' where the task uses them.
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            ' Adopts whatever log object the task run ends up holding, so if the task replaced it,
            ' later DoTask calls start from the task's log. This line is skipped when RunProcess
            ' throws, and the manager then keeps its earlier log.
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            ' True only means RunProcess returned normally; errors the task logged without
            ' throwing still give True, so callers must inspect SyncErrorLog as well.
            vReturn = True

        Catch ex As Exception
            vReturn = False
            ' For example, if RunProcess throws "Timeout", then "Timeout" plus a line break is
            ' added to the manager's log and the method returns False.
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the fiscal-year task; only the created task-run type differs.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            ' Uses the same trigger method as every other task run, so one manager cannot mix
            ' trigger methods between tasks.
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            vReturn = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the fiscal-month task; a failure here does not stop the caller from
    ''' invoking the next DoTask method.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            ' Any log replacement made by this task is passed on to the next DoTask call through
            ' the manager's property.
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            vReturn = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the account-chart task; the result depends only on whether RunProcess
    ''' throws.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            vReturn = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the account-type task, sharing the manager's controls, identifiers and
    ''' connection.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            vReturn = False
            ' The catch writes to the manager's current log, which is still the one given to the
            ' task because the read-back on the preceding assignment line was skipped.
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the special-type task.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            vReturn = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the account-job task.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            vReturn = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the location task.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACLOCATION() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACLOCATION
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            vReturn = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
    ''' <summary>
    ''' Same sequence for the company task; as with the others, the caller decides the order in
    ''' which tasks run, since no DoTask method calls another.
    ''' </summary>
    Public Function DoTask_MYWAVE_POWERBI_FINANCE_ACCOMPANY() As Boolean
        Dim vReturn As Boolean = False

        Try
            Dim myTaskRunItem As New MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACCOMPANY
            myTaskRunItem.pbarMaster = pbarMaster
            myTaskRunItem.lblProgress = lblProgress
            myTaskRunItem.mmProcessLog = mmProcessLog
            myTaskRunItem.SyncErrorLog = SyncErrorLog
            myTaskRunItem.SyncBy = SyncBy
            myTaskRunItem.AcCompanyID = AcCompanyID
            myTaskRunItem.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
            myTaskRunItem.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
            myTaskRunItem.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
            myTaskRunItem.myDBConnection = FAcDBConnection
            myTaskRunItem.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTaskRunItem.SyncErrorLog
            vReturn = True

        Catch ex As Exception
            ' Returning False here lets a caller that chains tasks detect the failure, while the
            ' message itself is kept only in SyncErrorLog.
            vReturn = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return vReturn
    End Function
End Class
