''' <summary>
''' Imports promotion data from the ".final" files in ImportPath in three stages: header, buy item
''' and get item. Each stage lists its files, orders them by the batch number and code taken from
''' the file name, and hands each file to one shared manager, which buffers its rows. The stage then
''' saves those buffered rows. Next the manager applies the staged changes to the promotion tables
''' and fills stamp and coupon records. Only after every step returns without an exception are the
''' listed files moved to Processed. Any exception skips all remaining steps, leaves the unmoved
''' files in place and adds its message to SyncErrorLog.
''' </summary>
Public Class CARSAPTaskRun_Import_Promotion
    Inherits CARSAPTaskBase
    Private myConnection As New SqlClient.SqlConnection

    Sub New()
        MyBase.New()
        ' Marks this instance as the promotion import task by setting the task id inherited from
        ' the base class.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_PROMOTION
    End Sub

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Captured once per run, with milliseconds, so that every task log entry from all three
        ' stages shares the same start key.
        Dim dt_StartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Counts task log entries across all three stages, so entries are numbered 1, 2, 3 and so
        ' on for the whole run, not per stage.
        Dim tmpSequence As Integer = 0
        Dim tmpSourcePath_Processed As String
        Dim tmpSourcePath_Error As String

        With Me
            tmpSourcePath_Processed = String.Format("{0}\Processed", .ImportPath)
            tmpSourcePath_Error = String.Format("{0}\Error", .ImportPath)
        End With

        Try
            ' One manager instance is used for the whole run, because each import call buffers
            ' rows in its tables and the later save and apply calls read those buffers.
            Dim SAPMgr As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim tmpFileMask As String
            Dim tmpPath As String
            Dim di As System.IO.DirectoryInfo

            '----Processing of Promotion Header ----
            tmpFileMask = "*PromoHeader*.final"
            ' All three stages search this same folder through the single DirectoryInfo created
            ' next; subfolders such as Processed are not searched.
            tmpPath = ImportPath
            di = New System.IO.DirectoryInfo(tmpPath)
            Dim lcFiles() As System.IO.FileInfo
            Dim lcCountFiles, lcCounter As Integer

            lcFiles = di.GetFiles(tmpFileMask, IO.SearchOption.TopDirectoryOnly)

            lcCountFiles = lcFiles.Length
            lcCounter = 0

            Dim dtFileListing As DataTable
            ' The file listing table supplies the Code, Name, FileBatchNumber, FullFileName and
            ' FileName columns filled below; the column types come from Datatable_File.
            dtFileListing = CaringSAPManager.Datatable_File("PromoHeader")
            Dim dr As DataRow

            For Each SInfo As System.IO.FileInfo In lcFiles
                dr = dtFileListing.NewRow
                ' The name must hold at least two underscores. For "S1_PromoHeader_0005.final" the
                ' parts are "S1", "PromoHeader" and "0005.final", so FileBatchNumber keeps the
                ' extension. A name with fewer parts makes the index below throw, and the outer
                ' Catch ends the run before any save.
                Dim _sEntry() As String = SInfo.Name.Split("_"c)

                dr("Code") = _sEntry(0)
                dr("Name") = _sEntry(1)
                dr("FileBatchNumber") = _sEntry(2)
                dr("FullFileName") = SInfo.FullName
                dr("FileName") = SInfo.Name
                dtFileListing.Rows.Add(dr)
            Next

            ' The progress bar is reset for each stage, so it shows progress within the current
            ' stage only, never across the whole run.
            pbarMaster.Properties.Maximum = lcCountFiles
            pbarMaster.Position = 0

            Dim drFilter() As DataRow
            Dim strFileName As String
            Dim strFullFileName As String

            ' An empty filter selects every row, and the sort puts files in batch order and then
            ' code order, so older batches are buffered before newer ones whatever order GetFiles
            ' returned.
            drFilter = dtFileListing.Select("", "FileBatchNumber, Code")
            For Each drx As DataRow In drFilter
                strFileName = drx("FileName").ToString
                strFullFileName = drx("FullFileName").ToString

                lcCounter += 1
                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", strFileName, lcCounter.ToString("n0"), lcCountFiles.ToString("n0"))
                DoAddLog(lblProgress.Text)
                ' Lets the form repaint the label and progress bar between the synchronous file
                ' imports, which all run on the UI thread.
                Application.DoEvents()

                Dim lnBulkImportResult As Integer
                ' Parses the file into the manager's header buffer; the returned integer is only
                ' logged here and never used to stop the run.
                lnBulkImportResult = SAPMgr.DoImportFile_AcCARPromoHeaderBulk(strFullFileName)

                tmpSequence += 1
                ' Logs one entry per file under the run's start time and sequence number, with the
                ' import result passed for both count arguments.
                Me.AddToTaskLog(dt_StartDate, tmpSequence, strFullFileName, lnBulkImportResult, lnBulkImportResult, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = String.Format("Total records to be saved to database (AcCARPromoHeaderBulk): {0}", SAPMgr.dtAcCARPromoHeaderBulk.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim DetailError As String = String.Empty
            ' A failed header save throws before any buy or get item file is read, so no files are
            ' moved and all of them stay for the next run.
            If Not SAPMgr.DoSaveToDatabase_AcCARPromoHeaderBulk(DetailError) Then
                Throw New Exception(DetailError)
            End If

            '----Processing of Promotion Buy Item ----
            tmpFileMask = "*PromoBuyItem*.final"
            Dim lcFilesBuyItem() As System.IO.FileInfo


            ' Uses the same folder as the header stage; a file whose name matches more than one
            ' mask is listed by each stage that matches it.
            lcFilesBuyItem = di.GetFiles(tmpFileMask, IO.SearchOption.TopDirectoryOnly)

            lcCountFiles = lcFilesBuyItem.Length
            lcCounter = 0


            Dim dtFileListing_BuyItem As DataTable
            dtFileListing_BuyItem = CaringSAPManager.Datatable_File("PromoBuyItem")
            Dim drBuyItem As DataRow

            For Each SInfo As System.IO.FileInfo In lcFilesBuyItem
                drBuyItem = dtFileListing_BuyItem.NewRow
                Dim _sEntry() As String = SInfo.Name.Split("_"c)

                drBuyItem("Code") = _sEntry(0)
                drBuyItem("Name") = _sEntry(1)
                drBuyItem("FileBatchNumber") = _sEntry(2)
                drBuyItem("FullFileName") = SInfo.FullName
                drBuyItem("FileName") = SInfo.Name
                dtFileListing_BuyItem.Rows.Add(drBuyItem)
            Next

            pbarMaster.Properties.Maximum = lcCountFiles
            pbarMaster.Position = 0

            ' Orders the buy item files by batch number and then code, in the same way as the
            ' header stage.
            drFilter = dtFileListing_BuyItem.Select("", "FileBatchNumber, Code")
            For Each drx As DataRow In drFilter
                strFileName = drx("FileName").ToString
                strFullFileName = drx("FullFileName").ToString

                lcCounter += 1
                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", strFileName, lcCounter.ToString("n0"), lcCountFiles.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim lnBulkImportResult As Integer
                ' Buffers the buy item rows in the manager; these rows go to the database only
                ' through the save call below.
                lnBulkImportResult = SAPMgr.DoImportFile_AcCARPromoBuyItemsBulk(strFullFileName)

                tmpSequence += 1
                Me.AddToTaskLog(dt_StartDate, tmpSequence, strFullFileName, lnBulkImportResult, lnBulkImportResult, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = String.Format("Total records to be saved to database (AcCARPromoBuyItemsBulk): {0}", SAPMgr.dtAcCARPromoBuyItemsBulk.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Buy items are saved only while the header buffer still holds rows at this point.
            ' Otherwise nothing is saved for this stage.
            If SAPMgr.dtAcCARPromoHeaderBulk.Rows.Count > 0 Then
                Dim DetailError1 As String = String.Empty
                If Not SAPMgr.DoSaveToDatabase_AcCARPromoBuyItemsBulk(DetailError1) Then
                    Throw New Exception(DetailError1)
                End If
            Else
                ' Clearing the listing empties the move loop for buy item files, so they stay in
                ' the import folder and are picked up again by a later run.
                dtFileListing_BuyItem.Clear()
            End If

            '----Processing of Promotion Get Item ----
            tmpFileMask = "*PromoGetItem*.final"
            Dim lcFilesGetItem() As System.IO.FileInfo

            ' Lists the get item files from the same folder, using their own mask.
            lcFilesGetItem = di.GetFiles(tmpFileMask, IO.SearchOption.TopDirectoryOnly)

            lcCountFiles = lcFilesGetItem.Length
            lcCounter = 0

            Dim dtFileListing_GetItem As DataTable
            dtFileListing_GetItem = CaringSAPManager.Datatable_File("PromoGetItem")
            Dim drGetItem As DataRow

            For Each SInfo As System.IO.FileInfo In lcFilesGetItem
                drGetItem = dtFileListing_GetItem.NewRow
                Dim _sEntry() As String = SInfo.Name.Split("_"c)

                drGetItem("Code") = _sEntry(0)
                drGetItem("Name") = _sEntry(1)
                drGetItem("FileBatchNumber") = _sEntry(2)
                drGetItem("FullFileName") = SInfo.FullName
                drGetItem("FileName") = SInfo.Name
                dtFileListing_GetItem.Rows.Add(drGetItem)
            Next

            pbarMaster.Properties.Maximum = lcCountFiles
            pbarMaster.Position = 0

            drFilter = dtFileListing_GetItem.Select("", "FileBatchNumber, Code")
            For Each drx As DataRow In drFilter
                strFileName = drx("FileName").ToString
                strFullFileName = drx("FullFileName").ToString

                lcCounter += 1
                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", strFileName, lcCounter.ToString("n0"), lcCountFiles.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim lnBulkImportResult As Integer
                ' Buffers the get item rows in the manager for the save call below.
                lnBulkImportResult = SAPMgr.DoImportFile_AcCARPromoGetItemsBulk(strFullFileName)

                tmpSequence += 1
                Me.AddToTaskLog(dt_StartDate, tmpSequence, strFullFileName, lnBulkImportResult, lnBulkImportResult, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = String.Format("Total records to be saved to database (AcCARPromoGetItemsBulk): {0}", SAPMgr.dtAcCARPromoGetItemsBulk.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Uses the same header row check as the buy item stage.
            If SAPMgr.dtAcCARPromoHeaderBulk.Rows.Count > 0 Then
                Dim DetailError1 As String = String.Empty
                If Not SAPMgr.DoSaveToDatabase_AcCARPromoGetItemsBulk(DetailError1) Then
                    Throw New Exception(DetailError1)
                End If
            Else
                ' As with buy items, a cleared listing leaves the get item files in place for a
                ' later run.
                dtFileListing_GetItem.Clear()
            End If

            'start doing the promo table changes
            lblProgress.Text = String.Format("Applying promotion changes (AcCARPromoHeader;AcCARPromoBuyItems;AcCARPromoGetItems)...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Applies the staged promotion changes only when header rows were buffered; the stamp
            ' and coupon steps below run in every case.
            If SAPMgr.dtAcCARPromoHeaderBulk.Rows.Count > 0 Then
                Dim DetailError2 As String = String.Empty
                If Not SAPMgr.DoSaveToDatabase_ApplyNewOrChanges_Promotions(DetailError2) Then
                    DoAddLog(DetailError2)
                    Throw New Exception(DetailError2)
                End If
            End If

            'start doing the promo stamp changes
            lblProgress.Text = String.Format("Populating stamp records for Z006 Stamp Campaign (if any)...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim DetailError3 As String = String.Empty
            ' Runs after the promotion changes so that it sees them; on failure the message is
            ' logged twice, here and through the Catch block.
            If Not SAPMgr.DoSaveToDatabase_ApplyNewOrChanges_Promotions_Stamp(DetailError3) Then
                DoAddLog(DetailError3)
                Throw New Exception(DetailError3)
            End If

            'start doing coupon promo changes
            lblProgress.Text = String.Format("Populating coupon records for Z007 (non-auto apply) Coupon Campaign (if any)...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim DetailError4 As String = String.Empty
            ' Runs last among the database steps; an exception here still prevents every file move
            ' below.
            If Not SAPMgr.DoSaveToDatabase_ApplyNewOrChanges_Promotions_Coupon(DetailError4) Then
                DoAddLog(DetailError4)
                Throw New Exception(DetailError4)
            End If

            ' The move loops are reached only when every import, save and apply step has returned
            ' without an exception.
            pbarMaster.Properties.Maximum = dtFileListing.Rows.Count
            pbarMaster.Position = 0

            ' Iterates the listing table in the order rows were added, not the sorted batch order;
            ' each file goes to the Processed folder handled by the base class MoveFile.
            For Each r As DataRow In dtFileListing.Rows
                Dim strSourceFile As String = r("FullFileName").ToString
                Dim strFileName1 As String = r("FileName").ToString

                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", strFileName1)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Me.MoveFile(strSourceFile, CARSAPTaskBase.TaskStatus.Processed)

            Next

            pbarMaster.Properties.Maximum = dtFileListing_BuyItem.Rows.Count
            pbarMaster.Position = 0

            For Each r As DataRow In dtFileListing_BuyItem.Rows
                Dim strSourceFile1 As String = r("FullFileName").ToString
                Dim strFileName1 As String = r("FileName").ToString

                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", strFileName1)
                DoAddLog(lblProgress.Text)

                Me.MoveFile(strSourceFile1, CARSAPTaskBase.TaskStatus.Processed)

            Next

            pbarMaster.Properties.Maximum = dtFileListing_GetItem.Rows.Count
            pbarMaster.Position = 0

            For Each r As DataRow In dtFileListing_GetItem.Rows
                Dim strSourceFile1 As String = r("FullFileName").ToString
                Dim strFileName1 As String = r("FileName").ToString

                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", strFileName1)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Me.MoveFile(strSourceFile1, CARSAPTaskBase.TaskStatus.Processed)

            Next

            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' Any exception from parsing, importing, saving or moving lands here, and the files
            ' not yet moved stay in the import folder.
            lblProgress.Text = "Process completed with errors."
            ' Only the message is kept, added as a line to the error log that the base class owns.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

End Class
