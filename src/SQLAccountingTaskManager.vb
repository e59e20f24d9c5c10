' Runs named sync jobs by building one task-run object per job and driving it with shared settings
' held here. A caller first sets the public properties: progress bar, label, error log, sync user,
' company and project IDs, accounting manager, COM server object and trigger method. The
' connection comes from the constructor. Each DoTask_ function copies all of these into a fresh
' task object, calls RunProcess with the COM server and trigger method, and then takes the task's
' SyncErrorLog back into its own property. Every DoTask_ function traps any exception and reports
' it only as a False result, so jobs can be run one after another with the error log carried from
' each to the next.
Imports System.Data.SqlClient
Imports GalsaRoLibrary

''' <summary>
''' One instance can serve any number of DoTask_ calls in sequence. Nothing here resets the public
''' properties between calls, so values set once apply to every later task until the caller changes
''' them.
''' </summary>
Public Class SQLAccountingTaskManager

    ''' <summary>
    ''' Set only by the constructor and never replaced, so every task-run object created by this
    ''' instance gets the same connection object as its myDBConnection.
    ''' </summary>
    Private FAcDBConnection As AcDBConnection

    ''' <summary>
    ''' The connection is stored as given, with no check. A Nothing argument would reach each task
    ''' unchanged, and the task decides what happens then.
    ''' </summary>
    Public Sub New(ByVal paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection


    End Sub

    ''' <summary>
    ''' Typed as Object, so it is used late-bound. The manager never calls into it and only forwards
    ''' it as the first argument of each RunProcess call.
    ''' </summary>
    Public Property MyComServer As Object

    ''' <summary>
    ''' Passed by reference into every task before it runs. The manager neither creates nor checks
    ''' one, so the caller must set it beforehand or each task receives Nothing.
    ''' </summary>
    Public Property MySQLAccountingManager As SQLAccountingManager

    '26 Jan 2022
    Public Property MySyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum = SQLAccountingTaskBase.SyncTriggerMethodEnum.Auto

    ''' <summary>
    ''' The progress bar and label are not touched here. Each task receives these same control
    ''' instances, so any progress a task shows lands on the caller's controls.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Works as a relay: each DoTask_ hands this builder to the task and afterwards stores whatever
    ''' builder the task holds. A sequence of DoTask_ calls therefore passes one log along. If a
    ''' task throws, the read-back is skipped and this property keeps the builder it had before the
    ''' call.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    ''' <summary>
    ''' Copied verbatim into every task; an empty or Nothing value is not rejected at this level.
    ''' </summary>
    Public Property SyncBy As String

    ''' <summary>
    ''' Both IDs are forwarded unchanged to every task. One instance therefore targets a single
    ''' company and project until the caller reassigns these properties.
    ''' </summary>
    Public Property AcCompanyID As String
    Public Property AcSQLAccProjectMID As String

    ''' <summary>
    ''' Builds a SQLAccountingTaskRun_Upload_Agent, copies every shared setting into it and runs it.
    ''' Every DoTask_ function below follows this exact pattern, and only the task type differs, so
    ''' a change to the hand-off order here has to be made in each of them.
    ''' </summary>
    Public Function DoTask_UPLOAD_AGENT() As Boolean
        ' Starts False so that any path that does not reach the end of the Try block reports
        ' failure.
        Dim myResult As Boolean = False

        Try
            Dim RunUploadAgent As New SQLAccountingTaskRun_Upload_Agent()
            RunUploadAgent.pbarMaster = pbarMaster
            RunUploadAgent.lblProgress = lblProgress
            RunUploadAgent.SyncErrorLog = SyncErrorLog
            RunUploadAgent.SyncBy = SyncBy
            RunUploadAgent.AcCompanyID = AcCompanyID
            RunUploadAgent.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunUploadAgent.MySQLAccountingManager = MySQLAccountingManager
            ' The connection goes in under the task's myDBConnection. It is taken from the
            ' constructor field rather than from a public property, so callers cannot swap it per
            ' task.
            RunUploadAgent.myDBConnection = FAcDBConnection
            ' The assignments above must come before this call, because RunProcess is where the
            ' task uses them; a value set afterwards would not affect this run.
            ' MySyncTriggerMethod is Auto unless the caller changed it.
            RunUploadAgent.RunProcess(MyComServer, MySyncTriggerMethod)
            ' Reached only if RunProcess returned normally. The builder the task ends with becomes
            ' this manager's log and is what the next DoTask_ call hands on.
            SyncErrorLog = RunUploadAgent.SyncErrorLog

            ' True means only that no exception escaped RunProcess. Problems the task records in
            ' SyncErrorLog without throwing still leave the result True, so callers that care must
            ' inspect the log as well.
            myResult = True
        Catch ex As Exception
            ' The exception object is discarded and nothing is written to SyncErrorLog here, so
            ' the caller sees only False. Details exist only if the task logged them before
            ' throwing.
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Same sequence with SQLAccountingTaskRun_Download_Agent. When it is called right after
    ''' DoTask_UPLOAD_AGENT succeeds, it receives the builder that the upload run handed back, so
    ''' both runs share one log.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_AGENT() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadAgent As New SQLAccountingTaskRun_Download_Agent()
            RunDownloadAgent.pbarMaster = pbarMaster
            RunDownloadAgent.lblProgress = lblProgress
            RunDownloadAgent.SyncErrorLog = SyncErrorLog
            RunDownloadAgent.SyncBy = SyncBy
            RunDownloadAgent.AcCompanyID = AcCompanyID
            RunDownloadAgent.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadAgent.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadAgent.myDBConnection = FAcDBConnection
            RunDownloadAgent.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadAgent.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Area. As an example of the relay: if SyncErrorLog holds
    ''' builder A on entry and the task still holds A at the end, the property keeps A. If the task
    ''' had replaced it with builder B, then B is what the next DoTask_ call receives.
    ''' </summary>
    Public Function DoTask_UPLOAD_AREA() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunUploadAgent As New SQLAccountingTaskRun_Upload_Area()
            RunUploadAgent.pbarMaster = pbarMaster
            RunUploadAgent.lblProgress = lblProgress
            RunUploadAgent.SyncErrorLog = SyncErrorLog
            RunUploadAgent.SyncBy = SyncBy
            RunUploadAgent.AcCompanyID = AcCompanyID
            RunUploadAgent.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunUploadAgent.MySQLAccountingManager = MySQLAccountingManager
            RunUploadAgent.myDBConnection = FAcDBConnection
            RunUploadAgent.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunUploadAgent.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Area. A False here means something in the Try block
    ''' threw. The manager's own properties are left as they were on entry, since SyncErrorLog is
    ''' the only one any DoTask_ writes.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_AREA() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadAgent As New SQLAccountingTaskRun_Download_Area()
            RunDownloadAgent.pbarMaster = pbarMaster
            RunDownloadAgent.lblProgress = lblProgress
            RunDownloadAgent.SyncErrorLog = SyncErrorLog
            RunDownloadAgent.SyncBy = SyncBy
            RunDownloadAgent.AcCompanyID = AcCompanyID
            RunDownloadAgent.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadAgent.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadAgent.myDBConnection = FAcDBConnection
            RunDownloadAgent.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadAgent.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Term. A new task object is created on every call, so
    ''' nothing from an earlier term run carries over except what lives in the shared properties and
    ''' the connection.
    ''' </summary>
    Public Function DoTask_UPLOAD_TERM() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunUploadTerm As New SQLAccountingTaskRun_Upload_Term()
            RunUploadTerm.pbarMaster = pbarMaster
            RunUploadTerm.lblProgress = lblProgress
            RunUploadTerm.SyncErrorLog = SyncErrorLog
            RunUploadTerm.SyncBy = SyncBy
            RunUploadTerm.AcCompanyID = AcCompanyID
            RunUploadTerm.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunUploadTerm.MySQLAccountingManager = MySQLAccountingManager
            RunUploadTerm.myDBConnection = FAcDBConnection
            RunUploadTerm.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunUploadTerm.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function


    ''' <summary>
    ''' Builds SQLAccountingTaskRun_Download_Customer_Custom_01, the same type that
    ''' DoTask_DOWNLOAD_CUSTOMER_CUSTOM_01 builds. The two functions therefore run identical work
    ''' with identical inputs.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_CUSTOMER() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadCustomer As New SQLAccountingTaskRun_Download_Customer_Custom_01()
            RunDownloadCustomer.pbarMaster = pbarMaster
            RunDownloadCustomer.lblProgress = lblProgress
            RunDownloadCustomer.SyncErrorLog = SyncErrorLog
            RunDownloadCustomer.SyncBy = SyncBy
            RunDownloadCustomer.AcCompanyID = AcCompanyID
            RunDownloadCustomer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadCustomer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadCustomer.myDBConnection = FAcDBConnection
            RunDownloadCustomer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadCustomer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Creates its own new task object, so calling this after DoTask_DOWNLOAD_CUSTOMER runs the
    ''' same customer task a second time against the same connection and settings.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_CUSTOMER_CUSTOM_01() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadCustomer As New SQLAccountingTaskRun_Download_Customer_Custom_01()
            RunDownloadCustomer.pbarMaster = pbarMaster
            RunDownloadCustomer.lblProgress = lblProgress
            RunDownloadCustomer.SyncErrorLog = SyncErrorLog
            RunDownloadCustomer.SyncBy = SyncBy
            RunDownloadCustomer.AcCompanyID = AcCompanyID
            RunDownloadCustomer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadCustomer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadCustomer.myDBConnection = FAcDBConnection
            RunDownloadCustomer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadCustomer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Term. The trigger method passed is whatever
    ''' MySyncTriggerMethod holds at call time, so a caller that wants a value other than Auto must
    ''' set it before calling.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_TERM() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadTerm As New SQLAccountingTaskRun_Download_Term()
            RunDownloadTerm.pbarMaster = pbarMaster
            RunDownloadTerm.lblProgress = lblProgress
            RunDownloadTerm.SyncErrorLog = SyncErrorLog
            RunDownloadTerm.SyncBy = SyncBy
            RunDownloadTerm.AcCompanyID = AcCompanyID
            RunDownloadTerm.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadTerm.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadTerm.myDBConnection = FAcDBConnection
            RunDownloadTerm.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadTerm.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Project. It gets AcSQLAccProjectMID like every other task
    ''' and receives no extra project input from the manager.
    ''' </summary>
    Public Function DoTask_UPLOAD_PROJECT() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunUploadProject As New SQLAccountingTaskRun_Upload_Project()
            RunUploadProject.pbarMaster = pbarMaster
            RunUploadProject.lblProgress = lblProgress
            RunUploadProject.SyncErrorLog = SyncErrorLog
            RunUploadProject.SyncBy = SyncBy
            RunUploadProject.AcCompanyID = AcCompanyID
            RunUploadProject.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunUploadProject.MySQLAccountingManager = MySQLAccountingManager
            RunUploadProject.myDBConnection = FAcDBConnection
            RunUploadProject.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunUploadProject.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Currency. From here on the local is named TaskRun, but the
    ''' copy, run and read-back order is unchanged.
    ''' </summary>
    Public Function DoTask_UPLOAD_CURRENCY() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Upload_Currency()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Currency. Nothing here forces an order between this and
    ''' the currency upload; each reports success on its own, and a False from one does not stop the
    ''' other.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_CURRENCY() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Currency()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Stock_Group_As_GLPost, a separate type from the stock
    ''' group task in the next function. The manager offers no switch between the two, so the caller
    ''' chooses by picking the function.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_STOCK_GROUP_As_GLPost() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Stock_Group_As_GLPost()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Stock_Group with the same shared inputs. If both stock
    ''' group functions are called, both tasks run in turn on the one connection, and the log from
    ''' the first is handed to the second.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_STOCK_GROUP() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Stock_Group()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Tariff. The manager adds nothing task-specific, so any
    ''' tariff option has to be set inside the task type or through the shared properties.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_TARIFF() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Tariff()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Stock. Chained calls are not guarded: if this returns
    ''' False, a following call such as DoTask_DOWNLOAD_STOCK_BALANCE_CUSTOM_01 still runs unless
    ''' the caller checks the result first.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_STOCK() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Stock()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Stock_Custom_01, a different type from the plain stock
    ''' task above. The two functions share only the hand-off pattern, not the task.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_STOCK_CUSTOM_01() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Stock_Custom_01()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Stock_Balance_Custom_01. Like every DoTask_, it blocks
    ''' the caller until RunProcess returns or throws, and the Boolean comes back only after that.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_STOCK_BALANCE_CUSTOM_01() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Stock_Balance_Custom_01()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Company_Category. The connection handed to it is the
    ''' constructor's object, shared with every other task this instance runs.
    ''' </summary>
    Public Function DoTask_UPLOAD_COMPANY_CATEGORY() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Upload_Company_Category()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Company_Category. A task that throws partway leaves
    ''' SyncErrorLog pointing at the builder it was given, so any lines the task appended to that
    ''' same builder before failing remain visible to the caller.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_COMPANY_CATEGORY() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim TaskRun As New SQLAccountingTaskRun_Download_Company_Category()
            TaskRun.pbarMaster = pbarMaster
            TaskRun.lblProgress = lblProgress
            TaskRun.SyncErrorLog = SyncErrorLog
            TaskRun.SyncBy = SyncBy
            TaskRun.AcCompanyID = AcCompanyID
            TaskRun.AcSQLAccProjectMID = AcSQLAccProjectMID
            TaskRun.MySQLAccountingManager = MySQLAccountingManager
            TaskRun.myDBConnection = FAcDBConnection
            TaskRun.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = TaskRun.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Customer. There is no matching plain customer-download type
    ''' in this class; both customer download functions use the Custom_01 task.
    ''' </summary>
    Public Function DoTask_UPLOAD_CUSTOMER() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunUploadProject As New SQLAccountingTaskRun_Upload_Customer()
            RunUploadProject.pbarMaster = pbarMaster
            RunUploadProject.lblProgress = lblProgress
            RunUploadProject.SyncErrorLog = SyncErrorLog
            RunUploadProject.SyncBy = SyncBy
            RunUploadProject.AcCompanyID = AcCompanyID
            RunUploadProject.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunUploadProject.MySQLAccountingManager = MySQLAccountingManager
            RunUploadProject.myDBConnection = FAcDBConnection
            RunUploadProject.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunUploadProject.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Download_Stock_Transfer_As_Receive. This name and the upload stock
    ''' transfer functions below are separate types, each run only through its own function.
    ''' </summary>
    Public Function DoTask_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadStockTransfer As New SQLAccountingTaskRun_Download_Stock_Transfer_As_Receive()
            RunDownloadStockTransfer.pbarMaster = pbarMaster
            RunDownloadStockTransfer.lblProgress = lblProgress
            RunDownloadStockTransfer.SyncErrorLog = SyncErrorLog
            RunDownloadStockTransfer.SyncBy = SyncBy
            RunDownloadStockTransfer.AcCompanyID = AcCompanyID
            RunDownloadStockTransfer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadStockTransfer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadStockTransfer.myDBConnection = FAcDBConnection
            RunDownloadStockTransfer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadStockTransfer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Cash_Sales. The local keeps the variable name used in the
    ''' stock transfer function above, but it holds the cash sales task.
    ''' </summary>
    Public Function DoTask_UPLOAD_CASH_SALES() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadStockTransfer As New SQLAccountingTaskRun_Upload_Cash_Sales()
            RunDownloadStockTransfer.pbarMaster = pbarMaster
            RunDownloadStockTransfer.lblProgress = lblProgress
            RunDownloadStockTransfer.SyncErrorLog = SyncErrorLog
            RunDownloadStockTransfer.SyncBy = SyncBy
            RunDownloadStockTransfer.AcCompanyID = AcCompanyID
            RunDownloadStockTransfer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadStockTransfer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadStockTransfer.myDBConnection = FAcDBConnection
            RunDownloadStockTransfer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadStockTransfer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Cash_Sales_Custom_01, a separate type from the plain cash
    ''' sales task. The caller decides which applies by which function it invokes.
    ''' </summary>
    Public Function DoTask_UPLOAD_CASH_SALES_CUSTOM_01() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadStockTransfer As New SQLAccountingTaskRun_Upload_Cash_Sales_Custom_01()
            RunDownloadStockTransfer.pbarMaster = pbarMaster
            RunDownloadStockTransfer.lblProgress = lblProgress
            RunDownloadStockTransfer.SyncErrorLog = SyncErrorLog
            RunDownloadStockTransfer.SyncBy = SyncBy
            RunDownloadStockTransfer.AcCompanyID = AcCompanyID
            RunDownloadStockTransfer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadStockTransfer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadStockTransfer.myDBConnection = FAcDBConnection
            RunDownloadStockTransfer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadStockTransfer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Customer_Invoice. An unset MySQLAccountingManager or COM
    ''' server object is passed on as Nothing, and any exception that results shows up here only as
    ''' False.
    ''' </summary>
    Public Function DoTask_UPLOAD_CUSTOMER_INVOICE() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadStockTransfer As New SQLAccountingTaskRun_Upload_Customer_Invoice()
            RunDownloadStockTransfer.pbarMaster = pbarMaster
            RunDownloadStockTransfer.lblProgress = lblProgress
            RunDownloadStockTransfer.SyncErrorLog = SyncErrorLog
            RunDownloadStockTransfer.SyncBy = SyncBy
            RunDownloadStockTransfer.AcCompanyID = AcCompanyID
            RunDownloadStockTransfer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadStockTransfer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadStockTransfer.myDBConnection = FAcDBConnection
            RunDownloadStockTransfer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadStockTransfer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult
    End Function



    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Customer_Invoice_Custom_01. It is kept apart from the plain
    ''' invoice function, and neither one calls the other.
    ''' </summary>
    Public Function DoTask_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadStockTransfer As New SQLAccountingTaskRun_Upload_Customer_Invoice_Custom_01()
            RunDownloadStockTransfer.pbarMaster = pbarMaster
            RunDownloadStockTransfer.lblProgress = lblProgress
            RunDownloadStockTransfer.SyncErrorLog = SyncErrorLog
            RunDownloadStockTransfer.SyncBy = SyncBy
            RunDownloadStockTransfer.AcCompanyID = AcCompanyID
            RunDownloadStockTransfer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadStockTransfer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadStockTransfer.myDBConnection = FAcDBConnection
            RunDownloadStockTransfer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadStockTransfer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult
    End Function


    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Stock_Transfer with the standard hand-off. Its result and
    ''' log relay behave exactly as in DoTask_UPLOAD_AGENT.
    ''' </summary>
    Public Function DoTask_UPLOAD_STOCK_TRANSFER() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadStockTransfer As New SQLAccountingTaskRun_Upload_Stock_Transfer()
            RunDownloadStockTransfer.pbarMaster = pbarMaster
            RunDownloadStockTransfer.lblProgress = lblProgress
            RunDownloadStockTransfer.SyncErrorLog = SyncErrorLog
            RunDownloadStockTransfer.SyncBy = SyncBy
            RunDownloadStockTransfer.AcCompanyID = AcCompanyID
            RunDownloadStockTransfer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadStockTransfer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadStockTransfer.myDBConnection = FAcDBConnection
            RunDownloadStockTransfer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadStockTransfer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs SQLAccountingTaskRun_Upload_Stock_Transfer_Custom_01. Adding a new job to this class
    ''' means writing another function with the same eight assignments, the RunProcess call and the
    ''' log read-back, in this order.
    ''' </summary>
    Public Function DoTask_UPLOAD_STOCK_TRANSFER_CUSTOM_01() As Boolean
        Dim myResult As Boolean = False

        Try
            Dim RunDownloadStockTransfer As New SQLAccountingTaskRun_Upload_Stock_Transfer_Custom_01()
            RunDownloadStockTransfer.pbarMaster = pbarMaster
            RunDownloadStockTransfer.lblProgress = lblProgress
            RunDownloadStockTransfer.SyncErrorLog = SyncErrorLog
            RunDownloadStockTransfer.SyncBy = SyncBy
            RunDownloadStockTransfer.AcCompanyID = AcCompanyID
            RunDownloadStockTransfer.AcSQLAccProjectMID = AcSQLAccProjectMID
            RunDownloadStockTransfer.MySQLAccountingManager = MySQLAccountingManager
            RunDownloadStockTransfer.myDBConnection = FAcDBConnection
            RunDownloadStockTransfer.RunProcess(MyComServer, MySyncTriggerMethod)
            SyncErrorLog = RunDownloadStockTransfer.SyncErrorLog

            myResult = True
        Catch ex As Exception
            myResult = False
        End Try

        ' As in every DoTask_, the value returned reflects only whether an exception escaped; the
        ' shared log must be checked separately for recorded problems.
        Return myResult


    End Function
End Class
