Imports System.Net
Imports System.Web
Imports SmartAccLibrary.SmartWebClient
Imports Newtonsoft.Json
Imports System.Text
Imports System.Windows.Forms.ListViewItem

''' <summary>
''' Pulls each location's inventory from the service and keeps only items whose uom is "U". Those
''' items are loaded into SmartIntegrationManager's stock balance table, saved for that location,
''' and then applied to the stock balances.
''' </summary>
Public Class SmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE
    Inherits SmartIntegrationTaskBase

    Private myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE
    End Sub

    ''' <summary>
    ''' Locations are handled one at a time, each with its own request, table load and two database
    ''' saves. Unlike a per-item loop, any failure is rethrown up to the method's Catch, so the
    ''' remaining locations are skipped and the run ends as Failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim LogDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim LogCount As Integer = 0
        Dim xLocationID As String = String.Empty

        Try
            Dim SIM As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            ' The query window runs from a fixed start of 1 January 2000 to 23:59:59 tomorrow.
            ' That covers everything up to the end of today plus one more day.
            Dim dateFrom_Today = New Date(2000, 1, 1)
            Dim dateTo_Today = New Date(Today.Year, Today.Month, Today.Day, 23, 59, 59).AddDays(1)

            Dim DtLocationList As DataTable = GetLocationList()

            Dim counter As Integer = 0
            ' The same filter is used here and in the loop, so the count matches the number of
            ' iterations.
            Dim totalRecordCount As Integer = DtLocationList.Select("AcLocationID <> 'TRS'").Length

            pbarMaster.Properties.Maximum = totalRecordCount
            pbarMaster.Position = 0

            For Each dr As DataRow In DtLocationList.Select("AcLocationID <> 'TRS'")

                counter += 1
                LogCount += 1

                xLocationID = dr("AcLocationID").ToString

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", xLocationID, counter.ToString("n0"), totalRecordCount.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                Dim LocationList = New String() {xLocationID, Nothing}

                ' Both dates are sent in "yyyy-MM-dd HH:mm:ss" form, and the outlet is the current
                ' location ID.
                Dim TELRELORInventoryAPI_Request As New SmartIntegration_LANRONEX_InventoryAPI_Request With {
                    .Method = "date",
                    .FromDate = dateFrom_Today.ToString("yyyy-MM-dd HH:mm:ss"),
                    .ToDate = dateTo_Today.ToString("yyyy-MM-dd HH:mm:ss"),
                    .Outlet = xLocationID}

                Dim _serviceURL As String = String.Format("{0}/Inventory", ServiceUrl)

                Dim JSONSerializerSetting As New JsonSerializerSettings()
                JSONSerializerSetting.NullValueHandling = NullValueHandling.Ignore
                JSONSerializerSetting.MissingMemberHandling = MissingMemberHandling.Ignore

                Dim DebugLogInfo As New StringBuilder

                Try
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    Dim serviceBaseURL As String = ServiceUrl
                    Dim myCache As New CredentialCache()
                    Dim myCred As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                    myCache.Add(New Uri(serviceBaseURL), "Basic", myCred)

                    Using wc As New SmartWebClientExtended(_serviceURL)
                        wc.Credentials = myCache

                        ' The parameters are sent with UploadValues, as a form-encoded POST body,
                        ' not as JSON or a query string.
                        Dim qString As New Specialized.NameValueCollection
                        qString.Add("method", TELRELORInventoryAPI_Request.Method)
                        qString.Add("fromdate", TELRELORInventoryAPI_Request.FromDate)
                        qString.Add("todate", TELRELORInventoryAPI_Request.ToDate)
                        qString.Add("outlet", TELRELORInventoryAPI_Request.Outlet)

                        Dim responseArray As Byte() = wc.UploadValues(_serviceURL, "POST", qString)
                        Dim responseJSON As String = System.Text.Encoding.UTF8.GetString(responseArray)

                        DebugLogInfo.AppendLine(responseJSON)
                        DebugLogInfo.AppendLine(String.Empty)

                        Try

                            ' The reply goes through the same two-step parse as in the confirm
                            ' task. An empty reply makes _result.ToString throw, which the Catch
                            ' below turns into a failed run.
                            Dim _result = JsonConvert.DeserializeObject(responseJSON)
                            Dim apiResponseObject As SmartIntegration_LANRONEX_InventoryAPI_Response = Nothing
                            apiResponseObject = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_InventoryAPI_Response)(_result.ToString, JSONSerializerSetting)

                            If apiResponseObject IsNot Nothing Then

                                ' A non-zero status is treated as "no records". It is logged and
                                ' the loop moves on to the next location without marking a
                                ' failure.
                                If apiResponseObject.status.Equals("0") Then

                                    Dim SourceDataList As List(Of SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items) = apiResponseObject.data.items
                                    ' The count and the filtered list use the same uom = "U" test.
                                    ' TempRecordCount is therefore the number of rows handed to
                                    ' the database for this location.
                                    Dim TempRecordCount As Integer = SourceDataList.Where(Function(X) X.uom = "U").Count
                                    Dim currentCount As Integer = 1

                                    Dim FilteredList As List(Of SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items) =
                                    CType(apiResponseObject.data.items, List(Of SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items)).ToList.Where(Function(X) X.uom = "U").ToList

                                    ' The property names become column names here, and they are
                                    ' then renamed to the target table's names. Renaming fails if
                                    ' the reply type no longer has one of these properties.
                                    Dim xDataTable As DataTable = ToDataTable(Of SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items)(FilteredList)

                                    With xDataTable
                                        .Columns("stkno").ColumnName = "AcStockID"
                                        .Columns("uom").ColumnName = "AcStockUOMID"
                                        .Columns("uom_desc").ColumnName = "AcStockUOMDesc"

                                        .Columns("packqty").ColumnName = "PackQty"
                                        .Columns("onhandqty").ColumnName = "OnHandQty"
                                    End With

                                    ' DataTable.Merge adds any source column the target lacks by
                                    ' default, so the descriptive columns are dropped first to
                                    ' keep the target's schema unchanged.
                                    DoRemoveUnwantedColumns(xDataTable)

                                    With SIM
                                        'Clear
                                        .dtAcLANRONEXStockBalance.Clear()
                                        ' The shared table is emptied and committed before each
                                        ' location, so a location's save never carries rows from
                                        ' the previous one.
                                        .dtAcLANRONEXStockBalance.AcceptChanges()

                                        Dim DtTarget As DataTable = .dtAcLANRONEXStockBalance
                                        ' The merged rows have no company or location columns of
                                        ' their own, so these defaults fill them with the current
                                        ' company and location.
                                        DtTarget.Columns("AcCompanyID").DefaultValue = AcCompanyID
                                        DtTarget.Columns("AcLocationID").DefaultValue = xLocationID
                                        DtTarget.Merge(xDataTable)

                                        lblProgress.Text = String.Format("Total records to be saved to database (AcLANRONEXStockBalance): {0} (Location: {1}) [{2}/{3} Locations]", TempRecordCount.ToString("n0"), xLocationID, counter.ToString("n0"), totalRecordCount.ToString("n0"))
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim DebugErrMsgA As String = String.Empty
                                        ' A False return carries its reason in DebugErrMsgA. It is
                                        ' thrown so the run stops before anything is applied for
                                        ' this location.
                                        If .DoSaveToDatabase_AcLANRONEXStockBalance(xLocationID, DebugErrMsgA) = False Then
                                            Throw New Exception(DebugErrMsgA)
                                        End If

                                        ' A task-log entry is written only after the balance rows
                                        ' are saved, with TempRecordCount as the record total.
                                        AddToTaskLog(LogDate, LogCount, xLocationID, currentCount, TempRecordCount, 0, String.Empty, String.Empty)

                                        lblProgress.Text = String.Format("Applying new or changes to stocks...")
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim DebugErrMsgB As String = String.Empty
                                        ' This second step only runs after the balance rows for
                                        ' this location were saved.
                                        If .DoSaveToDatabase_ApplyNewOrChanges_StocksBalance(DebugErrMsgB, xLocationID, AcCompanyID) = False Then
                                            SyncStatus = SyncStatusEnum.Failed
                                            Throw New Exception(DebugErrMsgB)
                                        End If

                                    End With

                                Else
                                    lblProgress.Text = String.Format("No records found. Status: {0} (Location: {1})", apiResponseObject.message, xLocationID)
                                    DoAddLog(lblProgress.Text)
                                    AddToTaskLog(LogDate, LogCount, xLocationID, 0, 0, 0, apiResponseObject.message, String.Empty)

                                End If

                            Else
                                lblProgress.Text = String.Format("Failed to get stock listing.")
                                DoAddLog(lblProgress.Text)
                                AddToTaskLog(LogDate, LogCount, xLocationID, 0, 0, 0, String.Empty, String.Empty)

                                SyncStatus = SyncStatusEnum.Failed
                                ' This throw is caught by the handler just below, which logs again
                                ' and rethrows. The outer handler then logs once more and rethrows
                                ' to the method's Catch, so one failure yields several log lines.
                                Throw New Exception(lblProgress.Text)
                            End If

                        Catch ex As Exception
                            lblProgress.Text = String.Format("Failed to get stock listing. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            AddToTaskLog(LogDate, LogCount, xLocationID, 0, 0, 0, ex.Message, String.Empty)

                            SyncStatus = SyncStatusEnum.Failed
                            ' The exception is rewrapped with only its message, so the original
                            ' type and stack are not passed upward.
                            Throw New Exception(ex.Message)
                        End Try

                    End Using
                Catch ex As Exception
                    ' This collects errors from the request itself and from the inner handler's
                    ' rethrow. The reply text gathered so far is included in the task log.
                    DebugLogInfo.AppendLine(ex.Message)

                    lblProgress.Text = String.Format("Failed to get stock listing. {0}", ex.Message)
                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(LogDate, LogCount, xLocationID, 0, 0, 0, ex.Message, DebugLogInfo.ToString)

                    SyncStatus = SyncStatusEnum.Failed
                    ' Rethrowing here ends the location loop.
                    Throw New Exception(ex.Message)

                End Try

            Next

            lblProgress.Text = "Process completed."

            Application.DoEvents()

            ' The loop only completes when no location threw, so Success can be set without
            ' checking. Locations with a non-zero status still count as done.
            SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed

            SyncErrorLog.AppendLine(ex.Message)
            ' xLocationID holds the location being processed when the failure happened, or stays
            ' empty if it came before the loop.
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", xLocationID))

            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Drops product descriptive, pricing and image columns that the stock balance table does not
    ''' take. A name that is not present is skipped, so a reply without some of these fields does
    ''' not fail.
    ''' </summary>
    Private Sub DoRemoveUnwantedColumns(paramDataTable As DataTable)
        Dim columnsToRemove As New List(Of String) From {
            "description", "description2", "supplierno", "supplier_name", "dptno", "dpt_name", "clssno", "clss_name", "brandno", "brand_name", "nonactive",
            "wgtitm", "wgttype", "consignment", "taxcode", "taxrate", "retail_price", "offer_price", "startdate", "enddate", "mbr_price", "mbr_startdate",
            "mbr_enddate", "barcode", "imgUrl"
        }

        For Each colName As String In columnsToRemove
            If paramDataTable.Columns.IndexOf(colName) >= 0 Then
                paramDataTable.Columns.Remove(colName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same reflection mapping as in the confirm task, but here onhandqty and packqty, matched
    ''' without regard to case, are forced to Decimal columns, and no value is trimmed.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        'Get all the properties 
        Dim Props() As System.Reflection.PropertyInfo = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props
            'Defining type of data column gives proper data table 
            Dim columnType As Type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            'Setting column names as Property names
            If prop.Name.ToLower = "onhandqty" Or prop.Name.ToLower = "packqty" Then
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, columnType)
            End If

        Next
        For Each item As T In items
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                'inserting property values to datatable rows
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            resultTable.Rows.Add(values)
        Next
        Return resultTable
    End Function

End Class
