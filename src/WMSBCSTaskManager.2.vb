' Runs the WMS BCS synchronisation by turning each DoTask_ call into one run of a matching
' WMSBCSTaskRun_ class. Each call builds a new run object and copies this manager's settings onto
' it: progress controls, error log, user, company, project, both paths and the database
' connection. It then calls RunProcess with MySyncTriggerMethod. Export calls first test
' ExportPath through the run's CheckDirectoryExist and skip RunProcess if that fails; import calls
' go straight to RunProcess and also pass the WMS company code settings. SyncErrorLog is the
' shared state: it is handed to every run and replaced by the run's log after a normal RunProcess,
' so messages from successive calls collect in one chain.
Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
''' <summary>
''' Callers set the properties once, then call any DoTask_ function. They may call several in a row
''' on the same instance, and every call reads the properties as they are at that moment.
''' </summary>
Public Class WMSBCSTaskManager

    ''' <summary>
    ''' Passed as the argument of RunProcess in every DoTask_ function. Auto is used unless the
    ''' caller assigns another SyncTriggerMethodEnum value before starting a task.
    ''' </summary>
    Public Property MySyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum = SQLAccountingTaskBase.SyncTriggerMethodEnum.Auto
    ''' <summary>
    ''' Handed to each run object as is; this class never reads, resets or updates the bar itself.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    ''' <summary>
    ''' Like pbarMaster, only forwarded to the runs; any progress text comes from the run classes,
    ''' not from here.
    ''' </summary>
    Public Property lblProgress As LabelControl
    ''' <summary>
    ''' Handed to every run, read back after a normal RunProcess, and appended to by every catch
    ''' handler. It should hold a StringBuilder before the first DoTask_ call, because with Nothing
    ''' the AppendLine in a catch handler would itself throw out of the function.
    ''' </summary>
    Public Property SyncErrorLog As StringBuilder
    ''' <summary>
    ''' Forwarded unchanged to every run; this class never checks or uses it.
    ''' </summary>
    Public Property SyncBy As String
    ''' <summary>
    ''' Passed through to every run without any check here, so an empty or unexpected id is not
    ''' stopped at this level.
    ''' </summary>
    Public Property AcCompanyID As String
    ''' <summary>
    ''' Forwarded to export and import runs alike with no validation in this class.
    ''' </summary>
    Public Property AcWMSBCSProjectMID As String
    ''' <summary>
    ''' Only the DoTask_EXP_ functions test this path, through the run's CheckDirectoryExist, but
    ''' the import runs receive it too.
    ''' </summary>
    Public Property ExportPath As String
    ''' <summary>
    ''' Copied to every run but never checked in this class, not even by the DoTask_IMP_ functions.
    ''' </summary>
    Public Property ImportPath As String
    ''' <summary>
    ''' A String rather than a Boolean, copied as is onto import runs only; export runs receive
    ''' neither it nor WMSCompanyCode.
    ''' </summary>
    Public Property IsImportFileByWMSCompanyCode As String
    Public Property WMSCompanyCode As String
    ''' <summary>
    ''' Set only by the constructor and given to every run's myDBConnection. This class never opens,
    ''' closes or replaces it, so the connection's state is whatever the caller and the runs leave
    ''' it in.
    ''' </summary>
    Private FAcDBConnection As AcDBConnection
    ''' <summary>
    ''' The only constructor, so every instance carries a connection reference from creation. A
    ''' Nothing argument is stored without a check and then passed to the runs.
    ''' </summary>
    Public Sub New(ByVal paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub
    ''' <summary>
    ''' Runs the supplier export through WMSBCSTaskRun_Export_Supplier. The result is True whenever
    ''' no exception escapes, including when the export folder is missing and RunProcess is skipped.
    ''' Callers must therefore read SyncErrorLog, not the result, to learn whether anything was
    ''' exported.
    ''' </summary>
    Public Function DoTask_EXP_SUPPLIER() As Boolean
        ' Assigning to the function name sets the return value. False stays in place if an
        ' exception leaves the Try before the success assignment near the end.
        DoTask_EXP_SUPPLIER = False
        Try
            ' A new run object per call, so nothing from an earlier supplier export carries over
            ' except what SyncErrorLog already holds.
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Supplier
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            ' Gives the run the manager's current log, so its messages follow those of tasks run
            ' earlier on this instance.
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            ' All settings, the connection included, are assigned before CheckDirectoryExist and
            ' RunProcess are called, so the run has them when either starts.
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            ' Only an alias of ExportPath with no file name appended, so the test is on the folder
            ' itself. For example, with ExportPath set to C:\Out, CheckDirectoryExist receives
            ' C:\Out.
            Dim FullExportFilePath As String = ExportPath
            ' The result is compared with True, so any other result takes the Else branch and
            ' RunProcess is not called.
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                ' Replaces the manager's log with the run's, so the next DoTask_ call passes on
                ' whatever builder this run ended with. The line is skipped when RunProcess
                ' throws.
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                ' The message goes into the log the run was given above. Append adds no line
                ' break, so whatever is written next continues on the same line.
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            ' Reached after a completed run and after the missing-folder message alike, so True
            ' does not mean data was written.
            DoTask_EXP_SUPPLIER = True
        Catch ex As Exception
            ' Catches failures from every step in the Try, including the property assignments,
            ' CheckDirectoryExist and RunProcess.
            DoTask_EXP_SUPPLIER = False
            ' Keeps only the exception text, not its type or stack. If RunProcess threw,
            ' SyncErrorLog was never replaced at the earlier step, so this writes into the builder
            ' the manager already held.
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the customer export through WMSBCSTaskRun_Export_Customer, following the same guard,
    ''' log hand-off and result rules as DoTask_EXP_SUPPLIER.
    ''' </summary>
    Public Function DoTask_EXP_CUSTOMER() As Boolean
        DoTask_EXP_CUSTOMER = False
        Try
            ' The variable's type is inferred from the New expression, so the run object is typed
            ' as WMSBCSTaskRun_Export_Customer and the same property names must exist on that
            ' class.
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Customer
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            ' If ExportPath names a folder removed since the last call, this test fails,
            ' RunProcess is not called, the message is logged and the function still returns True.
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                ' After this line the manager points at the run's log, which matters when a later
                ' task's catch handler appends to it.
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_CUSTOMER = True
        Catch ex As Exception
            DoTask_EXP_CUSTOMER = False
            ' Uses the manager's property, not the run's, so on an exception thrown before the
            ' earlier log hand-off the text goes into the pre-call builder.
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the location export through WMSBCSTaskRun_Export_Location, with the same folder guard
    ''' before RunProcess.
    ''' </summary>
    Public Function DoTask_EXP_LOCATION() As Boolean
        DoTask_EXP_LOCATION = False
        Try
            ' A fresh run per call, so running the location export twice repeats the whole process
            ' rather than resuming one.
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Location
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            ' ExportPath is read here as it is at call time, so a caller can change the property
            ' between tasks to point different exports at different folders.
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_LOCATION = True
        Catch ex As Exception
            DoTask_EXP_LOCATION = False
            ' A failure here does not stop later DoTask_ calls on the same instance, because no
            ' state other than the log is changed.
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the stock export through WMSBCSTaskRun_Export_Stock. It is independent of
    ''' DoTask_EXP_STOCK_FULL, and the two can be called in either order.
    ''' </summary>
    Public Function DoTask_EXP_STOCK() As Boolean
        DoTask_EXP_STOCK = False
        Try
            ' Only the run class differs from the other export functions, so changes to the shared
            ' setup should be made in every DoTask_EXP_ function alike.
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Stock
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                ' RunProcess receives the trigger method as an argument, so whatever value
                ' MySyncTriggerMethod holds now applies to this run only.
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_STOCK = True
        Catch ex As Exception
            DoTask_EXP_STOCK = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the export through WMSBCSTaskRun_Export_Stock_Full. It shares ExportPath and the folder
    ''' guard with DoTask_EXP_STOCK, so both succeed or fail that guard together.
    ''' </summary>
    Public Function DoTask_EXP_STOCK_FULL() As Boolean
        DoTask_EXP_STOCK_FULL = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Stock_Full
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                ' Any exception from RunProcess skips both the log hand-off below and the True
                ' assignment.
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_STOCK_FULL = True
        Catch ex As Exception
            DoTask_EXP_STOCK_FULL = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the purchase order export through WMSBCSTaskRun_Export_Purchase_Order, using the same
    ''' folder guard and log hand-off.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_ORDER() As Boolean
        DoTask_EXP_PURCHASE_ORDER = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Purchase_Order
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                ' Reached only when CheckDirectoryExist returned True for ExportPath.
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_PURCHASE_ORDER = True
        Catch ex As Exception
            DoTask_EXP_PURCHASE_ORDER = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the export through WMSBCSTaskRun_Export_Purchase_Order_Void. It is called separately
    ''' from DoTask_EXP_PURCHASE_ORDER, and nothing here links their order.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_ORDER_VOID() As Boolean
        DoTask_EXP_PURCHASE_ORDER_VOID = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Purchase_Order_Void
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                ' Same unterminated message as the other exports; when several exports miss the
                ' folder in a row, their messages run together on one line.
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_PURCHASE_ORDER_VOID = True
        Catch ex As Exception
            DoTask_EXP_PURCHASE_ORDER_VOID = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the export through WMSBCSTaskRun_Export_Stock_Transit. Import runs are not involved,
    ''' and the WMS company code settings are not passed.
    ''' </summary>
    Public Function DoTask_EXP_STOCK_TRANSIT() As Boolean
        DoTask_EXP_STOCK_TRANSIT = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Stock_Transit
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            ' The run receives the connection this manager got in its constructor; no new
            ' connection is created per task.
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_STOCK_TRANSIT = True
        Catch ex As Exception
            DoTask_EXP_STOCK_TRANSIT = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the purchase requisition export through WMSBCSTaskRun_Export_Purchase_Requisition, with
    ''' the same ExportPath guard.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_REQUISITION() As Boolean
        DoTask_EXP_PURCHASE_REQUISITION = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Purchase_Requisition
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            ' An ExportPath left as Nothing or empty is passed on unchanged; how that is judged is
            ' up to CheckDirectoryExist.
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_PURCHASE_REQUISITION = True
        Catch ex As Exception
            DoTask_EXP_PURCHASE_REQUISITION = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the export through WMSBCSTaskRun_Export_Purchase_Requisition_Void. Its result and
    ''' logging follow the same rules as the other exports.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_REQUISITION_VOID() As Boolean
        DoTask_EXP_PURCHASE_REQUISITION_VOID = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Purchase_Requisition_Void
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_PURCHASE_REQUISITION_VOID = True
        Catch ex As Exception
            DoTask_EXP_PURCHASE_REQUISITION_VOID = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the sales order export through WMSBCSTaskRun_Export_Sales_Order. It needs ExportPath to
    ''' pass CheckDirectoryExist before anything is processed.
    ''' </summary>
    Public Function DoTask_EXP_SALES_ORDER() As Boolean
        DoTask_EXP_SALES_ORDER = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Sales_Order
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                ' Once this line has run, a later task's exception message is appended to the
                ' run's builder rather than the one the caller originally assigned.
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_SALES_ORDER = True
        Catch ex As Exception
            DoTask_EXP_SALES_ORDER = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the export through WMSBCSTaskRun_Export_Sales_Order_Void, set up the same way as the
    ''' sales order export.
    ''' </summary>
    Public Function DoTask_EXP_SALES_ORDER_VOID() As Boolean
        DoTask_EXP_SALES_ORDER_VOID = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Sales_Order_Void
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_SALES_ORDER_VOID = True
        Catch ex As Exception
            DoTask_EXP_SALES_ORDER_VOID = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the customer credit note export through WMSBCSTaskRun_Export_Customer_Credit_Note. It
    ''' is separate from DoTask_IMP_CUSTOMER_CREDIT_NOTE, which uses ImportPath and has no folder
    ''' guard.
    ''' </summary>
    Public Function DoTask_EXP_CUSTOMER_CREDIT_NOTE() As Boolean
        DoTask_EXP_CUSTOMER_CREDIT_NOTE = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Customer_Credit_Note
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            ' Guards the export only; the matching import function further down runs without any
            ' such test.
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            DoTask_EXP_CUSTOMER_CREDIT_NOTE = True
        Catch ex As Exception
            DoTask_EXP_CUSTOMER_CREDIT_NOTE = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the customer invoice export through WMSBCSTaskRun_Export_Customer_Invoice, the last
    ''' export function; every DoTask_EXP_ function shares this shape.
    ''' </summary>
    Public Function DoTask_EXP_CUSTOMER_INVOICE() As Boolean
        DoTask_EXP_CUSTOMER_INVOICE = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Export_Customer_Invoice
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            Dim FullExportFilePath As String = ExportPath
            If my_WMSBCSTaskRun.CheckDirectoryExist(FullExportFilePath) = True Then
                my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            Else
                my_WMSBCSTaskRun.SyncErrorLog.Append("Export File Directory not found")
            End If
            ' As in every export here, True means only that nothing threw.
            DoTask_EXP_CUSTOMER_INVOICE = True
        Catch ex As Exception
            DoTask_EXP_CUSTOMER_INVOICE = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the customer credit note import through WMSBCSTaskRun_Import_Customer_Credit_Note.
    ''' There is no directory test, so a missing ImportPath is left for the run object to detect or
    ''' report. The result is True whenever RunProcess returns without throwing.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_CREDIT_NOTE() As Boolean
        DoTask_IMP_CUSTOMER_CREDIT_NOTE = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Customer_Credit_Note
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            ' Import runs also get the WMS company code settings, copied exactly as the caller set
            ' them.
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            ' Called directly after the settings, with no check of ImportPath,
            ' IsImportFileByWMSCompanyCode or WMSCompanyCode at this level.
            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            ' Same hand-off as the exports: the manager's log becomes the run's for the tasks that
            ' follow.
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_CUSTOMER_CREDIT_NOTE = True
        Catch ex As Exception
            DoTask_IMP_CUSTOMER_CREDIT_NOTE = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Customer_DO_Interco, using the same unguarded
    ''' RunProcess call as the other imports.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_DO_INTERCO() As Boolean
        DoTask_IMP_CUSTOMER_DO_INTERCO = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Customer_DO_Interco
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            ' Any validation of ImportPath or the company code settings, and any decision to skip,
            ' happens inside RunProcess.
            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_CUSTOMER_DO_INTERCO = True
        Catch ex As Exception
            DoTask_IMP_CUSTOMER_DO_INTERCO = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Customer_DO_Inv. It shares ImportPath and the
    ''' company code settings with every other import function.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_DO_INV() As Boolean
        DoTask_IMP_CUSTOMER_DO_INV = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Customer_DO_Inv
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            ' If RunProcess throws here, execution jumps to the catch handler below and the
            ' function returns False.
            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_CUSTOMER_DO_INV = True
        Catch ex As Exception
            DoTask_IMP_CUSTOMER_DO_INV = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the stock adjustment import through WMSBCSTaskRun_Import_Stock_Adjustment, with a new
    ''' run object each call.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_ADJUSTMENT() As Boolean
        DoTask_IMP_STOCK_ADJUSTMENT = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Adjustment
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_ADJUSTMENT = True
        Catch ex As Exception
            DoTask_IMP_STOCK_ADJUSTMENT = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the stock take import through WMSBCSTaskRun_Import_Stock_Take. It is independent of the
    ''' adjustment import, and the two may be called in either order.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TAKE() As Boolean
        DoTask_IMP_STOCK_TAKE = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Take
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            ' The trigger method given here is read from the property at call time, so setting it
            ' to Auto or another value beforehand applies to this import only.
            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_TAKE = True
        Catch ex As Exception
            DoTask_IMP_STOCK_TAKE = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Stock_Transfer_Ibtc. Apart from the run class,
    ''' it matches the other stock transfer imports line for line.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSFER_IBTC() As Boolean
        DoTask_IMP_STOCK_TRANSFER_IBTC = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Transfer_Ibtc
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_TRANSFER_IBTC = True
        Catch ex As Exception
            DoTask_IMP_STOCK_TRANSFER_IBTC = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Stock_Transfer_Zalvenix, setting the same
    ''' eleven values on the run before RunProcess.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSFER_ZALVENIX() As Boolean
        DoTask_IMP_STOCK_TRANSFER_ZALVENIX = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Transfer_Zalvenix
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_TRANSFER_ZALVENIX = True
        Catch ex As Exception
            DoTask_IMP_STOCK_TRANSFER_ZALVENIX = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Stock_Transfer_Wlt. Its exceptions go into the
    ''' same shared log as the other transfer imports.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSFER_WLT() As Boolean
        DoTask_IMP_STOCK_TRANSFER_WLT = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Transfer_Wlt
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_TRANSFER_WLT = True
        Catch ex As Exception
            DoTask_IMP_STOCK_TRANSFER_WLT = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Stock_Transit_Ibtc. It is unrelated to the
    ''' stock transit export above, which needs the ExportPath guard instead.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSIT_IBTC() As Boolean
        DoTask_IMP_STOCK_TRANSIT_IBTC = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Transit_Ibtc
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_TRANSIT_IBTC = True
        Catch ex As Exception
            DoTask_IMP_STOCK_TRANSIT_IBTC = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Stock_Transit_Pr, with the same unguarded flow
    ''' as the other transit imports.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSIT_PR() As Boolean
        DoTask_IMP_STOCK_TRANSIT_PR = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Transit_Pr
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_TRANSIT_PR = True
        Catch ex As Exception
            DoTask_IMP_STOCK_TRANSIT_PR = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Stock_Transit_Zalvenix; only the run class
    ''' separates it from the Ibtc and Pr transit imports.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSIT_ZALVENIX() As Boolean
        DoTask_IMP_STOCK_TRANSIT_ZALVENIX = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Stock_Transit_Zalvenix
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_STOCK_TRANSIT_ZALVENIX = True
        Catch ex As Exception
            DoTask_IMP_STOCK_TRANSIT_ZALVENIX = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the supplier GRN import through WMSBCSTaskRun_Import_Supplier_GRN, using the shared
    ''' connection and log.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_GRN() As Boolean
        DoTask_IMP_SUPPLIER_GRN = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Supplier_GRN
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_SUPPLIER_GRN = True
        Catch ex As Exception
            DoTask_IMP_SUPPLIER_GRN = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Supplier_GRTN_Rts. Like every import here, it
    ''' returns True whenever no exception escapes.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_GRTN_RTS() As Boolean
        DoTask_IMP_SUPPLIER_GRTN_RTS = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Supplier_GRTN_Rts
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_SUPPLIER_GRTN_RTS = True
        Catch ex As Exception
            DoTask_IMP_SUPPLIER_GRTN_RTS = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Supplier_PR_ORP, with the same company code
    ''' settings as the other supplier imports.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_PR_ORP() As Boolean
        DoTask_IMP_SUPPLIER_PR_ORP = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Supplier_PR_ORP
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_SUPPLIER_PR_ORP = True
        Catch ex As Exception
            DoTask_IMP_SUPPLIER_PR_ORP = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Supplier_GRN_Zalvenix_Interco, a separate run
    ''' from DoTask_IMP_SUPPLIER_GRN.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO() As Boolean
        DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Supplier_GRN_Zalvenix_Interco
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            ' No earlier task is required by this code; the call order between imports is left to
            ' the caller.
            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO = True
        Catch ex As Exception
            DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO = False
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Runs the import through WMSBCSTaskRun_Import_Customer_Invoice_Zalvenix_Interco. The
    ''' function's name shortens Invoice to INV, but the class it builds is the one named here.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO() As Boolean
        DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO = False
        Try
            Dim my_WMSBCSTaskRun = New WMSBCSTaskRun_Import_Customer_Invoice_Zalvenix_Interco
            my_WMSBCSTaskRun.pbarMaster = pbarMaster
            my_WMSBCSTaskRun.lblProgress = lblProgress
            my_WMSBCSTaskRun.SyncErrorLog = SyncErrorLog
            my_WMSBCSTaskRun.SyncBy = SyncBy
            my_WMSBCSTaskRun.AcCompanyID = AcCompanyID
            my_WMSBCSTaskRun.AcWMSBCSProjectMID = AcWMSBCSProjectMID
            my_WMSBCSTaskRun.ExportPath = ExportPath
            my_WMSBCSTaskRun.ImportPath = ImportPath
            my_WMSBCSTaskRun.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            my_WMSBCSTaskRun.WMSCompanyCode = WMSCompanyCode
            my_WMSBCSTaskRun.myDBConnection = Me.FAcDBConnection

            my_WMSBCSTaskRun.RunProcess(MySyncTriggerMethod)
            ' The final hand-off: after this call, SyncErrorLog holds the builder the caller
            ' should read for this task's messages.
            SyncErrorLog = my_WMSBCSTaskRun.SyncErrorLog
            DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO = True
        Catch ex As Exception
            DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO = False
            ' Reached only on an exception. The text is appended without the task's name, so the
            ' message alone does not show which DoTask_ call failed.
            SyncErrorLog.AppendLine(ex.Message.ToString())
        End Try
    End Function
End Class
