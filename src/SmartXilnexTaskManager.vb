' Runs individual Xilnex synchronisation tasks on request. Each DoTask_ function builds a fresh
' task runner and copies into it the UI controls, identity values, store, shared error log and
' database connection held by this manager. It then calls RunProcess with the chosen trigger
' method. The only state carried from one call to the next is SyncErrorLog: every runner is handed
' it, and the manager reads it back afterwards, so one builder collects the errors of a whole
' sequence of tasks. The manager imposes no order among the tasks and does not check what earlier
' tasks did.
Imports System.Text
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports BoostMalaysiaSdk
Imports System.Web
Imports Newtonsoft.Json
Imports System.Data.SqlClient
''' <summary>
''' Holds the settings that every task shares, so a caller sets them once and can then invoke any
''' sequence of DoTask_ functions against the same connection and controls.
''' </summary>
Public Class SmartXilnexTaskManager
    ''' <summary>
    ''' Forwarded unchanged to every runner's RunProcess. It stays Auto unless the caller assigns
    ''' another value before invoking a task.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartXilnexTaskBase.SyncTriggerMethodEnum = SmartXilnexTaskBase.SyncTriggerMethodEnum.Auto

    ''' <summary>
    ''' Progress controls handed to each runner as references, so the runner writes straight to the
    ''' form. The apply-stock-info runner sets lblProgress.Text as it goes, so these should be
    ''' assigned before a task is called.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl

    ''' <summary>
    ''' Memo control passed through to each runner for its process log.
    ''' </summary>
    Public Property mmProcessLog As MemoEdit

    ''' <summary>
    ''' Must be assigned before any DoTask_ call, because runners append to it and every function's
    ''' Catch appends the exception message to it. After a successful run it is replaced by whatever
    ''' builder the runner holds.
    ''' </summary>
    Public Property SyncErrorLog As StringBuilder

    ''' <summary>
    ''' Identity values copied into a new runner on every call, so changing them between calls
    ''' affects only the tasks invoked afterwards.
    ''' </summary>
    Public Property SyncBy As String
    Public Property AcCompanyID As String
    Public Property AcXilnexProjectMID As String

    ''' <summary>
    ''' Store object passed through to each runner unchanged.
    ''' </summary>
    Public Property MySmartXilnexStore As SmartXilnexStore


    ''' <summary>
    ''' Connection received at construction and assigned to each runner's myDBConnection. The
    ''' apply-stock-info runner reads its DBConnectionString to build its data manager.
    ''' </summary>
    Protected FAcDBConnection As AcDBConnection

    ''' <summary>
    ''' The connection is the only constructor input. All other settings come from the public
    ''' properties, which are read only when a DoTask_ function runs.
    ''' </summary>
    Public Sub New(ByVal paramAcDBConnection As ValbeRo.AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub

    ''' <summary>
    ''' Returns True when setup and RunProcess finish without an exception escaping, and False
    ''' otherwise. Errors that a runner catches itself appear only in SyncErrorLog, so True does not
    ''' prove the import had no errors; callers should also inspect the log.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_OUTLET() As Boolean
        Dim rtnResult As Boolean = False
        Try
            ' A new runner per call means nothing a runner keeps internally survives into the next
            ' task; only the shared properties carry over.
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Outlet
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            ' All properties are assigned before RunProcess because the runner reads them during
            ' the run. Setting one afterwards would have no effect on this task.
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            ' Forwards the manager's trigger method unchanged, so every task started from this
            ' manager uses the same value.
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            ' Reads the log back, so that if the runner swapped in a different builder during
            ' RunProcess, the manager keeps that builder for the caller and for the next task.
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            ' Reached only when RunProcess returned normally.
            rtnResult = True
        Catch ex As Exception
            ' When an exception escapes, the read-back above was skipped. The message is therefore
            ' appended to the builder the manager held before the call.
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same setup, result and error-log rules as the outlet import, using the stock brand runner.
    ''' Each call starts from a new runner instance.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_BRAND() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Brand
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function

    ''' <summary>
    ''' Same pattern as the other tasks, using the stock category runner. A False return means only
    ''' that an exception reached this function.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_CATEGORY() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Category
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same pattern as the other tasks, using the stock division runner. The shared SyncErrorLog
    ''' gains its errors alongside those of earlier tasks.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_DIVISION() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Division
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same pattern as the other tasks, using the stock type runner. Identity values and controls
    ''' are copied from the manager at the moment of the call.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_TYPE() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Type
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same pattern as the other tasks, using the full stock barcode runner. Any distinction
    ''' between full and delta runs lives in the runner, not here, because the manager passes both
    ''' runners the same values.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_BARCODE_FULL() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Barcode_Full
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same pattern as the full barcode task, using the delta runner. The manager supplies it no
    ''' extra parameters, so anything it needs beyond the shared properties must come from the
    ''' runner itself.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_BARCODE_DELTA_FROM() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Barcode_Delta_From
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same pattern as the other tasks, using the full stock master runner. The return value
    ''' follows the same exception-only rule.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_MASTER_FULL() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Master_Full
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function

    ''' <summary>
    ''' Same pattern as the full stock master task, using the delta runner. It receives exactly the
    ''' same property values.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_MASTER_DELTA_FROM() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Master_Delta_From
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same pattern as the other tasks, using the full stock location price runner.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_LOCATION_PRICE_FULL() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Location_Price_Full
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Same pattern as the full location price task, using the delta runner.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_STOCK_LOCATION_PRICE_DELTA_FROM() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Stock_Location_Price_Delta_From
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function
    ''' <summary>
    ''' Runs the apply-stock-info runner with the same setup. That runner catches a failed database
    ''' apply inside its own DoSyncData and writes it to SyncErrorLog, so such a failure does not
    ''' make this function return False.
    ''' </summary>
    Public Function DoTask_XILNEX_APPLY_STOCK_INFO() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Apply_Stock_Info
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function

    ''' <summary>
    ''' Same pattern as the other tasks, using the full customer import runner. The shared error log
    ''' and trigger method are handled exactly as in the outlet import.
    ''' </summary>
    Public Function DoTask_XILNEX_IMPORT_CUSTOMER_FULL() As Boolean
        Dim rtnResult As Boolean = False
        Try
            Dim MySmartXilnexTaskRun As New SmartXilnexTaskRun_Import_Customer_Full
            MySmartXilnexTaskRun.pbarMaster = pbarMaster
            MySmartXilnexTaskRun.lblProgress = lblProgress
            MySmartXilnexTaskRun.mmProcessLog = mmProcessLog
            MySmartXilnexTaskRun.SyncErrorLog = SyncErrorLog
            MySmartXilnexTaskRun.SyncBy = SyncBy
            MySmartXilnexTaskRun.AcCompanyID = AcCompanyID
            MySmartXilnexTaskRun.AcXilnexProjectMID = AcXilnexProjectMID
            MySmartXilnexTaskRun.MySmartXilnexStore = MySmartXilnexStore
            MySmartXilnexTaskRun.myDBConnection = FAcDBConnection
            MySmartXilnexTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = MySmartXilnexTaskRun.SyncErrorLog
            rtnResult = True
        Catch ex As Exception
            rtnResult = False
            SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try
        Return rtnResult
    End Function

End Class
