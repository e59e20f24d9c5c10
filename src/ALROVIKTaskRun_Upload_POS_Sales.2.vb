' Uploads POS sales documents to an external API in three passes by sales item type: C1 as sales
' orders, C2 as direct sales and C3 as refunds or voids. DoSyncData first loads the API address,
' credentials and endpoint paths from the active store rows into the public properties, then runs
' the three passes in that fixed order. Each pass reads the ready-to-upload headers, keeps the
' rows of its type, fetches each document's line, discount and tender tables, maps them into
' request objects and hands one header per call to its sender. Each sender gets a fresh access
' token, waits for the API result, and either marks the document SUCCESS or appends the API or
' exception message to the shared sync error log.
Imports SmartAccLibrary
Imports System.Data.SqlClient

Public Class ALROVIKTaskRun_Upload_POS_Sales
	Inherits ALROVIKTaskBase

	''' <summary>
	''' Replaced by a new connection at each DoSyncData call and used only to read the store
	''' settings; the posting passes reach the database through ALROVIKManager with the connection
	''' string instead.
	''' </summary>
	Private myConnection As New SqlConnection

	''' <summary>
	''' These seven values are copied from an AcALROVIKStore row in DoSyncData; the senders join
	''' BaseURL and an endpoint path with one slash, so a BaseURL of "api" and a SalesOrderEndPoint
	''' of "orders" give "api/orders".
	''' </summary>
	Public Property BaseURL As String
	Public Property ClientID As String
	Public Property ClientPassword As String
	Public Property GetAccessTokenEndPoint As String
	Public Property SalesOrderEndPoint As String
	Public Property CreateDirectSalesEndPoint As String
	Public Property RefundVoidSalesEndPoint As String
	''' <summary>
	''' The override only calls the base class and adds no behavior of its own.
	''' </summary>
	Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
		MyBase.RunProcess(paramSyncTriggerMethod)

	End Sub

	Public Sub New()
		' The task ID lets the base class tell this task apart from the other ALROVIK tasks.
		AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_UPLOAD_POS_SALES

	End Sub

	Protected Overrides Sub DoSyncData()
		MyBase.DoSyncData()

		' The connection is opened before the Try, so a failure to open goes to the caller instead
		' of the sync error log, and none of the three passes runs.
		myConnection = New SqlConnection(myDBConnection.DBConnectionString)
		myConnection.Open()

		Dim storeTable As New DataTable
		Try
			' Only stores flagged 'Y' are read, and the command timeout of 600 seconds gives the
			' query up to ten minutes.
			Using sqlDA As New SqlDataAdapter("SELECT * FROM AcALROVIKStore WHERE IsActive = 'Y'", myConnection)
				sqlDA.SelectCommand.CommandType = CommandType.Text
				sqlDA.SelectCommand.CommandTimeout = 600
				sqlDA.Fill(storeTable)
			End Using

			' Each row overwrites all seven properties, so with several active stores the passes
			' use the last row returned; with no active store the properties keep whatever values
			' they held before.
			For Each rowStore As DataRow In storeTable.Rows
				BaseURL = rowStore("BaseUrl").ToString
				ClientID = rowStore("ClientID").ToString
				ClientPassword = rowStore("ClientPassword").ToString
				GetAccessTokenEndPoint = rowStore("GetAccessTokenEndPoint").ToString
				SalesOrderEndPoint = rowStore("SalesOrderEndPoint").ToString
				CreateDirectSalesEndPoint = rowStore("CreateDirectSalesEndPoint").ToString
				RefundVoidSalesEndPoint = rowStore("RefundVoidSalesEndPoint").ToString
			Next

		Catch ex As Exception
			' A failure here is only logged; the three passes below still run with whatever
			' settings the properties hold.
			SyncErrorLog.AppendLine("Unable to retrieve ALROVIK store settings.")
			SyncErrorLog.AppendLine(ex.Message)
		Finally
			' Finally closes the connection whether or not the store read failed, before any API
			' work starts.
			myConnection.Close()
		End Try

		' The passes run in the fixed order C1, C2, C3, and each catches its own exceptions, so an
		' error in one pass does not stop the next.
		DoSalesOrderPosting()

		DoCreateDirectSalesPosting()

		DoRefundAndVoidSalesPosting()

	End Sub

	Private Sub DoSalesOrderPosting()
		Dim strCurrentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
		Dim intSuccessCount As Integer = 0
		Dim strDocNo As String = String.Empty
		Dim strLocationID As String = String.Empty
		Dim dtDocumentDate As Date = New Date(1899, 1, 1)
		Dim strProcessType As String = String.Empty
		Try
			' A new manager for this pass; it reads the headers and details, makes the API calls
			' and writes the sync status.
			Dim paramManager As New ALROVIKManager(myDBConnection.DBConnectionString)
			Dim oDataTable As DataTable = Nothing
			Dim strMessage As String = String.Empty
			' The manager fills oDataTable and strMessage through the arguments; on False only
			' strMessage is used and the whole pass is skipped.
			Dim blnResult As Boolean = paramManager.DoGetPosSalesReadyUploadHeader(oDataTable, strMessage)
			If blnResult = True Then
				oDataTable.TableName = "AcCARPOSSalesM"
				Dim intTotalRecords As Integer = oDataTable.Rows.Count
				Dim intCurrentRecord As Integer = 0
				' The bar's maximum and the total in the label count every header row, but the
				' position and counter move only for C1 rows; with 10 headers of which 4 are C1,
				' the label ends at 4/10.
				pbarMaster.Properties.Maximum = intTotalRecords
				pbarMaster.Position = 0
				' The Try encloses this whole loop, so an exception on one document, such as a
				' DBNull date in Convert.ToDateTime, ends the pass and the later C1 documents are
				' not sent in this run.
				For Each row As DataRow In oDataTable.Rows
					'Filter by item type = C1
					If row("AcALROVIKSalesItemTypeID").ToString = "C1" Then
						strDocNo = row("DocumentNo").ToString
						strLocationID = row("AcLocationID").ToString
						dtDocumentDate = Convert.ToDateTime(row("DocumentDate"))
						Dim strTerminalID = row("AcTerminalID").ToString
						Dim strProcessed = row("AcALROVIKSalesItemTypeID").ToString
						Dim dtTransStartTime = Convert.ToDateTime(row("TransStartTime"))
						Dim dtTransEndTime = Convert.ToDateTime(row("TransEndTime"))
						intSuccessCount += 1
						intCurrentRecord += 1
						pbarMaster.Position += 1
						' The same text goes to the label and, through DoAddLog, to the log; the
						' counts use the "n0" format, so 1234 shows as "1,234" under a culture
						' with comma grouping.
						lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]",
														 strDocNo, dtDocumentDate.ToString("yyyy-MM-dd"), strLocationID, intCurrentRecord.ToString("n0"), intTotalRecords.ToString("n0"))
						DoAddLog(lblProgress.Text)
						' Lets the form repaint the label and bar while this loop keeps the UI
						' thread busy.
						Application.DoEvents()
						'Get the detail records for this document.
						Dim returnDataSet As DataSet = Nothing
						' The details come back as a DataSet whose first three tables are, in
						' order, the lines, the line discounts and the tenders; the renaming below
						' relies on that order and on all three being present.
						Dim resultDetails As Boolean = paramManager.DoGetPosSalesReadyUploadDetails(strDocNo, returnDataSet)
						If resultDetails = True Then
							With returnDataSet
								.Tables(0).TableName = "AcCARPOSSalesD"
								.Tables(1).TableName = "AcCARPOSSalesDDiscount"
								.Tables(2).TableName = "AcCARPOSSalesMTender"
							End With

							Dim dtTranLine As DataTable = returnDataSet.Tables(0).Copy
							Dim dtTranLineDisc As DataTable = returnDataSet.Tables(1).Copy
							Dim dtTranLineTender As DataTable = returnDataSet.Tables(2).Copy

							Dim transLineDetList As New List(Of ALROVIK_POSAdvanceSales_Detail)
							' An empty filter keeps every line row, sorted by ItemNo so the
							' request lists the lines in item order.
							Dim rowsTranLine() As DataRow = dtTranLine.Select("", "ItemNo")
							For Each row1 In rowsTranLine
								Dim transLineDet As New ALROVIK_POSAdvanceSales_Detail
								With transLineDet
									.salesDetType = row1("SalesDetType").ToString
									.itemCode = row1("ItemCode").ToString
									.barcode = row1("Barcode").ToString
									.qtySold = row1("QtySold").ToString
									' Money fields are sent as text with exactly two decimals, so
									' 12.5 becomes "12.50" and 3.456 becomes "3.46"; VatAmt,
									' VatRate and the other fields keep the text form the database
									' value gives.
									.unitSellBefDisc = (Convert.ToDecimal(row1("UnitSellBefDiscount"))).ToString("F2")
									.unitSellAfterDisc = (Convert.ToDecimal(row1("UnitSellAfterDisc"))).ToString("F2")
									.extSalesAmt = (Convert.ToDecimal(row1("ExtSalesAmt"))).ToString("F2")
									.extNetSalesAmt = (Convert.ToDecimal(row1("ExtNetSalesAmt"))).ToString("F2")
									.vatAmt = row1("VatAmt").ToString
									.vatCode = row1("VatCode").ToString
									.vatRate = row1("VatRate").ToString
									.privilegeMember = row1("PrivilegeMember").ToString
									.priceOverwrite = row1("PriceOverwrite").ToString
									.batchNo = row1("BatchNo").ToString
									' The expiry date is sent only for batch items; a line with an
									' empty BatchNo gets an empty expiry date even if its row
									' holds one.
									If .batchNo.ToString = String.Empty Then
										.expiryDate = String.Empty

									Else
										.expiryDate = row1("ExpiryDate").ToString
									End If
								End With
								transLineDetList.Add(transLineDet)
							Next

							Dim transLineTenderList As New List(Of ALROVIK_POSAdvanceSales_Tender)
							' The filter text this builds narrows the tender rows to this
							' document, again in ItemNo order; the line rows above are taken
							' without such a filter.
							Dim sqlSelect As New SymeTra("DocumentNo=@DocumentNo#s")
							sqlSelect.SetParameter("DocumentNo", strDocNo, True)
							Dim rowsTranLineTender() As DataRow = dtTranLineTender.Select(sqlSelect.GenerateScript(False), "ItemNo")
							For Each row1 In rowsTranLineTender
								Dim transLineTender As New ALROVIK_POSAdvanceSales_Tender
								With transLineTender
									.paymentType = row1("PaymentType").ToString
									With transLineTender
										.paymentAmt = (Convert.ToDecimal(row1("PaymentAmt"))).ToString("F2")
										.voucherNo = row1("VoucherNo").ToString
										.creditCdNo = row1("CreditCardNo").ToString
										.paymentTransNo = row1("PaymentTransNo").ToString
										.merchantCd = row1("MerchantCode").ToString
										.approvalcd = row1("ApprovalCode").ToString
										.terminalId = row1("TerminalID").ToString
										.bankTransferNo = row1("BankTransferNo").ToString
										.deductedPoints = row1("DeductedPoints").ToString
										.couponNo = row1("CouponNo").ToString
									End With
								End With
								transLineTenderList.Add(transLineTender)
							Next

							' The request carries a list, but each call fills it with exactly one
							' header, so every document is a separate API call.
							Dim tranHeaderList As New List(Of ALROVIK_POSAdvanceSales_Master)
							Dim tranHeader As New ALROVIK_POSAdvanceSales_Master
							With tranHeader
								.store = row("Store").ToString
								.salesCapture = row("SalesCapture").ToString
								.salesType = row("SalesType").ToString
								.deliveryType = row("DeliveryType").ToString
								.stockLocation = row("StockLocation").ToString
								.deliveryMemo = row("DeliveryMemo").ToString
								.custName = row("CustName").ToString
								.custIC = row("CustIC").ToString
								.cusContact = row("CustContact").ToString
								.cusAddress = row("CustAddress").ToString
								' Dates go out as yyyy-MM-dd and times as HH:mm:ss, so 2 PM
								' becomes "14:00:00"; a DBNull in any of these columns throws and
								' ends the pass.
								.salesTransDate = Convert.ToDateTime(row("SalesTransDate")).ToString("yyyy-MM-dd")
								.storePosNum = row("StorePosNum").ToString
								.storePosTrans = row("StorePosTrans").ToString
								.transDate = Convert.ToDateTime(row("TransDate")).ToString("yyyy-MM-dd")
								.transStartTime = Convert.ToDateTime(row("TransStartTime")).ToString("HH:mm:ss")
								.transEndTime = Convert.ToDateTime(row("TransEndTime")).ToString("HH:mm:ss")
								.cashierId = row("CashierID").ToString
								.totalTender = row("TotalTender").ToString
								.roundingAmt = row("RoundingAmt").ToString
								.changeAmt = row("ChangeAmt").ToString
								.staffId = row("StaffID").ToString
								.memberNo = row("MemberNo").ToString
								.earnPoints = row("EarnPoints").ToString
								.bonusPoints = row("BonusPoints").ToString
								.posSalesType = row("PosSalesType").ToString
								.salesPerson = row("Salesperson").ToString
								.relationship = row("Relationship").ToString
								.patientName = row("PatientName").ToString
								.patientIC = row("PatientIC").ToString
								' The detail lists are attached only when they hold entries;
								' otherwise tenderDet and salesDet keep whatever the master type
								' gives them by default.
								If transLineTenderList.Count > 0 Then
									.tenderDet = transLineTenderList
								End If
								If transLineDetList.Count > 0 Then
									.salesDet = transLineDetList
								End If
							End With
							' The sender runs synchronously, so the next header is not handled
							' until this document's API call and status update finish.
							tranHeaderList.Add(tranHeader)

							' Run Job
							DoC1SalesOrder(strDocNo, paramManager, tranHeaderList)
						End If
					End If
				Next
				' Set even when some documents failed to send, since sender failures go to the
				' sync error log and not to this label.
				lblProgress.Text = "Process completed."
			Else
				' This message only goes to the label. The details go to the sync error log.
				lblProgress.Text = "Process completed with errors."
				SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
				SyncErrorLog.AppendLine(strMessage)
				Application.DoEvents()
			End If

			Application.DoEvents()
		Catch ex As Exception
			lblProgress.Text = "Process completed with errors."
			SyncErrorLog.AppendLine(ex.Message)
			' strLocationID holds the location of the latest C1 row reached, or is empty if the
			' failure came before any was read.
			SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
			Application.DoEvents()
		End Try
	End Sub

	Private Sub DoCreateDirectSalesPosting()
		Dim strCurrentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
		Dim intSuccessCount As Integer = 0
		Dim strDocNo As String = String.Empty
		Dim strLocationID As String = String.Empty
		Dim dtDocumentDate As Date = New Date(1899, 1, 1)
		Dim strProcessType As String = String.Empty
		Try
			Dim paramManager As New ALROVIKManager(myDBConnection.DBConnectionString)
			Dim oDataTable As DataTable = Nothing
			Dim strMessage As String = String.Empty
			Dim blnResult As Boolean = paramManager.DoGetPosSalesReadyUploadHeader(oDataTable, strMessage)
			If blnResult = True Then
				oDataTable.TableName = "AcCARPOSSalesM"
				Dim intTotalRecords As Integer = oDataTable.Rows.Count
				Dim intCurrentRecord As Integer = 0
				pbarMaster.Properties.Maximum = intTotalRecords
				pbarMaster.Position = 0
				For Each row As DataRow In oDataTable.Rows
					'Filter by item type = C2
					If row("AcALROVIKSalesItemTypeID").ToString = "C2" Then
						strDocNo = row("DocumentNo").ToString
						strLocationID = row("AcLocationID").ToString
						dtDocumentDate = Convert.ToDateTime(row("DocumentDate"))
						Dim strTerminalID = row("AcTerminalID").ToString
						Dim strProcessed = row("AcALROVIKSalesItemTypeID").ToString
						Dim dtTransStartTime = Convert.ToDateTime(row("TransStartTime"))
						Dim dtTransEndTime = Convert.ToDateTime(row("TransEndTime"))
						intSuccessCount += 1
						intCurrentRecord += 1
						pbarMaster.Position += 1
						lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]",
														 strDocNo, dtDocumentDate.ToString("yyyy-MM-dd"), strLocationID, intCurrentRecord.ToString("n0"), intTotalRecords.ToString("n0"))
						DoAddLog(lblProgress.Text)
						Application.DoEvents()
						'Get the detail records for this document.
						Dim returnDataSet As DataSet = Nothing
						Dim resultDetails As Boolean = paramManager.DoGetPosSalesReadyUploadDetails(strDocNo, returnDataSet)
						If resultDetails = True Then
							With returnDataSet
								.Tables(0).TableName = "AcCARPOSSalesD"
								.Tables(1).TableName = "AcCARPOSSalesDDiscount"
								.Tables(2).TableName = "AcCARPOSSalesMTender"
							End With

							Dim dtTranLine As DataTable = returnDataSet.Tables(0).Copy
							Dim dtTranLineDisc As DataTable = returnDataSet.Tables(1).Copy
							Dim dtTranLineTender As DataTable = returnDataSet.Tables(2).Copy

							Dim transLineDetList As New List(Of ALROVIK_POSDirectSales_Detail)
							Dim rowsTranLine() As DataRow = dtTranLine.Select("", "ItemNo")
							For Each row1 In rowsTranLine
								Dim transLineDet As New ALROVIK_POSDirectSales_Detail
								With transLineDet
									.salesDetType = row1("SalesDetType").ToString
									.itemCode = row1("ItemCode").ToString
									.barcode = row1("Barcode").ToString
									.qtySold = row1("QtySold").ToString
									.unitSellBefDisc = (Convert.ToDecimal(row1("UnitSellBefDiscount"))).ToString("F2")
									.unitSellAfterDisc = (Convert.ToDecimal(row1("UnitSellAfterDisc"))).ToString("F2")
									.extSalesAmt = (Convert.ToDecimal(row1("ExtSalesAmt"))).ToString("F2")
									.extNetSalesAmt = (Convert.ToDecimal(row1("ExtNetSalesAmt"))).ToString("F2")
									.vatAmt = row1("VatAmt").ToString
									.vatCode = row1("VatCode").ToString
									.vatRate = row1("VatRate").ToString
									.privilegeMember = row1("PrivilegeMember").ToString
									.priceOverwrite = row1("PriceOverwrite").ToString
									.batchNo = row1("BatchNo").ToString
									If .batchNo.ToString = String.Empty Then
										.expiryDate = String.Empty

									Else
										.expiryDate = row1("ExpiryDate").ToString
									End If
								End With
								transLineDetList.Add(transLineDet)
							Next

							Dim transLineTenderList As New List(Of ALROVIK_POSDirectSales_Tender)
							Dim sqlSelect As New SymeTra("DocumentNo=@DocumentNo#s")
							sqlSelect.SetParameter("DocumentNo", strDocNo, True)
							Dim rowsTranLineTender() As DataRow = dtTranLineTender.Select(sqlSelect.GenerateScript(False), "ItemNo")
							For Each row1 In rowsTranLineTender
								Dim transLineTender As New ALROVIK_POSDirectSales_Tender
								With transLineTender
									.paymentType = row1("PaymentType").ToString
									With transLineTender
										.paymentAmt = (Convert.ToDecimal(row1("PaymentAmt"))).ToString("F2")
										.voucherNo = row1("VoucherNo").ToString
										.creditCdNo = row1("CreditCardNo").ToString
										.paymentTransNo = row1("PaymentTransNo").ToString
										.merchantCd = row1("MerchantCode").ToString
										.approvalcd = row1("ApprovalCode").ToString
										.terminalId = row1("TerminalID").ToString
										.bankTransferNo = row1("BankTransferNo").ToString
										.deductedPoints = row1("DeductedPoints").ToString
										.couponNo = row1("CouponNo").ToString
									End With
								End With
								transLineTenderList.Add(transLineTender)
							Next

							Dim tranHeaderList As New List(Of ALROVIK_POSDirectSales_Master)
							Dim tranHeader As New ALROVIK_POSDirectSales_Master
							With tranHeader
								.store = row("Store").ToString
								.salesCapture = row("SalesCapture").ToString
								.salesType = row("SalesType").ToString
								.deliveryType = row("DeliveryType").ToString
								.stockLocation = row("StockLocation").ToString
								.deliveryMemo = row("DeliveryMemo").ToString
								' Unlike the C1 header, no customer IC, relationship or patient
								' fields are set here.
								.custName = row("CustName").ToString
								.cusContact = row("CustContact").ToString
								.cusAddress = row("CustAddress").ToString
								.salesTransDate = Convert.ToDateTime(row("SalesTransDate")).ToString("yyyy-MM-dd")
								.storePosNum = row("StorePosNum").ToString
								.storePosTrans = row("StorePosTrans").ToString
								.transDate = Convert.ToDateTime(row("TransDate")).ToString("yyyy-MM-dd")
								.transStartTime = Convert.ToDateTime(row("TransStartTime")).ToString("HH:mm:ss")
								.transEndTime = Convert.ToDateTime(row("TransEndTime")).ToString("HH:mm:ss")
								.cashierId = row("CashierID").ToString
								.totalTender = row("TotalTender").ToString
								.roundingAmt = row("RoundingAmt").ToString
								.changeAmt = row("ChangeAmt").ToString
								.staffId = row("StaffID").ToString
								.memberNo = row("MemberNo").ToString
								.earnPoints = row("EarnPoints").ToString
								.bonusPoints = row("BonusPoints").ToString
								.posSalesType = row("PosSalesType").ToString
								.salesPerson = row("Salesperson").ToString
								If transLineTenderList.Count > 0 Then
									.tenderDet = transLineTenderList
								End If
								If transLineDetList.Count > 0 Then
									.salesDet = transLineDetList
								End If
							End With
							' The one-header list goes to CreateDirectSalesEndPoint through
							' DoC2CreateDirectSales, which blocks until the call ends.
							tranHeaderList.Add(tranHeader)

							' Run Job
							DoC2CreateDirectSales(strDocNo, paramManager, tranHeaderList)
						End If
					End If
				Next
				lblProgress.Text = "Process completed."
			Else
				lblProgress.Text = "Process completed with errors."
				SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
				SyncErrorLog.AppendLine(strMessage)
				Application.DoEvents()
			End If

			Application.DoEvents()
		Catch ex As Exception
			lblProgress.Text = "Process completed with errors."
			SyncErrorLog.AppendLine(ex.Message)
			SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
			Application.DoEvents()
		End Try
	End Sub

	Private Sub DoRefundAndVoidSalesPosting()
		Dim strCurrentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
		Dim intSuccessCount As Integer = 0
		Dim strDocNo As String = String.Empty
		Dim strLocationID As String = String.Empty
		Dim dtDocumentDate As Date = New Date(1899, 1, 1)
		Dim strProcessType As String = String.Empty
		Try
			Dim paramManager As New ALROVIKManager(myDBConnection.DBConnectionString)
			Dim oDataTable As DataTable = Nothing
			Dim strMessage As String = String.Empty
			Dim blnResult As Boolean = paramManager.DoGetPosSalesReadyUploadHeader(oDataTable, strMessage)
			If blnResult = True Then
				oDataTable.TableName = "AcCARPOSSalesM"
				Dim intTotalRecords As Integer = oDataTable.Rows.Count
				Dim intCurrentRecord As Integer = 0
				pbarMaster.Properties.Maximum = intTotalRecords
				pbarMaster.Position = 0
				For Each row As DataRow In oDataTable.Rows
					'Filter by item type = C3
					If row("AcALROVIKSalesItemTypeID").ToString = "C3" Then
						strDocNo = row("DocumentNo").ToString
						strLocationID = row("AcLocationID").ToString
						dtDocumentDate = Convert.ToDateTime(row("DocumentDate"))
						Dim strTerminalID = row("AcTerminalID").ToString
						Dim strProcessed = row("AcALROVIKSalesItemTypeID").ToString
						Dim dtTransStartTime = Convert.ToDateTime(row("TransStartTime"))
						Dim dtTransEndTime = Convert.ToDateTime(row("TransEndTime"))
						intSuccessCount += 1
						intCurrentRecord += 1
						pbarMaster.Position += 1
						lblProgress.Text = String.Format("Posting: {0} [Document Date: {1}, Location: {2}] [{3}/{4} Records]",
														 strDocNo, dtDocumentDate.ToString("yyyy-MM-dd"), strLocationID, intCurrentRecord.ToString("n0"), intTotalRecords.ToString("n0"))
						DoAddLog(lblProgress.Text)
						Application.DoEvents()
						'Get the detail records for this document.
						Dim returnDataSet As DataSet = Nothing
						Dim resultDetails As Boolean = paramManager.DoGetPosSalesReadyUploadDetails(strDocNo, returnDataSet)
						If resultDetails = True Then
							With returnDataSet
								.Tables(0).TableName = "AcCARPOSSalesD"
								.Tables(1).TableName = "AcCARPOSSalesDDiscount"
								.Tables(2).TableName = "AcCARPOSSalesMTender"
							End With

							Dim dtTranLine As DataTable = returnDataSet.Tables(0).Copy
							Dim dtTranLineDisc As DataTable = returnDataSet.Tables(1).Copy
							Dim dtTranLineTender As DataTable = returnDataSet.Tables(2).Copy

							Dim transLineDetList As New List(Of ALROVIK_POSRefundVoidSales_Detail)
							Dim rowsTranLine() As DataRow = dtTranLine.Select("", "ItemNo")
							For Each row1 In rowsTranLine
								Dim transLineDet As New ALROVIK_POSRefundVoidSales_Detail
								With transLineDet
									.salesDetType = row1("SalesDetType").ToString
									.itemCode = row1("ItemCode").ToString
									.barcode = row1("Barcode").ToString
									.qtySold = row1("QtySold").ToString
									.unitSellBefDisc = (Convert.ToDecimal(row1("UnitSellBefDiscount"))).ToString("F2")
									.unitSellAfterDisc = (Convert.ToDecimal(row1("UnitSellAfterDisc"))).ToString("F2")
									.extSalesAmt = (Convert.ToDecimal(row1("ExtSalesAmt"))).ToString("F2")
									.extNetSalesAmt = (Convert.ToDecimal(row1("ExtNetSalesAmt"))).ToString("F2")
									.vatAmt = row1("VatAmt").ToString
									.vatCode = row1("VatCode").ToString
									.vatRate = row1("VatRate").ToString
									.privilegeMember = row1("PrivilegeMember").ToString
									.priceOverwrite = row1("PriceOverwrite").ToString
									.batchNo = row1("BatchNo").ToString
									If .batchNo.ToString = String.Empty Then
										.expiryDate = String.Empty

									Else
										.expiryDate = row1("ExpiryDate").ToString
									End If
								End With
								transLineDetList.Add(transLineDet)
							Next

							Dim transLineTenderList As New List(Of ALROVIK_POSRefundVoidSales_Tender)
							Dim sqlSelect As New SymeTra("DocumentNo=@DocumentNo#s")
							sqlSelect.SetParameter("DocumentNo", strDocNo, True)
							Dim rowsTranLineTender() As DataRow = dtTranLineTender.Select(sqlSelect.GenerateScript(False), "ItemNo")
							For Each row1 In rowsTranLineTender
								Dim transLineTender As New ALROVIK_POSRefundVoidSales_Tender
								With transLineTender
									.paymentType = row1("PaymentType").ToString
									With transLineTender
										.paymentAmt = (Convert.ToDecimal(row1("PaymentAmt"))).ToString("F2")
										.voucherNo = row1("VoucherNo").ToString
										.creditCdNo = row1("CreditCardNo").ToString
										.paymentTransNo = row1("PaymentTransNo").ToString
										.merchantCd = row1("MerchantCode").ToString
										.approvalcd = row1("ApprovalCode").ToString
										.terminalId = row1("TerminalID").ToString
										.bankTransferNo = row1("BankTransferNo").ToString
										.deductedPoints = row1("DeductedPoints").ToString
										.couponNo = row1("CouponNo").ToString
									End With
								End With
								transLineTenderList.Add(transLineTender)
							Next

							Dim tranHeaderList As New List(Of ALROVIK_POSRefundVoidSales_Master)
							Dim tranHeader As New ALROVIK_POSRefundVoidSales_Master
							With tranHeader
								.store = row("Store").ToString
								' The refund header carries the sales transaction type and the
								' original sale's store, date, transaction and memo instead of the
								' customer and delivery fields.
								.salesTransType = row("SalesTransType").ToString
								.salesCapture = row("SalesCapture").ToString
								.salesType = row("SalesType").ToString
								.salesTransDate = Convert.ToDateTime(row("SalesTransDate")).ToString("yyyy-MM-dd")
								.storePosNum = row("StorePosNum").ToString
								.storePosTrans = row("StorePosTrans").ToString
								.transDate = Convert.ToDateTime(row("TransDate")).ToString("yyyy-MM-dd")
								.transStartTime = Convert.ToDateTime(row("TransStartTime")).ToString("HH:mm:ss")
								.transEndTime = Convert.ToDateTime(row("TransEndTime")).ToString("HH:mm:ss")
								.cashierId = row("CashierID").ToString
								.totalTender = row("TotalTender").ToString
								.roundingAmt = row("RoundingAmt").ToString
								.changeAmt = row("ChangeAmt").ToString
								.staffId = row("StaffID").ToString
								.memberNo = row("MemberNo").ToString
								.refundOriStore = row("RefundOriStore").ToString
								' RefundOriSalesDate must be present: a DBNull here throws and
								' ends the C3 pass, just as the other date columns do.
								.refundOriSalesDate = Convert.ToDateTime(row("RefundOriSalesDate")).ToString("yyyy-MM-dd")
								.refundOriTrans = row("RefundOriTrans").ToString
								.refundOriMemo = row("RefundOriMemo").ToString
								' Reason code and description are always sent empty; no column
								' feeds them.
								.reasonCd = String.Empty
								.reasonDesc = String.Empty
								.earnPoints = row("EarnPoints").ToString
								.bonusPoints = row("BonusPoints").ToString
								.posSalesType = row("PosSalesType").ToString
								.salesPerson = row("Salesperson").ToString
								If transLineTenderList.Count > 0 Then
									.tenderDet = transLineTenderList
								End If
								If transLineDetList.Count > 0 Then
									.salesDet = transLineDetList
								End If
							End With
							tranHeaderList.Add(tranHeader)

							' Run Job
							DoC3RefundVoidSales(strDocNo, paramManager, tranHeaderList)
						End If
					End If
				Next
				lblProgress.Text = "Process completed."
			Else
				lblProgress.Text = "Process completed with errors."
				SyncErrorLog.AppendLine("Unable to retrieve POS Sales Header.")
				SyncErrorLog.AppendLine(strMessage)
				Application.DoEvents()
			End If

			Application.DoEvents()
		Catch ex As Exception
			lblProgress.Text = "Process completed with errors."
			SyncErrorLog.AppendLine(ex.Message)
			SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
			Application.DoEvents()
		End Try
	End Sub

	''' <summary>
	''' Builds a DataTable named after T with one column per public instance property, in the order
	''' reflection returns them, and one row per item; an empty list gives the columns with no rows.
	''' </summary>
	Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
		Dim dataTable As New DataTable(GetType(T).Name)
		Dim props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
		For Each prop As Reflection.PropertyInfo In props
			' A Nullable(Of X) property becomes a column of X, since a DataTable column cannot
			' take a Nullable type; an Integer? property gives an Integer column.
			Dim underlyingType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
			' A property named exactly Quantity always gets a Decimal column, whatever its
			' declared type.
			If prop.Name = "Quantity" Then
				dataTable.Columns.Add(prop.Name, GetType(Decimal))
			Else
				dataTable.Columns.Add(prop.Name, underlyingType)
			End If
		Next
		For Each item As T In items
			Dim values(props.Length - 1) As Object
			For i As Integer = 0 To props.Length - 1
				' Values are read in the same property order as the columns, so each array slot
				' lines up with its column.
				values(i) = props(i).GetValue(item, Nothing)
			Next
			dataTable.Rows.Add(values)
		Next
		Return dataTable
	End Function

	''' <summary>
	''' Returns the token from the response entity. On failure it returns an empty string and adds
	''' the first field message, or the exception text, to the sync error log.
	''' </summary>
	Private Async Function DoGetALROVIKAccessToken(paramManager As ALROVIKManager) As Task(Of String)
		' The endpoint joins BaseURL and the token path with one slash, so a BaseURL that already
		' ends in a slash gives two.
		Dim strEndPoint As String = String.Format("{0}/{1}", BaseURL, GetAccessTokenEndPoint)
		Dim strResult As String = String.Empty
		Dim alrovikParam As New ALROVIK_GetAccessToken With {
			.username = ClientID,
			.password = ClientPassword
		}
		' Item1 is the success flag and Item2 the payload: a response object on success, and on
		' failure either a response object or a string with the exception text.
		Dim apiResult = Await paramManager.CallApiGetAccessTokenAsync(alrovikParam, strEndPoint)
		Dim success As Boolean = apiResult.Item1
		Dim outputValue As Object = apiResult.Item2
		If success Then
			Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
			' The entity field holds the token text, which the senders pass on unchanged.
			strResult = objResponse.entity
		Else
			If TypeOf outputValue Is ALROVIK_API_Response Then
				Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
				' Only the first field message is logged, even when the response holds several.
				If objResponse.messages.fields.Count > 0 Then
					Dim errorMessage = String.Empty
					errorMessage = String.Format("Error: {0}", objResponse.messages.fields(0).message)
					SyncErrorLog.AppendLine(String.Format("Get Access Token - {0}", errorMessage))
				End If
			ElseIf TypeOf outputValue Is String Then
				Dim errorMessage As String = CType(outputValue, String)
				SyncErrorLog.AppendLine(String.Format("Get Access Token - Exception: {0}", errorMessage))
			End If
		End If
		' An empty result still goes back to the sender, which then calls its endpoint with the
		' empty token.
		Return strResult
	End Function

	''' <summary>
	''' Sends one advance sales order and, when the upload is accepted, marks the document as
	''' SUCCESS. Its caller waits for it, and its exceptions reach the caller's Try.
	''' </summary>
	Private Sub DoC1SalesOrder(paramDocumentNo As String, paramManager As ALROVIKManager, paramTranHeaderList As List(Of ALROVIK_POSAdvanceSales_Master))
		' The wrapper holds the one-header list under the property the sales order request uses.
		Dim alrovikParam As New ALROVIK_POS_C1_SalesOrder With {
			.POSAdvanceSales = paramTranHeaderList
		}

		Dim strEndPoint As String = String.Format("{0}/{1}", BaseURL, SalesOrderEndPoint)
		' Task.Run puts each async call on a thread-pool thread and GetAwaiter().GetResult()
		' blocks here until it ends, so its continuations do not need the blocked UI thread and
		' any exception is rethrown unwrapped to the caller's Try; a new token is fetched for
		' every document.
		Dim strAccessToken As String = Task.Run(Function() DoGetALROVIKAccessToken(paramManager)).GetAwaiter().GetResult()
		Dim apiResult = Task.Run(Function() paramManager.CallApiSalesOrderAsync(alrovikParam, strEndPoint, strAccessToken)).GetAwaiter().GetResult()
		Dim success As Boolean = apiResult.Item1
		Dim outputValue As Object = apiResult.Item2
		If success Then
			Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
			Dim strMessage As String = String.Empty

			' The manager gets the document number, the SUCCESS status, the run's start date and
			' trigger details; Now is read separately for each of its two slots, so the two times
			' can differ slightly.
			paramManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
																	   Now,
																	   SyncStartDate,
																	   Now,
																	   "SUCCESS",
																	   String.Empty,
																	   SyncTriggerMethod.ToString,
																	   SyncBy,
																	   String.Empty,
																	   String.Empty,
																	   String.Empty,
																	   strMessage)
		Else
			' On failure no status is written, so the document stays unmarked and the message is
			' logged with the document number.
			If TypeOf outputValue Is ALROVIK_API_Response Then
				Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
				If objResponse.messages.fields.Count > 0 Then
					SyncErrorLog.AppendLine(String.Format("Document {0}: {1}", paramDocumentNo, objResponse.messages.fields(0).message))
				End If
			ElseIf TypeOf outputValue Is String Then
				Dim errorMessage As String = CType(outputValue, String)
				SyncErrorLog.AppendLine(String.Format("Document {0}: {1}", paramDocumentNo, errorMessage))
			End If
		End If

	End Sub

	''' <summary>
	''' Sends one direct sale and marks the document SUCCESS only when the API accepts it. Its
	''' caller waits for it.
	''' </summary>
	Private Sub DoC2CreateDirectSales(paramDocumentNo As String, paramManager As ALROVIKManager, paramTranHeaderList As List(Of ALROVIK_POSDirectSales_Master))
		Dim alrovikParam As New ALROVIK_POS_C2_CreateDirectSales With {
			.POSDirectSales = paramTranHeaderList
		}

		Dim strEndPoint As String = String.Format("{0}/{1}", BaseURL, CreateDirectSalesEndPoint)
		' Same blocking pattern and per-document token as DoC1SalesOrder, using the direct sales
		' endpoint and request wrapper.
		Dim strAccessToken As String = Task.Run(Function() DoGetALROVIKAccessToken(paramManager)).GetAwaiter().GetResult()
		Dim apiResult = Task.Run(Function() paramManager.CallApiCreateDirectSalesAsync(alrovikParam, strEndPoint, strAccessToken)).GetAwaiter().GetResult()
		Dim success As Boolean = apiResult.Item1
		Dim outputValue As Object = apiResult.Item2
		If success Then
			Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
			Dim strMessage As String = String.Empty

			paramManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
																	   Now,
																	   SyncStartDate,
																	   Now,
																	   "SUCCESS",
																	   String.Empty,
																	   SyncTriggerMethod.ToString,
																	   SyncBy,
																	   String.Empty,
																	   String.Empty,
																	   String.Empty,
																	   strMessage)
		Else
			' Failure handling matches the other senders: nothing is written to the status and one
			' message is logged per document.
			If TypeOf outputValue Is ALROVIK_API_Response Then
				Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
				If objResponse.messages.fields.Count > 0 Then
					SyncErrorLog.AppendLine(String.Format("Document {0}: {1}", paramDocumentNo, objResponse.messages.fields(0).message))
				End If
			ElseIf TypeOf outputValue Is String Then
				Dim errorMessage As String = CType(outputValue, String)
				SyncErrorLog.AppendLine(String.Format("Document {0}: {1}", paramDocumentNo, errorMessage))
			End If
		End If

	End Sub

	''' <summary>
	''' Sends one refund or void and marks the document SUCCESS only when the API accepts it. Its
	''' caller waits for it.
	''' </summary>
	Private Sub DoC3RefundVoidSales(paramDocumentNo As String, paramManager As ALROVIKManager, paramTranHeaderList As List(Of ALROVIK_POSRefundVoidSales_Master))
		Dim alrovikParam As New ALROVIK_POS_C3_RefundVoidSales With {
			.POSRefundVoidSales = paramTranHeaderList
		}

		Dim strEndPoint As String = String.Format("{0}/{1}", BaseURL, RefundVoidSalesEndPoint)
		Dim strAccessToken As String = Task.Run(Function() DoGetALROVIKAccessToken(paramManager)).GetAwaiter().GetResult()
		' Refunds and voids use their own endpoint and request wrapper but the same status update
		' and error logging as the other senders.
		Dim apiResult = Task.Run(Function() paramManager.CallApiRefundVoidSalesAsync(alrovikParam, strEndPoint, strAccessToken)).GetAwaiter().GetResult()
		Dim success As Boolean = apiResult.Item1
		Dim outputValue As Object = apiResult.Item2
		If success Then
			Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
			Dim strMessage As String = String.Empty

			paramManager.DoSaveToDatabase_Update_POS_Sales_Sync_Status(paramDocumentNo,
																	   Now,
																	   SyncStartDate,
																	   Now,
																	   "SUCCESS",
																	   String.Empty,
																	   SyncTriggerMethod.ToString,
																	   SyncBy,
																	   String.Empty,
																	   String.Empty,
																	   String.Empty,
																	   strMessage)
		Else
			If TypeOf outputValue Is ALROVIK_API_Response Then
				Dim objResponse As ALROVIK_API_Response = CType(outputValue, ALROVIK_API_Response)
				If objResponse.messages.fields.Count > 0 Then
					SyncErrorLog.AppendLine(String.Format("Document {0}: {1}", paramDocumentNo, objResponse.messages.fields(0).message))
				End If
			ElseIf TypeOf outputValue Is String Then
				Dim errorMessage As String = CType(outputValue, String)
				SyncErrorLog.AppendLine(String.Format("Document {0}: {1}", paramDocumentNo, errorMessage))
			End If
		End If

	End Sub

End Class
