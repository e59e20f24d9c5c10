Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils.Menu
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.Controls
Imports System.Data.SqlClient
Imports DevExpress.XtraBars
Imports DevExpress.XtraSpreadsheet.Model
Imports SmartEInvoiceRestClient

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Do Task"

    ''' <summary>
    ''' DoTask runs the due, still-pending queue rows of one task ID, one row at a time and in
    ''' TaskTime order. For each row it opens a connection built from that row's own connection
    ''' string and writes a begin line. It then runs at most one branch, chosen by comparing
    ''' TaskType with the text of each SystemTaskType value. In Finally it writes the end and
    ''' elapsed-time lines, marks the row processed, closes the connection and calls
    ''' DoBuildTaskQueue. All work is synchronous, and the form handles messages only at the
    ''' DoEvents calls.
    ''' </summary>
    Private Sub DoTask(ByVal paramAcTaskID As String)
        ' The array is a snapshot taken once, before the loop. Edits made to the table later in
        ' this call do not change which rows are visited or in what order.
        Dim mySelectedRows() As DataRow
        ' The row variable is declared outside the loop because the Finally block below needs it.
        ' Finally uses it to mark the current row and to read its AcDBConnectionID for the queue
        ' rebuild.
        Dim myRow As DataRow

        ' Select returns a fixed array sorted by TaskTime ascending, and the Exit For below
        ' depends on that order. Rows that DoBuildTaskQueue adds during this pass are not in the
        ' array, so they wait for a later call. Marking a row processed in Finally does not
        ' disturb the loop, because the loop walks the array and not the table.
        mySelectedRows = dsTaskQueue.Tables(FTableTaskQueue).Select(String.Format("IsProcessed='N' AND AcTaskID = '{0}'", paramAcTaskID), "TaskTime")
        ' Each pass handles one queue row completely, including the Finally clean-up and the queue
        ' rebuild, before the next row in the snapshot is looked at.
        For Each myRow In mySelectedRows
            ' TaskTime is compared with Now, the local clock, so stored times are read as local
            ' times. A row whose TaskTime equals Now exactly is due, because only a strictly later
            ' time stops the loop.
            Dim taskTime As DateTime
            ' This conversion sits outside the Try. A null or unparsable TaskTime throws out of
            ' the whole method, and neither this row nor any later one is marked processed.
            taskTime = Convert.ToDateTime(myRow("TaskTime"))
            ' Because the rows are sorted, the first row still in the future means every later row
            ' is too, so the loop stops instead of skipping ahead. Example: with TaskTime 09:00,
            ' 09:05 and 10:00 at 09:30, the first two run and the loop stops at the third. Stopped
            ' rows are left as they are, still pending.
            If taskTime > Now Then
                ' Leaving here happens before the row's Try starts. No Finally runs for the
                ' stopping row: no end line, no connection, no processed flag and no
                ' DoBuildTaskQueue call for it.
                Exit For
            End If

            ' A null TaskType becomes an empty string through ToString. Every branch below
            ' compares against SystemTaskTypeToString output, so the stored text must equal that
            ' output exactly, or the row runs no branch.
            Dim taskType As String = myRow("TaskType").ToString
            ' The start time is taken before the connection opens, so the elapsed time logged at
            ' the end includes connecting.
            Dim begDateTime As DateTime = Now
            ' timeSpent is declared before the Try so that Finally can fill it whether the branch
            ' succeeded, failed, or matched nothing.
            Dim timeSpent As TimeSpan
            ' Each queue row carries its own connection string, so one queue can serve several
            ' company databases. The connection is built outside the Try: a malformed connection
            ' string throws out of the method before Finally exists for this row, so the row stays
            ' pending.
            Dim sqlConn As New SqlConnection(myRow("DBConnectionString").ToString)
            ' databaseName is used only in log text. The database actually reached is whatever the
            ' connection string names, so the logs show DBDatabaseName even if the two columns
            ' disagree.
            Dim databaseName As String = myRow("DBDatabaseName").ToString

            ' Everything from Open to the end of the dispatch is inside this one Try. An exception
            ' that a branch does not catch itself lands in the Catch below, which logs only
            ' taskType and the exception message.
            Try
                ' DoEvents processes pending window messages, so the log and progress controls
                ' repaint during long tasks. Other event handlers on this form can also run at
                ' this point, part way through the method.
                Application.DoEvents()
                ' An Open failure goes to the outer Catch, and Finally still marks the row
                ' processed. A task whose database could not be reached is therefore not retried
                ' by this pass.
                sqlConn.Open()

                ' The database name is logged first, so the lines after it can be matched to the
                ' company database they ran against.
                DoAddLog(String.Format("Task: Database: {0}", databaseName))
                ' The begin time is a fresh Now read here, so it is a little later than
                ' begDateTime because Open has already run. It prints as two-digit day, two-digit
                ' month, four-digit year and 24-hour time.
                DoAddLog(String.Format("Task: {0} begin {1}...", taskType, Now.ToString("dd-MM-yyyy HH:mm:ss")))
                ' This lets the database and begin lines paint before a branch that may run for
                ' minutes or hours without yielding.
                Application.DoEvents()

                ' Dispatch compares the TaskType text with the string form of each enum value, in
                ' this order. A type matching no branch does nothing, yet still logs begin and end
                ' and is marked processed.
                If taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Pending_Cash_Sales) Then
                    ' A fresh table is made for this task run. It is filled once and only read by
                    ' the posting loop, and it is not kept after the branch ends.
                    Dim myDataTable As New Data.DataTable
                    ' If the fetch fails, the error is logged and the table stays empty. The loop
                    ' below then runs zero times and nothing is posted.
                    Try
                        ' The adapter uses the connection opened above. DataAdapter.Fill leaves an
                        ' already open connection open, so the posting commands in the loop can
                        ' reuse it. The adapter is disposed at End Using, and the filled table
                        ' stays.
                        Using myDataAdapter As New SqlDataAdapter("EXEC pfGetPendingCusCashSales", sqlConn)
                            ' Fill loads the procedure's result rows into the table. The loop
                            ' below reads only the DocumentNo column from them.
                            myDataAdapter.Fill(myDataTable)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        ' The database name is logged with the error in both logs, because the
                        ' error text alone does not say which company database failed.
                        DoAddLog(String.Format("Database: {0}", databaseName))
                        DoAddLog(String.Format("EXEC pfGetPendingCusCashSales: {0}", ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("EXEC pfGetPendingCusCashSales: {0}", ex.Message))
                    End Try
                    ' The counter starts at 1 and is advanced before posting, so the first log
                    ' line reads [1/N] and a failing document still moves the count on.
                    Dim totalCount As Integer = myDataTable.Rows.Count, currCount As Integer = 1
                    ' Documents are posted in the row order the procedure returned. Each posting
                    ' is a separate command on the one shared connection.
                    For Each myRow2 As DataRow In myDataTable.Rows
                        ' DocumentNo is read outside the inner Try. If the column is missing from
                        ' the result, the whole task ends in the outer Catch, not just this
                        ' document.
                        Dim myDocNo As String = myRow2("DocumentNo").ToString
                        ' With three pending documents, the progress lines read [1/3], [2/3] and
                        ' [3/3] after each document number. A failed fetch writes no progress
                        ' lines, because the table is empty.
                        DoAddLog(String.Format("Posting Cash Sales: {0}...[{1}/{2}]", myDocNo, currCount.ToString, totalCount.ToString))
                        Application.DoEvents()
                        currCount += 1
                        ' Each document posts in its own Try, so one failed posting is logged and
                        ' the rest of the list is still posted.
                        Try
                            ' A new command is made for each document and disposed at End Using,
                            ' all sharing sqlConn. No transaction is set here, so each procedure
                            ' call stands on its own: earlier postings stay done when a later one
                            ' fails.
                            Using mySqlCmd As New SqlClient.SqlCommand("EXEC pfPostCusCashSales @DocumentNo", sqlConn)
                                ' 600 s, ten minutes per document, against the 30 s SqlCommand
                                ' default.
                                mySqlCmd.CommandTimeout = 600
                                ' AddWithValue infers the type from the .NET String, so the
                                ' document number is sent as nvarchar.
                                mySqlCmd.Parameters.AddWithValue("@DocumentNo", myDocNo)
                                ' The affected-row count is discarded. A document counts as failed
                                ' only if this call throws, so a procedure that quietly posts
                                ' nothing is not reported.
                                mySqlCmd.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            DoAddLog(String.Format("Error on EXEC pfPostCusCashSales '{0}': {1}", myDocNo, ex.Message))
                            ' In this per-document Catch, the database name goes only to the error
                            ' log. The process log gets just the error line with the document
                            ' number.
                            DoAddErrorLog(String.Format("Database: {0}", databaseName))
                            DoAddErrorLog(String.Format("Error on EXEC pfPostCusCashSales '{0}': {1}", myDocNo, ex.Message))
                        End Try
                    Next
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Pending_Other_Documents) Then
                    ' This branch has the same shape as the cash-sales branch: one fetch of
                    ' pending rows, then one posting call per row. Here the procedure to call is
                    ' chosen from each row's DocumentType.
                    Dim myDataTable As New Data.DataTable
                    Try
                        ' The procedure must return DocumentNo and DocumentType columns. Rows are
                        ' posted in the order it returns them.
                        Using myDataAdapter As New SqlDataAdapter("EXEC pfGetPendingDocuments", sqlConn)
                            myDataAdapter.Fill(myDataTable)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        ' Unlike the cash-sales and deferred-cost fetches, this fetch failure
                        ' writes no database line to the process log. The error log still gets
                        ' one.
                        DoAddLog(String.Format("EXEC pfGetPendingDocuments: {0}", ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("EXEC pfGetPendingDocuments: {0}", ex.Message))
                    End Try
                    Dim totalCount As Integer = myDataTable.Rows.Count, currCount As Integer = 1
                    For Each myRow2 As DataRow In myDataTable.Rows
                        ' DocumentNo and DocumentType are read outside the inner Try. A result set
                        ' missing either column throws to the outer Catch and ends the task at the
                        ' first row.
                        Dim myDocNo As String = myRow2("DocumentNo").ToString
                        Dim myDocType As String = myRow2("DocumentType").ToString
                        ' The progress line shows the document type text as the procedure returned
                        ' it, then the number and the counter. This shows which type text failed
                        ' to match when an unmatched document later logs a blank command.
                        DoAddLog(String.Format("Posting {0}: {1}...[{2}/{3}]", myDocType, myDocNo, currCount.ToString, totalCount.ToString))
                        Application.DoEvents()
                        currCount += 1
                        ' A document type not listed below leaves this empty, so the command below
                        ' has no text. ExecuteNonQuery then throws, the Catch logs that document
                        ' with a blank command name, and the loop goes on to the next document.
                        Dim mySQLcmd As String = String.Empty
                        ' Equals here is an ordinal, case-sensitive compare. The DocumentType text
                        ' from pfGetPendingDocuments must match these literals exactly, spaces
                        ' included. Every procedure named below is called with the single
                        ' @DocumentNo parameter, so a new document type needs a procedure with
                        ' that same one parameter.
                        If myDocType.Equals("CUSTOMER CASH SALES") Then
                            ' 'CUSTOMER CASH SALES' calls the same procedure as the
                            ' Post_Pending_Cash_Sales branch. A cash sale listed by both
                            ' procedures can therefore be posted by either task type.
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusCashSales")
                        ElseIf myDocType.Equals("CUSTOMER DELIVERY ORDER") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusDeliveryOrder")
                        ElseIf myDocType.Equals("CUSTOMER DELIVERY RETURN") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusDeliveryReturn")
                        ElseIf myDocType.Equals("CUSTOMER INVOICE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusInvoice")
                        ElseIf myDocType.Equals("CUSTOMER CREDIT NOTE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusCreditNote")
                        ElseIf myDocType.Equals("CUSTOMER DEBIT NOTE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusDebitNote")
                        ElseIf myDocType.Equals("CUSTOMER ADJUSTMENT") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusAdjustment")
                        ElseIf myDocType.Equals("CUSTOMER RECEIPT") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostCusReceipt")
                        ElseIf myDocType.Equals("SUPPLIER GRN") Then
                            ' Here the type text and the procedure name differ in wording:
                            ' 'SUPPLIER GRN' maps to pfPostSupGoodsReceiveNote. The mapping lives
                            ' only in this chain, so renaming either side means that type gets no
                            ' procedure and fails with a blank command.
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostSupGoodsReceiveNote")
                        ElseIf myDocType.Equals("SUPPLIER GOODS RETURN") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostSupGoodsReturnNote")
                        ElseIf myDocType.Equals("SUPPLIER INVOICE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostSupInvoice")
                        ElseIf myDocType.Equals("SUPPLIER CREDIT NOTE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostSupCreditNote")
                        ElseIf myDocType.Equals("SUPPLIER DEBIT NOTE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostSupDebitNote")
                        ElseIf myDocType.Equals("SUPPLIER ADJUSTMENT") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostSupAdjustment")
                        ElseIf myDocType.Equals("SUPPLIER PAYMENT") Then
                            ' 'SUPPLIER PAYMENT' maps to a procedure whose name ends in
                            ' PaymentVoucher rather than Payment. The type text and the procedure
                            ' name must each stay as written here.
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostSupPaymentVoucher")
                        ElseIf myDocType.Equals("STOCK TRANSIT") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockTransit")
                        ElseIf myDocType.Equals("STOCK TRANSFER") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockTransfer")
                        ElseIf myDocType.Equals("STOCK ADJUSTMENT") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockAdjustment")
                        ElseIf myDocType.Equals("STOCK RECEIVE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockReceive")
                        ElseIf myDocType.Equals("STOCK ISSUE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockIssue")
                        ElseIf myDocType.Equals("STOCK WRITE OFF") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockWriteOff")
                        ElseIf myDocType.Equals("STOCK ASSEMBLY") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockAssembly")
                        ElseIf myDocType.Equals("STOCK TAKE") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockTake")
                        ElseIf myDocType.Equals("STOCK OPENING") Then
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostStockOpening")
                        ElseIf myDocType.Equals("GL JOURNAL ENTRY") Then
                            ' 'GL JOURNAL ENTRY' maps to pfPostAccJournalEntry, whose prefix
                            ' differs from the Cus, Sup and Stock groups above.
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostAccJournalEntry")
                        ElseIf myDocType.Equals("MEMBER REDEMPTION") Then
                            ' This is the last entry in the chain. A type after it in the list
                            ' from pfGetPendingDocuments, or any type not listed, leaves mySQLcmd
                            ' empty.
                            mySQLcmd = String.Format("EXEC {0} @DocumentNo", "pfPostMemberPointRedemption")
                        End If
                        ' Each document runs in its own Try, as in the cash-sales loop. A failed
                        ' or unmatched document does not stop the list.
                        Try
                            Using mySqlCommand As New SqlClient.SqlCommand(mySQLcmd, sqlConn)
                                ' Each document gets the same 600 s timeout as in the cash-sales
                                ' branch, whichever procedure was chosen.
                                mySqlCommand.CommandTimeout = 600
                                mySqlCommand.Parameters.AddWithValue("@DocumentNo", myDocNo)
                                ' Every procedure is run as a text EXEC with a single @DocumentNo
                                ' parameter, sent as nvarchar by AddWithValue.
                                mySqlCommand.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            DoAddLog(String.Format("Error on {0} '{1}': {2}", mySQLcmd, myDocNo, ex.Message))
                            DoAddErrorLog(String.Format("Database: {0}", databaseName))
                            DoAddErrorLog(String.Format("Error on {0} '{1}': {2}", mySQLcmd, myDocNo, ex.Message))
                        End Try
                    Next
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Deferred_Stock_Cost) Then
                    ' The deferred stock-cost branch fetches a list of stock items, then
                    ' regenerates cost one item at a time. It is the only posting branch that
                    ' tries to reopen the connection inside its loop.
                    Dim myDataTable As New Data.DataTable
                    Try
                        ' A failed fetch is logged and leaves the table empty, so the loop below
                        ' runs zero times.
                        Using myDataAdapter As New SqlDataAdapter("EXEC pfGetPendingStockInDeferredList", sqlConn)
                            myDataAdapter.Fill(myDataTable)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Database: {0}", databaseName))
                        DoAddLog(String.Format("EXEC pfGetPendingStockInDeferredList: {0}", ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("EXEC pfGetPendingStockInDeferredList: {0}", ex.Message))
                    End Try
                    ' The counters work as in the other loops: the first item logs as [1/N], and
                    ' the counter advances before the item runs.
                    Dim totalCount As Integer = myDataTable.Rows.Count, currCount As Integer = 1
                    For Each myRow2 As DataRow In myDataTable.Rows
                        ' These three IDs are read outside the inner Try. A missing column ends
                        ' the whole task rather than skipping one stock item.
                        Dim myAcCompanyID As String = myRow2("AcCompanyID").ToString, myAcStockID As String = myRow2("AcStockID").ToString, myAcStockUOMID As String = myRow2("AcStockUOMID").ToString
                        ' Only the stock ID is shown in the progress line. The UOM and company IDs
                        ' appear only in the error lines.
                        DoAddLog(String.Format("Posting Stock: {0}...[{1}/{2}]", myAcStockID, currCount.ToString, totalCount.ToString))
                        Application.DoEvents()
                        currCount += 1
                        ' Each stock item has its own Try, so one failed regeneration does not
                        ' stop the rest of the list.
                        Try
                            ' SqlConnection.Open is only valid from the Closed state. Closing
                            ' first also lets a Broken connection be reopened, so one dropped link
                            ' does not make every remaining stock item fail on a dead connection.
                            ' Close on a closed connection does nothing.
                            If sqlConn.State <> ConnectionState.Open Then
                                sqlConn.Close()
                                sqlConn.Open()
                            End If
                            ' The two 'N' arguments are fixed literals. Only the stock, UOM and
                            ' company IDs change from row to row.
                            Using mySqlCmd As New SqlClient.SqlCommand("EXEC pfRegenStockCostByStockInDeferredList 'N', @AcStockID, @AcStockUOMID, @AcCompanyID, 'N'", sqlConn)
                                ' 10800 s is three hours per stock item, the longest timeout in
                                ' this method. A slow item holds the UI thread that long between
                                ' DoEvents calls.
                                mySqlCmd.CommandTimeout = 10800
                                ' All three IDs were read with ToString. A null column is
                                ' therefore sent as an empty string, not as a SQL NULL.
                                mySqlCmd.Parameters.AddWithValue("@AcStockID", myAcStockID)
                                mySqlCmd.Parameters.AddWithValue("@AcStockUOMID", myAcStockUOMID)
                                mySqlCmd.Parameters.AddWithValue("@AcCompanyID", myAcCompanyID)
                                ' The result count is ignored here as well. Only an exception or a
                                ' timeout counts as failure for an item.
                                mySqlCmd.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            ' The connection state is logged with the error, so a dropped
                            ' connection can be told apart from a failure inside the procedure.
                            DoAddLog(String.Format("Error on EXEC pfRegenStockCostByStockInDeferredList 'N', '{0}', '{1}', '{2}', 'N': {3} ; Connection State: {4}", myAcStockID, myAcStockUOMID, myAcCompanyID, ex.Message, sqlConn.State.ToString))
                            ' The database name goes only to the error log for a failed item. The
                            ' process log line already carries the connection state.
                            DoAddErrorLog(String.Format("Database: {0}", databaseName))
                            DoAddErrorLog(String.Format("Error on EXEC pfRegenStockCostByStockInDeferredList 'N', '{0}', '{1}', '{2}', 'N': {3}; Connection State: {4}", myAcStockID, myAcStockUOMID, myAcCompanyID, ex.Message, sqlConn.State.ToString))
                        End Try
                    Next
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Recalculate_Stock_Balance) Then
                    ' One call recalculates the whole database. There is no per-item loop and no
                    ' reconnect, and the timeout is 600 s.
                    Dim mySQLcmd As String = "EXEC pfStockBalanceRecalculateAll"
                    ' The three whole-database recalculation branches share this shape: log the
                    ' command, run it once with a 600 s timeout, and log any failure with the
                    ' command text and the message on separate lines.
                    Try
                        ' The log line puts two line breaks before the command text, so the SQL
                        ' appears on its own paragraph.
                        DoAddLog(String.Format("Executing Recalculate Stock Balance...{0}{0}{1}", vbCrLf, mySQLcmd))
                        Using mySqlCommand As New SqlClient.SqlCommand(mySQLcmd, sqlConn)
                            mySqlCommand.CommandTimeout = 600
                            ' The command takes no parameters and its row count is ignored.
                            ' Success means only that no exception came back within 600 s.
                            mySqlCommand.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on Recalculate Stock Balance {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Error on Recalculate Stock Balance {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                    End Try
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Recalculate_Customer_Balance) Then
                    ' One call for all customers, with the same 600 s timeout and no reconnect.
                    Dim mySQLcmd As String = "EXEC pfRecalculateCustomerBalance"
                    Try
                        DoAddLog(String.Format("Executing Recalculate Customer Balance...{0}{0}{1}", vbCrLf, mySQLcmd))
                        Using mySqlCommand As New SqlClient.SqlCommand(mySQLcmd, sqlConn)
                            mySqlCommand.CommandTimeout = 600
                            ' A timeout here ends this recalculation only. The Catch logs it, and
                            ' the task still counts as processed.
                            mySqlCommand.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on Recalculate Customer Balance {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Error on Recalculate Customer Balance {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                    End Try
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Recalculate_Member_Points) Then
                    ' One call for all member points, with the same 600 s timeout and no
                    ' reconnect.
                    Dim mySQLcmd As String = "EXEC pfRecalculateMemberPointBalance"
                    Try
                        DoAddLog(String.Format("Executing Recalculate Member Points...{0}{0}{1}", vbCrLf, mySQLcmd))
                        Using mySqlCommand As New SqlClient.SqlCommand(mySQLcmd, sqlConn)
                            mySqlCommand.CommandTimeout = 600
                            ' This branch follows the stock and customer recalculations exactly,
                            ' apart from the procedure name and the label in the log text.
                            mySqlCommand.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on Recalculate Member Points {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Error on Recalculate Member Points {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                    End Try
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Reindex_Database) Then
                    ' Reindexing runs only when ExecuteTimeOption is exactly "Fixed Time". Any
                    ' other value logs the refusal below and leaves the database untouched.
                    If myRow("ExecuteTimeOption").ToString.Equals("Fixed Time") Then
                        ' The table list is fetched fresh on each run, so tables added since the
                        ' last run are included.
                        Dim myDataTable As New Data.DataTable
                        Try
                            ' Only base tables are listed, in name order, so views are skipped and
                            ' the log order repeats from run to run. If this query fails, the list
                            ' stays empty and no table is reindexed.
                            Using myDataAdapter As New SqlDataAdapter("SELECT TABLE_NAME AS TableName FROM information_schema.tables WHERE table_type = 'base table' ORDER BY TABLE_NAME", sqlConn)
                                ' This is the only branch in the method that reads the database
                                ' catalogue rather than calling a project procedure to get its
                                ' list.
                                myDataAdapter.Fill(myDataTable)
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            DoAddLog(String.Format("Failed to retrieve database table list: {0}", ex.Message))
                            DoAddErrorLog(String.Format("Database: {0}", databaseName))
                            DoAddErrorLog(String.Format("Failed to retrieve database table list: {0}", ex.Message))
                        End Try
                        ' With 120 base tables the lines run from [1/120] to [120/120]. A failed
                        ' list fetch gives 0 tables and no lines.
                        Dim totalCount As Integer = myDataTable.Rows.Count, currCount As Integer = 1
                        For Each mRow As DataRow In myDataTable.Rows
                            ' Only TABLE_NAME was selected, without TABLE_SCHEMA.
                            ' pfReindexDatatable therefore receives the bare table name, whatever
                            ' schema the table is in.
                            Dim tableName As String = mRow("TableName").ToString
                            DoAddLog(String.Format("Reindexing Table: {0}...[{1}/{2}]", tableName, currCount.ToString, totalCount.ToString))
                            Application.DoEvents()
                            currCount += 1
                            Try
                                ' Only a Closed connection is reopened here. A Broken connection
                                ' is neither Closed nor Open, so it takes the skip branch below.
                                ' Each later table then logs as skipped for as long as the state
                                ' stays Broken.
                                If sqlConn.State = ConnectionState.Closed Then sqlConn.Open()
                                ' The command runs only when the state is exactly Open after the
                                ' reopen attempt above.
                                If sqlConn.State = ConnectionState.Open Then
                                    Using sqlCmd As New SqlClient.SqlCommand("EXEC pfReindexDatatable @TableName", sqlConn)
                                        ' 3600 s is one hour per table, and each table gets its
                                        ' own timeout.
                                        sqlCmd.CommandTimeout = 3600
                                        ' The table name goes in as a parameter, not spliced into
                                        ' the EXEC text.
                                        sqlCmd.Parameters.AddWithValue("@TableName", tableName)
                                        sqlCmd.ExecuteNonQuery()
                                        Application.DoEvents()
                                    End Using
                                Else
                                    ' The reason logged here is fixed text. It does not include
                                    ' the actual state, unlike the deferred-cost branch, which
                                    ' logs sqlConn.State.
                                    DoAddLog(String.Format("Skipped on Reindexing Table '{0}': {1}", tableName, "The connection's current state is closed."))
                                    DoAddErrorLog(String.Format("Database: {0}", databaseName))
                                    DoAddErrorLog(String.Format("Error on Reindexing Table '{0}': {1}", tableName, "The connection's current state is closed."))
                                End If
                            Catch ex As Exception
                                DoAddLog(String.Format("Error on Reindexing Table '{0}': {1}", tableName, ex.Message))
                                DoAddErrorLog(String.Format("Database: {0}", databaseName))
                                DoAddErrorLog(String.Format("Error on Reindexing Table '{0}': {1}", tableName, ex.Message))
                            End Try
                        Next
                    Else
                        ' The refusal appears in both logs, but Finally still marks the row
                        ' processed. A recurring row set up this way is refused again each time it
                        ' comes due.
                        DoAddLog(String.Format("Task: {0} error: {1}", taskType, "Recurring Reindex Database is prohibited. Please configure it as Fixed Time execution basis."))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Task: {0} error: {1}", taskType, "Recurring Reindex Database is prohibited. Please configure it as Fixed Time execution basis."))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_Lazada_Sync_Access_Token) Then
                    ' These branches hand over the open connection and read back an error string.
                    ' An empty string means success, and then nothing is logged.
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' Only the queue row and the open connection are handed over. No progress
                    ' controls, SyncErrorLog or trigger method are set in this method, so the
                    ' manager uses whatever its constructor leaves.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Refresh_Lazada_Sync_Access_Token(sqlConn)
                    ' In Visual Basic, comparing a string with = treats Nothing as equal to an
                    ' empty string. A Nothing return therefore counts as success here, as it does
                    ' in every error-string branch below.
                    If Not myErrStr = String.Empty Then
                        ' The process log gets a short bracketed label. The error log gets a
                        ' longer sentence, and both put the returned text on its own line.
                        DoAddLog(String.Format("Error on [Refresh Lazada Access Token]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for Lazada Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_Shopee_Sync_Access_Token) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' This token refresh has the same contract as the branch above: an empty or
                    ' Nothing return means success, and any other text is logged in full.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Refresh_Shopee_Sync_Access_Token(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh Shopee Access Token]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for Shopee Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_Boost_API_Token) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' This is a third token refresh with the same shape. The connection handed
                    ' over is the one opened from this queue row's connection string.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Refresh_Boost_API_Token(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh Boost API Token]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for Boost Outlet: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVan_Products) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' This download branch gets no progress controls, unlike the quantity-sync
                    ' branch of the same group below.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_CalteVan_Products(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan Products]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download products for CalteVan Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVan_Orders) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The order download in this group is likewise called without progress
                    ' controls, and only the returned string is checked.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_CalteVan_Orders(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan Orders]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for CalteVan Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVan_Customers) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The customer download follows the same error-string contract. A thrown
                    ' exception would instead end in the outer Catch with the generic task error
                    ' line.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_CalteVan_Customers(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan Customers]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download customers for CalteVan Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_CalteVan_CusInvoice) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The invoice generation is its own task type. This method does not run the
                    ' product, order or customer downloads before it; each runs only when its own
                    ' row is due.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_CalteVan_CusInvoice(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate CalteVan Customer Invoice]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for CalteVan Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_CalteVan_Quantity) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' Progress controls are handed over only in the branches that set them. The
                    ' other branches run without progress output on this control.
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' Quantity sync is the first branch in this group handed pbarMaster and
                    ' lblProgress. They are set before the call, so the manager has them for the
                    ' whole run.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_CalteVan_Quantity(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync CalteVan Quantity]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for CalteVan Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Lazada_Products) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' This product download runs without progress controls. The order download two
                    ' branches below is given them.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_Lazada_Products(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download Lazada Products]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download products for Lazada Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Lazada_Orders) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The order download here gets the progress controls set just above. Its error
                    ' string is checked the same way as in the others.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_Lazada_Orders(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download Lazada Orders]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for Lazada Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_Lazada_CusInvoice) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The invoice generation branch here runs with only the row and the
                    ' connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_Lazada_CusInvoice(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate Lazada Customer Invoice]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for Lazada Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Lazada_Quantity) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' Quantity sync in this group also gets the progress controls before it runs.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_Lazada_Quantity(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Lazada Quantity]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for Lazada Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Shopee_Products) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' In this group all four branches (products, orders, invoices, quantity) are
                    ' handed the progress controls. In the group above, only orders and quantity
                    ' sync get them.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_Shopee_Products(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopee Products]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download products for Shopee Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Shopee_Orders) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The order download is called with the same connection and checked through
                    ' the returned string.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_Shopee_Orders(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopee Orders]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for Shopee Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_Shopee_CusInvoice) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' Invoice generation in this group gets progress controls, unlike invoice
                    ' generation in the other two marketplace groups above.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_Shopee_CusInvoice(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate Shopee Customer Invoice]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for Shopee Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Shopee_Quantity) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' This is the last branch of the group and has the same shape as the order
                    ' download.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_Shopee_Quantity(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Shopee Quantity]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for Shopee Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Items) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' This call returns a Task, and .Result blocks here until it finishes. An
                    ' exception inside the task arrives as an AggregateException, whose Message is
                    ' what the outer Catch logs.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_CalteVanERP_Items(sqlConn).Result
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan ERP Items]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download items for CalteVan ERP Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Products) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' .Result blocks the calling thread for the whole download. No DoEvents runs
                    ' until it returns.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_CalteVanERP_Products(sqlConn).Result
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan ERP Products]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download products for CalteVan ERP Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Orders) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' This is the third of the blocking .Result calls. The two generate branches
                    ' and the stock-adjustment branch that follow are called without .Result.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_CalteVanERP_Orders(sqlConn).Result
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan ERP Orders]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for CalteVan ERP Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_CalteVanERP_SalesOrder) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The sales-order generation here returns its string directly, with no
                    ' .Result.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_CalteVanERP_SalesOrder(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate CalteVan ERP Sales Order]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate sales order for CalteVan ERP Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_CalteVanERP_CusInvoice) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The invoice generation here follows the sales-order branch's shape: progress
                    ' controls, the connection, and an error string.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_CalteVanERP_CusInvoice(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate CalteVan ERP Customer Invoice]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for CalteVan ERP Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_CalteVanERP_StockAdjustment) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The stock-adjustment sync is called the same way, and its error text is
                    ' logged under a label that names the direction of the sync.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_CalteVanERP_StockAdjustment(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Stock Adjustment to CalteVan ERP]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync Stock Adjustment to CalteVan ERP Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Custom_Scripts) Then
                    ' The row's CustomScripts text runs unchanged as one batch, with a 600 s
                    ' timeout. The affected-row count is not checked, so only an exception counts
                    ' as failure.
                    Dim mySQLcmd As String = myRow("CustomScripts").ToString
                    ' Execution happens inside this Try, so a failing script is logged with its
                    ' full text and the message. The task still ends normally and is marked
                    ' processed.
                    Try
                        ' The whole script is written to the process log before it runs, so even a
                        ' script that hangs until the timeout is visible in the log.
                        DoAddLog(String.Format("Executing Custom Scripts...{0}{0}{1}", vbCrLf, mySQLcmd))
                        Using mySqlCommand As New SqlClient.SqlCommand(mySQLcmd, sqlConn)
                            mySqlCommand.CommandTimeout = 600
                            ' A script with several statements runs as one batch. The Catch
                            ' reports the first error that reaches the client as an exception.
                            mySqlCommand.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on CustomScripts {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Error on CustomScripts {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                    End Try
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Data_Excel) Then
                    ' CustomScripts is the SQL batch whose result sets feed the report. Result set
                    ' 0 is the worksheet list and the rest are data.
                    Dim mySQLcmd As String = myRow("CustomScripts").ToString
                    ' TaskDescription is used only in the log line, so an empty description just
                    ' leaves a blank after the label.
                    Dim myTaskDesc As String = myRow("TaskDescription").ToString
                    Try
                        ' The format places the description first ({1}), then two line breaks,
                        ' then the script ({2}).
                        DoAddLog(String.Format("Executing Export Data: {1}...{0}{0}{2}", vbCrLf, myTaskDesc, mySQLcmd))
                        ' The adapter's select command is replaced so that the 600 s timeout
                        ' applies. The command built from the constructor text carries the 30 s
                        ' SqlCommand default. Both commands hold the same text and connection.
                        Using mySqlAdapter As New SqlClient.SqlDataAdapter(mySQLcmd, sqlConn)
                            ' This command is created outside any Using block. It is assigned as
                            ' the adapter's SelectCommand and is used only by the Fill below.
                            Dim mySqlCommand As New SqlClient.SqlCommand
                            mySqlCommand.Connection = sqlConn
                            mySqlCommand.CommandTimeout = 600
                            mySqlCommand.CommandType = CommandType.Text
                            ' The text is the same script passed to the adapter's constructor, so
                            ' replacing the command changes only the timeout.
                            mySqlCommand.CommandText = mySQLcmd
                            mySqlAdapter.SelectCommand = mySqlCommand
                            ' The DataSet lives only inside this Using block. All tables reach the
                            ' report through AddTable before Run.
                            Dim myDs1 As New DataSet
                            ' Fill turns each result set of the script into one DataTable, in
                            ' order, so table N is the Nth select (0-based). The connection is
                            ' already open and is left open.
                            mySqlAdapter.Fill(myDs1)
                            ' The default template is the Generic Reports file under Export
                            ' Template in the startup folder. It is used only when the list has no
                            ' rows.
                            Dim myTemplatePath As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Generic Reports.DynamicSheets.template.xls")
                            Dim myNumItems As Integer = myDs1.Tables.Count - 1
                            ' One report object per task collects every table passed to AddTable,
                            ' and one Run call produces the single output file.
                            Dim fr As New FlexCel.Report.FlexCelReport(True)
                            Dim exportToFileName As String = String.Empty
                            ' Result set 0 must be the worksheet list. Its rows need ItemNo,
                            ' SheetName, ExportToFileName and TemplateFileName. The list is
                            ' registered with the report under this fixed name, so a template can
                            ' walk it.
                            myDs1.Tables(0).TableName = "WorksheetList"
                            ' The list table is added under its new name, WorksheetList, before
                            ' any data table is renamed.
                            fr.AddTable(myDs1.Tables(0).TableName, myDs1.Tables(0))
                            ' The list rows are read in the order the script returned them. This
                            ' order decides which row's file and template win, because the last
                            ' row overwrites both.
                            For Each row As DataRow In myDs1.Tables(0).Rows
                                ' ItemNo is the 0-based index of a data result set in the script's
                                ' output. Example: a script returns a list with rows (1, Sales)
                                ' and (2, Stock), then two data selects; the template then sees
                                ' tables named Sales and Stock. An ItemNo of 0 would rename the
                                ' list itself. A non-numeric ItemNo, an index past the last result
                                ' set, or a SheetName already used by another table throws. The
                                ' Catch logs that, and no file is written.
                                myDs1.Tables(Convert.ToInt32(row("ItemNo"))).TableName = row("SheetName").ToString
                                ' The table looked up again by the same ItemNo is the one just
                                ' renamed, so it is registered under its SheetName.
                                fr.AddTable(row("SheetName").ToString, myDs1.Tables(Convert.ToInt32(row("ItemNo"))))
                                ' Both the output file name and the template are reassigned on
                                ' every list row, so the last row decides them for the whole
                                ' workbook. The Generic Reports template set above applies only
                                ' when the list has no rows.
                                exportToFileName = row("ExportToFileName").ToString
                                ' TemplateFileName is a file name relative to the Export Template
                                ' folder under the application's startup path.
                                myTemplatePath = String.Format("{0}\{1}\{2}", Application.StartupPath, "Export Template", row("TemplateFileName").ToString)
                            Next
                            ' This logs the file name from the last list row. With an empty list
                            ' it is blank, and Run is given an empty file name.
                            DoAddLog(String.Format("Exporting to file...{0}{0}{1}{0}", vbCrLf, exportToFileName))
                            ' One workbook per task: every table registered above is available to
                            ' this single template, and Run writes the file named by the last list
                            ' row.
                            fr.Run(myTemplatePath, exportToFileName)
                            ' DoEvents runs once after the workbook is written.
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on [Export Data] {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Error on [Export Data] {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                    End Try
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Data_CSV) Then
                    ' The CSV export reads the same two row columns as the workbook export: the
                    ' script and the description.
                    Dim mySQLcmd As String = myRow("CustomScripts").ToString
                    Dim myTaskDesc As String = myRow("TaskDescription").ToString
                    Try
                        ' The log label adds (CSV), so the two export kinds can be told apart in
                        ' the process log.
                        DoAddLog(String.Format("Executing Export Data (CSV): {1}...{0}{0}{2}", vbCrLf, myTaskDesc, mySQLcmd))

                        ' The same list contract as the Excel export applies here, except that
                        ' TemplateFileName is not read and each row must also supply
                        ' CSVTextDelimiter.
                        Using mySqlAdapter As New SqlClient.SqlDataAdapter(mySQLcmd, sqlConn)
                            ' The select command is replaced here too, for the same 600 s timeout.
                            Dim mySqlCommand As New SqlClient.SqlCommand
                            mySqlCommand.Connection = sqlConn
                            mySqlCommand.CommandTimeout = 600
                            mySqlCommand.CommandType = CommandType.Text
                            mySqlCommand.CommandText = mySQLcmd
                            mySqlAdapter.SelectCommand = mySqlCommand
                            Dim myDs1 As New DataSet
                            ' Fill runs the whole script once. Every file written below comes from
                            ' this single result.
                            mySqlAdapter.Fill(myDs1)
                            Dim myTemplatePath As String = String.Empty
                            Dim myNumItems As Integer = myDs1.Tables.Count - 1
                            Dim fr As New FlexCel.Report.FlexCelReport(True)
                            Dim exportToFileName As String = String.Empty
                            ' The comma default never reaches ExportToCSV, because each list row
                            ' sets its own delimiter before the call.
                            Dim myCSVTextDelimiter As String = ","
                            ' After the rename, the loop below finds the list by this name rather
                            ' than by index 0.
                            myDs1.Tables(0).TableName = "WorksheetList"
                            ' Unlike the Excel export, each list row writes its own file
                            ' immediately, with its own delimiter and file name. The Catch sits
                            ' outside this loop. A failure on one row stops the rows after it, but
                            ' files already written stay written.
                            For Each row As DataRow In myDs1.Tables("WorksheetList").Rows
                                ' The ItemNo and SheetName rules are the same as in the workbook
                                ' export. Here the new table name is not passed on; only the table
                                ' itself is.
                                myDs1.Tables(Convert.ToInt32(row("ItemNo"))).TableName = row("SheetName").ToString
                                ' Two list rows with the same ExportToFileName write the same file
                                ' twice. What remains depends on how ExportToCSV treats an
                                ' existing file.
                                exportToFileName = row("ExportToFileName").ToString
                                ' The comma default is replaced by the row's CSVTextDelimiter
                                ' value on every row, so each list row must supply its own
                                ' delimiter.
                                myCSVTextDelimiter = row("CSVTextDelimiter").ToString
                                Dim testField As String = String.Empty
                                DoAddLog(String.Format("Exporting to file...{0}{0}{1}{0}", vbCrLf, exportToFileName))
                                ' ExportToCSV receives the data table chosen by ItemNo, this row's
                                ' delimiter and this row's file name, one call per list row.
                                ExportToCSV(myDs1.Tables(Convert.ToInt32(row("ItemNo"))), myCSVTextDelimiter, exportToFileName)
                            Next
                            ' DoEvents runs once after all files, not between them, so a long list
                            ' does not repaint until every file is written.
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on [Export Data] {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Error on [Export Data] {0}{1}{2}", mySQLcmd, vbCrLf, ex.Message))
                    End Try
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Supplier) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    ' Every Sync_* branch first asks IsSyncTaskTypeVersionCompatible about the
                    ' row's connection. On False, nothing is synced. Whatever myInvalidStatusMsg
                    ' holds after the call is logged, together with the subsidiary and parent
                    ' database names from the row.
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        ' A fresh builder is made per task run, so errors recorded by an earlier
                        ' task's manager do not carry into this one.
                        Dim mySB As New System.Text.StringBuilder
                        ' The manager is built from the queue row. The sync gets its database
                        ' details from that row's columns, not from sqlConn, which is not handed
                        ' over in these Sync_* branches.
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        ' One StringBuilder per task collects the errors reported by the sync
                        ' steps. It is handed to DoAddErrorLogIfSyncError after each step, so
                        ' errors are logged close to the step that raised them.
                        mySmartSyncManager.SyncErrorLog = mySB
                        ' The trigger method is set to Auto for scheduled runs. Only one branch in
                        ' this method sets Manual.
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The steps run in a fixed order: terms, groups, user-defined groups and
                        ' currency first, then suppliers, then supplier company settings. Moving a
                        ' step changes which data exists when the next one runs. An error a step
                        ' only records in SyncErrorLog does not stop the sequence. An exception
                        ' skips every remaining step and goes to the outer Catch.
                        mySmartSyncManager.DoSync_AcTerm()
                        ' The same builder is passed after every step. Nothing in this method
                        ' clears it between steps, so whether an earlier step's text is logged
                        ' again depends on DoAddErrorLogIfSyncError.
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcSupGroup()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcSupUDGroup()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcCurrency()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        ' Suppliers are synced after terms, groups, user-defined groups and
                        ' currency, and company settings only after suppliers.
                        mySmartSyncManager.DoSync_AcSupplier()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcSupCompanySetting()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        ' Only the local reference is cleared. Nothing is disposed here, and the
                        ' StringBuilder goes out of scope with it.
                        mySmartSyncManager = Nothing
                    Else
                        ' If the compatibility check returns False without setting a message, this
                        ' writes an empty line to the process log.
                        DoAddLog(myInvalidStatusMsg)
                        ' This failure names both the row's DBDatabaseName and its
                        ' ParentDBDatabaseName, unlike the other failures in this method, which
                        ' log only databaseName.
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Customer) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    ' The customer sync is gated by the same compatibility check on the row's
                    ' AcDBConnectionID.
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The customer sync starts with terms, as the supplier sync does. It then
                        ' runs areas, customer groups, salesman groups before salesmen, currency,
                        ' the member lists and card packages, and only then customers.
                        mySmartSyncManager.DoSync_AcTerm()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcArea()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcCusGroup()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcCusUDGroup()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcSalesmanGroup()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcSalesman()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcCurrency()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        ' The three member steps (ethnic, income, occupation) run between currency
                        ' and card packages. They all run before the customer step.
                        mySmartSyncManager.DoSync_AcMemberEthnic()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcMemberIncome()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcMemberOccupation()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcINCardPackage()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        ' Customers are synced after every lookup list above. Company settings and
                        ' ship-to addresses come only after the customer step.
                        mySmartSyncManager.DoSync_AcCustomer()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcCusCompanySetting()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        ' Ship-to addresses come last, after customers and their company settings.
                        mySmartSyncManager.DoSync_AcCusShipToAddress()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    ' The stock sync has the same gate and the same setup. Its steps differ only
                    ' in the step label passed with each error check.
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' Brand comes first, then group, category, colour, size and the three
                        ' user-defined groups.
                        mySmartSyncManager.DoSync_AcStockBrand()
                        ' The stock sync labels each step, so a logged error names the step that
                        ' raised it. Other multi-step branches pass only the task type.
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock Brand"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockGroup()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock Group"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockCategory()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock Category"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockColor()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock Color"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockSize()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock Size"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockUDGroup1()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock UD Group 1"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockUDGroup2()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock UD Group 2"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockUDGroup3()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock UD Group 3"}", databaseName)
                        ' UOM runs after the grouping lists. GL posting, company and barcode come
                        ' after UOM.
                        mySmartSyncManager.DoSync_AcStockUOM()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock UOM"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockGLPosting()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock GL Posting"}", databaseName)
                        mySmartSyncManager.DoSync_AcStockCompany()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock Company"}", databaseName)
                        ' Multi-barcode is the last stock step, and its label reads Stock
                        ' Multi-Barcode.
                        mySmartSyncManager.DoSync_AcStockBarcode()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, $"{taskType} - {"Stock Multi-Barcode"}", databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_BOM) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    ' The remaining single-step Sync_* branches below each run one manager call,
                    ' gated by the same compatibility check.
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The BOM sync is its own task type, so it does not run the stock sync
                        ' first. Any stock it depends on must already be present from an earlier
                        ' run.
                        mySmartSyncManager.DoSync_AcStockBOM()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_Supplier) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The method name ends in SupplierAs, as it stands. Its errors are checked
                        ' under taskType alone.
                        mySmartSyncManager.DoSync_AcStockSupplierAs()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_Matrix) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The matrix sync is a single step. Its error check uses taskType alone,
                        ' without a step label.
                        mySmartSyncManager.DoSync_AcStockMatrix()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_Image) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The image sync is likewise one step, gated the same way.
                        mySmartSyncManager.DoSync_AcStockPOSImage()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_POS_Purchase_History_Source) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The purchase-history source sync is one step with the same gate and
                        ' error check.
                        mySmartSyncManager.DoSync_AcPOSPurchaseHistorySource()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Account) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' The account sync runs departments and jobs before the chart, then the
                        ' fixed-asset and stock links, and the account-only company system setting
                        ' last.
                        mySmartSyncManager.DoSync_AcAccountDepartment()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcAccountJob()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcAccountChart()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcAccountFixedAssetLink()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager.DoSync_AcAccountStockLink()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        ' The company system setting step is the last account step, so it runs
                        ' after every chart and link step.
                        mySmartSyncManager.DoSync_AcCompanySystemSetting_AccountOnly()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Norneno_Sales_Data_Interface) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    ' This interface branch also passes the compatibility check first, although
                    ' its call is a DoProcess method rather than a DoSync one.
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        ' No connection is handed over. The manager has only the queue row and the
                        ' properties set above.
                        mySmartSyncManager.DoProcess_Norneno_Sales_Data_Interface()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Norneno_Inventory_Snapshot_Data_Interface) Then
                    Dim myInvalidStatusMsg As String = String.Empty
                    ' This second interface branch has the same gate and the same setup as the one
                    ' above.
                    If IsSyncTaskTypeVersionCompatible(myRow("AcDBConnectionID").ToString, myInvalidStatusMsg) Then
                        Dim mySB As New System.Text.StringBuilder
                        Dim mySmartSyncManager As New SmartSyncManager(myRow)
                        mySmartSyncManager.pbarMaster = pbarMaster
                        mySmartSyncManager.lblProgress = lblProgress
                        mySmartSyncManager.SyncErrorLog = mySB
                        mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                        mySmartSyncManager.DoProcess_Norneno_Inventory_Snapshot_Data_Interface()
                        DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                        mySmartSyncManager = Nothing
                    Else
                        DoAddLog(myInvalidStatusMsg)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", myInvalidStatusMsg, vbCrLf, taskType, myRow("DBDatabaseName").ToString, myRow("ParentDBDatabaseName").ToString))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_AGENT) Then
                    ' The SQLACC branches do not call IsSyncTaskTypeVersionCompatible. They run on
                    ' the row as it stands.
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This is a single upload step. The composite upload branches below run this
                    ' same call as their first step.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_AREA) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The area upload alone. Customer, cash-sales and invoice uploads repeat it as
                    ' their second step.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CURRENCY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The currency upload alone. In the composite uploads it runs fifth, after
                    ' terms.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_TERM) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The term upload alone. In the composite uploads it runs fourth, after
                    ' company categories.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_PROJECT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The project upload alone. In the composite uploads it runs after the
                    ' customer upload.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_COMPANY_CATEGORY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The company-category upload alone. The composite uploads run it third.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_COMPANY_CATEGORY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This is the same download that the two customer-download branches below run
                    ' as their first step.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The customer download first refreshes company categories, then downloads
                    ' customers, both on one manager and one error log.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The customer download runs after the category download on the same manager,
                    ' so both steps share one error log.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The custom customer download also refreshes company categories before its
                    ' customer step.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The custom customer download runs in place of the plain one. The category
                    ' step before it is identical.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' Agents, areas, company categories, terms and currencies are uploaded before
                    ' customers, in this order.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' Customers are uploaded last in this branch, after all five lists they may
                    ' refer to.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CASH_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The cash-sales upload sends the masters and projects, then downloads stock
                    ' groups, tariffs and stock, and uploads the sales last. An exception in any
                    ' earlier step means the sales are not uploaded in this run.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' Projects are uploaded after customers here, then the three stock-side
                    ' downloads run before the sales.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' From this step on the branch downloads rather than uploads: stock groups,
                    ' tariffs, then stock.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The cash-sales upload is the last of eleven steps on one manager and one
                    ' error log.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CASH_SALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This variant runs the same prefix but uses DOWNLOAD_STOCK_CUSTOM_01 in place
                    ' of DOWNLOAD_STOCK, and ends with the custom cash-sales upload.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' This differs from the plain cash-sales branch only here and in the final
                    ' upload call.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The custom cash-sales upload is the final step.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CASH_SALES_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The invoice upload runs the same prefix as the cash-sales upload, then
                    ' uploads customer invoices last.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The invoice upload replaces the cash-sales upload as the final step. All
                    ' eleven steps before it match the plain cash-sales branch.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This variant uses the same prefix with the custom stock download, then the
                    ' custom invoice upload.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The custom stock download is used in this invoice variant, as in the other
                    ' CUSTOM_01 branches.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The custom invoice upload is the final step.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The stock-transfer upload skips the customer-side masters. It sends
                    ' projects, refreshes stock groups, tariffs and stock, then uploads the
                    ' transfers.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The transfer upload is the fifth and last step. It runs after the project
                    ' upload and the three stock-side downloads.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The custom transfer uses DOWNLOAD_STOCK_CUSTOM_01 before its custom transfer
                    ' upload.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The custom transfer upload ends a five-step sequence that matches the plain
                    ' transfer branch apart from the stock download.
                    mySmartSyncManager.DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_AGENT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The agent download is one step with no prerequisites run here.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_AGENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_AREA) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The area download is one step.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_AREA()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_CURRENCY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The currency download is one step.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_TERM) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The term download is one step.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TERM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_TARIFF) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The tariff download alone. Several composite branches run it right after the
                    ' stock-group download.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The stock-group download alone. It is the first step of the stock and
                    ' transfer downloads below.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This variant runs alone. No stock-group or tariff download precedes it in
                    ' this branch.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' Transfer-as-receive first refreshes stock groups, tariffs and stock, then
                    ' downloads the transfers.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The transfer download is the fourth step, after stock groups, tariffs and
                    ' stock.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' A plain stock download still refreshes stock groups and tariffs first, in
                    ' that order.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' Stock is downloaded third, after stock groups and tariffs.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_CUSTOM_01) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The custom stock download replaces the plain one. The two steps before it
                    ' are the same.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The balance download first runs the custom stock download, so the stock it
                    ' reports on has been refreshed in this run.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' The balance download is the fourth and last step, after the custom stock
                    ' download.
                    mySmartSyncManager.DoProcess_SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPPE2GO_Upload_New_Price_Products) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This price-products upload is one step. The manager gets the progress
                    ' controls and an error log but not the connection.
                    mySmartSyncManager.DoProcess_SHOPPE2GO_Upload_New_Price_Products()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPPE2GO_Upload_Products_Quantity_From_Excel) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    ' This branch also receives the process log control, so the sync manager can
                    ' write progress lines to it directly as well as through SyncErrorLog.
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This is the first branch in the dispatch that hands over mmProcessLog. It is
                    ' set before the call, like the other properties.
                    mySmartSyncManager.DoProcess_SHOPPE2GO_Upload_Products_Quantity_From_Excel()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BILLX_Upload_New_Price_Products) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This upload is one step with the same setup as the first price-products
                    ' branch, without the process log.
                    mySmartSyncManager.DoProcess_BILLX_Upload_New_Price_Products()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_SUPPLIER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The export and import branches in this group each get progress controls, a
                    ' fresh error log and the Auto trigger. None of them gets the connection or
                    ' the process log.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The customer export is its own task type and has no link to the supplier
                    ' export above in this method.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_LOCATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The location export is one step, with errors checked under taskType.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_LOCATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_STOCK) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The stock export and the full stock export below are separate task types.
                    ' Which one runs depends only on which queue row is due.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_STOCK_FULL) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The full stock export has the same setup as the stock export. Only the
                    ' called method differs.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_STOCK_FULL()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The order export and its void export below are separate rows. This method
                    ' does not run the order export before the void.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_PURCHASE_ORDER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER_VOID) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The void export runs on its own when its row comes due.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_PURCHASE_ORDER_VOID()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_STOCK_TRANSIT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The transit export is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_STOCK_TRANSIT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The requisition export and its void export below are again separate task
                    ' types.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION_VOID) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The requisition void export is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION_VOID()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_SALES_ORDER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The sales-order export and its void export are separate task types.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_SALES_ORDER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_SALES_ORDER_VOID) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The sales-order void export is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_SALES_ORDER_VOID()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_CUSTOMER_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The credit-note export is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_CUSTOMER_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_CUSTOMER_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The invoice export is the last export branch in this group. The import
                    ' branches follow.
                    mySmartSyncManager.DoProcess_WMSBCS_EXP_CUSTOMER_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The first import branch of this group has the same setup as the exports: no
                    ' connection and no process log.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_CUSTOMER_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INTERCO) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This import and the DO_INV import below are separate task types with
                    ' separate manager calls.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_CUSTOMER_DO_INTERCO()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INV) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_CUSTOMER_DO_INV()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_ADJUSTMENT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The stock-adjustment import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_ADJUSTMENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TAKE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The stock-take import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_TAKE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_IBTC) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The three stock-transfer imports (IBTC, ZALVENIX, WLT) are separate task
                    ' types with separate manager methods.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_TRANSFER_IBTC()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The second of the stock-transfer imports.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_WLT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The third stock-transfer import.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_TRANSFER_WLT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_IBTC) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The three stock-transit imports (IBTC, PR, ZALVENIX) are likewise separate
                    ' task types.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_TRANSIT_IBTC()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_PR) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The PR transit import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_TRANSIT_PR()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The ZALVENIX transit import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The supplier GRN import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_SUPPLIER_GRN()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_GRTN_RTS) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The GRTN_RTS import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_SUPPLIER_GRTN_RTS()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_PR_ORP) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The PR_ORP import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_SUPPLIER_PR_ORP()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The interco GRN import is one step.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The interco invoice import is the last branch of this group.
                    mySmartSyncManager.DoProcess_WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Lazada_Products_To_Excel) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' CustomScripts is passed to the export as a parameter string here, not run as
                    ' SQL.
                    Dim myParam As String = myRow("CustomScripts").ToString
                    ' This export needs the connection and the parameter text. No progress
                    ' controls are set, and only the returned string is checked.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Export_Lazada_Products_To_Excel(myParam, sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Export Lazada Product to Excel]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to export product for Lazada Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Shopee_Products_To_Excel) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    Dim myParam As String = myRow("CustomScripts").ToString
                    ' The second product export has the same contract: CustomScripts as a
                    ' parameter, the open connection, and an error string back.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Export_Shopee_Products_To_Excel(myParam, sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Export Shopee Product to Excel]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to export product for Shopee Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Lazada_Quantity_From_Excel) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' This quantity sync from a file gets only the row and the connection, with no
                    ' progress controls.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_Lazada_Quantity_From_Excel(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Lazada Quantity by Excel]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity by excel for Lazada Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Shopee_Quantity_From_Excel) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The second quantity sync from a file has the same shape as the first.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_Shopee_Quantity_From_Excel(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Shopee Quantity by Excel]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity by excel for Shopee Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Send_Scheduled_Emails) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    ' The process log control is handed over, so the sync manager can write its
                    ' own lines while sending.
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' Errors recorded in SyncErrorLog are passed on after the send. A thrown
                    ' exception ends in the outer Catch instead.
                    mySmartSyncManager.DoProcess_Send_Scheduled_Emails()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Send_Scheduled_WhatsApp) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The message-sending branch has the same setup as the email branch, including
                    ' the process log.
                    mySmartSyncManager.DoProcess_Send_Scheduled_Whatsapp()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_O2OEcom_Products) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' These three branches get only the row and the connection. Their results come
                    ' back as error strings.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_O2OEcom_Products(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download O2O Ecommerce Products]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download products for O2O Ecommerce Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_O2OEcom_Orders) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The order download has the same contract as the product download above.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_O2OEcom_Orders(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download O2O Ecommerce Orders]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for O2O Ecommerce Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_O2OEcom_CusInvoice) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The invoice generation is its own task type, separate from the two
                    ' downloads.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_O2OEcom_CusInvoice(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate O2O Ecommerce Customer Invoice]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for O2O Ecommerce Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_IMPORT_STOCK) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This branch sets mmProcessLog after the trigger method. All properties are
                    ' set before the call, so the order of the assignments does not matter here.
                    mySmartSyncManager.DoProcess_LANRONEX_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_IMPORT_STOCK_FULL) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The full import is its own task type, separate from the plain stock import
                    ' above.
                    mySmartSyncManager.DoProcess_LANRONEX_IMPORT_STOCK_FULL()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This inventory import has the same setup as the two stock imports.
                    mySmartSyncManager.DoProcess_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_EXPORT_POS_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The task type's text and the called method's name differ (POS_SALES against
                    ' POS_CASH_SALES). The dispatch goes by the enum value.
                    mySmartSyncManager.DoProcess_LANRONEX_EXPORT_POS_CASH_SALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_EXPORT_POS_SALES_CONFIRM) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The confirm step is its own task type. This method does not run the export
                    ' before it.
                    mySmartSyncManager.DoProcess_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.VALTERIA_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This invoice import gets the full set: progress controls, error log, Auto
                    ' trigger and process log.
                    mySmartSyncManager.DoProcess_VALTERIA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.CA_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This invoice import has the same setup as the branch above.
                    mySmartSyncManager.DoProcess_CA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.CA_IMPORT_CUS_REFUND_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The refund-note import is one step.
                    mySmartSyncManager.DoProcess_CA_IMPORT_CUS_REFUND_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_LOCATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This location import is the first of six branches in this group, each a
                    ' separate task type.
                    mySmartSyncManager.DoProcess_DALLETOR_IMPORT_LOCATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer import is one step.
                    mySmartSyncManager.DoProcess_DALLETOR_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_SUPPLIER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier import is one step.
                    mySmartSyncManager.DoProcess_DALLETOR_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_STOCK) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The stock import and the hierarchy import below are separate task types.
                    mySmartSyncManager.DoProcess_DALLETOR_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_STOCK_HIERARCHY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The hierarchy import is one step.
                    mySmartSyncManager.DoProcess_DALLETOR_IMPORT_STOCK_HIERARCHY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_CASH_SALES_IVENDPOS) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The first of two cash-sales imports in this group, each with its own manager
                    ' method.
                    mySmartSyncManager.DoProcess_DALLETOR_IMPORT_CASH_SALES_IVENDPOS()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_CASH_SALES_SHOPIFY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The second cash-sales import is one step.
                    mySmartSyncManager.DoProcess_DALLETOR_IMPORT_CASH_SALES_SHOPIFY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.QUAVILOR_OMS_SH_SEND_QUANTITY) Then
                    ' These two branches call helpers on this class with the row, type, database
                    ' name and open connection. Their logging is done inside the helpers.
                    SmartSyncManagerDo_QuavilorOMS_SH_SendQuantity(myRow, taskType, databaseName, sqlConn)
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN) Then
                    ' Like the send-quantity branch, this helper receives the queue row, taskType,
                    ' databaseName and the open connection. No manager is created here.
                    SmartSyncManagerDo_QuavilorOMS_SH_ReceivePOSToken(myRow, taskType, databaseName, sqlConn)

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BI_ETL_PROJECT) Then
                    ' CustomScripts is handed to the manager as a property rather than executed
                    ' here. Its meaning depends on DoProcess_BI_ETL_PROJECT.
                    Dim myParam As String = myRow("CustomScripts").ToString
                    ' The manager gets CustomScripts through a property, set below before the
                    ' call, rather than as a parameter.
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    mySmartSyncManager.CustomScripts = myParam
                    ' The connection is not handed over. Errors come back through SyncErrorLog.
                    mySmartSyncManager.DoProcess_BI_ETL_PROJECT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_TikTok_AccessToken) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The token refresh gets only the row and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Refresh_TikTok_AccessToken(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh TikTok Access Token]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for TikTok Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_TikTok_Products) Then
                    ' The TikTok download and sync branches receive the progress controls. The
                    ' token refresh and invoice branches do not.
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_TikTok_Products(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download TikTok Products]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download products for TikTok Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_TikTok_Orders) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The order download gets the progress controls and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_TikTok_Orders(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download TikTok Orders]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for TikTok Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_TikTok_Quantity) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The quantity sync gets the progress controls and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_TikTok_Quantity(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync TikTok Quantity]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for TikTok Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_TikTok_CusInvoice) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The invoice generation runs with only the row and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_TikTok_CusInvoice(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate TikTok Customer Invoice]: {0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for TikTok Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_Mark_Sold) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This branch gets progress controls and an error log but no process log,
                    ' unlike most of the later branches.
                    mySmartSyncManager.DoProcess_RFID_ANTZ_POST_MARK_SOLD()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_Sales_Return) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    ' This branch alone sets the trigger method to Manual, although it runs from
                    ' the same scheduler path as the Auto branches.
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ' The manager runs with the Manual trigger value set just above. Any
                    ' difference that makes lies inside the manager.
                    mySmartSyncManager.DoProcess_RFID_ANTZ_POST_SALES_RETURN()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACCOMPANY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' Each of the nine branches in this group runs one manager call of its own.
                    ' None runs another as a prerequisite.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACCOMPANY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACLOCATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The location branch of this group is one step.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACLOCATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The department branch is one step.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACFISCALMONTH) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The fiscal-month branch and the fiscal-year branch below are separate task
                    ' types.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACFISCALYEAR) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The fiscal-year branch is one step.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The chart branch is one step.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The account-type branch is one step.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The special-type branch is one step.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The job branch is the last of this group.
                    mySmartSyncManager.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_ECOM_Order) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' This order branch has the same setup as the mark-sold branch: no process
                    ' log, and the Auto trigger.
                    mySmartSyncManager.DoProcess_RFID_ANTZ_POST_ECOM_ORDER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_DIST_Order) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    ' The second order branch is one step.
                    mySmartSyncManager.DoProcess_RFID_ANTZ_POST_DIST_ORDER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_UPLOAD_POS_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' Each of the seven branches in this group is a separate task type with its
                    ' own manager call and full setup.
                    mySmartSyncManager.DoProcess_ALROVIK_UPLOAD_POS_SALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_IMPORT_STOCK) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The stock import is one step.
                    mySmartSyncManager.DoProcess_ALROVIK_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_MASTER_INTEGRATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The stock master integration is one step.
                    mySmartSyncManager.DoProcess_ALROVIK_STOCK_MASTER_INTEGRATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_BALANCE_INTEGRATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The balance integration is one step.
                    mySmartSyncManager.DoProcess_ALROVIK_STOCK_BALANCE_INTEGRATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_COST_INTEGRATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The cost integration is one step.
                    mySmartSyncManager.DoProcess_ALROVIK_STOCK_COST_INTEGRATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_MOVEMENT_INTEGRATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The movement integration is one step.
                    mySmartSyncManager.DoProcess_ALROVIK_STOCK_MOVEMENT_INTEGRATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_PRICE_INTEGRATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The price integration is one step.
                    mySmartSyncManager.DoProcess_ALROVIK_STOCK_PRICE_INTEGRATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_DOCUMENTS_SUBMIT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' Submission and the later get-submission call are separate task types, so
                    ' each runs only when its own queue row is due.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_SUBMIT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_DOCUMENTS_GET_SUBMISSION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The get-submission call has the same setup as the submit branch.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_GET_SUBMISSION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_COMPANY) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' Each single TIN validation branch runs one call. The ALL branch below runs
                    ' all four in a fixed order.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_LOCATION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The location validation is one step here, and the third step of the ALL
                    ' branch.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_SUPPLIER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier validation is one step here, and the second step of the ALL
                    ' branch.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer validation is one step here, and the first step of the ALL
                    ' branch.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_ALL) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The ALL variant runs customer, supplier, location and then company
                    ' validation on one manager and one error log. An exception in an early step
                    ' skips the later ones.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    ' Company validation is the last step in the ALL branch, though it comes first
                    ' among the single branches above.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' Each email branch in this group is a separate task type with its own manager
                    ' method and the same setup.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note email is one step.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note email is one step.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The refund-note email is one step.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The adjustment email is one step.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_RECEIPT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The receipt email is one step.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_RECEIPT()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CASH_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The cash-sales email is the last of the email branches.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CASH_SALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing

                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_UPLOAD_POINT_REDEMPTION) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This point-redemption upload is a separate task type from the other upload
                    ' branches with the same prefix earlier in the dispatch.
                    mySmartSyncManager.DoProcess_ALROVIK_UPLOAD_POINT_REDEMPTION()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_REQUEST_SALES_RECON) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The sales reconciliation request is one step.
                    mySmartSyncManager.DoProcess_ALROVIK_REQUEST_SALES_RECON()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.VALTERIA_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' These credit-note and debit-note imports are far from the invoice import of
                    ' the same prefix earlier, but dispatch order does not matter because only one
                    ' branch can match.
                    mySmartSyncManager.DoProcess_VALTERIA_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.VALTERIA_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note import is one step.
                    mySmartSyncManager.DoProcess_VALTERIA_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Update_Stock_Company_Quantity_Minimum_Level) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' This update gets only the row and the connection. Its result is checked as
                    ' an error string.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Update_Stock_Company_Quantity_Minimum_Level(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Update Stock Company Quantity Minimum Level]{0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to update stock company quantity minimum level: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.XILNEX_DOWNLOAD_ALL_LOCATION) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The Xilnex downloads return "True" or "False" rather than an error text.
                    If mySmartSyncManager.DoProcess_Download_Xilnext_Locations(sqlConn) = CStr(False) Then
                        ' CStr(False) is the text "False", so only that exact return is treated as
                        ' failure. Any other string, including an empty one or Nothing, counts as
                        ' success, and the log gets no detail text.
                        DoAddLog("Error on [Download Xilnex Locations]")
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog("Failed to download locations for Xilnex Store")
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.XILNEX_SYNC_CASHSALES) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The Xilnex downloads return "True" or "False" rather than an error text.
                    If mySmartSyncManager.DoProcess_Download_Xilnext_Sales(sqlConn) = CStr(False) Then
                        ' This branch uses the same check against the text "False" as the location
                        ' download above.
                        DoAddLog("Error on [Sync Xilnex Cash Sales]")
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog("Failed to download sales for Xilnex Store")
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRIDADOR_IMPORT_CUS_CASH_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This cash-sales import is one step with the full setup.
                    mySmartSyncManager.DoProcess_Bridador_IMPORT_CUS_CASHSALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.AUTO_REPLENISH_DOCUMENT) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This branch is handed the open connection in addition to the full setup, and
                    ' its errors still come back through SyncErrorLog.
                    mySmartSyncManager.DoProcess_Auto_Replenish_Document(sqlConn)
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_STOCK) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The four branches in this group are separate task types, each one step.
                    mySmartSyncManager.DoProcess_DORVITIA_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The invoice import is one step.
                    mySmartSyncManager.DoProcess_DORVITIA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note import is one step.
                    mySmartSyncManager.DoProcess_DORVITIA_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note import is one step.
                    mySmartSyncManager.DoProcess_DORVITIA_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.AUTO_APPROVAL_CUT_OFF) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This branch also receives the open connection along with the SyncErrorLog
                    ' setup.
                    mySmartSyncManager.DoProcess_Auto_Approval_Cut_Off(sqlConn)
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The six branches in this group (customer invoice, credit note and debit
                    ' note, then the supplier side) are each one step.
                    mySmartSyncManager.DoProcess_MELDARIA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer credit-note import is one step.
                    mySmartSyncManager.DoProcess_MELDARIA_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer debit-note import is one step.
                    mySmartSyncManager.DoProcess_MELDARIA_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_SUP_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier invoice import is one step.
                    mySmartSyncManager.DoProcess_MELDARIA_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier credit-note import is one step.
                    mySmartSyncManager.DoProcess_MELDARIA_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier debit-note import is one step.
                    mySmartSyncManager.DoProcess_MELDARIA_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WELVIZO_IMPORT_CUS_CASH_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The three branches in this group are each one step with the full setup.
                    mySmartSyncManager.DoProcess_WELVIZO_IMPORT_CUS_CASHSALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WELVIZO_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The invoice import is one step.
                    mySmartSyncManager.DoProcess_WELVIZO_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WELVIZO_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note import is one step.
                    mySmartSyncManager.DoProcess_WELVIZO_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The six branches in this group mirror the customer and supplier document
                    ' sets of the groups above.
                    mySmartSyncManager.DoProcess_BRAVATEC_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer credit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVATEC_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer debit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVATEC_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_SUP_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier invoice import is one step.
                    mySmartSyncManager.DoProcess_BRAVATEC_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier credit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVATEC_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier debit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVATEC_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer import is a separate task type from the invoice imports of this
                    ' group. This method does not run it before them.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The invoice import is one step.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note import is one step.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note import is one step.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUPPLIER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier import is likewise a separate task type from the supplier
                    ' documents below.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUP_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier invoice import is one step.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier credit-note import is one step.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier debit-note import is one step.
                    mySmartSyncManager.DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EVVALOR_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This group has a single branch, for customer debit notes.
                    mySmartSyncManager.DoProcess_EVVALOR_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer import is one step. It does not run before the document imports
                    ' of this group.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The invoice import is one step.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUPPLIER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier import is one step.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUP_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier invoice import is one step.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier credit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier debit-note import is one step.
                    mySmartSyncManager.DoProcess_BRAVETOR_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.FENNEVEX_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The three branches in this group are each one step.
                    mySmartSyncManager.DoProcess_FENNEVEX_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.FENNEVEX_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note import is one step.
                    mySmartSyncManager.DoProcess_FENNEVEX_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.FENNEVEX_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note import is one step.
                    mySmartSyncManager.DoProcess_FENNEVEX_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This group has nine branches covering customers, customer documents,
                    ' suppliers and supplier documents, each one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The invoice import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_CASH_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The cash-sales import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_CUS_CASH_SALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUPPLIER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUP_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier invoice import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier credit-note import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier debit-note import is one step.
                    mySmartSyncManager.DoProcess_MELMERIO_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.AUTO_VOID_ALL_EXPIRED_PO) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The expired-order voiding gets no connection. Its errors come back through
                    ' SyncErrorLog.
                    mySmartSyncManager.DoProcess_Void_All_Expired_Purchase_Order()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_CONSOLIDATE_GENERATE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The consolidation is one step.
                    mySmartSyncManager.DoProcess_SmartEInvoice_EINVOICE_CONSOLIDATE_GENERATE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.PROCESS_SCHEDULED_STOCK_PRICE_UPDATER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The price updater receives the open connection, like the replenish and
                    ' approval cut-off branches.
                    mySmartSyncManager.DoProcess_Stock_Price_Updater_Schedule(sqlConn)
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_CASH_SALES) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This cash-sales import is separate from the other imports of this group,
                    ' which come after the sweep branch below.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_CUS_CASHSALES()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.PROCESS_PROMOTION_PRICE_IMPACT_SWEEP) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The sweep also receives the open connection.
                    mySmartSyncManager.DoProcess_Promotion_Price_Impact_Sweep(sqlConn)
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUSTOMER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The customer import is one step.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The invoice import is one step.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The credit-note import is one step.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The debit-note import is one step.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUPPLIER) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier import is one step.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUP_INVOICE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier invoice import is one step.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier credit-note import is one step.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim mySB As New System.Text.StringBuilder
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.SyncErrorLog = mySB
                    mySmartSyncManager.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' The supplier debit-note import is the last of this group.
                    mySmartSyncManager.DoProcess_RENDATIX_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(mySmartSyncManager.SyncErrorLog, taskType, databaseName)
                    mySmartSyncManager = Nothing
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_REFRESH_ACCESS_TOKEN) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' This token refresh gets only the row and the connection, like the token
                    ' refreshes near the top of the dispatch.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Refresh_Shopify_AccessToken(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh Shopify Access Token]{0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for Shopify Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_DOWNLOAD_PRODUCTS) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The product download gets the progress controls and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_Shopify_Products(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopify Products]{0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download products for Shopify Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_DOWNLOAD_ORDERS) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The order download gets the progress controls and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Download_Shopify_Orders(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopify Orders]{0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for Shopify Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_SYNC_QUANTITY) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    ' The quantity sync gets the progress controls and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Sync_Shopify_Quantity(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Shopify Quantity]{0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for Shopify Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_GENERATE_CUS_INVOICE) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    ' The invoice generation gets only the row and the connection.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Generate_Shopify_CusInvoice(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Generate Shopify Customer Invoice]{0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for Shopify Store: {0}{1}", vbCrLf, myErrStr))
                    End If
                ElseIf taskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.APPROVAL_EMAIL) Then
                    Dim mySmartSyncManager As New SmartSyncManager(myRow)
                    mySmartSyncManager.pbarMaster = pbarMaster
                    mySmartSyncManager.lblProgress = lblProgress
                    mySmartSyncManager.mmProcessLog = mmProcessLog
                    ' This is the last branch. It gets the progress controls and the process log,
                    ' and reports failure through the returned string rather than SyncErrorLog.
                    Dim myErrStr As String = mySmartSyncManager.DoProcess_Approval_Email(sqlConn)
                    If Not myErrStr = String.Empty Then
                        DoAddLog(String.Format("Error on [Approval Email]{0}{1}", vbCrLf, myErrStr))
                        DoAddErrorLog(String.Format("Database: {0}", databaseName))
                        DoAddErrorLog(String.Format("Failed to send approval emails: {0}{1}", vbCrLf, myErrStr))
                    End If
                End If
            Catch ex As Exception
                ' This Catch ends the branch with only the exception message. The stack trace and
                ' any inner exception detail are not logged.
                DoAddLog(String.Format("Task: {0} error: {1}", taskType, ex.Message))
                DoAddErrorLog(String.Format("Database: {0}", databaseName))
                DoAddErrorLog(String.Format("Task: {0} error: {1}", taskType, ex.Message))
            Finally
                ' Only the Hours, Minutes and Seconds parts are printed, so whole days drop out.
                ' Example: 1 day 2 h 3 m 4 s prints as 02:03:04.
                timeSpent = Now.Subtract(begDateTime)
                ' Example: with begDateTime at 09:00:00 and Now at 10:02:03.7, the text is
                ' 01:02:03, and the fraction of a second is dropped.
                Dim elapsedTime As String = String.Format("{0}:{1}:{2}", timeSpent.Hours.ToString("00"), timeSpent.Minutes.ToString("00"), timeSpent.Seconds.ToString("00"))
                ' This end line is written in Finally, so it appears for every row that entered
                ' the Try, including failed ones.
                DoAddLog(String.Format("Task: {0} end {1}...", taskType, Now.ToString("dd-MM-yyyy HH:mm:ss"), elapsedTime))
                ' The elapsed time prints on this separate line. The end line above passes it to
                ' String.Format, but its format string has no third placeholder, so it does not
                ' appear there.
                DoAddLog(String.Format("Total Elapsed Time {0}", elapsedTime))
                ' A dashed separator closes this task's block in the process log before the next
                ' row starts.
                DoAddLog("----------------------------------------------------------------------------------------------------")
                ' The row is marked processed in every outcome: success, a logged failure, an
                ' exception, or a TaskType that matched no branch. This method never runs the same
                ' row twice.
                myRow.BeginEdit()
                ' IsProcessed becomes "Y". The Select at the top picks only 'N', so any value
                ' other than 'N' keeps the row out of later passes.
                myRow("IsProcessed") = "Y"
                ' ProcessTime takes a fresh Now, a moment after the end line's time.
                myRow("ProcessTime") = Now
                ' If EndEdit throws, for example because a column rejects the value, the exception
                ' leaves Finally and DoTask stops. Later rows in the snapshot then stay pending.
                myRow.EndEdit()
                ' AcceptChanges commits the edit inside the DataSet only, so the row no longer
                ' counts as modified. Nothing on this path writes the processed flag to a
                ' database.
                dsTaskQueue.Tables(FTableTaskQueue).AcceptChanges()

                ' The connection is closed before the queue is rebuilt. Close on a connection that
                ' never opened does nothing, so this line is reached even when Open failed.
                sqlConn.Close()
                ' This runs after the row is marked processed and accepted, so DoBuildTaskQueue no
                ' longer sees it as pending. It is called once per connection row matching this
                ' task's AcDBConnectionID, each time with the same task ID. No matching row means
                ' no call.
                Dim mySqlConnectionRows() As DataRow = dsMaster.Tables(FTableDBConnection).Select(String.Format("AcDBConnectionID = '{0}'", myRow("AcDBConnectionID").ToString))
                ' The lookup goes to the master connection table, not the queue. It finds the
                ' connection definitions sharing this row's AcDBConnectionID.
                For Each tRow As DataRow In mySqlConnectionRows
                    ' This runs before the next queue row is handled. An exception here leaves
                    ' Finally and ends DoTask, so later due rows wait for another call.
                    DoBuildTaskQueue(paramAcTaskID, tRow)
                Next
                ' The UI gets a chance to repaint the end-of-task lines before the next queue row
                ' starts.
                Application.DoEvents()
            End Try
        Next
    End Sub

#End Region

End Class
