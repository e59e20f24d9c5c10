' Confirms pending POS cash sales documents with a remote order service and records each outcome.
' DoSyncData loads the pending headers. For each row it posts a confirm request that carries the
' document number and location twice: as query-string values and as a JSON body. The request uses
' basic credentials from the task settings. The Status in the reply decides whether
' SmartIntegrationManager saves the record as SUCCESS or FAILED, and each outcome also goes to the
' task log. A failed document marks the run as failed but does not stop the loop; only a failure
' to load the headers ends the run early.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports DevExpress.XtraEditors
Imports DevExpress.XtraExport.Helpers
Imports DevExpress.XtraSpreadsheet.Commands
Imports System.Data.OleDb
Imports System.Reflection

Public Class SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM
    Inherits SmartIntegrationTaskBase
    Private myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        MyBase.New()
        ' The task identifier is fixed at construction, so every instance runs as the POS sales
        ' confirm task.
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES_CONFIRM
    End Sub
    ''' <summary>
    ''' Sends one confirm call per pending header row and records the result. Errors for a row are
    ''' caught at three levels: around the upload and parsing, around the client setup, and around
    ''' the whole row. Because of this, one bad document does not stop the rest. Errors before the
    ''' loop, such as failing to load the headers, fall to the outer catch, which writes the message
    ''' and the last document number to SyncErrorLog. This method only ever sets SyncStatus to
    ''' Failed, never to Success.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Taken once, so every task-log entry written in this run carries the same timestamp
        ' string, down to milliseconds.
        Dim vLogDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vCounter As Integer = 0
        ' Declared outside the Try so the outer catch can report the document being processed when
        ' the error escaped; it stays empty if loading the headers failed.
        Dim vDocumentNo As String = String.Empty
        Dim vLocationID As String = String.Empty
        Dim vDefaultDeliveryDate As Date = #01/01/1899#
        Dim vPONo As String = String.Empty

        Try

            Dim myClsSmartIntegration As SmartIntegrationManager = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim vErrorMessage As String = String.Empty
            Dim dt As DataTable = Nothing

            Dim vRecordCount As Integer = 0
            Dim vCurrentIndex As Integer = 0

            ' The helper fills dt and reports failure through its return value and vErrorMessage.
            ' Throwing here sends that message to the outer catch, which ends the run before any
            ' document is confirmed.
            If Me.DoGetPendingConfirmUploadPOSCashSalesHeader(AcIntegrationProjectMID, dt, vErrorMessage) = False Then
                Throw New Exception(vErrorMessage)
            End If

            ' An empty table skips the loop: the progress bar is reset and completion is reported
            ' with no calls made.
            vRecordCount = dt.Rows.Count
            vCurrentIndex = 0

            'prepare the ProgressBar
            pbarMaster.Properties.Maximum = vRecordCount
            pbarMaster.Position = 0
            ' Lets the form repaint the label and progress bar, because the whole loop runs
            ' synchronously.
            Application.DoEvents()

            'Read the Transaction into the document
            For Each ldrItemDataRow As DataRow In dt.Rows
                vCurrentIndex = vCurrentIndex + 1
                ' vCounter is passed to every AddToTaskLog call for this row, while vCurrentIndex
                ' goes only to the progress text and the success entry.
                vCounter = vCounter + 1

                '2. Start confirming the record with API call
                vLocationID = ldrItemDataRow("AcLocationID").ToString
                vDocumentNo = ldrItemDataRow("DocumentNo").ToString

                lblProgress.Text = String.Format("Confirming POS Sales to Gross Synergy for location: {0}; Document Number: {1} [{2}/{3} records]", vLocationID, vDocumentNo, vCurrentIndex.ToString("n0"), vRecordCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                Try
                    Dim vAPIConfirm_Request As SmartIntegration_LANRONEX_OrderAPI_Confirm_Request
                    Dim vUploadURL As String = String.Format("{0}/salesorder/online/confirm", ServiceUrl)
                    ' Null properties are left out of the JSON, and unknown members in the reply
                    ' are ignored, so extra fields returned by the service do not break
                    ' deserialization.
                    Dim vJsonSettings As New Newtonsoft.Json.JsonSerializerSettings() With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore, .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore, .StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.Default}

                    Dim vResponseText As New System.Text.StringBuilder

                    '3. Prepare and send the confirm api request to GS
                    vAPIConfirm_Request = New SmartIntegration_LANRONEX_OrderAPI_Confirm_Request
                    ' Both values are URL-encoded before they are stored, so the JSON body carries
                    ' the encoded form as well. For example, a document number "A 1/2" becomes
                    ' "A+1%2f2" in both the query string and the body.
                    vAPIConfirm_Request.OrderID = HttpUtility.UrlEncode(vDocumentNo)
                    vAPIConfirm_Request.CompCode = HttpUtility.UrlEncode(vLocationID)
                    Dim vSerializedContent As String = Newtonsoft.Json.JsonConvert.SerializeObject(vAPIConfirm_Request, vJsonSettings)
                    ' The resulting URL has the shape
                    ' ServiceUrl/salesorder/online/confirm?OrderID=...&CompCode=..., built from
                    ' the already encoded values.
                    Dim vEncodedUri As String = $"{vUploadURL}?OrderID={vAPIConfirm_Request.OrderID}&CompCode={vAPIConfirm_Request.CompCode}"

                    Try
                        ' SecurityProtocol is process-wide, so this lets the operating system
                        ' choose the TLS version for every later connection, not only this one.
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
                        Dim vUri As String = ServiceUrl
                        Dim myCache As New CredentialCache()
                        Dim vBasicCredential As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                        ' The credential is registered under the ServiceUrl root for the Basic
                        ' scheme. CredentialCache matches by URI prefix, so the same credential
                        ' also serves the longer confirm URL. New Uri throws on a malformed
                        ' ServiceUrl, and the middle catch then records FAILED with that message.
                        myCache.Add(New Uri(vUri), "Basic", vBasicCredential)
                        Dim myClient = New SmartWebClientExtended(vEncodedUri)
                        Using (myClient)
                            myClient.Credentials = myCache
                            myClient.Headers.Set("Content-Type", "application/json")

                            Dim vAPIConfirm_Response As SmartIntegration_LANRONEX_OrderAPI_Confirm_Response = Nothing

                            Try
                                Dim vByteSource() As Byte
                                Dim vByteResult() As Byte
                                Dim vStrResult As String
                                ' The body and the decoded response below are both UTF-8.
                                vByteSource = System.Text.Encoding.UTF8.GetBytes(vSerializedContent.ToString)
                                ' Posts the UTF-8 JSON bytes; a transport or HTTP error thrown
                                ' here is handled by the inner catch below.
                                vByteResult = myClient.UploadData(vEncodedUri, "POST", vByteSource)

                                vStrResult = System.Text.Encoding.UTF8.GetString(vByteResult)

                                ' The raw reply is collected in vResponseText, which only the
                                ' middle catch's task-log entry reads.
                                vResponseText.AppendLine(vStrResult)
                                vResponseText.AppendLine(String.Empty)

                                ' The reply is first parsed into an untyped object and turned back
                                ' into JSON text with ToString, then parsed again into the typed
                                ' response. Text that is not JSON throws here and lands in the
                                ' inner catch.
                                Dim vTempJsonObject = Newtonsoft.Json.JsonConvert.DeserializeObject(vStrResult)
                                vAPIConfirm_Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartIntegration_LANRONEX_OrderAPI_Confirm_Response)(vTempJsonObject.ToString, vJsonSettings)

                                ' Only the exact string "0" counts as success; any other value,
                                ' such as "00", takes the failed branch. A null Status throws on
                                ' Equals, and the inner catch records it as a failure.
                                If vAPIConfirm_Response.Status.Equals("0") = True Then
                                    'Success.
                                    myClsSmartIntegration.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(vDocumentNo,
                                                                                                                                         AcIntegrationProjectMID,
                                                                                                                                         Now,
                                                                                                                                         SyncStartDate,
                                                                                                                                         Now,
                                                                                                                                         "SUCCESS",
                                                                                                                                         String.Empty,
                                                                                                                                         SyncTriggerMethod.ToString,
                                                                                                                                         SyncBy,
                                                                                                                                         vAPIConfirm_Response.Status,
                                                                                                                                         vAPIConfirm_Response.Message,
                                                                                                                                         vSerializedContent)

                                    ' Success entries carry the row position and the total, while
                                    ' every failure entry below passes zeros in those places.
                                    AddToTaskLog(vLogDate,
                                                 vCounter,
                                                 vDocumentNo,
                                                 vCurrentIndex,
                                                 vRecordCount,
                                                 0,
                                                 vAPIConfirm_Response.Message,
                                                 vSerializedContent)
                                Else
                                    'Failed to update. Message
                                    lblProgress.Text = String.Format("Failed to confirm POS Cash Sales: {0}. {1}", vDocumentNo, vAPIConfirm_Response.Message)

                                    ' A rejected confirm is stored as FAILED with the fixed text
                                    ' "Web Service error", alongside the service's own status and
                                    ' message.
                                    myClsSmartIntegration.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(vDocumentNo, AcIntegrationProjectMID,
                                                                                                                                         Now, SyncStartDate,
                                                                                                                                         Now,
                                                                                                                                         "FAILED",
                                                                                                                                         "Web Service error",
                                                                                                                                         SyncTriggerMethod.ToString,
                                                                                                                                         SyncBy,
                                                                                                                                         vAPIConfirm_Response.Status,
                                                                                                                                         vAPIConfirm_Response.Message,
                                                                                                                                         vSerializedContent)
                                    DoAddLog(lblProgress.Text)
                                    ' This entry carries the document number and the full
                                    ' response text.
                                    AddToTaskLog(vLogDate,
                                                 vCounter,
                                                 vDocumentNo,
                                                 0,
                                                 0,
                                                 0,
                                                 vTempJsonObject.ToString,
                                                 vSerializedContent)
                                    ' Marks the run as failed but lets the loop carry on with the
                                    ' next document.
                                    Me.SyncStatus = SyncStatusEnum.Failed
                                End If
                            Catch ex As Exception
                                ' Reached when the upload, decoding or parsing fails. There is no
                                ' service status in this case, so an empty status and the
                                ' exception message are stored instead.
                                lblProgress.Text = String.Format("Failed to confirm POS Cash Sales: {0}. {1}", vDocumentNo, ex.Message)
                                myClsSmartIntegration.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(vDocumentNo, AcIntegrationProjectMID,
                                                                                                                                         Now, SyncStartDate,
                                                                                                                                         Now,
                                                                                                                                         "FAILED",
                                                                                                                                         "Web Service error",
                                                                                                                                         SyncTriggerMethod.ToString,
                                                                                                                                         SyncBy,
                                                                                                                                         "",
                                                                                                                                         ex.Message,
                                                                                                                                         vSerializedContent)
                                DoAddLog(lblProgress.Text)
                                ' This entry passes an empty string where the other entries pass
                                ' request or response text.
                                AddToTaskLog(vLogDate,
                                             vCounter,
                                             vDocumentNo,
                                             0,
                                             0,
                                             0,
                                             ex.Message,
                                             String.Empty)
                                Me.SyncStatus = SyncStatusEnum.Failed
                            End Try
                        End Using
                    Catch ex As Exception
                        ' Reached for errors in the client setup, or for errors thrown by the
                        ' inner catch's own saving and logging. The exception message becomes the
                        ' stored error text, and the task log receives whatever response text was
                        ' collected.
                        vResponseText.AppendLine(ex.Message)
                        lblProgress.Text = String.Format("Failed to confirm POS Cash Sales: {0}. {1}", vDocumentNo, ex.Message)
                        myClsSmartIntegration.DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(vDocumentNo, AcIntegrationProjectMID,
                                                                                                                                     Now, SyncStartDate,
                                                                                                                                     Now,
                                                                                                                                     "FAILED",
                                                                                                                                     ex.Message,
                                                                                                                                     SyncTriggerMethod.ToString,
                                                                                                                                     SyncBy,
                                                                                                                                     "",
                                                                                                                                     "",
                                                                                                                                     vSerializedContent)
                        DoAddLog(lblProgress.Text)
                        AddToTaskLog(vLogDate,
                                     vCounter,
                                     vDocumentNo,
                                     0,
                                     0,
                                     0,
                                     ex.Message,
                                     vResponseText.ToString)
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End Try

                Catch ex As Exception
                    ' Last handler for a row. It is reached, for example, when saving the failed
                    ' status in the middle catch itself throws. It only updates the label and the
                    ' screen log; it writes nothing to the database or the task log.
                    lblProgress.Text = String.Format("Failed to confirm POS Sales Document: {0}. {1}", vDocumentNo, ex.Message)

                    DoAddLog(lblProgress.Text)
                    Me.SyncStatus = SyncStatusEnum.Failed
                End Try
            Next
            ' Resets the bar once the loop ends, whether or not any document failed.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            ' Only errors that escape the loop reach here. The document number points at the last
            ' row started, or is empty if the failure came before the loop.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine($"Document Number: {vDocumentNo}")
            Application.DoEvents()
        End Try

    End Sub
    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property and one row
    ''' per item in list order. A Nullable(Of X) property gets a column of type X, because
    ''' DataColumn does not accept Nullable types. A property named MAP always gets a Decimal
    ''' column. Values of a property named Article are trimmed, and Nothing is kept as Nothing. An
    ''' empty list gives a table that has columns but no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
        For Each prop As PropertyInfo In Props
            Dim vPropType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If prop.Name = "MAP" Then
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, vPropType)
            End If
        Next
        For Each item In items
            ' values is filled in the same property order used to create the columns, and Rows.Add
            ' relies on that order to place each value in its column.
            Dim values As Object() = New Object(Props.Length - 1) {}
            For i As Integer = 0 To Props.Length - 1
                'inserting property values to datatable rows
                If Props(i).Name = "Article" Then
                    Dim v As String
                    v = Props(i).GetValue(item, Nothing)
                    If v IsNot Nothing Then
                        values(i) = v.Trim
                    Else
                        values(i) = v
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
