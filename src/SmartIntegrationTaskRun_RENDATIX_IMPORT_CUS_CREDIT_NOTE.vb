' Imports credit notes from spreadsheet files in the import folder. DoSyncData reads each matching
' file, normalises its headers and text cells, and checks its columns, then its locations, then
' its customers. It then groups the rows by document number. For each number not yet in the
' database, DoCalculate builds one master record with its lines, DoSaveToDatabase inserts them in
' one transaction, and DoPostingTransaction runs the posting procedure. A file that fails its
' column check goes to the Error subfolder, and a file whose documents were all handled is copied
' to Processed and usually deleted. The shared fields isHasError and ErrorMsg carry a zero
' currency rate from DoCalculate back to the loop; any thrown error ends the whole run as Failed.
Imports ValbeRo.EldeNix.DynaMod.Models

Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_CUS_CREDIT_NOTE : Inherits SmartIntegrationTaskBase

#Region "Constructor"
	Public Sub New()
		AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_CREDIT_NOTE
	End Sub
#End Region

	''' <summary>
	''' Replaced with a new connection object at the start of each DoSyncData. The cache refresh,
	''' the company setting and DoCalculate's AcCustomer lookups are given this object. The save and
	''' posting steps open their own connections instead of using it.
	''' </summary>
	Private myConnection As New SqlClient.SqlConnection
	''' <summary>
	''' Holds every header a sheet must carry. DoInit_ExpectedColumnList adds the names at the start
	''' of a run, and IsValidExcelColumns compares each name with the first table's columns.
	''' </summary>
	Private FExpectedColumnList As New List(Of String)

	''' <summary>
	''' Set together with ErrorMsg by DoCalculate when a document's currency rate is zero. In that
	''' one case DoCalculate returns False without an error text. DoSyncData tests this flag right
	''' after the call, logs ErrorMsg, and clears both before moving on.
	''' </summary>
	Private isHasError As Boolean = False
	Private ErrorMsg As String = ""
	Private isMoveToError As Boolean = False

	Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
		MyBase.RunProcess(paramSyncTriggerMethod)

	End Sub

#Region "Sync Data"
	''' <summary>
	''' Runs one import pass over every matching file. Per file the steps go in a fixed order: read
	''' and normalise the sheet, check columns, check locations, check customers, add salesmen and
	''' terms, create each new document, then archive. Each step after the column check runs only
	''' while SyncStatus is not Failed for that file. The run's final status is set from a run-wide
	''' flag once all files are done.
	''' </summary>
	Protected Overrides Sub DoSyncData()
		MyBase.DoSyncData()

		isHasError = False
		ErrorMsg = ""
		isMoveToError = False

		Dim strCurrentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

		Dim i As Integer = 0

		Dim strError As String = String.Empty

		' Must run before the first IsValidExcelColumns call, because that call reads the list
		' this method fills.
		DoInit_ExpectedColumnList()

		' A new connection object for this run. DoCalculate reads customer records through it.
		myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

		' The cache for this company is refreshed once per run, before any file is read.
		SmartCompanySystemSettingCache.Instance(AcCompanyID, myConnection).DoRefreshData(AcCompanyID, myConnection)

		' One instance serves every document of the run. DoCalculate reads account numbers, the
		' cent-rounding option, the e-invoice start check and the supplier's e-invoice details
		' from it.
		Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

		' DoCalculate reads only EInvoiceVersion from this object and copies it onto each master
		' record.
		Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

		Try
			' Set to True when a document number appears with more than one Document Date, a
			' currency rate is zero, or a file fails its column, location or customer check. It is
			' not reset per file, and the run then ends with status Failed.
			Dim isProcessFilesSuccess As Boolean = False


			Dim myNewSyncManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

			Dim i_xls_file As Integer = 0
			Dim i_xls_file_count As Integer = 0
			Dim txtFileFormat As String = ""
			Dim txtErrorPath As String = ""
			Dim txtArchivePath As String = ""
			txtFileFormat = FileFormatFileName
			' Both target folders sit inside the import folder. Each is created just before the
			' first file is copied into it.
			txtErrorPath = IO.Path.Combine(ImportPath, "Error")
			txtArchivePath = IO.Path.Combine(ImportPath, "Processed")

			' Only the top level of the import folder is searched, so files already in its Error
			' or Processed subfolders are not picked up again. FileFormatFileName is the search
			' pattern. The array is then sorted, so files are handled in alphabetical order of
			' their full paths.
			Dim fileEntries As String() = IO.Directory.GetFiles(ImportPath, txtFileFormat, IO.SearchOption.TopDirectoryOnly)
			'Sort Array
			Array.Sort(fileEntries)

			i_xls_file_count = fileEntries.Length

			' The bar moves forward by one as each file starts, so it reaches the maximum when the
			' last file begins, not when it ends.
			pbarMaster.Properties.Maximum = i_xls_file_count
			pbarMaster.Position = 0

			' Process the list of files found in the directory.
			For Each xls_fileName As String In fileEntries


				' SyncStatus is tracked per file. Resetting it here lets this file's location and
				' customer checks run even if the previous file failed. Failures of earlier files
				' are kept in isProcessFilesSuccess instead.
				SyncStatus = SyncStatusEnum.Success
				' Set to True when this file had a document with two dates or a zero currency
				' rate. It then stops the delete that normally follows the copy to Processed.
				Dim isProcessFilesSuccessInFile As Boolean = False
				i_xls_file = i_xls_file + 1
				i += 1

				' The same text goes to the log, so the log records each file's full path and its
				' position in the run.
				lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", xls_fileName, i_xls_file.ToString("n0"), i_xls_file_count.ToString("n0"))
				DoAddLog(lblProgress.Text)
				pbarMaster.Position += 1
				' Lets the form repaint the label and progress bar while this loop runs. The same
				' call follows each later log step for the same reason.
				Application.DoEvents()

				Dim mySB As New Text.StringBuilder
				Dim myExcelLib As New SmartExcelLib
				myExcelLib.DoImportFile(xls_fileName, True)

				' Only the first table is used. If no DataSet or no table comes back, normalising
				' is skipped and IsValidExcelColumns fails inside its own Catch. The file then
				' goes to Error with no column names listed.
				Dim myDs As DataSet = myExcelLib.DatasetForProcessing
				If myDs IsNot Nothing AndAlso myDs.Tables.Count > 0 Then
					' Trim column names to remove leading/trailing spaces
					Dim dtToCheck As DataTable = myDs.Tables(0)
					For Each col As DataColumn In dtToCheck.Columns
						' Non-breaking spaces become ordinary spaces before the trim. For example,
						' a header of Document, a non-breaking space, then Date becomes Document
						' Date and matches the expected list. Every later lookup by column name
						' depends on this rename.
						col.ColumnName = col.ColumnName.Replace(ChrW(&HA0), " ").Trim()
					Next
					' Trim any cell values in specified columns (if column exists)
					Dim colsToTrim() As String = {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Number Original", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Tax", "Location ID", "Classification"}
					' The trim rewrites the stored cells, so the location and customer checks, the
					' document list and the document filter all see trimmed text. For example, a
					' Customer ID of C1 followed by a space is checked and saved as C1. Numeric
					' columns such as Quantity and Amount are left as read, and DBNull cells stay
					' DBNull.
					For Each row As DataRow In dtToCheck.Rows
						For Each cName In colsToTrim
							If dtToCheck.Columns.Contains(cName) Then
								If Not IsDBNull(row(cName)) Then
									row(cName) = row(cName).ToString().Trim()
								End If
							End If
						Next
					Next
				End If

				' IsValidExcelColumns fills this list with every missing header name.
				Dim colnameNotFound As New List(Of String)
				'Check Valid Columns
				If IsValidExcelColumns(myDs, colnameNotFound) = False Then

					' The same message goes to the screen log through mySB and to SyncErrorLog,
					' with each missing column name on its own line.
					mySB.AppendLine()
					mySB.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", xls_fileName, vbCrLf))
					Me.SyncErrorLog.AppendLine()

					Me.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", xls_fileName, vbCrLf))
					For Each ColumnsName As String In colnameNotFound
						mySB.AppendLine(String.Format("{0}", ColumnsName))
						Me.SyncErrorLog.AppendLine(String.Format("{0}", ColumnsName))
					Next
					DoAddLog(mySB.ToString)

					'Move to Error
					If IO.Directory.Exists(txtErrorPath) = False Then
						IO.Directory.CreateDirectory(txtErrorPath)
					End If

					Try
						' Copies with overwrite and then deletes, so a file of the same name
						' already in Error is replaced. If the delete fails after a good copy, the
						' file exists in both places and the next run reads it again.
						IO.File.Copy(xls_fileName, IO.Path.Combine(txtErrorPath, IO.Path.GetFileName(xls_fileName)), True)
						IO.File.Delete(xls_fileName)
					Catch ex As Exception
						' A failed copy or delete is recorded and the run goes on. The file may
						' remain in the import folder for the next run.
						Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", txtErrorPath, ex.Message))
					End Try
					' Continue For skips all further checks and imports for this file.
					isProcessFilesSuccess = True
					' Continue to next file
					Continue For
				End If

				'Analysis Column Location ID

				myDs.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
				' LocationTrim is an expression column that the DataTable computes from Location
				' ID. It lets the filter drop rows whose location is null, empty or only spaces.
				' The distinct table then holds each remaining Location ID once: rows L1, L1 and a
				' blank give L1 alone, so IsLocationExists is called once.
				Dim dtView_Location As New DataView(myDs.Tables(0))
				dtView_Location.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"
				Dim cols_Location() As String = {"Location ID"}
				Dim dtDistinct_Location As DataTable = dtView_Location.ToTable(True, cols_Location)

				Dim mySB_Location As New Text.StringBuilder
				For Each dr_Location As DataRow In dtDistinct_Location.Rows
					Dim txtLocationID As String = dr_Location("Location ID").ToString
					' Every unknown location is logged, not just the first. Any miss sets
					' SyncStatus to Failed, which skips the customer check, the import and the
					' archive step. The file therefore stays in the import folder for the next
					' run.
					If SmartIntegrationLib.IsLocationExists(txtLocationID, myDBConnection) = False Then
						DoAddLog(String.Format("Location ID: {0} not found.", txtLocationID))
						mySB_Location.AppendLine(String.Format("Location ID: {0} not found.", txtLocationID))
						Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", txtLocationID))
						SyncStatus = SyncStatusEnum.Failed
					End If
				Next
				'End Analysis Column Location ID

				'Analysis Column Customer ID

				If SyncStatus <> SyncStatusEnum.Failed Then

					' Follows the same pattern as the location check, with its own expression
					' column. It runs only when every location was found, and rows with a blank
					' customer are left out.
					myDs.Tables(0).Columns.Add("CustomerTrim", GetType(String), "TRIM([Customer ID])")
					Dim dtView_Customer As New DataView(myDs.Tables(0))
					dtView_Customer.RowFilter = "CustomerTrim IS NOT NULL AND CustomerTrim <> ''"
					Dim cols_Customer() As String = {"Customer ID"}
					Dim dtDistinct_Customer As DataTable = dtView_Customer.ToTable(True, cols_Customer)

					Dim mySB_Customer As New Text.StringBuilder
					For Each dr_Customer As DataRow In dtDistinct_Customer.Rows
						Dim txtAcCustomerID As String = dr_Customer("Customer ID").ToString
						' An unknown customer fails the file the same way as an unknown location:
						' nothing from it is imported and the file stays where it is.
						If SmartIntegrationLib.IsExists_AcCustomerID(txtAcCustomerID, myDBConnection) = False Then
							DoAddLog(String.Format("Customer ID: {0} not found.", txtAcCustomerID))
							mySB_Customer.AppendLine(String.Format("Customer ID: {0} not found.", txtAcCustomerID))
							Me.SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", txtAcCustomerID))
							SyncStatus = SyncStatusEnum.Failed
						End If
					Next
					'End Analysis Column Customer ID

					If SyncStatus <> SyncStatusEnum.Failed Then

						' Salesman ID and TERMS are in the required column list, so a sheet
						' without either has already gone to Error. All
						' salesmen and terms of the file are added before any document is
						' processed, including documents later skipped as already existing. Blank
						' cells reach the list as Nothing.
						SmartIntegrationLib.DoAddSalesmans(myDs.Tables(0).Rows.Cast(Of DataRow).Select(Function(row) CStr(row.Field(Of String)("Salesman ID"))).Distinct().ToList(), myDBConnection)

						' The terms list is built the same way as the salesman list above: one
						' entry per distinct TERMS value.
						SmartIntegrationLib.DoAddTerms(myDs.Tables(0).Rows.Cast(Of DataRow).Select(Function(row) CStr(row.Field(Of String)("TERMS"))).Distinct().ToList(), myDBConnection)

						'Init Document Import Progress
						Dim docCount As Integer = 0

						' Holds one entry per distinct Document Number, with blank cells included
						' as Nothing; the check below skips those. The progress total is this
						' list's length. So numbers CN1 and CN2 plus a row with a blank number
						' show a total of 3 while only CN1 and CN2 are processed.
						Dim docnumList_Imported As List(Of String) = myDs.Tables(0).Rows.Cast(Of DataRow).Select(Function(row) CStr(row.Field(Of String)("Document Number"))).Distinct().ToList()
						For Each doc As String In docnumList_Imported
							' In VB a Nothing string compares equal to String.Empty, so the first
							' test alone catches both cases. docCount counts only numbers that
							' pass this test.
							If Not (doc = String.Empty Or doc Is Nothing) Then


								docCount = docCount + 1

								lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", doc, docCount.ToString("n0"), docnumList_Imported.Count.ToString("n0"))
								DoAddLog(lblProgress.Text)
								Application.DoEvents()

								' A document number already in the database is skipped without
								' comparing its content. Running the same file twice creates each
								' credit note once, and a changed file does not update a saved
								' one.
								If SmartIntegrationLib.IsExists_AcCusCreditNoteMID(doc, myDBConnection) = False Then

									DoAddLog(String.Format("Creating New Document: {0}", doc))
									Application.DoEvents()

									Dim dv As New DataView(myDs.Tables(0))
									' The filter text selecting this document's rows is generated
									' from a template, with the document number set as a
									' parameter. The same cmd later filters the line view, so the
									' header and the lines come from the same sheet rows.
									Dim cmd As New SymeTra("[Document Number] = @DocumentNumber#s")
									cmd.SetParameter("DocumentNumber", doc, True)
									dv.RowFilter = cmd.GenerateScript(False)

									' Every column read here is checked by IsValidExcelColumns, so
									' a sheet without one has already gone to Error.
									Dim cols() As String = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Number Original", "Document Remark", "Location ID", "Currency Rate"}
									' Gives one row per sheet row of this document, with header
									' columns only.
									Dim dt As DataTable = dv.ToTable(False, cols)

									' Rows are grouped on Document Date and Document Number, and
									' the first row of each group is kept. Because the number is
									' fixed, one row remains per distinct date: three lines all
									' dated D1 give one row, lines dated D1 and D2 give two. Other
									' header columns are taken from the first row only, so a
									' different Customer ID on a later line goes unnoticed.
									dt = dt.AsEnumerable().GroupBy(Function(row) New With {
										Key .DocumentDate = row("Document Date"),
										Key .DocumentNumber = row("Document Number")
									}).Select(Function(grp) grp.First()).CopyToDataTable()

									' Two or more rows mean the number carries more than one date.
									' The whole document is skipped and nothing for it is saved,
									' while later documents in the same file still go ahead.
									If dt.Rows.Count > 1 Then
										DoAddLog("----------------------------------------------------------------------------------------------------")
										DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", doc))
										DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
										Application.DoEvents()
										isProcessFilesSuccess = True
										isProcessFilesSuccessInFile = True
									Else

										' Runs exactly once, since dt has one row in this branch.
										For Each drDoc As DataRow In dt.Rows


											' These values are read only for the log. DoCalculate
											' reads the same columns again from dt.
											Dim strapiDocumentDate As String = drDoc("Document Date").ToString
											Dim strapiCustomerID As String = drDoc("Customer ID").ToString
											Dim strapiSalesmanID As String = drDoc("Salesman ID").ToString
											Dim strapiTermsID As String = drDoc("TERMS").ToString
											Dim strapiDocumentReference As String = drDoc("Document Reference").ToString
											Dim strapiDocumentRemark As String = drDoc("Document Remark").ToString
											Dim strapiDocumentNumberOriginal As String = drDoc("Document Number Original").ToString


											DoAddLog(String.Format("Document Date: {0}", strapiDocumentDate))
											DoAddLog(String.Format("Customer ID : {0}", strapiCustomerID))
											DoAddLog(String.Format("Salesman ID : {0}", strapiSalesmanID))
											DoAddLog(String.Format("AcTerm ID : {0}", strapiTermsID))
											DoAddLog(String.Format("Document Reference : {0}", strapiDocumentReference))
											DoAddLog(String.Format("Document Remark : {0}", strapiDocumentRemark))
											DoAddLog(String.Format("Document Number Original : {0}", strapiDocumentNumberOriginal))

											Application.DoEvents()

											' Uses the same filter as the header view, so it sees
											' every sheet row of this document.
											Dim dv_Detail As New DataView(myDs.Tables(0))
											dv_Detail.RowFilter = cmd.GenerateScript(False)
											' Tax, TaxInclusive and TaxAmt are also in the
											' required list. The lines keep the sheet's row order,
											' which sets the item numbers; the required SEQ column
											' is not used for ordering.
											Dim colsDetail() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}
											' Every sheet row of the document becomes a line,
											' including rows whose Stock ID or Amount is blank.
											Dim dtDetail As DataTable = dv_Detail.ToTable(False, colsDetail)

											Dim intItemNo As Integer = 0

											' This loop only logs. It converts numeric cells with
											' Convert, so a cell that does not parse, such as text
											' in Quantity, throws here before DoCalculate runs.
											' That exception ends the whole run in the outer
											' Catch.
											For Each drDetail As DataRow In dtDetail.Rows

												intItemNo = intItemNo + 1

												' A Stock ID of 00 is logged, and later saved, as an
												' empty stock ID. DoCalculate applies the same rule.
												Dim strapiStockID As String = If(drDetail("Stock ID").ToString = "00", String.Empty, drDetail("Stock ID").ToString)

												Dim strapiUOMID As String = drDetail("UOM ID").ToString

												Dim strapiItemRemark1 As String = drDetail("Item Remark 1").ToString
												Dim decapiQuantity As Decimal = 0
												Dim decapiUnitPrice As Decimal = 0
												Dim decapiDiscount As Decimal = 0
												Dim strapiTaxCode As String = drDetail("Tax").ToString
												Dim intapiTaxInclusive As Integer = 0
												Dim decapiTaxAmt As Decimal = 0
												Dim decapiAmount As Decimal = 0
												Dim strapiClass As String = drDetail("Classification").ToString


												' A blank cell leaves the value at 0. DoCalculate
												' applies the same defaults again.
												If Not String.IsNullOrEmpty(drDetail("TaxInclusive").ToString) Then
													intapiTaxInclusive = Convert.ToInt32(drDetail("TaxInclusive"))
												End If
												If Not String.IsNullOrEmpty(drDetail("TaxAmt").ToString) Then
													decapiTaxAmt = Convert.ToDecimal(drDetail("TaxAmt"))
												End If
												If Not String.IsNullOrEmpty(drDetail("Quantity").ToString) Then
													decapiQuantity = Convert.ToDecimal(drDetail("Quantity"))
												End If
												If Not String.IsNullOrEmpty(drDetail("Unit Price").ToString) Then
													decapiUnitPrice = Convert.ToDecimal(drDetail("Unit Price"))
												End If
												If Not String.IsNullOrEmpty(drDetail("Discount").ToString) Then
													decapiDiscount = Convert.ToDecimal(drDetail("Discount"))
												End If
												If Not String.IsNullOrEmpty(drDetail("Amount").ToString) Then
													decapiAmount = Convert.ToDecimal(drDetail("Amount"))
												End If

												DoAddLog(String.Format("   Item No: {0}", intItemNo.ToString))
												DoAddLog(String.Format("   Stock ID: {0}", strapiStockID))
												DoAddLog(String.Format("   UOM ID: {0}", strapiUOMID))
												DoAddLog(String.Format("   Item Remark 1 : {0}", strapiItemRemark1))
												' Quantity is shown rounded to a whole number in the
												' log only, so 2.5 appears as 3. The saved quantity
												' keeps its fraction.
												DoAddLog(String.Format("   Quantity : {0}", decapiQuantity.ToString("N0")))
												DoAddLog(String.Format("   Unit Price : {0}", decapiUnitPrice.ToString("N2")))
												DoAddLog(String.Format("   Discount : {0}", decapiDiscount.ToString("N2")))
												DoAddLog(String.Format("   Tax : {0}", strapiTaxCode))
												DoAddLog(String.Format("   TaxAmt : {0}", decapiTaxAmt.ToString("N2")))
												DoAddLog(String.Format("   Amount : {0}", decapiAmount.ToString("N2")))
												DoAddLog(String.Format("   Classification : {0}", strapiClass))

												Application.DoEvents()

											Next


											'End Loop Detail

											Dim myAcCusCreditNoteM As New AcCusCreditNoteM
											Dim myAcCusCreditNoteD As New List(Of AcCusCreditNoteD)
											Dim blnResult As Boolean = False
											Dim strErrorCalculate As String = String.Empty

											' Builds the master record and its lines from the
											' single header row and all detail rows. The results
											' come back through the ByRef arguments, which stay as
											' the empty objects created above if DoCalculate stops
											' early.
											blnResult = DoCalculate(dt, dtDetail, myAcCusCreditNoteM, myAcCusCreditNoteD, myCompanySetting, myEInvoiceApiClient, strErrorCalculate)

											' The zero-rate case is tested before blnResult
											' because DoCalculate returns False in that case
											' without an error text. It does not throw: Exit For
											' leaves this document unsaved and the loop goes on to
											' the next document number.
											If isHasError = True Then
												DoAddLog("----------------------------------------------------------------------------------------------------")
												DoAddLog(ErrorMsg)
												DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
												isHasError = False
												ErrorMsg = ""
												isMoveToError = True
												isProcessFilesSuccess = True
												isProcessFilesSuccessInFile = True
												Exit For
											ElseIf blnResult = False Then
												' Any other calculation failure, such as a date that
												' matches none of the accepted layouts, goes to the
												' outer Catch. Documents already saved and posted
												' from this file stay saved. The file stays in the
												' import folder, and no later file is read in this
												' run.
												Throw New Exception(strErrorCalculate)
											End If

											lblProgress.Text = String.Format("Saving document: {0}...", doc)
											DoAddLog(lblProgress.Text)
											Application.DoEvents()

											Dim strErrorSaveDatabase As String = String.Empty
											' Saving commits on its own before posting starts, so
											' the two steps succeed or fail separately.
											If Not DoSaveToDatabase(myAcCusCreditNoteM, myAcCusCreditNoteD, strErrorSaveDatabase, dt) Then
												Throw New Exception(strErrorSaveDatabase)
											End If


											lblProgress.Text = String.Format("Posting document: {0}...", doc)
											DoAddLog(lblProgress.Text)
											Application.DoEvents()

											Dim strErrorPostingTransaction As String = String.Empty
											' If posting fails, the saved document stays in the
											' database unposted and the run ends through the outer
											' Catch. On the next run the existence check skips
											' that number, so this task does not post it again.
											If Not DoPostingTransaction(myAcCusCreditNoteM, strErrorPostingTransaction) Then
												Throw New Exception(strErrorPostingTransaction)
											End If

										Next
									End If

								Else
									' An existing document is only logged; it does not fail the
									' file or the run.
									DoAddLog(String.Format("Record skipped due to Document already exists: {0}", doc))
									Application.DoEvents()
								End If


							End If
						Next

						'Move Success File to Archive Folder

						If IO.Directory.Exists(txtArchivePath) = False Then
							' Reached only when the location and customer checks passed and every
							' document in the file was handled without an exception.
							IO.Directory.CreateDirectory(txtArchivePath)
						End If
						Try
							' Copied rather than moved, so an older file of the same name in
							' Processed is overwritten. After a duplicate or a zero currency rate in
							' this file, the original stays in the import folder; the next run reads
							' it again and skips its saved documents as existing.
							IO.File.Copy(xls_fileName, IO.Path.Combine(txtArchivePath, IO.Path.GetFileName(xls_fileName)), True)
							' A file with no duplicate-date or zero-rate document is deleted after
							' the copy, which amounts to a move.
							If isProcessFilesSuccessInFile = False Then
								IO.File.Delete(xls_fileName)
							End If
						Catch ex As Exception
							' A failed copy or delete is logged and fails the file. The file stays
							' where it is and the run goes on to the next file.
							Dim myEx = ex
							DoAddLog(myEx.Message)
							Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", txtArchivePath, myEx.Message))
							' This per-file failure is folded into the run-wide flag right after
							' the Try.
							SyncStatus = SyncStatusEnum.Failed
							Application.DoEvents()
						End Try

					End If
				End If
				' Folds this file's location, customer or archive failure into the run-wide flag
				' before SyncStatus is reset for the next file.
				If SyncStatus = SyncStatusEnum.Failed Then isProcessFilesSuccess = True
			Next

			' The duplicate-date case, a zero currency rate and files stopped by their columns or
			' by an unknown location or customer end the run as Failed.
			If isProcessFilesSuccess = False Then
				lblProgress.Text = "Process completed."
				Application.DoEvents()
				' Overwrites the SyncStatus left by the last file, so the final status reflects
				' every file in the run.
				SyncStatus = SyncStatusEnum.Success
			Else
				lblProgress.Text = "Process completed with errors."
				SyncStatus = SyncStatusEnum.Failed
				Application.DoEvents()
			End If

		Catch ex As Exception
			' An exception thrown anywhere in the loop lands here and stops the run. The current
			' file is neither moved nor deleted, and later files wait for the next run. Only the
			' exception message goes to SyncErrorLog.
			lblProgress.Text = "Process completed with errors."
			SyncStatus = SyncStatusEnum.Failed
			Me.SyncErrorLog.AppendLine(ex.Message)
			Application.DoEvents()
		End Try

	End Sub
#End Region

#Region "Private Functions"
	''' <summary>
	''' Maps one header row and its detail rows to an AcCusCreditNoteM and a list of
	''' AcCusCreditNoteD. Line amounts come from the sheet's Amount and TaxAmt cells, not from
	''' quantity times price. Local values are the foreign values times the sheet's rate, rounded to
	''' two places, and header totals are sums of the line values. Returns True on success; returns
	''' False with isHasError set for a zero rate, or with paramError holding any exception's
	''' message.
	''' </summary>
	Private Function DoCalculate(ByVal paramCusCreditNoteM As DataTable, paramCusCreditNoteD As DataTable, ByRef paramAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
		Dim bolReturn As Boolean = False
		Try
			' Every record made in one call shares this creator name and timestamp for both the
			' create and the edit fields.
			Dim txtCreateBy As String = "SMART"
			Dim dtmCreateDate As DateTime = Now
			' Accepted Document Date layouts are day, then month, then a four-digit year, slash
			' separated, with one or two digits for day and month. A month-first value is read
			' with day and month swapped when both are 12 or less, and throws otherwise. A
			' two-digit year or a value with a time part throws FormatException, which makes the
			' call return False.
			Dim dateFormats As String() = {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}
			' When called from DoSyncData, dt holds one row, so this body runs once.
			For Each drCusCreditNoteM As DataRow In paramCusCreditNoteM.Rows
				Dim txtAcCompanyID As String = AcCompanyID
				Dim txtAcCusCreditNoteMID As String = drCusCreditNoteM("Document Number").ToString
				Dim datAcCusCreditNoteDocumentDate As Date = DateTime.ParseExact(
					drCusCreditNoteM("Document Date").ToString().Trim(),
					dateFormats,
					System.Globalization.CultureInfo.InvariantCulture,
					System.Globalization.DateTimeStyles.AllowWhiteSpaces
				)

				Dim txtAcLocationID As String = drCusCreditNoteM("Location ID").ToString
				Dim txtAcCustomerID As String = drCusCreditNoteM("Customer ID").ToString
				Dim txtAcSalesmanID As String = drCusCreditNoteM("Salesman ID").ToString
				Dim txtAcTermID As String = drCusCreditNoteM("TERMS").ToString
				Dim txtAcCreditNoteMReference As String = drCusCreditNoteM("Document Reference").ToString
				Dim txtAcCreditNoteMRemark As String = drCusCreditNoteM("Document Remark").ToString
				Dim txtAcCusCreditNoteMRefAcCusInvMID As String = drCusCreditNoteM("Document Number Original").ToString
				Dim CurrencyRate As String = drCusCreditNoteM("Currency Rate").ToString
				' CurrencyRate is a string compared with a number, so VB converts it: 0, 0.0 and
				' 0.00 all count as zero. In that case the function returns False with the outputs
				' untouched and no paramError. A blank cell cannot be converted for this
				' comparison, so it throws and ends in the Catch with the conversion message.
				If CurrencyRate = 0 Then
					isHasError = True
					ErrorMsg = "Currency Rate cannot be 0. Import failed."
					Exit Function
				End If
				' Convert.ToDecimal parses with the current culture's number format.
				Dim decCurrencyRate As Decimal = Convert.ToDecimal(CurrencyRate)

				' A new master record and a new line list are made for each header row.
				Dim myAcCusCreditNoteM As New AcCusCreditNoteM
				Dim myAcCusCreditNoteD As New List(Of AcCusCreditNoteD)
				Dim mySC As SmartCompanySystemSetting = paramCompanySetting
				Dim myEA As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
				' The customer was already checked to exist in DoSyncData. Its currency, ship-to
				' details and buyer e-invoice details are copied onto the credit note. The
				' currency code comes from this record, while the rate comes from the sheet.
				Dim myAcCustomer As New AcCustomer(txtAcCustomerID, myConnection)

				myAcCusCreditNoteM.AcCusCreditNoteMID = txtAcCusCreditNoteMID
				myAcCusCreditNoteM.AcCustomerID = txtAcCustomerID
				myAcCusCreditNoteM.AcLocationID = txtAcLocationID
				myAcCusCreditNoteM.DocumentDate = datAcCusCreditNoteDocumentDate
				myAcCusCreditNoteM.AcTermID = txtAcTermID
				myAcCusCreditNoteM.AcSalesmanID = txtAcSalesmanID
				' These totals start at zero and are replaced by the line sums after the line
				' loop.
				myAcCusCreditNoteM.DocumentItemGrossTotal = 0
				myAcCusCreditNoteM.DocumentItemDiscountTotal = 0
				myAcCusCreditNoteM.DocumentItemTotalPrice = 0
				myAcCusCreditNoteM.DocumentDiscountType = String.Empty
				myAcCusCreditNoteM.DocumentDiscountAmount = 0
				myAcCusCreditNoteM.DocumentNetAmount = 0
				myAcCusCreditNoteM.DocumentCentBalance = 0
				myAcCusCreditNoteM.DocumentFinalAmount = 0
				myAcCusCreditNoteM.AcCurrencyID = myAcCustomer.AcCurrencyID
				myAcCusCreditNoteM.CurrencyRate = decCurrencyRate
				myAcCusCreditNoteM.DocumentLocalItemTotalPrice = 0
				myAcCusCreditNoteM.DocumentLocalDiscountAmount = 0
				myAcCusCreditNoteM.DocumentLocalNetAmount = 0
				myAcCusCreditNoteM.DocumentLocalCentBalance = 0
				myAcCusCreditNoteM.DocumentLocalFinalAmount = 0
				' Document Reference is stored as RefDocumentNo. Document Number Original is not
				' kept on the master; it goes to each line's MatchDocumentNo instead.
				myAcCusCreditNoteM.RefDocumentNo = txtAcCreditNoteMReference
				myAcCusCreditNoteM.DocumentRemark = txtAcCreditNoteMRemark
				myAcCusCreditNoteM.ExtraRemark1 = String.Empty
				myAcCusCreditNoteM.ExtraRemark2 = String.Empty
				myAcCusCreditNoteM.ExtraRemark3 = String.Empty
				myAcCusCreditNoteM.ExtraRemark4 = String.Empty
				myAcCusCreditNoteM.DocumentNote = String.Empty
				myAcCusCreditNoteM.IsCancel = "N"
				myAcCusCreditNoteM.DocumentYourReference = String.Empty
				myAcCusCreditNoteM.ShipToRemark = String.Empty
				myAcCusCreditNoteM.ShipToShipVia = String.Empty
				myAcCusCreditNoteM.ShipToAddress1 = myAcCustomer.ShipToAddress1
				myAcCusCreditNoteM.ShipToAddress2 = myAcCustomer.ShipToAddress2
				myAcCusCreditNoteM.ShipToAddress3 = myAcCustomer.ShipToAddress3
				myAcCusCreditNoteM.ShipToAddress4 = myAcCustomer.ShipToAddress4
				myAcCusCreditNoteM.ShipToPhone1 = myAcCustomer.ShipToPhone1
				myAcCusCreditNoteM.ShipToPhone2 = myAcCustomer.ShipToPhone2
				myAcCusCreditNoteM.ShipToFax = myAcCustomer.ShipToFax
				myAcCusCreditNoteM.ShipToContact1 = myAcCustomer.ShipToContact1
				myAcCusCreditNoteM.ShipToContact2 = myAcCustomer.ShipToContact2
				myAcCusCreditNoteM.ShipToAttention = myAcCustomer.ShipToAttention
				myAcCusCreditNoteM.CreateBy = txtCreateBy
				myAcCusCreditNoteM.CreateDate = dtmCreateDate
				myAcCusCreditNoteM.EditBy = txtCreateBy
				myAcCusCreditNoteM.EditDate = dtmCreateDate
				myAcCusCreditNoteM.Stamp = 0
				myAcCusCreditNoteM.AcCountryID = String.Empty
				myAcCusCreditNoteM.AcCompanyID = txtAcCompanyID
				myAcCusCreditNoteM.IsEnableGST = "N"
				myAcCusCreditNoteM.DocumentItemGrossTotalWithGST = 0
				myAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = 0
				myAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = 0
				myAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0
				myAcCusCreditNoteM.DocumentItemTotalPriceWithGST = 0
				myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = 0
				myAcCusCreditNoteM.DocumentItemGSTAmount = 0
				myAcCusCreditNoteM.DocumentItemLocalGSTAmount = 0
				myAcCusCreditNoteM.DocumentLocalItemGrossTotal = 0
				myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0
				myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
				myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0
				myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
				' Ledger accounts, department and job come from the company settings, so they are
				' the same for every imported document. The lines take their accounts from the
				' same settings.
				myAcCusCreditNoteM.AccountNoTrade = mySC.AccountNoTradeDebtorControl
				myAcCusCreditNoteM.AcAccountDepartmentID = mySC.AcAccountDepartmentID
				myAcCusCreditNoteM.AcAccountJobID = mySC.AcAccountJobID
				myAcCusCreditNoteM.AccountNoDiscount = mySC.AccountNoSalesDiscount
				myAcCusCreditNoteM.AccountNoTax = mySC.AccountNoSalesTax
				' Only the flag is set here: Enabled and Enforced give Y, and every other option
				' gives N. No rounding is done, and both cent balances stay 0.
				Select Case mySC.CentRoundOptionCusCreditNote
					Case SmartCompanySystemSetting.SystemCentRoundingOptions.Disabled
						myAcCusCreditNoteM.IsRoundCent = "N"
					Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled
						myAcCusCreditNoteM.IsRoundCent = "Y"
					Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled_N
						myAcCusCreditNoteM.IsRoundCent = "N"
					Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enforced
						myAcCusCreditNoteM.IsRoundCent = "Y"
					Case Else
						myAcCusCreditNoteM.IsRoundCent = "N"
				End Select
				myAcCusCreditNoteM.ExportDeclarationNumber = String.Empty
				myAcCusCreditNoteM.IsEnableSVT = "N"
				myAcCusCreditNoteM.IsEnableSLT = "N"
				myAcCusCreditNoteM.SSTExemptionCertNumber = String.Empty
				myAcCusCreditNoteM.AcShippingMethodID = String.Empty
				' Whether the e-invoice flag is on depends on the Document Date, not on the day of
				' the import.
				If mySC.IsEInvoiceMYSEffective(datAcCusCreditNoteDocumentDate) = True Then
					myAcCusCreditNoteM.IsEnableEInvoiceMYS = "Y"
				Else
					myAcCusCreditNoteM.IsEnableEInvoiceMYS = "N"
				End If
				' A new document starts in the Ready to Submit flow with no status. The
				' submission, validation and cancel fields below all start empty, zero or Nothing.
				myAcCusCreditNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
				myAcCusCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
				myAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
				myAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
				myAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
				myAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
				myAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
				myAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
				myAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
				myAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
				myAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
				myAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
				myAcCusCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing
				myAcCusCreditNoteM.IsConsolidatedEInvoice = "N"
				myAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing
				myAcCusCreditNoteM.EInvoiceRegName_Supplier = mySC.EInvoiceRegName
				myAcCusCreditNoteM.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
				myAcCusCreditNoteM.EInvoiceRegTIN_Supplier = mySC.EInvoiceRegTIN
				myAcCusCreditNoteM.EInvoiceRegNumber_Supplier = mySC.EInvoiceRegNumber
				myAcCusCreditNoteM.EInvoiceSupplierIsMalaysian = mySC.EInvoiceIsMalaysian
				myAcCusCreditNoteM.EInvoiceSupplierRegType = mySC.EInvoiceRegType
				myAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC = mySC.EInvoiceRegNumber_NRIC
				myAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = mySC.EInvoiceRegNumber_PASSPORT
				myAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN = mySC.EInvoiceRegNumber_BRN
				myAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY = mySC.EInvoiceRegNumber_ARMY
				' A blank supplier SST or tourism tax number is stored as NA instead of empty. The
				' buyer's SST number gets the same treatment further down.
				If Not String.IsNullOrEmpty(mySC.EInvoiceRegSSTNumber) Then
					myAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = mySC.EInvoiceRegSSTNumber
				Else
					myAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
				End If
				If Not String.IsNullOrEmpty(mySC.EInvoiceRegTourismTaxRegNumber) Then
					myAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = mySC.EInvoiceRegTourismTaxRegNumber
				Else
					myAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
				End If
				myAcCusCreditNoteM.EInvoiceRegEmail_Supplier = mySC.EInvoiceRegEmail
				myAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = mySC.AcEInvoiceSupplierMSICID
				myAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = mySC.EInvoiceRegBusinessActivityDescription
				myAcCusCreditNoteM.EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
				myAcCusCreditNoteM.EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
				myAcCusCreditNoteM.EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
				myAcCusCreditNoteM.EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
				myAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
				myAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
				myAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
				myAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
				If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
					myAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
				Else
					myAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
				End If
				myAcCusCreditNoteM.EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
				myAcCusCreditNoteM.EInvoiceAddressLine0_Supplier = mySC.EInvoiceAddressLine0
				myAcCusCreditNoteM.EInvoiceAddressLine1_Supplier = mySC.EInvoiceAddressLine1
				myAcCusCreditNoteM.EInvoiceAddressLine2_Supplier = mySC.EInvoiceAddressLine2
				myAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier = mySC.EInvoiceAddressPostalZone
				myAcCusCreditNoteM.EInvoiceAddressCityName_Supplier = mySC.EInvoiceAddressCityName
				myAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier = mySC.AcEInvoiceAddressStateID
				myAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier = mySC.AcEInvoiceAddressCountryID
				myAcCusCreditNoteM.EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
				myAcCusCreditNoteM.EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
				myAcCusCreditNoteM.EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
				myAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
				myAcCusCreditNoteM.EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
				myAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
				myAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID
				myAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier = mySC.EInvoiceRegContactNumber
				myAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
				myAcCusCreditNoteM.EInvoiceVersion = myEA.EInvoiceVersion
				' This document type code is fixed; it is not read from the sheet.
				myAcCusCreditNoteM.AcEInvoiceDocumentTypeID = "02"
				' The e-invoice document number is the credit note's own Document Number.
				myAcCusCreditNoteM.EInvoiceDocumentNumber = myAcCusCreditNoteM.AcCusCreditNoteMID
				myAcCusCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelReason = String.Empty
				' EInvoiceDate is today's date, and EInvoiceDateTime is today plus the current
				' clock time. Both are taken at import and are independent of the Document Date.
				myAcCusCreditNoteM.EInvoiceDate = DateTime.Now.Date
				myAcCusCreditNoteM.EInvoiceDateTime = New DateTime(myAcCusCreditNoteM.EInvoiceDate.Value.Year, myAcCusCreditNoteM.EInvoiceDate.Value.Month, myAcCusCreditNoteM.EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
				myAcCusCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty
				myAcCusCreditNoteM.AcEInvoiceCurrencyID = myAcCustomer.AcCurrencyID
				myAcCusCreditNoteM.EInvoiceCurrencyRate = decCurrencyRate
				myAcCusCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
				myAcCusCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
				myAcCusCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing
				' This tax type code is fixed and is also set on every line. The per-type tax
				' amounts stay 0.
				myAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
				myAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
				myAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
				myAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
				myAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
				myAcCusCreditNoteM.EInvoiceTotalExcludingTax = 0
				myAcCusCreditNoteM.EInvoiceTotalIncludingTax = 0
				myAcCusCreditNoteM.EInvoiceTotalNetAmount = 0
				myAcCusCreditNoteM.EInvoiceTotalDiscountValue = 0
				myAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
				myAcCusCreditNoteM.EInvoiceTotalTaxAmount = 0
				myAcCusCreditNoteM.EInvoiceTotalPayableAmount = 0
				myAcCusCreditNoteM.EInvoiceRoundingAmount = 0
				myAcCusCreditNoteM.AcEInvoicePaymentModeID = String.Empty
				myAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
				myAcCusCreditNoteM.EInvoicePaymentTerms = String.Empty
				myAcCusCreditNoteM.EInvoicePrePaymentAmount = 0
				myAcCusCreditNoteM.EInvoicePrePaymentDate = Nothing
				myAcCusCreditNoteM.EInvoicePrePaymentDateTime = Nothing
				myAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
				myAcCusCreditNoteM.EInvoiceBillReferenceNumber = Nothing
				myAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
				myAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
				myAcCusCreditNoteM.EInvoiceShippingRecipientName = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
				myAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
				myAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
				myAcCusCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
				myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
				myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
				myAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
				myAcCusCreditNoteM.EInvoiceIncoterms = String.Empty
				myAcCusCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
				myAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
				myAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
				myAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
				myAcCusCreditNoteM.EInvoiceAdditionalFeeAmount = 0
				myAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
				myAcCusCreditNoteM.EInvoiceOtherChargesAmount = 0
				myAcCusCreditNoteM.EInvoiceOtherChargesReason = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionUUID = String.Empty
				myAcCusCreditNoteM.EInvoiceValidationUUID = String.Empty
				myAcCusCreditNoteM.EInvoiceValidationDateTime = Nothing
				myAcCusCreditNoteM.EInvoiceValidationDate = Nothing
				myAcCusCreditNoteM.EInvoiceValidationLink = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
				myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
				myAcCusCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
				myAcCusCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
				myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
				myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
				myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelRequestDate = Nothing
				myAcCusCreditNoteM.EInvoiceCancelRequestBy = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelRequestBody = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelResponseDate = Nothing
				myAcCusCreditNoteM.EInvoiceCancelResponseBy = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelResponseBody = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelResponseIsError = "N"
				myAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
				myAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
				myAcCusCreditNoteM.EInvoiceProcessStamp = 0
				myAcCusCreditNoteM.EInvoiceProcessName = String.Empty
				myAcCusCreditNoteM.EInvoiceProcessBy = String.Empty
				myAcCusCreditNoteM.EInvoiceProcessStartDate = Nothing
				myAcCusCreditNoteM.EInvoiceProcessEndDate = Nothing
				myAcCusCreditNoteM.EInvoiceProcessLog = String.Empty
				myAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
				myAcCusCreditNoteM.EInvoiceMatchType = String.Empty
				myAcCusCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
				myAcCusCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty
				' Item numbers count from 1 in the order the detail rows arrive, and the display
				' sequence uses the same number.
				Dim intAcCusCreditNoteDItemNo As Integer = 0
				For Each drCusCreditNoteD As DataRow In paramCusCreditNoteD.Rows
					intAcCusCreditNoteDItemNo = intAcCusCreditNoteDItemNo + 1
					Dim txtAcStockID As String = If(drCusCreditNoteD("Stock ID").ToString = "00", String.Empty, drCusCreditNoteD("Stock ID").ToString)
					Dim txtAcStockUOMID As String = drCusCreditNoteD("UOM ID").ToString
					Dim txtItemRemark1 As String = drCusCreditNoteD("Item Remark 1").ToString
					Dim decItemQuantity As Decimal = 0
					Dim decItemUnitPrice As Decimal = 0
					Dim txtItemDiscount As String = drCusCreditNoteD("Discount").ToString
					Dim decItemDiscount As Decimal = 0
					Dim ItemIsGSTInclusive As String = "N"
					Dim strapiClass As String = drCusCreditNoteD("Classification").ToString

					Dim strAcTaxID As String = drCusCreditNoteD("Tax").ToString
					Dim intTaxInclusive As Integer = 0
					Dim decTaxAmount As Decimal = 0
					Dim txtTotalAmount As String = drCusCreditNoteD("Amount").ToString
					Dim decTotalAmount As Decimal = 0
					' Stays 0 throughout, so each with-GST unit price, gross total and discount
					' below equals its without-GST counterpart.
					Dim decTaxRate As Decimal = 0
					' A blank numeric cell leaves 0. Other text goes through Convert, so a bad
					' value throws and the call returns False from the Catch.
					If Not String.IsNullOrEmpty(drCusCreditNoteD("Quantity").ToString) Then
						decItemQuantity = Convert.ToDecimal(drCusCreditNoteD("Quantity"))
					End If
					If Not String.IsNullOrEmpty(drCusCreditNoteD("Unit Price").ToString) Then
						decItemUnitPrice = Convert.ToDecimal(drCusCreditNoteD("Unit Price"))
					End If
					If Not String.IsNullOrEmpty(drCusCreditNoteD("Discount").ToString) Then
						decItemDiscount = Convert.ToDecimal(drCusCreditNoteD("Discount"))
					End If
					If Not String.IsNullOrEmpty(drCusCreditNoteD("TaxInclusive").ToString) Then
						intTaxInclusive = Convert.ToInt32(drCusCreditNoteD("TaxInclusive"))
					End If
					' Any non-zero TaxInclusive, whether 1 or -1, marks the line as tax-inclusive.
					' The flag is stored but changes no amount here.
					If intTaxInclusive = 0 Then
						ItemIsGSTInclusive = "N"
					Else
						ItemIsGSTInclusive = "Y"
					End If
					If Not String.IsNullOrEmpty(drCusCreditNoteD("TaxAmt").ToString) Then
						decTaxAmount = Convert.ToDecimal(drCusCreditNoteD("TaxAmt"))
					End If
					If Not String.IsNullOrEmpty(drCusCreditNoteD("Amount").ToString) Then
						decTotalAmount = Convert.ToDecimal(drCusCreditNoteD("Amount"))
					End If
					Dim myD As New AcCusCreditNoteD
					' Each line gets a fresh GUID as its key.
					myD.AcCusCreditNoteDID = Guid.NewGuid.ToString
					myD.AcCusCreditNoteMID = myAcCusCreditNoteM.AcCusCreditNoteMID
					myD.ItemNo = intAcCusCreditNoteDItemNo
					myD.ItemDisplaySeq = intAcCusCreditNoteDItemNo
					myD.AcCompanyID = txtAcCompanyID
					myD.AcStockID = txtAcStockID
					myD.AcStockUOMID = txtAcStockUOMID
					myD.ItemUnitPrice = decItemUnitPrice
					myD.ItemQuantity = decItemQuantity
					' Gross total and total price are both the sheet's Amount, rounded to two
					' places with midpoints away from zero: 12.345 becomes 12.35 and -12.345
					' becomes -12.35. Quantity, unit price and discount do not enter this figure.
					myD.ItemGrossTotal = Math.Round(decTotalAmount, 2, MidpointRounding.AwayFromZero)
					' The discount value is stored as text in the discount type, so 5 becomes the
					' text 5, and also as the discount amount. It is not subtracted from the line
					' total.
					myD.ItemDiscountType = decItemDiscount.ToString
					myD.ItemDiscountAmount = decItemDiscount
					myD.ItemTotalPrice = Math.Round(decTotalAmount, 2, MidpointRounding.AwayFromZero)
					myD.ItemCurrencyRate = decCurrencyRate
					' Local figures multiply the rounded foreign value by the rate and round
					' again. For example, 100.00 at a rate of 4.2 gives 420.00, and 10.01 at
					' 0.2345 gives 2.347345, stored as 2.35.
					myD.ItemLocalGrossTotal = Math.Round(myD.ItemGrossTotal * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalDiscountAmount = Math.Round(myD.ItemDiscountAmount * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalTotalPrice = Math.Round(myD.ItemTotalPrice * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemRemark1 = txtItemRemark1
					myD.ItemRemark2 = String.Empty
					myD.MatchIsActive = "N"
					myD.MatchType = String.Empty
					' Every line carries the sheet's Document Number Original as its match
					' document, while MatchIsActive stays N and MatchItemNo stays 0.
					myD.MatchDocumentNo = txtAcCusCreditNoteMRefAcCusInvMID
					myD.MatchItemNo = 0
					myD.CreateBy = txtCreateBy
					myD.CreateDate = dtmCreateDate
					myD.EditBy = txtCreateBy
					myD.EditDate = dtmCreateDate
					myD.Stamp = 0
					myD.AcTaxID = strAcTaxID
					myD.ItemIsGSTInclusive = ItemIsGSTInclusive
					myD.ItemIsCapitalGoods = "N"
					' The tax percent stays 0, and so does the e-invoice tax rate copied from it,
					' even when TaxAmt is not zero.
					myD.ItemGSTPercent = 0
					myD.ItemUnitPriceInput = myD.ItemUnitPrice
					myD.ItemUnitPriceWithGST = myD.ItemUnitPrice + ((myD.ItemUnitPrice * decTaxRate) / 100)
					myD.ItemUnitPriceWithoutGST = myD.ItemUnitPrice
					myD.ItemGrossTotalWithGST = Math.Round(myD.ItemGrossTotal + ((myD.ItemGrossTotal * decTaxRate) / 100), 2, MidpointRounding.AwayFromZero)
					myD.ItemGrossTotalWithoutGST = myD.ItemGrossTotal
					myD.ItemDiscountAmountWithGST = Math.Round(myD.ItemDiscountAmount + ((myD.ItemDiscountAmount * decTaxRate) / 100), 2, MidpointRounding.AwayFromZero)
					myD.ItemDiscountAmountWithoutGST = myD.ItemDiscountAmount
					' Only the total price adds tax, taken from the sheet's TaxAmt. Amount 100
					' with TaxAmt 6 gives 106, and at a rate of 4 a local value of 424.00. The tax
					' amount itself is stored unrounded.
					myD.ItemTotalPriceWithGST = (myD.ItemTotalPrice + decTaxAmount)
					myD.ItemTotalPriceWithoutGST = myD.ItemTotalPrice
					myD.ItemGSTAmount = decTaxAmount
					myD.ItemLocalGSTAmount = Math.Round(decTaxAmount * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalGrossTotalWithGST = Math.Round(myD.ItemGrossTotalWithGST * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalGrossTotalWithoutGST = Math.Round(myD.ItemGrossTotalWithoutGST * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalDiscountAmountWithGST = Math.Round(myD.ItemDiscountAmountWithGST * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalDiscountAmountWithoutGST = Math.Round(myD.ItemDiscountAmountWithoutGST * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalTotalPriceWithGST = Math.Round(myD.ItemTotalPriceWithGST * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.ItemLocalTotalPriceWithoutGST = Math.Round(myD.ItemTotalPriceWithoutGST * myD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
					myD.AccountNoItem = mySC.AccountNoSales
					myD.AccountNoGST = mySC.AccountNoGSTOutputControl
					myD.AcAccountDepartmentID = mySC.AcAccountDepartmentID
					myD.AcAccountJobID = mySC.AcAccountJobID
					myD.AcTariffID = String.Empty
					myD.StockBarcode = String.Empty
					myD.ItemRemark3 = String.Empty
					' Classification is copied straight to the e-invoice classification ID, with
					' no lookup in this code.
					myD.AcEInvoiceItemClassificationID = strapiClass
					' The e-invoice description is capped at 300 characters, while ItemRemark1
					' keeps the full text.
					If myD.ItemRemark1.Length <= 300 Then
						myD.EInvoiceItemDescription = myD.ItemRemark1
					Else
						myD.EInvoiceItemDescription = myD.ItemRemark1.Substring(0, 300)
					End If
					myD.EInvoiceItemUnitPrice = myD.ItemUnitPriceWithoutGST
					myD.AcEInvoiceItemTaxTypeID = "06"
					myD.EInvoiceItemTaxRate = myD.ItemGSTPercent
					myD.EInvoiceItemTaxAmount = myD.ItemGSTAmount
					myD.EInvoiceItemTaxExemptionDetails = String.Empty
					myD.EInvoiceItemAmountExemptedFromTax = 0
					myD.EInvoiceItemSubTotal = myD.ItemGrossTotalWithoutGST
					myD.EInvoiceItemTotalExcludingTax = myD.ItemTotalPriceWithoutGST
					myD.EInvoiceItemQuantity = myD.ItemQuantity
					' The e-invoice measurement keeps at most five characters of the UOM, so
					' CARTON becomes CARTO. AcStockUOMID keeps the full value.
					If myD.AcStockUOMID.Length <= 5 Then
						myD.EInvoiceItemMeasurement = myD.AcStockUOMID
					Else
						myD.EInvoiceItemMeasurement = myD.AcStockUOMID.Substring(0, 5)
					End If
					myD.EInvoiceItemDiscountRate = 0
					myD.EInvoiceItemDiscountAmount = myD.ItemDiscountAmount
					myD.EInvoiceItemFeeChargeRate = 0
					myD.EInvoiceItemFeeChargeAmount = 0
					myD.EInvoiceItemProductTariffCode = String.Empty
					myD.AcEInvoiceItemOriginCountryID = String.Empty
					myAcCusCreditNoteD.Add(myD)
				Next

				'Update Total Value
				myAcCusCreditNoteM.DocumentItemGrossTotal = myAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
				' Header totals are plain sums of the line values, which were already rounded.
				myAcCusCreditNoteM.DocumentItemDiscountTotal = myAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
				myAcCusCreditNoteM.DocumentItemTotalPrice = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPrice)
				myAcCusCreditNoteM.DocumentDiscountType = String.Empty
				myAcCusCreditNoteM.DocumentDiscountAmount = 0
				' Net and final amounts sum the tax-inclusive line totals: lines of 100 plus 6 and
				' 50 plus 3 give 159. With no document discount and no cent balance, the final
				' amount equals the net amount.
				myAcCusCreditNoteM.DocumentNetAmount = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
				myAcCusCreditNoteM.DocumentCentBalance = 0
				myAcCusCreditNoteM.DocumentFinalAmount = myAcCusCreditNoteM.DocumentNetAmount
				' Local totals sum the rounded local line values, so they can differ by a cent
				' from the foreign total times the rate.
				myAcCusCreditNoteM.DocumentLocalItemTotalPrice = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
				myAcCusCreditNoteM.DocumentLocalDiscountAmount = 0
				myAcCusCreditNoteM.DocumentLocalNetAmount = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
				myAcCusCreditNoteM.DocumentLocalCentBalance = 0
				myAcCusCreditNoteM.DocumentLocalFinalAmount = myAcCusCreditNoteM.DocumentLocalNetAmount
				myAcCusCreditNoteM.DocumentItemGrossTotalWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
				myAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
				myAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
				myAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
				myAcCusCreditNoteM.DocumentItemTotalPriceWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
				myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
				myAcCusCreditNoteM.DocumentItemGSTAmount = myAcCusCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
				myAcCusCreditNoteM.DocumentItemLocalGSTAmount = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
				myAcCusCreditNoteM.DocumentLocalItemGrossTotal = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
				myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
				myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
				myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
				myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

				myAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
				myAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
				myAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
				myAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
				' The e-invoice totals reuse the document sums. Net amount and total excluding tax
				' are the tax-free total price, with the document discount at 0. Total including
				' tax adds the GST sum, and the payable amount is the final amount.
				myAcCusCreditNoteM.EInvoiceTotalDiscountValue = myAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
				myAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
				myAcCusCreditNoteM.EInvoiceRoundingAmount = 0
				myAcCusCreditNoteM.EInvoiceTotalTaxAmount = myAcCusCreditNoteM.DocumentItemGSTAmount
				myAcCusCreditNoteM.EInvoiceTotalNetAmount = myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
				myAcCusCreditNoteM.EInvoiceTotalExcludingTax = myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST - myAcCusCreditNoteM.DocumentDiscountAmount
				myAcCusCreditNoteM.EInvoiceTotalIncludingTax = myAcCusCreditNoteM.EInvoiceTotalExcludingTax + myAcCusCreditNoteM.DocumentItemGSTAmount
				myAcCusCreditNoteM.EInvoiceTotalPayableAmount = myAcCusCreditNoteM.DocumentFinalAmount

				' The outputs are assigned only here, after a full pass. An exception earlier
				' leaves the caller's objects as they were.
				paramAcCusCreditNoteM = myAcCusCreditNoteM
				paramAcCusCreditNoteD = myAcCusCreditNoteD
			Next
			bolReturn = True
		Catch ex As Exception
			paramError = ex.Message
			bolReturn = False
		End Try
		Return bolReturn
	End Function
	''' <summary>
	''' Turns the master object into one new AcCusCreditNoteM row and each line into a new
	''' AcCusCreditNoteD row, then inserts them through data adapters. Returns True after the
	''' commit. On any error, paramError gets the message and nothing is kept, since the rollback
	''' covers both tables.
	''' </summary>
	Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByRef paramError As String, ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean
		Dim bolReturn As Boolean = False
		Try
			' WHERE 1 = 2 returns no rows but the full column list. Fill therefore gives empty
			' tables shaped like the database tables, and the command builders can derive INSERT
			' statements from these SELECTs.
			Dim txtSQLM As String = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
			Dim txtSQLD As String = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"
			' The data adapters open and close this connection themselves for Fill. It is opened
			' before the two Update calls so that both run in one transaction.
			Using cn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
				Dim daM As New SqlClient.SqlDataAdapter(txtSQLM, cn)
				Dim cmdM As New SqlClient.SqlCommandBuilder(daM)
				Dim daD As New SqlClient.SqlDataAdapter(txtSQLD, cn)
				Dim cmdD As New SqlClient.SqlCommandBuilder(daD)
				Dim dtM As New DataTable("AcCusCreditNoteM")
				daM.Fill(dtM)
				Dim dtD As New DataTable("AcCusCreditNoteD")
				daD.Fill(dtD)

				' Column names must match the table exactly; an unknown name throws and fails the
				' save. Rows added to a filled table are in the Added state, so Update inserts
				' them.
				Dim drM As DataRow = dtM.NewRow
				drM("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
				drM("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
				drM("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
				drM("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
				' A blank term is saved as CASH and a blank salesman as NA.
				drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
				drM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
				drM("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
				drM("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
				drM("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
				drM("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
				drM("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
				drM("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
				drM("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
				drM("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
				drM("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
				drM("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
				drM("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
				drM("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
				drM("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
				drM("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
				drM("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
				drM("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
				drM("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
				drM("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
				drM("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
				drM("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
				drM("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
				drM("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
				drM("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
				drM("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
				drM("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
				drM("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
				drM("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
				drM("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
				drM("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
				drM("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
				drM("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
				drM("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
				drM("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
				drM("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
				drM("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
				drM("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
				drM("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
				drM("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
				drM("EditBy") = paramMyAcCusCreditNoteM.EditBy
				drM("EditDate") = paramMyAcCusCreditNoteM.EditDate
				drM("Stamp") = paramMyAcCusCreditNoteM.Stamp
				drM("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
				drM("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
				drM("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
				drM("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
				drM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
				drM("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
				drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
				drM("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
				drM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
				drM("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
				drM("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
				drM("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
				drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
				drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
				drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
				drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
				drM("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
				drM("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
				drM("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
				drM("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
				drM("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
				drM("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
				drM("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
				drM("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
				drM("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
				drM("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
				drM("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID
				drM("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
				drM("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
				drM("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
				drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
				' An unset date is written as DBNull.Value so that the column is stored as NULL.
				If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
					drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
				Else
					drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
				End If
				If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
					drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = System.DBNull.Value
				Else
					drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
				End If
				If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
					drM("ConsolidatedEInvoiceScheduledSubmitDate") = System.DBNull.Value
				Else
					drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
				End If
				If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
					drM("EInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
				Else
					drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
				End If
				If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
					drM("EInvoiceEligibleSubmitDateTo") = System.DBNull.Value
				Else
					drM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
				End If
				If paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
					drM("EInvoiceEligibleScheduledSubmitDate") = System.DBNull.Value
				Else
					drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
				End If
				If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
					drM("EInvoiceEligibleRequestRejectDateFrom") = System.DBNull.Value
				Else
					drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
				End If
				If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
					drM("EInvoiceEligibleRequestRejectDateTo") = System.DBNull.Value
				Else
					drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
				End If
				If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
					drM("EInvoiceEligibleCancelDateFrom") = System.DBNull.Value
				Else
					drM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
				End If
				If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
					drM("EInvoiceEligibleCancelDateTo") = System.DBNull.Value
				Else
					drM("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
				End If
				drM("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
				drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
				drM("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
				drM("EInvoiceRegName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegName_Buyer
				drM("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
				drM("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
				drM("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
				drM("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
				drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
				drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
				drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
				drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
				drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
				drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
				drM("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
				drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
				drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
				drM("EInvoiceRegTIN_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer
				drM("EInvoiceRegNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer
				drM("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
				drM("EInvoiceBuyerRegType") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegType
				drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
				drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
				drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
				drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
				drM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer
				drM("EInvoiceRegEmail_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer
				drM("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
				drM("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
				drM("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
				drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
				drM("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
				drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
				drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
				drM("EInvoiceAddressLine0_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer
				drM("EInvoiceAddressLine1_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer
				drM("EInvoiceAddressLine2_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer
				drM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer
				drM("EInvoiceAddressCityName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer
				drM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer
				drM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer
				drM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
				drM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer
				drM("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
				drM("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
				drM("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
				drM("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
				drM("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
				drM("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
				drM("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
				drM("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
				drM("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
				drM("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
				drM("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
				If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
					drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
				Else
					drM("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
				End If
				If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
					drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
				Else
					drM("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
				End If
				drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
				drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
				drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
				drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
				drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
				drM("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
				drM("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
				drM("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
				drM("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
				drM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
				drM("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
				drM("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
				drM("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
				drM("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
				drM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
				drM("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
				drM("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
				If paramMyAcCusCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
					drM("EInvoicePrePaymentDate") = DBNull.Value
				Else
					drM("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
				End If
				If paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
					drM("EInvoicePrePaymentDateTime") = DBNull.Value
				Else
					drM("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
				End If
				drM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
				drM("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
				drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
				drM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
				drM("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
				drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
				drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
				drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
				drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
				drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
				drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
				drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
				drM("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
				drM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
				drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
				drM("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
				drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
				drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
				drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
				drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
				drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
				drM("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
				drM("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
				drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
				drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
				drM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
				drM("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
				drM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
				drM("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
				drM("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
				drM("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
				drM("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
				If paramMyAcCusCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
					drM("EInvoiceValidationDateTime") = DBNull.Value
				Else
					drM("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
				End If
				If paramMyAcCusCreditNoteM.EInvoiceValidationDate Is Nothing Then
					drM("EInvoiceValidationDate") = DBNull.Value
				Else
					drM("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
				End If
				drM("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
				drM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
				drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
				drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
				drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
				drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
				drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
				drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
				If paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
					drM("EInvoiceSubmissionRequestDate") = DBNull.Value
				Else
					drM("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
				End If
				drM("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
				drM("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
				If paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
					drM("EInvoiceSubmissionResponseDate") = DBNull.Value
				Else
					drM("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
				End If
				drM("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
				drM("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
				drM("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
				drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
				drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
				drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
				drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
				drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
					drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
				End If
				drM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
				drM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
					drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
				End If
				drM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
				drM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
				drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
				drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
				drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
				drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
				drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
				drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
				drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
				drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
					drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
				End If
				drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
				drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
				drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
				drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
				drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
				drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
				drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
				drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
				drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
				drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
				drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
					drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
				End If
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
					drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
				End If
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
					drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
				End If
				drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
				drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
				drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
				drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
				drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
					drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
				End If
				If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
					drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
				Else
					drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
				End If
				drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
				drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
				If paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
					drM("EInvoiceCancelRequestDate") = DBNull.Value
				Else
					drM("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
				End If
				drM("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
				drM("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
				If paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
					drM("EInvoiceCancelResponseDate") = DBNull.Value
				Else
					drM("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
				End If
				drM("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
				drM("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
				drM("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
				drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
				drM("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
				drM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
				drM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
				drM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
				drM("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
				drM("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
				drM("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
				If paramMyAcCusCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
					drM("EInvoiceProcessStartDate") = DBNull.Value
				Else
					drM("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
				End If
				If paramMyAcCusCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
					drM("EInvoiceProcessEndDate") = DBNull.Value
				Else
					drM("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
				End If
				drM("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
				drM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
				drM("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
				drM("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
				drM("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber
				dtM.Rows.Add(drM)

				For Each myAcCusCreditNoteD As AcCusCreditNoteD In paramMyAcCusCreditNoteD
					Dim drD As DataRow = dtD.NewRow
					drD("AcCusCreditNoteDID") = myAcCusCreditNoteD.AcCusCreditNoteDID
					drD("AcCusCreditNoteMID") = myAcCusCreditNoteD.AcCusCreditNoteMID
					drD("ItemNo") = myAcCusCreditNoteD.ItemNo
					drD("ItemDisplaySeq") = myAcCusCreditNoteD.ItemDisplaySeq
					drD("AcCompanyID") = myAcCusCreditNoteD.AcCompanyID
					drD("AcStockID") = myAcCusCreditNoteD.AcStockID
					drD("AcStockUOMID") = myAcCusCreditNoteD.AcStockUOMID
					drD("ItemUnitPrice") = myAcCusCreditNoteD.ItemUnitPrice
					drD("ItemQuantity") = myAcCusCreditNoteD.ItemQuantity
					drD("ItemGrossTotal") = myAcCusCreditNoteD.ItemGrossTotal
					' Line text fields that are Nothing are written as DBNull. CObj gives both
					' branches of If the same Object type.
					drD("ItemDiscountType") = If(myAcCusCreditNoteD.ItemDiscountType Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.ItemDiscountType))
					drD("ItemDiscountAmount") = myAcCusCreditNoteD.ItemDiscountAmount
					drD("ItemTotalPrice") = myAcCusCreditNoteD.ItemTotalPrice
					drD("ItemCurrencyRate") = myAcCusCreditNoteD.ItemCurrencyRate
					drD("ItemLocalGrossTotal") = myAcCusCreditNoteD.ItemLocalGrossTotal
					drD("ItemLocalDiscountAmount") = myAcCusCreditNoteD.ItemLocalDiscountAmount
					drD("ItemLocalTotalPrice") = myAcCusCreditNoteD.ItemLocalTotalPrice
					drD("ItemRemark1") = If(myAcCusCreditNoteD.ItemRemark1 Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.ItemRemark1))
					drD("ItemRemark2") = If(myAcCusCreditNoteD.ItemRemark2 Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.ItemRemark2))
					drD("MatchIsActive") = myAcCusCreditNoteD.MatchIsActive
					drD("MatchType") = If(myAcCusCreditNoteD.MatchType Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.MatchType))
					drD("MatchDocumentNo") = If(myAcCusCreditNoteD.MatchDocumentNo Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.MatchDocumentNo))
					drD("MatchItemNo") = myAcCusCreditNoteD.MatchItemNo
					drD("CreateBy") = If(myAcCusCreditNoteD.CreateBy Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.CreateBy))
					drD("CreateDate") = If(myAcCusCreditNoteD.CreateDate Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.CreateDate))
					drD("EditBy") = If(myAcCusCreditNoteD.EditBy Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.EditBy))
					drD("EditDate") = If(myAcCusCreditNoteD.EditDate Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.EditDate))
					drD("Stamp") = myAcCusCreditNoteD.Stamp
					drD("AcTaxID") = If(myAcCusCreditNoteD.AcTaxID Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.AcTaxID))
					drD("ItemIsGSTInclusive") = myAcCusCreditNoteD.ItemIsGSTInclusive
					drD("ItemIsCapitalGoods") = myAcCusCreditNoteD.ItemIsCapitalGoods
					drD("ItemGSTPercent") = myAcCusCreditNoteD.ItemGSTPercent
					drD("ItemUnitPriceInput") = myAcCusCreditNoteD.ItemUnitPriceInput
					drD("ItemUnitPriceWithGST") = myAcCusCreditNoteD.ItemUnitPriceWithGST
					drD("ItemUnitPriceWithoutGST") = myAcCusCreditNoteD.ItemUnitPriceWithoutGST
					drD("ItemGrossTotalWithGST") = myAcCusCreditNoteD.ItemGrossTotalWithGST
					drD("ItemGrossTotalWithoutGST") = myAcCusCreditNoteD.ItemGrossTotalWithoutGST
					drD("ItemDiscountAmountWithGST") = myAcCusCreditNoteD.ItemDiscountAmountWithGST
					drD("ItemDiscountAmountWithoutGST") = myAcCusCreditNoteD.ItemDiscountAmountWithoutGST
					drD("ItemTotalPriceWithGST") = myAcCusCreditNoteD.ItemTotalPriceWithGST
					drD("ItemTotalPriceWithoutGST") = myAcCusCreditNoteD.ItemTotalPriceWithoutGST
					drD("ItemGSTAmount") = myAcCusCreditNoteD.ItemGSTAmount
					drD("ItemLocalGSTAmount") = myAcCusCreditNoteD.ItemLocalGSTAmount
					drD("ItemLocalGrossTotalWithGST") = myAcCusCreditNoteD.ItemLocalGrossTotalWithGST
					drD("ItemLocalGrossTotalWithoutGST") = myAcCusCreditNoteD.ItemLocalGrossTotalWithoutGST
					drD("ItemLocalDiscountAmountWithGST") = myAcCusCreditNoteD.ItemLocalDiscountAmountWithGST
					drD("ItemLocalDiscountAmountWithoutGST") = myAcCusCreditNoteD.ItemLocalDiscountAmountWithoutGST
					drD("ItemLocalTotalPriceWithGST") = myAcCusCreditNoteD.ItemLocalTotalPriceWithGST
					drD("ItemLocalTotalPriceWithoutGST") = myAcCusCreditNoteD.ItemLocalTotalPriceWithoutGST
					drD("AccountNoItem") = myAcCusCreditNoteD.AccountNoItem
					drD("AccountNoGST") = myAcCusCreditNoteD.AccountNoGST
					drD("AcAccountDepartmentID") = myAcCusCreditNoteD.AcAccountDepartmentID
					drD("AcAccountJobID") = myAcCusCreditNoteD.AcAccountJobID
					drD("AcTariffID") = If(myAcCusCreditNoteD.AcTariffID Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.AcTariffID))
					drD("StockBarcode") = If(myAcCusCreditNoteD.StockBarcode Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.StockBarcode))
					drD("ItemRemark3") = If(myAcCusCreditNoteD.ItemRemark3 Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.ItemRemark3))
					drD("AcEInvoiceItemClassificationID") = If(myAcCusCreditNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.AcEInvoiceItemClassificationID))
					drD("EInvoiceItemDescription") = myAcCusCreditNoteD.EInvoiceItemDescription
					drD("EInvoiceItemUnitPrice") = myAcCusCreditNoteD.EInvoiceItemUnitPrice
					drD("AcEInvoiceItemTaxTypeID") = myAcCusCreditNoteD.AcEInvoiceItemTaxTypeID
					drD("EInvoiceItemTaxRate") = myAcCusCreditNoteD.EInvoiceItemTaxRate
					drD("EInvoiceItemTaxAmount") = myAcCusCreditNoteD.EInvoiceItemTaxAmount
					drD("EInvoiceItemTaxExemptionDetails") = If(myAcCusCreditNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.EInvoiceItemTaxExemptionDetails))
					drD("EInvoiceItemAmountExemptedFromTax") = myAcCusCreditNoteD.EInvoiceItemAmountExemptedFromTax
					drD("EInvoiceItemSubTotal") = myAcCusCreditNoteD.EInvoiceItemSubTotal
					drD("EInvoiceItemTotalExcludingTax") = myAcCusCreditNoteD.EInvoiceItemTotalExcludingTax
					drD("EInvoiceItemQuantity") = myAcCusCreditNoteD.EInvoiceItemQuantity
					drD("EInvoiceItemMeasurement") = If(myAcCusCreditNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.EInvoiceItemMeasurement))
					drD("EInvoiceItemDiscountRate") = myAcCusCreditNoteD.EInvoiceItemDiscountRate
					drD("EInvoiceItemDiscountAmount") = myAcCusCreditNoteD.EInvoiceItemDiscountAmount
					drD("EInvoiceItemFeeChargeRate") = myAcCusCreditNoteD.EInvoiceItemFeeChargeRate
					drD("EInvoiceItemFeeChargeAmount") = myAcCusCreditNoteD.EInvoiceItemFeeChargeAmount
					drD("EInvoiceItemProductTariffCode") = If(myAcCusCreditNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.EInvoiceItemProductTariffCode))
					drD("AcEInvoiceItemOriginCountryID") = If(myAcCusCreditNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, CObj(myAcCusCreditNoteD.AcEInvoiceItemOriginCountryID))
					dtD.Rows.Add(drD)
				Next

				' The master row is inserted before its lines, both in one transaction. If the line
				' insert fails, the master row is rolled back with it.
				cn.Open()
				' Setting the transaction on each SelectCommand lets the command builders pass it
				' on to the INSERT commands they generate. SqlClient rejects a command on a
				' connection with an open local transaction unless the command carries that
				' transaction. Leaving the Using without Commit, as when an Update throws, rolls
				' the transaction back.
				Using tran As SqlClient.SqlTransaction = cn.BeginTransaction()
					daM.SelectCommand.Transaction = tran
					daD.SelectCommand.Transaction = tran
					' The master insert runs first, then the lines.
					daM.Update(dtM)
					daD.Update(dtD)
					tran.Commit()
				End Using
			End Using
			bolReturn = True
		Catch ex As Exception
			paramError = ex.Message
			bolReturn = False
		End Try
		Return bolReturn
	End Function
	''' <summary>
	''' Runs the posting stored procedure for one saved credit note on its own connection, outside
	''' the save transaction. Returns True when the call completes. Any SQL error or timeout puts
	''' its message in paramError and returns False.
	''' </summary>
	Private Function DoPostingTransaction(ByVal paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramError As String) As Boolean
		Dim bolReturn As Boolean = False
		Try

			Using conPosting As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
				conPosting.Open()
				Dim cmdPosting As New SqlClient.SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", conPosting)
				cmdPosting.CommandType = CommandType.Text
				' Gives the procedure up to 600 seconds before the command times out.
				cmdPosting.CommandTimeout = 600
				cmdPosting.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
				cmdPosting.ExecuteNonQuery()
				conPosting.Close()
			End Using
			bolReturn = True
		Catch ex As Exception
			paramError = ex.Message
			bolReturn = False
		End Try
		Return bolReturn
	End Function
	''' <summary>
	''' Columns a file must have, including every column read later, so a file without one goes to
	''' Error. SEQ and CompanyName are required even though neither feeds the saved credit note.
	''' </summary>
	Private Sub DoInit_ExpectedColumnList()
		' Each name is compared with the sheet headers after DoSyncData has replaced non-breaking
		' spaces and trimmed them.
		With FExpectedColumnList
			.Add("Document Date")
			.Add("Document Number")
			.Add("Customer ID")
			.Add("CompanyName")
			.Add("SEQ")
			.Add("Stock ID")
			.Add("Item Remark 1")
			.Add("Quantity")
			.Add("UOM ID")
			.Add("Unit Price")
			.Add("Discount")
			.Add("Amount")
			.Add("Location ID")
			.Add("Classification")
			.Add("Currency Rate")
			.Add("Salesman ID")
			.Add("TERMS")
			.Add("Document Reference")
			.Add("Document Number Original")
			.Add("Document Remark")
			.Add("Tax")
			.Add("TaxInclusive")
			.Add("TaxAmt")
		End With
	End Sub
	''' <summary>
	''' Checks every expected name and collects all the missing ones, so the Error log lists them
	''' together. A Nothing DataSet, or one with no tables, throws inside the Try and returns False
	''' with an empty list.
	''' </summary>
	Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
		Dim bolReturn As Boolean = False
		Try
			Dim ColumnNotFoundCount As Integer = 0
			For Each colName As String In FExpectedColumnList
				' IndexOf returns -1 when the table has no column of that name.
				If dsExcelImported.Tables(0).Columns.IndexOf(colName) < 0 Then
					ColumnNotFoundCount += 1
					paramColumnsNotFound.Add(colName)
				End If
			Next
			If ColumnNotFoundCount = 0 Then
				bolReturn = True
			Else
				bolReturn = False
			End If
		Catch ex As Exception
			bolReturn = False
		End Try
		Return bolReturn
	End Function
#End Region

End Class
