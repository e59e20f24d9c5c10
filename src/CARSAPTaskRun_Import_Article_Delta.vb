' Imports a batch of SAP article delta files from the import folder into the database, as a task
' that updates the UI while it runs. DoSyncData makes seven passes in a fixed order: item master,
' description, UOM, deleted barcode, barcode, site and price condition. Each pass finds the
' matching ".final" files, records their name parts in a DataTable, imports them in batch-number
' order through one shared CaringSAPManager, and saves that category before the next pass starts.
' After all seven saves an apply step runs, and only then are the files moved to the Processed
' folder. The progress bar, label and task log are updated throughout, and any failure ends the
' run and is appended to SyncErrorLog.
Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration
Imports SmartAccLibrary

''' <summary>
''' Runs as a CARSAPTaskBase task; all of its own work sits in the DoSyncData override.
''' </summary>
Public Class CARSAPTaskRun_Import_Article_Delta
    Inherits CARSAPTaskBase


    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Adds nothing to the base run; it only forwards the trigger method to
    ''' CARSAPTaskBase.RunProcess.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        ' Tags this instance with the CARING_IMPORT_ARTICLE_DELTA task id; because it is set after
        ' MyBase.New, this is the value in effect once construction ends.
        AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.CARING_IMPORT_ARTICLE_DELTA
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base DoSyncData runs to completion before any file is looked at.
        MyBase.DoSyncData()

        ' Captured once, so every task log entry written by this run shares the same batch
        ' timestamp; it uses a 24-hour clock with milliseconds, e.g. 14:05:09.123.
        Dim myBatchProcessDatetime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Sequence number for task log entries. It is never reset between the seven passes, so
        ' numbering continues across categories: with 3 item master files and 2 description files,
        ' the description entries get 4 and 5.
        Dim myTotalSyncRecord As Integer = 0

        Dim myFolderPath As String = ImportPath
        Dim myFolderPath_Processed As String = $"{myFolderPath}\Processed"
        Dim myFolderPath_Error As String = $"{myFolderPath}\Error"

        ' Any exception from here on ends the run at that point and lands in the Catch below,
        ' whether from a missing folder, a file name with too few parts, a failed import or a
        ' failed save.
        Try
            ' One manager instance serves all seven passes. The row counts reported after each
            ' pass are read from its tables, so every file of a category is imported before that
            ' category's single save.
            Dim myCarSAPMgr As New CaringSAPManager(myDBConnection.DBConnectionString)

            'get total file count
            Dim mySearchFileName As String = "*itemMaster*.final"
            Dim dir As New IO.DirectoryInfo(myFolderPath)
            ' Only files directly in ImportPath are listed; subfolders, including Processed under
            ' it, are not searched. An empty folder gives a zero-length array and the pass simply
            ' does nothing.
            Dim fileList As IO.FileInfo() = dir.GetFiles(mySearchFileName, IO.SearchOption.TopDirectoryOnly)
            ' Total for the progress label and bar of this pass; each later pass resets it for its
            ' own files.
            Dim myTotalCount As Integer = fileList.Length
            Dim myTotalProgress As Integer = 0
            ' Shared text slot passed to each save and apply call; whatever it holds after a
            ' failed call becomes the exception message.
            Dim myTriggerFileName As String = String.Empty
            Dim mySQL As String = String.Empty


            'load from files to database
            Dim dt As DataTable = CaringSAPManager.Datatable_File("ItemMaster")
            ' This loop only records file names and paths; no file is opened until the sorted loop
            ' below, so files can be processed in a different order than GetFiles returns them.
            For Each tempFileInfo As IO.FileInfo In fileList
                Dim dr As DataRow = dt.NewRow

                ' The name is split on underscores, e.g. "S01_itemMaster_0005_x.final" gives Code
                ' "S01", Name "itemMaster" and FileBatchNumber "0005"; anything after the third
                ' underscore is ignored.
                Dim fileParts() As String = tempFileInfo.Name.Split("_")
                dr("Code") = fileParts(0)
                dr("Name") = fileParts(1)
                ' With exactly two underscores the batch part keeps the extension, e.g.
                ' "0005.final". With fewer than two, index 2 does not exist, an
                ' IndexOutOfRangeException is thrown and the whole run stops.
                dr("FileBatchNumber") = fileParts(2)
                dr("FullFileName") = tempFileInfo.FullName
                dr("FileName") = tempFileInfo.Name

                dt.Rows.Add(dr)
            Next
            ' The bar's maximum equals the file count and its position rises by one per file, so
            ' it reaches the end exactly on the last file.
            pbarMaster.Properties.Maximum = myTotalCount
            pbarMaster.Position = 0


            ' An empty filter matches every row, and the sort string orders files by batch number,
            ' then by Code when batch numbers match. Whether "10" sorts before "9" depends on the
            ' column types that Datatable_File defines.
            For Each dr As DataRow In dt.Select("", "FileBatchNumber, Code")
                Dim myFileName As String = dr("FileName").ToString
                Dim myFullFileName As String = dr("FullFileName").ToString

                myTotalProgress += 1
                ' Position and myTotalProgress move together, so the label's "[n/total]" matches
                ' the bar.
                pbarMaster.Position += 1
                lblProgress.Text = $"Importing {myFileName} ...[{myTotalProgress.ToString("n0")}/{myTotalCount.ToString("n0")}]"
                DoAddLog(lblProgress.Text)
                ' Lets the form repaint the label and bar between files, since the import runs on
                ' the calling thread.
                Application.DoEvents()

                ' Imports one file into the manager; its integer result is what gets logged for
                ' that file.
                Dim myRes As Integer = myCarSAPMgr.DoImportFile_AcCARArticleMaster(myFullFileName)

                ' Incremented before logging, so the first file of the run is logged as 1.
                myTotalSyncRecord += 1
                'need to add new trigger log
                AddToTaskLog(myBatchProcessDatetime, myTotalSyncRecord, myFullFileName, myRes, myRes, 0, String.Empty, String.Empty)
            Next

            ' Reports how many rows the manager holds after all item master files were read, just
            ' before they are written to the database.
            lblProgress.Text = $"Total records to be saved to database (AcCARArticleMaster): {myCarSAPMgr.dtAcCARArticleMaster.Rows.Count.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            ' Cleared before each save so that a failure message can never come from an earlier
            ' call.
            myTriggerFileName = String.Empty
            ' On False the pass throws. Later passes never run and no file is moved, while
            ' categories saved in earlier passes stay saved, so every file is still in the import
            ' folder for the next run.
            If myCarSAPMgr.DoSaveToDatabase_AcCARArticleMaster(myTriggerFileName) = False Then
                Throw New Exception(myTriggerFileName)
            End If

            '================
            'load from files to database
            mySearchFileName = "*itemDescription*.final"
            ' Reuses the same directory object; description files follow the same name parsing,
            ' ordering, logging and save rules as the item master pass.
            fileList = dir.GetFiles(mySearchFileName, IO.SearchOption.TopDirectoryOnly)
            myTotalCount = fileList.Length
            myTotalProgress = 0

            ' Each category gets its own table, kept until the move phase at the end.
            Dim dt2 As DataTable = CaringSAPManager.Datatable_File("ItemDescription")
            For Each tempFileInfo As IO.FileInfo In fileList
                Dim dr As DataRow = dt2.NewRow

                Dim fileParts() As String = tempFileInfo.Name.Split("_")
                dr("Code") = fileParts(0)
                dr("Name") = fileParts(1)
                dr("FileBatchNumber") = fileParts(2)
                dr("FullFileName") = tempFileInfo.FullName
                dr("FileName") = tempFileInfo.Name

                dt2.Rows.Add(dr)
            Next

            pbarMaster.Properties.Maximum = myTotalCount
            pbarMaster.Position = 0

            For Each dr As DataRow In dt2.Select("", "FileBatchNumber, Code")
                Dim myFileName As String = dr("FileName").ToString
                Dim myFullFileName As String = dr("FullFileName").ToString

                myTotalProgress += 1
                pbarMaster.Position += 1
                lblProgress.Text = $"Importing {myFileName} ...[{myTotalProgress.ToString("n0")}/{myTotalCount.ToString("n0")}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Description rows are read only after the item master save has succeeded.
                Dim myRes As Integer = myCarSAPMgr.DoImportFile_AcCARArticleDescription(myFullFileName)

                myTotalSyncRecord += 1
                'need to add new trigger log
                AddToTaskLog(myBatchProcessDatetime, myTotalSyncRecord, myFullFileName, myRes, myRes, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = $"Total records to be saved to database (AcCARArticleDescription): {myCarSAPMgr.dtAcCARArticleDescription.Rows.Count.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            myTriggerFileName = String.Empty
            If myCarSAPMgr.DoSaveToDatabase_AcCARArticleDescription(myTriggerFileName) = False Then
                Throw New Exception(myTriggerFileName)
            End If


            '================
            'load from files to database
            mySearchFileName = "*itemUOM*.final"
            ' UOM pass: same flow, reached only if the first two saves succeeded.
            fileList = dir.GetFiles(mySearchFileName, IO.SearchOption.TopDirectoryOnly)
            myTotalCount = fileList.Length
            myTotalProgress = 0

            Dim dt3 As DataTable = CaringSAPManager.Datatable_File("ItemUOM")
            For Each tempFileInfo As IO.FileInfo In fileList
                Dim dr As DataRow = dt3.NewRow

                Dim fileParts() As String = tempFileInfo.Name.Split("_")
                dr("Code") = fileParts(0)
                dr("Name") = fileParts(1)
                dr("FileBatchNumber") = fileParts(2)
                dr("FullFileName") = tempFileInfo.FullName
                dr("FileName") = tempFileInfo.Name

                dt3.Rows.Add(dr)
            Next

            pbarMaster.Properties.Maximum = myTotalCount
            pbarMaster.Position = 0

            For Each dr As DataRow In dt3.Select("", "FileBatchNumber, Code")
                Dim myFileName As String = dr("FileName").ToString
                Dim myFullFileName As String = dr("FullFileName").ToString

                myTotalProgress += 1
                pbarMaster.Position += 1
                lblProgress.Text = $"Importing {myFileName} ...[{myTotalProgress.ToString("n0")}/{myTotalCount.ToString("n0")}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Each UOM file is imported in the same batch-number order as the earlier passes.
                Dim myRes As Integer = myCarSAPMgr.DoImportFile_AcCARArticleUOM(myFullFileName)

                myTotalSyncRecord += 1
                'need to add new trigger log
                AddToTaskLog(myBatchProcessDatetime, myTotalSyncRecord, myFullFileName, myRes, myRes, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = $"Total records to be saved to database (AcCARArticleUOM): {myCarSAPMgr.dtAcCARArticleUOM.Rows.Count.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            myTriggerFileName = String.Empty
            If myCarSAPMgr.DoSaveToDatabase_AcCARArticleUOM(myTriggerFileName) = False Then
                Throw New Exception(myTriggerFileName)
            End If


            '================
            'load from files to database
            mySearchFileName = "*itemDeletedBarcode*.final"
            ' Deleted-barcode files are read and saved before any barcode file is read in the next
            ' pass.
            fileList = dir.GetFiles(mySearchFileName, IO.SearchOption.TopDirectoryOnly)
            myTotalCount = fileList.Length
            myTotalProgress = 0

            Dim dt4 As DataTable = CaringSAPManager.Datatable_File("ItemDeletedBarcode")
            For Each tempFileInfo As IO.FileInfo In fileList
                Dim dr As DataRow = dt4.NewRow

                Dim fileParts() As String = tempFileInfo.Name.Split("_")
                dr("Code") = fileParts(0)
                dr("Name") = fileParts(1)
                dr("FileBatchNumber") = fileParts(2)
                dr("FullFileName") = tempFileInfo.FullName
                dr("FileName") = tempFileInfo.Name

                dt4.Rows.Add(dr)
            Next

            pbarMaster.Properties.Maximum = myTotalCount
            pbarMaster.Position = 0

            For Each dr As DataRow In dt4.Select("", "FileBatchNumber, Code")
                Dim myFileName As String = dr("FileName").ToString
                Dim myFullFileName As String = dr("FullFileName").ToString

                myTotalProgress += 1
                pbarMaster.Position += 1
                lblProgress.Text = $"Importing {myFileName} ...[{myTotalProgress.ToString("n0")}/{myTotalCount.ToString("n0")}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Imports one deleted-barcode file; its result is logged under the running
                ' sequence number.
                Dim myRes As Integer = myCarSAPMgr.DoImportFile_AcCARArticleDeletedBarcode(myFullFileName)

                myTotalSyncRecord += 1
                'need to add new trigger log
                AddToTaskLog(myBatchProcessDatetime, myTotalSyncRecord, myFullFileName, myRes, myRes, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = $"Total records to be saved to database (AcCARArticleDeletedBarcode): {myCarSAPMgr.dtAcCARArticleDeletedBarcode.Rows.Count.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            myTriggerFileName = String.Empty
            ' The deleted-barcode save completes before the barcode pass starts.
            If myCarSAPMgr.DoSaveToDatabase_AcCARArticleDeletedBarcode(myTriggerFileName) = False Then
                Throw New Exception(myTriggerFileName)
            End If

            '================
            'load from files to database
            mySearchFileName = "*itemBarcode*.final"
            ' "*itemBarcode*" does not match itemDeletedBarcode names, because "itemBarcode" is
            ' not a substring of them, so the two passes pick up separate files.
            fileList = dir.GetFiles(mySearchFileName, IO.SearchOption.TopDirectoryOnly)
            myTotalCount = fileList.Length
            myTotalProgress = 0

            Dim dt5 As DataTable = CaringSAPManager.Datatable_File("ItemBarcode")
            For Each tempFileInfo As IO.FileInfo In fileList
                Dim dr As DataRow = dt5.NewRow

                Dim fileParts() As String = tempFileInfo.Name.Split("_")
                dr("Code") = fileParts(0)
                dr("Name") = fileParts(1)
                dr("FileBatchNumber") = fileParts(2)
                dr("FullFileName") = tempFileInfo.FullName
                dr("FileName") = tempFileInfo.Name

                dt5.Rows.Add(dr)
            Next

            pbarMaster.Properties.Maximum = myTotalCount
            pbarMaster.Position = 0

            For Each dr As DataRow In dt5.Select("", "FileBatchNumber, Code")
                Dim myFileName As String = dr("FileName").ToString
                Dim myFullFileName As String = dr("FullFileName").ToString

                myTotalProgress += 1
                pbarMaster.Position += 1
                lblProgress.Text = $"Importing {myFileName} ...[{myTotalProgress.ToString("n0")}/{myTotalCount.ToString("n0")}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Barcode rows are imported after the deleted-barcode save has succeeded.
                Dim myRes As Integer = myCarSAPMgr.DoImportFile_AcCARArticleBarcode(myFullFileName)

                myTotalSyncRecord += 1
                'need to add new trigger log
                AddToTaskLog(myBatchProcessDatetime, myTotalSyncRecord, myFullFileName, myRes, myRes, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = $"Total records to be saved to database (AcCARArticleBarcode): {myCarSAPMgr.dtAcCARArticleBarcode.Rows.Count.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            myTriggerFileName = String.Empty
            If myCarSAPMgr.DoSaveToDatabase_AcCARArticleBarcode(myTriggerFileName) = False Then
                Throw New Exception(myTriggerFileName)
            End If

            '================
            'load from files to database
            mySearchFileName = "*itemSite*.final"
            ' Site pass: same flow, sixth in order.
            fileList = dir.GetFiles(mySearchFileName, IO.SearchOption.TopDirectoryOnly)
            myTotalCount = fileList.Length
            myTotalProgress = 0

            Dim dt6 As DataTable = CaringSAPManager.Datatable_File("ItemSite")
            For Each tempFileInfo As IO.FileInfo In fileList
                Dim dr As DataRow = dt6.NewRow

                Dim fileParts() As String = tempFileInfo.Name.Split("_")
                dr("Code") = fileParts(0)
                dr("Name") = fileParts(1)
                dr("FileBatchNumber") = fileParts(2)
                dr("FullFileName") = tempFileInfo.FullName
                dr("FileName") = tempFileInfo.Name

                dt6.Rows.Add(dr)
            Next

            pbarMaster.Properties.Maximum = myTotalCount
            pbarMaster.Position = 0

            For Each dr As DataRow In dt6.Select("", "FileBatchNumber, Code")
                Dim myFileName As String = dr("FileName").ToString
                Dim myFullFileName As String = dr("FullFileName").ToString

                myTotalProgress += 1
                pbarMaster.Position += 1
                lblProgress.Text = $"Importing {myFileName} ...[{myTotalProgress.ToString("n0")}/{myTotalCount.ToString("n0")}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Imports one site file into the manager.
                Dim myRes As Integer = myCarSAPMgr.DoImportFile_AcCARArticleSite(myFullFileName)

                myTotalSyncRecord += 1
                'need to add new trigger log
                AddToTaskLog(myBatchProcessDatetime, myTotalSyncRecord, myFullFileName, myRes, myRes, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = $"Total records to be saved to database (AcCARArticleSite): {myCarSAPMgr.dtAcCARArticleSite.Rows.Count.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            myTriggerFileName = String.Empty
            If myCarSAPMgr.DoSaveToDatabase_AcCARArticleSite(myTriggerFileName) = False Then
                Throw New Exception(myTriggerFileName)
            End If


            '================
            'load from files to database
            mySearchFileName = "*priceCondition*.final"
            ' Price condition pass: last of the seven loads.
            fileList = dir.GetFiles(mySearchFileName, IO.SearchOption.TopDirectoryOnly)
            myTotalCount = fileList.Length
            myTotalProgress = 0

            Dim dt7 As DataTable = CaringSAPManager.Datatable_File("PriceCondition")
            For Each tempFileInfo As IO.FileInfo In fileList
                Dim dr As DataRow = dt7.NewRow

                Dim fileParts() As String = tempFileInfo.Name.Split("_")
                dr("Code") = fileParts(0)
                dr("Name") = fileParts(1)
                dr("FileBatchNumber") = fileParts(2)
                dr("FullFileName") = tempFileInfo.FullName
                dr("FileName") = tempFileInfo.Name

                dt7.Rows.Add(dr)
            Next

            pbarMaster.Properties.Maximum = myTotalCount
            pbarMaster.Position = 0

            For Each dr As DataRow In dt7.Select("", "FileBatchNumber, Code")
                Dim myFileName As String = dr("FileName").ToString
                Dim myFullFileName As String = dr("FullFileName").ToString

                myTotalProgress += 1
                pbarMaster.Position += 1
                lblProgress.Text = $"Importing {myFileName} ...[{myTotalProgress.ToString("n0")}/{myTotalCount.ToString("n0")}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Imports one price condition file; the count below reads the manager's
                ' dtAcCARArticlePriceCondtion table.
                Dim myRes As Integer = myCarSAPMgr.DoImportFile_AcCARArticlePriceCondition(myFullFileName)

                myTotalSyncRecord += 1
                'need to add new trigger log
                AddToTaskLog(myBatchProcessDatetime, myTotalSyncRecord, myFullFileName, myRes, myRes, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = $"Total records to be saved to database (AcCARArticlePriceCondition): {myCarSAPMgr.dtAcCARArticlePriceCondtion.Rows.Count.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            myTriggerFileName = String.Empty
            If myCarSAPMgr.DoSaveToDatabase_AcCARArticlePriceCondition(myTriggerFileName) = False Then
                Throw New Exception(myTriggerFileName)
            End If

            '================
            'apply new and changes articles
            lblProgress.Text = $"Applying new and changes articles..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            myTriggerFileName = String.Empty
            ' Runs only after all seven categories have been saved. Unlike the saves, a failure
            ' here is also written to the task log before the throw, so the text ends up there and
            ' in SyncErrorLog.
            If myCarSAPMgr.DoSaveToDatabase_ApplyNewOrChanges_Articles(myTriggerFileName) = False Then
                DoAddLog(myTriggerFileName)
                Throw New Exception(myTriggerFileName)
            End If

            '================
            'move files to Processed folder
            pbarMaster.Properties.Maximum = dt.Rows.Count
            ' The move phase starts only once every save and the apply step have succeeded; each
            ' category's bar restarts from zero.
            pbarMaster.Position = 0
            ' Goes through rows in the order they were added, not the sorted import order, since
            ' the order of moves does not affect the result.
            For Each dr As DataRow In dt.Rows
                Dim myFullFileName As String = dr("FullFileName").ToString
                Dim myFileName As String = dr("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = $"Moving file to Processed folder: {myFileName}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Each file is handed to MoveFile with Processed status. If a move throws, files
                ' moved before it stay moved and the remaining ones stay in the import folder.
                MoveFile(myFullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt2.Rows.Count
            pbarMaster.Position = 0
            ' Description files are moved next, after every item master file.
            For Each dr As DataRow In dt2.Rows
                Dim myFullFileName As String = dr("FullFileName").ToString
                Dim myFileName As String = dr("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = $"Moving file to Processed folder: {myFileName}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                MoveFile(myFullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt3.Rows.Count
            pbarMaster.Position = 0
            ' UOM files are moved third.
            For Each dr As DataRow In dt3.Rows
                Dim myFullFileName As String = dr("FullFileName").ToString
                Dim myFileName As String = dr("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = $"Moving file to Processed folder: {myFileName}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                MoveFile(myFullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt4.Rows.Count
            pbarMaster.Position = 0
            ' Deleted-barcode files are moved fourth.
            For Each dr As DataRow In dt4.Rows
                Dim myFullFileName As String = dr("FullFileName").ToString
                Dim myFileName As String = dr("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = $"Moving file to Processed folder: {myFileName}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                MoveFile(myFullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt5.Rows.Count
            pbarMaster.Position = 0
            ' Barcode files are moved fifth.
            For Each dr As DataRow In dt5.Rows
                Dim myFullFileName As String = dr("FullFileName").ToString
                Dim myFileName As String = dr("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = $"Moving file to Processed folder: {myFileName}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                MoveFile(myFullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt6.Rows.Count
            pbarMaster.Position = 0
            ' Site files are moved sixth.
            For Each dr As DataRow In dt6.Rows
                Dim myFullFileName As String = dr("FullFileName").ToString
                Dim myFileName As String = dr("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = $"Moving file to Processed folder: {myFileName}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                MoveFile(myFullFileName, TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt7.Rows.Count
            pbarMaster.Position = 0
            ' Price condition files are moved last.
            For Each dr As DataRow In dt7.Rows
                Dim myFullFileName As String = dr("FullFileName").ToString
                Dim myFileName As String = dr("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = $"Moving file to Processed folder: {myFileName}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                MoveFile(myFullFileName, TaskStatus.Processed)
            Next

            ' Reached only when every pass, the apply step and every move finished without an
            ' exception.
            lblProgress.Text = $"Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' Any exception from the Try lands here. It is not rethrown, so DoSyncData returns
            ' normally and the failure shows only in the label and in SyncErrorLog.
            lblProgress.Text = $"Process completed with errors."
            ' Only the exception message is kept, one line per failure, e.g. the text a failed
            ' save left in myTriggerFileName.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub


End Class
