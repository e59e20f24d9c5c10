' Reads every *.zalvenix file in the import folder as semicolon-separated text and turns each one
' into a single supplier goods-receive note. The note is written to a target database named inside
' the file, and it is checked against a delivery order in a source database that the file also
' names. DoSyncData drives the run on one shared connection: the first non-empty line fills the
' header object, and every non-empty line, the header included, becomes a detail line that the
' private query helpers validate and that is rendered into EXEC text. Nothing is written while a
' file is being read. Only when the whole file passes do the master procedure, the batched detail
' script and the posting procedure run in one transaction.
Imports System.IO
Imports System.Text
Imports System.Web.Script.Serialization
Imports CsvHelper
Imports CsvHelper.Configuration
Imports System.Net.Http
Imports System.Globalization
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports ValbeRo.GalsaRoLibrary

''' <summary>
''' Imports semicolon-separated *.zalvenix files. Each file yields one goods-receive note whose header
''' comes from its first non-empty line, and each line is checked against the source delivery order
''' and the target company's data.
''' </summary>
Public Class WMSBCSTaskRun_Import_Supplier_GRN_Zalvenix_Interco
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Shared by DoSyncData and every helper query; it is opened once per run and closed in
    ''' DoSyncData's outer Finally, so the helpers must only be called while it is open.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Set only while a file is being saved; AddToDocumentMaster reads it, so it must be assigned
    ''' before that call and is reset to Nothing afterwards.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' Both procedure names are replaced at the start of DoSyncData by GetWMSTaskStoredProcName,
    ''' which receives the current value as its third argument.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportSupGoodsReceiveNoteIntercoM"
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportSupGoodsReceiveNoteIntercoD"

	Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

	Sub New()
        MyBase.New()

		' This task ID is also the key under which DoSyncData looks up the two stored procedure
		' names.
		AcWMSBCSTaskMID = WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO

    End Sub

    ''' <summary>
    ''' Processes each file independently: validation failures move that file with error status and
    ''' go on to the next file, while an exception during saving ends the run after a rollback.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
		MyBase.DoSyncData()

		myConnection = New SqlConnection(myDBConnection.DBConnectionString)
		myConnection.Open()
		Try

		Dim strSPType_MasterData = "MasterData"
		Dim strSPType_DetailData = "DetailData"

		' Looked up once per run, before any file is read, so every file in the run uses the same
		' procedure names.
		strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strSPType_MasterData, strStoreProcName_MasterData)
		strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strSPType_DetailData, strStoreProcName_DetailData)

		' Only files directly in ImportPath are taken, not those in subfolders.
		Dim excelFiles As String() = Directory.GetFiles(ImportPath, "*.zalvenix", SearchOption.TopDirectoryOnly)
		If excelFiles.Length = 0 Then

			' An empty folder produces one log entry and the loop below does nothing.
			AddToTaskLog("", excelFiles.Length, 0, 0, Err_Msg_Import, "")

		End If
		For Each strFilePath As String In excelFiles
			' Marks where this file's messages start in the shared SyncErrorLog, so the error
			' entry written for the file holds only its own messages.
			Dim intErrorLogStart As Integer = SyncErrorLog.Length

			Dim isError As Boolean = False
			Dim srLineReader As StreamReader

			Dim myStringBuilder As New StringBuilder

			SetProgressText("Import Goods Receive Note...")
			Dim Counter As Integer = 0
			' The file is read once more just to count its lines; blank lines are counted too, so
			' the progress total matches Counter, which also advances on blanks.
			Dim TotalRows As Integer = File.ReadAllLines(strFilePath).Length
			pbarMaster.Properties.Maximum = TotalRows
			pbarMaster.Position = 0

			srLineReader = New StreamReader(strFilePath, Encoding.UTF8)
			Try

			Dim strLineDetail As String
			' Serves both as the header flag (1 means no non-empty line has been read yet) and as
			' the ItemNo sent to the detail procedure.
			Dim intLineCount As Integer = 1

			strLineDetail = srLineReader.ReadLine

			' One header object per file; its fields are reused by every detail line and its
			' TotalPrice grows as lines are read.
			Dim WMSSupGoodsReceiveNoteM As New WMS_AcSupGoodsReceiveNoteM_ZALVENIX

			While strLineDetail IsNot Nothing
				Counter = Counter + 1
				SetProgressText(String.Format("Import Goods Receive Note [{0} / {1}]...", Counter.ToString, TotalRows.ToString))

				pbarMaster.Position += 1
				Application.DoEvents()

				If strLineDetail = String.Empty Then
					' Blank lines before the header leave the count at 1, so the next non-empty
					' line is still treated as the header. Blank lines after it do advance the
					' count: with header, detail, blank, detail, the ItemNo values are 1, 2 and 4.
					If intLineCount <> 1 Then
						intLineCount = intLineCount + 1
					End If
					strLineDetail = srLineReader.ReadLine
					Continue While
				End If

				' The header line needs at least 18 fields and a detail line at least 15,
				' otherwise the file is rejected.
				Dim detColumnData() As String = strLineDetail.Split(";"c)

				' The first column is compared upper-cased here but exactly at the document type
				' check below. A line reading "interco-grn" therefore gets past this point and
				' then fails as an incorrect document type. Any other value on the first line ends
				' reading and leaves the file in place; on a later line it rejects the file.
				If detColumnData(0).ToString.ToUpper <> "INTERCO-GRN" Then
					If intLineCount = 1 Then Exit While
					isError = True
					SyncStatus = SyncStatusEnum.Failed
					SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", detColumnData(0).ToString))
				End If

				' Example: a header with 17 fields or a detail line with 14 fails here. A long
				' enough line of the wrong type also ends up at the isError check below.
				If detColumnData.Length < If(intLineCount = 1, 18, 15) Then
					isError = True
					SyncStatus = SyncStatusEnum.Failed
					SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", detColumnData.Length))
				ElseIf intLineCount = 1 Then

					' Column map for the header line: 0 type, 2 document number, 3 delivery order,
					' 4 warehouse, 5 company, 6 shipped date, 9 ship-to location, 15 source
					' database, 16 target database, 17 supplier. Columns 10 to 14 are read again
					' below as this line's own detail.
					With WMSSupGoodsReceiveNoteM

						.DocumentType = detColumnData(0).ToString
						.OrderType = detColumnData(1).ToString
						.SONo = detColumnData(2).ToString
						.HostHeaderNo = detColumnData(3).ToString
						.WarehouseCode = detColumnData(4).ToString
						.CompanyCode = detColumnData(5).ToString
						Dim culture As CultureInfo = System.Globalization.CultureInfo.CurrentCulture()
						' Expects 14 digits in year, month, day, hour, minute, second order. On
						' failure a fixed default date is stored and the file is rejected.
						If Not DateTime.TryParseExact(detColumnData(6).ToString, "yyyyMMddHHmmss", culture, DateTimeStyles.None, .ShippedDt) Then
							.ShippedDt = New DateTime(1899, 1, 1)
							isError = True
							SyncStatus = SyncStatusEnum.Failed
							SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", detColumnData(6).ToString))
						End If
						.SpecialInstruction = detColumnData(7).ToString
						.FromLoc = detColumnData(8).ToString
						.ShipToCode = detColumnData(9).ToString
						.UserDef1 = detColumnData(15).ToString
						.UserDef2 = detColumnData(16).ToString
						.VendorCode = detColumnData(17).ToString
						.TotalDiscount = 0
						.TotalPrice = 0
						.FileName = Path.GetFileNameWithoutExtension(strFilePath)
						.AcCompanyID = AcCompanyID
						.UserID = "PROCESS MANAGER"

						'Check if Company Code from File is same as in setting
						If IsImportFileByWMSCompanyCode = "Y" Then

							' With the company filter on, a file for another company stops at its
							' header before anything is queued, so it is neither saved, moved nor
							' logged.
							If .CompanyCode <> WMSCompanyCode Then
								Exit While
							End If

						End If

						' All header checks run even after one fails, so every header problem is
						' logged together.
						If Not IsDatabaseExist(.UserDef1) Then
							isError = True
							SyncStatus = SyncStatusEnum.Failed
							SyncErrorLog.AppendLine(String.Format("Source database {0} does not exist", .UserDef1))
						End If

						If Not IsDatabaseExist(.UserDef2) Then
							isError = True
							SyncStatus = SyncStatusEnum.Failed
							SyncErrorLog.AppendLine(String.Format("Target database {0} does not exist", .UserDef2))
						End If

						' A document number longer than 20 characters is rejected.
						If .SONo.Length > 20 Then
							isError = True
							SyncStatus = SyncStatusEnum.Failed
							SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
						End If

						' Looks the document number up in the target database's goods-receive
						' header table; a hit means the file was already imported.
						If IsRecordExist(.SONo, .UserDef2) Then
							isError = True
							SyncStatus = SyncStatusEnum.Failed
							SyncErrorLog.AppendLine(String.Format("Document {0} already exist in database {1}", .SONo, .UserDef2))
						End If

						' Checks the ship-to location against the target database, filtered by
						' this task's AcCompanyID.
						If Not IsSubsidiaryLocationExist(.ShipToCode, .UserDef2) Then
							isError = True
							SyncStatus = SyncStatusEnum.Failed
							SyncErrorLog.AppendLine(String.Format("Location {0} does not exist in database {1}", .ShipToCode, .UserDef2))
						End If

						If Not IsSupplierExist(.VendorCode, .UserDef2) Then
							isError = True
							SyncStatus = SyncStatusEnum.Failed
							SyncErrorLog.AppendLine(String.Format("Supplier ID {0} does not exist in database {1}", .VendorCode, .UserDef2))
						End If

					End With

				End If
				' Header errors, a short line and a later line of another type stop the file
				' before that line is queued, so nothing is written, and the file is logged and
				' moved to error.
				If isError Then
					' Logs only this file's slice of SyncErrorLog together with the line that
					' failed and the file's full text.
					AddToTaskLog(strFilePath, TotalRows, Counter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLineDetail), File.ReadAllText(strFilePath))
					' The reader is closed before MoveFile so the file is no longer held open when
					' it is moved.
					srLineReader.Dispose()
					MoveFile(strFilePath, TaskStatus.Err)
					Exit While
				End If

				' Built for every non-empty line, the header line included, so the header's
				' columns 10 to 14 become the first detail row with ItemNo 1.
				Dim WMSSupGoodsReceiveNoteD As New WMS_AcSupGoodsReceiveNoteD_ZALVENIX

				With WMSSupGoodsReceiveNoteD

					.HostHeaderNo = detColumnData(3).ToString
					.ShippedDt = WMSSupGoodsReceiveNoteM.ShippedDt
					' A non-numeric item number or quantity rejects the file. Convert.ToDecimal
					' uses the current culture for the decimal separator.
					Try
					' A non-numeric item number or quantity leaves the remaining fields unset. The
					' checks below still run with those values and add their own messages before
					' the file is rejected.
					.HostDetailNo = CInt(detColumnData(10).ToString)
					.SKU = detColumnData(11).ToString
					.Fullname = detColumnData(12).ToString
					.ReceivedQty = Convert.ToDecimal(detColumnData(13).ToString)
					Catch ex As Exception
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Incorrect line format: {0}", ex.Message))
					End Try
					.UOM = detColumnData(14).ToString
					.AcCompanyID = AcCompanyID
					.UserID = "PROCESS MANAGER"

					' These comparisons are exact and case-sensitive against the header values, so
					' every line must repeat the header's type, document number, warehouse and
					' company.
					If detColumnData(0).ToString = WMSSupGoodsReceiveNoteM.DocumentType Then
						.DocumentType = WMSSupGoodsReceiveNoteM.DocumentType
					Else
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", detColumnData(0).ToString))
					End If
					If detColumnData(2).ToString = WMSSupGoodsReceiveNoteM.SONo Then
						.SONo = WMSSupGoodsReceiveNoteM.SONo
					Else
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", detColumnData(2).ToString))
					End If
					' Column 3 of each line must name a delivery order in the source database;
					' lines may point at different delivery orders.
					If Not IsSourceDocumentExist(.HostHeaderNo, WMSSupGoodsReceiveNoteM.UserDef1) Then
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Delivery Order {0} not found in database {1}", .HostHeaderNo, WMSSupGoodsReceiveNoteM.UserDef1))
					End If
					If detColumnData(4).ToString = WMSSupGoodsReceiveNoteM.WarehouseCode Then
						.WarehouseCode = WMSSupGoodsReceiveNoteM.WarehouseCode
					Else
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Incorrect Warehouse Code: {0}", detColumnData(4).ToString))
					End If
					If detColumnData(5).ToString = WMSSupGoodsReceiveNoteM.CompanyCode Then
						.CompanyCode = WMSSupGoodsReceiveNoteM.CompanyCode
					Else
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", detColumnData(5).ToString))
					End If
					' The stock and UOM must exist in the target database for this task's
					' AcCompanyID.
					If Not IsDBStockExist(.SKU, .UOM, WMSSupGoodsReceiveNoteM.UserDef2) Then
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found in database {1}", .SKU, WMSSupGoodsReceiveNoteM.UserDef2))
					End If
					' Column 10 is used as the ItemNo of the source delivery order line, and that
					' line must carry the same stock and UOM.
					If Not CheckSameStock(.HostHeaderNo, .HostDetailNo, .SKU, .UOM, WMSSupGoodsReceiveNoteM.UserDef1) Then
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Stock ID {0} and UOM {1} does not match in Delivery Order Document {2} in Item No {3}", .SKU, .UOM, .HostHeaderNo, .HostDetailNo))
					End If
					' The helper returns True when the delivery line's BalanceQuantity is at least
					' the received quantity, so False here means the receipt is larger than the
					' balance.
					If Not IsQuantityOvermatch(.HostHeaderNo, .HostDetailNo, .ReceivedQty, WMSSupGoodsReceiveNoteM.UserDef1) Then
						isError = True
						SyncStatus = SyncStatusEnum.Failed
						SyncErrorLog.AppendLine(String.Format("Item Quantity exceeded Balance Quantity in Delivery Order Document {0}, Item No {1}", .HostHeaderNo, .HostDetailNo))
					End If

					WMSSupGoodsReceiveNoteM.TotalDiscount = 0
					' Each line adds its rounded value to the header total. Example: a unit price
					' of 2.50 and a quantity of 4 add the DoRoundOffPrice result of 10.00. A line
					' whose price is not found adds 0.
					WMSSupGoodsReceiveNoteM.TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(.HostHeaderNo, .HostDetailNo, .SKU, .UOM, WMSSupGoodsReceiveNoteM.UserDef1) * .ReceivedQty)
				End With

				If isError Then
					' Drops the scripts already queued; the save branch is also skipped because
					' isError stays True.
					myStringBuilder.Clear()
					AddToTaskLog(strFilePath, TotalRows, Counter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLineDetail), File.ReadAllText(strFilePath))
					srLineReader.Dispose()
					MoveFile(strFilePath, TaskStatus.Err)
					Exit While
				End If

				' The procedure name is bracket-quoted, with any "]" doubled so the name stays a
				' single identifier. The text is only rendered here and is executed later in one
				' batch.
				Dim cmdDetail As New SymeTra(String.Format("EXEC [{0}] @SONo#s, @HostHeaderNo#s, @ItemNo#n, @ShipToCode#s, @HostDetailNo#n, @SKU#s, @Fullname#s, @ReceivedQty#n, @UOM#s, @SourceDBName#s, @TargetDBName#s, @AcCompanyID#s, @AcUserID#s", Replace(strStoreProcName_DetailData, "]", "]]")))
				With WMSSupGoodsReceiveNoteD
					cmdDetail.SetParameter("SONo", .SONo, True)
					cmdDetail.SetParameter("HostHeaderNo", .HostHeaderNo, True)
					' ItemNo follows intLineCount, not Counter, so blank lines before the header
					' are not counted but blank lines after it leave gaps.
					cmdDetail.SetParameter("ItemNo", intLineCount)
					cmdDetail.SetParameter("ShipToCode", WMSSupGoodsReceiveNoteM.ShipToCode, True)
					cmdDetail.SetParameter("HostDetailNo", .HostDetailNo)
					cmdDetail.SetParameter("SKU", .SKU, True)
					cmdDetail.SetParameter("Fullname", .Fullname, True)
					cmdDetail.SetParameter("ReceivedQty", .ReceivedQty)
					cmdDetail.SetParameter("UOM", .UOM, True)
					cmdDetail.SetParameter("SourceDBName", WMSSupGoodsReceiveNoteM.UserDef1, True)
					cmdDetail.SetParameter("TargetDBName", WMSSupGoodsReceiveNoteM.UserDef2, True)
					cmdDetail.SetParameter("AcCompanyID", .AcCompanyID, True)
					cmdDetail.SetParameter("AcUserID", .UserID, True)
				End With

				myStringBuilder.AppendLine(cmdDetail.GenerateScript(False))

				intLineCount = intLineCount + 1
				strLineDetail = srLineReader.ReadLine

			End While

			' Saving needs both no error and at least one queued line. A first line of another
			' type or a company mismatch leaves the builder empty, so such a file stays in the
			' folder untouched.
			If isError = False Then

				If myStringBuilder.Length > 0 Then

					SetProgressText($"Saving Document {WMSSupGoodsReceiveNoteM.SONo} ...")
					Application.DoEvents()

					' The master insert, the detail batch and the posting call either all commit
					' or all roll back.
					myTransaction = myConnection.BeginTransaction()
					Try

					' The master row is written first, before the detail batch and the posting
					' call that follow.
					AddToDocumentMaster(WMSSupGoodsReceiveNoteM)

					'Save Detail
					Dim updatecmdDetail As New SqlCommand(myStringBuilder.ToString, myConnection)
					updatecmdDetail.CommandType = CommandType.Text
					updatecmdDetail.CommandTimeout = 600
					' A command on a connection with an open local transaction must be enlisted in
					' it, or SqlClient refuses to run it.
					updatecmdDetail.Transaction = myTransaction
					updatecmdDetail.ExecuteNonQuery()

					Dim PostStatus As New StringBuilder
					Dim updatecmdPostStatus As SymeTra
					' Posting runs the procedure in the target database named by the file, again
					' bracket-quoted, for the document number just inserted.
					updatecmdPostStatus = New SymeTra(String.Format("EXEC [{0}].dbo.pfPostSupGoodsReceiveNote @DocumentNo#s", Replace(WMSSupGoodsReceiveNoteM.UserDef2, "]", "]]")))
					updatecmdPostStatus.SetParameter("DocumentNo", WMSSupGoodsReceiveNoteM.SONo, True)
					PostStatus.AppendLine(updatecmdPostStatus.GenerateScript(False))
					Dim updatePostStatus As New SqlCommand(PostStatus.ToString, myConnection)
					updatePostStatus.CommandType = CommandType.Text
					updatePostStatus.CommandTimeout = 600
					updatePostStatus.Transaction = myTransaction
					updatePostStatus.ExecuteNonQuery()
					myTransaction.Commit()
					Catch
						' The Connection check skips Rollback when the transaction is no longer
						' usable. The rethrow ends the whole run, leaving this file in place and
						' any remaining files unprocessed.
						If myTransaction.Connection IsNot Nothing Then myTransaction.Rollback()
						Throw
					Finally
						myTransaction = Nothing
					End Try

					' A success entry is written only after the commit, with the file's text
					' attached.
					AddToTaskLog(strFilePath, TotalRows, Counter, 0, String.Empty, File.ReadAllText(strFilePath))

					srLineReader.Dispose()
					MoveFile(strFilePath, TaskStatus.Processed)

				End If

			End If

			Finally
				' Runs on every path out of the file, including after an earlier Dispose, which
				' StreamReader allows.
				srLineReader.Dispose()
			End Try

		Next strFilePath

		Finally
			myConnection.Close()
		End Try
		' Maximum holds the last file's line count, so this only fills the bar at the end of the
		' run.
		pbarMaster.Position = pbarMaster.Properties.Maximum

	End Sub

#Region "SQL & Import Function"

	''' <summary>
	''' Returns True if a database with this name is listed on the server. An exception is swallowed
	''' and leaves the initial True.
	''' </summary>
	Private Function IsDatabaseExist(paramDBname As String) As Boolean

		Dim result As Boolean = True

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand("SELECT 1 AS Result FROM master.dbo.sysdatabases WHERE name = @DBname", myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				adapter.SelectCommand.Parameters.AddWithValue("@DBname", paramDBname)

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count = 0 Then
					result = False
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Looks the document number up in the target database. Because the result starts True, a
	''' failed query counts as an existing record and the file is rejected.
	''' </summary>
	Private Function IsRecordExist(paramDocNum As String, paramDBname As String) As Boolean

		Dim result As Boolean = True

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupGoodsReceiveNoteM WHERE AcSupGoodsReceiveNoteMID = @DocumentNo", Replace(paramDBname, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				adapter.SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count = 0 Then
					result = False
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Starts False, so a delivery order counts as found only when the query succeeds and returns a
	''' row.
	''' </summary>
	Private Function IsSourceDocumentExist(paramDocNum As String, paramDBname As String) As Boolean

		Dim result As Boolean = False

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT 1 AS Result FROM [{0}]..AcCusDeliveryOrderM WHERE AcCusDeliveryOrderMID = @DocumentNo", Replace(paramDBname, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				adapter.SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count > 0 Then
					result = True
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Starts False; the location must exist under this task's AcCompanyID in the given database.
	''' </summary>
	Public Function IsSubsidiaryLocationExist(paramLocationID As String, paramDBName As String) As Boolean

		Dim result As Boolean = False

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT 1 AS Result FROM [{0}]..AcLocation WHERE AcLocationID = @AcLocationID AND AcCompanyID = @AcCompanyID", Replace(paramDBName, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				With adapter.SelectCommand.Parameters
					.AddWithValue("@AcLocationID", paramLocationID)
					.AddWithValue("@AcCompanyID", AcCompanyID)
				End With

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count > 0 Then
					result = True
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Starts True, so only a successful query with no rows reports the supplier as missing.
	''' </summary>
	Private Function IsSupplierExist(paramSupplierID As String, paramDBname As String) As Boolean

		Dim result As Boolean = True

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupplier WHERE AcSupplierID = @AcSupplierID", Replace(paramDBname, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				adapter.SelectCommand.Parameters.AddWithValue("@AcSupplierID", paramSupplierID)

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count = 0 Then
					result = False
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Starts False; the stock and UOM pair must exist in the company stock table under this task's
	''' AcCompanyID.
	''' </summary>
	Public Function IsDBStockExist(paramStockID As String, paramStockUOMID As String, paramDBname As String) As Boolean

		Dim result As Boolean = False

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT 1 AS Result FROM [{0}]..AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", Replace(paramDBname, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				With adapter.SelectCommand.Parameters
					.AddWithValue("@AcStockID", paramStockID)
					.AddWithValue("@AcStockUOMID", paramStockUOMID)
					.AddWithValue("@AcCompanyID", AcCompanyID)
				End With

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count > 0 Then
					result = True
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Matches the source delivery order line by document, item number, stock, UOM and company.
	''' Starts True, so only a successful query with no rows reports a mismatch.
	''' </summary>
	Private Function CheckSameStock(paramDocNum As String, paramLineNum As Integer, paramStockID As String, paramUOMID As String, paramSourceDatabase As String) As Boolean

		Dim result As Boolean = True

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT 1 AS Result FROM [{0}]..AcCusDeliveryOrderD WHERE AcCusDeliveryOrderMID = @DocumentNo AND ItemNo = @ItemNo AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", Replace(paramSourceDatabase, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				With adapter.SelectCommand.Parameters
					.AddWithValue("DocumentNo", paramDocNum)
					.AddWithValue("ItemNo", paramLineNum)
					.AddWithValue("AcStockID", paramStockID)
					.AddWithValue("AcStockUOMID", paramUOMID)
					.AddWithValue("AcCompanyID", AcCompanyID)
				End With

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count = 0 Then
					result = False
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Returns True when the delivery line's balance covers the quantity. Example: a balance of 10
	''' with a quantity of 12 returns no row and gives False. A failed query keeps True.
	''' </summary>
	Private Function IsQuantityOvermatch(paramDocNum As String, paramLineNum As Integer, paramQuantity As Decimal, paramSourceDatabase As String) As Boolean

		Dim result As Boolean = True

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT 1 AS Result FROM [{0}]..AcCusDeliveryOrderD WHERE AcCusDeliveryOrderMID = @DocumentNo AND ItemNo = @ItemNo AND BalanceQuantity >= @BalanceQuantity", Replace(paramSourceDatabase, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				With adapter.SelectCommand.Parameters
					.AddWithValue("DocumentNo", paramDocNum)
					.AddWithValue("ItemNo", paramLineNum)
					.AddWithValue("BalanceQuantity", paramQuantity)
				End With

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count = 0 Then
					result = False
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Returns the unit price of the matching delivery order line. It returns 0 when there is no
	''' row, and also when the query fails or the price is NULL, because CDec then throws and the
	''' exception is caught.
	''' </summary>
	Private Function GetMatchingItemPrice(paramDocNum As String, paramItemNo As Integer, paramStockID As String, paramUOMID As String, paramDBName As String) As Decimal

		Dim result As Decimal
		result = 0

		Try

			Using adapter As New SqlClient.SqlDataAdapter
				adapter.SelectCommand = New SqlClient.SqlCommand(String.Format("SELECT ItemUnitPrice FROM [{0}]..AcCusDeliveryOrderD WHERE AcCusDeliveryOrderMID = @DocumentNo AND ItemNo = @ItemNo AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", Replace(paramDBName, "]", "]]")), myConnection)
				adapter.SelectCommand.CommandType = CommandType.Text
				With adapter.SelectCommand.Parameters
					.AddWithValue("@DocumentNo", paramDocNum)
					.AddWithValue("@ItemNo", paramItemNo)
					.AddWithValue("@AcStockID", paramStockID)
					.AddWithValue("@AcStockUOMID", paramUOMID)
				End With

				Dim datatable As New DataTable
				adapter.Fill(datatable)
				If datatable.Rows.Count > 0 Then
					' Only the first row is read if several lines match.
					result = CDec(datatable.Rows(0)("ItemUnitPrice"))
				End If
			End Using

		Catch ex As Exception

		End Try

		Return result

	End Function

	''' <summary>
	''' Runs the master procedure inside myTransaction, so the caller must have started the
	''' transaction before calling it. Both database names and the accumulated TotalPrice are passed
	''' to the procedure.
	''' </summary>
	Private Sub AddToDocumentMaster(SupGoodsReceiveNoteM As WMS_AcSupGoodsReceiveNoteM_ZALVENIX)

		Dim cmd As SqlCommand

		cmd = New SqlCommand(strStoreProcName_MasterData, myConnection)
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Transaction = myTransaction
		cmd.CommandTimeout = 600

		With SupGoodsReceiveNoteM

			cmd.Parameters.AddWithValue("SONo", .SONo)
			cmd.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
			cmd.Parameters.AddWithValue("ShipToCode", .ShipToCode)
			cmd.Parameters.AddWithValue("TotalDiscount", .TotalDiscount)
			cmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
			cmd.Parameters.AddWithValue("SourceDBName", .UserDef1)
			cmd.Parameters.AddWithValue("TargetDBName", .UserDef2)
			cmd.Parameters.AddWithValue("VendorCode", .VendorCode)
			cmd.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
			cmd.Parameters.AddWithValue("AcUserID", .UserID)

		End With

		cmd.ExecuteNonQuery()

	End Sub

#End Region

End Class
