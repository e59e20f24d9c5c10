' Reads the API settings from the active AcALROVIKStore rows, then uploads POS sales documents to
' a REST API in three passes that run one after another: advance sales orders (C1), direct sales
' (C2), and refunds or voids (C3). Each pass asks ALROVIKManager for the ready headers of its type
' and loads each document's lines and tenders. It maps them into that type's request classes and
' sends one document per request through an Async helper, which the pass blocks on. An access
' token is requested when first needed and is kept in FAccessToken once it is non-blank, so all
' later requests on the instance share it. Every request that completes writes a SUCCESS or FAILED
' sync status together with the JSON request and response. A progress bar, a label, DoAddLog and
' SyncErrorLog report progress and failures on the UI thread.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Text
Imports System.Threading.Tasks
Imports DevExpress.XtraBars.Docking2010.Customization
Imports SmartAccLibrary
Imports EInvoiceSdk
Imports SmartEInvoiceRestClient
Imports System.ComponentModel.DataAnnotations
Imports DevExpress.XtraSpreadsheet.Commands
Imports LazopSdk
Imports BoostApiSDK
Imports SmartGrabMartIntegration
Imports SmartGrabFoodIntegration
Imports ComponentPro.Sftp
Imports System.Collections.Generic
Imports Newtonsoft.Json


''' <summary>
''' Uploads point-of-sale documents to the REST API in three passes: C1 advance sales orders, C2
''' direct sales and C3 refunds or voids. Each document is sent in its own request, and its
''' SUCCESS or FAILED status is recorded through ALROVIKManager.
''' </summary>
Public Class ALROVIKTaskRun_Upload_POS_Sales
    Inherits ALROVIKTaskBase

    ''' <summary>
    ''' DoSyncData replaces the instance created here with a new connection before anything opens
    ''' it.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' These are backing fields for the public properties below. DoSyncData fills all seven from a
    ''' store row. Each request URL is built as BaseURL, a slash and an endpoint. For example, a
    ''' base of api/v1 and an endpoint of token give api/v1/token. A BaseURL that already ends in a
    ''' slash therefore gives a double slash.
    ''' </summary>
    Private FBaseURL As String
    Private FClientID As String
    Private FClientPassword As String
    Private FGetAccessTokenEndPoint As String
    Private FSalesOrderEndPoint As String
    Private FCreateDirectSalesEndPoint As String
    Private FRefundVoidSalesEndPoint As String
    ''' <summary>
    ''' Cached access token. Once it holds a non-blank value, DoGetALROVIKAccessToken returns
    ''' it without calling the API again for the life of this instance. No code in this file
    ''' clears it.
    ''' </summary>
    Private FAccessToken As String = String.Empty

    ''' <summary>
    ''' These properties are plain wrappers over the F fields. If any active store row exists,
    ''' DoSyncData overwrites all seven, so values set from outside before a run do not survive that
    ''' run.
    ''' </summary>
    Public Property BaseURL As String
        Get
            Return FBaseURL
        End Get
        Set(value As String)
            FBaseURL = value
        End Set
    End Property

    Public Property ClientID As String
        Get
            Return FClientID
        End Get
        Set(value As String)
            FClientID = value
        End Set
    End Property

    Public Property ClientPassword As String
        Get
            Return FClientPassword
        End Get
        Set(value As String)
            FClientPassword = value
        End Set
    End Property

    Public Property GetAccessTokenEndPoint As String
        Get
            Return FGetAccessTokenEndPoint
        End Get
        Set(value As String)
            FGetAccessTokenEndPoint = value
        End Set
    End Property

    Public Property SalesOrderEndPoint As String
        Get
            Return FSalesOrderEndPoint
        End Get
        Set(value As String)
            FSalesOrderEndPoint = value
        End Set
    End Property

    Public Property CreateDirectSalesEndPoint As String
        Get
            Return FCreateDirectSalesEndPoint
        End Get
        Set(value As String)
            FCreateDirectSalesEndPoint = value
        End Set
    End Property

    Public Property RefundVoidSalesEndPoint As String
        Get
            Return FRefundVoidSalesEndPoint
        End Get
        Set(value As String)
            FRefundVoidSalesEndPoint = value
        End Set
    End Property

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New
        ' Tags the instance as the ALROVIK_UPLOAD_POS_SALES task through the inherited
        ' AcALROVIKTaskMID before any run.
        AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_UPLOAD_POS_SALES
    End Sub

    ''' <summary>
    ''' Reads the API settings from the active AcALROVIKStore rows and then runs the three
    ''' posting passes. The connection opened here is used only for that settings query.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' A new connection is built on each run. It is opened here, outside the Try, so a failure
        ' to open propagates to the caller. Such a failure is not written to SyncErrorLog, and the
        ' Finally below does not cover it.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Dim mySQLStr As String
        Dim mySQLCmd As SymeTra
        Dim dtStoreConfig As New DataTable

        Try
            ' Only rows flagged IsActive = 'Y' are read. The query has no ORDER BY, so the server
            ' decides the row order. That order decides which row's values are left in the
            ' properties after the loop below.
            mySQLStr = "SELECT * FROM AcALROVIKStore WHERE IsActive = 'Y'"
            Using da As New SqlDataAdapter(mySQLStr, myConnection)
                da.SelectCommand.CommandType = CommandType.Text
                ' The limit is 600 seconds, well above the usual 30-second default for a
                ' SqlCommand.
                da.SelectCommand.CommandTimeout = 600
                da.Fill(dtStoreConfig)
            End Using

            ' Each active row overwrites all seven settings. After the loop the properties hold
            ' the values of the last row, so with two active stores only one set of credentials
            ' and endpoints serves every pass. A DBNull column becomes an empty string. With no
            ' active rows, the properties keep whatever they held before.
            For Each dRow As DataRow In dtStoreConfig.Rows
                Me.BaseURL = dRow("BaseUrl").ToString
                Me.ClientID = dRow("ClientID").ToString
                Me.ClientPassword = dRow("ClientPassword").ToString
                Me.GetAccessTokenEndPoint = dRow("GetAccessTokenEndPoint").ToString
                Me.SalesOrderEndPoint = dRow("SalesOrderEndPoint").ToString
                Me.CreateDirectSalesEndPoint = dRow("CreateDirectSalesEndPoint").ToString
                Me.RefundVoidSalesEndPoint = dRow("RefundVoidSalesEndPoint").ToString
            Next

        Catch ex As Exception
            ' A failure in the settings query, or a column missing from AcALROVIKStore, is logged
            ' here. The Sub then returns, so none of the three posting passes runs on this call.
            ' The Finally still closes the connection before the return.
            SyncErrorLog.AppendLine(ex.Message)
            Exit Sub
        Finally
            ' The connection is closed before the postings start. They open their own
            ' connections through ALROVIKManager.
            myConnection.Close()
        End Try

        ' The passes run in the fixed order C1, C2, C3, all on this thread. Each pass catches its
        ' own exceptions, so a failure that ends one pass does not stop the next. All three share
        ' the token cached in FAccessToken.
        Call DoSalesOrderPosting()
        Call DoCreateDirectSalesPosting()
        Call DoRefundAndVoidSalesPosting()


    End Sub

    Private Sub DoSalesOrderPosting()
        Dim myLogDateTime As String
        myLogDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myCounter As Integer = 0
        Dim myDocumentNo As String = String.Empty
        Dim myLocationID As String = String.Empty
        Dim myDocumentDate As Date = New Date(1899, 1, 1)
        Dim myTerminalID As String = String.Empty
        Dim myAcALROVIKSalesItemTypeID As String = String.Empty
        Dim TransStartTime As DateTime
        Dim TransEndTime As DateTime

        Try
            Dim myManager As ALROVIKManager
            ' One manager per pass, built from the same connection string, serves the header
            ' query, the detail queries, the API calls and the status writes for every document in
            ' the pass.
            myManager = New ALROVIKManager(myDBConnection.DBConnectionString)

            Dim myHeaderDataSet As System.Data.DataTable = Nothing
            Dim myErrorMsg As String = String.Empty

            ' On False, myErrorMsg carries the reason and the Else branch below logs it. On True,
            ' myHeaderDataSet holds the ready headers. This pass asks for type "C1" with True as
            ' the last argument, while the C2 and C3 passes pass False.
            If myManager.DoGetPosSalesReadyUploadHeader(myHeaderDataSet,
                                                        myErrorMsg,
                                                        "C1",
                                                        True) = True Then
                myHeaderDataSet.TableName = "AcCARPOSSalesM"
                Dim myTotalHeaderCount As Integer = myHeaderDataSet.Rows.Count
                Dim myProcessedHeaderCount As Integer = 0
                ' The bar's maximum is the full row count, but only rows whose type equals "C1"
                ' move it. For example, if 10 headers come back and 8 are C1, the bar and the
                ' label stop at 8/10.
                Me.pbarMaster.Properties.Maximum = myTotalHeaderCount
                Me.pbarMaster.Position = 0
                For Each myHeaderDataRow As DataRow In myHeaderDataSet.Rows
                    ' The type is checked again for each row. Rows of any other type are skipped
                    ' with no status write. The comparison is exact, so a value such as "c1" or
                    ' "C1 " is skipped as well.
                    If myHeaderDataRow.Item("AcALROVIKSalesItemTypeID").ToString = "C1" Then
                        myDocumentNo = myHeaderDataRow.Item("DocumentNo").ToString
                        myLocationID = myHeaderDataRow.Item("AcLocationID").ToString
                        ' Convert.ToDateTime throws InvalidCastException on DBNull. A header with
                        ' no DocumentDate, TransStartTime or TransEndTime therefore ends the whole
                        ' pass through the outer Catch, and the remaining C1 documents in this
                        ' pass are not sent.
                        myDocumentDate = Convert.ToDateTime(myHeaderDataRow.Item("DocumentDate"))
                        myTerminalID = myHeaderDataRow.Item("AcTerminalID").ToString
                        myAcALROVIKSalesItemTypeID = myHeaderDataRow.Item("AcALROVIKSalesItemTypeID").ToString
                        TransStartTime = Convert.ToDateTime(myHeaderDataRow.Item("TransStartTime"))
                        TransEndTime = Convert.ToDateTime(myHeaderDataRow.Item("TransEndTime"))
                        myCounter += 1
                        myProcessedHeaderCount += 1
                        Me.pbarMaster.Position += 1
                        ' The counts use the n0 format. With 1234 headers, the total shows with
                        ' the culture's group separator, for example 1,234 under an English
                        ' culture.
                        Me.lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]",
                                                            myDocumentNo,
                                                            myDocumentDate.ToString("yyyy-MM-dd"),
                                                            myLocationID,
                                                            myProcessedHeaderCount.ToString("n0"),
                                                            myTotalHeaderCount.ToString("n0"))
                        ' The progress text is also the per-document log entry, so the log shows
                        ' each document number, date and location before the upload is tried.
                        DoAddLog(lblProgress.Text)
                        ' The upload further down blocks this thread. DoEvents lets the bar and
                        ' the label repaint before each document.
                        Application.DoEvents()

                        Dim myDetailDataSet As DataSet = Nothing

                        ' On False the document is skipped with no status write, and the loop
                        ' moves on to the next header. On True the set must hold at least three
                        ' tables, or the indexing below throws and ends the pass.
                        If myManager.DoGetPosSalesReadyUploadDetails(myDocumentNo,
                                                                        myDetailDataSet) = True Then
                            With myDetailDataSet
                                ' The tables are used by position: 0 for lines and 2 for tenders.
                                ' The names set here are labels only, and nothing later in this
                                ' method reads them.
                                .Tables(0).TableName = "AcCARPOSSalesD"
                                .Tables(1).TableName = "AcCARPOSSalesDDiscount"
                                .Tables(2).TableName = "AcCARPOSSalesMTender"

                                ' Each table is copied out of the set, so the Select calls below
                                ' run against tables owned by this iteration.
                                Dim myDetailDT As DataTable = myDetailDataSet.Tables(0).Copy
                                Dim myDetailDiscountDT As DataTable = myDetailDataSet.Tables(1).Copy
                                Dim myDetailTenderDT As DataTable = myDetailDataSet.Tables(2).Copy

                                ' All three lists are created anew for each document, so one
                                ' request never carries lines, tenders or headers from another
                                ' document.
                                Dim myDetailList As New List(Of ALROVIK_POSAdvanceSales_Detail)
                                Dim myTenderList As New List(Of ALROVIK_POSAdvanceSales_Tender)
                                ' This list gets exactly one master below, so each request carries
                                ' a single document.
                                Dim myTranHeaderList As New List(Of ALROVIK_POSAdvanceSales_Master)

                                ' The empty filter returns every row of the lines table, sorted by
                                ' ItemNo. All lines in table 0 are therefore taken as this
                                ' document's lines. Unlike the tenders, they are not filtered by
                                ' DocumentNo.
                                For Each drDetail As DataRow In myDetailDT.Select("", "ItemNo")
                                    Dim myDetail As New ALROVIK_POSAdvanceSales_Detail()
                                    With myDetail
                                        .salesDetType = drDetail("SalesDetType").ToString
                                        .itemCode = drDetail("ItemCode").ToString
                                        .barcode = drDetail("Barcode").ToString
                                        ' Quantity, VAT and flag fields are sent as their column
                                        ' text. A DBNull becomes an empty string.
                                        .qtySold = drDetail("QtySold").ToString
                                        ' Money fields are rounded to two decimals with F2.
                                        ' unitSellBefDisc stays a string. The next three go from
                                        ' the F2 string back to Single, so 12.3456 becomes "12.35"
                                        ' and then the Single nearest 12.35. Convert.ToDecimal
                                        ' throws on DBNull, which ends the pass.
                                        .unitSellBefDisc = (Convert.ToDecimal(drDetail("UnitSellBefDiscount"))).ToString("F2")
                                        .unitSellAfterDisc = CType((Convert.ToDecimal(drDetail("UnitSellAfterDisc"))).ToString("F2"), Single)
                                        .extSalesAmt = CType((Convert.ToDecimal(drDetail("ExtSalesAmt"))).ToString("F2"), Single)
                                        .extNetSalesAmt = CType((Convert.ToDecimal(drDetail("ExtNetSalesAmt"))).ToString("F2"), Single)
                                        .vatAmt = drDetail("VatAmt").ToString
                                        .vatCode = drDetail("VatCode").ToString
                                        .vatRate = drDetail("VatRate").ToString
                                        .privilegeMember = drDetail("PrivilegeMember").ToString
                                        .priceOverwrite = drDetail("PriceOverwrite").ToString
                                        .batchNo = drDetail("BatchNo").ToString
                                        ' An expiry date is sent only with a batch. A line with a
                                        ' blank BatchNo gets an empty expiryDate even if its
                                        ' ExpiryDate column has a value. A DBNull BatchNo also
                                        ' becomes an empty string and takes this branch.
                                        If .batchNo.ToString = String.Empty Then
                                            .expiryDate = String.Empty
                                        Else
                                            .expiryDate = drDetail("ExpiryDate").ToString
                                        End If

                                    End With

                                    myDetailList.Add(myDetail)
                                Next

                                Dim mySQLCmd As New SymeTra("DocumentNo=@DocumentNo#s")
                                mySQLCmd.SetParameter("DocumentNo", myDocumentNo, True)
                                ' Tenders are limited to this document's DocumentNo through a
                                ' DataTable.Select filter built by SymeTra, and sorted by
                                ' ItemNo.
                                For Each drTender As DataRow In myDetailTenderDT.Select(mySQLCmd.GenerateScript(False), "ItemNo")
                                    Dim myTenderHdr As New ALROVIK_POSAdvanceSales_Tender()
                                    With myTenderHdr

                                        ' PaymentType is kept exactly as stored here, with no
                                        ' trimming or case change. PaymentAmt goes through
                                        ' Convert.ToDecimal, which throws on DBNull or non-numeric
                                        ' text and so ends the pass. The C2 and C3 passes trim,
                                        ' upper-case and TryParse instead.
                                        .paymentType = drTender("PaymentType").ToString
                                        .paymentAmt = (Convert.ToDecimal(drTender("PaymentAmt"))).ToString("F2")
                                        .voucherNo = drTender("VoucherNo").ToString
                                        .creditCdNo = drTender("CreditCardNo").ToString
                                        .paymentTransNo = drTender("PaymentTransNo").ToString
                                        .merchantCd = drTender("MerchantCode").ToString
                                        .approvalcd = drTender("ApprovalCode").ToString
                                        .terminalId = drTender("TerminalID").ToString
                                        .bankTransferNo = drTender("BankTransferNo").ToString
                                        .deductedPoints = drTender("DeductedPoints").ToString
                                        .couponNo = drTender("CouponNo").ToString

                                    End With

                                    myTenderList.Add(myTenderHdr)
                                Next

                                Dim myTranHeader As New ALROVIK_POSAdvanceSales_Master()
                                With myTranHeader

                                    ' Header fields are read from the header row, not from the
                                    ' detail set. The header query must therefore return every
                                    ' column named here, or the lookup throws ArgumentException
                                    ' and ends the pass.
                                    .store = myHeaderDataRow("Store").ToString
                                    .salesCapture = myHeaderDataRow("SalesCapture").ToString
                                    .salesType = myHeaderDataRow("SalesType").ToString
                                    .deliveryType = myHeaderDataRow("DeliveryType").ToString
                                    .stockLocation = myHeaderDataRow("StockLocation").ToString
                                    .deliveryMemo = myHeaderDataRow("DeliveryMemo").ToString
                                    .custName = myHeaderDataRow("CustName").ToString
                                    .custIC = myHeaderDataRow("CustIC").ToString
                                    .cusContact = myHeaderDataRow("CustContact").ToString
                                    .cusAddress = myHeaderDataRow("CustAddress").ToString
                                    ' Dates go out as yyyy-MM-dd and times as HH:mm:ss. Start and
                                    ' end times keep only the time of day from their DateTime
                                    ' column, so a value holding 14:05:09 is sent as 14:05:09 and
                                    ' its date part is dropped.
                                    .salesTransDate = Convert.ToDateTime(myHeaderDataRow("SalesTransDate")).ToString("yyyy-MM-dd")
                                    .storePosNum = myHeaderDataRow("StorePosNum").ToString
                                    .storePosTrans = myHeaderDataRow("StorePosTrans").ToString
                                    .transDate = Convert.ToDateTime(myHeaderDataRow("TransDate")).ToString("yyyy-MM-dd")
                                    .transStartTime = Convert.ToDateTime(myHeaderDataRow("TransStartTime")).ToString("HH:mm:ss")
                                    .transEndTime = Convert.ToDateTime(myHeaderDataRow("TransEndTime")).ToString("HH:mm:ss")

                                    .cashierId = myHeaderDataRow("CashierID").ToString
                                    ' Totals, rounding, change and points are sent as the column's
                                    ' own ToString text. They do not get the F2 rounding used for
                                    ' line amounts.
                                    .totalTender = myHeaderDataRow("TotalTender").ToString
                                    .roundingAmt = myHeaderDataRow("RoundingAmt").ToString
                                    .changeAmt = myHeaderDataRow("ChangeAmt").ToString
                                    .staffId = myHeaderDataRow("StaffID").ToString
                                    .memberNo = myHeaderDataRow("MemberNo").ToString
                                    .earnPoints = myHeaderDataRow("EarnPoints").ToString
                                    .bonusPoints = myHeaderDataRow("BonusPoints").ToString
                                    .posSalesType = myHeaderDataRow("PosSalesType").ToString
                                    .salesPerson = myHeaderDataRow("Salesperson").ToString
                                    .relationship = myHeaderDataRow("Relationship").ToString
                                    .patientName = myHeaderDataRow("PatientName").ToString
                                    .patientIC = myHeaderDataRow("PatientIC").ToString

                                    ' Each list is attached only when it has items. A document
                                    ' with no tenders or no lines leaves that property at the
                                    ' master class's default value.
                                    If myTenderList.Count > 0 Then
                                        .tenderDet = myTenderList
                                    End If

                                    If myDetailList.Count > 0 Then
                                        .salesDet = myDetailList
                                    End If

                                End With
                                myTranHeaderList.Add(myTranHeader)

                                ' Blocks the UI thread until the upload and its status write
                                ' finish. Every Await inside DoC1SalesOrderAsync and
                                ' DoGetALROVIKAccessToken uses ConfigureAwait(False), so
                                ' their continuations do not need this thread; if that were
                                ' dropped, they would queue to the thread this call is
                                ' blocking and never run. Exceptions rethrown there surface
                                ' here and end the whole pass through the Catch below.
                                Call DoC1SalesOrderAsync(myDocumentNo,
                                   myManager,
                                   myTranHeaderList).GetAwaiter().GetResult()

                            End With
                        End If
                    End If
                Next

                ' This text appears even when some documents were recorded as FAILED. Those
                ' outcomes are written per document and do not raise an exception here.
                Me.lblProgress.Text = "Process completed."
            Else
                ' If the header query fails, no document is sent in this pass. The manager's
                ' message is logged after a fixed heading.
                Me.lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
                SyncErrorLog.AppendLine(myErrorMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Any exception from mapping, a detail read, the token request, the upload or the
            ' status write lands here and ends the pass. The logged location is the last one
            ' assigned in the loop. That is the failing document's location once a C1 row has been
            ' reached, and an empty string before that.
            Me.lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}",
                                                      myLocationID))
            Application.DoEvents()
        End Try
    End Sub

    Private Sub DoCreateDirectSalesPosting()
        Dim myLogDateTime As String
        myLogDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myCounter As Integer = 0
        Dim myDocumentNo As String = String.Empty
        Dim myLocationID As String = String.Empty
        Dim myDocumentDate As Date = New Date(1899, 1, 1)
        Dim myTerminalID As String = String.Empty
        Dim myAcALROVIKSalesItemTypeID As String = String.Empty
        Dim TransStartTime As DateTime
        Dim TransEndTime As DateTime

        Try
            Dim myManager As ALROVIKManager
            myManager = New ALROVIKManager(myDBConnection.DBConnectionString)

            Dim myHeaderDataSet As System.Data.DataTable = Nothing
            Dim myErrorMsg As String = String.Empty

            ' The header query matches the C1 pass, with type "C2" and False as the last argument.
            ' Everything up to the tender loop follows the C1 pass step by step, including the
            ' progress handling and the detail-set layout.
            If myManager.DoGetPosSalesReadyUploadHeader(myHeaderDataSet,
                                                        myErrorMsg,
                                                        "C2",
                                                        False) = True Then
                myHeaderDataSet.TableName = "AcCARPOSSalesM"
                Dim myTotalHeaderCount As Integer = myHeaderDataSet.Rows.Count
                Dim myProcessedHeaderCount As Integer = 0
                Me.pbarMaster.Properties.Maximum = myTotalHeaderCount
                Me.pbarMaster.Position = 0
                For Each myHeaderDataRow As DataRow In myHeaderDataSet.Rows
                    ' Only rows whose type is exactly "C2" are posted. Other rows are skipped but
                    ' still count in the total shown in the label.
                    If myHeaderDataRow.Item("AcALROVIKSalesItemTypeID").ToString = "C2" Then
                        myDocumentNo = myHeaderDataRow.Item("DocumentNo").ToString
                        myLocationID = myHeaderDataRow.Item("AcLocationID").ToString
                        myDocumentDate = Convert.ToDateTime(myHeaderDataRow.Item("DocumentDate"))
                        myTerminalID = myHeaderDataRow.Item("AcTerminalID").ToString
                        myAcALROVIKSalesItemTypeID = myHeaderDataRow.Item("AcALROVIKSalesItemTypeID").ToString
                        TransStartTime = Convert.ToDateTime(myHeaderDataRow.Item("TransStartTime"))
                        TransEndTime = Convert.ToDateTime(myHeaderDataRow.Item("TransEndTime"))
                        myCounter += 1
                        myProcessedHeaderCount += 1
                        Me.pbarMaster.Position += 1
                        Me.lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]",
                                                            myDocumentNo,
                                                            myDocumentDate.ToString("yyyy-MM-dd"),
                                                            myLocationID,
                                                            myProcessedHeaderCount.ToString("n0"),
                                                            myTotalHeaderCount.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        Dim myDetailDataSet As DataSet = Nothing

                        ' As in the C1 pass, a False result skips the document without a status
                        ' write.
                        If myManager.DoGetPosSalesReadyUploadDetails(myDocumentNo,
                                                                        myDetailDataSet) = True Then
                            With myDetailDataSet
                                .Tables(0).TableName = "AcCARPOSSalesD"
                                .Tables(1).TableName = "AcCARPOSSalesDDiscount"
                                .Tables(2).TableName = "AcCARPOSSalesMTender"

                                Dim myDetailDT As DataTable = myDetailDataSet.Tables(0).Copy
                                Dim myDetailDiscountDT As DataTable = myDetailDataSet.Tables(1).Copy
                                Dim myDetailTenderDT As DataTable = myDetailDataSet.Tables(2).Copy

                                Dim myDetailList As New List(Of ALROVIK_POSDirectSales_Detail)
                                Dim myTenderList As New List(Of ALROVIK_POSDirectSales_Tender)
                                Dim myTranHeaderList As New List(Of ALROVIK_POSDirectSales_Master)

                                ' The lines are mapped exactly as in the C1 pass, including the F2
                                ' rounding and the rule that an expiry date needs a batch.
                                For Each drDetail As DataRow In myDetailDT.Select("", "ItemNo")
                                    Dim myDetail As New ALROVIK_POSDirectSales_Detail()
                                    With myDetail
                                        .salesDetType = drDetail("SalesDetType").ToString
                                        .itemCode = drDetail("ItemCode").ToString
                                        .barcode = drDetail("Barcode").ToString
                                        .qtySold = drDetail("QtySold").ToString
                                        .unitSellBefDisc = (Convert.ToDecimal(drDetail("UnitSellBefDiscount"))).ToString("F2")
                                        .unitSellAfterDisc = CType((Convert.ToDecimal(drDetail("UnitSellAfterDisc"))).ToString("F2"), Single)
                                        .extSalesAmt = CType((Convert.ToDecimal(drDetail("ExtSalesAmt"))).ToString("F2"), Single)
                                        .extNetSalesAmt = CType((Convert.ToDecimal(drDetail("ExtNetSalesAmt"))).ToString("F2"), Single)
                                        .vatAmt = drDetail("VatAmt").ToString
                                        .vatCode = drDetail("VatCode").ToString
                                        .vatRate = drDetail("VatRate").ToString
                                        .privilegeMember = drDetail("PrivilegeMember").ToString
                                        .priceOverwrite = drDetail("PriceOverwrite").ToString
                                        .batchNo = drDetail("BatchNo").ToString
                                        If .batchNo.ToString = String.Empty Then
                                            .expiryDate = String.Empty
                                        Else
                                            .expiryDate = drDetail("ExpiryDate").ToString
                                        End If

                                    End With

                                    myDetailList.Add(myDetail)
                                Next

                                Dim myTenderDataRow() As DataRow
                                Dim mySQLCmd As New SymeTra("DocumentNo=@DocumentNo#s")
                                mySQLCmd.SetParameter("DocumentNo", myDocumentNo, True)
                                ' The SymeTra filter limits the tenders to this document, sorted
                                ' by ItemNo, and they are collected into an array before the loop.
                                myTenderDataRow = myDetailTenderDT.Select(mySQLCmd.GenerateScript(False), "ItemNo")
                                For Each drTender As DataRow In myTenderDataRow
                                    ' The type is trimmed and upper-cased, so " cash " in the
                                    ' column is sent as "CASH". A PaymentAmt that is DBNull or not
                                    ' a number leaves myPaymentAmt at 0 instead of throwing. Such
                                    ' a tender is sent with amount 0.
                                    Dim myPaymentType As String = drTender("PaymentType").ToString.Trim.ToUpperInvariant
                                    Dim myPaymentAmt As Decimal = 0
                                    Decimal.TryParse(drTender("PaymentAmt").ToString, myPaymentAmt)
                                    Dim myTenderHdr As New ALROVIK_POSDirectSales_Tender()
                                    With myTenderHdr

                                        .paymentType = myPaymentType
                                        ' The amount is rounded with F2 and then converted to
                                        ' Single. For example, 19.999 becomes "20.00" and then 20.
                                        .paymentAmt = CSng(myPaymentAmt.ToString("F2"))
                                        .voucherNo = drTender("VoucherNo").ToString
                                        .creditCdNo = drTender("CreditCardNo").ToString
                                        .paymentTransNo = drTender("PaymentTransNo").ToString
                                        .merchantCd = drTender("MerchantCode").ToString
                                        .approvalcd = drTender("ApprovalCode").ToString
                                        .terminalId = drTender("TerminalID").ToString
                                        .bankTransferNo = drTender("BankTransferNo").ToString
                                        .deductedPoints = drTender("DeductedPoints").ToString
                                        .couponNo = drTender("CouponNo").ToString

                                    End With

                                    myTenderList.Add(myTenderHdr)
                                Next

                                Dim myTranHeader As New ALROVIK_POSDirectSales_Master()
                                With myTranHeader

                                    .store = myHeaderDataRow("Store").ToString
                                    .salesCapture = myHeaderDataRow("SalesCapture").ToString
                                    .salesType = myHeaderDataRow("SalesType").ToString
                                    .deliveryType = myHeaderDataRow("DeliveryType").ToString
                                    .stockLocation = myHeaderDataRow("StockLocation").ToString
                                    .deliveryMemo = myHeaderDataRow("DeliveryMemo").ToString
                                    ' The direct-sales master sets no custIC, relationship,
                                    ' patientName or patientIC, all of which the C1 master fills.
                                    .custName = myHeaderDataRow("CustName").ToString
                                    .cusContact = myHeaderDataRow("CustContact").ToString
                                    .cusAddress = myHeaderDataRow("CustAddress").ToString
                                    .salesTransDate = Convert.ToDateTime(myHeaderDataRow("SalesTransDate")).ToString("yyyy-MM-dd")

                                    .storePosNum = myHeaderDataRow("StorePosNum").ToString
                                    .storePosTrans = myHeaderDataRow("StorePosTrans").ToString
                                    .transDate = Convert.ToDateTime(myHeaderDataRow("TransDate")).ToString("yyyy-MM-dd")
                                    .transStartTime = Convert.ToDateTime(myHeaderDataRow("TransStartTime")).ToString("HH:mm:ss")
                                    .transEndTime = Convert.ToDateTime(myHeaderDataRow("TransEndTime")).ToString("HH:mm:ss")

                                    .cashierId = myHeaderDataRow("CashierID").ToString
                                    .totalTender = myHeaderDataRow("TotalTender").ToString
                                    .roundingAmt = myHeaderDataRow("RoundingAmt").ToString
                                    .changeAmt = myHeaderDataRow("ChangeAmt").ToString
                                    .staffId = myHeaderDataRow("StaffID").ToString
                                    .memberNo = myHeaderDataRow("MemberNo").ToString
                                    .earnPoints = myHeaderDataRow("EarnPoints").ToString
                                    .bonusPoints = myHeaderDataRow("BonusPoints").ToString
                                    .posSalesType = myHeaderDataRow("PosSalesType").ToString
                                    .salesPerson = myHeaderDataRow("Salesperson").ToString

                                    If myTenderList.Count > 0 Then
                                        .tenderDet = myTenderList
                                    End If

                                    If myDetailList.Count > 0 Then
                                        .salesDet = myDetailList
                                    End If

                                End With
                                myTranHeaderList.Add(myTranHeader)

                                ' This call blocks the same way as the C1 upload. An exception
                                ' from it ends this pass, but the C3 pass still runs afterwards.
                                Call DoC2CreateDirectSalesAsync(myDocumentNo,
                                   myManager,
                                   myTranHeaderList).GetAwaiter().GetResult()

                            End With
                        End If
                    End If
                Next

                ' As in the C1 pass, this text does not mean every document succeeded, only that
                ' no exception escaped the loop.
                Me.lblProgress.Text = "Process completed."
            Else
                Me.lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
                SyncErrorLog.AppendLine(myErrorMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' The logged location is the last C2 header reached. The C1 pass's value is not
            ' carried over, because each pass keeps its own local variables.
            Me.lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}",
                                                      myLocationID))
            Application.DoEvents()
        End Try
    End Sub

    Private Sub DoRefundAndVoidSalesPosting()
        Dim myLogDateTime As String
        myLogDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myCounter As Integer = 0
        Dim myDocumentNo As String = String.Empty
        Dim myLocationID As String = String.Empty
        Dim myDocumentDate As Date = New Date(1899, 1, 1)
        Dim myTerminalID As String = String.Empty
        Dim myAcALROVIKSalesItemTypeID As String = String.Empty
        Dim TransStartTime As DateTime
        Dim TransEndTime As DateTime

        Try
            Dim myManager As ALROVIKManager
            myManager = New ALROVIKManager(myDBConnection.DBConnectionString)

            Dim myHeaderDataSet As System.Data.DataTable = Nothing
            Dim myErrorMsg As String = String.Empty

            ' C3 headers are read with False as the last argument, as in the C2 pass. The same
            ' skip rules apply to rows of other types and to documents whose details cannot be
            ' read.
            If myManager.DoGetPosSalesReadyUploadHeader(myHeaderDataSet,
                                                        myErrorMsg,
                                                        "C3",
                                                        False) = True Then
                myHeaderDataSet.TableName = "AcCARPOSSalesM"
                Dim myTotalHeaderCount As Integer = myHeaderDataSet.Rows.Count
                Dim myProcessedHeaderCount As Integer = 0
                Me.pbarMaster.Properties.Maximum = myTotalHeaderCount
                Me.pbarMaster.Position = 0
                For Each myHeaderDataRow As DataRow In myHeaderDataSet.Rows
                    ' Only rows whose type is exactly "C3" are posted.
                    If myHeaderDataRow.Item("AcALROVIKSalesItemTypeID").ToString = "C3" Then
                        myDocumentNo = myHeaderDataRow.Item("DocumentNo").ToString
                        myLocationID = myHeaderDataRow.Item("AcLocationID").ToString
                        myDocumentDate = Convert.ToDateTime(myHeaderDataRow.Item("DocumentDate"))
                        myTerminalID = myHeaderDataRow.Item("AcTerminalID").ToString
                        myAcALROVIKSalesItemTypeID = myHeaderDataRow.Item("AcALROVIKSalesItemTypeID").ToString
                        TransStartTime = Convert.ToDateTime(myHeaderDataRow.Item("TransStartTime"))
                        TransEndTime = Convert.ToDateTime(myHeaderDataRow.Item("TransEndTime"))
                        myCounter += 1
                        myProcessedHeaderCount += 1
                        Me.pbarMaster.Position += 1
                        Me.lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]",
                                                            myDocumentNo,
                                                            myDocumentDate.ToString("yyyy-MM-dd"),
                                                            myLocationID,
                                                            myProcessedHeaderCount.ToString("n0"),
                                                            myTotalHeaderCount.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        Dim myDetailDataSet As DataSet = Nothing

                        If myManager.DoGetPosSalesReadyUploadDetails(myDocumentNo,
                                                                        myDetailDataSet) = True Then
                            With myDetailDataSet
                                .Tables(0).TableName = "AcCARPOSSalesD"
                                .Tables(1).TableName = "AcCARPOSSalesDDiscount"
                                .Tables(2).TableName = "AcCARPOSSalesMTender"

                                Dim myDetailDT As DataTable = myDetailDataSet.Tables(0).Copy
                                Dim myDetailDiscountDT As DataTable = myDetailDataSet.Tables(1).Copy
                                Dim myDetailTenderDT As DataTable = myDetailDataSet.Tables(2).Copy

                                Dim myDetailList As New List(Of ALROVIK_POSRefundVoidSales_Detail)
                                Dim myTenderList As New List(Of ALROVIK_POSRefundVoidSales_Tender)
                                Dim myTranHeaderList As New List(Of ALROVIK_POSRefundVoidSales_Master)

                                ' The lines are mapped the same way as in the other two passes.
                                For Each drDetail As DataRow In myDetailDT.Select("", "ItemNo")
                                    Dim myDetail As New ALROVIK_POSRefundVoidSales_Detail()
                                    With myDetail
                                        .salesDetType = drDetail("SalesDetType").ToString
                                        .itemCode = drDetail("ItemCode").ToString
                                        .barcode = drDetail("Barcode").ToString
                                        .qtySold = drDetail("QtySold").ToString
                                        .unitSellBefDisc = (Convert.ToDecimal(drDetail("UnitSellBefDiscount"))).ToString("F2")
                                        .unitSellAfterDisc = CType((Convert.ToDecimal(drDetail("UnitSellAfterDisc"))).ToString("F2"), Single)
                                        .extSalesAmt = CType((Convert.ToDecimal(drDetail("ExtSalesAmt"))).ToString("F2"), Single)
                                        .extNetSalesAmt = CType((Convert.ToDecimal(drDetail("ExtNetSalesAmt"))).ToString("F2"), Single)
                                        .vatAmt = drDetail("VatAmt").ToString
                                        .vatCode = drDetail("VatCode").ToString
                                        .vatRate = drDetail("VatRate").ToString
                                        .privilegeMember = drDetail("PrivilegeMember").ToString
                                        .priceOverwrite = drDetail("PriceOverwrite").ToString
                                        .batchNo = drDetail("BatchNo").ToString
                                        If .batchNo.ToString = String.Empty Then
                                            .expiryDate = String.Empty
                                        Else
                                            .expiryDate = drDetail("ExpiryDate").ToString
                                        End If

                                    End With

                                    myDetailList.Add(myDetail)
                                Next

                                Dim mySQLCmd As New SymeTra("DocumentNo=@DocumentNo#s")
                                mySQLCmd.SetParameter("DocumentNo", myDocumentNo, True)
                                ' myDepositTender points at a tender that has already been added
                                ' to myTenderList, so changing its amount later changes the item
                                ' that is sent. If a document has several DEP tenders, the last
                                ' one in ItemNo order is the one adjusted.
                                Dim myDepositTender As ALROVIK_POSRefundVoidSales_Tender = Nothing
                                ' RED and RND rows are held back here instead of being mapped.
                                ' What happens to them depends on whether a DEP tender turns up in
                                ' this document.
                                Dim myRedemptionRows As New List(Of DataRow)

                                For Each drTender As DataRow In myDetailTenderDT.Select(mySQLCmd.GenerateScript(False), "ItemNo")
                                    ' The type is trimmed and upper-cased before the RED, RND and
                                    ' DEP checks, so " red " also matches. An amount that cannot
                                    ' be parsed counts as 0.
                                    Dim myPaymentType As String = drTender("PaymentType").ToString.Trim.ToUpperInvariant
                                    Dim myPaymentAmt As Decimal = 0
                                    Decimal.TryParse(drTender("PaymentAmt").ToString, myPaymentAmt)

                                    If myPaymentType = "RED" OrElse myPaymentType = "RND" Then
                                        myRedemptionRows.Add(drTender)
                                    Else
                                        Dim myTenderHdr As New ALROVIK_POSRefundVoidSales_Tender()
                                        With myTenderHdr

                                            .paymentType = myPaymentType
                                            .paymentAmt = CSng(myPaymentAmt.ToString("F2"))
                                            .voucherNo = drTender("VoucherNo").ToString
                                            .creditCdNo = drTender("CreditCardNo").ToString
                                            .paymentTransNo = drTender("PaymentTransNo").ToString
                                            .merchantCd = drTender("MerchantCode").ToString
                                            .approvalcd = drTender("ApprovalCode").ToString
                                            .terminalId = drTender("TerminalID").ToString
                                            .bankTransferNo = drTender("BankTransferNo").ToString
                                            .deductedPoints = drTender("DeductedPoints").ToString
                                            .couponNo = drTender("CouponNo").ToString

                                        End With

                                        If myPaymentType = "DEP" Then
                                            myDepositTender = myTenderHdr
                                        End If

                                        ' Every non-RED, non-RND tender is sent in ItemNo order,
                                        ' including a DEP tender whose amount may be adjusted
                                        ' after this loop.
                                        myTenderList.Add(myTenderHdr)
                                    End If
                                Next

                                ' When a DEP tender exists, all RED and RND amounts are summed and
                                ' added to it, and the RED and RND rows themselves are not sent.
                                ' For example, DEP 50.00, RED -10.00 and RND 0.02 sum to a
                                ' redemption total of -9.98, so a single DEP tender of 40.02 is
                                ' sent.
                                If myDepositTender IsNot Nothing Then
                                    Dim myRedemptionTotal As Decimal = 0
                                    For Each drRedemption As DataRow In myRedemptionRows
                                        Dim myRedemptionAmt As Decimal = 0
                                        Decimal.TryParse(drRedemption("PaymentAmt").ToString, myRedemptionAmt)
                                        myRedemptionTotal = Decimal.Add(myRedemptionTotal, myRedemptionAmt)
                                    Next

                                    ' A zero total leaves the deposit unchanged, for example RED
                                    ' 5.00 with RND -5.00. The held rows are still dropped.
                                    If myRedemptionTotal <> 0 Then
                                        Dim myDepositAmt As Decimal = 0
                                        ' The deposit amount is a Single, so it goes back to
                                        ' Decimal through its string form: CStr of a Single 50
                                        ' gives "50", which parses to 50. If parsing fails, the
                                        ' deposit counts as 0 and the new amount equals the
                                        ' redemption total alone.
                                        Decimal.TryParse(CStr(myDepositTender.paymentAmt), myDepositAmt)
                                        myDepositTender.paymentAmt = CSng(Decimal.Add(myDepositAmt, myRedemptionTotal).ToString("F2"))
                                    End If
                                Else
                                    ' Without a DEP tender, RED and RND rows are sent as ordinary
                                    ' tenders, mapped the same way as the others. They are
                                    ' appended after all other tenders, so their ItemNo position
                                    ' relative to the rest is not kept.
                                    For Each drRedemption As DataRow In myRedemptionRows
                                        Dim myPaymentType As String = drRedemption("PaymentType").ToString.Trim.ToUpperInvariant
                                        Dim myPaymentAmt As Decimal = 0
                                        Decimal.TryParse(drRedemption("PaymentAmt").ToString, myPaymentAmt)
                                        Dim myTenderHdr As New ALROVIK_POSRefundVoidSales_Tender()
                                        With myTenderHdr

                                            .paymentType = myPaymentType
                                            .paymentAmt = CSng(myPaymentAmt.ToString("F2"))
                                            .voucherNo = drRedemption("VoucherNo").ToString
                                            .creditCdNo = drRedemption("CreditCardNo").ToString
                                            .paymentTransNo = drRedemption("PaymentTransNo").ToString
                                            .merchantCd = drRedemption("MerchantCode").ToString
                                            .approvalcd = drRedemption("ApprovalCode").ToString
                                            .terminalId = drRedemption("TerminalID").ToString
                                            .bankTransferNo = drRedemption("BankTransferNo").ToString
                                            .deductedPoints = drRedemption("DeductedPoints").ToString
                                            .couponNo = drRedemption("CouponNo").ToString

                                        End With

                                        myTenderList.Add(myTenderHdr)
                                    Next
                                End If

                                Dim myTranHeader As New ALROVIK_POSRefundVoidSales_Master()
                                With myTranHeader

                                    .store = myHeaderDataRow("Store").ToString
                                    ' A refund master carries SalesTransType and the original
                                    ' sale's store, date, transaction and memo. It has no delivery
                                    ' or customer fields.
                                    .salesTransType = myHeaderDataRow("SalesTransType").ToString
                                    .salesCapture = myHeaderDataRow("SalesCapture").ToString
                                    .salesType = myHeaderDataRow("SalesType").ToString

                                    .salesTransDate = Convert.ToDateTime(myHeaderDataRow("SalesTransDate")).ToString("yyyy-MM-dd")

                                    .storePosNum = myHeaderDataRow("StorePosNum").ToString
                                    .storePosTrans = myHeaderDataRow("StorePosTrans").ToString
                                    .transDate = Convert.ToDateTime(myHeaderDataRow("TransDate")).ToString("yyyy-MM-dd")
                                    .transStartTime = Convert.ToDateTime(myHeaderDataRow("TransStartTime")).ToString("HH:mm:ss")
                                    .transEndTime = Convert.ToDateTime(myHeaderDataRow("TransEndTime")).ToString("HH:mm:ss")

                                    .cashierId = myHeaderDataRow("CashierID").ToString
                                    .totalTender = myHeaderDataRow("TotalTender").ToString
                                    .roundingAmt = myHeaderDataRow("RoundingAmt").ToString
                                    .changeAmt = myHeaderDataRow("ChangeAmt").ToString
                                    .staffId = myHeaderDataRow("StaffID").ToString
                                    .memberNo = myHeaderDataRow("MemberNo").ToString
                                    .refundOriStore = myHeaderDataRow("RefundOriStore").ToString
                                    ' The original sale date goes through Convert.ToDateTime, so a
                                    ' DBNull in RefundOriSalesDate throws and ends the pass.
                                    .refundOriSalesDate = Convert.ToDateTime(myHeaderDataRow("RefundOriSalesDate")).ToString("yyyy-MM-dd")
                                    .refundOriTrans = myHeaderDataRow("RefundOriTrans").ToString
                                    .refundOriMemo = myHeaderDataRow("RefundOriMemo").ToString
                                    ' The reason code and description are always sent as empty
                                    ' strings. They are not Nothing, so NullValueHandling.Ignore
                                    ' does not drop them from the JSON.
                                    .reasonCd = String.Empty
                                    .reasonDesc = String.Empty

                                    .earnPoints = myHeaderDataRow("EarnPoints").ToString
                                    .bonusPoints = myHeaderDataRow("BonusPoints").ToString
                                    .posSalesType = myHeaderDataRow("PosSalesType").ToString
                                    .salesPerson = myHeaderDataRow("Salesperson").ToString

                                    If myTenderList.Count > 0 Then
                                        .tenderDet = myTenderList
                                    End If

                                    If myDetailList.Count > 0 Then
                                        .salesDet = myDetailList
                                    End If

                                End With
                                myTranHeaderList.Add(myTranHeader)

                                ' This call blocks until the refund or void is sent and its status
                                ' written, as in the other two passes.
                                Call DoC3RefundVoidSalesAsync(myDocumentNo,
                                  myManager,
                                  myTranHeaderList).GetAwaiter().GetResult()

                            End With
                        End If
                    End If
                Next

                ' The same completion text follows, whatever the per-document outcomes were.
                Me.lblProgress.Text = "Process completed."
            Else
                Me.lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
                SyncErrorLog.AppendLine(myErrorMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' This is the last pass, so an exception here leaves the label reading "Process
            ' completed with errors." when DoSyncData returns.
            Me.lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}",
                                                      myLocationID))
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property and one row
    ''' per item. Both loops walk the same props array, so column order and value order agree. For
    ''' example, a type with Name As String and Price As Decimal? and two items gives columns Name
    ''' (String) and Price (Decimal) and two rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dt As New DataTable(GetType(T).Name)

        ' Get all public instance properties (non-indexed)
        Dim props() As Reflection.PropertyInfo =
                GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        ' Create columns for each property
        For Each prop As Reflection.PropertyInfo In props
            ' A Nullable(Of X) property gets a column of type X, because a DataColumn cannot be
            ' typed as a Nullable.
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )),
                                  Nullable.GetUnderlyingType(prop.PropertyType),
                                  prop.PropertyType)

            ' A property named Quantity always gets a Decimal column, whatever its declared type.
            ' When a row is added, the table converts the value to Decimal, and a value it cannot
            ' convert throws.
            If prop.Name = "Quantity" Then
                dt.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dt.Columns.Add(prop.Name, propType)
            End If
        Next

        ' Populate rows
        For Each item As T In items
            ' values(i) lines up with column i because both come from props in the same order.
            Dim values(props.Length - 1) As Object
            For i As Integer = 0 To props.Length - 1
                values(i) = props(i).GetValue(item, Nothing)
            Next
            dt.Rows.Add(values)
        Next

        Return dt
    End Function


    ''' <summary>
    ''' Returns the cached token when one is held. Otherwise it posts ClientID and ClientPassword to
    ''' BaseURL/GetAccessTokenEndPoint through the manager. On success, the response entity becomes
    ''' both the cached token and the return value. On failure, the messages go to SyncErrorLog and
    ''' an empty string is returned without caching. The next document then tries again, while the
    ''' current one is sent with that empty token.
    ''' </summary>
    Private Async Function DoGetALROVIKAccessToken(paramManager As ALROVIKManager) As Task(Of String)
        Dim myEndPointToAccept As String
        Dim myLogEntity As String = String.Empty
        ' The check uses IsNullOrWhiteSpace, so an entity of blanks or Nothing stored on an
        ' earlier success does not count as cached, and the API is called again.
        If String.IsNullOrWhiteSpace(FAccessToken) = False Then
            Return FAccessToken
        End If
        Try
            ' The token URL comes from the settings that DoSyncData last loaded, so a call made
            ' before DoSyncData has run sees whatever the properties hold.
            myEndPointToAccept = $"{Me.BaseURL}/{Me.GetAccessTokenEndPoint}"

            myLogEntity = String.Empty
            Dim myPostData As ALROVIK_GetAccessToken = New ALROVIK_GetAccessToken()
            With myPostData
                .username = Me.ClientID
                .password = Me.ClientPassword
            End With

            Dim myConfigu = Await paramManager.CallApiGetAccessTokenAsync(myPostData,
                                                                                  myEndPointToAccept).ConfigureAwait(False)

            ' Item1 reports success and Item2 carries the body. Item2 is an ALROVIK_API_Response
            ' on success, and either a response or a plain string on failure.
            If myConfigu.Item1 = True Then
                Dim myResponse As ALROVIK_API_Response = CType(myConfigu.Item2, ALROVIK_API_Response)
                myLogEntity = myResponse.entity
                FAccessToken = myLogEntity
            Else
                ' An Item2 of any other type adds nothing to SyncErrorLog, and the method still
                ' returns an empty string.
                If TypeOf myConfigu.Item2 Is ALROVIK_API_Response Then
                    Dim myResponse As ALROVIK_API_Response = myConfigu.Item2
                    If myResponse.messages.fields.Count > 0 Then
                        For Each iMessages As ALROVIK_API_Response_Messages_Fields In myResponse.messages.fields
                            SyncErrorLog.AppendLine(iMessages.message)
                        Next
                    End If
                ElseIf TypeOf myConfigu.Item2 Is String Then
                    Dim myResponse As String = myConfigu.Item2
                    SyncErrorLog.AppendLine(myResponse)
                End If
            End If
            Return myLogEntity
        Catch ex As Exception
            ' The exception is rethrown with its original stack, so the Catch of the calling pass
            ' decides how that pass ends.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Wraps the one-master list in the C1 request object, gets a token, posts the request and
    ''' records the outcome against paramDocumentNo. A False result from the call is not an
    ''' exception: it is written as FAILED, and the pass goes on to the next document. Only
    ''' exceptions, including one from the status write, reach the pass's Catch.
    ''' </summary>
    Private Async Function DoC1SalesOrderAsync(paramDocumentNo As String,
                                                 paramManager As ALROVIKManager,
                                                 paramTranHeaderList As List(Of ALROVIK_POSAdvanceSales_Master)) As Task
        Dim myLogDateTime As String
        myLogDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myErrorMsg As String = String.Empty
        Dim myManager As ALROVIKManager
        Dim myEndPointToAccept As String
        Dim myRetVar As Boolean = False
        Dim myLogEntity As String = String.Empty
        Dim myOutput As String = String.Empty

        Try
            myManager = paramManager

            Dim myAdvanceSalesOrder = New ALROVIK_POS_C1_SalesOrder()
            myAdvanceSalesOrder.POSAdvanceSales = paramTranHeaderList

            ' With these settings, null properties are left out of both the stored request and the
            ' stored response. MissingMemberHandling affects only deserialization, which nothing
            ' in this method performs.
            Dim mySettings As JsonSerializerSettings = New JsonSerializerSettings()
            mySettings.NullValueHandling = NullValueHandling.Ignore
            mySettings.MissingMemberHandling = MissingMemberHandling.Ignore
            ' myPayload is the copy of the request stored with the status. The API call itself
            ' receives the object, not this string.
            Dim myPayload As String = JsonConvert.SerializeObject(myAdvanceSalesOrder, mySettings)

            myEndPointToAccept = $"{Me.BaseURL}/{Me.SalesOrderEndPoint}"
            ' A token is requested for every document, but after the first success the cached
            ' FAccessToken is returned without another API call.
            Dim myAccessToken As String = Await DoGetALROVIKAccessToken(myManager).ConfigureAwait(False)
            Dim myAuth = myAccessToken
            Dim myResult = Await myManager.CallApiSalesOrderAsync(myAdvanceSalesOrder,
                                                                        myEndPointToAccept,
                                                                        myAuth).ConfigureAwait(False)


            Dim myResponseJsonFormat As String = String.Empty
            ' A Nothing response is stored as an empty string rather than the JSON text null.
            If myResult.Item2 Is Nothing Then
                myResponseJsonFormat = String.Empty
            Else
                myResponseJsonFormat = JsonConvert.SerializeObject(myResult.Item2, mySettings)
            End If

            Select Case myResult.Item1
                Case True
                    ' Item2 must be a ALROVIK_API_Response here. Any other type makes CType
                    ' throw, which is rethrown and ends the calling pass.
                    Dim myResponse As ALROVIK_API_Response = CType(myResult.Item2, ALROVIK_API_Response)

                    ' Both outcomes make the same status call. They differ only in the status text
                    ' and in the error-text argument, which is empty on success. myOutput is
                    ' passed as declared above, still empty.
                    myManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
                                         Now,
                                         Me.SyncStartDate,
                                         Now,
                                         "SUCCESS",
                                         String.Empty,
                                         Me.SyncTriggerMethod.ToString,
                                         Me.SyncBy,
                                         String.Empty,
                                         String.Empty,
                                         myResponseJsonFormat,
                                         myPayload,
                                         myOutput)

                Case False
                    Dim myResponse As ALROVIK_API_Response = CType(myResult.Item2, ALROVIK_API_Response)
                    Dim myIsFieldError As Boolean = False
                    Dim mResponseErrorMessage As StringBuilder = New StringBuilder
                    ' A response without messages still produces a FAILED status, with an empty
                    ' error text.
                    If Not myResponse.messages Is Nothing Then
                        If myResponse.messages.fields.Count > 0 Then
                            For Each iMessages As ALROVIK_API_Response_Messages_Fields In myResponse.messages.fields
                                mResponseErrorMessage.AppendLine(iMessages.message)
                            Next
                        End If
                    End If
                    Dim myErrMsg As String = mResponseErrorMessage.ToString
                    ' The stored error text is capped at 100 characters. For example, three
                    ' 40-character field messages, each followed by a two-character Windows line
                    ' break, make 126 characters. The first two messages survive whole, and only
                    ' 16 characters of the third are kept.
                    If myErrMsg.Length > 100 Then
                        myErrMsg = myErrMsg.Substring(0, 100)
                    End If

                    myManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
                                                                 Now,
                                                                 Me.SyncStartDate,
                                                                 Now,
                                                                 "FAILED",
                                                                 String.Empty,
                                                                 Me.SyncTriggerMethod.ToString,
                                                                 Me.SyncBy,
                                                                 String.Empty,
                                                                 myErrMsg,
                                                                 myResponseJsonFormat,
                                                                 myPayload,
                                                                 myOutput)
            End Select

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as DoC1SalesOrderAsync for direct sales, posting to
    ''' CreateDirectSalesEndPoint. Its failure branch also collects global messages.
    ''' </summary>
    Private Async Function DoC2CreateDirectSalesAsync(paramDocumentNo As String,
                                                 paramManager As ALROVIKManager,
                                                 paramTranHeaderList As List(Of ALROVIK_POSDirectSales_Master)) As Task
        Dim myLogDateTime As String
        myLogDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myErrorMsg As String = String.Empty
        Dim myManager As ALROVIKManager
        Dim myEndPointToAccept As String
        Dim myRetVar As Boolean = False
        Dim myLogEntity As String = String.Empty
        Dim myOutput As String = String.Empty

        Try
            myManager = paramManager

            Dim myDirectSales = New ALROVIK_POS_C2_CreateDirectSales()
            myDirectSales.POSDirectSales = paramTranHeaderList

            Dim mySettings As JsonSerializerSettings = New JsonSerializerSettings()
            mySettings.NullValueHandling = NullValueHandling.Ignore
            mySettings.MissingMemberHandling = MissingMemberHandling.Ignore
            Dim myPayload As String = JsonConvert.SerializeObject(myDirectSales, mySettings)

            myEndPointToAccept = $"{Me.BaseURL}/{Me.CreateDirectSalesEndPoint}"
            ' This shares the token cache with the C1 upload, so when the C1 pass already fetched
            ' a token, no token request is made here.
            Dim myAccessToken As String = Await DoGetALROVIKAccessToken(myManager).ConfigureAwait(False)
            Dim myAuth = myAccessToken
            Dim myResult = Await myManager.CallApiCreateDirectSalesAsync(myDirectSales,
                                                                     myEndPointToAccept,
                                                                     myAuth).ConfigureAwait(False)

            Dim myResponseJsonFormat As String = String.Empty
            If myResult.Item2 Is Nothing Then
                myResponseJsonFormat = String.Empty
            Else
                myResponseJsonFormat = JsonConvert.SerializeObject(myResult.Item2, mySettings)
            End If

            Select Case myResult.Item1
                Case True
                    ' As in the C1 upload, an Item2 of another type makes CType throw, and the
                    ' rethrow ends the C2 pass.
                    Dim myResponse As ALROVIK_API_Response = CType(myResult.Item2, ALROVIK_API_Response)

                    myManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
                                                             Now,
                                                             Me.SyncStartDate,
                                                             Now,
                                                             "SUCCESS",
                                                             String.Empty,
                                                             Me.SyncTriggerMethod.ToString,
                                                             Me.SyncBy,
                                                             String.Empty,
                                                             String.Empty,
                                                             myResponseJsonFormat,
                                                             myPayload,
                                                             myOutput)

                Case False
                    Dim myResponse As ALROVIK_API_Response = CType(myResult.Item2, ALROVIK_API_Response)
                    Dim myIsFieldError As Boolean = False
                    Dim mResponseErrorMessage As StringBuilder = New StringBuilder
                    ' Field messages come first, then global messages. The 100-character cap
                    ' applies to the combined text, so long field messages can push every global
                    ' message out of the stored error.
                    If Not myResponse.messages Is Nothing Then
                        If myResponse.messages.fields.Count > 0 Then
                            For Each iMessages As ALROVIK_API_Response_Messages_Fields In myResponse.messages.fields
                                mResponseErrorMessage.AppendLine(iMessages.message)
                            Next
                        End If

                        ' Global messages are added whether or not there are field messages.
                        If myResponse.messages.globals IsNot Nothing Then
                            For Each iMessages As ALROVIK_API_Response_Messages_Globals In myResponse.messages.globals
                                mResponseErrorMessage.AppendLine(iMessages.message)
                            Next
                        End If
                    End If

                    Dim myErrMsg As String = mResponseErrorMessage.ToString
                    If myErrMsg.Length > 100 Then
                        myErrMsg = myErrMsg.Substring(0, 100)
                    End If
                    myManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
                                                                 Now,
                                                                 Me.SyncStartDate,
                                                                 Now,
                                                                  "FAILED",
                                                                  String.Empty,
                                                                  Me.SyncTriggerMethod.ToString,
                                                                  Me.SyncBy,
                                                                  String.Empty,
                                                                  myErrMsg,
                                                                       myResponseJsonFormat,
                                                                 myPayload,
                                                                 myOutput)

            End Select

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as the other two uploads for refunds and voids, posting to
    ''' RefundVoidSalesEndPoint. On failure only field messages are collected, as in the C1 upload.
    ''' </summary>
    Private Async Function DoC3RefundVoidSalesAsync(paramDocumentNo As String,
                                                 paramManager As ALROVIKManager,
                                                 paramTranHeaderList As List(Of ALROVIK_POSRefundVoidSales_Master)) As Task
        Dim myLogDateTime As String
        myLogDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myErrorMsg As String = String.Empty
        Dim myManager As ALROVIKManager
        Dim myEndPointToAccept As String
        Dim myRetVar As Boolean = False
        Dim myLogEntity As String = String.Empty
        Dim myOutput As String = String.Empty

        Try
            myManager = paramManager

            Dim myRefundVoidSales = New ALROVIK_POS_C3_RefundVoidSales()
            myRefundVoidSales.POSRefundVoidSales = paramTranHeaderList

            Dim mySettings As JsonSerializerSettings = New JsonSerializerSettings()
            mySettings.NullValueHandling = NullValueHandling.Ignore
            mySettings.MissingMemberHandling = MissingMemberHandling.Ignore
            ' The stored payload shows the DEP amount after any RED and RND adjustment, because
            ' the master list already holds the adjusted tender.
            Dim myPayload As String = JsonConvert.SerializeObject(myRefundVoidSales, mySettings)

            myEndPointToAccept = $"{Me.BaseURL}/{Me.RefundVoidSalesEndPoint}"
            Dim myAccessToken As String = Await DoGetALROVIKAccessToken(myManager).ConfigureAwait(False)
            Dim myAuth = myAccessToken
            Dim myResult = Await myManager.CallApiRefundVoidSalesAsync(myRefundVoidSales,
                                                                     myEndPointToAccept,
                                                                     myAuth).ConfigureAwait(False)

            Dim myResponseJsonFormat As String = String.Empty
            If myResult.Item2 Is Nothing Then
                myResponseJsonFormat = String.Empty
            Else
                myResponseJsonFormat = JsonConvert.SerializeObject(myResult.Item2, mySettings)
            End If

            Select Case myResult.Item1
                Case True
                    ' As in the other uploads, a response of any other type makes CType throw, and
                    ' the rethrow ends the C3 pass.
                    Dim myResponse As ALROVIK_API_Response = CType(myResult.Item2, ALROVIK_API_Response)

                    myManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
                                                             Now,
                                                             Me.SyncStartDate,
                                                             Now,
                                                              "SUCCESS",
                                                              String.Empty,
                                                              Me.SyncTriggerMethod.ToString,
                                                              Me.SyncBy,
                                                              String.Empty,
                                                              String.Empty,
                                                                   myResponseJsonFormat,
                                                             myPayload,
                                                             myOutput)

                Case False
                    Dim myResponse As ALROVIK_API_Response = CType(myResult.Item2, ALROVIK_API_Response)
                    Dim myIsFieldError As Boolean = False
                    Dim mResponseErrorMessage As StringBuilder = New StringBuilder
                    If Not myResponse.messages Is Nothing Then
                        If myResponse.messages.fields.Count > 0 Then
                            For Each iMessages As ALROVIK_API_Response_Messages_Fields In myResponse.messages.fields
                                mResponseErrorMessage.AppendLine(iMessages.message)
                            Next
                        End If
                    End If
                    Dim myErrMsg As String = mResponseErrorMessage.ToString
                    ' The same 100-character cap applies as in the other two uploads.
                    If myErrMsg.Length > 100 Then
                        myErrMsg = myErrMsg.Substring(0, 100)
                    End If

                    myManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
                                                                    Now,
                                                                    Me.SyncStartDate,
                                                                    Now,
                                                                    "FAILED",
                                                                    String.Empty,
                                                                    Me.SyncTriggerMethod.ToString,
                                                                    Me.SyncBy,
                                                                    String.Empty,
                                                                    myErrMsg,
                                                                    myResponseJsonFormat,
                                                                 myPayload,
                                                                 myOutput)

            End Select

        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
