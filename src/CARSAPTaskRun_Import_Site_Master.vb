' Imports site master files from the task's import folder into the database, then moves them to a
' Processed folder. DoSyncData lists the matching top-level files and stores their name parts in a
' DataTable. It then reads them in batch and code order through one CaringSAPManager, which
' gathers rows in its dtAcCARSiteMaster table. Only after every file is read does it save that
' table and apply new or changed site masters. Files are moved only if all of these steps succeed,
' and any exception is appended to SyncErrorLog.
Imports DotNetPerls
Imports GalsaRoLibrary
Imports Newtonsoft

Public Class CARSAPTaskRun_Import_Site_Master
    Inherits CARSAPTaskBase

    Private myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)


    End Sub

    '' Inherited Class Must Override the DoSyncData Method
    Public Sub New()
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_SITE_MASTER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' This millisecond timestamp is taken once and passed to every AddToTaskLog call of this
        ' run.
        Dim vSyncStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vRowNumber As Integer = 0

        Dim vImportFolderPath As String = Me.ImportPath
        Dim vProcessedFolderPath As String = String.Format("{0}\Processed", vImportFolderPath)
        Dim vInvalidFolderPath As String = String.Format("{0}\Error", vImportFolderPath)


        Try
            Dim vCARSAPManager = New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            Dim vFileFilterPattern As String = "SiteMaster*.final"
            Dim vDirInfo = New IO.DirectoryInfo(vImportFolderPath)
            Dim vFiles As IO.FileInfo() = vDirInfo.GetFiles(vFileFilterPattern, IO.SearchOption.TopDirectoryOnly)
            Dim vTotalFilesCount As Integer = vFiles.Length
            Dim vFilesCount As Integer = 0

            Dim vDtExISystemFile As DataTable = CaringSAPManager.Datatable_File("SiteMaster")

            '' Loop thru the Files collections and add to text to DataTable
            For Each vFile In vFiles
                Dim vDR As DataRow = vDtExISystemFile.NewRow
                ' The name is split on underscores: the first part becomes both Code and Name, and
                ' the second part becomes the batch number. For example, "SiteMaster_0042_A.final"
                ' gives Code "SiteMaster" and batch "0042". A matching name with no underscore
                ' throws here, before any file is imported.
                Dim vFileNamePart() As String = vFile.Name.Split("_"c)
                vDR.Item("Code") = vFileNamePart(0)
                vDR.Item("Name") = vFileNamePart(0)
                vDR.Item("FileBatchNumber") = vFileNamePart(1)
                vDR.Item("FullFileName") = vFile.FullName
                vDR.Item("FileName") = vFile.Name
                vDtExISystemFile.Rows.Add(vDR)
            Next

            Me.pbarMaster.Properties.Maximum = vTotalFilesCount
            Me.pbarMaster.Position = 0
            ' An empty filter selects every row, so files are imported in FileBatchNumber order,
            ' then by Code within a batch.
            Dim vDrSystemFiles() As DataRow = vDtExISystemFile.Select("", "FileBatchNumber, Code")
            For Each dr In vDrSystemFiles
                Dim vFileName As String = dr.Item("FileName").ToString()
                Dim vFullFileName As String = dr.Item("FullFileName").ToString()

                vFilesCount += 1

                Me.pbarMaster.Position += 1
                Me.lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", vFileName, vFilesCount.ToString("n0"), vTotalFilesCount.ToString("n0"))
                Me.DoAddLog(Me.lblProgress.Text)
                ' DoEvents lets the form repaint the label and progress bar while this loop runs
                ' synchronously.
                Application.DoEvents()

                ' The returned count is logged twice, with 0 beside it, on a row numbered by
                ' vRowNumber.
                Dim ImportedRecordCount As Integer = vCARSAPManager.DoImportFile_AcCARSiteMaster(vFullFileName)

                vRowNumber = vRowNumber + 1
                AddToTaskLog(vSyncStartDate, vRowNumber, vFullFileName, ImportedRecordCount, ImportedRecordCount, 0, String.Empty, String.Empty)
            Next

            lblProgress.Text = String.Format("Total records to be saved to database (AcCARSiteMaster): {0}", vCARSAPManager.dtAcCARSiteMaster.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim isSaved As Boolean = False
            Dim saveDatabaseMsg As String = String.Empty
            ' A failed save throws, so the apply step and the file moves below are skipped.
            isSaved = vCARSAPManager.DoSaveToDatabase_AcCARSiteMaster(saveDatabaseMsg)
            If isSaved = False Then
                Throw New Exception(saveDatabaseMsg)
            End If


            lblProgress.Text = String.Format("Applying new and changes site master...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim errMsg As String = String.Empty
            ' The apply step runs only after a successful save, and its message is logged before
            ' being thrown.
            If vCARSAPManager.DoSaveToDatabase_ApplyNewOrChanges_Site_Master(errMsg) = False Then
                Me.DoAddLog(errMsg)
                Throw New Exception(errMsg)
            End If

            'Move File to Processed Folder
            pbarMaster.Properties.Maximum = vDtExISystemFile.Rows.Count
            pbarMaster.Position = 0
            ' This loop walks the unsorted table, so files are moved in the order GetFiles found
            ' them.
            For Each dr As DataRow In vDtExISystemFile.Rows
                Dim vFullFileName As String = dr.Item("FullFileName").ToString()
                Dim vFileName As String = dr.Item("FileName").ToString()

                Me.pbarMaster.Position += 1
                Me.lblProgress.Text = String.Format("Moving file to Processed folder: {0}", vFileName)
                Me.DoAddLog(Me.lblProgress.Text)
                Application.DoEvents()

                MoveFile(vFullFileName, CARSAPTaskBase.TaskStatus.Processed)
            Next

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' Files moved before an exception stay moved. Any file not yet moved remains in the
            ' import folder.
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

End Class
