' Shared base for warehouse-interface sync tasks: it runs a fixed before, sync and after sequence,
' records each run in the database, and offers helpers that subclasses call while exporting or
' importing files. RunProcess resets SyncErrorLog and the trigger method. DoProcess_BeforeRun then
' stamps SyncStartDate and sets SyncStatus to Success, the overridable DoSyncData does the real
' work, and DoProcess_AfterRun stamps SyncEndDate and writes the run log. SyncStatus and
' SyncErrorLog are the shared state: the run-log, task-log and last-sync helpers turn the status
' to Failed and append the message, while the existence and price lookups swallow errors and
' return False or zero. Every database helper opens its own SqlConnection from myDBConnection and
' closes it in Finally, so myDBConnection must be set before any of them runs.
Imports System.Data.SqlClient
Imports System.IO

Imports SmartAccLibrary
Imports Microsoft.VisualBasic.Logging

Public Class WMSBCSTaskBase
    ''' <summary>
    ''' The database always receives these members by name through ToString, never by number, so
    ''' renaming a member changes the key sent to the stored procedures and queries. GetFileName
    ''' also compares against the name WMSBCS_EXP_STOCK_FULL as text.
    ''' </summary>
    Public Enum WMSBCSTaskEnum
        WMSBCS_EXP_SUPPLIER = 1
        WMSBCS_EXP_CUSTOMER = 2
        WMSBCS_EXP_LOCATION = 3
        WMSBCS_EXP_STOCK = 4
        WMSBCS_EXP_STOCK_FULL = 5
        WMSBCS_EXP_PURCHASE_ORDER = 6
        WMSBCS_EXP_PURCHASE_ORDER_VOID = 7
        WMSBCS_EXP_STOCK_TRANSIT = 8
        WMSBCS_EXP_PURCHASE_REQUISITION = 9
        WMSBCS_EXP_PURCHASE_REQUISITION_VOID = 10
        WMSBCS_EXP_SALES_ORDER = 11
        WMSBCS_EXP_SALES_ORDER_VOID = 12
        WMSBCS_EXP_CUSTOMER_CREDIT_NOTE = 13
        WMSBCS_EXP_CUSTOMER_INVOICE = 14
        WMSBCS_IMP_SUPPLIER_GRN = 15
        WMSBCS_IMP_CUSTOMER_CREDIT_NOTE = 16
        WMSBCS_IMP_STOCK_TRANSFER_IBTC = 17
        WMSBCS_IMP_STOCK_TRANSIT_IBTC = 18
        WMSBCS_IMP_STOCK_TRANSIT_PR = 19
        WMSBCS_IMP_CUSTOMER_DO_INTERCO = 20
        WMSBCS_IMP_SUPPLIER_GRTN_RTS = 21
        WMSBCS_IMP_CUSTOMER_DO_INV = 22
        WMSBCS_IMP_STOCK_TRANSFER_WLT = 23
        WMSBCS_IMP_STOCK_ADJUSTMENT = 24
        WMSBCS_IMP_STOCK_TAKE = 25
        WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX = 26
        WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX = 27
        WMSBCS_IMP_SUPPLIER_PR_ORP = 28
        WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO = 29
        WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO = 30
    End Enum

    Public Enum SyncTriggerMethodEnum
        Auto = 0
        Manual = 1
    End Enum

    Public Enum SyncStatusEnum
        Success = 0
        Failed = 1
    End Enum

    ''' <summary>
    ''' Picks the subfolder that MoveFile uses: Processed goes to "Processed", Err goes to "Error".
    ''' </summary>
    Public Enum TaskStatus
        Processed = 0
        Err = 1
    End Enum
    ''' <summary>
    ''' Must be assigned before any database helper is called, because each helper builds a new
    ''' SqlConnection from its DBConnectionString.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection
    Public Property AcWMSBCSProjectMID As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' Sent as the enum member name to the log procedures and the file-name query, and it selects
    ''' the FULL-stock naming branch in GetFileName.
    ''' </summary>
    Public Property AcWMSBCSTaskMID As WMSBCSTaskEnum

    ''' <summary>
    ''' SyncTriggerMethod, SyncStatus and SyncBy are written to the run log as text. SyncStatus
    ''' starts each run as Success and only the catch blocks set it to Failed.
    ''' </summary>
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    ''' <summary>
    ''' Recreated at the start of every RunProcess, so messages never carry over between runs.
    ''' Helpers check it for Nothing because they can also be called outside RunProcess.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property SyncBy As String
    ''' <summary>
    ''' Set by DoProcess_BeforeRun. DoUpdateProcessLog and AddToTaskLog read it, so calling them
    ''' before a run sends the default Date value.
    ''' </summary>
    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date

    ''' <summary>
    ''' Both controls are optional. SetProgressText does nothing when lblProgress is Nothing, so the
    ''' class can run without a form.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    Public Property ExportPath As String
    ''' <summary>
    ''' MoveFile joins this path directly with the status folder name, so it has to end with a path
    ''' separator, for example "C:\Imp\" gives "C:\Imp\Processed\".
    ''' </summary>
    Public Property ImportPath As String

    Public Property IsImportFileByWMSCompanyCode As String
    Public Property WMSCompanyCode As String

    ''' <summary>
    ''' Default messages that subclasses can report when a run finds nothing to move. They are not
    ''' used by the methods here.
    ''' </summary>
    Public Property Err_Msg_Export As String = "No records found to be exported"
    Public Property Err_Msg_Import As String = "No records found to be imported"


    ''' <summary>
    ''' Template entry point; subclasses override DoSyncData rather than this. The step order
    ''' matters: the error log must exist before any helper appends to it, and the end time and log
    ''' row are written only after the sync work returns.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New System.Text.StringBuilder

        SyncTriggerMethod = paramSyncTriggerMethod

        Me.DoProcess_BeforeRun()

        Me.DoSyncData()

        Me.DoProcess_AfterRun()
    End Sub

    ''' <summary>
    ''' Success is the starting assumption for each run; any later failure overwrites it.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now
        SyncStatus = SyncStatusEnum.Success
        SetProgressText("Process start...")
    End Sub

    ''' <summary>
    ''' Empty by design at this level; each concrete task supplies its export or import logic here.
    ''' </summary>
    Protected Overridable Sub DoSyncData()
    End Sub

    ''' <summary>
    ''' The end time has to be set before DoUpdateProcessLog, because that method sends SyncEndDate.
    ''' A failure while writing the log marks the status Failed, but that status is not written
    ''' again.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now

        Me.DoUpdateProcessLog()
        SetProgressText("Process completed.")
    End Sub

    ''' <summary>
    ''' Application.DoEvents lets the label repaint while a long synchronous sync keeps the UI
    ''' thread busy.
    ''' </summary>
    Protected Sub SetProgressText(paramText As String)
        If lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Writes one run record through a stored procedure with a ten-minute timeout. SyncErrorLog
    ''' must not be Nothing here, because its text is read while the parameters are built.
    ''' </summary>
    Protected Sub DoUpdateProcessLog()
        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand("pfSetAcWMSBCSProjectTaskAsProcessLog", mySQLConn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600

            With cmd.Parameters
                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)

                ' LastSyncDate receives the start time rather than the end time, the same value
                ' that is sent as SyncStartTime.
                .AddWithValue("LastSyncDate", SyncStartDate)

                .AddWithValue("SyncStartTime", SyncStartDate)
                .AddWithValue("SyncEndTime", SyncEndDate)
                .AddWithValue("SyncStatus", SyncStatus.ToString)
                .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString)
                .AddWithValue("SyncBy", SyncBy)
                .AddWithValue("SyncLog", SyncErrorLog.ToString)
            End With

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' A failure here only changes in-memory state; the caller still sees the sub return
            ' normally.
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySQLConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the last sync time recorded for this project and task. If no row comes back, or the
    ''' query fails, the far-future default is returned, so a caller filtering for records changed
    ''' after this date gets none.
    ''' </summary>
    Public Function GetLastSyncDateByType() As Date
        Dim paramLastSyncDate As Date = New Date(3000, 1, 1)

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("pfGetAcWMSBCSProjectTaskAsLastSyncDateByID", mySQLConn)

                dataAdapter.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                With dataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                    .AddWithValue("@AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                End With

                Dim dt As New DataTable
                dataAdapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    ' Only the first row is read; a DBNull value would throw, which the catch
                    ' turns into a Failed status and the default date.
                    paramLastSyncDate = Convert.ToDateTime(dt.Rows(0)("LastSyncDate"))
                End If
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            mySQLConn.Close()
        End Try

        Return paramLastSyncDate
    End Function

    ''' <summary>
    ''' Builds the file name from the task's FileFormatFileName template, whose date-time format
    ''' sits between braces. For a template of "STOCK_{yyyyMMdd}.csv" the result is "STOCK_" plus
    ''' the current time formatted as yyyyMMdd plus ".csv". It returns an empty string if no task
    ''' row exists or anything throws.
    ''' </summary>
    Public Function GetFileName(Optional paramDocumentNo As String = "") As String
        Dim paramFileName As String = String.Empty
        Dim rawFileName As String = String.Empty
        Dim dateTimeFormatString As String = String.Empty
        Dim formattedDateTimeInString As String = String.Empty

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            ' The SUBSTRING takes only the text between the first "{" and the first "}", so a
            ' template holds one date-time placeholder.
            Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT FileFormatFileName, SUBSTRING(FileFormatFileName, CHARINDEX('{', FileFormatFileName) + 1, (CHARINDEX('}', FileFormatFileName) - 1 - CHARINDEX('{', FileFormatFileName))) AS DateTimeFormat FROM AcWMSBCSTaskM WHERE AcWMSBCSTaskMID = @AcWMSBCSTaskMID", mySQLConn)

                dataAdapter.SelectCommand.CommandType = CommandType.Text
                With dataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                End With

                Dim dt As New DataTable
                dataAdapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow = dt.Rows(0)

                    ' Removing the braces leaves the format text in place, for example
                    ' "STOCK_yyyyMMdd.csv", so the format string itself can be replaced further
                    ' down.
                    rawFileName = System.Text.RegularExpressions.Regex.Replace(dr("FileFormatFileName").ToString, "[{}]", String.Empty)
                    dateTimeFormatString = dr("DateTimeFormat").ToString

                    formattedDateTimeInString = Now.ToString(dateTimeFormatString)

                    If paramDocumentNo <> String.Empty Then
                        ' For the full-stock export the document number goes before the first dot.
                        ' For every other task it is appended to the timestamp. With template
                        ' "{yyyyMMdd}_STOCK.csv" and document "D1", full stock gives
                        ' "<time>_STOCK_D1.csv" while other tasks give "<time>_D1_STOCK.csv".
                        If AcWMSBCSTaskMID.ToString = "WMSBCS_EXP_STOCK_FULL" Then
                            ' Only the first two dot-separated parts are kept, so text after a
                            ' second dot is dropped. A name without a dot throws on the second
                            ' index, and the caught exception leaves the result empty.
                            Dim rawFileNameSplit As String() = rawFileName.Split("."c)
                            rawFileName = $"{rawFileNameSplit(0).ToString}_{paramDocumentNo}.{rawFileNameSplit(1).ToString}"
                        Else
                            formattedDateTimeInString = $"{formattedDateTimeInString}_{paramDocumentNo}"
                        End If
                    End If
                    ' String.Replace swaps every occurrence of the format text, not just the one
                    ' that came from the braces.
                    paramFileName = rawFileName.Replace(dateTimeFormatString, formattedDateTimeInString)
                End If
            End Using
        Catch ex As Exception

        Finally
            mySQLConn.Close()
        End Try

        Return paramFileName
    End Function

    ''' <summary>
    ''' An empty path is reported as not existing without touching the file system.
    ''' </summary>
    Public Function CheckDirectoryExist(paramFilePath As String) As Boolean
        Dim paramDirectoryExist As Boolean = False
        If paramFilePath <> String.Empty Then
            Dim targetDirectory As DirectoryInfo = New DirectoryInfo(paramFilePath)
            paramDirectoryExist = targetDirectory.Exists
        End If
        Return paramDirectoryExist
    End Function

    ''' <summary>
    ''' Moves an imported file into ImportPath plus "Processed\" or "Error\", keeping its file name
    ''' and creating the folder on first use. The move throws if a file with that name is already
    ''' there, and nothing here catches it.
    ''' </summary>
    Public Sub MoveFile(paramOldFilePath As String, paramStatus As TaskStatus)
        Dim statusFolder As String = "Processed"
        If paramStatus = TaskStatus.Err Then statusFolder = "Error"

        Dim importFolder As String = $"{ImportPath}{statusFolder}\"
        Dim folderExist As Boolean = New DirectoryInfo(importFolder).Exists
        If folderExist = False Then
            My.Computer.FileSystem.CreateDirectory(importFolder)
            ' The existence check is repeated so the move is skipped if the folder still could not
            ' be created.
            folderExist = New DirectoryInfo(importFolder).Exists
        End If

        If folderExist Then
            Dim newFileName As String = Path.GetFileName(paramOldFilePath)
            importFolder = $"{importFolder}{newFileName}"

            My.Computer.FileSystem.MoveFile(paramOldFilePath, importFolder)
        End If
    End Sub

    Public Function StringSplit(paramString As String) As String()
        Dim paramVat As String() = paramString.Split(";"c)
        For i = 0 To paramVat.Length - 1
            MsgBox(paramVat(i))
        Next

        Return paramVat
    End Function

    ''' <summary>
    ''' True when a stock and UOM pair is set up for the current AcCompanyID. Any query error is
    ''' swallowed and reads as False.
    ''' </summary>
    Public Function IsStockExist(paramStockID As String, paramStockUOMID As String) As Boolean
        Dim result As Boolean = False

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT 1 AS Result FROM AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", mySQLConn)

                dataAdapter.SelectCommand.CommandType = CommandType.Text
                With dataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcStockID", paramStockID)
                    .AddWithValue("@AcStockUOMID", paramStockUOMID)
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim dt As New DataTable
                dataAdapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    result = True
                End If
            End Using
        Catch ex As Exception

        Finally
            mySQLConn.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Checks the warehouse-interface location table, AcWMSBCSLocation, whereas IsLocationExist
    ''' checks AcLocation. Both are scoped to AcCompanyID and return False on error.
    ''' </summary>
    Public Function IsWarehouseExist(paramLocationID As String) As Boolean
        Dim result As Boolean = False

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT 1 AS Result FROM AcWMSBCSLocation WHERE AcLocationID = @AcLocationID AND AcCompanyID = @AcCompanyID", mySQLConn)

                dataAdapter.SelectCommand.CommandType = CommandType.Text
                With dataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcLocationID", paramLocationID)
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim dt As New DataTable
                dataAdapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    result = True
                End If
            End Using
        Catch ex As Exception

        Finally
            mySQLConn.Close()
        End Try

        Return result
    End Function

    Public Function IsLocationExist(paramLocationID As String) As Boolean
        Dim result As Boolean = False

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT 1 AS Result FROM AcLocation WHERE AcLocationID = @AcLocationID AND AcCompanyID = @AcCompanyID", mySQLConn)

                dataAdapter.SelectCommand.CommandType = CommandType.Text
                With dataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcLocationID", paramLocationID)
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim dt As New DataTable
                dataAdapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    result = True
                End If
            End Using
        Catch ex As Exception

        Finally
            mySQLConn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns StockCost for the stock, UOM and company. It gives 0 when no row matches, and also
    ''' when the value is DBNull, because CDec then throws into the empty catch.
    ''' </summary>
    Public Function GetStockCost(paramStockID As String, paramStockUOMID As String) As Decimal
        Dim paramCost As Decimal = 0

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT StockCost FROM AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", mySQLConn)

                dataAdapter.SelectCommand.CommandType = CommandType.Text
                With dataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcStockID", paramStockID)
                    .AddWithValue("@AcStockUOMID", paramStockUOMID)
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim dt As New DataTable
                dataAdapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    paramCost = CDec(dt.Rows(0)("StockCost"))
                End If
            End Using
        Catch ex As Exception

        Finally
            mySQLConn.Close()
        End Try

        Return paramCost
    End Function

    ''' <summary>
    ''' Same lookup pattern as GetStockCost, but reads StockPrice1, with the same zero result for a
    ''' missing row, DBNull or any error.
    ''' </summary>
    Public Function GetItemPrice(paramStockID As String, paramStockUOMID As String) As Decimal
        Dim paramItemPrice As Decimal = 0

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT StockPrice1 FROM AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", mySQLConn)

                dataAdapter.SelectCommand.CommandType = CommandType.Text
                With dataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcStockID", paramStockID)
                    .AddWithValue("@AcStockUOMID", paramStockUOMID)
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim dt As New DataTable
                dataAdapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    paramItemPrice = CDec(dt.Rows(0)("StockPrice1"))
                End If
            End Using
        Catch ex As Exception

        Finally
            mySQLConn.Close()
        End Try

        Return paramItemPrice
    End Function
    ''' <summary>
    ''' A write failure marks the run Failed and goes to SyncErrorLog; a missing task log row does
    ''' not stop the sync.
    ''' </summary>
    Public Sub AddToTaskLog(paramFileName As String, paramRecordPresented As Integer, paramRecordProcessed As Integer, paramRecordRejected As Integer, paramRecordLog As String, paramProcessedFileContent As String)
        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            mySQLConn.Open()

            Dim sqlcmd As SqlCommand = New SqlCommand("pfAcWMSBCSProjectTaskLogMAddNewUpdateExists", mySQLConn)
            sqlcmd.CommandType = CommandType.StoredProcedure
            sqlcmd.CommandTimeout = 600

            With sqlcmd.Parameters
                .AddWithValue("AcWMSBCSProjectMID", Me.AcWMSBCSProjectMID)
                .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                .AddWithValue("AcCompanyID", AcCompanyID)

                ' ProcessDate and ProcessStartTime both come from the run's start, while
                ' ProcessEndTime is taken at each call, so several files logged in one run share a
                ' start but differ in end time.
                .AddWithValue("ProcessDate", SyncStartDate)
                .AddWithValue("ProcessStartTime", SyncStartDate)
                .AddWithValue("ProcessEndTime", Date.Now)

                .AddWithValue("ProcessedFileName", paramFileName)
                .AddWithValue("RecordPresented", paramRecordPresented)
                .AddWithValue("RecordProcessed", paramRecordProcessed)
                .AddWithValue("RecordRejected", paramRecordRejected)

                .AddWithValue("RecordLog", paramRecordLog)

                .AddWithValue("ProcessedFileContent", paramProcessedFileContent)

                ' Every task-log row is attributed to this fixed user ID rather than to SyncBy.
                .AddWithValue("AcUserID", "PROCESS MANAGER")
            End With

            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            mySQLConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Formats one rejection line, for example "bad qty" and " L1 " give "ERROR: bad qty | L1". A
    ''' Nothing record log throws on Trim.
    ''' </summary>
    Public Function ErrorLog(paramErrorLog As String, paramRecordLog As String) As String
        Dim ReturnLog As String = String.Empty

        Dim FinalLog As String = $"ERROR: {paramErrorLog} | {paramRecordLog.Trim}"
        Return FinalLog
    End Function

    ''' <summary>
    ''' Returns True only when the document line still has a balance at least equal to the requested
    ''' quantity. paramDocType must be one of the four listed document-type strings to pick the
    ''' match table.
    ''' </summary>
    Public Function CheckBalanceQuantity(paramDocType As String,
                                         paramDocNum As String,
                                         paramLineNum As Integer,
                                         paramQuantity As Decimal) As Boolean
        Dim IsValid As Boolean = True

        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        ' The connection is opened before the Try and the Try has no Catch, so connection and
        ' query errors propagate to the caller instead of being logged.
        mySQLConn.Open()
        Try

        Dim sqlScript As String = String.Empty
        If paramDocType = "Purchase Requisition" Then
            sqlScript = "SELECT 1 AS Result FROM AcSupPurchaseOrderReqMatchH WHERE DocumentNo = @DocumentNo#s AND DocumentItemNo = @DocumentItemNo#n AND BalanceQuantity >= @BalanceQuantity#n"
        ElseIf paramDocType = "Stock Transit" Then
            sqlScript = "SELECT 1 AS Result FROM AcStockTransitMatchH WHERE DocumentNo = @DocumentNo#s AND DocumentItemNo = @DocumentItemNo#n AND BalanceQuantity >= @BalanceQuantity#n"
        ElseIf paramDocType = "Purchase Order" Then
            sqlScript = "SELECT 1 AS Result FROM AcSupPurchaseOrderMatchH WHERE DocumentNo = @DocumentNo#s AND DocumentItemNo = @DocumentItemNo#n AND BalanceQuantity >= @BalanceQuantity#n"
        ElseIf paramDocType = "Sales Order" Then
            sqlScript = "SELECT 1 AS Result FROM AcCusSalesOrderMatchH WHERE DocumentNo = @DocumentNo#s AND DocumentItemNo = @DocumentItemNo#n AND BalanceQuantity >= @BalanceQuantity#n"
        End If


        ' The parameters are merged into the SQL text by SymeTra.GenerateScript, and that
        ' generated text is run as a plain command with no SqlParameters.
        Dim mySymeTra As SymeTra = New SymeTra(sqlScript)
        mySymeTra.SetParameter("DocumentNo", paramDocNum, True)
        mySymeTra.SetParameter("DocumentItemNo", paramLineNum)
        mySymeTra.SetParameter("BalanceQuantity", paramQuantity)

        Dim execScript As String = mySymeTra.GenerateScript(False)

        Using dataAdapter As SqlDataAdapter = New SqlDataAdapter(execScript, mySQLConn)
            dataAdapter.SelectCommand.CommandType = CommandType.Text

            Dim dt As DataTable = New DataTable
            dataAdapter.Fill(dt)

            ' No matching row means the line is missing or its balance is below paramQuantity, so
            ' the check fails.
            If dt.Rows.Count = 0 Then ' It means no record found from the above SELECT
                IsValid = False
            End If
        End Using

        Finally
            mySQLConn.Close()
        End Try
        Return IsValid
    End Function
    ''' <summary>
    ''' Rounds to two decimals with halves going away from zero: 2.345 gives 2.35 and -2.345 gives
    ''' -2.35, where the default banker's rounding would give 2.34.
    ''' </summary>
    Public Function DoRoundOffPrice(paramPrice As Decimal) As Decimal
        Dim RoundOffPrice = Math.Round(paramPrice, 2, MidpointRounding.AwayFromZero)

        Return RoundOffPrice
    End Function
    ''' <summary>
    ''' Returns the procedure name configured for a task and data source, or the supplied default
    ''' when no row exists. It chooses CustomScriptName only when IsCustom is exactly "Y", otherwise
    ''' SystemScriptName. Errors are not caught and reach the caller.
    ''' </summary>
    Protected Function GetWMSTaskStoredProcName(paramAcWMSBCSTaskMID As String, paramDataSourceName As String, paramDefaultStoredProcName As String) As String
        Dim mySQLConn As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        mySQLConn.Open()

        Dim paramStoredProcName As String = paramDefaultStoredProcName
        Try

        Dim mySymeTra As SymeTra = New SymeTra("EXEC pfGetAcWMSBCSTaskScript @AcWMSBCSTaskMID#s, @DataSourceName#s")
        mySymeTra.SetParameter("AcWMSBCSTaskMID", paramAcWMSBCSTaskMID, True)
        mySymeTra.SetParameter("DataSourceName", paramDataSourceName, True)

        Dim sqlScript As String = mySymeTra.GenerateScript(False)

        Using dataAdapter As SqlDataAdapter = New SqlDataAdapter(sqlScript, mySQLConn)
            dataAdapter.SelectCommand.CommandType = CommandType.Text

            Dim dt As DataTable = New DataTable
            dataAdapter.Fill(dt)

            If dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                If dr("IsCustom").ToString.Equals("Y") Then
                    paramStoredProcName = dr("CustomScriptName").ToString
                Else
                    paramStoredProcName = dr("SystemScriptName").ToString
                End If
            End If
        End Using

        Finally
            mySQLConn.Close()
        End Try
        Return paramStoredProcName
    End Function

End Class
