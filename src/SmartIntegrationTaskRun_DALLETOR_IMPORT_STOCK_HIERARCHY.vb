' Imports stock hierarchy rows from spreadsheet files in the import folder and saves each new
' AcStockUDGroup3ID group through a stored procedure. DoSyncData lists the matching files in name
' order and loads each with SmartExcelLib. It checks the first table against FExpectedColumnList
' through IsValidExcelColumns and moves files that fail to an Error subfolder. For a valid file it
' takes the distinct AcStockUDGroup3ID values and skips those already in the database. For each
' remaining row it builds an ImportStockHierarchy in DoCalculate and writes it with
' DoSaveToDatabase, then moves the file to a Processed subfolder.
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient

Public Class SmartIntegrationTaskRun_DALLETOR_IMPORT_STOCK_HIERARCHY
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced in DoSyncData by a connection on the task's connection string and passed to
    ''' SmartCompanySystemSetting; saves open their own connections instead.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Required column names that IsValidExcelColumns checks the first sheet table against.
    ''' </summary>
    Dim FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Delegates entirely to the base run.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Sets the task identity in the constructor, so it is known before any run starts.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.DALLETOR_IMPORT_STOCK_HIERARCHY
    End Sub

    ''' <summary>
    ''' An exception that escapes the per-file work, including a failed DoCalculate or
    ''' DoSaveToDatabase, lands in the outer Catch. That stops the remaining files, leaves the
    ''' current file in the import folder, and marks the run Failed with the message in
    ''' SyncErrorLog.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim lCurrentDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim lTotalRecords As Integer
        lTotalRecords = 0

        ' Must run before IsValidExcelColumns, which reads FExpectedColumnList.
        DoInit_ExpectedColumnList()

        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Dim myAcCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        Dim myApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            Dim lHasMoveError As Boolean = False
            Dim lTotalFilesToBeReturn As Integer = 0
            Dim lTotalFilesToProcessed As Integer = 0
            Dim lFilesToProcess, lFilesToError, lFilesToProcessed As String
            Dim myAcExcelLib As SmartExcelLib

            Dim myAcIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            lTotalFilesToBeReturn = 0
            lTotalFilesToProcessed = 0

            lFilesToProcess = ImportPath
            ' Error and Processed are subfolders of the import folder; the search below covers the
            ' top directory only, so files already moved there are not listed again.
            lFilesToError = Path.Combine(lFilesToProcess, "Error")
            lFilesToProcessed = Path.Combine(lFilesToProcess, "Processed")
            ' FileFormatFileName is the search pattern; sorting processes files in name order,
            ' e.g. a.xlsx before b.xlsx.
            Dim files = Directory.GetFiles(lFilesToProcess, FileFormatFileName, SearchOption.TopDirectoryOnly)
            Array.Sort(files)

            lTotalFilesToProcessed = files.Length

            ' The master bar counts files and advances by one as each file starts.
            pbarMaster.Properties.Maximum = lTotalFilesToProcessed
            pbarMaster.Position = 0

            For Each lFile In files
                ' Reset for each file; inside the loop only a failed move to Processed sets
                ' Failed, and the final status is decided after the loop from lHasMoveError.
                SyncStatus = SyncStatusEnum.Success

                lTotalFilesToBeReturn += 1
                lTotalRecords += 1

                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", lFile, lTotalFilesToBeReturn.ToString("n0"), lTotalFilesToProcessed.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and bar during this long synchronous
                ' run.
                Application.DoEvents()

                Dim lCompileError As New StringBuilder
                myAcExcelLib = New SmartExcelLib
                ' Only Tables(0) of DatasetForProcessing is checked and read below.
                myAcExcelLib.DoImportFile(lFile, True)

                ' check is valid?
                Dim excelDs As DataSet = myAcExcelLib.DatasetForProcessing
                Dim lColumnsNotFound As New List(Of String)

                ' lColumnsNotFound collects every missing expected column, e.g. a sheet lacking
                ' only AcStockUDGroup2ID lists just that name.
                If Not IsValidExcelColumns(excelDs, lColumnsNotFound) Then
                    lCompileError.AppendLine()
                    ' The same header goes both into the per-file text written to the log and into
                    ' SyncErrorLog, followed by one missing name per line.
                    lCompileError.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", lFile, vbCrLf))

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", lFile, vbCrLf))

                    For Each item In lColumnsNotFound
                        lCompileError.AppendLine(String.Format("{0}", item))
                        SyncErrorLog.AppendLine(String.Format("{0}", item))
                    Next

                    DoAddLog(lCompileError.ToString)

                    If Directory.Exists(lFilesToError) = False Then
                        Directory.CreateDirectory(lFilesToError)
                    End If

                    Try
                        ' Copy with overwrite, then delete, acts as a move that replaces a
                        ' same-named file already in Error; if the copy throws, the delete is
                        ' skipped and the file stays in the import folder.
                        File.Copy(lFile, Path.Combine(lFilesToError, Path.GetFileName(lFile)), True)
                        File.Delete(lFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {lFilesToError}. {ex.Message}")
                    End Try

                    ' An invalid file is logged and moved, and fails the run.
                    lHasMoveError = True
                    Continue For
                End If

                ' get rows: distinct stock hierarchy
                Dim lRows = (From row As DataRow In excelDs.Tables(0).Rows
                             Select row.Field(Of String)("AcStockUDGroup3ID")
                             Distinct).ToList

                ' handle each
                Dim lDocNo As Integer = 0
                ' Values come from Field(Of String), so blank AcStockUDGroup3ID cells collapse
                ' into a single Nothing entry in this distinct list.
                Dim lTotalDocNo As Integer = lRows.Count

                ' myDocNo is an AcStockUDGroup3ID value, although the progress label calls it a
                ' document.
                For Each myDocNo In lRows
                    lDocNo += 1

                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", myDocNo, lDocNo.ToString("n0"), lTotalDocNo.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Groups already in the database are skipped as a whole, so an import adds
                    ' only new AcStockUDGroup3ID values, and every row of a new group is saved.
                    If SmartIntegrationLib.IsStockUDGroup3Exists(myDocNo, myDBConnection) = False Then
                        'Get One Document
                        Dim lView As New DataView(excelDs.Tables(0))
                        Dim lCommand As SymeTra

                        ' GenerateScript(False) turns this template and its parameter into the
                        ' text assigned to RowFilter, which keeps only the rows of the current
                        ' group.
                        lCommand = New SymeTra("[AcStockUDGroup3ID] = @AcStockUDGroup3ID#s")
                        lCommand.SetParameter("AcStockUDGroup3ID", myDocNo, True)

                        lView.RowFilter = lCommand.GenerateScript(False)

                        ' Only names listed here that exist in the sheet are passed to
                        ' ToTable; AcEInvoiceItemTaxTypeID is not checked by
                        ' IsValidExcelColumns.
                        Dim lColumnNames() As String = {"AcStockGroupID", "AcStockCategoryID", "AcStockUDGroup1ID", "AcStockUDGroup2ID", "AcStockUDGroup3ID", "AcEInvoiceItemTaxTypeID"}
                        ' ToTable(False, ...) keeps duplicate rows, so each duplicate row of a
                        ' group is saved separately; e.g. a sheet without AcEInvoiceItemTaxTypeID
                        ' yields a five-column table.
                        Dim myStockHierarchyTable As DataTable = lView.ToTable(False, lColumnNames.Where(Function(c) excelDs.Tables(0).Columns.Contains(c)).ToArray())

                        ' handle each row:
                        For Each myRow As DataRow In myStockHierarchyTable.Rows
                            Dim myImportStockHierarchy = New ImportStockHierarchy

                            Dim lError = String.Empty

                            ' DoCalculate is given a one-row copy holding only the current row,
                            ' so each pass of this loop saves its own row.
                            Dim lRowTable As DataTable = myStockHierarchyTable.Clone()
                            lRowTable.ImportRow(myRow)
                            ' A False result becomes an exception, which ends the whole run
                            ' through the outer Catch.
                            If DoCalculate(lRowTable, myImportStockHierarchy, myAcCompanySetting, myApiClient, lError) = False Then
                                Throw New Exception(lError)
                            End If

                            lblProgress.Text = String.Format("Saving stock hierarchy: {0}...", myDocNo)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            Dim ErrorMessage = String.Empty
                            ' Each row is saved by its own call; a failed save likewise ends the
                            ' run, while rows of the same group saved earlier stay in the
                            ' database.
                            If DoSaveToDatabase(myImportStockHierarchy, ErrorMessage) = False Then
                                Throw New Exception(ErrorMessage)
                            End If

                        Next
                    End If
                Next

                ' move file
                If Directory.Exists(lFilesToProcessed) = False Then
                    Directory.CreateDirectory(lFilesToProcessed)
                End If

                ' Same copy-then-delete order; a failure is logged, also to SyncErrorLog, and
                ' fails the run, which continues; the file stays to be picked up again next run.
                Try
                    File.Copy(lFile, Path.Combine(lFilesToProcessed, Path.GetFileName(lFile)), True)
                    File.Delete(lFile)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine($"Failed to move file to {lFilesToProcessed}. {ex.Message}")
                    SyncStatus = SyncStatusEnum.Failed
                    lHasMoveError = True
                    Application.DoEvents()
                End Try
            Next

            ' lHasMoveError is set both by invalid files and by failed moves, so either one makes
            ' the final status Failed even though processing went on.
            If lHasMoveError = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Only the exception message is recorded, not its stack or file name.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Copies trimmed cell text from each row into a new ImportStockHierarchy and returns it
    ''' through paramAcStockHierarchy. With several rows the last row wins, and an empty table
    ''' leaves the caller's object unchanged while still returning True. Group and category are set
    ''' only when non-empty, while the UD groups and tax type are set even to an empty string; a
    ''' DBNull cell becomes an empty string via ToString.
    ''' </summary>
    Private Function DoCalculate(paramStockHierarchy As DataTable, ByRef paramAcStockHierarchy As ImportStockHierarchy, paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        Dim lResult As Boolean = False

        Try
            Dim lNow As DateTime = Now

            For Each lRow As DataRow In paramStockHierarchy.Rows
                Dim myAcStockHierarchy As New ImportStockHierarchy

                With myAcStockHierarchy
                    ' The IndexOf checks guard against columns that ToTable left out, e.g.
                    ' AcEInvoiceItemTaxTypeID when the sheet lacks it, which would otherwise throw
                    ' on lRow(...).
                    If paramStockHierarchy.Columns.IndexOf("AcStockGroupID") >= 0 AndAlso lRow("AcStockGroupID").ToString.Trim <> String.Empty Then
                        .AcStockGroupID = lRow("AcStockGroupID").ToString.Trim
                    End If
                    If paramStockHierarchy.Columns.IndexOf("AcStockCategoryID") >= 0 AndAlso lRow("AcStockCategoryID").ToString.Trim <> String.Empty Then
                        .AcStockCategoryID = lRow("AcStockCategoryID").ToString.Trim
                    End If
                    If paramStockHierarchy.Columns.IndexOf("AcStockUDGroup1ID") >= 0 Then
                        .AcStockUDGroup1ID = lRow("AcStockUDGroup1ID").ToString.Trim
                    End If
                    If paramStockHierarchy.Columns.IndexOf("AcStockUDGroup2ID") >= 0 Then
                        .AcStockUDGroup2ID = lRow("AcStockUDGroup2ID").ToString.Trim
                    End If
                    If paramStockHierarchy.Columns.IndexOf("AcStockUDGroup3ID") >= 0 Then
                        .AcStockUDGroup3ID = lRow("AcStockUDGroup3ID").ToString.Trim
                    End If
                    If paramStockHierarchy.Columns.IndexOf("AcEInvoiceItemTaxTypeID") >= 0 Then
                        .AcEInvoiceItemTaxTypeID = lRow("AcEInvoiceItemTaxTypeID").ToString.Trim
                    End If
                End With
                paramAcStockHierarchy = myAcStockHierarchy
            Next

            ' Any exception while reading cells instead returns False with its message in
            ' paramError.
            lResult = True
        Catch ex As Exception
            paramError = ex.Message
            lResult = False
        End Try

        Return lResult

    End Function

    ''' <summary>
    ''' Runs the add-or-update stored procedure for one hierarchy on its own connection, with every
    ''' value including AcUserID passed as #s text parameters of the generated script. The
    ''' 600-second timeout allows for a slow procedure, and errors return False with the message
    ''' rather than throwing.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcStockHierarchy As ImportStockHierarchy, ByRef paramError As String) As Boolean
        Dim lResult As Boolean = False
        With paramMyAcStockHierarchy
            Try
                Dim lCommand As New SymeTra("exec dbo.pfImportAcStockHierarchyAddNewUpdateExists @AcStockGroupID#s, @AcStockCategoryID#s, @AcStockUDGroup1ID#s, @AcStockUDGroup2ID#s, @AcStockUDGroup3ID#s, @AcEInvoiceItemTaxTypeID#s, @AcUserID#s")
                lCommand.SetParameter("AcStockGroupID", .AcStockGroupID, True)
                lCommand.SetParameter("AcStockCategoryID", .AcStockCategoryID, True)
                lCommand.SetParameter("AcStockUDGroup1ID", .AcStockUDGroup1ID, True)
                lCommand.SetParameter("AcStockUDGroup2ID", .AcStockUDGroup2ID, True)
                lCommand.SetParameter("AcStockUDGroup3ID", .AcStockUDGroup3ID, True)
                lCommand.SetParameter("AcEInvoiceItemTaxTypeID", .AcEInvoiceItemTaxTypeID, True)
                lCommand.SetParameter("AcUserID", .AcUserID, True)

                ' The Using block disposes the connection even when ExecuteNonQuery throws; the
                ' explicit Close runs only on success.
                Using lMyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                    lMyConnection.Open()

                    Dim lMyCommand As New SqlClient.SqlCommand(lCommand.GenerateScript(False), lMyConnection) With {
                        .CommandType = CommandType.Text,
                        .CommandTimeout = 600
                    }

                    lMyCommand.ExecuteNonQuery()

                    lMyConnection.Close()
                End Using

                lResult = True
            Catch ex As Exception
                paramError = ex.Message
                lResult = False
            End Try
        End With

        Return lResult
    End Function

    ''' <summary>
    ''' Clearing first means repeated runs on the same task instance start from the same five names
    ''' instead of piling up duplicates.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Clear()
            .Add("AcStockGroupID")
            .Add("AcStockCategoryID")
            .Add("AcStockUDGroup1ID")
            .Add("AcStockUDGroup2ID")
            .Add("AcStockUDGroup3ID")
        End With
    End Sub

    ''' <summary>
    ''' Adds each expected name missing from the first table to paramColumnsNotFound and returns
    ''' True only when nothing is missing; lColIndex counts the misses. Any exception, such as a
    ''' DataSet with no tables, returns False, and the missing list may then stay empty.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As System.Data.DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim lResult As Boolean = False

        Try
            Dim lColIndex As Integer = 0

            For Each stringColumn In FExpectedColumnList

                If dsExcelImported.Tables(0).Columns.IndexOf(stringColumn) < 0 Then
                    lColIndex += 1

                    paramColumnsNotFound.Add(stringColumn)

                End If

            Next

            If lColIndex = 0 Then
                lResult = True
            Else
                lResult = False
            End If

        Catch ex As Exception
            lResult = False
        End Try

        Return lResult
    End Function
End Class
