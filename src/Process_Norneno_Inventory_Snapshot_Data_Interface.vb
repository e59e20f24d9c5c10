' Builds a seven-day inventory CSV for each qualifying franchisee, pushes it to that franchisee's
' SFTP or FTP server, and moves the local copy to a Sent folder once the upload succeeds.
' RunProcess is the entry point: it stores the connection and trigger method, then calls
' DoProcess_BeforeRun, DoSyncData and DoProcess_AfterRun in that order, and subclasses can
' override each of these. One SqlConnection stays open for the whole franchisee loop and serves
' the settings query, the per-franchisee data procedure and the status procedure. Progress text
' goes to an optional label, and a run-level failure is reported through SyncStatus and
' SyncErrorLog.
Imports System.IO
Imports System.Text
Imports CsvHelper
Imports System.Data.SqlClient
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports System.Net.Http

Imports ComponentPro.Net

''' <summary>
''' Sends one CSV per franchisee that is active and flagged for automated inventory snapshots, then
''' logs each outcome through pfSetNornenoInventorySubmissionStatus.
''' </summary>
Public Class Process_Norneno_Inventory_Snapshot_Data_Interface

    ''' <summary>
    ''' Run-level outcome. It is reset to Success before each sync and set to Failed only by the
    ''' outer catch in DoSyncData.
    ''' </summary>
    Public Enum SyncStatusEnum
        Success = 0
        Failed = 1
    End Enum

    ''' <summary>
    ''' Stored when RunProcess is called and written to the status procedure as the text "AUTO" or
    ''' "MANUAL".
    ''' </summary>
    Public Enum SyncTriggerMethodEnum
        Auto = 0
        Manual = 1
    End Enum

    Public Property myDBConnection As AcDBConnection
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    ''' <summary>
    ''' Collects messages only from failures that end the whole run. Per-franchisee upload failures
    ''' are not appended here.
    ''' </summary>
    Public Property SyncErrorLog As StringBuilder
    ''' <summary>
    ''' Set by DoProcess_BeforeRun and DoProcess_AfterRun, so together they bracket one RunProcess
    ''' call.
    ''' </summary>
    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date

    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' The connection and the error log must be set before DoSyncData runs, because it reads the
    ''' connection string and its outer catch appends to SyncErrorLog.
    ''' </summary>
    Public Overridable Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' A fresh builder on each call keeps messages from an earlier run out of this one.
        SyncErrorLog = New StringBuilder
        SyncTriggerMethod = paramSyncTriggerMethod
        myDBConnection = paramAcDBConnection

        ' DoSyncData catches its own exceptions, so DoProcess_AfterRun still runs after a failed
        ' sync.
        DoProcess_BeforeRun()

        DoSyncData()

        DoProcess_AfterRun()
        
    End Sub

    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now
        ' Optimistic default. Only an exception that escapes the per-franchisee upload handling
        ' changes it.
        SyncStatus = SyncStatusEnum.Success
        SetProgressText("Process start...")
    End Sub

    Protected Overridable Sub DoSyncData()

        Dim StrSql As String
        Dim oDrMaster As DataRow

        Dim AcNornenoFranchiseeID As String
        Dim CustomerCode As String
        Dim FtpProtocol As String
        Dim FtpHost As String
        Dim FtpPort As String
        Dim FtpUserName As String
        Dim FtpPassword As String
        Dim FtpRemotePath As String
        Dim oDt As New DataTable
        Dim oDtDataInterface As DataTable
        Dim oDrDataInterface As DataRow
        Dim DataDateTo As Date
        Dim DataDateFrom As Date
        Dim AsAtDate As Date
        Dim csvFilename As String
        Dim csvFolder As String
        Dim SentFolder As String
        Dim csvFullPathFilename As String
        Dim oStringBuilder As StringBuilder

        ' This one connection is opened once and closed in the Finally block. Every command in the
        ' loop reuses it, so none of them opens its own.
        Dim oSqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try


            SetProgressText("Retrieving settings...")

            oSqlConn.Open()

            ' Only rows flagged 'Y' on both flags are processed. The ORDER BY fixes the upload
            ' order, so a run-ending error always stops at the same franchisee for the same data.
            StrSql = "SELECT * FROM AcNornenoFranchisee WHERE IsActive = 'Y' AND IsAutomatedInventorySnapshotDataInterface = 'Y' ORDER BY AcNornenoFranchiseeID"
            Using oDA As New SqlDataAdapter(StrSql, oSqlConn)
                oDA.SelectCommand.CommandType = CommandType.Text
                oDA.SelectCommand.CommandTimeout = 600
                oDA.Fill(oDt)
            End Using

            ' Any exception outside the inner upload Try, such as a failing data query or file
            ' write, jumps to the outer catch and skips every remaining franchisee.
            For Each oDrMaster In oDt.Rows

                ' Today is read again for each franchisee, so a run that crosses midnight dates
                ' later files with the next day. The window counts seven days inclusively:
                ' DateFrom is today minus 6 and DateTo is today.
                AsAtDate = Today()
                DataDateFrom = AsAtDate.AddDays(-6)
                DataDateTo = AsAtDate


                AcNornenoFranchiseeID = oDrMaster("AcNornenoFranchiseeID").ToString
                CustomerCode = oDrMaster("CustomerCode").ToString
                FtpProtocol = oDrMaster("FtpProtocol").ToString.ToLower
                FtpHost = oDrMaster("FtpHost").ToString
                FtpPort = oDrMaster("FtpPort").ToString
                FtpUserName = oDrMaster("FtpUserName").ToString
                FtpPassword = oDrMaster("FtpPassword").ToString
                FtpRemotePath = oDrMaster("FtpRemotePath").ToString

                SetProgressText("Retrieving data...")

                oDtDataInterface = New DataTable


                ' The procedure receives the franchisee, the seven-day window and the snapshot
                ' date. Its result columns must match the names read below, or the field lookups
                ' throw.
                Using oDADataInterface As New SqlDataAdapter("EXEC pfGetNornenoInventoryDataInterface @AcNornenoFranchiseeID, @DateFrom, @DateTo, @AsAtDate", oSqlConn)
                    oDADataInterface.SelectCommand.CommandType = CommandType.Text
                    oDADataInterface.SelectCommand.CommandTimeout = 600
                    With oDADataInterface.SelectCommand.Parameters
                        .AddWithValue("AcNornenoFranchiseeID", AcNornenoFranchiseeID)
                        .AddWithValue("DateFrom", DataDateFrom)
                        .AddWithValue("DateTo", DataDateTo)
                        .AddWithValue("AsAtDate", AsAtDate)
                    End With
                    oDADataInterface.Fill(oDtDataInterface)
                End Using

                ' The date is written as eight digits, day then month then year. For customer code
                ' C01 this gives MY_IVT_C01_ followed by those digits and .csv, so a second run on
                ' the same day reuses the same name.
                csvFilename = String.Format("MY_IVT_{0}_{1}.csv", CustomerCode, AsAtDate.ToString("ddMMyyyy"))
                ' Files are kept under the application's startup folder. Only this folder is
                ' created here; the Sent subfolder is used but not created by this code.
                csvFolder = String.Format("{0}\{1}", Application.StartupPath, "Common\NORNENO\INVENTORY SNAPSHOT DATA INTERFACE")
                SentFolder = String.Format("{0}\Sent", csvFolder)
                If Not Directory.Exists(csvFolder) Then Directory.CreateDirectory(csvFolder)
                csvFullPathFilename = String.Format("{0}\{1}", csvFolder, csvFilename)

                SetProgressText(String.Format("Writing csv file: {0}...", csvFullPathFilename))

                ' Each franchisee gets a new builder, so rows never carry over between files.
                oStringBuilder = New StringBuilder

                'generate header
                oStringBuilder.AppendLine("Customer Code, Shop Code, Shop Name, Received Date, EAN 13 Code, PostingDate, Article No, Size, Quantity")

                ' Nine fields per row, in the same order as the header. With no data rows the file
                ' still has the header line.
                For Each oDrDataInterface In oDtDataInterface.Rows

                    With oStringBuilder

                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("CustomerCode").ToString))
                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("ShopCode").ToString))
                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("ShopName").ToString))
                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("ReceivedDate").ToString))
                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("EAN13Code").ToString))
                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("PostingDate").ToString))
                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("ArticleNo").ToString))
                        .AppendFormat("{0},", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("Size").ToString))
                        ' The last field ends the line instead of adding a trailing comma.
                        .AppendLine(String.Format("{0}", Process_Norneno_Sales_Data_Interface.CsvField(oDrDataInterface("Quantity").ToString)))

                    End With

                Next

                ' WriteAllText overwrites any same-named file, for example one left by an earlier
                ' failed upload on the same day.
                File.WriteAllText(csvFullPathFilename, oStringBuilder.ToString)

                SetProgressText(String.Format("Uploading to NORNENO Ftp: {0}...", csvFullPathFilename))

                ' The protocol was lower-cased when read, so "SFTP" also matches here. Any value
                ' other than sftp or ftp leaves the CSV written but not uploaded, moved or logged.
                If FtpProtocol = "sftp" Then

                    Using oSftp As New ComponentPro.Net.Sftp
                        Try

                            oSftp.Encoding = System.Text.Encoding.Default
                            ' Convert.ToInt32 throws on an empty or non-numeric port. That happens
                            ' inside this Try, so it is logged as a FAILED submission for this
                            ' franchisee only.
                            oSftp.Connect(FtpHost, Convert.ToInt32(FtpPort))
                            oSftp.Authenticate(FtpUserName, FtpPassword)
                            ' A blank remote path skips the existence check. A non-blank path that
                            ' does not exist aborts this franchisee with FAILED status.
                            If Trim(FtpRemotePath) <> "" Then
                                If oSftp.DirectoryExists(Trim(FtpRemotePath)) = False Then
                                    Throw New Exception("Invalid FTP Remote Path!")
                                End If
                            End If
                            ' Adds the separator if it is missing. For example, "out" becomes
                            ' "out/" and the target becomes "out/" plus the file name; a blank
                            ' path leaves just the file name.
                            Dim RemotePath As String = FtpRemotePath
                            If RemotePath <> "" AndAlso RemotePath.EndsWith("/") = False Then
                                RemotePath += "/"
                            End If
                            oSftp.UploadFile(csvFullPathFilename, String.Format("{0}{1}", RemotePath, csvFilename))

                            SetProgressText(String.Format("Move file: {0} to {1}...", csvFilename, SentFolder))

                            ' The move happens only after a successful upload, and it overwrites
                            ' an earlier copy of the same name in Sent.
                            My.Computer.FileSystem.MoveFile(csvFullPathFilename, String.Format("{0}\{1}", SentFolder, csvFilename), True)

                            ' A SUCCESS row is recorded only after both the upload and the move
                            ' complete; a failed move is logged as FAILED even though the file was
                            ' uploaded.
                            Using oSqlCmd As New SqlCommand("EXEC pfSetNornenoInventorySubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", oSqlConn)
                                oSqlCmd.CommandType = CommandType.Text
                                oSqlCmd.CommandTimeout = 600
                                With oSqlCmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", AcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", AsAtDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "SUCCESS")
                                    If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", String.Empty)
                                End With
                                oSqlCmd.ExecuteNonQuery()
                            End Using

                        Catch ex As Exception
                            ' Failures are logged here with the exception message and the loop
                            ' continues to the next franchisee. SyncStatus and SyncErrorLog are
                            ' left unchanged. If this logging command itself throws, the outer
                            ' catch ends the run.
                            Using oSqlCmd As New SqlCommand("EXEC pfSetNornenoInventorySubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", oSqlConn)
                                oSqlCmd.CommandType = CommandType.Text
                                oSqlCmd.CommandTimeout = 600
                                With oSqlCmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", AcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", AsAtDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "FAILED")
                                    If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", ex.Message)
                                End With
                                oSqlCmd.ExecuteNonQuery()
                            End Using
                            SetProgressText(String.Format("Error: {0}", ex.Message))
                        Finally
                            ' Runs on both success and failure, before the Using block disposes
                            ' the client.
                            oSftp.Disconnect()
                        End Try
                    End Using

                ElseIf FtpProtocol = "ftp" Then

                    ' Mirrors the SFTP branch step for step, with the same path handling, move and
                    ' status logging, over plain FTP.
                    Using oFtp As New Atp.Net.Ftp
                        Try

                            oFtp.Encoding = System.Text.Encoding.Default
                            oFtp.Connect(FtpHost, Convert.ToInt32(FtpPort))
                            oFtp.Authenticate(FtpUserName, FtpPassword)
                            If Trim(FtpRemotePath) <> "" Then
                                If oFtp.DirectoryExists(Trim(FtpRemotePath)) = False Then
                                    Throw New Exception("Invalid FTP Remote Path!")
                                End If
                            End If
                            Dim RemotePath As String = FtpRemotePath
                            If RemotePath <> "" AndAlso RemotePath.EndsWith("/") = False Then
                                RemotePath += "/"
                            End If
                            oFtp.UploadFile(csvFullPathFilename, String.Format("{0}{1}", RemotePath, csvFilename))

                            SetProgressText(String.Format("Move file: {0} to {1}...", csvFilename, SentFolder))

                            My.Computer.FileSystem.MoveFile(csvFullPathFilename, String.Format("{0}\{1}", SentFolder, csvFilename), True)

                            Using oSqlCmd As New SqlCommand("EXEC pfSetNornenoInventorySubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", oSqlConn)
                                oSqlCmd.CommandType = CommandType.Text
                                oSqlCmd.CommandTimeout = 600
                                With oSqlCmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", AcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", AsAtDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "SUCCESS")
                                    If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", String.Empty)
                                End With
                                oSqlCmd.ExecuteNonQuery()
                            End Using

                        Catch ex As Exception
                            Using oSqlCmd As New SqlCommand("EXEC pfSetNornenoInventorySubmissionStatus @AcNornenoFranchiseeID, @DocumentDate, @ProcessBy, @ProcessStatus, @ProcessMethod, @AcUserID, @ProcessLog", oSqlConn)
                                oSqlCmd.CommandType = CommandType.Text
                                oSqlCmd.CommandTimeout = 600
                                With oSqlCmd.Parameters
                                    .AddWithValue("AcNornenoFranchiseeID", AcNornenoFranchiseeID)
                                    .AddWithValue("DocumentDate", AsAtDate)
                                    .AddWithValue("ProcessBy", "SMART")
                                    .AddWithValue("ProcessStatus", "FAILED")
                                    If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        .AddWithValue("ProcessMethod", "AUTO")
                                    Else
                                        .AddWithValue("ProcessMethod", "MANUAL")
                                    End If
                                    .AddWithValue("AcUserID", "SMART")
                                    .AddWithValue("ProcessLog", ex.Message)
                                End With
                                oSqlCmd.ExecuteNonQuery()
                            End Using
                            SetProgressText(String.Format("Error: {0}", ex.Message))
                        Finally
                            oFtp.Disconnect()
                        End Try
                    End Using

                End If

            Next

        Catch ex As Exception
            ' Reached only by errors outside the per-upload handling. The franchisees not yet
            ' processed in this run get no file and no status row.
            SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Runs even when opening the connection failed. Closing a connection that is already
            ' closed does not throw.
            oSqlConn.Close()


        End Try

    End Sub

    ''' <summary>
    ''' Records the end time whether or not the sync failed, because DoSyncData does not let its
    ''' exceptions escape.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now

        SetProgressText("Process completed.")
    End Sub

    ''' <summary>
    ''' Does nothing when no label is attached, so unattended runs need no UI.
    ''' </summary>
    Protected Sub SetProgressText(paramText As String)
        If Me.lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            ' The sync runs on the calling thread, so pumping messages here lets the label repaint
            ' between long steps.
            Application.DoEvents()
        End If
    End Sub
End Class
