' Imports stock master rows from spreadsheet files in ImportPath into the database, one file at a
' time in sorted order. DoSyncData checks each file's headers against FExpectedColumnList and
' moves files that fail into an Error subfolder. For files that pass, it copies each row into the
' FdtAcDALLETORStock buffer with defaults and truncation applied. Every BATCH_COMMIT_COUNT rows,
' and after the last row, the buffer is written to the staging table and a stored procedure
' applies that batch to the stock master. The file then moves to a Processed subfolder, and the
' overall SyncStatus is set from whether any file ended in error.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports DevExpress.XtraEditors
Imports SmartAccLibrary

''' <summary>
''' Imports stock master spreadsheets from ImportPath. Rows go to the AcDALLETORStock staging table
''' in batches of BATCH_COMMIT_COUNT, and a stored procedure applies each batch to the stock master.
''' </summary>
Public Class SmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced with a new, unopened connection to myDBConnection at the start of every DoSyncData
    ''' run.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Header names that every spreadsheet must contain. DoInit_ExpectedColumnList fills it, and
    ''' IsValidExcelColumns checks it before any row is read. Each name is also read by DoSyncData,
    ''' so a column missing from this list but read there would fail at runtime instead of at the
    ''' check.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Buffer shared by DoSyncData, which fills it, and DoSaveToDatabase_AcDALLETORStock, which
    ''' bulk copies it. It is rebuilt for each file and emptied after each batch, so it holds only
    ''' the rows of the batch being built.
    ''' </summary>
    Private FdtAcDALLETORStock As DataTable
    ''' <summary>
    ''' Rows read before each save-and-apply cycle. It also caps SqlBulkCopy.BatchSize.
    ''' </summary>
    Private Const BATCH_COMMIT_COUNT As Integer = 5000
    ''' <summary>
    ''' Timeout in seconds for the staging truncate and the bulk copy. The stored procedure uses its
    ''' own value.
    ''' </summary>
    Private Const COMMAND_TIME_OUT As Integer = 3600

    ''' <summary>
    ''' Delegates directly to SmartIntegrationTaskBase.RunProcess and adds no behaviour of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Sets the inherited AcIntegrationTaskMID to DALLETOR_IMPORT_STOCK when the task object is
    ''' created.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.DALLETOR_IMPORT_STOCK
    End Sub

    ''' <summary>
    ''' Drives the whole import. Any exception thrown inside the Try, including the batch failures
    ''' raised on purpose below, ends processing of all remaining files and marks the run Failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim totalProcessedCount As Integer = 0

        ' -----------------------------------------------------------------------
        ' Init
        ' -----------------------------------------------------------------------

        DoInit_ExpectedColumnList()

        ' Bound to the task's configured database connection string.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try
            ' Becomes True when a file is rejected for its format or cannot be moved to Processed,
            ' and decides the final SyncStatus after the loop.
            Dim isMoveFailed As Boolean = False
            '-----------------------------------------------------------------------
            'Process
            '-----------------------------------------------------------------------

            Dim objSMI As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim iProcessCount As Integer = 0
            Dim iTotalFilesCount As Integer = 0

            Dim strFilePath As String = ImportPath
            Dim strFileName As String = FileFormatFileName

            ' Both folders sit inside ImportPath and are created only when first needed.
            Dim strErrorFolder As String = Path.Combine(strFilePath, "Error")
            Dim strCompletedFolder As String = Path.Combine(strFilePath, "Processed")

            ' TopDirectoryOnly keeps files already moved into Error or Processed from being picked
            ' up again on a later run.
            Dim filelist As String() = Directory.GetFiles(strFilePath, strFileName, SearchOption.TopDirectoryOnly)

            ' Sort the list in ascending order
            Array.Sort(filelist)

            iTotalFilesCount = filelist.Length

            ' The progress bar counts files, not rows. It advances by one as each file starts.
            pbarMaster.Properties.Maximum = iTotalFilesCount
            pbarMaster.Position = 0

            For Each filename In filelist
                ' Reset for each file, but the value after the loop (or in the Catch) is what the
                ' run ends with.
                SyncStatus = SyncStatusEnum.Success

                'Start  loop

                iProcessCount += 1
                totalProcessedCount += 1

                lblProgress.Text = $"Processing file: {filename} [{iProcessCount.ToString("n0")}/{iTotalFilesCount.ToString("n0")} files]"
                Me.DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar during this long,
                ' single-threaded loop.
                Application.DoEvents()

                '-------------------------------------------------------------------
                'Import Excel to Dataset
                '-------------------------------------------------------------------

                Dim objSmartExcelLib As New SmartExcelLib

                ' Only the first table of DatasetForProcessing is used below, both for the header
                ' check and for the rows.
                objSmartExcelLib.DoImportFile(filename, True)
                Dim ds As DataSet = objSmartExcelLib.DatasetForProcessing

                lblProgress.Text = $"Rows detected: {ds.Tables(0).Rows.Count.ToString("n0")}"
                Me.DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Collects the rejection message for DoAddLog, while the same lines are written to
                ' SyncErrorLog.
                Dim ImportSB As New StringBuilder

                '-------------------------------------------------------------------
                'Column Checking
                '-------------------------------------------------------------------

                Dim ColumnsNotFound As New List(Of String)

                ' Every missing header is listed, not just the first. The file is skipped before
                ' any row is buffered, so a bad file never touches the staging table.
                If Not IsValidExcelColumns(ds, ColumnsNotFound) Then
                    ImportSB.AppendLine()
                    ImportSB.AppendLine($"Invalid File Format: {filename}{vbCrLf}Columns must exists for:")
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {filename}{vbCrLf}Columns must exists for:")

                    For Each strColumn As String In ColumnsNotFound
                        ImportSB.AppendLine($"{strColumn}")
                        SyncErrorLog.AppendLine($"{strColumn}")
                    Next

                    Me.DoAddLog(ImportSB.ToString)

                    If Not Directory.Exists(strErrorFolder) Then
                        Directory.CreateDirectory(strErrorFolder)
                    End If

                    ' The move is a copy with overwrite followed by a delete, so a same-named file
                    ' already in Error is replaced. If the copy fails, the original stays in
                    ' ImportPath and is picked up again on the next run.
                    Try
                        File.Copy(filename, Path.Combine(strErrorFolder, Path.GetFileName(filename)), True)
                        File.Delete(filename)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {strErrorFolder}. {ex.Message}")
                    End Try
                    ' Set even when the move succeeded, so any rejected file makes the run end as
                    ' Failed.
                    isMoveFailed = True
                    Continue For
                End If

                ' A new table per file gets its AcCompanyID default from the current AcCompanyID.
                FdtAcDALLETORStock = DataTable_AcDALLETORStock()

                Dim iRecCount As Integer = 0
                Dim iTotalRecCount As Integer = ds.Tables(0).Rows.Count
                ' Number of batches shown in the progress text. For example, 12000 rows gives
                ' Floor(2.4) + 1 = 3, matching the saves at rows 5000, 10000 and 12000.
                Dim iTotalCommitCount As Integer = Math.Floor(iTotalRecCount * 1 / BATCH_COMMIT_COUNT) + 1
                Dim iProcessCommitCount As Integer = 0

                For Each dsrow As DataRow In ds.Tables(0).Rows
                    iRecCount += 1

                    Dim strAcStockID As String = dsrow("AcStockID").ToString
                    Dim strAcStockUOMID As String = dsrow("AcStockUOMID").ToString
                    Dim strStockDescription1 As String = dsrow("StockDescription1").ToString

                    Application.DoEvents()

                    ' The lookup uses the primary key (company, stock, UOM). A repeated key within
                    ' the same batch reuses the earlier row, so the later spreadsheet row
                    ' overwrites it and only one row per key reaches the staging table.
                    Dim rowFind As DataRow = FdtAcDALLETORStock.Rows.Find(New Object() {AcCompanyID, strAcStockID, strAcStockUOMID})
                    Dim rowExists As Boolean = False
                    Dim rowImport As DataRow = Nothing

                    If rowFind Is Nothing Then
                        'New
                        rowImport = FdtAcDALLETORStock.NewRow
                        rowExists = False
                    Else
                        'Changes
                        rowImport = rowFind
                        rowExists = True
                    End If

                    ' A new GUID is assigned every time, so an overwritten duplicate also receives
                    ' a new ID.
                    rowImport("AcDALLETORStockID") = Guid.NewGuid.ToString
                    rowImport("AcCompanyID") = AcCompanyID
                    rowImport("AcStockID") = dsrow("AcStockID").ToString
                    rowImport("AcStockUOMID") = dsrow("AcStockUOMID").ToString

                    ' A blank base UOM falls back to the row's own UOM. DBNull.ToString gives an
                    ' empty string, so empty cells count as blank too.
                    Dim strBaseUOMID As String = dsrow("AcStockUOMIDBaseID").ToString
                    If String.IsNullOrEmpty(strBaseUOMID) Then
                        strBaseUOMID = dsrow("AcStockUOMID").ToString
                    End If
                    rowImport("AcStockUOMIDBaseID") = strBaseUOMID

                    Dim strDescription1 As String = dsrow("StockDescription1").ToString
                    ' Descriptions are cut to 100 characters to match MaxLength on the buffer
                    ' column, which would otherwise throw on assignment. Other string columns are
                    ' not cut here, so a longer value throws and ends the run through the outer
                    ' Catch.
                    If strDescription1.Length > 100 Then
                        strDescription1 = strDescription1.Substring(0, 100)
                    End If
                    rowImport("StockDescription1") = strDescription1

                    Dim strDescription2 As String = dsrow("StockDescription2").ToString
                    If strDescription2.Length > 100 Then
                        strDescription2 = strDescription2.Substring(0, 100)
                    End If
                    rowImport("StockDescription2") = strDescription2

                    Dim strUOMRate As String = dsrow("StockUOMRate").ToString
                    Dim dblUOMRate As Decimal = 1
                    ' TryParse sets its output to 0 on failure, so the rate is reset to 1. For
                    ' example, "abc" becomes 1, and an empty cell also becomes 1. Parsing uses the
                    ' current culture.
                    If Not Decimal.TryParse(strUOMRate, dblUOMRate) Then
                        dblUOMRate = 1
                    End If
                    rowImport("StockUOMRate") = dblUOMRate

                    Dim strCost As String = dsrow("StockCost").ToString
                    Dim dblCost As Decimal = 0
                    ' Cost and the five prices default to 0 when the cell is blank or not a
                    ' number. The reset is redundant with TryParse's own failure value.
                    If Not Decimal.TryParse(strCost, dblCost) Then
                        dblCost = 0
                    End If
                    rowImport("StockCost") = dblCost

                    Dim strPrice1 As String = dsrow("StockPrice1").ToString
                    Dim dblPrice1 As Decimal = 0
                    If Not Decimal.TryParse(strPrice1, dblPrice1) Then
                        dblPrice1 = 0
                    End If
                    rowImport("StockPrice1") = dblPrice1

                    Dim strPrice2 As String = dsrow("StockPrice2").ToString
                    Dim dblPrice2 As Decimal = 0
                    If Not Decimal.TryParse(strPrice2, dblPrice2) Then
                        dblPrice2 = 0
                    End If
                    rowImport("StockPrice2") = dblPrice2

                    Dim strPrice3 As String = dsrow("StockPrice3").ToString
                    Dim dblPrice3 As Decimal = 0
                    If Not Decimal.TryParse(strPrice3, dblPrice3) Then
                        dblPrice3 = 0
                    End If
                    rowImport("StockPrice3") = dblPrice3

                    Dim strPrice4 As String = dsrow("StockPrice4").ToString
                    Dim dblPrice4 As Decimal = 0
                    If Not Decimal.TryParse(strPrice4, dblPrice4) Then
                        dblPrice4 = 0
                    End If
                    rowImport("StockPrice4") = dblPrice4

                    Dim strPrice5 As String = dsrow("StockPrice5").ToString
                    Dim dblPrice5 As Decimal = 0
                    If Not Decimal.TryParse(strPrice5, dblPrice5) Then
                        dblPrice5 = 0
                    End If
                    rowImport("StockPrice5") = dblPrice5


                    ' A blank barcode falls back to the stock code.
                    Dim strStockBarcode As String = dsrow("StockBarcode").ToString
                    If String.IsNullOrEmpty(strStockBarcode) Then
                        strStockBarcode = dsrow("AcStockID").ToString
                    End If
                    rowImport("StockBarcode") = strStockBarcode

                    Dim strAcStockBrandID As String = dsrow("AcStockBrandID").ToString
                    If String.IsNullOrEmpty(strAcStockBrandID) Then
                        ' Blank classification codes fall back to "NA". This matches the column
                        ' defaults set in DataTable_AcDALLETORStock.
                        strAcStockBrandID = "NA"
                    End If
                    rowImport("AcStockBrandID") = strAcStockBrandID

                    ' The same "NA" fallback is repeated for group, category, colour, size and the
                    ' three user-defined groups.
                    Dim strAcStockGroupID As String = dsrow("AcStockGroupID").ToString
                    If String.IsNullOrEmpty(strAcStockGroupID) Then
                        strAcStockGroupID = "NA"
                    End If
                    rowImport("AcStockGroupID") = strAcStockGroupID

                    Dim strAcStockCategoryID As String = dsrow("AcStockCategoryID").ToString
                    If String.IsNullOrEmpty(strAcStockCategoryID) Then
                        strAcStockCategoryID = "NA"
                    End If
                    rowImport("AcStockCategoryID") = strAcStockCategoryID

                    Dim strAcStockColorID As String = dsrow("AcStockColorID").ToString
                    If String.IsNullOrEmpty(strAcStockColorID) Then
                        strAcStockColorID = "NA"
                    End If
                    rowImport("AcStockColorID") = strAcStockColorID

                    Dim strAcStockSizeID As String = dsrow("AcStockSizeID").ToString
                    If String.IsNullOrEmpty(strAcStockSizeID) Then
                        strAcStockSizeID = "NA"
                    End If
                    rowImport("AcStockSizeID") = strAcStockSizeID

                    Dim strAcStockUDGroup1ID As String = dsrow("AcStockUDGroup1ID").ToString
                    If String.IsNullOrEmpty(strAcStockUDGroup1ID) Then
                        strAcStockUDGroup1ID = "NA"
                    End If
                    rowImport("AcStockUDGroup1ID") = strAcStockUDGroup1ID

                    Dim strAcStockUDGroup2ID As String = dsrow("AcStockUDGroup2ID").ToString
                    If String.IsNullOrEmpty(strAcStockUDGroup2ID) Then
                        strAcStockUDGroup2ID = "NA"
                    End If
                    rowImport("AcStockUDGroup2ID") = strAcStockUDGroup2ID

                    Dim strAcStockUDGroup3ID As String = dsrow("AcStockUDGroup3ID").ToString
                    If String.IsNullOrEmpty(strAcStockUDGroup3ID) Then
                        strAcStockUDGroup3ID = "NA"
                    End If
                    rowImport("AcStockUDGroup3ID") = strAcStockUDGroup3ID


                    ' A blank active flag becomes "Y". The column's MaxLength is 1, so a longer
                    ' value such as "Yes" throws on assignment.
                    Dim strStockIsActive As String = dsrow("StockIsActive").ToString
                    If String.IsNullOrEmpty(strStockIsActive) Then
                        strStockIsActive = "Y"
                    End If
                    rowImport("StockIsActive") = strStockIsActive
                    ' DBNull.ToString turns an empty ISBN cell into an empty string, so this
                    ' nullable column receives "" rather than null.
                    rowImport("StockISBN") = dsrow("StockISBN").ToString
                    Dim strEInvoiceTaxType As String = dsrow("AcEInvoiceItemTaxTypeID").ToString

                    ' A blank e-invoice tax type gets the same "06" value that
                    ' DataTable_AcDALLETORStock sets as the column default.
                    If String.IsNullOrEmpty(strEInvoiceTaxType) Then
                        strEInvoiceTaxType = "06"
                    End If
                    rowImport("AcEInvoiceItemTaxTypeID") = strEInvoiceTaxType

                    rowImport("StockExtraRemark1") = dsrow("StockExtraRemark1").ToString
                    rowImport("StockExtraRemark2") = dsrow("StockExtraRemark2").ToString
                    rowImport("StockExtraRemark3") = dsrow("StockExtraRemark3").ToString
                    rowImport("StockExtraRemark4") = dsrow("StockExtraRemark4").ToString

                    ' Only new rows are added. A row found by key is already in the table and was
                    ' edited in place, so it is committed instead of added again.
                    If rowExists = False Then
                        FdtAcDALLETORStock.Rows.Add(rowImport)
                    Else
                        FdtAcDALLETORStock.AcceptChanges()
                    End If

                    ' A save runs at every multiple of BATCH_COMMIT_COUNT and after the last row.
                    ' For example, 12000 rows save at 5000, 10000 and 12000. An empty sheet never
                    ' enters the loop, saves nothing, and is still moved to Processed.
                    If iRecCount Mod BATCH_COMMIT_COUNT = 0 Or iRecCount = iTotalRecCount Then
                        'Save to database
                        iProcessCommitCount += 1
                        lblProgress.Text = $"Saving imported records to database...batch {iProcessCommitCount.ToString}/{iTotalCommitCount.ToString}"
                        DoAddLog(lblProgress.Text)
                        Dim errorLog As String = String.Empty
                        ' A failure stops the whole run. The file stays in ImportPath, while
                        ' batches of this file that were already applied stay in the stock master.
                        If Not DoSaveToDatabase_AcDALLETORStock(errorLog) Then
                            Throw New Exception(errorLog)
                        End If

                        lblProgress.Text = $"  Applying new and changes on stock master...".ToString
                        DoAddLog(lblProgress.Text)

                        Application.DoEvents()

                        Dim errorLog2 As String = String.Empty
                        ' Must run after the staging save, because the procedure works from
                        ' whatever the staging table holds, which at this point is exactly this
                        ' batch.
                        If Not DoSaveToDatabase_ApplyNewOrChanges(errorLog2) Then
                            DoAddLog(errorLog2)
                            Throw New Exception(errorLog2)
                        End If

                        ' Empties the buffer for the next batch. A key that repeats in a later
                        ' batch therefore becomes a new row there, not an update of the earlier
                        ' one.
                        FdtAcDALLETORStock.Rows.Clear()
                        FdtAcDALLETORStock.AcceptChanges()
                    End If
                Next

                If Not Directory.Exists(strCompletedFolder) Then
                    Directory.CreateDirectory(strCompletedFolder)
                End If

                ' The move to Processed uses the same copy-with-overwrite-then-delete as the Error
                ' move. If it fails, the file's data is already in the database, but the file
                ' stays in ImportPath and is imported again next run.
                Try
                    File.Copy(filename, Path.Combine(strCompletedFolder, Path.GetFileName(filename)), True)
                    File.Delete(filename)
                Catch ex As Exception
                    Me.DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine($"Failed to move file to {strCompletedFolder}. {ex.Message}")
                    SyncStatus = SyncStatusEnum.Failed
                    isMoveFailed = True
                    Application.DoEvents()
                End Try

            Next

            ' Any invalid or unmoved file turns the run into Failed, even though the other files
            ' were imported.
            If isMoveFailed = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()

                'Exit common completed part
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If


        Catch ex As Exception
            ' Reached on any exception in the loop, including a failed batch save or apply. Files
            ' not yet processed stay in ImportPath.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    '----------------------------------------------------------------
    'Save to database
    '----------------------------------------------------------------
    Private Function DoSaveToDatabase_AcDALLETORStock(ByRef paramError As String) As Boolean
        ' Replaces the staging table's contents with the current buffer. On failure it returns
        ' False, and the exception message comes back through paramError.
        Dim result As Boolean = False
        Try

            ' Marks every buffered row unchanged before the copy. WriteToServer(DataTable) writes
            ' all rows that are not deleted.
            FdtAcDALLETORStock.AcceptChanges()

            ' BatchSize follows the rows actually buffered, capped at BATCH_COMMIT_COUNT. For
            ' example, a final batch of 2000 rows gives BatchSize 2000, and an empty buffer gives
            ' 5000.
            Dim iBatchSize As Integer = FdtAcDALLETORStock.Rows.Count

            If iBatchSize = 0 Then
                iBatchSize = BATCH_COMMIT_COUNT
            ElseIf iBatchSize > BATCH_COMMIT_COUNT Then
                iBatchSize = BATCH_COMMIT_COUNT
            End If

            Using myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                ' Truncating first means the staging table holds only this batch, so the apply
                ' procedure sees each batch once. It runs on its own connection, separate from the
                ' bulk copy, with no shared transaction.
                Dim commandClear As New SqlCommand("TRUNCATE TABLE AcDALLETORStock", myConnection)
                commandClear.CommandType = CommandType.Text
                commandClear.CommandTimeout = COMMAND_TIME_OUT
                commandClear.ExecuteNonQuery()
            End Using

            Using myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                ' The column order warning in the existing comment also covers every column added
                ' or removed in DataTable_AcDALLETORStock.
                Using bulkCopy As New SqlBulkCopy(myConnection)

                    ' No ColumnMappings are set, so SqlBulkCopy maps by ordinal. The column order
                    ' in DataTable_AcDALLETORStock must match the staging table's column order.
                    bulkCopy.DestinationTableName = "AcDALLETORStock"
                    bulkCopy.BatchSize = iBatchSize
                    bulkCopy.BulkCopyTimeout = COMMAND_TIME_OUT
                    bulkCopy.WriteToServer(FdtAcDALLETORStock)
                End Using

            End Using
            result = True

        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the apply stored procedure with no parameters. It depends only on what
    ''' DoSaveToDatabase_AcDALLETORStock left in the staging table, so it must always run right
    ''' after that save. The exception message comes back through paramErrorLog.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges(ByRef paramErrorLog As String) As Boolean
        Dim result As Boolean = False

        Using myConnection = New SqlConnection(myDBConnection.DBConnectionString)

            Try
                myConnection.Open()

                Dim command As New SqlCommand("pfImportAcDALLETORStock_AcStockCompanyAddNewUpdateExists", myConnection)
                command.CommandType = CommandType.StoredProcedure
                ' 30 * 60 = 1800 seconds, half of COMMAND_TIME_OUT.
                command.CommandTimeout = 30 * 60 'half an hour
                command.ExecuteNonQuery()

                result = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                result = False
            Finally
                ' Closing here is in addition to the disposal done by the enclosing Using block.
                myConnection.Close()
            End Try

        End Using

        Return result
    End Function

    '----------------------------------------------------------------
    'Excel column
    '----------------------------------------------------------------

    Private Sub DoInit_ExpectedColumnList()
        ' These names must match the dsrow lookups in DoSyncData. A name read there but missing
        ' here would pass the check and then fail on the first row.
        With FExpectedColumnList
            .Add("AcStockID")
            .Add("AcStockUOMID")
            .Add("AcStockUOMIDBaseID")
            .Add("StockDescription1")
            .Add("StockDescription2")
            .Add("StockUOMRate")
            .Add("StockCost")
            .Add("StockPrice1")
            .Add("StockPrice2")
            .Add("StockPrice3")
            .Add("StockPrice4")
            .Add("StockPrice5")
            .Add("StockBarcode")
            .Add("AcStockBrandID")
            .Add("AcStockGroupID")
            .Add("AcStockCategoryID")
            .Add("AcStockColorID")
            .Add("AcStockSizeID")
            .Add("AcStockUDGroup1ID")
            .Add("AcStockUDGroup2ID")
            .Add("AcStockUDGroup3ID")
            .Add("StockIsActive")
            .Add("StockISBN")
            .Add("AcEInvoiceItemTaxTypeID")
            .Add("StockExtraRemark1")
            .Add("StockExtraRemark2")
            .Add("StockExtraRemark3")
            .Add("StockExtraRemark4")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected header exists in the first table. Missing names are
    ''' appended to the caller's list, which must already be created.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim result As Boolean = False

        Try

            Dim notFoundCount As Integer = 0

            For Each strColumnName As String In FExpectedColumnList

                ' IndexOf returns -1 for a missing column, so only a negative index counts as not
                ' found.
                Dim index As Integer = dsExcelImported.Tables(0).Columns.IndexOf(strColumnName)
                If index < 0 Then
                    notFoundCount += 1
                    paramColumnsNotFound.Add(strColumnName)
                End If

            Next

            If notFoundCount = 0 Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            ' Any exception yields False, and the caller's list may then hold only the names found
            ' missing before the exception.
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds the in-memory staging buffer. Its column order must match the database table for the
    ''' ordinal bulk copy, and MaxLength limits make over-long values throw on assignment instead of
    ''' at the server.
    ''' </summary>
    Public Function DataTable_AcDALLETORStock() As DataTable
        Dim result As New DataTable("AcDALLETORStock")
        Dim col1 As DataColumn = result.Columns.Add("AcDALLETORStockID", GetType(System.String))
        ' A GUID string is 36 characters, within the limit of 40.
        col1.MaxLength = 40
        col1.AllowDBNull = False
        Dim col2 As DataColumn = result.Columns.Add("AcCompanyID", GetType(System.String))
        col2.MaxLength = 20
        col2.AllowDBNull = False
        ' The default is read from AcCompanyID when the table is built, not when a row is added.
        col2.DefaultValue = AcCompanyID
        Dim col3 As DataColumn = result.Columns.Add("AcStockID", GetType(System.String))
        col3.MaxLength = 40
        col3.AllowDBNull = False
        Dim col4 As DataColumn = result.Columns.Add("AcStockUOMID", GetType(System.String))
        col4.MaxLength = 20
        col4.AllowDBNull = False

        Dim col5 As DataColumn = result.Columns.Add("AcStockUOMIDBaseID", GetType(System.String))
        col5.MaxLength = 20
        col5.AllowDBNull = False

        Dim col6 As DataColumn = result.Columns.Add("StockDescription1", GetType(System.String))
        col6.MaxLength = 100
        col6.AllowDBNull = False
        Dim col7 As DataColumn = result.Columns.Add("StockDescription2", GetType(System.String))
        col7.MaxLength = 100
        col7.AllowDBNull = False
        Dim col8 As DataColumn = result.Columns.Add("StockUOMRate", GetType(System.Decimal))
        col8.AllowDBNull = False
        col8.DefaultValue = 1
        Dim col9 As DataColumn = result.Columns.Add("StockCost", GetType(System.Decimal))
        col9.AllowDBNull = False
        col9.DefaultValue = 0
        Dim col10 As DataColumn = result.Columns.Add("StockPrice1", GetType(System.Decimal))
        col10.AllowDBNull = False
        col10.DefaultValue = 0
        Dim col11 As DataColumn = result.Columns.Add("StockPrice2", GetType(System.Decimal))
        col11.AllowDBNull = False
        col11.DefaultValue = 0

        Dim col12 As DataColumn = result.Columns.Add("StockPrice3", GetType(System.Decimal))
        col12.AllowDBNull = False
        col12.DefaultValue = 0

        Dim col13 As DataColumn = result.Columns.Add("StockPrice4", GetType(System.Decimal))
        col13.AllowDBNull = False
        col13.DefaultValue = 0

        Dim col14 As DataColumn = result.Columns.Add("StockPrice5", GetType(System.Decimal))
        col14.AllowDBNull = False
        col14.DefaultValue = 0

        Dim col15 As DataColumn = result.Columns.Add("StockBarcode", GetType(System.String))
        col15.MaxLength = 40
        col15.AllowDBNull = False

        ' The "NA" defaults mirror the fallbacks applied in DoSyncData, so blank codes get the
        ' same value either way.
        Dim col17 As DataColumn = result.Columns.Add("AcStockBrandID", GetType(System.String))
        col17.MaxLength = 20
        col17.AllowDBNull = False
        col17.DefaultValue = "NA"

        Dim col18 As DataColumn = result.Columns.Add("AcStockGroupID", GetType(System.String))
        col18.MaxLength = 20
        col18.AllowDBNull = False
        col17.DefaultValue = "NA"

        Dim col19 As DataColumn = result.Columns.Add("AcStockCategoryID", GetType(System.String))
        col19.MaxLength = 20
        col19.AllowDBNull = False
        col19.DefaultValue = "NA"

        Dim col20 As DataColumn = result.Columns.Add("AcStockColorID", GetType(System.String))
        col20.MaxLength = 20
        col20.AllowDBNull = False
        col20.DefaultValue = "NA"

        Dim col21 As DataColumn = result.Columns.Add("AcStockSizeID", GetType(System.String))
        col21.MaxLength = 20
        col21.AllowDBNull = False
        col21.DefaultValue = "NA"

        Dim col22 As DataColumn = result.Columns.Add("AcStockUDGroup1ID", GetType(System.String))
        col22.MaxLength = 20
        col22.AllowDBNull = False
        col22.DefaultValue = "NA"

        Dim col23 As DataColumn = result.Columns.Add("AcStockUDGroup2ID", GetType(System.String))
        col23.MaxLength = 20
        col23.AllowDBNull = False
        col23.DefaultValue = "NA"

        Dim col24 As DataColumn = result.Columns.Add("AcStockUDGroup3ID", GetType(System.String))
        col24.MaxLength = 20
        col24.AllowDBNull = False
        col24.DefaultValue = "NA"

        Dim col26 As DataColumn = result.Columns.Add("StockIsActive", GetType(System.String))
        col26.MaxLength = 1
        col26.AllowDBNull = False
        col26.DefaultValue = "Y"

        ' ISBN and the four extra remarks are the only columns that allow nulls.
        Dim col27 As DataColumn = result.Columns.Add("StockISBN", GetType(System.String))
        col27.MaxLength = 30
        col27.AllowDBNull = True

        Dim col28 As DataColumn = result.Columns.Add("AcEInvoiceItemTaxTypeID", GetType(System.String))
        col28.MaxLength = 20
        col28.AllowDBNull = False
        col28.DefaultValue = "06"

        Dim col31 As DataColumn = result.Columns.Add("StockExtraRemark1", GetType(System.String))
        col31.MaxLength = 100
        col31.AllowDBNull = True
        Dim col32 As DataColumn = result.Columns.Add("StockExtraRemark2", GetType(System.String))
        col32.MaxLength = 100
        col32.AllowDBNull = True
        Dim col33 As DataColumn = result.Columns.Add("StockExtraRemark3", GetType(System.String))
        col33.MaxLength = 100
        col33.AllowDBNull = True
        Dim col34 As DataColumn = result.Columns.Add("StockExtraRemark4", GetType(System.String))
        col34.MaxLength = 100
        col34.AllowDBNull = True

        ' The key (company, stock, UOM) makes Rows.Find work in DoSyncData, and makes Rows.Add
        ' throw if a duplicate key is added directly.
        result.PrimaryKey = {col2, col3, col4}

        Return result
    End Function

End Class
