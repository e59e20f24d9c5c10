' Imports stock data from a remote inventory service, one location at a time, into three staging
' tables, then applies it to the stock records. DoSyncData reads the location list and posts a
' form request for each location with a date window. It parses the JSON reply and fills the
' manager's stock, barcode and image DataTables, downloading each image URL as bytes. The three
' tables are saved in a fixed order, followed by an apply step, before the next location starts;
' the first failure ends the whole run and marks it Failed. ToDataTable is a separate reflection
' helper that turns a list of objects into a typed DataTable, and the two small classes carry the
' request fields and the reply's data block.
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations
Imports DevExpress.XtraEditors

''' <summary>
''' Integration task tagged with IntegrationTaskEnum.LANRONEX_IMPORT_STOCK. Its work is the
''' DoSyncData override, which reports through the inherited progress label, progress bar,
''' SyncStatus and SyncErrorLog members.
''' </summary>
Public Class SmartIntegrationTaskRun_LANRONEX_IMPORT_STOCK
    Inherits SmartIntegrationTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Adds nothing of its own; the trigger method is passed straight to the base implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Tags the instance with the LANRONEX_IMPORT_STOCK task id, the only state the constructor
    ''' sets.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.LANRONEX_IMPORT_STOCK
    End Sub

    ''' <summary>
    ''' Runs the whole import. For each location it posts one request, stages the reply, saves the
    ''' three staging tables and applies the changes. Any exception inside the location loop is
    ''' logged and rethrown, so the outer handler stops all remaining locations and records the
    ''' failing location's ID.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Captured once, so every task-log entry of this run shares the same start time, down to
        ' milliseconds.
        Dim strStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Incremented once per location and passed to AddToTaskLog as that location's entry
        ' number, so the first location logs 1 and the second logs 2.
        Dim iLogTransNum As Integer = 0
        ' Declared outside the Try so the outer handler can still report which location was being
        ' processed when the run failed.
        Dim strAcLocationID As String = String.Empty

        Try
            ' One manager serves the whole run; its three staging DataTables are reused and
            ' emptied for each location.
            Dim IntMgr = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' Today is midnight of the current day, so the window always spans three calendar
            ' days: yesterday 00:00:00 through tomorrow 23:59:59.
            Dim dateFrom As DateTime = Today.AddDays(-1)
            Dim dateTo As DateTime = New DateTime(Today.Year, Today.Month, Today.Day, 23, 59, 59).AddDays(1)

            ' Keeps the start of the window no earlier than the first day of 2000.
            If dateFrom < #1/1/2000# Then
                dateFrom = #1/1/2000#
            End If

            ' Each row must carry an AcLocationID column. An empty list skips the loop, and the
            ' run ends as Success with nothing imported.
            Dim dtLocation As DataTable = GetLocationList()

            Dim iLocCount As Integer = 0
            Dim iLocTotal As Integer = dtLocation.Rows.Count

            ' The master bar counts locations, not records, and advances once as each location
            ' starts.
            pbarMaster.Properties.Maximum = iLocTotal
            pbarMaster.Position = 0

            '==========================================================================================================================================================================================
            'Get all articles stock by location
            '==========================================================================================================================================================================================
            For Each dr As DataRow In dtLocation.Rows
                iLocCount += 1

                iLogTransNum += 1
                strAcLocationID = dr("AcLocationID").ToString

                lblProgress.Text = $"Getting data for location: {strAcLocationID} [{iLocCount.ToString("n0")}/{iLocTotal.ToString("n0")} Locations]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents processes pending window messages so the label and bar repaint during
                ' the long loop.
                System.Windows.Forms.Application.DoEvents()

                Dim AcLocationIDs(1) As String
                AcLocationIDs(0) = strAcLocationID
                ' Only these four fields are filled; they are copied into form fields below, with
                ' dates as yyyy-MM-dd HH:mm:ss text.
                Dim objRequest As New SmartIntegration_LANRONEX_InventoryAPI_Request With {
                    .Method = "date",
                    .FromDate = dateFrom.ToString("yyyy-MM-dd HH:mm:ss"),
                    .ToDate = dateTo.ToString("yyyy-MM-dd HH:mm:ss"),
                    .Outlet = strAcLocationID
                }

                Dim strSvcUrl As String = $"{ServiceUrl}/Inventory"
                ' Ignoring nulls keeps property initializers such as the empty items list when the
                ' reply sends null. Ignoring missing members lets the reply carry fields the
                ' classes do not declare.
                Dim deserializeSetting As New JsonSerializerSettings

                deserializeSetting.NullValueHandling = NullValueHandling.Ignore
                deserializeSetting.MissingMemberHandling = MissingMemberHandling.Ignore

                ' Holds the raw reply so that, if anything in this location fails, the outer
                ' handler can write the response text alongside the error to the task log.
                Dim JsonResponseLogContent As New System.Text.StringBuilder
                Try
                    '==================================================
                    'Need this line to let the operating system choose the TLS versions
                    '==================================================
                    ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault

                    ' Credentials are registered for the base service URL with Basic
                    ' authentication. CredentialCache matches by URI prefix, so they also apply to
                    ' the /Inventory address the request goes to.
                    Dim strUri As String = ServiceUrl
                    Dim strCredentialCache As New CredentialCache()
                    Dim netCredential As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)

                    strCredentialCache.Add(New Uri(strUri), "Basic", netCredential)

                    Using wc As New SmartWebClientExtended(strSvcUrl)
                        wc.Credentials = strCredentialCache

                        ' UploadValues sends these as an application/x-www-form-urlencoded POST
                        ' body, so the service receives method, fromdate, todate and outlet as
                        ' form fields rather than JSON.
                        Dim strNV As New System.Collections.Specialized.NameValueCollection
                        strNV.Add("method", objRequest.Method)
                        strNV.Add("fromdate", objRequest.FromDate)
                        strNV.Add("todate", objRequest.ToDate)
                        strNV.Add("outlet", objRequest.Outlet)

                        Dim response As Byte() = wc.UploadValues(strSvcUrl, "POST", strNV)
                        ' The service returns UTF-8 JSON, so the bytes are decoded as UTF-8 and
                        ' non-ASCII text in descriptions does not depend on the machine's regional
                        ' settings.
                        Dim responseInString As String = System.Text.Encoding.UTF8.GetString(response)

                        ' Appended before parsing so the reply is kept even when deserialization
                        ' fails.
                        JsonResponseLogContent.AppendLine(responseInString)
                        JsonResponseLogContent.AppendLine(String.Empty)

                        ' The staging tables live on the shared manager and are emptied before
                        ' each location; otherwise they would still hold the previous location's
                        ' rows when this location is saved.
                        IntMgr.dtAcLANRONEXStock.Clear()
                        IntMgr.dtAcLANRONEXStockBarcode.Clear()
                        IntMgr.dtAcLANRONEXStockImage.Clear()

                        ' Leaves each emptied table with no pending changes before the rows for
                        ' this location are added.
                        IntMgr.dtAcLANRONEXStock.AcceptChanges()
                        IntMgr.dtAcLANRONEXStockBarcode.AcceptChanges()
                        IntMgr.dtAcLANRONEXStockImage.AcceptChanges()

                        Try
                            Dim objWebResponse As SmartIntegration_LANRONEX_InventoryAPI_Response = Nothing
                            ' The reply is parsed twice: first into an untyped token whose
                            ' ToString gives JSON text again, then into the typed response with
                            ' the lenient settings. If the body is a JSON string literal that
                            ' itself holds JSON, the first pass unwraps it to that inner text.
                            objWebResponse = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_InventoryAPI_Response)(JsonConvert.DeserializeObject(responseInString).ToString, deserializeSetting)
                            If Not objWebResponse Is Nothing Then
                                ' Status "0" is the only value treated as success. Any other
                                ' status takes the no-records branch, which still lets the apply
                                ' step run for this location. A missing status throws here and is
                                ' handled as a failure.
                                If objWebResponse.status.Equals("0") Then
                                    Dim iTotalRecords As Integer = objWebResponse.data.items.Count
                                    Dim iCount As Integer = 1

                                    ' Each item becomes one stock row, plus one barcode row per
                                    ' distinct barcode and one image row per downloaded image, all
                                    ' stamped with the location and company.
                                    For Each item In objWebResponse.data.items
                                        lblProgress.Text = $"Getting data stock: [Record {iCount.ToString}/{iTotalRecords.ToString}] {item.stkno} - description: {item.description} "
                                        DoAddLog(lblProgress.Text)

                                        ' Used for every date field the reply leaves empty, so
                                        ' those columns get SmartMinDate's value rather than
                                        ' DBNull.
                                        Dim tempDate As DateTime = SmartMinDate()

                                        Dim dRowStock As DataRow = IntMgr.dtAcLANRONEXStock.NewRow

                                        dRowStock("AcStockID") = item.stkno
                                        dRowStock("StockDescription1") = item.description
                                        dRowStock("StockDescription2") = item.description2
                                        dRowStock("OnHandQty") = item.onhandqty
                                        dRowStock("AcStockUOMID") = item.uom
                                        dRowStock("AcStockUOMDesc") = item.uom_desc
                                        dRowStock("PackQty") = item.packqty
                                        dRowStock("AcSupplierID") = item.supplierno
                                        dRowStock("AcSupplierName") = item.supplier_name
                                        dRowStock("DptNo") = item.dptno
                                        dRowStock("Dpt_Name") = item.dpt_name
                                        dRowStock("ClssNo") = item.clssno
                                        dRowStock("Clss_Name") = item.clss_name
                                        ' In VB a Nothing string compares equal to String.Empty,
                                        ' so a missing brand is stored as "NA" just like an empty
                                        ' one.
                                        If item.brandno <> String.Empty Then
                                            dRowStock("AcStockBrandID") = item.brandno
                                        Else
                                            dRowStock("AcStockBrandID") = "NA"
                                        End If
                                        If item.brand_name <> String.Empty Then
                                            dRowStock("AcStockBrandDesc") = item.brand_name
                                        Else
                                            dRowStock("AcStockBrandDesc") = "NA"
                                        End If
                                        dRowStock("NonActive") = item.nonactive
                                        dRowStock("WgtItm") = item.wgtitm
                                        dRowStock("WgtType") = item.wgttype
                                        dRowStock("Consignment") = item.consignment
                                        dRowStock("TaxCode") = item.taxcode
                                        ' Empty or missing rates become 0. A non-numeric rate
                                        ' makes Convert.ToDecimal throw, which fails the whole run
                                        ' through the handlers below. Parsing follows the current
                                        ' culture, so "7.5" reads as 7.5 only where the period is
                                        ' the decimal separator.
                                        If item.taxrate <> String.Empty Then
                                            dRowStock("TaxRate") = Convert.ToDecimal(item.taxrate)
                                        Else
                                            dRowStock("TaxRate") = 0
                                        End If
                                        dRowStock("Retail_Price") = item.retail_price
                                        If item.offer_price <> String.Empty Then
                                            dRowStock("Offer_Price") = Convert.ToDecimal(item.offer_price)
                                        Else
                                            dRowStock("Offer_Price") = 0
                                        End If
                                        ' Dates are parsed with the current culture; an empty or
                                        ' missing startdate gets tempDate.
                                        If item.startdate <> String.Empty Then
                                            dRowStock("StartDate") = Convert.ToDateTime(item.startdate)
                                        Else
                                            dRowStock("StartDate") = tempDate
                                        End If
                                        If item.enddate <> String.Empty Then
                                            dRowStock("EndDate") = Convert.ToDateTime(item.enddate)
                                        Else
                                            dRowStock("EndDate") = tempDate
                                        End If
                                        If item.mbr_price <> String.Empty Then
                                            dRowStock("Mbr_Price") = Convert.ToDecimal(item.mbr_price)
                                        Else
                                            dRowStock("Mbr_Price") = 0
                                        End If
                                        If item.mbr_startdate <> String.Empty Then
                                            dRowStock("Mbr_StartDate") = Convert.ToDateTime(item.mbr_startdate)
                                        Else
                                            dRowStock("Mbr_StartDate") = tempDate
                                        End If
                                        If item.mbr_enddate <> String.Empty Then
                                            dRowStock("Mbr_EndDate") = Convert.ToDateTime(item.mbr_enddate)
                                        Else
                                            dRowStock("Mbr_EndDate") = tempDate
                                        End If

                                        ' Location and company come from the loop and the task,
                                        ' not from the reply.
                                        dRowStock("AcLocationID") = strAcLocationID
                                        dRowStock("AcCompanyID") = AcCompanyID

                                        IntMgr.dtAcLANRONEXStock.Rows.Add(dRowStock)

                                        'Insert to AcGSStockBarcode table - START
                                        For Each barcode In item.barcode
                                            ' Find needs a three-column primary key (stock, UOM,
                                            ' barcode) on the barcode table, or it throws. Because
                                            ' of the lookup, an item listing the same barcode
                                            ' twice, or two items sharing stock, UOM and barcode,
                                            ' yield only one row for this location.
                                            Dim dRowStockBarcode As DataRow = IntMgr.dtAcLANRONEXStockBarcode.Rows.Find(New String() {item.stkno, item.uom, barcode})
                                            If dRowStockBarcode Is Nothing Then
                                                dRowStockBarcode = IntMgr.dtAcLANRONEXStockBarcode.NewRow
                                                dRowStockBarcode("AcStockID") = item.stkno
                                                dRowStockBarcode("AcStockUOMID") = item.uom
                                                dRowStockBarcode("StockBarcode") = barcode
                                                dRowStockBarcode("AcLocationID") = strAcLocationID
                                                dRowStockBarcode("AcCompanyID") = AcCompanyID
                                                IntMgr.dtAcLANRONEXStockBarcode.Rows.Add(dRowStockBarcode)
                                            End If
                                        Next
                                        'Insert to AcGSStockBarcode table - END

                                        'Insert to AcGSStockImage table - START
                                        Dim l As Integer = 1
                                        ' l numbers the images from 1 and advances for every
                                        ' non-empty URL, including when a download fails. For
                                        ' ["a", "", "b"] with "a" failing, "b" is still stored as
                                        ' ItemNo 2 and no row 1 exists.
                                        For Each imgUrl In item.imgUrl
                                            If Not String.IsNullOrEmpty(imgUrl) Then
                                                ' Find expects a primary key of stock, UOM and item
                                                ' number, with the integer l converted into the
                                                ' string array. An existing row for that key means
                                                ' the image is not downloaded again.
                                                Dim dRowStockImage As DataRow = IntMgr.dtAcLANRONEXStockImage.Rows.Find(New String() {item.stkno, item.uom, l})
                                                If dRowStockImage Is Nothing Then
                                                    'Download image to database as BLOB
                                                    Dim strImgUrl As String = imgUrl
                                                    Try
                                                        Dim arrImgB64 As Byte() = Nothing
                                                        ' A separate client fetches the image, with no
                                                        ' credentials assigned, and the bytes are stored as
                                                        ' they arrive.
                                                        Using wcImage As New SmartWebClientExtended(strImgUrl)
                                                            arrImgB64 = wcImage.DownloadData(strImgUrl)
                                                        End Using

                                                        dRowStockImage = IntMgr.dtAcLANRONEXStockImage.NewRow
                                                        dRowStockImage("AcStockID") = item.stkno
                                                        dRowStockImage("AcStockUOMID") = item.uom
                                                        dRowStockImage("ItemNo") = l
                                                        dRowStockImage("ImageUrl") = strImgUrl
                                                        ' A download that returns no bytes still gets a row,
                                                        ' with DBNull in place of the image.
                                                        If Not arrImgB64 Is Nothing Then
                                                            dRowStockImage("StockImage") = arrImgB64
                                                        Else
                                                            dRowStockImage("StockImage") = DBNull.Value
                                                        End If
                                                        dRowStockImage("AcLocationID") = strAcLocationID
                                                        dRowStockImage("AcCompanyID") = AcCompanyID

                                                        IntMgr.dtAcLANRONEXStockImage.Rows.Add(dRowStockImage)
                                                    Catch ex As Exception
                                                        'Failed to download image
                                                        'Skip adding as record
                                                        lblProgress.Text = $"Failed to download image: {strImgUrl} "
                                                        ' The failure is only logged. The item and its other
                                                        ' images carry on, and this image gets no row.
                                                        DoAddLog(lblProgress.Text)
                                                    End Try
                                                End If

                                                l += 1
                                            End If
                                        Next
                                        'Insert to AcGSStockImage table - END

                                        iCount += 1
                                    Next

                                    '=================================================================
                                    'Upsert records to database for table AcLANRONEXStock
                                    '=================================================================
                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStock): {iTotalRecords.ToString("n0")} (Location: {strAcLocationID}) [{iLocCount.ToString("n0")}/{iLocTotal.ToString("n0")} Locations]"
                                    ' iTotalRecords is the number of items in the reply, which
                                    ' equals the number of stock rows staged for this location.
                                    DoAddLog(lblProgress.Text)
                                    System.Windows.Forms.Application.DoEvents()

                                    Dim strErr1 As String = String.Empty
                                    ' The saves run in a fixed order: stock, then barcodes, then
                                    ' images. Each failure is raised as an exception, so the later
                                    ' saves and the apply step do not run for this location.
                                    If Not IntMgr.DoSaveToDatabase_AcLANRONEXStock(strAcLocationID, strErr1) Then
                                        Throw New Exception(strErr1)
                                    End If

                                    '=================================================================
                                    'Upsert records to database for table AcLANRONEXStockBarcode
                                    '=================================================================
                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStockBarcode): {IntMgr.dtAcLANRONEXStockBarcode.Rows.Count.ToString("n0")} (Location: {strAcLocationID}) [{iLocCount.ToString("n0")}/{iLocTotal.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    System.Windows.Forms.Application.DoEvents()

                                    Dim strErr2 As String = String.Empty
                                    If Not IntMgr.DoSaveToDatabase_AcLANRONEXStockBarcode(strAcLocationID, strErr2) Then
                                        Throw New Exception(strErr2)
                                    End If

                                    '=================================================================
                                    'Upsert records to database for table AcLANRONEXStockImage
                                    '=================================================================
                                    lblProgress.Text = $"Total records to be saved to database (AcLANRONEXStockImage): {IntMgr.dtAcLANRONEXStockImage.Rows.Count.ToString("n0")} (Location: {strAcLocationID}) [{iLocCount.ToString("n0")}/{iLocTotal.ToString("n0")} Locations]"
                                    DoAddLog(lblProgress.Text)
                                    System.Windows.Forms.Application.DoEvents()

                                    Dim strErr3 As String = String.Empty
                                    If Not IntMgr.DoSaveToDatabase_AcLANRONEXStockImage(strAcLocationID, strErr3) Then
                                        Throw New Exception(strErr3)
                                    End If

                                    ' Each item advanced iCount once from 1, so iCount - 1 equals
                                    ' iTotalRecords here; for example, 3 items leave iCount at 4
                                    ' and log 3 of 3.
                                    AddToTaskLog(strStartTime, iLogTransNum, strAcLocationID, iCount - 1, iTotalRecords, 0, String.Empty, String.Empty)
                                Else
                                    lblProgress.Text = $"No records found. Status: {objWebResponse.message} (Location: {strAcLocationID})"
                                    DoAddLog(lblProgress.Text)
                                    ' The service's message is logged as this location's note. No
                                    ' exception is thrown, so the loop goes on to the apply step.
                                    AddToTaskLog(strStartTime, iLogTransNum, strAcLocationID, 0, 0, 0, objWebResponse.message, String.Empty)
                                End If
                            Else
                                lblProgress.Text = $"Failed to get stock listing."
                                DoAddLog(lblProgress.Text)
                                AddToTaskLog(strStartTime, iLogTransNum, strAcLocationID, 0, 0, 0, String.Empty, String.Empty)

                                ' A typed result of Nothing is treated as a failure of the whole
                                ' run.
                                SyncStatus = SyncStatusEnum.Failed
                                Throw New Exception("Failed to get stock listing.")
                            End If
                        Catch ex As Exception
                            lblProgress.Text = $"Failed to get stock listing. {ex.Message}"
                            DoAddLog(lblProgress.Text)
                            AddToTaskLog(strStartTime, iLogTransNum, strAcLocationID, 0, 0, 0, ex.Message, String.Empty)

                            SyncStatus = SyncStatusEnum.Failed
                            ' Rethrown with only the message. The enclosing handler catches it,
                            ' appends it to the raw reply and logs the location a second time, now
                            ' with the response text, before rethrowing again.
                            Throw New Exception(ex.Message)
                        End Try
                    End Using
                Catch ex As Exception
                    ' The task-log entry written here carries the raw reply plus the error text;
                    ' it is the only place the response body is written out.
                    JsonResponseLogContent.AppendLine(ex.Message)

                    lblProgress.Text = $"Failed to get stock listing. {ex.Message}"
                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(strStartTime, iLogTransNum, strAcLocationID, 0, 0, 0, ex.Message, JsonResponseLogContent.ToString)

                    SyncStatus = SyncStatusEnum.Failed
                    Throw New Exception(ex.Message)
                End Try

                lblProgress.Text = $"Applying new or changes to stocks..."
                DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                Dim strMessage As String = String.Empty
                ' Runs after the staging saves for this location and before the next location's
                ' tables are cleared. A False result ends the run with the returned message.
                Dim blnResult As Boolean = IntMgr.DoSaveToDatabase_ApplyNewOrChanges_Stocks(strMessage, strAcLocationID, AcCompanyID)
                If Not blnResult Then
                    SyncStatus = SyncStatusEnum.Failed
                    Throw New Exception(strMessage)
                End If
            Next

            ' Reached only when every location completed, so a partial run never reports Success.
            lblProgress.Text = "Process completed."
            System.Windows.Forms.Application.DoEvents()

            SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only the first error is recorded, together with the location being processed;
            ' locations after it are not attempted.
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {strAcLocationID}")
            System.Windows.Forms.Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property in the order
    ''' GetProperties returns them, and one row per item. Values are written by index from that same
    ''' property array, so columns and values stay aligned.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dtResult As New DataTable(GetType(T).Name)
        'Get all the properties
        Dim props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
        ' Nullable properties get a column of the underlying type, since a DataColumn cannot be
        ' typed as Nullable(Of T); an Integer? property gives an Int32 column.
        For Each prop As System.Reflection.PropertyInfo In props
            'Defining type of data column gives proper data table 
            Dim propType As Type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(System.Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            'Setting column names as Property names
            If prop.Name = "MAP" Then
                ' A property named MAP always gets a Decimal column, whatever its declared type.
                dtResult.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dtResult.Columns.Add(prop.Name, propType)
            End If
        Next
        For Each item As T In items
            Dim values(props.Length - 1) As Object
            For i As Integer = 0 To props.Length - 1
                'inserting property values to datatable rows
                If props(i).Name = "Article" Then
                    ' Article values are trimmed, so " A100 " is stored as "A100"; Nothing is kept
                    ' as Nothing.
                    Dim strVal As String = props(i).GetValue(item, Nothing)
                    If Not strVal Is Nothing Then
                        values(i) = strVal.Trim
                    Else
                        values(i) = strVal
                    End If
                Else
                    values(i) = props(i).GetValue(item, Nothing)
                End If
            Next
            dtResult.Rows.Add(values)
        Next
        Return dtResult
    End Function

End Class

''' <summary>
''' Fields for one inventory request. DoSyncData sets Method, FromDate, ToDate and Outlet and copies
''' them into form fields for the POST.
''' </summary>
Public Class SmartIntegration_LANRONEX_InventoryAPI_Request
    ''' <summary>
    ''' Defaults to "date", the same value DoSyncData sets explicitly.
    ''' </summary>
    Public Property Method As String = "date"
    Public Property SKU As String
    Public Property ToSKU As String
    Public Property Outlet As String
    Public Property FromDate As String
    Public Property ToDate As String
    Public Property Barcode As String
    ''' <summary>
    ''' Starts as an empty list, so items can be added without creating one first.
    ''' </summary>
    Public Property RawBodyContent As New List(Of String)
End Class

''' <summary>
''' Data block of the inventory reply; DoSyncData reads only items from it.
''' </summary>
Public Class SmartIntegration_LANRONEX_InventoryAPI_Response_Data
    Public Property compcode As String
    Public Property creationtime As String
    ''' <summary>
    ''' Initialised to an empty list. With null values ignored during deserialization, a reply whose
    ''' items is null keeps this empty list and gives a count of 0 instead of a null reference.
    ''' </summary>
    Public Property items As New List(Of SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items)
End Class
