' Runs the e-invoice jobs one at a time. Each DoTask method creates the task object for its job
' and copies this manager's shared settings onto it: UI controls, error log, sync user, company,
' project and store IDs, API credentials and database connection. It then calls RunProcess with
' the trigger method and takes the task's error log back. Callers must set the public properties
' before calling any DoTask method, since each task gets whatever values they hold at that moment.
' Every DoTask method returns False when an exception escapes and appends the message to
' SyncErrorLog.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Text
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors

Public Class SmartEInvoiceTaskManager
    ''' <summary>
    ''' Defaults to Auto unless the caller changes it, and is the only argument passed to each
    ''' task's RunProcess.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartEInvoiceTaskBase.SyncTriggerMethodEnum = SmartEInvoiceTaskBase.SyncTriggerMethodEnum.Auto
    ''' <summary>
    ''' The progress bar, label and memo below are passed by reference to every task the manager
    ''' runs, so all jobs share the same on-screen controls.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    Public Property mmProcessLog As MemoEdit
    ''' <summary>
    ''' The same StringBuilder instance goes into each task and is read back afterwards. It must be
    ''' assigned before any DoTask call, because every Catch block appends to it directly.
    ''' </summary>
    Public Property SyncErrorLog As StringBuilder
    Public Property SyncBy As String
    Public Property AcCompanyID As String
    Public Property AcEInvoiceProjectMID As String
    Public Property AcEInvoiceStoreID As String
    ''' <summary>
    ''' Created with New so a credentials object exists even if the caller never assigns one. That
    ''' single object is handed to every task this manager runs.
    ''' </summary>
    Public Property MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

    ''' <summary>
    ''' Set only by the constructor, and assigned to each task's myDBConnection just before
    ''' RunProcess.
    ''' </summary>
    Protected FAcDBConnection As AcDBConnection
    ''' <summary>
    ''' Passed only to the email tasks, whose property is named CustomScript. The consolidation,
    ''' submission and TIN validation tasks never receive it.
    ''' </summary>
    Public Property CustomScripts As String

    ''' <summary>
    ''' The connection is kept as given and is not opened or checked here. Every task run by this
    ''' instance uses it.
    ''' </summary>
    Public Sub New(ByVal paramAcDBConnection As AcDBConnection)
        Me.FAcDBConnection = paramAcDBConnection
    End Sub

    ''' <summary>
    ''' Builds the consolidation task and returns True only if the task's SyncStatus ends as
    ''' Success. A normal return from RunProcess with any other status yields False.
    ''' </summary>
    Public Function DoTask_EINVOICE_CONSOLIDATE_GENERATE() As Boolean
        Dim myVal As Boolean = False

        Try
            ' A new task object is made on every call, so no task state carries over between runs.
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_CONSOLIDATE_GENERATE
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            ' All inputs, the connection included, are assigned before RunProcess because the task
            ' reads them during the run.
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            ' Reassigning picks up a log the task may have replaced. If it kept the same instance,
            ' this is the same object and its new lines are already visible.
            Me.SyncErrorLog = myTask.SyncErrorLog
            ' For example, a run that ends with any SyncStatus other than Success returns False
            ' here even though no exception was thrown.
            myVal = If(myTask.SyncStatus = SmartEInvoiceTaskBase.SyncStatusEnum.Success, True, False)
        Catch ex As Exception
            ' Any exception from construction, property copying or RunProcess lands here. Only its
            ' message is logged, not the stack trace.
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the document submission task. Unlike the consolidation method, this one ignores
    ''' SyncStatus, so True means only that RunProcess returned without throwing.
    ''' </summary>
    Public Function DoTask_EINVOICE_DOCUMENTS_SUBMIT() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_SUBMIT
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            ' The log is taken back before myVal is set. Per-document problems the task records
            ' therefore reach the caller even when this method returns True.
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the task that retrieves submission results. It follows the same copy, run and read-back
    ''' sequence as submission, and its return value likewise reflects only whether an exception
    ''' escaped.
    ''' </summary>
    Public Function DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_GET_SUBMISSION
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            ' Retrieval errors reach the caller only through this log, since the return value
            ' stays True unless RunProcess throws.
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs TIN validation at company level. The caller must have set AcCompanyID and the
    ''' credentials beforehand, since they are copied as they stand, Nothing included.
    ''' </summary>
    Public Function DoTask_EINVOICE_TIN_VALIDATION_COMPANY() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_COMPANY
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the location TIN validation task with the same inputs as the company variant. Only the
    ''' task type differs.
    ''' </summary>
    Public Function DoTask_EINVOICE_TIN_VALIDATION_LOCATION() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_LOCATION
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the supplier TIN validation task. As with the other validation methods, a False return
    ''' means an exception escaped, not that a TIN failed validation.
    ''' </summary>
    Public Function DoTask_EINVOICE_TIN_VALIDATION_SUPPLIER() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_SUPPLIER
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function
    ''' <summary>
    ''' Runs the customer TIN validation task, which gets the same settings as the supplier variant.
    ''' </summary>
    Public Function DoTask_EINVOICE_TIN_VALIDATION_CUSTOMER() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_CUSTOMER
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            ' Reading the log back here keeps SyncErrorLog pointing at the task's final log for
            ' the next DoTask call on this manager.
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the customer invoice email task. This method and the five after it are the only ones
    ''' that also forward CustomScripts.
    ''' </summary>
    Public Function DoTask_EINVOICE_EMAIL_CUSTOMER_INVOICE() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            ' CustomScripts is passed as is, so a Nothing or empty value reaches the task
            ' unchanged.
            myTask.CustomScript = Me.CustomScripts
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function
    ''' <summary>
    ''' Runs the credit note email task, configured exactly like the invoice email method.
    ''' </summary>
    Public Function DoTask_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.CustomScript = Me.CustomScripts
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function
    ''' <summary>
    ''' Runs the debit note email task with the same settings, CustomScripts included.
    ''' </summary>
    Public Function DoTask_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.CustomScript = Me.CustomScripts
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function
    ''' <summary>
    ''' Runs the refund note email task. Returns True whenever RunProcess returns normally, whatever
    ''' the task's own status.
    ''' </summary>
    Public Function DoTask_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.CustomScript = Me.CustomScripts
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the adjustment email task, configured the same way as the other email methods.
    ''' </summary>
    Public Function DoTask_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.CustomScript = Me.CustomScripts
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the customer receipt email task, which also receives CustomScripts.
    ''' </summary>
    Public Function DoTask_EINVOICE_EMAIL_CUSTOMER_RECEIPT() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_RECEIPT
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.CustomScript = Me.CustomScripts
            myTask.myDBConnection = Me.FAcDBConnection
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return myVal

    End Function

    ''' <summary>
    ''' Runs the cash sales email task, the last of the email jobs that receive CustomScripts.
    ''' </summary>
    Public Function DoTask_EINVOICE_EMAIL_CASH_SALES() As Boolean
        Dim myVal As Boolean = False

        Try
            Dim myTask As New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CASH_SALES
            myTask.pbarMaster = Me.pbarMaster
            myTask.lblProgress = Me.lblProgress
            myTask.mmProcessLog = Me.mmProcessLog
            myTask.SyncErrorLog = Me.SyncErrorLog
            myTask.SyncBy = Me.SyncBy
            myTask.AcCompanyID = Me.AcCompanyID
            myTask.AcEInvoiceProjectMID = Me.AcEInvoiceProjectMID
            myTask.AcEInvoiceStoreID = Me.AcEInvoiceStoreID
            myTask.MySmartEInvoice_API_Credentials = Me.MySmartEInvoice_API_Credentials
            myTask.CustomScript = Me.CustomScripts
            myTask.myDBConnection = Me.FAcDBConnection
            ' The trigger method is read at call time, so changing MySyncTriggerMethod between
            ' calls affects only later runs.
            myTask.RunProcess(Me.MySyncTriggerMethod)
            Me.SyncErrorLog = myTask.SyncErrorLog
            myVal = True
        Catch ex As Exception
            myVal = False
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        ' False here means only that an exception escaped. Callers should also inspect
        ' SyncErrorLog, because the task may log failures while this still returns True.
        Return myVal

    End Function

End Class
