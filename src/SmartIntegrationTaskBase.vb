' Provides the base for integration tasks that run one sync job, record its outcome in SQL Server
' and share helpers for files, logging and queries. RunProcess calls the before-run, sync and
' after-run hooks in that order, and a subclass supplies the work by overriding DoSyncData. The
' hooks share state through SyncStatus, SyncErrorLog and the start and end dates, which
' DoUpdateProcessLog and AddToTaskLog write to the database. Every database helper opens its own
' connection from myDBConnection. The UI controls are optional, so progress and log calls do
' nothing when they are not set.
Imports System.Xml.Serialization
Imports System.IO
Imports System.IO.Path
Imports Atp.Ftp
Imports SmartAccLibrary

Public Class SmartIntegrationTaskBase

    ''' <summary>
    ''' Timeout in seconds (3600, one hour) used by the DoGet query helpers; the two log writers set
    ''' 600 seconds directly, and the other readers keep the SqlClient default.
    ''' </summary>
    Private Const COMMAND_TIME_OUT As Integer = 3600

    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum

    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum

    ''' <summary>
    ''' The first member is 1 and the rest count up by one, so the trailing comments give each
    ''' value, ending at 75. The log methods send ToString, which is the member name and not the
    ''' number, so renaming a member changes the key stored in the database.
    ''' </summary>
    Public Enum IntegrationTaskEnum
        LANRONEX_IMPORT_STOCK = 1                 '1
        LANRONEX_IMPORT_STOCK_FULL = 2            '2
        LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE   '3
        LANRONEX_EXPORT_POS_SALES                 '4
        LANRONEX_EXPORT_POS_SALES_CONFIRM         '5

        CA_IMPORT_CUS_INVOICE                   '6
        CA_IMPORT_CUS_REFUND_NOTE               '7

        DALLETOR_IMPORT_LOCATION                     '8
        DALLETOR_IMPORT_CUSTOMER                     '9
        DALLETOR_IMPORT_SUPPLIER                     '10
        DALLETOR_IMPORT_STOCK_HIERARCHY              '11
        DALLETOR_IMPORT_STOCK                        '12
        DALLETOR_IMPORT_CASH_SALES_IVENDPOS          '13
        DALLETOR_IMPORT_CASH_SALES_SHOPIFY           '14

        VALTERIA_IMPORT_CUS_INVOICE         '15
        VALTERIA_IMPORT_CUS_CREDIT_NOTE         '16
        VALTERIA_IMPORT_CUS_DEBIT_NOTE          '17

        DORVITIA_IMPORT_STOCK                   '18
        DORVITIA_IMPORT_CUS_INVOICE             '19
        DORVITIA_IMPORT_CUS_CREDIT_NOTE         '20
        DORVITIA_IMPORT_CUS_DEBIT_NOTE          '21

        MELDARIA_IMPORT_CUS_INVOICE             '22
        MELDARIA_IMPORT_CUS_CREDIT_NOTE         '23
        MELDARIA_IMPORT_CUS_DEBIT_NOTE          '24
        MELDARIA_IMPORT_SUP_INVOICE             '25
        MELDARIA_IMPORT_SUP_CREDIT_NOTE         '26
        MELDARIA_IMPORT_SUP_DEBIT_NOTE          '27

        BRAVATEC_IMPORT_CUS_INVOICE             '28
        BRAVATEC_IMPORT_CUS_CREDIT_NOTE         '29
        BRAVATEC_IMPORT_CUS_DEBIT_NOTE          '30
        BRAVATEC_IMPORT_SUP_INVOICE             '31
        BRAVATEC_IMPORT_SUP_CREDIT_NOTE         '32
        BRAVATEC_IMPORT_SUP_DEBIT_NOTE          '33

        FENNEVEX_IMPORT_CUS_INVOICE             '34
        FENNEVEX_IMPORT_CUS_CREDIT_NOTE         '35
        FENNEVEX_IMPORT_CUS_DEBIT_NOTE          '36

        SYLANOR_IMPORT_CUSTOMER                 '37
        SYLANOR_IMPORT_SUPPLIER                 '38
        SYLANOR_IMPORT_CUS_INVOICE              '39
        SYLANOR_IMPORT_CUS_CREDIT_NOTE          '40
        SYLANOR_IMPORT_CUS_DEBIT_NOTE           '41
        SYLANOR_IMPORT_SUP_INVOICE              '42
        SYLANOR_IMPORT_SUP_CREDIT_NOTE          '43
        SYLANOR_IMPORT_SUP_DEBIT_NOTE           '44

        BRAVETOR_IMPORT_CUSTOMER                '45
        BRAVETOR_IMPORT_SUPPLIER                '46
        BRAVETOR_IMPORT_CUS_INVOICE             '47
        BRAVETOR_IMPORT_CUS_CREDIT_NOTE         '48
        BRAVETOR_IMPORT_CUS_DEBIT_NOTE          '49
        BRAVETOR_IMPORT_SUP_INVOICE             '50
        BRAVETOR_IMPORT_SUP_CREDIT_NOTE         '51
        BRAVETOR_IMPORT_SUP_DEBIT_NOTE          '52

        RENDATIX_IMPORT_CUSTOMER                '53
        RENDATIX_IMPORT_SUPPLIER                '54
        RENDATIX_IMPORT_CUS_INVOICE             '55
        RENDATIX_IMPORT_CUS_CASH_SALES          '56
        RENDATIX_IMPORT_CUS_CREDIT_NOTE         '57
        RENDATIX_IMPORT_CUS_DEBIT_NOTE          '58
        RENDATIX_IMPORT_SUP_INVOICE             '59
        RENDATIX_IMPORT_SUP_CREDIT_NOTE         '60
        RENDATIX_IMPORT_SUP_DEBIT_NOTE          '61

        MELMERIO_IMPORT_CUSTOMER                '62
        MELMERIO_IMPORT_SUPPLIER                '63
        MELMERIO_IMPORT_CUS_INVOICE             '64
        MELMERIO_IMPORT_CUS_CASH_SALES          '65
        MELMERIO_IMPORT_CUS_CREDIT_NOTE         '66
        MELMERIO_IMPORT_CUS_DEBIT_NOTE          '67
        MELMERIO_IMPORT_SUP_INVOICE             '68
        MELMERIO_IMPORT_SUP_CREDIT_NOTE         '69
        MELMERIO_IMPORT_SUP_DEBIT_NOTE          '70

        EVVALOR_IMPORT_CUS_DEBIT_NOTE           '71

        BRIDADOR_IMPORT_CUS_CASH_SALES          '72

        WELVIZO_IMPORT_CUS_INVOICE              '73
        WELVIZO_IMPORT_CUS_CASH_SALES           '74
        WELVIZO_IMPORT_CUS_CREDIT_NOTE          '75
    End Enum

    ''' <summary>
    ''' Picks the target subfolder in MoveFile: Processed goes to "Processed" and Err goes to
    ''' "Error".
    ''' </summary>
    Public Enum TaskStatus
        Processed
        Err
    End Enum

    ''' <summary>
    ''' Must be set before any database helper is called, since each one reads DBConnectionString
    ''' from it.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection
    Public Property AcIntegrationProjectMID As String
    Public Property AcCompanyID As String
    Public Property AcIntegrationTaskMID As IntegrationTaskEnum
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    ''' <summary>
    ''' RunProcess creates a new builder for each run, and its whole text is written as SyncLog by
    ''' DoUpdateProcessLog.
    ''' </summary>
    Public Property SyncErrorLog As Text.StringBuilder
    Public Property SyncBy As String
    ''' <summary>
    ''' Set in DoProcess_BeforeRun and reused as the start and date of every task log row written
    ''' during the same run.
    ''' </summary>
    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date


    ''' <summary>
    ''' These can stay Nothing; SetProgressText and DoAddLog then skip all UI work, so a task can
    ''' run without a form.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

    Public Property ImportPath As String
    Public Property ServiceUrl As String
    Public Property ServiceUsername As String
    Public Property ServicePassword As String

    ''' <summary>
    ''' Decrypts on every read, so ServicePassword has to hold the Base64 text that EncryptData
    ''' produces.
    ''' </summary>
    Public ReadOnly Property ServicePassword_Decrypted As String
        Get
            Return DecryptData(ServicePassword)
        End Get
    End Property

    Public Property TaskMethod As String
    Public Property TaskType As String
    Public Property FileFormatFileName As String
    Public Property FileFormatType As String
    Public Property CSVDelimiter As String
    ''' <summary>
    ''' Starts with this default text, and each task instance can overwrite it.
    ''' </summary>
    Public Property Err_Msg_Import As String = "No records found to be imported"

    ''' <summary>
    ''' The log builder is created before the hooks so that they can append to it. Before-run comes
    ''' first because it sets the start date and the Success default, which the sync step may
    ''' change, and after-run then stores the final values. An exception from DoSyncData escapes
    ''' this method, so after-run does not run and no process log row is written.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New Text.StringBuilder
        SyncTriggerMethod = paramSyncTriggerMethod

        DoProcess_BeforeRun()
        DoSyncData()
        DoProcess_AfterRun()
    End Sub

    ''' <summary>
    ''' Status starts as Success, so a run counts as successful unless the sync step marks it
    ''' Failed.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now
        SyncStatus = SyncStatusEnum.Success

        SetProgressText("Process start...")
    End Sub

    ''' <summary>
    ''' Empty in the base class; subclasses override it with the actual import or export.
    ''' </summary>
    Protected Overridable Sub DoSyncData()

    End Sub

    ''' <summary>
    ''' The end time is stamped before the log write so that SyncEndTime covers the whole sync step.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now

        DoUpdateProcessLog()

        SetProgressText("Process completed.")
    End Sub

    ''' <summary>
    ''' DoEvents processes pending window messages so the label repaints while a long sync is still
    ''' running on the same thread.
    ''' </summary>
    Protected Sub SetProgressText(paramText As String)
        If lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Writes one process log row through a stored procedure. LastSyncDate gets the start time
    ''' rather than the end time, so GetLastSyncDateByType later returns the moment this run began.
    ''' Any exception is swallowed, and the failure shows only in the in-memory SyncStatus.
    ''' </summary>
    Protected Sub DoUpdateProcessLog()
        Dim sqlConn As New Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            sqlConn.Open()

            Dim sqlCmd As New Data.SqlClient.SqlCommand("pfSetAcIntegrationProjectTaskAsProcessLog", sqlConn)
            With sqlCmd
                .CommandType = CommandType.StoredProcedure
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcIntegrationProjectMID", AcIntegrationProjectMID)
                    .AddWithValue("AcIntegrationTaskMID", AcIntegrationTaskMID.ToString)
                    .AddWithValue("LastSyncDate", SyncStartDate)
                    .AddWithValue("SyncStartTime", SyncStartDate)
                    .AddWithValue("SyncEndTime", SyncEndDate)
                    .AddWithValue("SyncStatus", SyncStatus.ToString)
                    .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString)
                    .AddWithValue("SyncBy", SyncBy)
                    .AddWithValue("SyncLog", SyncErrorLog.ToString)
                End With
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            ' This runs after the log write was attempted, so the Failed status stays in memory
            ' and is not stored in the row.
            SyncStatus = SyncStatusEnum.Failed

        Finally
            ' Closing in Finally frees the connection on success and on failure alike, because
            ' each call opens a new one.
            sqlConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns LastSyncDate from the first row for this project and task. If no row comes back, or
    ''' on any error (including a DBNull value, which Convert.ToDateTime rejects), it returns the
    ''' far-future value 1 Jan 3000, which marks that no date could be read.
    ''' </summary>
    Function GetLastSyncDateByType() As Date
        Dim rtn_LastSyncDate As Date = New Date(3000, 1, 1)

        Dim sqlConn As New Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            sqlConn.Open()

            ' These parameter names carry "@" while the other methods leave it out; SqlClient
            ' accepts both forms.
            Using sqlAdapter As New Data.SqlClient.SqlDataAdapter("pfGetAcIntegrationProjectTaskAsLastSyncDateByID", sqlConn)
                With sqlAdapter.SelectCommand
                    .CommandType = Data.CommandType.StoredProcedure

                    With .Parameters
                        .AddWithValue("@AcIntegrationProjectMID", AcIntegrationProjectMID)
                        .AddWithValue("@AcIntegrationTaskMID", AcIntegrationTaskMID.ToString)
                    End With
                End With

                Dim tmpDataTable As New Data.DataTable
                sqlAdapter.Fill(tmpDataTable)

                If tmpDataTable.Rows.Count > 0 Then
                    rtn_LastSyncDate = Convert.ToDateTime(tmpDataTable.Rows(0).Item("LastSyncDate"))
                End If
            End Using

        Catch ex As Exception
        Finally
            sqlConn.Close()
        End Try

        Return rtn_LastSyncDate
    End Function

    ''' <summary>
    ''' An empty or Nothing path returns False without touching the disk, because VB compares
    ''' Nothing equal to String.Empty.
    ''' </summary>
    Public Function CheckDirectoryExist(paramFilePath As String) As Boolean
        Dim rtn_Exists As Boolean = False

        If paramFilePath <> String.Empty Then
            Dim tmpDir = New DirectoryInfo(paramFilePath)
            rtn_Exists = tmpDir.Exists
        End If

        Return rtn_Exists
    End Function

    ''' <summary>
    ''' The target is ImportPath plus the subfolder and a backslash, so ImportPath has to end with a
    ''' separator. For example, "C:\In\" with Err and "a.csv" gives "C:\In\Error\a.csv". Passing
    ''' True overwrites a file of the same name that is already there.
    ''' </summary>
    Public Sub MoveFile(paramOldFilePath As String, paramStatus As TaskStatus)
        Dim tmpPath As String = "Processed"
        If paramStatus = TaskStatus.Err Then tmpPath = "Error"

        Dim tmpNewPath As String = String.Format("{0}{1}\", ImportPath, tmpPath)
        Dim tmpDir = New DirectoryInfo(tmpNewPath)
        If Not tmpDir.Exists Then
            My.Computer.FileSystem.CreateDirectory(tmpNewPath)
            ' DirectoryInfo keeps the Exists value it saw earlier, so without a new instance the
            ' check below would still read False and the move would be skipped.
            tmpDir = New DirectoryInfo(tmpNewPath) 'Re-declare to update object properties
        End If

        If tmpDir.Exists Then
            Dim tmpFileName As String = GetFileName(paramOldFilePath)
            tmpNewPath = String.Format("{0}{1}", tmpNewPath, tmpFileName)

            My.Computer.FileSystem.MoveFile(paramOldFilePath, tmpNewPath, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes one task log row per batch and sequence. ProcessStartTime is the start of the run,
    ''' not of this batch, and ProcessEndTime is the time of this call. The user is always the fixed
    ''' text "PROCESS MANAGER", and any error is swallowed without telling the caller.
    ''' </summary>
    Public Sub AddToTaskLog(paramProcessBatchID As String, paramProcessBatchSeq As Integer, paramFileName As String, paramRecordPresented As Integer, paramRecordProcessed As Integer, paramRecordRejected As Integer, Optional paramRecordLog As String = "", Optional paramProcessedFileContent As String = "")
        Dim sqlConn As New Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            sqlConn.Open()

            Dim sqlCmd As New Data.SqlClient.SqlCommand("pfAcIntegrationProjectTaskLogMAddNewUpdateExists", sqlConn)
            With sqlCmd
                .CommandType = CommandType.StoredProcedure
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcIntegrationProjectMID", AcIntegrationProjectMID)
                    .AddWithValue("AcIntegrationTaskMID", AcIntegrationTaskMID.ToString)
                    .AddWithValue("AcCompanyID", AcCompanyID)
                    .AddWithValue("ProcessBatchID", paramProcessBatchID)
                    .AddWithValue("ProcessBatchSeq", paramProcessBatchSeq)
                    .AddWithValue("ProcessDate", SyncStartDate)
                    .AddWithValue("ProcessStartTime", SyncStartDate)
                    .AddWithValue("ProcessEndTime", Date.Now)
                    .AddWithValue("ProcessedFileName", paramFileName)
                    .AddWithValue("RecordPresented", paramRecordPresented)
                    .AddWithValue("RecordProcessed", paramRecordProcessed)
                    .AddWithValue("RecordRejected", paramRecordRejected)
                    .AddWithValue("RecordLog", paramRecordLog)
                    .AddWithValue("ProcessedFileContent", paramProcessedFileContent)
                    .AddWithValue("AcUserID", "PROCESS MANAGER")
                End With
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
        Finally
            sqlConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Example: ("Bad qty", "  row 5 ") gives "ERROR: Bad qty | row 5". Only the record part is
    ''' trimmed, and a Nothing record log throws on Trim.
    ''' </summary>
    Public Function ErrorLog(paramErrorLog As String, paramRecordLog As String) As String
        Dim tmpErrorLog As String = String.Empty
        tmpErrorLog = String.Format("ERROR: {0} | {1}", paramErrorLog, paramRecordLog.Trim)
        Return tmpErrorLog
    End Function

    ''' <summary>
    ''' Each entry goes through MaskBox with a trailing CRLF so that every entry sits on its own
    ''' line.
    ''' </summary>
    Protected Sub DoAddLog(paramLog As String)
        If Me.mmProcessLog IsNot Nothing Then
            Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
        End If
    End Sub

    ''' <summary>
    ''' Returns the active location IDs for AcCompanyID in ID order. On any error it returns
    ''' Nothing, which is different from an empty table when no location matches.
    ''' </summary>
    Function GetLocationList() As Data.DataTable
        Dim rtn_LocationList As Data.DataTable = Nothing

        Dim sqlConn As New Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            sqlConn.Open()

            Using sqlAdapter As New Data.SqlClient.SqlDataAdapter("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID AND IsActive = 'Y' ORDER BY AcLocationID", sqlConn)
                With sqlAdapter.SelectCommand
                    .CommandType = Data.CommandType.Text
                    .Parameters.AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim tmpDataTable As New Data.DataTable
                sqlAdapter.Fill(tmpDataTable)

                rtn_LocationList = tmpDataTable
            End Using

        Catch ex As Exception
        Finally
            sqlConn.Close()
        End Try


        Return rtn_LocationList
    End Function

    ''' <summary>
    ''' All the DoGet methods follow this pattern: they return True with paramResult filled, or
    ''' False with paramErrorLog set to the exception message. On failure, paramResult keeps
    ''' whatever the caller passed in.
    ''' </summary>
    Public Function DoGetActiveIntegrateProject(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim rtn_Status As Boolean = False

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Try
                sqlConn.Open()

                Dim strSelectCmd As String = "SELECT AcIntegrationProjectMID FROM AcIntegrationProjectM WHERE IsActive = 'Y' ORDER BY AcIntegrationProjectMID"
                Using sqlCmd As New SqlClient.SqlCommand(strSelectCmd, sqlConn)
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .CommandTimeout = COMMAND_TIME_OUT
                    End With

                    Using sqlAdapter As New SqlClient.SqlDataAdapter(sqlCmd)
                        Using tmpDataTable As New DataTable
                            sqlAdapter.Fill(tmpDataTable)
                            paramResult = tmpDataTable
                        End Using
                    End Using
                End Using
                rtn_Status = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                rtn_Status = False

            Finally
                sqlConn.Close()
            End Try
        End Using

        Return rtn_Status
    End Function

    ''' <summary>
    ''' Gets the sales header rows ready for upload for one project; the next two methods take a
    ''' document number and get that document's detail and payment rows.
    ''' </summary>
    Public Function DoGetPendingUploadPOSCashSalesHeader(paramAcIntegrationProjectMID As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim rtn_Status As Boolean = False

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Try
                sqlConn.Open()

                ' The procedure is run as EXEC text with CommandType.Text, and the value is bound
                ' by parameter name instead of being pasted into the text.
                Dim strSelectCmd As String = "EXEC pfGetLANRONEXPosCashSalesReadyUpload @AcIntegrationProjectMID"
                Using sqlCmd As New SqlClient.SqlCommand(strSelectCmd, sqlConn)
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .Parameters.AddWithValue("AcIntegrationProjectMID", paramAcIntegrationProjectMID)
                        .CommandTimeout = COMMAND_TIME_OUT
                    End With

                    Using sqlAdapter As New SqlClient.SqlDataAdapter(sqlCmd)
                        Using tmpDataTable As New DataTable
                            sqlAdapter.Fill(tmpDataTable)
                            paramResult = tmpDataTable
                        End Using
                    End Using
                End Using
                rtn_Status = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                rtn_Status = False

            Finally
                sqlConn.Close()
            End Try
        End Using

        Return rtn_Status
    End Function


    Public Function DoGetPendingUploadPOSCashSales_Detail(paramDocumentNo As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim rtn_Status As Boolean = False

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Try
                sqlConn.Open()

                Dim sbSql As New System.Text.StringBuilder
                ' AppendLine adds a newline at the end of the text, which SQL Server ignores.
                sbSql.AppendLine("EXEC pfGetLANRONEXPosCashSalesReadyUpload_Detail @DocumentNo")

                Using sqlCmd As New SqlClient.SqlCommand(sbSql.ToString, sqlConn)
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                        .CommandTimeout = COMMAND_TIME_OUT
                    End With

                    Using sqlAdapter As New SqlClient.SqlDataAdapter(sqlCmd)
                        Using tmpDataTable As New DataTable
                            sqlAdapter.Fill(tmpDataTable)
                            paramResult = tmpDataTable
                        End Using
                    End Using
                End Using
                rtn_Status = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                rtn_Status = False

            Finally
                sqlConn.Close()
            End Try
        End Using

        Return rtn_Status
    End Function

    ''' <summary>
    ''' Same shape as the detail query, but the procedure returns the non-cash payment rows for the
    ''' document.
    ''' </summary>
    Public Function DoGetPendingUploadPOSCashSales_Payment(paramDocumentNo As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim rtn_Status As Boolean = False

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Try
                sqlConn.Open()

                Dim sbSql As New System.Text.StringBuilder
                sbSql.AppendLine("EXEC pfGetLANRONEXPosCashSalesReadyUpload_PaymentNonCash @DocumentNo")

                Using sqlCmd As New SqlClient.SqlCommand(sbSql.ToString, sqlConn)
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                        .CommandTimeout = COMMAND_TIME_OUT
                    End With

                    Using sqlAdapter As New SqlClient.SqlDataAdapter(sqlCmd)
                        Using tmpDataTable As New DataTable
                            sqlAdapter.Fill(tmpDataTable)
                            paramResult = tmpDataTable
                        End Using
                    End Using
                End Using
                rtn_Status = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                rtn_Status = False

            Finally
                sqlConn.Close()
            End Try
        End Using

        Return rtn_Status
    End Function



    ''' <summary>
    ''' Same pattern as the upload header query, but it reads the headers that are ready for the
    ''' confirm step.
    ''' </summary>
    Public Function DoGetPendingConfirmUploadPOSCashSalesHeader(paramAcIntegrationProjectMID As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim rtn_Status As Boolean = False

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Try
                sqlConn.Open()

                Dim strSelectCmd As String = "EXEC pfGetLANRONEXPosCashSalesReadyForConfirm @AcIntegrationProjectMID"
                Using sqlCmd As New SqlClient.SqlCommand(strSelectCmd, sqlConn)
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .Parameters.AddWithValue("AcIntegrationProjectMID", paramAcIntegrationProjectMID)
                        .CommandTimeout = COMMAND_TIME_OUT
                    End With

                    Using sqlAdapter As New SqlClient.SqlDataAdapter(sqlCmd)
                        Using tmpDataTable As New DataTable
                            sqlAdapter.Fill(tmpDataTable)
                            paramResult = tmpDataTable
                        End Using
                    End Using
                End Using
                rtn_Status = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                rtn_Status = False

            Finally
                sqlConn.Close()
            End Try
        End Using

        Return rtn_Status
    End Function


    ''' <summary>
    ''' Encrypts with a Rijndael symmetric provider keyed from a fixed string and returns Base64.
    ''' DecryptData builds the same key, so the two literals must stay identical or old ciphertext
    ''' can no longer be read.
    ''' </summary>
    Public Function EncryptData(ByVal sData As String) As String
        Dim strEncryptData As String
        Dim SymmObj As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim DataObj As New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")
        strEncryptData = SymmObj.Encrypt(New Encryption.Data(sData), DataObj).ToBase64()

        Return strEncryptData
    End Function

    ''' <summary>
    ''' Expects Base64 text produced by EncryptData; the input is loaded as Base64 and decrypted
    ''' with the same key string.
    ''' </summary>
    Public Function DecryptData(ByVal sEncryptData As String) As String
        Dim strDecryptData As String
        Dim SymmObj As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim DataObj As New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")
        Dim EncryptData As New Encryption.Data()
        EncryptData.Base64 = sEncryptData
        strDecryptData = SymmObj.Decrypt(EncryptData, DataObj).ToString()

        Return strDecryptData
    End Function
End Class
