' Runs five e-invoice email tasks (debit notes, refund notes, adjustments, receipts and cash
' sales), each from a scheduler-style entry point that returns True or False. Each entry point
' asks the stored procedure pfGetAcEInvoiceProjectTaskAsForActiveAutoTask for the rows matching
' its own task name. For each row it builds a SmartEInvoice_API_Credentials from the row's
' columns. It then runs the matching DoTask method on a fresh SmartEInvoiceTaskManager. All five
' share this instance's FAcDBConnection, progress controls, CustomScripts and SyncErrorLog, and
' they stop at the first row whose task fails. The five functions follow the same steps and differ
' only in the enum member, the DoTask call and the error text.
Imports DevExpress.XtraEditors

Imports Atp.FileSystem
Imports Atp.Ftp
Imports BoostApiSDK

Imports ComponentPro.Sftp
Imports ComponentPro.Sftp.IoStreams


Imports CsvHelper
Imports CsvHelper.Configuration
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Extensions

Imports DevExpress.XtraBars.Ribbon.Customization
Imports DevExpress.XtraEditors.Mask
Imports DevExpress.XtraSpreadsheet.Layout
Imports FlexCel.Core
Imports FlexCel.Render
Imports FlexCel.XlsAdapter
Imports LazopSdk
Imports LazopSdk.Util
Imports MailBee.Mime
Imports MailBee.Pop3Mail
Imports MailBee.SmtpMail
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SmartAccLibrary
Imports SmartAccLibrary.AccessTimeLogModule


Imports SmartEInvoiceRestClient


Imports SmartGrabFoodIntegration
Imports SmartGrabMartIntegration

Partial Public Class SmartSyncManager



	''' <summary>
	''' Returns True once every returned row has run its debit-note email task. The first failure is
	''' written to SyncErrorLog and gives False, and the rows after it are not run.
	''' </summary>
	Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE() As Boolean
		Dim blnOK As Boolean = False


		' Filled once before the loop; each row carries one project and store configuration
		' together with its API client settings and endpoint paths.
		Dim dtProjectTask As DataTable = New DataTable()
		Dim myConnString As String = FAcDBConnection.DBConnectionString
		' Built outside the Try, so a malformed connection string throws straight to the caller;
		' it is not written to SyncErrorLog and does not turn into a False result.
		Dim MyConn As New SqlClient.SqlConnection(myConnString)

		Dim MyProcName As String
		Try
			' Because the connection is opened here, Fill leaves it open afterwards, and it stays
			' open through every row's task run until the Finally closes it.
			MyConn.Open()
			MyProcName = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
			Using MyAdapter As New SqlClient.SqlDataAdapter(MyProcName, MyConn)
				MyAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
				MyAdapter.SelectCommand.CommandTimeout = 600 ' 10 minutes command timeout for the initial query execution
				' Enum ToString yields the member name as text, here
				' "EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE", so the procedure filters on that string;
				' renaming the enum member changes which rows come back.
				MyAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE.ToString())
				MyAdapter.Fill(dtProjectTask)
			End Using


			' Rows run one at a time in the order the procedure returns them; only the log, the UI
			' controls and CustomScripts carry over from one row to the next.
			For Each dr As DataRow In dtProjectTask.Rows
				' The DataRow indexer throws if a column is missing from the result set, while a
				' DBNull value becomes an empty string through ToString rather than Nothing.
				Dim myAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString()
				Dim AcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString()
				Dim myAcCompanyID As String = dr("AcCompanyID").ToString()
				' Convert.ToDateTime throws on DBNull. This line is outside the inner Try, so a
				' row without EffectiveDate ends the run through the outer Catch with False, and
				' that Catch writes the error to SyncErrorLog.
				Dim DTEffective As Date = Convert.ToDateTime(dr("EffectiveDate"))
				Dim AcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString()
				Dim ClientID As String = dr("ClientID").ToString
				' The column value goes unchanged into ClientSecret_Encrypted; nothing in this
				' method decrypts or checks it.
				Dim ClientSecret As String = dr("ClientSecret").ToString
				Dim ClientLoginOption As String = dr("ClientLoginOption").ToString
				Dim EInvoiceVersion As String = dr("EInvoiceVersion").ToString
				Dim APIBaseUrl As String = dr("APIBaseUrl").ToString
				Dim LoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
				Dim LoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
				Dim GetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
				Dim GetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
				Dim GetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
				Dim GetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
				Dim ValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
				Dim SubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
				Dim CancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
				Dim RejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
				Dim GetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
				Dim GetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
				Dim GetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
				Dim GetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
				Dim SearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString


				' Built before the inner Try, so a failure here reaches the outer Catch without
				' the "Failed to process" prefix; endpoint strings are not validated and may be
				' empty.
				Dim mySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials With {
				.ClientID = ClientID,
				.ClientSecret_Encrypted = ClientSecret,
				.ClientLoginOption = ClientLoginOption,
				.EInvoiceVersion = EInvoiceVersion,
				.APIBaseUrl = APIBaseUrl,
				.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint,
				.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint,
				.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint,
				.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint,
				.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint,
				.GetNotificationsEndpoint = GetNotificationsEndpoint,
				.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint,
				.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint,
				.CancelDocumentEndpoint = CancelDocumentEndpoint,
				.RejectDocumentEndpoint = RejectDocumentEndpoint,
				.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint,
				.GetSubmissionEndpoint = GetSubmissionEndpoint,
				.GetDocumentEndpoint = GetDocumentEndpoint,
				.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint,
				.SearchDocumentsEndpoint = SearchDocumentsEndpoint
			}



				Try

					' A new manager for each row, built on the shared FAcDBConnection object
					' rather than on MyConn, so its database work does not go through the
					' connection this method holds open.
					Dim myDoTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
					myDoTaskManager.AcCompanyID = myAcCompanyID

					myDoTaskManager.AcEInvoiceProjectMID = myAcEInvoiceProjectMID
					myDoTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID
					myDoTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
					' Handing over this instance's label, progress bar and memo lets the task
					' report on the same display the caller watches.
					myDoTaskManager.lblProgress = lblProgress
					myDoTaskManager.pbarMaster = pbarMaster
					myDoTaskManager.mmProcessLog = mmProcessLog
					' Passes the same log object, so lines the task appends appear in this
					' instance's log while the task runs.
					myDoTaskManager.SyncErrorLog = SyncErrorLog
					' Fixed label for runs started from these entry points.
					myDoTaskManager.SyncBy = "PROCESS MANAGER"
					myDoTaskManager.MySmartEInvoice_API_Credentials = mySmartEInvoice_API_Credentials
					myDoTaskManager.CustomScripts = CustomScripts


					' Performs the debit-note email work for this row; any exception it raises
					' lands in the Catch below.
					myDoTaskManager.DoTask_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE()

					' Reading the log back keeps the manager's entries even if it replaced the
					' builder. This line runs only on success; on failure the outer Catch writes
					' the message below to this instance's log.
					Me.SyncErrorLog = myDoTaskManager.SyncErrorLog
					' Drops the reference once the row is done; reached only when the task
					' returned normally.
					myDoTaskManager = Nothing


				Catch ex As Exception
					' The new exception carries this fixed text and the caught exception's
					' message, so the log line records which task stopped the run and why.
					Dim errMsg As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE"
					' Throwing from inside the loop abandons it, so later rows wait for the next
					' run; the original exception survives only as InnerException.
					Throw New Exception(errMsg & ": " & ex.Message, ex)
				End Try
			Next

			' Reached only after every row finished; an empty result table also gives True,
			' without running any task.
			blnOK = True


		Catch ex As Exception
			' A failure in the fill, while reading a row or in a row's task is logged here and
			' shows as the False result.
			SyncErrorLog.AppendLine(ex.Message)
			blnOK = False

		Finally
			' Runs on every path; closing a connection that never opened because Open failed does
			' not throw.
			MyConn.Close()
		End Try


		Return blnOK

	End Function
	''' <summary>
	''' Same steps as the debit-note entry point, for refund notes; only the enum member, the DoTask
	''' call and the error text differ.
	''' </summary>
	Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE() As Boolean
		Dim blnOK As Boolean = False


		Dim dtProjectTask As DataTable = New DataTable()
		Dim myConnString As String = FAcDBConnection.DBConnectionString
		' Like the other four entry points, this opens its own SqlConnection from
		' FAcDBConnection's connection string, so each call makes and closes a separate
		' connection.
		Dim MyConn As New SqlClient.SqlConnection(myConnString)

		Dim MyProcName As String
		Try
			MyConn.Open()
			MyProcName = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
			Using MyAdapter As New SqlClient.SqlDataAdapter(MyProcName, MyConn)
				MyAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
				MyAdapter.SelectCommand.CommandTimeout = 600 ' 10 minutes command timeout for the initial query execution
				' Selects rows whose task is "EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE", the enum
				' member's name.
				MyAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE.ToString())
				MyAdapter.Fill(dtProjectTask)
			End Using


			For Each dr As DataRow In dtProjectTask.Rows
				Dim myAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString()
				Dim AcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString()
				Dim myAcCompanyID As String = dr("AcCompanyID").ToString()
				' Convert.ToDateTime parses a string value using the current culture; DBNull or
				' unparseable text throws here, and the raw conversion message is logged without a
				' task-name prefix.
				Dim DTEffective As Date = Convert.ToDateTime(dr("EffectiveDate"))
				Dim AcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString()
				Dim ClientID As String = dr("ClientID").ToString
				Dim ClientSecret As String = dr("ClientSecret").ToString
				Dim ClientLoginOption As String = dr("ClientLoginOption").ToString
				Dim EInvoiceVersion As String = dr("EInvoiceVersion").ToString
				Dim APIBaseUrl As String = dr("APIBaseUrl").ToString
				Dim LoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
				Dim LoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
				Dim GetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
				Dim GetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
				Dim GetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
				Dim GetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
				Dim ValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
				Dim SubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
				Dim CancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
				Dim RejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
				Dim GetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
				Dim GetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
				Dim GetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
				Dim GetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
				Dim SearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString


				' One credentials object per row, so two rows with different client IDs or base
				' URLs each reach the task manager with their own settings.
				Dim mySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials With {
				.ClientID = ClientID,
				.ClientSecret_Encrypted = ClientSecret,
				.ClientLoginOption = ClientLoginOption,
				.EInvoiceVersion = EInvoiceVersion,
				.APIBaseUrl = APIBaseUrl,
				.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint,
				.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint,
				.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint,
				.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint,
				.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint,
				.GetNotificationsEndpoint = GetNotificationsEndpoint,
				.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint,
				.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint,
				.CancelDocumentEndpoint = CancelDocumentEndpoint,
				.RejectDocumentEndpoint = RejectDocumentEndpoint,
				.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint,
				.GetSubmissionEndpoint = GetSubmissionEndpoint,
				.GetDocumentEndpoint = GetDocumentEndpoint,
				.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint,
				.SearchDocumentsEndpoint = SearchDocumentsEndpoint
			}



				Try

					' Each row gets a separate manager, so properties set for one row cannot leak
					' into the next.
					Dim myDoTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
					myDoTaskManager.AcCompanyID = myAcCompanyID

					myDoTaskManager.AcEInvoiceProjectMID = myAcEInvoiceProjectMID
					myDoTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID
					myDoTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
					myDoTaskManager.lblProgress = lblProgress
					myDoTaskManager.pbarMaster = pbarMaster
					myDoTaskManager.mmProcessLog = mmProcessLog
					myDoTaskManager.SyncErrorLog = SyncErrorLog
					myDoTaskManager.SyncBy = "PROCESS MANAGER"
					myDoTaskManager.MySmartEInvoice_API_Credentials = mySmartEInvoice_API_Credentials
					myDoTaskManager.CustomScripts = CustomScripts


					' Sends the refund-note emails for the project, store and company copied from
					' this row.
					myDoTaskManager.DoTask_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE()

					Me.SyncErrorLog = myDoTaskManager.SyncErrorLog
					myDoTaskManager = Nothing


				Catch ex As Exception
					Dim errMsg As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE"
					' Example: rows A, B and C, where B's task throws "Timeout". A completes, the
					' log receives "Failed to process EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE:
					' Timeout", C is not run, and the function returns False.
					Throw New Exception(errMsg & ": " & ex.Message, ex)
				End Try
			Next

			blnOK = True


		Catch ex As Exception
			SyncErrorLog.AppendLine(ex.Message)
			' The outer Catch writes the log line, so callers see only the Boolean result and must
			' read SyncErrorLog for the reason.
			blnOK = False

		Finally
			MyConn.Close()
		End Try


		Return blnOK

	End Function
	''' <summary>
	''' Same steps as the other entry points, for the adjustment email task selected by
	''' EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT.
	''' </summary>
	Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT() As Boolean
		Dim blnOK As Boolean = False


		Dim dtProjectTask As DataTable = New DataTable()
		Dim myConnString As String = FAcDBConnection.DBConnectionString
		Dim MyConn As New SqlClient.SqlConnection(myConnString)

		Dim MyProcName As String
		Try
			' If Open fails, the exception goes to the outer Catch, so an unreachable database
			' shows as a logged message and a False result.
			MyConn.Open()
			MyProcName = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
			Using MyAdapter As New SqlClient.SqlDataAdapter(MyProcName, MyConn)
				MyAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
				' The 600-second limit covers only this select; the task manager's own work below
				' is not bound by it.
				MyAdapter.SelectCommand.CommandTimeout = 600 ' 10 minutes command timeout for the initial query execution
				' The task name is sent as text, so the procedure must hold the same spelling as
				' the enum member.
				MyAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT.ToString())
				MyAdapter.Fill(dtProjectTask)
			End Using


			' A table with no rows skips the loop entirely and still returns True.
			For Each dr As DataRow In dtProjectTask.Rows
				Dim myAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString()
				Dim AcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString()
				Dim myAcCompanyID As String = dr("AcCompanyID").ToString()
				' Evaluated before the inner Try for every row, so a bad EffectiveDate stops the
				' run even when the row would otherwise succeed.
				Dim DTEffective As Date = Convert.ToDateTime(dr("EffectiveDate"))
				Dim AcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString()
				Dim ClientID As String = dr("ClientID").ToString
				Dim ClientSecret As String = dr("ClientSecret").ToString
				Dim ClientLoginOption As String = dr("ClientLoginOption").ToString
				Dim EInvoiceVersion As String = dr("EInvoiceVersion").ToString
				Dim APIBaseUrl As String = dr("APIBaseUrl").ToString
				Dim LoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
				Dim LoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
				Dim GetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
				Dim GetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
				Dim GetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
				Dim GetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
				Dim ValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
				Dim SubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
				Dim CancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
				Dim RejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
				Dim GetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
				Dim GetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
				Dim GetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
				Dim GetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
				Dim SearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString


				Dim mySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials With {
				.ClientID = ClientID,
				.ClientSecret_Encrypted = ClientSecret,
				.ClientLoginOption = ClientLoginOption,
				.EInvoiceVersion = EInvoiceVersion,
				.APIBaseUrl = APIBaseUrl,
				.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint,
				.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint,
				.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint,
				.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint,
				.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint,
				.GetNotificationsEndpoint = GetNotificationsEndpoint,
				.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint,
				.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint,
				.CancelDocumentEndpoint = CancelDocumentEndpoint,
				.RejectDocumentEndpoint = RejectDocumentEndpoint,
				.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint,
				.GetSubmissionEndpoint = GetSubmissionEndpoint,
				.GetDocumentEndpoint = GetDocumentEndpoint,
				.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint,
				.SearchDocumentsEndpoint = SearchDocumentsEndpoint
			}



				Try

					Dim myDoTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
					' The company, project and store IDs are passed as strings read from the row;
					' an empty column arrives as an empty string.
					myDoTaskManager.AcCompanyID = myAcCompanyID

					myDoTaskManager.AcEInvoiceProjectMID = myAcEInvoiceProjectMID
					myDoTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID
					myDoTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
					myDoTaskManager.lblProgress = lblProgress
					myDoTaskManager.pbarMaster = pbarMaster
					myDoTaskManager.mmProcessLog = mmProcessLog
					myDoTaskManager.SyncErrorLog = SyncErrorLog
					myDoTaskManager.SyncBy = "PROCESS MANAGER"
					' The credentials built above are assigned before the task call, which relies
					' on all these properties being set first.
					myDoTaskManager.MySmartEInvoice_API_Credentials = mySmartEInvoice_API_Credentials
					myDoTaskManager.CustomScripts = CustomScripts


					' Sends the adjustment emails for this row's configuration.
					myDoTaskManager.DoTask_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT()

					' Skipped when the task throws, because control jumps straight to the inner
					' Catch.
					Me.SyncErrorLog = myDoTaskManager.SyncErrorLog
					myDoTaskManager = Nothing


				Catch ex As Exception
					Dim errMsg As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT"
					' Wraps the task's exception with the task name so the single log line shows
					' which of the five entry points stopped.
					Throw New Exception(errMsg & ": " & ex.Message, ex)
				End Try
			Next

			blnOK = True


		Catch ex As Exception
			' Only Message is appended, so the InnerException's stack trace and type are not
			' written to the log.
			SyncErrorLog.AppendLine(ex.Message)
			blnOK = False

		Finally
			' The connection is closed here even when rows were only partly processed.
			MyConn.Close()
		End Try


		Return blnOK

	End Function
	''' <summary>
	''' Same steps as the other entry points, for the receipt email task selected by
	''' EINVOICE_EMAIL_CUSTOMER_RECEIPT.
	''' </summary>
	Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_RECEIPT() As Boolean
		Dim blnOK As Boolean = False


		Dim dtProjectTask As DataTable = New DataTable()
		Dim myConnString As String = FAcDBConnection.DBConnectionString
		Dim MyConn As New SqlClient.SqlConnection(myConnString)

		Dim MyProcName As String
		Try
			MyConn.Open()
			MyProcName = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
			Using MyAdapter As New SqlClient.SqlDataAdapter(MyProcName, MyConn)
				MyAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
				MyAdapter.SelectCommand.CommandTimeout = 600 ' 10 minutes command timeout for the initial query execution
				' A mismatched name returns no rows, and the function then reports True without
				' sending anything.
				MyAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_RECEIPT.ToString())
				MyAdapter.Fill(dtProjectTask)
			End Using


			' Each iteration runs all its column reads before the Try, so a schema problem
			' surfaces on the first row and no task runs at all.
			For Each dr As DataRow In dtProjectTask.Rows
				Dim myAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString()
				Dim AcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString()
				Dim myAcCompanyID As String = dr("AcCompanyID").ToString()
				Dim DTEffective As Date = Convert.ToDateTime(dr("EffectiveDate"))
				Dim AcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString()
				Dim ClientID As String = dr("ClientID").ToString
				' Stored as-is into ClientSecret_Encrypted below; an empty or null column gives an
				' empty string, and no check is made here.
				Dim ClientSecret As String = dr("ClientSecret").ToString
				Dim ClientLoginOption As String = dr("ClientLoginOption").ToString
				Dim EInvoiceVersion As String = dr("EInvoiceVersion").ToString
				Dim APIBaseUrl As String = dr("APIBaseUrl").ToString
				Dim LoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
				Dim LoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
				Dim GetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
				Dim GetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
				Dim GetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
				Dim GetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
				Dim ValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
				Dim SubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
				Dim CancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
				Dim RejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
				Dim GetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
				Dim GetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
				Dim GetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
				Dim GetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
				Dim SearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString


				' The property values mirror the row's columns one to one; adding a new endpoint
				' needs a column read above and an entry here in each of the five entry points.
				Dim mySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials With {
				.ClientID = ClientID,
				.ClientSecret_Encrypted = ClientSecret,
				.ClientLoginOption = ClientLoginOption,
				.EInvoiceVersion = EInvoiceVersion,
				.APIBaseUrl = APIBaseUrl,
				.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint,
				.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint,
				.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint,
				.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint,
				.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint,
				.GetNotificationsEndpoint = GetNotificationsEndpoint,
				.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint,
				.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint,
				.CancelDocumentEndpoint = CancelDocumentEndpoint,
				.RejectDocumentEndpoint = RejectDocumentEndpoint,
				.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint,
				.GetSubmissionEndpoint = GetSubmissionEndpoint,
				.GetDocumentEndpoint = GetDocumentEndpoint,
				.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint,
				.SearchDocumentsEndpoint = SearchDocumentsEndpoint
			}



				Try

					' FAcDBConnection is passed as an object; this method keeps its own MyConn
					' separate from it.
					Dim myDoTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
					myDoTaskManager.AcCompanyID = myAcCompanyID

					myDoTaskManager.AcEInvoiceProjectMID = myAcEInvoiceProjectMID
					myDoTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID
					myDoTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
					myDoTaskManager.lblProgress = lblProgress
					myDoTaskManager.pbarMaster = pbarMaster
					myDoTaskManager.mmProcessLog = mmProcessLog
					' Handing over the shared log object means the receipt task's messages land in
					' the same log the outer Catch writes to.
					myDoTaskManager.SyncErrorLog = SyncErrorLog
					myDoTaskManager.SyncBy = "PROCESS MANAGER"
					myDoTaskManager.MySmartEInvoice_API_Credentials = mySmartEInvoice_API_Credentials
					myDoTaskManager.CustomScripts = CustomScripts


					' Sends the receipt emails for this row's company, project and store.
					myDoTaskManager.DoTask_EINVOICE_EMAIL_CUSTOMER_RECEIPT()

					Me.SyncErrorLog = myDoTaskManager.SyncErrorLog
					myDoTaskManager = Nothing


				Catch ex As Exception
					Dim errMsg As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_RECEIPT"
					' The message text reads "Failed to process EINVOICE_EMAIL_CUSTOMER_RECEIPT: "
					' followed by the task's own message.
					Throw New Exception(errMsg & ": " & ex.Message, ex)
				End Try
			Next

			' True means every listed configuration ran its receipt task without throwing.
			blnOK = True


		Catch ex As Exception
			SyncErrorLog.AppendLine(ex.Message)
			' False does not say how many rows succeeded; rows before the failure have already
			' sent their receipts.
			blnOK = False

		Finally
			MyConn.Close()
		End Try


		Return blnOK

	End Function
	''' <summary>
	''' Same steps as the other entry points, for the cash-sales email task selected by
	''' EINVOICE_EMAIL_CASH_SALES.
	''' </summary>
	Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CASH_SALES() As Boolean
		Dim blnOK As Boolean = False


		Dim dtProjectTask As DataTable = New DataTable()
		Dim myConnString As String = FAcDBConnection.DBConnectionString
		' The connection is created per call and closed in Finally, so repeated runs do not share
		' it.
		Dim MyConn As New SqlClient.SqlConnection(myConnString)

		Dim MyProcName As String
		Try
			MyConn.Open()
			MyProcName = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
			Using MyAdapter As New SqlClient.SqlDataAdapter(MyProcName, MyConn)
				MyAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
				MyAdapter.SelectCommand.CommandTimeout = 600 ' 10 minutes command timeout for the initial query execution
				' Selects rows whose task is "EINVOICE_EMAIL_CASH_SALES".
				MyAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CASH_SALES.ToString())
				MyAdapter.Fill(dtProjectTask)
			End Using


			' Processing is sequential and synchronous; the caller waits for every row's task
			' before getting the result.
			For Each dr As DataRow In dtProjectTask.Rows
				Dim myAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString()
				Dim AcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString()
				Dim myAcCompanyID As String = dr("AcCompanyID").ToString()
				' A DBNull here throws InvalidCastException, which ends the loop for this and all
				' later rows.
				Dim DTEffective As Date = Convert.ToDateTime(dr("EffectiveDate"))
				Dim AcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString()
				Dim ClientID As String = dr("ClientID").ToString
				Dim ClientSecret As String = dr("ClientSecret").ToString
				Dim ClientLoginOption As String = dr("ClientLoginOption").ToString
				Dim EInvoiceVersion As String = dr("EInvoiceVersion").ToString
				Dim APIBaseUrl As String = dr("APIBaseUrl").ToString
				Dim LoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
				Dim LoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
				Dim GetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
				Dim GetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
				Dim GetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
				Dim GetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
				Dim ValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
				Dim SubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
				Dim CancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
				Dim RejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
				Dim GetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
				Dim GetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
				Dim GetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
				Dim GetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
				Dim SearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString


				' The base URL and endpoint paths stay separate strings here; combining them is
				' left to the task manager.
				Dim mySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials With {
				.ClientID = ClientID,
				.ClientSecret_Encrypted = ClientSecret,
				.ClientLoginOption = ClientLoginOption,
				.EInvoiceVersion = EInvoiceVersion,
				.APIBaseUrl = APIBaseUrl,
				.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint,
				.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint,
				.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint,
				.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint,
				.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint,
				.GetNotificationsEndpoint = GetNotificationsEndpoint,
				.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint,
				.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint,
				.CancelDocumentEndpoint = CancelDocumentEndpoint,
				.RejectDocumentEndpoint = RejectDocumentEndpoint,
				.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint,
				.GetSubmissionEndpoint = GetSubmissionEndpoint,
				.GetDocumentEndpoint = GetDocumentEndpoint,
				.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint,
				.SearchDocumentsEndpoint = SearchDocumentsEndpoint
			}



				Try

					' Built inside the Try, so a failing constructor is wrapped with the
					' cash-sales message like a failing task.
					Dim myDoTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
					myDoTaskManager.AcCompanyID = myAcCompanyID

					myDoTaskManager.AcEInvoiceProjectMID = myAcEInvoiceProjectMID
					myDoTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID
					myDoTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
					myDoTaskManager.lblProgress = lblProgress
					myDoTaskManager.pbarMaster = pbarMaster
					myDoTaskManager.mmProcessLog = mmProcessLog
					myDoTaskManager.SyncErrorLog = SyncErrorLog
					' Same fixed label as the other four entry points.
					myDoTaskManager.SyncBy = "PROCESS MANAGER"
					myDoTaskManager.MySmartEInvoice_API_Credentials = mySmartEInvoice_API_Credentials
					myDoTaskManager.CustomScripts = CustomScripts


					' Sends the cash-sales emails for this row's configuration.
					myDoTaskManager.DoTask_EINVOICE_EMAIL_CASH_SALES()

					' Runs after the task returns, so a task that replaces its log object still
					' hands its entries back before the next row.
					Me.SyncErrorLog = myDoTaskManager.SyncErrorLog
					myDoTaskManager = Nothing


				Catch ex As Exception
					Dim errMsg As String = "Failed to process EINVOICE_EMAIL_CASH_SALES"
					' Rethrowing here ends the For Each, so at most one failure message is logged
					' per run.
					Throw New Exception(errMsg & ": " & ex.Message, ex)
				End Try
			Next

			blnOK = True


		Catch ex As Exception
			SyncErrorLog.AppendLine(ex.Message)
			' The failure text has already been written to the log when the caller sees this
			' False.
			blnOK = False

		Finally
			MyConn.Close()
		End Try


		' True only when every row ran, or no rows were returned; a False result means the first
		' failure's message is in SyncErrorLog.
		Return blnOK

	End Function
End Class
