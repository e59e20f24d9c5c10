' Exports pending POS cash sales documents to the LANRONEX sales order web service, with one JSON
' POST per document. DoSyncData loads the pending headers. For each header it reads the detail and
' payment rows, maps the header and detail rows into an order create request, and posts it with
' Basic credentials. The reply's Status decides whether SmartIntegrationManager records the
' document as SUCCESS or FAILED, and outcomes are reported through the progress label, the run log
' and the task log. Errors are caught per document so the loop goes on, while an error loading the
' header list ends the run. ToDataTable is a separate reflection helper that turns a list of
' objects into a DataTable.
Imports System.Data.SqlClient
Imports System.Net
Imports Newtonsoft.Json
Imports System.Text

Public Class SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES
    Inherits SmartIntegrationTaskBase

    Dim myConnection As New SqlConnection()

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' The task identifier is set at construction, before RunProcess or DoSyncData can run.
    ''' </summary>
    Public Sub New()
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES
    End Sub

    ''' <summary>
    ''' Base sync work runs first, then headers are handled in the order returned.
    ''' Application.DoEvents is pumped between steps so the form repaints during this blocking loop.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        Call MyBase.DoSyncData()

        ' One timestamp for the whole run, kept to milliseconds and passed to every AddToTaskLog
        ' call, so task log entries from one run share it.
        Dim TaskStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim ProcessCount As Integer = 0

        ' Declared outside the Try so the run-level catch can name the last document reached, or
        ' an empty value if the failure came before the loop.
        Dim strDocumentNo As String = String.Empty
        Dim strAcLocationID As String = String.Empty
        Dim strAcPOSMachineID As String = String.Empty
        Dim dtOverrideSyncDate As New Date(1899, 1, 1)

        Try

            Dim objSIM As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim dt As DataTable = Nothing
            Dim strMessage As String = String.Empty
            ' A failure here throws to the run-level catch, so no document is sent at all.
            If DoGetPendingUploadPOSCashSalesHeader(AcIntegrationProjectMID, dt, strMessage) = False Then Throw New Exception(strMessage)

            Dim intTotalRowCount As Integer = dt.Rows.Count
            Dim intRowCount As Integer = 0

            ' The bar's maximum is the header count, and it advances by one per document before
            ' that document is uploaded.
            pbarMaster.Properties.Maximum = intTotalRowCount
            pbarMaster.Position = 0
            Application.DoEvents()

            For Each dr As DataRow In dt.Rows
                intRowCount += 1
                ' ProcessCount and intRowCount both rise once per header, so they stay equal.
                ProcessCount += 1

                strAcLocationID = dr("AcLocationID").ToString()
                strDocumentNo = dr("DocumentNo").ToString()

                lblProgress.Text = String.Format("Uploading POS Sales to Gross Synergy for location: {0}; Document Number: {1} [{2}/{3} records]", strAcLocationID, strDocumentNo, intRowCount.ToString("n0"), intTotalRowCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                ' Per-document guard: exceptions from mapping or reading rows end only this
                ' document, and the loop moves to the next header.
                Try
                Dim dtDetail As DataTable = Nothing
                Dim strMessageDtl As String = String.Empty
                ' A failure reading detail or payment rows is caught at the end of this document,
                ' so only this document is skipped.
                If DoGetPendingUploadPOSCashSales_Detail(strDocumentNo, dtDetail, strMessageDtl) = False Then Throw New Exception(strMessageDtl)

                Dim dtPayment As DataTable = Nothing
                Dim strMessagePay As String = String.Empty
                If DoGetPendingUploadPOSCashSales_Payment(strDocumentNo, dtPayment, strMessagePay) = False Then Throw New Exception(strMessagePay)

                Dim reqData As New SmartIntegration_LANRONEX_OrderAPI_Create_Request()
                With reqData
                    .RefNo = strDocumentNo
                    .CompCode = strAcLocationID
                    ' Only the date part is sent, so any time of day in DocumentDate is dropped.
                    .Date = Convert.ToDateTime(dr("DocumentDate")).ToString("yyyy-MM-dd")
                    .Remark = dr("DocumentRemark").ToString()

                    ' DeliverTo and Member are sent as new objects with nothing set here. Under
                    ' NullValueHandling.Ignore, any null properties they hold are left out of the
                    ' JSON.
                    Dim dto As New SmartIntegration_LANRONEX_OrderAPI_Create_DeliverTo()
                    .DeliverTo = dto

                    Dim objMember As New SmartIntegration_LANRONEX_OrderAPI_Create_Member()
                    .Member = objMember

                    Dim ilist As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Items)
                    For Each row As DataRow In dtDetail.Rows
                        Dim line As New SmartIntegration_LANRONEX_OrderAPI_Create_Items
                        With line
                            .StkNo = row("AcStockID").ToString()
                            ' ArticleNo carries the same stock ID as StkNo.
                            .ArticleNo = row("AcStockID").ToString()
                            .UOM = row("AcStockUOMID").ToString()
                            .PackQty = Convert.ToDecimal(row("StockUOMRate"))
                            .Price = Convert.ToDecimal(row("ItemPrice"))
                            .SalesOrderQty = Convert.ToDecimal(row("ItemQuantity"))

                            ' Flips the discount's sign against the quantity's sign. With quantity
                            ' 2 and discount 5, DiscAmt is -5; with quantity -1 (a return line)
                            ' and discount 5, DiscAmt is 5.
                            If .SalesOrderQty < 0 Then
                                .DiscAmt = Convert.ToDecimal(row("ItemDiscountAmount"))
                            Else
                                .DiscAmt = Convert.ToDecimal(row("ItemDiscountAmount")) * -1
                            End If

                            .TotalNetPrice = Convert.ToDecimal(row("ItemTotal"))

                            ' Guards the division. ItemTotal 30 with quantity 3 gives NetPrice 10,
                            ' ItemTotal -20 with quantity -2 gives 10, and quantity 0 gives 0
                            ' instead of a divide-by-zero.
                            If .SalesOrderQty = 0 Then
                                .NetPrice = 0
                            Else
                                .NetPrice = .TotalNetPrice / .SalesOrderQty
                            End If
                        End With
                        ilist.Add(line)
                    Next
                    .Items = ilist

                    Dim plist As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Payment)

                    ' A DBNull in any of these columns makes Convert.ToDecimal throw, which the
                    ' per-document catch turns into a skipped document.
                    Dim decAmountCash As Decimal = Convert.ToDecimal(dr("AmountCash"))
                    Dim decAmountChange As Decimal = Convert.ToDecimal(dr("AmountChange"))
                    Dim decAmountNet As Decimal = Convert.ToDecimal(dr("AmountNet"))

                    Dim decAmountCentBalance As Decimal = Convert.ToDecimal(dr("AmountCentBalance"))
                    Dim decAmountFinal As Decimal = Convert.ToDecimal(dr("AmountFinal"))

                    'Need to use AmountNet which is the final payable amount
                    Dim obj As New SmartIntegration_LANRONEX_OrderAPI_Create_Payment()
                    ' The whole net amount goes out as a single OnlineSales payment line. For
                    ' example, AmountNet 45.50 gives one payment with Amount 45.50.
                    Dim objo As New SmartIntegration_LANRONEX_OrderAPI_Create_Payment_ONLINE_SALES()
                    objo.Amount = decAmountNet
                    obj.OnlineSales = objo
                    plist.Add(obj)

                    .Payment = plist

                End With

                ' The create endpoint is built under the configured base ServiceUrl.
                Dim strURL As String = String.Format("{0}/salesorder/online/create", ServiceUrl)

                Dim jsonSettings As New JsonSerializerSettings()
                ' Null properties are omitted from the request, and MissingMemberHandling.Ignore
                ' lets the reply carry fields the response class does not declare.
                jsonSettings.NullValueHandling = NullValueHandling.Ignore
                jsonSettings.MissingMemberHandling = MissingMemberHandling.Ignore
                jsonSettings.StringEscapeHandling = StringEscapeHandling.Default

                Dim sbResponseData As New System.Text.StringBuilder()
                ' Serialized once; this same text is stored with the sync status record and the
                ' task log.
                Dim strPostData As String = JsonConvert.SerializeObject(reqData, jsonSettings)

                Try
                    ' This sets the protocol for the whole process's ServicePointManager, not just
                    ' this client.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    'Use the CredentialCache to specify the credentials.
                    Dim strServiceUri As String = ServiceUrl
                    Dim myCache As CredentialCache = New CredentialCache()
                    ' The Basic credentials are registered under the base ServiceUrl, which the
                    ' endpoint path sits beneath.
                    myCache.Add(New Uri(strServiceUri), "Basic", New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted))

                    ' The Using block creates the client per document and disposes it when that
                    ' document's upload ends.
                    Using wc As New SmartWebClientExtended(strURL)
                        wc.Credentials = myCache

                        wc.Headers.Set("Content-Type", "application/json")

                        Dim responseData As SmartIntegration_LANRONEX_OrderAPI_Create_Response = Nothing

                        Try
                            Dim dataout As Byte() = Encoding.UTF8.GetBytes(strPostData.ToString())
                            ' Any exception from the POST or from parsing the reply falls to the
                            ' catch below, so the document is recorded as FAILED.
                            Dim result As Byte() = wc.UploadData(strURL, "POST", dataout)
                            Dim returnString As String = Encoding.UTF8.GetString(result)
                            sbResponseData.AppendLine(returnString)
                            sbResponseData.AppendLine(String.Empty)

                            ' deserialises the object property and reserailises it as a json
                            Dim jsonResponse As Object = JsonConvert.DeserializeObject(returnString)
                            ' convert json object to string
                            Dim jsonResponseString As String = jsonResponse.ToString()

                            ' Deserializing into the typed class uses the reformatted text; a
                            ' reply that is not JSON has already thrown on the line above.
                            responseData = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_OrderAPI_Create_Response)(jsonResponseString, jsonSettings)

                            ' Message is made non-null so the logging and formatting below never
                            ' receive Nothing.
                            If responseData.Message Is Nothing Then
                                responseData.Message = String.Empty
                            End If

                            ' "0" is treated as success and anything else as a service-reported
                            ' failure. A missing Status throws here and lands in the catch below.
                            If responseData.Status.Equals("0") Then
                                ' On success the raw reply text is saved as the response,
                                ' alongside the posted JSON.
                                objSIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(strDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString(), SyncBy, responseData.Status, returnString, strPostData)

                                ' The success entry carries the row position and total; the
                                ' failure entries below pass zeros instead.
                                AddToTaskLog(TaskStartTime, ProcessCount, strDocumentNo, intRowCount, intTotalRowCount, 0, responseData.Message, strPostData)

                            Else
                                lblProgress.Text = String.Format("Failed to upload POS Cash Sales: {0}. {1}", strDocumentNo, responseData.Message)

                                ' The service's own Message is stored, while the task log below
                                ' gets the whole reformatted reply.
                                objSIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(strDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString(), SyncBy, responseData.Status, responseData.Message, strPostData)

                                DoAddLog(lblProgress.Text)
                                AddToTaskLog(TaskStartTime, ProcessCount, strDocumentNo, 0, 0, 0, jsonResponseString, strPostData)
                                ' The run is marked failed but the loop continues with the next
                                ' document.
                                SyncStatus = SyncStatusEnum.Failed

                            End If

                        Catch ex As Exception
                            ' Covers transport errors and unparseable replies. The exception text
                            ' is stored as the response, with no status code.
                            lblProgress.Text = String.Format("Failed to upload POS Cash Sales: {0}. {1}", strDocumentNo, ex.Message)

                            objSIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(strDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString(), SyncBy, "", ex.Message, strPostData)

                            DoAddLog(lblProgress.Text)
                            ' The task log entry here gets an empty payload rather than the posted
                            ' JSON.
                            AddToTaskLog(TaskStartTime, ProcessCount, strDocumentNo, 0, 0, 0, ex.Message, String.Empty)
                            SyncStatus = SyncStatusEnum.Failed

                        End Try

                    End Using

                Catch ex As Exception
                    ' Reached for errors outside the inner Try, such as New Uri rejecting a
                    ' malformed ServiceUrl. The error text is stored as the status message, and
                    ' the response fields are left empty.
                    sbResponseData.AppendLine(ex.Message)

                    lblProgress.Text = String.Format("Failed to upload POS Cash Sales: {0}. {1}", strDocumentNo, ex.Message)
                    objSIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(strDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString(), SyncBy, "", "", strPostData)

                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(TaskStartTime, ProcessCount, strDocumentNo, 0, 0, 0, ex.Message, sbResponseData.ToString())
                    SyncStatus = SyncStatusEnum.Failed
                End Try

                Catch ex As Exception
                    ' Errors reading detail or payment rows, or converting column values, land
                    ' here. No sync status record is saved, and the error goes only to the run log
                    ' and SyncErrorLog.
                    lblProgress.Text = String.Format("Failed to upload POS Cash Sales: {0}. {1}", strDocumentNo, ex.Message)
                    DoAddLog(lblProgress.Text)
                    SyncErrorLog.AppendLine(ex.Message)
                    SyncErrorLog.AppendLine(String.Format("Document Number: {0}", strDocumentNo))
                    SyncStatus = SyncStatusEnum.Failed
                End Try

            Next

            ' Resets the bar once every header has been attempted.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0
            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' Only failures outside the per-document guard reach here, such as the header query
            ' failing.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Document Number: {0}", strDocumentNo))
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds one column per public instance property, in GetProperties order. Each row's value
    ''' array is filled using that same array, so values line up with their columns.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dtResult As New DataTable(GetType(T).Name)
        Dim Props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props
            ' Nullable property types are unwrapped to their underlying type, so an Integer?
            ' property gives an Integer column.
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)

            ' A property named MAP always gets a Decimal column, whatever its declared type, so
            ' its values must convert to Decimal when the row is added.
            If prop.Name = "MAP" Then
                dtResult.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dtResult.Columns.Add(prop.Name, propType)
            End If

        Next
        For Each item As T In items
            Dim values As Object() = New Object(Props.Length - 1) {}
            For i = 0 To Props.Length - 1
                ' Article values are trimmed, so " A100 " is stored as "A100", while Nothing is
                ' kept as is.
                If Props(i).Name = "Article" Then
                    Dim strArticle As String = Props(i).GetValue(item, Nothing)
                    If strArticle IsNot Nothing Then
                        values(i) = strArticle.Trim()
                    Else
                        values(i) = strArticle

                    End If
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If

            Next
            dtResult.Rows.Add(values)
        Next
        Return dtResult
    End Function
End Class
