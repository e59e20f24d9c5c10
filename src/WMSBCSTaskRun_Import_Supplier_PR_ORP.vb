' Imports semicolon-delimited supplier purchase requisition files (*.orp) from the import folder
' into SQL Server, one document per file. DoSyncData reads each file line by line: the first
' non-empty line fills the header object, and every non-empty line, the first included, is checked
' against the header and the target database and queued as a detail EXEC statement. The lookup
' helpers all query through the one shared connection, and AddToDocumentMaster relies on the
' shared transaction field being opened before it runs. On the first error the file is logged and
' moved with the Err status; otherwise the header, the queued details and a matching post are
' written in one transaction and the file is moved as Processed.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

Public Class WMSBCSTaskRun_Import_Supplier_PR_ORP : Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Shared by DoSyncData and every lookup helper, so the helpers only work while DoSyncData
    ''' holds it open.
    ''' </summary>
    Dim myConnection As New SqlConnection
    ''' <summary>
    ''' Set only while one document is being saved; AddToDocumentMaster reads it, so it must be
    ''' assigned before that call.
    ''' </summary>
    Dim myTransaction As SqlTransaction
    ''' <summary>
    ''' These initial names are passed to GetWMSTaskStoredProcName as the third argument and then
    ''' overwritten with its result, so a later run passes the previously resolved name.
    ''' </summary>
    Dim strStoreProcName_MasterData As String = "pfWMSBCSImportSupPurchaseOrderReqM"
    Dim strStoreProcName_DetailData As String = "pfWMSBCSImportSupPurchaseOrderReqD"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' The task ID set here is the key used in DoSyncData to look up the stored procedure names.
    ''' </summary>
    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_PR_ORP
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' A fresh connection is opened for each run, before the Try, so the Finally only closes a
        ' connection that did open.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim MasterData As String = "MasterData"
        Dim DetailData As String = "DetailData"

        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, MasterData, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, DetailData, strStoreProcName_DetailData)

        Dim FileEntries As String()

        FileEntries = Directory.GetFiles(ImportPath, "*.orp",
                                               SearchOption.TopDirectoryOnly)

        ' An empty folder still produces one task log entry, carrying Err_Msg_Import and zero
        ' counts.
        If FileEntries.Length = 0 Then
            AddToTaskLog(String.Empty, FileEntries.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each result In FileEntries
            ' SyncErrorLog is shared across files, so the current length marks where this file's
            ' messages begin; for example with 120 characters already logged and 45 added,
            ' ToString(120, 45) passes only this file's 45 to ErrorLog.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length

            Dim blnFileError = False
            Dim strStringBuilderDetail As New StringBuilder

            SetProgressText("Import Purchase Requisition ...")

            Dim TotalRecordCount As Integer = 0
            ' The whole file is read once only to count its lines, empty ones included, as the
            ' progress bar maximum and the total shown in the progress text; the records are then
            ' read again through the reader below.
            Dim RecordCurrentIndex As Integer = File.ReadAllLines(result).Length
            pbarMaster.Properties.Maximum = RecordCurrentIndex
            pbarMaster.Position = 0

            Dim objReader As New System.IO.StreamReader(result, System.Text.Encoding.UTF8)
            Try
            Dim line As String

            ' A value of 1 means the header has not been taken yet; it rises only after a detail
            ' line is queued, so only the first non-empty line fills the header.
            Dim intHeaderLine As Integer = 1

            line = objReader.ReadLine()

            ' One header object lives for the whole file, and every later line's columns 0, 1, 2
            ' and 5 are compared with it.
            Dim WMS_AcSPRFinishGoodsXfer As New WMS_AcSupPurchaseRequisitionM_ORP

            Do While Not line Is Nothing
                TotalRecordCount = TotalRecordCount + 1
                SetProgressText(String.Format("Import Purchase Requisition [{0} / {1}]...", TotalRecordCount.ToString, RecordCurrentIndex.ToString))
                pbarMaster.Position += 1
                ' Lets the UI redraw the progress text and bar during a long file.
                Application.DoEvents()
                ' Empty lines are skipped without validation; before the header is taken they
                ' leave the counter at 1, so leading blank lines do not stop the next line from
                ' becoming the header.
                If line = String.Empty Then
                    If intHeaderLine <> 1 Then
                        intHeaderLine = intHeaderLine + 1
                    End If
                    line = objReader.ReadLine()
                Else
                    Dim row() As String

                    ' Each non-empty line needs at least 10 fields (indices 0 to 9); a shorter
                    ' line rejects the file. Columns 0 to 5 carry header data and are repeated on
                    ' every line.
                    row = line.Split(";"c)
                    If row.Length < 10 Then
                        blnFileError = True
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", row.Length.ToString))
                    ElseIf intHeaderLine = 1 Then

                        With WMS_AcSPRFinishGoodsXfer
                            .WarehouseCode = row(0).ToString
                            .DocNo = row(1).ToString
                            .ShipToCode = row(2).ToString
                            .ShipToFullName = row(3).ToString

                            ' Column 4 must be exactly 14 digits in yyyyMMddHHmmss form; on
                            ' failure a fixed placeholder date is stored and the file is failed.
                            If Date.TryParseExact(row(4).ToString, "yyyyMMddHHmmss", System.Globalization.CultureInfo.CurrentCulture, Nothing, .DocDt) = False Then
                                .DocDt = New Date(1899, 1, 1)
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", row(4).ToString))
                            End If

                            .DBName = row(5).ToString
                            .FileName = Path.GetFileNameWithoutExtension(result)
                            .AcCompanyID = Me.AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' Header checks do not stop at the first failure, so several messages
                            ' can be logged for one header line before the file is rejected below.
                            If IsDatabaseExist(.DBName) = False Then
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Database {0} does not exist", .DBName))
                            End If

                            ' Any document number over 20 characters fails the file, whatever the
                            ' other checks return.
                            If .DocNo.Length > 20 Then
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                            End If

                            ' A document number already present in the target database fails the
                            ' file, so each document can be imported only once.
                            If IsRecordExist(.DocNo, .DBName) = True Then
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .DocNo))
                            End If

                            If IsDBWarehouseExist(.WarehouseCode, .DBName) = False Then
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist", .WarehouseCode))
                            End If

                            ' The warehouse code from column 0 is the value looked up as the
                            ' requestor ID.
                            If IsRequestorExist(.WarehouseCode, .DBName) = False Then
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Requestor ID {0} does not exist", .WarehouseCode))
                            End If

                        End With
                    End If
                    ' Reached for the header line as well, so the first line is both the header
                    ' and the first detail; a header error skips the detail checks and goes to the
                    ' Else branch that rejects the file.
                    If blnFileError = False Then
                        Dim WMS_AcSPRFinishGoodsXfer_Dtl As New WMS_AcSupPurchaseRequisitionD_ORP
                        With WMS_AcSPRFinishGoodsXfer_Dtl
                            If row(6).ToString = String.Empty Then
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Missing Line Number", row(6).ToString))
                            Else
                                Try
                                    ' A failure here, such as text that does not convert to the
                                    ' property's type, is caught and logged instead of ending the
                                    ' run.
                                    .LineNum = row(6).ToString
                                Catch ex As Exception
                                    blnFileError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Incorrect Line Number: {0}", row(6).ToString))
                                End Try
                            End If
                            .SKU = row(7).ToString
                            Try
                                .Qty = row(8).ToString
                            Catch ex As Exception
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Quantity: {0}", row(8).ToString))
                            End Try
                            .UOM = row(9).ToString
                            .AcCompanyID = Me.AcCompanyID
                            .UserID = "PROCESS MANAGER"


                            ' Columns 0, 1, 2 and 5 on each line must repeat the header exactly;
                            ' columns 3 and 4 are not compared after the first line.
                            If row(0).ToString = WMS_AcSPRFinishGoodsXfer.WarehouseCode Then
                                WMS_AcSPRFinishGoodsXfer_Dtl.WarehouseCode = WMS_AcSPRFinishGoodsXfer.WarehouseCode
                            Else
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Warehouse Code: {0}", row(0).ToString))
                            End If

                            If row(1).ToString = WMS_AcSPRFinishGoodsXfer.DocNo Then
                                WMS_AcSPRFinishGoodsXfer_Dtl.DocNo = WMS_AcSPRFinishGoodsXfer.DocNo
                            Else
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", row(1).ToString))
                            End If

                            If row(2).ToString = WMS_AcSPRFinishGoodsXfer.ShipToCode Then
                                WMS_AcSPRFinishGoodsXfer_Dtl.ShipToCode = WMS_AcSPRFinishGoodsXfer.ShipToCode
                            Else
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Ship To Code: {0}", row(2).ToString))
                            End If

                            If row(5).ToString = WMS_AcSPRFinishGoodsXfer.DBName Then
                                WMS_AcSPRFinishGoodsXfer_Dtl.DBName = WMS_AcSPRFinishGoodsXfer.DBName
                            Else
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Database Name: {0}", row(5).ToString))
                            End If

                            ' The SKU must exist for the given UOM and company in the target
                            ' database; the check runs even if an earlier detail check on this
                            ' line failed.
                            If IsDBStockExist(.SKU, .UOM, .DBName) = False Then
                                blnFileError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                            End If

                        End With

                        If blnFileError = False Then

                            'Detail
                            Dim sqlSymeTraDetail As New SymeTra(String.Format("EXEC [{0}] @WarehouseCode#s, @DocNo#s, @ShipToCode#s, @DBName#s, @LineNum#n, @SKU#s, @Qty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))

                            With sqlSymeTraDetail

                                .SetParameter("WarehouseCode", WMS_AcSPRFinishGoodsXfer_Dtl.WarehouseCode, True)
                                .SetParameter("DocNo", WMS_AcSPRFinishGoodsXfer_Dtl.DocNo, True)
                                .SetParameter("ShipToCode", WMS_AcSPRFinishGoodsXfer_Dtl.ShipToCode, True)
                                .SetParameter("DBName", WMS_AcSPRFinishGoodsXfer_Dtl.DBName, True)
                                .SetParameter("LineNum", WMS_AcSPRFinishGoodsXfer_Dtl.LineNum)
                                .SetParameter("SKU", WMS_AcSPRFinishGoodsXfer_Dtl.SKU, True)
                                .SetParameter("Qty", WMS_AcSPRFinishGoodsXfer_Dtl.Qty)
                                .SetParameter("UOM", WMS_AcSPRFinishGoodsXfer_Dtl.UOM, True)
                                .SetParameter("AcCompanyID", WMS_AcSPRFinishGoodsXfer_Dtl.AcCompanyID, True)
                                .SetParameter("AcUserID", WMS_AcSPRFinishGoodsXfer_Dtl.UserID, True)
                            End With
                            ' Statements are only queued here, not run, so nothing reaches the
                            ' database until every line of the file has passed.
                            strStringBuilderDetail.AppendLine(sqlSymeTraDetail.GenerateScript(False))

                            intHeaderLine = intHeaderLine + 1
                            line = objReader.ReadLine
                        Else
                            ' Queued statements are dropped so none of this file's lines are
                            ' saved; only this file's slice of the error log and the failing line
                            ' are recorded.
                            strStringBuilderDetail.Clear()
                            AddToTaskLog(result, RecordCurrentIndex, TotalRecordCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), line), File.ReadAllText(result))
                            ' The reader is disposed to release the file before MoveFile moves it.
                            objReader.Dispose()
                            MoveFile(result, WMSBCSTaskBase.TaskStatus.Err)
                            Exit Do
                        End If
                    Else
                        ' Reached when a line has too few fields or the header failed a check.
                        AddToTaskLog(result, RecordCurrentIndex, TotalRecordCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), line), File.ReadAllText(result))
                        objReader.Dispose()
                        MoveFile(result, WMSBCSTaskBase.TaskStatus.Err)
                        Exit Do
                    End If

                End If
            Loop

            If blnFileError = False Then

                ' A file with no non-empty lines queues nothing, so it is neither saved, logged
                ' nor moved and stays in the import folder.
                If strStringBuilderDetail.Length > 0 Then
                    'Header
                    SetProgressText(String.Format("Saving Document {0} ...", WMS_AcSPRFinishGoodsXfer.DocNo))
                    Application.DoEvents()

                    ' The header is written first, then the queued detail batch, then matching is
                    ' posted. All three run in one transaction on the shared connection.
                    myTransaction = myConnection.BeginTransaction()
                    Try
                    ' Header first, then the detail batch, then the matching procedure in the
                    ' database named by column 5; all three share myTransaction, so an error in
                    ' any step rolls back the whole document.
                    AddToDocumentMaster(WMS_AcSPRFinishGoodsXfer)

                    Dim sqlCmd As New SqlCommand(strStringBuilderDetail.ToString, myConnection)
                    sqlCmd.Transaction = myTransaction
                    sqlCmd.CommandType = System.Data.CommandType.Text
                    ' The batch holds one EXEC per detail line, so the timeout is raised to 600
                    ' seconds for large files.
                    sqlCmd.CommandTimeout = 600
                    sqlCmd.ExecuteNonQuery()

                    Dim strStringBuilderPosting As New StringBuilder
                    ' The database name is written into the statement text, so its ']' characters
                    ' are doubled to keep it inside the brackets.
                    Dim sqlSymeTraMatching As New SymeTra(String.Format("EXEC [{0}].dbo.pfPostSupPurchaseOrderReqMatching @DocumentNo#s", QuoteIdentifierPart(WMS_AcSPRFinishGoodsXfer.DBName)))
                    sqlSymeTraMatching.SetParameter("DocumentNo", WMS_AcSPRFinishGoodsXfer.DocNo, True)
                    strStringBuilderPosting.AppendLine(sqlSymeTraMatching.GenerateScript(False))

                    Dim sqlCmdPost As New SqlCommand(strStringBuilderPosting.ToString, myConnection)
                    sqlCmdPost.CommandType = System.Data.CommandType.Text
                    sqlCmdPost.CommandTimeout = 600
                    sqlCmdPost.Transaction = myTransaction
                    sqlCmdPost.ExecuteNonQuery()
                    myTransaction.Commit()
                    Catch
                        ' After a failed commit the transaction's Connection can already be
                        ' Nothing, and rolling it back then would throw; this check skips the
                        ' rollback in that case.
                        If myTransaction.Connection IsNot Nothing Then
                            myTransaction.Rollback()
                        End If
                        ' Rethrowing leaves the For Each, so the remaining files are not
                        ' processed; the Finally blocks still dispose the reader and close the
                        ' connection.
                        Throw
                    Finally
                        myTransaction = Nothing
                    End Try

                    ' Success is logged with zero errors and the full file text, and the file is
                    ' moved only after the commit.
                    AddToTaskLog(result, RecordCurrentIndex, TotalRecordCount, 0, String.Empty, File.ReadAllText(result))
                    objReader.Dispose()
                    MoveFile(result, WMSBCSTaskBase.TaskStatus.Processed)
                End If
            End If
            Finally
                ' Runs on every path, including after the earlier explicit disposals before
                ' MoveFile.
                objReader.Dispose()
            End Try
        Next
        Finally
            ' The connection is closed once, after all files are processed or when a run fails.
            myConnection.Close()
        End Try

        ' Fills the bar when all files are done, even if the last file stopped early.
        pbarMaster.Position = pbarMaster.Properties.Maximum

    End Sub

    ''' <summary>
    ''' Checks whether the document number is already a key in the target database's
    ''' AcSupPurchaseOrderReqM. The result starts True and becomes False only when the query returns
    ''' no rows, so a failed query (its exception is swallowed) reports the document as existing.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String, ByVal paramDBname As String) As Boolean

        Dim blnProductExist As Boolean = True
        Try
            Using sqlDataAdapter As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqM WHERE AcSupPurchaseOrderReqMID = @DocumentNo", QuoteIdentifierPart(paramDBname)), myConnection)
                sqlDataAdapter.SelectCommand.CommandType = CommandType.Text
                sqlDataAdapter.SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)

                Dim dtCheckData As New DataTable
                sqlDataAdapter.Fill(dtCheckData)

                If dtCheckData.Rows.Count = 0 Then
                    blnProductExist = False
                End If
            End Using
        Catch ex As Exception

        End Try

        Return blnProductExist
    End Function

    ''' <summary>
    ''' Looks up the location for the current company in the target database's AcWMSBCSLocation. The
    ''' result starts False, so both a missing row and a failed query return False.
    ''' </summary>
    Public Function IsDBWarehouseExist(ByVal paramLocationID As String, ByVal paramDBname As String) As Boolean

        Dim blnExist As Boolean = False
        Try
            Using sqlDataAdapter As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcWMSBCSLocation WHERE AcLocationID = @AcLocationID AND AcCompanyID = @AcCompanyID", QuoteIdentifierPart(paramDBname)), myConnection)
                sqlDataAdapter.SelectCommand.CommandType = CommandType.Text
                With sqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcLocationID", paramLocationID)
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim dtCheckData As New DataTable
                sqlDataAdapter.Fill(dtCheckData)

                If dtCheckData.Rows.Count > 0 Then
                    blnExist = True
                End If
            End Using
        Catch ex As Exception

        End Try

        Return blnExist
    End Function

    ''' <summary>
    ''' Looks up the ID in the target database's AcSupPORequestor. The result starts True, so a
    ''' failed query passes the check; only an empty result set returns False.
    ''' </summary>
    Private Function IsRequestorExist(ByVal paramRequestorID As String, ByVal paramDBname As String) As Boolean

        Dim blnProductExist As Boolean = True
        Try
            Using sqlDataAdapter As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPORequestor WHERE AcSupPORequestorID = @AcSupPORequestorID", QuoteIdentifierPart(paramDBname)), myConnection)
                sqlDataAdapter.SelectCommand.CommandType = CommandType.Text
                sqlDataAdapter.SelectCommand.Parameters.AddWithValue("@AcSupPORequestorID", paramRequestorID)

                Dim dtCheckData As New DataTable
                sqlDataAdapter.Fill(dtCheckData)

                If dtCheckData.Rows.Count = 0 Then
                    blnProductExist = False
                End If
            End Using
        Catch ex As Exception

        End Try

        Return blnProductExist
    End Function

    ''' <summary>
    ''' Checks the name against master.dbo.sysdatabases. The name is passed as a parameter, so no
    ''' quoting is needed; a failed query leaves the result True.
    ''' </summary>
    Private Function IsDatabaseExist(ByVal paramDBname As String) As Boolean

        Dim blnProductExist As Boolean = True
        Try
            Using sqlDataAdapter As New SqlDataAdapter("SELECT 1 AS Result FROM master.dbo.sysdatabases WHERE name = @DBname", myConnection)
                sqlDataAdapter.SelectCommand.CommandType = CommandType.Text
                sqlDataAdapter.SelectCommand.Parameters.AddWithValue("@DBname", paramDBname)

                Dim dtCheckData As New DataTable
                sqlDataAdapter.Fill(dtCheckData)

                If dtCheckData.Rows.Count = 0 Then
                    blnProductExist = False
                End If
            End Using
        Catch ex As Exception

        End Try

        Return blnProductExist
    End Function

    ''' <summary>
    ''' Requires a row in AcStockCompany that matches stock ID, UOM and current company together; a
    ''' wrong UOM for a valid SKU fails. It returns False on any query failure.
    ''' </summary>
    Public Function IsDBStockExist(ByVal paramStockID As String, ByVal paramStockUOMID As String, ByVal paramDBname As String) As Boolean

        Dim blnExist As Boolean = False
        Try
            Using sqlDataAdapter As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", QuoteIdentifierPart(paramDBname)), myConnection)
                sqlDataAdapter.SelectCommand.CommandType = CommandType.Text
                With sqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcStockID", paramStockID)
                    .AddWithValue("@AcStockUOMID", paramStockUOMID)
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim dtCheckData As New DataTable
                sqlDataAdapter.Fill(dtCheckData)

                If dtCheckData.Rows.Count > 0 Then
                    blnExist = True
                End If
            End Using
        Catch ex As Exception

        End Try

        Return blnExist
    End Function


    ''' <summary>
    ''' Doubles each ']' so the name can sit inside [ ] in the SQL text; for example a]b becomes
    ''' a]]b, giving [a]]b]. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function QuoteIdentifierPart(ByVal paramName As String) As String
        If paramName Is Nothing Then
            Return paramName
        End If
        Return paramName.Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Runs the master stored procedure on the shared connection and must be called after
    ''' myTransaction is begun, because a command on a connection with an open transaction must
    ''' carry it. ShipToFullName is read from the file but not sent.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramSupPR As WMS_AcSupPurchaseRequisitionM_ORP)
        Dim sqlCmd As New SqlCommand(strStoreProcName_MasterData, myConnection)
        sqlCmd.CommandType = System.Data.CommandType.StoredProcedure
        sqlCmd.Transaction = myTransaction
        sqlCmd.CommandTimeout = 600

        With paramSupPR
            sqlCmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            sqlCmd.Parameters.AddWithValue("DocNo", .DocNo)
            sqlCmd.Parameters.AddWithValue("ShipToCode", .ShipToCode)
            sqlCmd.Parameters.AddWithValue("DocDt", .DocDt)
            sqlCmd.Parameters.AddWithValue("DBName", .DBName)
            sqlCmd.Parameters.AddWithValue("FileName", .FileName)
            sqlCmd.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
            sqlCmd.Parameters.AddWithValue("AcUserID", .UserID)

        End With

        sqlCmd.ExecuteNonQuery()
    End Sub

End Class
