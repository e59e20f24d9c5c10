' Uploads point-of-sale receipts to a SOAP web service one document at a time and records each
' result back in the database. DoSyncData runs the regular sales pass and then calls
' DoDepositRefundAndForfeitPosting, which runs the same pipeline for deposit refund and forfeit
' receipts. For each header row returned by CaringSAPManager, the code loads four detail tables by
' position. It builds one DT_SalesInbound_GPOSTransaction with line items, per-line discounts and
' taxes, tenders and one loyalty block, keeps a JSON copy for the stored status, and sends the
' transaction as a one-element array. Progress goes to pbarMaster and lblProgress, per-receipt
' outcomes go to the task log, and pass-level failures go to SyncErrorLog; ToDataTable is a
' separate reflection helper.
Imports System.Net
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Reflection
Imports SmartAccLibrary.SmartUtilities
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports SmartAccLibrary.GlobalValue
Imports Newtonsoft.Json
Imports ValbeRo.WelviDex_QAS_POS_Sales_Upload


''' <summary>
''' Upload task whose identity and shared services (connection settings, progress controls, task
''' log, SyncErrorLog) come from CARSAPTaskBase; the work itself is done in DoSyncData.
''' </summary>
Public Class CARSAPTaskRun_Upload_POS_Sales_QAS
    Inherits CARSAPTaskBase

    ''' <summary>
    ''' Forwards the trigger method to the base implementation unchanged; no upload work is done in
    ''' this override itself.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Private myConnection As New SqlConnection

    Public Sub New()
        MyBase.New()

        ' Tags the instance with its task identifier from CARSAPTaskEnum once, at construction.
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_POS_SALES_QAS
    End Sub

#Region "Posting Process"

    ''' <summary>
    ''' Regular sales pass: reads every header ready for upload, builds and sends one transaction
    ''' per header, then stores SUCCESS or FAILED for it. The deposit refund and forfeit pass
    ''' follows at the end.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Millisecond timestamp shared by every AddToTaskLog entry of this pass, so all receipts
        ' sent in one run can be grouped together; the deposit pass creates its own.
        Dim strProcessID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Running sequence number passed to AddToTaskLog for each receipt within strProcessID; it
        ' is incremented in step with intCurCount, which only drives the progress text.
        Dim intRecordCount As Integer = 0

        ' Declared outside the Try so the outer Catch can report the location of the receipt being
        ' handled when the failure happened; the 1899 date is only a placeholder until the first
        ' header row is read.
        Dim strDocumentNo As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim dtDocDate As Date = New Date(1899, 1, 1)

        Try
            Dim VALLAVIAMngr As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim dtHeader As DataTable = Nothing
            Dim strSQLErrorMsg As String = String.Empty
            ' A False result leaves strSQLErrorMsg filled and no receipt is processed; if the
            ' table comes back with no rows, the loop simply does nothing and the label still
            ' reports completion.
            If VALLAVIAMngr.DoGetPosSalesReadyUploadHeader(dtHeader, strSQLErrorMsg) = True Then
                dtHeader.TableName = "AcCARPOSSalesM"
                Dim intRecCount As Integer = dtHeader.Rows.Count
                Dim intCurCount As Integer = 0

                ' The bar is sized to the header count so each header advances it by one; headers
                ' whose detail query fails still advance it.
                pbarMaster.Properties.Maximum = intRecCount
                pbarMaster.Position = 0

                ' Each header row is one receipt. An exception inside the web-service Try affects
                ' only that receipt, but an exception anywhere else in this loop body ends the
                ' whole pass through the outer Catch.
                For Each RowHeader As DataRow In dtHeader.Rows
                    strDocumentNo = RowHeader.Item("DocumentNo").ToString
                    strLocationID = RowHeader.Item("AcLocationID").ToString
                    ' Convert.ToDateTime throws on DBNull, so DocumentDate, BeginTime and EndTime
                    ' must be present; such an exception stops all remaining headers of the pass.
                    dtDocDate = Convert.ToDateTime(RowHeader.Item("DocumentDate"))

                    Dim strAcTerminalID As String = RowHeader.Item("AcTerminalID").ToString
                    Dim strTransTypeID As String = RowHeader.Item("AcVALLAVIASalesTransTypeID").ToString
                    Dim dtBeginTime As Date = Convert.ToDateTime(RowHeader.Item("BeginTime"))
                    Dim dtEndTime As Date = Convert.ToDateTime(RowHeader.Item("EndTime"))
                    Dim strCashierID As String = RowHeader.Item("AcPersonalID").ToString
                    ' These columns use ToString, so a DBNull becomes an empty string rather than
                    ' an exception, and the fields are sent as empty strings rather than left out.
                    Dim strRefundReceiptNo As String = RowHeader.Item("RefundReceiptNo").ToString
                    Dim strDepCustName As String = RowHeader.Item("DepCustName").ToString
                    Dim strDepCustEmail As String = RowHeader.Item("DepCustEmail").ToString
                    Dim strDepCustPhone As String = RowHeader.Item("DepCustPhone").ToString

                    intRecordCount += 1
                    intCurCount += 1
                    pbarMaster.Position += 1
                    ' Counts render with group separators in the current culture, e.g. the 3rd of
                    ' 1250 headers shows "[3/1,250 Records]" where the culture uses commas; the
                    ' same text is written to the log.
                    lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]", strDocumentNo, dtDocDate.ToString("yyyy-MM-dd"), strLocationID, intCurCount.ToString("n0"), intRecCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    ' Lets the form repaint and handle input, since the whole upload runs
                    ' synchronously on the thread that owns pbarMaster and lblProgress.
                    Application.DoEvents()

                    Dim dsPosting As DataSet = Nothing
                    ' When the detail query returns False the receipt is skipped silently: neither
                    ' a status update nor a task-log entry is written for it, so its stored status
                    ' is not changed here.
                    If VALLAVIAMngr.DoGetPosSalesReadyUploadDetails(strDocumentNo, dsPosting) = True Then
                        ' Results are taken by position: table 0 is lines, 1 discounts, 2 taxes, 3
                        ' tenders. A result with fewer than four tables throws and ends the pass
                        ' through the outer Catch.
                        dsPosting.Tables(0).TableName = "AcCARPOSSalesD"
                        dsPosting.Tables(1).TableName = "AcCARPOSSalesDDiscount"
                        dsPosting.Tables(2).TableName = "AcCARPOSSalesDTax"
                        dsPosting.Tables(3).TableName = "AcCARPOSSalesMTender"

                        ' Copies keep the renamed names and schemas and are only read through
                        ' DataTable.Select below.
                        Dim DtRowDtl As DataTable = dsPosting.Tables(0).Copy
                        Dim DtRowDtlDiscount As DataTable = dsPosting.Tables(1).Copy
                        Dim DtRowDtlTax As DataTable = dsPosting.Tables(2).Copy
                        Dim DtRowDtlTender As DataTable = dsPosting.Tables(3).Copy

                        '#5 Inbound Retail Sales Header and Detail
                        Dim lDT_SalesInbound_GPOSTransactionItem As New List(Of DT_SalesInbound_GPOSTransactionItem)
                        ' An empty filter returns every line row, ordered by ItemNo; the order
                        ' follows the column's data type, so a text column would place "10" before
                        ' "2".
                        For Each RowDtlQAS As DataRow In DtRowDtl.Select("", "ItemNo")
                            Dim DT_SalesInbound_GPOSTransactionItem As New DT_SalesInbound_GPOSTransactionItem
                            With DT_SalesInbound_GPOSTransactionItem
                                .ItemNo = RowDtlQAS.Item("ItemNo").ToString
                                .SalesItemType = RowDtlQAS.Item("AcVALLAVIASalesItemTypeID").ToString
                                .Article = RowDtlQAS.Item("AcStockID").ToString
                                .UoM = RowDtlQAS.Item("AcStockUOMID").ToString
                                ' Quantity keeps the column's own text form, e.g. "2.000" for a
                                ' decimal column with three places. The amounts below are forced
                                ' to two decimals, so 12.5 becomes "12.50" and 3.456 becomes
                                ' "3.46", using the current culture's decimal separator.
                                .Quantity = RowDtlQAS.Item("Quantity").ToString
                                .SalesAmountGross = Convert.ToDecimal(RowDtlQAS.Item("SalesAmountGross")).ToString("F2")
                                .SalesAmountNet = Convert.ToDecimal(RowDtlQAS.Item("SalesAmountNet")).ToString("F2")

                                .EntryMethod = RowDtlQAS.Item("EntryMethod").ToString
                                ' ScanTime is sent as 14 digits, year through second on a 24-hour
                                ' clock, with no separators or time zone.
                                .ScanTime = Convert.ToDateTime(RowDtlQAS.Item("ScanTime")).ToString("yyyyMMddHHmmss")
                                .Barcode = RowDtlQAS.Item("StockBarcode").ToString

                                Dim lOneIteme As New List(Of DT_SalesInbound_GPOSTransactionItemItem)
                                ' Discounts for this line are matched on both DocumentNo and
                                ' ItemNo; SymeTra.GenerateScript supplies the filter text that
                                ' DataTable.Select evaluates, and results are ordered by
                                ' ItemNoDiscount.
                                Dim DtlSQLDiscount As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                DtlSQLDiscount.SetParameter("DocumentNo", strDocumentNo, True)
                                DtlSQLDiscount.SetParameter("ItemNo", RowDtlQAS.Item("ItemNo").ToString, True)
                                For Each DtlRowDiscount As DataRow In DtRowDtlDiscount.Select(DtlSQLDiscount.GenerateScript(False), "ItemNoDiscount")
                                    Dim tDT_SalesInbound_GPOSTransactionItemItem As New DT_SalesInbound_GPOSTransactionItemItem
                                    tDT_SalesInbound_GPOSTransactionItemItem.ItemNo = DtlRowDiscount.Item("ItemNoDiscount").ToString
                                    tDT_SalesInbound_GPOSTransactionItemItem.DiscountType = DtlRowDiscount.Item("AcVALLAVIASalesDiscountTypeID").ToString
                                    ' DiscountValue is passed through in its stored text form,
                                    ' unlike tax and tender amounts, which are reformatted to two
                                    ' decimals.
                                    tDT_SalesInbound_GPOSTransactionItemItem.DiscountValue = DtlRowDiscount.Item("DiscountValue").ToString
                                    tDT_SalesInbound_GPOSTransactionItemItem.BonusBuyID = DtlRowDiscount.Item("BonusBuyNumber").ToString
                                    lOneIteme.Add(tDT_SalesInbound_GPOSTransactionItemItem)
                                Next

                                Dim DtlSQLTax As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                DtlSQLTax.SetParameter("DocumentNo", strDocumentNo, True)
                                DtlSQLTax.SetParameter("ItemNo", RowDtlQAS.Item("ItemNo").ToString, True)
                                Dim lOneItemeTax As New List(Of DT_SalesInbound_GPOSTransactionItemItem1)
                                ' Taxes use the same two-column match as discounts, ordered by
                                ' ItemNoTax.
                                For Each DtlRowTax As DataRow In DtRowDtlTax.Select(DtlSQLTax.GenerateScript(False), "ItemNoTax")
                                    Dim ItemDT_SalesInbound_GPOSTransactionItemItem1 As New DT_SalesInbound_GPOSTransactionItemItem1
                                    ItemDT_SalesInbound_GPOSTransactionItemItem1.ItemNo = DtlRowTax.Item("ItemNoTax").ToString
                                    ItemDT_SalesInbound_GPOSTransactionItemItem1.TaxType = DtlRowTax.Item("AcVALLAVIASalesTaxTypeID").ToString
                                    ItemDT_SalesInbound_GPOSTransactionItemItem1.TaxAmount = Convert.ToDecimal(DtlRowTax.Item("TaxAmount")).ToString("F2")
                                    lOneItemeTax.Add(ItemDT_SalesInbound_GPOSTransactionItemItem1)
                                Next
                                If lOneIteme.Count > 0 Then
                                    .Discount = lOneIteme.ToArray
                                End If

                                If lOneItemeTax.Count > 0 Then
                                    .Tax = lOneItemeTax.ToArray
                                End If

                            End With
                            lDT_SalesInbound_GPOSTransactionItem.Add(DT_SalesInbound_GPOSTransactionItem)
                        Next


                        ' Tenders belong to the receipt, not to a line, so they are matched on
                        ' DocumentNo alone and ordered by the tender table's own ItemNo.
                        Dim lTender As New List(Of DT_SalesInbound_GPOSTransactionItem3)
                        Dim DtlSQLTender As New SymeTra("DocumentNo=@DocumentNo#s")
                        DtlSQLTender.SetParameter("DocumentNo", strDocumentNo, True)
                        For Each DtlRowTender As DataRow In DtRowDtlTender.Select(DtlSQLTender.GenerateScript(False), "ItemNo")
                            Dim tDT_SalesInbound_GPOSTransactionItem3 As New DT_SalesInbound_GPOSTransactionItem3
                            tDT_SalesInbound_GPOSTransactionItem3.ItemNo = DtlRowTender.Item("ItemNo").ToString
                            tDT_SalesInbound_GPOSTransactionItem3.TenderType = DtlRowTender.Item("AcVALLAVIASalesTenderTypeID").ToString
                            tDT_SalesInbound_GPOSTransactionItem3.TenderAmount = Convert.ToDecimal(DtlRowTender.Item("TenderAmount")).ToString("F2")
                            tDT_SalesInbound_GPOSTransactionItem3.TenderCurrency = DtlRowTender.Item("AcCurrencyID").ToString
                            tDT_SalesInbound_GPOSTransactionItem3.ReferenceID = DtlRowTender.Item("ReferenceID").ToString
                            lTender.Add(tDT_SalesInbound_GPOSTransactionItem3)
                        Next

                        ' Exactly one loyalty block is built per receipt, even when every optional
                        ' loyalty field is DBNull, so the Loyalty array assigned below always has
                        ' one element.
                        Dim lDT_SalesInbound_GPOSTransactionItem4 As New List(Of DT_SalesInbound_GPOSTransactionItem4)
                        Dim DT_SalesInbound_GPOSTransactionItem4 As New DT_SalesInbound_GPOSTransactionItem4
                        With DT_SalesInbound_GPOSTransactionItem4
                            ' Optional text fields are set only when not DBNull; otherwise they
                            ' stay Nothing and are dropped from the JSON copy.
                            If IsDBNull(RowHeader.Item("LoyNumber")) = False Then
                                .LoyNumber = RowHeader.Item("LoyNumber").ToString
                            End If
                            If IsDBNull(RowHeader.Item("CustCardNumber")) = False Then
                                .CustCardNumber = RowHeader.Item("CustCardNumber").ToString
                            End If
                            If IsDBNull(RowHeader.Item("LoyProgramID")) = False Then
                                .LoyProgramID = RowHeader.Item("LoyProgramID").ToString
                            End If
                            ' The numeric loyalty fields have no DBNull guard: Convert.ToDecimal
                            ' throws on DBNull, and because this is outside the inner Try it ends
                            ' the whole pass. Points use F0, so 12.4 is sent as "12", while the
                            ' eligible amount and quantity keep two decimals.
                            .LoyPntsAwarded = Convert.ToDecimal(RowHeader.Item("LoyPntsAwarded")).ToString("F0")
                            .EligibleAmount = Convert.ToDecimal(RowHeader.Item("EligibleAmount")).ToString("F2")
                            .EligibleQuantity = Convert.ToDecimal(RowHeader.Item("EligibleQuantity")).ToString("F2")

                            If IsDBNull(RowHeader.Item("EligibleQuanUOM")) = False Then
                                .EligibleQuanUOM = RowHeader.Item("EligibleQuanUOM").ToString
                            End If
                            .LoyPntsRedeemed = Convert.ToDecimal(RowHeader.Item("LoyPntsRedeemed")).ToString("F0")
                            .LoyPntsTotal = Convert.ToDecimal(RowHeader.Item("LoyPntsTotal")).ToString("F0")
                            If IsDBNull(RowHeader.Item("CustCardHoldName")) = False Then
                                .CustCardHoldName = RowHeader.Item("CustCardHoldName").ToString
                            End If
                            If IsDBNull(RowHeader.Item("CustCardType")) = False Then
                                .CustCardType = RowHeader.Item("CustCardType").ToString
                            End If
                            If IsDBNull(RowHeader.Item("CustCardValidFr")) = False Then
                                ' Card validity dates are sent date-only with dashes, unlike
                                ' BusinessDate, which is eight digits with no separators.
                                .CustCardValidFr = Convert.ToDateTime(RowHeader.Item("CustCardValidFr")).ToString("yyyy-MM-dd")
                            End If
                            If IsDBNull(RowHeader.Item("CustCardValidTo")) = False Then
                                .CustCardValidTo = Convert.ToDateTime(RowHeader.Item("CustCardValidTo")).ToString("yyyy-MM-dd")
                            End If
                            If IsDBNull(RowHeader.Item("RebateMethod")) = False Then
                                .RebateMethod = RowHeader.Item("RebateMethod").ToString
                            End If

                            If IsDBNull(RowHeader.Item("ExternalPromoID")) = False Then
                                .ExternalPromoID = RowHeader.Item("ExternalPromoID").ToString
                            End If
                            If IsDBNull(RowHeader.Item("InternalPromoID")) = False Then
                                .InternalPromoID = RowHeader.Item("InternalPromoID").ToString
                            End If

                        End With
                        lDT_SalesInbound_GPOSTransactionItem4.Add(DT_SalesInbound_GPOSTransactionItem4)

                        ' The service takes an array of transactions, but each call here carries
                        ' exactly one.
                        Dim lDT_SalesInbound_GPOSTransaction As New List(Of DT_SalesInbound_GPOSTransaction)
                        Dim DT_SalesInbound_GPOSTransaction As New DT_SalesInbound_GPOSTransaction
                        With DT_SalesInbound_GPOSTransaction

                            .TransactionType = strTransTypeID
                            ' BusinessDate comes from the header's DocumentDate, not from
                            ' BeginTime or EndTime.
                            .BusinessDate = dtDocDate.ToString("yyyyMMdd")
                            .Store = strLocationID
                            .POSID = strAcTerminalID
                            .ReceiptNo = strDocumentNo
                            .BeginTime = dtBeginTime.ToString("yyyyMMddHHmmss")
                            .EndTime = dtEndTime.ToString("yyyyMMddHHmmss")
                            .CashierID = strCashierID
                            ' RefundReceiptNo becomes OriginalReceipt; an empty string is sent
                            ' when the header holds DBNull.
                            .OriginalReceipt = strRefundReceiptNo

                            .Deposit_CustName = strDepCustName
                            .Deposit_CustEmail = strDepCustEmail
                            .Deposit_CustPhone = strDepCustPhone


                            ' Tender and RetailLineItem remain Nothing, not empty arrays, when the
                            ' receipt has no matching rows.
                            If lTender.Count > 0 Then
                                .Tender = lTender.ToArray
                            End If

                            If lDT_SalesInbound_GPOSTransactionItem.Count > 0 Then
                                .RetailLineItem = lDT_SalesInbound_GPOSTransactionItem.ToArray
                            End If

                            If lDT_SalesInbound_GPOSTransactionItem4.Count > 0 Then
                                .Loyalty = lDT_SalesInbound_GPOSTransactionItem4.ToArray
                            End If

                        End With
                        lDT_SalesInbound_GPOSTransaction.Add(DT_SalesInbound_GPOSTransaction)

                        ' These settings shape only strJSONInfo, which is stored with the sync
                        ' status; the web-service call serializes the same objects on its own.
                        ' Null members are omitted, Default escaping leaves non-ASCII text
                        ' unescaped, and output is indented.
                        Dim settings As New JsonSerializerSettings
                        settings.NullValueHandling = NullValueHandling.Ignore
                        settings.MissingMemberHandling = MissingMemberHandling.Ignore
                        settings.StringEscapeHandling = StringEscapeHandling.Default
                        settings.Formatting = Formatting.Indented
                        Dim strJSONInfo As String = JsonConvert.SerializeObject(lDT_SalesInbound_GPOSTransaction, settings)

                        ' A new proxy is created for each document. The response starts as a fresh
                        ' object, and the Catch checks both it and its Response member, because
                        ' the call can return no object.
                        Dim ws As New SI_PointOfSaleTransactionCreateRequest_Sync_OutService
                        Dim sIntXFER_Response As New DT_SalesInbound_GPOS_Response

                        Try
                            ' Basic credentials are registered against ServiceUrl; CredentialCache
                            ' offers them only to requests whose URI matches that prefix. SOAP 1.1
                            ' is then set explicitly on the new proxy.
                            Dim netCredential As New System.Net.CredentialCache()
                            Dim username As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            Dim uriString As String = ServiceUrl
                            netCredential.Add(New Uri(uriString), "Basic", username)
                            ws.Credentials = netCredential
                            ws.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11
                            sIntXFER_Response = ws.SI_PointOfSaleTransactionCreateRequest_Sync_Out(lDT_SalesInbound_GPOSTransaction.ToArray)

                            ' Only an exact, case-sensitive "OK" counts as success; any other
                            ' status, including an empty one, is stored as FAILED. If the returned
                            ' Response member is Nothing, reading Status throws and the Catch
                            ' records the failure.
                            If sIntXFER_Response.Response.Status = "OK" Then
                                ' Now is read separately for the two timestamp arguments, so they
                                ' can differ by a few milliseconds; the JSON copy is stored with
                                ' every outcome, success included.
                                VALLAVIAMngr.DoSaveToDatabase_Update_POS_Sales_Sync_Status(strDocumentNo, Now, SyncStartDate, Now, "SUCCESS", String.Empty, Me.SyncTriggerMethod.ToString, Me.SyncBy, sIntXFER_Response.Response.Status, sIntXFER_Response.Response.MessageID, strJSONInfo)
                                ' The three counts are 1,1,0 on success and 1,0,1 on both failure
                                ' paths, one receipt per entry.
                                Me.AddToTaskLog(strProcessID, intRecordCount, strDocumentNo, 1, 1, 0, String.Format("Location:{0};Date:{1}", strLocationID, dtDocDate.ToString("yyyy-MM-dd")), String.Empty)
                            Else
                                ' A non-OK status is stored with the fixed message "Web Service
                                ' error", while the service's own status and message ID go in
                                ' their own arguments and are repeated in the task-log text.
                                VALLAVIAMngr.DoSaveToDatabase_Update_POS_Sales_Sync_Status(strDocumentNo, Now, SyncStartDate, Now, "FAILED", "Web Service error", Me.SyncTriggerMethod.ToString, Me.SyncBy, sIntXFER_Response.Response.Status, sIntXFER_Response.Response.MessageID, strJSONInfo)
                                Me.AddToTaskLog(strProcessID, intRecordCount, strDocumentNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), sIntXFER_Response.Response.Status, sIntXFER_Response.Response.MessageID), String.Empty)
                            End If
                        Catch ex As Exception
                            ' Any exception from building credentials, the call or the status
                            ' update above lands here; the receipt is marked FAILED with the
                            ' exception text and the loop moves on to the next header.
                            Dim strSWStatus As String = String.Empty
                            Dim strSWMessageID As String = String.Empty

                            If sIntXFER_Response IsNot Nothing AndAlso sIntXFER_Response.Response IsNot Nothing Then
                                strSWStatus = sIntXFER_Response.Response.Status
                                strSWMessageID = sIntXFER_Response.Response.MessageID
                            End If

                            ' If the status update in the Try was what threw, this is a second
                            ' update attempt for the same receipt; an exception here escapes to
                            ' the outer Catch and ends the pass.
                            VALLAVIAMngr.DoSaveToDatabase_Update_POS_Sales_Sync_Status(strDocumentNo, Now, SyncStartDate, Now, "FAILED", ex.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, strSWStatus, strSWMessageID, strJSONInfo)
                            ' The task-log text appends the exception message after the status
                            ' fields, which are empty when no response object was available.
                            Me.AddToTaskLog(strProcessID, intRecordCount, strDocumentNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3};Exception:{4}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), strSWStatus, strSWMessageID, ex.Message), String.Empty)
                        End Try

                    End If
                Next
                ' Reported even when individual receipts failed; those failures show only in the
                ' stored status and the task log.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."
                ' The header failure notice is followed on its own line by the SQL message
                ' returned by the query.
                SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
                SyncErrorLog.AppendLine(strSQLErrorMsg)
                Application.DoEvents()

            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Reached by any exception outside the per-receipt Try; remaining headers of this pass
            ' are not processed. The location logged is that of the receipt being built, or empty
            ' if none had started.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))

            Application.DoEvents()
        End Try


        ' Sits outside the Try, so the deposit pass runs once the sales pass ends, whether that
        ' pass succeeded or not.
        DoDepositRefundAndForfeitPosting()

    End Sub

    ''' <summary>
    ''' Deposit refund and forfeit pass: uses the deposit header and detail queries, names the
    ''' tables with a Deposit prefix and writes status through the deposit-specific update method,
    ''' while building and sending the payload exactly as the regular sales pass does.
    ''' </summary>
    Private Sub DoDepositRefundAndForfeitPosting()
        ' A fresh process ID, so deposit entries are grouped apart from the regular sales entries
        ' of the same run.
        Dim strProcessID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intRecordCount As Integer = 0

        Dim strDocumentNo As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim dtDocDate As Date = New Date(1899, 1, 1)

        Try
            Dim VALLAVIAMngr As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim dtHeader As DataTable = Nothing
            Dim strSQLErrorMsg As String = String.Empty
            ' A False result is reported below with its own message, distinct from the regular
            ' sales header failure.
            If VALLAVIAMngr.DoGetPosDepositRefundAndForfeitSalesReadyUploadHeader(dtHeader, strSQLErrorMsg) = True Then
                dtHeader.TableName = "AcCARPOSSalesDepositM"
                Dim intRecCount As Integer = dtHeader.Rows.Count
                Dim intCurCount As Integer = 0

                ' The shared progress bar is resized and reset, so from here on it counts deposit
                ' receipts only.
                pbarMaster.Properties.Maximum = intRecCount
                pbarMaster.Position = 0

                For Each RowHeader As DataRow In dtHeader.Rows
                    strDocumentNo = RowHeader.Item("DocumentNo").ToString
                    strLocationID = RowHeader.Item("AcLocationID").ToString
                    dtDocDate = Convert.ToDateTime(RowHeader.Item("DocumentDate"))

                    Dim strAcTerminalID As String = RowHeader.Item("AcTerminalID").ToString
                    Dim strTransTypeID As String = RowHeader.Item("AcVALLAVIASalesTransTypeID").ToString
                    Dim dtBeginTime As Date = Convert.ToDateTime(RowHeader.Item("BeginTime"))
                    Dim dtEndTime As Date = Convert.ToDateTime(RowHeader.Item("EndTime"))
                    Dim strCashierID As String = RowHeader.Item("AcPersonalID").ToString
                    Dim strRefundReceiptNo As String = RowHeader.Item("RefundReceiptNo").ToString
                    Dim strDepCustName As String = RowHeader.Item("DepCustName").ToString
                    Dim strDepCustEmail As String = RowHeader.Item("DepCustEmail").ToString
                    Dim strDepCustPhone As String = RowHeader.Item("DepCustPhone").ToString

                    ' As in the sales pass, intRecordCount numbers task-log entries and
                    ' intCurCount drives the progress text.
                    intRecordCount += 1
                    intCurCount += 1
                    pbarMaster.Position += 1
                    lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]", strDocumentNo, dtDocDate.ToString("yyyy-MM-dd"), strLocationID, intCurCount.ToString("n0"), intRecCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsPosting As DataSet = Nothing
                    ' Requires the same four-table order as the sales details: lines, discounts,
                    ' taxes, tenders; only the names given to the tables differ.
                    If VALLAVIAMngr.DoGetPosDepositRefundAndForfeitSalesReadyUploadDetails(strDocumentNo, dsPosting) = True Then
                        dsPosting.Tables(0).TableName = "AcCARPOSSalesDepositD"
                        dsPosting.Tables(1).TableName = "AcCARPOSSalesDepositDDiscount"
                        dsPosting.Tables(2).TableName = "AcCARPOSSalesDepositDTax"
                        dsPosting.Tables(3).TableName = "AcCARPOSSalesDepositMTender"

                        Dim DtRowDtl As DataTable = dsPosting.Tables(0).Copy
                        Dim DtRowDtlDiscount As DataTable = dsPosting.Tables(1).Copy
                        Dim DtRowDtlTax As DataTable = dsPosting.Tables(2).Copy
                        Dim DtRowDtlTender As DataTable = dsPosting.Tables(3).Copy

                        '#5 Inbound Retail Sales Header and Detail
                        Dim lDT_SalesInbound_GPOSTransactionItem As New List(Of DT_SalesInbound_GPOSTransactionItem)
                        ' The line, discount, tax, tender and loyalty mapping below matches the
                        ' regular sales pass field for field, so a change to either mapping
                        ' normally needs the same change here.
                        For Each RowDtlQAS As DataRow In DtRowDtl.Select("", "ItemNo")
                            Dim DT_SalesInbound_GPOSTransactionItem As New DT_SalesInbound_GPOSTransactionItem
                            With DT_SalesInbound_GPOSTransactionItem
                                .ItemNo = RowDtlQAS.Item("ItemNo").ToString
                                .SalesItemType = RowDtlQAS.Item("AcVALLAVIASalesItemTypeID").ToString
                                .Article = RowDtlQAS.Item("AcStockID").ToString
                                .UoM = RowDtlQAS.Item("AcStockUOMID").ToString
                                .Quantity = RowDtlQAS.Item("Quantity").ToString
                                .SalesAmountGross = Convert.ToDecimal(RowDtlQAS.Item("SalesAmountGross")).ToString("F2")
                                .SalesAmountNet = Convert.ToDecimal(RowDtlQAS.Item("SalesAmountNet")).ToString("F2")

                                .EntryMethod = RowDtlQAS.Item("EntryMethod").ToString
                                .ScanTime = Convert.ToDateTime(RowDtlQAS.Item("ScanTime")).ToString("yyyyMMddHHmmss")
                                .Barcode = RowDtlQAS.Item("StockBarcode").ToString

                                Dim lOneIteme As New List(Of DT_SalesInbound_GPOSTransactionItemItem)
                                Dim DtlSQLDiscount As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                DtlSQLDiscount.SetParameter("DocumentNo", strDocumentNo, True)
                                DtlSQLDiscount.SetParameter("ItemNo", RowDtlQAS.Item("ItemNo").ToString, True)
                                For Each DtlRowDiscount As DataRow In DtRowDtlDiscount.Select(DtlSQLDiscount.GenerateScript(False), "ItemNoDiscount")
                                    Dim tDT_SalesInbound_GPOSTransactionItemItem As New DT_SalesInbound_GPOSTransactionItemItem
                                    tDT_SalesInbound_GPOSTransactionItemItem.ItemNo = DtlRowDiscount.Item("ItemNoDiscount").ToString
                                    tDT_SalesInbound_GPOSTransactionItemItem.DiscountType = DtlRowDiscount.Item("AcVALLAVIASalesDiscountTypeID").ToString
                                    tDT_SalesInbound_GPOSTransactionItemItem.DiscountValue = DtlRowDiscount.Item("DiscountValue").ToString
                                    tDT_SalesInbound_GPOSTransactionItemItem.BonusBuyID = DtlRowDiscount.Item("BonusBuyNumber").ToString
                                    lOneIteme.Add(tDT_SalesInbound_GPOSTransactionItemItem)
                                Next

                                Dim DtlSQLTax As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                DtlSQLTax.SetParameter("DocumentNo", strDocumentNo, True)
                                DtlSQLTax.SetParameter("ItemNo", RowDtlQAS.Item("ItemNo").ToString, True)
                                Dim lOneItemeTax As New List(Of DT_SalesInbound_GPOSTransactionItemItem1)
                                For Each DtlRowTax As DataRow In DtRowDtlTax.Select(DtlSQLTax.GenerateScript(False), "ItemNoTax")
                                    Dim ItemDT_SalesInbound_GPOSTransactionItemItem1 As New DT_SalesInbound_GPOSTransactionItemItem1
                                    ItemDT_SalesInbound_GPOSTransactionItemItem1.ItemNo = DtlRowTax.Item("ItemNoTax").ToString
                                    ItemDT_SalesInbound_GPOSTransactionItemItem1.TaxType = DtlRowTax.Item("AcVALLAVIASalesTaxTypeID").ToString
                                    ItemDT_SalesInbound_GPOSTransactionItemItem1.TaxAmount = Convert.ToDecimal(DtlRowTax.Item("TaxAmount")).ToString("F2")
                                    lOneItemeTax.Add(ItemDT_SalesInbound_GPOSTransactionItemItem1)
                                Next
                                If lOneIteme.Count > 0 Then
                                    .Discount = lOneIteme.ToArray
                                End If

                                If lOneItemeTax.Count > 0 Then
                                    .Tax = lOneItemeTax.ToArray
                                End If

                            End With
                            lDT_SalesInbound_GPOSTransactionItem.Add(DT_SalesInbound_GPOSTransactionItem)
                        Next


                        Dim lTender As New List(Of DT_SalesInbound_GPOSTransactionItem3)
                        Dim DtlSQLTender As New SymeTra("DocumentNo=@DocumentNo#s")
                        DtlSQLTender.SetParameter("DocumentNo", strDocumentNo, True)
                        For Each DtlRowTender As DataRow In DtRowDtlTender.Select(DtlSQLTender.GenerateScript(False), "ItemNo")
                            Dim tDT_SalesInbound_GPOSTransactionItem3 As New DT_SalesInbound_GPOSTransactionItem3
                            tDT_SalesInbound_GPOSTransactionItem3.ItemNo = DtlRowTender.Item("ItemNo").ToString
                            tDT_SalesInbound_GPOSTransactionItem3.TenderType = DtlRowTender.Item("AcVALLAVIASalesTenderTypeID").ToString
                            tDT_SalesInbound_GPOSTransactionItem3.TenderAmount = Convert.ToDecimal(DtlRowTender.Item("TenderAmount")).ToString("F2")
                            tDT_SalesInbound_GPOSTransactionItem3.TenderCurrency = DtlRowTender.Item("AcCurrencyID").ToString
                            tDT_SalesInbound_GPOSTransactionItem3.ReferenceID = DtlRowTender.Item("ReferenceID").ToString
                            lTender.Add(tDT_SalesInbound_GPOSTransactionItem3)
                        Next

                        Dim lDT_SalesInbound_GPOSTransactionItem4 As New List(Of DT_SalesInbound_GPOSTransactionItem4)
                        Dim DT_SalesInbound_GPOSTransactionItem4 As New DT_SalesInbound_GPOSTransactionItem4
                        With DT_SalesInbound_GPOSTransactionItem4
                            If IsDBNull(RowHeader.Item("LoyNumber")) = False Then
                                .LoyNumber = RowHeader.Item("LoyNumber").ToString
                            End If
                            If IsDBNull(RowHeader.Item("CustCardNumber")) = False Then
                                .CustCardNumber = RowHeader.Item("CustCardNumber").ToString
                            End If
                            If IsDBNull(RowHeader.Item("LoyProgramID")) = False Then
                                .LoyProgramID = RowHeader.Item("LoyProgramID").ToString
                            End If
                            ' DBNull in any of these numeric columns throws outside the inner Try
                            ' and ends the deposit pass for all remaining receipts.
                            .LoyPntsAwarded = Convert.ToDecimal(RowHeader.Item("LoyPntsAwarded")).ToString("F0")
                            .EligibleAmount = Convert.ToDecimal(RowHeader.Item("EligibleAmount")).ToString("F2")
                            .EligibleQuantity = Convert.ToDecimal(RowHeader.Item("EligibleQuantity")).ToString("F2")

                            If IsDBNull(RowHeader.Item("EligibleQuanUOM")) = False Then
                                .EligibleQuanUOM = RowHeader.Item("EligibleQuanUOM").ToString
                            End If
                            .LoyPntsRedeemed = Convert.ToDecimal(RowHeader.Item("LoyPntsRedeemed")).ToString("F0")
                            .LoyPntsTotal = Convert.ToDecimal(RowHeader.Item("LoyPntsTotal")).ToString("F0")
                            If IsDBNull(RowHeader.Item("CustCardHoldName")) = False Then
                                .CustCardHoldName = RowHeader.Item("CustCardHoldName").ToString
                            End If
                            If IsDBNull(RowHeader.Item("CustCardType")) = False Then
                                .CustCardType = RowHeader.Item("CustCardType").ToString
                            End If
                            If IsDBNull(RowHeader.Item("CustCardValidFr")) = False Then
                                .CustCardValidFr = Convert.ToDateTime(RowHeader.Item("CustCardValidFr")).ToString("yyyy-MM-dd")
                            End If
                            If IsDBNull(RowHeader.Item("CustCardValidTo")) = False Then
                                .CustCardValidTo = Convert.ToDateTime(RowHeader.Item("CustCardValidTo")).ToString("yyyy-MM-dd")
                            End If
                            If IsDBNull(RowHeader.Item("RebateMethod")) = False Then
                                .RebateMethod = RowHeader.Item("RebateMethod").ToString
                            End If

                            If IsDBNull(RowHeader.Item("ExternalPromoID")) = False Then
                                .ExternalPromoID = RowHeader.Item("ExternalPromoID").ToString
                            End If
                            If IsDBNull(RowHeader.Item("InternalPromoID")) = False Then
                                .InternalPromoID = RowHeader.Item("InternalPromoID").ToString
                            End If

                        End With
                        lDT_SalesInbound_GPOSTransactionItem4.Add(DT_SalesInbound_GPOSTransactionItem4)

                        Dim lDT_SalesInbound_GPOSTransaction As New List(Of DT_SalesInbound_GPOSTransaction)
                        Dim DT_SalesInbound_GPOSTransaction As New DT_SalesInbound_GPOSTransaction
                        With DT_SalesInbound_GPOSTransaction

                            .TransactionType = strTransTypeID
                            .BusinessDate = dtDocDate.ToString("yyyyMMdd")
                            .Store = strLocationID
                            .POSID = strAcTerminalID
                            .ReceiptNo = strDocumentNo
                            .BeginTime = dtBeginTime.ToString("yyyyMMddHHmmss")
                            .EndTime = dtEndTime.ToString("yyyyMMddHHmmss")
                            .CashierID = strCashierID
                            .OriginalReceipt = strRefundReceiptNo

                            .Deposit_CustName = strDepCustName
                            .Deposit_CustEmail = strDepCustEmail
                            .Deposit_CustPhone = strDepCustPhone


                            If lTender.Count > 0 Then
                                .Tender = lTender.ToArray
                            End If

                            If lDT_SalesInbound_GPOSTransactionItem.Count > 0 Then
                                .RetailLineItem = lDT_SalesInbound_GPOSTransactionItem.ToArray
                            End If

                            If lDT_SalesInbound_GPOSTransactionItem4.Count > 0 Then
                                .Loyalty = lDT_SalesInbound_GPOSTransactionItem4.ToArray
                            End If

                        End With
                        lDT_SalesInbound_GPOSTransaction.Add(DT_SalesInbound_GPOSTransaction)

                        Dim settings As New JsonSerializerSettings
                        settings.NullValueHandling = NullValueHandling.Ignore
                        settings.MissingMemberHandling = MissingMemberHandling.Ignore
                        settings.StringEscapeHandling = StringEscapeHandling.Default
                        settings.Formatting = Formatting.Indented
                        ' Stored with the deposit status so the exact payload of each attempt can
                        ' be inspected afterwards.
                        Dim strJSONInfo As String = JsonConvert.SerializeObject(lDT_SalesInbound_GPOSTransaction, settings)

                        ' Same service operation, credentials and SOAP version as regular sales;
                        ' only the recorded status goes to a different place.
                        Dim ws As New SI_PointOfSaleTransactionCreateRequest_Sync_OutService
                        Dim sIntXFER_Response As New DT_SalesInbound_GPOS_Response

                        Try
                            Dim netCredential As New System.Net.CredentialCache()
                            Dim username As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            Dim uriString As String = ServiceUrl
                            netCredential.Add(New Uri(uriString), "Basic", username)
                            ws.Credentials = netCredential
                            ws.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11
                            sIntXFER_Response = ws.SI_PointOfSaleTransactionCreateRequest_Sync_Out(lDT_SalesInbound_GPOSTransaction.ToArray)

                            ' The same exact "OK" test decides success; the deposit status method
                            ' takes the same argument layout as the sales one.
                            If sIntXFER_Response.Response.Status = "OK" Then
                                VALLAVIAMngr.DoSaveToDatabase_Update_POS_Deposit_Refund_And_Forfeit_Sales_Sync_Status(strDocumentNo, Now, SyncStartDate, Now, "SUCCESS", String.Empty, Me.SyncTriggerMethod.ToString, Me.SyncBy, sIntXFER_Response.Response.Status, sIntXFER_Response.Response.MessageID, strJSONInfo)
                                Me.AddToTaskLog(strProcessID, intRecordCount, strDocumentNo, 1, 1, 0, String.Format("Location:{0};Date:{1}", strLocationID, dtDocDate.ToString("yyyy-MM-dd")), String.Empty)
                            Else
                                VALLAVIAMngr.DoSaveToDatabase_Update_POS_Deposit_Refund_And_Forfeit_Sales_Sync_Status(strDocumentNo, Now, SyncStartDate, Now, "FAILED", "Web Service error", Me.SyncTriggerMethod.ToString, Me.SyncBy, sIntXFER_Response.Response.Status, sIntXFER_Response.Response.MessageID, strJSONInfo)
                                Me.AddToTaskLog(strProcessID, intRecordCount, strDocumentNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), sIntXFER_Response.Response.Status, sIntXFER_Response.Response.MessageID), String.Empty)
                            End If
                        Catch ex As Exception
                            Dim strSWStatus As String = String.Empty
                            Dim strSWMessageID As String = String.Empty

                            If sIntXFER_Response IsNot Nothing AndAlso sIntXFER_Response.Response IsNot Nothing Then
                                strSWStatus = sIntXFER_Response.Response.Status
                                strSWMessageID = sIntXFER_Response.Response.MessageID
                            End If

                            ' As in the sales pass, the status fields are empty here when no
                            ' response object was available.
                            VALLAVIAMngr.DoSaveToDatabase_Update_POS_Deposit_Refund_And_Forfeit_Sales_Sync_Status(strDocumentNo, Now, SyncStartDate, Now, "FAILED", ex.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, strSWStatus, strSWMessageID, strJSONInfo)
                            Me.AddToTaskLog(strProcessID, intRecordCount, strDocumentNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3};Exception:{4}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), strSWStatus, strSWMessageID, ex.Message), String.Empty)
                        End Try

                    End If
                Next
                ' Reported even when individual deposit receipts failed; those show only in the
                ' stored status and the task log.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve POS Sales Deposit Refund/Forfeit Header.")
                SyncErrorLog.AppendLine(strSQLErrorMsg)
                Application.DoEvents()

            End If

            Application.DoEvents()

        Catch ex As Exception
            ' A failure here ends only the deposit pass, since the regular sales pass has already
            ' finished.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))

            Application.DoEvents()
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds a DataTable named after T with one column per public instance property and one row
    ''' per item, reading each value by reflection.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dtResult = New DataTable(GetType(T).Name)
        Dim Props = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop In Props
            ' DataColumn cannot be typed as Nullable(Of X), so such properties get a column of X
            ' instead; e.g. an Integer? property produces an Integer column.
            Dim colType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' A property named Quantity always gets a Decimal column whatever its declared type,
            ' so a string value such as "2.000" must be convertible to Decimal when the row is
            ' added, or Rows.Add throws.
            If prop.Name = "Quantity" Then
                dtResult.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dtResult.Columns.Add(prop.Name, colType)
            End If
        Next

        For Each item As T In items
            ' Values is filled in the same property order used to create the columns, so each
            ' value lands in its matching column.
            Dim Values = New Object(Props.Length - 1) {}

            For i As Integer = 0 To Props.Length - 1
                Values(i) = Props(i).GetValue(item, Nothing)
            Next

            ' A Nothing entry in the array takes the column's default, which is DBNull since no
            ' defaults are set; an empty items list returns the table with columns and no rows.
            dtResult.Rows.Add(Values)
        Next

        Return dtResult
    End Function
End Class
