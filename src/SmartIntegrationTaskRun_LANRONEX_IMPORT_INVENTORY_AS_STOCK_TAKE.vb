' Pulls stock balances for every location except TRS from an inventory service and feeds them into
' the stock-take tables. For each location, DoSyncData posts form values (method, date range,
' outlet) and deserializes the reply, keeping only items whose uom is "U". ToDataTable and
' DoRemoveUnwantedColumns then shape those items into rows like dtAcLANRONEXStockBalance. The rows
' are saved for the location and applied as stock changes through SmartIntegrationManager. A
' non-zero status only logs and moves on, but any error is rethrown up to the outer catch, which
' skips the remaining locations and ends the run as failed.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Specialized
Imports DevExpress.XtraEditors
Imports DevExpress.XtraExport.Helpers
Imports DevExpress.XtraSpreadsheet.Commands
Imports System.Data.OleDb
Imports System.Reflection

''' <summary>
''' Downloads stock balances for each outlet, stores them in AcLANRONEXStockBalance, and applies them
''' as stock-take changes.
''' </summary>
Public Class SmartIntegrationTaskRun_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE
    Inherits SmartIntegrationTaskBase
    Private myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        MyBase.New()
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE
    End Sub
    ''' <summary>
    ''' Processes one location at a time. The shared table is cleared before each location's rows
    ''' are merged, so it never mixes locations. SyncStatus becomes Success only when every location
    ''' finishes. An error at any step is logged where it happens, rethrown, logged again by the
    ''' enclosing catch, and finally written to SyncErrorLog with the location ID.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim vLogDate As String
        Dim vLogDateTime As DateTime = Now
        ' One timestamp for the whole run, shared by every task-log entry it writes.
        vLogDate = vLogDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vCounter As Integer = 0
        Dim vLocationID As String = String.Empty

        Try
            Dim myClsSmartIntegration As SmartIntegrationManager = New SmartIntegrationManager(myDBConnection.DBConnectionString)
            'required fields
            Dim vFromDateTime As DateTime = New DateTime(2000, 1, 1)
            ' The range runs from a fixed start in 2000 to 23:59:59 on the day after today, so
            ' stock recorded up to the end of tomorrow falls inside it.
            Dim vToDateTime As DateTime = New DateTime(Today.Year, Today.Month, Today.Day, 23, 59, 59).AddDays(1)

            Dim vLocationTable As DataTable = Me.GetLocationList
            Dim vRecordCount As Integer = 0
            Dim vCurrentIndex As Integer = 0

            ' Every location except the one with ID TRS is queried. An empty result skips the
            ' loop, and the run still ends as Success.
            Dim vAvailableRecords As DataRow() = vLocationTable.Select("AcLocationID <> 'TRS'")
            vCurrentIndex = 0
            vRecordCount = vAvailableRecords.Length

            'prepare the ProgressBar
            pbarMaster.Properties.Maximum = vRecordCount
            pbarMaster.Position = 0

            For Each ldrLocationRow As DataRow In vAvailableRecords
                vCurrentIndex = vCurrentIndex + 1
                vCounter = vCounter + 1

                vLocationID = ldrLocationRow("AcLocationID").ToString

                '2. Start Get the data from WS

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", vLocationID, vCurrentIndex.ToString("n0"), vRecordCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim vStoreLocationPartition As String() = New String(1) {vLocationID, Nothing}
                ' The dates are sent as "yyyy-MM-dd HH:mm:ss" text with method "date"; the object
                ' only holds the four form values built below.
                Dim vAPIRequest As SmartIntegration_LANRONEX_InventoryAPI_Request = New SmartIntegration_LANRONEX_InventoryAPI_Request With {.Method = "date", .FromDate = vFromDateTime.ToString("yyyy-MM-dd HH:mm:ss"), .ToDate = vToDateTime.ToString("yyyy-MM-dd HH:mm:ss"), .Outlet = vLocationID}
                Dim vDownloadURL As String = String.Format("{0}/Inventory", ServiceUrl)
                Dim vJsonSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings() With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore, .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore}
                Dim vResponseText As New System.Text.StringBuilder

                Try
                    ' SecurityProtocol is process-wide, so this choice of the system default TLS
                    ' version applies to every later connection.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
                    Dim vUri As String = ServiceUrl
                    Dim myCache As New CredentialCache()
                    Dim vBasicCredential As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                    ' Registered under the ServiceUrl root for the Basic scheme, the credential
                    ' matches the /Inventory URL by prefix.
                    myCache.Add(New Uri(vUri), "Basic", vBasicCredential)
                    Dim myClient = New SmartWebClientExtended(vDownloadURL)
                    Using (myClient)
                        myClient.Credentials = myCache

                        Dim vNameValueCollection As New NameValueCollection From {
                            {"method", vAPIRequest.Method},
                            {"fromdate", vAPIRequest.FromDate},
                            {"todate", vAPIRequest.ToDate},
                            {"outlet", vAPIRequest.Outlet}
                            }
                        ' Sends the four values as form fields rather than a JSON body; the raw
                        ' reply bytes are read as UTF-8 below.
                        Dim vByteResult As Byte() = myClient.UploadValues(vDownloadURL, "POST", vNameValueCollection)

                        Dim vStrResult As String
                        vStrResult = System.Text.Encoding.UTF8.GetString(vByteResult)

                        vResponseText.AppendLine(vStrResult)
                        vResponseText.AppendLine(String.Empty)
                        Try
                            Dim vAPIResponse As SmartIntegration_LANRONEX_InventoryAPI_Response = Nothing
                            ' Parses the reply untyped, turns it back into JSON text with
                            ' ToString, then parses it again as the typed response. Text that is
                            ' not JSON throws here and is handled by the catch below.
                            vAPIResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_InventoryAPI_Response)(Newtonsoft.Json.JsonConvert.DeserializeObject(vStrResult).ToString, vJsonSerializerSettings)
                            If vAPIResponse IsNot Nothing Then
                                ' Only status "0" loads stock. Any other status is treated as no
                                ' data for this location: it is logged, and the loop moves on
                                ' without failing the run.
                                If vAPIResponse.status.Equals("0") = True Then
                                    'Success.
                                    Dim vTotalStocks As Integer = (From X As SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items In vAPIResponse.data.items Where X.uom = "U").Count

                                    ' Stays at 1 and is passed to the task log next to the total.
                                    Dim vCurrentStockCounter As Integer = 1

                                    Dim vRetrievedData As DataTable = Me.ToDataTable(Of SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items)((From X As SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items In vAPIResponse.data.items Where X.uom = "U").ToList)
                                    ' Renames the columns to match dtAcLANRONEXStockBalance, because
                                    ' Merge matches columns by name. Each of these properties must
                                    ' exist on the item type, or the rename throws.
                                    vRetrievedData.Columns("stkno").ColumnName = "AcStockID"
                                    vRetrievedData.Columns("uom").ColumnName = "AcStockUOMID"
                                    vRetrievedData.Columns("uom_desc").ColumnName = "AcStockUOMDesc"
                                    vRetrievedData.Columns("packqty").ColumnName = "PackQty"
                                    vRetrievedData.Columns("onhandqty").ColumnName = "OnHandQty"

                                    ' Extra item properties are dropped because Merge, by default,
                                    ' adds unknown source columns to the target; without this step
                                    ' the target's schema would grow.
                                    DoRemoveUnwantedColumns(vRetrievedData)

                                    ' Clearing and then accepting changes removes the previous
                                    ' location's rows, so the save below sees only rows for
                                    ' vLocationID.
                                    myClsSmartIntegration.dtAcLANRONEXStockBalance.Clear()
                                    myClsSmartIntegration.dtAcLANRONEXStockBalance.AcceptChanges()

                                    With myClsSmartIntegration.dtAcLANRONEXStockBalance
                                        ' New rows created by Merge take these defaults for
                                        ' columns the item data does not provide, which tags each
                                        ' row with the company and the current location.
                                        .Columns("AcCompanyID").DefaultValue = AcCompanyID
                                        .Columns("AcLocationID").DefaultValue = vLocationID

                                        .Merge(vRetrievedData)
                                    End With

                                    lblProgress.Text = String.Format("Total records to be saved to database (AcLANRONEXStockBalance): {0} (Location: {1}) [{2}/{3} Locations]", vTotalStocks.ToString("n0"), vLocationID, vCurrentIndex.ToString("n0"), vRecordCount.ToString("n0"))
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim vErrorLog As String = String.Empty
                                    ' A failed save throws with the manager's error text; the
                                    ' catch below logs it and rethrows, which ends the whole run.
                                    If myClsSmartIntegration.DoSaveToDatabase_AcLANRONEXStockBalance(vLocationID, vErrorLog) = False Then
                                        Throw New Exception(vErrorLog)
                                    End If

                                    ' Written before the stock changes are applied, so a later
                                    ' failure in the apply step still leaves this entry for the
                                    ' location.
                                    AddToTaskLog(vLogDate, vCounter, vLocationID, vCurrentStockCounter, vTotalStocks, 0, String.Empty, String.Empty)

                                    'Update the Stocks
                                    lblProgress.Text = String.Format("Applying new or changes to stocks...")
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim vErrorMessage_Stocks As String = String.Empty
                                    ' Applies the saved balances for this location and company as
                                    ' stock changes. A False result fails the run, and the throw
                                    ' stops the remaining locations.
                                    If myClsSmartIntegration.DoSaveToDatabase_ApplyNewOrChanges_StocksBalance(vErrorMessage_Stocks, vLocationID, AcCompanyID) = False Then
                                        Me.SyncStatus = SyncStatusEnum.Failed
                                        Throw New Exception(vErrorMessage_Stocks)
                                    End If

                                Else
                                    'Failed to update. Message
                                    lblProgress.Text = String.Format("No records found. Status: {0} (Location: {1})", vAPIResponse.message, vLocationID)
                                    DoAddLog(lblProgress.Text)
                                    AddToTaskLog(vLogDate, vCounter, vLocationID, 0, 0, 0, vAPIResponse.message, String.Empty)
                                End If
                            Else
                                'No Data Retrieved.
                                lblProgress.Text = String.Format("Failed to get stock listing.")
                                DoAddLog(lblProgress.Text)
                                AddToTaskLog(vLogDate, vCounter, vLocationID, 0, 0, 0, String.Empty, String.Empty)
                                ' A Nothing response counts as a hard failure, unlike a non-zero
                                ' status.
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Throw New Exception(lblProgress.Text)
                            End If

                        Catch ex As Exception
                            ' Catches parse errors and also the throws from the save and apply
                            ' steps above. It logs and rethrows with the same message, so the
                            ' middle catch logs the failure a second time.
                            lblProgress.Text = String.Format("Failed to get stock listing. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)
                            AddToTaskLog(vLogDate, vCounter, vLocationID, 0, 0, 0, ex.Message, String.Empty)
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Throw New Exception(ex.Message)
                        End Try
                    End Using

                Catch ex As Exception
                    ' Also reached for network errors from UploadValues. Here the task-log entry
                    ' includes any response text collected, before the error is rethrown to the
                    ' outer catch.
                    vResponseText.AppendLine(ex.Message)

                    lblProgress.Text = String.Format("Failed to get stock listing. {0}", ex.Message)
                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(vLogDate, vCounter, vLocationID, 0, 0, 0, ex.Message, vResponseText.ToString)
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Throw New Exception(ex.Message)
                End Try

            Next

            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Reached only when every location finished without throwing.
            Me.SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            ' Records the message and the location being processed when the run stopped.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine($"Location ID: {vLocationID}")
            Application.DoEvents()
        End Try

    End Sub
    ''' <summary>
    ''' Removes the descriptive, pricing, supplier and classification fields of the items, which
    ''' play no part in the stock balance rows. Checking IndexOf first makes absent names harmless,
    ''' because Columns.Remove throws for a name the table does not have.
    ''' </summary>
    Private Sub DoRemoveUnwantedColumns(paramDataTable As DataTable)
        Dim vAllColumns As New List(Of String)
        vAllColumns.Add("description")
        vAllColumns.Add("description2")
        vAllColumns.Add("supplierno")
        vAllColumns.Add("supplier_name")
        vAllColumns.Add("dptno")
        vAllColumns.Add("dpt_name")
        vAllColumns.Add("clssno")
        vAllColumns.Add("clss_name")
        vAllColumns.Add("brandno")
        vAllColumns.Add("brand_name")
        vAllColumns.Add("nonactive")
        vAllColumns.Add("wgtitm")
        vAllColumns.Add("wgttype")
        vAllColumns.Add("consignment")
        vAllColumns.Add("taxcode")
        vAllColumns.Add("taxrate")
        vAllColumns.Add("retail_price")
        vAllColumns.Add("offer_price")
        vAllColumns.Add("startdate")
        vAllColumns.Add("enddate")
        vAllColumns.Add("mbr_price")
        vAllColumns.Add("mbr_startdate")
        vAllColumns.Add("mbr_enddate")
        vAllColumns.Add("barcode")
        vAllColumns.Add("imgUrl")

        For Each s As String In vAllColumns
            With paramDataTable
                If .Columns.IndexOf(s) >= 0 Then
                    .Columns.Remove(s)
                End If
            End With
        Next

    End Sub
    ''' <summary>
    ''' Builds a table named after T with one column per public instance property, unwrapping
    ''' Nullable(Of X) to X. The onhandqty and packqty columns, matched in any letter case, are
    ''' forced to Decimal. Values are copied unchanged in property order, one row per item.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
        For Each prop As PropertyInfo In Props
            Dim vPropType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If prop.Name.ToLower = "onhandqty" Or prop.Name.ToLower = "packqty" Then
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, vPropType)
            End If
        Next
        For Each item In items
            Dim values As Object() = New Object(Props.Length - 1) {}
            For i As Integer = 0 To Props.Length - 1
                'inserting property values to datatable rows
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            resultTable.Rows.Add(values)
        Next
        Return resultTable
    End Function
End Class
