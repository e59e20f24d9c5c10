' Runs one import or upload job on demand. Each public DoTask_ function creates a new object of
' one task class and copies the manager's UI controls, error log, identifying strings, path,
' service settings and database connection onto it. It then runs the task synchronously with the
' manager's trigger method. Callers supply the connection through the constructor and set the
' properties before calling a DoTask_ function, because the values are read only at call time. The
' error log StringBuilder passes from the manager to the task and back after a normal return, and
' caught exception messages are appended to it. Each function returns True when RunProcess returns
' without throwing and False otherwise.
Imports DevExpress.XtraEditors
Imports System.Text

''' <summary>
''' Holds one set of settings that every DoTask_ function reuses. A caller configures the manager
''' once and can then run several jobs in turn. Nothing here resets or clears the properties between
''' calls, so a value set for one job is still in place for the next unless the caller changes it.
''' </summary>
Public Class CARSAPTaskManager
    ''' <summary>
    ''' Passed unchanged to every RunProcess call. It defaults to Auto, so a caller starting a job
    ''' by hand must set it before the DoTask_ call if the task is to see a different trigger value.
    ''' </summary>
    Public Property MySyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum = SQLAccountingTaskBase.SyncTriggerMethodEnum.Auto

    'For UI Form Reference
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    Public Property mmProcessLog As MemoEdit
    ''' <summary>
    ''' Collects error text across calls. It must hold a builder before any DoTask_ function can
    ''' fail, because the Catch blocks append to it directly. After each normal return it is
    ''' replaced by whatever builder the task holds.
    ''' </summary>
    Public Property SyncErrorLog As Text.StringBuilder

    'Custom Parameter
    Public Property SyncBy As String
    Public Property AcCompanyID As String
    Public Property AcCARSAPProjectMID As String
    ''' <summary>
    ''' Every task receives this path, including the upload tasks and the tasks that also get
    ''' service settings.
    ''' </summary>
    Public Property ImportPath As String
    ''' <summary>
    ''' The address and credentials are plain strings copied onto most tasks. The two promotion
    ''' functions are the only ones that do not pass these three values to their task.
    ''' </summary>
    Public Property ServiceUrl As String
    Public Property ServiceUsername As String
    Public Property ServicePassword As String

    ''' <summary>
    ''' Assigned only in the constructor and handed to every task as myDBConnection, so all tasks
    ''' created by one manager share the same connection object. The manager itself never opens,
    ''' closes or replaces it.
    ''' </summary>
    Protected FAcDBConnection As AcDBConnection

    ''' <summary>
    ''' The only constructor, so every manager is built with a connection reference. The argument is
    ''' stored as given, without any check.
    ''' </summary>
    Public Sub New(paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub

    ''' <summary>
    ''' Runs the full article import. A new CARSAPTaskRun_Import_Article is created on every call,
    ''' so no state from an earlier run carries over except what lives in the shared log, controls
    ''' and connection.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE() As Boolean
        ' Assigning to the function name sets its return value. Starting at False means the result
        ' stays False unless execution reaches the line after the log is read back.
        DoTask_CARING_IMPORT_ARTICLE = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article

            ' The task gets the same control instances the caller placed on the manager, so any
            ' progress it reports during RunProcess is shown on those controls.
            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            ' The manager's builder goes in before the run, so anything the task logs is added
            ' after the text already collected by earlier calls.
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            ' Every setting is assigned before RunProcess, since the task has no other way to
            ' receive values once the run has started.
            myTask.myDBConnection = FAcDBConnection
            ' Blocks until the task finishes. Nothing is read from this call, so the only failure
            ' signal this method sees is an exception.
            myTask.RunProcess(MySyncTriggerMethod)
            ' Takes back the task's log reference. If the task swapped in a new builder, the
            ' manager now points at that one, and later DoTask_ calls and reads of this property
            ' see it. A caller still holding the old builder would not see those later appends.
            SyncErrorLog = myTask.SyncErrorLog()

            ' Reached only when RunProcess returned normally. Errors the task logged without
            ' throwing still give True, so callers also need to inspect SyncErrorLog.
            DoTask_CARING_IMPORT_ARTICLE = True

        Catch ex As Exception
            ' Any exception from creating the task, setting its members or running it lands here.
            ' For example, if the log already holds one line and RunProcess throws with message
            ' "timeout", the function returns False and the log then holds two lines, the second
            ' being "timeout".
            DoTask_CARING_IMPORT_ARTICLE = False
            ' Appends to the builder the manager had before the call, because the read-back after
            ' RunProcess was skipped. Only the message text is kept, not the stack trace or any
            ' inner exception.
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Delta form of the article import, built and run in the same order as the full import. A
    ''' delta run and a full run share nothing except the settings, log, controls and connection
    ''' held by this manager.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_DELTA() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_DELTA = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Delta

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.myDBConnection = FAcDBConnection
            ' Receives the same trigger value as every other function. Changing
            ' MySyncTriggerMethod between calls is the only way to run the same job under a
            ' different trigger.
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_DELTA = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_DELTA = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Promotion import. Unlike most functions here, it sets ImportPath but not ServiceUrl,
    ''' ServiceUsername or ServicePassword on its task, so the service settings configured on the
    ''' manager never reach this task.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_PROMOTION() As Boolean
        DoTask_CARING_IMPORT_PROMOTION = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Promotion

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            ' The connection follows ImportPath directly, since this function copies no service
            ' settings.
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_PROMOTION = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_PROMOTION = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Delta counterpart of the promotion import. It passes the same reduced set of settings, again
    ''' with no service address or credentials.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_PROMOTION_DELTA() As Boolean
        DoTask_CARING_IMPORT_PROMOTION_DELTA = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Promotion_Delta

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            ' As in every function, the log is read back only after a normal return. On failure
            ' the manager keeps the builder it had before the call.
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_PROMOTION_DELTA = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_PROMOTION_DELTA = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Article quantity job for the _PROD task class. The _DEV, _QAS and _PROD quantity functions
    ''' differ only in the class they create. Whichever one is called, the URL and credentials sent
    ''' are the ones currently set on the manager.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_PROD() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            ' The quantity functions copy the service settings before ImportPath, the reverse of
            ' the article import. Both orders finish before the run starts.
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_PROD = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Delta variant of the _PROD quantity job. A failure inside it is caught and turned into
    ''' False, so the caller can still go on to call other DoTask_ functions afterwards.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_PROD() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_Delta_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_PROD = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Quantity job for the _DEV task class. Calling this and then the _PROD function on the same
    ''' manager sends both tasks identical URL and credentials unless the caller changes the
    ''' properties in between.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DEV() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DEV = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_DEV

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            ' Runs with the trigger value set on the manager. The _DEV suffix changes only which
            ' class is created, not how it is called.
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DEV = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DEV = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Delta quantity job for the _DEV class. Like the others, it returns True even if the task
    ''' recorded problems in SyncErrorLog without throwing.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_DEV() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_DEV = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_Delta_DEV

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_DEV = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_DEV = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Quantity job for the _QAS class. Example of the shared log: starting from an empty builder,
    ''' if this call fails with message A and the delta _QAS call after it fails with B, the builder
    ''' ends with A and B on separate lines.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_QAS() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_QAS = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Delta variant of the _QAS quantity job. Its task object goes out of scope when the function
    ''' returns, and only the log reference read back from it outlives the call.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_QAS() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_Delta_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_QAS = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_DELTA_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' ECOMM quantity job for the _QAS class. It takes exactly the same settings as the non-ECOMM
    ''' quantity functions, so the two are told apart only by the class created.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_QAS() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_ECOMM_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_QAS = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Delta form of the ECOMM _QAS quantity job. Nothing here prevents a second DoTask_ call on
    ''' the same manager while this one is still running. If that happens, both tasks use the same
    ''' controls, log and connection.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_QAS() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_ECOMM_Delta_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_QAS = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Full ECOMM quantity job for the _PROD class. If any assignment on the new task throws,
    ''' RunProcess is never reached, and the function returns False with that exception's message in
    ''' the log.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_PROD() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_ECOMM_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_PROD = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Delta form of the ECOMM _PROD quantity job. It uses the same copy, run and read-back
    ''' sequence and returns the same True or False result.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_PROD() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_Quantity_ECOMM_Delta_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_PROD = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sales upload for the _QAS class. The upload tasks receive ImportPath and the service
    ''' settings exactly as the import tasks do. This manager makes no distinction between the two
    ''' kinds of job.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_POS_SALES_QAS() As Boolean
        DoTask_CARING_UPLOAD_POS_SALES_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_POS_Sales_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_POS_SALES_QAS = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_POS_SALES_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sales upload for the _PROD class. It is the same call sequence as the _QAS upload, so which
    ''' target is used depends only on the function the caller picks.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_POS_SALES_PROD() As Boolean
        DoTask_CARING_UPLOAD_POS_SALES_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_POS_Sales_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_POS_SALES_PROD = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_POS_SALES_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Cash and bank-in upload for the _QAS class. Its result reports only whether RunProcess
    ''' threw, not whether any records were uploaded.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_QAS() As Boolean
        DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_POS_Cash_Bank_In_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_QAS = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Cash and bank-in upload for the _PROD class. It builds a new task each time, so repeated
    ''' calls do not share any state held inside the task.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_PROD() As Boolean
        DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_POS_Cash_Bank_In_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_PROD = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_POS_CASH_BANK_IN_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Generic e-store sales upload for the _QAS class. Its _PROD counterpart appears further down,
    ''' after the channel-specific upload functions.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_QAS() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_QAS = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Channel-specific e-store sales upload for the _QAS class. Each channel has its own pair of
    ''' task classes, and the manager passes them all identical settings.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_QAS() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_Magento_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_QAS = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' _PROD partner of the preceding channel upload. Only the class name differs between the two
    ''' functions.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_PROD() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_Magento_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_PROD = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Another channel-specific e-store sales upload for the _QAS class. The manager's single
    ''' ServiceUrl serves every channel, so running several channels with different endpoints means
    ''' resetting the property between calls.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_QAS() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_Shopee_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_QAS = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' _PROD partner of the preceding channel upload. Its error text lands in the same builder as
    ''' every other job run through this manager.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_PROD() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_Shopee_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_PROD = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_SHOPEE_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Channel-specific e-store sales upload for the _QAS class. It follows the same pattern of
    ''' creating the task, copying the settings, running it and reading the log back.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_Lazada_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' _PROD partner of the preceding channel upload. A False result here does not undo anything
    ''' the task did before throwing, because no rollback is attempted in this class.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_PROD() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_Lazada_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_PROD = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Channel-specific e-store sales upload for the _QAS class. Its task receives the same
    ''' progress controls, so running it overwrites whatever progress an earlier job left on them.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_QAS() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_TikTok_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_QAS = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' _PROD partner of the preceding channel upload. The trigger method passed is the manager's
    ''' current value, Auto unless the caller changed it.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_PROD() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_TikTok_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_PROD = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_TIKTOK_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Generic e-store sales upload for the _PROD class, paired with the _QAS function that comes
    ''' before the channel-specific ones.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_ESTORE_SALES_PROD() As Boolean
        DoTask_CARING_UPLOAD_ESTORE_SALES_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_ESTORE_Sales_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_ESTORE_SALES_PROD = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_ESTORE_SALES_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Site master import. It passes ImportPath before the service settings, in the same order as
    ''' the article import. Like every function here, it has no _DEV, _QAS or _PROD choice of its
    ''' own.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_SITE_MASTER() As Boolean
        DoTask_CARING_IMPORT_SITE_MASTER = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Site_Master

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_SITE_MASTER = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_SITE_MASTER = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Brand master import. It is structurally identical to the site master import and differs only
    ''' in the task class created.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_BRAND_MASTER() As Boolean
        DoTask_CARING_IMPORT_BRAND_MASTER = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Brand_Master

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_BRAND_MASTER = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_BRAND_MASTER = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Category master import. As with the other master imports, its success value covers only the
    ''' absence of an exception.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_CATEGORY_MASTER() As Boolean
        DoTask_CARING_IMPORT_CATEGORY_MASTER = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Category_Master

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_CATEGORY_MASTER = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_CATEGORY_MASTER = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Article MAP import for the _DEV class. The six MAP functions form three full and delta
    ''' pairs, and each one creates a distinct class.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_MAP_DEV() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_MAP_DEV = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_MAP_DEV

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_MAP_DEV = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_MAP_DEV = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Delta MAP import for the _DEV class. Calling the full _DEV import first and then this one
    ''' simply runs two separate tasks in that order. Neither function runs the other.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_DEV() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_DEV = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_MAP_Delta_DEV

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_DEV = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_DEV = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Full MAP import for the _QAS class. It receives the same settings as the _DEV version, so
    ''' any difference in behaviour between the two comes from the task class.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_MAP_QAS() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_MAP_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_MAP_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_MAP_QAS = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_MAP_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Delta MAP import for the _QAS class. A caller that needs the combined outcome of a full and
    ''' a delta run has to check both return values and the shared log.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_QAS() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_QAS = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_MAP_Delta_QAS

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_QAS = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_QAS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Full MAP import for the _PROD class. Its exception handling is the same as the others: the
    ''' message is appended and False is returned, and nothing is rethrown.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_MAP_PROD() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_MAP_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_MAP_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_MAP_PROD = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_MAP_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Delta MAP import for the _PROD class. It receives the same shared connection as every other
    ''' task this manager creates.
    ''' </summary>
    Public Function DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_PROD() As Boolean
        DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_PROD = False

        Try
            Dim myTask As New CARSAPTaskRun_Import_Article_MAP_Delta_PROD

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.ImportPath = ImportPath
            myTask.myDBConnection = FAcDBConnection
            myTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_PROD = True

        Catch ex As Exception
            DoTask_CARING_IMPORT_ARTICLE_MAP_DELTA_PROD = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Coupon upload. The task class name carries an extra SAP_ that the function name lacks, so a
    ''' search by the function's name alone will not find the class.
    ''' </summary>
    Public Function DoTask_CARING_UPLOAD_CHANGED_COUPON_TO_CRM() As Boolean
        DoTask_CARING_UPLOAD_CHANGED_COUPON_TO_CRM = False

        Try
            Dim myTask As New CARSAPTaskRun_Upload_SAP_CHANGED_COUPON_TO_CRM

            myTask.pbarMaster = pbarMaster
            myTask.lblProgress = lblProgress
            myTask.mmProcessLog = mmProcessLog
            myTask.SyncErrorLog = SyncErrorLog
            myTask.SyncBy = SyncBy
            myTask.AcCompanyID = AcCompanyID
            myTask.AcCARSAPProjectMID = AcCARSAPProjectMID
            myTask.ImportPath = ImportPath
            myTask.ServiceUrl = ServiceUrl
            myTask.ServiceUsername = ServiceUsername
            myTask.ServicePassword = ServicePassword
            myTask.myDBConnection = FAcDBConnection
            ' Adding a new job means repeating this shape: create the task, copy every setting it
            ' needs, run it, then read back SyncErrorLog so the manager follows any builder the
            ' task replaced.
            myTask.RunProcess(MySyncTriggerMethod)
            ' Without this read-back, a builder that the task swapped in would hold its messages
            ' out of the caller's sight.
            SyncErrorLog = myTask.SyncErrorLog()

            DoTask_CARING_UPLOAD_CHANGED_COUPON_TO_CRM = True

        Catch ex As Exception
            DoTask_CARING_UPLOAD_CHANGED_COUPON_TO_CRM = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function
End Class
