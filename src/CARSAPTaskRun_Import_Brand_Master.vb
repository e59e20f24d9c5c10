' Imports brand master data from BrandMaster*.edi files at the top level of ImportPath. The files
' are listed, ordered by the batch part of their names, and each is loaded through
' DoImportFile_AcCARBrandMaster into the manager's brand table. The rows are then saved once to
' AcCARBrandMaster and an apply step runs; only after both succeed are the files moved as
' processed, so a failure before that point leaves them all in the import folder. Errors go to
' SyncErrorLog and are not rethrown.
Imports SmartAccLibrary.CSMManager
Imports ValbeRo.CARSAPTaskBase
Imports System.IO
Imports ValbeRo.Global_Variable
Imports AuthKeyManagement

Public Class CARSAPTaskRun_Import_Brand_Master
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_BRAND_MASTER

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One timestamp for all task-log entries of this run; entries differ by intFileSequence,
        ' one per file.
        Dim strTaskLogTransDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intFileSequence As Integer = 0
        Dim strImportPath As String = ImportPath
        Dim strProcessedFolderPath As String = String.Format("{0}\Processed", strImportPath)
        Dim strErrorFolderPath As String = String.Format("{0}\Error", strImportPath)

        Try

            Dim myCMSManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim strFilePattern As String = "BrandMaster*.edi"

            Dim dir = New DirectoryInfo(strImportPath)
            Dim fiList() As FileInfo = dir.GetFiles(strFilePattern, SearchOption.TopDirectoryOnly)

            Dim intTotalRow As Integer = fiList.Length
            Dim intTotalRowProgress As Integer = 0

            ' Collecting one row per file first lets the files be imported in sorted order rather
            ' than directory order.
            Dim dt_TotalFile As DataTable = CaringSAPManager.Datatable_File("BrandMaster")

            For Each fiFile As FileInfo In fiList
                Dim drFile As DataRow
                Dim file_name() As String

                drFile = dt_TotalFile.NewRow
                ' Names are split on underscores: the first part is Code and Name, the second
                ' FileBatchNumber, so BrandMaster_0007.edi gives BrandMaster and 0007.edi; a name
                ' without an underscore throws here and ends the run.
                file_name = fiFile.Name.Split("_"c)
                drFile("Code") = file_name(0)
                drFile("Name") = file_name(0)
                drFile("FileBatchNumber") = file_name(1)

                drFile("FullFileName") = fiFile.FullName
                drFile("FileName") = fiFile.Name
                dt_TotalFile.Rows.Add(drFile)
            Next

            pbarMaster.Properties.Maximum = intTotalRow
            pbarMaster.Position = 0

            ' Files are imported ordered by FileBatchNumber, then Code.
            Dim rowsFile As DataRow() = dt_TotalFile.Select("", "FileBatchNumber, Code")

            For Each rowFile As DataRow In rowsFile
                Dim strFileName As String = rowFile("FileName").ToString
                Dim strFullFileName As String = rowFile("FullFileName").ToString

                intTotalRowProgress = intTotalRowProgress + 1

                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", strFileName, intTotalRowProgress.ToString("n0"), intTotalRow.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Each file's record count is logged as both read and written.
                Dim intTotalRecord As Integer = myCMSManager.DoImportFile_AcCARBrandMaster(strFullFileName)
                intFileSequence = intFileSequence + 1
                AddToTaskLog(strTaskLogTransDateTime, intFileSequence, strFullFileName, intTotalRecord, intTotalRecord, 0, String.Empty, String.Empty)

            Next

            ' The count is taken from the manager's table after all files are imported, just
            ' before the single save below.
            lblProgress.Text = String.Format("Total records to be saved to database (AcCARBrandMaster): {0}", myCMSManager.dtAcCARBrandMaster.Rows.Count.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim strErrMsg As String = String.Empty

            ' A failed save or apply throws before any file is moved.
            If myCMSManager.DoSaveToDatabase_AcCARBrandMaster(strErrMsg) = False Then
                Throw New Exception(strErrMsg)
            End If

            lblProgress.Text = String.Format("Applying new and changes brand master...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim strErrMsg2 As String = String.Empty

            If myCMSManager.DoSaveToDatabase_ApplyNewOrChanges_Brand_Master(strErrMsg2) = False Then
                DoAddLog(strErrMsg2)
                Throw New Exception(strErrMsg2)
            End If

            ' Moving runs only after save and apply both succeeded, one progress step per file.
            pbarMaster.Properties.Maximum = dt_TotalFile.Rows.Count
            pbarMaster.Position = 0

            For Each rowData As DataRow In dt_TotalFile.Rows
                Dim strFilePath = rowData("FullFileName").ToString
                Dim strFileName = rowData("FileName").ToString

                pbarMaster.Position += 1

                lblProgress.Text = String.Format("Moving file to Processed folder: {0}", strFileName)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                MoveFile(strFilePath, TaskStatus.Processed)
            Next

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' The error is recorded but not rethrown; files not yet moved stay in the import
            ' folder.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

End Class
