' Builds a daily sales CSV for each active franchisee flagged for the automated interface, and
' sends it to that franchisee's server over SFTP or FTP. RunProcess fixes the order of the steps.
' DoProcess_BeforeRun stamps the start time and resets the status, DoSyncData does the work on one
' shared SqlConnection, and DoProcess_AfterRun stamps the end time. For each franchisee row,
' DoSyncData fetches the previous day's data through a stored procedure, writes the file locally,
' uploads it, moves it to a Sent subfolder and records SUCCESS or FAILED through a second
' procedure. Progress messages go to an optional label through SetProgressText.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraEditors.Controls
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports DevExpress.XtraSpreadsheet.Commands
Imports Newtonsoft.Json
Imports Atp.FileSystem
Imports System.Net.Http.Headers
Imports DevExpress.XtraSpreadsheet.Model
Imports System.Runtime.CompilerServices
Imports DevExpress.Data.Helpers
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.WaitForm
Imports System.Data.Common



Public Class Process_Norneno_Sales_Data_Interface

    ''' <summary>
    ''' Only decides the ProcessMethod text sent with each submission status record: AUTO for Auto,
    ''' MANUAL for any other value.
    ''' </summary>
    Public Enum SyncTriggerMethodEnum As Integer 'Preserve Int-Based ID
        Auto = 0
        Manual = 1
    End Enum

    ''' <summary>
    ''' Set to Success in DoProcess_BeforeRun and changed to Failed only by the outer catch of
    ''' DoSyncData; an upload error caught for one franchisee is recorded in the database but leaves
    ''' this at Success.
    ''' </summary>
    Public Enum SyncStatusEnum As Integer 'Preserve Int-Based ID
        Success = 0
        Failed = 1
    End Enum

    Dim _myDBConnection As AcDBConnection
    ''' <summary>
    ''' Supplies DBConnectionString to DoSyncData; RunProcess overwrites it on every call, so a
    ''' value set beforehand is replaced.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection
        Get
            Return _myDBConnection
        End Get
        Set(value As AcDBConnection)
            _myDBConnection = value
        End Set
    End Property

    Dim _SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncTriggerMethod() As SyncTriggerMethodEnum
        Get
            Return _SyncTriggerMethod
        End Get
        Set(value As SyncTriggerMethodEnum)
            _SyncTriggerMethod = value
        End Set
    End Property
    Dim _SyncStatus As SyncStatusEnum
    Public Property SyncStatus() As SyncStatusEnum
        Get
            Return _SyncStatus
        End Get
        Set(value As SyncStatusEnum)
            _SyncStatus = value
        End Set
    End Property
    ''' <summary>
    ''' RunProcess replaces this with a new, empty builder on each call, so after a run it holds
    ''' only the message of the exception that ended that run's DoSyncData, if any.
    ''' </summary>
    Dim _SyncErrorLog As StringBuilder
    Property SyncErrorLog() As StringBuilder
        Get
            Return _SyncErrorLog
        End Get
        Set(value As StringBuilder)
            _SyncErrorLog = value
        End Set
    End Property
    ''' <summary>
    ''' Written by DoProcess_BeforeRun and DoProcess_AfterRun from the local clock, so together with
    ''' SyncEndDate it brackets one RunProcess call.
    ''' </summary>
    Dim _SyncStartDate As Date
    Protected Property SyncStartDate() As Date
        Get
            Return _SyncStartDate
        End Get
        Set(value As Date)
            _SyncStartDate = value
        End Set
    End Property
    Dim _SyncEndDate As Date
    Protected Property SyncEndDate() As Date
        Get
            Return _SyncEndDate
        End Get
        Set(value As Date)
            _SyncEndDate = value
        End Set
    End Property

    Dim _pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
        Get
            Return _pbarMaster
        End Get
        Set(value As DevExpress.XtraEditors.ProgressBarControl)
            _pbarMaster = value
        End Set
    End Property
    ''' <summary>
    ''' Optional: SetProgressText writes here only when it is assigned, so the process can run with
    ''' no label at all.
    ''' </summary>
    Dim _lblProgress As DevExpress.XtraEditors.LabelControl
    Property lblProgress As DevExpress.XtraEditors.LabelControl
        Get
            Return _lblProgress
        End Get
        Set(value As DevExpress.XtraEditors.LabelControl)
            _lblProgress = value
        End Set
    End Property


    ''' <summary>
    ''' Order matters: the error log must exist and the connection must be set before DoSyncData
    ''' reads them. Overridable, so a subclass can add work around the three steps while keeping
    ''' this sequence.
    ''' </summary>
    Overridable Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New Text.StringBuilder
        SyncTriggerMethod = paramSyncTriggerMethod
        Me.myDBConnection = paramAcDBConnection

        '---------------- Start Process ----------------
        Call DoProcess_BeforeRun()

        '---------------- Sync Data ----------------
        Call DoSyncData()

        '---------------- End Process ----------------
        Call DoProcess_AfterRun()
    End Sub

    ''' <summary>
    ''' The status starts at Success on every run, so a Failed result from an earlier run does not
    ''' carry over.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        Me.SyncStartDate = Now
        Me.SyncStatus = SyncStatusEnum.Success

        Call SetProgressText("Process start...")
    End Sub

    Protected Overridable Sub DoSyncData()
        Dim SQL As String = String.Empty
        Dim dt As New DataTable
        ' One connection serves the settings query, every data fetch and every status record; it
        ' is opened once below and closed only in the outer Finally.
        Dim cn As New SqlConnection(Me.myDBConnection.DBConnectionString)

        Try
            Call SetProgressText("Retrieving settings...")
            cn.Open()

            ' Only franchisees with both flags set to 'Y' are processed, in ID order, so files and
            ' status records are produced in that order.
            SQL = "SELECT * " &
                  "FROM AcNornenoFranchisee " &
                  "WHERE IsActive = 'Y' AND IsAutomatedSalesDataInterface = 'Y' " &
                  "ORDER BY AcNornenoFranchiseeID"

            Using da As New SqlDataAdapter(SQL, cn)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.CommandTimeout = 600
                da.Fill(dt)
            End Using


            ' An exception thrown in this loop outside the upload Try blocks, such as a failed
            ' data fetch, a failed file write or a failing FAILED record, jumps to the outer catch
            ' and skips every remaining franchisee.
            For Each dr As DataRow In dt.Rows
                Dim TodayDate As Date = Today
                ' Each file covers a single day: DateFrom and DateTo are both the day before the
                ' run. Today is read again for each franchisee, so if a run crosses midnight, the
                ' later franchisees get the following day.
                Dim DocumentDate As Date = TodayDate.AddDays(-1)

                Dim strAcNornenoFranchiseeID As String = dr("AcNornenoFranchiseeID").ToString
                Dim strCustomerCode As String = dr("CustomerCode").ToString
                ' Lower-cased so that the protocol checks below ignore case; any value other than
                ' sftp or ftp still writes the file, but uploads nothing and records no status.
                Dim strFtpProtocol As String = dr("FtpProtocol").ToString.ToLower
                Dim strFtpHost As String = dr("FtpHost").ToString
                Dim strFtpPort As String = dr("FtpPort").ToString
                Dim strFtpUserName As String = dr("FtpUserName").ToString
                Dim strFtpPassword As String = dr("FtpPassword").ToString
                Dim strFtpRemotePath As String = dr("FtpRemotePath").ToString

                Call SetProgressText("Retrieving data...")
                Dim dtDataInterface As New DataTable
                ' A fresh table is filled for each franchisee; the result must contain every
                ' column the row loop reads by name, or that loop throws.
                Using da As New SqlDataAdapter("EXEC pfGetNornenoSalesDataInterface @AcNornenoFranchiseeID, @DateFrom, @DateTo", cn)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 600

                    With da.SelectCommand.Parameters
                        .AddWithValue("AcNornenoFranchiseeID", strAcNornenoFranchiseeID)
                        .AddWithValue("DateFrom", DocumentDate)
                        .AddWithValue("DateTo", DocumentDate)
                    End With

                    da.Fill(dtDataInterface)
                End Using

                ' ddMMyyyy gives a two-digit day, a two-digit month and a four-digit year with no
                ' separators, so customer code C01 yields MY_ST_C01_ followed by those eight
                ' digits and .csv.
                Dim strFilename As String = String.Format("MY_ST_{0}_{1}.csv", strCustomerCode, DocumentDate.ToString("ddMMyyyy"))
                ' Files are staged under the application folder. A successful upload moves them to
                ' the Sent subfolder, while a file that failed or was never uploaded stays here
                ' until a later run for the same day overwrites it.
                Dim strFolderPath As String = String.Format("{0}\{1}", Application.StartupPath, "Common\NORNENO\SALES DATA INTERFACE")
                Dim strFolderPathSent As String = String.Format("{0}\Sent", strFolderPath)
                If Not IO.Directory.Exists(strFolderPath) Then
                    IO.Directory.CreateDirectory(strFolderPath)
                End If
                Dim strFilePath As String = String.Format("{0}\{1}", strFolderPath, strFilename)

                Call SetProgressText(String.Format("Writing csv file: {0}...", strFilePath))
                Dim sb As New StringBuilder
                ' The header is written even when the procedure returns no rows, so an empty day
                ' still produces and uploads a header-only file.
                sb.AppendLine("Customer Code, Shop Code, Shop Name, Transaction Date, Article No, Size, Quantity, Selling Price, EAN 13 Code, Receipt Numbers, Norneno CRM Number")
                For Each _dr As DataRow In dtDataInterface.Rows
                    With sb
                        ' Values are converted with ToString, so dates and numbers follow the
                        ' machine's current culture, and are quoted when they hold a separator.
                        .AppendFormat("{0},", CsvField(_dr("CustomerCode").ToString))
                        .AppendFormat("{0},", CsvField(_dr("ShopCode").ToString))
                        .AppendFormat("{0},", CsvField(_dr("ShopName").ToString))
                        .AppendFormat("{0},", CsvField(_dr("TransactionDate").ToString))
                        .AppendFormat("{0},", CsvField(_dr("ArticleNo").ToString))
                        .AppendFormat("{0},", CsvField(_dr("Size").ToString))
                        .AppendFormat("{0},", CsvField(_dr("Quantity").ToString))
                        .AppendFormat("{0},", CsvField(_dr("SellingPrice").ToString))
                        .AppendFormat("{0},", CsvField(_dr("EAN13Code").ToString))
                        .AppendFormat("{0},", CsvField(_dr("ReceiptNumbers").ToString))
                        .AppendLine(String.Format("{0}", CsvField(_dr("NornenoCRMNumber").ToString)))
                    End With
                Next
                ' WriteAllText replaces any existing file of the same name and, with no encoding
                ' given, writes UTF-8 without a byte-order mark.
                IO.File.WriteAllText(strFilePath, sb.ToString)

                Call SetProgressText(String.Format("Uploading to NORNENO Ftp: {0}...", strFilePath))
                ' Both branches run the same steps with a different client class, so a change to
                ' one step has to be repeated in the other to keep the two protocols alike.
                If strFtpProtocol = "sftp" Then

                    Using sftp As New ComponentPro.Net.Sftp
                        ' An empty or non-numeric port, a refused login and a bad remote path all
                        ' throw inside this Try, so they are recorded as FAILED for this
                        ' franchisee and the loop moves on to the next one.
                        Try
                            ' Set the encoding for file names and command output. It is used in uploading, downloading and listing files.
                            sftp.Encoding = Text.Encoding.Default

                            ' Connect to the server.
                            sftp.Connect(strFtpHost, Convert.ToInt32(strFtpPort))

                            ' Authenticate using the username and password.
                            sftp.Authenticate(strFtpUserName, strFtpPassword)

                            ' A blank remote path skips this check, and the upload below then uses
                            ' the bare file name, relative to the session's current directory.
                            If Trim(strFtpRemotePath) <> "" Then
                                If Not sftp.DirectoryExists(Trim(strFtpRemotePath)) Then
                                    Throw New Exception("Invalid FTP Remote Path!")
                                End If
                            End If

                            ' A trailing slash is added only when missing, so /outbox becomes
                            ' /outbox/, /outbox/ stays as it is, and an empty path stays empty.
                            Dim strRemoteDestFolder As String = strFtpRemotePath
                            If Not strRemoteDestFolder = "" Then
                                If Not strRemoteDestFolder.EndsWith("/") Then
                                    strRemoteDestFolder += "/"
                                End If
                            End If

                            sftp.UploadFile(strFilePath, String.Format("{0}{1}", strRemoteDestFolder, strFilename))
                            Call SetProgressText(String.Format("Move file: {0} to {1}...", strFilename, strFolderPathSent))
                            ' Overwrite is True, so a second successful run for the same day
                            ' replaces the earlier copy in Sent. The move and the SUCCESS record
                            ' sit inside the Try, so if either throws, the catch records FAILED
                            ' even though the file already reached the server.
                            My.Computer.FileSystem.MoveFile(strFilePath, String.Format("{0}\{1}", strFolderPathSent, strFilename), True)

                            ' Records SUCCESS with an empty log for this franchisee and document
                            ' date; ProcessBy and AcUserID are both the fixed text SMART.
                            Using cmd As New SqlCommand("EXEC pfSetNornenoSalesSubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", cn)
                                cmd.CommandType = CommandType.Text
                                cmd.CommandTimeout = 600

                                With cmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", strAcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", DocumentDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "SUCCESS")
                                    If Me.SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", String.Empty)

                                End With
                                cmd.ExecuteNonQuery()
                            End Using

                        Catch ex As Exception

                            ' If this FAILED record throws, the exception leaves the catch, the
                            ' Finally still disconnects, and the outer catch ends the whole run as
                            ' Failed.
                            Using cmd As New SqlCommand("EXEC pfSetNornenoSalesSubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", cn)
                                cmd.CommandType = CommandType.Text
                                cmd.CommandTimeout = 600

                                With cmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", strAcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", DocumentDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "FAILED")
                                    If Me.SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", ex.Message)

                                End With
                                cmd.ExecuteNonQuery()
                            End Using

                            ' The error goes only to the label and the database; SyncStatus and
                            ' SyncErrorLog are left unchanged here.
                            Call SetProgressText(String.Format("Error: {0}", ex.Message))
                        Finally
                            ' Runs on success, on failure and when Connect itself failed, before
                            ' the Using block disposes the client.
                            sftp.Disconnect()
                        End Try

                    End Using

                ElseIf strFtpProtocol = "ftp" Then

                    ' Same sequence as the SFTP branch, using the FTP client class.
                    Using ftp As New Atp.Net.Ftp
                        Try

                            ftp.Encoding = System.Text.Encoding.Default

                            ' Connect to the server.
                            ftp.Connect(strFtpHost, Convert.ToInt32(strFtpPort))

                            ' Authenticate using the username and password.
                            ftp.Authenticate(strFtpUserName, strFtpPassword)

                            If Trim(strFtpRemotePath) <> "" Then
                                If Not ftp.DirectoryExists(Trim(strFtpRemotePath)) Then
                                    Throw New Exception("Invalid FTP Remote Path!")
                                End If
                            End If

                            Dim strRemoteDestFolder As String = strFtpRemotePath
                            If Not strRemoteDestFolder = "" Then
                                If Not strRemoteDestFolder.EndsWith("/") Then
                                    strRemoteDestFolder += "/"
                                End If
                            End If

                            ftp.UploadFile(strFilePath, String.Format("{0}{1}", strRemoteDestFolder, strFilename))
                            Call SetProgressText(String.Format("Move file: {0} to {1}...", strFilename, strFolderPathSent))
                            My.Computer.FileSystem.MoveFile(strFilePath, String.Format("{0}\{1}", strFolderPathSent, strFilename), True)

                            Using cmd As New SqlCommand("EXEC pfSetNornenoSalesSubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", cn)
                                cmd.CommandType = CommandType.Text
                                cmd.CommandTimeout = 600

                                With cmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", strAcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", DocumentDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "SUCCESS")
                                    If Me.SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", String.Empty)

                                End With
                                cmd.ExecuteNonQuery()
                            End Using

                        Catch ex As Exception

                            Using cmd As New SqlCommand("EXEC pfSetNornenoSalesSubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", cn)
                                cmd.CommandType = CommandType.Text
                                cmd.CommandTimeout = 600

                                With cmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", strAcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", DocumentDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "FAILED")
                                    If Me.SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", ex.Message)

                                End With
                                cmd.ExecuteNonQuery()
                            End Using

                            Call SetProgressText(String.Format("Error: {0}", ex.Message))
                        Finally
                            ftp.Disconnect()
                        End Try
                    End Using

                End If

            Next

        Catch ex As Exception
            ' Reached only by errors outside the per-upload Try blocks, so the franchisees after
            ' the failing one are skipped.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closes the shared connection however the loop ended, including after the settings
            ' query fails.
            cn.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Runs even after a failure, because DoSyncData catches its own exceptions rather than passing
    ''' them to RunProcess.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        Me.SyncEndDate = Now

        Call SetProgressText("Process completed.")
    End Sub

    ' Wraps a CSV value in quotes, doubling inner quotes, when it holds a comma, quote or line break.
    Friend Shared Function CsvField(paramValue As String) As String
        ' Examples: abc is returned unchanged; a,b becomes "a,b"; 12" pipe becomes "12"" pipe".
        ' Without this, a comma inside a shop name would shift every later column of that line.
        If paramValue.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & paramValue.Replace("""", """""") & """"
        End If
        Return paramValue
    End Function

    ' Method to set progress text
    Protected Sub SetProgressText(paramText As String)
        If Me.lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            ' DoEvents lets the form repaint the label and process pending messages while the
            ' synchronous work continues.
            Application.DoEvents()
        End If
    End Sub

End Class
