' Downloads the full customer list from a remote clients API page by page and upserts each
' customer into the local database through stored procedures. It tracks the download plan in one
' master row and one detail row per page, so a later run can continue an unfinished master.
' DoSyncData first refreshes master statuses, then either reuses the one unfinished master or
' probes the API for the record count and writes a new master with its page rows. Each pending
' page is then fetched in page order, and its clients' text, dates and flags are turned into
' parameter values. The page's upserts run as one BEGIN TRAN … COMMIT batch, after which the page
' is marked complete with the raw JSON. A failed download leaves its page marked incomplete, and
' any thrown error ends the run in the Catch block, which logs it instead of rethrowing.
Imports System.Data.SqlClient
Imports SmartAccLibrary

Public Class SmartXilnexTaskRun_Import_Customer_Full
    Inherits SmartXilnexTaskBase

    Private myConnection As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Adds nothing of its own: the trigger method is passed straight to the base implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets the inherited AcXilnexTaskMID to the customer full-import enum value when the instance
    ''' is created, before any run.
    ''' </summary>
    Public Sub New()
        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_CUSTOMER_FULL
    End Sub

    ''' <summary>
    ''' Runs the whole import in order: refresh master statuses, pick or create a master, plan the
    ''' pages, download and store each pending page, then refresh statuses again. Each database
    ''' helper call returns False and fills myErrorMsg on failure, and the code turns that into an
    ''' exception. The shared Catch then ends the run, so later pages are not attempted after the
    ''' first database error.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        Dim SyncStartTime As String

        ' The base class's sync work runs before any of this task's steps.
        MyBase.DoSyncData()

        ' The same millisecond-precision start string goes to every AddToTaskLog call in this run,
        ' for successful pages and for the error entry alike.
        SyncStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim countProcStep As Integer = 0

        Dim mySmartXilnexStore As SmartXilnexStore = MySmartXilnexStore
        Dim mySmartXilnexManager As New SmartXilnexManager(mySmartXilnexStore)

        ' Page size for planning. Page offsets advance by this amount, and the page count is the
        ' total divided by it, rounded up.
        Dim myLimit As Integer = 1000
        ' This one request object is reused throughout. During planning its Offset is advanced
        ' page by page. During downloading its Limit and Offset are overwritten from each detail
        ' row before the API call.
        Dim myXilnexRequestGetClient As New SmartXilnexStore_ClientsAPI_GetAllClients_Params
        myXilnexRequestGetClient.Limit = myLimit
        myXilnexRequestGetClient.Offset = 0

        Dim myXilnexResponseGetClientList As SmartXilnexStore_ClientsAPI_GetAllClients_Response = Nothing
        Dim myXilnexResponseGetClientListWholeJSON As String = String.Empty

        Dim mySyncID As String = String.Empty
        Dim myAcCompanyID As String = AcCompanyID
        Dim myAcUserID As String = "PROCESS MANAGER"

        Dim CountClients As Integer = 0

        ' Every SQL step below goes through this manager, built from the connection string.
        ' DoExecuteNonQuery runs commands, and DoDatatable fills a table.
        Dim myDataManager As New SmartXilnexDataManager(myDBConnection.DBConnectionString)
        Dim myErrorMsg As String = String.Empty


        Try
            lblProgress.Text = "Update Master Task Status in case all detail tasks been completed previously..."
            DoAddLog(lblProgress.Text)
            ' Placeholders are written as @Name#x. The suffix follows the kind of value bound: #s
            ' for strings, #n for numbers, #t for timestamps and #d for dates. String values are
            ' passed with a third argument of True. GenerateScript(False) produces the text that
            ' is actually executed.
            Dim myCommand1 As New SymeTra("EXEC pfAcXilnexSyncCustomerM_UpdateStatus @AcUserID#s")
            myCommand1.SetParameter("AcUserID", myAcUserID, True)

            ' The status refresh runs before the check for an unfinished master. If it didn't, a
            ' master whose pages were all done earlier could still read as 'N' and be picked up
            ' again instead of starting a new download.
            If Not myDataManager.DoExecuteNonQuery(myCommand1.GenerateScript(False), myErrorMsg) Then
                Throw New Exception(myErrorMsg)
            End If

            '======================================================
            'Initiate sync from Xilnex
            '======================================================
            Dim isMasterTaskIncomplete As Boolean

            ' Only one unfinished master is taken per run. Its ID is reused as mySyncID, so its
            ' leftover pages are what the pending-page query returns later.
            Dim myCommand2 As New SymeTra("SELECT TOP 1 AcXilnexSyncCustomerMID FROM AcXilnexSyncCustomerM WHERE IsSyncComplete = 'N'")
            Dim myDatatable2 As DataTable = Nothing

            If Not myDataManager.DoDatatable(myCommand2.GenerateScript(False), myDatatable2, myErrorMsg) Then
                Throw New Exception(myErrorMsg)
            End If

            isMasterTaskIncomplete = False

            ' An existing unfinished master means resume mode and skips planning. No such row
            ' means a fresh ID is built for a new master.
            If myDatatable2.Rows.Count > 0 Then
                isMasterTaskIncomplete = True
                mySyncID = myDatatable2.Rows(0)("AcXilnexSyncCustomerMID").ToString
            Else
                isMasterTaskIncomplete = False
                ' The new ID is the current time to the second, a space, and the first 8
                ' characters of a new GUID, for 28 characters in all. The GUID part keeps two runs
                ' in the same second from sharing an ID.
                mySyncID = String.Format("{0} {1}", Now.ToString("yyyy-MM-dd HH:mm:ss"), Guid.NewGuid.ToString.Substring(0, 8))
            End If

            ' Planning happens only for a fresh master. Resumed masters already have their page
            ' rows.
            If Not isMasterTaskIncomplete Then
                lblProgress.Text = "Identifying number of pages to be downloaded..."
                DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                ' The probe asks for a single record, so the response mainly supplies totalSize
                ' and nextRecordsUrl without downloading a full page.
                Dim myXilnexCheckDownloadPageRequest As New SmartXilnexStore_ClientsAPI_GetAllClients_Params
                myXilnexCheckDownloadPageRequest.Limit = 1
                myXilnexCheckDownloadPageRequest.Offset = 0

                If mySmartXilnexManager.DoClientsAPI_GetAllClients_ByOffsetAndLimit(myXilnexCheckDownloadPageRequest, myXilnexResponseGetClientList, myXilnexResponseGetClientListWholeJSON) Then
                    ' The response's data object and nextRecordsUrl are used without null checks.
                    ' If either is missing, the exception goes to the Catch block before any
                    ' master row is written.
                    Dim myTotalRecords As Integer = myXilnexResponseGetClientList.data.totalSize
                    ' The probe's next-page URL is rewritten to the planning page size. With
                    ' myLimit 1000, "limit=1&offset=1" becomes "limit=1000&offset=1000". If the
                    ' URL lacks that exact text, it is stored unchanged.
                    Dim myNextRecordsUrl As String = myXilnexResponseGetClientList.data.nextRecordsUrl.Replace("limit=1&offset=1", $"limit={myLimit}&offset={myLimit}")
                    ' Pages are rounded up. For example, 2,500 records with a limit of 1000 gives
                    ' 2.5, which becomes 3 pages. Zero records gives 0 pages, so the master is
                    ' still written but no page rows follow.
                    Dim myTotalPages As Integer = Math.Ceiling(myTotalRecords / myLimit)

                    ' During planning the bar counts generated page rows. It is reset to the
                    ' stored page total again in the download loop.
                    pbarMaster.Properties.Maximum = myTotalPages
                    pbarMaster.Position = 0

                    lblProgress.Text = $"Total records to be downloaded: {myTotalRecords.ToString("n0")}; Records per page: {myLimit.ToString("n0")}; Total pages: {myTotalPages.ToString("n0")}"
                    DoAddLog(lblProgress.Text)
                    System.Windows.Forms.Application.DoEvents()

                    lblProgress.Text = $"Generating download process header: {mySyncID}..."
                    DoAddLog(lblProgress.Text)
                    System.Windows.Forms.Application.DoEvents()

                    Dim mySyncStartDate As Date = Now
                    ' The master is created with an end date in the year 3000. Nothing in this
                    ' method changes it afterwards.
                    Dim mySyncEndDate As Date = New Date(3000, 1, 1)

                    ' Creates or updates the master with IsSyncComplete and IsPosted both 'N'.
                    ' SyncLimit and SyncOffset come from the request object, still 1000 and 0 at
                    ' this point.
                    Dim myCommand3 As New SymeTra("EXEC pfAcXilnexSyncCustomerMAddNewUpdateExists @AcXilnexSyncCustomerMID#s, @AcXilnexStoreID#s, @SyncStartDate#t, @SyncEndDate#t, @SyncLimit#n, @SyncOffset#n, @SyncTotalSize#n, @SyncNextRecordsUrl#s, @SyncTotalPage#n, @IsSyncComplete#s, @IsPosted#s, @AcUserID#s")
                    myCommand3.SetParameter("AcXilnexSyncCustomerMID", mySyncID, True)
                    myCommand3.SetParameter("AcXilnexStoreID", mySmartXilnexStore.AcXilnexStoreID, True)
                    myCommand3.SetParameter("SyncStartDate", mySyncStartDate)
                    myCommand3.SetParameter("SyncEndDate", mySyncEndDate)
                    myCommand3.SetParameter("SyncLimit", myXilnexRequestGetClient.Limit)
                    myCommand3.SetParameter("SyncOffset", myXilnexRequestGetClient.Offset)
                    myCommand3.SetParameter("SyncTotalSize", myTotalRecords)
                    myCommand3.SetParameter("SyncNextRecordsUrl", myNextRecordsUrl, True)
                    myCommand3.SetParameter("SyncTotalPage", myTotalPages)
                    myCommand3.SetParameter("IsSyncComplete", "N", True)
                    myCommand3.SetParameter("IsPosted", "N", True)
                    myCommand3.SetParameter("AcUserID", myAcUserID, True)

                    ' The master is written before its page rows, so a failure here aborts the run
                    ' before any detail row exists.
                    If Not myDataManager.DoExecuteNonQuery(myCommand3.GenerateScript(False), myErrorMsg) Then
                        Throw New Exception(myErrorMsg)
                    End If

                    ' Each page gets its own detail row with a 1-based page number and its own
                    ' offset. With 3 pages the rows hold offsets 0, 1000 and 2000, all with limit
                    ' 1000.
                    For myLoop As Integer = 1 To myTotalPages
                        pbarMaster.Position += 1
                        lblProgress.Text = $"Generating download process pagination: {myLoop.ToString}/{myTotalPages.ToString}..."
                        DoAddLog(lblProgress.Text)
                        System.Windows.Forms.Application.DoEvents()

                        ' Each detail row gets a fresh GUID key. The download phase reads these
                        ' keys back and uses them to mark pages done or still pending.
                        Dim mySyncDetailID As String = Guid.NewGuid.ToString

                        Dim myCommand4 As New SymeTra("EXEC pfAcXilnexSyncCustomerDAddNewUpdateExists @AcXilnexSyncCustomerDID#s, @AcXilnexSyncCustomerMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                        myCommand4.SetParameter("AcXilnexSyncCustomerDID", mySyncDetailID, True)
                        myCommand4.SetParameter("AcXilnexSyncCustomerMID", mySyncID, True)
                        myCommand4.SetParameter("AcXilnexStoreID", mySmartXilnexStore.AcXilnexStoreID, True)
                        myCommand4.SetParameter("PageNumber", myLoop)
                        myCommand4.SetParameter("SyncLimit", myXilnexRequestGetClient.Limit)
                        myCommand4.SetParameter("SyncOffset", myXilnexRequestGetClient.Offset)
                        myCommand4.SetParameter("IsSyncComplete", "N", True)
                        ' The response JSON is empty at planning time. It is filled only once the
                        ' page has been downloaded.
                        myCommand4.SetParameter("ResponseMessageJson", String.Empty, True)
                        myCommand4.SetParameter("AcUserID", myAcUserID, True)

                        If Not myDataManager.DoExecuteNonQuery(myCommand4.GenerateScript(False), myErrorMsg) Then
                            Throw New Exception(myErrorMsg)
                        End If

                        ' Moves the request to the next page's offset, so the next detail row
                        ' records the right starting record.
                        myXilnexRequestGetClient.Offset += myXilnexRequestGetClient.Limit
                    Next
                Else
                    ' Without a page count nothing is planned, and the run ends in the Catch block
                    ' with no master created.
                    Throw New Exception("Failed to identify number of pages to be downloaded from Xilnex.")
                End If
            End If

            lblProgress.Text = $"Getting download task to run..."
            DoAddLog(lblProgress.Text)
            System.Windows.Forms.Application.DoEvents()

            ' Gets the pages still to download for this master and store. In resume mode these are
            ' the earlier run's leftovers. For a fresh master they are the rows just written.
            Dim myCommand5 As New SymeTra("EXEC pfAcXilnexSyncCustomerDGetPendingSyncPage @AcXilnexSyncCustomerMID#s, @AcXilnexStoreID#s")
            myCommand5.SetParameter("AcXilnexSyncCustomerMID", mySyncID, True)
            myCommand5.SetParameter("AcXilnexStoreID", mySmartXilnexStore.AcXilnexStoreID, True)

            Dim myDatatable5 As DataTable = Nothing

            If Not myDataManager.DoDatatable(myCommand5.GenerateScript(False), myDatatable5, myErrorMsg) Then
                Throw New Exception(myErrorMsg)
            End If

            ' An empty filter selects all rows, and the sort string orders them by PageNumber
            ' ascending, so pages run in page order whatever order the procedure returns.
            For Each rowDetailTasks As DataRow In myDatatable5.Select("", "PageNumber")
                Dim myDetailPageNumber As Integer = Convert.ToInt32(rowDetailTasks("PageNumber"))
                ' The bar's maximum comes from the stored SyncTotalPage column on each row, so a
                ' resumed run shows the original plan's total.
                Dim myDetailSyncTotalPage As Integer = Convert.ToInt32(rowDetailTasks("SyncTotalPage"))

                pbarMaster.Properties.Maximum = myDetailSyncTotalPage
                pbarMaster.Position = myDetailPageNumber


                lblProgress.Text = $"Downloading clients from Xilnex...[Page {myDetailPageNumber}/{myDetailSyncTotalPage}]"
                DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                ' Paging values come from the stored row, not from myLimit. A resumed page is
                ' therefore fetched with exactly the limit and offset that were planned for it.
                myXilnexRequestGetClient.Limit = Convert.ToInt32(rowDetailTasks("SyncLimit"))
                myXilnexRequestGetClient.Offset = Convert.ToInt32(rowDetailTasks("SyncOffset"))
                ' The response and JSON are cleared before each call, so a failed call cannot
                ' leave the previous page's data to be logged or saved with this page.
                myXilnexResponseGetClientList = Nothing
                myXilnexResponseGetClientListWholeJSON = String.Empty

                If mySmartXilnexManager.DoClientsAPI_GetAllClients_ByOffsetAndLimit(myXilnexRequestGetClient, myXilnexResponseGetClientList, myXilnexResponseGetClientListWholeJSON) Then
                    ' Logs the page with its client count passed twice, a 0, and the raw response
                    ' JSON, all under this run's start time.
                    AddToTaskLog(SyncStartTime, myDetailPageNumber, myXilnexResponseGetClientList.data.clients.Count, myXilnexResponseGetClientList.data.clients.Count, 0, myXilnexResponseGetClientListWholeJSON)

                    lblProgress.Text = $"Total records to be saved to database (AcXilnexClient): {myXilnexResponseGetClientList.data.clients.Count.ToString("n0")}"
                    DoAddLog(lblProgress.Text)
                    System.Windows.Forms.Application.DoEvents()

                    ' Collects every client's upsert for this page into one script wrapped in
                    ' BEGIN TRAN and COMMIT, so the page is written in a single database call.
                    Dim myAllCommands As New System.Text.StringBuilder

                    myAllCommands.AppendLine("BEGIN TRAN")
                    For Each dataClient As SmartXilnexStore_ClientsAPI_GetAllClients_Data_Clients In myXilnexResponseGetClientList.data.clients
                        ' One upsert command per client, holding every client field plus the
                        ' acting user ID.
                        Dim myCommand101 As New SymeTra("EXEC pfAcXilnexClientAddNewUpdateExists @AcXilnexClientID#s, @XilnexCurrency#s, @XilnexBuddyReferenceID#s, @XilnexBuddyPoints#n, @AcXilnexClientName#s, @XilnexAlternateLookup#s, @XilnexPriceScheme#s, @XilnexCreditLimit#n, @XilnexBillingAddress#s, @XilnexShippingAddress#s, @XilnexShippingStreet#s, @XilnexShippingCity#s, @XilnexShippingState#s, @XilnexShippingZipCode#s, @XilnexShippingCountry#s, @XilnexBillingStreet#s, @XilnexBillingCity#s, @XilnexBillingState#s, @XilnexBillingZipCode#s, @XilnexBillingCountry#s, @AcXilnexClientCode#s, @XilnexTitle#s, @XilnexEmail#s, @XilnexType#s, @XilnexGroup#s, @XilnexRegistrationCode#s, @XilnexGender#s, @XilnexDOB#d, @XilnexIC#s, @XilnexNationality#s, @XilnexCreateBy#s, @XilnexFirstName#s, @XilnexLastName#s, @XilnexPhone#s, @XilnexOffice#s, @XilnexMobile#s, @XilnexAccountNumber#s, @XilnexAlternateName#s, @XilnexAlternateContact#s, @XilnexAlternatePhone#s, @XilnexAdditionalInfo#s, @XilnexFax#s, @XilnexRemarks#s, @XilnexBillingRemarks#s, @XilnexShippingRemarks#s, @XilnexRace#s, @XilnexCategory#s, @XilnexActive#s, @XilnexAllowAllOutlets#s, @XilnexGSTInclusive#s, @XilnexPointValue#n, @XilnexLifetimePointValue#n, @XilnexLastLifetimePointValue#n, @XilnexLifetimePointRenewDate#d, @XilnexLastLifetimePointRenewDate#d, @XilnexAccumulateValueRenewDate#d, @XilnexDefaultSalesType#s, @XilnexExpiryDate#d, @XilnexCreatedOutlet#s, @XilnexPointFactor#n, @XilnexDedicatedSalesPerson#s, @XilnexImage#s, @XilnexConnectOutletId#s, @XilnexConnectOutlet#s, @XilnexPaymentTerms#s, @XilnexPaymentTermsRemark#s, @XilnexCurrencyCode#s, @XilnexGSTNumber#s, @XilnexTaxCode#s, @XilnexCreateDate#t, @XilnexEnableDOB#s, @XilnexAllowToReceiveMarketing#s, @XilnexUpdateTimeStamp#t, @XilnexIndividualDiscount#s, @XilnexCustomFieldValue1#s, @XilnexCustomFieldValue2#s, @XilnexCustomFieldValue3#s, @XilnexCustomFieldValue4#s, @XilnexCustomFieldValue5#s, @XilnexCustomFieldValue6#s, @XilnexCustomFieldValue7#s, @XilnexCustomFieldValue8#s, @XilnexCustomFieldValue9#s, @XilnexCustomFieldValue10#s, @XilnexCustomFieldValue11#s, @XilnexCustomFieldValue12#s, @XilnexCustomFieldValue13#s, @XilnexCustomFieldValue14#s, @XilnexCustomFieldValue15#s, @XilnexVerified#s, @XilnexXCardCompanyName#s, @XilnexXCardCompanyCode#s, @XilnexXCardClientCategory#s, @XilnexPurchaseLimit#n, @XilnexPurchaseRenewalFrequency#s, @XilnexIsActivatedBuddyReward#s, @XilnexIsActivatedBuddyReferenceReward#s, @XilnexFloatingPointValue#n, @XilnexIsAutoEmailReceipt#s, @AcUserID#s")

                        ' Missing string fields are replaced with empty strings first. The flag
                        ' checks further down call ToLower on several of these fields and would
                        ' throw on Nothing, and the date fields need a string to normalize.
                        With dataClient
                            If .currency Is Nothing Then .currency = String.Empty
                            If .name Is Nothing Then .name = String.Empty
                            If .alternateLookup Is Nothing Then .alternateLookup = String.Empty
                            If .priceScheme Is Nothing Then .priceScheme = String.Empty
                            If .billingAddress Is Nothing Then .billingAddress = String.Empty
                            If .shippingAddress Is Nothing Then .shippingAddress = String.Empty
                            ' The shipping and billing fields are reached through their parent
                            ' objects without checking those parents. If a client has no shipping
                            ' or billing object, the access throws and the run drops to the Catch
                            ' block.
                            If .shipping.street Is Nothing Then .shipping.street = String.Empty
                            If .shipping.city Is Nothing Then .shipping.city = String.Empty
                            If .shipping.state Is Nothing Then .shipping.state = String.Empty
                            If .shipping.zipcode Is Nothing Then .shipping.zipcode = String.Empty
                            If .shipping.country Is Nothing Then .shipping.country = String.Empty
                            If .billing.street Is Nothing Then .billing.street = String.Empty
                            If .billing.city Is Nothing Then .billing.city = String.Empty
                            If .billing.state Is Nothing Then .billing.state = String.Empty
                            If .billing.zipcode Is Nothing Then .billing.zipcode = String.Empty
                            If .billing.country Is Nothing Then .billing.country = String.Empty
                            If .code Is Nothing Then .code = String.Empty
                            If .title Is Nothing Then .title = String.Empty
                            If .email Is Nothing Then .email = String.Empty
                            If .type Is Nothing Then .type = String.Empty
                            If .group Is Nothing Then .group = String.Empty
                            If .registrationCode Is Nothing Then .registrationCode = String.Empty
                            If .gender Is Nothing Then .gender = String.Empty
                            ' Date strings are normalized before parsing. A value shaped like
                            ' yyyy-MM-ddTHH:mm:ss.000Z becomes yyyy-MM-dd HH:mm:ss. Every "T" and
                            ' "Z" is replaced, not only the separator and suffix. Only an exact
                            ' ".000" fraction is removed, and the year-one date "0001-01-01" is
                            ' mapped to "1899-01-01". The same steps are repeated for the other
                            ' date fields below.
                            If .dob Is Nothing Then
                                .dob = String.Empty
                            Else
                                .dob = .dob.Replace("T", " ").Replace("Z", "").Replace("0001-01-01", "1899-01-01").Replace(".000", "")
                            End If
                            If .ic Is Nothing Then .ic = String.Empty
                            If .nationality Is Nothing Then .nationality = String.Empty
                            If .createdBy Is Nothing Then .createdBy = String.Empty
                            If .firstName Is Nothing Then .firstName = String.Empty
                            If .lastName Is Nothing Then .lastName = String.Empty
                            If .phone Is Nothing Then .phone = String.Empty
                            If .office Is Nothing Then .office = String.Empty
                            If .mobile Is Nothing Then .mobile = String.Empty
                            If .accountNumber Is Nothing Then .accountNumber = String.Empty
                            If .alternateName Is Nothing Then .alternateName = String.Empty
                            If .alternateContact Is Nothing Then .alternateContact = String.Empty
                            If .alternatePhone Is Nothing Then .alternatePhone = String.Empty
                            If .additionalInfo Is Nothing Then .additionalInfo = String.Empty
                            If .fax Is Nothing Then .fax = String.Empty
                            If .remarks Is Nothing Then .remarks = String.Empty
                            If .billingRemarks Is Nothing Then .billingRemarks = String.Empty
                            If .shippingRemarks Is Nothing Then .shippingRemarks = String.Empty
                            If .race Is Nothing Then .race = String.Empty
                            If .category Is Nothing Then .category = String.Empty
                            If .active Is Nothing Then .active = String.Empty
                            If .allowAllOutlets Is Nothing Then .allowAllOutlets = String.Empty
                            If .gstInclusive Is Nothing Then .gstInclusive = String.Empty
                            If .lifetimePointRenewDate Is Nothing Then
                                .lifetimePointRenewDate = String.Empty
                            Else
                                .lifetimePointRenewDate = .lifetimePointRenewDate.Replace("T", " ").Replace("Z", "").Replace("0001-01-01", "1899-01-01").Replace(".000", "")
                            End If
                            If .lastLifetimePointRenewDate Is Nothing Then
                                .lastLifetimePointRenewDate = String.Empty
                            Else
                                .lastLifetimePointRenewDate = .lastLifetimePointRenewDate.Replace("T", " ").Replace("Z", "").Replace("0001-01-01", "1899-01-01").Replace(".000", "")
                            End If
                            If .accumulateValueRenewDate Is Nothing Then
                                .accumulateValueRenewDate = String.Empty
                            Else
                                .accumulateValueRenewDate = .accumulateValueRenewDate.Replace("T", " ").Replace("Z", "").Replace("0001-01-01", "1899-01-01").Replace(".000", "")
                            End If
                            If .defaultSalesType Is Nothing Then .defaultSalesType = String.Empty
                            If .expiryDate Is Nothing Then
                                .expiryDate = String.Empty
                            Else
                                .expiryDate = .expiryDate.Replace("T", " ").Replace("Z", "").Replace("0001-01-01", "1899-01-01").Replace(".000", "")
                            End If
                            If .createdOutlet Is Nothing Then .createdOutlet = String.Empty
                            If .dedicatedSalesPerson Is Nothing Then .dedicatedSalesPerson = String.Empty
                            If .image Is Nothing Then .image = String.Empty
                            If .xilnexConnectOutletId Is Nothing Then .xilnexConnectOutletId = String.Empty
                            If .xilnexConnectOutlet Is Nothing Then .xilnexConnectOutlet = String.Empty
                            If .paymentTermsRemark Is Nothing Then .paymentTermsRemark = String.Empty
                            If .currencyCode Is Nothing Then .currencyCode = String.Empty
                            If .gstNumber Is Nothing Then .gstNumber = String.Empty
                            If .taxCode Is Nothing Then .taxCode = String.Empty
                            If .createDate Is Nothing Then
                                .createDate = String.Empty
                            Else
                                .createDate = .createDate.Replace("T", " ").Replace("Z", "").Replace("0001-01-01", "1899-01-01").Replace(".000", "")
                            End If
                            If .enableDOB Is Nothing Then .enableDOB = String.Empty
                            If .allowToReceiveMarketing Is Nothing Then .allowToReceiveMarketing = String.Empty
                            ' updateTimeStamp is only normalized here. The value actually sent
                            ' further down is the local current time.
                            If .updateTimeStamp Is Nothing Then .updateTimeStamp = String.Empty
                            If .customFieldValue1 Is Nothing Then .customFieldValue1 = String.Empty
                            If .customFieldValue2 Is Nothing Then .customFieldValue2 = String.Empty
                            If .customFieldValue3 Is Nothing Then .customFieldValue3 = String.Empty
                            If .customFieldValue4 Is Nothing Then .customFieldValue4 = String.Empty
                            If .customFieldValue5 Is Nothing Then .customFieldValue5 = String.Empty
                            If .customFieldValue6 Is Nothing Then .customFieldValue6 = String.Empty
                            If .customFieldValue7 Is Nothing Then .customFieldValue7 = String.Empty
                            If .customFieldValue8 Is Nothing Then .customFieldValue8 = String.Empty
                            If .customFieldValue9 Is Nothing Then .customFieldValue9 = String.Empty
                            If .customFieldValue10 Is Nothing Then .customFieldValue10 = String.Empty
                            If .customFieldValue11 Is Nothing Then .customFieldValue11 = String.Empty
                            If .customFieldValue12 Is Nothing Then .customFieldValue12 = String.Empty
                            If .customFieldValue13 Is Nothing Then .customFieldValue13 = String.Empty
                            If .customFieldValue14 Is Nothing Then .customFieldValue14 = String.Empty
                            If .customFieldValue15 Is Nothing Then .customFieldValue15 = String.Empty
                            If .verified Is Nothing Then .verified = String.Empty
                            If .xCardCompanyName Is Nothing Then .xCardCompanyName = String.Empty
                            If .xCardCompanyCode Is Nothing Then .xCardCompanyCode = String.Empty
                            If .xCardClientCatagory Is Nothing Then .xCardClientCatagory = String.Empty
                            If .purchaseRenewalFrequency Is Nothing Then .purchaseRenewalFrequency = String.Empty
                            If .isActivatedBuddyReward Is Nothing Then .isActivatedBuddyReward = String.Empty
                            If .isActivatedBuddyReferenceReward Is Nothing Then .isActivatedBuddyReferenceReward = String.Empty
                            If .isAutoEmailReceipt Is Nothing Then .isAutoEmailReceipt = String.Empty

                            ' The ID and buddy reference ID are bound directly, without the True
                            ' argument used for the other string fields.
                            myCommand101.SetParameter("AcXilnexClientID", .id)
                            myCommand101.SetParameter("XilnexCurrency", .currency, True)
                            myCommand101.SetParameter("XilnexBuddyReferenceID", .buddyReferenceID)
                            ' CDec converts the API's value to Decimal. A value it cannot convert
                            ' throws and ends the run through the Catch block. The same applies to
                            ' the other CDec and CInt conversions below.
                            myCommand101.SetParameter("XilnexBuddyPoints", CDec(.buddyPoints))
                            myCommand101.SetParameter("AcXilnexClientName", .name, True)
                            myCommand101.SetParameter("XilnexAlternateLookup", .alternateLookup, True)
                            myCommand101.SetParameter("XilnexPriceScheme", .priceScheme, True)
                            myCommand101.SetParameter("XilnexCreditLimit", CDec(.creditLimit))
                            myCommand101.SetParameter("XilnexBillingAddress", .billingAddress, True)
                            myCommand101.SetParameter("XilnexShippingAddress", .shippingAddress, True)
                            myCommand101.SetParameter("XilnexShippingStreet", .shipping.street, True)
                            myCommand101.SetParameter("XilnexShippingCity", .shipping.city, True)
                            myCommand101.SetParameter("XilnexShippingState", .shipping.state, True)
                            myCommand101.SetParameter("XilnexShippingZipCode", .shipping.zipcode, True)
                            myCommand101.SetParameter("XilnexShippingCountry", .shipping.country, True)
                            myCommand101.SetParameter("XilnexBillingStreet", .billing.street, True)
                            myCommand101.SetParameter("XilnexBillingCity", .billing.city, True)
                            myCommand101.SetParameter("XilnexBillingState", .billing.state, True)
                            myCommand101.SetParameter("XilnexBillingZipCode", .billing.zipcode, True)
                            myCommand101.SetParameter("XilnexBillingCountry", .billing.country, True)
                            myCommand101.SetParameter("AcXilnexClientCode", .code, True)
                            myCommand101.SetParameter("XilnexTitle", .title, True)
                            myCommand101.SetParameter("XilnexEmail", .email, True)
                            myCommand101.SetParameter("XilnexType", .type, True)
                            myCommand101.SetParameter("XilnexGroup", .group, True)
                            myCommand101.SetParameter("XilnexRegistrationCode", .registrationCode, True)
                            myCommand101.SetParameter("XilnexGender", .gender, True)

                            ' Dates that are empty or that IsDate cannot parse default to
                            ' 1899-01-01. IsDate and Convert.ToDateTime both follow the current
                            ' culture's date rules.
                            Dim dateTaskTime0 As Date = New Date(1899, 1, 1)
                            If IsDate(.dob) Then dateTaskTime0 = Convert.ToDateTime(.dob)

                            myCommand101.SetParameter("XilnexDOB", dateTaskTime0)

                            myCommand101.SetParameter("XilnexIC", .ic, True)
                            myCommand101.SetParameter("XilnexNationality", .nationality, True)
                            myCommand101.SetParameter("XilnexCreateBy", .createdBy, True)
                            myCommand101.SetParameter("XilnexFirstName", .firstName, True)
                            myCommand101.SetParameter("XilnexLastName", .lastName, True)
                            myCommand101.SetParameter("XilnexPhone", .phone, True)
                            myCommand101.SetParameter("XilnexOffice", .office, True)
                            myCommand101.SetParameter("XilnexMobile", .mobile, True)
                            myCommand101.SetParameter("XilnexAccountNumber", .accountNumber, True)
                            myCommand101.SetParameter("XilnexAlternateName", .alternateName, True)
                            myCommand101.SetParameter("XilnexAlternateContact", .alternateContact, True)
                            myCommand101.SetParameter("XilnexAlternatePhone", .alternatePhone, True)
                            myCommand101.SetParameter("XilnexAdditionalInfo", .additionalInfo, True)
                            myCommand101.SetParameter("XilnexFax", .fax, True)
                            myCommand101.SetParameter("XilnexRemarks", .remarks, True)
                            myCommand101.SetParameter("XilnexBillingRemarks", .billingRemarks, True)
                            myCommand101.SetParameter("XilnexShippingRemarks", .shippingRemarks, True)
                            myCommand101.SetParameter("XilnexRace", .race, True)
                            myCommand101.SetParameter("XilnexCategory", .category, True)

                            ' Flags become 'Y' only when the text is "true" in any letter case.
                            ' Anything else, including an empty string, becomes 'N'. The same
                            ' mapping is used for each Y/N flag below.
                            If .active.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexActive", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexActive", "N", True)
                            End If

                            If .allowAllOutlets.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexAllowAllOutlets", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexAllowAllOutlets", "N", True)
                            End If

                            If .gstInclusive.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexGSTInclusive", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexGSTInclusive", "N", True)
                            End If

                            myCommand101.SetParameter("XilnexPointValue", CDec(.pointValue))
                            myCommand101.SetParameter("XilnexLifetimePointValue", CDec(.lifetimePointValue))
                            myCommand101.SetParameter("XilnexLastLifetimePointValue", CDec(.lastLifetimePointValue))

                            ' The three point-renewal dates each get the 1899-01-01 default
                            ' separately, so one bad value does not affect the others.
                            Dim dateTaskTime1 As Date = New Date(1899, 1, 1)
                            If IsDate(.lifetimePointRenewDate) Then dateTaskTime1 = Convert.ToDateTime(.lifetimePointRenewDate)

                            Dim dateTaskTime2 As Date = New Date(1899, 1, 1)
                            If IsDate(.lastLifetimePointRenewDate) Then dateTaskTime2 = Convert.ToDateTime(.lastLifetimePointRenewDate)

                            Dim dateTaskTime3 As Date = New Date(1899, 1, 1)
                            If IsDate(.accumulateValueRenewDate) Then dateTaskTime3 = Convert.ToDateTime(.accumulateValueRenewDate)

                            myCommand101.SetParameter("XilnexLifetimePointRenewDate", dateTaskTime1)
                            myCommand101.SetParameter("XilnexLastLifetimePointRenewDate", dateTaskTime2)
                            myCommand101.SetParameter("XilnexAccumulateValueRenewDate", dateTaskTime3)


                            myCommand101.SetParameter("XilnexDefaultSalesType", .defaultSalesType, True)

                            ' Unlike the other dates, a missing or unparsable expiry date defaults
                            ' to the year 3000, not 1899-01-01.
                            Dim dateTaskTime As Date = New Date(3000, 1, 1)
                            If IsDate(.expiryDate) Then dateTaskTime = Convert.ToDateTime(.expiryDate)

                            myCommand101.SetParameter("XilnexExpiryDate", dateTaskTime)

                            myCommand101.SetParameter("XilnexCreatedOutlet", .createdOutlet, True)
                            myCommand101.SetParameter("XilnexPointFactor", CDec(.pointFactor))
                            myCommand101.SetParameter("XilnexDedicatedSalesPerson", .dedicatedSalesPerson, True)
                            myCommand101.SetParameter("XilnexImage", .image, True)
                            myCommand101.SetParameter("XilnexConnectOutletId", .xilnexConnectOutletId, True)
                            myCommand101.SetParameter("XilnexConnectOutlet", .xilnexConnectOutlet, True)
                            ' Payment terms are sent as an Integer, so a fractional value from the
                            ' API is rounded by CInt.
                            myCommand101.SetParameter("XilnexPaymentTerms", CInt(.paymentTerms))
                            myCommand101.SetParameter("XilnexPaymentTermsRemark", .paymentTermsRemark, True)
                            myCommand101.SetParameter("XilnexCurrencyCode", .currencyCode, True)
                            myCommand101.SetParameter("XilnexGSTNumber", .gstNumber, True)
                            myCommand101.SetParameter("XilnexTaxCode", .taxCode, True)

                            Dim dateTaskTime4 As Date = New Date(1899, 1, 1)
                            If IsDate(.createDate) Then dateTaskTime4 = Convert.ToDateTime(.createDate)

                            myCommand101.SetParameter("XilnexCreateDate", dateTaskTime4)

                            If .enableDOB.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexEnableDOB", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexEnableDOB", "N", True)
                            End If

                            If .allowToReceiveMarketing.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexAllowToReceiveMarketing", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexAllowToReceiveMarketing", "N", True)
                            End If

                            ' The stored update timestamp is the moment this client's command was
                            ' built. The normalized updateTimeStamp from the API is not used.
                            Dim dateTaskTime5 As Date = Now

                            myCommand101.SetParameter("XilnexUpdateTimeStamp", dateTaskTime5)

                            myCommand101.SetParameter("XilnexIndividualDiscount", CDec(.individualDiscount))
                            myCommand101.SetParameter("XilnexCustomFieldValue1", .customFieldValue1, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue2", .customFieldValue2, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue3", .customFieldValue3, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue4", .customFieldValue4, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue5", .customFieldValue5, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue6", .customFieldValue6, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue7", .customFieldValue7, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue8", .customFieldValue8, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue9", .customFieldValue9, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue10", .customFieldValue10, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue11", .customFieldValue11, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue12", .customFieldValue12, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue13", .customFieldValue13, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue14", .customFieldValue14, True)
                            myCommand101.SetParameter("XilnexCustomFieldValue15", .customFieldValue15, True)

                            If .verified.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexVerified", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexVerified", "N", True)
                            End If

                            myCommand101.SetParameter("XilnexXCardCompanyName", .xCardCompanyName, True)
                            myCommand101.SetParameter("XilnexXCardCompanyCode", .xCardCompanyCode, True)
                            ' The API field spelled xCardClientCatagory feeds the
                            ' XilnexXCardClientCategory parameter.
                            myCommand101.SetParameter("XilnexXCardClientCategory", .xCardClientCatagory, True)

                            myCommand101.SetParameter("XilnexPurchaseLimit", CDec(.purchaseLimit))
                            myCommand101.SetParameter("XilnexPurchaseRenewalFrequency", .purchaseRenewalFrequency, True)

                            If .isActivatedBuddyReward.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexIsActivatedBuddyReward", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexIsActivatedBuddyReward", "N", True)
                            End If

                            If .isActivatedBuddyReferenceReward.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexIsActivatedBuddyReferenceReward", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexIsActivatedBuddyReferenceReward", "N", True)
                            End If

                            myCommand101.SetParameter("XilnexFloatingPointValue", CDec(.floatingPointValue))

                            If .isAutoEmailReceipt.ToLower.Equals("true") Then
                                myCommand101.SetParameter("XilnexIsAutoEmailReceipt", "Y", True)
                            Else
                                myCommand101.SetParameter("XilnexIsAutoEmailReceipt", "N", True)
                            End If

                            myCommand101.SetParameter("AcUserID", myAcUserID, True)

                            ' The generated text of each client's command becomes one line of the
                            ' page batch.
                            myAllCommands.AppendLine(myCommand101.GenerateScript(False))

                        End With
                    Next
                    ' COMMIT closes the transaction opened at the top of the batch. A page with no
                    ' clients still sends a batch that holds only BEGIN TRAN and COMMIT.
                    myAllCommands.AppendLine("COMMIT")

                    Dim myCommand125 As New SymeTra(myAllCommands.ToString)

                    ' A failed batch throws, which stops all remaining pages. This page's detail
                    ' row is not marked 'Y', so it stays pending for a later run.
                    If Not myDataManager.DoExecuteNonQuery(myCommand125.GenerateScript(False), myErrorMsg) Then
                        Throw New Exception(myErrorMsg)
                    End If

                    ' Marks this page done only after its batch succeeded. It reuses the row's own
                    ' detail and master keys and stores the full response JSON.
                    Dim myCommand126 As New SymeTra("EXEC pfAcXilnexSyncCustomerDAddNewUpdateExists @AcXilnexSyncCustomerDID#s, @AcXilnexSyncCustomerMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                    myCommand126.SetParameter("AcXilnexSyncCustomerDID", rowDetailTasks("AcXilnexSyncCustomerDID").ToString, True)
                    myCommand126.SetParameter("AcXilnexSyncCustomerMID", rowDetailTasks("AcXilnexSyncCustomerMID").ToString, True)
                    myCommand126.SetParameter("AcXilnexStoreID", mySmartXilnexStore.AcXilnexStoreID, True)
                    myCommand126.SetParameter("PageNumber", Convert.ToInt32(rowDetailTasks("PageNumber")))
                    ' Limit and Offset still hold the values loaded from this row, so the detail
                    ' row keeps its planned paging.
                    myCommand126.SetParameter("SyncLimit", myXilnexRequestGetClient.Limit)
                    myCommand126.SetParameter("SyncOffset", myXilnexRequestGetClient.Offset)
                    myCommand126.SetParameter("IsSyncComplete", "Y", True)
                    myCommand126.SetParameter("ResponseMessageJson", myXilnexResponseGetClientListWholeJSON, True)
                    myCommand126.SetParameter("AcUserID", myAcUserID, True)

                    If Not myDataManager.DoExecuteNonQuery(myCommand126.GenerateScript(False), myErrorMsg) Then
                        Throw New Exception(myErrorMsg)
                    End If
                Else
                    ' A failed download does not stop the loop. The status is shown when a
                    ' response object came back, and a plain "Failed" is shown when none did.
                    If myXilnexResponseGetClientList IsNot Nothing Then
                        lblProgress.Text = $"Failed to download items from Xilnex...[Page {myDetailPageNumber}/{myDetailSyncTotalPage}]{vbNewLine}{myXilnexResponseGetClientList.status}"
                        DoAddLog(lblProgress.Text)
                        System.Windows.Forms.Application.DoEvents()
                    Else
                        lblProgress.Text = $"Failed to download items from Xilnex...[Page {myDetailPageNumber}/{myDetailSyncTotalPage}]{vbNewLine}Failed"
                        DoAddLog(lblProgress.Text)
                        System.Windows.Forms.Application.DoEvents()
                    End If


                    ' Rewrites the detail row as 'N' with whatever JSON the failed call returned,
                    ' often empty. The page stays pending and the loop goes on to the next page.
                    Dim myCommand126 As New SymeTra("EXEC pfAcXilnexSyncCustomerDAddNewUpdateExists @AcXilnexSyncCustomerDID#s, @AcXilnexSyncCustomerMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                    myCommand126.SetParameter("AcXilnexSyncCustomerDID", rowDetailTasks("AcXilnexSyncCustomerDID").ToString, True)
                    myCommand126.SetParameter("AcXilnexSyncCustomerMID", rowDetailTasks("AcXilnexSyncCustomerMID").ToString, True)
                    myCommand126.SetParameter("AcXilnexStoreID", mySmartXilnexStore.AcXilnexStoreID, True)
                    myCommand126.SetParameter("PageNumber", Convert.ToInt32(rowDetailTasks("PageNumber")))
                    myCommand126.SetParameter("SyncLimit", myXilnexRequestGetClient.Limit)
                    myCommand126.SetParameter("SyncOffset", myXilnexRequestGetClient.Offset)
                    myCommand126.SetParameter("IsSyncComplete", "N", True)
                    myCommand126.SetParameter("ResponseMessageJson", myXilnexResponseGetClientListWholeJSON, True)
                    myCommand126.SetParameter("AcUserID", myAcUserID, True)

                    If Not myDataManager.DoExecuteNonQuery(myCommand126.GenerateScript(False), myErrorMsg) Then
                        Throw New Exception(myErrorMsg)
                    End If
                End If
            Next

            lblProgress.Text = "Updating master task status..."
            DoAddLog(lblProgress.Text)
            System.Windows.Forms.Application.DoEvents()

            ' Refreshes master statuses once more after all pages, so a master whose pages have
            ' all just completed can be closed in this same run.
            Dim myCommand7 As New SymeTra("EXEC pfAcXilnexSyncCustomerM_UpdateStatus @AcUserID#s")
            myCommand7.SetParameter("AcUserID", myAcUserID, True)

            If Not myDataManager.DoExecuteNonQuery(myCommand7.GenerateScript(False), myErrorMsg) Then
                Throw New Exception(myErrorMsg)
            End If

            ' The completion text is only shown on the label. Unlike the other steps, it is not
            ' added to the log.
            lblProgress.Text = "Process completed."
            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            ' Any exception in the steps above ends up here. It is written to the task log under
            ' this run's start time with the step and client counters, then added to SyncErrorLog.
            ' It is not rethrown, so the caller does not see it as an exception.
            AddToTaskLog(SyncStartTime, countProcStep, CountClients, CountClients, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            ' SyncErrorLog collects the message text only. The stack trace is not kept.
            SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try
    End Sub
End Class
