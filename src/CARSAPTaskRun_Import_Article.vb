' Imports SAP article data from ".final" files in the task's import folder into the database. It
' handles seven kinds one after another: item master, description, UOM, deleted barcode, barcode,
' site and price condition. For each kind, DoSyncData lists the matching files and turns each file
' name into a DataTable row. It then imports the files in FileBatchNumber and Code order through
' one shared CaringSAPManager, and saves that kind's collected rows before moving on. After all
' seven kinds are saved, the manager applies new and changed articles, and only then are the files
' moved to Processed. Any exception stops the run, leaves the remaining files in place and records
' its message in SyncErrorLog.
Imports System.Web.Services
Imports System.Data.SqlClient
Imports CarSAPLibrary.Caring.SAP.Manager

''' <summary>
''' Article import task built on CARSAPTaskBase. The work specific to articles is in the DoSyncData
''' override, and the only other setting is the task id given in the constructor.
''' </summary>
Public Class CARSAPTaskRun_Import_Article
    Inherits CARSAPTaskBase

#Region "Local Variable(s)"
    Private myConnection As New SqlConnection
#End Region

    ''' <summary>
    ''' Adds nothing of its own; the trigger method is passed straight to CARSAPTaskBase.RunProcess.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        ' Marks this instance as the article import task, for base class members that read
        ' AcCARSAPTaskMID.
        Me.AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.CARING_IMPORT_ARTICLE
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before any file is read. ImportPath, myDBConnection, MoveFile,
        ' DoAddLog and AddToTaskLog, used below, all come from the base class.
        MyBase.DoSyncData()

        ' Taken once, so every AddToTaskLog entry from this run, across all seven kinds, carries
        ' the same sync time, kept to the millisecond.
        Dim mySyncDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Running sequence number for AddToTaskLog, never reset between kinds. With 3 master files
        ' and 2 description files, the description entries get 4 and 5.
        Dim myRecordSaving As Integer = 0

        Dim myProcessedPath As String = ImportPath
        Dim myProcessedFolder As String = String.Format("{0}\Processed", myProcessedPath)
        Dim myErrorFolder As String = String.Format("{0}\Error", myProcessedPath)

        Try
            ' One manager serves the whole run. Each DoImportFile_ call adds to that kind's
            ' dtAcCAR table on the manager, and the matching DoSaveToDatabase_ call writes it, so
            ' all files of a kind are imported before that kind is saved.
            Dim mySAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            ' Only files directly in ImportPath are taken, because of TopDirectoryOnly. A file
            ' must contain itemMaster and end in .final. If none match, both loops do nothing, and
            ' the save below still runs with whatever the manager holds.
            Dim myEXTN As String = "*itemMaster*.final"
            Dim myDirInfo As New IO.DirectoryInfo(myProcessedPath)
            Dim myFiles As IO.FileInfo() = myDirInfo.GetFiles(myEXTN, IO.SearchOption.TopDirectoryOnly)
            Dim TotalRec As Integer = myFiles.Length
            Dim TotalProcessed As Integer = 0

            '==================================================================
            Rem Item Master
            Dim dt As DataTable = CaringSAPManager.Datatable_File("ItemMaster")
            ' Rows are added in GetFiles order. This table is kept until the end of the run
            ' because the move loops read FullFileName from it.
            For Each f As IO.FileInfo In myFiles
                Dim r As DataRow = dt.NewRow
                ' The name needs at least two underscores. For example, 100_itemMaster_0002.final
                ' gives Code 100, Name itemMaster and FileBatchNumber 0002.final, so the batch
                ' value keeps the extension. A name with fewer parts makes myNameArr(2) throw,
                ' which ends the whole run through the Catch with no file moved.
                Dim myNameArr As String() = f.Name.Split("_"c)

                r.Item("Code") = myNameArr(0)
                r.Item("Name") = myNameArr(1)
                r.Item("FileBatchNumber") = myNameArr(2)
                r.Item("FullFileName") = f.FullName
                r.Item("FileName") = f.Name

                dt.Rows.Add(r)
            Next
            ' Each kind restarts the progress bar at 0, with its own file count as the maximum.
            pbarMaster.Properties.Maximum = TotalRec
            ' The loop below gets every row (the filter is empty), sorted by FileBatchNumber and
            ' then Code. Files are therefore imported in batch order, whatever order GetFiles
            ' returned them in.
            pbarMaster.Position = 0
            Rem To Ensure we import by sequence
            For Each dr As DataRow In dt.Select("", "FileBatchNumber, Code")
                Dim myName As String = dr.Item("FileName").ToString
                Dim myFileName As String = dr.Item("FullFileName").ToString
                TotalProcessed = TotalProcessed + 1

                pbarMaster.Position += 1
                ' Shows text such as "Importing 100_itemMaster_0002.final ...[2/5]". The n0 format
                ' adds group separators once the counts reach thousands.
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", myName, TotalProcessed.ToString("n0"), TotalRec.ToString("n0"))
                DoAddLog(lblProgress.Text)
                ' DoEvents lets the form repaint the label and bar between files, since the import
                ' runs on the calling thread.
                Application.DoEvents()

                ' The returned integer is not checked here, so a file that imports badly does not
                ' stop the loop. It is only passed to AddToTaskLog, twice, followed by 0.
                Dim ImportSuccess As Integer = mySAPManager.DoImportFile_AcCARArticleMaster(myFileName)
                myRecordSaving = myRecordSaving + 1
                AddToTaskLog(mySyncDateTime, myRecordSaving, myFileName, ImportSuccess, ImportSuccess, 0, String.Empty, String.Empty)


            Next
            ' Reports the manager's dtAcCARArticleMaster row count, gathered from all files of
            ' this kind. This can differ from the number of files.
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleMaster): {0}", mySAPManager.dtAcCARArticleMaster.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim myErr As String = String.Empty
            ' A False result turns the manager's message into an exception. Later kinds, the apply
            ' step and every file move are then skipped, and the message reaches SyncErrorLog
            ' through the Catch.
            If mySAPManager.DoSaveToDatabase_AcCARArticleMaster(myErr) = False Then
                Throw New Exception(myErr)
            End If


            '==================================================================
            Rem Item Description
            myEXTN = "*itemDescription*.final"
            ' Same steps as the item master block, reusing myDirInfo and the same manager. This
            ' kind starts only after the master rows were saved.
            Dim myFiles1 As IO.FileInfo() = myDirInfo.GetFiles(myEXTN, IO.SearchOption.TopDirectoryOnly)
            TotalRec = myFiles1.Length
            TotalProcessed = 0

            Dim dt1 As DataTable = CaringSAPManager.Datatable_File("ItemDescription")
            For Each f As IO.FileInfo In myFiles1
                Dim r As DataRow = dt1.NewRow
                ' Parsed exactly as for item master; a name with fewer than two underscores ends
                ' the run the same way.
                Dim myNameArr As String() = f.Name.Split("_"c)

                r.Item("Code") = myNameArr(0)
                r.Item("Name") = myNameArr(1)
                r.Item("FileBatchNumber") = myNameArr(2)
                r.Item("FullFileName") = f.FullName
                r.Item("FileName") = f.Name

                dt1.Rows.Add(r)
            Next
            ' The bar restarts at 0, with the description file count as its maximum.
            pbarMaster.Properties.Maximum = TotalRec
            pbarMaster.Position = 0
            Rem To Ensure we import by sequence
            For Each dr As DataRow In dt1.Select("", "FileBatchNumber, Code")
                Dim myName As String = dr.Item("FileName").ToString
                Dim myFileName As String = dr.Item("FullFileName").ToString
                TotalProcessed = TotalProcessed + 1

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", myName, TotalProcessed.ToString("n0"), TotalRec.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()


                ' Description rows build up in the manager until
                ' DoSaveToDatabase_AcCARArticleDescription writes them after the loop.
                Dim ImportSuccess As Integer = mySAPManager.DoImportFile_AcCARArticleDescription(myFileName)
                myRecordSaving = myRecordSaving + 1
                AddToTaskLog(mySyncDateTime, myRecordSaving, myFileName, ImportSuccess, ImportSuccess, 0, String.Empty, String.Empty)
            Next
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleDescription): {0}", mySAPManager.dtAcCARArticleDescription.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            myErr = String.Empty
            If mySAPManager.DoSaveToDatabase_AcCARArticleDescription(myErr) = False Then
                Throw New Exception(myErr)
            End If

            '==================================================================
            Rem Item UOM
            myEXTN = "*itemUOM*.final"
            ' UOM files are handled only after both the master and description saves succeeded.
            Dim myFiles2 As IO.FileInfo() = myDirInfo.GetFiles(myEXTN, IO.SearchOption.TopDirectoryOnly)
            TotalRec = myFiles2.Length
            TotalProcessed = 0

            Dim dt2 As DataTable = CaringSAPManager.Datatable_File("ItemUOM")
            For Each f As IO.FileInfo In myFiles2
                Dim r As DataRow = dt2.NewRow
                Dim myNameArr As String() = f.Name.Split("_"c)

                r.Item("Code") = myNameArr(0)
                r.Item("Name") = myNameArr(1)
                r.Item("FileBatchNumber") = myNameArr(2)
                r.Item("FullFileName") = f.FullName
                r.Item("FileName") = f.Name

                dt2.Rows.Add(r)
            Next
            pbarMaster.Properties.Maximum = TotalRec
            pbarMaster.Position = 0
            Rem To Ensure we import by sequence
            For Each dr As DataRow In dt2.Select("", "FileBatchNumber, Code")
                Dim myName As String = dr.Item("FileName").ToString
                Dim myFileName As String = dr.Item("FullFileName").ToString
                TotalProcessed = TotalProcessed + 1

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", myName, TotalProcessed.ToString("n0"), TotalRec.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                Dim ImportSuccess As Integer = mySAPManager.DoImportFile_AcCARArticleUOM(myFileName)
                myRecordSaving = myRecordSaving + 1
                AddToTaskLog(mySyncDateTime, myRecordSaving, myFileName, ImportSuccess, ImportSuccess, 0, String.Empty, String.Empty)
            Next
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleUOM): {0}", mySAPManager.dtAcCARArticleUOM.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            myErr = String.Empty
            ' A failed UOM save skips deleted barcode, barcode, site, price condition and the
            ' apply step. The master and description saves already made are not undone here.
            If mySAPManager.DoSaveToDatabase_AcCARArticleUOM(myErr) = False Then
                Throw New Exception(myErr)
            End If


            '==================================================================
            Rem Deleted Barcode
            myEXTN = "*itemDeletedBarcode*.final"
            ' Deleted barcode files are imported and saved before the item barcode block. The
            ' later pattern *itemBarcode* does not match these names, because itemDeletedBarcode
            ' does not contain the text itemBarcode.
            Dim myFiles5 As IO.FileInfo() = myDirInfo.GetFiles(myEXTN, IO.SearchOption.TopDirectoryOnly)
            TotalRec = myFiles5.Length
            TotalProcessed = 0

            Dim dt5 As DataTable = CaringSAPManager.Datatable_File("ItemDeletedBarcode")
            For Each f As IO.FileInfo In myFiles5
                Dim r As DataRow = dt5.NewRow
                Dim myNameArr As String() = f.Name.Split("_"c)

                r.Item("Code") = myNameArr(0)
                r.Item("Name") = myNameArr(1)
                r.Item("FileBatchNumber") = myNameArr(2)
                r.Item("FullFileName") = f.FullName
                r.Item("FileName") = f.Name

                dt5.Rows.Add(r)
            Next
            pbarMaster.Properties.Maximum = TotalRec
            pbarMaster.Position = 0
            Rem To Ensure we import by sequence
            For Each dr As DataRow In dt5.Select("", "FileBatchNumber, Code")
                Dim myName As String = dr.Item("FileName").ToString
                Dim myFileName As String = dr.Item("FullFileName").ToString
                TotalProcessed = TotalProcessed + 1

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", myName, TotalProcessed.ToString("n0"), TotalRec.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()


                Dim ImportSuccess As Integer = mySAPManager.DoImportFile_AcCARArticleDeletedBarcode(myFileName)
                myRecordSaving = myRecordSaving + 1
                AddToTaskLog(mySyncDateTime, myRecordSaving, myFileName, ImportSuccess, ImportSuccess, 0, String.Empty, String.Empty)
            Next
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleDeletedBarcode): {0}", mySAPManager.dtAcCARArticleDeletedBarcode.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            myErr = String.Empty
            If mySAPManager.DoSaveToDatabase_AcCARArticleDeletedBarcode(myErr) = False Then
                Throw New Exception(myErr)
            End If
            '==================================================================
            Rem Item Barcode
            myEXTN = "*itemBarcode*.final"
            ' Barcode files follow the deleted barcode save, and myRecordSaving keeps counting
            ' from where the earlier kinds left it.
            Dim myFiles3 As IO.FileInfo() = myDirInfo.GetFiles(myEXTN, IO.SearchOption.TopDirectoryOnly)
            TotalRec = myFiles3.Length
            TotalProcessed = 0

            Dim dt3 As DataTable = CaringSAPManager.Datatable_File("ItemBarcode")
            For Each f As IO.FileInfo In myFiles3
                Dim r As DataRow = dt3.NewRow
                Dim myNameArr As String() = f.Name.Split("_"c)

                r.Item("Code") = myNameArr(0)
                r.Item("Name") = myNameArr(1)
                r.Item("FileBatchNumber") = myNameArr(2)
                r.Item("FullFileName") = f.FullName
                r.Item("FileName") = f.Name

                dt3.Rows.Add(r)
            Next
            pbarMaster.Properties.Maximum = TotalRec
            pbarMaster.Position = 0
            Rem To Ensure we import by sequence
            For Each dr As DataRow In dt3.Select("", "FileBatchNumber, Code")
                Dim myName As String = dr.Item("FileName").ToString
                Dim myFileName As String = dr.Item("FullFileName").ToString
                TotalProcessed = TotalProcessed + 1

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", myName, TotalProcessed.ToString("n0"), TotalRec.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                Dim ImportSuccess As Integer = mySAPManager.DoImportFile_AcCARArticleBarcode(myFileName)
                myRecordSaving = myRecordSaving + 1
                AddToTaskLog(mySyncDateTime, myRecordSaving, myFileName, ImportSuccess, ImportSuccess, 0, String.Empty, String.Empty)
            Next
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleBarcode): {0}", mySAPManager.dtAcCARArticleBarcode.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            myErr = String.Empty
            If mySAPManager.DoSaveToDatabase_AcCARArticleBarcode(myErr) = False Then
                Throw New Exception(myErr)
            End If

            '==================================================================
            Rem Item Site
            myEXTN = "*itemSite*.final"
            ' Site files use the same name layout and the same sort as the other kinds.
            Dim myFiles4 As IO.FileInfo() = myDirInfo.GetFiles(myEXTN, IO.SearchOption.TopDirectoryOnly)
            TotalRec = myFiles4.Length
            TotalProcessed = 0

            Dim dt4 As DataTable = CaringSAPManager.Datatable_File("ItemSite")
            For Each f As IO.FileInfo In myFiles4
                Dim r As DataRow = dt4.NewRow
                Dim myNameArr As String() = f.Name.Split("_"c)

                r.Item("Code") = myNameArr(0)
                r.Item("Name") = myNameArr(1)
                r.Item("FileBatchNumber") = myNameArr(2)
                r.Item("FullFileName") = f.FullName
                r.Item("FileName") = f.Name

                dt4.Rows.Add(r)
            Next
            pbarMaster.Properties.Maximum = TotalRec
            pbarMaster.Position = 0
            Rem To Ensure we import by sequence
            For Each dr As DataRow In dt4.Select("", "FileBatchNumber, Code")
                Dim myName As String = dr.Item("FileName").ToString
                Dim myFileName As String = dr.Item("FullFileName").ToString
                TotalProcessed = TotalProcessed + 1

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", myName, TotalProcessed.ToString("n0"), TotalRec.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                Dim ImportSuccess As Integer = mySAPManager.DoImportFile_AcCARArticleSite(myFileName)
                myRecordSaving = myRecordSaving + 1
                AddToTaskLog(mySyncDateTime, myRecordSaving, myFileName, ImportSuccess, ImportSuccess, 0, String.Empty, String.Empty)
            Next
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleSite): {0}", mySAPManager.dtAcCARArticleSite.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            myErr = String.Empty
            If mySAPManager.DoSaveToDatabase_AcCARArticleSite(myErr) = False Then
                Throw New Exception(myErr)
            End If

            '==================================================================
            Rem Item Price Condition
            myEXTN = "*priceCondition*.final"
            ' Price condition is the last kind, and its save must succeed before new and changed
            ' articles are applied.
            Dim myFiles6 As IO.FileInfo() = myDirInfo.GetFiles(myEXTN, IO.SearchOption.TopDirectoryOnly)
            TotalRec = myFiles6.Length
            TotalProcessed = 0

            Dim dt6 As DataTable = CaringSAPManager.Datatable_File("PriceCondition")
            For Each f As IO.FileInfo In myFiles6
                Dim r As DataRow = dt6.NewRow
                Dim myNameArr As String() = f.Name.Split("_"c)

                r.Item("Code") = myNameArr(0)
                r.Item("Name") = myNameArr(1)
                r.Item("FileBatchNumber") = myNameArr(2)
                r.Item("FullFileName") = f.FullName
                r.Item("FileName") = f.Name

                dt6.Rows.Add(r)
            Next
            pbarMaster.Properties.Maximum = TotalRec
            pbarMaster.Position = 0
            Rem To Ensure we import by sequence
            For Each dr As DataRow In dt6.Select("", "FileBatchNumber, Code")
                Dim myName As String = dr.Item("FileName").ToString
                Dim myFileName As String = dr.Item("FullFileName").ToString
                TotalProcessed = TotalProcessed + 1

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", myName, TotalProcessed.ToString("n0"), TotalRec.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim ImportSuccess As Integer = mySAPManager.DoImportFile_AcCARArticlePriceCondition(myFileName)
                myRecordSaving = myRecordSaving + 1
                AddToTaskLog(mySyncDateTime, myRecordSaving, myFileName, ImportSuccess, ImportSuccess, 0, String.Empty, String.Empty)
            Next
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticlePriceCondition): {0}", mySAPManager.dtAcCARArticlePriceCondtion.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            myErr = String.Empty
            If mySAPManager.DoSaveToDatabase_AcCARArticlePriceCondition(myErr) = False Then
                Throw New Exception(myErr)
            End If

            Rem Apply NEW and Changes Articles after all the data has been imported
            lblProgress.Text = String.Format("Applying new and changes articles...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            myErr = String.Empty
            ' Runs only after all seven saves succeeded. Unlike the saves above, its error text
            ' also goes to DoAddLog before the throw, so it appears in the on-screen log as well
            ' as in SyncErrorLog.
            If mySAPManager.DoSaveToDatabase_ApplyNewOrChanges_Articles(myErr) = False Then
                DoAddLog(myErr)
                Throw New Exception(myErr)
            End If
            '=============================================================
            Rem Ending - of Import Data
            '=============================================================

            '------ Copy processed file into processed folders

            '==================================================================
            Rem Moving file to processed folder
            '==================================================================

            pbarMaster.Properties.Maximum = dt.Rows.Count
            ' Files are moved only here, after every import, save and the apply step succeeded. If
            ' any of these fails, all files stay in ImportPath and match the patterns again on a
            ' later run. Moves follow each table's insertion order, not the sorted import order.
            pbarMaster.Position = 0
            For Each dr As DataRow In dt.Rows
                Dim myFileName1 As String = dr.Item("FullFileName").ToString
                Dim myDisplayFileName As String = dr.Item("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", myDisplayFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                ' MoveFile gets the full path and TaskStatus.Processed, and decides the
                ' destination. The Processed path built at the start of the method is not passed
                ' to it.
                MoveFile(myFileName1, CARSAPTaskBase.TaskStatus.Processed)
            Next

            ' The same move loop repeats for each remaining kind in import order: description,
            ' UOM, deleted barcode, barcode, site and price condition.
            pbarMaster.Properties.Maximum = dt1.Rows.Count
            pbarMaster.Position = 0
            For Each dr As DataRow In dt1.Rows
                Dim myFileName1 As String = dr.Item("FullFileName").ToString
                Dim myDisplayFileName As String = dr.Item("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", myDisplayFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                MoveFile(myFileName1, CARSAPTaskBase.TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt2.Rows.Count
            pbarMaster.Position = 0
            For Each dr As DataRow In dt2.Rows
                Dim myFileName1 As String = dr.Item("FullFileName").ToString
                Dim myDisplayFileName As String = dr.Item("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", myDisplayFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                MoveFile(myFileName1, CARSAPTaskBase.TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt5.Rows.Count
            pbarMaster.Position = 0
            For Each dr As DataRow In dt5.Rows
                Dim myFileName1 As String = dr.Item("FullFileName").ToString
                Dim myDisplayFileName As String = dr.Item("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", myDisplayFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                MoveFile(myFileName1, CARSAPTaskBase.TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt3.Rows.Count
            pbarMaster.Position = 0
            For Each dr As DataRow In dt3.Rows
                Dim myFileName1 As String = dr.Item("FullFileName").ToString
                Dim myDisplayFileName As String = dr.Item("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", myDisplayFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                MoveFile(myFileName1, CARSAPTaskBase.TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt4.Rows.Count
            pbarMaster.Position = 0
            For Each dr As DataRow In dt4.Rows
                Dim myFileName1 As String = dr.Item("FullFileName").ToString
                Dim myDisplayFileName As String = dr.Item("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", myDisplayFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                MoveFile(myFileName1, CARSAPTaskBase.TaskStatus.Processed)
            Next

            pbarMaster.Properties.Maximum = dt6.Rows.Count
            pbarMaster.Position = 0
            For Each dr As DataRow In dt6.Rows
                Dim myFileName1 As String = dr.Item("FullFileName").ToString
                Dim myDisplayFileName As String = dr.Item("FileName").ToString

                pbarMaster.Position += 1
                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", myDisplayFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                MoveFile(myFileName1, CARSAPTaskBase.TaskStatus.Processed)
            Next


            ' Reached only when every import, save, the apply step and every move finished without
            ' an exception.
            lblProgress.Text = String.Format("Process completed.")
            Application.DoEvents()
        Catch ex As Exception
            lblProgress.Text = String.Format("Process completed with errors.")
            ' The exception is not rethrown, so callers see the failure only through SyncErrorLog
            ' and the label. Files already moved before a failing MoveFile stay moved.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try


    End Sub


End Class
