' Runs one data-exchange job per call between the accounting database and the warehouse side. Each
' DoTask_ function builds a fresh task-runner object, copies this manager's settings onto it, runs
' it and returns a Boolean. The settings are public properties: progress controls, error log, user
' name, company and project IDs, folder paths and trigger method. The caller fills them before
' calling, because each function reads them at call time, while the database connection is given
' once to the constructor and handed to every task. Export functions run only after the task's
' directory check on ExportPath returns True, whereas import functions skip that check and also
' forward the two WMS company-code settings. Caught exceptions are turned into log entries and a
' False result.
#Region "WMSBCS Task Manager"

''' <summary>
''' Beyond its properties, the class holds only the connection, so one instance can run several
''' DoTask_ functions in a row. Each run starts from whatever SyncErrorLog the previous run left,
''' because nothing here clears or replaces it before a call.
''' </summary>
Public Class WMSBCSTaskManager

    ''' <summary>
    ''' Defaults to Auto, so a caller that never sets it runs every task with Auto. The value is
    ''' passed unchanged to each task's RunProcess, and this class never branches on it.
    ''' </summary>
    Public Property MySyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum = SQLAccountingTaskBase.SyncTriggerMethodEnum.Auto
    ''' <summary>
    ''' Handed to each task as the same control instance; this class never reads or updates the bar
    ''' itself.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Handed to each task alongside the progress bar; this class never writes to the label
    ''' directly.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Must hold a StringBuilder before any DoTask_ call. It is given to the task, read back from
    ''' the task after RunProcess, and appended to directly in every Catch block. If it is Nothing,
    ''' the Catch line itself throws and that exception leaves the function.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    ''' <summary>
    ''' Copied onto each task as SyncBy; this class does not use it otherwise.
    ''' </summary>
    Public Property SyncBy As String

    ''' <summary>
    ''' This identifier and AcWMSBCSProjectMID are copied onto every task, export and import alike.
    ''' </summary>
    Public Property AcCompanyID As String
    Public Property AcWMSBCSProjectMID As String

    ''' <summary>
    ''' Every export function checks this folder before running; import functions copy it to the
    ''' task but never check it.
    ''' </summary>
    Public Property ExportPath As String
    ''' <summary>
    ''' Copied to every task, exports included; no DoTask_ function checks it before running.
    ''' </summary>
    Public Property ImportPath As String
    ''' <summary>
    ''' Typed as String, not Boolean, and forwarded unchanged. Only the import functions forward it,
    ''' together with WMSCompanyCode.
    ''' </summary>
    Public Property IsImportFileByWMSCompanyCode As String
    Public Property WMSCompanyCode As String

    ''' <summary>
    ''' The connection is the only constructor argument. It is stored and later assigned to
    ''' myDBConnection on every task this manager creates, so all tasks share one connection object,
    ''' which this class never opens or closes.
    ''' </summary>
    Public Sub New(ByVal paramAcDBConnection As AcDBConnection)
        FAcDBConnection = paramAcDBConnection
    End Sub

    Private FAcDBConnection As AcDBConnection

    ''' <summary>
    ''' Exports through WMSBCSTaskRun_Export_Supplier. Returns True whenever no exception is raised,
    ''' including when the export folder check fails and nothing runs. Returns False only when an
    ''' exception is caught.
    ''' </summary>
    Public Function DoTask_EXP_SUPPLIER() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Supplier
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            ' The task receives the manager's current log reference. After RunProcess, the task's
            ' reference is copied back, so both sides end up pointing at the same log.
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            ' The connection is assigned last, just before the directory check and the run, so the
            ' task is fully set up whichever branch follows.
            aTask.myDBConnection = FAcDBConnection
            ' The run happens only when the task's CheckDirectoryExist(ExportPath) returns True.
            ' Otherwise a message is logged and the function still returns True.
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                ' Reads the log back from the task. If RunProcess swapped in another
                ' StringBuilder, the manager keeps that one for the caller and for later DoTask_
                ' calls.
                SyncErrorLog = aTask.SyncErrorLog

            Else
                ' Written through the task's property, which was set from this manager's log
                ' above. Append adds no line break, so the next entry written to the log continues
                ' on the same line.
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ' Reached on both branches, so a skipped export reports the same success as one that
            ' ran.
            ret = True

        Catch ex As Exception
            ret = False
            ' Only the exception message is kept, followed by a line break; the exception type and
            ' stack trace are not logged.
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Customer. Example: if the
    ''' task's check on ExportPath returns False, the log gains one "Export File Directory not
    ''' found" entry, RunProcess is never called, and the function returns True.
    ''' </summary>
    Public Function DoTask_EXP_CUSTOMER() As Boolean
        Dim ret As Boolean = False

        Try
            ' A new task object is made per call. Apart from the shared log and connection,
            ' nothing from an earlier customer export carries over.
            Dim aTask As New WMSBCSTaskRun_Export_Customer
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ' Also reached when the task constructor or any property assignment above throws, not
            ' only when RunProcess fails.
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Location.
    ''' </summary>
    Public Function DoTask_EXP_LOCATION() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Location
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                ' The trigger method the caller set is passed through unchanged; this function
                ' adds no choice of its own.
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Stock. DoTask_EXP_STOCK_FULL
    ''' differs from it only in the task class it creates.
    ''' </summary>
    Public Function DoTask_EXP_STOCK() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Stock
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            ' ImportPath is copied for exports too, although this function only checks ExportPath.
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow, using WMSBCSTaskRun_Export_Stock_Full. Calling it after DoTask_EXP_STOCK on the
    ''' same manager appends to the log left by that call, since SyncErrorLog is not cleared between
    ''' calls.
    ''' </summary>
    Public Function DoTask_EXP_STOCK_FULL() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Stock_Full
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Purchase_Order.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_ORDER() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Purchase_Order
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                ' The message text is fixed and does not include the path, so the log does not
                ' show which ExportPath value was checked.
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow, using WMSBCSTaskRun_Export_Purchase_Order_Void. This class sets no order between
    ''' this call and the purchase-order export; the caller decides which runs first.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_ORDER_VOID() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Purchase_Order_Void
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ' A False return always means an exception was caught here, and the log then holds its
            ' message.
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Stock_Transit.
    ''' </summary>
    Public Function DoTask_EXP_STOCK_TRANSIT() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Stock_Transit
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            ' CheckDirectoryExist is called on the task after every property, including the
            ' connection, has been assigned.
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Purchase_Requisition.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_REQUISITION() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Purchase_Requisition
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                ' The copy-back happens only when RunProcess returns normally. If it throws, the
                ' manager keeps the log reference it had before the call, and the Catch block
                ' appends to that one.
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow, using WMSBCSTaskRun_Export_Purchase_Requisition_Void.
    ''' </summary>
    Public Function DoTask_EXP_PURCHASE_REQUISITION_VOID() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Purchase_Requisition_Void
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Sales_Order.
    ''' </summary>
    Public Function DoTask_EXP_SALES_ORDER() As Boolean
        Dim ret As Boolean = False

        Try
            ' Both progress controls are handed over before the run, so any progress the task
            ' shows goes to the caller's controls. This function blocks until RunProcess returns.
            Dim aTask As New WMSBCSTaskRun_Export_Sales_Order
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow, using WMSBCSTaskRun_Export_Sales_Order_Void.
    ''' </summary>
    Public Function DoTask_EXP_SALES_ORDER_VOID() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Sales_Order_Void
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow as DoTask_EXP_SUPPLIER, using WMSBCSTaskRun_Export_Customer_Credit_Note.
    ''' </summary>
    Public Function DoTask_EXP_CUSTOMER_CREDIT_NOTE() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Customer_Credit_Note
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same flow, using WMSBCSTaskRun_Export_Customer_Invoice; this is the last of the export
    ''' functions, and the import functions follow.
    ''' </summary>
    Public Function DoTask_EXP_CUSTOMER_INVOICE() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Export_Customer_Invoice
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.myDBConnection = FAcDBConnection
            If aTask.CheckDirectoryExist(ExportPath) = True Then
                aTask.RunProcess(MySyncTriggerMethod)
                SyncErrorLog = aTask.SyncErrorLog

            Else
                aTask.SyncErrorLog.Append("Export File Directory not found")

            End If

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Imports through WMSBCSTaskRun_Import_Customer_Credit_Note. Unlike the export functions,
    ''' there is no directory check: RunProcess runs on every call that reaches it, and the function
    ''' returns True unless an exception is caught.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_CREDIT_NOTE() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Customer_Credit_Note
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            ' ExportPath is copied here too, although import functions never check it.
            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            ' Only import tasks receive the two WMS company-code settings, and both are copied as
            ' the strings the caller set.
            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            ' Runs even when ImportPath is empty or names a missing folder, since nothing here
            ' checks it first. Any such problem can surface only as an exception or as entries the
            ' task writes to the log.
            aTask.RunProcess(MySyncTriggerMethod)
            ' The log is copied back the same way as in the export functions.
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using
    ''' WMSBCSTaskRun_Import_Customer_DO_Interco.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_DO_INTERCO() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Customer_DO_Interco
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using WMSBCSTaskRun_Import_Customer_DO_Inv.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_DO_INV() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Customer_DO_Inv
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ' True only means no exception reached this function. Problems the task recorded in
            ' the log without throwing still give True, so callers must read SyncErrorLog to see
            ' them.
            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using WMSBCSTaskRun_Import_Stock_Adjustment.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_ADJUSTMENT() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Adjustment
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            ' Every import function assigns settings in the same order: controls and log,
            ' identifiers, paths, company code, then the connection. RunProcess comes only after
            ' all of them.
            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using WMSBCSTaskRun_Import_Stock_Take.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TAKE() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Take
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ' Any exception type ends up here with the same False result, including one raised
            ' while the task object is created.
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using
    ''' WMSBCSTaskRun_Import_Stock_Transfer_Ibtc.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSFER_IBTC() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Transfer_Ibtc
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            ' The task object is not kept once the function ends; only the log reference read back
            ' here outlives the call.
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, with
    ''' WMSBCSTaskRun_Import_Stock_Transfer_Zalvenix.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSFER_ZALVENIX() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Transfer_Zalvenix
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            ' This task gets the same connection object as every other task of this manager, and
            ' the function neither opens nor closes it.
            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using
    ''' WMSBCSTaskRun_Import_Stock_Transfer_Wlt.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSFER_WLT() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Transfer_Wlt
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using
    ''' WMSBCSTaskRun_Import_Stock_Transit_Ibtc.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSIT_IBTC() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Transit_Ibtc
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using WMSBCSTaskRun_Import_Stock_Transit_Pr.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSIT_PR() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Transit_Pr
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            ' The trigger method is read from the manager at this moment, so changing
            ' MySyncTriggerMethod between calls affects only later calls.
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, with
    ''' WMSBCSTaskRun_Import_Stock_Transit_Zalvenix.
    ''' </summary>
    Public Function DoTask_IMP_STOCK_TRANSIT_ZALVENIX() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Stock_Transit_Zalvenix
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            ' After this assignment, the manager's log is whatever the task holds, and the next
            ' DoTask_ call hands that object to its own task.
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using WMSBCSTaskRun_Import_Supplier_GRN.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_GRN() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Supplier_GRN
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using WMSBCSTaskRun_Import_Supplier_GRTN_Rts.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_GRTN_RTS() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Supplier_GRTN_Rts
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, using WMSBCSTaskRun_Import_Supplier_PR_ORP.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_PR_ORP() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Supplier_PR_ORP
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, with
    ''' WMSBCSTaskRun_Import_Supplier_GRN_Zalvenix_Interco.
    ''' </summary>
    Public Function DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Supplier_GRN_Zalvenix_Interco
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            ' The company-code setting and code are forwarded unchanged; this class does not test
            ' either value before the run.
            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Same steps as DoTask_IMP_CUSTOMER_CREDIT_NOTE, with
    ''' WMSBCSTaskRun_Import_Customer_Invoice_Zalvenix_Interco.
    ''' </summary>
    Public Function DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO() As Boolean
        Dim ret As Boolean = False

        Try
            Dim aTask As New WMSBCSTaskRun_Import_Customer_Invoice_Zalvenix_Interco
            aTask.pbarMaster = pbarMaster
            aTask.lblProgress = lblProgress
            aTask.SyncErrorLog = SyncErrorLog
            aTask.SyncBy = SyncBy

            aTask.AcCompanyID = AcCompanyID
            aTask.AcWMSBCSProjectMID = AcWMSBCSProjectMID

            aTask.ExportPath = ExportPath
            aTask.ImportPath = ImportPath

            aTask.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
            aTask.WMSCompanyCode = WMSCompanyCode

            ' As in every import function, this is the last assignment before RunProcess, so the
            ' task has its connection when the run starts.
            aTask.myDBConnection = FAcDBConnection
            aTask.RunProcess(MySyncTriggerMethod)
            SyncErrorLog = aTask.SyncErrorLog

            ret = True

        Catch ex As Exception
            ret = False
            ' A caught exception leaves any entries the task wrote before failing in place, with
            ' its message appended after them.
            SyncErrorLog.AppendLine(ex.Message.ToString)

        End Try

        Return ret

    End Function

End Class

#End Region
