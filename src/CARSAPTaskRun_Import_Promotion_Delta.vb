' Imports promotion delta files from the task's import folder in three passes: header files first,
' then buy item files, then get item files. In each pass the matching files are queued in a table,
' imported in batch order into buffer tables held by one CaringSAPManager, and then saved. Buy and
' get item rows are saved only when header rows were loaded. The promotion changes are then
' applied, stamp and coupon records are populated, and finally the queued files are moved to the
' Processed folder. Any exception skips every remaining step and is recorded in SyncErrorLog.
Imports GalsaRoLibCaring
Imports System.IO

Public Class CARSAPTaskRun_Import_Promotion_Delta
    Inherits CARSAPTaskBase
    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Adds nothing to the base run; all of this task's import work is in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub


    ''' <summary>
    ''' Fixes the task identity when the object is built, so every instance of this class is the
    ''' promotion delta import task.
    ''' </summary>
    Public Sub New()
        'Hard-code here
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_PROMOTION_DELTA

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The run's start time, formatted to milliseconds, serves as the log ID shared by every
        ' task log item written in this run.
        Dim paramAcSADMIntegCronLogMID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Incremented before each log call, so the first file logs as item 1, and numbering
        ' carries on across all three file passes instead of restarting.
        Dim paramCronLogItemMID As Integer = 0

        Dim ImportPath As String = Me.ImportPath
        Dim ProcessedPath As String = String.Format("{0}\Processed", ImportPath)
        Dim ErrorPath As String = String.Format("{0}\Error", ImportPath)
        Try
            ' One manager instance is used for the whole run because its buffer tables collect
            ' rows from every file, and the later save and apply steps read those tables.
            Dim BOProcess As New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            ' Matches top-level files whose names contain PromoHeader anywhere and that end in
            ' .final; subfolders are not searched.
            Dim strPattern As String = "*PromoHeader*.final"
            Dim DirInfo As DirectoryInfo = New DirectoryInfo(ImportPath)
            Dim FileList As FileInfo() = DirInfo.GetFiles(strPattern, SearchOption.TopDirectoryOnly)
            Dim FileTotal As Integer = FileList.Length
            Dim FileCounter As Integer = 0

            Dim dtFiles As DataTable = CaringSAPManager.Datatable_File("PromoHeader")
            For Each currFile As FileInfo In FileList
                Dim drFiles As DataRow = dtFiles.NewRow()
                ' A name needs at least two underscores, or reading index 2 throws and the whole
                ' run drops to the error handler. For example, A_PromoHeader_0005.final gives Code
                ' A, Name PromoHeader and FileBatchNumber 0005.final.
                Dim splitFileName As String() = currFile.Name.Split("_")
                drFiles("Code") = splitFileName(0)
                drFiles("Name") = splitFileName(1)
                drFiles("FileBatchNumber") = splitFileName(2)
                drFiles("FullFileName") = currFile.FullName
                drFiles("FileName") = currFile.Name
                dtFiles.Rows.Add(drFiles)
            Next

            pbarMaster.Properties.Maximum = FileTotal
            pbarMaster.Position = 0

            ' An empty filter returns every queued row, sorted by batch number and then by code,
            ' so files are imported in that order rather than in directory order.
            For Each drRow As DataRow In dtFiles.Select("", "FileBatchNumber, Code")
                Dim FileName As String = drRow("FileName").ToString
                Dim FullFileName As String = drRow("FullFileName").ToString

                FileCounter += 1
                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", FileName, FileCounter.ToString("n0"), FileTotal.ToString("n0"))
                DoAddLog(lblProgress.Text)
                ' Lets the form repaint and update the progress label while this long synchronous
                ' loop runs.
                Application.DoEvents()

                ' Adds the file's rows to the manager's header buffer; the returned count is
                ' passed to the log below as both row counts.
                Dim ImportedRowCount As Integer = BOProcess.DoImportFile_AcCARPromoHeaderDelta(FullFileName)

                paramCronLogItemMID += 1
                AddToTaskLog(paramAcSADMIntegCronLogMID,
                    paramCronLogItemMID,
                    FullFileName,
                    ImportedRowCount, ImportedRowCount, 0, String.Empty, String.Empty)

            Next

            ' The count covers rows from every header file imported above, not only the last one.
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARPromoHeaderDelta): {0}", BOProcess.dtAcCARPromoHeaderDelta.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim ErrorMsgDt_dtAcCARPromoHeaderDelta As String = String.Empty
            ' The save reports failure by returning False and filling the message variable;
            ' throwing it skips all later saves and every file move, so no file from this run is
            ' moved.
            If Not BOProcess.DoSaveToDatabase_AcCARPromoHeaderDelta(ErrorMsgDt_dtAcCARPromoHeaderDelta) Then
                Throw New Exception(ErrorMsgDt_dtAcCARPromoHeaderDelta)
            End If


            strPattern = "*PromoBuyItem*.final"
            ' DirInfo is reused for the new pattern. FileCounter restarts for this pass, but the
            ' log item counter does not.
            FileList = DirInfo.GetFiles(strPattern, SearchOption.TopDirectoryOnly)
            FileTotal = FileList.Length
            FileCounter = 0

            Dim dtPromoBuyItemFiles As DataTable = CaringSAPManager.Datatable_File("PromoBuyItem")
            For Each currFile As FileInfo In FileList
                Dim drFiles As DataRow = dtPromoBuyItemFiles.NewRow()
                Dim splitFileName As String() = currFile.Name.Split("_")
                drFiles("Code") = splitFileName(0)
                drFiles("Name") = splitFileName(1)
                drFiles("FileBatchNumber") = splitFileName(2)
                drFiles("FullFileName") = currFile.FullName
                drFiles("FileName") = currFile.Name
                dtPromoBuyItemFiles.Rows.Add(drFiles)
            Next

            pbarMaster.Properties.Maximum = FileTotal
            pbarMaster.Position = 0

            ' Same ordering rule as the header pass: batch number first, then code.
            For Each drRow As DataRow In dtPromoBuyItemFiles.Select("", "FileBatchNumber, Code")
                Dim FileName As String = drRow("FileName").ToString
                Dim FullFileName As String = drRow("FullFileName").ToString

                FileCounter += 1
                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", FileName, FileCounter.ToString("n0"), FileTotal.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Buy item rows are buffered here even when no header rows exist; whether they are
                ' saved is decided after the loop.
                Dim ImportedRowCount As Integer = BOProcess.DoImportFile_AcCARPromoBuyItemsDelta(FullFileName)

                paramCronLogItemMID += 1
                AddToTaskLog(paramAcSADMIntegCronLogMID,
                    paramCronLogItemMID,
                    FullFileName,
                    ImportedRowCount, ImportedRowCount, 0, String.Empty, String.Empty)

            Next

            lblProgress.Text = String.Format("Total records to be saved to database (AcCARPromoBuyItemsDelta): {0}", BOProcess.dtAcCARPromoBuyItemsDelta.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Buy item rows are written only when this run loaded header rows. Otherwise the buy
            ' item files stay in the import folder for a later run.
            If BOProcess.dtAcCARPromoHeaderDelta.Rows.Count > 0 Then
                Dim ErrorMsgDt_dtAcCARPromoBuyItemsDelta As String = String.Empty
                If Not BOProcess.DoSaveToDatabase_AcCARPromoBuyItemsDelta(ErrorMsgDt_dtAcCARPromoBuyItemsDelta) Then
                    Throw New Exception(ErrorMsgDt_dtAcCARPromoBuyItemsDelta)
                End If
            Else
                ' Emptying the queue is what keeps the move loop at the end from touching these
                ' files. Their rows were still parsed and logged above, but they are not saved.
                dtPromoBuyItemFiles.Clear()
            End If

            strPattern = "*PromoGetItem*.final"
            FileList = DirInfo.GetFiles(strPattern, SearchOption.TopDirectoryOnly)
            FileTotal = FileList.Length
            FileCounter = 0

            Dim dtPromoGetItemFiles As DataTable = CaringSAPManager.Datatable_File("PromoGetItem")
            For Each currFile As FileInfo In FileList
                Dim drFiles As DataRow = dtPromoGetItemFiles.NewRow()
                Dim splitFileName As String() = currFile.Name.Split("_")
                drFiles("Code") = splitFileName(0)
                drFiles("Name") = splitFileName(1)
                drFiles("FileBatchNumber") = splitFileName(2)
                drFiles("FullFileName") = currFile.FullName
                drFiles("FileName") = currFile.Name
                dtPromoGetItemFiles.Rows.Add(drFiles)
            Next

            pbarMaster.Properties.Maximum = FileTotal
            pbarMaster.Position = 0

            ' Get item files follow the same import order as the other two passes.
            For Each drRow As DataRow In dtPromoGetItemFiles.Select("", "FileBatchNumber, Code")
                Dim FileName As String = drRow("FileName").ToString
                Dim FullFileName As String = drRow("FullFileName").ToString

                FileCounter += 1
                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", FileName, FileCounter.ToString("n0"), FileTotal.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim ImportedRowCount As Integer = BOProcess.DoImportFile_AcCARPromoGetItemsDelta(FullFileName)

                paramCronLogItemMID += 1
                AddToTaskLog(paramAcSADMIntegCronLogMID,
                    paramCronLogItemMID,
                    FullFileName,
                    ImportedRowCount, ImportedRowCount, 0, String.Empty, String.Empty)

            Next

            lblProgress.Text = String.Format("Total records to be saved to database (AcCARPromoGetItemsDelta): {0}", BOProcess.dtAcCARPromoGetItemsDelta.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Same rule as for buy items: without header rows in this run, the get item rows are
            ' not saved and their files are dropped from the move queue.
            If BOProcess.dtAcCARPromoHeaderDelta.Rows.Count > 0 Then
                Dim ErrorMsgDt_dtAcCARPromoGetItemsDelta As String = String.Empty
                If Not BOProcess.DoSaveToDatabase_AcCARPromoGetItemsDelta(ErrorMsgDt_dtAcCARPromoGetItemsDelta) Then
                    Throw New Exception(ErrorMsgDt_dtAcCARPromoGetItemsDelta)
                End If
            Else
                dtPromoGetItemFiles.Clear()
            End If


            lblProgress.Text = String.Format("Applying promotion changes (AcCARPromoHeader;AcCARPromoBuyItems;AcCARPromoGetItems)...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' The apply step runs only when header rows were loaded in this run.
            If BOProcess.dtAcCARPromoHeaderDelta.Rows.Count > 0 Then
                Dim ErrorMsg_dtProductDelta As String = String.Empty
                If Not BOProcess.DoSaveToDatabase_ApplyNewOrChanges_Promotions_Delta(ErrorMsg_dtProductDelta) Then
                    ' The message is logged here before throwing, so it shows in the progress log
                    ' and is also added to SyncErrorLog by the handler.
                    DoAddLog(ErrorMsg_dtProductDelta)
                    Throw New Exception(ErrorMsg_dtProductDelta)
                End If
            End If


            lblProgress.Text = String.Format("Populating stamp records for Z006 Stamp Campaign (if any)...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim ErrorMsg As String = String.Empty
            ' Runs on every run whether or not any header rows were loaded, including runs that
            ' found no files.
            If Not BOProcess.DoSaveToDatabase_ApplyNewOrChanges_Promotions_Stamp(ErrorMsg) Then
                DoAddLog(ErrorMsg)
                Throw New Exception(ErrorMsg)
            End If

            lblProgress.Text = String.Format("Populating coupon records for Z007 (non-auto apply) Coupon Campaign (if any)...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim ErrorMsg_dtProductDelta2 As String = String.Empty
            ' Like the stamp step, this runs regardless of the header count, and a failure stops
            ' the run before any file is moved.
            If Not BOProcess.DoSaveToDatabase_ApplyNewOrChanges_Promotions_Coupon(ErrorMsg_dtProductDelta2) Then
                DoAddLog(ErrorMsg_dtProductDelta2)
                Throw New Exception(ErrorMsg_dtProductDelta2)
            End If


            ' Files are moved only after every save and apply step has succeeded. Header files are
            ' always moved, because their queue is never cleared.
            pbarMaster.Properties.Maximum = dtFiles.Rows.Count
            pbarMaster.Position = 0

            For Each currDR As DataRow In dtFiles.Rows
                Dim FullFileName As String = currDR("FullFileName").ToString
                Dim FileName As String = currDR("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", FileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Each move is requested with the Processed status, and this loop reaches it only
                ' when no earlier step failed.
                Me.MoveFile(FullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dtPromoBuyItemFiles.Rows.Count
            pbarMaster.Position = 0

            ' This queue is empty when no header rows were loaded, so in that case the loop moves
            ' nothing.
            For Each currDR As DataRow In dtPromoBuyItemFiles.Rows
                Dim FullFileName As String = currDR("FullFileName").ToString
                Dim FileName As String = currDR("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", FileName)
                DoAddLog(lblProgress.Text)
                Me.MoveFile(FullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dtPromoGetItemFiles.Rows.Count
            pbarMaster.Position = 0
            ' This queue is also empty when no header rows were loaded.
            For Each currDR As DataRow In dtPromoGetItemFiles.Rows
                Dim FullFileName As String = currDR("FullFileName").ToString
                Dim FileName As String = currDR("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", FileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Me.MoveFile(FullFileName, TaskStatus.Processed)
            Next


            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub
End Class
