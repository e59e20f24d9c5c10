' Imports the full stock list for each location from a remote inventory service and applies it to
' the stock data one location at a time. DoSyncData reads the location list and posts a form
' request for each location covering a wide date range. It deserializes the JSON reply and fills
' three in-memory tables held by one shared SmartIntegrationManager: stock rows, barcodes and
' downloaded images. It saves those tables in that order and then applies the changes for the
' location. Any failure is logged, marks SyncStatus as Failed and is rethrown to the outer
' handler, which ends the run, so later locations are not processed. ToDataTable is a separate
' reflection helper that turns a typed list into a DataTable.
Imports System.Net
Imports System.Runtime.CompilerServices
Imports GalsaRoLib
Imports GalsaRoLib.Enums
Imports Newtonsoft.Json

Public Class SmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK_FULL
    Inherits SmartIntegrationTaskBase

    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Adds no behaviour of its own and only passes the trigger method on to the base class.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets the task identifier that tells the shared base logic which integration task this
    ''' instance represents.
    ''' </summary>
    Sub New()

        AcIntegrationTaskMID = IntegrationTaskEnum.LANRONEX_IMPORT_STOCK_FULL

    End Sub

    ''' <summary>
    ''' Runs all locations one after another on the calling thread and calls Application.DoEvents
    ''' between steps so the progress label and bar can repaint while the work is running.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Captured once so that every AddToTaskLog entry from this run shares the same start
        ' timestamp.
        Dim vAddTaskLogStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Incremented once per location and passed to AddToTaskLog as that location's entry
        ' number.
        Dim vLogCounter As Integer = 0
        ' Declared outside the Try so the outer Catch can report which location was being
        ' processed when the failure happened.
        Dim vLogLocation As String = String.Empty

        'call stock API for each location

        Try
            Dim vSmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim vMinDate As DateTime
            Dim vMaxDate As DateTime

            ' The range runs from a fixed early date to the end of tomorrow, so the request is not
            ' limited to recent changes. For example, a run on day D sends a FromDate in 2000 and
            ' a ToDate of D+1 23:59:59.
            vMinDate = New DateTime(2000, 1, 1)
            vMaxDate = New DateTime(Today.Year, Today.Month, Today.Day, 23, 59, 59)
            vMaxDate = vMaxDate.AddDays(1)

            ' Each row must carry an AcLocationID column, because it is read by name below.
            Dim vDtLocation As DataTable = GetLocationList()
            Dim vLocationRecCounter As Integer = 0
            Dim vLocationRecCount As Integer = vDtLocation.Rows.Count

            ' One bar step per location, advanced at the start of each iteration, so the bar shows
            ' which location is current rather than how many have finished.
            pbarMaster.Properties.Maximum = vLocationRecCount
            pbarMaster.Position = 0

            For Each vDrLocation As DataRow In vDtLocation.Rows
                vLocationRecCounter += 1
                vLogCounter += 1

                vLogLocation = vDrLocation.Item("AcLocationID").ToString
                lblProgress.Text = $"Getting data for location: {vLogLocation} [{vLocationRecCounter.ToString("n0")}/{vLocationRecCount.ToString("n0")} Locations]"
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                'get data from API
                Dim vServiceRequest As New SmartIntegration_LANRONEX_InventoryAPI_Request With {.Method = "date",
                                                                                            .FromDate = vMinDate.ToString("yyyy-MM-dd HH:mm:ss"),
                                                                                            .ToDate = vMaxDate.ToString("yyyy-MM-dd HH:mm:ss"),
                                                                                            .Outlet = vLogLocation}
                ' Endpoint built from the configured base URL. The same address is passed to the
                ' client constructor and to UploadValues.
                Dim ans As String = String.Format("{0}/Inventory", ServiceUrl)
                ' Ignoring unknown members lets the service add fields without breaking
                ' deserialization. Ignoring nulls keeps the property defaults when a value is
                ' null.
                Dim vJSONSettings As New JsonSerializerSettings()
                vJSONSettings.NullValueHandling = NullValueHandling.Ignore
                vJSONSettings.MissingMemberHandling = MissingMemberHandling.Ignore

                ' Collects the raw response so the outer Catch can store it in the task log when a
                ' failure happens.
                Dim vReturnLogger As New System.Text.StringBuilder

                Try
                    'set tls
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault

                    Dim server As String = ServiceUrl
                    ' Registers Basic credentials for the service base URI. The client uses them
                    ' through its Credentials property.
                    Dim cache As New CredentialCache()
                    Dim nc As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                    cache.Add(New Uri(server), "Basic", nc)

                    Using client As New SmartWebClientExtended(ans)
                        client.Credentials = cache
                        Dim inputs As New System.Collections.Specialized.NameValueCollection
                        inputs.Add("method", vServiceRequest.Method)

                        inputs.Add("fromdate", vServiceRequest.FromDate)
                        inputs.Add("todate", vServiceRequest.ToDate)
                        inputs.Add("outlet", vServiceRequest.Outlet)

                        ' UploadValues sends the four fields as a form-encoded POST body and
                        ' returns the raw response bytes.
                        Dim responseFromServer As Byte() = client.UploadValues(ans, "POST", inputs)
                        ' The service returns UTF-8 JSON, so non-ASCII text in the response is
                        ' decoded as UTF-8.
                        Dim responseData As String = System.Text.Encoding.UTF8.GetString(responseFromServer)

                        vReturnLogger.AppendLine(responseData)
                        vReturnLogger.AppendLine(String.Empty)

                        'create memorytable from server response
                        vSmartIntegrationManager.dtAcLANRONEXStock.Clear()
                        ' The manager is created once and reused for every location, so clearing
                        ' the tables here and calling AcceptChanges keeps rows from the previous
                        ' location from being saved again under this one.
                        vSmartIntegrationManager.dtAcLANRONEXStockBarcode.Clear()
                        vSmartIntegrationManager.dtAcLANRONEXStockImage.Clear()
                        vSmartIntegrationManager.dtAcLANRONEXStock.AcceptChanges()
                        vSmartIntegrationManager.dtAcLANRONEXStockBarcode.AcceptChanges()
                        vSmartIntegrationManager.dtAcLANRONEXStockImage.AcceptChanges()

                        Try
                            Dim vSmartIntegration_LANRONEX_Response_Stocks As SmartIntegration_LANRONEX_InventoryAPI_Response = Nothing

                            ' The first untyped pass returns either a parsed token or, when the
                            ' body is a JSON string literal, the inner text. ToString turns that
                            ' result back into JSON text, which the second pass reads into the
                            ' typed response.
                            vSmartIntegration_LANRONEX_Response_Stocks = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_InventoryAPI_Response)(JsonConvert.DeserializeObject(responseData).ToString, vJSONSettings)

                            ' A Nothing result fails the run (see Else below). A non-"0" status is
                            ' only logged, and the loop goes on to apply changes for this
                            ' location.
                            If vSmartIntegration_LANRONEX_Response_Stocks IsNot Nothing Then
                                'cast object to memorytable                            
                                If vSmartIntegration_LANRONEX_Response_Stocks.status.Equals("0") Then
                                    ' The item count is used for progress text and for the task
                                    ' log entry. Items with no barcodes or images still count.
                                    Dim vStatusTotalRecCount As Integer = vSmartIntegration_LANRONEX_Response_Stocks.data.items.Count
                                    Dim vStatusRecCounter As Integer = 1

                                    For Each vStockItem As SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items In vSmartIntegration_LANRONEX_Response_Stocks.data.items

                                        lblProgress.Text = $"Getting data stock: [Record {vStatusRecCounter.ToString}/{vStatusTotalRecCount.ToString}] {vStockItem.stkno} - description: {vStockItem.description} "
                                        DoAddLog(lblProgress.Text)

                                        'populate stock data
                                        Dim vDefaultDate As DateTime = SmartLib.SmartMinDate
                                        ' Only string-typed fields are parsed or defaulted below.
                                        ' The others are copied as they are, so the table's column
                                        ' types must accept the values the deserializer produced.
                                        Dim vStockDr As DataRow = vSmartIntegrationManager.dtAcLANRONEXStock.NewRow
                                        vStockDr.Item("AcStockID") = vStockItem.stkno
                                        vStockDr.Item("StockDescription1") = vStockItem.description
                                        vStockDr.Item("StockDescription2") = vStockItem.description2
                                        vStockDr.Item("OnHandQty") = vStockItem.onhandqty
                                        vStockDr.Item("AcStockUOMID") = vStockItem.uom
                                        vStockDr.Item("AcStockUOMDesc") = vStockItem.uom_desc
                                        vStockDr.Item("PackQty") = vStockItem.packqty
                                        vStockDr.Item("AcSupplierID") = vStockItem.supplierno 'supplier
                                        vStockDr.Item("AcSupplierName") = vStockItem.supplier_name 'supplier
                                        vStockDr.Item("DptNo") = vStockItem.dptno
                                        vStockDr.Item("Dpt_Name") = vStockItem.dpt_name
                                        vStockDr.Item("ClssNo") = vStockItem.clssno
                                        vStockDr.Item("Clss_Name") = vStockItem.clss_name
                                        ' In Visual Basic, <> String.Empty is also False for
                                        ' Nothing, so both a missing brand and an empty brand
                                        ' become "NA".
                                        If vStockItem.brandno <> String.Empty Then
                                            vStockDr.Item("AcStockBrandID") = vStockItem.brandno
                                        Else
                                            vStockDr.Item("AcStockBrandID") = "NA"
                                        End If
                                        If vStockItem.brand_name <> String.Empty Then
                                            vStockDr.Item("AcStockBrandDesc") = vStockItem.brand_name
                                        Else
                                            vStockDr.Item("AcStockBrandDesc") = "NA"
                                        End If
                                        vStockDr.Item("NonActive") = vStockItem.nonactive
                                        vStockDr.Item("WgtItm") = vStockItem.wgtitm
                                        vStockDr.Item("WgtType") = vStockItem.wgttype
                                        vStockDr.Item("Consignment") = vStockItem.consignment
                                        vStockDr.Item("TaxCode") = vStockItem.taxcode
                                        ' An empty or missing rate becomes 0. Otherwise
                                        ' Convert.ToDecimal parses the text using the current
                                        ' culture, and text it cannot parse throws, which fails
                                        ' the whole run.
                                        If vStockItem.taxrate <> String.Empty Then
                                            vStockDr.Item("TaxRate") = Convert.ToDecimal(vStockItem.taxrate)
                                        Else
                                            vStockDr.Item("TaxRate") = 0
                                        End If

                                        vStockDr.Item("Retail_Price") = vStockItem.retail_price
                                        If vStockItem.offer_price <> String.Empty Then
                                            vStockDr.Item("Offer_Price") = Convert.ToDecimal(vStockItem.offer_price)
                                        Else
                                            vStockDr.Item("Offer_Price") = 0
                                        End If
                                        ' An empty or missing date stores SmartLib.SmartMinDate
                                        ' instead of DBNull. Non-empty text is parsed with the
                                        ' current culture, and text it cannot parse throws.
                                        If vStockItem.startdate <> String.Empty Then
                                            vStockDr.Item("StartDate") = Convert.ToDateTime(vStockItem.startdate)
                                        Else
                                            vStockDr.Item("StartDate") = vDefaultDate
                                        End If
                                        If vStockItem.enddate <> String.Empty Then
                                            vStockDr.Item("EndDate") = Convert.ToDateTime(vStockItem.enddate)
                                        Else
                                            vStockDr.Item("EndDate") = vDefaultDate
                                        End If
                                        If vStockItem.mbr_price <> String.Empty Then
                                            vStockDr.Item("Mbr_Price") = Convert.ToDecimal(vStockItem.mbr_price)
                                        Else
                                            vStockDr.Item("Mbr_Price") = 0
                                        End If
                                        If vStockItem.mbr_startdate <> String.Empty Then
                                            vStockDr.Item("Mbr_StartDate") = Convert.ToDateTime(vStockItem.mbr_startdate)
                                        Else
                                            vStockDr.Item("Mbr_StartDate") = vDefaultDate
                                        End If
                                        If vStockItem.mbr_enddate <> String.Empty Then
                                            vStockDr.Item("Mbr_EndDate") = Convert.ToDateTime(vStockItem.mbr_enddate)
                                        Else
                                            vStockDr.Item("Mbr_EndDate") = vDefaultDate
                                        End If
                                        vStockDr.Item("AcLocationID") = vLogLocation
                                        vStockDr.Item("AcCompanyID") = AcCompanyID
                                        vSmartIntegrationManager.dtAcLANRONEXStock.Rows.Add(vStockDr)

                                        'loop & add barcode
                                        For Each vStockBarcodeItem As String In vStockItem.barcode
                                            ' Rows.Find needs a primary key on the barcode table
                                            ' made of stock ID, UOM and barcode, in that order. A
                                            ' barcode that repeats for the same stock and UOM is
                                            ' added only once.
                                            Dim vFindDr As DataRow = vSmartIntegrationManager.dtAcLANRONEXStockBarcode.Rows.Find({vStockItem.stkno, vStockItem.uom, vStockBarcodeItem})
                                            If vFindDr Is Nothing Then
                                                vFindDr = vSmartIntegrationManager.dtAcLANRONEXStockBarcode.NewRow
                                                vFindDr.Item("AcStockID") = vStockItem.stkno
                                                vFindDr.Item("AcStockUOMID") = vStockItem.uom
                                                vFindDr.Item("StockBarcode") = vStockBarcodeItem
                                                vFindDr.Item("AcLocationID") = vLogLocation
                                                vFindDr.Item("AcCompanyID") = AcCompanyID
                                                vSmartIntegrationManager.dtAcLANRONEXStockBarcode.Rows.Add(vFindDr)
                                            End If
                                        Next

                                        ' Numbering counts only non-empty URLs. For example, the
                                        ' URL list ["a", "", "b"] gives item numbers 1 and 2.
                                        Dim vImageItemNo As Integer = 1
                                        For Each vStockImageUrl As String In vStockItem.imgUrl
                                            If Not String.IsNullOrEmpty(vStockImageUrl) Then
                                                ' The key is passed as text, so the table's key
                                                ' column types decide how it matches the ItemNo
                                                ' value stored below.
                                                Dim vFindDr As DataRow = vSmartIntegrationManager.dtAcLANRONEXStockImage.Rows.Find({vStockItem.stkno, vStockItem.uom, CStr(vImageItemNo)})
                                                If vFindDr Is Nothing Then
                                                    'download image & convert the image to byte

                                                    Dim vDownloadUrl As String = vStockImageUrl

                                                    'download
                                                    Try
                                                        Dim vDownloadByte As Byte() = Nothing

                                                        Using wc As New SmartWebClientExtended(vDownloadUrl)
                                                            vDownloadByte = wc.DownloadData(vDownloadUrl)
                                                        End Using

                                                        vFindDr = vSmartIntegrationManager.dtAcLANRONEXStockImage.NewRow
                                                        vFindDr.Item("AcStockID") = vStockItem.stkno
                                                        vFindDr.Item("AcStockUOMID") = vStockItem.uom
                                                        vFindDr.Item("ItemNo") = vImageItemNo
                                                        vFindDr.Item("ImageUrl") = vDownloadUrl
                                                        ' A download that returns no data still stores the
                                                        ' row with its URL, with StockImage set to DBNull.
                                                        If vDownloadByte IsNot Nothing Then
                                                            vFindDr.Item("StockImage") = vDownloadByte
                                                        Else
                                                            vFindDr.Item("StockImage") = DBNull.Value
                                                        End If
                                                        vFindDr.Item("AcLocationID") = vLogLocation
                                                        vFindDr.Item("AcCompanyID") = AcCompanyID
                                                        vSmartIntegrationManager.dtAcLANRONEXStockImage.Rows.Add(vFindDr)
                                                    Catch ex As Exception
                                                        lblProgress.Text = $"Failed to download image: {vDownloadUrl} "
                                                        DoAddLog(lblProgress.Text)
                                                    End Try
                                                End If

                                                vImageItemNo += 1
                                            End If
                                        Next

                                        vStatusRecCounter += 1
                                    Next

                                    'save stock to database
                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStock): {vStatusTotalRecCount.ToString("n0")} (Location: {vLogLocation}) [{vLocationRecCounter.ToString("n0")}/{vLocationRecCount.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim vErrMsgStock As String = String.Empty
                                    If Not vSmartIntegrationManager.DoSaveToDatabase_AcLANRONEXStock(vLogLocation, vErrMsgStock) Then Throw New Exception(vErrMsgStock)

                                    'save stock barcode to database
                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStockBarcode): {vSmartIntegrationManager.dtAcLANRONEXStockBarcode.Rows.Count.ToString("n0")} (Location: {vLogLocation}) [{vLocationRecCounter.ToString("n0")}/{vLocationRecCount.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim vErrMsgStockBarcode As String = String.Empty
                                    If Not vSmartIntegrationManager.DoSaveToDatabase_AcLANRONEXStockBarcode(vLogLocation, vErrMsgStockBarcode) Then Throw New Exception(vErrMsgStockBarcode)

                                    'save stock image to database
                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStockImage): {vSmartIntegrationManager.dtAcLANRONEXStockImage.Rows.Count.ToString("n0")} (Location: {vLogLocation}) [{vLocationRecCounter.ToString("n0")}/{vLocationRecCount.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim vErrMsgStockImage As String = String.Empty
                                    If Not vSmartIntegrationManager.DoSaveToDatabase_AcLANRONEXStockImage(vLogLocation, vErrMsgStockImage) Then Throw New Exception(vErrMsgStockImage)

                                    ' vStatusRecCounter starts at 1 and is incremented after each
                                    ' item, so it is one past the item count here and one is
                                    ' taken off when logging. For example, 50 items passes 50.
                                    AddToTaskLog(vAddTaskLogStartDateTime, vLogCounter, vLogLocation, vStatusRecCounter - 1, vStatusTotalRecCount, 0, String.Empty, String.Empty)
                                Else
                                    ' A non-"0" status is treated as having no records for this
                                    ' location. The service message is logged with zero counts and
                                    ' the run does not fail.
                                    lblProgress.Text = $"No records found. Status: { vSmartIntegration_LANRONEX_Response_Stocks.message} (Location: {vLogLocation})"
                                    DoAddLog(lblProgress.Text)
                                    AddToTaskLog(vAddTaskLogStartDateTime, vLogCounter, vLogLocation, 0, 0, 0, vSmartIntegration_LANRONEX_Response_Stocks.message, String.Empty)
                                End If
                            Else
                                ' The JSON deserialized to Nothing. This path logs the failure and
                                ' then throws, so the Catch below writes a second log entry for
                                ' it.
                                lblProgress.Text = $"Failed to get stock listing."
                                DoAddLog(lblProgress.Text)
                                AddToTaskLog(vAddTaskLogStartDateTime, vLogCounter, vLogLocation, 0, 0, 0, String.Empty, String.Empty)
                                SyncStatus = SyncStatusEnum.Failed
                                Throw New Exception(lblProgress.Text)
                            End If
                        Catch ex As Exception
                            lblProgress.Text = $"Failed to get stock listing. {ex.Message}"
                            DoAddLog(lblProgress.Text)
                            AddToTaskLog(vAddTaskLogStartDateTime, vLogCounter, vLogLocation, 0, 0, 0, ex.Message, String.Empty)
                            SyncStatus = SyncStatusEnum.Failed
                            Throw New Exception(ex.Message)
                        End Try

                    End Using

                Catch ex As Exception
                    vReturnLogger.AppendLine(ex.Message)
                    lblProgress.Text = $"Failed to get stock listing. {ex.Message}"
                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(vAddTaskLogStartDateTime, vLogCounter, vLogLocation, 0, 0, 0, ex.Message, vReturnLogger.ToString)
                    SyncStatus = SyncStatusEnum.Failed
                    Throw New Exception(ex.Message)
                End Try

                'apply changes to final table (acstockVSm) by location

                lblProgress.Text = $"Applying new or changes to stocks..."
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim vErrMsgApplyStocks As String = String.Empty
                ' Runs once per location after its staging tables are saved. It also runs when the
                ' service returned a non-"0" status and nothing new was staged.
                If Not vSmartIntegrationManager.DoSaveToDatabase_ApplyNewOrChanges_Stocks(vErrMsgApplyStocks, vLogLocation, AcCompanyID) Then
                    SyncStatus = SyncStatusEnum.Failed
                    Throw New Exception(vErrMsgApplyStocks)
                End If
            Next

            ' Success is set only after every location has finished without an exception.
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {vLogLocation}")
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one column per public instance property and one row per item, with values placed in
    ''' property order. An empty list gives a table with columns and no rows.
    ''' </summary>
    Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        Dim props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        For Each prop As Reflection.PropertyInfo In props
            '-- allow nulls
            Dim propertyType = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )),
            Nullable.GetUnderlyingType(prop.PropertyType),
            prop.PropertyType)

            ' A property named MAP always gets a Decimal column whatever its declared type, so its
            ' values must convert to Decimal when rows are added.
            If prop.Name = "MAP" Then
                'decimal
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, propertyType)
            End If

        Next

        For Each item As T In items
            Dim values As Object() = New Object(props.Length - 1) {}
            For i As Integer = 0 To props.Length - 1
                If props(i).Name = "Article" Then
                    ' Article values are converted to text and trimmed. The ?. operator keeps a
                    ' Nothing value as Nothing instead of throwing.
                    values(i) = CStr(props(i).GetValue(item, Nothing))?.Trim
                Else
                    values(i) = props(i).GetValue(item, Nothing)
                End If
            Next

            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function


End Class
