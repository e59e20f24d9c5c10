' Posts ready POS cash bank-in records to an SAP financial transaction web service, one header row
' per call, and stores each outcome. DoSyncData reads the ready rows through CaringSAPManager and
' turns each into one GPOS transaction holding a single MYR financial movement. It sends that
' transaction over SOAP 1.1 with Basic credentials from the base class, and saves a SUCCESS or
' FAILED status with the response status, message ID and payload JSON. Only the web service part
' is caught per row; an exception while reading a row reaches the outer Catch and ends the loop.
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Reflection
Imports CsvHelper
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Commands
Imports Newtonsoft.Json
Imports SmartAccLibrary.SAPIntegrationClasses
Imports System.Linq

Public Class CARSAPTaskRun_Upload_POS_Cash_Bank_In_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlConnection


    Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        ' Tags this instance with the POS cash bank-in PROD upload task value, held in the
        ' AcCARSAPTaskMID member of CARSAPTaskBase.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_POS_CASH_BANK_IN_PROD
    End Sub

    ''' <summary>
    ''' Runs the base step first, then performs the whole upload inline, so every row is read,
    ''' posted and recorded within this method.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Taken once per run, so every task log entry from this run shares the same timestamp.
        Dim tsNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iCountProcess As Integer = 0

        ' Declared outside the Try so the outer Catch can report the location of the last row
        ' read; the other per-row values are local to the loop.
        Dim strAcCARPOSCashBankInMID As String = String.Empty
        Dim strAcLocationID As String = String.Empty
        Dim strDocumentNo As String = String.Empty
        ' Placeholder value until the first row's business date is read.
        Dim dtBusinessDate As Date = New Date(1899, 1, 1)

        Try

            Dim myVALLAVIAManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim dtCARPOSCashBankInM As DataTable = Nothing
            Dim strDBErrMsg As String = String.Empty

            ' Returns False with strDBErrMsg filled when the headers cannot be read; that path
            ' posts nothing and reports the message to SyncErrorLog.
            If myVALLAVIAManager.DoGetPosCashBankInReadyUploadHeader(dtCARPOSCashBankInM, strDBErrMsg) = True Then

                dtCARPOSCashBankInM.TableName = "AcCARPOSCashBankInM"

                Dim iTotalRecord As Integer = dtCARPOSCashBankInM.Rows.Count
                Dim iCountRecord As Integer = 0
                pbarMaster.Properties.Maximum = iTotalRecord
                pbarMaster.Position = 0

                ' Every column is converted here, before the web service Try. A DBNull or invalid
                ' date, ItemNo or Amount throws to the outer Catch, so this row and all later rows
                ' go unposted and unrecorded in this run.
                For Each drCARPOSCashBankInM As DataRow In dtCARPOSCashBankInM.Rows
                    strDocumentNo = drCARPOSCashBankInM("DocumentNo").ToString()
                    strAcLocationID = drCARPOSCashBankInM("AcLocationID").ToString
                    dtBusinessDate = Convert.ToDateTime(drCARPOSCashBankInM("BusinessDate"))
                    strAcCARPOSCashBankInMID = drCARPOSCashBankInM("AcCARPOSCashBankInMID").ToString()
                    Dim strTransactionType As String = drCARPOSCashBankInM("TransactionType").ToString()
                    Dim strAcTerminalID As String = drCARPOSCashBankInM("AcTerminalID").ToString()
                    Dim strReceiptNo As String = drCARPOSCashBankInM("ReceiptNo").ToString()
                    Dim dtBankInDate As Date = Convert.ToDateTime(drCARPOSCashBankInM("BankInDate"))
                    Dim dtBeginTime As DateTime = Convert.ToDateTime(drCARPOSCashBankInM("BeginTime"))
                    Dim dtEndTime As DateTime = Convert.ToDateTime(drCARPOSCashBankInM("EndTime"))
                    Dim strAcPersonalID As String = drCARPOSCashBankInM("AcPersonalID").ToString()
                    ' The item number comes from the header row itself, because each row yields
                    ' exactly one financial movement.
                    Dim idxItemNo As Integer = Convert.ToInt32(drCARPOSCashBankInM("ItemNo"))
                    Dim strAcVALLAVIACashBankInTypeID As String = drCARPOSCashBankInM("AcVALLAVIACashBankInTypeID").ToString()
                    Dim decAmount As Decimal = Convert.ToDecimal(drCARPOSCashBankInM("Amount"))
                    Dim strReference As String = drCARPOSCashBankInM("Reference").ToString()

                    iCountProcess += 1
                    iCountRecord += 1

                    pbarMaster.Position += 1
                    lblProgress.Text = String.Format("Posting: {0} [Business Date: {1}, Location: {2}] [{3}/{4} Records]", strDocumentNo, dtBusinessDate.ToString("yyyy-MM-dd"), strAcLocationID, iCountRecord.ToString("n0"), iTotalRecord.ToString("n0"))

                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()


                    Dim WebService As New CaringSAP_PROD_POS_CashBankIn_Upload.SI_FinancialTransactionCreateRequest_Sync_OutService
                    ' Created before the call so the Catch has an object to inspect even when the
                    ' call throws.
                    Dim Response As New CaringSAP_PROD_POS_CashBankIn_Upload.DT_FinancialTransaction_GPOS_Response

                    '==== Prepare Items
                    Dim ls_GPOSTransactionItem As New List(Of CaringSAP_PROD_POS_CashBankIn_Upload.DT_FinancialTransaction_GPOSTransactionItem)
                    Dim CashBankInItem As New CaringSAP_PROD_POS_CashBankIn_Upload.DT_FinancialTransaction_GPOSTransactionItem
                    CashBankInItem.ItemNo = idxItemNo.ToString
                    CashBankInItem.FinancialType = strAcVALLAVIACashBankInTypeID
                    ' Sent as text with two decimals, for example 250 becomes "250.00", using the
                    ' current culture's decimal separator.
                    CashBankInItem.Amount = decAmount.ToString("F2")
                    ' Every movement is sent in MYR; the row carries no currency column.
                    CashBankInItem.Currency = "MYR"
                    CashBankInItem.Reference = strReference

                    ls_GPOSTransactionItem.Add(CashBankInItem)

                    '==== Header 
                    Dim ls_GPOSTransaction As New List(Of CaringSAP_PROD_POS_CashBankIn_Upload.DT_FinancialTransaction_GPOSTransaction)
                    Dim GPOSTrans As New CaringSAP_PROD_POS_CashBankIn_Upload.DT_FinancialTransaction_GPOSTransaction
                    With GPOSTrans
                        .TransactionType = strTransactionType
                        ' The business date is sent as yyyyMMdd, while begin and end times are
                        ' sent as yyyyMMddHHmmss on a 24-hour clock.
                        .BusinessDate = dtBusinessDate.ToString("yyyyMMdd")
                        .Store = strAcLocationID
                        .POSID = strAcTerminalID
                        .ReceiptNo = strReceiptNo
                        .BeginTime = dtBeginTime.ToString("yyyyMMddHHmmss")
                        .EndTime = dtEndTime.ToString("yyyyMMddHHmmss")
                        .CashierID = strAcPersonalID
                        .FinancialMovement = ls_GPOSTransactionItem.ToArray
                    End With

                    ' Each call carries a one-element array holding this single transaction.
                    ls_GPOSTransaction.Add(GPOSTrans)

                    ' The JSON is only stored with the sync status; it is serialized from the
                    ' list, so it is an array holding one object.
                    Dim json_settings As New JsonSerializerSettings()
                    json_settings.NullValueHandling = NullValueHandling.Ignore
                    json_settings.MissingMemberHandling = MissingMemberHandling.Ignore
                    json_settings.StringEscapeHandling = StringEscapeHandling.Default
                    json_settings.Formatting = Formatting.Indented

                    Dim serializeJSon As String = JsonConvert.SerializeObject(ls_GPOSTransaction, json_settings)


                    Try

                        Dim cache As New System.Net.CredentialCache
                        Dim e As New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                        Dim u As String = ServiceUrl


                        ' The credential is bound to ServiceUrl with the Basic scheme; a malformed
                        ' URL makes New Uri throw into the Catch below.
                        cache.Add(New Uri(u), "Basic", e)
                        WebService.Credentials = cache
                        WebService.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                        Response = WebService.SI_FinancialTransactionCreateRequest_Sync_Out(ls_GPOSTransaction.ToArray)

                        ' Only a status equal to "OK" counts as success; any other status,
                        ' including an empty one, marks the row FAILED with "Web Service error".
                        If Response.Response.Status = "OK" Then
                            myVALLAVIAManager.DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status(strAcCARPOSCashBankInMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString, SyncBy,
                                                             Response.Response.Status, Response.Response.MessageID, serializeJSon)

                            ' Rows are logged under the header ID rather than the document number;
                            ' the counters are 1, 1, 0 on success and 1, 0, 1 on failure.
                            AddToTaskLog(tsNow, iCountProcess, strAcCARPOSCashBankInMID, 1, 1, 0, String.Format("Location:{0};Date:{1};ReceiptNo:{2}", strAcLocationID, dtBusinessDate.ToString("yyyy-MM-dd"), strReceiptNo), String.Empty)

                        Else
                            myVALLAVIAManager.DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status(strAcCARPOSCashBankInMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                                                   Response.Response.Status, Response.Response.MessageID, serializeJSon)
                            AddToTaskLog(tsNow, iCountProcess, strAcCARPOSCashBankInMID, 1, 0, 1, String.Format("Location:{0};Date:{1};ReceiptNo:{2};Response Status:{3};Response Message ID:{4}", strAcLocationID, dtBusinessDate.ToString("yyyy-MM-dd"), strReceiptNo, Response.Response.Status, Response.Response.MessageID), String.Empty)

                        End If
                    Catch ex As Exception

                        ' Response is either the blank instance created before the call or the
                        ' reply, if the call returned. The reply or its inner Response can be
                        ' Nothing, so Status and MessageID fall back to empty strings.
                        Dim strResposeStatus As String = String.Empty
                        Dim strResposeMessageID As String = String.Empty
                        If Not Response Is Nothing AndAlso Not Response.Response Is Nothing Then
                            strResposeStatus = Response.Response.Status
                            strResposeMessageID = Response.Response.MessageID
                        End If

                        ' The row is marked FAILED with the exception text, keeping whatever
                        ' status and message ID were recovered above.
                        myVALLAVIAManager.DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status(strAcCARPOSCashBankInMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString, SyncBy, strResposeStatus, strResposeMessageID, serializeJSon)
                        AddToTaskLog(tsNow, iCountProcess, strAcCARPOSCashBankInMID, 1, 0, 1, String.Format("Location:{0};Date:{1};ReceiptNo:{2};Response Status:{3};Response Message ID:{4};Exception:{5}", strAcLocationID, dtBusinessDate.ToString("yyyy-MM-dd"), strReceiptNo, strResposeStatus, strResposeMessageID, ex.Message), String.Empty)
                    End Try
                Next

                ' Set even when individual rows failed; those rows carry FAILED statuses and task
                ' log entries.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."

                SyncErrorLog.AppendLine("Unable to retrieve POS Cash Bank In Header.")
                SyncErrorLog.AppendLine(strDBErrMsg)

                Application.DoEvents()

            End If

            Application.DoEvents()
        Catch ex As Exception

            ' Reached when the manager, the header fetch or a row read throws, or when a save
            ' inside the per-row Catch throws.
            lblProgress.Text = "Process completed with errors."

            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strAcLocationID))

            Application.DoEvents()
        End Try

    End Sub



    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property, each
    ''' unwrapped from Nullable(Of T), and one row per item filled in the same property order. A
    ''' property named Quantity always gets a Decimal column. An empty list gives a table with
    ''' columns but no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)

        Dim infos = GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.[Public])
        For Each info In infos
            Dim columnType = If(info.PropertyType.IsGenericType AndAlso info.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(info.PropertyType), info.PropertyType)
            If info.Name = "Quantity" Then
                dataTable.Columns.Add(info.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(info.Name, columnType)
            End If

        Next

        For Each item In items
            Dim values = New Object(infos.Length - 1) {}
            For i = 0 To infos.Length - 1
                values(i) = infos(i).GetValue(item, Nothing)
            Next
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

End Class
