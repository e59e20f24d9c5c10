' Provides the shared run cycle and helpers for sync tasks that work against a SQL Server database
' and optional DevExpress progress controls. A caller sets the connection, project, company, task
' and any UI controls, then calls RunProcess. RunProcess resets the error log and runs the before
' step, the overridable sync step and the after step, in that order. The helpers write per-file
' log rows and the run's summary row through stored procedures, read back the last sync date, move
' handled files into Error or Processed folders, and list active locations. SyncStatus and
' SyncErrorLog are the shared state: the before step sets Success, and each logging or last-date
' helper that catches an error switches the status to Failed and appends the message.
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports System.IO

Public Class CARSAPTaskBase
    ''' <summary>
    ''' Success is the zero value, so a new instance reports Success until a run or a failing helper
    ''' changes it.
    ''' </summary>
    Enum SyncStatusEnum
        Success
        Failed
    End Enum

    ''' <summary>
    ''' Chooses the target folder in MoveFile: Err sends the file to Error, and any other value
    ''' sends it to Processed.
    ''' </summary>
    Enum TaskStatus
        Processed
        Err
    End Enum

    Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum

    ''' <summary>
    ''' Members reach the stored procedures by name through ToString, not by number. Renaming a
    ''' member therefore changes the task value the database receives, even though its number stays
    ''' the same.
    ''' </summary>
    Enum CARSAPTaskEnum
        CARING_IMPORT_ARTICLE = 1
        CARING_IMPORT_ARTICLE_DELTA = 2
        CARING_IMPORT_PROMOTION = 3
        CARING_IMPORT_PROMOTION_DELTA = 4

        CARING_IMPORT_ARTICLE_QUANTITY_DEV = 5
        CARING_IMPORT_ARTICLE_QUANTITY_QAS = 6
        CARING_IMPORT_ARTICLE_QUANTITY_PROD = 7

        CARING_IMPORT_ARTICLE_QUANTITY_DELTA_DEV = 8
        CARING_IMPORT_ARTICLE_QUANTITY_DELTA_QAS = 9
        CARING_IMPORT_ARTICLE_QUANTITY_DELTA_PROD = 10

        CARING_UPLOAD_POS_SALES_QAS = 11
        CARING_UPLOAD_POS_SALES_PROD = 12

        CARING_UPLOAD_ESTORE_SALES_QAS = 13

        CARING_UPLOAD_ESTORE_SALES_MAGENTO_QAS = 14
        CARING_UPLOAD_ESTORE_SALES_SHOPEE_QAS = 15
        CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS = 16

        CARING_UPLOAD_ESTORE_SALES_PROD = 17

        CARING_UPLOAD_ESTORE_SALES_MAGENTO_PROD = 18
        CARING_UPLOAD_ESTORE_SALES_SHOPEE_PROD = 19
        CARING_UPLOAD_ESTORE_SALES_LAZADA_PROD = 20

        CARING_IMPORT_SITE_MASTER = 21
        CARING_IMPORT_BRAND_MASTER = 22
        CARING_IMPORT_CATEGORY_MASTER = 23

        CARING_IMPORT_ARTICLE_MAP_DEV = 24
        CARING_IMPORT_ARTICLE_MAP_QAS = 25
        CARING_IMPORT_ARTICLE_MAP_PROD = 26

        CARING_IMPORT_ARTICLE_MAP_DELTA_DEV = 27
        CARING_IMPORT_ARTICLE_MAP_DELTA_QAS = 28
        CARING_IMPORT_ARTICLE_MAP_DELTA_PROD = 29

        CARING_UPLOAD_POS_CASH_BANK_IN_QAS = 30
        CARING_UPLOAD_POS_CASH_BANK_IN_PROD = 31

        CARING_UPLOAD_CHANGED_COUPON_TO_CRM = 32

        CARING_UPLOAD_ESTORE_SALES_TIKTOK_QAS = 33
        CARING_UPLOAD_ESTORE_SALES_TIKTOK_PROD = 34

        CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_QAS = 35
        CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_PROD = 36
        CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DEV = 37

        CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_QAS = 38
        CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_PROD = 39
        CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_DEV = 40

        CARING_IMPORT_ARTICLE_CHARACTERISTIC_QAS = 41
        CARING_IMPORT_ARTICLE_CHARACTERISTIC_DELTA_QAS = 42
        CARING_IMPORT_ARTICLE_CHARACTERISTIC_DELTA_PROD = 43
        PELDERIXIMPORT_ARTICLE_CHARACTERISTIC_PROD = 44

        PELDERIX_IMPORT_ARTICLE_MAP_DELTA_DEV = 45
        PELDERIX_IMPORT_ARTICLE_MAP_DELTA_PROD = 46

        BIG_UPLOAD_ECOM_SALES_ORDER_QAS = 47
        BIG_UPLOAD_ECOM_SALES_ORDER_PROD = 48
    End Enum

    Private _myDBConnection As AcDBConnection
    Private _AcCARSAPProjectMID As String
    Private _AcCompanyID As String
    Private _AcCARSAPTaskMID As CARSAPTaskEnum
    Private _SyncTriggerMethod As SyncTriggerMethodEnum
    Private _SyncStatus As SyncStatusEnum
    ''' <summary>
    ''' RunProcess replaces this with a fresh builder each time. Before the first run it is Nothing,
    ''' which is why the catch blocks check it before appending.
    ''' </summary>
    Private _SyncErrorLog As Text.StringBuilder
    Private _SyncBy As String
    Private _SyncStartDate As Date
    Private _SyncEndDate As Date
    Private _pbarMaster As ProgressBarControl
    Private _lblProgress As LabelControl
    Private _mmProcessLog As MemoEdit
    ''' <summary>
    ''' MoveFile joins a folder name directly onto this value, so the value needs a trailing
    ''' backslash.
    ''' </summary>
    Private _ImportPath As String
    Private _ServiceUrl As String
    Private _ServiceUsername As String
    Private _ServicePassword As String

    Property myDBConnection As AcDBConnection
        Get
            Return _myDBConnection
        End Get
        Set(value As AcDBConnection)
            _myDBConnection = value
        End Set
    End Property

    Property AcCARSAPProjectMID As String
        Get
            Return _AcCARSAPProjectMID
        End Get
        Set(value As String)
            _AcCARSAPProjectMID = value
        End Set
    End Property

    Property AcCompanyID As String
        Get
            Return _AcCompanyID
        End Get
        Set(value As String)
            _AcCompanyID = value
        End Set
    End Property

    Property AcCARSAPTaskMID As CARSAPTaskEnum
        Get
            Return _AcCARSAPTaskMID
        End Get
        Set(value As CARSAPTaskEnum)
            _AcCARSAPTaskMID = value
        End Set
    End Property

    Property SyncTriggerMethod As SyncTriggerMethodEnum
        Get
            Return _SyncTriggerMethod
        End Get
        Set(value As SyncTriggerMethodEnum)
            _SyncTriggerMethod = value
        End Set
    End Property

    Property SyncStatus As SyncStatusEnum
        Get
            Return _SyncStatus
        End Get
        Set(value As SyncStatusEnum)
            _SyncStatus = value
        End Set
    End Property

    Property SyncErrorLog As Text.StringBuilder
        Get
            Return _SyncErrorLog
        End Get
        Set(value As Text.StringBuilder)
            _SyncErrorLog = value
        End Set
    End Property

    Property SyncBy As String
        Get
            Return _SyncBy
        End Get
        Set(value As String)
            _SyncBy = value
        End Set
    End Property

    Protected Property SyncStartDate As Date
        Get
            Return _SyncStartDate
        End Get
        Set(value As Date)
            _SyncStartDate = value
        End Set
    End Property

    Protected Property SyncEndDate As Date
        Get
            Return _SyncEndDate
        End Get
        Set(value As Date)
            _SyncEndDate = value
        End Set
    End Property

    Property pbarMaster As ProgressBarControl
        Get
            Return _pbarMaster
        End Get
        Set(value As ProgressBarControl)
            _pbarMaster = value
        End Set
    End Property

    Property lblProgress As LabelControl
        Get
            Return _lblProgress
        End Get
        Set(value As LabelControl)
            _lblProgress = value
        End Set
    End Property

    Property mmProcessLog As MemoEdit
        Get
            Return _mmProcessLog
        End Get
        Set(value As MemoEdit)
            _mmProcessLog = value
        End Set
    End Property

    Property ImportPath As String
        Get
            Return _ImportPath
        End Get
        Set(value As String)
            _ImportPath = value
        End Set
    End Property

    Property ServiceUrl As String
        Get
            Return _ServiceUrl
        End Get
        Set(value As String)
            _ServiceUrl = value
        End Set
    End Property

    Property ServiceUsername As String
        Get
            Return _ServiceUsername
        End Get
        Set(value As String)
            _ServiceUsername = value
        End Set
    End Property

    Property ServicePassword As String
        Get
            Return _ServicePassword
        End Get
        Set(value As String)
            _ServicePassword = value
        End Set
    End Property

    ''' <summary>
    ''' Decrypts on every read, so ServicePassword is expected to hold the Base64 text that
    ''' EncryptData produces rather than the plain password.
    ''' </summary>
    ReadOnly Property ServicePassword_Decrypted As String
        Get
            Return DecryptData(ServicePassword)
        End Get
    End Property

    Property Err_Msg_Import As String = "No records found to be imported"

    ''' <summary>
    ''' The order is fixed. The before step stamps the start and sets Success, the sync step does
    ''' the work, and the after step stamps the end and writes the summary row with the collected
    ''' log. A new builder per call keeps text from an earlier run out of this run's log.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New Text.StringBuilder

        SyncTriggerMethod = paramSyncTriggerMethod
        DoProcess_BeforeRun()
        DoSyncData()
        DoProcess_AfterRun()
    End Sub

    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now
        SyncStatus = SyncStatusEnum.Success

        SetProgressText("Process start...")
    End Sub

    ''' <summary>
    ''' Empty here, so running the base class alone records a Success row with an empty log. Work
    ''' placed in an override can report problems through SyncStatus and SyncErrorLog, and the after
    ''' step records them.
    ''' </summary>
    Protected Overridable Sub DoSyncData()

    End Sub

    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now

        ' The summary row is written before the completed text is shown, so the label changes only
        ' after the database call has returned.
        DoUpdateProcessLog()
        SetProgressText("Process completed.")
    End Sub

    ''' <summary>
    ''' Lets the caller run without a label. When one is attached, Application.DoEvents lets the
    ''' form repaint it while the run keeps the UI thread busy.
    ''' </summary>
    Protected Sub SetProgressText(paramText As String)
        If lblProgress Is Nothing Then Exit Sub
        lblProgress.Text = paramText
        Application.DoEvents()
    End Sub

    Protected Sub DoUpdateProcessLog()
        ' Opens a new connection for each call; the Finally block closes it whether the procedure
        ' succeeds or throws.
        Dim SQLConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            SQLConn.Open()
            Dim cmd As New SqlCommand("pfSetAcCARSAPProjectTaskAsProcessLog", SQLConn)
            cmd.CommandType = CommandType.StoredProcedure
            ' Allows the procedure up to 600 seconds before SqlClient gives up on it.
            cmd.CommandTimeout = 600

            With cmd.Parameters
                .AddWithValue("AcCARSAPProjectMID", AcCARSAPProjectMID)
                .AddWithValue("AcCARSAPTaskMID", AcCARSAPTaskMID.ToString)
                .AddWithValue("LastSyncDate", SyncStartDate)
                .AddWithValue("SyncStartTime", SyncStartDate)
                .AddWithValue("SyncEndTime", SyncEndDate)
                .AddWithValue("SyncStatus", SyncStatus.ToString)
                .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString)
                .AddWithValue("SyncBy", SyncBy)
                ' If RunProcess was never called, SyncErrorLog is Nothing and ToString throws
                ' here. The catch then only sets Failed, because there is no builder to append to.
                .AddWithValue("SyncLog", SyncErrorLog.ToString)
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            ' The log write has failed, so the database row does not get this status; the error
            ' goes to SyncErrorLog for the caller.
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            SQLConn.Close()
        End Try
    End Sub

    Public Function GetLastSyncDateByType() As Date
        ' Stays 3000-01-01 when no row comes back or any error is raised, including a NULL
        ' LastSyncDate that Convert rejects, so a "changed since" filter built on it matches
        ' nothing; an error also marks the run Failed and goes to SyncErrorLog.
        Dim LastSyncDate As New Date(3000, 1, 1)
        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            sqlConn.Open()
            ' Keyed by the same project value and task name that DoUpdateProcessLog sends.
            Using sqlDA As New SqlDataAdapter("pfGetAcCARSAPProjectTaskAsLastSyncDateByID", sqlConn)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                With sqlDA.SelectCommand.Parameters
                    .AddWithValue("@AcCARSAPProjectMID", AcCARSAPProjectMID)
                    .AddWithValue("@AcCARSAPTaskMID", AcCARSAPTaskMID.ToString)
                End With

                Dim sqlDT As New DataTable()
                sqlDA.Fill(sqlDT)

                ' Only the first row is read; any further rows are ignored.
                If sqlDT.Rows.Count > 0 Then LastSyncDate = Convert.ToDateTime(sqlDT.Rows(0)("LastSyncDate"))
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlConn.Close()
        End Try

        Return LastSyncDate
    End Function

    ''' <summary>
    ''' Returns False for an empty path without touching the disk. In VB a Nothing string also
    ''' compares equal to String.Empty, so Nothing takes the same branch.
    ''' </summary>
    Public Function CheckDirectoryExist(paramFilePath As String) As Boolean
        Dim result As Boolean = False
        If paramFilePath = String.Empty Then
        Else
            result = New DirectoryInfo(paramFilePath).Exists
        End If

        Return result
    End Function

    ''' <summary>
    ''' The target is ImportPath plus the folder name plus the file name. For example, ImportPath
    ''' "D:\In\" with status Err sends "D:\In\a.csv" to "D:\In\Error\a.csv". Only the file name of
    ''' the old path is kept, not its folders.
    ''' </summary>
    Public Sub MoveFile(paramOldFilePath As String, paramStatus As TaskStatus)
        Dim Dir As String

        If paramStatus = TaskStatus.Err Then
            Dir = String.Format("{0}{1}\", ImportPath, "Error")
        Else
            Dir = String.Format("{0}{1}\", ImportPath, "Processed")
        End If

        Dim directoryExist As Boolean = CheckDirectoryExist(Dir)
        If directoryExist = True Then
        Else
            ' The folder is checked again after being created. If it still is not there, the file
            ' stays where it is and nothing is recorded in the error log.
            My.Computer.FileSystem.CreateDirectory(Dir)
            directoryExist = CheckDirectoryExist(Dir)
        End If

        If directoryExist = True Then
            Dim tmpstrName = Path.GetFileName(paramOldFilePath)
            Dir = String.Format("{0}{1}", Dir, tmpstrName)
            ' Overwrite is True, so a file with the same name already in the target folder is
            ' replaced.
            My.Computer.FileSystem.MoveFile(paramOldFilePath, Dir, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes one log row per processed batch or file. The optional counts default to 0 and the
    ''' texts to empty. Any database error sets the run's status to Failed and appends to
    ''' SyncErrorLog instead of throwing.
    ''' </summary>
    Public Sub AddToTaskLog(paramProcessBatchID As String, paramProcessBatchSeq As Integer, paramFileName As String, Optional paramRecordPresented As Integer = 0, Optional paramRecordProcessed As Integer = 0, Optional paramRecordRejected As Integer = 0,
            Optional paramRecordLog As String = "", Optional paramProcessedFileContent As String = "")

        Dim SQLConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            SQLConn.Open()
            Dim cmd As New SqlCommand("pfAcCARSAPProjectTaskLogMAddNewUpdateExists", SQLConn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600

            With cmd.Parameters
                .AddWithValue("AcCARSAPProjectMID", AcCARSAPProjectMID)
                .AddWithValue("AcCARSAPTaskMID", AcCARSAPTaskMID.ToString)
                .AddWithValue("AcCompanyID", AcCompanyID)
                .AddWithValue("ProcessBatchID", paramProcessBatchID)
                .AddWithValue("ProcessBatchSeq", paramProcessBatchSeq)
                .AddWithValue("ProcessDate", SyncStartDate)
                .AddWithValue("ProcessStartTime", SyncStartDate)
                ' The end time is taken at this call, while the date and start time are the run's
                ' start. For the third file in a run, the row's span therefore also covers the
                ' time spent on the first two files.
                .AddWithValue("ProcessEndTime", Now)
                .AddWithValue("ProcessedFileName", paramFileName)
                .AddWithValue("RecordPresented", paramRecordPresented)
                .AddWithValue("RecordProcessed", paramRecordProcessed)
                .AddWithValue("RecordRejected", paramRecordRejected)
                .AddWithValue("RecordLog", paramRecordLog)
                .AddWithValue("ProcessedFileContent", paramProcessedFileContent)
                ' Every row carries the fixed user text PROCESS MANAGER, whatever SyncBy holds.
                .AddWithValue("AcUserID", "PROCESS MANAGER")
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            SQLConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Only the record part is trimmed. For example, ("Bad qty", "  row 5 ") gives "ERROR: Bad qty
    ''' | row 5". paramRecordLog must not be Nothing, because Trim is called on it and there is no
    ''' catch.
    ''' </summary>
    Public Function ErrorLog(paramErrorLog As String, paramRecordLog As String) As String
        Dim result As String = String.Empty
        result = String.Format("ERROR: {0} | {1}", paramErrorLog, paramRecordLog.Trim)

        Return result
    End Function

    ''' <summary>
    ''' Without an attached memo the call does nothing. AppendText adds to the end rather than
    ''' reassigning the whole Text, and the newline keeps each entry on its own line.
    ''' </summary>
    Protected Sub DoAddLog(paramLog As String)
        If mmProcessLog Is Nothing Then Exit Sub

        mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
    End Sub

    ''' <summary>
    ''' Any error is dropped without changing SyncStatus, and the method then returns Nothing. An
    ''' empty table instead means the query ran but no active location matched. Callers must handle
    ''' both cases.
    ''' </summary>
    Public Function GetLocationList() As DataTable
        Dim result As DataTable = Nothing
        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            sqlConn.Open()
            Using sqlDA As New SqlDataAdapter("SELECT AcLocationID FROM AcLocation WHERE IsActive = 'Y' AND AcCompanyID = @AcCompanyID ORDER BY AcLocationID", sqlConn)
                sqlDA.SelectCommand.CommandType = CommandType.Text
                sqlDA.SelectCommand.Parameters.AddWithValue("@AcCompanyID", AcCompanyID)

                Dim sqlDT As New DataTable()
                sqlDA.Fill(sqlDT)
                result = sqlDT
            End Using
        Catch ex As Exception
        Finally
            sqlConn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Same query and error handling as GetLocationList, narrowed to IsEcommStore = 'Y'.
    ''' </summary>
    Public Function GetLocationECOMMStoreList() As DataTable
        Dim result As DataTable = Nothing
        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            sqlConn.Open()
            Using sqlDA As New SqlDataAdapter("SELECT AcLocationID FROM AcLocation WHERE IsActive = 'Y' AND IsEcommStore = 'Y' AND AcCompanyID = @AcCompanyID ORDER BY AcLocationID", sqlConn)
                sqlDA.SelectCommand.CommandType = CommandType.Text
                sqlDA.SelectCommand.Parameters.AddWithValue("@AcCompanyID", AcCompanyID)

                Dim sqlDT As New DataTable()
                sqlDA.Fill(sqlDT)
                result = sqlDT
            End Using
        Catch ex As Exception
        Finally
            sqlConn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Narrowed to IsEcommStore = 'N'. A location whose flag is neither 'Y' nor 'N' appears only in
    ''' GetLocationList, not in either split list.
    ''' </summary>
    Public Function GetLocationNonECOMMStoreList() As DataTable
        Dim result As DataTable = Nothing
        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            sqlConn.Open()
            Using sqlDA As New SqlDataAdapter("SELECT AcLocationID FROM AcLocation WHERE IsActive = 'Y' AND IsEcommStore = 'N' AND AcCompanyID = @AcCompanyID ORDER BY AcLocationID", sqlConn)
                sqlDA.SelectCommand.CommandType = CommandType.Text
                sqlDA.SelectCommand.Parameters.AddWithValue("@AcCompanyID", AcCompanyID)

                Dim sqlDT As New DataTable()
                sqlDA.Fill(sqlDT)
                result = sqlDT
            End Using
        Catch ex As Exception
        Finally
            sqlConn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns Base64 text, the form that DecryptData and ServicePassword_Decrypted expect. Both
    ''' methods build the key from the same literal, so a change in one must be made in the other,
    ''' and values encrypted under the old key can then no longer be decrypted to their original
    ''' text.
    ''' </summary>
    Public Function EncryptData(ByVal sData As String) As String
        Dim sEncryptData As String
        Dim sym As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim k As New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER") 'Encryption key
        Dim d As New Encryption.Data(sData)

        sEncryptData = sym.Encrypt(d, k).ToBase64()
        Return sEncryptData
    End Function

    ''' <summary>
    ''' Reverses EncryptData: it loads the Base64 text, decrypts it with the same Rijndael provider
    ''' and key, and returns the result as a string.
    ''' </summary>
    Public Function DecryptData(ByVal sEncryptData As String) As String
        Dim sData As String
        Dim sym As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim k As New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")
        Dim d As New Encryption.Data

        d.Base64 = sEncryptData
        sData = sym.Decrypt(d, k).ToString
        Return sData
    End Function

End Class
