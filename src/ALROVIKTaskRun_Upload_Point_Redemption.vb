' Loads the API settings of active stores, then posts each ready point-redemption document of
' sales item type "C2" to a remote direct-sales API and records the outcome per document.
' DoSyncData opens a connection, reads the store rows into the five properties and closes the
' connection, then calls DoCreateMemberPointRedemptionPosting. That method reads the ready headers
' through an ALROVIKManager. For each C2 header it reads that document's detail and discount rows
' and builds one ALROVIK_POSDirectSales_Master with its details and discounts.
' DoC2CreateDirectSales then gets a fresh access token, sends the request and saves SUCCESS or
' FAILED with the request and response JSON. Progress goes to pbarMaster and lblProgress, and
' failures go to SyncErrorLog.
Imports Newtonsoft.Json

Public Class ALROVIKTaskRun_Upload_Point_Redemption
    Inherits ALROVIKTaskBase

    ''' <summary>
    ''' Replaced by a new connection on every DoSyncData call, so the instance created here is only
    ''' a placeholder until the first run.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection

#Region "Store/Branch Property"
    Private FBaseURL As String
    ''' <summary>
    ''' These five properties are shared state between DoSyncData, which fills them from the store
    ''' table, and the two API methods, which read them when they build URLs and credentials.
    ''' </summary>
    Public Property BaseURL As String
        Get
            Return Me.FBaseURL
        End Get
        Set(value As String)
            Me.FBaseURL = value
        End Set
    End Property

    Private FClientID As String
    Public Property ClientID As String
        Get
            Return Me.FClientID
        End Get
        Set(value As String)
            Me.FClientID = value
        End Set
    End Property

    Private FClientPassword As String
    Public Property ClientPassword As String
        Get
            Return Me.FClientPassword
        End Get
        Set(value As String)
            Me.FClientPassword = value
        End Set
    End Property

    Private FGetAccessTokenEndPoint As String
    Public Property GetAccessTokenEndPoint As String
        Get
            Return Me.FGetAccessTokenEndPoint
        End Get
        Set(value As String)
            Me.FGetAccessTokenEndPoint = value
        End Set
    End Property

    ' ALROVIK_UPLOAD_POINT_REDEMPTION
    Private FCreateDirectSalesEndPoint As String
    ''' <summary>
    ''' Joined to BaseURL with a slash in DoC2CreateDirectSales to form the direct-sales URL.
    ''' </summary>
    Public Property CreateDirectSalesEndPoint As String
        Get
            Return Me.FCreateDirectSalesEndPoint
        End Get
        Set(value As String)
            Me.FCreateDirectSalesEndPoint = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Adds nothing to the base behaviour, which takes the trigger method that is later saved with
    ''' each document's status.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' The task identifier set here marks this task as the point-redemption upload.
        Me.AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_UPLOAD_POINT_REDEMPTION
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs first, before any store settings are read or anything is posted.
        MyBase.DoSyncData()
        ' The connection is opened here and closed in the Finally below, so it is held only for
        ' the settings query.
        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString) : myConnection.Open()

        ' Initialize Branch API Setting
        Dim dtAcALROVIKStore As New DataTable
        Try
            Using adapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcALROVIKStore WHERE IsActive = 'Y'", myConnection)
                adapter.SelectCommand.CommandType = CommandType.Text
                ' The timeout is 600 seconds, which allows a slow settings query to finish rather
                ' than fail.
                adapter.SelectCommand.CommandTimeout = 600
                adapter.Fill(dtAcALROVIKStore)
            End Using
            ' Each row overwrites the same properties, so with several active stores only the last
            ' row's values are used. With no active rows, the properties keep whatever they held
            ' before and posting still runs.
            For Each RowAcALROVIKStore As DataRow In dtAcALROVIKStore.Rows
                Me.BaseURL = RowAcALROVIKStore.Item("BaseUrl").ToString
                Me.ClientID = RowAcALROVIKStore.Item("ClientID").ToString
                Me.ClientPassword = RowAcALROVIKStore.Item("ClientPassword").ToString
                Me.GetAccessTokenEndPoint = RowAcALROVIKStore.Item("GetAccessTokenEndPoint").ToString
                Me.CreateDirectSalesEndPoint = RowAcALROVIKStore.Item("CreateDirectSalesEndPoint").ToString
            Next
        Catch ex As Exception
            SyncErrorLog.AppendLine("Unable to retrieve store settings.")
            SyncErrorLog.AppendLine(ex.Message)
            ' Leaves before posting; the Finally still closes the connection first.
            Return
        Finally
            ' The connection is closed even when the settings query fails, and posting below is
            ' then skipped.
            myConnection.Close()
        End Try

        DoCreateMemberPointRedemptionPosting()
    End Sub

    ''' <summary>
    ''' Posts every ready C2 document in header order, one request per document. Any exception
    ''' raised while reading or converting a row ends the whole loop, so later documents wait for
    ''' the next run. The log then names the location of the last document that was started.
    ''' </summary>
    Private Sub DoCreateMemberPointRedemptionPosting()
        Dim lvSyncStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim lvTotalTransaction As Integer = 0
        Dim lvDocumentNo As String = String.Empty, lvLocationID As String = String.Empty
        Dim lvDocumentDate As Date = New Date(1899, 1, 1)
        Dim lvDocStatus As String = String.Empty

        Try
            ' The same manager reads headers and details, calls the API and saves each document's
            ' status.
            Dim dbManager As New ALROVIKManager(Me.myDBConnection.DBConnectionString)

            Dim dt As DataTable = Nothing
            Dim lvErrMsg As String = String.Empty
            Dim lvRecordCount As Integer = 0
            Dim lvCnt As Integer = 0
            With dbManager
                ' Returns False with a message in lvErrMsg when the header query fails, and dt is
                ' filled ByRef on success.
                If .DoGetPointRedemptionReadyUploadHeader(dt, lvErrMsg) Then
                    dt.TableName = "AcALROVIKPointRedemptionM"
                    lvRecordCount = dt.Rows.Count
                    ' The bar's maximum counts every header row, but only C2 rows advance it. With
                    ' 5 rows of which 3 are C2, the bar stops at 3 and the label reads 3/5.
                    pbarMaster.Properties.Maximum = lvRecordCount : pbarMaster.Position = 0
                    For Each dr As DataRow In dt.Rows
                        With dr
                            ' Rows of any other sales item type are skipped without a log entry.
                            If .Item("AcALROVIKSalesItemTypeID").ToString = "C2" Then
                                lvDocumentNo = .Item("DocumentNo").ToString
                                lvLocationID = .Item("AcLocationID").ToString
                                ' Convert.ToDateTime throws on a null DocumentDate, and that
                                ' exception is handled by the outer Catch, which stops the loop.
                                lvDocumentDate = Convert.ToDateTime(.Item("DocumentDate"))
                                lvDocStatus = .Item("AcALROVIKSalesItemTypeID").ToString
                                Dim lvTransStartTime As Date = Convert.ToDateTime(.Item("TransStartTime"))
                                Dim lvTransEndTime As Date = Convert.ToDateTime(.Item("TransEndTime"))

                                lvTotalTransaction += 1
                                lvCnt += 1
                                pbarMaster.Position += 1
                                ' The "n0" format adds digit grouping for the current culture, so
                                ' a count of 1234 shows as "1,234" where the comma is the group
                                ' separator.
                                lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]", lvDocumentNo, lvDocumentDate.ToString("yyyy-MM-dd"), lvLocationID, lvCnt.ToString("n0"), lvRecordCount.ToString("n0"))
                                Me.DoAddLog(lblProgress.Text)
                                ' Lets the window repaint the bar and label, since this loop runs
                                ' on the calling thread.
                                Application.DoEvents()

                                Dim ds As DataSet = Nothing
                                ' When the detail query returns False, this document is skipped
                                ' with no status saved and no log entry.
                                If dbManager.DoGetPointRedemptionReadyUploadDetails(lvDocumentNo, ds) Then
                                    With ds
                                        ' The manager returns the detail rows first and the
                                        ' discount rows second, and both are named here.
                                        .Tables(0).TableName = "AcALROVIKPointRedemptionD"
                                        .Tables(1).TableName = "AcALROVIKPointRedemptionDDiscount"

                                        ' The copies are what the Select calls below run against.
                                        Dim dtSalesDet As DataTable = ds.Tables(0).Copy
                                        Dim dtSalesDiscount As DataTable = ds.Tables(1).Copy

                                        Dim lvALROVIK_POSDirectSales_DetailList As New List(Of ALROVIK_POSDirectSales_Detail)

                                        ' An empty filter returns all detail rows, ordered by
                                        ' ItemNo.
                                        For Each drSalesDet As DataRow In dtSalesDet.Select("", "ItemNo")
                                            Dim newSalesDet As New ALROVIK_POSDirectSales_Detail
                                            With newSalesDet
                                                .salesDetType = drSalesDet.Item("SalesDetType").ToString
                                                .itemCode = drSalesDet.Item("ItemCode").ToString
                                                .barcode = drSalesDet.Item("Barcode").ToString
                                                .qtySold = drSalesDet.Item("QtySold").ToString
                                                ' "F2" always gives two decimals, so 12.5 is sent as
                                                ' "12.50", using the current culture's decimal
                                                ' separator. A null price makes Convert.ToDecimal
                                                ' throw.
                                                .unitSellBefDisc = Convert.ToDecimal(drSalesDet.Item("UnitSellBefDiscount")).ToString("F2")
                                                .unitSellAfterDisc = Convert.ToDecimal(drSalesDet.Item("UnitSellAfterDisc")).ToString("F2")
                                                .extSalesAmt = Convert.ToDecimal(drSalesDet.Item("ExtSalesAmt")).ToString("F2")
                                                .extNetSalesAmt = Convert.ToDecimal(drSalesDet.Item("ExtNetSalesAmt")).ToString("F2")
                                                .vatAmt = drSalesDet.Item("VatAmt").ToString
                                                .vatCode = drSalesDet.Item("VatCode").ToString
                                                .vatRate = drSalesDet.Item("VatRate").ToString
                                                .privilegeMember = drSalesDet.Item("PrivilegeMember").ToString
                                                .priceOverwrite = drSalesDet.Item("PriceOverwrite").ToString

                                                .batchNo = drSalesDet.Item("BatchNo").ToString
                                                ' With no batch number, the expiry date is sent
                                                ' empty even if the row holds one.
                                                If .batchNo.ToString = String.Empty Then
                                                    .expiryDate = String.Empty
                                                Else
                                                    .expiryDate = drSalesDet.Item("ExpiryDate").ToString
                                                End If

                                                Dim ALROVIK_POSDirectSales_DetailDiscountList As New List(Of ALROVIK_POSDirectSales_Detail_Discount)

                                                ' Selects this item's C2 discounts in the same
                                                ' document. The three values are bound below, and
                                                ' GenerateScript turns the filter into the
                                                ' expression given to DataTable.Select.
                                                Dim filters As New SymeTra("AcALROVIKSalesDiscountTypeID=@AcALROVIKSalesDiscountTypeID#s " _
                                                                                & "AND DocumentNo=@DocumentNo#s " _
                                                                                & "AND ItemNo=@ItemNo#s")

                                                filters.SetParameter("AcALROVIKSalesDiscountTypeID", "C2", True)
                                                filters.SetParameter("DocumentNo", lvDocumentNo, True)
                                                filters.SetParameter("ItemNo", drSalesDet.Item("ItemNo").ToString, True)
                                                ' Discounts are added in ItemNoDiscount order.
                                                For Each drSalesDiscount As DataRow In dtSalesDiscount.Select(filters.GenerateScript(False), "ItemNoDiscount")
                                                    With drSalesDiscount
                                                        Dim newSalesDiscount As New ALROVIK_POSDirectSales_Detail_Discount
                                                        With newSalesDiscount
                                                            .discType = drSalesDiscount.Item("DiscountType").ToString
                                                            ' CDec parses the text form of the amount, so an
                                                            ' empty or non-numeric value throws and ends the
                                                            ' loop.
                                                            .discAmt = CDec(drSalesDiscount.Item("DiscountAmount").ToString)
                                                            .discTransNo = drSalesDiscount.Item("DiscountTransNo").ToString
                                                            .discCouponNo = drSalesDiscount.Item("DiscountCouponNo").ToString
                                                            .discVoucherNo = drSalesDiscount.Item("DiscountVoucherNo").ToString
                                                            .promoDesc = drSalesDiscount.Item("PromoDesc").ToString
                                                            .promoRule = drSalesDiscount.Item("PromoRule").ToString
                                                        End With
                                                        ALROVIK_POSDirectSales_DetailDiscountList.Add(newSalesDiscount)
                                                    End With
                                                Next

                                                ' With no matching discounts, the discounts property
                                                ' is left unset rather than given an empty list.
                                                If ALROVIK_POSDirectSales_DetailDiscountList.Count > 0 Then
                                                    .discounts = ALROVIK_POSDirectSales_DetailDiscountList
                                                End If
                                            End With

                                            lvALROVIK_POSDirectSales_DetailList.Add(newSalesDet)
                                        Next

                                        Dim lvALROVIK_POSDirectSales_TenderList As New List(Of ALROVIK_POSDirectSales_Tender)
                                        Dim lvALROVIK_POSDirectSales_MasterList As New List(Of ALROVIK_POSDirectSales_Master)

                                        ' Header fields come from the outer header row dr, not
                                        ' from the detail tables.
                                        Dim newSalesHeader As New ALROVIK_POSDirectSales_Master
                                        With newSalesHeader
                                            .store = dr.Item("Store").ToString
                                            .salesCapture = dr.Item("SalesCapture").ToString
                                            .salesType = dr.Item("SalesType").ToString
                                            .deliveryType = dr.Item("DeliveryType").ToString
                                            .stockLocation = dr.Item("StockLocation").ToString
                                            .deliveryMemo = dr.Item("DeliveryMemo").ToString
                                            .custName = dr.Item("CustName").ToString
                                            .cusContact = dr.Item("CustContact").ToString
                                            .cusAddress = dr.Item("CustAddress").ToString
                                            ' Dates are sent as "yyyy-MM-dd" and the start and end
                                            ' times as 24-hour "HH:mm:ss", each taken from its own
                                            ' column.
                                            .salesTransDate = Convert.ToDateTime(dr.Item("SalesTransDate")).ToString("yyyy-MM-dd")
                                            .storePosNum = dr.Item("StorePosNum").ToString
                                            .storePosTrans = dr.Item("StorePosTrans").ToString
                                            .transDate = Convert.ToDateTime(dr.Item("TransDate")).ToString("yyyy-MM-dd")
                                            .transStartTime = Convert.ToDateTime(dr.Item("TransStartTime")).ToString("HH:mm:ss")
                                            .transEndTime = Convert.ToDateTime(dr.Item("TransEndTime")).ToString("HH:mm:ss")
                                            .cashierId = dr.Item("CashierID").ToString
                                            .totalTender = dr.Item("TotalTender").ToString
                                            .roundingAmt = dr.Item("RoundingAmt").ToString
                                            .changeAmt = dr.Item("ChangeAmt").ToString
                                            .staffId = dr.Item("StaffID").ToString
                                            .memberNo = dr.Item("MemberNo").ToString
                                            .earnPoints = dr.Item("EarnPoints").ToString
                                            .bonusPoints = dr.Item("BonusPoints").ToString
                                            .posSalesType = dr.Item("PosSalesType").ToString
                                            .salesPerson = dr.Item("Salesperson").ToString

                                            ' Tenders are sent as the list created above, which
                                            ' this method adds no entries to.
                                            .tenderDet = lvALROVIK_POSDirectSales_TenderList
                                            ' Like discounts, salesDet stays unset when the
                                            ' document has no detail rows.
                                            If lvALROVIK_POSDirectSales_DetailList.Count > 0 Then .salesDet = lvALROVIK_POSDirectSales_DetailList

                                        End With

                                        ' Each request carries a list holding exactly this one
                                        ' header.
                                        lvALROVIK_POSDirectSales_MasterList.Add(newSalesHeader)

                                        ' DoC2CreateDirectSales waits for the post to finish, so
                                        ' the loop moves on to the next document only after this
                                        ' one is done.
                                        DoC2CreateDirectSales(lvDocumentNo, dbManager, lvALROVIK_POSDirectSales_MasterList)
                                    End With
                                End If
                            End If
                        End With
                    Next
                    lblProgress.Text = "Process completed."
                Else
                    lblProgress.Text = "Process completed with errors."
                    SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
                    SyncErrorLog.AppendLine(lvErrMsg)
                    Application.DoEvents()
                End If
            End With

            Application.DoEvents()
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."

            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", lvLocationID))

            Application.DoEvents()
        End Try
    End Sub
    ''' <summary>
    ''' Joins BaseURL and the endpoint with a single slash, so "base" and "token" give "base/token",
    ''' and a base ending in a slash gives "base//token". On any failure this returns an empty
    ''' string, and the failure details are added to the sync error log.
    ''' </summary>
    Private Async Function DoGetALROVIKAccessToken(paramManager As ALROVIKManager) As Task(Of String)
        Dim lvURL As String = String.Format("{0}/{1}", Me.BaseURL, Me.GetAccessTokenEndPoint)
        Dim lvALROVIKAccessToken As String = String.Empty
        ' The client ID and password go in the body, and the result is a pair of a success flag
        ' and an object whose type depends on the outcome.
        Dim lvApiResult = Await paramManager.CallApiGetAccessTokenAsync(New ALROVIK_GetAccessToken With {.username = Me.ClientID, .password = Me.ClientPassword}, lvURL)
        If lvApiResult.Item1 Then
            Dim result As ALROVIK_API_Response = DirectCast(lvApiResult.Item2, ALROVIK_API_Response)
            ' On success, the token is taken from the response's entity field.
            lvALROVIKAccessToken = result.entity
        Else
            If TypeOf lvApiResult.Item2 Is ALROVIK_API_Response Then
                Dim result As ALROVIK_API_Response = DirectCast(lvApiResult.Item2, ALROVIK_API_Response)
                If result.messages.fields.Count > 0 Then
                End If
                SyncErrorLog.AppendLine("Unable to get access token.")
                ' The whole structured response is serialized into the log so its messages stay
                ' readable.
                SyncErrorLog.AppendLine(JsonConvert.SerializeObject(result))
            ElseIf TypeOf lvApiResult.Item2 Is String Then
                Dim result As String = DirectCast(lvApiResult.Item2, String)
                SyncErrorLog.AppendLine("Unable to get access token.")
                SyncErrorLog.AppendLine(result)
            End If
        End If
        ' Stays empty unless the call succeeded, and the caller relies on that to skip the post.
        Return lvALROVIKAccessToken
    End Function
    ''' <summary>
    ''' Sends one document's request and saves its outcome through the manager. A token is fetched
    ''' again for every document.
    ''' </summary>
    Private Sub DoC2CreateDirectSales(paramDocumentNo As String, paramManager As ALROVIKManager, paramTranHeaderList As List(Of ALROVIK_POSDirectSales_Master))
        With paramManager
            ' The header list is wrapped in the request object, and the same object is serialized
            ' below as the saved post data.
            Dim lvSendRequest As New ALROVIK_POS_C2_CreateDirectSales With {.POSDirectSales = paramTranHeaderList}
            Dim lvURL As String = String.Format("{0}/{1}", Me.BaseURL, Me.CreateDirectSalesEndPoint)

            ' Task.Run puts the async call on a pool thread, so blocking on GetResult does not
            ' depend on the calling thread's context to finish. GetResult also rethrows the call's
            ' exception, which ends the caller's loop.
            Dim lvALROVIKAccessToken As String = Task.Run(Function() Me.DoGetALROVIKAccessToken(paramManager)).GetAwaiter().GetResult()

            ' The request is not sent when no token was obtained.
            If String.IsNullOrEmpty(lvALROVIKAccessToken) Then Exit Sub
            Dim lvApiResult = Task.Run(Function() paramManager.CallApiCreateDirectSalesAsync(lvSendRequest, lvURL, lvALROVIKAccessToken)).GetAwaiter().GetResult()
            ' Item1 is the success flag. Item2 holds either a ALROVIK_API_Response or, for other
            ' failures, a plain string.
            If lvApiResult.Item1 Then
                Dim result As ALROVIK_API_Response = DirectCast(lvApiResult.Item2, ALROVIK_API_Response)
                Dim lvPostData As String = JsonConvert.SerializeObject(lvSendRequest)
                Dim lvPostResult As String = JsonConvert.SerializeObject(result)
                ' The current time is passed for both time arguments, beside the sync start date,
                ' trigger method and user. The response JSON and request JSON are saved with the
                ' status.
                paramManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, Me.SyncStartDate, Now, "SUCCESS", lvPostResult, Me.SyncTriggerMethod.ToString, Me.SyncBy, String.Empty, String.Empty, lvPostData, "")
            Else
                ' A failed structured response saves a FAILED status for the document, with or
                ' without field messages.
                If TypeOf lvApiResult.Item2 Is ALROVIK_API_Response Then
                    Dim result As ALROVIK_API_Response = DirectCast(lvApiResult.Item2, ALROVIK_API_Response)
                    Dim lvPostData As String = JsonConvert.SerializeObject(lvSendRequest)
                    Dim lvPostResult As String = JsonConvert.SerializeObject(result)
                    paramManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, Me.SyncStartDate, Now, "FAILED", lvPostResult, Me.SyncTriggerMethod.ToString, Me.SyncBy, String.Empty, String.Empty, lvPostData, "")
                ElseIf TypeOf lvApiResult.Item2 Is String Then
                    Dim result As String = DirectCast(lvApiResult.Item2, String)
                    Dim lvPostData As String = JsonConvert.SerializeObject(lvSendRequest)
                    Dim lvPostResult As String = result
                    paramManager.DoSaveToDatabase_Update_Point_Redemption_Sync_Status(paramDocumentNo, Now, Me.SyncStartDate, Now, "FAILED", lvPostResult, Me.SyncTriggerMethod.ToString, Me.SyncBy, String.Empty, String.Empty, lvPostData, result)
                End If
            End If
        End With
    End Sub

End Class
