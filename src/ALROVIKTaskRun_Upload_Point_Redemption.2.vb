' Uploads point-redemption documents to a remote sales API, one document per request. DoSyncData
' reads the active store rows for the base URL, credentials and endpoint paths, copies them into
' the public properties, then calls DoCreateMemberPointRedemptionPosting. That method walks the
' ready headers from ALROVIKManager and keeps only rows typed C2. For each one it loads the item
' and discount tables and builds a single master object that holds the items and their discounts.
' DoC2CreateDirectSales then fetches an access token, posts the payload and records SUCCESS or
' FAILED per document through the manager. The settings properties must be filled before posting,
' because the token and post URLs are built from them.
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json

Public Class ALROVIKTaskRun_Upload_Point_Redemption : Inherits ALROVIKTaskBase

    ''' <summary>
    ''' Replaced by a fresh connection on every DoSyncData run, built from the base class's
    ''' connection string. It is only used to read the store settings and is closed before posting
    ''' starts.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Set from the store row in DoSyncData and joined with an endpoint path as
    ''' "{BaseURL}/{endpoint}" for both the token request and the sales request.
    ''' </summary>
    Public Property BaseURL As String
    ''' <summary>
    ''' Sent together with ClientPassword as the username and password of the token request.
    ''' </summary>
    Public Property ClientID As String
    Public Property ClientPassword As String
    Public Property GetAccessTokenEndPoint As String
    Public Property CreateDirectSalesEndPoint As String
    ''' <summary>
    ''' Only forwards to the base class; the work happens in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Tags the task with the point-redemption upload enum value before the base class runs it.
        Me.AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_UPLOAD_POINT_REDEMPTION
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs first, before any store settings are read or documents posted.
        MyBase.DoSyncData()
        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        myConnection.Open()

        Dim vDataTable As New DataTable

        Try
            ' Every active store row is read, and the whole table is loaded before the loop below
            ' copies settings out.
            Using vDataAdapter As New SqlClient.SqlDataAdapter($"SELECT * FROM AcALROVIKStore WHERE IsActive = 'Y'", myConnection)
                vDataAdapter.SelectCommand.CommandType = CommandType.Text
                ' Allows the query up to 600 seconds before the command times out.
                vDataAdapter.SelectCommand.CommandTimeout = 600
                vDataAdapter.Fill(vDataTable)
            End Using

            ' Each row overwrites the same five properties, so with several active stores only the
            ' last row's settings are used for posting. With no rows, the properties keep whatever
            ' they held before.
            For Each vDataRow As DataRow In vDataTable.Rows
                Me.BaseURL = vDataRow("BaseUrl").ToString
                Me.ClientID = vDataRow("ClientID").ToString
                Me.ClientPassword = vDataRow("ClientPassword").ToString
                Me.GetAccessTokenEndPoint = vDataRow("GetAccessTokenEndPoint").ToString
                Me.CreateDirectSalesEndPoint = vDataRow("CreateDirectSalesEndPoint").ToString
            Next

        Catch ex As Exception
            SyncErrorLog.AppendLine("Unable to retrieve store settings.")
            SyncErrorLog.AppendLine(ex.Message)
            ' Leaving here skips posting entirely, but the Finally block still runs and closes the
            ' connection.
            Exit Sub
        Finally
            myConnection.Close()
        End Try

        ' Runs only after the settings load succeeded and the connection is closed. The manager
        ' below is given the connection string rather than myConnection.
        Me.DoCreateMemberPointRedemptionPosting()
    End Sub

    Private Sub DoCreateMemberPointRedemptionPosting()
        Dim vNowDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vTotalUnposted As Integer = 0

        Dim vDocNo As String = String.Empty
        Dim vLocID As String = String.Empty
        Dim vDocDate As New Date(1899, 1, 1)
        Dim vSalesItemTypeID As String = String.Empty
        Dim vTransStartTime As DateTime
        Dim vTransEndTime As DateTime

        Try
            Dim vManager As New ALROVIKManager(Me.myDBConnection.DBConnectionString)
            Dim vDataTable As DataTable = Nothing
            Dim vErrorMessage As String = String.Empty

            ' The manager fills vDataTable and vErrorMessage by reference. A False result routes
            ' to the Else branch, which logs the message and posts nothing.
            If vManager.DoGetPointRedemptionReadyUploadHeader(vDataTable, vErrorMessage) Then
                vDataTable.TableName = "AcALROVIKPointRedemptionM"
                Dim nTotal As Integer = vDataTable.Rows.Count
                Dim nCount As Integer = 0

                ' The bar's maximum counts every header row, but only C2 rows advance it, so it
                ' stops short of full when other types are present.
                pbarMaster.Properties.Maximum = nTotal
                pbarMaster.Position = 0

                For Each vDataRow As DataRow In vDataTable.Rows
                    ' Rows of any other sales item type are skipped with no log entry and no
                    ' status update.
                    If vDataRow("AcALROVIKSalesItemTypeID").ToString = "C2" Then
                        vDocNo = vDataRow("DocumentNo").ToString
                        vLocID = vDataRow("AcLocationID").ToString
                        vDocDate = vDataRow("DocumentDate")
                        vSalesItemTypeID = vDataRow("AcALROVIKSalesItemTypeID").ToString
                        vTransStartTime = vDataRow("TransStartTime")
                        vTransEndTime = vDataRow("TransEndTime")

                        vTotalUnposted += 1
                        nCount += 1

                        pbarMaster.Position += 1
                        ' The counts use the "n0" format, so the third of 1250 rows shows as
                        ' "[3/1,250 Records]" under an English culture. nCount counts only C2
                        ' rows, while nTotal counts all rows.
                        lblProgress.Text = $"Posting: {vDocNo} [Document Date: {vDocDate.ToString("yyyy-MM-dd")}, Location: {vLocID}] [{nCount.ToString("n0")}/{nTotal.ToString("n0")} Records]"
                        DoAddLog(lblProgress.Text)

                        ' Pumps pending window messages so the label and bar repaint while this
                        ' loop holds the UI thread.
                        System.Windows.Forms.Application.DoEvents()

                        Dim vDataSetDetail As DataSet = Nothing
                        ' When the detail load returns False, the document is neither posted nor
                        ' given a sync status, and the loop moves on.
                        If vManager.DoGetPointRedemptionReadyUploadDetails(vDocNo, vDataSetDetail) Then
                            With vDataSetDetail
                                ' Table 0 holds the item lines and table 1 their discounts. The
                                ' copies below are filtered separately from the loaded set.
                                .Tables(0).TableName = "AcALROVIKPointRedemptionD"
                                .Tables(1).TableName = "AcALROVIKPointRedemptionDDiscount"
                            End With

                            Dim vDataTableDetails As DataTable = vDataSetDetail.Tables(0).Copy
                            Dim vDataTableDtlDiscount As DataTable = vDataSetDetail.Tables(1).Copy

                            Dim vItemDtlListPosting As New List(Of ALROVIK_POSDirectSales_Detail)
                            ' An empty filter keeps every item line, and sorting by ItemNo fixes
                            ' the order of salesDet in the payload.
                            For Each vItemDataRow As DataRow In vDataTableDetails.Select("", "ItemNo")
                                Dim vItemDtlPosting As New ALROVIK_POSDirectSales_Detail
                                With vItemDtlPosting
                                    .salesDetType = vItemDataRow("SalesDetType").ToString
                                    .itemCode = vItemDataRow("ItemCode").ToString
                                    .barcode = vItemDataRow("Barcode").ToString
                                    .qtySold = vItemDataRow("QtySold").ToString
                                    ' Money amounts are fixed to two decimals, so 12.5 is sent as
                                    ' "12.50". CDec throws on a DBNull value, which the outer
                                    ' Catch then records.
                                    .unitSellBefDisc = CDec(vItemDataRow("UnitSellBefDiscount")).ToString("F2")
                                    .unitSellAfterDisc = CDec(vItemDataRow("UnitSellAfterDisc")).ToString("F2")
                                    .extSalesAmt = CDec(vItemDataRow("ExtSalesAmt")).ToString("F2")
                                    .extNetSalesAmt = CDec(vItemDataRow("ExtNetSalesAmt")).ToString("F2")
                                    .vatAmt = vItemDataRow("VatAmt").ToString
                                    .vatCode = vItemDataRow("VatCode").ToString
                                    .vatRate = vItemDataRow("VatRate").ToString
                                    .privilegeMember = vItemDataRow("PrivilegeMember").ToString
                                    .priceOverwrite = vItemDataRow("PriceOverwrite").ToString
                                    .batchNo = vItemDataRow("BatchNo").ToString

                                    ' A blank batch number sends a blank expiry date, even when
                                    ' the row holds one.
                                    If .batchNo.ToString = String.Empty Then
                                        .expiryDate = String.Empty
                                    Else
                                        .expiryDate = vItemDataRow("ExpiryDate").ToString
                                    End If

                                    Dim vDetailDiscountListPosting As New List(Of ALROVIK_POSDirectSales_Detail_Discount)
                                    ' The generated filter limits the discount table to C2 rows of
                                    ' this document and this item. DataTable.Select below applies
                                    ' it, ordered by ItemNoDiscount.
                                    Dim vDiscountCriteria As New SymeTra($"AcALROVIKSalesDiscountTypeID=@AcALROVIKSalesDiscountTypeID#s AND DocumentNo=@DocumentNo#s AND ItemNo=@ItemNo#s")
                                    vDiscountCriteria.SetParameter("AcALROVIKSalesDiscountTypeID", "C2", True)
                                    vDiscountCriteria.SetParameter("DocumentNo", vDocNo, True)
                                    vDiscountCriteria.SetParameter("ItemNo", vItemDataRow("ItemNo").ToString, True)

                                    For Each vDiscount As DataRow In vDataTableDtlDiscount.Select(vDiscountCriteria.GenerateScript(False), "ItemNoDiscount")
                                        Dim vDiscountDtlPoso As New ALROVIK_POSDirectSales_Detail_Discount
                                        With vDiscountDtlPoso
                                            .discType = vDiscount("DiscountType").ToString
                                            .discAmt = vDiscount("DiscountAmount").ToString
                                            .discTransNo = vDiscount("DiscountTransNo").ToString
                                            .discCouponNo = vDiscount("DiscountCouponNo").ToString
                                            .discVoucherNo = vDiscount("DiscountVoucherNo").ToString
                                            .promoDesc = vDiscount("PromoDesc").ToString
                                            .promoRule = vDiscount("PromoRule").ToString
                                        End With
                                        vDetailDiscountListPosting.Add(vDiscountDtlPoso)
                                    Next

                                    ' Items without matching discounts leave the discounts
                                    ' property unassigned rather than setting it to an empty list.
                                    If vDetailDiscountListPosting.Count > 0 Then
                                        .discounts = vDetailDiscountListPosting
                                    End If

                                End With

                                vItemDtlListPosting.Add(vItemDtlPosting)
                            Next

                            ' No tender rows are added, so tenderDet is always sent as an empty
                            ' list.
                            Dim vTndListPosting As New List(Of ALROVIK_POSDirectSales_Tender)

                            Dim vTranHeaderListPosting As New List(Of ALROVIK_POSDirectSales_Master)
                            Dim vTranHeaderPosting As New ALROVIK_POSDirectSales_Master
                            With vTranHeaderPosting
                                .store = vDataRow("Store").ToString
                                .salesCapture = vDataRow("SalesCapture").ToString
                                .salesType = vDataRow("SalesType").ToString
                                .deliveryType = vDataRow("DeliveryType").ToString
                                .stockLocation = vDataRow("StockLocation").ToString
                                .deliveryMemo = vDataRow("DeliveryMemo").ToString
                                .custName = vDataRow("CustName").ToString
                                .cusContact = vDataRow("CustContact").ToString
                                .cusAddress = vDataRow("CustAddress").ToString
                                ' Dates go out as yyyy-MM-dd and the start and end times as
                                ' HH:mm:ss, so a start time of 14:05:09.750 is sent as "14:05:09".
                                .salesTransDate = CDate(vDataRow("SalesTransDate")).ToString("yyyy-MM-dd")
                                .storePosNum = vDataRow("StorePosNum").ToString
                                .storePosTrans = vDataRow("StorePosTrans").ToString
                                .transDate = CDate(vDataRow("TransDate")).ToString("yyyy-MM-dd")
                                .transStartTime = CDate(vDataRow("TransStartTime")).ToString("HH:mm:ss")
                                .transEndTime = CDate(vDataRow("TransEndTime")).ToString("HH:mm:ss")
                                .cashierId = vDataRow("CashierID").ToString
                                .totalTender = vDataRow("TotalTender").ToString
                                .roundingAmt = vDataRow("RoundingAmt").ToString
                                .changeAmt = vDataRow("ChangeAmt").ToString
                                .staffId = vDataRow("StaffID").ToString
                                .memberNo = vDataRow("MemberNo").ToString
                                .earnPoints = vDataRow("EarnPoints").ToString
                                .bonusPoints = vDataRow("BonusPoints").ToString
                                .posSalesType = vDataRow("PosSalesType").ToString
                                .salesPerson = vDataRow("Salesperson").ToString
                                .tenderDet = vTndListPosting

                                ' Unlike tenderDet, salesDet is left unassigned when the document
                                ' has no item lines.
                                If vItemDtlListPosting.Count > 0 Then
                                    .salesDet = vItemDtlListPosting
                                End If
                            End With
                            ' The list passed on always holds exactly this one master, so each API
                            ' call carries a single document.
                            vTranHeaderListPosting.Add(vTranHeaderPosting)

                            ' call POS C2 Create Direct Sales API here
                            DoC2CreateDirectSales(vDocNo, vManager, vTranHeaderListPosting)

                        End If
                    End If

                Next

                ' Reached after the loop even when individual documents failed; those failures are
                ' recorded only in their sync status rows.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
                SyncErrorLog.AppendLine(vErrorMessage)
                System.Windows.Forms.Application.DoEvents()
            End If

            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            ' Any exception stops the remaining documents. The logged location is that of the last
            ' C2 header reached, or empty if none was reached.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {vLocID}")
            System.Windows.Forms.Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string when the token call fails. The caller does not post with that value.
    ''' </summary>
    Private Async Function DoGetALROVIKAccessToken(paramManager As ALROVIKManager) As Task(Of String)
        ' One slash is always inserted, so a trailing slash on BaseURL or a leading slash on the
        ' endpoint yields a doubled slash.
        Dim vURL As String = $"{BaseURL}/{GetAccessTokenEndPoint}"
        Dim vAccessToken As String = String.Empty

        ' Item1 reports success. Item2 holds the parsed response on success, and either a response
        ' object or a message string on failure.
        Dim vResult = Await paramManager.CallApiGetAccessTokenAsync(New ALROVIK_GetAccessToken With {.username = ClientID, .password = ClientPassword}, vURL)
        If vResult.Item1 Then
            Dim vResponse As ALROVIK_API_Response = vResult.Item2
            ' The token is the response's entity value, used exactly as returned.
            vAccessToken = vResponse.entity
        Else
            ' The whole failure payload is serialized into the error log, whatever its type.
            SyncErrorLog.AppendLine($"Unable to get access token: {JsonConvert.SerializeObject(vResult.Item2)}")
            If TypeOf vResult.Item2 Is ALROVIK_API_Response Then
                If DirectCast(vResult.Item2, ALROVIK_API_Response).messages.fields.Count > 0 Then

                End If
            ElseIf TypeOf vResult.Item2 Is String Then
                Dim vErrorMessage As String = DirectCast(vResult.Item2, String)

            End If
        End If

        Return vAccessToken
    End Function

    ''' <summary>
    ''' Gets a fresh access token for every document, posts the payload, and writes the sync status.
    ''' A success writes SUCCESS with the response JSON. A failure, including a failed token
    ''' request, writes FAILED.
    ''' </summary>
    Private Sub DoC2CreateDirectSales(paramDocumentNo As String, paramManager As ALROVIKManager, paramTranHeaderList As List(Of ALROVIK_POSDirectSales_Master))
        Dim vManager As ALROVIKManager = paramManager
        Dim vDirectSales As New ALROVIK_POS_C2_CreateDirectSales With {.POSDirectSales = paramTranHeaderList}
        ' Built the same way as the token URL, from the settings that DoSyncData loaded.
        Dim vURL As String = $"{BaseURL}/{CreateDirectSalesEndPoint}"
        ' Running the async call on a thread-pool thread lets its awaits resume without the UI
        ' thread, which GetResult blocks until the token arrives. One token request is made per
        ' document.
        Dim vAccessToken As String = Task.Run(Function() DoGetALROVIKAccessToken(vManager)).GetAwaiter().GetResult()
        If vAccessToken = String.Empty Then
            ' The payload is still serialized and stored with the FAILED status, so a failed token
            ' leaves a record of what would have been sent.
            vManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, SyncStartDate, Now, "FAILED", "Unable to get access token.", SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, JsonConvert.SerializeObject(vDirectSales), "Unable to get access token.")
            Exit Sub
        End If
        ' Uses the same blocking pattern as the token call, so each post finishes before the next
        ' document starts.
        Dim vResult = Task.Run(Function() vManager.CallApiCreateDirectSalesAsync(vDirectSales, vURL, vAccessToken)).GetAwaiter().GetResult()

        Dim vTransactionString As String
        Dim vResponseString As String

        ' A failure whose Item2 is neither a response object nor a string writes no status for the
        ' document.
        If vResult.Item1 Then
            Dim vResponse As ALROVIK_API_Response = vResult.Item2

            vTransactionString = JsonConvert.SerializeObject(vDirectSales)
            vResponseString = JsonConvert.SerializeObject(vResponse)

            ' The final message argument is empty on success, and the response JSON goes in the
            ' response slot.
            vManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, SyncStartDate, Now, "SUCCESS", vResponseString, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, vTransactionString, "")
        Else
            ' With a response object, FAILED is saved with the response JSON, the payload JSON and
            ' an empty message, whether or not messages.fields has entries.
            If TypeOf vResult.Item2 Is ALROVIK_API_Response Then
                Dim vResponse As ALROVIK_API_Response = vResult.Item2

                If vResponse.messages.fields.Count > 0 Then
                    vTransactionString = JsonConvert.SerializeObject(vDirectSales)
                    vResponseString = JsonConvert.SerializeObject(vResponse)

                    vManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, SyncStartDate, Now, "FAILED", vResponseString, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, vTransactionString, "")
                Else
                    vManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, SyncStartDate, Now, "FAILED", JsonConvert.SerializeObject(vResponse), SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, JsonConvert.SerializeObject(vDirectSales), "")
                End If

            ElseIf TypeOf vResult.Item2 Is String Then
                ' A plain string failure is stored both as the response text and as the final
                ' message argument.
                Dim vMessage As String = DirectCast(vResult.Item2, String)

                vTransactionString = JsonConvert.SerializeObject(vDirectSales)
                vResponseString = vMessage

                vManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, SyncStartDate, Now, "FAILED", vResponseString, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, vTransactionString, vMessage)
            End If
        End If
    End Sub

End Class
