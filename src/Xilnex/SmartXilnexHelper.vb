Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.XtraEditors
Imports ValbeRo.DynaMod
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.Xilnex.POCO
Imports ValbeRo.Xilnex.Request
Imports ValbeRo.Xilnex.Response
Imports ValbeRo.Xilnex.Share
Imports Newtonsoft.Json.Linq
Imports SmartAccLibrary
Imports SmartEInvoiceRestClient
Imports System.Windows.Forms
Imports SmartAcc = ValbeRo.EldeNix


Namespace Xilnex
''' <summary>
''' Moves sales and outlet data between the POS service and the accounting database.
''' DownloadAndUpdateOutletList stores the service's outlet list through a procedure. The two
''' DownloadXilnexSales overloads fetch each enabled outlet's sales through the shared manager and
''' turn all of that outlet's sales into one batch of insert statements. Each batch runs in its own
''' transaction, with a pending sync-log row written before it and a final one after it.
''' DoSaveXilnexSalesToDatabase and DoPostingTransaction write and post one cash-sales document, and
''' DoUploadSingleInvoiceToXilnex sends one local document back to the service. Progress and error
''' text reaches the user only through DoAddLog.
''' </summary>
Public Class SmartXilnexHelper
    'Declaration
    Dim myXilnexManager As SmartXilnexManager

    'Form Control to display progress
    Dim lblProgress As LabelControl
    Dim pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' DoAddLog is the only member that writes to this memo, one line per message. When the form
    ''' passes Nothing here, every progress and error line is dropped, and nothing else in the class
    ''' changes its behavior. The label and progress bar are kept alongside it, but no shown method
    ''' reads them.
    ''' </summary>
    Dim mmProcessLog As DevExpress.XtraEditors.MemoEdit



    ''' <summary>
    ''' Keeps the four arguments exactly as given, with no Nothing checks. The manager may be
    ''' Nothing. DownloadXilnexSales then builds one from its store argument and keeps it in the
    ''' field for every later call on this helper. DownloadAndUpdateOutletList leaves the field as
    ''' it is. The controls stay owned by the calling form; this class only holds references to them
    ''' and writes to the memo from whichever thread calls DoAddLog.
    ''' </summary>
    Sub New(paramXilnexManager As SmartXilnexManager, paramlblProgress As LabelControl, parampbarMaster As ProgressBarControl, param_mmProcessLog As DevExpress.XtraEditors.MemoEdit)
        Me.myXilnexManager = paramXilnexManager
        Me.lblProgress = paramlblProgress
        Me.pbarMaster = parampbarMaster
        Me.mmProcessLog = param_mmProcessLog
    End Sub


    ''' <summary>
    ''' Each outlet goes through the add-or-update procedure on its own, with no transaction. An
    ''' exception stops the loop, keeps the outlets already written and returns False. With no
    ''' manager, or a response that is not ok, nothing is written and True is returned.
    ''' </summary>
    Public Function DownloadAndUpdateOutletList(paramXilnexStore As SmartXilnexStore, paramConnection As SqlConnection) As Boolean
        ' isSuccess changes only in the Catch, so True means that no exception occurred, not that
        ' any outlet was stored. An empty outlet list, a failed response and a missing manager all
        ' end with True and no rows written.
        Dim isSuccess As Boolean = True
        Dim myResponse As New GetAllLocationApiResponse

        Try
            If myXilnexManager IsNot Nothing Then

                Dim strMsg As String = ""
                Dim myOutletList As OutletList
                myOutletList = Nothing
                ' One call returns every location at once. The call sits inside the Try, so an
                ' exception thrown by GetAllLocation is logged and turned into a False result
                ' instead of reaching the caller.
                myResponse = myXilnexManager.GetAllLocation()
                ' Data is read only from an ok response; otherwise the list stays Nothing and the
                ' loop is skipped.
                If myResponse.ok = True Then myOutletList = myResponse.Data

                ' Besides a failed response, this also skips an ok response whose Data came back
                ' as Nothing. In both cases no procedure call is made and no progress line appears
                ' in the memo.
                If myOutletList IsNot Nothing Then
                    Dim iCount As Integer
                    ' iCount is the 1-based position shown in the progress text. It is used only
                    ' for the log line and is never sent to the database.
                    iCount = 1
                    ' Outlets are processed in the order the response lists them. If Outlets
                    ' itself is Nothing, the For Each throws, and the Catch returns False with
                    ' nothing written.
                    For Each myOutlet As Outlet In myOutletList.Outlets

                        ' Id and Name are passed on exactly as received. An empty or Nothing name
                        ' is not replaced or trimmed, so the procedure receives whatever the
                        ' service sent for that outlet.
                        Dim xilnexOutletID As String = myOutlet.Id
                        Dim xilnexOutletName As String = myOutlet.Name
                        ' Progress shows the position out of the total, for example [3/10].
                        DoAddLog($"Process start to insert or update location: ... {xilnexOutletName} [{iCount}/{myOutletList.Outlets.Count}]")
                        '------------------------------------------
                        'Insert data into table
                        'Write a procedure to insert for the new row, or update for existing row.
                        '------------------------------------------
                        Dim myCmd As SymeTra = New SymeTra("EXEC [pfSyncAcXilnexOutletMappingAddNewUpdateExists] @OutletId#s, @OutletDesc#s, @AcUserID#s")
                        ' Each SetParameter name matches one placeholder in the EXEC text above,
                        ' and the EXEC passes them to the procedure by position. Renaming a
                        ' placeholder means renaming the matching SetParameter call too, and
                        ' reordering them changes which procedure argument gets which value.
                        myCmd.SetParameter("OutletId", xilnexOutletID, True)
                        myCmd.SetParameter("OutletDesc", xilnexOutletName, True)
                        ' Every mapping row is written under the fixed user SMART.
                        myCmd.SetParameter("AcUserID", "SMART", True)
                        ' Runs once per outlet on the caller's connection, so ten outlets mean ten
                        ' separate executions. A failure on the fourth of ten outlets leaves the
                        ' first three written and skips the remaining six, because the exception
                        ' leaves the loop for the Catch.
                        myCmd.ExecuteNonQueryCommand(paramConnection)

                        ' Incremented only after the write succeeds, so the next progress line
                        ' shows the next position, for example [4/10] after [3/10] has completed.
                        iCount += 1
                    Next
                End If

            End If
        Catch ex As Exception
            ' Only ex.Message is logged, without the stack trace. The last progress line written
            ' before the error shows which outlet was being processed when it failed.
            isSuccess = False
            DoAddLog(String.Format("Error on [Download Xilnex Outlets] {0}", ex.Message))
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Download sales from Xilnex and store into Smart Acc
    ''' </summary>
    ''' 
    ''' <returns></returns>
    Public Function DownloadXilnexSales(paramXilnexStore As SmartXilnexStore, paramConnection As SqlConnection, paramAcDBConnection As AcDBConnection, ByRef paramAcCSMList As List(Of AcCSM_v2), ByRef strErrMsg As String) As Boolean
        ' Each enabled outlet is fetched and stored in its own transaction. Returns False if an
        ' outlet's inserts failed, and strErrMsg then carries that error's message.
        Dim isSuccess As Boolean = True
        'Basic
        Dim trans As SqlTransaction
        trans = Nothing
        ' Cleared on entry, so a message left over from an earlier call does not look like a
        ' failure of this run. Inside the run it is assigned only in the Catch of an outlet's
        ' batch.
        strErrMsg = ""

        ' The manager is created lazily from the store. An existing one is reused, so
        ' paramXilnexStore has no effect when the helper was built with a manager.
        If (myXilnexManager Is Nothing) Then myXilnexManager = New SmartXilnexManager(paramXilnexStore, paramConnection)

        ' Holds every enabled mapping row for the whole run. Its columns come from SELECT *, so
        ' each column name read below must exist in AcXilnexOutletMapping, or the DataRow indexer
        ' throws an ArgumentException that leaves the method.
        Dim storeOutletList As New DataTable
        ' Only outlets flagged 'Y' are synced. The mapping table is read once before the loop, so
        ' a flag changed during the run takes effect on the next run.
        Using da As New SqlDataAdapter("SELECT * FROM AcXilnexOutletMapping WHERE IsEnableSyncSales = 'Y'", paramConnection)
            ' Fill opens the connection when it is closed and closes it again afterwards, so the
            ' caller's connection keeps the state it had on entry. The rows are read in one pass
            ' before any outlet is processed.
            da.Fill(storeOutletList)
            ' DoEvents lets pending window messages run while this long method holds the calling
            ' thread.
            Application.DoEvents()
        End Using

        ' The query has no ORDER BY, so outlets come in whatever order the database returns them.
        ' Apart from the shared manager and the method-level variables declared above the loop,
        ' each pass works only with its own row, response and batch.
        For Each drOutlet As DataRow In storeOutletList.Rows
            ' The outlet ID is what SyncSales is asked for, and DoAddSyncLogToTable stores it as
            ' the AcLocationID of the pending log row. A NULL in this column becomes an empty
            ' string through ToString and is passed on as such.
            Dim xilnexOutletId As String = drOutlet("AcXilnexOutletId").ToString()
            Dim xilnexOutletName As String = drOutlet("AcXilnexOutletName").ToString()

            ' acCompanyID selects the company settings and the e-invoice client built at the start
            ' of the Try. A NULL company becomes an empty string and reaches both constructors
            ' that way, so any failure it causes is caught per outlet.
            Dim acCompanyID As String = drOutlet("AcCompanyID").ToString()
            Dim acLocationID As String = drOutlet("AcLocationID").ToString()

            ' A NULL timestamp becomes an empty string through ToString, and that empty string
            ' goes to SyncSales on an outlet's first sync.
            Dim lastSalesSyncTimeStamp As String = drOutlet("SalesLastSyncTimeStamp").ToString()

            ' Get value from Last TimeStamp
            DoAddLog($"Download Xilnex Sales for Location: (Xilnex Location ID: {xilnexOutletId}) task start: {Date.Now}")
            Dim myResponse As New GetSalesApiResponse
            ' The timestamp string read from the mapping row is handed over without parsing,
            ' exactly as stored. The call sits outside the Try, so an exception thrown by
            ' SyncSales leaves the method at once and the remaining outlets are not processed.
            myResponse = myXilnexManager.SyncSales(xilnexOutletId, lastSalesSyncTimeStamp)
            ' An outlet whose response is not ok, or carries no data, is skipped without a log
            ' row, and isSuccess is left unchanged.
            If myResponse.ok = True Then

                If myResponse.data IsNot Nothing Then
                    Dim myLastTimeStamp As String
                    With myResponse.data
                        Dim salesList As List(Of Sale) = myResponse.data.sales
                        ' This line sits outside the Try below. A response with data but no sales
                        ' list throws NullReferenceException straight out of the method, and the
                        ' remaining outlets are skipped.
                        Dim dataCount As Integer = salesList.Count

                        'Save to table
                        Dim logID As String = Guid.NewGuid.ToString()
                        ' The start of the logged window is the stored timestamp as read above,
                        ' and the end is the one the service returned with this batch.
                        Dim startTimeStamp As String = lastSalesSyncTimeStamp
                        ' lastTimestamp from this response is recorded as the end of the logged
                        ' window. In this method it reaches the database only through
                        ' DoAddSyncLogToTable and is not written to the mapping row.
                        Dim endTimeStamp As String = myResponse.data.lastTimestamp

                        ''Insert Log at here
                        DoAddSyncLogToTable(logID, xilnexOutletId, startTimeStamp, endTimeStamp, "SMART", paramConnection, False)

                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' Continue process to insert data to table
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                        Try
                            ' Company settings and the e-invoice client are built per outlet from
                            ' its company. A failure in either constructor fails only this outlet
                            ' and is logged.
                            Dim myAcCompSetting As SmartCompanySystemSetting = New SmartCompanySystemSetting(acCompanyID, paramConnection)
                            Dim myEInvRestClient As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(acCompanyID, paramAcDBConnection)
                            Dim currentDateTime As Date = Now
                            ' One StringBuilder per outlet collects the generated statements of
                            ' all its sales. For each sale the order is header, client, each line
                            ' followed by its price row, payments, then addresses, so every child
                            ' insert comes after the header insert that carries its ID.
                            Dim sbEInvCommand As System.Text.StringBuilder = New StringBuilder()

                            'Add Salesman List
                            Dim salesmanList As New List(Of String)

                            ''Loop thru the array list
                            For Each objXilnexSales As Sale In salesList
                                ' Every run gives each sale a new GUID, and the insert has no
                                ' existence check. Downloading the same sale twice therefore
                                ' stores two header rows with different IDs. Every client, line,
                                ' price, payment and address row of this sale points back to this
                                ' ID.
                                Dim acXilnexSalesID As String = Guid.NewGuid.ToString
                                'Xilnex Date time format
                                'dateTime: '2021-12-21T01:19:45.121Z',
                                'shipmentDateTime: '2021-12-21T01:19:45.121Z',
                                'businessDateTime: '2021-12-21T01:19:45.121Z',
                                Dim dateStringFormats As String() = {"yyyy-MM-ddTHH:mm:ss.fff'Z'", "yyyy-MM-ddTHH:mm:ss'Z'"}
                                ' Each parsed date starts at DateTime.MinValue. For shipment,
                                ' business and pickup times the insert below tests the source
                                ' string, not this value, to choose between the date and NULL.
                                ' Only orderDate is written as is, so it can carry MinValue.
                                Dim xilnexDateTime As DateTime = DateTime.MinValue
                                Dim xilnexDate As DateTime = DateTime.MinValue
                                Dim xilnexShipmentDateTime As DateTime = DateTime.MinValue
                                Dim xilnexBusinessDateTime As DateTime = DateTime.MinValue
                                Dim xilnexBusinessDate As DateTime = DateTime.MinValue
                                Dim xilnexPickupTime As DateTime = DateTime.MinValue

                                ' The check is for Nothing only. An empty string passes it and
                                ' then fails ParseExact with a FormatException, which fails this
                                ' outlet's whole batch in the same way as a malformed date.
                                If objXilnexSales.dateTime IsNot Nothing Then
                                    ' With AssumeUniversal and the Z quoted as a literal, the text
                                    ' is read as UTC and comes back converted to this machine's
                                    ' local time. On a UTC+8 machine, 01:19:45.121Z becomes
                                    ' 09:19:45.121, and a sale stamped 20:00Z falls on the next
                                    ' calendar day in xilnexDate. Only the two listed shapes
                                    ' parse: the fraction must have exactly three digits or be
                                    ' missing. A value such as 45.12Z throws a FormatException,
                                    ' which fails this outlet's whole batch.
                                    xilnexDateTime = DateTime.ParseExact(objXilnexSales.dateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    xilnexDate = xilnexDateTime.Date
                                End If

                                ' Uses the same two formats and the same UTC-to-local conversion
                                ' as the sale's dateTime. A shipment date in any other shape also
                                ' throws and fails the whole outlet.
                                If objXilnexSales.shipmentDateTime IsNot Nothing Then
                                    xilnexShipmentDateTime = DateTime.ParseExact(objXilnexSales.shipmentDateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                End If

                                ' businessDateTime is parsed the same way, and xilnexBusinessDate
                                ' keeps its local calendar day. On a UTC+8 machine a value of
                                ' 18:30Z therefore falls on the following local day, because 18:30
                                ' plus eight hours is 02:30.
                                If objXilnexSales.businessDateTime IsNot Nothing Then
                                    xilnexBusinessDateTime = DateTime.ParseExact(objXilnexSales.businessDateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    xilnexBusinessDate = xilnexBusinessDateTime.Date
                                End If

                                ' pickupTime follows the same parsing rule. It reaches the header
                                ' only when the source text is present; otherwise the insert below
                                ' writes NULL.
                                If objXilnexSales.pickupTime IsNot Nothing Then
                                    xilnexPickupTime = DateTime.ParseExact(objXilnexSales.pickupTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                End If

                                'Client
                                Dim salesId As String = objXilnexSales.id
                                ' clientId is the code used for the customer lookup below, and the
                                ' same raw value also goes to the header's clientId column
                                ' unchanged, whatever the lookup decides.
                                Dim clientId As String = objXilnexSales.clientId
                                Dim orderDate As Date
                                Dim orderTime As String
                                Dim recipientName As String = ""

                                ' salesPerson feeds salesmanList, which keeps one entry per
                                ' distinct value for the outlet. The same raw value is also copied
                                ' into the header's salesPerson column.
                                Dim salesPerson As String = objXilnexSales.salesPerson
                                Dim cashier As String = objXilnexSales.cashier

                                ' customerAcCode starts as the client ID and can be replaced by
                                ' CASH at two points: when the existence check finds no such
                                ' customer, and when the code is empty.
                                Dim customerAcCode As String = clientId
                                Dim customerName As String = recipientName

                                Dim apCustomer As AcCustomer
                                Dim strSQL As StringBuilder = New StringBuilder

                                'Use CASH customer when the customer does not exist
                                If SmartIntegrationLib.IsCustomerExists(customerAcCode, paramAcDBConnection) = False Then customerAcCode = "CASH"
                                ' Collects each distinct salesperson name once per outlet. A
                                ' missing name is also added, once, because List.Contains handles
                                ' Nothing.
                                If salesmanList.Contains(salesPerson) = False Then salesmanList.Add(salesPerson)

                                Dim paid As Decimal
                                Dim balance As Decimal
                                Dim term As String
                                Dim shippingRemark As String
                                Dim shipmentDateTime As String
                                Dim shippingStatus As String
                                Dim status As String
                                ''Order status (PENDING, RTS, IN TRANSIT, DELIVERY ORDER)
                                Dim paymentStatus As String
                                ''Payment status (PAID, PENDING)
                                Dim outlet As String
                                Dim confirmOutlet As String = ""
                                Dim remark As String
                                Dim salesType As String
                                Dim billDiscountAmount As Decimal
                                Dim taxPercentage As Decimal
                                Dim cost As Decimal
                                Dim profit As Decimal
                                Dim rounding As Decimal
                                Dim recipientContact As String = ""
                                Dim netAmount As Decimal
                                Dim grandTotal As Decimal
                                Dim gstTaxAmount As Decimal
                                Dim exchangeRate As Decimal
                                Dim foreignTotalAmount As Decimal
                                Dim currencyCode As String
                                Dim siteId As String
                                Dim shipmentProvider As String

                                Dim customFieldValue1 As String
                                Dim customFieldValue2 As String
                                Dim customFieldValue3 As String
                                Dim customFieldValue4 As String
                                Dim customFieldValue5 As String

                                Dim orderNo As String
                                Dim paxNumber As String
                                Dim orderSource As String
                                Dim deliveryType As String

                                Dim orderStatus As String
                                Dim outletId As String
                                Dim salesOrderNo As String
                                Dim trackingLink As String
                                Dim trackingNumber As String

                                Dim acXilnexSalesSyncLogID As String

                                Dim uniqueId As String

                                Dim blnDisableEInvItem As Boolean = False

                                Dim strCreateBy As String = "SMART"
                                Dim strXilnexSalesDateTime As String = ""
                                Dim strDocumentNo As String = ""
                                Dim blnIsRefund As Boolean = False
                                Dim strSalesQRCode As String = ""
                                Dim strClientCode As String = ""
                                Dim strAccountNoDeclaration As String = ""
                                Dim strTerminalId As String = "POS01"

                                Dim retAcCustomer As AcCustomer = Nothing
                                Dim strVoucherCode As String = ""
                                Dim strFullVoucherCode As String = ""
                                Dim blnUpdateVoucher As Boolean = True
                                Dim blnIsVoucher As Boolean = False

                                orderDate = xilnexDate
                                orderTime = ""

                                Dim strBalance As String = ""
                                Dim strRemark As String = ""
                                Dim strShippingRemark As String = ""


                                ' A second guard, so an empty code becomes CASH even if it passed
                                ' the existence check above.
                                customerAcCode = IIf(String.IsNullOrEmpty(customerAcCode), "CASH", customerAcCode)

                                ' AcCustomer is built from the possibly replaced code on the
                                ' caller's SqlConnection, while the existence check above used
                                ' paramAcDBConnection. The constructor runs inside the Try, so an
                                ' exception from it fails the whole outlet rather than only this
                                ' sale.
                                apCustomer = New AcCustomer(customerAcCode, paramConnection)


                                ' isRefund defaults to False and becomes True only in the
                                ' cancelled branch below. Any other status keeps it False.
                                Dim isRefund As Boolean = False
                                Dim strExtraDetail As String = ""
                                ' status is read through ToString, so a sale with no status throws
                                ' NullReferenceException and fails the outlet. paymentStatus is
                                ' read only when status is completed, because of AndAlso, and must
                                ' be present then. Both comparisons ignore case through ToLower.
                                If objXilnexSales.status.ToString.ToLower.Equals("completed") AndAlso objXilnexSales.paymentStatus.ToString.ToLower.Equals("paid") Then
                                    ' No action needed. proceed sales
                                    isRefund = False
                                ElseIf objXilnexSales.status.ToString.ToLower.Equals("cancelled") Then
                                    ' Current is cancel & refund so far, proceed as refund
                                    strExtraDetail = $"Refund-{salesId}"
                                    ' Only a cancelled status counts as a refund, and then the id
                                    ' 12345 becomes R-12345. A completed but unpaid sale and every
                                    ' other status go through the Else branch as ordinary sales.
                                    salesId = $"R-{salesId}"
                                    isRefund = True
                                Else
                                    isRefund = False

                                End If


                                ''Append into AcXilnexSalesM
                                Dim strSQLCommand As StringBuilder = New StringBuilder
                                ' Values go in through INSERT ... SELECT rather than VALUES. The
                                ' statement ends with a semicolon, so its script can sit directly
                                ' before the next generated statement in the outlet's batch.
                                strSQLCommand.AppendLine("INSERT INTO [AcXilnexSalesM] ")
                                strSQLCommand.AppendLine("([AcXilnexSalesMID], [salesId], [orderDate], [recipientName], [clientId], [clientName], ")
                                strSQLCommand.AppendLine("   [paid], [balance], [term], [cashier], [shippingRemark], [shipmentDateTime], [salesPerson], [shippingStatus], ")
                                strSQLCommand.AppendLine("   [status], [paymentStatus], [outlet], [confirmOutlet], [remark], [salesType], ")
                                strSQLCommand.AppendLine("   [discountPercentage], [billDiscountAmount], [taxPercentage], [cost], [profit], [rounding], ")
                                strSQLCommand.AppendLine("   [recipientContact], [netAmount], [grandTotal], [gstTaxAmount], ")
                                strSQLCommand.AppendLine("   [exchangeRate], [foreignTotalAmount], [currencyCode], [siteId], [reference], [shipmentProvider], [businessDateTime], ")
                                strSQLCommand.AppendLine("   [customFieldValue1], [customFieldValue2], [customFieldValue3], [customFieldValue4], [customFieldValue5], ")
                                strSQLCommand.AppendLine("   [orderNo], [paxNumber], [orderSource], [deliveryType], [pickupTime], [orderStatus], [outletId], [salesOrderNo], ")
                                strSQLCommand.AppendLine("   [trackingLink], [trackingNumber], [AcXilnexSalesSyncLogID], [CreateBy], [CreateDate], [EditBy], [EditDate], [Stamp]) ")
                                ' A SELECT with no FROM clause yields exactly one row, so each
                                ' generated header statement inserts one record.
                                strSQLCommand.AppendLine("SELECT ")
                                strSQLCommand.AppendLine("   @AcXilnexSalesMID#s, @salesId#n, @orderDate#t, @recipientName#s, @clientId#s, @clientName#s, ")
                                strSQLCommand.AppendLine("   @paid#n, @balance#n, @term#s, @cashier#s, @shippingRemark#s, @shipmentDateTime#t, @salesPerson#s, @shippingStatus#s,  ")
                                strSQLCommand.AppendLine("   @status#s, @paymentStatus#s, @outlet#s, @confirmOutlet#s, @remark#s, @salesType#s,  ")
                                strSQLCommand.AppendLine("   @discountPercentage#n, @billDiscountAmount#n, @taxPercentage#n, @cost#n, @profit#n, @rounding#n,  ")
                                strSQLCommand.AppendLine("   @recipientContact#s, @netAmount#n, @grandTotal#n, @gstTaxAmount#n,  ")
                                strSQLCommand.AppendLine("   @exchangeRate#n, @foreignTotalAmount#n, @currencyCode#s, @siteId#s, @reference#s, @shipmentProvider#s, @businessDateTime#t,  ")
                                strSQLCommand.AppendLine("   @customFieldValue1#s, @customFieldValue2#s, @customFieldValue3#s, @customFieldValue4#s, @customFieldValue5#s,  ")
                                strSQLCommand.AppendLine("   @orderNo#s, @paxNumber#s, @orderSource#s, @deliveryType#s, @pickupTime#t, @orderStatus#s, @outletId#s, @salesOrderNo#s,  ")
                                ' The audit columns are not parameters. CreateBy and EditBy are
                                ' the literal SMART, both dates come from GETDATE() on the
                                ' database server's clock, not this machine's, and Stamp starts at
                                ' 0.
                                strSQLCommand.AppendLine("   @trackingLink#s, @trackingNumber#s, @AcXilnexSalesSyncLogID#s, 'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                ' The command text is built fresh for every sale. The parameters
                                ' set below become part of a script through GenerateScript;
                                ' nothing is executed at this point.
                                Dim myAcCSMCmd As SymeTra = New SymeTra(strSQLCommand.ToString())
                                myAcCSMCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                myAcCSMCmd.SetParameter("salesId", objXilnexSales.id)
                                ' orderDate stores the full local date and time, not just the date
                                ' part. It is DateTime.MinValue when the sale had no dateTime.
                                myAcCSMCmd.SetParameter("orderDate", xilnexDateTime)

                                ' Text fields of the sale are passed straight through, with no
                                ' trimming, length check or empty-to-NULL handling in this method.
                                myAcCSMCmd.SetParameter("recipientName", objXilnexSales.recipientName, True)
                                myAcCSMCmd.SetParameter("clientId", objXilnexSales.clientId, True)
                                myAcCSMCmd.SetParameter("clientName", objXilnexSales.clientName, True)
                                ' Numeric amounts are passed as the sale carries them; none of
                                ' them is recomputed here from the lines or payments.
                                myAcCSMCmd.SetParameter("paid", objXilnexSales.paid)
                                myAcCSMCmd.SetParameter("balance", objXilnexSales.balance)
                                myAcCSMCmd.SetParameter("term", objXilnexSales.term, True)
                                myAcCSMCmd.SetParameter("cashier", objXilnexSales.cashier, True)
                                myAcCSMCmd.SetParameter("shippingRemark", objXilnexSales.shippingRemark, True)

                                ' An absent shipment date goes to the database as NULL. A present
                                ' one is stored as parsed, without the range check applied to
                                ' client and payment dates.
                                myAcCSMCmd.SetParameter("shipmentDateTime", IIf(Not objXilnexSales.shipmentDateTime Is Nothing, xilnexShipmentDateTime, DBNull.Value))

                                myAcCSMCmd.SetParameter("salesPerson", objXilnexSales.salesPerson, True)
                                myAcCSMCmd.SetParameter("shippingStatus", objXilnexSales.shippingStatus, True)

                                ' status and paymentStatus are stored in the service's own casing.
                                ' The branch above compared lowered copies, so Completed and
                                ' completed are treated alike there, yet each is stored as it
                                ' arrived.
                                myAcCSMCmd.SetParameter("status", objXilnexSales.status, True)
                                myAcCSMCmd.SetParameter("paymentStatus", objXilnexSales.paymentStatus, True)
                                ' outlet and confirmOutlet come from the sale itself, not from the
                                ' mapping row that selected this outlet, so they hold whatever the
                                ' service reports.
                                myAcCSMCmd.SetParameter("outlet", objXilnexSales.outlet, True)
                                myAcCSMCmd.SetParameter("confirmOutlet", objXilnexSales.confirmOutlet, True)
                                myAcCSMCmd.SetParameter("remark", objXilnexSales.remark, True)
                                myAcCSMCmd.SetParameter("salesType", objXilnexSales.salesType, True)
                                myAcCSMCmd.SetParameter("discountPercentage", objXilnexSales.discountPercentage)
                                myAcCSMCmd.SetParameter("billDiscountAmount", objXilnexSales.billDiscountAmount)
                                myAcCSMCmd.SetParameter("taxPercentage", objXilnexSales.taxPercentage)
                                myAcCSMCmd.SetParameter("cost", objXilnexSales.cost)
                                myAcCSMCmd.SetParameter("profit", objXilnexSales.profit)
                                myAcCSMCmd.SetParameter("rounding", objXilnexSales.rounding)
                                myAcCSMCmd.SetParameter("recipientContact", objXilnexSales.recipientContact, True)
                                myAcCSMCmd.SetParameter("netAmount", objXilnexSales.netAmount)
                                myAcCSMCmd.SetParameter("grandTotal", objXilnexSales.grandTotal)
                                myAcCSMCmd.SetParameter("gstTaxAmount", objXilnexSales.gstTaxAmount)
                                myAcCSMCmd.SetParameter("exchangeRate", objXilnexSales.exchangeRate)
                                myAcCSMCmd.SetParameter("foreignTotalAmount", objXilnexSales.foreignTotalAmount)
                                myAcCSMCmd.SetParameter("currencyCode", objXilnexSales.currencyCode, True)
                                myAcCSMCmd.SetParameter("siteId", objXilnexSales.siteId, True)
                                myAcCSMCmd.SetParameter("reference", objXilnexSales.reference, True)
                                myAcCSMCmd.SetParameter("shipmentProvider", objXilnexSales.shipmentProvider, True)

                                ' Same rule for the business date: NULL when absent, otherwise the
                                ' parsed local value.
                                myAcCSMCmd.SetParameter("businessDateTime", IIf(Not objXilnexSales.businessDateTime Is Nothing, xilnexBusinessDateTime, DBNull.Value))

                                myAcCSMCmd.SetParameter("customFieldValue1", objXilnexSales.customFieldValueOne, True)
                                myAcCSMCmd.SetParameter("customFieldValue2", objXilnexSales.customFieldValueTwo, True)
                                myAcCSMCmd.SetParameter("customFieldValue3", objXilnexSales.customFieldValueThree, True)
                                myAcCSMCmd.SetParameter("customFieldValue4", objXilnexSales.customFieldValueFour, True)
                                myAcCSMCmd.SetParameter("customFieldValue5", objXilnexSales.customFieldValueFive, True)

                                myAcCSMCmd.SetParameter("orderNo", objXilnexSales.orderNo, True)
                                myAcCSMCmd.SetParameter("paxNumber", objXilnexSales.paxNumber, True)
                                myAcCSMCmd.SetParameter("orderSource", objXilnexSales.orderSource, True)
                                myAcCSMCmd.SetParameter("deliveryType", objXilnexSales.deliveryType, True)
                                ' The pickup time follows the same NULL-when-absent rule.
                                myAcCSMCmd.SetParameter("pickupTime", IIf(Not objXilnexSales.pickupTime Is Nothing, xilnexPickupTime, DBNull.Value))

                                myAcCSMCmd.SetParameter("orderStatus", objXilnexSales.orderStatus, True)
                                myAcCSMCmd.SetParameter("outletId", objXilnexSales.outletId, True)
                                myAcCSMCmd.SetParameter("salesOrderNo", objXilnexSales.salesOrderNo, True)
                                myAcCSMCmd.SetParameter("trackingLink", objXilnexSales.trackingLink, True)
                                myAcCSMCmd.SetParameter("trackingNumber", objXilnexSales.trackingNumber, True)
                                ' Every header in this batch carries the same logID, which names
                                ' the pending log row written before the Try. That log row is
                                ' written outside the transaction, so when the batch rolls back it
                                ' stays with no headers pointing to it.
                                myAcCSMCmd.SetParameter("AcXilnexSalesSyncLogID", logID, True)
                                ' This only appends to the batch. Nothing reaches the database
                                ' until the whole outlet's script executes after the sales loop.
                                sbEInvCommand.AppendLine(myAcCSMCmd.GenerateScript(False))
                                'End of Append into AcXilnexSalesM


                                Dim myClient As Client = objXilnexSales.client
                                ' The client row is optional. A sale without a client object gets
                                ' no AcXilnexSalesClient row.
                                If myClient IsNot Nothing Then
                                    ' MinValue stays in place when the client has no shipping
                                    ' date. The IIf below then writes NULL, because its Nothing
                                    ' test fails first.
                                    Dim xilnexShippingDateTime As DateTime = DateTime.MinValue
                                    If myClient.shippingDateTime IsNot Nothing Then
                                        ' A shipping date in any other shape throws here and fails
                                        ' the outlet before the range check below can turn it into
                                        ' NULL.
                                        xilnexShippingDateTime = DateTime.ParseExact(myClient.shippingDateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    ' Same INSERT ... SELECT shape as the header. The client row
                                    ' repeats the header's generated ID and adds contact, billing
                                    ' and shipping details for the sale.
                                    Dim strSqlClient As StringBuilder = New Text.StringBuilder
                                    strSqlClient.AppendLine(" INSERT INTO [AcXilnexSalesClient] (")
                                    strSqlClient.AppendLine(" [AcXilnexSalesMID],[ClientId],[ClientName],[email],[contactNo],[alternateContactNo], ")
                                    strSqlClient.AppendLine(" [clientCode],[recipientContact],[recipientName],[billingRemark],[shippingRemark],[shippingDateTime], ")
                                    strSqlClient.AppendLine(" [clienttype],[paymentTerms],[individualDiscount], ")
                                    strSqlClient.AppendLine(" [IsoPerformDate],[PerformDate],[PerformTime],[DateTimePerformDate],[PerformDateTime2],[PerformDateTime], ")
                                    strSqlClient.AppendLine(" [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])")
                                    strSqlClient.AppendLine(" SELECT ")
                                    strSqlClient.AppendLine(" 	@AcXilnexSalesMID#s, @ClientId#s, @ClientName#s, @email#s, @contactNo#s, @alternateContactNo#s,  ")
                                    strSqlClient.AppendLine(" 	@clientCode#s, @recipientContact#s, @recipientName#s, @billingRemark#s, @shippingRemark#s, @shippingDateTime#t,  ")
                                    strSqlClient.AppendLine(" 	@clienttype#s, @paymentTerms#n, @individualDiscount#n,  ")
                                    strSqlClient.AppendLine(" 	@IsoPerformDate#s, @PerformDate#s, @PerformTime#s, @DateTimePerformDate#s, @PerformDateTime2#s, @PerformDateTime#s,  ")
                                    strSqlClient.AppendLine(" 	'SMART', GETDATE(), 'SMART', GETDATE(), 0;  ")

                                    Dim myAcCSMInfoCmd As SymeTra = New SymeTra(strSqlClient.ToString())
                                    myAcCSMInfoCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    ' ClientId here is the client object's own id, separate from
                                    ' the sale's clientId copied into the header. Both are copied
                                    ' exactly as received.
                                    myAcCSMInfoCmd.SetParameter("ClientId", myClient.id)
                                    myAcCSMInfoCmd.SetParameter("ClientName", myClient.name, True)
                                    myAcCSMInfoCmd.SetParameter("email", myClient.email, True)
                                    myAcCSMInfoCmd.SetParameter("contactNo", myClient.contactNo, True)
                                    myAcCSMInfoCmd.SetParameter("alternateContactNo", myClient.alternateContactNo, True)
                                    myAcCSMInfoCmd.SetParameter("clientCode", myClient.clientCode, True)
                                    myAcCSMInfoCmd.SetParameter("recipientContact", myClient.recipientContact, True)
                                    myAcCSMInfoCmd.SetParameter("recipientName", myClient.recipientName, True)
                                    myAcCSMInfoCmd.SetParameter("billingRemark", myClient.billingRemark, True)
                                    myAcCSMInfoCmd.SetParameter("shippingRemark", myClient.shippingRemark, True)
                                    ' The client shipping date becomes NULL when it is absent or
                                    ' outside the SQL datetime range.
                                    myAcCSMInfoCmd.SetParameter("shippingDateTime", IIf(Not myClient.shippingDateTime Is Nothing AndAlso IsValidSqlDateTime(xilnexShippingDateTime) = True, xilnexShippingDateTime, DBNull.Value))

                                    ' The client's type lands in the clienttype column. The
                                    ' lowercase placeholder name in the text above must match the
                                    ' name given to SetParameter.
                                    myAcCSMInfoCmd.SetParameter("clienttype", myClient.type, True)
                                    myAcCSMInfoCmd.SetParameter("paymentTerms", myClient.paymentTerms)
                                    myAcCSMInfoCmd.SetParameter("individualDiscount", myClient.individualDiscount)

                                    ' The six Perform fields come as a group: all are copied when
                                    ' IsoShippingDateTime is present, and all are NULL otherwise.
                                    If Not myClient.IsoShippingDateTime Is Nothing Then
                                        ' The six Perform values are copied as text fields. None
                                        ' of them is parsed or range-checked, unlike the client's
                                        ' shippingDateTime.
                                        myAcCSMInfoCmd.SetParameter("IsoPerformDate", myClient.IsoShippingDateTime.IsoPerformDate, True)
                                        myAcCSMInfoCmd.SetParameter("PerformDate", myClient.IsoShippingDateTime.PerformDate, True)
                                        myAcCSMInfoCmd.SetParameter("PerformTime", myClient.IsoShippingDateTime.PerformTime, True)
                                        myAcCSMInfoCmd.SetParameter("DateTimePerformDate", myClient.IsoShippingDateTime.DateTimePerformDate, True)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime2", myClient.IsoShippingDateTime.PerformDateTime2, True)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime", myClient.IsoShippingDateTime.PerformDateTime, True)

                                    Else
                                        myAcCSMInfoCmd.SetParameter("IsoPerformDate", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformDate", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformTime", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("DateTimePerformDate", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime2", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime", DBNull.Value)
                                    End If

                                    ' The script is kept in a variable so its length can be tested
                                    ' before it joins the outlet batch.
                                    Dim strCSMClientScript As String = myAcCSMInfoCmd.GenerateScript(False)
                                    ' Appended only when the generated script is non-empty.
                                    If strCSMClientScript.Length > 0 Then sbEInvCommand.AppendLine(strCSMClientScript)
                                End If


                                ''Append into AcXilnexSalesD
                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                ''Loop one by one item
                                Dim intItemNo As Integer = 0
                                ' AccountNoSales is read from the company settings loaded once for
                                ' this outlet at the start of the Try; this read repeats for every
                                ' sale.
                                Dim strAcSalesmanID As String = myAcCompSetting.AccountNoSales
                                ' items must not be Nothing, because For Each over Nothing throws
                                ' NullReferenceException and fails the outlet. An empty list
                                ' simply gives a sale with no lines.
                                For Each item As Item In objXilnexSales.items
                                    ' intItemNo counts the lines of the current sale from 1. It is
                                    ' set back to 0 before the payment loop and again to 0 at the
                                    ' start of the next sale.
                                    intItemNo += 1

                                    Dim itemCode As String = item.itemCode
                                    Dim itemDesc As String = item.itemName
                                    ' For item code A1 and name Tea, itemDetail reads (A1) Tea. A
                                    ' Nothing code or name concatenates as an empty string, so
                                    ' (A1) with a trailing space remains.
                                    Dim itemDetail As String = "(" & itemCode & ") " & itemDesc
                                    ' Refund lines get a negated quantity, so 3 becomes -3.
                                    ' Ordinary sales keep the sign they arrived with.
                                    Dim quantity As Decimal = IIf(isRefund = True, item.quantity * (-1), item.quantity)
                                    Dim cost_Inc_GST As Decimal
                                    Dim sales_ex_GST As Decimal
                                    Dim sales_Inc_GST As Decimal

                                    Dim unitPrice As Decimal = item.unitPrice
                                    Dim discountPercentage As Decimal = item.discountPercentage

                                    ' Combines the line's own discount with its share of the bill
                                    ' discount, for example 2.00 + 0.50 = 2.50.
                                    Dim discountAmount As Decimal = item.discountAmount + item.totalBillLevelDiscountAmount

                                    Dim gstInclusive As String = SmartLib.ConvertBooleanToYN(item.gstInclusive)
                                    Dim gstAmount As Decimal = item.gstAmount


                                    Dim totalAmount As Decimal
                                    Dim strRemark1 As String = ""
                                    Dim itemRemark As String


                                    Dim uom As String = ""
                                    Dim salesDate As String = ""


                                    Dim blnConvToLocal As Boolean = False

                                    '''' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                    ''Insert record into AcXilnexSalesD Table
                                    Dim sbAcCSDSql As StringBuilder = New StringBuilder

                                    ' The detail insert lists its columns in the same order as the
                                    ' SELECT values below. Adding a column means adding it to both
                                    ' lists and setting a parameter of the same name.
                                    sbAcCSDSql.AppendLine(" INSERT INTO [AcXilnexSalesD]")
                                    sbAcCSDSql.AppendLine(" ([AcXilnexSalesMID],[AcXilnexSalesDID],[salesId],[salesDate],[itemId],[itemCode],[alternateLookup],")
                                    sbAcCSDSql.AppendLine(" [itemName],[itemType],[model],[itemdesc],[brand],[unitPrice],[quantity],[profit],[cost],")
                                    sbAcCSDSql.AppendLine(" [advanceDiscount],[discountPercentage],[instoreOutlet],")
                                    sbAcCSDSql.AppendLine(" [uniqueId],[matrixId],[matrixBarcode],[matrixX],[matrixY],[salesPerson],")
                                    sbAcCSDSql.AppendLine(" [subtotal],[taxCode],[gstPercentage],[gstAmount],[gstInclusive],[enterPrice],")
                                    sbAcCSDSql.AppendLine(" [scanCode],[remark],[deliveryQuantity],[discountAmount],[category],")
                                    sbAcCSDSql.AppendLine(" [pcid],[salesType],[promoGroup],[businessDateTime],[voucherNumber],")
                                    sbAcCSDSql.AppendLine(" [customValue01],[customValue02],[customValue03],[customValue04],[customValue05],")
                                    sbAcCSDSql.AppendLine(" [customValue06],[customValue07],[customValue08],[customValue09],[customValue10],")
                                    sbAcCSDSql.AppendLine(" [customValue11],[customValue12],[customValue13],[customValue14],[customValue15],")
                                    sbAcCSDSql.AppendLine(" [discountRemark],[totalTaxAmount],[isServiceCharge],[isPrint],[isFOC],")
                                    sbAcCSDSql.AppendLine(" [serviceChargePercentage],[stockType],[orderSource],[deliveryType],[totalBillLevelDiscountAmount],")
                                    sbAcCSDSql.AppendLine(" [salesitemSubsalesType],[subItems],[CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])")
                                    sbAcCSDSql.AppendLine(" SELECT")
                                    sbAcCSDSql.AppendLine(" 	@AcXilnexSalesMID#s, @AcXilnexSalesDID#s, @salesId#n, @salesDate#t, @itemId#n, @itemCode#s, @alternateLookup#s, ")
                                    sbAcCSDSql.AppendLine(" 	@itemName#s, @itemType#s, @model#s, @itemdesc#s, @brand#s, @unitPrice#n, @quantity#n, @profit#n, @cost#n, ")
                                    sbAcCSDSql.AppendLine(" 	@advanceDiscount#s, @discountPercentage#n, @instoreOutlet#s, ")
                                    sbAcCSDSql.AppendLine(" 	@uniqueId#s, @matrixId#s, @matrixBarcode#s, @matrixX#s, @matrixY#s, @salesPerson#s, ")
                                    sbAcCSDSql.AppendLine(" 	@subtotal#n, @taxCode#s, @gstPercentage#n, @gstAmount#n, @gstInclusive#s, @enterPrice#n, ")
                                    sbAcCSDSql.AppendLine(" 	@scanCode#s, @remark#s, @deliveryQuantity#n, @discountAmount#n, @category#s, ")
                                    sbAcCSDSql.AppendLine(" 	@pcid#s, @salesType#s, @promoGroup#s, @businessDateTime#t, @voucherNumber#s, ")
                                    sbAcCSDSql.AppendLine(" 	@customValue01#s, @customValue02#s, @customValue03#s, @customValue04#s, @customValue05#s, ")
                                    sbAcCSDSql.AppendLine(" 	@customValue06#s, @customValue07#s, @customValue08#s, @customValue09#s, @customValue10#s, ")
                                    sbAcCSDSql.AppendLine(" 	@customValue11#s, @customValue12#s, @customValue13#s, @customValue14#s, @customValue15#s, ")
                                    sbAcCSDSql.AppendLine(" 	@discountRemark#s, @totalTaxAmount#n, @isServiceCharge#s, @isPrint#s, @isFOC#s, ")
                                    sbAcCSDSql.AppendLine(" 	@serviceChargePercentage#n, @stockType#s, @orderSource#s, @deliveryType#s, @totalBillLevelDiscountAmount#n, ")
                                    sbAcCSDSql.AppendLine(" 	@salesitemSubsalesType#s, @subItems#s, ")
                                    sbAcCSDSql.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                    ' One command per line. Its script joins the outlet batch
                                    ' right after the header and client statements of the same
                                    ' sale, and before that line's price row.
                                    Dim itemcmd As SymeTra = New SymeTra(sbAcCSDSql.ToString())

                                    ' Links this line to the price row written for it below.
                                    Dim strCurAcXilnexSalesDID = Guid.NewGuid.ToString()

                                    itemcmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    itemcmd.SetParameter("AcXilnexSalesDID", strCurAcXilnexSalesDID, True)
                                    ' The salesId column of a detail row holds the line's own id
                                    ' from the service, not the sale id stored in the header.
                                    itemcmd.SetParameter("salesId", item.id)
                                    ' salesDate goes in as the raw text received. Unlike the
                                    ' header dates it is not parsed, so no conversion to local
                                    ' time happens for it.
                                    itemcmd.SetParameter("salesDate", item.salesDate, True)
                                    itemcmd.SetParameter("itemId", item.itemId)
                                    itemcmd.SetParameter("itemCode", item.itemCode, True)
                                    itemcmd.SetParameter("alternateLookup", item.alternateLookup, True)
                                    itemcmd.SetParameter("itemName", item.itemName, True)
                                    itemcmd.SetParameter("itemType", item.itemType, True)
                                    itemcmd.SetParameter("model", item.model, True)
                                    itemcmd.SetParameter("itemdesc", item.description, True)
                                    itemcmd.SetParameter("brand", item.brand, True)
                                    itemcmd.SetParameter("unitPrice", item.unitPrice)
                                    itemcmd.SetParameter("quantity", item.quantity)
                                    itemcmd.SetParameter("profit", item.profit)
                                    itemcmd.SetParameter("cost", item.cost)

                                    itemcmd.SetParameter("advanceDiscount", item.advanceDiscount, True)
                                    itemcmd.SetParameter("discountPercentage", item.discountPercentage)
                                    itemcmd.SetParameter("instoreOutlet", item.instoreOutlet, True)
                                    itemcmd.SetParameter("uniqueId", item.uniqueId, True)
                                    itemcmd.SetParameter("matrixId", item.matrixId, True)
                                    itemcmd.SetParameter("matrixBarcode", item.matrixBarcode, True)
                                    itemcmd.SetParameter("matrixX", item.matrixX, True)
                                    itemcmd.SetParameter("matrixY", item.matrixY, True)
                                    itemcmd.SetParameter("salesPerson", item.salesPerson, True)
                                    itemcmd.SetParameter("subtotal", item.subtotal)
                                    itemcmd.SetParameter("taxCode", item.taxCode, True)
                                    itemcmd.SetParameter("gstPercentage", item.gstPercentage)
                                    itemcmd.SetParameter("gstAmount", item.gstAmount)
                                    itemcmd.SetParameter("gstInclusive", SmartLib.ConvertBooleanToYN(item.gstInclusive), True)
                                    itemcmd.SetParameter("enterPrice", item.enterPrice)
                                    itemcmd.SetParameter("scanCode", item.scanCode, True)
                                    itemcmd.SetParameter("remark", item.remark, True)
                                    itemcmd.SetParameter("deliveryQuantity", item.deliveryQuantity)
                                    itemcmd.SetParameter("discountAmount", item.discountAmount)
                                    itemcmd.SetParameter("category", item.category, True)
                                    itemcmd.SetParameter("pcid", item.pcid, True)
                                    itemcmd.SetParameter("salesType", item.salesType, True)
                                    itemcmd.SetParameter("promoGroup", item.promoGroup, True)
                                    ' The line's businessDateTime is also passed as raw text, so
                                    ' it keeps the service's own form, while the header's business
                                    ' date is stored as the converted local value.
                                    itemcmd.SetParameter("businessDateTime", item.businessDateTime, True)
                                    itemcmd.SetParameter("voucherNumber", item.voucherNumber, True)

                                    itemcmd.SetParameter("customValue01", item.customValueOne, True)
                                    itemcmd.SetParameter("customValue02", item.customValueTwo, True)
                                    itemcmd.SetParameter("customValue03", item.customValueThree, True)
                                    itemcmd.SetParameter("customValue04", item.customValueFour, True)
                                    itemcmd.SetParameter("customValue05", item.customValueFive, True)
                                    itemcmd.SetParameter("customValue06", item.customValueSix, True)
                                    itemcmd.SetParameter("customValue07", item.customValueSeven, True)
                                    itemcmd.SetParameter("customValue08", item.customValueEight, True)
                                    itemcmd.SetParameter("customValue09", item.customValueNine, True)
                                    itemcmd.SetParameter("customValue10", item.customValueTen, True)
                                    itemcmd.SetParameter("customValue11", item.customValueEleven, True)
                                    itemcmd.SetParameter("customValue12", item.customValueTwelve, True)
                                    itemcmd.SetParameter("customValue13", item.customValueThirteen, True)
                                    itemcmd.SetParameter("customValue14", item.customValueFourteen, True)
                                    itemcmd.SetParameter("customValue15", item.customValueFifteen, True)

                                    itemcmd.SetParameter("discountRemark", item.discountRemark, True)
                                    itemcmd.SetParameter("totalTaxAmount", item.totalTaxAmount)
                                    ' Each flag goes through ConvertBooleanToYN before storage,
                                    ' the same helper used for gstInclusive above. isFOC takes its
                                    ' value from the item's foc field.
                                    itemcmd.SetParameter("isServiceCharge", SmartLib.ConvertBooleanToYN(item.isServiceCharge), True)
                                    itemcmd.SetParameter("isPrint", SmartLib.ConvertBooleanToYN(item.isPrint), True)
                                    itemcmd.SetParameter("isFOC", SmartLib.ConvertBooleanToYN(item.foc), True)
                                    itemcmd.SetParameter("serviceChargePercentage", item.serviceChargePercentage)
                                    itemcmd.SetParameter("stockType", item.stockType, True)
                                    itemcmd.SetParameter("orderSource", item.orderSource, True)
                                    itemcmd.SetParameter("deliveryType", item.deliveryType, True)
                                    ' The bill-level share of the discount is stored in its own
                                    ' column, apart from the line's own discountAmount.
                                    itemcmd.SetParameter("totalBillLevelDiscountAmount", item.totalBillLevelDiscountAmount)

                                    ''Optional
                                    itemcmd.SetParameter("salesitemSubsalesType", DBNull.Value)
                                    ' Both columns are always written as NULL.
                                    itemcmd.SetParameter("subItems", DBNull.Value)

                                    ''Generate the script
                                    sbEInvCommand.AppendLine(itemcmd.GenerateScript(False))

                                    Dim pSchemes As PriceSchemes
                                    ' priceSchemes must not be Nothing, because its fields are
                                    ' read directly below.
                                    pSchemes = item.priceSchemes
                                    ' A fresh price-row ID per line. Nothing else in the batch
                                    ' refers to it.
                                    Dim acXilnexSalesDPriceID As String = Guid.NewGuid.ToString
                                    Dim sbAcCSDPriceSql As StringBuilder = New StringBuilder
                                    sbAcCSDPriceSql.AppendLine(" INSERT INTO [AcXilnexSalesDPrice] ( ")
                                    ' The price ID column is spelled AcXilnextSalesDPriceID in the
                                    ' column list, in the placeholder and in the SetParameter name
                                    ' below. All three must keep the same spelling for the value
                                    ' to reach the column.
                                    sbAcCSDPriceSql.AppendLine("    [AcXilnexSalesMID],[AcXilnexSalesDID],[AcXilnextSalesDPriceID], ")
                                    sbAcCSDPriceSql.AppendLine("    [manufacturerPrice],[salePrice],[employeePrice],[wholesalePrice],[customPrice],[webPrice],[webDealerPrice],[cost], ")
                                    sbAcCSDPriceSql.AppendLine("    [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])  ")
                                    sbAcCSDPriceSql.AppendLine(" SELECT")
                                    sbAcCSDPriceSql.AppendLine("    @AcXilnexSalesMID#s, @AcXilnexSalesDID#s, @AcXilnextSalesDPriceID#s, ")
                                    sbAcCSDPriceSql.AppendLine("    @manufacturerPrice#n, @salePrice#n, @employeePrice#n, @wholesalePrice#n, @customPrice#n, @webPrice#n, @webDealerPrice#n, @cost#n, ")
                                    sbAcCSDPriceSql.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0 ")
                                    Dim myPriceCommand As SymeTra = New SymeTra(sbAcCSDPriceSql.ToString())
                                    myPriceCommand.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    myPriceCommand.SetParameter("AcXilnexSalesDID", strCurAcXilnexSalesDID, True)
                                    myPriceCommand.SetParameter("AcXilnextSalesDPriceID", acXilnexSalesDPriceID, True)
                                    ' All eight price figures come from the item's priceSchemes
                                    ' object as received, with no rounding or conversion.
                                    myPriceCommand.SetParameter("manufacturerPrice", pSchemes.manufacturerPrice)
                                    myPriceCommand.SetParameter("salePrice", pSchemes.salePrice)
                                    myPriceCommand.SetParameter("employeePrice", pSchemes.employeePrice)
                                    myPriceCommand.SetParameter("wholesalePrice", pSchemes.wholesalePrice)
                                    myPriceCommand.SetParameter("customPrice", pSchemes.customPrice)
                                    myPriceCommand.SetParameter("webPrice", pSchemes.webPrice)
                                    myPriceCommand.SetParameter("webDealerPrice", pSchemes.webDealerPrice)
                                    myPriceCommand.SetParameter("cost", pSchemes.cost)
                                    sbEInvCommand.AppendLine(myPriceCommand.GenerateScript(False))

                                Next


                                'Loop thru the collection of record
                                intItemNo = 0
                                ' collection must not be Nothing either, for the same reason as
                                ' items.
                                For Each itemCollection As POCO.Collection In objXilnexSales.collection
                                    Dim amount As Decimal

                                    'various date convert
                                    Dim xilnexPaymentDate As DateTime = DateTime.MinValue
                                    Dim xilnexCollectionBusinessDate As DateTime = DateTime.MinValue
                                    Dim xilnexUsedDate As DateTime = DateTime.MinValue

                                    ' Payment dates use the same two formats and UTC-to-local
                                    ' conversion as the sale dates. A value in any other shape
                                    ' throws here and fails the outlet before the range check
                                    ' below can turn it into NULL.
                                    If itemCollection.paymentDate IsNot Nothing Then
                                        xilnexPaymentDate = DateTime.ParseExact(itemCollection.paymentDate, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    If itemCollection.businessDate IsNot Nothing Then
                                        xilnexCollectionBusinessDate = DateTime.ParseExact(itemCollection.businessDate, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    If itemCollection.usedDate IsNot Nothing Then
                                        xilnexUsedDate = DateTime.ParseExact(itemCollection.usedDate, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    Dim method As String = itemCollection.method
                                    Dim cardType As String = itemCollection.cardType
                                    Dim reference As String = itemCollection.reference

                                    ' Length is read straight away, so a payment with no reference
                                    ' throws and fails the outlet. A longer value is cut to its
                                    ' first 50 characters in this local copy, so 60 characters
                                    ' become 50.
                                    If reference.Length > 50 Then reference = reference.Substring(0, 50)

                                    Dim paymentid As String = String.Empty

                                    Dim paymentAmount As Decimal = 0
                                    ' Convert.ToDecimal parses with the current culture. An empty
                                    ' or missing amount leaves 0.
                                    If Not String.IsNullOrEmpty(itemCollection.amount) Then paymentAmount = Convert.ToDecimal(itemCollection.amount)

                                    'Insert into table
                                    Dim sbAcSalesCollection As StringBuilder = New StringBuilder
                                    ' One payment row per collection entry. The statement uses the
                                    ' same INSERT ... SELECT form as the others and joins the
                                    ' batch after all of the sale's lines.
                                    sbAcSalesCollection.AppendLine(" INSERT INTO [AcXilnexSalesCollection] ( ")
                                    sbAcSalesCollection.AppendLine(" [AcXilnexSalesMID],[AcXilnexSalesCollectionID],[amount],[reference],[method],[paymentid],")
                                    sbAcSalesCollection.AppendLine(" [clientID],[invoiceID],[outlet],[availableBalance],[remarks],[salesOrderId],")
                                    sbAcSalesCollection.AppendLine(" [isDeposit],[cardType],[paymentDate],[isVoid],[creditCardRate],[siteId],")
                                    sbAcSalesCollection.AppendLine(" [cardAppCode],[collectionStatus],[receivedBy],[cardExpiry],[traceNumber],[remark],")
                                    sbAcSalesCollection.AppendLine(" [tenderAmount],[changeAmount],[declarationSessionId],[eodLogId],[cardType2],[cardType3],")
                                    sbAcSalesCollection.AppendLine(" [businessDate],[internalReferenceId],[usedDate],[prepaidCardNumber],[prepaidReferenceNumber],[exchangeRate],")
                                    sbAcSalesCollection.AppendLine(" [currencyCode],[foreignAmount],[foreignGain],[cardLookup],[receivedByCashierName],")
                                    sbAcSalesCollection.AppendLine(" [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])")

                                    sbAcSalesCollection.AppendLine(" SELECT ")
                                    ' paymentid receives the collection entry's own id, which is
                                    ' set below from itemCollection.id.
                                    sbAcSalesCollection.AppendLine(" 	@AcXilnexSalesMID#s, @AcXilnexSalesCollectionID#s, @amount#n, @reference#s, @method#s, @paymentid#n, ")
                                    sbAcSalesCollection.AppendLine(" 	@clientID#s, @invoiceID#n, @outlet#s, @availableBalance#n, @remarks#s, @salesOrderId#s, ")
                                    sbAcSalesCollection.AppendLine(" 	@isDeposit#s, @cardType#s, @paymentDate#t, @isVoid#s, @creditCardRate#n, @siteId#n, ")
                                    sbAcSalesCollection.AppendLine(" 	@cardAppCode#s, @collectionStatus#s, @receivedBy#s, @cardExpiry#s, @traceNumber#s, @remark#s, ")
                                    sbAcSalesCollection.AppendLine(" 	@tenderAmount#n, @changeAmount#n, @declarationSessionId#s, @eodLogId#s, @cardType2#s, @cardType3#s, ")
                                    sbAcSalesCollection.AppendLine(" 	@businessDate#t, @internalReferenceId#s, @usedDate#t, @prepaidCardNumber#s, @prepaidReferenceNumber#s, @exchangeRate#n, ")
                                    sbAcSalesCollection.AppendLine(" 	@currencyCode#s, @foreignAmount#n, @foreignGain#s, @cardLookup#s, @receivedByCashierName#s, ")
                                    sbAcSalesCollection.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")

                                    Dim itemSalesCollectioncmd As SymeTra = New SymeTra(sbAcSalesCollection.ToString())
                                    itemSalesCollectioncmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    ' The payment row's ID is generated inline and not kept in a
                                    ' variable, so nothing else in the batch refers to it.
                                    itemSalesCollectioncmd.SetParameter("AcXilnexSalesCollectionID", Guid.NewGuid.ToString, True)
                                    ' amount goes to the database as the text received, separately
                                    ' from the conversion to paymentAmount above.
                                    itemSalesCollectioncmd.SetParameter("amount", itemCollection.amount)
                                    itemSalesCollectioncmd.SetParameter("reference", itemCollection.reference, True)
                                    itemSalesCollectioncmd.SetParameter("method", itemCollection.method, True)
                                    itemSalesCollectioncmd.SetParameter("paymentid", itemCollection.id)
                                    itemSalesCollectioncmd.SetParameter("clientID", itemCollection.clientID, True)
                                    itemSalesCollectioncmd.SetParameter("invoiceID", itemCollection.invoiceID, True)
                                    itemSalesCollectioncmd.SetParameter("outlet", itemCollection.outlet, True)
                                    itemSalesCollectioncmd.SetParameter("availableBalance", itemCollection.availableBalance)
                                    itemSalesCollectioncmd.SetParameter("remarks", itemCollection.remarks, True)
                                    itemSalesCollectioncmd.SetParameter("salesOrderId", itemCollection.salesOrderId, True)
                                    ' isDeposit is stored in Y/N form through ConvertBooleanToYN;
                                    ' isVoid below is converted the same way.
                                    itemSalesCollectioncmd.SetParameter("isDeposit", SmartLib.ConvertBooleanToYN(itemCollection.isDeposit), True)
                                    itemSalesCollectioncmd.SetParameter("cardType", itemCollection.cardType, True)
                                    ' The payment date is NULL when absent or outside the SQL
                                    ' datetime range.
                                    itemSalesCollectioncmd.SetParameter("paymentDate", IIf(Not itemCollection.paymentDate Is Nothing AndAlso IsValidSqlDateTime(xilnexPaymentDate) = True, xilnexPaymentDate, DBNull.Value))

                                    itemSalesCollectioncmd.SetParameter("isVoid", SmartLib.ConvertBooleanToYN(itemCollection.isVoid), True)
                                    itemSalesCollectioncmd.SetParameter("creditCardRate", itemCollection.creditCardRate)
                                    itemSalesCollectioncmd.SetParameter("siteId", itemCollection.siteId)
                                    itemSalesCollectioncmd.SetParameter("cardAppCode", itemCollection.cardAppCode, True)
                                    ' collectionStatus is filled from the entry's status field,
                                    ' and changeAmount further down from its change field, so the
                                    ' column names differ from the source names.
                                    itemSalesCollectioncmd.SetParameter("collectionStatus", itemCollection.status, True)
                                    itemSalesCollectioncmd.SetParameter("receivedBy", itemCollection.receivedBy, True)
                                    itemSalesCollectioncmd.SetParameter("cardExpiry", itemCollection.cardExpiry, True)
                                    itemSalesCollectioncmd.SetParameter("traceNumber", itemCollection.traceNumber, True)
                                    itemSalesCollectioncmd.SetParameter("remark", itemCollection.remark, True)
                                    itemSalesCollectioncmd.SetParameter("tenderAmount", itemCollection.tenderAmount)
                                    itemSalesCollectioncmd.SetParameter("changeAmount", itemCollection.change)
                                    itemSalesCollectioncmd.SetParameter("declarationSessionId", itemCollection.declarationSessionId, True)
                                    itemSalesCollectioncmd.SetParameter("eodLogId", itemCollection.eodLogId, True)
                                    itemSalesCollectioncmd.SetParameter("cardType2", itemCollection.cardType2, True)
                                    itemSalesCollectioncmd.SetParameter("cardType3", itemCollection.cardType3, True)
                                    ' The business date follows the same rule.
                                    itemSalesCollectioncmd.SetParameter("businessDate", IIf(Not itemCollection.businessDate Is Nothing AndAlso IsValidSqlDateTime(xilnexCollectionBusinessDate) = True, xilnexCollectionBusinessDate, DBNull.Value))

                                    itemSalesCollectioncmd.SetParameter("internalReferenceId", itemCollection.internalReferenceId, True)
                                    ' The used date follows the same rule.
                                    itemSalesCollectioncmd.SetParameter("usedDate", IIf(Not itemCollection.usedDate Is Nothing AndAlso IsValidSqlDateTime(xilnexUsedDate) = True, xilnexUsedDate, DBNull.Value))

                                    itemSalesCollectioncmd.SetParameter("prepaidCardNumber", itemCollection.prepaidCardNumber, True)
                                    itemSalesCollectioncmd.SetParameter("prepaidReferenceNumber", itemCollection.prepaidReferenceNumber, True)
                                    itemSalesCollectioncmd.SetParameter("exchangeRate", itemCollection.exchangeRate)
                                    itemSalesCollectioncmd.SetParameter("currencyCode", itemCollection.currencyCode, True)
                                    itemSalesCollectioncmd.SetParameter("foreignAmount", itemCollection.foreignAmount)
                                    itemSalesCollectioncmd.SetParameter("foreignGain", itemCollection.foreignGain, True)
                                    itemSalesCollectioncmd.SetParameter("cardLookup", itemCollection.cardLookup, True)
                                    itemSalesCollectioncmd.SetParameter("receivedByCashierName", itemCollection.receivedByCashierName, True)

                                    sbEInvCommand.AppendLine(itemSalesCollectioncmd.GenerateScript(False))
                                Next


                                'Insert AddressInfo
                                Dim BillingAddress As Address = objXilnexSales.billingAddress
                                Dim shippingAddress As Address = objXilnexSales.shippingAddress
                                ' Both address scripts accumulate in this string first, so the
                                ' batch gets one combined append per sale rather than one per
                                ' address.
                                Dim strXilnexSalesAddressInfo As String = String.Empty

                                'Billing Address
                                If Not BillingAddress Is Nothing Then
                                    ' A billing address is always ItemNo 0 with type B, and a
                                    ' shipping address is ItemNo 1 with type S, so a sale has at
                                    ' most one of each.
                                    Dim strSqlAddress As StringBuilder = New Text.StringBuilder
                                    strSqlAddress.AppendLine(" INSERT INTO [AcXilnexSalesAddressInfo] ( ")
                                    strSqlAddress.AppendLine("    [AcXilnexSalesMID],[ItemNo],[AddressType], ")
                                    strSqlAddress.AppendLine("    [street],[city],[state],[zipcode],[country], ")
                                    strSqlAddress.AppendLine("    [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])  ")
                                    strSqlAddress.AppendLine(" SELECT")
                                    strSqlAddress.AppendLine("    @AcXilnexSalesMID#s, @ItemNo#n, @AddressType#s, ")
                                    strSqlAddress.AppendLine("    @street#s, @city#s, @state#s, @zipcode#s, @country#s, ")
                                    strSqlAddress.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                    Dim myAddressCmd As SymeTra = New SymeTra(strSqlAddress.ToString())
                                    myAddressCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    myAddressCmd.SetParameter("ItemNo", 0)
                                    myAddressCmd.SetParameter("AddressType", "B", True)
                                    myAddressCmd.SetParameter("street", BillingAddress.street, True)
                                    myAddressCmd.SetParameter("city", BillingAddress.city, True)
                                    myAddressCmd.SetParameter("state", BillingAddress.state, True)
                                    myAddressCmd.SetParameter("zipcode", BillingAddress.zipcode, True)
                                    myAddressCmd.SetParameter("country", BillingAddress.country, True)
                                    ' Each address script is prefixed with vbCrLf, so the
                                    ' accumulated text starts with a line break. With both
                                    ' addresses present it holds two statements.
                                    strXilnexSalesAddressInfo += vbCrLf + myAddressCmd.GenerateScript(False)
                                End If

                                'Shipping address
                                If Not shippingAddress Is Nothing Then
                                    Dim strSqlAddress As StringBuilder = New Text.StringBuilder
                                    strSqlAddress.AppendLine(" INSERT INTO [AcXilnexSalesAddressInfo] ( ")
                                    strSqlAddress.AppendLine("    [AcXilnexSalesMID],[ItemNo],[AddressType], ")
                                    strSqlAddress.AppendLine("    [street],[city],[state],[zipcode],[country], ")
                                    strSqlAddress.AppendLine("    [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])  ")
                                    strSqlAddress.AppendLine(" SELECT")
                                    ' The shipping text puts its commas at the start of each line.
                                    ' The columns and parameters are the same as in the billing
                                    ' statement.
                                    strSqlAddress.AppendLine("    @AcXilnexSalesMID#s, @ItemNo#n, @AddressType#s ")
                                    strSqlAddress.AppendLine("    , @street#s, @city#s, @state#s, @zipcode#s, @country#s ")
                                    strSqlAddress.AppendLine("    , 'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                    Dim myAddressCmd As SymeTra = New SymeTra(strSqlAddress.ToString())
                                    myAddressCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    myAddressCmd.SetParameter("ItemNo", 1)
                                    myAddressCmd.SetParameter("AddressType", "S", True)
                                    myAddressCmd.SetParameter("street", shippingAddress.street, True)
                                    myAddressCmd.SetParameter("city", shippingAddress.city, True)
                                    myAddressCmd.SetParameter("state", shippingAddress.state, True)
                                    myAddressCmd.SetParameter("zipcode", shippingAddress.zipcode, True)
                                    myAddressCmd.SetParameter("country", shippingAddress.country, True)
                                    strXilnexSalesAddressInfo += vbCrLf + myAddressCmd.GenerateScript(False)
                                End If
                                ' Address inserts are appended only when at least one address was
                                ' present.
                                If strXilnexSalesAddressInfo.Length > 0 Then sbEInvCommand.AppendLine(strXilnexSalesAddressInfo)

                            Next


                            ' The whole outlet's script runs as one command inside a transaction
                            ' opened only now, after the loop has built it. That script holds
                            ' every header, client, line, payment and address insert for all of
                            ' the outlet's sales. If any statement fails, the command throws and
                            ' Finally rolls back the entire outlet. The command keeps the default
                            ' 30-second timeout.
                            If sbEInvCommand.ToString.Length > 0 Then
                                ' The connection is opened only if closed and is left open
                                ' afterwards for the next outlet and for the log call.
                                If paramConnection.State <> ConnectionState.Open Then paramConnection.Open()
                                ' BeginTransaction is reached only after every statement of the
                                ' outlet has been generated. An error while parsing or building
                                ' therefore never leaves an open transaction behind.
                                trans = paramConnection.BeginTransaction
                                ' The command must be given trans. On a connection with a pending
                                ' local transaction, SqlClient refuses to run a command that is
                                ' not enlisted in it.
                                Dim myCmd As SqlCommand = New SqlCommand(sbEInvCommand.ToString, paramConnection, trans)
                                ' The batch runs as a single ExecuteNonQuery. For an outlet with
                                ' 200 sales this is one round trip carrying every generated
                                ' statement of all 200.
                                myCmd.ExecuteNonQuery()
                            End If

                            ' Add salesmans
                            SmartIntegrationLib.DoAddSalesmans(salesmanList, paramAcDBConnection)

                        Catch ex As Exception
                            ' Any exception in the Try lands here, whether from building the
                            ' script, running the batch or DoAddSalesmans afterwards. The commit
                            ' happens only in Finally, so even a failure in that last step rolls
                            ' the outlet back.
                            isSuccess = False
                            ' Only the latest failing outlet's message stays in strErrMsg.
                            strErrMsg = "Error occur when insert Xilnex sales to table." & vbCrLf &
                                    "Details:" & ex.Message
                        Finally
                            ' trans stays Nothing when the script was empty or the exception came
                            ' before BeginTransaction, and then there is nothing to end. Otherwise
                            ' the transaction is committed only if nothing in the Try threw.
                            If Not trans Is Nothing Then
                                If isSuccess = True Then
                                    trans.Commit()
                                Else
                                    trans.Rollback()
                                End If
                                ' Cleared so the next outlet begins with no transaction and its
                                ' Finally never touches one that has already ended.
                                trans = Nothing
                            End If

                            'Update log status
                            DoAddSyncLogToTable(logID, "", "", "", "SMART", paramConnection, isSuccess, strErrMsg)
                            ' The final DoAddSyncLogToTable call above reuses logID with empty
                            ' outlet and timestamps, passing the outcome and strErrMsg after the
                            ' commit or rollback. GC.Collect then forces a full collection once
                            ' per outlet, holding this thread until it finishes.
                            GC.Collect()
                        End Try
                    End With
                End If
            End If

            ' The end line is written for every outlet the loop reaches, including those skipped
            ' for a failed response, so each one shows a start and an end in the memo.
            DoAddLog($"Download Xilnex Sales for Location: (Xilnex Location ID: {xilnexOutletId}) task end: {Date.Now}")

        Next

        ' The result covers all outlets together: one failed batch anywhere in the run makes it
        ' False.
        Return isSuccess
    End Function

    ''' <summary>
    ''' Same download as the overload above, except that the caller gets the log IDs written in this
    ''' run. Each enabled outlet is still fetched and stored in its own transaction.
    ''' </summary>
    Public Function DownloadXilnexSales(paramXilnexStore As SmartXilnexStore, paramConnection As SqlConnection, paramAcDBConnection As AcDBConnection, ByRef paramBatchLogID As List(Of String), ByRef strErrMsg As String) As Boolean
        ' Starts True and becomes False in the Catch of any outlet. paramBatchLogID lets the
        ' caller find each outlet's log row and its own outcome.
        Dim isSuccess As Boolean = True
        'Basic
        Dim trans As SqlTransaction
        trans = Nothing
        ' Cleared on entry, then filled with one log ID for each outlet whose response carried
        ' data. Each ID is added as soon as its pending log row exists, so the caller also sees
        ' the logs of outlets that failed.
        paramBatchLogID.Clear()
        ' Reset on entry. It is assigned only in the Catch of an outlet's batch.
        strErrMsg = ""

        ' The manager field is shared with the other overload. Whichever runs first on this helper
        ' creates it from its own store argument, and every later call reuses that one.
        If (myXilnexManager Is Nothing) Then myXilnexManager = New SmartXilnexManager(paramXilnexStore, paramConnection)

        Dim storeOutletList As New DataTable
        ' Same query text as the other overload. Changing the rule for which outlets are synced
        ' means changing both copies.
        Using da As New SqlDataAdapter("SELECT * FROM AcXilnexOutletMapping WHERE IsEnableSyncSales = 'Y'", paramConnection)
            da.Fill(storeOutletList)
            Application.DoEvents()
        End Using

        ' Each enabled mapping row gives one pass: fetch, pending log and list entry, batch build,
        ' transaction, final log.
        For Each drOutlet As DataRow In storeOutletList.Rows
            ' The outlet ID drives the fetch and becomes the AcLocationID of this outlet's log
            ' row.
            Dim xilnexOutletId As String = drOutlet("AcXilnexOutletId").ToString()
            Dim xilnexOutletName As String = drOutlet("AcXilnexOutletName").ToString()

            ' A NULL company ID reaches the two per-outlet constructors in the Try as an empty
            ' string.
            Dim acCompanyID As String = drOutlet("AcCompanyID").ToString()
            Dim acLocationID As String = drOutlet("AcLocationID").ToString()

            ' The stored timestamp is passed to SyncSales as text and recorded as the start of the
            ' logged window.
            Dim lastSalesSyncTimeStamp As String = drOutlet("SalesLastSyncTimeStamp").ToString()

            ' Get value from Last TimeStamp
            DoAddLog($"Download Xilnex Sales for Location: (Xilnex Location ID: {xilnexOutletId}) task start: {Date.Now}")
            Dim myResponse As New GetSalesApiResponse
            ' Outside the Try: an exception from SyncSales ends the whole call, and
            ' paramBatchLogID keeps the IDs of the outlets handled before it.
            myResponse = myXilnexManager.SyncSales(xilnexOutletId, lastSalesSyncTimeStamp)
            ' A response that is not ok adds no log ID. With five enabled outlets of which two get
            ' a failed response, the list ends with three IDs.
            If myResponse.ok = True Then

                If myResponse.data IsNot Nothing Then
                    Dim myLastTimeStamp As String
                    With myResponse.data
                        Dim salesList As List(Of Sale) = myResponse.data.sales
                        ' Also outside the Try: a missing sales list ends the whole call, not just
                        ' this outlet. paramBatchLogID then holds only the outlets finished before
                        ' it.
                        Dim dataCount As Integer = salesList.Count

                        'Save to table
                        Dim logID As String = Guid.NewGuid.ToString()
                        ' The window start is the stored value exactly as read, which is an empty
                        ' string on an outlet's first sync.
                        Dim startTimeStamp As String = lastSalesSyncTimeStamp
                        ' The window end comes from this batch's response and is recorded only in
                        ' the log row.
                        Dim endTimeStamp As String = myResponse.data.lastTimestamp

                        ''Insert Log at here
                        DoAddSyncLogToTable(logID, xilnexOutletId, startTimeStamp, endTimeStamp, "SMART", paramConnection, False)
                        ' Added before any insert runs, so the ID is in the list whatever the
                        ' outcome of this outlet.
                        paramBatchLogID.Add(logID)

                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' Continue process to insert data to table
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                        Try
                            ' Built per outlet from its company ID. The shown code reads only
                            ' AccountNoSales from it, once per sale.
                            Dim myAcCompSetting As SmartCompanySystemSetting = New SmartCompanySystemSetting(acCompanyID, paramConnection)
                            Dim myEInvRestClient As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(acCompanyID, paramAcDBConnection)
                            Dim currentDateTime As Date = Now
                            ' The outlet's whole batch text. Nothing in it runs until the loop
                            ' over sales has finished.
                            Dim sbEInvCommand As System.Text.StringBuilder = New StringBuilder()

                            'Add Salesman List
                            Dim salesmanList As New List(Of String)

                            ''Loop thru the array list
                            For Each objXilnexSales As Sale In salesList
                                ' A new header ID per sale and per run. Re-downloading a window
                                ' adds fresh rows and does not update the ones already there.
                                Dim acXilnexSalesID As String = Guid.NewGuid.ToString
                                'Xilnex Date time format
                                'dateTime: '2021-12-21T01:19:45.121Z',
                                'shipmentDateTime: '2021-12-21T01:19:45.121Z',
                                'businessDateTime: '2021-12-21T01:19:45.121Z',
                                Dim dateStringFormats As String() = {"yyyy-MM-ddTHH:mm:ss.fff'Z'", "yyyy-MM-ddTHH:mm:ss'Z'"}
                                ' MinValue marks an absent date. The IIf calls for shipment,
                                ' business and pickup test the source text, so only orderDate can
                                ' carry MinValue into the insert.
                                Dim xilnexDateTime As DateTime = DateTime.MinValue
                                Dim xilnexDate As DateTime = DateTime.MinValue
                                Dim xilnexShipmentDateTime As DateTime = DateTime.MinValue
                                Dim xilnexBusinessDateTime As DateTime = DateTime.MinValue
                                Dim xilnexBusinessDate As DateTime = DateTime.MinValue
                                Dim xilnexPickupTime As DateTime = DateTime.MinValue

                                If objXilnexSales.dateTime IsNot Nothing Then
                                    ' Parsing works as in the overload above. The UTC text becomes
                                    ' local time, so xilnexDate is the local calendar day, and any
                                    ' other fraction length throws and fails the outlet.
                                    xilnexDateTime = DateTime.ParseExact(objXilnexSales.dateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    ' xilnexDate keeps only the local calendar day of the
                                    ' converted time.
                                    xilnexDate = xilnexDateTime.Date
                                End If

                                ' Shipment, business and pickup times go through the same
                                ' ParseExact call: a missing value is skipped, a malformed one
                                ' fails the outlet.
                                If objXilnexSales.shipmentDateTime IsNot Nothing Then
                                    xilnexShipmentDateTime = DateTime.ParseExact(objXilnexSales.shipmentDateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                End If

                                If objXilnexSales.businessDateTime IsNot Nothing Then
                                    xilnexBusinessDateTime = DateTime.ParseExact(objXilnexSales.businessDateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    xilnexBusinessDate = xilnexBusinessDateTime.Date
                                End If

                                If objXilnexSales.pickupTime IsNot Nothing Then
                                    xilnexPickupTime = DateTime.ParseExact(objXilnexSales.pickupTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                End If

                                'Client
                                Dim salesId As String = objXilnexSales.id
                                ' clientId is both the code for the customer check and the value
                                ' stored in the header's clientId column.
                                Dim clientId As String = objXilnexSales.clientId
                                Dim orderDate As Date
                                Dim orderTime As String
                                Dim recipientName As String = ""

                                Dim salesPerson As String = objXilnexSales.salesPerson
                                Dim cashier As String = objXilnexSales.cashier

                                ' For a client ID not found as a customer, the code becomes CASH.
                                ' An empty ID also becomes CASH through the later IIf.
                                Dim customerAcCode As String = clientId
                                Dim customerName As String = recipientName

                                Dim apCustomer As AcCustomer
                                Dim strSQL As StringBuilder = New StringBuilder

                                'Use CASH customer when the customer does not exist
                                If SmartIntegrationLib.IsCustomerExists(customerAcCode, paramAcDBConnection) = False Then customerAcCode = "CASH"
                                ' The list is rebuilt for each outlet and handed to DoAddSalesmans
                                ' after that outlet's batch.
                                If salesmanList.Contains(salesPerson) = False Then salesmanList.Add(salesPerson)

                                Dim paid As Decimal
                                Dim balance As Decimal
                                Dim term As String
                                Dim shippingRemark As String
                                Dim shipmentDateTime As String
                                Dim shippingStatus As String
                                Dim status As String
                                ''Order status (PENDING, RTS, IN TRANSIT, DELIVERY ORDER)
                                Dim paymentStatus As String
                                ''Payment status (PAID, PENDING)
                                Dim outlet As String
                                Dim confirmOutlet As String = ""
                                Dim remark As String
                                Dim salesType As String
                                Dim billDiscountAmount As Decimal
                                Dim taxPercentage As Decimal
                                Dim cost As Decimal
                                Dim profit As Decimal
                                Dim rounding As Decimal
                                Dim recipientContact As String = ""
                                Dim netAmount As Decimal
                                Dim grandTotal As Decimal
                                Dim gstTaxAmount As Decimal
                                Dim exchangeRate As Decimal
                                Dim foreignTotalAmount As Decimal
                                Dim currencyCode As String
                                Dim siteId As String
                                Dim shipmentProvider As String

                                Dim customFieldValue1 As String
                                Dim customFieldValue2 As String
                                Dim customFieldValue3 As String
                                Dim customFieldValue4 As String
                                Dim customFieldValue5 As String

                                Dim orderNo As String
                                Dim paxNumber As String
                                Dim orderSource As String
                                Dim deliveryType As String

                                Dim orderStatus As String
                                Dim outletId As String
                                Dim salesOrderNo As String
                                Dim trackingLink As String
                                Dim trackingNumber As String

                                Dim acXilnexSalesSyncLogID As String

                                Dim uniqueId As String

                                Dim blnDisableEInvItem As Boolean = False

                                Dim strCreateBy As String = "SMART"
                                Dim strXilnexSalesDateTime As String = ""
                                Dim strDocumentNo As String = ""
                                Dim blnIsRefund As Boolean = False
                                Dim strSalesQRCode As String = ""
                                Dim strClientCode As String = ""
                                Dim strAccountNoDeclaration As String = ""
                                Dim strTerminalId As String = "POS01"

                                Dim retAcCustomer As AcCustomer = Nothing
                                Dim strVoucherCode As String = ""
                                Dim strFullVoucherCode As String = ""
                                Dim blnUpdateVoucher As Boolean = True
                                Dim blnIsVoucher As Boolean = False

                                orderDate = xilnexDate
                                orderTime = ""

                                Dim strBalance As String = ""
                                Dim strRemark As String = ""
                                Dim strShippingRemark As String = ""


                                ' IIf evaluates both branches and returns Object; the result is
                                ' converted back to String on assignment.
                                customerAcCode = IIf(String.IsNullOrEmpty(customerAcCode), "CASH", customerAcCode)

                                ' The customer object is loaded per sale on the caller's
                                ' SqlConnection. An exception here fails the whole outlet.
                                apCustomer = New AcCustomer(customerAcCode, paramConnection)


                                Dim isRefund As Boolean = False
                                Dim strExtraDetail As String = ""
                                ' Same rule as above: status must not be Nothing, and
                                ' paymentStatus must be present whenever status is completed.
                                If objXilnexSales.status.ToString.ToLower.Equals("completed") AndAlso objXilnexSales.paymentStatus.ToString.ToLower.Equals("paid") Then
                                    ' No action needed. proceed sales
                                    isRefund = False
                                ElseIf objXilnexSales.status.ToString.ToLower.Equals("cancelled") Then
                                    ' Current is cancel & refund so far, proceed as refund
                                    strExtraDetail = $"Refund-{salesId}"
                                    ' A refund is marked by the R- prefix, for example 12345
                                    ' becoming R-12345, together with isRefund set to True.
                                    salesId = $"R-{salesId}"
                                    isRefund = True
                                Else
                                    isRefund = False

                                End If


                                ''Append into AcXilnexSalesM
                                Dim strSQLCommand As StringBuilder = New StringBuilder
                                ' The header statement is the same text as in the other overload,
                                ' so a column added there must be added here too.
                                strSQLCommand.AppendLine("INSERT INTO [AcXilnexSalesM] ")
                                strSQLCommand.AppendLine("([AcXilnexSalesMID], [salesId], [orderDate], [recipientName], [clientId], [clientName], ")
                                strSQLCommand.AppendLine("   [paid], [balance], [term], [cashier], [shippingRemark], [shipmentDateTime], [salesPerson], [shippingStatus], ")
                                strSQLCommand.AppendLine("   [status], [paymentStatus], [outlet], [confirmOutlet], [remark], [salesType], ")
                                strSQLCommand.AppendLine("   [discountPercentage], [billDiscountAmount], [taxPercentage], [cost], [profit], [rounding], ")
                                strSQLCommand.AppendLine("   [recipientContact], [netAmount], [grandTotal], [gstTaxAmount], ")
                                strSQLCommand.AppendLine("   [exchangeRate], [foreignTotalAmount], [currencyCode], [siteId], [reference], [shipmentProvider], [businessDateTime], ")
                                strSQLCommand.AppendLine("   [customFieldValue1], [customFieldValue2], [customFieldValue3], [customFieldValue4], [customFieldValue5], ")
                                strSQLCommand.AppendLine("   [orderNo], [paxNumber], [orderSource], [deliveryType], [pickupTime], [orderStatus], [outletId], [salesOrderNo], ")
                                strSQLCommand.AppendLine("   [trackingLink], [trackingNumber], [AcXilnexSalesSyncLogID], [CreateBy], [CreateDate], [EditBy], [EditDate], [Stamp]) ")
                                ' SELECT without FROM gives one row, so this inserts a single
                                ' header per sale.
                                strSQLCommand.AppendLine("SELECT ")
                                strSQLCommand.AppendLine("   @AcXilnexSalesMID#s, @salesId#n, @orderDate#t, @recipientName#s, @clientId#s, @clientName#s, ")
                                strSQLCommand.AppendLine("   @paid#n, @balance#n, @term#s, @cashier#s, @shippingRemark#s, @shipmentDateTime#t, @salesPerson#s, @shippingStatus#s,  ")
                                strSQLCommand.AppendLine("   @status#s, @paymentStatus#s, @outlet#s, @confirmOutlet#s, @remark#s, @salesType#s,  ")
                                strSQLCommand.AppendLine("   @discountPercentage#n, @billDiscountAmount#n, @taxPercentage#n, @cost#n, @profit#n, @rounding#n,  ")
                                strSQLCommand.AppendLine("   @recipientContact#s, @netAmount#n, @grandTotal#n, @gstTaxAmount#n,  ")
                                strSQLCommand.AppendLine("   @exchangeRate#n, @foreignTotalAmount#n, @currencyCode#s, @siteId#s, @reference#s, @shipmentProvider#s, @businessDateTime#t,  ")
                                strSQLCommand.AppendLine("   @customFieldValue1#s, @customFieldValue2#s, @customFieldValue3#s, @customFieldValue4#s, @customFieldValue5#s,  ")
                                strSQLCommand.AppendLine("   @orderNo#s, @paxNumber#s, @orderSource#s, @deliveryType#s, @pickupTime#t, @orderStatus#s, @outletId#s, @salesOrderNo#s,  ")
                                ' SMART and GETDATE() fill the audit columns inside the SQL.
                                ' GETDATE() uses the database server's clock.
                                strSQLCommand.AppendLine("   @trackingLink#s, @trackingNumber#s, @AcXilnexSalesSyncLogID#s, 'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                Dim myAcCSMCmd As SymeTra = New SymeTra(strSQLCommand.ToString())
                                myAcCSMCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                myAcCSMCmd.SetParameter("salesId", objXilnexSales.id)
                                ' The full parsed local time is stored. With no source dateTime it
                                ' stays at DateTime.MinValue.
                                myAcCSMCmd.SetParameter("orderDate", xilnexDateTime)

                                myAcCSMCmd.SetParameter("recipientName", objXilnexSales.recipientName, True)
                                myAcCSMCmd.SetParameter("clientId", objXilnexSales.clientId, True)
                                myAcCSMCmd.SetParameter("clientName", objXilnexSales.clientName, True)
                                myAcCSMCmd.SetParameter("paid", objXilnexSales.paid)
                                myAcCSMCmd.SetParameter("balance", objXilnexSales.balance)
                                myAcCSMCmd.SetParameter("term", objXilnexSales.term, True)
                                myAcCSMCmd.SetParameter("cashier", objXilnexSales.cashier, True)
                                myAcCSMCmd.SetParameter("shippingRemark", objXilnexSales.shippingRemark, True)

                                ' IIf yields either the boxed parsed DateTime or DBNull.Value, and
                                ' SetParameter receives whichever it returns.
                                myAcCSMCmd.SetParameter("shipmentDateTime", IIf(Not objXilnexSales.shipmentDateTime Is Nothing, xilnexShipmentDateTime, DBNull.Value))

                                myAcCSMCmd.SetParameter("salesPerson", objXilnexSales.salesPerson, True)
                                myAcCSMCmd.SetParameter("shippingStatus", objXilnexSales.shippingStatus, True)

                                ' status and paymentStatus are stored as received; only the refund
                                ' test above lowered them.
                                myAcCSMCmd.SetParameter("status", objXilnexSales.status, True)
                                myAcCSMCmd.SetParameter("paymentStatus", objXilnexSales.paymentStatus, True)
                                myAcCSMCmd.SetParameter("outlet", objXilnexSales.outlet, True)
                                myAcCSMCmd.SetParameter("confirmOutlet", objXilnexSales.confirmOutlet, True)
                                myAcCSMCmd.SetParameter("remark", objXilnexSales.remark, True)
                                myAcCSMCmd.SetParameter("salesType", objXilnexSales.salesType, True)
                                myAcCSMCmd.SetParameter("discountPercentage", objXilnexSales.discountPercentage)
                                myAcCSMCmd.SetParameter("billDiscountAmount", objXilnexSales.billDiscountAmount)
                                myAcCSMCmd.SetParameter("taxPercentage", objXilnexSales.taxPercentage)
                                myAcCSMCmd.SetParameter("cost", objXilnexSales.cost)
                                myAcCSMCmd.SetParameter("profit", objXilnexSales.profit)
                                myAcCSMCmd.SetParameter("rounding", objXilnexSales.rounding)
                                myAcCSMCmd.SetParameter("recipientContact", objXilnexSales.recipientContact, True)
                                myAcCSMCmd.SetParameter("netAmount", objXilnexSales.netAmount)
                                myAcCSMCmd.SetParameter("grandTotal", objXilnexSales.grandTotal)
                                myAcCSMCmd.SetParameter("gstTaxAmount", objXilnexSales.gstTaxAmount)
                                myAcCSMCmd.SetParameter("exchangeRate", objXilnexSales.exchangeRate)
                                myAcCSMCmd.SetParameter("foreignTotalAmount", objXilnexSales.foreignTotalAmount)
                                myAcCSMCmd.SetParameter("currencyCode", objXilnexSales.currencyCode, True)
                                myAcCSMCmd.SetParameter("siteId", objXilnexSales.siteId, True)
                                myAcCSMCmd.SetParameter("reference", objXilnexSales.reference, True)
                                myAcCSMCmd.SetParameter("shipmentProvider", objXilnexSales.shipmentProvider, True)

                                myAcCSMCmd.SetParameter("businessDateTime", IIf(Not objXilnexSales.businessDateTime Is Nothing, xilnexBusinessDateTime, DBNull.Value))

                                myAcCSMCmd.SetParameter("customFieldValue1", objXilnexSales.customFieldValueOne, True)
                                myAcCSMCmd.SetParameter("customFieldValue2", objXilnexSales.customFieldValueTwo, True)
                                myAcCSMCmd.SetParameter("customFieldValue3", objXilnexSales.customFieldValueThree, True)
                                myAcCSMCmd.SetParameter("customFieldValue4", objXilnexSales.customFieldValueFour, True)
                                myAcCSMCmd.SetParameter("customFieldValue5", objXilnexSales.customFieldValueFive, True)

                                myAcCSMCmd.SetParameter("orderNo", objXilnexSales.orderNo, True)
                                myAcCSMCmd.SetParameter("paxNumber", objXilnexSales.paxNumber, True)
                                myAcCSMCmd.SetParameter("orderSource", objXilnexSales.orderSource, True)
                                myAcCSMCmd.SetParameter("deliveryType", objXilnexSales.deliveryType, True)
                                myAcCSMCmd.SetParameter("pickupTime", IIf(Not objXilnexSales.pickupTime Is Nothing, xilnexPickupTime, DBNull.Value))

                                myAcCSMCmd.SetParameter("orderStatus", objXilnexSales.orderStatus, True)
                                myAcCSMCmd.SetParameter("outletId", objXilnexSales.outletId, True)
                                myAcCSMCmd.SetParameter("salesOrderNo", objXilnexSales.salesOrderNo, True)
                                myAcCSMCmd.SetParameter("trackingLink", objXilnexSales.trackingLink, True)
                                myAcCSMCmd.SetParameter("trackingNumber", objXilnexSales.trackingNumber, True)
                                ' Binds this header to the log row created before the Try. After a
                                ' rollback that log row has no headers.
                                myAcCSMCmd.SetParameter("AcXilnexSalesSyncLogID", logID, True)
                                ' Queued, not executed: this header joins the outlet's single
                                ' script.
                                sbEInvCommand.AppendLine(myAcCSMCmd.GenerateScript(False))
                                'End of Append into AcXilnexSalesM


                                Dim myClient As Client = objXilnexSales.client
                                If myClient IsNot Nothing Then
                                    Dim xilnexShippingDateTime As DateTime = DateTime.MinValue
                                    If myClient.shippingDateTime IsNot Nothing Then
                                        ' ParseExact with the two formats, as elsewhere. It runs
                                        ' before the IIf range check, so that check only sees
                                        ' values that parsed and lie outside SQL's datetime range.
                                        xilnexShippingDateTime = DateTime.ParseExact(myClient.shippingDateTime, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    Dim strSqlClient As StringBuilder = New Text.StringBuilder
                                    strSqlClient.AppendLine(" INSERT INTO [AcXilnexSalesClient] (")
                                    strSqlClient.AppendLine(" [AcXilnexSalesMID],[ClientId],[ClientName],[email],[contactNo],[alternateContactNo], ")
                                    strSqlClient.AppendLine(" [clientCode],[recipientContact],[recipientName],[billingRemark],[shippingRemark],[shippingDateTime], ")
                                    strSqlClient.AppendLine(" [clienttype],[paymentTerms],[individualDiscount], ")
                                    strSqlClient.AppendLine(" [IsoPerformDate],[PerformDate],[PerformTime],[DateTimePerformDate],[PerformDateTime2],[PerformDateTime], ")
                                    strSqlClient.AppendLine(" [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])")
                                    strSqlClient.AppendLine(" SELECT ")
                                    strSqlClient.AppendLine(" 	@AcXilnexSalesMID#s, @ClientId#s, @ClientName#s, @email#s, @contactNo#s, @alternateContactNo#s,  ")
                                    strSqlClient.AppendLine(" 	@clientCode#s, @recipientContact#s, @recipientName#s, @billingRemark#s, @shippingRemark#s, @shippingDateTime#t,  ")
                                    strSqlClient.AppendLine(" 	@clienttype#s, @paymentTerms#n, @individualDiscount#n,  ")
                                    strSqlClient.AppendLine(" 	@IsoPerformDate#s, @PerformDate#s, @PerformTime#s, @DateTimePerformDate#s, @PerformDateTime2#s, @PerformDateTime#s,  ")
                                    strSqlClient.AppendLine(" 	'SMART', GETDATE(), 'SMART', GETDATE(), 0;  ")

                                    ' Client statement built with the same ID as the header, so it
                                    ' joins the batch directly after that header.
                                    Dim myAcCSMInfoCmd As SymeTra = New SymeTra(strSqlClient.ToString())
                                    myAcCSMInfoCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    myAcCSMInfoCmd.SetParameter("ClientId", myClient.id)
                                    myAcCSMInfoCmd.SetParameter("ClientName", myClient.name, True)
                                    myAcCSMInfoCmd.SetParameter("email", myClient.email, True)
                                    myAcCSMInfoCmd.SetParameter("contactNo", myClient.contactNo, True)
                                    myAcCSMInfoCmd.SetParameter("alternateContactNo", myClient.alternateContactNo, True)
                                    myAcCSMInfoCmd.SetParameter("clientCode", myClient.clientCode, True)
                                    myAcCSMInfoCmd.SetParameter("recipientContact", myClient.recipientContact, True)
                                    myAcCSMInfoCmd.SetParameter("recipientName", myClient.recipientName, True)
                                    myAcCSMInfoCmd.SetParameter("billingRemark", myClient.billingRemark, True)
                                    myAcCSMInfoCmd.SetParameter("shippingRemark", myClient.shippingRemark, True)
                                    ' NULL unless the date is present and inside the SQL datetime
                                    ' range.
                                    myAcCSMInfoCmd.SetParameter("shippingDateTime", IIf(Not myClient.shippingDateTime Is Nothing AndAlso IsValidSqlDateTime(xilnexShippingDateTime) = True, xilnexShippingDateTime, DBNull.Value))

                                    myAcCSMInfoCmd.SetParameter("clienttype", myClient.type, True)
                                    ' paymentTerms and individualDiscount are numeric values
                                    ' passed without conversion.
                                    myAcCSMInfoCmd.SetParameter("paymentTerms", myClient.paymentTerms)
                                    myAcCSMInfoCmd.SetParameter("individualDiscount", myClient.individualDiscount)

                                    ' Present or absent together: either all six Perform fields
                                    ' are set or all six are NULL.
                                    If Not myClient.IsoShippingDateTime Is Nothing Then
                                        myAcCSMInfoCmd.SetParameter("IsoPerformDate", myClient.IsoShippingDateTime.IsoPerformDate, True)
                                        myAcCSMInfoCmd.SetParameter("PerformDate", myClient.IsoShippingDateTime.PerformDate, True)
                                        myAcCSMInfoCmd.SetParameter("PerformTime", myClient.IsoShippingDateTime.PerformTime, True)
                                        myAcCSMInfoCmd.SetParameter("DateTimePerformDate", myClient.IsoShippingDateTime.DateTimePerformDate, True)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime2", myClient.IsoShippingDateTime.PerformDateTime2, True)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime", myClient.IsoShippingDateTime.PerformDateTime, True)

                                    Else
                                        myAcCSMInfoCmd.SetParameter("IsoPerformDate", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformDate", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformTime", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("DateTimePerformDate", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime2", DBNull.Value)
                                        myAcCSMInfoCmd.SetParameter("PerformDateTime", DBNull.Value)
                                    End If

                                    ' GenerateScript(False) turns the command and its parameters
                                    ' into text for the batch; every statement in both overloads
                                    ' is generated with the same False argument.
                                    Dim strCSMClientScript As String = myAcCSMInfoCmd.GenerateScript(False)
                                    If strCSMClientScript.Length > 0 Then sbEInvCommand.AppendLine(strCSMClientScript)
                                End If


                                ''Append into AcXilnexSalesD
                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                ''Loop one by one item
                                Dim intItemNo As Integer = 0
                                Dim strAcSalesmanID As String = myAcCompSetting.AccountNoSales
                                ' Same precondition: a sale whose items list is missing fails the
                                ' whole outlet.
                                For Each item As Item In objXilnexSales.items
                                    ' Line counter for this sale, starting at 1 for the first
                                    ' item.
                                    intItemNo += 1

                                    Dim itemCode As String = item.itemCode
                                    Dim itemDesc As String = item.itemName
                                    ' For item code B2 and name Mug the text is (B2) Mug.
                                    Dim itemDetail As String = "(" & itemCode & ") " & itemDesc
                                    ' For a refund the sign flips, so 2.5 becomes -2.5.
                                    Dim quantity As Decimal = IIf(isRefund = True, item.quantity * (-1), item.quantity)
                                    Dim cost_Inc_GST As Decimal
                                    Dim sales_ex_GST As Decimal
                                    Dim sales_Inc_GST As Decimal

                                    Dim unitPrice As Decimal = item.unitPrice
                                    Dim discountPercentage As Decimal = item.discountPercentage

                                    ' Line discount plus bill-level share: 1.20 + 0.30 gives 1.50.
                                    Dim discountAmount As Decimal = item.discountAmount + item.totalBillLevelDiscountAmount

                                    Dim gstInclusive As String = SmartLib.ConvertBooleanToYN(item.gstInclusive)
                                    Dim gstAmount As Decimal = item.gstAmount


                                    Dim totalAmount As Decimal
                                    Dim strRemark1 As String = ""
                                    Dim itemRemark As String


                                    Dim uom As String = ""
                                    Dim salesDate As String = ""


                                    Dim blnConvToLocal As Boolean = False

                                    '''' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                    ''Insert record into AcXilnexSalesD Table
                                    Dim sbAcCSDSql As StringBuilder = New StringBuilder

                                    ' Detail insert, one per line, with its columns and SELECT
                                    ' values in matching order.
                                    sbAcCSDSql.AppendLine(" INSERT INTO [AcXilnexSalesD]")
                                    sbAcCSDSql.AppendLine(" ([AcXilnexSalesMID],[AcXilnexSalesDID],[salesId],[salesDate],[itemId],[itemCode],[alternateLookup],")
                                    sbAcCSDSql.AppendLine(" [itemName],[itemType],[model],[itemdesc],[brand],[unitPrice],[quantity],[profit],[cost],")
                                    sbAcCSDSql.AppendLine(" [advanceDiscount],[discountPercentage],[instoreOutlet],")
                                    sbAcCSDSql.AppendLine(" [uniqueId],[matrixId],[matrixBarcode],[matrixX],[matrixY],[salesPerson],")
                                    sbAcCSDSql.AppendLine(" [subtotal],[taxCode],[gstPercentage],[gstAmount],[gstInclusive],[enterPrice],")
                                    sbAcCSDSql.AppendLine(" [scanCode],[remark],[deliveryQuantity],[discountAmount],[category],")
                                    sbAcCSDSql.AppendLine(" [pcid],[salesType],[promoGroup],[businessDateTime],[voucherNumber],")
                                    sbAcCSDSql.AppendLine(" [customValue01],[customValue02],[customValue03],[customValue04],[customValue05],")
                                    sbAcCSDSql.AppendLine(" [customValue06],[customValue07],[customValue08],[customValue09],[customValue10],")
                                    sbAcCSDSql.AppendLine(" [customValue11],[customValue12],[customValue13],[customValue14],[customValue15],")
                                    sbAcCSDSql.AppendLine(" [discountRemark],[totalTaxAmount],[isServiceCharge],[isPrint],[isFOC],")
                                    sbAcCSDSql.AppendLine(" [serviceChargePercentage],[stockType],[orderSource],[deliveryType],[totalBillLevelDiscountAmount],")
                                    sbAcCSDSql.AppendLine(" [salesitemSubsalesType],[subItems],[CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])")
                                    sbAcCSDSql.AppendLine(" SELECT")
                                    sbAcCSDSql.AppendLine(" 	@AcXilnexSalesMID#s, @AcXilnexSalesDID#s, @salesId#n, @salesDate#t, @itemId#n, @itemCode#s, @alternateLookup#s, ")
                                    sbAcCSDSql.AppendLine(" 	@itemName#s, @itemType#s, @model#s, @itemdesc#s, @brand#s, @unitPrice#n, @quantity#n, @profit#n, @cost#n, ")
                                    sbAcCSDSql.AppendLine(" 	@advanceDiscount#s, @discountPercentage#n, @instoreOutlet#s, ")
                                    sbAcCSDSql.AppendLine(" 	@uniqueId#s, @matrixId#s, @matrixBarcode#s, @matrixX#s, @matrixY#s, @salesPerson#s, ")
                                    sbAcCSDSql.AppendLine(" 	@subtotal#n, @taxCode#s, @gstPercentage#n, @gstAmount#n, @gstInclusive#s, @enterPrice#n, ")
                                    sbAcCSDSql.AppendLine(" 	@scanCode#s, @remark#s, @deliveryQuantity#n, @discountAmount#n, @category#s, ")
                                    sbAcCSDSql.AppendLine(" 	@pcid#s, @salesType#s, @promoGroup#s, @businessDateTime#t, @voucherNumber#s, ")
                                    sbAcCSDSql.AppendLine(" 	@customValue01#s, @customValue02#s, @customValue03#s, @customValue04#s, @customValue05#s, ")
                                    sbAcCSDSql.AppendLine(" 	@customValue06#s, @customValue07#s, @customValue08#s, @customValue09#s, @customValue10#s, ")
                                    sbAcCSDSql.AppendLine(" 	@customValue11#s, @customValue12#s, @customValue13#s, @customValue14#s, @customValue15#s, ")
                                    sbAcCSDSql.AppendLine(" 	@discountRemark#s, @totalTaxAmount#n, @isServiceCharge#s, @isPrint#s, @isFOC#s, ")
                                    sbAcCSDSql.AppendLine(" 	@serviceChargePercentage#n, @stockType#s, @orderSource#s, @deliveryType#s, @totalBillLevelDiscountAmount#n, ")
                                    sbAcCSDSql.AppendLine(" 	@salesitemSubsalesType#s, @subItems#s, ")
                                    sbAcCSDSql.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                    ' Each parameter below is set by the name used in the text.
                                    Dim itemcmd As SymeTra = New SymeTra(sbAcCSDSql.ToString())

                                    ' The line ID is shared by the detail insert and its price
                                    ' row.
                                    Dim strCurAcXilnexSalesDID = Guid.NewGuid.ToString()

                                    ' The two IDs tie the line to its header and to its price row.
                                    itemcmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    itemcmd.SetParameter("AcXilnexSalesDID", strCurAcXilnexSalesDID, True)
                                    itemcmd.SetParameter("salesId", item.id)
                                    ' salesDate and businessDateTime of a line are passed as
                                    ' received text, with no parsing or local-time conversion.
                                    itemcmd.SetParameter("salesDate", item.salesDate, True)
                                    itemcmd.SetParameter("itemId", item.itemId)
                                    itemcmd.SetParameter("itemCode", item.itemCode, True)
                                    itemcmd.SetParameter("alternateLookup", item.alternateLookup, True)
                                    itemcmd.SetParameter("itemName", item.itemName, True)
                                    itemcmd.SetParameter("itemType", item.itemType, True)
                                    itemcmd.SetParameter("model", item.model, True)
                                    itemcmd.SetParameter("itemdesc", item.description, True)
                                    itemcmd.SetParameter("brand", item.brand, True)
                                    itemcmd.SetParameter("unitPrice", item.unitPrice)
                                    itemcmd.SetParameter("quantity", item.quantity)
                                    itemcmd.SetParameter("profit", item.profit)
                                    itemcmd.SetParameter("cost", item.cost)

                                    itemcmd.SetParameter("advanceDiscount", item.advanceDiscount, True)
                                    itemcmd.SetParameter("discountPercentage", item.discountPercentage)
                                    itemcmd.SetParameter("instoreOutlet", item.instoreOutlet, True)
                                    itemcmd.SetParameter("uniqueId", item.uniqueId, True)
                                    itemcmd.SetParameter("matrixId", item.matrixId, True)
                                    itemcmd.SetParameter("matrixBarcode", item.matrixBarcode, True)
                                    itemcmd.SetParameter("matrixX", item.matrixX, True)
                                    itemcmd.SetParameter("matrixY", item.matrixY, True)
                                    itemcmd.SetParameter("salesPerson", item.salesPerson, True)
                                    itemcmd.SetParameter("subtotal", item.subtotal)
                                    itemcmd.SetParameter("taxCode", item.taxCode, True)
                                    itemcmd.SetParameter("gstPercentage", item.gstPercentage)
                                    itemcmd.SetParameter("gstAmount", item.gstAmount)
                                    itemcmd.SetParameter("gstInclusive", SmartLib.ConvertBooleanToYN(item.gstInclusive), True)
                                    itemcmd.SetParameter("enterPrice", item.enterPrice)
                                    itemcmd.SetParameter("scanCode", item.scanCode, True)
                                    itemcmd.SetParameter("remark", item.remark, True)
                                    itemcmd.SetParameter("deliveryQuantity", item.deliveryQuantity)
                                    itemcmd.SetParameter("discountAmount", item.discountAmount)
                                    itemcmd.SetParameter("category", item.category, True)
                                    itemcmd.SetParameter("pcid", item.pcid, True)
                                    itemcmd.SetParameter("salesType", item.salesType, True)
                                    itemcmd.SetParameter("promoGroup", item.promoGroup, True)
                                    itemcmd.SetParameter("businessDateTime", item.businessDateTime, True)
                                    itemcmd.SetParameter("voucherNumber", item.voucherNumber, True)

                                    itemcmd.SetParameter("customValue01", item.customValueOne, True)
                                    itemcmd.SetParameter("customValue02", item.customValueTwo, True)
                                    itemcmd.SetParameter("customValue03", item.customValueThree, True)
                                    itemcmd.SetParameter("customValue04", item.customValueFour, True)
                                    itemcmd.SetParameter("customValue05", item.customValueFive, True)
                                    itemcmd.SetParameter("customValue06", item.customValueSix, True)
                                    itemcmd.SetParameter("customValue07", item.customValueSeven, True)
                                    itemcmd.SetParameter("customValue08", item.customValueEight, True)
                                    itemcmd.SetParameter("customValue09", item.customValueNine, True)
                                    itemcmd.SetParameter("customValue10", item.customValueTen, True)
                                    itemcmd.SetParameter("customValue11", item.customValueEleven, True)
                                    itemcmd.SetParameter("customValue12", item.customValueTwelve, True)
                                    itemcmd.SetParameter("customValue13", item.customValueThirteen, True)
                                    itemcmd.SetParameter("customValue14", item.customValueFourteen, True)
                                    itemcmd.SetParameter("customValue15", item.customValueFifteen, True)

                                    itemcmd.SetParameter("discountRemark", item.discountRemark, True)
                                    itemcmd.SetParameter("totalTaxAmount", item.totalTaxAmount)
                                    ' The three flags are stored in Y/N form; isFOC reads the
                                    ' item's foc field.
                                    itemcmd.SetParameter("isServiceCharge", SmartLib.ConvertBooleanToYN(item.isServiceCharge), True)
                                    itemcmd.SetParameter("isPrint", SmartLib.ConvertBooleanToYN(item.isPrint), True)
                                    itemcmd.SetParameter("isFOC", SmartLib.ConvertBooleanToYN(item.foc), True)
                                    itemcmd.SetParameter("serviceChargePercentage", item.serviceChargePercentage)
                                    itemcmd.SetParameter("stockType", item.stockType, True)
                                    itemcmd.SetParameter("orderSource", item.orderSource, True)
                                    itemcmd.SetParameter("deliveryType", item.deliveryType, True)
                                    itemcmd.SetParameter("totalBillLevelDiscountAmount", item.totalBillLevelDiscountAmount)

                                    ''Optional
                                    itemcmd.SetParameter("salesitemSubsalesType", DBNull.Value)
                                    itemcmd.SetParameter("subItems", DBNull.Value)

                                    ''Generate the script
                                    sbEInvCommand.AppendLine(itemcmd.GenerateScript(False))

                                    Dim pSchemes As PriceSchemes
                                    ' A line without price schemes throws on the first field read
                                    ' and fails the outlet.
                                    pSchemes = item.priceSchemes
                                    ' Price row ID, generated per line and not referenced anywhere
                                    ' else.
                                    Dim acXilnexSalesDPriceID As String = Guid.NewGuid.ToString
                                    Dim sbAcCSDPriceSql As StringBuilder = New StringBuilder
                                    ' The price table's ID column keeps the spelling
                                    ' AcXilnextSalesDPriceID here and in its parameter name.
                                    sbAcCSDPriceSql.AppendLine(" INSERT INTO [AcXilnexSalesDPrice] ( ")
                                    sbAcCSDPriceSql.AppendLine("    [AcXilnexSalesMID],[AcXilnexSalesDID],[AcXilnextSalesDPriceID], ")
                                    sbAcCSDPriceSql.AppendLine("    [manufacturerPrice],[salePrice],[employeePrice],[wholesalePrice],[customPrice],[webPrice],[webDealerPrice],[cost], ")
                                    sbAcCSDPriceSql.AppendLine("    [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])  ")
                                    sbAcCSDPriceSql.AppendLine(" SELECT")
                                    sbAcCSDPriceSql.AppendLine("    @AcXilnexSalesMID#s, @AcXilnexSalesDID#s, @AcXilnextSalesDPriceID#s, ")
                                    sbAcCSDPriceSql.AppendLine("    @manufacturerPrice#n, @salePrice#n, @employeePrice#n, @wholesalePrice#n, @customPrice#n, @webPrice#n, @webDealerPrice#n, @cost#n, ")
                                    sbAcCSDPriceSql.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0 ")
                                    Dim myPriceCommand As SymeTra = New SymeTra(sbAcCSDPriceSql.ToString())
                                    myPriceCommand.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    myPriceCommand.SetParameter("AcXilnexSalesDID", strCurAcXilnexSalesDID, True)
                                    myPriceCommand.SetParameter("AcXilnextSalesDPriceID", acXilnexSalesDPriceID, True)
                                    ' Eight price figures copied unchanged from priceSchemes.
                                    myPriceCommand.SetParameter("manufacturerPrice", pSchemes.manufacturerPrice)
                                    myPriceCommand.SetParameter("salePrice", pSchemes.salePrice)
                                    myPriceCommand.SetParameter("employeePrice", pSchemes.employeePrice)
                                    myPriceCommand.SetParameter("wholesalePrice", pSchemes.wholesalePrice)
                                    myPriceCommand.SetParameter("customPrice", pSchemes.customPrice)
                                    myPriceCommand.SetParameter("webPrice", pSchemes.webPrice)
                                    myPriceCommand.SetParameter("webDealerPrice", pSchemes.webDealerPrice)
                                    myPriceCommand.SetParameter("cost", pSchemes.cost)
                                    sbEInvCommand.AppendLine(myPriceCommand.GenerateScript(False))

                                Next


                                'Loop thru the collection of record
                                intItemNo = 0
                                ' Payments are iterated like items, so a missing collection
                                ' throws.
                                For Each itemCollection As POCO.Collection In objXilnexSales.collection
                                    Dim amount As Decimal

                                    'various date convert
                                    Dim xilnexPaymentDate As DateTime = DateTime.MinValue
                                    ' Each payment date is parsed only when present and stays
                                    ' MinValue otherwise, which IsValidSqlDateTime rejects.
                                    Dim xilnexCollectionBusinessDate As DateTime = DateTime.MinValue
                                    Dim xilnexUsedDate As DateTime = DateTime.MinValue

                                    If itemCollection.paymentDate IsNot Nothing Then
                                        xilnexPaymentDate = DateTime.ParseExact(itemCollection.paymentDate, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    If itemCollection.businessDate IsNot Nothing Then
                                        xilnexCollectionBusinessDate = DateTime.ParseExact(itemCollection.businessDate, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    If itemCollection.usedDate IsNot Nothing Then
                                        xilnexUsedDate = DateTime.ParseExact(itemCollection.usedDate, dateStringFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
                                    End If

                                    Dim method As String = itemCollection.method
                                    Dim cardType As String = itemCollection.cardType
                                    Dim reference As String = itemCollection.reference

                                    ' Same rule: the reference must be present, and this copy
                                    ' keeps at most 50 characters.
                                    If reference.Length > 50 Then reference = reference.Substring(0, 50)

                                    Dim paymentid As String = String.Empty

                                    Dim paymentAmount As Decimal = 0
                                    ' Parsed with the current culture; an empty amount gives 0.
                                    If Not String.IsNullOrEmpty(itemCollection.amount) Then paymentAmount = Convert.ToDecimal(itemCollection.amount)

                                    'Insert into table
                                    Dim sbAcSalesCollection As StringBuilder = New StringBuilder
                                    ' One payment statement per entry in the sale's collection,
                                    ' appended after all of the sale's lines.
                                    sbAcSalesCollection.AppendLine(" INSERT INTO [AcXilnexSalesCollection] ( ")
                                    sbAcSalesCollection.AppendLine(" [AcXilnexSalesMID],[AcXilnexSalesCollectionID],[amount],[reference],[method],[paymentid],")
                                    sbAcSalesCollection.AppendLine(" [clientID],[invoiceID],[outlet],[availableBalance],[remarks],[salesOrderId],")
                                    sbAcSalesCollection.AppendLine(" [isDeposit],[cardType],[paymentDate],[isVoid],[creditCardRate],[siteId],")
                                    sbAcSalesCollection.AppendLine(" [cardAppCode],[collectionStatus],[receivedBy],[cardExpiry],[traceNumber],[remark],")
                                    sbAcSalesCollection.AppendLine(" [tenderAmount],[changeAmount],[declarationSessionId],[eodLogId],[cardType2],[cardType3],")
                                    sbAcSalesCollection.AppendLine(" [businessDate],[internalReferenceId],[usedDate],[prepaidCardNumber],[prepaidReferenceNumber],[exchangeRate],")
                                    sbAcSalesCollection.AppendLine(" [currencyCode],[foreignAmount],[foreignGain],[cardLookup],[receivedByCashierName],")
                                    sbAcSalesCollection.AppendLine(" [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])")

                                    sbAcSalesCollection.AppendLine(" SELECT ")
                                    sbAcSalesCollection.AppendLine(" 	@AcXilnexSalesMID#s, @AcXilnexSalesCollectionID#s, @amount#n, @reference#s, @method#s, @paymentid#n, ")
                                    sbAcSalesCollection.AppendLine(" 	@clientID#s, @invoiceID#n, @outlet#s, @availableBalance#n, @remarks#s, @salesOrderId#s, ")
                                    sbAcSalesCollection.AppendLine(" 	@isDeposit#s, @cardType#s, @paymentDate#t, @isVoid#s, @creditCardRate#n, @siteId#n, ")
                                    sbAcSalesCollection.AppendLine(" 	@cardAppCode#s, @collectionStatus#s, @receivedBy#s, @cardExpiry#s, @traceNumber#s, @remark#s, ")
                                    sbAcSalesCollection.AppendLine(" 	@tenderAmount#n, @changeAmount#n, @declarationSessionId#s, @eodLogId#s, @cardType2#s, @cardType3#s, ")
                                    sbAcSalesCollection.AppendLine(" 	@businessDate#t, @internalReferenceId#s, @usedDate#t, @prepaidCardNumber#s, @prepaidReferenceNumber#s, @exchangeRate#n, ")
                                    sbAcSalesCollection.AppendLine(" 	@currencyCode#s, @foreignAmount#n, @foreignGain#s, @cardLookup#s, @receivedByCashierName#s, ")
                                    sbAcSalesCollection.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")

                                    Dim itemSalesCollectioncmd As SymeTra = New SymeTra(sbAcSalesCollection.ToString())
                                    itemSalesCollectioncmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    ' A new GUID per payment row, created inline and not kept.
                                    itemSalesCollectioncmd.SetParameter("AcXilnexSalesCollectionID", Guid.NewGuid.ToString, True)
                                    ' The amount text from the service is passed as is.
                                    itemSalesCollectioncmd.SetParameter("amount", itemCollection.amount)
                                    itemSalesCollectioncmd.SetParameter("reference", itemCollection.reference, True)
                                    itemSalesCollectioncmd.SetParameter("method", itemCollection.method, True)
                                    itemSalesCollectioncmd.SetParameter("paymentid", itemCollection.id)
                                    itemSalesCollectioncmd.SetParameter("clientID", itemCollection.clientID, True)
                                    itemSalesCollectioncmd.SetParameter("invoiceID", itemCollection.invoiceID, True)
                                    itemSalesCollectioncmd.SetParameter("outlet", itemCollection.outlet, True)
                                    itemSalesCollectioncmd.SetParameter("availableBalance", itemCollection.availableBalance)
                                    itemSalesCollectioncmd.SetParameter("remarks", itemCollection.remarks, True)
                                    itemSalesCollectioncmd.SetParameter("salesOrderId", itemCollection.salesOrderId, True)
                                    ' Y/N conversion, as for isVoid.
                                    itemSalesCollectioncmd.SetParameter("isDeposit", SmartLib.ConvertBooleanToYN(itemCollection.isDeposit), True)
                                    itemSalesCollectioncmd.SetParameter("cardType", itemCollection.cardType, True)
                                    ' NULL unless present and within range, as for the other
                                    ' payment dates.
                                    itemSalesCollectioncmd.SetParameter("paymentDate", IIf(Not itemCollection.paymentDate Is Nothing AndAlso IsValidSqlDateTime(xilnexPaymentDate) = True, xilnexPaymentDate, DBNull.Value))

                                    itemSalesCollectioncmd.SetParameter("isVoid", SmartLib.ConvertBooleanToYN(itemCollection.isVoid), True)
                                    itemSalesCollectioncmd.SetParameter("creditCardRate", itemCollection.creditCardRate)
                                    itemSalesCollectioncmd.SetParameter("siteId", itemCollection.siteId)
                                    itemSalesCollectioncmd.SetParameter("cardAppCode", itemCollection.cardAppCode, True)
                                    itemSalesCollectioncmd.SetParameter("collectionStatus", itemCollection.status, True)
                                    itemSalesCollectioncmd.SetParameter("receivedBy", itemCollection.receivedBy, True)
                                    itemSalesCollectioncmd.SetParameter("cardExpiry", itemCollection.cardExpiry, True)
                                    itemSalesCollectioncmd.SetParameter("traceNumber", itemCollection.traceNumber, True)
                                    itemSalesCollectioncmd.SetParameter("remark", itemCollection.remark, True)
                                    itemSalesCollectioncmd.SetParameter("tenderAmount", itemCollection.tenderAmount)
                                    ' changeAmount takes the entry's change field.
                                    itemSalesCollectioncmd.SetParameter("changeAmount", itemCollection.change)
                                    itemSalesCollectioncmd.SetParameter("declarationSessionId", itemCollection.declarationSessionId, True)
                                    itemSalesCollectioncmd.SetParameter("eodLogId", itemCollection.eodLogId, True)
                                    itemSalesCollectioncmd.SetParameter("cardType2", itemCollection.cardType2, True)
                                    itemSalesCollectioncmd.SetParameter("cardType3", itemCollection.cardType3, True)
                                    itemSalesCollectioncmd.SetParameter("businessDate", IIf(Not itemCollection.businessDate Is Nothing AndAlso IsValidSqlDateTime(xilnexCollectionBusinessDate) = True, xilnexCollectionBusinessDate, DBNull.Value))

                                    itemSalesCollectioncmd.SetParameter("internalReferenceId", itemCollection.internalReferenceId, True)
                                    itemSalesCollectioncmd.SetParameter("usedDate", IIf(Not itemCollection.usedDate Is Nothing AndAlso IsValidSqlDateTime(xilnexUsedDate) = True, xilnexUsedDate, DBNull.Value))

                                    itemSalesCollectioncmd.SetParameter("prepaidCardNumber", itemCollection.prepaidCardNumber, True)
                                    itemSalesCollectioncmd.SetParameter("prepaidReferenceNumber", itemCollection.prepaidReferenceNumber, True)
                                    itemSalesCollectioncmd.SetParameter("exchangeRate", itemCollection.exchangeRate)
                                    itemSalesCollectioncmd.SetParameter("currencyCode", itemCollection.currencyCode, True)
                                    itemSalesCollectioncmd.SetParameter("foreignAmount", itemCollection.foreignAmount)
                                    itemSalesCollectioncmd.SetParameter("foreignGain", itemCollection.foreignGain, True)
                                    itemSalesCollectioncmd.SetParameter("cardLookup", itemCollection.cardLookup, True)
                                    itemSalesCollectioncmd.SetParameter("receivedByCashierName", itemCollection.receivedByCashierName, True)

                                    sbEInvCommand.AppendLine(itemSalesCollectioncmd.GenerateScript(False))
                                Next


                                'Insert AddressInfo
                                Dim BillingAddress As Address = objXilnexSales.billingAddress
                                Dim shippingAddress As Address = objXilnexSales.shippingAddress
                                ' Collects up to two address statements for this sale.
                                Dim strXilnexSalesAddressInfo As String = String.Empty

                                'Billing Address
                                If Not BillingAddress Is Nothing Then
                                    Dim strSqlAddress As StringBuilder = New Text.StringBuilder
                                    strSqlAddress.AppendLine(" INSERT INTO [AcXilnexSalesAddressInfo] ( ")
                                    strSqlAddress.AppendLine("    [AcXilnexSalesMID],[ItemNo],[AddressType], ")
                                    strSqlAddress.AppendLine("    [street],[city],[state],[zipcode],[country], ")
                                    strSqlAddress.AppendLine("    [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])  ")
                                    strSqlAddress.AppendLine(" SELECT")
                                    strSqlAddress.AppendLine("    @AcXilnexSalesMID#s, @ItemNo#n, @AddressType#s, ")
                                    strSqlAddress.AppendLine("    @street#s, @city#s, @state#s, @zipcode#s, @country#s, ")
                                    strSqlAddress.AppendLine("    'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                    Dim myAddressCmd As SymeTra = New SymeTra(strSqlAddress.ToString())
                                    myAddressCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    myAddressCmd.SetParameter("ItemNo", 0)
                                    myAddressCmd.SetParameter("AddressType", "B", True)
                                    myAddressCmd.SetParameter("street", BillingAddress.street, True)
                                    myAddressCmd.SetParameter("city", BillingAddress.city, True)
                                    myAddressCmd.SetParameter("state", BillingAddress.state, True)
                                    myAddressCmd.SetParameter("zipcode", BillingAddress.zipcode, True)
                                    myAddressCmd.SetParameter("country", BillingAddress.country, True)
                                    ' Each script is prefixed with a line break before it joins
                                    ' the string.
                                    strXilnexSalesAddressInfo += vbCrLf + myAddressCmd.GenerateScript(False)
                                End If

                                'Shipping address
                                If Not shippingAddress Is Nothing Then
                                    Dim strSqlAddress As StringBuilder = New Text.StringBuilder
                                    strSqlAddress.AppendLine(" INSERT INTO [AcXilnexSalesAddressInfo] ( ")
                                    strSqlAddress.AppendLine("    [AcXilnexSalesMID],[ItemNo],[AddressType], ")
                                    strSqlAddress.AppendLine("    [street],[city],[state],[zipcode],[country], ")
                                    strSqlAddress.AppendLine("    [CreateBy],[CreateDate],[EditBy],[EditDate],[Stamp])  ")
                                    strSqlAddress.AppendLine(" SELECT")
                                    strSqlAddress.AppendLine("    @AcXilnexSalesMID#s, @ItemNo#n, @AddressType#s ")
                                    strSqlAddress.AppendLine("    , @street#s, @city#s, @state#s, @zipcode#s, @country#s ")
                                    strSqlAddress.AppendLine("    , 'SMART', GETDATE(), 'SMART', GETDATE(), 0; ")
                                    Dim myAddressCmd As SymeTra = New SymeTra(strSqlAddress.ToString())
                                    myAddressCmd.SetParameter("AcXilnexSalesMID", acXilnexSalesID, True)
                                    myAddressCmd.SetParameter("ItemNo", 1)
                                    myAddressCmd.SetParameter("AddressType", "S", True)
                                    myAddressCmd.SetParameter("street", shippingAddress.street, True)
                                    myAddressCmd.SetParameter("city", shippingAddress.city, True)
                                    myAddressCmd.SetParameter("state", shippingAddress.state, True)
                                    myAddressCmd.SetParameter("zipcode", shippingAddress.zipcode, True)
                                    myAddressCmd.SetParameter("country", shippingAddress.country, True)
                                    strXilnexSalesAddressInfo += vbCrLf + myAddressCmd.GenerateScript(False)
                                End If
                                ' Appended as one piece after the payments of the same sale.
                                If strXilnexSalesAddressInfo.Length > 0 Then sbEInvCommand.AppendLine(strXilnexSalesAddressInfo)

                            Next


                            ' As above, the outlet's inserts go to the database in one command
                            ' under a transaction begun here. Nothing queued earlier reaches the
                            ' tables before this point, and a single failing statement undoes the
                            ' whole outlet.
                            If sbEInvCommand.ToString.Length > 0 Then
                                ' Opens the connection when needed and leaves it open for the rest
                                ' of the run.
                                If paramConnection.State <> ConnectionState.Open Then paramConnection.Open()
                                ' The transaction begins only once the batch text is complete.
                                trans = paramConnection.BeginTransaction
                                ' The command is created with trans, which SqlClient requires
                                ' while a local transaction is open on the connection.
                                Dim myCmd As SqlCommand = New SqlCommand(sbEInvCommand.ToString, paramConnection, trans)
                                ' All of the outlet's statements run in one execution. A failing
                                ' statement raises an exception that lands in the Catch below.
                                myCmd.ExecuteNonQuery()
                            End If

                            ' Add salesmans
                            SmartIntegrationLib.DoAddSalesmans(salesmanList, paramAcDBConnection)

                        Catch ex As Exception
                            ' Reached from building the batch, from running it, or from
                            ' DoAddSalesmans, which runs before the commit.
                            isSuccess = False
                            strErrMsg = "Error occur when insert Xilnex sales to table." & vbCrLf &
                                    "Details:" & ex.Message
                        Finally
                            If Not trans Is Nothing Then
                                If isSuccess = True Then
                                    trans.Commit()
                                Else
                                    trans.Rollback()
                                End If
                                ' Reset per outlet so a later outlet's Finally cannot commit or
                                ' roll back a transaction that is already finished.
                                trans = Nothing
                            End If

                            'Update log status
                            DoAddSyncLogToTable(logID, "", "", "", "SMART", paramConnection, isSuccess, strErrMsg)
                            ' The final log call above marks the outlet complete or not, with
                            ' strErrMsg. A full collection then runs once per outlet.
                            GC.Collect()
                        End Try
                    End With
                End If
            End If

            ' Logged for every outlet the loop reaches, including skipped ones.
            DoAddLog($"Download Xilnex Sales for Location: (Xilnex Location ID: {xilnexOutletId}) task end: {Date.Now}")

        Next

        ' False if any outlet's batch failed during the run; paramBatchLogID names the log rows to
        ' inspect.
        Return isSuccess
    End Function

    ''' <summary>
    ''' Saves one cash-sales document: one AcCSM header, its AcCSD lines and its AcCSMPayment rows,
    ''' through command builders over empty selects. Returns True only when all three saves succeed.
    ''' paramError is set only on failure and is left untouched on success.
    ''' </summary>
    Public Function DoSaveXilnexSalesToDatabase(paramMyAcCSM As SmartAcc.DynaMod.Models.AcCSM, paramMyAcCSD As List(Of SmartAcc.DynaMod.Models.AcCSD), paramMyAcCSMPayment As List(Of SmartAcc.DynaMod.Models.AcCSMPayment), paramAcDbConnection As AcDBConnection, ByRef paramError As String) As Boolean
        ' Set True only after all three Update calls return, so any exception on the way leaves
        ' False.
        Dim myResult As Boolean = False

        Try

            ' WHERE 1 = 2 returns no rows but still yields the column schema, which Fill uses to
            ' shape the tables and the builders use to derive their INSERT.
            Dim sbSelectAcCSM As String = "SELECT * FROM AcCSM WHERE 1 = 2"
            ' The same empty select pattern is used for the lines and payments tables.
            Dim sbSelectAcCSD As String = "SELECT * FROM AcCSD WHERE 1 = 2"
            Dim sbSelectAcCSMPayment As String = "SELECT * FROM AcCSMPayment WHERE 1 = 2"

            ' Each Fill and Update opens and closes conn itself because it is handed over closed.
            Using conn As SqlConnection = New SqlConnection(paramAcDbConnection.DBConnectionString)
                ' Each adapter gets its own select text on the shared conn.
                Dim daAcCSM As SqlDataAdapter = New SqlDataAdapter(sbSelectAcCSM, conn)
                ' Only added rows are pushed below, so the only generated command used is the
                ' INSERT.
                Dim cbAcCSM As SqlCommandBuilder = New SqlCommandBuilder(daAcCSM)

                Dim daAcCSD As SqlDataAdapter = New SqlDataAdapter(sbSelectAcCSD, conn)
                Dim cbAcCSD As SqlCommandBuilder = New SqlCommandBuilder(daAcCSD)

                Dim daAcCSMPayment As SqlDataAdapter = New SqlDataAdapter(sbSelectAcCSMPayment, conn)
                Dim cbAcCSMPayment As SqlCommandBuilder = New SqlCommandBuilder(daAcCSMPayment)

                ' The name given here applies only to the DataTable. The target of each Update is
                ' fixed by the adapter's select.
                Dim dtAcCSM As DataTable = New DataTable("AcCSM")
                ' Fill with no rows still loads the column set, so NewRow below creates rows with
                ' every column of AcCSM.
                daAcCSM.Fill(dtAcCSM)

                Dim dtAcCSD As DataTable = New DataTable("AcCSD")
                daAcCSD.Fill(dtAcCSD)

                Dim dtAcCSMPayment As DataTable = New DataTable("AcCSMPayment")
                daAcCSMPayment.Fill(dtAcCSMPayment)

                'Start to push data into data table
                Dim newRowCSM As DataRow = dtAcCSM.NewRow()
                ' Header values are copied one column at a time from paramMyAcCSM. Each column
                ' name must exist in AcCSM, or the DataRow indexer throws and the method returns
                ' False with that message.
                newRowCSM("DocumentNo") = paramMyAcCSM.DocumentNo
                newRowCSM("AcCompanyID") = paramMyAcCSM.AcCompanyID
                newRowCSM("AcLocationID") = paramMyAcCSM.AcLocationID
                newRowCSM("AcTerminalID") = paramMyAcCSM.AcTerminalID
                ' The IDs here are copied as given; this method looks none of them up.
                newRowCSM("AcCustomerID") = paramMyAcCSM.AcCustomerID
                newRowCSM("AcSalesmanID") = paramMyAcCSM.AcSalesmanID
                ' DocumentDate and DocumentTime are separate model values, each copied as is.
                newRowCSM("DocumentDate") = paramMyAcCSM.DocumentDate
                newRowCSM("DocumentTime") = paramMyAcCSM.DocumentTime
                newRowCSM("DocumentStatus") = paramMyAcCSM.DocumentStatus
                newRowCSM("AcPersonalID") = paramMyAcCSM.AcPersonalID
                newRowCSM("DocumentRemark") = paramMyAcCSM.DocumentRemark
                newRowCSM("TableNo") = paramMyAcCSM.TableNo
                newRowCSM("PaxCount") = paramMyAcCSM.PaxCount
                ' The payment totals on the header are taken from the model and not recomputed
                ' from paramMyAcCSMPayment.
                newRowCSM("AmountCash") = paramMyAcCSM.AmountCash
                newRowCSM("AmountCard") = paramMyAcCSM.AmountCard
                newRowCSM("AmountOther") = paramMyAcCSM.AmountOther
                newRowCSM("AmountChange") = paramMyAcCSM.AmountChange
                ' Gross, discount, tax, charge, rounding and net amounts are likewise copied, not
                ' derived from the lines.
                newRowCSM("AmountGross") = paramMyAcCSM.AmountGross
                newRowCSM("AmountDiscount") = paramMyAcCSM.AmountDiscount
                newRowCSM("AmountGovernmentTax") = paramMyAcCSM.AmountGovernmentTax
                newRowCSM("AmountServiceCharge") = paramMyAcCSM.AmountServiceCharge
                newRowCSM("AmountBankCharge") = paramMyAcCSM.AmountBankCharge
                newRowCSM("AmountCentBalance") = paramMyAcCSM.AmountCentBalance
                newRowCSM("AmountNet") = paramMyAcCSM.AmountNet
                newRowCSM("AcDiscountCode") = paramMyAcCSM.AcDiscountCode
                newRowCSM("DiscountReason") = paramMyAcCSM.DiscountReason
                newRowCSM("RefundReceiptNo") = paramMyAcCSM.RefundReceiptNo
                ' Audit columns come from the model here, unlike the download path, where the SQL
                ' fills them.
                newRowCSM("CreateBy") = paramMyAcCSM.CreateBy
                newRowCSM("CreateDate") = paramMyAcCSM.CreateDate
                newRowCSM("EditBy") = paramMyAcCSM.EditBy
                newRowCSM("EditDate") = paramMyAcCSM.EditDate
                newRowCSM("Stamp") = paramMyAcCSM.Stamp
                newRowCSM("AmountFinal") = paramMyAcCSM.AmountFinal
                newRowCSM("IsDepositTransaction") = paramMyAcCSM.IsDepositTransaction
                newRowCSM("IsEnableGST") = paramMyAcCSM.IsEnableGST
                newRowCSM("AmountGST") = paramMyAcCSM.AmountGST
                newRowCSM("AmountLocalGST") = paramMyAcCSM.AmountLocalGST
                newRowCSM("AmountGSTExclusive") = paramMyAcCSM.AmountGSTExclusive
                newRowCSM("AmountLocalGSTExclusive") = paramMyAcCSM.AmountLocalGSTExclusive
                newRowCSM("AcTaxIDServiceCharge") = paramMyAcCSM.AcTaxIDServiceCharge
                newRowCSM("IsServiceChargeCompoundTax") = paramMyAcCSM.IsServiceChargeCompoundTax
                newRowCSM("AmountServiceChargeGSTAmount") = paramMyAcCSM.AmountServiceChargeGSTAmount
                newRowCSM("AmountServiceChargeWithGSTAmount") = paramMyAcCSM.AmountServiceChargeWithGSTAmount
                newRowCSM("AmountServiceChargeWithoutGSTAmount") = paramMyAcCSM.AmountServiceChargeWithoutGSTAmount
                newRowCSM("AcCountryID") = paramMyAcCSM.AcCountryID
                newRowCSM("AmountItemAmountTotal") = paramMyAcCSM.AmountItemAmountTotal
                newRowCSM("AmountItemDiscountTotal") = paramMyAcCSM.AmountItemDiscountTotal
                newRowCSM("AmountGSTTotal") = paramMyAcCSM.AmountGSTTotal
                newRowCSM("AmountOtherBalance") = paramMyAcCSM.AmountOtherBalance
                newRowCSM("AcAccountDepartmentID") = paramMyAcCSM.AcAccountDepartmentID
                newRowCSM("AcAccountJobID") = paramMyAcCSM.AcAccountJobID
                newRowCSM("AccountNoBankCharge") = paramMyAcCSM.AccountNoBankCharge
                newRowCSM("AccountNoServiceCharge") = paramMyAcCSM.AccountNoServiceCharge
                newRowCSM("AccountNoDiscount") = paramMyAcCSM.AccountNoDiscount
                newRowCSM("AccountNoTax") = paramMyAcCSM.AccountNoTax
                newRowCSM("AccountNoRoundCent") = paramMyAcCSM.AccountNoRoundCent
                newRowCSM("AccountNoOtherBalance") = paramMyAcCSM.AccountNoOtherBalance
                newRowCSM("AccountNoSalesCashCollect") = paramMyAcCSM.AccountNoSalesCashCollect
                newRowCSM("AccountNoServiceChargeGST") = paramMyAcCSM.AccountNoServiceChargeGST
                newRowCSM("IsGSTFullTaxInv") = paramMyAcCSM.IsGSTFullTaxInv
                newRowCSM("ShipToRemark") = paramMyAcCSM.ShipToRemark
                newRowCSM("ShipToShipVia") = paramMyAcCSM.ShipToShipVia
                newRowCSM("ShipToAddress1") = paramMyAcCSM.ShipToAddress1
                newRowCSM("ShipToAddress2") = paramMyAcCSM.ShipToAddress2
                newRowCSM("ShipToAddress3") = paramMyAcCSM.ShipToAddress3
                newRowCSM("ShipToAddress4") = paramMyAcCSM.ShipToAddress4
                newRowCSM("ShipToPhone1") = paramMyAcCSM.ShipToPhone1
                newRowCSM("ShipToPhone2") = paramMyAcCSM.ShipToPhone2
                newRowCSM("ShipToFax") = paramMyAcCSM.ShipToFax
                newRowCSM("ShipToContact1") = paramMyAcCSM.ShipToContact1
                newRowCSM("ShipToContact2") = paramMyAcCSM.ShipToContact2
                newRowCSM("ShipToAttention") = paramMyAcCSM.ShipToAttention
                newRowCSM("IsRoundCent") = paramMyAcCSM.IsRoundCent
                newRowCSM("ExportDeclarationNumber") = paramMyAcCSM.ExportDeclarationNumber
                newRowCSM("AcDocumentChannelID") = paramMyAcCSM.AcDocumentChannelID
                newRowCSM("AcDocumentChannelOrderID") = paramMyAcCSM.AcDocumentChannelOrderID
                newRowCSM("IsEnableSVT") = paramMyAcCSM.IsEnableSVT
                newRowCSM("IsEnableSLT") = paramMyAcCSM.IsEnableSLT
                newRowCSM("SSTExemptionCertNumber") = paramMyAcCSM.SSTExemptionCertNumber
                newRowCSM("AcShippingMethodID") = paramMyAcCSM.AcShippingMethodID
                ' E-invoice fields follow, copied one to one; the status IDs are whatever the
                ' caller placed on the model.
                newRowCSM("IsEnableEInvoiceMYS") = paramMyAcCSM.IsEnableEInvoiceMYS
                newRowCSM("AcEInvoiceDocumentFlowID") = paramMyAcCSM.AcEInvoiceDocumentFlowID
                newRowCSM("AcEInvoiceDocumentStatusID") = paramMyAcCSM.AcEInvoiceDocumentStatusID
                newRowCSM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCSM.AcEInvoiceDocumentOverallStatusID
                ' A missing nullable date is written as DBNull.Value explicitly. The same pattern
                ' repeats for every optional date below.
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newRowCSM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newRowCSM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    newRowCSM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newRowCSM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    newRowCSM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    newRowCSM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCSM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newRowCSM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newRowCSM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    newRowCSM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newRowCSM("EInvoiceEligibleSubmitDateTo") = paramMyAcCSM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    newRowCSM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    newRowCSM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    newRowCSM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    newRowCSM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    newRowCSM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCSM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    newRowCSM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    newRowCSM("EInvoiceEligibleCancelDateFrom") = paramMyAcCSM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    newRowCSM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    newRowCSM("EInvoiceEligibleCancelDateTo") = paramMyAcCSM.EInvoiceEligibleCancelDateTo
                End If
                newRowCSM("IsConsolidatedEInvoice") = paramMyAcCSM.IsConsolidatedEInvoice
                newRowCSM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCSM.EInvoiceDocumentNumber_Consolidated
                newRowCSM("EInvoiceRegName_Supplier") = paramMyAcCSM.EInvoiceRegName_Supplier
                newRowCSM("EInvoiceRegName_Buyer") = paramMyAcCSM.EInvoiceRegName_Buyer
                newRowCSM("EInvoiceRegTIN_Supplier") = paramMyAcCSM.EInvoiceRegTIN_Supplier
                newRowCSM("EInvoiceRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegNumber_Supplier
                newRowCSM("EInvoiceSupplierIsMalaysian") = paramMyAcCSM.EInvoiceSupplierIsMalaysian
                newRowCSM("EInvoiceSupplierRegType") = paramMyAcCSM.EInvoiceSupplierRegType
                newRowCSM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCSM.EInvoiceSupplierRegNumber_NRIC
                newRowCSM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceSupplierRegNumber_PASSPORT
                newRowCSM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCSM.EInvoiceSupplierRegNumber_BRN
                newRowCSM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCSM.EInvoiceSupplierRegNumber_ARMY
                newRowCSM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCSM.EInvoiceRegSSTNumber_Supplier
                newRowCSM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier
                newRowCSM("EInvoiceRegEmail_Supplier") = paramMyAcCSM.EInvoiceRegEmail_Supplier
                newRowCSM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCSM.AcEInvoiceSupplierMSICID_Supplier
                newRowCSM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCSM.EInvoiceRegBusinessActivityDescription_Supplier
                newRowCSM("EInvoiceRegTIN_Buyer") = paramMyAcCSM.EInvoiceRegTIN_Buyer
                newRowCSM("EInvoiceRegNumber_Buyer") = paramMyAcCSM.EInvoiceRegNumber_Buyer
                newRowCSM("EInvoiceBuyerIsMalaysian") = paramMyAcCSM.EInvoiceBuyerIsMalaysian
                newRowCSM("EInvoiceBuyerRegType") = paramMyAcCSM.EInvoiceBuyerRegType
                newRowCSM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCSM.EInvoiceBuyerRegNumber_NRIC
                newRowCSM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceBuyerRegNumber_PASSPORT
                newRowCSM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCSM.EInvoiceBuyerRegNumber_BRN
                newRowCSM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCSM.EInvoiceBuyerRegNumber_ARMY
                newRowCSM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCSM.EInvoiceRegSSTNumber_Buyer
                newRowCSM("EInvoiceRegEmail_Buyer") = paramMyAcCSM.EInvoiceRegEmail_Buyer
                newRowCSM("EInvoiceAddressLine0_Supplier") = paramMyAcCSM.EInvoiceAddressLine0_Supplier
                newRowCSM("EInvoiceAddressLine1_Supplier") = paramMyAcCSM.EInvoiceAddressLine1_Supplier
                newRowCSM("EInvoiceAddressLine2_Supplier") = paramMyAcCSM.EInvoiceAddressLine2_Supplier
                newRowCSM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCSM.EInvoiceAddressPostalZone_Supplier
                newRowCSM("EInvoiceAddressCityName_Supplier") = paramMyAcCSM.EInvoiceAddressCityName_Supplier
                newRowCSM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCSM.AcEInvoiceAddressStateID_Supplier
                newRowCSM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCSM.AcEInvoiceAddressCountryID_Supplier
                newRowCSM("EInvoiceAddressLine0_Buyer") = paramMyAcCSM.EInvoiceAddressLine0_Buyer
                newRowCSM("EInvoiceAddressLine1_Buyer") = paramMyAcCSM.EInvoiceAddressLine1_Buyer
                newRowCSM("EInvoiceAddressLine2_Buyer") = paramMyAcCSM.EInvoiceAddressLine2_Buyer
                newRowCSM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCSM.EInvoiceAddressPostalZone_Buyer
                newRowCSM("EInvoiceAddressCityName_Buyer") = paramMyAcCSM.EInvoiceAddressCityName_Buyer
                newRowCSM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCSM.AcEInvoiceAddressStateID_Buyer
                newRowCSM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCSM.AcEInvoiceAddressCountryID_Buyer
                newRowCSM("EInvoiceRegContactNumber_Supplier") = paramMyAcCSM.EInvoiceRegContactNumber_Supplier
                newRowCSM("EInvoiceRegContactNumber_Buyer") = paramMyAcCSM.EInvoiceRegContactNumber_Buyer
                newRowCSM("EInvoiceVersion") = paramMyAcCSM.EInvoiceVersion
                newRowCSM("AcEInvoiceDocumentTypeID") = paramMyAcCSM.AcEInvoiceDocumentTypeID
                newRowCSM("EInvoiceDocumentNumber") = paramMyAcCSM.EInvoiceDocumentNumber
                newRowCSM("EInvoiceValidationUUID_Original") = paramMyAcCSM.EInvoiceValidationUUID_Original
                newRowCSM("EInvoiceCancelReason") = paramMyAcCSM.EInvoiceCancelReason
                newRowCSM("EInvoiceDate") = paramMyAcCSM.EInvoiceDate
                newRowCSM("EInvoiceDateTime") = paramMyAcCSM.EInvoiceDateTime
                newRowCSM("EInvoiceIssuerDigitalSignature") = paramMyAcCSM.EInvoiceIssuerDigitalSignature
                newRowCSM("AcEInvoiceCurrencyID") = paramMyAcCSM.AcEInvoiceCurrencyID
                newRowCSM("EInvoiceCurrencyRate") = paramMyAcCSM.EInvoiceCurrencyRate
                newRowCSM("AcEInvoiceBillingFrequencyID") = paramMyAcCSM.AcEInvoiceBillingFrequencyID
                If paramMyAcCSM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    newRowCSM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceBillingPeriodStartDate") = paramMyAcCSM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCSM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    newRowCSM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceBillingPeriodEndDate") = paramMyAcCSM.EInvoiceBillingPeriodEndDate
                End If
                newRowCSM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCSM.AcEInvoiceItemTaxTypeID_Document
                newRowCSM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTaxAmountPerTaxType
                newRowCSM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                newRowCSM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCSM.EInvoiceDocumentTaxExemptionDetails
                newRowCSM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCSM.EInvoiceDocumentAmountExemptedFromTax
                newRowCSM("EInvoiceTotalExcludingTax") = paramMyAcCSM.EInvoiceTotalExcludingTax
                newRowCSM("EInvoiceTotalIncludingTax") = paramMyAcCSM.EInvoiceTotalIncludingTax
                newRowCSM("EInvoiceTotalNetAmount") = paramMyAcCSM.EInvoiceTotalNetAmount
                newRowCSM("EInvoiceTotalDiscountValue") = paramMyAcCSM.EInvoiceTotalDiscountValue
                newRowCSM("EInvoiceTotalFeeChargeAmount") = paramMyAcCSM.EInvoiceTotalFeeChargeAmount
                newRowCSM("EInvoiceTotalTaxAmount") = paramMyAcCSM.EInvoiceTotalTaxAmount
                newRowCSM("EInvoiceTotalPayableAmount") = paramMyAcCSM.EInvoiceTotalPayableAmount
                newRowCSM("EInvoiceRoundingAmount") = paramMyAcCSM.EInvoiceRoundingAmount
                newRowCSM("AcEInvoicePaymentModeID") = paramMyAcCSM.AcEInvoicePaymentModeID
                newRowCSM("EInvoiceSupplierBankAccountNumber") = paramMyAcCSM.EInvoiceSupplierBankAccountNumber
                newRowCSM("EInvoicePaymentTerms") = paramMyAcCSM.EInvoicePaymentTerms
                newRowCSM("EInvoicePrePaymentAmount") = paramMyAcCSM.EInvoicePrePaymentAmount
                If paramMyAcCSM.EInvoicePrePaymentDate Is Nothing Then
                    newRowCSM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    newRowCSM("EInvoicePrePaymentDate") = paramMyAcCSM.EInvoicePrePaymentDate
                End If
                If paramMyAcCSM.EInvoicePrePaymentDateTime Is Nothing Then
                    newRowCSM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    newRowCSM("EInvoicePrePaymentDateTime") = paramMyAcCSM.EInvoicePrePaymentDateTime
                End If
                newRowCSM("EInvoicePrePaymentReferenceNumber") = paramMyAcCSM.EInvoicePrePaymentReferenceNumber
                newRowCSM("EInvoiceBillReferenceNumber") = paramMyAcCSM.EInvoiceBillReferenceNumber
                newRowCSM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCSM.EInvoiceIsShippingRecipientApplicable
                newRowCSM("EInvoiceIsBillingSameAsShipping") = paramMyAcCSM.EInvoiceIsBillingSameAsShipping
                newRowCSM("EInvoiceShippingRecipientName") = paramMyAcCSM.EInvoiceShippingRecipientName
                newRowCSM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine0
                newRowCSM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine1
                newRowCSM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine2
                newRowCSM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCSM.EInvoiceShippingRecipientAddressPostalZone
                newRowCSM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCSM.EInvoiceShippingRecipientAddressCityName
                newRowCSM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressStateID_ShippingRecipient
                newRowCSM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient
                newRowCSM("EInvoiceShippingRecipientTIN") = paramMyAcCSM.EInvoiceShippingRecipientTIN
                newRowCSM("EInvoiceShippingRecipientRegNumber") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber
                newRowCSM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCSM.EInvoiceShippingRecipientIsMalaysian
                newRowCSM("EInvoiceShippingRecipientRegType") = paramMyAcCSM.EInvoiceShippingRecipientRegType
                newRowCSM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_NRIC
                newRowCSM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT
                newRowCSM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_BRN
                newRowCSM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_ARMY
                newRowCSM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormReferenceNumber
                newRowCSM("EInvoiceIncoterms") = paramMyAcCSM.EInvoiceIncoterms
                newRowCSM("EInvoiceFreeTradeAgreement") = paramMyAcCSM.EInvoiceFreeTradeAgreement
                newRowCSM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter
                newRowCSM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormNo2ReferenceNumber
                newRowCSM("EInvoiceAdditionalDiscountAmount") = paramMyAcCSM.EInvoiceAdditionalDiscountAmount
                newRowCSM("EInvoiceAdditionalFeeAmount") = paramMyAcCSM.EInvoiceAdditionalFeeAmount
                newRowCSM("EInvoiceOtherChargesIsEnabled") = paramMyAcCSM.EInvoiceOtherChargesIsEnabled
                newRowCSM("EInvoiceOtherChargesAmount") = paramMyAcCSM.EInvoiceOtherChargesAmount
                newRowCSM("EInvoiceOtherChargesReason") = paramMyAcCSM.EInvoiceOtherChargesReason
                ' Submission and validation results are copied the same direct way.
                newRowCSM("EInvoiceSubmissionUUID") = paramMyAcCSM.EInvoiceSubmissionUUID
                newRowCSM("EInvoiceValidationUUID") = paramMyAcCSM.EInvoiceValidationUUID
                If paramMyAcCSM.EInvoiceValidationDateTime Is Nothing Then
                    newRowCSM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    newRowCSM("EInvoiceValidationDateTime") = paramMyAcCSM.EInvoiceValidationDateTime
                End If
                If paramMyAcCSM.EInvoiceValidationDate Is Nothing Then
                    newRowCSM("EInvoiceValidationDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceValidationDate") = paramMyAcCSM.EInvoiceValidationDate
                End If
                newRowCSM("EInvoiceValidationLink") = paramMyAcCSM.EInvoiceValidationLink
                newRowCSM("EInvoiceSubmissionDocumentUUID") = paramMyAcCSM.EInvoiceSubmissionDocumentUUID
                newRowCSM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                newRowCSM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCSM.EInvoiceSubmissionDocumentIsRejected
                newRowCSM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode
                newRowCSM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage
                newRowCSM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget
                newRowCSM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCSM.EInvoiceSubmissionRequestDate Is Nothing Then
                    newRowCSM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceSubmissionRequestDate") = paramMyAcCSM.EInvoiceSubmissionRequestDate
                End If
                newRowCSM("EInvoiceSubmissionRequestBy") = paramMyAcCSM.EInvoiceSubmissionRequestBy
                newRowCSM("EInvoiceSubmissionRequestBody") = paramMyAcCSM.EInvoiceSubmissionRequestBody
                If paramMyAcCSM.EInvoiceSubmissionResponseDate Is Nothing Then
                    newRowCSM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceSubmissionResponseDate") = paramMyAcCSM.EInvoiceSubmissionResponseDate
                End If
                newRowCSM("EInvoiceSubmissionResponseBy") = paramMyAcCSM.EInvoiceSubmissionResponseBy
                newRowCSM("EInvoiceSubmissionResponseBody") = paramMyAcCSM.EInvoiceSubmissionResponseBody
                newRowCSM("EInvoiceSubmissionResponseIsError") = paramMyAcCSM.EInvoiceSubmissionResponseIsError
                newRowCSM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode
                newRowCSM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorCode
                newRowCSM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceSubmissionResponseErrorMessage
                newRowCSM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceSubmissionResponseErrorTarget
                newRowCSM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCSM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionRequestDate") = paramMyAcCSM.EInvoiceGetSubmissionRequestDate
                End If
                newRowCSM("EInvoiceGetSubmissionRequestBy") = paramMyAcCSM.EInvoiceGetSubmissionRequestBy
                newRowCSM("EInvoiceGetSubmissionRequestBody") = paramMyAcCSM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCSM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionResponseDate") = paramMyAcCSM.EInvoiceGetSubmissionResponseDate
                End If
                newRowCSM("EInvoiceGetSubmissionResponseBy") = paramMyAcCSM.EInvoiceGetSubmissionResponseBy
                newRowCSM("EInvoiceGetSubmissionResponseBody") = paramMyAcCSM.EInvoiceGetSubmissionResponseBody
                newRowCSM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCSM.EInvoiceGetSubmissionResponseIsError
                newRowCSM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                newRowCSM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorCode
                newRowCSM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorMessage
                newRowCSM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorTarget
                newRowCSM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorDetails
                newRowCSM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID
                newRowCSM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                newRowCSM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputOverallStatus
                newRowCSM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentUUID
                newRowCSM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                newRowCSM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentLongID
                newRowCSM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID
                newRowCSM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName
                newRowCSM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                newRowCSM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                newRowCSM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName
                newRowCSM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID
                newRowCSM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                newRowCSM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales
                newRowCSM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                newRowCSM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount
                newRowCSM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotal
                newRowCSM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    newRowCSM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    newRowCSM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                newRowCSM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason
                newRowCSM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCSM.EInvoiceCancelRequestDate Is Nothing Then
                    newRowCSM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceCancelRequestDate") = paramMyAcCSM.EInvoiceCancelRequestDate
                End If
                newRowCSM("EInvoiceCancelRequestBy") = paramMyAcCSM.EInvoiceCancelRequestBy
                newRowCSM("EInvoiceCancelRequestBody") = paramMyAcCSM.EInvoiceCancelRequestBody
                If paramMyAcCSM.EInvoiceCancelResponseDate Is Nothing Then
                    newRowCSM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceCancelResponseDate") = paramMyAcCSM.EInvoiceCancelResponseDate
                End If
                newRowCSM("EInvoiceCancelResponseBy") = paramMyAcCSM.EInvoiceCancelResponseBy
                newRowCSM("EInvoiceCancelResponseBody") = paramMyAcCSM.EInvoiceCancelResponseBody
                newRowCSM("EInvoiceCancelResponseIsError") = paramMyAcCSM.EInvoiceCancelResponseIsError
                newRowCSM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceCancelResponseErrorHttpStatusCode
                newRowCSM("EInvoiceCancelResponseErrorCode") = paramMyAcCSM.EInvoiceCancelResponseErrorCode
                newRowCSM("EInvoiceCancelResponseErrorMessage") = paramMyAcCSM.EInvoiceCancelResponseErrorMessage
                newRowCSM("EInvoiceCancelResponseErrorTarget") = paramMyAcCSM.EInvoiceCancelResponseErrorTarget
                newRowCSM("EInvoiceCancelResponseErrorDetails") = paramMyAcCSM.EInvoiceCancelResponseErrorDetails

                newRowCSM("EInvoiceProcessStamp") = paramMyAcCSM.EInvoiceProcessStamp
                newRowCSM("EInvoiceProcessName") = paramMyAcCSM.EInvoiceProcessName
                newRowCSM("EInvoiceProcessBy") = paramMyAcCSM.EInvoiceProcessBy
                If paramMyAcCSM.EInvoiceProcessStartDate Is Nothing Then
                    newRowCSM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceProcessStartDate") = paramMyAcCSM.EInvoiceProcessStartDate
                End If
                If paramMyAcCSM.EInvoiceProcessEndDate Is Nothing Then
                    newRowCSM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    newRowCSM("EInvoiceProcessEndDate") = paramMyAcCSM.EInvoiceProcessEndDate
                End If
                newRowCSM("EInvoiceProcessLog") = paramMyAcCSM.EInvoiceProcessLog

                newRowCSM("EInvoiceSEPSelfServiceUrl") = paramMyAcCSM.EInvoiceSEPSelfServiceUrl

                'Invoice Credit Note UUID
                newRowCSM("EInvoiceMatchType") = paramMyAcCSM.EInvoiceMatchType
                newRowCSM("EInvoiceMatchDocumentNo") = paramMyAcCSM.EInvoiceMatchDocumentNo
                newRowCSM("EInvoiceMatchReferenceNumber") = paramMyAcCSM.EInvoiceMatchReferenceNumber

                ' The new row is in the Added state, so Update inserts it.
                dtAcCSM.Rows.Add(newRowCSM)
                'End of Push data into AcCSM Table

                'Push data into AcCSD Table
                For Each AcCSD As SmartAcc.DynaMod.Models.AcCSD In paramMyAcCSD
                    ' One new row per line in paramMyAcCSD, kept in list order. An empty list adds
                    ' none, and Update then inserts no lines.
                    Dim newRowCSD As DataRow = dtAcCSD.NewRow()
                    ' Each line's DocumentNo comes from its own model and is copied without being
                    ' compared to the header's.
                    newRowCSD("DocumentNo") = AcCSD.DocumentNo
                    newRowCSD("ItemNo") = AcCSD.ItemNo
                    newRowCSD("RecNo") = AcCSD.RecNo
                    newRowCSD("AcCompanyID") = AcCSD.AcCompanyID
                    newRowCSD("AcStockID") = AcCSD.AcStockID
                    newRowCSD("AcStockUOMID") = AcCSD.AcStockUOMID
                    newRowCSD("StockBarcode") = AcCSD.StockBarcode
                    newRowCSD("ItemNotes") = AcCSD.ItemNotes
                    newRowCSD("ItemCost") = AcCSD.ItemCost
                    newRowCSD("ItemQuantity") = AcCSD.ItemQuantity
                    newRowCSD("ItemPrice") = AcCSD.ItemPrice
                    newRowCSD("ItemAmount") = AcCSD.ItemAmount
                    newRowCSD("ItemDiscount1Amount") = AcCSD.ItemDiscount1Amount
                    newRowCSD("ItemDiscount2Amount") = AcCSD.ItemDiscount2Amount
                    newRowCSD("ItemDiscount3Amount") = AcCSD.ItemDiscount3Amount
                    newRowCSD("ItemDiscount1Percent") = AcCSD.ItemDiscount1Percent
                    newRowCSD("ItemDiscount2Percent") = AcCSD.ItemDiscount2Percent
                    newRowCSD("ItemDiscount3Percent") = AcCSD.ItemDiscount3Percent
                    newRowCSD("ItemTotal") = AcCSD.ItemTotal
                    newRowCSD("ItemPromotionPrice") = AcCSD.ItemPromotionPrice
                    newRowCSD("AcSalesmanID") = AcCSD.AcSalesmanID
                    newRowCSD("AcDiscountCode") = AcCSD.AcDiscountCode
                    newRowCSD("DiscountReason") = AcCSD.DiscountReason
                    newRowCSD("VoidReason") = AcCSD.VoidReason
                    newRowCSD("CreateBy") = AcCSD.CreateBy
                    newRowCSD("CreateDate") = AcCSD.CreateDate
                    newRowCSD("EditBy") = AcCSD.EditBy
                    newRowCSD("EditDate") = AcCSD.EditDate
                    newRowCSD("Stamp") = AcCSD.Stamp
                    newRowCSD("IsTradeIn") = AcCSD.IsTradeIn
                    newRowCSD("AcTaxID") = AcCSD.AcTaxID
                    newRowCSD("ItemIsGSTExclusive") = AcCSD.ItemIsGSTExclusive
                    newRowCSD("ItemGSTPercent") = AcCSD.ItemGSTPercent
                    newRowCSD("ItemPriceInput") = AcCSD.ItemPriceInput
                    newRowCSD("ItemPriceWithGST") = AcCSD.ItemPriceWithGST
                    newRowCSD("ItemPriceWithoutGST") = AcCSD.ItemPriceWithoutGST
                    newRowCSD("ItemDiscountType") = AcCSD.ItemDiscountType
                    newRowCSD("ItemDiscountAmount") = AcCSD.ItemDiscountAmount
                    newRowCSD("ItemDiscountAmountWithGST") = AcCSD.ItemDiscountAmountWithGST
                    newRowCSD("ItemDiscountAmountWithoutGST") = AcCSD.ItemDiscountAmountWithoutGST
                    newRowCSD("ItemTotalWithGST") = AcCSD.ItemTotalWithGST
                    newRowCSD("ItemGSTAmount") = AcCSD.ItemGSTAmount
                    newRowCSD("ItemLocalGSTAmount") = AcCSD.ItemLocalGSTAmount
                    newRowCSD("MatchIsActive") = AcCSD.MatchIsActive
                    newRowCSD("MatchType") = AcCSD.MatchType
                    newRowCSD("MatchDocumentNo") = AcCSD.MatchDocumentNo
                    newRowCSD("MatchItemNo") = AcCSD.MatchItemNo
                    newRowCSD("ItemDisplaySeq") = AcCSD.ItemDisplaySeq
                    newRowCSD("ItemIsGSTInclusive") = AcCSD.ItemIsGSTInclusive
                    newRowCSD("ItemIsCapitalGoods") = AcCSD.ItemIsCapitalGoods
                    newRowCSD("ItemTotalWithoutGST") = AcCSD.ItemTotalWithoutGST
                    newRowCSD("AccountNoItem") = AcCSD.AccountNoItem
                    newRowCSD("AccountNoGST") = AcCSD.AccountNoGST
                    newRowCSD("AcAccountDepartmentID") = AcCSD.AcAccountDepartmentID
                    newRowCSD("AcAccountJobID") = AcCSD.AcAccountJobID
                    newRowCSD("AcDocumentChannelID") = AcCSD.AcDocumentChannelID
                    newRowCSD("AcSalesmanID02") = AcCSD.AcSalesmanID02
                    newRowCSD("SalesmanCommissionAmount") = AcCSD.SalesmanCommissionAmount
                    newRowCSD("SalesmanCommissionAmount02") = AcCSD.SalesmanCommissionAmount02
                    newRowCSD("AcTariffID") = AcCSD.AcTariffID
                    newRowCSD("ItemRemark3") = AcCSD.ItemRemark3
                    ' The line ID AcCSDID is copied from the model; no ID is generated here.
                    newRowCSD("AcCSDID") = AcCSD.AcCSDID
                    newRowCSD("PositionNo") = AcCSD.PositionNo
                    newRowCSD("AutoCouponFixDiscAmt") = AcCSD.AutoCouponFixDiscAmt
                    newRowCSD("AutoCoupon") = AcCSD.AutoCoupon
                    newRowCSD("AcEInvoiceItemClassificationID") = AcCSD.AcEInvoiceItemClassificationID
                    newRowCSD("EInvoiceItemDescription") = AcCSD.EInvoiceItemDescription
                    newRowCSD("EInvoiceItemUnitPrice") = AcCSD.EInvoiceItemUnitPrice
                    newRowCSD("AcEInvoiceItemTaxTypeID") = AcCSD.AcEInvoiceItemTaxTypeID
                    newRowCSD("EInvoiceItemTaxRate") = AcCSD.EInvoiceItemTaxRate
                    newRowCSD("EInvoiceItemTaxAmount") = AcCSD.EInvoiceItemTaxAmount
                    newRowCSD("EInvoiceItemTaxExemptionDetails") = AcCSD.EInvoiceItemTaxExemptionDetails
                    newRowCSD("EInvoiceItemAmountExemptedFromTax") = AcCSD.EInvoiceItemAmountExemptedFromTax
                    newRowCSD("EInvoiceItemSubTotal") = AcCSD.EInvoiceItemSubTotal
                    newRowCSD("EInvoiceItemTotalExcludingTax") = AcCSD.EInvoiceItemTotalExcludingTax
                    newRowCSD("EInvoiceItemQuantity") = AcCSD.EInvoiceItemQuantity
                    newRowCSD("EInvoiceItemMeasurement") = AcCSD.EInvoiceItemMeasurement
                    newRowCSD("EInvoiceItemDiscountRate") = AcCSD.EInvoiceItemDiscountRate
                    newRowCSD("EInvoiceItemDiscountAmount") = AcCSD.EInvoiceItemDiscountAmount
                    newRowCSD("EInvoiceItemFeeChargeRate") = AcCSD.EInvoiceItemFeeChargeRate
                    newRowCSD("EInvoiceItemFeeChargeAmount") = AcCSD.EInvoiceItemFeeChargeAmount
                    newRowCSD("EInvoiceItemProductTariffCode") = AcCSD.EInvoiceItemProductTariffCode
                    newRowCSD("AcEInvoiceItemOriginCountryID") = AcCSD.AcEInvoiceItemOriginCountryID
                    newRowCSD("AcINCardPointExemptID") = AcCSD.AcINCardPointExemptID

                    ' Each line is added in the Added state and becomes one INSERT.
                    dtAcCSD.Rows.Add(newRowCSD)
                Next
                'End of Push data into AcCSD

                'Push data into AcCSMPayment Table
                For Each AcCSMPayment As SmartAcc.DynaMod.Models.AcCSMPayment In paramMyAcCSMPayment
                    ' One row per payment, in list order; AcCSMPaymentID comes from the model.
                    Dim newRowCSMPayment As DataRow = dtAcCSMPayment.NewRow()
                    newRowCSMPayment("DocumentNo") = AcCSMPayment.DocumentNo
                    newRowCSMPayment("ItemNo") = AcCSMPayment.ItemNo
                    newRowCSMPayment("AcPaymentCode") = AcCSMPayment.AcPaymentCode
                    newRowCSMPayment("Amount") = AcCSMPayment.Amount
                    newRowCSMPayment("CardNo") = AcCSMPayment.CardNo
                    newRowCSMPayment("ApprovalCode") = AcCSMPayment.ApprovalCode
                    newRowCSMPayment("BankCharges") = AcCSMPayment.BankCharges
                    newRowCSMPayment("BankName") = AcCSMPayment.BankName
                    newRowCSMPayment("CardName") = AcCSMPayment.CardName
                    newRowCSMPayment("EwalletPaymentType") = AcCSMPayment.EwalletPaymentType
                    newRowCSMPayment("AcCSMPaymentID") = AcCSMPayment.AcCSMPaymentID

                    ' Payments are likewise inserted one row each.
                    dtAcCSMPayment.Rows.Add(newRowCSMPayment)
                Next

                'Push to table
                daAcCSM.Update(dtAcCSM)
                ' Update runs header, then lines, then payments, each as its own operation with no
                ' shared transaction. If the line insert throws, the header is already in AcCSM.
                daAcCSD.Update(dtAcCSD)
                ' Payments are written last. A failure here leaves the header and lines in place
                ' and returns False.
                daAcCSMPayment.Update(dtAcCSMPayment)
                'End of Push to table

                'End of start to push data into data table

            End Using

            myResult = True
        Catch ex As Exception
            myResult = False
            ' Only ex.Message is passed back, without the stack trace or inner exception.
            paramError = ex.Message
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one document on its own connection. Returns True when the
    ''' procedure completes; otherwise returns False with the message in paramError.
    ''' </summary>
    Public Function DoPostingTransaction(paramDocumentNo As String, myDBConnection As AcDBConnection, ByRef paramError As String) As Boolean
        ' Stays False unless ExecuteNonQuery returns without an exception.
        Dim isSuccess As Boolean = False
        Try
            ' A new connection from the stored connection string, separate from any connection the
            ' caller holds, so the posting is not part of any SqlTransaction the caller has open.
            Using myConnection As SqlConnection = New SqlConnection(myDBConnection.DBConnectionString)
                ' Opened explicitly, because ExecuteNonQuery, unlike Fill, needs an open
                ' connection.
                myConnection.Open()
                ' The procedure is invoked through EXEC text with a named parameter, so
                ' CommandType stays Text.
                Dim myCmd As SqlCommand = New SqlCommand("EXEC pfPostCusCashSales @DocumentNo", myConnection)
                With myCmd
                    .CommandType = CommandType.Text
                    ' 600 seconds is 10 minutes, against the default of 30 seconds.
                    .CommandTimeout = 600
                    ' AddWithValue takes its SQL type from the String it is given.
                    .Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                End With

                ' An error raised by pfPostCusCashSales surfaces here as an exception and is
                ' caught below.
                myCmd.ExecuteNonQuery()
                myConnection.Close()
            End Using
            isSuccess = True
        Catch ex As Exception
            ' Only the message is returned; paramError is untouched on success.
            paramError = ex.Message
            isSuccess = False
        End Try
        Return isSuccess
    End Function

    ''' <summary>
    ''' Add a new log record to Log Messages Control
    ''' </summary>
    ''' <param name="paramLog"></param>
    Protected Sub DoAddLog(paramLog As String)

        ' With no memo control attached, log text is dropped.
        If mmProcessLog IsNot Nothing Then
            ' InvokeRequired is True when the call comes from a thread other than the one that
            ' created the memo.
            If mmProcessLog.InvokeRequired Then
                ' Invoke runs the append on the control's own thread and waits for it. Appending
                ' directly from another thread would throw a cross-thread exception.
                mmProcessLog.Invoke(Sub() mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine)))
            Else
                'Else, direct update will be fine
                mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Add record to table: AcXilnexSalesSyncLog
    ''' </summary>
    ''' <param name="paramLogID"></param>
    ''' <param name="paramSyncOutletId"></param>
    ''' <param name="paramStartTs"></param>
    ''' <param name="paramEndTs"></param>
    ''' <param name="ActionBy"></param>
    ''' <param name="paramConnection"></param>
    ''' <param name="isComplete"></param>
    ''' <param name="errorMsg"></param>
    Protected Sub DoAddSyncLogToTable(paramLogID As String, paramSyncOutletId As String, paramStartTs As String, paramEndTs As String, ActionBy As String, paramConnection As SqlClient.SqlConnection, Optional isComplete As Boolean = False, Optional errorMsg As String = Nothing)

        ' Errors are shown in the memo and not raised, so a sync never fails because its log write
        ' failed.
        Try
            'Insert to AcXilnexSalesSyncLog
            Dim checkSaleSyncLogCmd As SymeTra = New SymeTra("EXEC [pfAcXilnexSalesSyncLogAddNewUpdateExists] @AcXilnexSalesSyncLogID#s, @AcLocationID#s, @startTimeStamp#s, @lastTimestamp#s, @ActionBy#s, @IsComplete#s, @Message#s")
            ' Called twice per outlet with the same ID: first with the outlet, the window and
            ' isComplete False, then with empty strings, the outcome and the error text.
            checkSaleSyncLogCmd.SetParameter("AcXilnexSalesSyncLogID", paramLogID, True)
            ' AcLocationID receives the outlet ID from the service, not the mapping's AcLocationID
            ' column.
            checkSaleSyncLogCmd.SetParameter("AcLocationID", paramSyncOutletId, True)
            checkSaleSyncLogCmd.SetParameter("startTimeStamp", paramStartTs, True)    ' can be empty
            checkSaleSyncLogCmd.SetParameter("lastTimestamp", paramEndTs, True)    ' can be empty
            checkSaleSyncLogCmd.SetParameter("ActionBy", ActionBy, True)
            ' The Boolean is stored in Y/N form through ConvertBooleanToYN.
            checkSaleSyncLogCmd.SetParameter("IsComplete", SmartLib.ConvertBooleanToYN(isComplete), True)
            ' Nothing on the first, pending call, and the error text on the final one.
            checkSaleSyncLogCmd.SetParameter("Message", errorMsg, True)
            ' Runs on the caller's connection outside any transaction, so the pending row stays
            ' even when the outlet's batch is rolled back.
            checkSaleSyncLogCmd.ExecuteNonQueryCommand(paramConnection)

        Catch ex As Exception
            ' The failure is reported in the memo only, and the caller continues.
            DoAddLog($"Failed to update Xilnex Sales Sync Log to table.{vbNewLine}{ex.Message}")
        End Try

    End Sub

    Protected Function DoAddXilnexSalesItem() As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Used only by the download overloads, for client shipping dates and the three payment dates;
    ''' header dates are stored without it.
    ''' </summary>
    Protected Function IsValidSqlDateTime(inputDate As Date) As Boolean
        Dim minDate As New Date(1753, 1, 1)
        Dim maxDate As New Date(9999, 12, 31)

        ' SQL Server datetime only holds year 1753 through year 9999. DateTime.MinValue (year 1)
        ' is what every parsed field holds when the source value was absent, and it returns False
        ' here, so callers store NULL instead of failing the insert. maxDate is midnight of the
        ' last day, so a time later on that day also returns False.
        Return Not (Date.Compare(inputDate, minDate) < 0 OrElse Date.Compare(inputDate, maxDate) > 0)
    End Function

    ''' <summary>
    ''' Maps a POS payment method to an AcPayment code and loads that row. cash gives CASH, card
    ''' gives the card type in upper case (VISA when empty), other gives a fixed code, and any other
    ''' method is used as given.
    ''' </summary>
    Private Function GetAcPayment(paramAcPaymentMethod As String, paramAcPaymentCardType As String, paramConnection As SqlClient.SqlConnection) As AcPayment

        Dim myAcPayment As AcPayment = New AcPayment
        Dim strAcPaymentCode As String = String.Empty

        ' A method of Nothing throws here, before the Try, and reaches the caller.
        If (paramAcPaymentMethod.ToLower().Equals("cash")) Then
            ' The method is lowered before comparison, so Cash and CASH both select this branch.
            strAcPaymentCode = "CASH"
        ElseIf (paramAcPaymentMethod.ToLower().Equals("card")) Then
            ' A card type of master becomes MASTER. An empty card type becomes VISA.
            strAcPaymentCode = IIf(String.IsNullOrEmpty(paramAcPaymentCardType), "VISA", paramAcPaymentCardType.ToUpper)
        ElseIf (paramAcPaymentMethod.ToLower().Equals("other")) Then
            ' other, in any casing, maps to the same fixed code.
            strAcPaymentCode = "IPAY88"
        Else
            ' Unlisted methods pass through unchanged and keep their original case.
            strAcPaymentCode = paramAcPaymentMethod
        End If

        Try
            ''Select values from AcPayment
            Dim strSQLPaymentCheck As SymeTra = New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
            ' The mapped code is the only filter; the query reads four columns of AcPayment.
            strSQLPaymentCheck.SetParameter("AcPaymentCode", strAcPaymentCode, True)
            Dim rsPayment As DataTable = strSQLPaymentCheck.ExecuteDataTable(paramConnection)
            ' When no row matches, the empty AcPayment object is returned, not Nothing. A query
            ' failure returns Nothing. If several rows match, the last one wins.
            For Each drPayment As DataRow In rsPayment.Rows
                myAcPayment.AcPaymentCode = drPayment("AcPaymentCode").ToString
                myAcPayment.AcPaymentDesc = drPayment("AcPaymentDesc").ToString
                myAcPayment.PaymentType = drPayment("PaymentType").ToString
                myAcPayment.IsExcludeEInvoiceAmount = drPayment("IsExcludeEInvoiceAmount").ToString
            Next
        Catch ex As Exception
            myAcPayment = Nothing
        End Try

        Return myAcPayment
    End Function

    ''' <summary>
    ''' Builds the sale JSON from one header row and its detail rows, posts it, and always records
    ''' the outcome through the status procedure, as FAILED with the exception text when anything
    ''' throws. Returns DoPost's result, or False when an exception came before the post.
    ''' </summary>
    Public Function DoUploadSingleInvoiceToXilnex(drHeader As DataRow, myStore As SmartXilnexStore, paramConnection As SqlClient.SqlConnection) As Boolean
        ' Set only from the post result. Every failure before the post leaves it False.
        Dim blnResult As Boolean = False

        ' Kept outside the Try so the Catch can record whatever request text had been built.
        Dim strRequestMessageJson As String = ""
        Dim strResponseMessageJson As String = ""
        ' The store description serves as the outlet UID for outlet, confirmOutlet and the post.
        Dim strOutletUID As String = myStore.AcXilnexStoreDesc
        ' DocumentNo selects the detail rows and identifies the status row in both the success and
        ' the failure path.
        Dim strDocumentNo As String = drHeader("DocumentNo").ToString
        ' Captured before any work so the recorded start covers the whole call.
        Dim startSyncDateTime As DateTime = DateTime.Now

        Try

            'Get Sales Items
            Dim strSQL As SymeTra = New SymeTra("EXEC pfGetXilnexPOSSalesDetails @DocumentNo#s")
            strSQL.SetParameter("DocumentNo", strDocumentNo, True)
            ' The header's ClientID, ExchangeRate, DiscountIndicator and BillDiscountAmount are
            ' converted below without null checks. A NULL in any of them throws, and the call
            ' records FAILED without posting.
            Dim dtItems As DataTable = strSQL.ExecuteDataTable(paramConnection)
            'Create Xilnex Sales object manually
            Dim paramSalesInvoice As POCO.SalesInvoice = New POCO.SalesInvoice() With {
                .dateTime = ConvertToXilnexDateTime(drHeader("DocumentDateTime")),
                .salesPerson = drHeader("SalesPerson").ToString(),
                .cashier = drHeader("Cashier").ToString(),
                .externalReferenceId = drHeader("ExternalReferenceID").ToString(),
                .clientId = Convert.ToInt64(drHeader("ClientID")),
                .outlet = strOutletUID,
                .confirmOutlet = strOutletUID,
                .salesType = drHeader("SalesType").ToString(),
                .currencyCode = drHeader("CurrencyCode").ToString(),
                .exchangeRate = Convert.ToDecimal(drHeader("ExchangeRate")),
                .discountIndicator = Convert.ToInt32(drHeader("DiscountIndicator")),
                .recipientName = drHeader("RecipientName").ToString(),
                .recipientContact = drHeader("RecipientContact").ToString(),
                .customerEmail = drHeader("CustomerEmail").ToString(),
                .eLhdnTin = drHeader("E_LHDN_TIN").ToString(),
                .customerIdentificationType = drHeader("CustomerIdentificationType").ToString(),
                .customerIc = drHeader("CustomerIC").ToString(),
                .buyerSSTNumber = drHeader("BuyerSSTNumber").ToString(),
                .remark = drHeader("Remark").ToString(),
                .billdiscountamount = Convert.ToDecimal(drHeader("BillDiscountAmount")),
                .client = New POCO.ClientInfo With {.id = drHeader("ClientID").ToString()}
            }
            ' A billing address is sent only when its street is non-empty. City, state, zip code
            ' and country without a street are dropped.
            If Not String.IsNullOrEmpty(drHeader("BillingAddress_Street").ToString()) Then
                ' When present, all five billing parts are read as text, so a NULL city becomes an
                ' empty string in the request.
                paramSalesInvoice.billingAddress = New POCO.BillingAddress With {
                    .street = drHeader("BillingAddress_Street").ToString(),
                    .city = drHeader("BillingAddress_City").ToString(),
                    .state = drHeader("BillingAddress_State").ToString(),
                    .zipcode = drHeader("BillingAddress_ZipCode").ToString(),
                    .country = drHeader("BillingAddress_Country").ToString()
                }
            End If

            'Generate Items List
            For Each drItem As DataRow In dtItems.Rows
                ' Every line is sent with the same fixed itemCode rather than a code from the
                ' detail row. Name, quantity, tax code, price, classification, tax type, country
                ' code and scan code come from the row, and a NULL ItemQuantity or EnterPrice
                ' throws in Convert.ToDecimal.
                Dim myItem As POCO.SalesItem = New POCO.SalesItem() With {
                    .itemCode = "37459",
                    .itemName = drItem("ItemName").ToString(),
                    .quantity = Convert.ToDecimal(drItem("ItemQuantity")),
                    .taxCode = drItem("TaxCode").ToString(),
                    .enterPrice = Convert.ToDecimal(drItem("EnterPrice")),
                    .eLhdnClassificationCode = drItem("E_LHDN_ClassificationCode").ToString(),
                    .eLhdnTaxType = drItem("E_LHDN_TaxType").ToString(),
                    .eLhdnCountryCode = drItem("E_LHDN_CountryCode").ToString(),
                    .scanCode = drItem("ScanCode").ToString()
                }

                ' A NULL discount stays Nothing rather than becoming 0.
                myItem.discountAmount = If(Not IsDBNull(drItem("DiscountAmount")), New Decimal?(Convert.ToDecimal(drItem("DiscountAmount"))), Nothing)
                ' These three text fields turn NULL into an empty string, unlike discountAmount
                ' above, which stays Nothing.
                myItem.discountRemark = drItem("DiscountRemark").ToString()
                myItem.description = drItem("Description").ToString()
                myItem.remark = drItem("Remark").ToString()
                ' Only Y gives True. Anything else leaves Nothing, not False.
                myItem.isServiceCharge = If(drItem("IsServiceCharge").ToString() = "Y", New Boolean?(True), Nothing)


                ' Lines are added in the order the procedure returns them.
                paramSalesInvoice.items.Add(myItem)
            Next

            ' Generate request message JSON 
            Dim jsonObject As New JObject()
            ' The payload shape is {"sale": {...}}.
            jsonObject.Add("sale", JObject.FromObject(paramSalesInvoice))
            ' JObject.ToString without arguments produces indented JSON. This exact text is what
            ' is posted and what is recorded as RequestMessageJson.
            strRequestMessageJson = jsonObject.ToString()

            ' Call post sales
            Dim retXilnexRequest As ValbeRo.Xilnex.Request.PostSalesInvoiceRequest = New PostSalesInvoiceRequest(myStore)
            ' DoPost receives the JSON text and the outlet UID and returns a pair: a success flag
            ' and the response body.
            Dim tupleRet As (Boolean, String) = retXilnexRequest.DoPost(strRequestMessageJson, strOutletUID)
            ' From here on blnResult holds the post outcome, and later steps do not change it.
            blnResult = tupleRet.Item1
            strResponseMessageJson = tupleRet.Item2

            'Response Insertion result
            Dim resultSyncStatus As String = If(blnResult, "SUCCESS", "FAILED")
            ' These stay empty unless the response body parses and carries the expected parts.
            Dim resultResponseStatus As String = ""
            Dim resultMessageId As String = ""
            Dim resultSyncLog As String = ""
            ' Only an object-shaped body is parsed. An empty or non-JSON body leaves status,
            ' message id and log empty, and they are still recorded. Malformed JSON that starts
            ' with a brace throws in Parse and takes the FAILED path.
            If Not String.IsNullOrWhiteSpace(strResponseMessageJson) AndAlso strResponseMessageJson.TrimStart().StartsWith("{") Then
                Dim retResponseMessageJson As JObject = JObject.Parse(strResponseMessageJson)
                ' Value(Of String) returns Nothing when status is absent.
                resultResponseStatus = retResponseMessageJson.Value(Of String)("status")

                Dim retTokenData As JToken = retResponseMessageJson("data")
                ' data must be an object; an array or a plain value is ignored and leaves the log
                ' and message id empty.
                If retTokenData IsNot Nothing AndAlso retTokenData.Type = JTokenType.Object Then
                    Dim retTokenSale As JToken = retTokenData("sale")
                    If retTokenSale IsNot Nothing Then
                        ' The whole sale object from the response, as JSON text, becomes the sync
                        ' log.
                        resultSyncLog = retTokenSale.ToString
                        ' The message id comes from the first returned item. If items is missing,
                        ' the id stays empty.
                        Dim retTokenItem As JToken = retTokenSale("items")?.First
                        If retTokenItem IsNot Nothing Then
                            ' For a response whose first item has id 991, resultMessageId becomes
                            ' 991.
                            resultMessageId = retTokenItem.Value(Of String)("id")
                        End If
                    End If
                End If
            End If

            'Update to table
            Dim myCmd2 As SymeTra = New SymeTra("EXEC pfUpdateXilnexPOSSalesStatus @DocumentNo#s, @SyncStatus#s, @SyncLog#s, @RequestMessageJson#s, @ResponseStatus#s, @ResponseMessageID#s, @ResponseResultJson#s, @SyncBy#s, @SyncStartTime#s")
            myCmd2.SetParameter("DocumentNo", strDocumentNo, True)
            myCmd2.SetParameter("SyncStatus", resultSyncStatus, True)
            myCmd2.SetParameter("SyncLog", resultSyncLog.ToString(), True)
            myCmd2.SetParameter("RequestMessageJson", strRequestMessageJson, True)
            myCmd2.SetParameter("ResponseStatus", resultResponseStatus, True)
            myCmd2.SetParameter("ResponseMessageID", resultMessageId, True)
            myCmd2.SetParameter("ResponseResultJson", strResponseMessageJson, True)
            myCmd2.SetParameter("SyncBy", "SMART", True)
            ' SyncStartTime is the moment captured at the top of the method, passed as a DateTime
            ' without the extra True argument.
            myCmd2.SetParameter("SyncStartTime", startSyncDateTime)
            myCmd2.ExecuteNonQueryCommand(paramConnection)

        Catch ex As Exception
            'Insert an error record
            Dim myCmd2 As SymeTra = New SymeTra("EXEC pfUpdateXilnexPOSSalesStatus @DocumentNo#s, @SyncStatus#s, @SyncLog#s, @RequestMessageJson#s, @ResponseStatus#s, @ResponseMessageID#s, @ResponseResultJson#s, @SyncBy#s, @SyncStartTime#s")
            ' An exception from this write itself is not caught and reaches the caller.
            ' RequestMessageJson holds whatever was built so far, which is empty when the failure
            ' came before serialization.
            myCmd2.SetParameter("DocumentNo", strDocumentNo, True)
            ' SyncStatus is always FAILED here, and SyncLog gets ex.ToString(), which includes the
            ' stack trace, instead of the sale JSON.
            myCmd2.SetParameter("SyncStatus", "FAILED", True)
            myCmd2.SetParameter("SyncLog", ex.ToString(), True)
            myCmd2.SetParameter("RequestMessageJson", strRequestMessageJson, True)
            myCmd2.SetParameter("ResponseStatus", "", True)
            myCmd2.SetParameter("ResponseMessageID", "", True)
            myCmd2.SetParameter("ResponseResultJson", "", True)
            myCmd2.SetParameter("SyncBy", "SMART", True)
            myCmd2.SetParameter("SyncStartTime", startSyncDateTime)
            myCmd2.ExecuteNonQueryCommand(paramConnection)
        End Try

        ' Returned after either path. It tells the caller whether the post succeeded, not whether
        ' the status row was written.
        Return blnResult
    End Function

    ''' <summary>
    ''' Turns a database date into the text form the request uses: Convert.ToDateTime, then
    ''' ToUniversalTime, formatted with milliseconds and a trailing Z. ToUniversalTime treats a
    ''' value of Unspecified kind, as read from a SQL Server datetime, as local time, so on a UTC+8
    ''' machine 09:19:45.121 becomes 01:19:45.121Z. The download path's AssumeUniversal parsing
    ''' turns such text back into local time.
    ''' </summary>
    Private Function ConvertToXilnexDateTime(dateValue As Object) As String

        ' A missing date is sent as the current time.
        If IsDBNull(dateValue) OrElse dateValue Is Nothing Then
            ' The current time is taken in UTC, matching the Z suffix.
            Return Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        End If

        ' Convert the object to DateTime
        Dim dt As Date = Convert.ToDateTime(dateValue)

        ' Format the DateTime into the desired format and return
        Return dt.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
    End Function

End Class
End Namespace
