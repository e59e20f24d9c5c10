' Pulls inventory for each location from the LANRONEX Inventory web service and stages it for the
' database. DoSyncData reads the location list. For each location it posts a date-window form
' request, parses the JSON reply, fills the manager's stock, barcode and image tables, saves them
' in that order and then asks the manager to apply new or changed stock for that location. The
' manager and its three tables are shared by all locations and are emptied before each reply is
' loaded. Any exception marks the run failed and ends the loop, and progress goes to the label,
' the log and the task log. ToDataTable is a separate reflection helper that turns a typed list
' into a DataTable.
Imports DevExpress.Spreadsheet
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Public Class SmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK
    Inherits SmartIntegrationTaskBase

    Dim myConnection As New SqlConnection

    ''' <summary>
    ''' Passes the trigger method straight to the base implementation with no extra work.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Sets the task identifier inherited from the base class, marking this instance as the
        ' stock-import task.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_IMPORT_STOCK
    End Sub

    ''' <summary>
    ''' Runs the whole import after the base setup. The outcome is reported through SyncStatus and
    ''' SyncErrorLog rather than by an exception, because the outermost Catch absorbs every
    ''' exception raised inside.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Captured once and passed to every task-log entry, so all locations of one run share the
        ' same start time.
        Dim LogStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Counts locations started, not stock items; each task-log call receives the running
        ' count.
        Dim LogTotalRecords As Integer = 0
        ' Holds the location being processed so the outermost Catch can report where the run
        ' stopped.
        Dim LogTransactionID As String = String.Empty
        Try
            ' One manager serves every location, so its staging tables carry over between
            ' iterations and have to be cleared for each reply below.
            Dim oImprtManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            ' The window runs from yesterday 00:00:00 to tomorrow 23:59:59, three calendar days,
            ' because pToDate is today's 23:59:59 plus one day.
            Dim pFromDate As Date = Today.AddDays(-1)
            Dim pToDate As Date = New Date(Today.Year, Today.Month, Today.Day, 23, 59, 59).AddDays(1)
            ' Keeps the start no earlier than the fixed floor; with a window taken from Today this
            ' only changes anything if the clock is far behind.
            If pFromDate < New Date(2000, 1, 1) Then
                pFromDate = New Date(2000, 1, 1)
            End If
            Dim dtLocations As DataTable = GetLocationList()
            Dim currentLoaction As Integer = 0
            Dim totalLocation As Integer = dtLocations.Rows.Count
            ' The bar gets one step per location.
            pbarMaster.Properties.Maximum = totalLocation
            pbarMaster.Position = 0
            For Each drLocation As DataRow In dtLocations.Rows
                currentLoaction += 1
                LogTotalRecords += 1

                Dim xLocationID As String = drLocation("AcLocationID").ToString
                LogTransactionID = xLocationID
                lblProgress.Text = $"Getting data for location: {xLocationID} [{currentLoaction.ToString("n0")}/{totalLocation.ToString("n0")} Locations]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and bar while this long loop runs on the UI
                ' thread.
                Application.DoEvents()

                Dim pLocation(1) As String
                pLocation(0) = xLocationID

                ' The object only carries values; the service is called with a form-encoded POST
                ' built from them further down, not with a JSON body.
                Dim apiRequest As New SmartIntegration_LANRONEX_InventoryAPI_Request With {
                    .Method = "date",
                    .FromDate = pFromDate.ToString("yyyy-MM-dd HH:mm:ss"),
                    .ToDate = pToDate.ToString("yyyy-MM-dd HH:mm:ss"),
                    .Outlet = xLocationID
                }

                Dim apiUrl As String = $"{ServiceUrl}/Inventory"

                ' Nulls and unknown reply members are ignored, so extra or absent fields from the
                ' service do not fail deserialization.
                Dim jsonDownloadSettings = New JsonSerializerSettings With {
                    .NullValueHandling = NullValueHandling.Ignore,
                    .MissingMemberHandling = MissingMemberHandling.Ignore
                }

                ' Collects raw replies and error text; it reaches the task log only through the
                ' Catch that wraps this location's request.
                Dim responseLog = New Text.StringBuilder

                ' TLS 1.2 is set on ServicePointManager, which is process-wide and affects every
                ' later connection in this process, not just this client.
                Try
                    '  SecurityProtocolType enumeration to ensure TLS 1.2 is enabled (if needed)
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    ' Define your URL
                    Dim strUrl As String = ServiceUrl
                    ' Create a CredentialCache and add the credentials for the specified URL
                    Dim credentialCache = New CredentialCache()
                    Dim networkCredential = New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                    ' Registered for the base URL with the Basic scheme; CredentialCache matches
                    ' by URI prefix, so the Inventory endpoint under that base picks these
                    ' credentials up.
                    credentialCache.Add(New Uri(strUrl), "Basic", networkCredential)

                    Using client = New SmartWebClientExtended(apiUrl)
                        ' Assign the CredentialCache to the client
                        client.Credentials = credentialCache

                        ' Prepare the POST data
                        Dim postData = New Specialized.NameValueCollection()
                        postData.Add("method", apiRequest.Method)
                        postData.Add("fromdate", apiRequest.FromDate)
                        postData.Add("todate", apiRequest.ToDate)
                        postData.Add("outlet", apiRequest.Outlet)

                        ' Sends the four fields as an application/x-www-form-urlencoded POST and
                        ' returns the raw body bytes; an HTTP error throws here, before the inner
                        ' Try, and goes to the Catch that wraps the request.
                        Dim responseData As Byte() = client.UploadValues(apiUrl, "POST", postData)

                        ' Convert the response to a string
                        Dim responseString = System.Text.Encoding.UTF8.GetString(responseData)

                        ' Keep the response for the log
                        responseLog.AppendLine(responseString)
                        responseLog.AppendLine(String.Empty)

                        ' Cleared because the manager is reused across locations; without this,
                        ' rows from the previous location would be saved again with this one.
                        oImprtManager.dtAcLANRONEXStock.Clear()
                        oImprtManager.dtAcLANRONEXStockBarcode.Clear()
                        oImprtManager.dtAcLANRONEXStockImage.Clear()

                        ' Commits the table state so the freshly cleared tables hold no pending
                        ' row changes before new rows are added.
                        oImprtManager.dtAcLANRONEXStock.AcceptChanges()
                        oImprtManager.dtAcLANRONEXStockBarcode.AcceptChanges()
                        oImprtManager.dtAcLANRONEXStockImage.AcceptChanges()

                        Try
                            Dim apiResponse As SmartIntegration_LANRONEX_InventoryAPI_Response = Nothing
                            ' Parses twice. The first pass yields a JSON token whose ToString is
                            ' the inner text when the service returns a JSON-encoded string, or
                            ' the JSON text itself when it returns an object, so both reply shapes
                            ' reach the typed deserializer.
                            apiResponse = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_InventoryAPI_Response)(JsonConvert.DeserializeObject(responseString).ToString, jsonDownloadSettings)
                            If apiResponse IsNot Nothing Then

                                ' Status "0" is the only success path; any other status is logged
                                ' with its message as an empty result, and the location still goes
                                ' on to the apply-changes step.
                                If apiResponse.status.Equals("0") = True Then
                                    Dim transactionCount As Integer = apiResponse.data.items.Count
                                    Dim currentCount As Integer = 1
                                    For Each recItems As SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items In apiResponse.data.items
                                        lblProgress.Text = $"Getting data stock: [Record {currentCount.ToString}/{transactionCount.ToString}] {recItems.stkno} - description: {recItems.description} "
                                        DoAddLog(lblProgress.Text)

                                        ' Stored in place of any empty date field; the same
                                        ' minimum date is used for all four date columns.
                                        Dim defaultDate As DateTime = SmartLib.SmartMinDate()

                                        Dim drStock = oImprtManager.dtAcLANRONEXStock.NewRow
                                        drStock("AcStockID") = recItems.stkno
                                        drStock("StockDescription1") = recItems.description
                                        drStock("StockDescription2") = recItems.description2
                                        drStock("OnHandQty") = recItems.onhandqty
                                        drStock("AcStockUOMID") = recItems.uom
                                        drStock("AcStockUOMDesc") = recItems.uom_desc
                                        drStock("PackQty") = recItems.packqty
                                        drStock("AcSupplierID") = recItems.supplierno
                                        drStock("AcSupplierName") = recItems.supplier_name
                                        drStock("DptNo") = recItems.dptno
                                        drStock("Dpt_Name") = recItems.dpt_name
                                        drStock("ClssNo") = recItems.clssno
                                        drStock("Clss_Name") = recItems.clss_name
                                        ' In VB a Nothing string compares equal to String.Empty,
                                        ' so both missing and empty brand values become "NA"; the
                                        ' same holds for the empty checks below.
                                        If recItems.brandno <> String.Empty Then
                                            drStock("AcStockBrandID") = recItems.brandno
                                        Else
                                            drStock("AcStockBrandID") = "NA"
                                        End If
                                        If recItems.brand_name <> String.Empty Then
                                            drStock("AcStockBrandDesc") = recItems.brand_name
                                        Else
                                            drStock("AcStockBrandDesc") = "NA"
                                        End If
                                        drStock("NonActive") = recItems.nonactive
                                        drStock("WgtItm") = recItems.wgtitm
                                        drStock("WgtType") = recItems.wgttype
                                        drStock("Consignment") = recItems.consignment
                                        drStock("TaxCode") = recItems.taxcode

                                        ' An empty or missing rate stores 0. Non-empty text is
                                        ' converted, and text that cannot be converted throws,
                                        ' which fails this location and the run through the Catch
                                        ' below.
                                        If recItems.taxrate <> String.Empty Then
                                            drStock("TaxRate") = Convert.ToDecimal(recItems.taxrate)
                                        Else
                                            drStock("TaxRate") = 0
                                        End If

                                        drStock("Retail_Price") = recItems.retail_price
                                        If recItems.offer_price <> String.Empty Then
                                            drStock("Offer_Price") = Convert.ToDecimal(recItems.offer_price)
                                        Else
                                            drStock("Offer_Price") = 0
                                        End If

                                        ' The four date fields follow one pattern: text is
                                        ' converted with Convert.ToDateTime, and empty or missing
                                        ' text gets the minimum date.
                                        If recItems.startdate <> String.Empty Then
                                            drStock("StartDate") = Convert.ToDateTime(recItems.startdate)
                                        Else
                                            drStock("StartDate") = defaultDate
                                        End If
                                        If recItems.enddate <> String.Empty Then
                                            drStock("EndDate") = Convert.ToDateTime(recItems.enddate)
                                        Else
                                            drStock("EndDate") = defaultDate
                                        End If

                                        If recItems.mbr_price <> String.Empty Then
                                            drStock("Mbr_Price") = Convert.ToDecimal(recItems.mbr_price)
                                        Else
                                            drStock("Mbr_Price") = 0
                                        End If
                                        If recItems.mbr_startdate <> String.Empty Then
                                            drStock("Mbr_StartDate") = Convert.ToDateTime(recItems.mbr_startdate)
                                        Else
                                            drStock("Mbr_StartDate") = defaultDate
                                        End If
                                        If recItems.mbr_enddate <> String.Empty Then
                                            drStock("Mbr_EndDate") = Convert.ToDateTime(recItems.mbr_enddate)
                                        Else
                                            drStock("Mbr_EndDate") = defaultDate
                                        End If

                                        ' Location and company are stamped on every row so the
                                        ' save calls, which take the location ID, can work per
                                        ' location.
                                        drStock("AcLocationID") = xLocationID
                                        drStock("AcCompanyID") = AcCompanyID
                                        oImprtManager.dtAcLANRONEXStock.Rows.Add(drStock)

                                        'Import barcode(s)
                                        For Each itemBarcode As String In recItems.barcode
                                            Dim pBarcode As String = itemBarcode
                                            ' Find needs a primary key on stock, UOM and barcode,
                                            ' in that order; a barcode repeated for the same stock
                                            ' and UOM is added only once.
                                            Dim drFoundBarcode As DataRow = oImprtManager.dtAcLANRONEXStockBarcode.Rows.Find(New String() {recItems.stkno, recItems.uom, pBarcode})
                                            If drFoundBarcode Is Nothing Then
                                                drFoundBarcode = oImprtManager.dtAcLANRONEXStockBarcode.NewRow
                                                drFoundBarcode("AcStockID") = recItems.stkno
                                                drFoundBarcode("AcStockUOMID") = recItems.uom
                                                drFoundBarcode("StockBarcode") = pBarcode
                                                drFoundBarcode("AcLocationID") = xLocationID
                                                drFoundBarcode("AcCompanyID") = AcCompanyID
                                                oImprtManager.dtAcLANRONEXStockBarcode.Rows.Add(drFoundBarcode)

                                            End If
                                        Next

                                        'Import image(s)
                                        Dim imgItemNo As Integer = 1
                                        ' ItemNo counts only non-empty URLs: for URLs a, empty, b
                                        ' the rows get 1 and 2. The number still advances when a
                                        ' download fails, so if a fails only b is stored, with
                                        ' ItemNo 2.
                                        For Each itemImgUrl As String In recItems.imgUrl
                                            Dim pImageUrl As String = itemImgUrl
                                            If Not String.IsNullOrEmpty(pImageUrl) Then
                                                ' An existing row with this stock, UOM and number is
                                                ' kept, and nothing is downloaded for it.
                                                Dim drFoundStockImage As DataRow = oImprtManager.dtAcLANRONEXStockImage.Rows.Find(New String() {recItems.stkno, recItems.uom, CStr(imgItemNo)})
                                                If drFoundStockImage Is Nothing Then
                                                    Dim url As String = pImageUrl
                                                    Try
                                                        Dim data As Byte() = Nothing
                                                        Using oWebClient As New SmartWebClientExtended(url)
                                                            ' Image bytes are fetched synchronously, one URL at
                                                            ' a time, inside the item loop, so large image sets
                                                            ' slow each location directly.
                                                            data = oWebClient.DownloadData(url)

                                                        End Using

                                                        drFoundStockImage = oImprtManager.dtAcLANRONEXStockImage.NewRow
                                                        drFoundStockImage("AcStockID") = recItems.stkno
                                                        drFoundStockImage("AcStockUOMID") = recItems.uom
                                                        drFoundStockImage("ItemNo") = imgItemNo
                                                        drFoundStockImage("ImageUrl") = url
                                                        If data IsNot Nothing Then
                                                            drFoundStockImage("StockImage") = data
                                                        Else
                                                            drFoundStockImage("StockImage") = DBNull.Value
                                                        End If
                                                        drFoundStockImage("AcLocationID") = xLocationID
                                                        drFoundStockImage("AcCompanyID") = AcCompanyID
                                                        oImprtManager.dtAcLANRONEXStockImage.Rows.Add(drFoundStockImage)
                                                    Catch ex As Exception
                                                        ' A failed download is only logged; the stock row,
                                                        ' its barcodes and the remaining images carry on.
                                                        lblProgress.Text = $"Failed to download image: {url} "
                                                        DoAddLog(lblProgress.Text)
                                                    End Try
                                                End If

                                                imgItemNo += 1
                                            End If
                                        Next

                                        ' Starts at 1 and rises after each item, so currentCount -
                                        ' 1 is the number processed: three items leave it at 4 and
                                        ' the task log gets 3.
                                        currentCount += 1
                                    Next
                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStock): {transactionCount.ToString("n0")} (Location: {xLocationID}) [{currentLoaction.ToString("n0")}/{totalLocation.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim errMsg As String = String.Empty
                                    ' Saves run stock, then barcodes, then images; a False result
                                    ' skips the later saves, and its message is rethrown to fail
                                    ' the location.
                                    If oImprtManager.DoSaveToDatabase_AcLANRONEXStock(xLocationID, errMsg) = False Then
                                        Throw New Exception(errMsg)
                                    End If

                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStockBarcode): {oImprtManager.dtAcLANRONEXStockBarcode.Rows.Count.ToString("n0")} (Location: {xLocationID}) [{currentLoaction.ToString("n0")}/{totalLocation.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim errMsg_AcLANRONEXStockBarcode As String = String.Empty
                                    If oImprtManager.DoSaveToDatabase_AcLANRONEXStockBarcode(xLocationID, errMsg_AcLANRONEXStockBarcode) = False Then
                                        Throw New Exception(errMsg_AcLANRONEXStockBarcode)
                                    End If

                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStockImage): {oImprtManager.dtAcLANRONEXStockImage.Rows.Count.ToString("n0")} (Location: {xLocationID}) [{currentLoaction.ToString("n0")}/{totalLocation.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim errMsg_AcLANRONEXStockImage As String = String.Empty
                                    If oImprtManager.DoSaveToDatabase_AcLANRONEXStockImage(xLocationID, errMsg_AcLANRONEXStockImage) = False Then
                                        Throw New Exception(errMsg_AcLANRONEXStockImage)
                                    End If

                                    AddToTaskLog(LogStartTime, LogTotalRecords, xLocationID, currentCount - 1, transactionCount, 0, String.Empty, String.Empty)
                                Else
                                    lblProgress.Text = $"No records found. Status: {apiResponse.message} (Location: {xLocationID})"
                                    DoAddLog(lblProgress.Text)
                                    AddToTaskLog(LogStartTime, LogTotalRecords, xLocationID, 0, 0, 0, apiResponse.message, String.Empty)
                                End If
                            Else
                                lblProgress.Text = $"Failed to get stock listing."
                                DoAddLog(lblProgress.Text)
                                AddToTaskLog(LogStartTime, LogTotalRecords, xLocationID, 0, 0, 0, String.Empty, String.Empty)
                                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                                ' A null reply is turned into an exception so it takes the same
                                ' Catch path and stops the run.
                                Throw New Exception(lblProgress.Text)
                            End If
                        Catch ex As Exception
                            ' Failures in parsing, staging or saving are logged here and rethrown;
                            ' the Catch around the request then logs them again with the collected
                            ' reply text.
                            lblProgress.Text = $"Failed to get stock listing. {ex.Message}"
                            DoAddLog(lblProgress.Text)
                            AddToTaskLog(LogStartTime, LogTotalRecords, xLocationID, 0, 0, 0, ex.Message, String.Empty)
                            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                            Throw New Exception(ex.Message)
                        End Try
                    End Using
                Catch ex As Exception
                    ' Only this task-log entry carries the reply text collected so far.
                    responseLog.AppendLine(ex.Message)
                    lblProgress.Text = $"Failed to get stock listing. {ex.Message}"
                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(LogStartTime, LogTotalRecords, xLocationID, 0, 0, 0, ex.Message, responseLog.ToString)
                    SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    ' Rethrowing leaves the location loop; the outermost Catch records the
                    ' failure.
                    Throw New Exception(ex.Message)
                End Try

                lblProgress.Text = $"Applying new or changes to stocks..."
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                Dim errMsgApplyChangesStock As String = String.Empty
                ' Runs for each location after a successful or empty reply; it is skipped only
                ' when an exception has escaped above.
                If oImprtManager.DoSaveToDatabase_ApplyNewOrChanges_Stocks(errMsgApplyChangesStock, xLocationID, AcCompanyID) = False Then
                    SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    Throw New Exception(errMsgApplyChangesStock)
                End If
            Next

            lblProgress.Text = $"Process completed."
            Application.DoEvents()
            ' Reached only if every location finished without an exception.
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
        Catch ex As Exception
            ' Remaining locations are skipped, and SyncErrorLog gets the message plus the last
            ' location started.
            lblProgress.Text = $"Process completed with errors."
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {LogTransactionID}")
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property in the order
    ''' GetProperties returns them and one row per item.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        ' Get all the properties of T
        Dim Props = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        ' Create the DataTable columns based on the properties of T
        For Each prop As Reflection.PropertyInfo In Props
            ' Handle nullable types
            Dim propType = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' DataColumn cannot hold Nullable(Of T), so nullable properties use their underlying
            ' type; a property named MAP is always given a Decimal column, whatever its declared
            ' type.
            If prop.Name = "MAP" Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, propType)
            End If
        Next

        ' Populate the DataTable with the items
        For Each item As T In items
            ' Values are filled by the same property index as the columns, so each value lands in
            ' its matching column.
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                ' Only the Article value is trimmed; a Nothing value is passed through unchanged
                ' instead of being trimmed.
                If Props(i).Name = "Article" Then
                    Dim xItemCode As String = CStr(Props(i).GetValue(item, Nothing))
                    If xItemCode IsNot Nothing Then
                        values(i) = xItemCode.Trim
                    Else
                        values(i) = xItemCode
                    End If
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function


End Class
