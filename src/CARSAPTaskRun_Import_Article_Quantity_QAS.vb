' Fetches per-location article quantities from the inventory web service built on the
' CaringSAP_QAS_Quantity_EStore proxy types, writes them to AcCARArticleLocationBalance, and
' finishes with a single apply step across all locations. DoSyncData loops over
' GetLocationNonECOMMStoreList, issues one request per location for the span from the last sync
' date to the run start, and converts each reply with ToDataTable. The renamed and cleaned rows
' are merged into the manager's table and saved location by location, with a task-log entry per
' location under one shared timestamp. The first exception ends the run and goes into SyncErrorLog
' together with the current location, without being rethrown.
Imports System.Reflection
Imports SmartAccLibrary.CSMManager
Imports ValbeRo.CARSAPTaskBase
Imports ValbeRo.Global_Variable
Imports AuthKeyManagement

Public Class CARSAPTaskRun_Import_Article_Quantity_QAS
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_QUANTITY_QAS
    End Sub

    ''' <summary>
    ''' Calls the base DoSyncData, then imports location by location and applies the result once;
    ''' every failure stays inside this method and surfaces only through SyncErrorLog.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' One timestamp for the whole run; log entries differ only by intFileSequence, which grows
        ' by one per location.
        Dim strTaskLogTransDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intFileSequence As Integer = 0

        ' Kept outside the Try so the catch can name the location in progress.
        Dim strLocationID As String = String.Empty

        Try
            Dim myCMSManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            ' Proxy, request and transaction objects are created once and reused, each pass
            ' overwriting the fields set for the previous location.
            Dim WSSI_INVENTORY_STS_SYNC_OUT As New CaringSAP_QAS_Quantity_EStore.SI_Inventory_Status_Sync_OutService
            Dim DT_Inventory_Status_Req As New CaringSAP_QAS_Quantity_EStore.DT_Inventory_Status
            Dim DT_Inventory_StatusTransaction As New CaringSAP_QAS_Quantity_EStore.DT_Inventory_StatusTransaction

            Dim dateLastSync As Date = GetLastSyncDateByType()
            Dim dateNow As Date = Now

            ' Dates earlier than the year 2000 are treated as unusable and replaced by today's
            ' midnight, so the span then begins at 00:00:00 today.
            If dateLastSync < #1/1/2000# Then dateLastSync = Today

            Dim dtLocationNonECOMM As DataTable = GetLocationNonECOMMStoreList()

            Dim intTotalRow As Integer = 0
            Dim intTotalRowProgress As Integer = dtLocationNonECOMM.Rows.Count

            ' One progress step per location row.
            pbarMaster.Properties.Maximum = intTotalRowProgress
            pbarMaster.Position = 0

            For Each rowLocation As DataRow In dtLocationNonECOMM.Rows
                intTotalRow = intTotalRow + 1

                intFileSequence = intFileSequence + 1
                strLocationID = rowLocation("AcLocationID").ToString

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", strLocationID, intTotalRow.ToString("n0"), intTotalRowProgress.ToString("n0"))

                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' Pumps pending window messages so the progress label and bar repaint while the
                ' loop runs.
                Application.DoEvents()

                Dim arrLoc(1) As String
                arrLoc(0) = strLocationID

                ' Operation is always FULL and the span travels as yyyyMMddHHmmss text; 09:30:00,
                ' for example, ends the string in 093000.
                DT_Inventory_StatusTransaction.Operation = "FULL"
                DT_Inventory_StatusTransaction.DeltaTimeFrom = dateLastSync.ToString("yyyyMMddHHmmss")
                DT_Inventory_StatusTransaction.DeltaTimeTo = dateNow.ToString("yyyyMMddHHmmss")
                DT_Inventory_StatusTransaction.StoreList = arrLoc

                DT_Inventory_Status_Req.Transaction = DT_Inventory_StatusTransaction

                Dim netCred As Net.NetworkCredential
                Dim authCache As Net.CredentialCache

                authCache = New Net.CredentialCache
                ' Fresh Basic credentials for ServiceUrl, from ServiceUsername and the decrypted
                ' password, are attached to the proxy on each pass.
                netCred = New Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                authCache.Add(New Uri(ServiceUrl), "Basic", netCred)
                WSSI_INVENTORY_STS_SYNC_OUT.Credentials = authCache

                ' One synchronous call per location; if it throws, no later location is fetched
                ' and the apply step is skipped.
                Dim DT_Inventory_Status_Resp() As CaringSAP_QAS_Quantity_EStore.DT_Inventory_Status_ResponseResponse = WSSI_INVENTORY_STS_SYNC_OUT.SI_Inventory_Status_Sync_Out(DT_Inventory_Status_Req)

                If Not DT_Inventory_Status_Resp Is Nothing AndAlso DT_Inventory_Status_Resp.Length > 0 Then
                    ' The renames give AcStockID, AcLocationID and Quantity, matching the target
                    ' table so Merge aligns columns by name.
                    Dim dt_File As DataTable = ToDataTable(DT_Inventory_Status_Resp.ToList)

                    With dt_File
                        .Columns("ArticleCode").ColumnName = "AcStockID"
                        .Columns("Store").ColumnName = "AcLocationID"
                        .Columns("AvaiStockQty").ColumnName = "Quantity"

                    End With

                    ' The reply element count is logged as both the received and the saved total.
                    Dim intSAPTotalRecord As Integer = DT_Inventory_Status_Resp.Length

                    ' Clearing and accepting the manager's table leaves it empty, so the save
                    ' below handles this location's rows only.
                    myCMSManager.dtAcCARArticleLocationBalance.Clear()
                    myCMSManager.dtAcCARArticleLocationBalance.AcceptChanges()

                    ' The first row alone is checked: a DBNull article code there is read as a
                    ' reply carrying just a message, which is logged and nothing is saved.
                    If IsDBNull(dt_File.Rows(0)("AcStockID")) = False Then

                        ' Any status not in 01 to 05, or null, is rewritten to 05; 02 stays 02,
                        ' while 99 or a null becomes 05.
                        Dim rowsTemp As DataRow() = dt_File.Select("Status NOT IN ('01','02','03','04','05') OR Status IS NULL")
                        For Each row As DataRow In rowsTemp
                            row("Status") = "05"
                        Next
                        dt_File.AcceptChanges()

                        With myCMSManager.dtAcCARArticleLocationBalance
                            ' Set before Merge, so rows brought in without company or unit get
                            ' AcCompanyID and EA.
                            .Columns("AcCompanyID").DefaultValue = AcCompanyID
                            .Columns("AcStockUOMID").DefaultValue = "EA"
                            .Merge(dt_File)
                            ' These five reply-only columns are added by Merge and must be dropped
                            ' after each merge before saving.
                            .Columns.Remove("Message")
                            .Columns.Remove("ArticleInt")
                            .Columns.Remove("OpenSOQty")
                            .Columns.Remove("UnresUseQty")
                            .Columns.Remove("UnprocSalesQty")
                        End With

                        lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]", intSAPTotalRecord.ToString("n0"), strLocationID, intTotalRow.ToString("n0"), intTotalRowProgress.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        Dim strErrMsg As String = String.Empty

                        ' The manager reports failure through strErrMsg; throwing it stops the run
                        ' with this location recorded.
                        If myCMSManager.DoSaveToDatabase_AcCARArticleLocationBalance(strLocationID, strErrMsg) = False Then
                            Throw New Exception(strErrMsg)
                        End If

                        ' A successful save logs the reply count as both read and written.
                        AddToTaskLog(strTaskLogTransDateTime, intFileSequence, strLocationID, intSAPTotalRecord, intSAPTotalRecord, 0, String.Empty, String.Empty)
                    Else
                        ' For a message-only reply, zero records are reported and the reply's
                        ' first Message is logged and stored in the task log.
                        lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]", "0", strLocationID, intTotalRow.ToString("n0"), intTotalRowProgress.ToString("n0"))
                        DoAddLog(DT_Inventory_Status_Resp(0).Message)
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        AddToTaskLog(strTaskLogTransDateTime, intFileSequence, strLocationID, 0, 0, 0, DT_Inventory_Status_Resp(0).Message, String.Empty)
                    End If

                Else
                    ' A null or empty reply is still logged for the location, with zero counts.
                    AddToTaskLog(strTaskLogTransDateTime, intFileSequence, strLocationID, 0, 0, 0, String.Empty, String.Empty)
                End If

            Next

            lblProgress.Text = String.Format("Applying new or changes to AcMagentoProductBalanceLocation...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim strErrMsg2 As String = String.Empty

            ' Runs once after the loop, only when no location threw; the True argument is passed
            ' unchanged and a failure is logged, then thrown to the catch.
            If myCMSManager.DoSaveToDatabase_ApplyNewOrChanges_Magento_Quantity(True, strErrMsg2) = False Then
                DoAddLog(strErrMsg2)
                Throw New Exception(strErrMsg2)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' The error and the last location entered are appended to SyncErrorLog; the exception
            ' is not rethrown.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
            Application.DoEvents()
        End Try

    End Sub
    ''' <summary>
    ''' Converts a list into a DataTable named after T, one column per public instance property and
    ''' one row per item, using reflection for both.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim tblResult As New DataTable(GetType(T).Name)

        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop As PropertyInfo In Props

            ' Nullable property types are unwrapped to their underlying type because a DataColumn
            ' cannot hold a Nullable type; nulls become DBNull.
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)

            ' AvaiStockQty is always typed Decimal, so each value is converted to Decimal when the
            ' row is added.
            If prop.Name = "AvaiStockQty" Then
                tblResult.Columns.Add(prop.Name, GetType(Decimal))
            Else
                tblResult.Columns.Add(prop.Name, propType)
            End If
        Next

        For Each item As T In items
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                If Props(i).Name = "ArticleCode" Then
                    Dim strValue = CStr(Props(i).GetValue(item, Nothing))
                    ' Trims codes of 8 or more characters to their last 8, so 0000000000ABC12345
                    ' becomes ABC12345; shorter codes and Nothing are kept as they are.
                    If Not strValue Is Nothing AndAlso strValue.Length >= 8 Then
                        strValue = Right(strValue, 8)
                    End If

                    values(i) = strValue
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If

            Next
            ' Rows.Add is positional; it matches because values follow the Props order used for
            ' the columns.
            tblResult.Rows.Add(values)
        Next

        Return tblResult
    End Function
End Class
