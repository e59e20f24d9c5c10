' Runs data-integration jobs for several client systems by handing one set of settings to a
' job-specific runner and starting it. The caller passes a database connection to the constructor,
' sets the public properties, then calls one DoTask method per job. Each call creates a new
' runner, copies the settings, UI controls, error log and connection onto it, calls RunProcess
' with MySyncTriggerMethod, and takes back the runner's log. The later methods do this through
' DoRunTask. An exception becomes a False result plus a SyncErrorLog line, and no DoTask method
' calls another DoTask method, so job order is up to the caller.
Imports GalsaRoLibrary

''' <summary>
''' An instance keeps its settings between calls, so several jobs can run in turn on one object. A
''' property changed between two calls affects only the jobs started afterwards, because each runner
''' gets the values as they stand when its DoTask method runs. The StringBuilder, the controls and
''' the connection are reference types, so the runner and this object point at the same instances
''' rather than separate copies.
''' </summary>
Public Class SmartIntegrationTaskManager

#Region "Public Properties"

    ''' <summary>
    ''' This value is only forwarded: each DoTask method passes it to RunProcess unchanged, so the
    ''' runner decides what Auto or any other member means. A new manager starts with Auto until the
    ''' caller sets something else.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum = SmartIntegrationTaskBase.SyncTriggerMethodEnum.Auto
    ''' <summary>
    ''' pbarMaster, lblProgress and mmProcessLog are handed to each runner as the same control
    ''' instances set here, so anything the runner shows on them appears on the caller's form. This
    ''' class never reads or updates them itself. If they are left unset, Nothing is passed on
    ''' unchanged.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl

    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' This must hold a StringBuilder before the first DoTask call. Each method hands it to the
    ''' runner and, when an exception occurs, appends the message to it directly; if it is Nothing,
    ''' that append itself throws and the exception leaves the DoTask method. After a run that
    ''' completes, this property takes whatever the runner's SyncErrorLog then refers to, so read
    ''' the log through this property after each call instead of keeping an earlier reference.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder

    ''' <summary>
    ''' SyncBy, AcCompanyID and AcIntegrationProjectMID reach every runner exactly as set here. This
    ''' class neither checks them nor supplies defaults, so a property that was never assigned
    ''' arrives at the runner as Nothing.
    ''' </summary>
    Public Property SyncBy As String

    Public Property AcCompanyID As String

    Public Property AcIntegrationProjectMID As String

    ''' <summary>
    ''' ImportPath and the three service settings below are copied to every job, the exports
    ''' included, whether or not that job uses them. Which of them a runner actually reads is
    ''' decided inside the runner.
    ''' </summary>
    Public Property ImportPath As String

    Public Property ServiceUrl As String

    Public Property ServiceUsername As String

    Public Property ServicePassword As String

    ''' <summary>
    ''' TaskMethod, TaskType, FileFormatFileName, FileFormatType and CSVDelimiter reach only the CA,
    ''' VALTERIA and DALLETOR jobs. The five LANRONEX methods never copy them, so changing these has no
    ''' effect on those jobs.
    ''' </summary>
    Public Property TaskMethod As String

    Public Property TaskType As String

    Public Property FileFormatFileName As String

    Public Property FileFormatType As String

    Public Property CSVDelimiter As String

#End Region

#Region "Protected variable"

    ''' <summary>
    ''' This is assigned only by the constructor in this class and never replaced afterwards, so
    ''' every runner created through one manager receives the same connection object as
    ''' myDBConnection. Nothing here opens, closes or disposes it; that is left to whoever created
    ''' it. Because it is Protected, a derived class can also reach it.
    ''' </summary>
    Protected FAcDBConnection As AcDBConnection

#End Region

#Region "Public Constructor"

    ''' <summary>
    ''' Stores the connection reference as given, with no check; if Nothing is passed, each runner
    ''' later receives Nothing as myDBConnection.
    ''' </summary>
    Public Sub New(ByVal paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub

#End Region


#Region "Run task"
    ''' <summary>
    ''' Creates a new runner on each call, so no state held by a runner carries into the next call;
    ''' only the log, the controls and the connection are shared across runs. The result is True
    ''' when every step up to and including RunProcess finishes without an exception, and False
    ''' otherwise.
    ''' </summary>
    Public Function DoTask_LANRONEX_IMPORT_STOCK() As Boolean
        ' Assigning to the function name sets the return value without leaving the function, so
        ' the result stays False until the line after RunProcess sets it to True.
        DoTask_LANRONEX_IMPORT_STOCK = False
        Try
            ' The runner is created inside the Try, so an exception thrown by its constructor is
            ' also turned into a False result with a log line.
            Dim mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK As New SmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.lblProgress = lblProgress
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.mmProcessLog = mmProcessLog
            ' The runner gets this same StringBuilder, so lines it appends before failing are
            ' still there when the Catch adds the exception message. For example, a runner that
            ' logs one skipped row and then throws leaves two lines in SyncErrorLog, the
            ' skipped-row note first and the exception message second, and this method returns
            ' False.
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.SyncBy = SyncBy
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.ImportPath = ImportPath
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.ServicePassword = ServicePassword
            ' All settings and the connection must be on the runner before the next line; anything
            ' assigned after RunProcess returns cannot affect the run that has just taken place.
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.myDBConnection = FAcDBConnection
            ' MySyncTriggerMethod is an enum value, so the runner receives its own copy; changing
            ' the manager's property later does not alter what this run was given.
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.RunProcess(MySyncTriggerMethod)
            ' Takes back the runner's log reference. If the runner kept the StringBuilder it was
            ' handed, this is the same object and nothing changes; if it put another one in place,
            ' the manager now points at that one. This line is skipped when RunProcess throws, so
            ' in that case the manager keeps the StringBuilder it passed in.
            SyncErrorLog = mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK.SyncErrorLog
            DoTask_LANRONEX_IMPORT_STOCK = True
        Catch ex As Exception
            ' Reached from any failing step in the Try, including the property copies. The
            ' exception is not rethrown, so the caller sees only the False result and the log
            ' line.
            DoTask_LANRONEX_IMPORT_STOCK = False
            ' Only the message text is recorded, with no exception type or stack trace. Calling
            ' ToString on Message returns the same text.
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Same steps as DoTask_LANRONEX_IMPORT_STOCK but with its own runner class. How the two jobs
    ''' differ is decided by the runners, not here, and neither one receives the file-format
    ''' settings.
    ''' </summary>
    Public Function DoTask_LANRONEX_IMPORT_STOCK_FULL() As Boolean
        DoTask_LANRONEX_IMPORT_STOCK_FULL = False
        Try
            ' Here the runner is declared with its concrete class, so the assignments below are
            ' resolved against that class; DoRunTask, by contrast, sees only
            ' SmartIntegrationTaskBase.
            Dim mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL As New SmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.lblProgress = lblProgress
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.SyncBy = SyncBy
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.ImportPath = ImportPath
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.myDBConnection = FAcDBConnection
            ' Nothing stops a caller from running both this job and DoTask_LANRONEX_IMPORT_STOCK
            ' on one manager. They get separate runners but the same ImportPath, connection and
            ' log.
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL.SyncErrorLog
            DoTask_LANRONEX_IMPORT_STOCK_FULL = True
        Catch ex As Exception
            DoTask_LANRONEX_IMPORT_STOCK_FULL = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function
    ''' <summary>
    ''' A LANRONEX job, so TaskMethod, TaskType and the file-format settings are not copied. The
    ''' runner keeps its own values for anything it needs there.
    ''' </summary>
    Public Function DoTask_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE() As Boolean
        DoTask_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE = False
        Try
            ' The log handed over here may already contain lines from jobs run earlier on this
            ' manager, because this class never clears SyncErrorLog. If per-job output is wanted,
            ' the caller has to clear or read the log between calls.
            Dim mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE As New SmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.lblProgress = lblProgress
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.SyncBy = SyncBy
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.ImportPath = ImportPath
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.SyncErrorLog
            DoTask_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE = True
        Catch ex As Exception
            DoTask_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function
    ''' <summary>
    ''' The export uses the same settings as the LANRONEX imports. ImportPath is still copied under
    ''' that name even though this job exports.
    ''' </summary>
    Public Function DoTask_LANRONEX_EXPORT_POS_CASH_SALES() As Boolean
        DoTask_LANRONEX_EXPORT_POS_CASH_SALES = False
        Try
            Dim mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES As New SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.lblProgress = lblProgress
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.SyncBy = SyncBy
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.ImportPath = ImportPath
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.myDBConnection = FAcDBConnection
            ' A True result means only that RunProcess returned without throwing. Whether any
            ' records were exported, and how many, is not reported back through this method, only
            ' through whatever the runner records in the log or shows on the controls.
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES.SyncErrorLog
            DoTask_LANRONEX_EXPORT_POS_CASH_SALES = True
        Catch ex As Exception
            DoTask_LANRONEX_EXPORT_POS_CASH_SALES = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' This is a separate call from DoTask_LANRONEX_EXPORT_POS_CASH_SALES, and this class never
    ''' chains the two. Running the export first and the confirm afterwards, and skipping the
    ''' confirm when the export returns False, is left to the caller.
    ''' </summary>
    Public Function DoTask_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM() As Boolean
        DoTask_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM = False
        Try
            Dim mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM As New SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.lblProgress = lblProgress
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.SyncBy = SyncBy
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.ImportPath = ImportPath
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.myDBConnection = FAcDBConnection
            ' The result reflects only whether an exception escaped. So a caller that skips the
            ' confirm after a False export skips it only when the export threw; an export that
            ' handled its own errors and returned normally still yields True.
            mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM.SyncErrorLog
            DoTask_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM = True
        Catch ex As Exception
            DoTask_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    Public Function DoTask_CA_IMPORT_CUS_INVOICE() As Boolean
        DoTask_CA_IMPORT_CUS_INVOICE = False
        Try
            ' The CA, VALTERIA and DALLETOR methods assign sixteen settings plus the connection.
            ' That is five more than the LANRONEX methods, which assign eleven settings plus the
            ' connection.
            Dim mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE As New SmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.lblProgress = lblProgress
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.SyncBy = SyncBy
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.ImportPath = ImportPath
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.ServicePassword = ServicePassword
            ' These five assignments are what the LANRONEX methods lack. When a setting is added,
            ' keep it in step across every CA, VALTERIA and DALLETOR method, because each method copies
            ' its settings by hand.
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.TaskType = TaskType
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.myDBConnection = FAcDBConnection
            ' This method does not check the format settings it has just copied, for example
            ' whether FileFormatFileName names an existing file; any such check belongs to the
            ' runner.
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE.SyncErrorLog
            DoTask_CA_IMPORT_CUS_INVOICE = True
        Catch ex As Exception
            DoTask_CA_IMPORT_CUS_INVOICE = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function
    Public Function DoTask_CA_IMPORT_CUS_REFUND_NOTE() As Boolean
        DoTask_CA_IMPORT_CUS_REFUND_NOTE = False
        Try
            ' The manager holds one value per setting, so this refund-note job gets the same
            ' ImportPath and FileFormatFileName as DoTask_CA_IMPORT_CUS_INVOICE unless the caller
            ' changes them between the two calls.
            Dim mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE As New SmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.lblProgress = lblProgress
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.SyncBy = SyncBy
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.ImportPath = ImportPath
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.TaskType = TaskType
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE.SyncErrorLog
            DoTask_CA_IMPORT_CUS_REFUND_NOTE = True
        Catch ex As Exception
            DoTask_CA_IMPORT_CUS_REFUND_NOTE = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
    End Function

    Public Function DoTask_VALTERIA_IMPORT_CUS_INVOICE() As Boolean
        DoTask_VALTERIA_IMPORT_CUS_INVOICE = False
        Try
            ' The VALTERIA credit-note and debit-note methods further down go through DoRunTask,
            ' which copies the same settings in the same order as this method, so all three
            ' VALTERIA jobs receive identical inputs.
            Dim mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE As New SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.lblProgress = lblProgress
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.SyncBy = SyncBy
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.ImportPath = ImportPath
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.TaskType = TaskType
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE.SyncErrorLog
            DoTask_VALTERIA_IMPORT_CUS_INVOICE = True
        Catch ex As Exception
            DoTask_VALTERIA_IMPORT_CUS_INVOICE = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' The DALLETOR methods below each copy the full set of settings, including CSVDelimiter. An empty
    ''' or unset delimiter is passed on as it is, and how the runner treats it is decided there.
    ''' </summary>
    Public Function DoTask_DALLETOR_IMPORT_LOCATION() As Boolean
        DoTask_DALLETOR_IMPORT_LOCATION = False
        Try
            Dim mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION As New SmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.lblProgress = lblProgress
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.SyncBy = SyncBy
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.ImportPath = ImportPath
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.TaskType = TaskType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.myDBConnection = FAcDBConnection
            ' If RunProcess throws here, the runner and the settings copied onto it are dropped.
            ' Nothing on the manager changes except the message appended to SyncErrorLog.
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION.SyncErrorLog
            DoTask_DALLETOR_IMPORT_LOCATION = True
        Catch ex As Exception
            DoTask_DALLETOR_IMPORT_LOCATION = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Same steps as the other DALLETOR imports. A failure here does not stop the caller from running
    ''' the next job; the return value is the only signal besides the log.
    ''' </summary>
    Public Function DoTask_DALLETOR_IMPORT_CUSTOMER() As Boolean
        DoTask_DALLETOR_IMPORT_CUSTOMER = False
        Try
            Dim mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER As New SmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.lblProgress = lblProgress
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.SyncBy = SyncBy
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.ImportPath = ImportPath
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.TaskType = TaskType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER.SyncErrorLog
            DoTask_DALLETOR_IMPORT_CUSTOMER = True
        Catch ex As Exception
            DoTask_DALLETOR_IMPORT_CUSTOMER = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Same steps as DoTask_DALLETOR_IMPORT_CUSTOMER, with its own runner class and the same shared
    ''' connection.
    ''' </summary>
    Public Function DoTask_DALLETOR_IMPORT_SUPPLIER() As Boolean
        DoTask_DALLETOR_IMPORT_SUPPLIER = False
        Try
            ' No AcIntegrationTaskMID is set on this runner, so it runs with whatever value its
            ' class gives it. Four methods below reuse this same class and override that field, so
            ' a change to this runner's behaviour affects five jobs in total.
            Dim mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER As New SmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.lblProgress = lblProgress
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.SyncBy = SyncBy
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.ImportPath = ImportPath
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.TaskType = TaskType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER.SyncErrorLog
            DoTask_DALLETOR_IMPORT_SUPPLIER = True
        Catch ex As Exception
            DoTask_DALLETOR_IMPORT_SUPPLIER = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Copies the full set of settings, unlike DoTask_LANRONEX_IMPORT_STOCK, which leaves out the
    ''' file-format options even though it also imports stock.
    ''' </summary>
    Public Function DoTask_DALLETOR_IMPORT_STOCK() As Boolean
        DoTask_DALLETOR_IMPORT_STOCK = False
        Try
            Dim mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK As New SmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.lblProgress = lblProgress
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.SyncBy = SyncBy
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.ImportPath = ImportPath
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.TaskType = TaskType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK.SyncErrorLog
            DoTask_DALLETOR_IMPORT_STOCK = True
        Catch ex As Exception
            DoTask_DALLETOR_IMPORT_STOCK = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function
    ''' <summary>
    ''' A separate job from DoTask_DALLETOR_IMPORT_STOCK. This class imposes no order between the two, so
    ''' any dependency between them has to be handled by the caller.
    ''' </summary>
    Public Function DoTask_DALLETOR_IMPORT_STOCK_HIERARCHY() As Boolean
        DoTask_DALLETOR_IMPORT_STOCK_HIERARCHY = False
        Try
            Dim mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY As New SmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.lblProgress = lblProgress
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.SyncBy = SyncBy
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.ImportPath = ImportPath
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.TaskType = TaskType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY.SyncErrorLog
            DoTask_DALLETOR_IMPORT_STOCK_HIERARCHY = True
        Catch ex As Exception
            DoTask_DALLETOR_IMPORT_STOCK_HIERARCHY = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Receives the same ImportPath and file-format settings as every other DALLETOR job. If different
    ''' jobs need different files, the caller must change these properties between calls.
    ''' </summary>
    Public Function DoTask_DALLETOR_IMPORT_CASH_SALES_IVENDPOS() As Boolean
        DoTask_DALLETOR_IMPORT_CASH_SALES_IVENDPOS = False
        Try
            Dim mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS As New SmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.lblProgress = lblProgress
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.SyncBy = SyncBy
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.ImportPath = ImportPath
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.TaskType = TaskType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS.SyncErrorLog
            DoTask_DALLETOR_IMPORT_CASH_SALES_IVENDPOS = True
        Catch ex As Exception
            DoTask_DALLETOR_IMPORT_CASH_SALES_IVENDPOS = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Same steps as DoTask_DALLETOR_IMPORT_CASH_SALES_IVENDPOS, with a different runner class. Both
    ''' share the one SyncErrorLog, so their messages end up interleaved in call order.
    ''' </summary>
    Public Function DoTask_DALLETOR_IMPORT_CASH_SALES_SHOPIFY() As Boolean
        DoTask_DALLETOR_IMPORT_CASH_SALES_SHOPIFY = False
        Try
            Dim mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY As New SmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.pbarMaster = pbarMaster
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.lblProgress = lblProgress
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.mmProcessLog = mmProcessLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.SyncErrorLog = SyncErrorLog
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.SyncBy = SyncBy
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.AcCompanyID = AcCompanyID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.AcIntegrationProjectMID = AcIntegrationProjectMID
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.ImportPath = ImportPath
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.ServiceUrl = ServiceUrl
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.ServiceUsername = ServiceUsername
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.ServicePassword = ServicePassword
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.TaskMethod = TaskMethod
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.TaskType = TaskType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.FileFormatFileName = FileFormatFileName
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.FileFormatType = FileFormatType
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.CSVDelimiter = CSVDelimiter
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.myDBConnection = FAcDBConnection
            mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = mySmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY.SyncErrorLog
            DoTask_DALLETOR_IMPORT_CASH_SALES_SHOPIFY = True
        Catch ex As Exception
            DoTask_DALLETOR_IMPORT_CASH_SALES_SHOPIFY = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' The steps every DoTask method takes, for the client imports below: build the runner, copy
    ''' this object's settings (file-format options included) onto it, call RunProcess with
    ''' MySyncTriggerMethod, then take back the runner's error log. True means RunProcess returned
    ''' without throwing; False means the exception's message was appended to SyncErrorLog.
    ''' </summary>
    Private Function DoRunTask(ByVal paramCreateTaskRun As Func(Of SmartIntegrationTaskBase)) As Boolean
        Try
            ' The factory runs inside the Try, so an exception from a runner's constructor or from
            ' a With initializer is caught too. If a factory returned Nothing, the next assignment
            ' would throw a NullReferenceException, which is caught, logged and returned as False.
            ' Any class handed in must be assignable to SmartIntegrationTaskBase, and every
            ' property used below, as well as RunProcess, must exist on that base type.
            Dim myTaskRun As SmartIntegrationTaskBase = paramCreateTaskRun()
            myTaskRun.pbarMaster = pbarMaster
            myTaskRun.lblProgress = lblProgress
            myTaskRun.mmProcessLog = mmProcessLog
            myTaskRun.SyncErrorLog = SyncErrorLog
            myTaskRun.SyncBy = SyncBy
            myTaskRun.AcCompanyID = AcCompanyID
            myTaskRun.AcIntegrationProjectMID = AcIntegrationProjectMID
            myTaskRun.ImportPath = ImportPath
            myTaskRun.ServiceUrl = ServiceUrl
            myTaskRun.ServiceUsername = ServiceUsername
            myTaskRun.ServicePassword = ServicePassword
            myTaskRun.TaskMethod = TaskMethod
            myTaskRun.TaskType = TaskType
            myTaskRun.FileFormatFileName = FileFormatFileName
            myTaskRun.FileFormatType = FileFormatType
            myTaskRun.CSVDelimiter = CSVDelimiter
            myTaskRun.myDBConnection = FAcDBConnection
            myTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = myTaskRun.SyncErrorLog
            ' Returns through Return instead of the function name, with the same meaning as in the
            ' inline methods: True once RunProcess and the log read-back finish without an
            ' exception.
            Return True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message.ToString)
            Return False
        End Try
    End Function

    Public Function DoTask_VALTERIA_IMPORT_CUS_CN() As Boolean
        ' Each one-line method passes a lambda, not a runner, so a new runner is built every time
        ' the method is called. The method name shortens the document type: CN here maps to the
        ' CREDIT_NOTE runner class.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_VALTERIA_IMPORT_CUS_DN() As Boolean
        ' DN maps to the DEBIT_NOTE runner class, and the same shortening holds for the CN and DN
        ' methods of every client below.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_DORVITIA_IMPORT_STOCK() As Boolean
        ' Because this stock import goes through DoRunTask, it receives the five format settings,
        ' unlike the LANRONEX stock imports.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DORVITIA_IMPORT_STOCK)
    End Function

    Public Function DoTask_DORVITIA_IMPORT_CUS_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DORVITIA_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_DORVITIA_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DORVITIA_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_DORVITIA_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DORVITIA_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_MELDARIA_IMPORT_CUS_INVOICE() As Boolean
        ' Each of the six MELDARIA methods runs one runner class, for customer or supplier
        ' invoices, credit notes or debit notes. None calls another, so importing all six document
        ' kinds takes six calls, each adding to the same SyncErrorLog.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELDARIA_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_MELDARIA_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELDARIA_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_MELDARIA_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELDARIA_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_MELDARIA_IMPORT_SUP_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELDARIA_IMPORT_SUP_INVOICE)
    End Function

    Public Function DoTask_MELDARIA_IMPORT_SUP_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELDARIA_IMPORT_SUP_CREDIT_NOTE)
    End Function

    Public Function DoTask_MELDARIA_IMPORT_SUP_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELDARIA_IMPORT_SUP_DEBIT_NOTE)
    End Function

    Public Function DoTask_BRAVATEC_IMPORT_CUS_INVOICE() As Boolean
        ' BRAVATEC and BRAVETOR are separate prefixes with separate runner classes. The names
        ' differ by one letter, so check which one a task belongs to before changing either.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVATEC_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_BRAVATEC_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVATEC_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_BRAVATEC_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVATEC_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_BRAVATEC_IMPORT_SUP_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVATEC_IMPORT_SUP_INVOICE)
    End Function

    Public Function DoTask_BRAVATEC_IMPORT_SUP_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVATEC_IMPORT_SUP_CREDIT_NOTE)
    End Function

    Public Function DoTask_BRAVATEC_IMPORT_SUP_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVATEC_IMPORT_SUP_DEBIT_NOTE)
    End Function

    Public Function DoTask_FENNEVEX_IMPORT_CUS_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_FENNEVEX_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_FENNEVEX_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_FENNEVEX_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_FENNEVEX_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_FENNEVEX_IMPORT_CUS_DEBIT_NOTE)
    End Function

    ''' <summary>
    ''' No runner of its own: the customer file has the e-invoice customer layout that the BRAVETOR
    ''' and RENDATIX customer imports read, logged under this client's task.
    ''' </summary>
    Public Function DoTask_SYLANOR_IMPORT_CUSTOMER() As Boolean
        ' The With initializer runs inside the factory, before DoRunTask copies any settings.
        ' DoRunTask never assigns AcIntegrationTaskMID, so the value set here is still in place
        ' when RunProcess starts.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUSTOMER With {.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_CUSTOMER})
    End Function

    ''' <summary>
    ''' No runner of its own: the supplier file is read by the DALLETOR supplier import, logged
    ''' under this client's task.
    ''' </summary>
    Public Function DoTask_SYLANOR_IMPORT_SUPPLIER() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER With {.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_SUPPLIER})
    End Function

    Public Function DoTask_SYLANOR_IMPORT_CUS_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_SYLANOR_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_SYLANOR_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_SYLANOR_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_SYLANOR_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_SYLANOR_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_SYLANOR_IMPORT_SUP_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_INVOICE)
    End Function

    Public Function DoTask_SYLANOR_IMPORT_SUP_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_CREDIT_NOTE)
    End Function

    Public Function DoTask_SYLANOR_IMPORT_SUP_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_DEBIT_NOTE)
    End Function

    Public Function DoTask_BRAVETOR_IMPORT_CUSTOMER() As Boolean
        ' This runner class also serves DoTask_SYLANOR_IMPORT_CUSTOMER and
        ' DoTask_MELMERIO_IMPORT_CUSTOMER, each with its own task value, while here it keeps its
        ' own. A change to the class therefore reaches all three customer imports.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUSTOMER)
    End Function

    ''' <summary>
    ''' No runner of its own: the supplier file is read by the DALLETOR supplier import, logged
    ''' under this client's task.
    ''' </summary>
    Public Function DoTask_BRAVETOR_IMPORT_SUPPLIER() As Boolean
        ' The four supplier methods that reuse the DALLETOR runner differ only in the
        ' IntegrationTaskEnum member they set.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER With {.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_SUPPLIER})
    End Function

    Public Function DoTask_BRAVETOR_IMPORT_CUS_INVOICE() As Boolean
        ' BRAVETOR's invoice and note jobs each have their own runner class; of its jobs, only the
        ' supplier import borrows another client's runner.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_BRAVETOR_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_BRAVETOR_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_BRAVETOR_IMPORT_SUP_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_SUP_INVOICE)
    End Function

    Public Function DoTask_BRAVETOR_IMPORT_SUP_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_SUP_CREDIT_NOTE)
    End Function

    Public Function DoTask_BRAVETOR_IMPORT_SUP_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_SUP_DEBIT_NOTE)
    End Function

    Public Function DoTask_RENDATIX_IMPORT_CUSTOMER() As Boolean
        ' RENDATIX has its own customer runner class, unlike SYLANOR and MELMERIO, whose customer
        ' imports borrow the BRAVETOR one.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_CUSTOMER)
    End Function

    ''' <summary>
    ''' No runner of its own: the supplier file is read by the DALLETOR supplier import, logged
    ''' under this client's task.
    ''' </summary>
    Public Function DoTask_RENDATIX_IMPORT_SUPPLIER() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER With {.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_SUPPLIER})
    End Function

    Public Function DoTask_RENDATIX_IMPORT_CUS_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_RENDATIX_IMPORT_CUS_CASHSALES() As Boolean
        ' The method says CUS_CASHSALES but the runner class is RENDATIX_IMPORT_CASH_SALES, so
        ' search for the runner's name, not the method's, when tracing this job. The MELMERIO,
        ' Bridador and WELVIZO cash-sales methods follow the same pattern.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_CASH_SALES)
    End Function

    Public Function DoTask_RENDATIX_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_RENDATIX_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_RENDATIX_IMPORT_SUP_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_INVOICE)
    End Function

    Public Function DoTask_RENDATIX_IMPORT_SUP_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_CREDIT_NOTE)
    End Function

    Public Function DoTask_RENDATIX_IMPORT_SUP_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_DEBIT_NOTE)
    End Function

    ''' <summary>
    ''' No runner of its own: the customer file has the e-invoice customer layout that the BRAVETOR
    ''' and RENDATIX customer imports read, logged under this client's task.
    ''' </summary>
    Public Function DoTask_MELMERIO_IMPORT_CUSTOMER() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUSTOMER With {.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_CUSTOMER})
    End Function

    ''' <summary>
    ''' No runner of its own: the supplier file is read by the DALLETOR supplier import, logged
    ''' under this client's task.
    ''' </summary>
    Public Function DoTask_MELMERIO_IMPORT_SUPPLIER() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER With {.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_SUPPLIER})
    End Function

    Public Function DoTask_MELMERIO_IMPORT_CUS_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELMERIO_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_MELMERIO_IMPORT_CUS_CASH_SALES() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELMERIO_IMPORT_CASH_SALES)
    End Function

    Public Function DoTask_MELMERIO_IMPORT_CUS_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELMERIO_IMPORT_CUS_CREDIT_NOTE)
    End Function

    Public Function DoTask_MELMERIO_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELMERIO_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_MELMERIO_IMPORT_SUP_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELMERIO_IMPORT_SUP_INVOICE)
    End Function

    Public Function DoTask_MELMERIO_IMPORT_SUP_CN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELMERIO_IMPORT_SUP_CREDIT_NOTE)
    End Function

    Public Function DoTask_MELMERIO_IMPORT_SUP_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_MELMERIO_IMPORT_SUP_DEBIT_NOTE)
    End Function

    Public Function DoTask_EVVALOR_IMPORT_CUS_DN() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_EVVALOR_IMPORT_CUS_DEBIT_NOTE)
    End Function

    Public Function DoTask_Bridador_IMPORT_CUS_CASHSALES() As Boolean
        ' Bridador is written in mixed case in both the method name and the runner name. Visual
        ' Basic identifiers ignore case, so the same class is found whatever casing is typed.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_Bridador_IMPORT_CASH_SALES)
    End Function

    Public Function DoTask_WELVIZO_IMPORT_CUS_INVOICE() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_WELVIZO_IMPORT_CUS_INVOICE)
    End Function

    Public Function DoTask_WELVIZO_IMPORT_CUS_CASHSALES() As Boolean
        Return DoRunTask(Function() New SmartIntegrationTaskRun_WELVIZO_IMPORT_CASH_SALES)
    End Function

    Public Function DoTask_WELVIZO_IMPORT_CUS_CREDIT_NOTE() As Boolean
        ' This method spells CREDIT_NOTE out in full, while the other clients' credit-note methods
        ' use CN; the runner class name follows the same pattern either way.
        Return DoRunTask(Function() New SmartIntegrationTaskRun_WELVIZO_IMPORT_CUS_CREDIT_NOTE)
    End Function


#End Region


End Class
