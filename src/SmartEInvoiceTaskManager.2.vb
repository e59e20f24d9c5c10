' Runs one e-invoice job per call by building a new task object of a specific
' SmartEInvoiceTaskRun_ type, handing it this manager's progress controls, log,
' company/project/store identifiers, API credentials and database connection, then calling
' RunProcess with the configured trigger method. Every DoTask_ function follows the same order:
' create the task, copy the settings, attach the connection, run, then read the task's
' SyncErrorLog back into this manager. The manager keeps no per-run state apart from these
' properties, so callers set them once and can then call several DoTask_ functions in a row
' against the same log and controls. Each function returns True when RunProcess finishes without
' throwing and False when an exception escapes, whose message is appended to SyncErrorLog.
Imports DevExpress.XtraEditors
Public Class SmartEInvoiceTaskManager
    ''' <summary>
    ''' Passed unchanged to every RunProcess call; it stays Auto unless the caller assigns another
    ''' SyncTriggerMethodEnum value before calling a DoTask_ function.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartEInvoiceTaskBase.SyncTriggerMethodEnum = SmartEInvoiceTaskBase.SyncTriggerMethodEnum.Auto
    ''' <summary>
    ''' The control reference itself is handed to each task, so any progress the task reports
    ''' appears on the caller's form.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    Public Property mmProcessLog As MemoEdit
    ''' <summary>
    ''' Must be assigned before any DoTask_ call, because each Catch block calls AppendLine on it;
    ''' if it is Nothing when a task throws, that AppendLine raises a NullReferenceException, which
    ''' leaves the method instead of returning False.
    ''' </summary>
    Public Property SyncErrorLog As Text.StringBuilder
    Public Property SyncBy As String
    Public Property AcCompanyID As String
    Public Property AcEInvoiceProjectMID As String
    Public Property AcEInvoiceStoreID As String
    ''' <summary>
    ''' Starts as a new, empty credentials object, so it is never Nothing unless a caller replaces
    ''' it; the same instance is shared with every task created afterwards.
    ''' </summary>
    Public Property MySmartEInvoice_API_Credentials As SmartEInvoice_API_Credentials = New SmartEInvoice_API_Credentials()

    ''' <summary>
    ''' Set only by the constructor and given to each task through myDBConnection, so all tasks run
    ''' by one manager use the same connection.
    ''' </summary>
    Protected FAcDBConnection As AcDBConnection

    ''' <summary>
    ''' The connection is stored as given with no check for Nothing.
    ''' </summary>
    Public Sub New(paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub

    ''' <summary>
    ''' Runs the document submission task; a True result only means no exception escaped RunProcess,
    ''' not that any document was accepted.
    ''' </summary>
    Function DoTask_EINVOICE_DOCUMENTS_SUBMIT() As Boolean
        Dim result As Boolean = False
        Try
            ' A new task per call means nothing from an earlier run, such as its counters or
            ' state, carries into this one.
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_SUBMIT = New SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_SUBMIT

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            ' Handing over the manager's StringBuilder lets the task append to the same log the
            ' caller already holds.
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            ' The connection is assigned after the other settings but must be in place before
            ' RunProcess, since it is the task's only database handle.
            MyTask.myDBConnection = FAcDBConnection

            ' The only step that does the actual work; every assignment above must happen first or
            ' the task runs with default or empty values.
            MyTask.RunProcess(MySyncTriggerMethod)

            ' Picks up the task's log in case it replaced its StringBuilder with a new one; when
            ' the task kept the instance it was given, this assignment changes nothing. It is
            ' skipped when RunProcess throws.
            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            ' Because the read-back above was skipped, the message goes into the log the manager
            ' held before the run, after any lines the task had already written to that same
            ' instance.
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the submission-status retrieval task with the same setup as the submit task; only the
    ''' task type differs.
    ''' </summary>
    Function DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_GET_SUBMISSION = New SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_GET_SUBMISSION

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            ' With the default Auto trigger, this call behaves as an automatic run unless
            ' MySyncTriggerMethod was changed beforehand.
            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the company TIN validation task; the shared AcCompanyID given to the task chooses which
    ''' company's data it works with.
    ''' </summary>
    Function DoTask_EINVOICE_TIN_VALIDATION_COMPANY() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_COMPANY = New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_COMPANY

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the location TIN validation task, also receiving AcEInvoiceStoreID so the task has the
    ''' store identifier along with the company and project.
    ''' </summary>
    Function DoTask_EINVOICE_TIN_VALIDATION_LOCATION() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_LOCATION = New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_LOCATION

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            ' An exception thrown here jumps straight to the Catch, so the read-back and the True
            ' result below are both skipped.
            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the supplier TIN validation task with the same setup and failure handling as the other
    ''' validation tasks.
    ''' </summary>
    Function DoTask_EINVOICE_TIN_VALIDATION_SUPPLIER() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_SUPPLIER = New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_SUPPLIER

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the customer TIN validation task; as in the others, an error only shows up as a False
    ''' result plus one appended message line.
    ''' </summary>
    Function DoTask_EINVOICE_TIN_VALIDATION_CUSTOMER() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_CUSTOMER = New SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_CUSTOMER

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the customer invoice email task; it receives the same API credentials object as the
    ''' other tasks, so changes made to that object affect later runs.
    ''' </summary>
    Function DoTask_EINVOICE_EMAIL_CUSTOMER_INVOICE() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE = New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            ' Any SyncBy value set by the caller is passed to the task just before this call; an
            ' unset SyncBy is handed over as Nothing.
            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the credit note email task, set up exactly like the invoice email task.
    ''' </summary>
    Function DoTask_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE = New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the debit note email task; calling several DoTask_ functions in a row keeps adding to
    ''' one shared SyncErrorLog.
    ''' </summary>
    Function DoTask_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE = New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the refund note email task with the same progress controls, so it shows its progress on
    ''' the same bar and label as earlier runs.
    ''' </summary>
    Function DoTask_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE = New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the adjustment email task; the result follows the same rule as the other functions,
    ''' True unless an exception escapes.
    ''' </summary>
    Function DoTask_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT = New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Runs the customer receipt email task, using the same connection passed to the constructor.
    ''' </summary>
    Function DoTask_EINVOICE_EMAIL_CUSTOMER_RECEIPT() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_RECEIPT = New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_RECEIPT

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            ' Runs the receipt task with the trigger method that was current when this function
            ' was called.
            MyTask.RunProcess(MySyncTriggerMethod)

            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Runs the cash sales email task, the last of the functions that all use the same create,
    ''' copy, run and read-back pattern.
    ''' </summary>
    Function DoTask_EINVOICE_EMAIL_CASH_SALES() As Boolean
        Dim result As Boolean = False
        Try
            Dim MyTask As SmartEInvoiceTaskRun_EINVOICE_EMAIL_CASH_SALES = New SmartEInvoiceTaskRun_EINVOICE_EMAIL_CASH_SALES

            MyTask.pbarMaster = pbarMaster
            MyTask.lblProgress = lblProgress
            MyTask.mmProcessLog = mmProcessLog
            MyTask.SyncErrorLog = SyncErrorLog
            MyTask.SyncBy = SyncBy
            MyTask.AcCompanyID = AcCompanyID
            MyTask.AcEInvoiceProjectMID = AcEInvoiceProjectMID
            MyTask.AcEInvoiceStoreID = AcEInvoiceStoreID
            MyTask.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

            MyTask.myDBConnection = FAcDBConnection

            MyTask.RunProcess(MySyncTriggerMethod)

            ' The log the task finished with becomes the manager's log, so the caller reads all
            ' output from this property after the call.
            SyncErrorLog = MyTask.SyncErrorLog

            result = True
        Catch ex As Exception
            result = False
            ' Only the exception message is kept, without its type or stack trace, so the log
            ' gives limited detail when a task fails.
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return result
    End Function

End Class
