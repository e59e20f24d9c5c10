Imports System.Text
Imports DevExpress
Imports Newtonsoft
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports SmartAccLibrary.SmartDBConnection
Imports System.Reflection

''' <summary>
''' Pulls the full stock list for each location from the remote inventory service. It stages stock,
''' barcode and image rows in the manager's tables, saves them, then applies new or changed stock
''' for that location. It also carries a generic list-to-table helper.
''' </summary>
Public Class SmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL
    Inherits SmartIntegrationTaskBase

#Region "Declaration"


    Private myConnection As New SqlConnection

#End Region

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Sub New()
        MyBase.New()
        ' The task identifier ties this subclass to its entry in the integration task enumeration.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.LANRONEX_IMPORT_STOCK_FULL

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()


        ' One timestamp, with milliseconds, is taken at the start and passed to every task log
        ' entry of this run, so all locations of a run share the same sync time.
        Dim strSyncTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intRunId As Integer = 0
        Dim strLocation As String = String.Empty

        Try


            ' A single manager serves the whole run; its three staging tables are reused and
            ' cleared for each location.
            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' The window always runs from a fixed start in the year 2000 to one day after today's
            ' 23:59:59, so every request asks for the full history rather than a recent delta.
            Dim dtFromDate As DateTime = New DateTime(2000, 1, 1)
            Dim dtToDate As DateTime = New DateTime(Today.Year, Today.Month, Today.Day, 23, 59, 59)
            dtToDate = dtToDate.AddDays(1)


            ' Each row of the location list yields one request and one save cycle; an empty list
            ' makes no requests and still ends with a success status.
            Dim dtLocation As DataTable = GetLocationList()
            Dim intCounter As Integer = 0
            Dim intTotalRows As Integer = dtLocation.Rows.Count
            pbarMaster.Properties.Maximum = intTotalRows
            pbarMaster.Position = 0

            For Each nRow As DataRow In dtLocation.Rows
                intCounter = intCounter + 1
                ' The run id rises with the loop counter, so the first location logs run id 1, the
                ' second 2, and so on; it is the per-location key passed to the task log.
                intRunId = intRunId + 1

                ' This one location ID feeds the outlet form field, every staged row, each save
                ' call and the task log entries.
                strLocation = nRow("AcLocationID").ToString

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", strLocation, intCounter.ToString("n0"), intTotalRows.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents lets the progress bar and label repaint while this long loop runs on
                ' the UI thread.
                Application.DoEvents()

                'GET JSON
                Dim aryPostBack(1) As String
                aryPostBack(0) = strLocation


                ' The request object only carries values; they are copied into form fields below
                ' and are not serialized to JSON.
                Dim requestData As New SmartIntegration_LANRONEX_InventoryAPI_Request With {
                        .Method = "date",
                        .FromDate = dtFromDate.ToString("yyyy-MM-dd HH:mm:ss"),
                        .ToDate = dtToDate.ToString("yyyy-MM-dd HH:mm:ss"),
                        .Outlet = strLocation
                }

                'PREPARE JSON POST
                Dim serviceMethodUrl As String = String.Format("{0}/Inventory", ServiceUrl)

                ' These settings apply only to reading the reply: null members are skipped, and
                ' reply fields with no matching property are ignored instead of raising an error.
                Dim settings As New Newtonsoft.Json.JsonSerializerSettings()
                settings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                settings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
                Dim strJsonDebug As New StringBuilder

                Try
                    ' This sets the protocol for the whole process through the global service
                    ' point manager, not just for this client.
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    Dim strBaseUrl As String = ServiceUrl
                    Dim netCache As New System.Net.CredentialCache

                    Dim netCredential As New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                    ' Credentials are registered against the base URL with the Basic scheme; the
                    ' credential cache matches by URI prefix, so the Inventory endpoint under that
                    ' base picks them up.
                    netCache.Add(New Uri(strBaseUrl), "Basic", netCredential)

                    Using jsonClient As New SmartWebClientExtended(serviceMethodUrl)
                        jsonClient.Credentials = netCache

                        Dim paramValues As New System.Collections.Specialized.NameValueCollection()
                        paramValues.Add("method", requestData.Method)
                        paramValues.Add("fromdate", requestData.FromDate)
                        paramValues.Add("todate", requestData.ToDate)
                        paramValues.Add("outlet", requestData.Outlet)

                        ' UploadValues sends the four fields as a URL-encoded form POST and
                        ' returns the raw body bytes, which are decoded as UTF-8 next.
                        Dim response = jsonClient.UploadValues(serviceMethodUrl, "POST", paramValues)
                        Dim strJsonResult As String = System.Text.Encoding.UTF8.GetString(response)

                        ' The raw reply is kept so that, if anything below fails, the outer
                        ' handler can attach it to the task log.
                        strJsonDebug.AppendLine(strJsonResult)
                        strJsonDebug.AppendLine(String.Empty)

                        ' The staging tables still hold the previous location's rows, so they are
                        ' emptied first; otherwise each save would also carry rows from earlier
                        ' locations.
                        myIntegrationManager.dtAcLANRONEXStock.Clear()
                        myIntegrationManager.dtAcLANRONEXStockBarcode.Clear()
                        myIntegrationManager.dtAcLANRONEXStockImage.Clear()
                        myIntegrationManager.dtAcLANRONEXStock.AcceptChanges()
                        myIntegrationManager.dtAcLANRONEXStockBarcode.AcceptChanges()
                        myIntegrationManager.dtAcLANRONEXStockImage.AcceptChanges()

                        Try

                            Dim objJsonResults As SmartIntegration_LANRONEX_InventoryAPI_Response = Nothing
                            ' The reply is parsed twice. The first pass reads it into an untyped
                            ' token, and that token's text is then read into the typed response
                            ' with the settings above. A reply that is not valid JSON therefore
                            ' fails on the first parse and lands in the catch below.
                            objJsonResults = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_InventoryAPI_Response)(JsonConvert.DeserializeObject(strJsonResult).ToString(), settings)

                            If Not (objJsonResults Is Nothing) Then

                                ' Only status "0" is treated as having data. Any other status is
                                ' logged with the service message as zero records, and the loop
                                ' moves on to the apply step. A Nothing status throws here and is
                                ' handled as a failure.
                                If objJsonResults.status.Equals("0") Then
                                    'If there are records
                                    Dim intTotalStock As Integer = objJsonResults.data.items.Count
                                    Dim intRowCounter As Integer = 1
                                    For Each objJSON In objJsonResults.data.items
                                        lblProgress.Text = String.Format("Getting data stock: [Record {2}/{3}] {0} - description: {1} ", objJSON.stkno, objJSON.description, intRowCounter.ToString, intTotalStock.ToString)
                                        DoAddLog(lblProgress.Text)

                                        ' The library minimum date fills every empty start or end
                                        ' date, so the date columns never stay null.
                                        Dim dStockDateMin As DateTime = SmartLib.SmartMinDate()

                                        Dim rowStock As DataRow
                                        rowStock = myIntegrationManager.dtAcLANRONEXStock.NewRow
                                        rowStock("AcStockID") = objJSON.stkno
                                        rowStock("StockDescription1") = objJSON.description
                                        rowStock("StockDescription2") = objJSON.description2
                                        rowStock("OnHandQty") = objJSON.onhandqty
                                        rowStock("AcStockUOMID") = objJSON.uom
                                        rowStock("AcStockUOMDesc") = objJSON.uom_desc
                                        rowStock("PackQty") = objJSON.packqty
                                        rowStock("AcSupplierID") = objJSON.supplierno
                                        rowStock("AcSupplierName") = objJSON.supplier_name
                                        rowStock("DptNo") = objJSON.dptno
                                        rowStock("Dpt_Name") = objJSON.dpt_name
                                        rowStock("ClssNo") = objJSON.clssno
                                        rowStock("Clss_Name") = objJSON.clss_name
                                        ' VB string comparison treats Nothing as equal to
                                        ' String.Empty, so a missing brand number or name also
                                        ' becomes "NA".
                                        If (objJSON.brandno <> String.Empty) Then
                                            rowStock("AcStockBrandID") = objJSON.brandno
                                        Else
                                            rowStock("AcStockBrandID") = "NA"
                                        End If
                                        If (objJSON.brand_name <> String.Empty) Then
                                            rowStock("AcStockBrandDesc") = objJSON.brand_name
                                        Else
                                            rowStock("AcStockBrandDesc") = "NA"
                                        End If
                                        rowStock("NonActive") = objJSON.nonactive
                                        rowStock("WgtItm") = objJSON.wgtitm
                                        rowStock("WgtType") = objJSON.wgttype
                                        rowStock("Consignment") = objJSON.consignment
                                        rowStock("TaxCode") = objJSON.taxcode
                                        ' An empty tax rate, offer price or member price becomes
                                        ' 0. A non-empty value that is not a number makes Convert
                                        ' throw, which aborts this location through the catch
                                        ' below.
                                        If (objJSON.taxrate <> String.Empty) Then
                                            rowStock("TaxRate") = Convert.ToDecimal(objJSON.taxrate)
                                        Else
                                            rowStock("TaxRate") = 0
                                        End If
                                        rowStock("Retail_Price") = objJSON.retail_price
                                        If (objJSON.offer_price <> String.Empty) Then
                                            rowStock("Offer_Price") = Convert.ToDecimal(objJSON.offer_price)
                                        Else
                                            rowStock("Offer_Price") = 0
                                        End If
                                        If (objJSON.startdate <> String.Empty) Then
                                            rowStock("StartDate") = Convert.ToDateTime(objJSON.startdate)
                                        Else
                                            rowStock("StartDate") = dStockDateMin
                                        End If
                                        If (objJSON.enddate <> String.Empty) Then
                                            rowStock("EndDate") = Convert.ToDateTime(objJSON.enddate)
                                        Else
                                            rowStock("EndDate") = dStockDateMin
                                        End If
                                        If (objJSON.mbr_price <> String.Empty) Then
                                            rowStock("Mbr_Price") = Convert.ToDecimal(objJSON.mbr_price)
                                        Else
                                            rowStock("Mbr_Price") = 0
                                        End If
                                        If (objJSON.mbr_startdate <> String.Empty) Then
                                            rowStock("Mbr_StartDate") = Convert.ToDateTime(objJSON.mbr_startdate)
                                        Else
                                            rowStock("Mbr_StartDate") = dStockDateMin
                                        End If
                                        If (objJSON.mbr_enddate <> String.Empty) Then
                                            rowStock("Mbr_EndDate") = Convert.ToDateTime(objJSON.mbr_enddate)
                                        Else
                                            rowStock("Mbr_EndDate") = dStockDateMin
                                        End If
                                        ' Location and company are stamped on every staged row so
                                        ' the save calls can scope their work to this location.
                                        rowStock("AcLocationID") = strLocation
                                        rowStock("AcCompanyID") = AcCompanyID

                                        myIntegrationManager.dtAcLANRONEXStock.Rows.Add(rowStock)


                                        ' Barcodes are keyed on stock ID, UOM and barcode text.
                                        ' Find on that three-part array needs the table to have a
                                        ' matching primary key. A barcode repeated for the same
                                        ' stock and UOM is added only once.
                                        For Each barcodeString As String In objJSON.barcode
                                            Dim primBarcode(2) As String
                                            primBarcode(0) = objJSON.stkno
                                            primBarcode(1) = objJSON.uom
                                            primBarcode(2) = barcodeString
                                            Dim rowBarcode As DataRow = myIntegrationManager.dtAcLANRONEXStockBarcode.Rows.Find(primBarcode)
                                            If (rowBarcode Is Nothing) Then
                                                rowBarcode = myIntegrationManager.dtAcLANRONEXStockBarcode.NewRow
                                                rowBarcode("AcStockID") = objJSON.stkno
                                                rowBarcode("AcStockUOMID") = objJSON.uom
                                                rowBarcode("StockBarcode") = barcodeString
                                                rowBarcode("AcLocationID") = strLocation
                                                rowBarcode("AcCompanyID") = AcCompanyID

                                                myIntegrationManager.dtAcLANRONEXStockBarcode.Rows.Add(rowBarcode)
                                            End If
                                        Next

                                        ' Image item numbers start at 1 for each stock and advance
                                        ' only for non-empty URLs. For URLs "a", "", "b" the rows
                                        ' get item numbers 1 and 2. If "a" fails to download, "b"
                                        ' still gets 2, so gaps can appear.
                                        Dim intImageCounter As Integer = 1
                                        For Each imgUrl As String In objJSON.imgUrl
                                            If (Not String.IsNullOrEmpty(imgUrl)) Then
                                                Dim primImage(2) As String
                                                primImage(0) = objJSON.stkno
                                                primImage(1) = objJSON.uom
                                                primImage(2) = intImageCounter
                                                ' A row already present under the same stock, UOM
                                                ' and item number is left as is, and no download is
                                                ' made.
                                                Dim rowBarcode As DataRow = myIntegrationManager.dtAcLANRONEXStockImage.Rows.Find(primImage)
                                                If (rowBarcode Is Nothing) Then

                                                    Dim strImageUrl As String = imgUrl
                                                    Try
                                                        Dim webImage() As Byte = Nothing
                                                        Using webClient As New SmartWebClientExtended(strImageUrl)
                                                            ' Each image is fetched synchronously inside the
                                                            ' item loop, so item count and image size drive the
                                                            ' run time for a location.
                                                            webImage = webClient.DownloadData(strImageUrl)
                                                        End Using


                                                        rowBarcode = myIntegrationManager.dtAcLANRONEXStockImage.NewRow
                                                        rowBarcode("AcStockID") = objJSON.stkno
                                                        rowBarcode("AcStockUOMID") = objJSON.uom
                                                        rowBarcode("ItemNo") = intImageCounter
                                                        rowBarcode("ImageUrl") = strImageUrl
                                                        If (webImage IsNot Nothing) Then
                                                            rowBarcode("StockImage") = webImage
                                                        Else
                                                            rowBarcode("StockImage") = DBNull.Value
                                                        End If
                                                        rowBarcode("AcLocationID") = strLocation
                                                        rowBarcode("AcCompanyID") = AcCompanyID

                                                        myIntegrationManager.dtAcLANRONEXStockImage.Rows.Add(rowBarcode)

                                                    Catch ex As Exception
                                                        ' A failed download only logs the URL; no image row
                                                        ' is added and the rest of the stock is still
                                                        ' processed.
                                                        lblProgress.Text = String.Format("Failed to download image: {0} ", strImageUrl)
                                                        DoAddLog(lblProgress.Text)
                                                    End Try
                                                End If

                                                intImageCounter += 1
                                            End If
                                        Next

                                        intRowCounter += 1
                                    Next

                                    ' The three tables are saved in order: stock, barcode, image.
                                    ' A False return from any save is turned into an exception, so
                                    ' the later saves for this location do not run.
                                    lblProgress.Text = String.Format("Total records to be saved to database (AcLANRONEXStock): {0} (Location: {1}) [{2}/{3} Locations]", intTotalStock.ToString("n0"), strLocation, intCounter.ToString("n0"), intTotalRows.ToString("n0"))
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim strErrorMessage As String = String.Empty
                                    If (myIntegrationManager.DoSaveToDatabase_AcLANRONEXStock(strLocation, strErrorMessage) = False) Then
                                        Throw New Exception(strErrorMessage)
                                    End If

                                    lblProgress.Text = String.Format("Total records to be saved to database (AcLANRONEXStockBarcode): {0} (Location: {1}) [{2}/{3} Locations]", myIntegrationManager.dtAcLANRONEXStockBarcode.Rows.Count.ToString("n0"), strLocation, intCounter.ToString("n0"), intTotalRows.ToString("n0"))
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim strErrorMessageBarcode As String = String.Empty
                                    If (myIntegrationManager.DoSaveToDatabase_AcLANRONEXStockBarcode(strLocation, strErrorMessageBarcode) = False) Then
                                        Throw New Exception(strErrorMessageBarcode)
                                    End If


                                    lblProgress.Text = String.Format("Total records to be saved to database (AcLANRONEXStockImage): {0} (Location: {1}) [{2}/{3} Locations]", myIntegrationManager.dtAcLANRONEXStockImage.Rows.Count.ToString("n0"), strLocation, intCounter.ToString("n0"), intTotalRows.ToString("n0"))
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim strErrorMessageImage As String = String.Empty
                                    If (myIntegrationManager.DoSaveToDatabase_AcLANRONEXStockImage(strLocation, strErrorMessageImage) = False) Then
                                        Throw New Exception(strErrorMessageImage)
                                    End If


                                    ' intRowCounter began at 1 and rose once per item, so
                                    ' intRowCounter - 1 is the number of items processed; for
                                    ' example, 250 items leave the counter at 251 and log 250.
                                    AddToTaskLog(strSyncTime, intRunId, strLocation, intRowCounter - 1, intTotalStock, 0)

                                Else
                                    lblProgress.Text = String.Format("No records found. Status: {0} (Location: {1})", objJsonResults.message, strLocation)
                                    DoAddLog(lblProgress.Text)
                                    AddToTaskLog(strSyncTime, intRunId, strLocation, 0, 0, 0, objJsonResults.message)
                                End If

                            Else
                                lblProgress.Text = String.Format("Failed to get stock listing.")
                                DoAddLog(lblProgress.Text)

                                AddToTaskLog(strSyncTime, intRunId, strLocation, 0, 0, 0)

                                SyncStatus = SyncStatusEnum.Failed
                                ' This exception is caught by the handler just below, which logs
                                ' again and rethrows, so the failure reaches the outer handlers as
                                ' well.
                                Throw New Exception(lblProgress.Text)
                            End If

                        Catch ex As Exception
                            ' Every failure in parsing, staging or saving is logged and rethrown
                            ' with just its message. The handler around the request logs it a
                            ' further time with the raw reply. The outermost handler then ends the
                            ' whole run, so the remaining locations are not fetched.
                            lblProgress.Text = String.Format("Failed to get stock listing. {0}", ex.Message)
                            DoAddLog(lblProgress.Text)

                            AddToTaskLog(strSyncTime, intRunId, strLocation, 0, 0, 0, ex.Message)

                            SyncStatus = SyncStatusEnum.Failed
                            Throw New Exception(ex.Message)

                        End Try
                    End Using

                Catch ex As Exception
                    strJsonDebug.AppendLine(ex.Message)
                    lblProgress.Text = String.Format("Failed to get stock listing. {0}", ex.Message)
                    DoAddLog(lblProgress.Text)

                    ' The debug text holds the raw reply followed by the error message, giving the
                    ' task log the payload that led to the failure.
                    AddToTaskLog(strSyncTime, intRunId, strLocation, 0, 0, 0, ex.Message, strJsonDebug.ToString)

                    SyncStatus = SyncStatusEnum.Failed
                    Throw New Exception(ex.Message)
                End Try


                ' The apply step runs once per location after that location's staging tables are
                ' saved. It is reached both when items were saved and when the service reported no
                ' records.
                lblProgress.Text = String.Format("Applying new or changes to stocks...")
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                Dim strErrorMessage2 As String = String.Empty
                If Not (myIntegrationManager.DoSaveToDatabase_ApplyNewOrChanges_Stocks(strErrorMessage2, strLocation, AcCompanyID)) Then
                    SyncStatus = SyncStatusEnum.Failed
                    Throw New Exception(strErrorMessage2)
                End If

            Next


            lblProgress.Text = "Process completed."
            Application.DoEvents()
            SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' Any rethrown failure lands here, which stops the location loop. The message and the
            ' location being processed when it failed are appended to the sync error log.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocation))

            Application.DoEvents()

        End Try

    End Sub
    ''' <summary>
    ''' Builds a table named after T, with one column per public instance property and one row per
    ''' list item, reading values through reflection in property order.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        'Get all the properties
        Dim props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop As PropertyInfo In props
            ' Nullable property types are unwrapped to their underlying type, because a DataColumn
            ' cannot take a Nullable type directly.
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' A property named MAP always gets a Decimal column whatever its declared type. The
            ' value itself is stored as read, so it must convert to Decimal when the row is added.
            If (prop.Name = "MAP") Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, propType)
            End If
        Next

        For Each item As T In items
            Dim values(props.Length - 1) As Object
            For i As Integer = 0 To props.Length - 1
                If (props(i).Name = "Article") Then
                    ' Article values are trimmed; the null-conditional keeps a Nothing Article as
                    ' Nothing instead of throwing.
                    values(i) = CStr(props(i).GetValue(item, Nothing))?.Trim()
                Else
                    values(i) = props(i).GetValue(item, Nothing)
                End If

            Next
            ' Values are added by position, which lines up because the columns were created in the
            ' same property order.
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

End Class
