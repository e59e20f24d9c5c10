' Imports category master EDI files from the import folder. Files matching CategoryMaster*.edi are
' listed, and each name is split into a code and a batch number in a table. The files are imported
' in batch order through CaringSAPManager, which gathers their rows in dtAcCARCategoryMaster.
' Those rows are then saved, and new or changed categories are applied. Files move to Processed
' only after both steps succeed. Any exception skips the remaining steps and appends its message
' to SyncErrorLog.
Imports System.Data.SqlClient
Imports System.IO

Public Class CARSAPTaskRun_Import_Category_Master
  Inherits CARSAPTaskBase




  Private myConnection As New SqlConnection

  Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

    MyBase.RunProcess(paramSyncTriggerMethod)

  End Sub


  Sub New()
    MyBase.New()
    Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_CATEGORY_MASTER
  End Sub

  Protected Overrides Sub DoSyncData()

    MyBase.DoSyncData()

    'Doing stuffs here
    Dim MySyncDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

    Dim ProcessCounter As Integer = 0

    Dim MyBaseDirectory As String = ImportPath
    Dim MyBaseDirectory_Processed As String = String.Format("{0}\Processed", MyBaseDirectory)
    Dim MyBaseDirectory_Error As String = String.Format("{0}\Error", MyBaseDirectory)

    Try

      Dim MyCaringSAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)

      Dim MyFileFormat As String = "CategoryMaster*.edi"

      Dim MyBaseDir As New DirectoryInfo(MyBaseDirectory)
      Dim MyFiles() As FileInfo = MyBaseDir.GetFiles(MyFileFormat, SearchOption.TopDirectoryOnly)

      'initial
      Dim MyFilesCnt As Integer = MyFiles.Length
      Dim MyCounter As Integer = 0

      Dim dt As DataTable = CaringSAPManager.Datatable_File("CategoryMaster")

      For Each objFile As FileInfo In MyFiles
        Dim MyDr As DataRow = dt.NewRow
        ' For a name like CategoryMaster_0001.edi, this gives Code "CategoryMaster" and
        ' FileBatchNumber "0001.edi". A name with no underscore makes MySubstring(1) throw, which
        ' aborts the whole run through the Catch.
        Dim MySubstring As String() = objFile.Name.Split("_"c)

        MyDr("Code") = MySubstring(0)
        MyDr("Name") = MySubstring(0)
        MyDr("FileBatchNumber") = MySubstring(1)
        MyDr("FullFileName") = objFile.FullName
        MyDr("FileName") = objFile.Name

        dt.Rows.Add(MyDr)

      Next

      pbarMaster.Properties.Maximum = MyFilesCnt
      pbarMaster.Position = 0
      ' An empty filter returns every row, sorted so earlier batches are imported before later
      ' ones.
      For Each MyDr As DataRow In dt.Select("", "FileBatchNumber, Code")
        Dim MyFilename As String = MyDr("FileName").ToString
        Dim MyFullFileName As String = MyDr("FullFileName").ToString


        MyCounter = MyCounter + 1
        pbarMaster.Position += 1

        lblProgress.Text = String.Format("Importing {0} ...[{1}/{2}]", MyFilename, MyCounter.ToString("n0"), MyFilesCnt.ToString("n0"))
        DoAddLog(lblProgress.Text)
        ' DoEvents lets the form repaint the label and progress bar while files import on the UI
        ' thread.
        System.Windows.Forms.Application.DoEvents()

        ' Rows accumulate in the manager's dtAcCARCategoryMaster and are only written to the
        ' database after the loop.
        Dim MyRowsAffected As Integer = MyCaringSAPManager.DoImportFile_AcCARCategoryMaster(MyFullFileName)

        ProcessCounter += 1
        AddToTaskLog(MySyncDateTime, ProcessCounter, MyFullFileName, MyRowsAffected, MyRowsAffected, 0, String.Empty, String.Empty)
      Next

      lblProgress.Text = String.Format("Total records to be saved to database (AcCARCategoryMaster): {0}", MyCaringSAPManager.dtAcCARCategoryMaster.Rows.Count.ToString("n0"))
      DoAddLog(lblProgress.Text)
      System.Windows.Forms.Application.DoEvents()

      Dim MyErrMsg_dtAcCARCategoryMaster As String = String.Empty
      ' A failed save throws here, so the apply step and the file moves are skipped and the files
      ' stay in the import folder.
      If Not MyCaringSAPManager.DoSaveToDatabase_AcCARCategoryMaster(MyErrMsg_dtAcCARCategoryMaster) Then
        Throw New Exception(MyErrMsg_dtAcCARCategoryMaster)
      End If

      lblProgress.Text = String.Format("Applying new and changes category master...")
      DoAddLog(lblProgress.Text)
      System.Windows.Forms.Application.DoEvents()

      Dim MyErrMsg_DoSaveToDatabase_ApplyNewOrChanges_Category_Master As String = String.Empty
      If Not MyCaringSAPManager.DoSaveToDatabase_ApplyNewOrChanges_Category_Master(MyErrMsg_DoSaveToDatabase_ApplyNewOrChanges_Category_Master) Then
        DoAddLog(MyErrMsg_DoSaveToDatabase_ApplyNewOrChanges_Category_Master)
        Throw New Exception(MyErrMsg_DoSaveToDatabase_ApplyNewOrChanges_Category_Master)
      End If

      pbarMaster.Properties.Maximum = dt.Rows.Count
      pbarMaster.Position = 0
      ' Files move in their original listing order, not the sorted import order; every listed file
      ' is moved.
      For Each dr As DataRow In dt.Rows
        Dim MyFullName As String = dr("FullFileName").ToString
        Dim MyFileName As String = dr("FileName").ToString
        pbarMaster.Position += 1
        lblProgress.Text = String.Format("Moving file to Processed folder: {0}", MyFileName)
        DoAddLog(lblProgress.Text)
        System.Windows.Forms.Application.DoEvents()
        MoveFile(MyFullName, TaskStatus.Processed)
      Next

      lblProgress.Text = "Process completed."
      System.Windows.Forms.Application.DoEvents()

    Catch ex As Exception
      lblProgress.Text = "Process completed with errors."
      ' Only the message is kept here, and the label reports that the process completed with
      ' errors.
      SyncErrorLog.AppendLine(ex.Message)
      System.Windows.Forms.Application.DoEvents()
    End Try

  End Sub

End Class
