Imports System.Net
Imports System.Web
Imports SmartAccLibrary.SmartWebClient
Imports Newtonsoft.Json
Imports System.Text
Imports System.Windows.Forms.ListViewItem

''' <summary>
''' Confirms each pending POS cash sales document with the remote web service, one POST per
''' document, and records the outcome of each document through SmartIntegrationManager and the task
''' log. A failed document does not stop the loop.
''' </summary>
Public Class SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM
    Inherits SmartIntegrationTaskBase

    Private myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES_CONFIRM
    End Sub

    ''' <summary>
    ''' Runs after the base setup. It loads the pending headers, then for each row builds a confirm
    ''' request and posts it. The reply's Status decides between a SUCCESS and a FAILED record for
    ''' that document. SyncStatus becomes Failed as soon as any document fails and is only raised to
    ''' Success at the end if nothing failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' A single timestamp string is shared by every task-log entry of this run. LogCount
        ' numbers those entries one per document.
        Dim LogDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim LogCount As Integer = 0
        Dim xDocumentNo As String = String.Empty
        Dim xLocationID As String = String.Empty

        Dim defaultDate As Date = New Date(1899, 1, 1)

        Dim resultDocumentDate As String = String.Empty

        Try
            Dim SIM As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim dt As DataTable = Nothing

            Dim resultAcGSSWCPOSCashSales_Message = String.Empty

            ' A False return carries its reason in the message. Rethrowing it sends control to the
            ' outer Catch, so no document is processed.
            If DoGetPendingConfirmUploadPOSCashSalesHeader(AcIntegrationProjectMID, dt, resultAcGSSWCPOSCashSales_Message) = False Then
                Throw New Exception(resultAcGSSWCPOSCashSales_Message)
            End If

            Dim totalRecordCount As Integer = dt.Rows.Count
            Dim counter As Integer = 0

            pbarMaster.Properties.Maximum = totalRecordCount
            pbarMaster.Position = 0

            ' The loop runs synchronously on the UI thread, so DoEvents is what lets the label and
            ' progress bar repaint between documents.
            Application.DoEvents()

            For Each dr As DataRow In dt.Rows

                counter += 1
                LogCount += 1

                xLocationID = dr("AcLocationID").ToString
                xDocumentNo = dr("DocumentNo").ToString

                lblProgress.Text = String.Format("Confirming POS Sales to Gross Synergy for location: {0}; Document Number: {1} [{2}/{3} records]", xLocationID, xDocumentNo, counter.ToString("n0"), totalRecordCount.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                Dim TELRELOROrderAPI_Confirm_Request As New SmartIntegration_LANRONEX_OrderAPI_Confirm_Request
                ' Both values are URL-encoded because they are placed in the query string below.
                ' The same encoded forms also go into the JSON body, so a document "A B/1" is sent
                ' as "A+B%2f1" in both places.
                TELRELOROrderAPI_Confirm_Request.OrderID = HttpUtility.UrlEncode(xDocumentNo)
                TELRELOROrderAPI_Confirm_Request.CompCode = HttpUtility.UrlEncode(xLocationID)

                Dim _serviceURL As String = String.Format("{0}/salesorder/online/confirm", ServiceUrl)

                Dim JSONSerializerSetting As New JsonSerializerSettings()
                ' Null properties are left out of the request body. Extra fields in the reply are
                ' ignored instead of failing deserialization.
                JSONSerializerSetting.NullValueHandling = NullValueHandling.Ignore
                JSONSerializerSetting.MissingMemberHandling = MissingMemberHandling.Ignore
                JSONSerializerSetting.StringEscapeHandling = StringEscapeHandling.Default

                Dim DebugLogInfo As New StringBuilder

                Dim itemToUpdate_JSON As String = JsonConvert.SerializeObject(TELRELOROrderAPI_Confirm_Request, JSONSerializerSetting)
                ' The request goes to
                ' {ServiceUrl}/salesorder/online/confirm?OrderID=A%2b1&CompCode=L01, with the
                ' serialized JSON of the same two fields as the body.
                Dim tempServiceURL As String = String.Format("{0}?OrderID={1}&CompCode={2}", _serviceURL, TELRELOROrderAPI_Confirm_Request.OrderID, TELRELOROrderAPI_Confirm_Request.CompCode)

                Try

                    ' This is a process-wide setting, not a per-client one. It is set again before
                    ' every request, so each call uses TLS 1.2.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    Dim serviceBaseURL As String = ServiceUrl
                    Dim myCache As New CredentialCache()
                    Dim myCred As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                    ' CredentialCache matches request URIs by prefix, so registering Basic
                    ' credentials for the base ServiceUrl covers the longer confirm URL as well.
                    myCache.Add(New Uri(serviceBaseURL), "Basic", myCred)

                    Using wc As New SmartWebClientExtended(tempServiceURL)
                        wc.Credentials = myCache
                        wc.Headers.Set("Content-Type", "application/json")

                        Dim apiResponseObject As SmartIntegration_LANRONEX_OrderAPI_Confirm_Response = Nothing

                        Try
                            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(itemToUpdate_JSON.ToString)
                            ' UploadData throws on a failed HTTP status or a connection error, and
                            ' the inner Catch records that as a FAILED document.
                            Dim responseArray As Byte() = wc.UploadData(tempServiceURL, "POST", postBytes)
                            Dim responseJSON As String = System.Text.Encoding.UTF8.GetString(responseArray)

                            DebugLogInfo.AppendLine(responseJSON)
                            DebugLogInfo.AppendLine(String.Empty)

                            ' The reply is parsed once into a generic JSON value and then re-read
                            ' as the typed response. An empty reply gives Nothing here, so
                            ' _result.ToString throws and the document is recorded as FAILED by
                            ' the inner Catch.
                            Dim _result = JsonConvert.DeserializeObject(responseJSON)
                            apiResponseObject = JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_OrderAPI_Confirm_Response)(_result.ToString, JSONSerializerSetting)

                            ' Only a Status of "0" counts as confirmed; any other value is a
                            ' service-side rejection. A reply with no Status makes Equals throw,
                            ' which also ends in the inner Catch.
                            If apiResponseObject.Status.Equals("0") Then

                                ' The success record stores the returned status and message
                                ' together with the exact JSON that was sent.
                                SIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(xDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString, SyncBy,
                                                                                                   apiResponseObject.Status, apiResponseObject.Message, itemToUpdate_JSON)

                                AddToTaskLog(LogDate, LogCount, xDocumentNo, counter, totalRecordCount, 0, apiResponseObject.Message, itemToUpdate_JSON)

                            Else

                                lblProgress.Text = String.Format("Failed to confirm POS Cash Sales: {0}. {1}", xDocumentNo, apiResponseObject.Message)

                                SIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(xDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                                                                           apiResponseObject.Status, apiResponseObject.Message, itemToUpdate_JSON)

                                DoAddLog(lblProgress.Text)
                                ' On rejection the task log keeps the whole raw reply, not just
                                ' its message, and the counters are written as zero.
                                AddToTaskLog(LogDate, LogCount, xDocumentNo, 0, 0, 0, _result.ToString, itemToUpdate_JSON)

                                ' Marking the run Failed does not break the loop; the remaining
                                ' documents are still confirmed.
                                SyncStatus = SyncStatusEnum.Failed
                            End If

                        Catch ex As Exception
                            ' This handles request, parsing and status errors for the current
                            ' document. The record gets an empty service status and the exception
                            ' message in place of the service message.
                            lblProgress.Text = String.Format("Failed to confirm POS Cash Sales: {0}. {1}", xDocumentNo, ex.Message)
                            SIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(xDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                                                                           "", ex.Message, itemToUpdate_JSON)
                            DoAddLog(lblProgress.Text)
                            AddToTaskLog(LogDate, LogCount, xDocumentNo, 0, 0, 0, ex.Message, String.Empty)

                            SyncStatus = SyncStatusEnum.Failed
                        End Try
                    End Using
                Catch ex As Exception
                    ' This is reached by failures outside the inner handler, such as an invalid
                    ' ServiceUrl rejected by New Uri, or an exception raised while the inner
                    ' handler was itself saving a failure.
                    DebugLogInfo.AppendLine(ex.Message)

                    lblProgress.Text = String.Format("Failed to confirm POS Cash Sales: {0}. {1}", xDocumentNo, ex.Message)
                    SIM.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(xDocumentNo, AcIntegrationProjectMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString, SyncBy, "", "", itemToUpdate_JSON)
                    DoAddLog(lblProgress.Text)
                    AddToTaskLog(LogDate, LogCount, xDocumentNo, 0, 0, 0, ex.Message, DebugLogInfo.ToString)

                    SyncStatus = SyncStatusEnum.Failed
                End Try


            Next

            ' The bar is reset so the next task starts from empty.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = "Process completed."

            Application.DoEvents()

            ' Failed, once set by any document, is kept; Success is only assigned when every
            ' document went through.
            If SyncStatus <> SyncStatusEnum.Failed Then SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' This is reached when the pending list cannot be loaded or an error escapes the
            ' per-document handlers. SyncStatus is left as it was here.
            lblProgress.Text = "Process completed with errors."

            SyncErrorLog.AppendLine(ex.Message)
            ' xDocumentNo holds the last document reached, or stays empty if the failure came
            ' before the loop.
            SyncErrorLog.AppendLine(String.Format("Document Number: {0}", xDocumentNo))

            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one column per public instance property of T and one row per item. Nullable(Of X)
    ''' properties are unwrapped to X, because a DataColumn cannot hold a Nullable type.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        'Get all the properties 
        Dim Props() As System.Reflection.PropertyInfo = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props
            'Defining type of data column gives proper data table 
            Dim columnType As Type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            'Setting column names as Property names
            If prop.Name = "MAP" Then
                ' A MAP column is always Decimal whatever the property type, so its row values are
                ' converted to Decimal when the row is added.
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, columnType)
            End If

        Next
        For Each item As T In items
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                If Props(i).Name = "Article" Then
                    ' For an Article value, CStr of Nothing stays Nothing, so only non-null values
                    ' are trimmed; for example, " 1234 " is stored as "1234".
                    Dim _val As String = CStr(Props(i).GetValue(item, Nothing))
                    If _val IsNot Nothing Then
                        values(i) = _val.Trim
                    Else
                        values(i) = _val
                    End If
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next
            resultTable.Rows.Add(values)
        Next
        Return resultTable
    End Function

End Class
