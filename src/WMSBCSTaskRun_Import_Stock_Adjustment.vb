' Reads every *.adj file in the import folder, checks it line by line against the database, and
' saves each accepted file as one stock adjustment master with its detail rows, then posts it.
' DoSyncData drives the run on one open connection, and the lookup helpers share that connection.
' Header fields fill one master object per file, while detail rows are only collected as generated
' script text. Nothing is written until the file's last line has passed; then AddToDocumentMaster,
' the detail batch and the posting call run in that order inside one transaction. A file with any
' error is logged with its own messages and moved with the Err status; a saved file is moved with
' the Processed status.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data
Imports SmartAccLibrary.myConnector

''' <summary>
''' Imports each *.adj file as one stock adjustment. The first non-empty line holds the header and
''' is also the first detail line. Every line is split on ";" and needs at least 12 fields,
''' otherwise the file fails.
''' </summary>
Public Class WMSBCSTaskRun_Import_Stock_Adjustment

    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Shared by DoSyncData and every lookup helper, so the helpers can only be called while
    ''' DoSyncData holds it open.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' These default procedure names are passed to GetWMSTaskStoredProcName as its third argument
    ''' and are replaced by its result at the start of each run.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportStockAdjustmentM"
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportStockAdjustmentD"
    ''' <summary>
    ''' Set only while one file is being saved, so that AddToDocumentMaster can enlist its command
    ''' in the same transaction as the detail batch and the posting call.
    ''' </summary>
    Private myTransaction As SqlTransaction

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' This task id is used as text when the procedure names are looked up.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_STOCK_ADJUSTMENT
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' A new connection is opened on each run and closed in the outer Finally, even when a file
        ' throws.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        'Get Stored Proc Name settings
        Dim strParamType As String = "MasterData"
        Dim strParamType2 As String = "DetailData"
        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strParamType, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strParamType2, strStoreProcName_DetailData)

        ' Only the top folder is searched, so files in subfolders are never imported.
        Dim allFiles As String() = System.IO.Directory.GetFiles(ImportPath, "*.adj", IO.SearchOption.TopDirectoryOnly)

        ' An empty folder still produces one task log entry with zero counts and no file name.
        If allFiles.Length = 0 Then
            AddToTaskLog(String.Empty, allFiles.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        Dim bolHasInvalid As Boolean = False
        Dim sbf As New System.Text.StringBuilder

        For Each strFileName As String In allFiles
            ' SyncErrorLog accumulates across files, so this offset is recorded to let each file's
            ' log entry hold only its own messages. For example, if 40 characters were logged for
            ' earlier files, ToString(40, Length - 40) returns just this file's text.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length
            bolHasInvalid = False
            ' The buffer and flag are reset so that one rejected file cannot block or leak rows
            ' into the next.
            sbf = New System.Text.StringBuilder

            SetProgressText("Import Stock Adjustment...")

            Dim intCounter As Integer = 0
            ' Blank lines are counted here too, so the progress maximum and the logged row total
            ' include them.
            Dim intTotalRow As Integer = System.IO.File.ReadAllLines(strFileName).Length

            pbarMaster.Properties.Maximum = intTotalRow
            pbarMaster.Position = 0

            Dim myLineReader As New System.IO.StreamReader(strFileName, System.Text.Encoding.UTF8)
            Dim strLine As String
            Dim intLine As Integer = 1

            strLine = myLineReader.ReadLine()

            ' One master object per file: its header fields come from the first non-empty line,
            ' and its totals grow as each detail line passes.
            Dim myStockAdj As New AcStockAdjustmentM

            Do Until strLine Is Nothing

                intCounter += 1
                'Allows you to use other applications while current 
                SetProgressText($"Import Stock Adjustment [{intCounter.ToString} / {intTotalRow.ToString}]...")
                pbarMaster.Position += 1
                Application.DoEvents()

                If strLine = String.Empty Then
                    ' While the header has not been read yet, intLine stays at 1, so the first
                    ' non-empty line is always the one treated as the header.
                    If intLine <> 1 Then intLine += 1
                    strLine = myLineReader.ReadLine()
                Else
                    Dim arrLine As String() = strLine.Split(";")

                    ' A line needs at least 12 fields. A shorter one, header line included, fails
                    ' the file instead of throwing.
                    If arrLine.Length < 12 Then
                        bolHasInvalid = True
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine($"Incorrect number of fields: {arrLine.Length}")
                    ElseIf intLine = 1 Then
                        ' After the header fields are read, the same line falls through and is
                        ' also processed as a detail line.
                        With myStockAdj
                            ' Header fields are 0 to 5 plus field 11. Fields 6 to 10 belong only
                            ' to the detail part of the line.
                            .DocumentType = arrLine(0).ToString
                            .AdjNo = arrLine(1).ToString
                            .WarehouseCode = arrLine(2).ToString
                            .CompanyCode = arrLine(3).ToString
                            Dim myCultureInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                            ' The date must be exactly 14 digits, from year down to seconds. Any
                            ' other form fails the parse.
                            If Not Date.TryParseExact(arrLine(4).ToString,
                                                      "yyyyMMddHHmmss",
                                                      myCultureInfo,
                                                      Globalization.DateTimeStyles.None,
                                                      .AdjDt) Then

                                ' A fallback value is stored and the file is marked invalid. The
                                ' remaining header checks still run, so all header errors are
                                ' logged together before the file is rejected.
                                .AdjDt = New Date(1899, 1, 1)
                                bolHasInvalid = True

                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"{"Incorrect Date format"} : {arrLine(4).ToString}")
                            End If
                            .SpecialInstruction = arrLine(5).ToString
                            .DefaultAcStockAdjustmentTypeID = arrLine(11).ToString
                            .TotalCost = 0
                            .TotalPrice = 0
                            .FileName = System.IO.Path.GetFileNameWithoutExtension(strFileName)
                            .UserID = "PROCESS MANAGER"

                            'control this stmt to control the document import
                            If IsImportFileByWMSCompanyCode = "Y" Then
                                ' A file from another company stops the loop with nothing logged.
                                ' Because sbf is still empty, the save step is skipped and the
                                ' file stays in the import folder.
                                If .CompanyCode <> WMSCompanyCode Then
                                    myLineReader.Dispose()
                                    Exit Do
                                End If
                            End If

                            If .AdjNo.Length > 20 Then
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"{"AdjustmentNo exceded the maximum length of 20 characters"}")
                            End If
                            ' IsRecordExist also returns True when its query fails, so a lookup
                            ' error rejects the file as a duplicate.
                            If IsRecordExist(.AdjNo) Then
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Document {.AdjNo} already exist")
                            End If

                            If Not IsWarehouseExist(.WarehouseCode) Then
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"WarehouseCode {.WarehouseCode} does not exist")
                            End If

                        End With
                    End If

                    ' Detail work is skipped as soon as anything is invalid. That includes header
                    ' errors on the first line, which lead to the rejection branch further down.
                    If Not bolHasInvalid Then
                        Dim myStockAdjDetail As New AcStockAdjustmentD
                        With myStockAdjDetail
                            .AdjDt = myStockAdj.AdjDt
                            ' A non-numeric line number or quantity fails the file. The quantity
                            ' uses the current culture.
                            Try
                            .AdjLineNum = arrLine(6).ToString
                            .SKU = arrLine(7).ToString
                            .Fullname = arrLine(8).ToString
                            .AdjustedQty = Convert.ToDecimal(arrLine(9).ToString)
                            Catch ex As Exception
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect line format: {ex.Message}")
                                sbf.Clear()
                                AddToTaskLog(strFileName, intTotalRow, intCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), System.IO.File.ReadAllText(strFileName))
                                myLineReader.Dispose()
                                MoveFile(strFileName, WMSBCSTaskBase.TaskStatus.Err)
                                Exit Do
                            End Try
                            .UOM = arrLine(10).ToString
                            .ReasonCode = arrLine(11).ToString
                            .AcCompanyID = AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' Every detail line must repeat the header's document type, number,
                            ' warehouse and company in fields 0 to 3. On the first line these
                            ' match trivially, because the header was read from the same fields.
                            If arrLine(0).ToString = myStockAdj.DocumentType Then
                                myStockAdjDetail.DocumentType = myStockAdj.DocumentType
                            Else
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Document Type: {arrLine(0).ToString}")
                            End If
                            If arrLine(1).ToString = myStockAdj.AdjNo Then
                                myStockAdjDetail.AdjNo = myStockAdj.AdjNo
                            Else
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Document No: {arrLine(1).ToString}")
                            End If
                            If arrLine(2).ToString = myStockAdj.WarehouseCode Then
                                myStockAdjDetail.WarehouseCode = myStockAdj.WarehouseCode
                            Else
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Warehouse Code: {arrLine(2).ToString}")
                            End If
                            If arrLine(3).ToString = myStockAdj.CompanyCode Then
                                myStockAdjDetail.CompanyCode = myStockAdj.CompanyCode
                            Else
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Company Code: {arrLine(3).ToString}")
                            End If
                            ' The stock check uses SKU together with UOM, so a known SKU given in
                            ' an unknown unit still fails the file.
                            If Not IsStockExist(myStockAdjDetail.SKU, myStockAdjDetail.UOM) Then
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Stock ID {myStockAdjDetail.SKU} not found")
                            End If
                            If Not IsReasonCodeExist(.ReasonCode) Then
                                bolHasInvalid = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Reason Code {.ReasonCode} does not exist")
                            End If

                        End With

                        With myStockAdj
                            ' Each line adds cost times quantity times the reason code's factor,
                            ' rounded per line. For example, a cost of 2.5, a quantity of 4 and a
                            ' factor of -1 add -10 before rounding. The totals are built even for
                            ' a line that has just failed, but that file is rejected before they
                            ' are saved.
                            .TotalCost += DoRoundOffPrice((GetStockCost(myStockAdjDetail.SKU, myStockAdjDetail.UOM) * myStockAdjDetail.AdjustedQty) * GetAdjustmentFactor(myStockAdjDetail.ReasonCode))
                            .TotalPrice += DoRoundOffPrice((GetItemPrice(myStockAdjDetail.SKU, myStockAdjDetail.UOM) * myStockAdjDetail.AdjustedQty) * GetAdjustmentFactor(myStockAdjDetail.ReasonCode))
                        End With

                        If Not bolHasInvalid Then
                            ' The detail call is not executed here. Its generated script text is
                            ' appended to sbf and only run later as one batch, so a later bad line
                            ' leaves nothing half-written.
                            Dim cmdRcptDetail As New SymeTra(String.Format("EXEC [{0}] @AdjNo#s, @CompanyCode#s, @AdjLineNum#n, @SKU#s, " &
                                                                                "@Fullname#s, @AdjustedQty#n, @UOM#s, @ReasonCode#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))
                            With myStockAdjDetail
                                cmdRcptDetail.SetParameter("AdjNo", .AdjNo, True)
                                cmdRcptDetail.SetParameter("CompanyCode", .CompanyCode, True)
                                cmdRcptDetail.SetParameter("AdjLineNum", .AdjLineNum)
                                cmdRcptDetail.SetParameter("SKU", .SKU, True)
                                cmdRcptDetail.SetParameter("Fullname", .Fullname, True)
                                cmdRcptDetail.SetParameter("AdjustedQty", .AdjustedQty)
                                cmdRcptDetail.SetParameter("UOM", .UOM, True)
                                cmdRcptDetail.SetParameter("ReasonCode", .ReasonCode, True)
                                cmdRcptDetail.SetParameter("AcCompanyID", .AcCompanyID, True)
                                cmdRcptDetail.SetParameter("AcUserID", .UserID, True)
                            End With
                            sbf.AppendLine(cmdRcptDetail.GenerateScript(False))
                            ' intLine moves past 1 only after a detail line is accepted, which
                            ' keeps the header branch to the first non-empty line.
                            intLine += 1
                            strLine = myLineReader.ReadLine()

                            Continue Do
                        Else
                            'Roll back
                            sbf.Clear()

                            ' A failed detail check discards all collected detail script, logs the
                            ' file with the line that failed, and moves it with the Err status.
                            AddToTaskLog(strFileName, intTotalRow, intCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), System.IO.File.ReadAllText(strFileName))
                            myLineReader.Dispose()

                            MoveFile(strFileName, WMSBCSTaskBase.TaskStatus.Err)
                            Exit Do
                        End If

                    Else

                        ' This branch handles a short line or any failed header check, including a
                        ' bad date, a long number, a duplicate or an unknown warehouse.
                        AddToTaskLog(strFileName, intTotalRow, intCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), System.IO.File.ReadAllText(strFileName))
                        myLineReader.Dispose()

                        MoveFile(strFileName, WMSBCSTaskBase.TaskStatus.Err)
                        Exit Do

                    End If

                End If

            Loop

            ' The file is saved only when the loop ended with no error and at least one detail
            ' line was collected.
            If Not bolHasInvalid AndAlso sbf.Length > 0 Then
                SetProgressText(String.Format("Saving Document {0} ...", myStockAdj.AdjNo))
                Application.DoEvents()

                ' Order: master row, then the detail script in one batch, then posting by AdjNo.
                ' These are separate commands in one transaction.
                myTransaction = myConnection.BeginTransaction()
                Try
                AddToDocumentMaster(myStockAdj)

                Dim cmdStockAdj As New SqlCommand(sbf.ToString, myConnection) With {
                    .CommandType = CommandType.Text,
                    .CommandTimeout = 600,
                    .Transaction = myTransaction
                }
                cmdStockAdj.ExecuteNonQuery()

                Dim sbfPost As New System.Text.StringBuilder
                Dim cmdPost As New SymeTra("EXEC dbo.pfPostStockAdjustment @DocumentNo#s")
                cmdPost.SetParameter("DocumentNo", myStockAdj.AdjNo, True)
                sbfPost.AppendLine(cmdPost.GenerateScript(False))

                Dim cmdPostDoc As New SqlCommand(sbfPost.ToString, myConnection) With {
                    .CommandType = CommandType.Text,
                    .CommandTimeout = 600,
                    .Transaction = myTransaction
                }
                cmdPostDoc.ExecuteNonQuery()
                myTransaction.Commit()
                Catch
                    ' The rollback runs only while the transaction still holds its connection,
                    ' because a transaction the server has already ended reports no connection.
                    ' The rethrow then ends the whole run, and any files after this one are not
                    ' processed.
                    If myTransaction.Connection IsNot Nothing Then myTransaction.Rollback()
                    Throw
                Finally
                    ' Cleared so that no later command is enlisted in a finished transaction.
                    myTransaction = Nothing
                End Try

                ' Success is logged with an error count of 0 and the full file text.
                AddToTaskLog(strFileName, intTotalRow, intCounter, 0, String.Empty, System.IO.File.ReadAllText(strFileName))
                myLineReader.Dispose()

                MoveFile(strFileName, WMSBCSTaskBase.TaskStatus.Processed)
            End If

        Next

        Finally
            myConnection.Close()
        End Try

        ' The progress bar is filled at the end even if the last file was rejected partway
        ' through.
        pbarMaster.Position = pbarMaster.Properties.Maximum

    End Sub

    ''' <summary>
    ''' Starts at True and turns False only when the query runs and returns no row. A failed query
    ''' is swallowed and is reported as "exists". The adjustment number is compared with the master
    ''' table's id column.
    ''' </summary>
    Private Function IsRecordExist(paramDocNum As String) As Boolean
        IsRecordExist = True

        Try
            Using sdaStocksExist As New SqlDataAdapter("SELECT 1 AS Result FROM AcStockAdjustmentM WHERE AcStockAdjustmentMID = @AcStockAdjustmentMID", myConnection)
                sdaStocksExist.SelectCommand.CommandType = CommandType.Text
                sdaStocksExist.SelectCommand.Parameters.AddWithValue("@AcStockAdjustmentMID", paramDocNum)
                Dim dtblExist As New DataTable
                sdaStocksExist.Fill(dtblExist)

                If dtblExist.Rows.Count = 0 Then
                    IsRecordExist = False
                End If
            End Using

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Like IsRecordExist: True unless a successful query finds no matching adjustment type. A
    ''' query error therefore lets the code pass.
    ''' </summary>
    Private Function IsReasonCodeExist(paramReasonCode As String) As Boolean
        IsReasonCodeExist = True

        Try

            Using sdaReasonCode As New SqlDataAdapter("SELECT 1 AS Result FROM AcStockAdjustmentType WHERE AcStockAdjustmentTypeID = @AcStockAdjustmentTypeID", myConnection)
                sdaReasonCode.SelectCommand.CommandType = CommandType.Text
                sdaReasonCode.SelectCommand.Parameters.AddWithValue("@AcStockAdjustmentTypeID", paramReasonCode)
                Dim dtblReasonCodeExist As New DataTable
                sdaReasonCode.Fill(dtblReasonCodeExist)

                If dtblReasonCodeExist.Rows.Count = 0 Then
                    IsReasonCodeExist = False
                End If
            End Using

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the adjustment type's factor, or 1 when no row is found or the query fails. The
    ''' stored value is converted to Integer on assignment.
    ''' </summary>
    Private Function GetAdjustmentFactor(paramReasonCode As String) As Integer
        GetAdjustmentFactor = 1

        Try

            Using sdaReasonCode As New SqlDataAdapter("SELECT AdjustmentFactor FROM AcStockAdjustmentType WHERE AcStockAdjustmentTypeID = @AcStockAdjustmentTypeID", myConnection)
                sdaReasonCode.SelectCommand.CommandType = CommandType.Text
                sdaReasonCode.SelectCommand.Parameters.AddWithValue("@AcStockAdjustmentTypeID", paramReasonCode)
                Dim dtblReasonCodeExist As New DataTable
                sdaReasonCode.Fill(dtblReasonCodeExist)

                If dtblReasonCodeExist.Rows.Count > 0 Then
                    GetAdjustmentFactor = dtblReasonCodeExist.Rows(0).Item("AdjustmentFactor")
                End If
            End Using

        Catch ex As Exception

        End Try
    End Function

    'Save Stock Adjustment Master
    Private Sub AddToDocumentMaster(paramStockAdjM As AcStockAdjustmentM)
        ' This command must have myTransaction set, since SqlClient refuses a command on a
        ' connection with a pending transaction unless it is enlisted. It may therefore only be
        ' called from the save step in DoSyncData.
        Dim objcmd As New SqlCommand(strStoreProcName_MasterData, myConnection)

        With objcmd
            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 600
            .Transaction = myTransaction
            With paramStockAdjM
                objcmd.Parameters.AddWithValue("AdjNo", .AdjNo)
                objcmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
                objcmd.Parameters.AddWithValue("CompanyCode", .CompanyCode)
                objcmd.Parameters.AddWithValue("AdjDt", .AdjDt)
                objcmd.Parameters.AddWithValue("SpecialInstruction", .SpecialInstruction)
                objcmd.Parameters.AddWithValue("DefaultAcStockAdjustmentTypeID", .DefaultAcStockAdjustmentTypeID)
                objcmd.Parameters.AddWithValue("TotalCost", .TotalCost)
                objcmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
                objcmd.Parameters.AddWithValue("FileName", .FileName)
                objcmd.Parameters.AddWithValue("AcUserID", .UserID)
            End With
            ' The totals passed here are the sums built across all detail lines of the file.
            .ExecuteNonQuery()
        End With
    End Sub


End Class
