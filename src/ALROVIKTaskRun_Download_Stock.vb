' Imports stock master data and stock levels for ALROVIK stores. It reads CSV files from an FTP
' server and writes each row into SQL Server through stored procedures. DoSyncData reads the FTP
' settings from the AcALROVIKStore table, clears a local download folder, makes sure the staging
' tables exist, then calls ten Download methods in a fixed order. Each Download method moves its
' matching files on the server into a Processing folder, downloads them, sends each data row to
' one stored procedure, and then renames each file into a Processed folder for the current month.
' The methods share the SQL connection, the FTP client and the path fields, and each method sets
' those fields again before using them. A failure inside a Download method is logged and marks the
' run as failed, but the methods after it still run.
Imports DevExpress.Utils.MVVM
Imports System.IO
Imports System.Text

Imports System.Data.SqlClient
Imports Atp.IO
Imports Atp.Net
Imports System.Data.Common
Imports CsvHelper
Imports System.Web
Imports SmartAccLibrary

''' <summary>
''' Supplies the stock import for the ALROVIK task framework. RunProcess only forwards to the base
''' class, and the import work is done in the DoSyncData override.
''' </summary>
Public Class ALROVIKTaskRun_Download_Stock
    Inherits ALROVIKTaskBase

    ''' <summary>
    ''' Shared SQL connection. DoSyncData replaces and opens it, every row loop and
    ''' CreateIntegrationTable reopen it when it is closed, and DoSyncData's Finally block closes
    ''' it.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' FTP host, port, user and password are copied from the AcALROVIKStore row in DoSyncData.
    ''' Every Download method reads them to connect at the start, and again to reconnect before each
    ''' file rename. The port starts as "21" and is overwritten from the FtpPortNo column.
    ''' </summary>
    Private FTPHost As String = String.Empty
    Private FTPPort As String = "21"
    Private FTPUserName As String = String.Empty
    Private FTPPassword As String = String.Empty
    ''' <summary>
    ''' Remote root folder. Each Download method appends its own subfolder to it (hierarchy,
    ''' itemMaster, itemLocation, itemAverageCost, itemClosingStock, stockMovement). DoSyncData
    ''' makes sure it ends in "/" whenever it is not empty.
    ''' </summary>
    Private FTPPathDownload As String
    ''' <summary>
    ''' Subfolder of the Download method that is running, rebuilt at the start of each method. The
    ''' Error, Processing and Processed folders are created beneath it.
    ''' </summary>
    Private FTPPath As String
    ''' <summary>
    ''' FTPPath plus "/Processing". Files are moved here before the download and renamed out of it
    ''' after their rows are imported. A file still sitting here was moved in some run but never
    ''' renamed.
    ''' </summary>
    Private FTPPathProcess As String
    ''' <summary>
    ''' Wildcard pattern of the current Download method. It drives the server-side move, the
    ''' download and the local GetFiles. Five methods share the hierarchy folder, and this pattern
    ''' is what keeps their files apart.
    ''' </summary>
    Private FTPFilePattern As String
    ''' <summary>
    ''' Month folder name in yyyyMM form. Each Download method computes it once before creating
    ''' Processed/&lt;month&gt;, then reuses that value for every rename. So the rename target is
    ''' always the folder the method created, even if the run crosses a month end.
    ''' </summary>
    Private curMonth As String = Now.ToString("yyyyMM")
    ''' <summary>
    ''' Local working folder under the application startup path. DoSyncData deletes and recreates it
    ''' at the start of each run, so it only ever holds files downloaded during the current run.
    ''' </summary>
    Private DownloadPath As String = Application.StartupPath & "\ALROVIKDownload"
    ''' <summary>
    ''' Server-side name given to a file once its rows are imported. It is cleared before each file
    ''' and built after that file's row loop.
    ''' </summary>
    Private ProcessedFileName As String = String.Empty
    Private LastSyncDate As Date = "1900-01-01"

    ''' <summary>
    ''' A new Ftp instance is assigned at the start of every Download method. Each method's Finally
    ''' block therefore disconnects the client that method made.
    ''' </summary>
    Private WithEvents FtpClient As Ftp

    Public Overrides Sub RunProcess(ParamSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(ParamSyncTriggerMethod)

    End Sub
    ''' <summary>
    ''' Sets the inherited task ID to ALROVIK_IMPORT_STOCK. The FTP and path fields keep their
    ''' declared defaults until DoSyncData runs.
    ''' </summary>
    Public Sub New()
        'Replace with your Unique Running No**
        AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_IMPORT_STOCK


    End Sub
    ''' <summary>
    ''' Runs one full import: load the FTP settings, reset the local folder, ensure the staging
    ''' tables exist, then call the Download methods. Exceptions raised directly in this method
    ''' reach the outer handler, which logs them and marks the run failed. Errors inside a Download
    ''' method are handled in that method and never reach this handler.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Try

            ' A new connection is built from the inherited myDBConnection settings on each run. It
            ' stays open through CreateIntegrationTable and all the Download methods, and is
            ' closed in Finally.
            myConnection = New SqlConnection(myDBConnection.DBConnectionString)
            myConnection.Open()

            Using dtALROVIKStore = New DataTable
                ' Only stores with IsActive = 'Y' are read. The query runs on the shared
                ' connection with a 600 second timeout, and the adapter is disposed once the table
                ' is filled.
                Using adapter = New SqlDataAdapter("SELECT * FROM AcALROVIKStore WHERE IsActive = 'Y'", myConnection)
                    adapter.SelectCommand.CommandType = CommandType.Text
                    adapter.SelectCommand.CommandTimeout = 600
                    adapter.Fill(dtALROVIKStore)
                End Using

                ' With no active store there are no FTP settings, so the run ends here as failed.
                ' Exit Sub inside the Try still runs the Finally block, which closes the
                ' connection.
                If dtALROVIKStore.Rows.Count = 0 Then
                    lblProgress.Text = String.Format("No store found.")
                    Call DoAddLog(lblProgress.Text)
                    Call SyncErrorLog.AppendLine(lblProgress.Text)
                    SyncStatus = SyncStatusEnum.Failed
                    Exit Sub
                End If

                ' Copies the FTP columns of the store row into the shared fields that all Download
                ' methods read. A DBNull column becomes an empty string through ToString.
                For Each drALROVIKStore As DataRow In dtALROVIKStore.Rows

                    FTPHost = drALROVIKStore("FtpHostName").ToString
                    FTPPort = drALROVIKStore("FtpPortNo").ToString
                    FTPUserName = drALROVIKStore("FtpUserName").ToString
                    FTPPassword = drALROVIKStore("FtpUserPassword").ToString
                    FTPPathDownload = drALROVIKStore("FtpDownloadPath").ToString

                Next

            End Using

            ' Normalises the remote root so subfolder names can be appended directly: "/stock"
            ' becomes "/stock/", while "/stock/" is left unchanged. The Length check stops an
            ' empty path from being indexed at -1. An empty root stays empty, so the subfolder
            ' names are used as relative paths.
            If FTPPathDownload.Length > 0 Then
                If FTPPathDownload(FTPPathDownload.Length - 1).ToString <> "/" Then
                    FTPPathDownload = FTPPathDownload + "/"
                End If
            End If


            ' Deletes the local folder with everything in it, then recreates it. This way GetFiles
            ' in the Download methods never sees files from an earlier run. If a file inside is
            ' locked, Delete throws and the outer handler ends the run before any download.
            If System.IO.Directory.Exists(DownloadPath) = True Then
                System.IO.Directory.Delete(DownloadPath, True)
                System.IO.Directory.CreateDirectory(DownloadPath)
            Else
                System.IO.Directory.CreateDirectory(DownloadPath)
            End If


            ' Runs before the downloads so the staging tables exist when rows arrive. It has no
            ' handler of its own, so a SQL error here jumps to the outer Catch and no Download
            ' method runs.
            Call CreateIntegrationTable()

            ' The Download methods are called in this fixed order. Each catches its own errors and
            ' sets the failed status itself, so one failing method does not stop the ones after
            ' it.
            Call DownloadBrand()
            Call DownloadCategory()
            Call DownloadGroup()
            Call DownloadDepartment_UD1()
            Call DownloadDivision_UD2()
            Call DownloadItemMaster()
            Call DownloadItemLocation()
            Call DownloadItemCost()
            Call DownloadItemClosing()
            Call DownloadItemMovement()


        Catch ex As Exception
            ' Covers anything raised directly in this method: opening the connection, the store
            ' query, the folder reset or table creation. These are reported the same way the
            ' Download methods report their errors: label, log, error log and failed status.
            lblProgress.Text = String.Format("Failed to execute. {0}", ex.Message)
            Call DoAddLog(lblProgress.Text)
            Call SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Closes the shared connection whether the run finished, exited early or failed. Every
            ' row is written through this connection, so it must stay open until the last Download
            ' method returns.
            myConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Imports brand master rows from BrandMaster_*.csv files in the hierarchy folder: column 0 is
    ''' the ID and column 1 the description. The other Download methods repeat these steps with
    ''' their own folder, pattern and procedure. Connect, ensure the working folders exist, move
    ''' matching files into Processing, download them and disconnect. Then send each data row to the
    ''' procedure, and reconnect once per file to rename it into Processed/&lt;month&gt;.
    ''' </summary>
    Private Sub DownloadBrand()
        Try
            lblProgress.Text = "Downloading brand..."
            ' Resets the progress bar, and DoEvents repaints the label before the slow FTP work
            ' starts.
            pbarMaster.Position = 0
            Application.DoEvents()

            ' Each method makes a new client configured the same way: passive mode and binary
            ' transfer, so file bytes arrive unchanged. UTF-8 is used for command text and file
            ' names.
            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            ' If Connect or Authenticate throws, control goes to the outer Catch, which logs the
            ' error and marks the run failed.
            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            FTPPath = FTPPathDownload & "hierarchy"

            ' When the subfolder is missing on the server, the method returns without changing
            ' SyncStatus, so this case is not treated as a failure. The Finally block still
            ' disconnects.
            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            ' Makes sure the Error, Processing and Processed folders exist before any file moves,
            ' so MoveFiles and the later Rename have a destination.
            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' The pattern limits every later step to brand files. The category, group, department
            ' and division files sit in the same hierarchy folder.
            FTPFilePattern = "BrandMaster_*.csv"

            ' The month is computed once here. The Processed/<month> folder created next is the
            ' target of every rename in this method.
            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            ' The pattern argument limits the move to matching files in FTPPath.
            ' FileExistsResolveAction.Overwrite replaces a file of the same name already waiting
            ' in Processing.
            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            ' Only files present at this moment are moved. Files uploaded to FTPPath after this
            ' point stay there and are picked up by a later run.
            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            ' Pauses three seconds between the move and the download that lists Processing.
            Threading.Thread.Sleep(3000)

            ' Downloads every matching file in Processing, including any left there by an earlier
            ' run whose rename never happened. Those files are imported again.
            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            ' The client stays closed while rows are processed, which can take a long time. It is
            ' reconnected once per file for the rename.
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            ' Lists only local files matching this method's pattern. Files downloaded earlier in
            ' the same run by other methods are ignored.
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                ' LineCnt restarts at 1 for each file, so the first line of every file is treated
                ' as the header.
                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                ' Maximum leaves out the header line. A file with a header and 3 rows has 4 lines,
                ' giving Maximum 3, and the label runs from "1 of 3" to "3 of 3". An empty file
                ' gives Maximum -1, and the row loop does not run.
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    ' On the header line this only advances LineCnt. After that, LineCnt - 1 is
                    ' the 1-based number of the data row shown in the label.
                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing brand..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        ' DoEvents handles pending window messages, so the label and progress bar
                        ' repaint during the loop.
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        ' A plain split on commas with no quote handling. A comma inside a value
                        ' has to arrive as the "**#" token, which FormatCSVDelimeter turns back
                        ' into a comma. A line with fewer than two fields makes dtl(1) throw, and
                        ' the per-row handler logs that.
                        Dim dtl As String() = row.Split(",")


                        ' Reopens the shared connection if it has been closed, so the command
                        ' always runs on an open connection.
                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        ' An error on one row is logged and marks the run failed, but the loop
                        ' continues with the next row. The file is still renamed into Processed
                        ' afterwards.
                        Try
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateStockBrandAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            ' Both values are cleaned by FormatCSVDelimeter: the comma token is
                            ' restored and spaces around the value are trimmed.
                            myCommand.Parameters.Add("AcStockBrandID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("AcStockBrandDesc", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync brand. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ' Example: "BrandMaster_A.csv" becomes "BrandMaster_A.csvProcessed", then a
                ' yyyyMMddHHmmss stamp, then ".csv". fi.Name already ends in the extension, so the
                ' extension appears twice. The stamp keeps repeated file names from clashing in
                ' the month folder.
                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                ' Reconnects for each file because the client was disconnected after the download.
                ' If the rename fails, the error goes to the outer Catch. This file and any later
                ' ones then stay in Processing, and the next run downloads them again.
                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                ' Renaming across folders moves the file out of Processing into Processed/<month>
                ' under its new name.
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()

            Next
        Catch ex As Exception
            ' Any FTP or file error outside the per-row handler ends this method and is reported
            ' like the others. Control then returns to DoSyncData, which calls the next Download
            ' method.
            lblProgress.Text = String.Format("Failed to download brand. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Disconnect may throw when the client never connected or is already disconnected. The
            ' empty Catch stops that from escaping into DoSyncData and skipping the methods after
            ' this one.
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Imports category master rows from CategoryMaster_*.csv in the hierarchy folder, following
    ''' the DownloadBrand steps with the category procedure.
    ''' </summary>
    Private Sub DownloadCategory()
        Try
            lblProgress.Text = "Downloading category..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            ' Same hierarchy folder as DownloadBrand. The working folders already exist after the
            ' first method, so the checks below usually just pass.
            FTPPath = FTPPathDownload & "hierarchy"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Only this pattern keeps category files apart from the brand, group, department and
            ' division files in the same folder.
            FTPFilePattern = "CategoryMaster_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            ' Brand files were already moved and renamed by DownloadBrand, so this move only picks
            ' up category files.
            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            ' As in DownloadBrand, category files left in Processing by an earlier run are
            ' downloaded again here.
            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        ' Same numbering as in DownloadBrand: the header is skipped, and LineCnt -
                        ' 1 counts data rows from 1.
                        lblProgress.Text = "Processing category..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            ' Column 0 is sent as the category ID and column 1 as the description,
                            ' both cleaned by FormatCSVDelimeter. Extra columns in the row are
                            ' ignored.
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateStockCategoryAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            myCommand.Parameters.Add("AcStockCategoryID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("AcStockCategoryDesc", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync category. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ' Same rename scheme as DownloadBrand, into the hierarchy folder's
                ' Processed/<month>.
                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()

            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download category. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Imports group master rows from GroupMaster_*.csv in the hierarchy folder, following the
    ''' DownloadBrand steps with the group procedure.
    ''' </summary>
    Private Sub DownloadGroup()
        Try
            lblProgress.Text = "Downloading group..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            FTPPath = FTPPathDownload & "hierarchy"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for group files. It is also what GetFiles uses below to skip the brand and
            ' category files already sitting in the local folder.
            FTPFilePattern = "GroupMaster_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing group..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            ' Sends column 0 as AcStockGroupID and column 1 as AcStockGroupDesc. A
                            ' row with only one field throws on dtl(1) and is logged and skipped.
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateStockGroupAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            myCommand.Parameters.Add("AcStockGroupID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("AcStockGroupDesc", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync group. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ' Files are renamed one at a time after their rows are done. A crash mid-file
                ' leaves that file in Processing, where the next run imports it again.
                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download group. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Imports division rows as user-defined group 2 from DivisionMaster_*.csv in the hierarchy
    ''' folder. DoSyncData calls it after DownloadDepartment_UD1, even though it is declared before
    ''' it.
    ''' </summary>
    Private Sub DownloadDivision_UD2()
        Try
            lblProgress.Text = "Downloading division(UD2)..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            FTPPath = FTPPathDownload & "hierarchy"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for division files in the shared hierarchy folder.
            FTPFilePattern = "DivisionMaster_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing division(UD2)..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            ' Division values go in as AcStockUDGroup2ID and AcStockUDGroup2Desc,
                            ' taken from columns 0 and 1.
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateStockUDGroup2AddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            myCommand.Parameters.Add("AcStockUDGroup2ID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("AcStockUDGroup2Desc", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync division(UD2). {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                ' Same move into the month folder as the other hierarchy methods. curMonth was set
                ' earlier in this method, so the folder exists.
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download division(UD2). {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Imports department rows as user-defined group 1 from DepartmentMaster_*.csv in the hierarchy
    ''' folder. It is the fourth method DoSyncData calls, before the division import.
    ''' </summary>
    Private Sub DownloadDepartment_UD1()
        Try
            lblProgress.Text = "Downloading department(UD1)..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            FTPPath = FTPPathDownload & "hierarchy"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for department files, the last of the five hierarchy file kinds that
            ' DoSyncData processes before the division files.
            FTPFilePattern = "DepartmentMaster_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing department(UD1)..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            ' Department values go in as AcStockUDGroup1ID and
                            ' AcStockUDGroup1Desc, taken from columns 0 and 1.
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateStockUDGroup1AddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            myCommand.Parameters.Add("AcStockUDGroup1ID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("AcStockUDGroup1Desc", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync department(UD1). {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                ' Same rename into hierarchy's Processed/<month>.
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download department(UD1). {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Imports full item rows from ItemMaster_*.csv in the itemMaster folder. Each row must have at
    ''' least 78 comma-separated fields, mapped by position from index 0 (ItemCode) to 77
    ''' (Attribute). A shorter row throws on the first missing index before the command runs, so
    ''' that row is logged and skipped.
    ''' </summary>
    Private Sub DownloadItemMaster()
        Try
            lblProgress.Text = "Downloading item master..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            ' The only method reading the itemMaster folder. It gets its own Error, Processing and
            ' Processed folders.
            FTPPath = FTPPathDownload & "itemMaster"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for item master files.
            FTPFilePattern = "ItemMaster_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing item master..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateItemMasterAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            ' Unlike the other methods, these values are sent exactly as split,
                            ' without FormatCSVDelimeter. No "**#" replacement or trimming happens
                            ' here, and every parameter, prices and flags included, is sent as
                            ' text.
                            myCommand.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = dtl(0).ToString
                            myCommand.Parameters.Add("ItemName", SqlDbType.NVarChar).Value = dtl(1).ToString
                            myCommand.Parameters.Add("Description", SqlDbType.NVarChar).Value = dtl(2).ToString
                            myCommand.Parameters.Add("AlternateLookup", SqlDbType.NVarChar).Value = dtl(3).ToString
                            myCommand.Parameters.Add("Department", SqlDbType.NVarChar).Value = dtl(4).ToString
                            myCommand.Parameters.Add("Division", SqlDbType.NVarChar).Value = dtl(5).ToString
                            myCommand.Parameters.Add("Group", SqlDbType.NVarChar).Value = dtl(6).ToString
                            myCommand.Parameters.Add("Category", SqlDbType.NVarChar).Value = dtl(7).ToString
                            myCommand.Parameters.Add("Color", SqlDbType.NVarChar).Value = dtl(8).ToString
                            myCommand.Parameters.Add("Brand", SqlDbType.NVarChar).Value = dtl(9).ToString
                            myCommand.Parameters.Add("Model", SqlDbType.NVarChar).Value = dtl(10).ToString
                            myCommand.Parameters.Add("Size", SqlDbType.NVarChar).Value = dtl(11).ToString
                            myCommand.Parameters.Add("Type", SqlDbType.NVarChar).Value = dtl(12).ToString
                            myCommand.Parameters.Add("UnitOfMeasurement", SqlDbType.NVarChar).Value = dtl(13).ToString
                            myCommand.Parameters.Add("PromotionGroup", SqlDbType.NVarChar).Value = dtl(14).ToString
                            myCommand.Parameters.Add("CustomField1", SqlDbType.NVarChar).Value = dtl(15).ToString
                            myCommand.Parameters.Add("CustomField2", SqlDbType.NVarChar).Value = dtl(16).ToString
                            myCommand.Parameters.Add("CustomField3", SqlDbType.NVarChar).Value = dtl(17).ToString
                            myCommand.Parameters.Add("CustomField4", SqlDbType.NVarChar).Value = dtl(18).ToString
                            myCommand.Parameters.Add("CustomField5", SqlDbType.NVarChar).Value = dtl(19).ToString
                            myCommand.Parameters.Add("CustomField6", SqlDbType.NVarChar).Value = dtl(20).ToString
                            myCommand.Parameters.Add("CustomField7", SqlDbType.NVarChar).Value = dtl(21).ToString
                            myCommand.Parameters.Add("CustomField8", SqlDbType.NVarChar).Value = dtl(22).ToString
                            myCommand.Parameters.Add("CustomField9", SqlDbType.NVarChar).Value = dtl(23).ToString
                            myCommand.Parameters.Add("CustomField10", SqlDbType.NVarChar).Value = dtl(24).ToString
                            myCommand.Parameters.Add("CustomField11", SqlDbType.NVarChar).Value = dtl(25).ToString
                            myCommand.Parameters.Add("CustomField12", SqlDbType.NVarChar).Value = dtl(26).ToString
                            myCommand.Parameters.Add("CustomField13", SqlDbType.NVarChar).Value = dtl(27).ToString
                            myCommand.Parameters.Add("CustomField14", SqlDbType.NVarChar).Value = dtl(28).ToString
                            myCommand.Parameters.Add("CustomField15", SqlDbType.NVarChar).Value = dtl(29).ToString
                            ' Positions are fixed. Adding or removing a column in the file shifts
                            ' every later index, so this order must follow the file's column
                            ' order.
                            myCommand.Parameters.Add("TaxCodeSupply", SqlDbType.NVarChar).Value = dtl(30).ToString
                            myCommand.Parameters.Add("TaxCodePurchase", SqlDbType.NVarChar).Value = dtl(31).ToString
                            myCommand.Parameters.Add("MatrixX", SqlDbType.NVarChar).Value = dtl(32).ToString
                            myCommand.Parameters.Add("MatrixY", SqlDbType.NVarChar).Value = dtl(33).ToString
                            myCommand.Parameters.Add("PackageSubItemCode", SqlDbType.NVarChar).Value = dtl(34).ToString
                            myCommand.Parameters.Add("PackageSubItemUOM", SqlDbType.NVarChar).Value = dtl(35).ToString
                            myCommand.Parameters.Add("PackageSubItemQuantity", SqlDbType.NVarChar).Value = dtl(36).ToString
                            ' Outlet is a single field of the item row. The
                            ' ALROVIKItemMasterOutlet table holds one row per item and outlet.
                            myCommand.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = dtl(37).ToString
                            myCommand.Parameters.Add("ItemType", SqlDbType.NVarChar).Value = dtl(38).ToString
                            myCommand.Parameters.Add("AllowSalesWithoutStocks", SqlDbType.NVarChar).Value = dtl(39).ToString
                            myCommand.Parameters.Add("EnableBatchControl", SqlDbType.NVarChar).Value = dtl(40).ToString
                            myCommand.Parameters.Add("Active", SqlDbType.NVarChar).Value = dtl(41).ToString
                            myCommand.Parameters.Add("AllowToReturn", SqlDbType.NVarChar).Value = dtl(42).ToString
                            myCommand.Parameters.Add("AllowFOC", SqlDbType.NVarChar).Value = dtl(43).ToString
                            myCommand.Parameters.Add("OpenPrice", SqlDbType.NVarChar).Value = dtl(44).ToString
                            myCommand.Parameters.Add("PublishToECommerce", SqlDbType.NVarChar).Value = dtl(45).ToString
                            myCommand.Parameters.Add("ReorderPoint", SqlDbType.NVarChar).Value = dtl(46).ToString
                            myCommand.Parameters.Add("Weight", SqlDbType.NVarChar).Value = dtl(47).ToString
                            myCommand.Parameters.Add("Height", SqlDbType.NVarChar).Value = dtl(48).ToString
                            myCommand.Parameters.Add("Length", SqlDbType.NVarChar).Value = dtl(49).ToString
                            myCommand.Parameters.Add("Width", SqlDbType.NVarChar).Value = dtl(50).ToString
                            myCommand.Parameters.Add("PointFactor", SqlDbType.NVarChar).Value = dtl(51).ToString
                            myCommand.Parameters.Add("DiscountRate", SqlDbType.NVarChar).Value = dtl(52).ToString
                            myCommand.Parameters.Add("ActivePrice", SqlDbType.NVarChar).Value = dtl(53).ToString
                            myCommand.Parameters.Add("Price1", SqlDbType.NVarChar).Value = dtl(54).ToString
                            myCommand.Parameters.Add("Price2", SqlDbType.NVarChar).Value = dtl(55).ToString
                            myCommand.Parameters.Add("Price3", SqlDbType.NVarChar).Value = dtl(56).ToString
                            myCommand.Parameters.Add("Price4", SqlDbType.NVarChar).Value = dtl(57).ToString
                            myCommand.Parameters.Add("Price5", SqlDbType.NVarChar).Value = dtl(58).ToString
                            myCommand.Parameters.Add("Price6", SqlDbType.NVarChar).Value = dtl(59).ToString
                            myCommand.Parameters.Add("Price7", SqlDbType.NVarChar).Value = dtl(60).ToString
                            ' The cost, commission and rate fields are passed as text just like
                            ' the descriptive fields. No number is parsed on this side.
                            myCommand.Parameters.Add("CustomCost", SqlDbType.NVarChar).Value = dtl(61).ToString
                            myCommand.Parameters.Add("Commission1", SqlDbType.NVarChar).Value = dtl(62).ToString
                            myCommand.Parameters.Add("CommissionRate1", SqlDbType.NVarChar).Value = dtl(63).ToString
                            myCommand.Parameters.Add("Commission2", SqlDbType.NVarChar).Value = dtl(64).ToString
                            myCommand.Parameters.Add("CommissionRate2", SqlDbType.NVarChar).Value = dtl(65).ToString
                            myCommand.Parameters.Add("Commission3", SqlDbType.NVarChar).Value = dtl(66).ToString
                            myCommand.Parameters.Add("CommissionRate3", SqlDbType.NVarChar).Value = dtl(67).ToString
                            myCommand.Parameters.Add("Commission4", SqlDbType.NVarChar).Value = dtl(68).ToString
                            myCommand.Parameters.Add("CommissionRate4", SqlDbType.NVarChar).Value = dtl(69).ToString
                            myCommand.Parameters.Add("DriverCommissionRate", SqlDbType.NVarChar).Value = dtl(70).ToString
                            myCommand.Parameters.Add("DriverCommissionPercent", SqlDbType.NVarChar).Value = dtl(71).ToString
                            myCommand.Parameters.Add("InstallerCommissionRate", SqlDbType.NVarChar).Value = dtl(72).ToString
                            myCommand.Parameters.Add("InstallerCommissionPercent", SqlDbType.NVarChar).Value = dtl(73).ToString
                            ' Barcode is a single field here. The ALROVIKItemMasterBarcode table
                            ' holds one row per item and barcode.
                            myCommand.Parameters.Add("Barcode", SqlDbType.NVarChar).Value = dtl(74).ToString
                            myCommand.Parameters.Add("ArticleNumber", SqlDbType.NVarChar).Value = dtl(75).ToString
                            myCommand.Parameters.Add("AllowReceipt", SqlDbType.NVarChar).Value = dtl(76).ToString
                            myCommand.Parameters.Add("Attribute", SqlDbType.NVarChar).Value = dtl(77).ToString
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync item master. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ' Same rename scheme as DownloadBrand, into itemMaster's Processed/<month>.
                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download item master. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Imports per-outlet prices from ItemLocationPrice_*.csv in the itemLocation folder. Each row
    ''' needs at least 9 fields: item code, outlet, then Price1 to Price7.
    ''' </summary>
    Private Sub DownloadItemLocation()
        Try
            lblProgress.Text = "Downloading location price..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            ' Location price files have their own folder and their own Error, Processing and
            ' Processed folders beneath it.
            FTPPath = FTPPathDownload & "itemLocation"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for location price files.
            FTPFilePattern = "ItemLocationPrice_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing location price..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateItemLocationAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            ' Item code and outlet come first. A row with fewer than nine fields
                            ' throws at the first missing index and is logged and skipped. All
                            ' values are cleaned by FormatCSVDelimeter and sent as text.
                            myCommand.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            myCommand.Parameters.Add("Price1", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(2).ToString)
                            myCommand.Parameters.Add("Price2", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(3).ToString)
                            myCommand.Parameters.Add("Price3", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(4).ToString)
                            myCommand.Parameters.Add("Price4", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(5).ToString)
                            myCommand.Parameters.Add("Price5", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(6).ToString)
                            myCommand.Parameters.Add("Price6", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(7).ToString)
                            myCommand.Parameters.Add("Price7", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(8).ToString)
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync location price. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                ' Same rename scheme as the other methods, into itemLocation's Processed/<month>.
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download location price. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Imports item average cost per outlet from ItemAverageCost_*.csv in the itemAverageCost
    ''' folder. Each row gives item code, outlet and cost in its first three fields.
    ''' </summary>
    Private Sub DownloadItemCost()
        Try
            lblProgress.Text = "Downloading cost..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            ' Average cost files are read from their own subfolder under the remote root.
            FTPPath = FTPPathDownload & "itemAverageCost"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for average cost files.
            FTPFilePattern = "ItemAverageCost_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            For Each fi In aryFi

                ProcessedFileName = String.Empty

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing cost..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateItemCostAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            myCommand.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            ' Cost is cleaned and sent as text. No numeric conversion happens on
                            ' this side, so an empty field goes in as an empty string.
                            myCommand.Parameters.Add("ItemCost", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(2).ToString)
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync cost. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                ' Same rename into the itemAverageCost month folder.
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download cost. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Imports closing stock quantities from ItemClosingStock_*.csv in the itemClosingStock folder.
    ''' On top of the DownloadBrand steps, it takes a document date from each file's name and sends
    ''' that date with every row of the file.
    ''' </summary>
    Private Sub DownloadItemClosing()
        Try
            lblProgress.Text = "Downloading closing..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            FTPPath = FTPPathDownload & "itemClosingStock"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for closing stock files. The date parsing below expects the name to end in
            ' an eight-digit yyyyMMdd part.
            FTPFilePattern = "ItemClosingStock_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            ' Holds the date applied to the rows of the current file. It is set again for every
            ' file, so one file's date never carries over to the next.
            Dim closeDate As Date = Now().Date
            Dim d As String()
            For Each fi In aryFi

                ProcessedFileName = String.Empty

                Try
                    closeDate = Now().Date
                    ' Splits the name on '_' and uses the last piece, so extra underscores earlier
                    ' in the name do not matter.
                    d = fi.Name.Split("_")
                    ' For a name ending in _yyyyMMdd.csv, the last piece is "yyyyMMdd.csv".
                    ' Characters 0-3 give the year, 4-5 the month and 6-7 the day, and the ".csv"
                    ' tail is ignored. Each substring is converted to Integer implicitly. A short
                    ' piece, non-digits or an impossible date makes this throw.
                    closeDate = New DateTime(d(d.Length - 1).Substring(0, 4), d(d.Length - 1).Substring(4, 2), d(d.Length - 1).Substring(6, 2))
                Catch ex As Exception
                    ' When the name cannot be read as a date, the file's rows are dated today. No
                    ' error is logged for this.
                    closeDate = Now().Date
                End Try

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing closing..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateItemClosingAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            myCommand.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            ' The quantity is cleaned and sent as text.
                            myCommand.Parameters.Add("ItemQuantity", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(2).ToString)
                            ' Every row of the file gets the same date. SqlDbType.Date sends only
                            ' the date part.
                            myCommand.Parameters.Add("DocumentDate", SqlDbType.Date).Value = closeDate
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync closing. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download closing. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Imports stock movement quantities from StockMovement_*.csv in the stockMovement folder. It
    ''' reads the document date from the file name as DownloadItemClosing does, and also sends a
    ''' decimal copy of the quantity.
    ''' </summary>
    Private Sub DownloadItemMovement()
        Try
            lblProgress.Text = "Downloading movement..."
            pbarMaster.Position = 0
            Application.DoEvents()

            FtpClient = New Ftp
            FtpClient.MaxDownloadSpeed = 0
            FtpClient.MaxUploadSpeed = 0
            FtpClient.Passive = True
            FtpClient.Timeout = 60000
            FtpClient.KeepAliveDuringTransfer = False
            FtpClient.KeepAliveInterval = 600
            FtpClient.TransferType = Atp.IO.FileTransferType.Binary
            FtpClient.Encoding = System.Text.Encoding.UTF8
            FtpClient.UseUtf8 = True

            FtpClient.Connect(FTPHost, FTPPort)
            FtpClient.Authenticate(FTPUserName, FTPPassword)
            FTPPath = FTPPathDownload & "stockMovement"

            If FtpClient.DirectoryExists(FTPPath) = False Then
                Exit Sub
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Error") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Error")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processing") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processing")
            End If

            If FtpClient.DirectoryExists(FTPPath & "/Processed") = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed")
            End If

            FTPPathProcess = FTPPath & "/Processing"
            ' Pattern for movement files. As with closing stock, the last '_' piece of the name
            ' carries the date.
            FTPFilePattern = "StockMovement_*.csv"

            curMonth = Now.ToString("yyyyMM")
            If FtpClient.DirectoryExists(FTPPath & "/Processed/" & curMonth) = False Then
                FtpClient.CreateDirectory(FTPPath & "/Processed/" & curMonth)
            End If

            Dim options = New TransferOptions(False, RecursionMode.Files, False, FTPFilePattern, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, False)

            FtpClient.MoveFiles(FTPPath, FTPPathProcess, options)
            Threading.Thread.Sleep(3000)

            FtpClient.DownloadFiles(FTPPathProcess, DownloadPath, FTPFilePattern)
            FtpClient.Disconnect()

            Dim aErrMsgList As New SmartAccErrMsgList

            Dim di As New IO.DirectoryInfo(DownloadPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles(FTPFilePattern, SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            Dim retstmt As String = ""

            Dim LineCnt As Int32 = 0

            Dim movementDate As Date = Now().Date
            Dim d As String()
            For Each fi In aryFi

                ProcessedFileName = String.Empty

                Try
                    movementDate = Now().Date
                    d = fi.Name.Split("_")
                    ' Same yyyyMMdd parse as in DownloadItemClosing. Any failure falls back to
                    ' today through the Catch below.
                    movementDate = New DateTime(d(d.Length - 1).Substring(0, 4), d(d.Length - 1).Substring(4, 2), d(d.Length - 1).Substring(6, 2))
                Catch ex As Exception
                    movementDate = Now().Date
                End Try

                LineCnt = 1

                Dim info As String() = IO.File.ReadAllLines(fi.FullName)
                pbarMaster.Properties.Maximum = info.Length - 1
                pbarMaster.Position = 0
                For Each row In info

                    If LineCnt = 1 Then
                        LineCnt += 1
                    Else
                        lblProgress.Text = "Processing movement..." & fi.Name & "..." & (LineCnt - 1).ToString & " of " & (info.Length - 1).ToString
                        pbarMaster.Position += 1
                        Windows.Forms.Application.DoEvents()
                        LineCnt += 1

                        Dim dtl As String() = row.Split(",")


                        If myConnection.State = ConnectionState.Closed Then
                            myConnection.Open()
                        End If

                        Try
                            Dim myCommand As New SqlCommand("pfALROVIK_IntegrateItemMovementAddNewUpdateExists", myConnection)

                            myCommand.CommandType = CommandType.StoredProcedure
                            myCommand.CommandTimeout = 600
                            myCommand.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(0).ToString)
                            myCommand.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(1).ToString)
                            ' The quantity is sent twice: here as the cleaned text, and below as a
                            ' decimal.
                            myCommand.Parameters.Add("ItemQuantity", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dtl(2).ToString)
                            myCommand.Parameters.Add("DocumentDate", SqlDbType.Date).Value = movementDate
                            ' Builds the decimal in three steps: FormatCSVDelimeter trims,
                            ' FormatCSVNumeric fills in a missing zero, and CDec parses with the
                            ' current culture. " .5 " becomes ".5", then "0.5", then 0.5. An empty
                            ' field becomes "0", then 0. Text such as "n/a" makes CDec throw, and
                            ' the row is logged and skipped.
                            myCommand.Parameters.Add("ItemQuantityActual", SqlDbType.Decimal).Value = CDec(FormatCSVNumeric(FormatCSVDelimeter(dtl(2).ToString)))
                            myCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to sync movement. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncStatus = SyncStatusEnum.Failed
                        End Try

                    End If

                Next

                ProcessedFileName = fi.Name & "Processed" & Now.ToString("yyyyMMddHHmmss") & fi.Extension

                FtpClient.Connect(FTPHost, FTPPort)
                FtpClient.Authenticate(FTPUserName, FTPPassword)
                ' Same rename into the stockMovement month folder.
                FtpClient.Rename(FTPPathProcess & "/" & fi.Name, FTPPath & "/Processed/" & curMonth & "/" & ProcessedFileName)
                FtpClient.Disconnect()
            Next
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to download movement. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            Try
                FtpClient.Disconnect()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Turns the comma token inside field values back into a comma: every "**#" becomes ",".
    ''' Whitespace at either end is then trimmed, so " Red**# Blue " returns "Red, Blue". An empty
    ''' string stays empty.
    ''' </summary>
    Private Function FormatCSVDelimeter(ByVal strValue As String) As String
        strValue = strValue.ToString.Replace("**#", ",")
        Return strValue.Trim()
    End Function

    ''' <summary>
    ''' Prepares a numeric field for CDec: an empty value becomes "0", and a value starting with "."
    ''' gets a leading zero, so ".25" becomes "0.25". Anything else, including "-.25" or non-numeric
    ''' text, is returned unchanged. The empty check comes first because strValue(0) on an empty
    ''' string would throw.
    ''' </summary>
    Private Function FormatCSVNumeric(ByVal strValue As String) As String

        If strValue.ToString = String.Empty Then
            strValue = "0"
        ElseIf strValue(0).ToString = "." Then
            strValue = "0" & strValue
        End If

        Return strValue

    End Function

    ''' <summary>
    ''' Returns the part before the first "-", cleaned by FormatCSVDelimeter. "A1 - Red" splits into
    ''' "A1 " and " Red", and "A1" is returned. A value with no "-" is returned whole after
    ''' cleaning.
    ''' </summary>
    Private Function FormatCSVSubstring(ByVal strValue As String) As String

        Dim pipeList() As String = strValue.ToString.Split("-")

        Return FormatCSVDelimeter(pipeList(0))

    End Function

    ''' <summary>
    ''' This creates the ALROVIK staging tables the import procedures write to. It runs at the
    ''' start of every sync.
    ''' </summary>
    Private Sub CreateIntegrationTable()

        ' Builds one T-SQL batch of seven guarded blocks, one per staging table. Each block
        ' creates its table only when no user table of that name exists, so later runs leave
        ' existing tables as they are. Changing a column list here only affects databases where
        ' the table does not exist yet.
        Dim sb As New StringBuilder

        sb.AppendLine("")
        ' The guard looks in dbo.sysobjects for an object of this name that has the IsUserTable
        ' property. BEGIN and End wrap the CREATE TABLE, the default constraint and the index, so
        ' they run only together.
        sb.AppendLine("If Not EXISTS(Select * from dbo.sysobjects where id = object_id(N'[ALROVIKItemMaster]')")
        sb.AppendLine("And OBJECTPROPERTY(id, N'IsUserTable') = 1) ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("SET ANSI_NULLS ON")
        sb.AppendLine("SET QUOTED_IDENTIFIER ON")
        ' The item master column names match the parameters DownloadItemMaster sends. Most are
        ' varchar(50); ItemName, Description, CustomField14, Outlet and Barcode are varchar(max).
        sb.AppendLine("CREATE TABLE [dbo].[ALROVIKItemMaster](")
        sb.AppendLine("[ItemCode] [varchar](50) NULL,")
        sb.AppendLine("[ItemName] [varchar](max) NULL,")
        sb.AppendLine("[Description] [varchar](max) NULL,")
        sb.AppendLine("[AlternateLookup] [varchar](50) NULL,")
        sb.AppendLine("[Department] [varchar](50) NULL,")
        sb.AppendLine("[Division] [varchar](50) NULL,")
        sb.AppendLine("[Group] [varchar](50) NULL,")
        sb.AppendLine("[Category] [varchar](50) NULL,")
        sb.AppendLine("[Color] [varchar](50) NULL,")
        sb.AppendLine("[Brand] [varchar](50) NULL,")
        sb.AppendLine("[Model] [varchar](50) NULL,")
        sb.AppendLine("[Size] [varchar](50) NULL,")
        sb.AppendLine("[Type] [varchar](50) NULL,")
        sb.AppendLine("[UnitOfMeasurement] [varchar](50) NULL,")
        sb.AppendLine("[PromotionGroup] [varchar](50) NULL,")
        sb.AppendLine("[CustomField1] [varchar](50) NULL,")
        sb.AppendLine("[CustomField2] [varchar](50) NULL,")
        sb.AppendLine("[CustomField3] [varchar](50) NULL,")
        sb.AppendLine("[CustomField4] [varchar](50) NULL,")
        sb.AppendLine("[CustomField5] [varchar](50) NULL,")
        sb.AppendLine("[CustomField6] [varchar](50) NULL,")
        sb.AppendLine("[CustomField7] [varchar](50) NULL,")
        sb.AppendLine("[CustomField8] [varchar](50) NULL,")
        sb.AppendLine("[CustomField9] [varchar](50) NULL,")
        sb.AppendLine("[CustomField10] [varchar](50) NULL,")
        sb.AppendLine("[CustomField11] [varchar](50) NULL,")
        sb.AppendLine("[CustomField12] [varchar](50) NULL,")
        sb.AppendLine("[CustomField13] [varchar](50) NULL,")
        sb.AppendLine("[CustomField14] [varchar](max) NULL,")
        sb.AppendLine("[CustomField15] [varchar](50) NULL,")
        sb.AppendLine("[TaxCodeSupply] [varchar](50) NULL,")
        sb.AppendLine("[TaxCodePurchase] [varchar](50) NULL,")
        sb.AppendLine("[MatrixX] [varchar](50) NULL,")
        sb.AppendLine("[MatrixY] [varchar](50) NULL,")
        sb.AppendLine("[PackageSubItemCode] [varchar](50) NULL,")
        sb.AppendLine("[PackageSubItemUOM] [varchar](50) NULL,")
        sb.AppendLine("[PackageSubItemQuantity] [varchar](50) NULL,")
        sb.AppendLine("[Outlet] [varchar](max) NULL,")
        sb.AppendLine("[ItemType] [varchar](50) NULL,")
        sb.AppendLine("[AllowSalesWithoutStocks] [varchar](50) NULL,")
        sb.AppendLine("[EnableBatchControl] [varchar](50) NULL,")
        sb.AppendLine("[Active] [varchar](50) NULL,")
        sb.AppendLine("[AllowToReturn] [varchar](50) NULL,")
        sb.AppendLine("[AllowFOC] [varchar](50) NULL,")
        sb.AppendLine("[OpenPrice] [varchar](50) NULL,")
        sb.AppendLine("[PublishToECommerce] [varchar](50) NULL,")
        sb.AppendLine("[ReorderPoint] [varchar](50) NULL,")
        sb.AppendLine("[Weight] [varchar](50) NULL,")
        sb.AppendLine("[Height] [varchar](50) NULL,")
        sb.AppendLine("[Length] [varchar](50) NULL,")
        sb.AppendLine("[Width] [varchar](50) NULL,")
        sb.AppendLine("[PointFactor] [varchar](50) NULL,")
        sb.AppendLine("[DiscountRate] [varchar](50) NULL,")
        sb.AppendLine("[ActivePrice] [varchar](50) NULL,")
        sb.AppendLine("[Price1] [varchar](50) NULL,")
        sb.AppendLine("[Price2] [varchar](50) NULL,")
        sb.AppendLine("[Price3] [varchar](50) NULL,")
        sb.AppendLine("[Price4] [varchar](50) NULL,")
        sb.AppendLine("[Price5] [varchar](50) NULL,")
        sb.AppendLine("[Price6] [varchar](50) NULL,")
        sb.AppendLine("[Price7] [varchar](50) NULL,")
        sb.AppendLine("[CustomCost] [varchar](50) NULL,")
        sb.AppendLine("[Commission1] [varchar](50) NULL,")
        sb.AppendLine("[CommissionRate1] [varchar](50) NULL,")
        sb.AppendLine("[Commission2] [varchar](50) NULL,")
        sb.AppendLine("[CommissionRate2] [varchar](50) NULL,")
        sb.AppendLine("[Commission3] [varchar](50) NULL,")
        sb.AppendLine("[CommissionRate3] [varchar](50) NULL,")
        sb.AppendLine("[Commission4] [varchar](50) NULL,")
        sb.AppendLine("[CommissionRate4] [varchar](50) NULL,")
        sb.AppendLine("[DriverCommissionRate] [varchar](50) NULL,")
        sb.AppendLine("[DriverCommissionPercent] [varchar](50) NULL,")
        sb.AppendLine("[InstallerCommissionRate] [varchar](50) NULL,")
        sb.AppendLine("[InstallerCommissionPercent] [varchar](50) NULL,")
        sb.AppendLine("[Barcode] [varchar](max) NULL,")
        sb.AppendLine("[ArticleNumber] [varchar](50) NULL,")
        sb.AppendLine("[AllowReceipt] [varchar](50) NULL,")
        sb.AppendLine("[Attribute] [varchar](50) NULL,")
        sb.AppendLine("[CreateDate] [DateTime] NULL,")
        sb.AppendLine("[EditDate] [DateTime] NULL,")
        ' Stamp is NOT NULL, and a default of 0 is added right after the table, so an insert that
        ' leaves out Stamp still succeeds.
        sb.AppendLine("[Stamp] [Int] Not NULL")
        sb.AppendLine(") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]")
        sb.AppendLine("ALTER TABLE [dbo].[ALROVIKItemMaster] ADD  CONSTRAINT [DF_ALROVIKItemMaster_Stamp]  DEFAULT ((0)) FOR [Stamp]")
        ' A nonclustered index on ItemCode. The table has no primary key or clustered index, so
        ' duplicate item codes are allowed at the table level.
        sb.AppendLine("CREATE NONCLUSTERED INDEX [IX_ALROVIKItemMaster_ItemCode] ON [dbo].[ALROVIKItemMaster]")
        sb.AppendLine("(")
        sb.AppendLine("[ItemCode] Asc")
        sb.AppendLine(")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]")
        sb.AppendLine("End")

        ' Item and outlet pairs stored as nvarchar(50), indexed on both columns. This table has no
        ' Stamp or date columns.
        sb.AppendLine("If Not EXISTS(select * from dbo.sysobjects where id = object_id(N'[ALROVIKItemMasterOutlet]')")
        sb.AppendLine("And OBJECTPROPERTY(id, N'IsUserTable') = 1) ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("SET ANSI_NULLS ON")
        sb.AppendLine("SET QUOTED_IDENTIFIER ON")
        sb.AppendLine("CREATE TABLE [dbo].[ALROVIKItemMasterOutlet](")
        sb.AppendLine("[ItemCode] [nvarchar](50) NULL,")
        sb.AppendLine("[Outlet] [nvarchar](50) NULL")
        sb.AppendLine(") ON [PRIMARY]")
        sb.AppendLine("CREATE NONCLUSTERED INDEX [IX_ALROVIKItemMasterOutlet] ON [dbo].[ALROVIKItemMasterOutlet]")
        sb.AppendLine("(")
        sb.AppendLine("[ItemCode] Asc,")
        sb.AppendLine("[Outlet] ASC")
        sb.AppendLine(")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]")
        sb.AppendLine("End")

        ' Item and barcode pairs stored as nvarchar(50), indexed on ItemCode only.
        sb.AppendLine("If Not EXISTS(select * from dbo.sysobjects where id = object_id(N'[ALROVIKItemMasterBarcode]')")
        sb.AppendLine("And OBJECTPROPERTY(id, N'IsUserTable') = 1) ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("SET ANSI_NULLS ON")
        sb.AppendLine("SET QUOTED_IDENTIFIER ON")
        sb.AppendLine("CREATE TABLE [dbo].[ALROVIKItemMasterBarcode](")
        sb.AppendLine("[ItemCode] [nvarchar](50) NULL,")
        sb.AppendLine("[Barcode] [nvarchar](50) NULL")
        sb.AppendLine(") ON [PRIMARY]")
        sb.AppendLine("CREATE NONCLUSTERED INDEX [IX_ALROVIKItemMasterBarcode_ItemCode] ON [dbo].[ALROVIKItemMasterBarcode]")
        sb.AppendLine("(")
        sb.AppendLine("[ItemCode] Asc")
        sb.AppendLine(")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]")
        sb.AppendLine("End")

        ' Per-outlet price staging with one column for each of the nine fields
        ' DownloadItemLocation sends, plus CreateDate, EditDate, ImportDate and Stamp. It is
        ' indexed on ItemCode and Outlet.
        sb.AppendLine("If Not EXISTS(select * from dbo.sysobjects where id = object_id(N'[ALROVIKItemLocation]')")
        sb.AppendLine("And OBJECTPROPERTY(id, N'IsUserTable') = 1) ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("SET ANSI_NULLS ON")
        sb.AppendLine("SET QUOTED_IDENTIFIER ON")
        sb.AppendLine("CREATE TABLE [dbo].[ALROVIKItemLocation](")
        sb.AppendLine("[ItemCode] [nvarchar](50) NULL,")
        sb.AppendLine("[Outlet] [nvarchar](50) NULL,")
        sb.AppendLine("[Price1] [nvarchar](50) NULL,")
        sb.AppendLine("[Price2] [nvarchar](50) NULL,")
        sb.AppendLine("[Price3] [nvarchar](50) NULL,")
        sb.AppendLine("[Price4] [nvarchar](50) NULL,")
        sb.AppendLine("[Price5] [nvarchar](50) NULL,")
        sb.AppendLine("[Price6] [nvarchar](50) NULL,")
        sb.AppendLine("[Price7] [nvarchar](50) NULL,")
        sb.AppendLine("[CreateDate] [DateTime] NULL,")
        sb.AppendLine("[EditDate] [DateTime] NULL,")
        sb.AppendLine("[ImportDate] [DateTime] NULL,")
        sb.AppendLine("[Stamp] [Int] Not NULL")
        sb.AppendLine(") ON [PRIMARY]")
        sb.AppendLine("ALTER TABLE [dbo].[ALROVIKItemLocation] ADD  CONSTRAINT [DF_ALROVIKItemLocation_Stamp]  DEFAULT ((0)) FOR [Stamp]")
        sb.AppendLine("CREATE NONCLUSTERED INDEX [IX_ALROVIKItemLocation] ON [dbo].[ALROVIKItemLocation]")
        sb.AppendLine("(")
        sb.AppendLine("[ItemCode] Asc,")
        sb.AppendLine("[Outlet] ASC")
        sb.AppendLine(")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]")
        sb.AppendLine("End")

        ' Closing stock staging. DocumentDate comes last, after Stamp, and receives the date taken
        ' from the closing file's name.
        sb.AppendLine("If Not EXISTS(select * from dbo.sysobjects where id = object_id(N'[ALROVIKItemClosing]')")
        sb.AppendLine("And OBJECTPROPERTY(id, N'IsUserTable') = 1) ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("SET ANSI_NULLS ON")
        sb.AppendLine("SET QUOTED_IDENTIFIER ON")
        sb.AppendLine("CREATE TABLE [dbo].[ALROVIKItemClosing](")
        sb.AppendLine("[ItemCode] [nvarchar](50) NULL,")
        sb.AppendLine("[Outlet] [nvarchar](50) NULL,")
        sb.AppendLine("[ItemQuantity] [nvarchar](50) NULL,")
        sb.AppendLine("[CreateDate] [DateTime] NULL,")
        sb.AppendLine("[EditDate] [DateTime] NULL,")
        sb.AppendLine("[Stamp] [Int] Not NULL,")
        sb.AppendLine("[DocumentDate] [DateTime] NULL")
        sb.AppendLine(") ON [PRIMARY]")
        sb.AppendLine("ALTER TABLE [dbo].[ALROVIKItemClosing] ADD  CONSTRAINT [DF_ALROVIKItemClosing_Stamp]  DEFAULT ((0)) FOR [Stamp]")
        sb.AppendLine("CREATE NONCLUSTERED INDEX [IX_ALROVIKItemClosing] ON [dbo].[ALROVIKItemClosing]")
        sb.AppendLine("(")
        sb.AppendLine("[ItemCode] Asc,")
        sb.AppendLine("[Outlet] ASC")
        sb.AppendLine(")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]")
        sb.AppendLine("End")

        ' Movement staging holds the quantity twice: as text in ItemQuantity and as NUMERIC(22,8)
        ' in ItemQuantityActual, the two forms DownloadItemMovement sends.
        sb.AppendLine("If Not EXISTS(select * from dbo.sysobjects where id = object_id(N'[ALROVIKItemMovement]')")
        sb.AppendLine("And OBJECTPROPERTY(id, N'IsUserTable') = 1) ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("SET ANSI_NULLS ON")
        sb.AppendLine("SET QUOTED_IDENTIFIER ON")
        sb.AppendLine("CREATE TABLE [dbo].[ALROVIKItemMovement](")
        sb.AppendLine("[ItemCode] [nvarchar](50) NULL,")
        sb.AppendLine("[Outlet] [nvarchar](50) NULL,")
        sb.AppendLine("[ItemQuantity] [nvarchar](50) NULL,")
        sb.AppendLine("[ItemQuantityActual] [NUMERIC](22,8) NULL,")
        sb.AppendLine("[CreateDate] [DateTime] NULL,")
        sb.AppendLine("[EditDate] [DateTime] NULL,")
        sb.AppendLine("[Stamp] [Int] Not NULL,")
        sb.AppendLine("[DocumentDate] [DateTime] NULL")
        sb.AppendLine(") ON [PRIMARY]")
        sb.AppendLine("ALTER TABLE [dbo].[ALROVIKItemMovement] ADD  CONSTRAINT [DF_ALROVIKItemMovement_Stamp]  DEFAULT ((0)) FOR [Stamp]")
        sb.AppendLine("CREATE NONCLUSTERED INDEX [IX_ALROVIKItemMovement] ON [dbo].[ALROVIKItemMovement]")
        sb.AppendLine("(")
        sb.AppendLine("[ItemCode] Asc,")
        sb.AppendLine("[Outlet] ASC")
        sb.AppendLine(")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]")
        sb.AppendLine("End")

        ' Average cost staging, with the cost kept as nvarchar text and indexed on ItemCode and
        ' Outlet.
        sb.AppendLine("If Not EXISTS(select * from dbo.sysobjects where id = object_id(N'[ALROVIKItemCost]')")
        sb.AppendLine("And OBJECTPROPERTY(id, N'IsUserTable') = 1) ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("SET ANSI_NULLS ON")
        sb.AppendLine("SET QUOTED_IDENTIFIER ON")
        sb.AppendLine("CREATE TABLE [dbo].[ALROVIKItemCost](")
        sb.AppendLine("[ItemCode] [nvarchar](50) NULL,")
        sb.AppendLine("[Outlet] [nvarchar](50) NULL,")
        sb.AppendLine("[ItemCost] [nvarchar](50) NULL,")
        sb.AppendLine("[CreateDate] [DateTime] NULL,")
        sb.AppendLine("[EditDate] [DateTime] NULL,")
        sb.AppendLine("[ImportDate] [DateTime] NULL,")
        sb.AppendLine("[Stamp] [Int] Not NULL")
        sb.AppendLine(") ON [PRIMARY]")
        sb.AppendLine("ALTER TABLE [dbo].[ALROVIKItemCost] ADD  CONSTRAINT [DF_ALROVIKItemCost_Stamp]  DEFAULT ((0)) FOR [Stamp]")
        sb.AppendLine("CREATE NONCLUSTERED INDEX [IX_ALROVIKItemCost] ON [dbo].[ALROVIKItemCost]")
        sb.AppendLine("(")
        sb.AppendLine("[ItemCode] Asc,")
        sb.AppendLine("[Outlet] ASC")
        sb.AppendLine(")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]")
        sb.AppendLine("End")

        ' Opens the shared connection if it is closed. DoSyncData has normally opened it already.
        If myConnection.State = ConnectionState.Closed Then
            myConnection.Open()
        End If

        ' Sends the whole batch as one text command with a 600 second timeout. Any error
        ' propagates to DoSyncData's handler, and no Download method runs in that case.
        Dim myCommand As New SqlCommand(sb.ToString, myConnection)
        myCommand.CommandType = CommandType.Text
        myCommand.CommandTimeout = 600
        myCommand.ExecuteNonQuery()

    End Sub

End Class
