' Uploads point-of-sale sales documents that are ready for upload to a SOAP web service, one
' request per receipt, and records each outcome in the database and in the task log. DoSyncData
' reads the sales headers through CaringSAPManager. For each header it loads four detail tables
' (line items, item discounts, item taxes, tenders) and maps them, together with the header's
' loyalty columns, into the service's transaction types. It serializes that transaction to JSON
' for the status record and then calls the service with Basic credentials. After the main pass,
' DoDepositRefundAndForfeitPosting runs the same pipeline over deposit refund and forfeit
' documents, using its own header, detail and status calls. ToDataTable is a separate reflection
' helper that turns a typed list into a DataTable.
Imports System.Data.SqlClient
Imports System.Reflection
Imports Newtonsoft.Json
Imports ValbeRo.WelviDex_PROD_POS_Sales_Upload

Public Class CARSAPTaskRun_Upload_POS_Sales_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As SqlConnection = New SqlConnection

    ''' <summary>
    ''' Only hands the trigger method to the base implementation; the upload work itself lives in
    ''' the DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Tags every instance with the CARING_UPLOAD_POS_SALES_PROD task ID through the inherited
    ''' AcCARSAPTaskMID member.
    ''' </summary>
    Sub New()
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_POS_SALES_PROD

    End Sub

    ''' <summary>
    ''' Posts each ready sales header as its own web service transaction. A failure inside the
    ''' per-document Try is recorded and the loop continues, but an exception while reading or
    ''' mapping a document ends the loop for all remaining headers. The deposit pass at the end runs
    ''' in every case.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One start stamp, with milliseconds, is taken per pass and passed unchanged to every
        ' AddToTaskLog call made in this method.
        Dim strDateTimeStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intCounter As Integer = 0

        ' Declared outside the Try so the outer Catch can report the location of the header that
        ' was being processed when it failed.
        Dim strDocNo As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim dtDocDate As Date = New Date(1899, 1, 1)

        Try

            ' A single manager built from the inherited connection string serves the header read,
            ' the per-document detail reads and every status write in this pass.
            Dim WelviDexManager1 As New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            'Get Sales Headers...
            Dim dtSales As DataTable = Nothing
            Dim strMessage As String = String.Empty

            ' Returns True and fills dtSales (and, on failure, strMessage) by reference; on False
            ' no document is processed and the message goes to SyncErrorLog.
            If WelviDexManager1.DoGetPosSalesReadyUploadHeader(dtSales, strMessage) Then
                dtSales.TableName = "AcCARPOSSalesM"

                Dim intCount1 As Integer = dtSales.Rows.Count
                Dim intCounter1 As Integer = 0

                ' The maximum equals the header count, so one step per header brings the bar
                ' exactly to full after the last document.
                pbarMaster.Properties.Maximum = intCount1
                pbarMaster.Position = 0

                ' Each header row is one receipt, sent as its own single-transaction request.
                For Each dr1 As DataRow In dtSales.Rows
                    strDocNo = dr1("DocumentNo").ToString
                    strLocationID = dr1("AcLocationID").ToString 'Location
                    ' Convert.ToDateTime throws on a DBNull date, and because that happens outside
                    ' the inner Try, the outer Catch ends the whole pass.
                    dtDocDate = Convert.ToDateTime(dr1("DocumentDate")) 'Document Date
                    Dim strTerminalID As String = dr1("AcTerminalID").ToString
                    Dim strTransTypeID As String = dr1("AcVALLAVIASalesTransTypeID").ToString
                    Dim dtBeginTime As Date = Convert.ToDateTime(dr1("BeginTime"))
                    Dim dtEndTime As Date = Convert.ToDateTime(dr1("EndTime"))
                    Dim strCashierID As String = dr1("AcPersonalID").ToString
                    ' ToString on a DBNull value yields an empty string, so a sale without a
                    ' refund receipt sends an empty OriginalReceipt instead of leaving it out.
                    Dim strOriginalReceipt As String = dr1("RefundReceiptNo").ToString

                    Dim strDepCustName As String = dr1("DepCustName").ToString
                    Dim strDepCustEmail As String = dr1("DepCustEmail").ToString
                    Dim strDepCustPhone As String = dr1("DepCustPhone").ToString

                    ' intCounter is the sequence number handed to the task log, while intCounter1
                    ' feeds only the "x/y Records" text. Both rise once per header.
                    intCounter += 1
                    intCounter1 += 1

                    Me.pbarMaster.Position += 1
                    ' n0 adds group separators under the current culture, so the 1234th of 5000
                    ' headers shows as "1,234/5,000" in an English culture.
                    Me.lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]", strDocNo, dtDocDate.ToString("yyyy-MM-dd"), strLocationID, intCounter1.ToString("n0"), intCount1.ToString("n0"))
                    Me.DoAddLog(Me.lblProgress.Text)
                    ' Lets the label and progress bar repaint between documents, since this loop
                    ' runs on the UI thread.
                    Application.DoEvents()

                    'Get Sales Details...
                    Dim ds1 As DataSet = Nothing
                    ' Details come back as a DataSet whose four tables are read by position. If
                    ' this returns False, the header is skipped with no status write and no task
                    ' log entry.
                    If WelviDexManager1.DoGetPosSalesReadyUploadDetails(strDocNo, ds1) Then
                        ds1.Tables(0).TableName = "AcCARPOSSalesD"
                        ds1.Tables(1).TableName = "AcCARPOSSalesDDiscount"
                        ds1.Tables(2).TableName = "AcCARPOSSalesDTax"
                        ds1.Tables(3).TableName = "AcCARPOSSalesMTender"

                        Dim dtSalesD As DataTable = ds1.Tables(0).Copy
                        Dim dtSalesDDiscount As DataTable = ds1.Tables(1).Copy
                        Dim dtSalesDTax As DataTable = ds1.Tables(2).Copy
                        Dim dtSalesMTender As DataTable = ds1.Tables(3).Copy

                        Dim optrLineItems As New List(Of WelviDex_PROD_POS_Sales_Upload.DT_SalesInbound_GPOSTransactionItem)
                        ' An empty filter returns every detail row, and the sort makes line items
                        ' go out ordered by the ItemNo column.
                        For Each dr2 As DataRow In dtSalesD.Select("", "ItemNo")
                            Dim optrItem As New WelviDex_PROD_POS_Sales_Upload.DT_SalesInbound_GPOSTransactionItem

                            With optrItem
                                .ItemNo = dr2("ItemNo").ToString
                                .SalesItemType = dr2("AcVALLAVIASalesItemTypeID").ToString
                                .Article = dr2("AcStockID").ToString
                                .UoM = dr2("AcStockUOMID").ToString
                                ' Quantity is sent exactly as ToString renders it, without the
                                ' fixed two-decimal format used for the amounts below.
                                .Quantity = dr2("Quantity").ToString
                                ' F2 always gives two decimals under the current culture, so 12.5
                                ' becomes "12.50" and 3 becomes "3.00". A DBNull amount throws and
                                ' ends the pass.
                                .SalesAmountGross = Convert.ToDecimal(dr2("SalesAmountGross")).ToString("F2")
                                .SalesAmountNet = Convert.ToDecimal(dr2("SalesAmountNet")).ToString("F2")
                                .EntryMethod = dr2("EntryMethod").ToString
                                ' ScanTime is sent as a 14-digit 24-hour stamp: year, month, day,
                                ' hour, minute and second with no separators.
                                .ScanTime = Convert.ToDateTime(dr2("ScanTime")).ToString("yyyyMMddHHmmss")
                                .Barcode = dr2("StockBarcode").ToString

                                Dim optrDiscount As New List(Of DT_SalesInbound_GPOSTransactionItemItem)
                                ' The SymeTra template with @DocumentNo and @ItemNo placeholders
                                ' produces the filter string for DataTable.Select, limiting
                                ' discounts to this document and line, ordered by ItemNoDiscount.
                                Dim sCmd As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                sCmd.SetParameter("DocumentNo", strDocNo, True)
                                sCmd.SetParameter("ItemNo", dr2("ItemNo").ToString, True)
                                For Each dr3 As DataRow In dtSalesDDiscount.Select(sCmd.GenerateScript(False), "ItemNoDiscount")
                                    Dim optrItmDiscount As New DT_SalesInbound_GPOSTransactionItemItem
                                    optrItmDiscount.ItemNo = dr3("ItemNoDiscount").ToString
                                    optrItmDiscount.DiscountType = dr3("AcVALLAVIASalesDiscountTypeID").ToString
                                    ' DiscountValue is passed through as raw text, unlike
                                    ' TaxAmount and the sales amounts, which are forced to two
                                    ' decimals.
                                    optrItmDiscount.DiscountValue = dr3("DiscountValue").ToString
                                    optrItmDiscount.BonusBuyID = dr3("BonusBuyNumber").ToString
                                    optrDiscount.Add(optrItmDiscount)
                                Next

                                ' A separate filter object built from the same template selects
                                ' this line's tax rows, ordered by ItemNoTax.
                                Dim sCmd1 As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                sCmd1.SetParameter("DocumentNo", strDocNo, True)
                                sCmd1.SetParameter("ItemNo", dr2("ItemNo").ToString, True)
                                Dim optrTax As New List(Of DT_SalesInbound_GPOSTransactionItemItem1)
                                For Each dr3 As DataRow In dtSalesDTax.Select(sCmd1.GenerateScript(False), "ItemNoTax")
                                    Dim optrItmTax As New DT_SalesInbound_GPOSTransactionItemItem1
                                    optrItmTax.ItemNo = dr3("ItemNoTax").ToString
                                    optrItmTax.TaxType = dr3("AcVALLAVIASalesTaxTypeID").ToString
                                    optrItmTax.TaxAmount = Convert.ToDecimal(dr3("TaxAmount")).ToString("F2")
                                    optrTax.Add(optrItmTax)
                                Next

                                ' When a line has no discounts or no taxes, Discount or Tax stays
                                ' Nothing, so NullValueHandling.Ignore drops it from the stored
                                ' JSON.
                                If optrDiscount.Count > 0 Then
                                    .Discount = optrDiscount.ToArray
                                End If

                                If optrTax.Count > 0 Then
                                    .Tax = optrTax.ToArray
                                End If

                            End With

                            optrLineItems.Add(optrItem)
                        Next

                        ' Tenders belong to the whole receipt, so they are filtered only on
                        ' DocumentNo, never per line, and ordered by ItemNo.
                        Dim optrTenders As New List(Of DT_SalesInbound_GPOSTransactionItem3)
                        Dim sCmd2 As New SymeTra("DocumentNo=@DocumentNo#s")
                        sCmd2.SetParameter("DocumentNo", strDocNo, True)
                        For Each dr2 As DataRow In dtSalesMTender.Select(sCmd2.GenerateScript(False), "ItemNo")
                            Dim optrItem As New WelviDex_PROD_POS_Sales_Upload.DT_SalesInbound_GPOSTransactionItem3
                            optrItem.ItemNo = dr2("ItemNo").ToString
                            optrItem.TenderType = dr2("AcVALLAVIASalesTenderTypeID").ToString
                            optrItem.TenderAmount = Convert.ToDecimal(dr2("TenderAmount")).ToString("F2")
                            optrItem.TenderCurrency = dr2("AcCurrencyID").ToString
                            optrItem.ReferenceID = dr2("ReferenceID").ToString
                            optrTenders.Add(optrItem)
                        Next

                        ' Exactly one loyalty entry is built per transaction from header columns,
                        ' even when every optional loyalty column is DBNull.
                        Dim optrLoyalty As New List(Of DT_SalesInbound_GPOSTransactionItem4)
                        Dim optrItem1 As New DT_SalesInbound_GPOSTransactionItem4
                        With optrItem1
                            ' Optional text columns are checked with IsDBNull so that missing
                            ' values stay Nothing and are left out of the JSON instead of becoming
                            ' empty strings.
                            If Not IsDBNull(dr1("LoyNumber")) Then
                                .LoyNumber = dr1("LoyNumber").ToString
                            End If

                            If Not IsDBNull(dr1("CustCardNumber")) Then
                                .CustCardNumber = dr1("CustCardNumber").ToString
                            End If

                            If Not IsDBNull(dr1("LoyProgramID")) Then
                                .LoyProgramID = dr1("LoyProgramID").ToString
                            End If

                            ' The numeric loyalty columns are not null-checked, so DBNull throws
                            ' into the outer Catch. F0 rounds to a whole number, so 10.6 points
                            ' becomes "11".
                            .LoyPntsAwarded = Convert.ToDecimal(dr1("LoyPntsAwarded")).ToString("F0")
                            .EligibleAmount = Convert.ToDecimal(dr1("EligibleAmount")).ToString("F2")
                            .EligibleQuantity = Convert.ToDecimal(dr1("EligibleQuantity")).ToString("F2")

                            If Not IsDBNull(dr1("EligibleQuanUOM")) Then
                                .EligibleQuanUOM = dr1("EligibleQuanUOM").ToString
                            End If

                            .LoyPntsRedeemed = Convert.ToDecimal(dr1("LoyPntsRedeemed")).ToString("F0")
                            .LoyPntsTotal = Convert.ToDecimal(dr1("LoyPntsTotal")).ToString("F0")

                            If Not IsDBNull(dr1("CustCardHoldName")) Then
                                .CustCardHoldName = dr1("CustCardHoldName").ToString
                            End If

                            If Not IsDBNull(dr1("CustCardType")) Then
                                .CustCardType = dr1("CustCardType").ToString
                            End If

                            If Not IsDBNull(dr1("CustCardValidFr")) Then
                                ' Card validity dates use a dashed date-only form, unlike the
                                ' unseparated stamps used for times and the business date.
                                .CustCardValidFr = Convert.ToDateTime(dr1("CustCardValidFr")).ToString("yyyy-MM-dd")
                            End If

                            If Not IsDBNull(dr1("CustCardValidTo")) Then
                                .CustCardValidTo = Convert.ToDateTime(dr1("CustCardValidTo")).ToString("yyyy-MM-dd")
                            End If

                            If Not IsDBNull(dr1("RebateMethod")) Then
                                .RebateMethod = dr1("RebateMethod").ToString
                            End If

                            If Not IsDBNull(dr1("ExternalPromoID")) Then
                                .ExternalPromoID = dr1("ExternalPromoID").ToString
                            End If

                            If Not IsDBNull(dr1("InternalPromoID")) Then
                                .InternalPromoID = dr1("InternalPromoID").ToString
                            End If

                        End With
                        optrLoyalty.Add(optrItem1)

                        ' The service takes an array of transactions, but each call here carries a
                        ' list of exactly one.
                        Dim optrLists As New List(Of DT_SalesInbound_GPOSTransaction)
                        Dim optrTransaction As New DT_SalesInbound_GPOSTransaction
                        With optrTransaction
                            .TransactionType = strTransTypeID
                            ' BusinessDate is the header's DocumentDate as eight digits: year,
                            ' month, day.
                            .BusinessDate = dtDocDate.ToString("yyyyMMdd")
                            .Store = strLocationID
                            .POSID = strTerminalID
                            .ReceiptNo = strDocNo
                            .BeginTime = dtBeginTime.ToString("yyyyMMddHHmmss")
                            .EndTime = dtEndTime.ToString("yyyyMMddHHmmss")
                            .CashierID = strCashierID
                            .OriginalReceipt = strOriginalReceipt
                            .Deposit_CustName = strDepCustName
                            .Deposit_CustEmail = strDepCustEmail
                            .Deposit_CustPhone = strDepCustPhone

                            If optrTenders.Count > 0 Then
                                .Tender = optrTenders.ToArray
                            End If

                            If optrLineItems.Count > 0 Then
                                .RetailLineItem = optrLineItems.ToArray
                            End If

                            ' optrLoyalty always holds the one entry added above, so Loyalty is
                            ' always set.
                            If optrLoyalty.Count > 0 Then
                                .Loyalty = optrLoyalty.ToArray
                            End If

                        End With

                        optrLists.Add(optrTransaction)

                        ' Indented JSON of the transaction list, with null members omitted, built
                        ' before the call. Every status write for this document stores it,
                        ' including failures. The request itself goes out over SOAP through the
                        ' proxy, not as this string.
                        Dim strPostData As String = Newtonsoft.Json.JsonConvert.SerializeObject(optrLists, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore, .StringEscapeHandling = StringEscapeHandling.Default, .Formatting = Formatting.Indented})

                        ' The response starts as a new object, so in the Catch it is Nothing only
                        ' if the service call itself returned Nothing.
                        Dim optr As New SI_PointOfSaleTransactionCreateRequest_Sync_OutService
                        Dim response As New DT_SalesInbound_GPOS_Response

                        Try

                            ' Basic credentials built from the inherited user name and decrypted
                            ' password are registered in the cache for the ServiceUrl URI and then
                            ' attached to the proxy.
                            Dim credentials As New System.Net.CredentialCache
                            Dim adminCredentials As New System.Net.NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                            Dim serviceUri As New Uri(Me.ServiceUrl)

                            credentials.Add(serviceUri, "Basic", adminCredentials)
                            optr.Credentials = credentials

                            ' The proxy is forced to SOAP 1.1 for this service.
                            optr.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap11

                            ' One synchronous call per document, so the progress label shows the
                            ' receipt currently waiting on the service.
                            response = optr.SI_PointOfSaleTransactionCreateRequest_Sync_Out(optrLists.ToArray)
                            ' Only an exact, case-sensitive "OK" counts as success. A missing
                            ' Response object throws a NullReferenceException here, which lands in
                            ' the Catch and is recorded as FAILED.
                            If response.Response.Status = "OK" Then

                                ' Saves SUCCESS with an empty error, the trigger method, the user,
                                ' the service's status and message ID, and the posted JSON. The
                                ' task log that follows gets the 1,1,0 counts that mark a success
                                ' entry.
                                WelviDexManager1.DoSaveToDatabase_Update_POS_Sales_Sync_Status(strDocNo, Now, Me.SyncStartDate, Now, "SUCCESS", String.Empty, Me.SyncTriggerMethod.ToString, Me.SyncBy, response.Response.Status, response.Response.MessageID, strPostData)

                                'Add Task Log...
                                Me.AddToTaskLog(strDateTimeStart, intCounter, strDocNo, 1, 1, 0, String.Format("Location:{0};Date:{1}", strLocationID, dtDocDate.ToString("yyyy-MM-dd")), String.Empty)

                            Else
                                ' Any other status is saved as FAILED with the fixed text "Web
                                ' Service error", and the task log entry uses the 1,0,1 counts
                                ' with the status and message ID appended.
                                WelviDexManager1.DoSaveToDatabase_Update_POS_Sales_Sync_Status(strDocNo, Now, Me.SyncStartDate, Now, "FAILED", "Web Service error", Me.SyncTriggerMethod.ToString, Me.SyncBy, response.Response.Status, response.Response.MessageID, strPostData)

                                'Add Task Log...
                                Me.AddToTaskLog(strDateTimeStart, intCounter, strDocNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), response.Response.Status, response.Response.MessageID), String.Empty)

                            End If

                        Catch ex As Exception
                            ' Both fields stay empty when the exception came before any response,
                            ' for example from a connection or credential failure.
                            Dim ResponseStatus As String = String.Empty
                            Dim ResponseMessageID As String = String.Empty

                            If Not response Is Nothing AndAlso Not response.Response Is Nothing Then
                                ResponseStatus = response.Response.Status
                                ResponseMessageID = response.Response.MessageID
                            End If

                            ' The exception message becomes the error text. Because this Catch
                            ' swallows the exception, the loop moves on to the next header.
                            WelviDexManager1.DoSaveToDatabase_Update_POS_Sales_Sync_Status(strDocNo, Now, Me.SyncStartDate, Now, "FAILED", ex.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, ResponseStatus, ResponseMessageID, strPostData)

                            'Add Task Log...
                            Me.AddToTaskLog(strDateTimeStart, intCounter, strDocNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3};Exception:{4}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), ResponseStatus, ResponseMessageID, ex.Message), String.Empty)

                        End Try

                    End If

                Next

                ' Set after the loop even if individual documents failed; per-document failures
                ' appear only in the status records and the task log.
                Me.lblProgress.Text = "Process completed."
            Else
                ' Reached when the header read returns False; the manager's message is logged
                ' beneath a fixed heading.
                Me.lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
                Me.SyncErrorLog.AppendLine(strMessage)
                Application.DoEvents()

            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Catches anything thrown outside the per-document Try, including bad dates or amounts
            ' while mapping. Remaining headers in this pass are not attempted.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
            Application.DoEvents()

        End Try

        ' Runs after the main pass whatever its outcome, reusing the same progress bar, label and
        ' SyncErrorLog.
        Me.DoDepositRefundAndForfeitPosting()

    End Sub

    ''' <summary>
    ''' Posts deposit refund and forfeit documents with the same mapping, credentials and response
    ''' handling as DoSyncData. Headers, details and status writes go through the manager's
    ''' deposit-specific methods, so outcomes are recorded separately from ordinary sales.
    ''' </summary>
    Private Sub DoDepositRefundAndForfeitPosting()
        ' A fresh start stamp and counter, so this pass's task log entries are numbered from 1 and
        ' carry their own start time.
        Dim strDateTimeStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intCounter As Integer = 0

        Dim strDocNo As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim dtDocDate As Date = New Date(1899, 1, 1)

        Try

            Dim WelviDexManager1 As New CaringSAPManager(Me.myDBConnection.DBConnectionString)
            Dim dtSales As DataTable = Nothing
            Dim strMessage As String = String.Empty

            ' Header retrieval for deposit refund and forfeit documents. On False, its message is
            ' logged under the deposit heading.
            If WelviDexManager1.DoGetPosDepositRefundAndForfeitSalesReadyUploadHeader(dtSales, strMessage) Then
                dtSales.TableName = "AcCARPOSSalesDepositM"

                Dim intCount1 As Integer = dtSales.Rows.Count
                Dim intCounter1 As Integer = 0

                ' Resets the shared progress bar to this pass's header count, replacing the value
                ' left by the main sales pass.
                Me.pbarMaster.Properties.Maximum = intCount1
                Me.pbarMaster.Position = 0

                For Each dr1 As DataRow In dtSales.Rows
                    strDocNo = dr1("DocumentNo").ToString
                    strLocationID = dr1("AcLocationID").ToString 'Location
                    dtDocDate = Convert.ToDateTime(dr1("DocumentDate")) 'Document Date
                    Dim strTerminalID As String = dr1("AcTerminalID").ToString
                    Dim strTransTypeID As String = dr1("AcVALLAVIASalesTransTypeID").ToString
                    Dim dtBeginTime As Date = Convert.ToDateTime(dr1("BeginTime"))
                    Dim dtEndTime As Date = Convert.ToDateTime(dr1("EndTime"))
                    Dim strCashierID As String = dr1("AcPersonalID").ToString
                    Dim strOriginalReceipt As String = dr1("RefundReceiptNo").ToString

                    Dim strDepCustName As String = dr1("DepCustName").ToString
                    Dim strDepCustEmail As String = dr1("DepCustEmail").ToString
                    Dim strDepCustPhone As String = dr1("DepCustPhone").ToString

                    intCounter += 1
                    intCounter1 += 1

                    Me.pbarMaster.Position += 1
                    Me.lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]", strDocNo, dtDocDate.ToString("yyyy-MM-dd"), strLocationID, intCounter1.ToString("n0"), intCount1.ToString("n0"))
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()

                    'Get Sales Details...
                    Dim ds1 As DataSet = Nothing
                    ' The deposit detail read returns the same four-table layout by position, so
                    ' the identical mapping below applies. A False result skips the header without
                    ' any record.
                    If WelviDexManager1.DoGetPosDepositRefundAndForfeitSalesReadyUploadDetails(strDocNo, ds1) Then
                        ds1.Tables(0).TableName = "AcCARPOSSalesDepositD"
                        ds1.Tables(1).TableName = "AcCARPOSSalesDepositDDiscount"
                        ds1.Tables(2).TableName = "AcCARPOSSalesDepositDTax"
                        ds1.Tables(3).TableName = "AcCARPOSSalesDepositMTender"

                        Dim dtSalesD As DataTable = ds1.Tables(0).Copy
                        Dim dtSalesDDiscount As DataTable = ds1.Tables(1).Copy
                        Dim dtSalesDTax As DataTable = ds1.Tables(2).Copy
                        Dim dtSalesMTender As DataTable = ds1.Tables(3).Copy

                        Dim optrLineItems As New List(Of WelviDex_PROD_POS_Sales_Upload.DT_SalesInbound_GPOSTransactionItem)
                        ' Line items, discounts and taxes are mapped exactly as for ordinary
                        ' sales, ordered by ItemNo, ItemNoDiscount and ItemNoTax.
                        For Each dr2 As DataRow In dtSalesD.Select("", "ItemNo")
                            Dim optrItem As New WelviDex_PROD_POS_Sales_Upload.DT_SalesInbound_GPOSTransactionItem

                            With optrItem
                                .ItemNo = dr2("ItemNo").ToString
                                .SalesItemType = dr2("AcVALLAVIASalesItemTypeID").ToString
                                .Article = dr2("AcStockID").ToString
                                .UoM = dr2("AcStockUOMID").ToString
                                .Quantity = dr2("Quantity").ToString
                                .SalesAmountGross = Convert.ToDecimal(dr2("SalesAmountGross")).ToString("F2")
                                .SalesAmountNet = Convert.ToDecimal(dr2("SalesAmountNet")).ToString("F2")
                                .EntryMethod = dr2("EntryMethod").ToString
                                .ScanTime = Convert.ToDateTime(dr2("ScanTime")).ToString("yyyyMMddHHmmss")
                                .Barcode = dr2("StockBarcode").ToString

                                Dim optrDiscount As New List(Of DT_SalesInbound_GPOSTransactionItemItem)
                                Dim sCmd As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                sCmd.SetParameter("DocumentNo", strDocNo, True)
                                sCmd.SetParameter("ItemNo", dr2("ItemNo").ToString, True)
                                For Each dr3 As DataRow In dtSalesDDiscount.Select(sCmd.GenerateScript(False), "ItemNoDiscount")
                                    Dim optrItmDiscount As New DT_SalesInbound_GPOSTransactionItemItem
                                    optrItmDiscount.ItemNo = dr3("ItemNoDiscount").ToString
                                    optrItmDiscount.DiscountType = dr3("AcVALLAVIASalesDiscountTypeID").ToString
                                    optrItmDiscount.DiscountValue = dr3("DiscountValue").ToString
                                    optrItmDiscount.BonusBuyID = dr3("BonusBuyNumber").ToString
                                    optrDiscount.Add(optrItmDiscount)
                                Next

                                Dim sCmd1 As New SymeTra("DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                sCmd1.SetParameter("DocumentNo", strDocNo, True)
                                sCmd1.SetParameter("ItemNo", dr2("ItemNo").ToString, True)
                                Dim optrTax As New List(Of DT_SalesInbound_GPOSTransactionItemItem1)
                                For Each dr3 As DataRow In dtSalesDTax.Select(sCmd1.GenerateScript(False), "ItemNoTax")
                                    Dim optrItmTax As New DT_SalesInbound_GPOSTransactionItemItem1
                                    optrItmTax.ItemNo = dr3("ItemNoTax").ToString
                                    optrItmTax.TaxType = dr3("AcVALLAVIASalesTaxTypeID").ToString
                                    optrItmTax.TaxAmount = Convert.ToDecimal(dr3("TaxAmount")).ToString("F2")
                                    optrTax.Add(optrItmTax)
                                Next

                                If optrDiscount.Count > 0 Then
                                    .Discount = optrDiscount.ToArray
                                End If

                                If optrTax.Count > 0 Then
                                    .Tax = optrTax.ToArray
                                End If

                            End With

                            optrLineItems.Add(optrItem)
                        Next

                        Dim optrTenders As New List(Of DT_SalesInbound_GPOSTransactionItem3)
                        Dim sCmd2 As New SymeTra("DocumentNo=@DocumentNo#s")
                        sCmd2.SetParameter("DocumentNo", strDocNo, True)
                        ' Receipt-level tenders for this deposit document, ordered by ItemNo.
                        For Each dr2 As DataRow In dtSalesMTender.Select(sCmd2.GenerateScript(False), "ItemNo")
                            Dim optrItem As New WelviDex_PROD_POS_Sales_Upload.DT_SalesInbound_GPOSTransactionItem3
                            optrItem.ItemNo = dr2("ItemNo").ToString
                            optrItem.TenderType = dr2("AcVALLAVIASalesTenderTypeID").ToString
                            optrItem.TenderAmount = Convert.ToDecimal(dr2("TenderAmount")).ToString("F2")
                            optrItem.TenderCurrency = dr2("AcCurrencyID").ToString
                            optrItem.ReferenceID = dr2("ReferenceID").ToString
                            optrTenders.Add(optrItem)
                        Next

                        Dim optrLoyalty As New List(Of DT_SalesInbound_GPOSTransactionItem4)
                        ' A single loyalty entry is built from this deposit header, with the same
                        ' DBNull rules as the sales pass.
                        Dim optrItem1 As New DT_SalesInbound_GPOSTransactionItem4
                        With optrItem1
                            If Not IsDBNull(dr1("LoyNumber")) Then
                                .LoyNumber = dr1("LoyNumber").ToString
                            End If

                            If Not IsDBNull(dr1("CustCardNumber")) Then
                                .CustCardNumber = dr1("CustCardNumber").ToString
                            End If

                            If Not IsDBNull(dr1("LoyProgramID")) Then
                                .LoyProgramID = dr1("LoyProgramID").ToString
                            End If

                            .LoyPntsAwarded = Convert.ToDecimal(dr1("LoyPntsAwarded")).ToString("F0")
                            .EligibleAmount = Convert.ToDecimal(dr1("EligibleAmount")).ToString("F2")
                            .EligibleQuantity = Convert.ToDecimal(dr1("EligibleQuantity")).ToString("F2")

                            If Not IsDBNull(dr1("EligibleQuanUOM")) Then
                                .EligibleQuanUOM = dr1("EligibleQuanUOM").ToString
                            End If

                            .LoyPntsRedeemed = Convert.ToDecimal(dr1("LoyPntsRedeemed")).ToString("F0")
                            .LoyPntsTotal = Convert.ToDecimal(dr1("LoyPntsTotal")).ToString("F0")

                            If Not IsDBNull(dr1("CustCardHoldName")) Then
                                .CustCardHoldName = dr1("CustCardHoldName").ToString
                            End If

                            If Not IsDBNull(dr1("CustCardType")) Then
                                .CustCardType = dr1("CustCardType").ToString
                            End If

                            If Not IsDBNull(dr1("CustCardValidFr")) Then
                                .CustCardValidFr = Convert.ToDateTime(dr1("CustCardValidFr")).ToString("yyyy-MM-dd")
                            End If

                            If Not IsDBNull(dr1("CustCardValidTo")) Then
                                .CustCardValidTo = Convert.ToDateTime(dr1("CustCardValidTo")).ToString("yyyy-MM-dd")
                            End If

                            If Not IsDBNull(dr1("RebateMethod")) Then
                                .RebateMethod = dr1("RebateMethod").ToString
                            End If

                            If Not IsDBNull(dr1("ExternalPromoID")) Then
                                .ExternalPromoID = dr1("ExternalPromoID").ToString
                            End If

                            If Not IsDBNull(dr1("InternalPromoID")) Then
                                .InternalPromoID = dr1("InternalPromoID").ToString
                            End If

                        End With
                        optrLoyalty.Add(optrItem1)

                        Dim optrLists As New List(Of DT_SalesInbound_GPOSTransaction)
                        Dim optrTransaction As New DT_SalesInbound_GPOSTransaction
                        ' The Deposit_Cust fields come from the DepCust columns and go out as
                        ' empty strings when those columns are DBNull.
                        With optrTransaction
                            .TransactionType = strTransTypeID
                            .BusinessDate = dtDocDate.ToString("yyyyMMdd")
                            .Store = strLocationID
                            .POSID = strTerminalID
                            .ReceiptNo = strDocNo
                            .BeginTime = dtBeginTime.ToString("yyyyMMddHHmmss")
                            .EndTime = dtEndTime.ToString("yyyyMMddHHmmss")
                            .CashierID = strCashierID
                            .OriginalReceipt = strOriginalReceipt
                            .Deposit_CustName = strDepCustName
                            .Deposit_CustEmail = strDepCustEmail
                            .Deposit_CustPhone = strDepCustPhone

                            If optrTenders.Count > 0 Then
                                .Tender = optrTenders.ToArray
                            End If

                            If optrLineItems.Count > 0 Then
                                .RetailLineItem = optrLineItems.ToArray
                            End If

                            If optrLoyalty.Count > 0 Then
                                .Loyalty = optrLoyalty.ToArray
                            End If

                        End With

                        optrLists.Add(optrTransaction)

                        ' The JSON snapshot is stored with every deposit status write, whether
                        ' success or failure.
                        Dim strPostData As String = Newtonsoft.Json.JsonConvert.SerializeObject(optrLists, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore, .StringEscapeHandling = StringEscapeHandling.Default, .Formatting = Formatting.Indented})

                        Dim optr As New SI_PointOfSaleTransactionCreateRequest_Sync_OutService
                        Dim response As New DT_SalesInbound_GPOS_Response

                        Try

                            Dim credentials As New System.Net.CredentialCache
                            Dim adminCredentials As New System.Net.NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                            Dim serviceUri As New Uri(Me.ServiceUrl)

                            credentials.Add(serviceUri, "Basic", adminCredentials)
                            optr.Credentials = credentials

                            optr.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap11

                            ' Each deposit document is sent in its own call, carrying the same
                            ' single-transaction array as the sales pass.
                            response = optr.SI_PointOfSaleTransactionCreateRequest_Sync_Out(optrLists.ToArray)
                            If response.Response.Status = "OK" Then

                                ' Success is written through the deposit-specific status method,
                                ' not the one used for ordinary sales.
                                WelviDexManager1.DoSaveToDatabase_Update_POS_Deposit_Refund_And_Forfeit_Sales_Sync_Status(strDocNo, Now, Me.SyncStartDate, Now, "SUCCESS", String.Empty, Me.SyncTriggerMethod.ToString, Me.SyncBy, response.Response.Status, response.Response.MessageID, strPostData)

                                'Add Task Log...
                                Me.AddToTaskLog(strDateTimeStart, intCounter, strDocNo, 1, 1, 0, String.Format("Location:{0};Date:{1}", strLocationID, dtDocDate.ToString("yyyy-MM-dd")), String.Empty)

                            Else
                                ' A non-"OK" status is saved as FAILED with the fixed "Web Service
                                ' error" text, and the service's status and message ID are kept.
                                WelviDexManager1.DoSaveToDatabase_Update_POS_Deposit_Refund_And_Forfeit_Sales_Sync_Status(strDocNo, Now, Me.SyncStartDate, Now, "FAILED", "Web Service error", Me.SyncTriggerMethod.ToString, Me.SyncBy, response.Response.Status, response.Response.MessageID, strPostData)

                                'Add Task Log...
                                Me.AddToTaskLog(strDateTimeStart, intCounter, strDocNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), response.Response.Status, response.Response.MessageID), String.Empty)

                            End If

                        Catch ex As Exception
                            Dim ResponseStatus As String = String.Empty
                            Dim ResponseMessageID As String = String.Empty

                            If Not response Is Nothing AndAlso Not response.Response Is Nothing Then
                                ResponseStatus = response.Response.Status
                                ResponseMessageID = response.Response.MessageID
                            End If

                            ' The exception message is stored against the deposit document, and
                            ' the loop goes on to the next header.
                            WelviDexManager1.DoSaveToDatabase_Update_POS_Deposit_Refund_And_Forfeit_Sales_Sync_Status(strDocNo, Now, Me.SyncStartDate, Now, "FAILED", ex.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, ResponseStatus, ResponseMessageID, strPostData)

                            'Add Task Log...
                            Me.AddToTaskLog(strDateTimeStart, intCounter, strDocNo, 1, 0, 1, String.Format("Location:{0};Date:{1};Response Status:{2};Response Message ID:{3};Exception:{4}", strLocationID, dtDocDate.ToString("yyyy-MM-dd"), ResponseStatus, ResponseMessageID, ex.Message), String.Empty)

                        End Try

                    End If

                Next

                ' Set once the loop finishes, even if some deposit documents failed.
                Me.lblProgress.Text = "Process completed."
            Else
                Me.lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve POS Sales Deposit Refund/Forfeit Header.")
                Me.SyncErrorLog.AppendLine(strMessage)
                Application.DoEvents()

            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Errors outside the per-document Try stop the remaining deposit headers and log the
            ' last location seen.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property and one row
    ''' per list item. An empty list gives a table with columns and no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dtResult As DataTable = New DataTable(GetType(T).Name)
        'Get all the properties by using reflection   
        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop As PropertyInfo In Props
            'Defining type of data column gives proper data table 
            Dim colType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            'Setting column names as Property names

            If prop.Name = "Quantity" Then
                ' A property named Quantity always gets a Decimal column whatever its declared
                ' type. A string value such as "3" is converted when the row is added, and a value
                ' that cannot be converted makes Rows.Add throw.
                Dim column As DataColumn = New DataColumn(prop.Name, GetType(Decimal))
                dtResult.Columns.Add(column)
            Else
                dtResult.Columns.Add(prop.Name, colType)
            End If

        Next

        For Each item As T In items
            ' Values are read in the same Props order used to create the columns, which keeps each
            ' value under its own column.
            Dim values As Object() = New Object(Props.Length - 1) {}

            For i As Integer = 0 To Props.Length - 1
                'inserting property values to datatable rows
                values(i) = Props(i).GetValue(item, Nothing)
            Next

            ' Rows.Add matches the array to the columns by position.
            dtResult.Rows.Add(values)
        Next

        Return dtResult
    End Function

End Class
