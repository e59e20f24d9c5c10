' DoSyncData drives each run: it fills FExpectedColumnList, lists the matching files, and then
' handles each file in turn. For each file it reads the spreadsheet through SmartExcelLib, checks
' the header against the expected names and merges the rows into a fresh staging DataTable. It
' then truncates and bulk-loads the staging table, runs the apply procedure and moves the file.
' FdtAcDALLETORLocation is the state shared between the merge step and the bulk load, and it is
' rebuilt for every file. The save helpers report failure through a ByRef string instead of
' throwing, and DoSyncData turns those strings into exceptions that end the file loop.
Imports Newtonsoft.Json
Imports SmartAccLibrary
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

''' <summary>
''' Imports location rows from spreadsheets in ImportPath. Each file is validated, copied into the
''' AcDALLETORLocation staging table, applied to the location master by a stored procedure, and then
''' moved to Processed or Error.
''' </summary>
Public Class SmartIntegrationTaskRun_DALLETOR_IMPORT_LOCATION
    Inherits SmartIntegrationTaskBase

    '=====================================================================================================
    ' CONSTRUCTOR
    '=====================================================================================================

    Sub New()
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_LOCATION
    End Sub

    '=====================================================================================================
    ' PUBLIC METHODS
    '=====================================================================================================

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    '=====================================================================================================
    ' VIRTUAL METHODS
    '=====================================================================================================

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim tDateTimeStarted As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tSrlNo As Integer = 0

        ' Must run before the loop, because IsValidExcelColumns checks every file against
        ' FExpectedColumnList.
        DoInit_ExpectedColumnList()

        myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)

        Try
            Dim tHasMoveError As Boolean = False
            'prepare to import file
            Dim tSmartIntManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)
            Dim tImportPath As String = ImportPath
            Dim tFileLookup As String = FileFormatFileName
            Dim tCountTotal As Integer = 0
            Dim tCountCurrent As Integer = 0
            ' Error and Processed are subfolders of the import folder; because GetFiles uses
            ' TopDirectoryOnly, files already moved there are never picked up again.
            Dim tPathError As String = IO.Path.Combine(tImportPath, "Error")
            Dim tPathProcessed As String = IO.Path.Combine(tImportPath, "Processed")

            'get file lists
            Dim tFileList As String() = IO.Directory.GetFiles(tImportPath, tFileLookup, IO.SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted path order; since all share one folder, this is filename
            ' order.
            Array.Sort(tFileList)
            tCountTotal = tFileList.Length
            ' The bar's maximum is the file count, and the bar is advanced at the start of each
            ' file, so it reaches the maximum when the last file begins. With zero files the loop
            ' is skipped and the run ends as Success.
            pbarMaster.Properties.Maximum = tCountTotal
            pbarMaster.Position = 0

            'loop through files
            For Each tFilePath As String In tFileList
                ' This per-file reset is overwritten after the loop, where tHasMoveError alone
                ' decides the final status unless an exception escapes.
                SyncStatus = SyncStatusEnum.Success

                tCountCurrent += 1
                tSrlNo += 1
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", tFilePath, tCountCurrent.ToString("n0"), tCountTotal.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                '===========================================================================================================================================================
                ' log errors
                Dim tErrorLog As New StringBuilder

                '===========================================================================================================================================================
                ' read excel file
                Dim tSmartExcel As New SmartExcelLib
                tSmartExcel.DoImportFile(tFilePath, True)
                Dim tdsImportedExcel As DataSet = tSmartExcel.DatasetForProcessing
                ' Tables(0) is assumed to exist; if the reader produced no table, this throws into
                ' the outer Catch and the remaining files are not processed.
                lblProgress.Text = String.Format("Rows detected: {0}", tdsImportedExcel.Tables(0).Rows.Count.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                '===========================================================================================================================================================
                ' evaluate datatable format
                Dim tColumnsNotFound As New List(Of String)
                ' Only missing columns fail the check; extra spreadsheet columns pass here and are
                ' dropped later by Merge.
                If Not Me.IsValidExcelColumns(tdsImportedExcel, tColumnsNotFound) Then
                    tErrorLog.AppendLine()
                    ' The message is built twice, once in tErrorLog for the on-screen log and once
                    ' in SyncErrorLog, which carries the task's error result.
                    tErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", tFilePath, vbCrLf))
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", tFilePath, vbCrLf))
                    For Each tColumnName As String In tColumnsNotFound
                        tErrorLog.AppendLine(String.Format("{0}", tColumnName))
                        Me.SyncErrorLog.AppendLine(String.Format("{0}", tColumnName))
                    Next
                    DoAddLog(tErrorLog.ToString)

                    If Not IO.Directory.Exists(tPathError) Then
                        IO.Directory.CreateDirectory(tPathError)
                    End If
                    Try
                        ' Copy with overwrite followed by Delete acts as a move that replaces any
                        ' earlier file of the same name in Error. If Delete fails, the copy stays
                        ' in Error and the original stays in the import folder.
                        IO.File.Copy(tFilePath, IO.Path.Combine(tPathError, IO.Path.GetFileName(tFilePath)), True)
                        IO.File.Delete(tFilePath)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", tPathError, ex.Message))
                    End Try
                    ' An invalid file skips itself, is recorded in SyncErrorLog and fails the run.
                    tHasMoveError = True
                    Continue For
                End If

                '===========================================================================================================================================================
                ' populate the Dataset to be committed to database
                Me.FdtAcDALLETORLocation = Me.DataTable_AcDALLETORLocation
                ' With MissingSchemaAction.Ignore, only columns defined in the staging schema are
                ' copied. For example, a sheet with the fifteen expected columns plus a Remarks
                ' column loses Remarks here.
                Me.FdtAcDALLETORLocation.Merge(tdsImportedExcel.Tables(0), False, MissingSchemaAction.Ignore)

                '===========================================================================================================================================================
                ' commit data to database
                lblProgress.Text = String.Format("Saving imported records to database...")
                DoAddLog(lblProgress.Text)

                Dim tErrLog As String = String.Empty
                ' A failed save throws into the outer Catch, so the loop ends. This file and all
                ' later files stay in the import folder, the message goes to SyncErrorLog and the
                ' run is marked Failed.
                If DoSaveToDatabase_AcDALLETORLocation(tErrLog) = False Then
                    Throw New Exception(tErrLog)
                End If

                '===========================================================================================================================================================
                lblProgress.Text = String.Format("Applying new and changes on location master...")
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                Dim tErrLog2 As String = String.Empty
                ' Runs only after the staging reload has succeeded, so the procedure is never
                ' called while the staging table holds a previous file's rows.
                If Me.DoSaveToDatabase_ApplyNewOrChanges(tErrLog2) = False Then
                    DoAddLog(tErrLog2)
                    Throw New Exception(tErrLog2)
                End If

                '===========================================================================================================================================================
                ' move processed file to processed folder
                If Not IO.Directory.Exists(tPathProcessed) Then
                    IO.Directory.CreateDirectory(tPathProcessed)
                End If
                Try
                    ' Overwrite is True, so a file imported again under the same name replaces its
                    ' older copy in Processed.
                    IO.File.Copy(tFilePath, IO.Path.Combine(tPathProcessed, IO.Path.GetFileName(tFilePath)), True)
                    IO.File.Delete(tFilePath)
                Catch ex As Exception
                    ' A failed move is logged, also to SyncErrorLog, and fails the run. The file
                    ' stays in the import folder and will be imported again on the next run.
                    DoAddLog(ex.Message)
                    Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", tPathProcessed, ex.Message))
                    SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    tHasMoveError = True
                    Application.DoEvents()
                End Try

            Next tFilePath

            '===================================================================================================================================================================
            If tHasMoveError = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub


#Region "AcDALLETORLocation table"

    Private myConnection As New SqlConnection
    Private FExpectedColumnList As New List(Of String)
    Private FdtAcDALLETORLocation As DataTable
    ''' <summary>
    ''' Used only as the bulk-copy batch size when the staging DataTable has no rows.
    ''' </summary>
    Private Const BATCH_COMMIT_COUNT = 5000
    ''' <summary>
    ''' 60 * 60 = 3600 seconds, one hour, applied to both the truncate and the bulk copy.
    ''' </summary>
    Private Const COMMAND_TIME_OUT = 60 * 60

    ''' <summary>
    ''' Replaces the whole content of AcDALLETORLocation with FdtAcDALLETORLocation. Returns False with the
    ''' exception message in paramError instead of throwing.
    ''' </summary>
    Private Function DoSaveToDatabase_AcDALLETORLocation(ByRef paramError As String) As Boolean

        Dim tStatus As Boolean = False

        Try
            'accept all row changes
            Me.FdtAcDALLETORLocation.AcceptChanges()

            'determine my batch count
            Dim tRowBatchSize As Integer = Me.FdtAcDALLETORLocation.Rows.Count
            If tRowBatchSize = 0 Then tRowBatchSize = BATCH_COMMIT_COUNT

            'truncate target table
            Using tConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
                tConnection.Open()
                Dim tCommand1 As New SqlCommand("TRUNCATE TABLE AcDALLETORLocation", tConnection)
                tCommand1.CommandType = CommandType.Text
                tCommand1.CommandTimeout = COMMAND_TIME_OUT
                tCommand1.ExecuteNonQuery()
            End Using

            'push datatable to target table
            Using tConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
                tConnection.Open()
                Using tBulkCopy As SqlBulkCopy = New SqlBulkCopy(tConnection)
                    tBulkCopy.DestinationTableName = "AcDALLETORLocation"
                    tBulkCopy.BatchSize = tRowBatchSize
                    tBulkCopy.BulkCopyTimeout = COMMAND_TIME_OUT
                    tBulkCopy.WriteToServer(Me.FdtAcDALLETORLocation)
                End Using
            End Using

            tStatus = True
        Catch ex As Exception
            paramError = ex.Message
            tStatus = False
        End Try

        Return tStatus
    End Function

    ''' <summary>
    ''' Runs the stored procedure with no parameters and a timeout of 1800 seconds, thirty minutes.
    ''' It returns True only when ExecuteNonQuery completes, and any error, including a failure to
    ''' open the connection, is returned as a message in paramErrorLog. The local myConnection hides
    ''' the field of the same name.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges(ByRef paramErrorLog As String) As Boolean
        Dim tSuccess As Boolean = False

        Using myConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConnection.Open()

                Dim tCommand As New SqlCommand("pfImportAcDALLETORLocation_AcLocationAddNewUpdateExists", myConnection)
                tCommand.CommandType = CommandType.StoredProcedure
                tCommand.CommandTimeout = 1800
                tCommand.ExecuteNonQuery()
                tSuccess = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                tSuccess = False
            Finally
                myConnection.Close()
            End Try
        End Using

        Return tSuccess
    End Function

    ''' <summary>
    ''' Clear makes each run start again from the same fifteen names instead of adding duplicates on
    ''' repeated runs. The list matches the columns built by DataTable_AcDALLETORLocation.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With Me.FExpectedColumnList
            .Clear()
            .Add("AcLocationID")
            .Add("AcLocationDesc")
            .Add("IsActive")
            .Add("EInvoiceRegName")
            .Add("EInvoiceRegTIN")
            .Add("EInvoiceRegNumber")
            .Add("EInvoiceRegEmail")
            .Add("EInvoiceRegContactNumber")
            .Add("EInvoiceAddressLine0")
            .Add("EInvoiceAddressLine1")
            .Add("EInvoiceAddressLine2")
            .Add("EInvoiceAddressPostalZone")
            .Add("EInvoiceAddressCityName")
            .Add("AcEInvoiceAddressStateID")
            .Add("AcEInvoiceAddressCountryID")
        End With
    End Sub

    ''' <summary>
    ''' Checks each expected name against the first table's columns, appends every missing name to
    ''' paramColumnsNotFound and returns True only when none is missing. For example, a sheet
    ''' without IsActive and EInvoiceRegTIN adds those two names and returns False. The caller must
    ''' create the list; this function appends to it and never clears it.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim tStatus As Boolean = False

        Try
            Dim tNotFoundCount As Integer = 0
            For Each tColumnName As String In Me.FExpectedColumnList
                ' IndexOf returns -1 for a column name the table does not have.
                If dsExcelImported.Tables(0).Columns.IndexOf(tColumnName) < 0 Then
                    tNotFoundCount += 1
                    paramColumnsNotFound.Add(tColumnName)
                End If
            Next

            If tNotFoundCount = 0 Then
                tStatus = True
            Else
                tStatus = False
            End If
        Catch ex As Exception
            tStatus = False
        End Try

        Return tStatus
    End Function


    ''' <summary>
    ''' Builds the staging schema. The column names must match FExpectedColumnList and the
    ''' AcDALLETORLocation table, because Merge and SqlBulkCopy map by name and position respectively.
    ''' </summary>
    Public Function DataTable_AcDALLETORLocation() As DataTable
        ' The table name matches the staging table used as the SqlBulkCopy destination.
        Dim tempTable As New DataTable("AcDALLETORLocation")

        Dim tempColumn As DataColumn
        Dim tempColumns As DataColumnCollection = tempTable.Columns

        tempColumn = tempColumns.Add("AcLocationID", GetType(String))
        tempColumn.MaxLength = 20
        tempColumn.AllowDBNull = False

        tempColumn = tempColumns.Add("AcLocationDesc", GetType(String))
        tempColumn.MaxLength = 100
        tempColumn.AllowDBNull = False

        ' IsActive holds a single character.
        tempColumn = tempColumns.Add("IsActive", GetType(String))
        tempColumn.MaxLength = 1
        ' DefaultValue fills IsActive only when a row is added without an IsActive value.
        tempColumn.DefaultValue = "Y"
        tempColumn.AllowDBNull = False

        tempColumn = tempColumns.Add("EInvoiceRegName", GetType(String))
        tempColumn.MaxLength = 150
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceRegTIN", GetType(String))
        tempColumn.MaxLength = 40
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceRegNumber", GetType(String))
        tempColumn.MaxLength = 40
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceRegEmail", GetType(String))
        tempColumn.MaxLength = 320
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceRegContactNumber", GetType(String))
        tempColumn.MaxLength = 15
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceAddressLine0", GetType(String))
        tempColumn.MaxLength = 150
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceAddressLine1", GetType(String))
        tempColumn.MaxLength = 150
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceAddressLine2", GetType(String))
        tempColumn.MaxLength = 150
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceAddressPostalZone", GetType(String))
        tempColumn.MaxLength = 50
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("EInvoiceAddressCityName", GetType(String))
        tempColumn.MaxLength = 50
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("AcEInvoiceAddressStateID", GetType(String))
        tempColumn.MaxLength = 20
        tempColumn.AllowDBNull = True

        tempColumn = tempColumns.Add("AcEInvoiceAddressCountryID", GetType(String))
        tempColumn.MaxLength = 20
        tempColumn.AllowDBNull = True

        'Primary Key
        Dim myPrimaryKeyColumns As DataColumn() = New DataColumn(0) {}
        myPrimaryKeyColumns(0) = tempTable.Columns("AcLocationID")
        tempTable.PrimaryKey = myPrimaryKeyColumns

        Return tempTable
    End Function

#End Region

End Class
