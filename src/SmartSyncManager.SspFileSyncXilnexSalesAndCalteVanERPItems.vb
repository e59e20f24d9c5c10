' Runs three background sync jobs for the process manager. The first syncs Smart Storage Platform
' files for each active SSP store. The second uploads documents returned by a stored procedure to
' Xilnex, looping over active Xilnex stores. The third downloads CalteVanERP items for stores set
' to auto-download, then optionally runs stock-ID and barcode matching procedures. Each job reads
' its store setup table, loops over the rows and reports through the shared master progress bar,
' label and log, catching per-row failures so one bad store or document does not stop the rest.
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' Successes go only to DoAddLog; the returned string holds just the error messages, so an
    ''' empty result means a skipped run, no stores, or no failures.
    ''' </summary>
    Public Async Function DoProcess_SSP_FILE_SYNC() As Task(Of String)

        ' Guard against overlapping runs.
        If Threading.Interlocked.CompareExchange(_sspFileSyncRunning, 1, 0) <> 0 Then
            ' CompareExchange stores 1 only when the flag was 0, so a nonzero result means another
            ' run owns it; returning here, before the Try, keeps the Finally from clearing that
            ' run's flag.
            DoAddLog("SSP_FILE_SYNC is already running. Re-entrant call skipped.")
            Return String.Empty
        End If

        Dim paramWorkspaceLog As New System.Text.StringBuilder()

        Try

            ' The SSP library's shared connection string must be set before any store helper is
            ' created below.
            SmartStoragePlatform.SspDatabase.ConnectionString = FAcDBConnection.DBConnectionString

            Dim dtSSPStore As New DataTable()

            Using conn As New SqlConnection(FAcDBConnection.DBConnectionString)
                conn.Open()
                Using da = New SqlDataAdapter("SELECT AcSSPStoreID, AcCompanyID, AcSSPStoreDesc FROM AcSSPStore WHERE IsActive = 'Y' ORDER BY AcCompanyID", conn)
                    ' Allows the store query up to 300 seconds.
                    da.SelectCommand.CommandTimeout = 300
                    da.Fill(dtSSPStore)
                End Using
            End Using

            ' One progress step per store, advanced after each store whether it succeeded or
            ' failed.
            pbarMaster.Properties.Maximum = dtSSPStore.Rows.Count
            pbarMaster.Position = 0

            ' Returning inside the Try still runs the Finally, which releases the flag and fills
            ' the bar.
            If dtSSPStore.Rows.Count = 0 Then

                DoAddLog("No active Smart Storage Platform store is set up. Nothing to sync.")
                Return String.Empty

            End If

            For Each row As DataRow In dtSSPStore.Rows

                Dim AcSSPStoreID As String = row("AcSSPStoreID").ToString()
                Dim StoreDesc As String = row("AcSSPStoreDesc").ToString()
                Dim CoyID As String = row("AcCompanyID").ToString()

                Try

                    Using paramSSPSyncer = SmartStoragePlatform.SmartSSPUploadHelper.CreateForStore(AcSSPStoreID)
                        ' ConfigureAwait(True) resumes on the captured context, so when started
                        ' from the UI thread the log and progress bar updates after the await stay
                        ' on that thread.
                        Dim syncResult = Await paramSSPSyncer.SyncFilesAsync("PROCESS MANAGER").ConfigureAwait(True)

                        DoAddLog(String.Format("SSP file sync for {0} ({1}): {2}", CoyID, StoreDesc, syncResult.ToString()))

                        For Each changedFile In syncResult.ChangedFiles
                            DoAddLog("   changed: " & changedFile)
                        Next
                        For Each removedFile In syncResult.RemovedFiles
                            DoAddLog("   REMOVED: " & removedFile)
                        Next
                    End Using

                Catch ex As Exception

                    ' A failing store is recorded in both the returned log and the on-screen log,
                    ' and the loop continues with the next store.
                    Dim ErrorMessage As String = String.Format("SSP file sync failed for {0} ({1}): {2}", CoyID, StoreDesc, ex.Message)
                    paramWorkspaceLog.AppendLine(ErrorMessage)
                    DoAddLog(ErrorMessage)

                End Try

                pbarMaster.Position += 1
                Application.DoEvents()

            Next

        Catch ex As Exception

            ' Reached only for failures outside the per-store handler, such as the store query
            ' itself.
            paramWorkspaceLog.AppendLine("Unable to run the SSP file sync. Message: " & ex.Message)

        Finally
            ' Runs on every path after the flag was acquired, so a later call can start again even
            ' after an exception.
            Threading.Interlocked.Exchange(_sspFileSyncRunning, 0)

            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog("Process Completed")
            Application.DoEvents()
        End Try

        Return paramWorkspaceLog.ToString()

    End Function

    ''' <summary>
    ''' The body contains no Await, so it runs to completion on the caller's thread before the task
    ''' is returned; the result is either the success/error summary or a single error message.
    ''' </summary>
    Public Async Function DoProcess_XILNEX_Upload_Sales_Invoice(ByVal paramConnection As SqlConnection) As Task(Of String)

        Dim acConnection As SqlConnection = paramConnection
        Dim ProcessLog As String = ""

        Try

            Dim dtStore As New DataTable()

            Using da = New SqlDataAdapter("SELECT * FROM AcXilnexStore WHERE IsActive = 'Y'", acConnection)
                da.Fill(dtStore)
                Application.DoEvents()
            End Using

            If dtStore.Rows.Count = 0 Then
                ProcessLog = "No active stores found."
                DoAddLog(ProcessLog)
                Return ProcessLog
            End If

            Dim successCount As Integer = 0
            Dim errorCount As Integer = 0

            For Each rowStore As DataRow In dtStore.Rows

                Dim acStore As New SmartXilnexStore(rowStore)
                Dim xilnexManager As New Xilnex.SmartXilnexManager(acStore, paramConnection)
                ' The helper receives the label, progress bar and log control, so it can report
                ' progress on its own during an upload.
                Dim xilnexHelper As New Xilnex.SmartXilnexHelper(xilnexManager, lblProgress, pbarMaster, mmProcessLog)

                lblProgress.Text = "Getting ready documents..."
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim dtToUpload As New DataTable()
                Using da = New SqlDataAdapter("EXEC pfGetAcCSMPostCusCashSalesXilnex", acConnection)
                    da.Fill(dtToUpload)
                    Application.DoEvents()
                End Using

                ' Continue For moves to the next store without touching the progress bar.
                If dtToUpload.Rows.Count = 0 Then
                    DoAddLog("No documents ready for upload.")
                    Continue For
                End If

                ' The bar is rescaled for each store's batch, so it shows progress within the
                ' current store only.
                pbarMaster.Properties.Maximum = dtToUpload.Rows.Count
                pbarMaster.Position = 0

                For Each rowUpload As DataRow In dtToUpload.Rows

                    Dim DocumentNo As String = rowUpload("DocumentNo").ToString()

                    Try
                        lblProgress.Text = String.Format("Processing document: {0}", DocumentNo)
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' A False result and a thrown exception are both counted as errors.
                        Dim updated As Boolean = xilnexHelper.DoUploadSingleInvoiceToXilnex(rowUpload, acStore, acConnection)

                        If updated Then
                            successCount += 1
                            DoAddLog(String.Format("Uploaded: {0}", DocumentNo))
                        Else
                            errorCount += 1
                            DoAddLog(String.Format("Failed to upload: {0}", DocumentNo))
                        End If

                    Catch ex As Exception
                        errorCount += 1
                        DoAddLog(String.Format("Error processing {0}: {1}", DocumentNo, ex.Message))
                    End Try

                    pbarMaster.Position += 1
                    Application.DoEvents()

                Next

            Next

            ' Counts accumulate across all stores; for example, store A with 3 uploaded and 1
            ' failed, then store B with 2 uploaded, gives "Success: 5, Errors: 1".
            ProcessLog = String.Format("Upload complete. Success: {0}, Errors: {1}", successCount, errorCount)

        Catch ex As Exception

            ' An outer failure replaces the summary, so counts gathered before it are not
            ' returned.
            ProcessLog = "Error: " & ex.Message
            DoAddLog(ProcessLog)

        End Try

        ' The bar and label are reset after both success and outer failure, since this code sits
        ' after the Try.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return ProcessLog

    End Function

    ''' <summary>
    ''' The setup query runs outside any Try, so its failure faults the returned task; the result
    ''' otherwise holds only messages appended by this method or the batch helper.
    ''' </summary>
    Public Async Function DoProcess_Download_CalteVanERP_Items(ByVal paramConnection As SqlConnection) As Task(Of String)

        Dim acConnection As SqlConnection = paramConnection
        Dim dtSetup As New DataTable()
        Using da = New SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadItems = 'Y'", acConnection)
            da.Fill(dtSetup)
            Application.DoEvents()
        End Using

        Dim irow As Integer = 0
        Dim paramWorkspaceLog As New System.Text.StringBuilder()

        Do Until irow >= dtSetup.Rows.Count

            Dim dr As DataRow = dtSetup.Rows(irow)

            Dim acCalteVanERPStore As New SmartCalteVanERPStore(dr)
            Dim acCalteVanERPManager As New CalteVanERP.SmartCalteVanERPManager(acCalteVanERPStore, paramConnection)
            Dim acCalteVanERPHelper As New SmartCalteVanERPHelper(acCalteVanERPManager, lblProgress, pbarMaster)

            Dim ListOfOrder As New List(Of ValbeRo.CalteVanERP.POCO.GetOrderList_ResponseParam)
            Dim ListOfItemIDList As New List(Of String)

            Try

                Dim ListOfItem As New List(Of CalteVanERP.POCO.GetItemList_ResponseParam)
                ListOfItem = acCalteVanERPHelper.GetCalteVanERPItemList(acCalteVanERPStore)

                Dim totalItemList As Integer = 0
                For Each itemList In ListOfItem
                    ' Pages with no response are skipped; for example, pages of 50 and 20 items
                    ' give a bar maximum of 70 and 70 queued IDs.
                    If itemList IsNot Nothing AndAlso itemList.response IsNot Nothing Then
                        totalItemList += itemList.response.item_list.Length
                        For Each item In itemList.response.item_list
                            ListOfItemIDList.Add(item.item_id)
                        Next
                    End If
                Next

                pbarMaster.Properties.Maximum = totalItemList
                Application.DoEvents()
                ' The progress callback does nothing, so the bar's position is not moved by this
                ' method during the download.
                Dim downloadProgress = New Progress(Of Integer)(Sub(p) Return)
                ' The workspace log is passed in, so the helper can add its own messages to the
                ' text this method returns.
                Dim syncItem = Await acCalteVanERPHelper.BatchDownloadAndSaveItemByIDAsync(acCalteVanERPStore, ListOfItemIDList, downloadProgress, paramConnection, paramWorkspaceLog)

                ' Matching runs only after the batch download has finished; when both flags are
                ' "Y", stock-ID matching runs before barcode matching.
                If dr("IsMatchWithStockID").ToString() = "Y" Then

                    Dim cmd As New SqlCommand("pfMarketplaceCalteVanERPItemMatchStock", acConnection)

                    cmd.CommandType = CommandType.StoredProcedure
                    ' Ten minutes, i.e. 600 seconds, for the matching procedure.
                    cmd.CommandTimeout = 10 * 60

                    With cmd.Parameters
                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString())
                        .AddWithValue("AcCalteVanERPStoreID", acCalteVanERPStore.AcCalteVanERPStoreID)
                    End With

                    ' ExecuteNonQuery needs an open connection, and this method never opens
                    ' acConnection, so the caller must pass it already open.
                    cmd.ExecuteNonQuery()

                End If

                If dr("IsMatchWithBarcode").ToString() = "Y" Then

                    Dim cmd As New SqlCommand("pfMarketplaceCalteVanERPItemMatchBarcode", acConnection)

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 10 * 60

                    With cmd.Parameters
                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString())
                        .AddWithValue("AcCalteVanERPStoreID", acCalteVanERPStore.AcCalteVanERPStoreID)
                    End With

                    cmd.ExecuteNonQuery()

                End If

            Catch ex As Exception
                ' Any failure for this store is recorded and the loop still advances to the next
                ' setup row.
                paramWorkspaceLog.AppendLine(ex.Message)
            End Try

            irow = irow + 1

        Loop

        Return paramWorkspaceLog.ToString

    End Function

End Class
