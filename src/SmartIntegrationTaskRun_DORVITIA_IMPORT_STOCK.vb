' Imports stock rows from spreadsheet files in ImportPath into the AcDORVITIAStock staging table,
' then runs a stored procedure that applies each staged batch to the stock master. DoSyncData
' takes the matching files in sorted order and checks each against FExpectedColumnList. It then
' builds rows in FdtAcDORVITIAStock, which DataTable_AcDORVITIAStock shapes. Every
' BATCH_COMMIT_COUNT rows, and at the end of a file, it calls DoSaveToDatabase_AcDORVITIAStock and
' then DoSaveToDatabase_ApplyNewOrChanges, in that order. The staging table is truncated before
' every bulk copy, so it holds only the current batch when the procedure runs. A file with missing
' columns goes to the Error subfolder and fails the run while later files continue; a save or
' apply error stops the whole run.
Imports System.Data.SqlClient
Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraPrinting
Imports System.Text
Imports FlexCel.Core
Imports BoostApiSDK.Models
Imports System.Drawing
Imports BoostApiSDK

Public Class SmartIntegrationTaskRun_DORVITIA_IMPORT_STOCK
    Inherits SmartIntegrationTaskBase
#Region "Constructor"

    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Column names every imported sheet must have. DoInit_ExpectedColumnList fills it at the start
    ''' of DoSyncData, and IsValidExcelColumns checks against it.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Adds nothing of its own; the base class drives the run, and that run reaches DoSyncData
    ''' below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Tags this task with the DORVITIA_IMPORT_STOCK id, which the base class works with.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.DORVITIA_IMPORT_STOCK

    End Sub
#End Region
    ''' <summary>
    ''' Rows per staged batch. DoSyncData flushes after this many rows, and the bulk copy uses it as
    ''' the upper bound of its batch size.
    ''' </summary>
    Private Const BATCH_COMMIT_COUNT As Integer = 5000

    ''' <summary>
    ''' Timeout in seconds for both the truncate and the bulk copy; the stored procedure uses its
    ''' own value instead.
    ''' </summary>
    Private Const COMMAND_TIME_OUT As Integer = 3600

    ''' <summary>
    ''' Staging rows for the current batch. DoSyncData rebuilds it for each file and fills it,
    ''' DoSaveToDatabase_AcDORVITIAStock writes it out, and it is cleared after each batch.
    ''' </summary>
    Private FdtAcDORVITIAStock As DataTable

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim SyncStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim GrandTotalRowsImported As Integer = 0
        ' Must run before any file is validated, because IsValidExcelColumns checks against the
        ' list this fills.
        DoInit_ExpectedColumnList()
        myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            Dim HasFailedFile As Boolean = False
            Dim LogManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)
            Dim SuccessCount As Integer = 0
            Dim TotalFilesCount As Integer = 0

            Dim FolderPath As String = Me.ImportPath
            Dim FileFormat As String = Me.FileFormatFileName
            Dim FolderPathError As String = Path.Combine(FolderPath, "Error")
            Dim FolderPathProcessed As String = Path.Combine(FolderPath, "Processed")

            ' Only files directly in ImportPath that match the pattern are read. Sorting fixes the
            ' order in which files, and so their batches, reach the database; the progress bar
            ' maximum is the file count.
            Dim files As String() = Directory.GetFiles(FolderPath, FileFormat, SearchOption.TopDirectoryOnly)
            Array.Sort(files)
            TotalFilesCount = files.Length
            pbarMaster.Properties.Maximum = TotalFilesCount
            pbarMaster.Position = 0

            For Each FilePathName In files

                ' The status is set back to Success for each file. The final status after the loop
                ' is decided by HasFailedFile, not by this value.
                Me.SyncStatus = SyncStatusEnum.Success
                ' SuccessCount counts files started, not files that succeeded. It is the position
                ' shown as n in "[n/total files]".
                SuccessCount = SuccessCount + 1

                GrandTotalRowsImported = GrandTotalRowsImported + 1

                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]",
                                                     FilePathName, SuccessCount.ToString("n0"), TotalFilesCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar while the loop keeps running.
                Application.DoEvents()

                Dim fileLog As New StringBuilder
                Dim ImportExcel As New SmartExcelLib
                ImportExcel.DoImportFile(FilePathName, True)
                Dim ds As DataSet = ImportExcel.DatasetForProcessing
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    Dim dt As DataTable = ds.Tables(0)
                    Dim columnsToTrim As String() = New String() {"AcStockID", "AcStockUOMID"}
                    ' Trimming the key columns first means " A100 " and "A100" give the same key
                    ' for Rows.Find and the same barcode. Null cells stay DBNull, and the later
                    ' ToString calls turn them into an empty string.
                    For Each row As DataRow In dt.Rows
                        For Each colName As String In columnsToTrim
                            If dt.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
                                row(colName) = row(colName).ToString().Trim()
                            End If
                        Next
                    Next
                End If

                ' Shows 0 when the import produced no table. The count uses thousands separators,
                ' so 12000 rows show as "Rows detected: 12,000".
                lblProgress.Text = $"Rows detected: {If(ds IsNot Nothing AndAlso ds.Tables.Count > 0, ds.Tables.Item(0).Rows.Count, 0).ToString("n0")}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                'check excel columns
                Dim ColumnsNotFound As New List(Of String)
                ' An invalid file fails the run. Its missing columns go to SyncErrorLog, the file
                ' is moved to Error, and processing continues with the next file.
                If Not Me.IsValidExcelColumns(ds, ColumnsNotFound) Then
                    fileLog.AppendLine()
                    fileLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", FilePathName, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", FilePathName, vbCrLf))

                    For Each strItem As String In ColumnsNotFound
                        fileLog.AppendLine(String.Format("{0}", strItem))
                        SyncErrorLog.AppendLine(String.Format("{0}", strItem))
                    Next
                    DoAddLog(fileLog.ToString)

                    If Not Directory.Exists(FolderPathError) Then
                        Directory.CreateDirectory(FolderPathError)
                    End If
                    Try
                        ' Copying with overwrite and then deleting replaces any file of the same
                        ' name already in Error. If the delete fails after the copy succeeds, the
                        ' file stays in ImportPath as well and is picked up again on the next run.
                        File.Copy(FilePathName, Path.Combine(FolderPathError, Path.GetFileName(FilePathName)), True)
                        File.Delete(FilePathName)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", FolderPathError, ex.Message))
                    End Try
                    HasFailedFile = True
                    Continue For
                End If

                '' Start main operation
                FdtAcDORVITIAStock = DataTable_AcDORVITIAStock()

                Dim RecordPerFileCount As Integer = 0
                ' If the sheet has no rows, the loop below never runs and nothing is saved for
                ' this file, yet the file is still moved to Processed.
                Dim RecordsCountToImport = ds.Tables.Item(0).Rows.Count
                Dim TotalImportBatches As Integer = CInt(Math.Ceiling(RecordsCountToImport * 1.0 / BATCH_COMMIT_COUNT))
                Dim BatchCounter As Integer = 0

                For Each dr As DataRow In ds.Tables.Item(0).Rows
                    RecordPerFileCount = RecordPerFileCount + 1

                    Dim AcStockID As String = dr("AcStockID").ToString
                    Dim AcStockUOMID As String = dr("AcStockUOMID").ToString
                    Dim StockDescription1 As String = dr("StockDescription1").ToString()

                    Application.DoEvents()

                    Dim ExistingRecord As DataRow
                    Dim FoundExistingRecord As Boolean = False
                    Dim drTarget As DataRow = Nothing

                    ' The lookup uses the primary key (company, stock, UOM) set in
                    ' DataTable_AcDORVITIAStock. A repeated key within the same batch overwrites
                    ' the earlier row rather than being added, because Rows.Add would throw on a
                    ' duplicate key.
                    ExistingRecord = FdtAcDORVITIAStock.Rows.Find(New Object() {Me.AcCompanyID, AcStockID, AcStockUOMID})

                    If ExistingRecord Is Nothing Then
                        drTarget = FdtAcDORVITIAStock.NewRow()
                        FoundExistingRecord = False
                    Else
                        drTarget = ExistingRecord
                        FoundExistingRecord = True
                    End If

                    ' A new id is made on every pass, so a duplicate that overwrites an earlier
                    ' row also replaces that row's id.
                    drTarget("AcDORVITIAStockID") = Guid.NewGuid.ToString
                    drTarget("AcCompanyID") = Me.AcCompanyID
                    ' These assignments throw when a value is longer than the column's MaxLength
                    ' (40 for stock, 20 for UOM). Unlike the descriptions, they are not cut, so
                    ' the exception ends the whole run in the outer Catch.
                    drTarget("AcStockID") = dr("AcStockID").ToString
                    drTarget("AcStockUOMID") = dr("AcStockUOMID").ToString
                    Dim AcStockUOMIDBaseID As String = dr("AcStockUOMIDBaseID").ToString()
                    ' A blank base UOM falls back to the row's own UOM; for example, base "" with
                    ' UOM "PCS" stores "PCS".
                    If String.IsNullOrEmpty(AcStockUOMIDBaseID) Then AcStockUOMIDBaseID = dr("AcStockUOMID").ToString()
                    drTarget("AcStockUOMIDBaseID") = AcStockUOMIDBaseID

                    Dim description1 As String = dr("StockDescription1").ToString()
                    ' Cut to 100 characters, because the column's MaxLength of 100 would otherwise
                    ' make the assignment throw. A 130-character description keeps its first 100.
                    If description1.Length > 100 Then description1 = description1.Substring(0, 100)
                    drTarget("StockDescription1") = description1

                    Dim description2 As String = dr("StockDescription2").ToString()
                    If description2.Length > 100 Then description2 = description2.Substring(0, 100)
                    drTarget("StockDescription2") = description2

                    Dim uomRate As Decimal = 1
                    ' TryParse sets its output to 0 when it fails, so the rate is put back to 1. A
                    ' cell such as "abc", or an empty cell, stores 1.
                    If Not Decimal.TryParse(dr("StockUOMRate").ToString(), uomRate) Then
                        uomRate = 1
                    End If
                    drTarget("StockUOMRate") = uomRate

                    ' Cost and the five prices are not read from the file; every staged row
                    ' carries 0 for each of them.
                    Dim cost As Decimal = 0
                    drTarget("StockCost") = cost

                    Dim price1 As Decimal = 0
                    drTarget("StockPrice1") = price1

                    Dim price2 As Decimal = 0
                    drTarget("StockPrice2") = price2

                    Dim price3 As Decimal = 0
                    drTarget("StockPrice3") = price3

                    Dim price4 As Decimal = 0
                    drTarget("StockPrice4") = price4

                    Dim price5 As Decimal = 0
                    drTarget("StockPrice5") = price5

                    ' The barcode is built from the stock and UOM IDs, for example "A100" and
                    ' "PCS" give "A100_PCS". Like the descriptions, it is cut to the column's
                    ' 40-character MaxLength.
                    Dim barCode As String = $"{dr("AcStockID").ToString()}_{dr("AcStockUOMID").ToString()}"
                    If barCode.Length > 40 Then barCode = barCode.Substring(0, 40)
                    drTarget("StockBarcode") = barCode

                    ' The classification IDs, the active flag and the tax type are fixed for every
                    ' row. They match the column defaults set in DataTable_AcDORVITIAStock.
                    Dim AcStockBrandID As String = "NA"
                    drTarget("AcStockBrandID") = AcStockBrandID
                    Dim AcStockGroupID As String = "NA"
                    drTarget("AcStockGroupID") = AcStockGroupID
                    Dim AcStockCategoryID As String = "NA"
                    drTarget("AcStockCategoryID") = AcStockCategoryID
                    Dim AcStockColorID As String = "NA"
                    drTarget("AcStockColorID") = AcStockColorID
                    Dim AcStockSizeID As String = "NA"
                    drTarget("AcStockSizeID") = AcStockSizeID
                    Dim AcStockUDGroup1ID As String = "NA"
                    drTarget("AcStockUDGroup1ID") = AcStockUDGroup1ID
                    Dim AcStockUDGroup2ID As String = "NA"
                    drTarget("AcStockUDGroup2ID") = AcStockUDGroup2ID
                    Dim AcStockUDGroup3ID As String = "NA"
                    drTarget("AcStockUDGroup3ID") = AcStockUDGroup3ID

                    Dim StockIsActive As String = "Y"
                    drTarget("StockIsActive") = StockIsActive
                    Dim AcEInvoiceItemTaxTypeID As String = "06"
                    drTarget("AcEInvoiceItemTaxTypeID") = AcEInvoiceItemTaxTypeID

                    ' A new row is added to the table. An existing row was edited in place, so it
                    ' is not added again.
                    If FoundExistingRecord = False Then
                        FdtAcDORVITIAStock.Rows.Add(drTarget)
                    Else
                        FdtAcDORVITIAStock.AcceptChanges()
                    End If

                    ' A batch is flushed every BATCH_COMMIT_COUNT rows and once more on the last
                    ' row. For example, 12,000 rows are flushed at rows 5,000, 10,000 and 12,000,
                    ' and TotalImportBatches is Ceiling(12000 / 5000) = 3.
                    If (RecordPerFileCount Mod BATCH_COMMIT_COUNT = 0) Or RecordPerFileCount = RecordsCountToImport Then

                        BatchCounter += 1
                        ' Shows the running batch against the total, for example "batch 2/3".
                        lblProgress.Text = $"Saving imported records to database...batch {BatchCounter.ToString()}/{TotalImportBatches.ToString()}"
                        DoAddLog(lblProgress.Text)
                        Dim strSQLErrorLog As String = String.Empty
                        ' A failure in either save throws, which skips the remaining batches and
                        ' files. The current file is not moved, so it stays in ImportPath for the
                        ' next run.
                        If DoSaveToDatabase_AcDORVITIAStock(strSQLErrorLog) = False Then
                            Throw New Exception(strSQLErrorLog)
                        End If
                        lblProgress.Text = String.Format("  Applying new and changes on stock master...")
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                        Dim strSQLErrorLog2 As String = String.Empty
                        Dim Result = DoSaveToDatabase_ApplyNewOrChanges(strSQLErrorLog2)
                        If Result = False Then
                            DoAddLog(strSQLErrorLog2)
                            Throw New Exception(strSQLErrorLog2)
                        End If
                        ' Clearing after each flush means Rows.Find only sees the current batch,
                        ' so a key repeated in two different batches is staged once in each.
                        FdtAcDORVITIAStock.Rows.Clear()
                        FdtAcDORVITIAStock.AcceptChanges()
                    End If
                Next

                ''End main operation
                If Not Directory.Exists(FolderPathProcessed) Then
                    Directory.CreateDirectory(FolderPathProcessed)
                End If
                ' This move runs only after every batch of the file has been saved and applied. A
                ' failure here is logged, also to SyncErrorLog, and fails the run.
                Try
                    File.Copy(FilePathName, Path.Combine(FolderPathProcessed, Path.GetFileName(FilePathName)), True)
                    File.Delete(FilePathName)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", FolderPathProcessed, ex.Message))
                    Me.SyncStatus = SyncStatusEnum.Failed
                    HasFailedFile = True
                    Application.DoEvents()
                End Try
            Next
            ' HasFailedFile is set by an invalid file or a failed move to Processed, and either
            ' one makes the run Failed even though later files were processed.
            If HasFailedFile = False Then
                lblProgress.Text = $"Process completed."
                Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = $"Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception
            lblProgress.Text = $"Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub
    ''' <summary>
    ''' Writes the current batch to AcDORVITIAStock and reports errors through paramError instead of
    ''' throwing. It returns True only when both the truncate and the bulk copy succeed.
    ''' </summary>
    Private Function DoSaveToDatabase_AcDORVITIAStock(ByRef paramError As String) As Boolean
        DoSaveToDatabase_AcDORVITIAStock = False
        Try
            FdtAcDORVITIAStock.AcceptChanges()
            ' The batch size is the row count capped at BATCH_COMMIT_COUNT, with 5000 used when
            ' the table is empty. For example, 2,000 rows give 2000 and 7,000 rows would give
            ' 5000.
            Dim batchSize As Integer = FdtAcDORVITIAStock.Rows.Count
            If batchSize = 0 Then
                batchSize = BATCH_COMMIT_COUNT
            ElseIf batchSize > BATCH_COMMIT_COUNT Then
                batchSize = BATCH_COMMIT_COUNT

            End If
            Using sqlConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
                sqlConnection.Open()
                ' Empties the staging table before every batch, so afterwards it holds only the
                ' rows just copied. The truncate runs on its own connection, outside any
                ' transaction with the copy, so if the copy then fails the table is left empty.
                Dim command As New SqlCommand("TRUNCATE TABLE AcDORVITIAStock", sqlConnection) With {
                .CommandType = CommandType.Text,
                .CommandTimeout = COMMAND_TIME_OUT
            }
                command.ExecuteNonQuery()
            End Using

            Using sqlConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
                sqlConnection.Open()
                ' With no column mappings set, SqlBulkCopy matches columns by position. The column
                ' order built in DataTable_AcDORVITIAStock therefore has to line up with the
                ' AcDORVITIAStock table.
                Using sqlBulkCopy As New SqlBulkCopy(sqlConnection)
                    sqlBulkCopy.DestinationTableName = "AcDORVITIAStock"
                    sqlBulkCopy.BatchSize = batchSize
                    sqlBulkCopy.BulkCopyTimeout = COMMAND_TIME_OUT
                    sqlBulkCopy.WriteToServer(FdtAcDORVITIAStock)
                End Using
            End Using

            DoSaveToDatabase_AcDORVITIAStock = True
        Catch ex As Exception
            paramError = ex.Message
            DoSaveToDatabase_AcDORVITIAStock = False
        End Try
    End Function


    ''' <summary>
    ''' Runs the stored procedure that DoSyncData reports as applying new and changed stock to the
    ''' stock master. It returns True on success and otherwise puts the exception message in
    ''' paramErrorLog; it must follow DoSaveToDatabase_AcDORVITIAStock for each batch.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_ApplyNewOrChanges = False
        Using sqlConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                sqlConnection.Open()
                ' This procedure reads the staging table as left by
                ' DoSaveToDatabase_AcDORVITIAStock. Its timeout is 1800 seconds, not
                ' COMMAND_TIME_OUT.
                Dim sqlCommand As New SqlClient.SqlCommand("pfImportAcDORVITIAStock_AcStockCompanyAddNewUpdateExists", sqlConnection) With {
                    .CommandType = CommandType.StoredProcedure,
                    .CommandTimeout = 1800
                }
                sqlCommand.ExecuteNonQuery()
                DoSaveToDatabase_ApplyNewOrChanges = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_ApplyNewOrChanges = False
            Finally
                sqlConnection.Close()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Lists the six columns each sheet must have. The row loop in DoSyncData reads all of them by
    ''' name, so a missing one would throw there if validation did not stop it first.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With Me.FExpectedColumnList
            .Add("AcStockID")
            .Add("AcStockUOMID")
            .Add("AcStockUOMIDBaseID")
            .Add("StockDescription1")
            .Add("StockDescription2")
            .Add("StockUOMRate")
        End With

    End Sub
    ''' <summary>
    ''' Returns True when the dataset's first table has every expected column, and adds each missing
    ''' name to paramColumnsNotFound. A Nothing dataset, or one with no tables, throws inside the
    ''' Try and returns False with the list still empty, so the logged list of missing columns is
    ''' blank.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        IsValidExcelColumns = False
        Try
            Dim ColumnsNotFound As Integer = 0
            For Each strItem As String In Me.FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(strItem) < 0 Then
                    ColumnsNotFound = ColumnsNotFound + 1
                    paramColumnsNotFound.Add(strItem)
                End If
            Next
            If ColumnsNotFound = 0 Then
                IsValidExcelColumns = True
            Else
                IsValidExcelColumns = False
            End If
        Catch ex As Exception
            IsValidExcelColumns = False
        End Try
    End Function
    ''' <summary>
    ''' Builds the empty staging table whose column order is what the bulk copy sends to
    ''' AcDORVITIAStock; DoSyncData stores the result in FdtAcDORVITIAStock for each file. The local
    ''' variable here shadows the field of the same name, so only the caller sets the field.
    ''' </summary>
    Public Function DataTable_AcDORVITIAStock() As DataTable
        Dim FdtAcDORVITIAStock As DataTable
        FdtAcDORVITIAStock = New DataTable("AcDORVITIAStock")
        With FdtAcDORVITIAStock
            Dim column As DataColumn
            Dim ImportKey As DataColumn()

            ' MaxLength makes the DataTable reject a longer string with an exception on
            ' assignment. That is why DoSyncData cuts the descriptions and the barcode before
            ' assigning them.
            column = .Columns.Add("AcDORVITIAStockID", GetType(String))
            column.MaxLength = 40
            column.AllowDBNull = False
            Dim AcCompanyID = .Columns.Add("AcCompanyID", GetType(String))
            AcCompanyID.MaxLength = 20
            AcCompanyID.AllowDBNull = False
            ' Defaults only fill columns of a new row that are never assigned; DoSyncData sets
            ' every column explicitly anyway.
            AcCompanyID.DefaultValue = Me.AcCompanyID
            Dim AcStockID As DataColumn = .Columns.Add("AcStockID", GetType(String))
            AcStockID.MaxLength = 40
            AcStockID.AllowDBNull = False
            Dim AcStockUOMID As DataColumn = .Columns.Add("AcStockUOMID", GetType(String))
            AcStockUOMID.MaxLength = 20
            AcStockUOMID.AllowDBNull = False
            Dim AcStockUOMIDBaseID As DataColumn = .Columns.Add("AcStockUOMIDBaseID", GetType(String))
            AcStockUOMIDBaseID.MaxLength = 20
            AcStockUOMIDBaseID.AllowDBNull = False
            Dim StockDescription1 As DataColumn = .Columns.Add("StockDescription1", GetType(String))
            StockDescription1.MaxLength = 100
            StockDescription1.AllowDBNull = False
            Dim StockDescription2 As DataColumn = .Columns.Add("StockDescription2", GetType(String))
            StockDescription2.MaxLength = 100
            StockDescription2.AllowDBNull = False
            Dim StockUOMRate As DataColumn = .Columns.Add("StockUOMRate", GetType(Decimal))
            StockUOMRate.AllowDBNull = False
            StockUOMRate.DefaultValue = 1
            Dim StockCost As DataColumn = .Columns.Add("StockCost", GetType(Decimal))
            StockCost.AllowDBNull = False
            StockCost.DefaultValue = 0
            Dim StockPrice1 As DataColumn = .Columns.Add("StockPrice1", GetType(Decimal))
            StockPrice1.AllowDBNull = False
            StockPrice1.DefaultValue = 0
            Dim StockPrice2 As DataColumn = .Columns.Add("StockPrice2", GetType(Decimal))
            StockPrice2.AllowDBNull = False
            StockPrice2.DefaultValue = 0
            Dim StockPrice3 As DataColumn = .Columns.Add("StockPrice3", GetType(Decimal))
            StockPrice3.AllowDBNull = False
            StockPrice3.DefaultValue = 0
            Dim StockPrice4 As DataColumn = .Columns.Add("StockPrice4", GetType(Decimal))
            StockPrice4.AllowDBNull = False
            StockPrice4.DefaultValue = 0
            Dim StockPrice5 As DataColumn = .Columns.Add("StockPrice5", GetType(Decimal))
            StockPrice5.AllowDBNull = False
            StockPrice5.DefaultValue = 0

            Dim StockBarcode As DataColumn = .Columns.Add("StockBarcode", GetType(String))
            StockBarcode.MaxLength = 40
            StockBarcode.AllowDBNull = False
            Dim AcStockBrandID As DataColumn = .Columns.Add("AcStockBrandID", GetType(String))
            AcStockBrandID.MaxLength = 20
            AcStockBrandID.AllowDBNull = False
            AcStockBrandID.DefaultValue = "NA"
            Dim AcStockGroupID As DataColumn = .Columns.Add("AcStockGroupID", GetType(String))
            AcStockGroupID.MaxLength = 20
            AcStockGroupID.AllowDBNull = False
            AcStockBrandID.DefaultValue = "NA"
            Dim AcStockCategoryID As DataColumn = .Columns.Add("AcStockCategoryID", GetType(String))
            AcStockCategoryID.MaxLength = 20
            AcStockCategoryID.AllowDBNull = False
            AcStockCategoryID.DefaultValue = "NA"
            Dim AcStockColorID As DataColumn = .Columns.Add("AcStockColorID", GetType(String))
            AcStockColorID.MaxLength = 20
            AcStockColorID.AllowDBNull = False
            AcStockColorID.DefaultValue = "NA"
            Dim AcStockSizeID As DataColumn = .Columns.Add("AcStockSizeID", GetType(String))
            AcStockSizeID.MaxLength = 20
            AcStockSizeID.AllowDBNull = False
            AcStockSizeID.DefaultValue = "NA"
            Dim AcStockUDGroup1ID As DataColumn = .Columns.Add("AcStockUDGroup1ID", GetType(String))
            AcStockUDGroup1ID.MaxLength = 20
            AcStockUDGroup1ID.AllowDBNull = False
            AcStockUDGroup1ID.DefaultValue = "NA"
            Dim AcStockUDGroup2ID As DataColumn = .Columns.Add("AcStockUDGroup2ID", GetType(String))
            AcStockUDGroup2ID.MaxLength = 20
            AcStockUDGroup2ID.AllowDBNull = False
            AcStockUDGroup2ID.DefaultValue = "NA"
            Dim AcStockUDGroup3ID As DataColumn = .Columns.Add("AcStockUDGroup3ID", GetType(String))
            AcStockUDGroup3ID.MaxLength = 20
            AcStockUDGroup3ID.AllowDBNull = False
            AcStockUDGroup3ID.DefaultValue = "NA"

            Dim StockIsActive As DataColumn = .Columns.Add("StockIsActive", GetType(String))
            StockIsActive.MaxLength = 1
            StockIsActive.AllowDBNull = False
            StockIsActive.DefaultValue = "Y"

            Dim AcEInvoiceItemTaxTypeID As DataColumn = .Columns.Add("AcEInvoiceItemTaxTypeID", GetType(String))
            AcEInvoiceItemTaxTypeID.MaxLength = 20
            AcEInvoiceItemTaxTypeID.AllowDBNull = False
            AcEInvoiceItemTaxTypeID.DefaultValue = "06"

            ' The key makes Rows.Find work in DoSyncData. It also enforces that each combination
            ' of company, stock and UOM appears at most once per batch.
            ImportKey = New DataColumn() {AcCompanyID, AcStockID, AcStockUOMID}
            .PrimaryKey = ImportKey
        End With
        Return FdtAcDORVITIAStock
    End Function

End Class
