' Exports pending POS cash sales documents to a remote sales-order web service, one HTTP POST per
' document, and records each outcome. DoSyncData fetches the pending headers, then for each
' document fetches its detail and payment rows, builds a request model, serializes it to JSON and
' posts it with Basic credentials. The reply's Status decides whether the document is saved as
' SUCCESS or FAILED through SmartIntegrationManager. The progress label, progress bar, task log
' and SyncStatus are updated along the way. ToDataTable is a standalone reflection helper that
' turns a typed list into a DataTable.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Reflection
Imports Newtonsoft.Json

Public Class SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES
    Inherits SmartIntegrationTaskBase

    Private myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' RunProcess only passes the trigger method on to the base implementation.
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        AcIntegrationTaskMID = IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES
    End Sub

    ''' <summary>
    ''' Nested Try blocks limit how far a failure reaches. An error fetching the header list ends
    ''' the whole run through the outermost catch, while an error inside one document is caught for
    ''' that document and the loop moves on. SyncStatus becomes Failed as soon as any document
    ''' fails.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim vStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") 'FOR LOGGING
        Dim SuccessCount As Integer = 0

        Dim vDocNo As String = String.Empty
        Dim vAcCompanyCode As String = String.Empty
        Dim vAcLocationCode As String = String.Empty

        Dim vNewYearDate As New DateTime(1899, 1, 1)
        Dim vRequestDate As String = String.Empty

        Try
            Dim bll As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            'GET LIST OF POS CASH SALES TO EXPORT BY COMPANY
            Dim vTable As DataTable = Nothing
            Dim vErrorMessage As String = String.Empty
            ' The error text returned by the fetch becomes the exception message, which the
            ' outermost catch appends to SyncErrorLog.
            If DoGetPendingUploadPOSCashSalesHeader(AcIntegrationProjectMID, vTable, vErrorMessage) = False Then Throw New Exception(vErrorMessage)
            Dim vTotalRecords As Integer = vTable.Rows.Count
            Dim vCurrRowCount As Integer = 0

            ' The bar's maximum is the document count, and it advances before each document is
            ' processed, so failed documents still move it; DoEvents keeps the form repainting
            ' during this synchronous loop.
            pbarMaster.Properties.Maximum = vTotalRecords
            pbarMaster.Position = 0
            Application.DoEvents()

            For Each vRow As DataRow In vTable.Rows
                vCurrRowCount += 1
                SuccessCount += 1
                vAcLocationCode = vRow("AcLocationID").ToString
                vDocNo = vRow("DocumentNo").ToString

                ' The same text is written to the log, so each document gets one progress entry
                ' before its upload.
                lblProgress.Text = $"Uploading POS Sales to Gross Synergy for location: {vAcLocationCode}; Document Number: {vDocNo} [{vCurrRowCount.ToString("n0")}/{vTotalRecords.ToString("n0")} records]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()


                Try
                'GET DETAILS OF POS CASH SALES
                Dim vDetailTable As DataTable = Nothing
                Dim vDetailErrorMessage As String = String.Empty
                ' A failure here is caught at the end of this document, so only this
                ' document is skipped.
                If DoGetPendingUploadPOSCashSales_Detail(vDocNo, vDetailTable, vDetailErrorMessage) = False Then Throw New Exception(vDetailErrorMessage)

                'GET PAYMENT
                Dim vPaymentTable As DataTable = Nothing
                Dim vPaymentErrorMessage As String = String.Empty
                If DoGetPendingUploadPOSCashSales_Payment(vDocNo, vPaymentTable, vPaymentErrorMessage) = False Then Throw New Exception(vPaymentErrorMessage)

                'CREATE NEW MODEL OBJECTS
                Dim vManageAPI As New SmartIntegration_LANRONEX_OrderAPI_Create_Request
                With vManageAPI
                    .RefNo = vDocNo
                    .CompCode = vAcLocationCode

                    ' A DocumentDate that cannot be converted also throws, and only this
                    ' document is skipped.
                    Dim vDeliveryDate As String = Convert.ToDateTime(vRow("DocumentDate")).ToString("yyyy-MM-dd")

                    .[Date] = vDeliveryDate
                    .Remark = vRow("DocumentRemark").ToString
                    ' DeliverTo and Member are created empty so they still appear in the JSON;
                    ' with NullValueHandling.Ignore a null property would be left out entirely.
                    .DeliverTo = New SmartIntegration_LANRONEX_OrderAPI_Create_DeliverTo
                    .Member = New SmartIntegration_LANRONEX_OrderAPI_Create_Member

                    'INSERT ITEM LINES
                    Dim vListItems As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Items)
                    For Each vDetailRow As DataRow In vDetailTable.Rows
                        Dim vNewItem As New SmartIntegration_LANRONEX_OrderAPI_Create_Items
                        With vNewItem

                            ' The stock ID fills both StkNo and ArticleNo.
                            .StkNo = vDetailRow("AcStockID").ToString
                            .ArticleNo = vDetailRow("AcStockID").ToString
                            .UOM = vDetailRow("AcStockUOMID").ToString
                            .PackQty = Convert.ToDecimal(vDetailRow("StockUOMRate"))
                            .Price = Convert.ToDecimal(vDetailRow("ItemPrice"))
                            .SalesOrderQty = Convert.ToDecimal(vDetailRow("ItemQuantity"))
                            ' On sale lines the discount is sent with the opposite sign to the
                            ' quantity: quantity 2 with discount 5 gives DiscAmt -5, while a
                            ' negative quantity such as -1 keeps DiscAmt at 5.
                            If .SalesOrderQty < 0 Then
                                .DiscAmt = Convert.ToDecimal(vDetailRow("ItemDiscountAmount"))
                            Else
                                .DiscAmt = Convert.ToDecimal(vDetailRow("ItemDiscountAmount")) * -1
                            End If
                            .TotalNetPrice = Convert.ToDecimal(vDetailRow("ItemTotal"))
                            ' NetPrice is the per-unit price derived from the line total, e.g. a
                            ' total of 30 over a quantity of 3 gives 10; a zero quantity yields 0
                            ' instead of raising DivideByZeroException on Decimal division.
                            If .SalesOrderQty = 0 Then
                                .NetPrice = 0
                            Else
                                .NetPrice = .TotalNetPrice / .SalesOrderQty
                            End If

                        End With

                        vListItems.Add(vNewItem)
                    Next
                    .Items = vListItems

                    'PAYMENT
                    Dim vListPayment As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Payment)

                    ' Each of these header columns is converted to Decimal; a value that cannot be
                    ' converted throws, and the per-document catch skips this document.
                    Dim vPaymentAmount As Decimal = Convert.ToDecimal(vRow("AmountCash"))
                    Dim vPaymentChangeAmt As Decimal = Convert.ToDecimal(vRow("AmountChange"))
                    Dim vPaymentNetAmt As Decimal = Convert.ToDecimal(vRow("AmountNet"))
                    Dim vPaymentBalanceAmount As Decimal = Convert.ToDecimal(vRow("AmountCentBalance"))
                    Dim vPaymentFinalAmount As Decimal = Convert.ToDecimal(vRow("AmountFinal"))


                    ' One payment entry is sent per document, carrying AmountNet as its
                    ' OnlineSales amount.
                    Dim vNewPayment As New SmartIntegration_LANRONEX_OrderAPI_Create_Payment
                    vNewPayment.OnlineSales = New SmartIntegration_LANRONEX_OrderAPI_Create_Payment_ONLINE_SALES
                    vNewPayment.OnlineSales.Amount = vPaymentNetAmt

                    vListPayment.Add(vNewPayment)

                    .Payment = vListPayment


                End With

                Dim myRequestURL As String = $"{ServiceUrl}/salesorder/online/create"

                Dim settings As New JsonSerializerSettings
                ' Null properties are left out of the request JSON, and extra fields in the reply
                ' are ignored instead of failing deserialization, because the same settings are
                ' reused for the response.
                settings.NullValueHandling = NullValueHandling.Ignore
                settings.MissingMemberHandling = MissingMemberHandling.Ignore ' Ignore
                settings.StringEscapeHandling = StringEscapeHandling.Default

                Dim vLogRequest As New System.Text.StringBuilder
                ' The body is serialized once and reused in every sync-status record and log entry
                ' for this document.
                Dim vRequestBody As String = JsonConvert.SerializeObject(vManageAPI, settings)


                Try
                    ' This sets TLS 1.2 for the whole process through the shared
                    ' ServicePointManager, not just for this client.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    'CREATE NEW GS CREDENTIALS WITH USERNAME AND PASSWORD
                    Dim myServiceUrl As String = ServiceUrl
                    Dim myCredentialCache As New System.Net.CredentialCache
                    Dim myNetworkCredential As New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                    ' Basic credentials are registered for the base service URL; CredentialCache
                    ' matches by URI prefix, so the create endpoint under that base receives them.
                    myCredentialCache.Add(New System.Uri(myServiceUrl), "Basic", myNetworkCredential)

                    Using Client1 As New SmartWebClientExtended(myRequestURL)
                        Client1.Credentials = myCredentialCache
                        Client1.Headers.Set("Content-Type", "application/json")

                        Dim vResponse As SmartIntegration_LANRONEX_OrderAPI_Create_Response = Nothing

                        Try

                            ' The request and the response are both converted as UTF-8.
                            Dim vByteRequestBody As Byte() = System.Text.Encoding.UTF8.GetBytes(vRequestBody.ToString)

                            ' Any exception from posting, decoding or parsing the reply is handled
                            ' by the inner catch, which stores FAILED with an empty status code.
                            Dim vByteReponse As Byte() = Client1.UploadData(myRequestURL, "POST", vByteRequestBody)
                            Dim vStringReponse As String = System.Text.Encoding.UTF8.GetString(vByteReponse)
                            vLogRequest.AppendLine(vStringReponse)
                            vLogRequest.AppendLine(String.Empty)

                            ' The reply is first parsed generically and turned back into text.
                            ' That text is what gets deserialized into the typed response, and it
                            ' is also what is logged when the status signals failure.
                            Dim vTest = JsonConvert.DeserializeObject(vStringReponse)
                            Dim vContent As String = vTest.ToString


                            vResponse = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_OrderAPI_Create_Response)(vContent, settings)

                            ' A missing Message is replaced with an empty string before it is used
                            ' in the label, the database record and the task log.
                            If vResponse.Message Is Nothing Then vResponse.Message = String.Empty

                            ' A Status of "0" is the only success value and any other status is a
                            ' failure; a missing Status makes Equals throw, which the inner catch
                            ' records as FAILED.
                            If vResponse.Status.Equals("0") = True Then

                                'SAVE SUCCESS TO SERVER

                                bll.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(vDocNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString, SyncBy, vResponse.Status, vStringReponse, vRequestBody)

                                'ADD TO SYSTEM LOG
                                AddToTaskLog(vStartDateTime, SuccessCount, vDocNo, vCurrRowCount, vTotalRecords, 0, vResponse.Message, vRequestBody)
                            Else 'error

                                'FAILED TO UPLOAD POS CASH SALES
                                lblProgress.Text = $"Failed to upload POS Cash Sales: {vDocNo}. {vResponse.Message}"
                                ' For a rejected document, the service's message is stored in
                                ' place of the raw reply, with "Web Service error" as the error
                                ' text, and the task log entry gets zeroed row counts.
                                bll.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(vDocNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy, vResponse.Status, vResponse.Message, vRequestBody)

                                DoAddLog(lblProgress.Text)
                                AddToTaskLog(vStartDateTime, SuccessCount, vDocNo, 0, 0, 0, vTest.ToString, vRequestBody)
                                SyncStatus = SyncStatusEnum.Failed


                            End If


                        Catch ex As Exception

                            lblProgress.Text = $"Failed to upload POS Cash Sales: {vDocNo}. {ex.Message}"
                            bll.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(vDocNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy, "", ex.Message, vRequestBody)

                            DoAddLog(lblProgress.Text)
                            AddToTaskLog(vStartDateTime, SuccessCount, vDocNo, 0, 0, 0, ex.Message, String.Empty)
                            SyncStatus = SyncStatusEnum.Failed

                        End Try
                    End Using

                Catch ex As Exception
                    vLogRequest.AppendLine(ex.Message)

                    'FAILED TO UPLOAD POS CASH SALES
                    lblProgress.Text = $"Failed to upload POS Cash Sales: {vDocNo}. {ex.Message}"
                    ' This catch covers failures before the request is sent, such as building the
                    ' Uri from ServiceUrl or creating the client; the exception text is stored as
                    ' the error, and both the status code and the reply are empty.
                    bll.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(vDocNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString, SyncBy, "", "", vRequestBody)

                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(vStartDateTime, SuccessCount, vDocNo, 0, 0, 0, ex.Message, vLogRequest.ToString)
                    SyncStatus = SyncStatusEnum.Failed

                End Try

                Catch ex As Exception
                    ' Failures here come from fetching detail or payment rows or from building the
                    ' model. No sync status is saved to the database; only the label, the log and
                    ' SyncErrorLog are updated.
                    lblProgress.Text = $"Failed to upload POS Cash Sales: {vDocNo}. {ex.Message}"
                    DoAddLog(lblProgress.Text)
                    SyncErrorLog.AppendLine(ex.Message)
                    SyncErrorLog.AppendLine($"Document Number: {vDocNo}")
                    SyncStatus = SyncStatusEnum.Failed
                End Try

            Next

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Success is set only when no document marked the run as Failed.
            If SyncStatus <> SyncStatusEnum.Failed Then SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' Reached only for errors outside the per-document handling, such as the header fetch;
            ' vDocNo then holds the last document started, or its initial empty value if none was
            ' started.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Document Number: {vDocNo}")
            Application.DoEvents()

        End Try


    End Sub


    ''' <summary>
    ''' Builds a DataTable named after T with one column per public instance property, then adds one
    ''' row per item with values taken in the same property order. An empty list gives a table with
    ''' columns and no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim tb As DataTable = New DataTable(GetType(T).Name)
        Dim props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop As PropertyInfo In props
            ' Nullable(Of X) properties are unwrapped to X because a DataColumn does not accept
            ' Nullable types.
            Dim vPropType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)

            ' A property named MAP always gets a Decimal column, whatever its declared type.
            If prop.Name = "MAP" Then
                tb.Columns.Add(prop.Name, GetType(Decimal))
            Else
                tb.Columns.Add(prop.Name, vPropType)
            End If
        Next

        For Each item As T In items
            Dim values(props.Length - 1) As Object

            For i As Integer = 0 To props.Length - 1
                'inserting property values to datatable rows

                If props(i).Name = "Article" Then
                    ' Values of a property named Article are converted to String and trimmed; the
                    ' null-conditional call leaves Nothing as Nothing.
                    values(i) = CStr(props(i).GetValue(item, Nothing))?.Trim
                Else
                    values(i) = props(i).GetValue(item, Nothing)
                End If

            Next

            ' Rows.Add maps the array by position, which lines up because the columns were added
            ' in the same props order.
            tb.Rows.Add(values)
        Next

        Return tb
    End Function


End Class
