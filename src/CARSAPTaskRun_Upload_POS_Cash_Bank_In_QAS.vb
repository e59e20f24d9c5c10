' Reads POS cash bank-in rows that are ready for upload through CaringSAPManager and sends each
' row to a SOAP web service as a one-item financial transaction, using Basic credentials. Each
' row's result is written back through DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status and
' AddToTaskLog, and the progress bar and label are updated as the loop runs. The constructor sets
' the task identifier, and RunProcess only forwards to the base class. A shared generic helper
' builds a DataTable from a list of objects by reflection.
Imports System.Data.SqlClient
Imports System.Globalization
Imports ValbeRo.CaringSAP
Imports ValbeRo.WelviDex_QAS_POS_CashBankIn_Upload
Imports Newtonsoft.Json

Public Class CARSAPTaskRun_Upload_POS_Cash_Bank_In_QAS
    Inherits CARSAPTaskBase
    Private myConnection As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Adds nothing to the base behaviour; the only work here is the call to MyBase.RunProcess.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub
    Public Sub New()
        MyBase.New()
        'Apply record
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_POS_CASH_BANK_IN_QAS
    End Sub

    ''' <summary>
    ''' Each row is built and sent in its own try block, so a bad field value, a web service or a
    ''' response error marks only that row FAILED and the loop moves on. An empty BusinessDate
    ''' escapes to the outer catch and ends the run, leaving the later rows unsent.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Taken once before the loop, so every AddToTaskLog entry written in this run carries the
        ' same log datetime.
        Dim strThisLogDatetime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Both counters rise together, so the third row gives 3 in each. The count goes to
        ' AddToTaskLog, and the running number goes only to the progress text.
        Dim intTotalRecordCount As Integer = 0
        ' These four are declared outside the Try so the outer Catch can still report the location
        ' of the row that was being processed when the run stopped.
        Dim strAcCARPOSCashBankInMID As String = String.Empty
        Dim strDocumentNo As String = String.Empty
        Dim _location As String = String.Empty
        ' The 1899-01-01 default is only seen if a failure happens before the first row's
        ' BusinessDate is read.
        Dim _date As Date = New Date(1899, 1, 1)

        Try
            Dim oManager As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dt As DataTable = Nothing
            Dim strMessage As String = String.Empty

            ' On False, dt is not used. Only strMessage is kept, and it goes to SyncErrorLog in
            ' the Else branch.
            If oManager.DoGetPosCashBankInReadyUploadHeader(dt, strMessage) Then
                dt.TableName = "AcCARPOSCashBankInM"

                Dim intTotalRecords As Integer = dt.Rows.Count()
                Dim intRunningNo As Integer = 0

                'Apply record
                pbarMaster.Properties.Maximum = intTotalRecords
                pbarMaster.Position = 0

                For Each dr As DataRow In dt.Rows
                    strDocumentNo = dr("DocumentNo").ToString()
                    _location = dr("AcLocationID").ToString()
                    ' Convert.ToDateTime throws on DBNull, so an empty BusinessDate stops the whole
                    ' run, not just this row. The other conversions run inside the row's Try below.
                    _date = Convert.ToDateTime(dr("BusinessDate"))

                    strAcCARPOSCashBankInMID = dr("AcCARPOSCashBankInMID").ToString()

                    Dim _trans_type As String = dr("TransactionType").ToString()
                    Dim _pos As String = dr("AcTerminalID").ToString()
                    Dim _receipt As String = dr("ReceiptNo").ToString()

                    intTotalRecordCount += 1
                    intRunningNo += 1

                    'Apply record 
                    pbarMaster.Position += 1
                    ' "n0" groups digits by the current culture, so 1234 records show as 1,234 in
                    ' the progress text.
                    lblProgress.Text = String.Format("Posting: {0} [Business Date: {1}, Location: {2}] [{3}/{4} Records]", strDocumentNo, _date.ToString("yyyy-MM-dd"), _location, intRunningNo.ToString("n0"), intTotalRecords.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    ' Lets the form repaint the label and bar between rows, because the loop runs
                    ' synchronously.
                    Application.DoEvents()

                    ' A new proxy and response are created for each row. If the service call
                    ' throws, response_json stays the fresh object, whose Response may be Nothing.
                    Dim sv As New SI_FinancialTransactionCreateRequest_Sync_OutService
                    Dim response_json As New DT_FinancialTransaction_GPOS_Response
                    ' Stays empty if a conversion fails before serialization, and the empty string
                    ' is then saved with the FAILED status.
                    Dim json_request As String = String.Empty

                    Try
                    ' A DBNull or unconvertible value in any of these fields throws into this
                    ' row's Catch, so only this row is marked FAILED.
                    Dim _bank_in_date As Date = Convert.ToDateTime(dr("BankInDate"))
                    Dim _begin_time As Date = Convert.ToDateTime(dr("BeginTime"))
                    Dim _end_time As Date = Convert.ToDateTime(dr("EndTime"))
                    Dim _person As String = dr("AcPersonalID").ToString()
                    Dim _item_no As Integer = Convert.ToInt32(dr("ItemNo"))
                    Dim _bank_in_type As String = dr("AcCARSAPCashBankInTypeID").ToString()
                    Dim _cash_amt As Decimal = Convert.ToDecimal(dr("Amount"))
                    Dim _misc As String = dr("Reference").ToString()

                    'financial movement
                    Dim list_FinancialMovement As New List(Of DT_FinancialTransaction_GPOSTransactionItem)
                    Dim record_FinancialMovement As New DT_FinancialTransaction_GPOSTransactionItem

                    record_FinancialMovement.ItemNo = _item_no.ToString() 'DT_FinancialTransaction_GPOS_String
                    record_FinancialMovement.FinancialType = _bank_in_type 'DT_FinancialTransaction_GPOS_String
                    ' F2 always gives two decimals, e.g. 1234.5 becomes "1234.50"; the decimal
                    ' separator is always a point (invariant culture).
                    record_FinancialMovement.Amount = _cash_amt.ToString("F2", CultureInfo.InvariantCulture) 'DT_FinancialTransaction_GPOS_String
                    ' The currency is fixed for every item, whatever the row contains.
                    record_FinancialMovement.Currency = "MYR" 'DT_FinancialTransaction_GPOS_String
                    record_FinancialMovement.Reference = _misc

                    list_FinancialMovement.Add(record_FinancialMovement)

                    'record details
                    Dim list_FinancialTransaction As New List(Of DT_FinancialTransaction_GPOSTransaction)
                    Dim record_FinancialTransaction As New DT_FinancialTransaction_GPOSTransaction

                    record_FinancialTransaction.TransactionType = _trans_type 'DT_FinancialTransaction_GPOS_String
                    ' HH is 24-hour, so a BeginTime of 9:05:03 pm ends in "210503".
                    record_FinancialTransaction.BusinessDate = _date.ToString("yyyyMMdd") 'DT_FinancialTransaction_GPOS_String
                    record_FinancialTransaction.Store = _location 'DT_FinancialTransaction_GPOS_String
                    record_FinancialTransaction.POSID = _pos 'DT_FinancialTransaction_GPOS_String
                    record_FinancialTransaction.ReceiptNo = _receipt 'DT_FinancialTransaction_GPOS_String
                    record_FinancialTransaction.BeginTime = _begin_time.ToString("yyyyMMddHHmmss") 'DT_FinancialTransaction_GPOS_String
                    record_FinancialTransaction.EndTime = _end_time.ToString("yyyyMMddHHmmss") 'DT_FinancialTransaction_GPOS_String
                    record_FinancialTransaction.CashierID = _person 'DT_FinancialTransaction_GPOS_String
                    record_FinancialTransaction.FinancialMovement = list_FinancialMovement.ToArray 'DT_FinancialTransaction_GPOSTransactionItem

                    list_FinancialTransaction.Add(record_FinancialTransaction)

                    ' The JSON text is kept only for the status record. The service receives the
                    ' object array, not this string. Null properties are left out and the output
                    ' is indented.
                    json_request = Newtonsoft.Json.JsonConvert.SerializeObject(list_FinancialTransaction, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore, .StringEscapeHandling = StringEscapeHandling.Default, .Formatting = Formatting.Indented})

                        Dim ccMyCred As System.Net.CredentialCache
                        Dim ncMyTwinCred As System.Net.NetworkCredential

                        ccMyCred = New System.Net.CredentialCache
                        ' The credentials are registered under ServiceUrl with the "Basic" scheme.
                        ' CredentialCache only offers them for requests whose URI matches that
                        ' prefix.
                        ncMyTwinCred = New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                        Dim v_svcUrl As String = ServiceUrl
                        ccMyCred.Add(New System.Uri(v_svcUrl), "Basic", ncMyTwinCred)
                        sv.Credentials = ccMyCred
                        sv.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                        ' Each call sends an array of length one, built from this row alone.
                        response_json = sv.SI_FinancialTransactionCreateRequest_Sync_Out(list_FinancialTransaction.ToArray())

                        ' Only an exact "OK" counts as success, and any other status text takes
                        ' the FAILED path. If Response is Nothing, the resulting exception goes to
                        ' the Catch.
                        If response_json.Response.Status = "OK" Then
                            oManager.DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status(strAcCARPOSCashBankInMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString(), SyncBy _
                                                                                          , response_json.Response.Status _
                                                                                          , response_json.Response.MessageID _
                                                                                          , json_request)
                            ' The three numbers differ by outcome: 1,1,0 here and 1,0,1 on both
                            ' failure paths.
                            AddToTaskLog(strThisLogDatetime, intTotalRecordCount, strAcCARPOSCashBankInMID, 1, 1, 0, $"Location:{_location};Date:{_date.ToString("yyyy-MM-dd")};ReceiptNo:{_receipt}", String.Empty)
                        Else
                            oManager.DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status(strAcCARPOSCashBankInMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString(), SyncBy _
                                                                                          , response_json.Response.Status _
                                                                                          , response_json.Response.MessageID _
                                                                                          , json_request)
                            AddToTaskLog(strThisLogDatetime, intTotalRecordCount, strAcCARPOSCashBankInMID, 1, 0, 1, $"Location:{_location};Date:{_date.ToString("yyyy-MM-dd")};ReceiptNo:{_receipt};Response Status:{response_json.Response.Status};Response Message ID:{response_json.Response.MessageID}", String.Empty)
                        End If
                    Catch ex As Exception
                        Dim ex_status As String = String.Empty
                        Dim ex_msgid As String = String.Empty

                        ' This guard keeps the Catch from throwing on a missing response. If the
                        ' success-path save itself threw, the status recorded here would still be
                        ' "OK" alongside FAILED.
                        If response_json IsNot Nothing AndAlso response_json.Response IsNot Nothing Then
                            ex_status = response_json.Response.Status
                            ex_msgid = response_json.Response.MessageID
                        End If

                        ' If this save throws as well, the exception leaves the row's Catch,
                        ' reaches the outer Catch, and ends the run.
                        oManager.DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status(strAcCARPOSCashBankInMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString(), SyncBy _
                                                                                      , ex_status _
                                                                                          , ex_msgid _
                                                                                          , json_request)
                        AddToTaskLog(strThisLogDatetime, intTotalRecordCount, strAcCARPOSCashBankInMID, 1, 0, 1, $"Location:{_location};Date:{_date.ToString("yyyy-MM-dd")};ReceiptNo:{_receipt};Response Status:{ex_status};Response Message ID:{ex_msgid};Exception:{ex.Message}", String.Empty)
                    End Try
                Next

                ' This is set even when rows failed. Per-row failures appear only in the status
                ' records and the task log, not in SyncErrorLog.
                lblProgress.Text = "Process completed."
            Else
                'Failed
                lblProgress.Text = "Process completed with errors."

                SyncErrorLog.AppendLine("Unable to retrieve POS Cash Bank In Header.")
                SyncErrorLog.AppendLine(strMessage)

                Application.DoEvents()
            End If

            Application.DoEvents()
        Catch ex As Exception
            ' The only detail logged with the message is the location of the last row started, or
            ' an empty string if no row was reached.
            lblProgress.Text = "Process completed with errors."

            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {_location}")

            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Columns come from T's public instance properties in reflection order. A Nullable(Of X)
    ''' property gets a column of type X, and row values are filled in that same property order.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim resultTable As DataTable = New DataTable(GetType(T).Name)
        Dim Props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.Instance)

        For Each prop As System.Reflection.PropertyInfo In Props
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)

            ' A property named Quantity always gets a Decimal column, whatever its declared type.
            ' Its values must therefore convert to Decimal when the row is added, so an Integer 5
            ' is stored as 5.
            If prop.Name = "Quantity" Then
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, propType)
            End If

        Next

        For Each item As T In items
            ' The array is sized to the property count, so each value lines up with the column
            ' created for the same property.
            Dim values = New Object(Props.Length - 1) {}

            For i As Integer = 0 To Props.Length - 1
                'inserting property values to datatable rows
                values(i) = Props(i).GetValue(item, Nothing)
            Next

            resultTable.Rows.Add(values)
        Next
        Return resultTable
    End Function
End Class
