' Sends one delta inventory request per store location to a web service and stores the returned
' quantities in the database, then applies the accumulated changes in one closing step. DoSyncData
' fixes a time window from the last sync to now and uses it for every location. ToDataTable
' reshapes each reply into a DataTable, which is renamed, has its Status cleaned, and is merged
' into the manager's AcCARArticleLocationBalanceDelta table. That table is saved per location,
' with one task-log entry per location. The first exception stops all further locations and the
' closing step.
Imports System.Net

Imports System.Data.SqlClient
Imports System.Reflection
Imports DevExpress.XtraEditors
Imports ValbeRo.WelviDex_PROD_Quantity_EStore
Imports DevExpress.Data.Helpers
Imports System.ComponentModel

Public Class CARSAPTaskRun_Import_Article_Quantity_Delta_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlConnection

    Public Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_QUANTITY_DELTA_PROD
    End Sub

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim attempt_process_start_time As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim attempt_sequence_no As Integer = 0

        Dim current_location_id As String = String.Empty

        Try

            ' The single manager is shared across locations; its delta table acts as a
            ' per-location buffer.
            Dim myCaringManager As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim clnt As New CaringSAP_PROD_Quantity_EStore.SI_Inventory_Status_Sync_OutService() ' Create an instance of the web service
            Dim param1 As New CaringSAP_PROD_Quantity_EStore.DT_Inventory_Status()
            Dim rootTag As New CaringSAP_PROD_Quantity_EStore.DT_Inventory_StatusTransaction
            Dim results As CaringSAP_PROD_Quantity_EStore.DT_Inventory_Status_ResponseResponse()

            ' Both window ends are fixed before the loop, so changes made during the run fall
            ' outside this window.
            Dim LastDeltaSyncDateTime As Date = GetLastSyncDateByType()
            Dim CurrentDeltaSync As Date = Now
            ' If the stored last-sync time is before 2000 or unset, the window starts at midnight
            ' today.
            If LastDeltaSyncDateTime < #1/1/2000# Then LastDeltaSyncDateTime = Date.Today

            Dim dt_Locations As DataTable = GetLocationList()

            Dim currentProcessed As Integer = 0
            Dim maxProcessCount As Integer = dt_Locations.Rows.Count
            pbarMaster.Properties.Maximum = maxProcessCount
            pbarMaster.Position = 0
            For Each drStoreLocation As DataRow In dt_Locations.Rows
                currentProcessed += 1
                ' The sequence number counts locations in loop order, and the shared start-time
                ' string groups all of them into one run.
                attempt_sequence_no += 1
                current_location_id = drStoreLocation.Item("AcLocationID").ToString

                lblProgress.Text = $"Getting data for location: {current_location_id} [{currentProcessed.ToString("n0")}/{maxProcessCount.ToString("n0")} Locations]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()
                Dim stockArray(1) As String
                stockArray(0) = current_location_id
                rootTag.Operation = "DELTA"
                ' Both times are sent as 14-digit yyyyMMddHHmmss strings.
                rootTag.DeltaTimeFrom = LastDeltaSyncDateTime.ToString("yyyyMMddHHmmss")
                rootTag.DeltaTimeTo = CurrentDeltaSync.ToString("yyyyMMddHHmmss")
                rootTag.StoreList = stockArray

                param1.Transaction = rootTag

                ' Attach the necessary credentials to the web service client
                Dim netcred As New System.Net.CredentialCache
                ' New credentials are attached on every pass; Basic authentication applies to
                ' requests under the ServiceUrl prefix.
                netcred.Add(New System.Uri(ServiceUrl), "Basic", New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted))
                clnt.Credentials = netcred

                ' This is where we actually invoke the web service
                results = clnt.SI_Inventory_Status_Sync_Out(param1)

                ' For this particular web service, the result holds the stock quantity information
                If Not results Is Nothing AndAlso results.Length > 0 Then
                    ' Renaming to the buffer's column names lets Merge line up article, store and
                    ' quantity with existing columns.
                    Dim ds_Results As DataTable = ToDataTable(results.ToList())

                    With ds_Results
                        .Columns("ArticleCode").ColumnName = "AcStockID"
                        .Columns("Store").ColumnName = "AcLocationID"
                        .Columns("AvaiStockQty").ColumnName = "Quantity"
                    End With

                    Dim in_recs As Integer = results.Length
                    ' Clearing and committing the shared buffer keeps a previous location's rows
                    ' out of this save.
                    myCaringManager.dtAcCARArticleLocationBalanceDelta.Clear()
                    myCaringManager.dtAcCARArticleLocationBalanceDelta.AcceptChanges()

                    ' A DBNull article on the first row marks a reply that carries only a message,
                    ' because ToDataTable stores a Nothing code as DBNull.
                    If Not IsDBNull(ds_Results.Rows(0).Item("AcStockID")) Then

                        ' Statuses other than 01 to 05, and empty ones, are rewritten to "05"; for
                        ' example "00" becomes "05".
                        Dim drStatus() As DataRow = ds_Results.Select("Status NOT IN ('01','02','03','04','05') OR Status IS NULL")
                        For Each nRowStatus As DataRow In drStatus
                            nRowStatus.Item("Status") = "05"
                        Next
                        ' Rows reach the buffer as Unchanged, because Merge keeps each row's
                        ' state.
                        ds_Results.AcceptChanges()

                        With myCaringManager.dtAcCARArticleLocationBalanceDelta
                            ' These defaults supply company and unit values that the reply itself
                            ' does not contain.
                            .Columns("AcCompanyID").DefaultValue = AcCompanyID
                            .Columns("AcStockUOMID").DefaultValue = "EA"
                            ' Columns found only in the reply are added by Merge, so the removals
                            ' that follow drop them before saving.
                            .Merge(ds_Results)
                            .Columns.Remove("Message")
                            .Columns.Remove("ArticleInt")
                            .Columns.Remove("OpenSOQty")
                            .Columns.Remove("UnresUseQty")
                            .Columns.Remove("UnprocSalesQty")

                            lblProgress.Text = $"Total records to be saved to database (AcCARArticleLocationBalanceDelta): {in_recs.ToString("n0")} (Location: {current_location_id}) [{currentProcessed.ToString("n0")}/{maxProcessCount.ToString("n0")} Locations]"
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            Dim errMsg As String = String.Empty
                            ' If the save fails, the exception carries its message and ends the
                            ' whole run at this location.
                            If Not myCaringManager.DoSaveToDatabase_AcCARArticleLocationBalanceDelta(current_location_id, errMsg) Then
                                Throw New Exception(errMsg)
                            Else
                                ' The same reply count is logged as both the received and the
                                ' saved figure.
                                AddToTaskLog(attempt_process_start_time, attempt_sequence_no, current_location_id, in_recs, in_recs, 0, String.Empty, String.Empty)
                            End If
                        End With
                    Else
                        lblProgress.Text = $"Total records to be saved to database (AcCARArticleLocationBalanceDelta): {"0"} (Location: {current_location_id}) [{currentProcessed.ToString("n0")}/{maxProcessCount.ToString("n0")} Locations]"
                        ' For a message-only reply, just the first item's Message is logged.
                        DoAddLog(results(0).Message)
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                        AddToTaskLog(attempt_process_start_time, attempt_sequence_no, current_location_id, 0, 0, 0, results(0).Message, String.Empty)
                    End If
                Else
                    ' A Nothing or empty reply is still logged, with zero counts and no message.
                    AddToTaskLog(attempt_process_start_time, attempt_sequence_no, current_location_id, 0, 0, 0, String.Empty, String.Empty)
                End If
            Next

            lblProgress.Text = String.Format("Applying new or changes to AcMagentoProductBalanceLocation...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim errMsg2 As String = String.Empty
            ' This step runs once, after the loop, and covers what was saved for all locations;
            ' failure logs the message and rethrows.
            If Not myCaringManager.DoSaveToDatabase_ApplyNewOrChanges_Magento_Quantity(False, errMsg2) Then
                DoAddLog(errMsg2)
                Throw New Exception(errMsg2)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            ' Each failure is recorded with the location id current at the time of the exception.
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {current_location_id}")
            Application.DoEvents()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataTable named after T, with a column for each public instance property and a row
    ''' for each list item.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop As PropertyInfo In Props
            ' Nullable property types are unwrapped, since a DataColumn needs the plain value
            ' type.
            Dim colType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If prop.Name = "AvaiStockQty" Then
                ' AvaiStockQty is stored as Decimal whatever its property type, and Rows.Add
                ' converts the values.
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, colType)
            End If
        Next

        For Each item As T In items
            Dim values As Object() = New Object(Props.Length - 1) {}
            For i As Integer = 0 To Props.Length - 1
                ' Only ArticleCode is trimmed: 8 or more characters keep the last 8, so
                ' "ABC0012345678" becomes "12345678".
                If Props(i).Name = "ArticleCode" Then
                    Dim s As String = CStr(Props(i).GetValue(item, Nothing))
                    If s IsNot Nothing Then
                        If s.Length >= 8 Then
                            s = Microsoft.VisualBasic.Right(s, 8)
                        End If
                    End If
                    values(i) = s
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next

            ' Column order and value order both follow Props, so positions match.
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function


End Class
